/*
 * Tests the Synomex export layer. Most tests point ADDISON_DATEN at the shipped JSON test data or
 * at an edited temporary copy, connect a Steuerung, run one export path and inspect the files
 * written under a temporary folder. The finally blocks restore the environment variable, the
 * thread culture and the static SEPA mandate dictionary, because all of these outlive the test.
 * The cases cover culture-dependent number output, the skip list, the column layout and quoting of
 * the 2513575 Choice files, the SEPA mandate lookup, and error reporting when the output file is
 * locked. ErsteZeileMitKopf parses the quoted CSV files, and Direktausgaben maps file-name parts
 * to the Steuerung calls for the theory.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using TelroVo.Toolbox.ExportToolbox.Synomex;
using Xunit;

namespace CsTests.ExportToolbox
{
    public class SynomexTests
    {
        /// <summary>
        /// The path is rebuilt on each access. Tests that need other data copy this file and change
        /// it, rather than editing it in place.
        /// </summary>
        private static string Daten => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ExportToolbox", "AddisonDaten.json");

        /// <summary>
        /// Under a month-first culture with slashes in its dates (en-US) the settings object is
        /// built and the direct debtor balance list with a timestamp in its file name is written.
        /// </summary>
        [Fact]
        public void SaldenlisteDebitorenDirektMitZeitstempelUnterEnglischerKultur()
        {
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            // The culture is kept because it belongs to the thread and would otherwise carry over
            // to later tests on the same thread.
            CultureInfo kultur = Thread.CurrentThread.CurrentCulture;
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                Environment.SetEnvironmentVariable("ADDISON_DATEN", Daten);
                // en-US writes decimals with a point and dates as M/d/yyyy with slashes.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });

                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel, OptExportCsv = true, OptDirektAusgabeJa = true, OptTimestampYes = true };
                // The returned list is not used. With OptDirektAusgabeJa the file is already
                // written during this call.
                steuerung.GetSaldenDebitoren(faktoren);

                // The timestamp makes the exact file name unknown, so the test searches every
                // subfolder and expects exactly one file.
                string[] dateien = Directory.GetFiles(ziel, "*", SearchOption.AllDirectories);
                Assert.Single(dateien);
                Assert.StartsWith("2000_Direkt_Saldenliste_Debitoren_", Path.GetFileName(dateien[0]));
                string[] zeilen = File.ReadAllLines(dateien[0], Encoding.Default);
                Assert.Equal(2, zeilen.Length);
                // The same figures as in the German balance list, but 100.5 and 338.5 are written
                // with a decimal point because of the en-US culture.
                Assert.Equal(new[] { "10000", "Kunde Müller", "0", "100.5", "357", "119", "338.5", "D", "119", "0", "0", "119", "238", "0" }, zeilen[1].Split(';').Skip(3).Take(14));
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = kultur;
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// The skip list: a client folder without Skipkonten.csv gives an empty list, and an
        /// account listed twice is skipped once the list is read.
        /// </summary>
        [Fact]
        public void SkipkontenOhneDateiUndMitDoppelterZeile()
        {
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            // Random.Next(20000) returns 0 to 19999, so the client number falls between 70000 and
            // 89999. This keeps the config folder apart from other clients and other runs.
            int mandant = 70000 + new Random().Next(20000);
            string daten = Path.Combine(Path.GetTempPath(), "AddisonDaten_" + Guid.NewGuid().ToString("N") + ".json");
            // The skip list is looked up in a per-client folder under Config/Exporttoolbox beside
            // the running executable.
            string ordner = Path.Combine(Application.StartupPath, "Config", "Exporttoolbox", mandant.ToString());
            try
            {
                // The client number in the copied data is changed so that it matches the config
                // folder.
                File.WriteAllText(daten, File.ReadAllText(Daten).Replace("\"Nummer\": 2000", "\"Nummer\": " + mandant));
                Environment.SetEnvironmentVariable("ADDISON_DATEN", daten);
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });
                Faktoren faktoren = new Faktoren { MandantNummer = mandant, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), ChkSkipSaldenlisten = true };

                // The folder exists but has no Skipkonten.csv, which is the first case to check.
                Directory.CreateDirectory(ordner);
                // The call fills steuerung.dictSkipkonten, which is what both assertions read.
                faktoren.GetSkipKonten(steuerung, faktoren);
                Assert.Empty(steuerung.dictSkipkonten);

                // The same account is listed twice. A single key afterwards shows the duplicate
                // was merged and did not stop the read.
                File.WriteAllLines(Path.Combine(ordner, "Skipkonten.csv"), new[] { "10000", "10000" });
                faktoren.GetSkipKonten(steuerung, faktoren);
                Assert.Equal(new[] { "10000" }, steuerung.dictSkipkonten.Keys);
                // Account 10000 is the only debtor that otherwise appears in the balance list, so
                // skipping it leaves no rows.
                List<IDataItem> zeilen = steuerung.GetSaldenDebitoren(faktoren);
                Assert.Empty(zeilen);
            }
            finally
            {
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                // The config folder is removed so that no later run reads this skip list.
                if (Directory.Exists(ordner)) Directory.Delete(ordner, true);
                File.Delete(daten);
            }
        }

        /// <summary>
        /// The open-item file of the individual export 2513575 has as many columns in its header
        /// as in its data lines.
        /// </summary>
        [Fact]
        public void ChoiceOffenePostenKopfUndZeileGleichVieleSpalten()
        {
            // No ADDISON data is needed: the open item is built in memory and passed straight to
            // SchreibenDateien.
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel };
                IndvADD2513575_Choice_OffenePosten posten = new IndvADD2513575_Choice_OffenePosten { Mandant = "2000", Konto = "10000", Kurzbezeichnung = "Kunde Müller", Betrag = "119,00", OPID = "1" };
                new IndvADD2513575_Choice().SchreibenDateien(faktoren, new List<IndvADD2513575_Choice_OffenePosten> { posten }, "OffenePosten");

                // Single() also requires that exactly one file was written.
                string[] zeilen = File.ReadAllLines(Directory.GetFiles(ziel, "*", SearchOption.AllDirectories).Single(), Encoding.UTF8);
                Assert.Equal(2, zeilen.Length);
                // A plain split is enough here because no field of this item contains ';'.
                Assert.Equal(zeilen[1].Split(';').Length, zeilen[0].Split(';').Length);
                // OP-ID is the last column in both the header and the data line.
                Assert.Equal("OP-ID", zeilen[0].Split(';').Last());
                Assert.Equal("1", zeilen[1].Split(';').Last());
            }
            finally
            {
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// A short name and a posting text that hold the delimiter stay one column each in the
        /// open-item file of the individual export 2513575.
        /// </summary>
        [Fact]
        public void ChoiceOffenePostenTexteMitTrennzeichen()
        {
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel };
                // Both the short name and the text contain "; ", which would split them into extra
                // columns if they were not quoted.
                IndvADD2513575_Choice_OffenePosten posten = new IndvADD2513575_Choice_OffenePosten { Mandant = "2000", Konto = "10000", Kurzbezeichnung = "Müller; Söhne", Betrag = "119,00", Text = "Rechnung 1; 2", OPID = "1" };
                new IndvADD2513575_Choice().SchreibenDateien(faktoren, new List<IndvADD2513575_Choice_OffenePosten> { posten }, "OffenePosten");

                string[] felder = ErsteZeileMitKopf(Directory.GetFiles(ziel, "*", SearchOption.AllDirectories).Single());
                Assert.Equal(new[] { "2000", "10000", "Müller; Söhne" }, felder.Take(3));
                // Columns 9 to 11: the amount, an empty column, and then the text whole.
                Assert.Equal(new[] { "119,00", "", "Rechnung 1; 2" }, felder.Skip(8).Take(3));
                Assert.Equal("1", felder.Last());
            }
            finally
            {
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// Document numbers and a posting text with quote characters stay whole, each in its own
        /// column, in the open-item file of the individual export 2513575.
        /// </summary>
        [Fact]
        public void ChoiceOffenePostenTexteMitAnfuehrungszeichen()
        {
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel };
                // BelegNr2 has quote characters at both ends, and BelegNr1 and the text each hold
                // quote characters inside.
                IndvADD2513575_Choice_OffenePosten posten = new IndvADD2513575_Choice_OffenePosten { Mandant = "2000", Konto = "10000", BelegNr1 = "R\"17", BelegNr2 = "\"A\"", Betrag = "119,00", Text = "Lieferung \"Express\"; Teil 2", OPID = "1" };
                new IndvADD2513575_Choice().SchreibenDateien(faktoren, new List<IndvADD2513575_Choice_OffenePosten> { posten }, "OffenePosten");

                string[] felder = ErsteZeileMitKopf(Directory.GetFiles(ziel, "*", SearchOption.AllDirectories).Single());
                // Columns 5 and 6 give back both document numbers with their quote characters
                // unchanged.
                Assert.Equal(new[] { "R\"17", "\"A\"" }, felder.Skip(4).Take(2));
                Assert.Equal(new[] { "119,00", "", "Lieferung \"Express\"; Teil 2" }, felder.Skip(8).Take(3));
                Assert.Equal("1", felder.Last());
            }
            finally
            {
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// A posting whose document numbers and text hold quote characters: the posting file of
        /// the individual export 2513575 gives each back whole in its own column.
        /// </summary>
        [Fact]
        public void ChoiceBuchungTexteMitAnfuehrungszeichen()
        {
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel };
                RwKontenblatt zeile = new RwKontenblatt { m_Konto = "1200", m_BelegNr = "R\"17", m_BelegNr2 = "\"A\"", m_Buchungstext = "Lieferung \"Express\"; Teil 2" };
                // the posting row and the file writer are internal to the export
                Type typ = typeof(IndvADD2513575_Choice).Assembly.GetType("TelroVo.Toolbox.ExportToolbox.Synomex.IndvADD2513575_Choice_Buchung");
                // The element type cannot be named in code, so the List<T> is built by reflection
                // and filled through the non-generic IList.
                IList buchungen = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(typ));
                // Activator.CreateInstance binds these values by position to a public constructor
                // of the row type. If the argument list does not fit any constructor, it throws
                // MissingMethodException.
                buchungen.Add(Activator.CreateInstance(typ, zeile, 0m, null, 0m, 2000, 0, new List<IndvADD2513575_Choice_CustomerSettings>(), new RwFibuWJ(), null, DateTime.Now));
                // schreibenBuchungen is a non-public instance method, so it is looked up with
                // these binding flags. Any exception it throws arrives wrapped in a
                // TargetInvocationException.
                typeof(IndvADD2513575_Choice).GetMethod("schreibenBuchungen", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(new IndvADD2513575_Choice(), new object[] { faktoren, buchungen, "Kontenblaetter", null, null });

                string[] felder = ErsteZeileMitKopf(Directory.GetFiles(ziel, "*", SearchOption.AllDirectories).Single());
                // Columns 7 to 15 run from the first document number to the second. The text sits
                // in between, and the empty and zero columns come from the unset fields of the
                // row.
                Assert.Equal(new[] { "R\"17", "", "", "0", "Lieferung \"Express\"; Teil 2", "", "", "0", "\"A\"" }, felder.Skip(6).Take(9));
            }
            finally
            {
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// The individual export 2513575 run on a customer whose short name holds the delimiter:
        /// the short name stays one column in the customer master file.
        /// </summary>
        [Fact]
        public void ChoiceStammDebitorenKurzbezeichnungMitTrennzeichen()
        {
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                // The folder is created first because the edited data file is stored inside it, so
                // the finally block removes both together.
                Directory.CreateDirectory(ziel);
                string daten = Path.Combine(ziel, "AddisonDaten.json");
                // Only the debtor's short name changes; it now contains the delimiter.
                File.WriteAllText(daten, File.ReadAllText(Daten).Replace("\"Kunde Müller\"", "\"Müller; Söhne\""));
                Environment.SetEnvironmentVariable("ADDISON_DATEN", daten);
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });

                // Runs the whole individual export with an empty Parameter. Several files may be
                // written, and the test reads only the customer master file.
                steuerung.Get_Indv_2513575_Choice(new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel }, new Parameter());

                // The name pattern picks the customer master file out of the files written.
                string[] felder = ErsteZeileMitKopf(Directory.GetFiles(ziel, "*_Stamm_Debitoren_*", SearchOption.AllDirectories).Single());
                Assert.Equal(new[] { "2000", "10000", "Müller; Söhne" }, felder.Take(3));
            }
            finally
            {
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// The SEPA mandate export of 5010264 on a debtor at 10000000, where its search starts,
        /// with a direct-debit payment type and an IBAN whose mandate the client holds: the
        /// debtor's mandate is exported.
        /// </summary>
        [Fact]
        public void SepaMandatDesDebitorsAmSuchbeginn()
        {
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            string daten = Path.Combine(Path.GetTempPath(), "AddisonDaten_" + Guid.NewGuid().ToString("N") + ".json");
            try
            {
                // Adds a second debtor, 10000000, after the entry that ends in an empty Salden
                // list. It has a direct-debit payment type and one IBAN.
                File.WriteAllText(daten, File.ReadAllText(Daten).Replace("\"Salden\": [] }", "\"Salden\": [] }, { \"KontoNr\": \"10000000\", \"Kurzbezeichnung\": \"Kunde Lastschrift\", \"Personenkonto\": { \"Zahlungsart\": \"Einzugsermächtigung\", \"IBAN\": [ \"DE02120300000000202051\" ] } }"));
                Environment.SetEnvironmentVariable("ADDISON_DATEN", daten);
                // The static dictionary is shared across tests. It registers one mandate for
                // client 2000 with the same IBAN and a signing date, and the finally block removes
                // it again.
                AddSEPAMandatVerwaltung.MandateJeMandant[2000] = new List<AddSEPAMandat> { new AddSEPAMandat { IBAN = "DE02120300000000202051", Unterschriftsdatum = new DateTime(2024, 2, 1) } };
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });

                List<IDataItem> mandate = steuerung.getSEPAMandate(new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31) });

                // Assert.Single and Assert.IsType return the element, so the one mandate found can
                // be read as its concrete type.
                IndvADD5010264_SepaMandate mandat = Assert.IsType<IndvADD5010264_SepaMandate>(Assert.Single(mandate));
                // The signing date is compared as ToShortDateString, so the current culture
                // decides the expected format.
                Assert.Equal(new[] { "10000000", "DE02120300000000202051", "Ja", new DateTime(2024, 2, 1).ToShortDateString() }, new[] { mandat.Debitorennummer, mandat.IBAN, mandat.SEPA, mandat.gueltig_ab });
            }
            finally
            {
                AddSEPAMandatVerwaltung.MandateJeMandant.Remove(2000);
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                File.Delete(daten);
            }
        }

        /// <summary>
        /// The key is the file-name part of the direct output, and the value is the Steuerung call
        /// that writes that file. The theory uses the same key to build the name of the locked
        /// file.
        /// </summary>
        private static readonly Dictionary<string, Func<Steuerung, Faktoren, List<IDataItem>>> Direktausgaben = new Dictionary<string, Func<Steuerung, Faktoren, List<IDataItem>>>
        {
            { "Stamm_Kreditoren", (steuerung, faktoren) => steuerung.GetKreditoren(faktoren) },
            { "Stamm_Debitoren", (steuerung, faktoren) => steuerung.GetDebitoren(faktoren) },
            { "Saldenliste_Debitoren", (steuerung, faktoren) => steuerung.GetSaldenDebitoren(faktoren) },
            { "Saldenliste_Sachkonten", (steuerung, faktoren) => steuerung.GetSaldenSachkonten(faktoren) },
        };

        /// <summary>
        /// Direct output while another program holds the export file open without sharing: the
        /// write error is recorded for the class and thrown, instead of the rows being left out
        /// of an export that looks complete.
        /// </summary>
        [Theory]
        [InlineData("Stamm_Kreditoren", "AddKreditoren")]
        [InlineData("Stamm_Debitoren", "AddPersonenkonto")]
        [InlineData("Saldenliste_Debitoren", "AddSaldoDebitoren")]
        [InlineData("Saldenliste_Sachkonten", "AddSaldoSachkonten")]
        public void DirektausgabeInGesperrteDateiMeldetFehler(string datei, string klasse)
        {
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                Directory.CreateDirectory(ziel);
                string daten = Path.Combine(ziel, "AddisonDaten.json");
                // A creditor 70000 is inserted before the Sachkonten entry, so the creditor export
                // has a row to write.
                File.WriteAllText(daten, File.ReadAllText(Daten).Replace("\"Sachkonten\":", "\"Kreditoren\": [ { \"KontoNr\": \"70000\", \"Kurzbezeichnung\": \"Lieferant Schmidt\" } ], \"Sachkonten\":"));
                Environment.SetEnvironmentVariable("ADDISON_DATEN", daten);
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });
                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel, OptExportCsv = true, OptDirektAusgabeJa = true };

                // This must be the folder the direct output writes to, built with the same
                // culture-dependent short dates, or the lock would sit on a file the export never
                // opens.
                string pfad = Path.Combine(ziel, "2000", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                Directory.CreateDirectory(pfad);
                // FileShare.None makes every other attempt to open the file fail with an
                // IOException for as long as the using block holds it.
                using (new FileStream(Path.Combine(pfad, "2000_Direkt_" + datei + ".csv"), FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                {
                    // ThrowsAny also accepts types derived from IOException.
                    Assert.ThrowsAny<IOException>(() => Direktausgaben[datei](steuerung, faktoren));
                }
                // Exactly one exception was recorded, and its class name matches the one expected
                // for this file.
                Assert.Equal(new[] { klasse }, steuerung.Exceptions.Select(e => e.Klasse));
            }
            finally
            {
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }

        /// <summary>
        /// Reads a written file as quoted CSV: the first data row, once it has as many fields as
        /// the header.
        /// </summary>
        private static string[] ErsteZeileMitKopf(string datei)
        {
            // TextFieldParser handles quoted fields, including delimiters and quote characters
            // inside them, which a plain Split cannot do.
            using (var leser = new Microsoft.VisualBasic.FileIO.TextFieldParser(datei, Encoding.UTF8))
            {
                leser.SetDelimiters(";");
                leser.HasFieldsEnclosedInQuotes = true;
                // The header is read first, and its field count is the number every data row must
                // have.
                int spalten = leser.ReadFields().Length;
                // Only the first data row is read and returned.
                string[] felder = leser.ReadFields();
                Assert.Equal(spalten, felder.Length);
                return felder;
            }
        }
    }
}
