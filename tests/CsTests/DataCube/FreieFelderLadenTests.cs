/*
 * Adds free-field load cases to DataCubeLadenTests. Laden recreates both free-field tables, writes
 * one cp1252 datatablefreiefelder.csv into a fresh folder, and runs the Stamm load and then the
 * Mandant load inside a Meldungen scope. It then returns the rows of the given query. The query
 * runs before the finally block deletes the folder, and the folder is removed even when a load
 * throws.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCube
{
    /// <summary>
    /// The free-field load (datatablefreiefelder.csv) on exports that break lines or repeat a
    /// field name.
    /// </summary>
    public partial class DataCubeLadenTests
    {
        private static List<object[]> Laden(string csv, string abfrage)
        {
            SqlServerStandIn.Execute(Db, TabellenFreieFelder);
            string ordner = Ordner();
            File.WriteAllText(Path.Combine(ordner, "datatablefreiefelder.csv"), csv, Encoding.GetEncoding(1252));
            try
            {
                using (new Meldungen())
                {
                    Faktoren faktoren = Faktoren(ordner);
                    GallaNex gallaNex = new GallaNex();
                    gallaNex.Get_FreieFelderStamm(faktoren);
                    gallaNex.Get_FreieFelderMandant(faktoren);
                }
                return Zeilen(abfrage);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Eine_Leerzeile_laesst_die_uebrigen_Zeilen_der_Datei_geladen()
        {
            // The blank line must not end the load: 1001 still yields its two values after it.
            var werte = Laden(
                "Nummer;Branche;Berater\r\n" +
                "1000;Handel;Meier\r\n" +
                "\r\n" +
                "1001;Dienst;Schulz\r\n",
                "SELECT Mandant, FF, Wert FROM FreieFelderMandant WHERE FF <> 'Nummer' ORDER BY Mandant, ID");

            Assert.Equal(new[] { new object[] { 1000L, "Branche", "Handel" }, new object[] { 1000L, "Berater", "Meier" },
                new object[] { 1001L, "Branche", "Dienst" }, new object[] { 1001L, "Berater", "Schulz" } }, werte);
        }

        [Fact]
        public void Ein_umbrochener_Wert_mit_Semikolon_schliesst_seinen_Datensatz()
        {
            // Each quoted Berater value spans two lines. The break becomes a single space and the
            // ";" inside the quotes stays in the value, so "Meier und Söhne; Bau" is one field.
            var werte = Laden(
                "Nummer;Branche;Berater;Ort\r\n" +
                "1000;Handel;\"Meier und\r\n" +
                "Söhne; Bau\";Berlin\r\n" +
                "1001;Dienst;\"Schulz\r\n" +
                "GmbH\";Hamburg\r\n",
                "SELECT Mandant, FF, Wert FROM FreieFelderMandant WHERE FF = 'Berater' ORDER BY Mandant");

            Assert.Equal(new[] { new object[] { 1000L, "Berater", "Meier und Söhne; Bau" }, new object[] { 1001L, "Berater", "Schulz GmbH" } }, werte);
        }

        [Fact]
        public void Ein_doppelter_Feldname_verschiebt_die_folgenden_Spalten_nicht()
        {
            // Branche appears at positions 1 and 2, and Berater keeps position 3. The Stamm ID
            // "Kanzlei Test_3" and the value ID 3 show that the repeated name does not shift it,
            // and only the first Branche value, Handel, is expected.
            var werte = Laden(
                "Nummer;Branche;Branche;Berater\r\n" +
                "1000;Handel;Bau;Meier\r\n",
                "SELECT s.ID, s.FF, m.ID, m.Wert FROM FreieFelderStamm s JOIN FreieFelderMandant m ON m.FF = s.FF ORDER BY s.Nummer");

            Assert.Equal(new[] { new object[] { "Kanzlei Test_1", "Branche", 1, "Handel" }, new object[] { "Kanzlei Test_3", "Berater", 3, "Meier" } }, werte);
        }
    }
}
