using System;
using System.IO;
using System.Text;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCube
{
    /// <summary>
    /// The law-firm loaders with exports in several office folders and with gaps in their fields.
    /// </summary>
    public partial class DataCubeLadenTests
    {
        [Fact]
        public void Kanzlei_Mitarbeiter_jeder_Kanzlei_werden_nach_ihrer_eigenen_Kopfzeile_gelesen()
        {
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS KanzMitarbeiter;
CREATE TABLE KanzMitarbeiter (OrgId VARCHAR(100), OrgIdName VARCHAR(100), Exportdatum DATETIME, KanzleiId VARCHAR(100), Kanzlei BIGINT,
  MitarbeiterId VARCHAR(255), MitarbeiterNr BIGINT, BBSUser VARCHAR(255), Eintritt DATE, Austritt DATE, Nachname VARCHAR(255), Vorname VARCHAR(255),
  KurzBezeichnung VARCHAR(255), Standort VARCHAR(255), Team VARCHAR(255), Kostenstelle VARCHAR(255), StundensatzIntern FLOAT, StundensatzExtern FLOAT)");
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            Directory.CreateDirectory(Path.Combine(ordner, "8"));
            File.WriteAllText(Path.Combine(ordner, "7", "datatablemitarbeiter.csv"),
                "MitarbeiterNr;Nachname;Vorname\r\n" +
                "12;Müller;Jörg\r\n", Encoding.GetEncoding(1252));
            File.WriteAllText(Path.Combine(ordner, "8", "datatablemitarbeiter.csv"),
                "Vorname;Nachname;MitarbeiterNr\r\n" +
                "Anna;Schmidt;21\r\n", Encoding.GetEncoding(1252));
            try
            {
                new GallaNex().Get_Kanzlei_Mitarbeiter(Faktoren(ordner));

                var zeilen = Zeilen("SELECT Kanzlei, MitarbeiterNr, Nachname, Vorname FROM KanzMitarbeiter ORDER BY Kanzlei");
                Assert.Equal(2, zeilen.Count);
                Assert.Equal(new object[] { 7L, 12L, "Müller", "Jörg" }, zeilen[0]);
                Assert.Equal(new object[] { 8L, 21L, "Schmidt", "Anna" }, zeilen[1]);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }
    }
}
