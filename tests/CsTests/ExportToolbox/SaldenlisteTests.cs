/*
 * Runs the debtor balance list from start to finish. ADDISON_DATEN points at the test data shipped
 * with the tests, Steuerung connects and fetches the balances for client 2000's 2024 fiscal year,
 * and Standard.DoExport writes them as CSV into a temporary folder. The test then checks the
 * header, the single data row and the export counter, and the finally block restores the variable
 * and deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.ExportToolbox.Ausgabe;
using TelroVo.Toolbox.ExportToolbox.Synomex;
using Xunit;

namespace CsTests.ExportToolbox
{
    public class SaldenlisteTests
    {
        /// <summary>
        /// The debtor balance list: sign-in with the configured user, the client's fiscal year,
        /// GetSaldenDebitoren and the standard CSV output (cp1252) under Mandant/JahrVon-JahrBis.
        /// </summary>
        [Fact]
        public void SaldenlisteDebitorenWirdAlsCsvGeschrieben()
        {
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            string ziel = Path.Combine(Path.GetTempPath(), "ExportToolbox_" + Guid.NewGuid().ToString("N"));
            try
            {
                // The JSON file is read from the test output directory, below
                // TestData/ExportToolbox.
                Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ExportToolbox", "AddisonDaten.json"));
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });
                // Each entry of the client selection joins the client number and the short name
                // with " | ".
                Assert.Equal(new[] { "2000 | Beispiel" }, steuerung.ListMandantenauswahl);

                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31), PathExport = ziel, ZeichenSatz = "0", OptExportCsv = true };
                new Standard().DoExport(faktoren, steuerung.GetSaldenDebitoren(faktoren));

                // The export puts the file below the target folder, in a folder for the client and
                // a folder for the year range in dd.MM.yyyy form.
                string[] zeilen = File.ReadAllLines(Path.Combine(ziel, "2000", "01.01.2024-31.12.2024", "2000_Saldenliste_Debitoren.csv"), Encoding.GetEncoding(1252));
                // A header line and exactly one data line.
                Assert.Equal(2, zeilen.Length);
                Assert.StartsWith("Mandant;Wirtschaftsjahr;Exportdatum;KONTO;BEZEICHNUNG;BUCHUNGSKREIS;EbSaldo;JvkzSoll;JvkZHaben;EndSaldo;KontenArt;Soll01;Haben01;", zeilen[0]);
                // A plain split on ';' works here because none of the expected values contains the
                // delimiter.
                string[] felder = zeilen[1].Split(';');
                // the account without postings is left out; AB, year totals, end balance, periods 1..3
                Assert.Equal(new[] { "2000", "01.01.2024-31.12.2024" }, felder.Take(2));
                // Skip(3) leaves out Mandant, Wirtschaftsjahr and Exportdatum, which changes on
                // every run. The figures add up: end balance 338,5 = opening 100,5 + debit 357 -
                // credit 119. Debit 357 is the sum of period debits 119 + 0 + 238, and credit 119
                // is the sum of period credits 0 + 119 + 0.
                Assert.Equal(new[] { "10000", "Kunde Müller", "0", "100,5", "357", "119", "338,5", "D", "119", "0", "0", "119", "238", "0" }, felder.Skip(3).Take(14));
                // The export counter matches the single data row.
                Assert.Equal(1L, faktoren.AnzahlSaldenlisteDebitoren);
            }
            finally
            {
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                // A recursive delete, because the export creates nested client and year folders.
                if (Directory.Exists(ziel)) Directory.Delete(ziel, true);
            }
        }
    }
}
