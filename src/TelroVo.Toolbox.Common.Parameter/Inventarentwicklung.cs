/*
 * Holds one asset row of many numeric and text columns and writes it as semicolon-separated text,
 * together with a matching header line. AusgabeInventarEntwicklungHeader and
 * AusgabeInventarEntwicklung emit 47 columns in the same order, so a column added to one must go
 * in at the same position in the other. Both append to instance fields rather than building fresh
 * strings. The last three methods each return one standalone line and leave the instance fields
 * alone.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class Inventarentwicklung
    {
        public string Headlines = "";
        /// <summary>
        /// Grows like Headlines: each call to AusgabeInventarEntwicklung adds another row's text
        /// after what is already there.
        /// </summary>
        public string InventarEntwicklung = "";
        /// <summary>
        /// Used after every column, including the last, so header and data lines end with a
        /// semicolon. MandantenstammAnlag writes literal semicolons instead.
        /// </summary>
        string Dlm = ";";

        /// <summary>
        /// Wraps the value in double quotes and doubles every quote inside it, so semicolons and
        /// quotes stay within one column. For example, Kran "A"; Halle becomes "Kran ""A""; Halle".
        /// Convert.ToString turns null into an empty string, so null yields just a pair of quotes.
        /// </summary>
        private string Quote(object value)
        {
            return "\"" + Convert.ToString(value).Replace("\"", "\"\"") + "\"";
        }

        public int Buchungskreis { get; set; }

        public long FibuKonto { get; set; }
        public string Inventarnummer { get; set; }
        public string Bezeichnung { get; set; }
        public string Afa_Art { get; set; }
        public int GesNd { get; set; }
        public string Afa_Prozent { get; set; }
        /// <summary>
        /// Affects only XmlSerializer, which would write this property as an XML attribute under
        /// the given name. The text output ignores it.
        /// </summary>
        [XmlAttribute("sdfsdf")]
        public int GesRestNd { get; set; }
        public string Feld8 { get; set; }
        public string Akhk_Datum { get; set; }
        public string Afa_BeginnDatum { get; set; }
        /// <summary>
        /// The double columns are formatted with the current culture when concatenated, so the
        /// decimal separator follows the machine settings, for example 12,5 under German settings.
        /// </summary>
        public double Akhk_BeginnWj { get; set; }
        public double Akhk_Zugang { get; set; }
        public double Akhk_Abgang { get; set; }
        public double Akhk_UmbuchungPlus { get; set; }
        public double Akhk_UmbuchungMinus { get; set; }
        public double Akhk_Zuschreibung { get; set; }
        public double Akhk_EndeWj { get; set; }
        public double Afa_BeginnWj { get; set; }
        public double Afa_Zugang { get; set; }
        public double Afa_ZugangTW { get; set; }
        public double Afa_ZugangSoAfa { get; set; }
        public double Afa_Abgang { get; set; }
        public double Afa_UmbuchungPlus { get; set; }
        public double Afa_UmbuchungMinus { get; set; }
        public double Afa_Zuschreibung { get; set; }
        public double Afa_EndeWj { get; set; }
        public double Buchwert_BeginnWj { get; set; }
        public double Buchwert_Zugang { get; set; }
        public double Buchwert_Abgang { get; set; }
        public double Buchwert_UmbuchungPlus { get; set; }
        public double Buchwert_UmbuchungMinus { get; set; }
        public double Buchwert_Afa { get; set; }
        public double Buchwert_SoAfa { get; set; }
        public double Buchwert_Zuschreibung { get; set; }
        public double Buchwert_EndeWj { get; set; }
        public double SoPo_BeginnWj { get; set; }
        public double SoPo_Zugang { get; set; }
        public double SoPo_AkhkAbzug { get; set; }
        public double SoPo_Abgang { get; set; }
        public double SoPo_UmbuchungPlus { get; set; }
        public double SoPo_UmbuchungMinus { get; set; }
        public double SoPo_Afa { get; set; }
        public double SoPo_Zuschreibung { get; set; }
        public double SoPo_EndeWj { get; set; }
        public string UstObjekt { get; set; }
        public string FkZinsen { get; set; }

        /// <summary>
        /// Identifies the record by Inventarnummer rather than a movement ID. Returns "OK" only
        /// when OK is pressed and an empty string otherwise, so a caller checking for "OK" stops on
        /// anything else.
        /// </summary>
        public object ErrorResult(Exception e, Int64 i)
        {
            DialogResult result;
            result = MessageBox.Show("Fehler bei Wirtschaftsgut-ID: " + this.Inventarnummer
                                       + " in Zeile: " + i + System.Environment.NewLine + System.Environment.NewLine
                                       + "Fehlermeldung:" + System.Environment.NewLine + e.Message + System.Environment.NewLine + System.Environment.NewLine
                                       + "OK = Nächster Datensatz" + System.Environment.NewLine + System.Environment.NewLine
                                       + "Abbrechen = Aufbereitung abbrechen",
                                       "Hinweis Inventarentwicklung", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
            string strReturn;
            if (DialogResult.OK == result)
            {
                strReturn = "OK";
            }
            else
            {
                strReturn = "";
            }
            return strReturn;
        }

        /// <summary>
        /// Builds one label per column of AusgabeInventarEntwicklung, in the same order. It appends
        /// to Headlines, so a second call on one instance repeats all labels on the same line.
        /// </summary>
        public object AusgabeInventarEntwicklungHeader()
        {
            Headlines = Headlines + "Buchungskreis" + Dlm;
            Headlines = Headlines + "FibuKonto" + Dlm;
            Headlines = Headlines + "Inventarnummer" + Dlm;
            Headlines = Headlines + "Bezeichnung" + Dlm;
            Headlines = Headlines + "Afa_Art" + Dlm;
            // The label here is NutzungsdauerMonate, yet the value in this position is GesNd, and
            // RestNutzungsDauer pairs with GesRestNd. Labels and property names differ, so match
            // the two methods by position, not by name.
            Headlines = Headlines + "NutzungsdauerMonate" + Dlm;
            Headlines = Headlines + "Afa_Prozent" + Dlm;
            Headlines = Headlines + "RestNutzungsDauer" + Dlm;
            Headlines = Headlines + "Feld8" + Dlm;
            Headlines = Headlines + "Akhk_Datum" + Dlm;
            Headlines = Headlines + "Afa_BeginnDatum" + Dlm;
            Headlines = Headlines + "Akhk_BeginnWj" + Dlm;
            Headlines = Headlines + "Akhk_Zugang" + Dlm;
            Headlines = Headlines + "Akhk_Abgang" + Dlm;
            Headlines = Headlines + "Akhk_UmbuchungPlus" + Dlm;
            Headlines = Headlines + "Akhk_UmbuchungMinus" + Dlm;
            Headlines = Headlines + "Akhk_Zuschreibung" + Dlm;
            Headlines = Headlines + "Akhk_EndeWj" + Dlm;
            Headlines = Headlines + "Afa_BeginnWj" + Dlm;
            Headlines = Headlines + "Afa_Zugang" + Dlm;
            Headlines = Headlines + "Afa_ZugangTW" + Dlm;
            Headlines = Headlines + "Afa_ZugangSoAfa" + Dlm;
            Headlines = Headlines + "Afa_Abgang" + Dlm;
            Headlines = Headlines + "Afa_UmbuchungPlus" + Dlm;
            Headlines = Headlines + "Afa_UmbuchungMinus" + Dlm;
            Headlines = Headlines + "Afa_Zuschreibung" + Dlm;
            Headlines = Headlines + "Afa_EndeWj" + Dlm;
            Headlines = Headlines + "Buchwert_BeginnWj" + Dlm;
            Headlines = Headlines + "Buchwert_Zugang" + Dlm;
            Headlines = Headlines + "Buchwert_Abgang" + Dlm;
            Headlines = Headlines + "Buchwert_UmbuchungPlus" + Dlm;
            Headlines = Headlines + "Buchwert_UmbuchungMinus" + Dlm;
            Headlines = Headlines + "Buchwert_Afa" + Dlm;
            Headlines = Headlines + "Buchwert_SoAfa" + Dlm;
            Headlines = Headlines + "Buchwert_Zuschreibung" + Dlm;
            Headlines = Headlines + "Buchwert_EndeWj" + Dlm;
            Headlines = Headlines + "SoPo_BeginnWj" + Dlm;
            Headlines = Headlines + "SoPo_Zugang" + Dlm;
            Headlines = Headlines + "SoPo_AkhkAbzug" + Dlm;
            Headlines = Headlines + "SoPo_Abgang" + Dlm;
            Headlines = Headlines + "SoPo_UmbuchungPlus" + Dlm;
            Headlines = Headlines + "SoPo_UmbuchungMinus" + Dlm;
            Headlines = Headlines + "SoPo_Afa" + Dlm;
            Headlines = Headlines + "SoPo_Zuschreibung" + Dlm;
            Headlines = Headlines + "SoPo_EndeWj" + Dlm;
            Headlines = Headlines + "UstObjekt" + Dlm;
            Headlines = Headlines + "FkZinsen" + Dlm;

            return Headlines;
        }

        /// <summary>
        /// Writes the current property values as one row in header order. Null strings give empty
        /// columns, and unset numbers give 0.
        /// </summary>
        public object AusgabeInventarEntwicklung()
        {
            InventarEntwicklung = InventarEntwicklung + Buchungskreis + Dlm;
            InventarEntwicklung = InventarEntwicklung + FibuKonto + Dlm;
            InventarEntwicklung = InventarEntwicklung + Inventarnummer + Dlm;
            // Bezeichnung is the only column of the row passed through Quote. A semicolon in it
            // therefore stays inside this column and the 47-column layout holds.
            InventarEntwicklung = InventarEntwicklung + Quote(Bezeichnung) + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_Art + Dlm;
            InventarEntwicklung = InventarEntwicklung + GesNd + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_Prozent + Dlm;
            InventarEntwicklung = InventarEntwicklung + GesRestNd + Dlm;
            InventarEntwicklung = InventarEntwicklung + Feld8 + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_Datum + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_BeginnDatum + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_BeginnWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_Zugang + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_Abgang + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_UmbuchungPlus + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_UmbuchungMinus + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_Zuschreibung + Dlm;
            InventarEntwicklung = InventarEntwicklung + Akhk_EndeWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_BeginnWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_Zugang + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_ZugangTW + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_ZugangSoAfa + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_Abgang + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_UmbuchungPlus + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_UmbuchungMinus + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_Zuschreibung + Dlm;
            InventarEntwicklung = InventarEntwicklung + Afa_EndeWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_BeginnWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_Zugang + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_Abgang + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_UmbuchungPlus + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_UmbuchungMinus + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_Afa + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_SoAfa + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_Zuschreibung + Dlm;
            InventarEntwicklung = InventarEntwicklung + Buchwert_EndeWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_BeginnWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_Zugang + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_AkhkAbzug + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_Abgang + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_UmbuchungPlus + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_UmbuchungMinus + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_Afa + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_Zuschreibung + Dlm;
            InventarEntwicklung = InventarEntwicklung + SoPo_EndeWj + Dlm;
            InventarEntwicklung = InventarEntwicklung + UstObjekt + Dlm;
            InventarEntwicklung = InventarEntwicklung + FkZinsen + Dlm;

            return InventarEntwicklung;
        }

        /// <summary>
        /// Returns the same fixed three-column line on every call. Unlike the row methods, it has
        /// no trailing separator and touches no instance field.
        /// </summary>
        public object Bereichsuebersicht(Faktoren faktoren)
        {
            string strZeile = "";
            strZeile = strZeile + "";
            strZeile = strZeile + "0;0;\"Für alle Rechnungslegungszwecke gültig\"";

            return strZeile;
        }

        /// <summary>
        /// Returns a fixed two-column line that, unlike Bereichsuebersicht, ends with a semicolon.
        /// </summary>
        public object AhkAbzugsart(Faktoren faktoren)
        {
            string strZeile = "";
            strZeile = strZeile + "";
            strZeile = strZeile + "32501;\"Bew.Res.§7a\";";

            return strZeile;
        }

        /// <summary>
        /// Builds one line from faktoren: Beraternummer, Mandant_Nummer_Neu and the year of
        /// Wj_Beginn come first. Then follow the quoted Mandant_Name twice, a run of empty columns,
        /// the Skr and Versteuerung values, and Wj_Beginn and Wj_Ende as given. After those come
        /// fixed EUR and DE columns and Wj_Ende again, and the line ends in two semicolons.
        /// faktoren must not be null.
        /// </summary>
        public object MandantenstammAnlag(Faktoren faktoren)
        {
            string strZeile = "";

            // DateTime.Parse uses the current culture, so Wj_Beginn must be a date form that
            // culture accepts. Otherwise it throws FormatException, and a null value throws
            // ArgumentNullException. Only the year is taken here; the same string is later written
            // unchanged. Mandant_Name is quoted, while every other value goes out as it is.
            strZeile = strZeile + faktoren.Beraternummer + ";"
                                            + faktoren.Mandant_Nummer_Neu + ";"
                                            + DateTime.Parse(faktoren.Wj_Beginn).Year + ";"
                                            + Quote(faktoren.Mandant_Name) + ";"
                                            + Quote(faktoren.Mandant_Name) + ";;;;;;;;;;;;;;;;;;"
                                            + faktoren.Skr_Neu + ";"
                                            + faktoren.Versteuerung_Art + ";"
                                            + faktoren.Versteuerung_Zeitraum + ";"
                                            + faktoren.Wj_Beginn + ";"
                                            + faktoren.Wj_Ende + ";EUR;"
                                            + faktoren.Alt_Skr_Laenge_Sachkonten + ";" + ";" + ";" + ";" + ";" + ";" + ";" + "DE;" + ";" + ";" + ";" +
                                            faktoren.Wj_Ende + ";" + ";";

            return strZeile;
        }
    }
}
