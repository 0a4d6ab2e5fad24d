/*
 * Tests the parameter layer without the cube database. Credential encoding is checked in Profile
 * and CSV splitting in Faktoren.PrepareData. The statements and fingerprint from
 * ControllingSchemaDefinition are checked, and so is the reading of profiles and ini files, which
 * depends on registry values and files under the user's application data folder. The registry and
 * profile tests change machine-wide and user-wide state. They capture the earlier values first and
 * put them back, or delete what they added, in finally blocks. Writing under HKEY_LOCAL_MACHINE
 * needs the rights to change that hive.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.DataCube.Parameter;
using Xunit;

namespace CsTests.DataCube
{
    public class DataCubeParameterTests
    {
        [Fact]
        public void Zugangsdaten_werden_geschuetzt_gespeichert_und_wieder_gelesen()
        {
            // The encoded form must carry a "DPAPI:" prefix and must not show the plain text; the
            // password mixes "$", an umlaut and ";" to show that these survive the round trip.
            string gespeichert = Profile.Base64Encode("Pa$$wört;1");
            Assert.StartsWith("DPAPI:", gespeichert);
            Assert.DoesNotContain("Pa$$", gespeichert);
            Assert.Equal("Pa$$wört;1", Profile.Base64Decode(gespeichert));
        }

        [Fact]
        public void Aeltere_Profilwerte_werden_weiter_gelesen()
        {
            // Base64Decode must accept EncodePortable output, and SecureStorage.Unprotect must
            // accept AesEncryption.Encrypt output.
            Assert.Equal("sa", Profile.Base64Decode(Profile.EncodePortable("sa")));
            Assert.Equal("geheim", SecureStorage.Unprotect(AesEncryption.Encrypt("geheim")));
            // Null encodes to null and an empty string decodes to an empty string, so absent
            // profile values pass through unchanged.
            Assert.Null(Profile.Base64Encode(null));
            Assert.Equal(string.Empty, Profile.Base64Decode(string.Empty));
        }

        [Fact]
        public void Csv_Export_wird_mit_Codepage_1252_und_Anfuehrungszeichen_zerlegt()
        {
            string ordner = Path.Combine(Path.GetTempPath(), "DataCubeCsv" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(ordner);
            string datei = Path.Combine(ordner, "datatablemitarbeiter.csv");
            // The sample is copied into a fresh folder because PrepareData writes a "-konvertiert"
            // file next to its input, which must not land in the output folder.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "DataCube", "datatablemitarbeiter.csv"), datei);
            try
            {
                // Each line comes back as a string array with the header as row 0, so three rows
                // mean the header plus two records.
                var zeilen = Faktoren.PrepareData(datei, new[] { ";" }, Encoding.GetEncoding(1252));
                Assert.Equal(3, zeilen.Count);
                Assert.Equal(new[] { "KanzleiNr", "Mitarbeiter", "Name" }, zeilen[0]);
                // the quoted field keeps its separator-free comma, umlauts come from cp1252
                Assert.Equal(new[] { "1", "Müller, Hans", "Bäcker" }, zeilen[1]);
                // German typographic quotes are dropped, an empty last field stays
                Assert.Equal(new[] { "2", "Losen", "" }, zeilen[2]);
                Assert.True(File.Exists(Path.Combine(ordner, "datatablemitarbeiter-konvertiert.csv")));
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Controlling_Schema_wird_je_Tabelle_geloescht_und_neu_angelegt()
        {
            // The statements come in pairs per table, a conditional DROP and then a CREATE, in the
            // order of Tabellen. Indices 0 and 1 belong to ControllingWerte, and index 3 is the
            // CREATE of the second table.
            var anweisungen = ControllingSchemaDefinition.BuildCreateStatements();
            Assert.Equal(ControllingSchemaDefinition.Tabellen.Length * 2, anweisungen.Count);
            Assert.Equal("IF OBJECT_ID('dbo.ControllingWerte', 'U') IS NOT NULL DROP TABLE dbo.[ControllingWerte];", anweisungen[0]);
            string werte = anweisungen[1];
            Assert.StartsWith("CREATE TABLE dbo.[ControllingWerte] (", werte);
            Assert.Contains("[Wert] FLOAT NOT NULL", werte);
            Assert.Contains("[Kostkreis] TINYINT NOT NULL", werte);
            Assert.Contains("PRIMARY KEY", werte);
            // Searching only the text after "PRIMARY KEY" makes each key column count only when it
            // sits in the key clause, not merely among the column definitions.
            foreach (string schluessel in new[] { "Mandant", "IPS", "Kostkreis", "Alternativplan", "KstNr", "KoANr", "PeriodeDatum" })
            {
                Assert.Contains("[" + schluessel + "]", werte.Substring(werte.IndexOf("PRIMARY KEY", StringComparison.Ordinal)));
            }
            string kostkreise = anweisungen[3];
            Assert.Contains("[Bezeichnung] VARCHAR(255) NOT NULL", kostkreise);
            Assert.Contains("[Exportdatum] DATETIME2(0) NOT NULL", kostkreise);
            // The second table must be created without any key clause.
            Assert.DoesNotContain("PRIMARY KEY", kostkreise);
        }

        [Fact]
        public void Controlling_Fingerabdruck_beschreibt_jede_Tabelle_und_bleibt_gleich()
        {
            // Computing it twice checks that the result depends only on the definitions and not on
            // anything that changes between calls.
            string fingerabdruck = ControllingSchemaDefinition.ComputeFingerprint();
            Assert.Equal(fingerabdruck, ControllingSchemaDefinition.ComputeFingerprint());
            foreach (var tabelle in ControllingSchemaDefinition.Tabellen)
            {
                Assert.Contains("TAB:" + tabelle.Name.ToLowerInvariant() + "\n", fingerabdruck);
            }
            // One line per column plus three per table, covering the table, key and compression
            // lines. For example, two tables with 5 and 4 columns give 9 + 2 × 3 = 15 non-empty
            // lines.
            int spalten = ControllingSchemaDefinition.Tabellen.Sum(t => t.Spalten.Length);
            int tabellen = ControllingSchemaDefinition.Tabellen.Length;
            // one line per table, per column, per key and per compression setting
            Assert.Equal(spalten + 3 * tabellen, fingerabdruck.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).Length);
            // A lowercase name is accepted, while ControllingBewegungen, despite the same prefix,
            // is rejected.
            Assert.True(ControllingSchemaDefinition.IstControllingTabelle("controllingkostenarten"));
            Assert.False(ControllingSchemaDefinition.IstControllingTabelle("ControllingBewegungen"));
        }

        [Fact]
        public void Automatik_Profil_ohne_Datenpfad_nimmt_den_Standardpfad_wie_Profil_Load()
        {
            // The ZMIS value under this key gives the base folder. Pointing it at a fresh temp
            // path makes the expected default data path known in advance.
            const string schluessel = @"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\DORRINEX\Setup\Destinations";
            string profilordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");
            string master = Path.Combine(profilordner, "DorrinexDataCube.json");
            bool masterNeu = !File.Exists(master);
            string zmis = Path.Combine(Path.GetTempPath(), "DataCubeZmis" + Guid.NewGuid().ToString("N"));
            string profil = Path.Combine(Path.GetTempPath(), "DataCubeProfil" + Guid.NewGuid().ToString("N") + ".json");
            // a profile as the generated standard.json: no data path
            File.WriteAllText(profil, "{\"ProfileFile\":\"standard.json\",\"SqlDbo\":\"\"}");
            Directory.CreateDirectory(profilordner);
            // A master file is written only when none exists, and only then deleted afterwards, so
            // an existing user setup is left as it was.
            if (masterNeu) File.WriteAllText(master, "{\"Master\":\"standard.json\"}");
            object altZmis = Microsoft.Win32.Registry.GetValue(schluessel, "ZMIS", null);
            Microsoft.Win32.Registry.SetValue(schluessel, "ZMIS", zmis);
            try
            {
                Faktoren faktoren = new Profile().Profil_Automatik(new Faktoren(), profil);

                // Expected default data path: ZMIS, then Daten, OfficeProfile and 5. Both the
                // returned Faktoren and the static Statics.Path_Addison_Data must carry it.
                string standard = Path.Combine(zmis, "Daten", "OfficeProfile", "5");
                Assert.Equal(new[] { standard, standard }, new[] { faktoren.Path_AddisonData, Statics.Path_Addison_Data });
            }
            finally
            {
                // Restores the earlier ZMIS value or removes the one the test added; OpenSubKey
                // returns null for a missing key, and DeleteValue with false does not throw when
                // the value is absent.
                if (altZmis != null) Microsoft.Win32.Registry.SetValue(schluessel, "ZMIS", altZmis);
                else using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\DORRINEX\Setup\Destinations", true)) key?.DeleteValue("ZMIS", false);
                if (masterNeu) File.Delete(master);
                File.Delete(profil);
            }
        }

        [Fact]
        public void Fehlende_Masterdatei_laesst_das_gespeicherte_Standardprofil_stehen()
        {
            string profilordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");
            string master = Path.Combine(profilordner, "DorrinexDataCube.json");
            string standard = Path.Combine(profilordner, "standard.json");
            Directory.CreateDirectory(profilordner);
            // Existing master and standard profile contents are captured, so the finally block can
            // restore them or delete files the test created.
            string altMaster = File.Exists(master) ? File.ReadAllText(master) : null;
            string altStandard = File.Exists(standard) ? File.ReadAllText(standard) : null;
            const string gespeichert = "{\"ProfileFile\":\"standard.json\",\"SqlServer\":\"SRV1\",\"SqlUser\":\"sa\"}";
            // File.Delete does not throw when the file is missing, so this works whether or not a
            // master existed.
            File.Delete(master);
            File.WriteAllText(standard, gespeichert);
            try
            {
                // Meldungen wraps the call and is disposed right after it. The stored
                // standard.json must stay byte for byte as written, and a master naming it must
                // appear.
                using (new Meldungen())
                    new Profile().Get_Profile_Dateien(new Profile());

                Assert.Equal(gespeichert, File.ReadAllText(standard));
                Assert.Equal("{\"Master\":\"standard.json\"}", File.ReadAllText(master));
            }
            finally
            {
                if (altMaster != null) File.WriteAllText(master, altMaster); else File.Delete(master);
                if (altStandard != null) File.WriteAllText(standard, altStandard); else File.Delete(standard);
            }
        }

        [Fact]
        public void ToMain_liest_jeden_ldb_Abschnitt_mit_seinen_eigenen_Werten()
        {
            const string schluessel = @"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations";
            string zmis = Path.Combine(Path.GetTempPath(), "DataCubeToMain" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(zmis);
            // an indented zmisdata line; the last section ends the file without a blank line
            File.WriteAllText(Path.Combine(zmis, "tomain.ini"), "[Allgemein]\r\n  zmisdata=D:\\zmis\r\n\r\n[ldb_StandardDB]\r\nserver=SRV1\r\ndatapath=$(zmisdata)\\Daten\r\n\r\n[ldb_Archiv]\r\ndatapath=E:\\Archiv");
            object altZmis = Microsoft.Win32.Registry.GetValue(schluessel, "ZMIS", null);
            Microsoft.Win32.Registry.SetValue(schluessel, "ZMIS", zmis);
            try
            {
                // List_ToMain is static, so it is reset first; otherwise sections from earlier
                // reads would appear in the comparison.
                Statics.List_ToMain = new System.Collections.Generic.List<ToMain>();
                new ToMain().Get_ToMain_Ini();
            }
            finally
            {
                if (altZmis != null) Microsoft.Win32.Registry.SetValue(schluessel, "ZMIS", altZmis);
                else using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", true)) key?.DeleteValue("ZMIS", false);
                Directory.Delete(zmis, true);
            }
            // Only the ldb_ sections are expected, in file order. $(zmisdata) takes the indented
            // [Allgemein] value, and the section without a server gives an empty Server. The
            // assertion sits after the finally block, so the registry and folder are already
            // restored when it fails.
            Assert.Equal(new[] { "[ldb_StandardDB]|SRV1|" + Path.Combine(@"D:\zmis", "Daten"), @"[ldb_Archiv]||E:\Archiv" },
                Statics.List_ToMain.Select(t => t.ToMainSection + "|" + t.Server + "|" + t.DataPath));
        }
    }
}
