using System.IO;
using System.Text;
using Xunit;
using static CsTests.Saldenabgleich.SaldenabgleichTests;

namespace CsTests.Saldenabgleich
{
    /// <summary>
    /// Saldenabgleich (with Saldenabgleich.Salden's Addison_Saldo): the balance list that matches
    /// the host in every account, read with a blank line, and compared against a short fiscal year.
    /// </summary>
    public class AddisonSaldoTests
    {
        private const string Gleich = "KONTO;BEZEICHNUNG;BUKR;AB;Saldo\r\n1200;\"Bank\";0;1000;1550\r\n4400;\"Erlöse 19%\";0;0;-2000\r\n8400;\"Erlöse 7%\";0;0;-300\r\n";
        private const string GleichPersonen = "10000;\"Kunde A\";0;100;150\r\n70000;\"Lieferant B\";0;-50;-150\r\n";

        /// <summary>A blank line in the list is passed over; the other rows are all read.</summary>
        [Fact]
        public void LeerzeileInDerSaldenlisteWirdUebergangen()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var unterordner = Directory.CreateDirectory(Path.Combine(ordner.Pfad, "leer")).FullName;
                File.WriteAllText(Path.Combine(unterordner, "Saldenliste.csv"), Gleich + "\r\n" + GleichPersonen, Encoding.GetEncoding(1252));
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, unterordner);

                Assert.Equal(5, Zeilen(form, "gridControl_Toolbox_Alle").Count);
                Assert.Equal(new[] { "Keine Differenzen vorhanden" }, meldungen.Texte);
                form.Close();
            }
        }

        /// <summary>An empty opening balance in the list is read as 0, and the list is compared.</summary>
        [Fact]
        public void LeererSaldoInDerSaldenlisteGiltAlsNull()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var unterordner = Directory.CreateDirectory(Path.Combine(ordner.Pfad, "leerfeld")).FullName;
                File.WriteAllText(Path.Combine(unterordner, "Saldenliste.csv"), Gleich.Replace(";0;0;-2000", ";0;;-2000") + GleichPersonen, Encoding.GetEncoding(1252));
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, unterordner);

                Assert.Equal("4400;Erlöse 19%;0,00;-2.000,00", Zeilen(form, "gridControl_Toolbox_Alle")[1]);
                Assert.Equal(new[] { "Keine Differenzen vorhanden" }, meldungen.Texte);
                form.Close();
            }
        }

        /// <summary>
        /// The client changed to the calendar year: 16.01.2023-15.01.2024, then the short year
        /// 16.01.2024-31.12.2024. The ledger accounts of the short year are compared, as the
        /// debtors and creditors are.
        /// </summary>
        [Fact]
        public void RumpfwirtschaftsjahrVergleichtDieSachkontenDesGewaehltenJahres()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                string daten = Path.Combine(ordner.Pfad, "AddisonDaten.json");
                string json = File.ReadAllText(daten, Encoding.UTF8)
                    .Replace("\"Beginn\": \"2023-01-01\", \"Ende\": \"2023-12-31\"", "\"Beginn\": \"2023-01-16\", \"Ende\": \"2024-01-15\"");
                int i = json.IndexOf("\"Beginn\": \"2024-01-01\"");
                File.WriteAllText(daten, json.Substring(0, i) + "\"Beginn\": \"2024-01-16\"" + json.Substring(i + "\"Beginn\": \"2024-01-01\"".Length), Encoding.UTF8);
                var unterordner = Directory.CreateDirectory(Path.Combine(ordner.Pfad, "rumpf")).FullName;
                File.WriteAllText(Path.Combine(unterordner, "Saldenliste.csv"), Gleich + GleichPersonen, Encoding.GetEncoding(1252));
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                Assert.Equal("16.01.2024 - 31.12.2024", Eingabe(form, "bar_Cbx_Jahr").EditValue);
                SaldenlisteOeffnen(form, unterordner);

                Assert.Equal(new[] { "1200", "4400", "8400", "0480" }, Konten(form, "gridControl_WK_Sachkonten"));
                Assert.Equal(new[] { "Keine Differenzen vorhanden" }, meldungen.Texte);
                form.Close();
            }
        }
    }
}
