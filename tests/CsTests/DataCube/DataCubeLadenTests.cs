/*
 * Tests that load exported CSV and text files into tables of the DataCubeTest database, then read
 * the rows back with plain SQL to check the converted values. Each test first drops and recreates
 * its target table from a DDL constant or an inline script. It then writes its input files in code
 * page 1252 into a fresh folder and runs one or more GallaNex or FactoryDALTETEC loaders with
 * parameters from the Faktoren helper. Finally it queries through Zeilen. Faktoren and Zeilen both
 * name the Db database, so loaders and queries meet the same tables. Folders from Ordner are
 * deleted in finally blocks, so a failed assertion leaves no input files behind.
 */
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
    public partial class DataCubeLadenTests : IClassFixture<SqlServerStandIn>
    {
        /// <summary>
        /// Database name shared by the constructor, the Faktoren helper and Zeilen; every table in
        /// these tests lives here.
        /// </summary>
        internal const string Db = "DataCubeTest";
        /// <summary>
        /// Drop-and-create script, so the employee table is empty at the start of each run; the
        /// employee test inserts its seed rows only after executing this.
        /// </summary>
        internal const string TabelleKanzMitarbeiter = @"DROP TABLE IF EXISTS KanzMitarbeiter;
CREATE TABLE KanzMitarbeiter (OrgId VARCHAR(100), OrgIdName VARCHAR(100), Exportdatum DATETIME, KanzleiId VARCHAR(100), Kanzlei BIGINT,
  MitarbeiterId VARCHAR(255), MitarbeiterNr BIGINT, BBSUser VARCHAR(255), Eintritt DATE, Austritt DATE, Nachname VARCHAR(255), Vorname VARCHAR(255),
  KurzBezeichnung VARCHAR(255), Standort VARCHAR(255), Team VARCHAR(255), Kostenstelle VARCHAR(255), StundensatzIntern FLOAT, StundensatzExtern FLOAT)";
        /// <summary>
        /// Both free-field tables are dropped in one statement and recreated; Laden runs this too,
        /// so every free-field case starts from empty tables.
        /// </summary>
        internal const string TabellenFreieFelder = @"DROP TABLE IF EXISTS FreieFelderStamm, FreieFelderMandant;
CREATE TABLE FreieFelderStamm (OrgId VARCHAR(100), OrgIdName VARCHAR(100), ID VARCHAR(255), Exportdatum DATETIME, FF VARCHAR(255), Nummer INT);
CREATE TABLE FreieFelderMandant (OrgId VARCHAR(100), OrgIdName VARCHAR(100), MandantId VARCHAR(100), ID INT, Exportdatum DATETIME, Mandant BIGINT, FF VARCHAR(255), Wert VARCHAR(255))";
        /// <summary>
        /// Wage-type table whose Abruf columns are INT, which is why the payroll test compares them
        /// with plain int values such as 0 and 1.
        /// </summary>
        internal const string TabelleLohnLohnarten = @"DROP TABLE IF EXISTS LohnLohnarten;
CREATE TABLE LohnLohnarten (OrgId VARCHAR(100), OrgIdName VARCHAR(100), Exportdatum DATETIME, ID VARCHAR(255), PlanLoA INT, Nummer INT, Bezeichnung VARCHAR(255),
  Nr_Bezeichnung VARCHAR(255), Kostenart INT, Sachkonto INT, AbrufBetrag INT, AbrufKostenart INT, AbrufKostenstelle INT, AbrufKostentraeger INT,
  AbrufLohnsatz INT, AbrufProzent INT, AbrufStunden INT, AbrufTage INT)";

        /// <summary>
        /// xUnit builds a new instance for each test, so this runs before every test; the IF DB_ID
        /// guard makes the CREATE DATABASE happen only on the first run against a server.
        /// </summary>
        public DataCubeLadenTests(SqlServerStandIn standIn)
        {
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
        }

        /// <summary>
        /// Builds the load parameters for one folder. Server, database and login go through
        /// Profile.Base64Encode, the encoding the parameter tests check, and the same folder is set
        /// as both the firm data path and the payroll data path. OrgIdName "Kanzlei Test" is the
        /// prefix that reappears in generated ids such as "Kanzlei Test_7".
        /// </summary>
        internal static Faktoren Faktoren(string datenordner)
        {
            return new Faktoren
            {
                OrgId = "ORG", OrgIdName = "Kanzlei Test",
                SqlServer = Profile.Base64Encode("127.0.0.1," + SqlServerStandIn.Port), SqlDbo = Profile.Base64Encode(Db),
                SqlUser = Profile.Base64Encode("toolbox"), SqlPassword = Profile.Base64Encode("toolbox"),
                Path_AddisonData = datenordner, Path_DaltetecLohn_Data = datenordner
            };
        }

        /// <summary>
        /// A new folder under the temp path, named with a GUID in "N" format (32 hex digits, no
        /// dashes), so repeated or parallel runs never share input files; the caller must delete
        /// it.
        /// </summary>
        internal static string Ordner()
        {
            string ordner = Path.Combine(Path.GetTempPath(), "DataCube" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(ordner);
            return ordner;
        }

        /// <summary>
        /// Runs a query against Db and returns every row as an object array in column order, with
        /// SQL NULL as DBNull.Value. Several assertions compare against DBNull.Value directly.
        /// </summary>
        internal static List<object[]> Zeilen(string sql)
        {
            var zeilen = new List<object[]>();
            using (var cn = new SqlConnection(SqlServerStandIn.ConnectionString(Db)))
            {
                cn.Open();
                using (var cmd = new SqlCommand(sql, cn))
                using (var r = cmd.ExecuteReader())
                {
                    // GetValues fills the array with the provider's CLR types, so BIGINT columns
                    // come back as long and INT as int; this is why some expected values are
                    // written 1000L and others 2.
                    while (r.Read()) { var z = new object[r.FieldCount]; r.GetValues(z); zeilen.Add(z); }
                }
            }
            return zeilen;
        }

        [Fact]
        public void Kanzlei_Mitarbeiter_werden_aus_dem_Kanzleiordner_geladen()
        {
            // The seed rows set up the replace rule the test checks: the "Kanzlei Test" row with
            // number 99 must disappear, while the "Andere Kanzlei" row must survive the load.
            SqlServerStandIn.Execute(Db, TabelleKanzMitarbeiter);
            SqlServerStandIn.Execute(Db, "INSERT INTO KanzMitarbeiter (OrgIdName, MitarbeiterNr) VALUES ('Kanzlei Test', 99)");
            SqlServerStandIn.Execute(Db, "INSERT INTO KanzMitarbeiter (OrgIdName, MitarbeiterNr) VALUES ('Andere Kanzlei', 98)");
            string ordner = Ordner();
            // Employees are read from a subfolder whose name becomes the firm number: "7" is
            // expected back as Kanzlei 7 and inside KanzleiId "Kanzlei Test_7".
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            string datei = Path.Combine(ordner, "7", "datatablemitarbeiter.csv");
            // Of the five data lines only 12 and 13 may remain. "x" has no number and must be
            // skipped, and the second 12 is a duplicate whose first occurrence (Jörg) is kept.
            // 45,50 uses a decimal comma and must read as 45.5, and both an empty Austritt and
            // 30.12.1899 must come back as NULL.
            File.WriteAllText(datei,
                "MitarbeiterNr;Nachname;Vorname;Eintritt;Austritt;StundensatzIntern;Kostenstelle\r\n" +
                "12;Müller;Jörg;01.03.2020;;45,50;100\r\n" +
                "x;Ohne;Nummer;;;;\r\n" +
                "13;Schmidt;Anna;15.07.2021;30.12.1899;60;\r\n" +
                "12;Müller;Doppelt;;;;\r\n", Encoding.GetEncoding(1252));
            try
            {
                new GallaNex().Get_Kanzlei_Mitarbeiter(Faktoren(ordner));

                // "Andere Kanzlei" sorts before "Kanzlei Test", so index 0 is the other firm's row
                // and indices 1 and 2 are employees 12 and 13.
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
                // KanzleiId is OrgIdName, "_" and the firm number; MitarbeiterId then adds " - "
                // and the employee number, giving "Kanzlei Test_7 - 12".
                Assert.Equal("Kanzlei Test_7", zeilen[1][7]);
                Assert.Equal("Kanzlei Test_7 - 12", zeilen[1][8]);
                Assert.Equal(13L, Convert.ToInt64(zeilen[2][0]));
                Assert.Equal(DBNull.Value, zeilen[2][4]);
                // A successful load must remove its source file.
                Assert.False(File.Exists(datei));
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Kanzleidateien_bleiben_liegen_wenn_das_Speichern_scheitert()
        {
            // tables without the loaders' columns: the old rows go, the bulk copy then fails
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS KanzVorgaenge, KanzLeistungen, KanzRechnungsausgangsbuch;
CREATE TABLE KanzVorgaenge (OrgIdName VARCHAR(100)); CREATE TABLE KanzLeistungen (OrgIdName VARCHAR(100));
CREATE TABLE KanzRechnungsausgangsbuch (OrgIdName VARCHAR(100))");
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            string vorgang = Path.Combine(ordner, "7", "vorgang.csv");
            string leistungen = Path.Combine(ordner, "7", "datatableleistungen.csv");
            string rechnungen = Path.Combine(ordner, "7", "datatablerechnungen.csv");
            File.WriteAllText(vorgang, "KanzleiNr;Mandant;Mandantenname\r\n7;1000;Muster GmbH\r\n", Encoding.GetEncoding(1252));
            File.WriteAllText(leistungen, "MandantNr;Mandant\r\n1000;Muster GmbH\r\n", Encoding.GetEncoding(1252));
            File.WriteAllText(rechnungen, "MandantNr;RechnungsNr\r\n1000;4711\r\n", Encoding.GetEncoding(1252));
            // The flag is static, process-wide state, so its value is saved, set to false for
            // these loads and restored in finally, where other tests see the original again.
            bool onpremise = Statics.ApplicationRunOnpremise;
            Statics.ApplicationRunOnpremise = false;
            try
            {
                GallaNex gallaNex = new GallaNex();
                // as in a run: the activities of the services come first
                gallaNex.Get_Kanzlei_Leistungen(Faktoren(ordner));
                gallaNex.Get_Kanzlei_Vorgaenge(Faktoren(ordner));
                gallaNex.Get_Kanzlei_Rab(Faktoren(ordner));

                // All three files must still exist after their loads failed; comparing one array
                // shows in a single failure message which of the three went missing.
                Assert.Equal(new[] { true, true, true },
                    new[] { File.Exists(vorgang), File.Exists(leistungen), File.Exists(rechnungen) });
            }
            finally
            {
                Statics.ApplicationRunOnpremise = onpremise;
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Elster_Auftraege_werden_mit_Status_Projekt_und_Zeitraum_geladen()
        {
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS TaxElster;
CREATE TABLE TaxElster (OrgId VARCHAR(100), OrgIdName VARCHAR(100), MandantId VARCHAR(100), Exportdatum DATETIME, Mandant BIGINT,
  AuftragStatus INT, AuftragStatusBezeichnung VARCHAR(255), ProjektNr INT, ProjektBezeichnung VARCHAR(255), Name1 VARCHAR(255), Nr_Name1 VARCHAR(255),
  Auftragsname VARCHAR(255), AuftragsDatum DATE, AuftragsDatum_Jahr INT, AuftragsDatum_Monat INT, AuftragsDatum_Tag INT, ZeitraumValue VARCHAR(10),
  Zeitraum DATE, Zeitraum_Jahr INT, Zeitraum_Monat INT, Zeitraum_Tag INT, UnterfallArt INT, UnterfallArtBezeichnung VARCHAR(255), Gesamtbetrag FLOAT,
  Transferticket VARCHAR(255), Betreff VARCHAR(255), GeaendertAm DATE, GeaendertAm_Jahr INT, GeaendertAm_Monat INT, GeaendertAm_Tag INT, GeaendertVon VARCHAR(255),
  DatenuebermittlungAm DATE, DatenuebermittlungAm_Jahr INT, DatenuebermittlungAm_Monat INT, DatenuebermittlungAm_Tag INT,
  ArchiviertAm DATE, ArchiviertAm_Jahr INT, ArchiviertAm_Monat INT, ArchiviertAm_Tag INT)");
            string ordner = Ordner();
            // Unlike the employee export, this file sits directly in the folder. The "abc" line
            // has no numeric client number and must be dropped, which leaves three rows.
            File.WriteAllText(Path.Combine(ordner, "datatableelsterauftraege.csv"),
                "MandantNr;Mandant;AuftragStatus;ProjektNr;AuftragsName;AuftragsDatum;Zeitraum;Gesamtbetrag\r\n" +
                "1000;Muster GmbH;16;2;UStVA Januar;15.02.2024;2401;1234,56\r\n" +
                "1000;Muster GmbH;3;1;ESt 2023;2024-00-00;2023;0\r\n" +
                "1000;Muster GmbH;1;2;UStVA Q1;10.04.2024;2441;\r\n" +
                "abc;Ohne Nummer;1;2;x;10.04.2024;2401;\r\n", Encoding.GetEncoding(1252));
            try
            {
                new GallaNex().Get_Tax_Elster(Faktoren(ordner));

                // Ordered by Auftragsname, the rows are "ESt 2023" at index 0, "UStVA Januar" at 1
                // and "UStVA Q1" at 2.
                var zeilen = Zeilen("SELECT Auftragsname, AuftragStatusBezeichnung, ProjektBezeichnung, AuftragsDatum, ZeitraumValue, Zeitraum, Gesamtbetrag, MandantId, Nr_Name1 FROM TaxElster ORDER BY Auftragsname");
                Assert.Equal(3, zeilen.Count);
                // "YYMM": the month's last day
                Assert.Equal(new object[] { "UStVA Januar", "Gesendet", "USt", new DateTime(2024, 2, 15), "Monat", new DateTime(2024, 1, 31), 1234.56, "Kanzlei Test_1000", "1000 - Muster GmbH" },
                    new object[] { zeilen[1][0], zeilen[1][1], zeilen[1][2], Convert.ToDateTime(zeilen[1][3]), zeilen[1][4], Convert.ToDateTime(zeilen[1][5]), Math.Round(Convert.ToDouble(zeilen[1][6]), 2), zeilen[1][7], zeilen[1][8] });
                // a combined status stays "unbekannt"; "yyyy-00-00" is December; a four-digit year is its 31 December
                Assert.Equal("unbekannt", zeilen[0][1]);
                Assert.Equal("ESt", zeilen[0][2]);
                // AuftragsDatum "2024-00-00" is expected as the first of December, 2024-12-01, and
                // the four-digit Zeitraum 2023 as kind "Jahr".
                Assert.Equal(new DateTime(2024, 12, 1), Convert.ToDateTime(zeilen[0][3]));
                Assert.Equal("Jahr", zeilen[0][4]);
                Assert.Equal(new DateTime(2023, 12, 31), Convert.ToDateTime(zeilen[0][5]));
                // "YYMM" with a month above 12 is a quarter, dated like the order
                Assert.Equal("Erzeugt", zeilen[2][1]);
                Assert.Equal("Quartal", zeilen[2][4]);
                // Zeitraum 2441 has month 41, so the row counts as "Quartal" and takes its
                // AuftragsDatum 2024-04-10 rather than a computed month end; status 1 maps to
                // "Erzeugt".
                Assert.Equal(new DateTime(2024, 4, 10), Convert.ToDateTime(zeilen[2][5]));
                // No file may remain in the folder, so the Elster file must have been removed by
                // the load.
                Assert.Empty(Directory.GetFiles(ordner));
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Freie_Felder_werden_als_Stamm_und_je_Mandant_geladen()
        {
            SqlServerStandIn.Execute(Db, TabellenFreieFelder);
            string ordner = Ordner();
            // The line "1002;Dienst" has only two fields and ";Mayer" starts with an empty field;
            // the asserts below expect both to form one record for 1002, with Berater "Mayer".
            File.WriteAllText(Path.Combine(ordner, "datatablefreiefelder.csv"),
                "Nummer;Branche;Berater\r\n" +
                "1000;Handel;\"Meier; Hans\"\r\n" +
                "1002;Dienst\r\n" +
                ";Mayer\r\n", Encoding.GetEncoding(1252));
            try
            {
                Faktoren faktoren = Faktoren(ordner);
                GallaNex gallaNex = new GallaNex();
                // Both loads read the same file: the field names first, then the values per
                // client. The file must be gone only after both calls.
                gallaNex.Get_FreieFelderStamm(faktoren);
                gallaNex.Get_FreieFelderMandant(faktoren);

                // One Stamm row per field name after Nummer; the ID is OrgIdName, "_" and the
                // column position, so Branche gives "Kanzlei Test_1" and Berater "Kanzlei Test_2".
                var stamm = Zeilen("SELECT ID, FF FROM FreieFelderStamm ORDER BY ID");
                Assert.Equal(2, stamm.Count);
                Assert.Equal(new object[] { "Kanzlei Test_1", "Branche" }, stamm[0]);
                Assert.Equal(new object[] { "Kanzlei Test_2", "Berater" }, stamm[1]);

                // The Nummer column itself is filtered out, leaving four values, two each for 1000
                // and 1002; ID here is the same column position as in the Stamm table.
                var werte = Zeilen("SELECT Mandant, ID, FF, Wert FROM FreieFelderMandant WHERE FF <> 'Nummer' ORDER BY Mandant, ID");
                Assert.Equal(4, werte.Count);
                // a quoted value keeps its separator; a record broken over two lines is joined
                Assert.Equal(new object[] { 1000L, 2, "Berater", "Meier; Hans" }, werte[1]);
                Assert.Equal(new object[] { 1002L, 1, "Branche", "Dienst" }, werte[2]);
                Assert.Equal(new object[] { 1002L, 2, "Berater", "Mayer" }, werte[3]);
                Assert.False(File.Exists(Path.Combine(ordner, "datatablefreiefelder.csv")));
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Offene_Posten_der_Debitoren_kommen_vom_Host_in_den_Cube()
        {
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS OffenePostenDebitoren;
CREATE TABLE OffenePostenDebitoren (OrgIdName VARCHAR(100), MandantId VARCHAR(100), WjId VARCHAR(100), Mandant BIGINT, Wirtschaftsjahr VARCHAR(255), Exportdatum DATETIME,
  KONTO VARCHAR(255), KURZBEZ VARCHAR(255), Konto_KurzBez VARCHAR(255), BELEGDATUM DATE, BELEGDATUM_Jahr INT, BELEGDATUM_Monat INT, BELEGDATUM_Tag INT,
  BELEGNUMMER1 VARCHAR(255), BELEGNUMMER2 VARCHAR(255), NETTODATUM DATE, GEGENKONTO VARCHAR(255), BETRAG FLOAT, BUCHUNGSTEXT VARCHAR(255), KOST1 VARCHAR(255), KOST2 VARCHAR(255),
  MAHNSTUFE INT, MAHNDATUM0 DATE, MAHNDATUM1 DATE, MAHNDATUM2 DATE, MAHNSTATUS VARCHAR(255), MAHNSPERRE INT, STEUERART VARCHAR(255), STEUERPROZENT FLOAT, WHRGID INT,
  WKURS FLOAT, ZAHLSTATUS VARCHAR(255), ZAHLUNGSART VARCHAR(255), VERMERK VARCHAR(255), Auszifferungsdatum DATE, WirtschaftsjahrAnfang DATE)");
            // The environment variable is process-wide and is not reset afterwards; it points the
            // load at the JSON test data copied next to the test assembly.
            Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "DataCube", "AddisonDaten.json"));
            Faktoren faktoren = Faktoren(Path.GetTempPath());
            faktoren.AddisonUser = Profile.Base64Encode("ADMIN");
            faktoren.AddisonPassword = Profile.Base64Encode("geheim");
            // Client 1000 and the business year 2024 select the items; DatenbankVerbinden runs
            // before the load, as it does in GallaNexTests.
            faktoren.MandantNummer = 1000;
            faktoren.JahrVon = new DateTime(2024, 1, 1);
            faktoren.JahrBis = new DateTime(2024, 12, 31);
            GallaNex gallaNex = new GallaNex();
            gallaNex.DatenbankVerbinden(faktoren);
            gallaNex.Get_Op_Debitoren(faktoren);

            var zeilen = Zeilen("SELECT KONTO, BELEGNUMMER1, BETRAG, BUCHUNGSTEXT, BELEGDATUM, NETTODATUM, MAHNSTUFE, MAHNDATUM0, MAHNDATUM1, Konto_KurzBez, MandantId FROM OffenePostenDebitoren");
            // the cleared item stays out; the separator leaves the text; missing dates are NULL
            Assert.Single(zeilen);
            // MandantId follows the OrgIdName_client pattern, and Konto_KurzBez joins account and
            // short name with " - ".
            Assert.Equal(new object[] { "10000", "R1", 119.0, "Rechnung 1", new DateTime(2024, 3, 1), DBNull.Value, 1, new DateTime(2024, 4, 1), DBNull.Value, "10000 - Kunde A", "Kanzlei Test_1000" },
                new object[] { zeilen[0][0], zeilen[0][1], Convert.ToDouble(zeilen[0][2]), zeilen[0][3], Convert.ToDateTime(zeilen[0][4]), zeilen[0][5], Convert.ToInt32(zeilen[0][6]), Convert.ToDateTime(zeilen[0][7]), zeilen[0][8], zeilen[0][9], zeilen[0][10] });
        }

        [Fact]
        public void Daltetec_Lohnarten_werden_aus_der_Textdatei_geladen()
        {
            SqlServerStandIn.Execute(Db, TabelleLohnLohnarten);
            string ordner = Ordner();
            // The second line carries a quoted number, quotes inside the text and "x" in
            // AbrufKostenstelle, each checked below.
            File.WriteAllText(Path.Combine(ordner, "datacubelohnarten.txt"),
                "PlanLoA;Nummer;Bezeichnung;AbrufKostenstelle;AbrufKostentraeger\r\n" +
                "1;100;Gehalt;1;0\r\n" +
                "2;\"200\";Überstunden \"25%\";x;1\r\n", Encoding.GetEncoding(1252));
            try
            {
                // This loader comes from the payroll factory rather than GallaNex; Faktoren sets
                // both data paths to the folder, so it finds datacubelohnarten.txt there.
                new TelroVo.DataCube.DALTETEC.FactoryDALTETEC().Get_Lohn_LohnArten(Faktoren(ordner));

                var zeilen = Zeilen("SELECT PlanLoA, Nummer, Bezeichnung, Nr_Bezeichnung, AbrufKostenstelle, AbrufKostentraeger, ID, OrgIdName FROM LohnLohnarten ORDER BY Nummer");
                Assert.Equal(2, zeilen.Count);
                // The expected ID joins OrgIdName, 1 and 100 with underscores, and Nr_Bezeichnung
                // joins number and text as "100 - Gehalt"; missing Abruf columns are not part of
                // this check.
                Assert.Equal(new object[] { 1, 100, "Gehalt", "100 - Gehalt", 1, 0, "Kanzlei Test_1_100", "Kanzlei Test" }, zeilen[0]);
                // quotes are dropped; an unreadable number leaves the field at 0
                Assert.Equal(200, zeilen[1][1]);
                Assert.Equal("Überstunden 25%", zeilen[1][2]);
                Assert.Equal(0, zeilen[1][4]);
                Assert.Equal(1, zeilen[1][5]);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }
    }
}
