/*
 * Runs the real start of TelroVo.DataCube.JobServer once per test class against a cleared
 * database, then checks the cube it wrote, table by table. DataCubeLaufFixture empties the
 * database, points the host data at a JSON file, writes a profile and calls Program.Main; all
 * tests share that result and its count of licensed rows. Most tests sign in through Anmelden,
 * which rewrites the profile, connects, selects client 1000 and fixes the year range before
 * calling single loaders. They read rows back with Zeilen and compare converted values.
 * ProfilSchreiben overwrites the same profile on each call, so the latest call decides what the
 * next Main reads.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text.Json;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCubeLauf
{
    /// <summary>
    /// A new cube, created and upgraded by the DataCube start (TelroVo.DataCube.JobServer), in a
    /// database of the SQL Server stand-in; the host data come from the ADDISON stand-in.
    /// </summary>
    public sealed class DataCubeLaufFixture : IDisposable
    {
        /// <summary>
        /// The database name is shared by the fixture, the profile and the direct drops in the
        /// tests.
        /// </summary>
        internal const string Db = "DataCubeLauf";
        /// <summary>
        /// Owned by the fixture and disposed in Dispose, after all tests of the class.
        /// </summary>
        private readonly SqlServerStandIn _standIn = new SqlServerStandIn();

        public DataCubeLaufFixture()
        {
            // an empty database: the tables and procedures of an earlier run go
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
            // referenced tables go in a later pass, after the tables that refer to them
            for (int durchgang = 0; durchgang < 5; durchgang++)
                foreach (object[] t in Zeilen("SELECT name FROM sys.tables"))
                    try { SqlServerStandIn.Execute(Db, "DROP TABLE [" + t[0] + "]"); } catch (SqlException) { }
            // Errors for procedures that do not exist are ignored, so a fresh database passes too.
            foreach (string p in new[] { "View_BilanzGuv", "GetProtocoll", "OrgIdName_Protocoll" })
                try { SqlServerStandIn.Execute(Db, "DROP PROCEDURE [" + p + "]"); } catch (SqlException) { }
            // Points the host-data variable at the JSON file under the test output folder.
            Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "DataCubeLauf", "AddisonDaten.json"));
            // the start: profile, sign-in, schema, loads of the checked parts
            Assert.Equal(0, TelroVo.DataCube.JobServer.Program.Main(new[] { ProfilSchreiben(new Faktoren { Chk_Auto_Mandant = true, Chk_Auto_Sachkonten = true, Chk_Auto_Personal = true }) }));
            // Taken right after the start, before any test loads these tables itself.
            ZeilenLizenziertNachStart = Zeilen("SELECT 1 FROM StammSachkonten").Count + Zeilen("SELECT 1 FROM StammPersonal").Count;
        }

        /// <summary>Rows of the licensed parts (accounts, staff) the start wrote.</summary>
        internal int ZeilenLizenziertNachStart { get; }

        /// <summary>Writes the master file and a profile with protected credentials; returns its path.</summary>
        internal static string ProfilSchreiben(Faktoren faktoren, string addisonPasswort = "geheim", string sqlPasswort = "toolbox")
        {
            // The profile goes into the application's folder under the running user's roaming
            // application data, beside the master file that names it.
            string ordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");
            Directory.CreateDirectory(ordner);
            // Credentials are stored Base64-encoded. The passed Faktoren is filled in place, so
            // Anmelden can use the same object to connect.
            faktoren.AddisonUser = Profile.Base64Encode("ADMIN");
            faktoren.AddisonPassword = Profile.Base64Encode(addisonPasswort);
            faktoren.SqlServer = Profile.Base64Encode("127.0.0.1," + SqlServerStandIn.Port);
            faktoren.SqlDbo = Profile.Base64Encode(Db);
            faktoren.SqlUser = Profile.Base64Encode("toolbox");
            faktoren.SqlPassword = Profile.Base64Encode(sqlPasswort);
            // The master file is rewritten too, pointing at lauf.json beside it.
            File.WriteAllText(Path.Combine(ordner, "DorrinexDataCube.json"), "{\"Master\":\"lauf.json\"}");
            string profil = Path.Combine(ordner, "lauf.json");
            File.WriteAllText(profil, JsonSerializer.Serialize(faktoren));
            return profil;
        }

        /// <summary>
        /// Opens a fresh connection for every query and returns all rows as object arrays.
        /// GetValues puts DBNull in null fields, and Convert.ToString turns DBNull into an empty
        /// string.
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
                    while (r.Read()) { var z = new object[r.FieldCount]; r.GetValues(z); zeilen.Add(z); }
                }
            }
            return zeilen;
        }

        public void Dispose() => _standIn.Dispose();
    }

    public partial class DataCubeLaufTests : IClassFixture<DataCubeLaufFixture>
    {
        private readonly DataCubeLaufFixture _lauf;

        public DataCubeLaufTests(DataCubeLaufFixture lauf) { _lauf = lauf; }

        private static List<object[]> Zeilen(string sql) => DataCubeLaufFixture.Zeilen(sql);

        /// <summary>Signs in behind the start's licence check and selects client 1000, fiscal year 2024.</summary>
        private static GallaNex Anmelden(out Faktoren faktoren)
        {
            faktoren = new Faktoren();
            // Fills the credentials into faktoren before DatenbankVerbinden uses them.
            DataCubeLaufFixture.ProfilSchreiben(faktoren);
            faktoren.Lohn_JuengstesJahr = 2024;
            GallaNex gallaNex = new GallaNex();
            gallaNex.DatenbankVerbinden(faktoren);
            faktoren.MandantNummer = 1000;
            gallaNex.WirtschaftsJahreMandant(faktoren);
            // Set after WirtschaftsJahreMandant, so these bounds replace anything it stored there,
            // and the following loaders see the whole year.
            faktoren.JahrVon = new DateTime(2024, 1, 1);
            faktoren.JahrBis = new DateTime(2024, 12, 31);
            return gallaNex;
        }

        [Fact]
        public void Start_laedt_Mandantenstamm_und_Wirtschaftsjahre()
        {
            var mandanten = Zeilen("SELECT Mandant, Name1, KURZBEZ, Ort, IsAktiv FROM StammMandant ORDER BY Mandant");
            Assert.Equal(2, mandanten.Count);
            // Convert.ToInt64 keeps the check independent of the numeric column type.
            Assert.Equal(1000L, Convert.ToInt64(mandanten[0][0]));
            // Trim drops trailing blanks that a fixed-width column may pad with.
            Assert.Equal("Muster GmbH", Convert.ToString(mandanten[0][1]).Trim());
            Assert.Equal("Berlin", mandanten[0][3]);
            Assert.Equal("Inaktiv", mandanten[1][4]);
            var jahre = Zeilen("SELECT Mandant, WjId, WirtschaftsjahrAnfang, WirtschaftsjahrEnde FROM Wirtschaftsjahre ORDER BY WirtschaftsjahrAnfang");
            Assert.Equal(2, jahre.Count);
            Assert.Equal(new DateTime(2024, 12, 31), Convert.ToDateTime(jahre[1][3]));
            // the host licenses nothing, so the start loaded no accounts and no staff although the profile checks them
            Assert.Equal(0, _lauf.ZeilenLizenziertNachStart);
        }

        [Fact]
        public void Start_liest_den_Mandantenstamm_im_eigenen_Wirtschaftsjahr()
        {
            // client 1000 keeps chart 4 in 2023 and chart 3 in its newest year 2024
            var mandant = Zeilen("SELECT Kontenrahmen, Hauswaehrung, Versteuerung, Has_Finanzbuchhaltung FROM StammMandant WHERE Mandant = 1000");
            // Compared as strings, so all four columns must come back as text.
            Assert.Equal(new object[] { "3", "EUR", "Soll oder Frei", "Ja" }, mandant[0]);
        }

        [Fact]
        public void Start_endet_bei_falscher_Anmeldung_mit_Protokollzeile()
        {
            Directory.CreateDirectory(Statics.Path_Logfile);
            string protokoll = Path.Combine(Statics.Path_Logfile, "logfileDataCube_" + DateTime.Now.ToString("yyyyMM") + ".txt");
            // the newest entry comes first: "date time: [caller] text"
            string Eintrag() { string z = File.ReadLines(protokoll).First(); return z.Substring(z.IndexOf("] ") + 2); }

            try
            {
                // A wrong host password makes Main return 1 and log the sign-in failure. The new
                // Faktoren checks no loads.
                Assert.Equal(1, TelroVo.DataCube.JobServer.Program.Main(new[] { DataCubeLaufFixture.ProfilSchreiben(new Faktoren(), addisonPasswort: "falsch") }));
                Assert.Equal("DataCube: Anmeldung an ADDISON fehlgeschlagen.", Eintrag());
                // The same happens for a wrong SQL password, where the message carries the
                // server's own login error.
                Assert.Equal(1, TelroVo.DataCube.JobServer.Program.Main(new[] { DataCubeLaufFixture.ProfilSchreiben(new Faktoren(), sqlPasswort: "falsch") }));
                Assert.Equal("DataCube: Fehler SQL-Datenbank - Login failed for user 'toolbox'.", Eintrag());
            }
            finally { Directory.Delete(Statics.Path_Logfile, true); } // ErrorLogger writes only where the folder exists
        }

        [Fact]
        public void Start_legt_den_Cube_in_der_alten_Form_an_und_aktualisiert_ihn()
        {
            // 2025-01: the payroll, cost and balance tables, the new keys and columns; the old procedures are gone
            foreach (string tabelle in new[] { "LohnKrankenkassen", "LohnKonten", "Kost1Bewegung", "Kost2Plan", "BilanzGuv", "WkBBS" })
                Assert.NotEmpty(Zeilen("SELECT 1 FROM sys.tables WHERE name = '" + tabelle + "'"));
            Assert.NotEmpty(Zeilen("SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('StammPersonal') AND name = 'DlsId'"));
            Assert.NotEmpty(Zeilen("SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('Protocol') AND name = 'LohnStatus'"));
            // The fixture dropped GetProtocoll before the start, so a failing drop shows the start
            // did not create it again.
            Assert.Throws<SqlException>(() => SqlServerStandIn.Execute(DataCubeLaufFixture.Db, "DROP PROCEDURE [GetProtocoll]"));
            // 2025-07: the DATETIME date columns are DATE now
            foreach (string spalte in new[] { "StammPersonal.GebDatum", "KontenblattSachkonten.BELEGDATUM", "OffenePostenDebitoren.NETTODATUM", "StammMandant.MandatBeginnAm", "KanzLeistungen.LeDatum" })
            {
                string[] t = spalte.Split('.');
                // Joining on user_type_id returns the column's declared type name.
                var typ = Zeilen("SELECT ty.name FROM sys.columns c JOIN sys.types ty ON c.user_type_id = ty.user_type_id WHERE c.object_id = OBJECT_ID('" + t[0] + "') AND c.name = '" + t[1] + "'");
                // The last argument makes the comparison ignore case.
                Assert.Equal("date", Convert.ToString(typ[0][0]), true);
            }
            // a second start finds the cube current and leaves it as it is
            Assert.Equal(0, TelroVo.DataCube.JobServer.Program.Main(new[] { DataCubeLaufFixture.ProfilSchreiben(new Faktoren()) }));
            // Still only the two clients of the first start, so the second start added none.
            Assert.Equal(2, Zeilen("SELECT 1 FROM StammMandant").Count);
        }

        [Fact]
        public void Kontenstammdaten_Sachkonten_Debitoren_Kreditoren()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            gallaNex.Get_Sachkonten(faktoren);
            gallaNex.Get_Unterkonten(faktoren);
            gallaNex.Get_Debitoren(faktoren);
            gallaNex.Get_Kreditoren(faktoren);
            gallaNex.Get_Steuerschluessel(faktoren);
            gallaNex.Get_Zahlungskonditionen(faktoren);

            var sach = Zeilen("SELECT KONTO, BEZEICHNUNG, Konto_KurzBez, WjId FROM StammSachkonten ORDER BY KONTO");
            // Three accounts, sorted by KONTO. The short label joins account number and name with
            // " - ".
            Assert.Equal(3, sach.Count);
            Assert.Equal("Erlöse 19 % USt", sach[2][1]);
            Assert.Equal("1200 - Bank", sach[0][2]);
            Assert.EndsWith("_1000_01.01.2024-31.12.2024", Convert.ToString(sach[0][3]));
            var deb = Zeilen("SELECT KONTO, KURZBEZ, ORT, IBAN1 FROM StammDebitoren");
            Assert.Single(deb);
            Assert.Equal("Hamburg", deb[0][2]);
            Assert.Equal("DE02120300000000202051", deb[0][3]);
            Assert.Equal("Lieferant B AG", Zeilen("SELECT BEZEICHNUNG FROM StammKreditoren")[0][0]);
            var steuer = Zeilen("SELECT Nummer, Nr_Bezeichnung, Prozentsatz, KontoSteuer, UStVAKezi FROM SteuerSL");
            Assert.Equal("9 - USt 19 %", steuer[0][1]);
            // Compared to three decimals, since the rate is read as a floating value.
            Assert.Equal(19.0, Convert.ToDouble(steuer[0][2]), 3);
            Assert.Equal("3806", Convert.ToString(steuer[0][3]));
            var zahlung = Zeilen("SELECT Nummer, NettoTage, SkontoProzent1, SkontoTage1 FROM Zahlungskonditionen");
            // Converting every field to double makes the check independent of column types:
            // condition 1, 30 days net, 2 % discount within 14 days.
            Assert.Equal(new[] { 1.0, 30.0, 2.0, 14.0 }, Array.ConvertAll(zahlung[0], Convert.ToDouble));
        }

        [Fact]
        public void Kontenblaetter_Salden_offene_und_ausgezifferte_Posten()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            gallaNex.Get_Konten_Sachkonten(faktoren);
            gallaNex.Get_Konten_Debitoren(faktoren);
            gallaNex.Get_SaldenlisteSachkonten(faktoren);
            gallaNex.Get_SaldenlisteDebitoren(faktoren);
            gallaNex.Get_Op_Debitoren(faktoren);
            gallaNex.Get_Op_Kreditoren(faktoren);
            gallaNex.Get_Ausgezifferte_Debitoren(faktoren);
            gallaNex.Get_Ausgezifferte_Kreditoren(faktoren);

            // the sheet of 8400 holds both postings from the counter side, amounts negated
            var blatt = Zeilen("SELECT KONTO, GEGENKONTO, BETRAG, BELEGDATUM FROM KontenblattSachkonten ORDER BY KONTO, BELEGDATUM");
            Assert.Equal(5, blatt.Count);
            Assert.Equal(-40.0, Convert.ToDouble(blatt[1][2]), 3);
            Assert.Equal(-238.0, Convert.ToDouble(blatt[4][2]), 3);
            Assert.Equal("10000", Convert.ToString(blatt[4][1]));
            Assert.Single(Zeilen("SELECT 1 FROM KontenblattDebitoren WHERE KONTO = '10000'"));
            // opening balance 1000, debit 119 in period 1, credit 50 in period 2
            var saldo = Zeilen("SELECT EBSaldo, JVKZSoll, JVKZHaben, EndSaldo, Soll01, Haben02 FROM SaldenSachkonten WHERE KONTO = '1200'");
            // The end balance is opening balance plus debit minus credit: 1000 + 119 - 50 = 1069.
            Assert.Equal(new[] { 1000.0, 119.0, 50.0, 1069.0, 119.0, 50.0 }, Array.ConvertAll(saldo[0], Convert.ToDouble));
            var op = Zeilen("SELECT KONTO, BELEGNUMMER1, BETRAG, NETTODATUM FROM OffenePostenDebitoren");
            Assert.Single(op);
            Assert.Equal(new DateTime(2024, 3, 1), Convert.ToDateTime(op[0][3]));
            Assert.Empty(Zeilen("SELECT 1 FROM OffenePostenKreditoren"));
            Assert.Empty(Zeilen("SELECT 1 FROM AusgeziffertePostenDebitoren"));
            var ausgeziffert = Zeilen("SELECT KONTO, BELEGNUMMER1, BETRAG, Auszifferungsdatum FROM AusgeziffertePostenKreditoren");
            Assert.Equal("E7", ausgeziffert[0][1]);
            Assert.Equal(new DateTime(2024, 1, 31), Convert.ToDateTime(ausgeziffert[0][3]));
        }

        [Fact]
        public void Kostenrechnung_Stamm_Bewegungen_und_Plan()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            // A fresh temporary folder for the cost loaders. The recursive delete below throws if
            // no loader created it.
            faktoren.Path_AddisonData = Path.Combine(Path.GetTempPath(), "DataCubeKost" + Guid.NewGuid().ToString("N"));
            gallaNex.Get_Kost1_Stamm(faktoren);
            gallaNex.Get_Kost2_Stamm(faktoren);
            gallaNex.Get_Kost1_Bewegung(faktoren);
            gallaNex.Get_Kost1_Plan(faktoren);
            gallaNex.Get_Kost2_Bewegung(faktoren);
            Directory.Delete(faktoren.Path_AddisonData, true);

            // the cost posting of 05.03.2024 on 4930 with cost centre 100 and cost unit 500
            var bewegung = Zeilen("SELECT KstNr, Kostenart, KontoBezeichnung, BELEGNR, BETRAG, PeriodeDatum FROM Kost1Bewegung");
            Assert.Single(bewegung);
            // Take(5) leaves out the period date. The invariant culture renders the amount 40 the
            // same on any machine.
            Assert.Equal(new object[] { "100", "4930", "Bürobedarf", "K3", "40" }, Array.ConvertAll(bewegung[0].Take(5).ToArray(), v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)));
            Assert.Equal(new DateTime(2024, 3, 1), Convert.ToDateTime(bewegung[0][5]));
            Assert.Equal(500L, Convert.ToInt64(Zeilen("SELECT KstNr FROM Kost2Bewegung")[0][0]));
            // plan 50 against 40 actual in March
            var plan = Zeilen("SELECT KstNr, Kostenart, BETRAG_Ist, BETRAG_Plan FROM Kost1Plan");
            // Cost centre 100, cost type 4930, actual 40 and plan 50.
            Assert.Equal(new[] { 100.0, 4930.0, 40.0, 50.0 }, Array.ConvertAll(plan[0], Convert.ToDouble));

            Assert.Equal("Verwaltung", Convert.ToString(Zeilen("SELECT Bezeichnung FROM StammKost1 WHERE Mandant = 1000")[0][0]).Trim());
            Assert.Equal("Projekt X", Convert.ToString(Zeilen("SELECT Bezeichnung FROM StammKost2 WHERE Mandant = 1000")[0][0]).Trim());
            Assert.Equal("Ja", Zeilen("SELECT Has_Kost1 FROM StammMandant WHERE Mandant = 1000")[0][0]);
        }

        [Fact]
        public void Lohn_Personal_Konten_Status_Lohnarten_Kassen_Bewegungen()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            gallaNex.Get_Lohn_Personalstamm(faktoren);
            gallaNex.Get_Lohn_Lohnkonten(faktoren);
            gallaNex.Get_Lohn_LohnStatus(faktoren);
            gallaNex.Get_Lohn_LohnArten(faktoren);
            gallaNex.Get_Lohn_KrankenKassen(faktoren);
            gallaNex.Get_Lohn_Bewegungen(faktoren);

            var personal = Zeilen("SELECT PersNummer, GebDatum, Ort FROM StammPersonal WHERE Mandant = 1000");
            Assert.Single(personal);
            Assert.Equal(new DateTime(1980, 5, 17), Convert.ToDateTime(personal[0][1]));
            // Client 1000 has twelve rows each in its payroll accounts and its payroll states.
            Assert.Equal(12, Zeilen("SELECT 1 FROM LohnKonten WHERE Mandant = 1000").Count);
            Assert.Equal(12, Zeilen("SELECT 1 FROM LohnStatus WHERE Mandant = 1000").Count);
            var lohnart = Zeilen("SELECT Nummer, Nr_Bezeichnung, Sachkonto, AbrufBetrag FROM LohnLohnarten");
            Assert.Equal("100 - Gehalt", lohnart[0][1]);
            Assert.Equal(4120L, Convert.ToInt64(lohnart[0][2]));
            var kasse = Zeilen("SELECT Betriebsnummer, Name1, Ort FROM LohnKrankenkassen");
            Assert.Equal(new object[] { "01234567", "AOK Test", "Berlin" }, Array.ConvertAll(kasse[0], Convert.ToString));
            var bewegung = Zeilen("SELECT LohnartenNummer, Nr_Bezeichnung, Herkunft_Bezeichnung, Betrag, Kostenstelle FROM LohnBewegungen WHERE Mandant = 1000");
            Assert.Single(bewegung);
            // Invariant strings, so the amount 3000 reads the same under any culture.
            Assert.Equal(new object[] { "100", "100 - Gehalt", "persLA", "3000", "100" }, Array.ConvertAll(bewegung[0], v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)));
        }

        [Fact]
        public void Bilanzbericht_je_Konto()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            gallaNex.Get_Report_Bilanz(faktoren);

            var bilanz = Zeilen("SELECT Konto, ReportValue FROM BilanzGuv ORDER BY Konto");
            Assert.Equal(3, bilanz.Count);
            // 1069 matches the end balance of account 1200 checked in the balance-list test.
            Assert.Equal(1069.0, Convert.ToDouble(bilanz[0][1]), 3);
            Assert.Equal(-100.0, Convert.ToDouble(bilanz[2][1]), 3);
        }

        [Fact]
        public void Controlling_Kostkreise_Kostenstellen_Kostenarten_Alternativplaene()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            // the start's Datenbank_Aktualisieren built the controlling tables
            // the host's INI switch [DataCube] Controlling=1 in AddisonDebug.ini of its ZMIS folder, read through Addison.Configuration.dll
            const string schluessel = @"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations";
            string zmis = Path.Combine(Path.GetTempPath(), "DataCubeControlling" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(zmis);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Addison.Configuration.dll"), Path.Combine(zmis, "Addison.Configuration.dll"));
            File.WriteAllText(Path.Combine(zmis, "AddisonDebug.ini"), "[DataCube]\r\nControlling=1\r\n");
            // The previous value, or null if there was none, is kept for the finally block.
            object altZmis = Microsoft.Win32.Registry.GetValue(schluessel, "ZMIS", null);
            Microsoft.Win32.Registry.SetValue(schluessel, "ZMIS", zmis);
            try
            {
                // the run's controlling stages, just behind its gate (profile and host licence)
                TelroVo.DataCube.JobServer.Program.Controlling_Laden(gallaNex, faktoren);
            }
            finally
            {
                // Restores the earlier value, or removes the one this test added. OpenSubKey
                // yields null for a missing key, and DeleteValue with false ignores a missing
                // value.
                if (altZmis != null) Microsoft.Win32.Registry.SetValue(schluessel, "ZMIS", altZmis);
                else using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", true)) key?.DeleteValue("ZMIS", false);
                Directory.Delete(zmis, true);
            }

            // circle 1 = cost centres, 2 = cost units; both last posted in March 2024; client 2000 has its own, unposted
            var kreise = Zeilen("SELECT Mandant, Kostkreis, Bezeichnung, AbgerechnetMonat FROM ControllingKostkreise ORDER BY Mandant, Kostkreis");
            // Convert.ToString makes the check independent of column types; the month is written
            // year, dash, month.
            Assert.Equal(new object[] { "1000", "1", "Kostenstellen", "2024-03" }, Array.ConvertAll(kreise[0], Convert.ToString));
            Assert.Equal(new object[] { "1000", "2", "Kostenträger", "2024-03" }, Array.ConvertAll(kreise[1], Convert.ToString));
            // Client 2000's circle has no posting month, so it reads back as an empty string.
            Assert.Equal(new object[] { "2000", "1", "Kostenstellen", "" }, Array.ConvertAll(kreise[2], Convert.ToString));
            var stellen = Zeilen("SELECT Nummer, Bezeichnung, Typ FROM ControllingKostenstellen ORDER BY Nummer");
            Assert.Equal(new object[] { "100", "Verwaltung", "Kostenstelle" }, Array.ConvertAll(stellen[0], Convert.ToString));
            Assert.Equal(new object[] { "500", "Projekt X", "Kostenträger" }, Array.ConvertAll(stellen[1], Convert.ToString));
            var arten = Zeilen("SELECT Nummer, Bezeichnung FROM ControllingKostenarten");
            Assert.Equal(new object[] { "4930", "Bürobedarf" }, Array.ConvertAll(Assert.Single(arten), Convert.ToString));
            // IST, PLAN, Planfortschreibung, plan variant 5 (sort 8, the IPS of Plan), then the four forecast states
            var plaene = Zeilen("SELECT Nummer, Bezeichnung, SortReihenfolge, IPS, Alternativplan FROM ControllingAlternativplaene WHERE Mandant = 1000 ORDER BY SortReihenfolge");
            // Sort orders: the three base plans, then the plan variant at 8, then the four
            // forecast states 34 to 37.
            Assert.Equal(new[] { 1L, 2L, 3L, 8L, 34L, 35L, 36L, 37L }, plaene.Select(z => Convert.ToInt64(z[2])).ToArray());
            Assert.Equal(new object[] { "5", "Budget knapp", "8", "2", "5" }, Array.ConvertAll(plaene[3], Convert.ToString));
            // IPS per row: the variant at index 3 carries 2, the IPS of PLAN. The others run 1 to
            // 3 and 4 to 7.
            Assert.Equal(new[] { 1L, 2L, 3L, 2L, 4L, 5L, 6L, 7L }, plaene.Select(z => Convert.ToInt64(z[3])).ToArray());
        }
    }
}
