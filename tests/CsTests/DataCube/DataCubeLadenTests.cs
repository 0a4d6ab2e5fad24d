using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCube
{
    /// <summary>
    /// The DataCube's file loads (law-firm CSV exports of ADDISON, DALTETEC payroll text exports)
    /// into the cube, a database in PostgreSQL behind the SQL Server stand-in.
    /// </summary>
    public class DataCubeLadenTests : IClassFixture<SqlServerStandIn>
    {
        internal const string Db = "DataCubeTest";

        public DataCubeLadenTests(SqlServerStandIn standIn)
        {
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
        }

        internal static Faktoren Faktoren(string datenordner)
        {
            return new Faktoren
            {
                OrgId = "ORG", OrgIdName = "Kanzlei Test",
                SqlServer = Profile.Base64Encode("127.0.0.1," + SqlServerStandIn.Port), SqlDbo = Profile.Base64Encode(Db),
                SqlUser = Profile.Base64Encode("sa"), SqlPassword = Profile.Base64Encode("standin"),
                Path_AddisonData = datenordner, Path_DaltetecLohn_Data = datenordner
            };
        }

        internal static string Ordner()
        {
            string ordner = Path.Combine(Path.GetTempPath(), "DataCube" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(ordner);
            return ordner;
        }

        internal static List<object[]> Zeilen(string sql)
        {
            var zeilen = new List<object[]>();
            using (var cn = new SqlConnection(SqlServerStandIn.ConnectionString(Db)))
            {
                cn.Open();
                using (var cmd = new SqlCommand(sql, cn))
                using (var r = cmd.ExecuteReader())
                {
                    while (r.Read()) { var z = new object[r.FieldCount]; r.GetValues(z); zeilen.Add(z); }
                }
            }
            return zeilen;
        }

        [Fact]
        public void Kanzlei_Mitarbeiter_werden_aus_dem_Kanzleiordner_geladen()
        {
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS KanzMitarbeiter;
CREATE TABLE KanzMitarbeiter (OrgId VARCHAR(100), OrgIdName VARCHAR(100), Exportdatum DATETIME, KanzleiId VARCHAR(100), Kanzlei BIGINT,
  MitarbeiterId VARCHAR(255), MitarbeiterNr BIGINT, BBSUser VARCHAR(255), Eintritt DATE, Austritt DATE, Nachname VARCHAR(255), Vorname VARCHAR(255),
  KurzBezeichnung VARCHAR(255), Standort VARCHAR(255), Team VARCHAR(255), Kostenstelle VARCHAR(255), StundensatzIntern FLOAT, StundensatzExtern FLOAT)");
            SqlServerStandIn.Execute(Db, "INSERT INTO KanzMitarbeiter (OrgIdName, MitarbeiterNr) VALUES ('Kanzlei Test', 99)");
            SqlServerStandIn.Execute(Db, "INSERT INTO KanzMitarbeiter (OrgIdName, MitarbeiterNr) VALUES ('Andere Kanzlei', 98)");
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            string datei = Path.Combine(ordner, "7", "datatablemitarbeiter.csv");
            File.WriteAllText(datei,
                "MitarbeiterNr;Nachname;Vorname;Eintritt;Austritt;StundensatzIntern;Kostenstelle\r\n" +
                "12;Müller;Jörg;01.03.2020;;45,50;100\r\n" +
                "x;Ohne;Nummer;;;;\r\n" +
                "13;Schmidt;Anna;15.07.2021;30.12.1899;60;\r\n" +
                "12;Müller;Doppelt;;;;\r\n", Encoding.GetEncoding(1252));
            try
            {
                new GallaNex().Get_Kanzlei_Mitarbeiter(Faktoren(ordner));

                var zeilen = Zeilen("SELECT MitarbeiterNr, Nachname, Vorname, Eintritt, Austritt, StundensatzIntern, Kanzlei, KanzleiId, MitarbeiterId, OrgIdName FROM KanzMitarbeiter ORDER BY OrgIdName, MitarbeiterNr");
                // the other firm's row stays, this firm's old row is replaced
                Assert.Equal(3, zeilen.Count);
                Assert.Equal("Andere Kanzlei", zeilen[0][9]);
                Assert.Equal(12L, Convert.ToInt64(zeilen[1][0]));
                Assert.Equal("Müller", zeilen[1][1]);
                Assert.Equal("Jörg", zeilen[1][2]);
                Assert.Equal(new DateTime(2020, 3, 1), Convert.ToDateTime(zeilen[1][3]));
                Assert.Equal(DBNull.Value, zeilen[1][4]);
                Assert.Equal(45.5, Convert.ToDouble(zeilen[1][5]), 3);
                Assert.Equal(7L, Convert.ToInt64(zeilen[1][6]));
                Assert.Equal("Kanzlei Test_7", zeilen[1][7]);
                Assert.Equal("Kanzlei Test_7 - 12", zeilen[1][8]);
                Assert.Equal(13L, Convert.ToInt64(zeilen[2][0]));
                Assert.Equal(DBNull.Value, zeilen[2][4]);
                Assert.False(File.Exists(datei));
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }
    }
}
