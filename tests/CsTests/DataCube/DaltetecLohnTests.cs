/*
 * Runs the DALTETEC factory's loaders against semicolon-separated exports written in code page
 * 1252 to a scratch folder, then reads back the rows they stored. Each test prepares its target
 * table through SqlServerStandIn.Execute and calls one Get_ method with the Faktoren built for
 * that folder. It then checks the results with Zeilen and deletes the folder in finally. The tests
 * cover exports in client subfolders with differing column orders, a short row that stops reading,
 * and filtering by payroll year with German numbers under another culture. They also cover client
 * ages taken from a month and year.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using Xunit;

namespace CsTests.DataCube
{
    /// <summary>
    /// The DALTETEC payroll text exports (DataCube.DALTETEC) into the cube: several export files,
    /// the payroll years of the profile and German numbers on any machine.
    /// </summary>
    public partial class DataCubeLadenTests
    {
        [Fact]
        public void Daltetec_Lohnarten_aus_Unterordnern_lesen_jede_Datei_mit_ihrer_Kopfzeile()
        {
            SqlServerStandIn.Execute(Db, TabelleLohnLohnarten);
            string ordner = Ordner();
            // one export per client folder, none in the data folder itself; the second has another column order
            Directory.CreateDirectory(Path.Combine(ordner, "1"));
            Directory.CreateDirectory(Path.Combine(ordner, "2"));
            // Columns are matched by each file's own header: folder 2 puts PlanLoA last, yet row
            // 200 still gets PlanLoA 2.
            File.WriteAllText(Path.Combine(ordner, "1", "datacubelohnarten.txt"),
                "PlanLoA;Nummer;Bezeichnung\r\n" +
                "1;100;Gehalt\r\n", Encoding.GetEncoding(1252));
            File.WriteAllText(Path.Combine(ordner, "2", "datacubelohnarten.txt"),
                "Nummer;Bezeichnung;PlanLoA\r\n" +
                "200;Überstunden;2\r\n", Encoding.GetEncoding(1252));
            try
            {
                new TelroVo.DataCube.DALTETEC.FactoryDALTETEC().Get_Lohn_LohnArten(Faktoren(ordner));

                var zeilen = Zeilen("SELECT PlanLoA, Nummer, Bezeichnung, ID FROM LohnLohnarten ORDER BY Nummer");
                Assert.Equal(2, zeilen.Count);
                // ID joins "Kanzlei Test", PlanLoA and Nummer with underscores: Kanzlei
                // Test_1_100.
                Assert.Equal(new object[] { 1, 100, "Gehalt", "Kanzlei Test_1_100" }, zeilen[0]);
                Assert.Equal(new object[] { 2, 200, "Überstunden", "Kanzlei Test_2_200" }, zeilen[1]);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Daltetec_Lohnarten_eine_zu_kurze_Zeile_beendet_die_Datei_mit_Protokollzeile()
        {
            SqlServerStandIn.Execute(Db, TabelleLohnLohnarten);
            string ordner = Ordner();
            // The third row has two fields against three header columns, so reading Bezeichnung
            // from it fails with an index outside the array.
            File.WriteAllText(Path.Combine(ordner, "datacubelohnarten.txt"),
                "PlanLoA;Nummer;Bezeichnung\r\n" +
                "1;100;Gehalt\r\n" +
                "2;200\r\n", Encoding.GetEncoding(1252));
            // The loader logs to Statics.Path_Logfile in one file per year and month (yyyyMM), so
            // the test creates the folder and derives the name from the current date.
            Directory.CreateDirectory(Statics.Path_Logfile);
            string protokoll = Path.Combine(Statics.Path_Logfile, "logfileDataCube_" + DateTime.Now.ToString("yyyyMM") + ".txt");
            try
            {
                new TelroVo.DataCube.DALTETEC.FactoryDALTETEC().Get_Lohn_LohnArten(Faktoren(ordner));

                // the rows before it are stored, and the log has an entry "date time: [caller] text" for it
                var zeilen = Zeilen("SELECT PlanLoA, Nummer, Bezeichnung FROM LohnLohnarten");
                // Assert.Single shows that the first row was kept and the short row was not
                // stored.
                Assert.Equal(new object[] { 1, 100, "Gehalt" }, Assert.Single(zeilen));
                // Each log line is cut after the first "] ", so only the table name and exception
                // message are compared.
                Assert.Contains("LohnLohnarten - Index was outside the bounds of the array.",
                    File.ReadLines(protokoll).Select(z => z.Substring(z.IndexOf("] ") + 2)));
            }
            finally
            {
                // The log folder is removed too, so later tests start without this entry.
                Directory.Delete(Statics.Path_Logfile, true);
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Daltetec_Lohnbewegungen_nur_der_Lohnjahre_mit_deutschen_Zahlen()
        {
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS LohnBewegungen;
CREATE TABLE LohnBewegungen (OrgId VARCHAR(100), OrgIdName VARCHAR(100), Exportdatum DATETIME, MandantId VARCHAR(100), PersId VARCHAR(100), SatzId VARCHAR(100),
  DlsId VARCHAR(100), PersNummer BIGINT, Mandant BIGINT, PlanLoA BIGINT, LohnartenNummer BIGINT, LohnartenBezeichnung VARCHAR(255), Nr_Bezeichnung VARCHAR(255),
  Herkunft BIGINT, Herkunft_Bezeichnung VARCHAR(255), AbrStatus BIGINT, AbrStatus_Bezeichnung VARCHAR(255), Abrechnungsmonat DATE, Abrechnungsmonat_Jahr BIGINT,
  Abrechnungsmonat_Monat BIGINT, PBI_Abrechnungsmonat_MY VARCHAR(10), PBI_Abrechnungsmonat_YM VARCHAR(10), Version BIGINT, Verrechnungsmonat DATE,
  Verrechnungsmonat_Jahr BIGINT, Verrechnungsmonat_Monat BIGINT, PBI_Verrechnungsmonat VARCHAR(10), BewDatumTag BIGINT, Lohnsatz FLOAT, Prozentsatz FLOAT,
  Tage FLOAT, StundenEinheit FLOAT, Betrag FLOAT, Kostenstelle BIGINT, KostenstellenBezeichnung VARCHAR(255), Kostentraeger BIGINT,
  KostentraegerBezeichnung VARCHAR(255), KontoBuchungsbeleg BIGINT, Kostenart BIGINT, Kostenart2 BIGINT, DLS_Lohnartennummer BIGINT,
  DLS_Steuerschluessel VARCHAR(255), DLS_PauschalsteuerPrz FLOAT, DLS_Masseinheit VARCHAR(255), DLS_Pers_Version BIGINT, VerknuepfteLohnart BIGINT)");
            string ordner = Ordner();
            // PersNummer 3000000001 exceeds the int range; the second row lies in 2021.
            File.WriteAllText(Path.Combine(ordner, "datacubeberichtsdaten.txt"),
                "Mandant;PersNummer;LohnartenNummer;LohnartenBezeichnung;Einheit Faktor A;Faktor A;Faktor B;Abrechnungsmonat_Monat;Abrechnungsmonat_Jahr\r\n" +
                "1;3000000001;100;Gehalt;Std;7,5;1.234,56;3;2024\r\n" +
                "1;42;100;Gehalt;EUR;2.000,00;;3;2021\r\n", Encoding.GetEncoding(1252));
            var faktoren = Faktoren(ordner);
            // the profile's payroll years: 2024 and the year before
            faktoren.Lohn_JuengstesJahr = 2024;
            faktoren.Lohn_AnzahlVorjahre = 1;
            // The culture is saved so it can be restored even if the loader throws.
            CultureInfo kultur = Thread.CurrentThread.CurrentCulture;
            try
            {
                // a machine with a decimal point
                Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US");
                new TelroVo.DataCube.DALTETEC.FactoryDALTETEC().Get_Lohn_LohnBewegungen(faktoren);
                // Restoring the culture before reading back keeps Zeilen under the test's original
                // culture.
                Thread.CurrentThread.CurrentCulture = kultur;

                var zeilen = Zeilen("SELECT PersNummer, PersId, StundenEinheit, Betrag, Abrechnungsmonat FROM LohnBewegungen");
                Assert.Single(zeilen);
                // "7,5" becomes 7.5 and "1.234,56" becomes 1234.56. Month 3 of 2024 gives the
                // first of March 2024, and PersId is Kanzlei Test_1_3000000001.
                Assert.Equal(new object[] { 3000000001L, "Kanzlei Test_1_3000000001", 7.5, 1234.56, new DateTime(2024, 3, 1) },
                    new object[] { Convert.ToInt64(zeilen[0][0]), zeilen[0][1], zeilen[0][2], zeilen[0][3], Convert.ToDateTime(zeilen[0][4]) });
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = kultur;
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Daltetec_Mandantenstamm_ohne_Mandatsbeginn_mit_Alter_0()
        {
            // the cube's own StammMandant table
            string skript = new System.Resources.ResourceManager("TelroVo.DataCube.Parameter.Properties.Resources", typeof(Faktoren).Assembly).GetString("_001_Datacube_CreateTables_WithDB");
            // The lazy Singleline match takes just the StammMandant statement, up to its first
            // ");", across line breaks.
            SqlServerStandIn.Execute(Db, "DROP TABLE IF EXISTS StammMandant; " + System.Text.RegularExpressions.Regex.Match(skript, @"CREATE TABLE StammMandant \(.*?\);", System.Text.RegularExpressions.RegexOptions.Singleline).Value);
            string ordner = Ordner();
            // Muster GmbH has no start date; Beta AG starts in month.year form, 03.2015.
            File.WriteAllText(Path.Combine(ordner, "datacubefirmenstamm.txt"),
                "Mandant;Name1;MandatBeginnAm;MandatEndetAm\r\n" +
                "1000;Muster GmbH;;\r\n" +
                "1001;Beta AG;03.2015;\r\n", Encoding.GetEncoding(1252));
            try
            {
                new TelroVo.DataCube.DALTETEC.FactoryDALTETEC().Get_Mandantenstamm(Faktoren(ordner));

                var zeilen = Zeilen("SELECT Mandant, MandatBeginnAm_Alter, MandatEndetAm_Alter FROM StammMandant ORDER BY Mandant");
                Assert.Equal(2, zeilen.Count);
                Assert.Equal(new object[] { 1000L, 0L, 0L }, zeilen[0]);
                // The age is the current year minus 2015; an empty start or end date gives 0.
                Assert.Equal(new object[] { 1001L, (long)(DateTime.Now.Year - 2015), 0L }, zeilen[1]);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }
    }
}
