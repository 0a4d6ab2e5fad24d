/*
 * Holds one movement record as settable properties and turns it into a single semicolon-separated
 * text line. A caller fills the properties, can derive KontoNrNeu with KontoNummernErweitern, and
 * then calls AusgabeInventarBewegung. That method appends every value in a fixed column order to
 * the Inventarbewegung field and returns the text. ErrorResult is a per-record prompt that asks
 * the user whether to go on with the next record or stop.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class InventarBewegung
    {
        public string Headlines = "";
        /// <summary>
        /// Output accumulates here across calls, because AusgabeInventarBewegung only appends. A
        /// second call on the same instance returns the first line with the second glued on. Clear
        /// the field or use a new instance to get one record per line.
        /// </summary>
        public string Inventarbewegung = "";
        /// <summary>
        /// Written after every value, including the last one, so each line ends with a semicolon.
        /// </summary>
        string Dlm = ";";

        public int Buchungskreis { get; set; }

        public string WgId { get; set; }
        public string BewegKey { get; set; }
        public string BewegDatum { get; set; }
        public string BewegArtNr { get; set; }
        public string BewegArtText { get; set; }
        public string IntNrBeweg { get; set; }
        public string KzIntExt { get; set; }
        public string StWert { get; set; }
        public string AhkBetrag { get; set; }
        /// <summary>
        /// SAfa, NAfa and Buchgewinn are doubles, so concatenation formats them with the current
        /// culture. For example, 1234.5 is written as 1234,5 under German settings and as 1234.5
        /// under English ones.
        /// </summary>
        public double SAfa { get; set; }
        public double NAfa { get; set; }
        public string Nachholung { get; set; }
        public string SAfaAufzuLj { get; set; }
        public string EndeMonatSchicht { get; set; }
        public string EndeMonatIndiv { get; set; }
        public string BmglDatum { get; set; }
        /// <summary>
        /// Set by KontoNummernErweitern. If nothing sets it, its column carries the default 0.
        /// </summary>
        public Int64 KontoNrNeu { get; set; }
        public string KstNrNeu { get; set; }
        public string KtrNrNeu { get; set; }
        public string FilialNrNeu { get; set; }
        public string NdNeu { get; set; }
        public string Proz1 { get; set; }
        public string Proz2 { get; set; }
        public string ZuschNd { get; set; }
        public string FoerderErst { get; set; }
        public string BuchTxt { get; set; }
        public string Bmgl { get; set; }
        public string BmglRestNd { get; set; }
        public string Erloes { get; set; }
        public double Buchgewinn { get; set; }
        public string AltWaehrung { get; set; }
        public string AltWkz { get; set; }
        public string Kurs { get; set; }
        public string NAfaGewinn { get; set; }
        public string NAfaAufwand { get; set; }
        public string SAfaGewinn { get; set; }
        public string SAfaErtrag { get; set; }
        public string AhkAbzId { get; set; }
        public string AhkAbzugErst { get; set; }
        public string AhkAbzugNiag { get; set; }
        public string AABilMogGewinn { get; set; }
        public string AABilMogErtrag { get; set; }
        public string FoerderId { get; set; }
        public string FBw { get; set; }
        public string FBetrag { get; set; }
        public string FKZinsen { get; set; }
        public string BasisZuschrRL { get; set; }
        public string BewegID { get; set; }
        public string ZIBelegID { get; set; }
        public string UmWgID { get; set; }
        public bool isAddison { get; set; }

        /// <summary>
        /// Shows a modal OK/Cancel box naming WgId, the row number i and the exception message, and
        /// waits for the answer. Returns the string "OK" only when OK is pressed, and an empty
        /// string for any other result such as Cancel. Callers therefore test for "OK" to continue;
        /// the object return type needs a cast or Equals for that test.
        /// </summary>
        public object ErrorResult(Exception e, Int64 i)
        {
            DialogResult result;
            result = MessageBox.Show("Fehler bei Wirtschaftsgut-ID: " + WgId
                                       + " in Zeile: " + i + System.Environment.NewLine + System.Environment.NewLine
                                       + "Fehlermeldung:" + System.Environment.NewLine + e.Message + System.Environment.NewLine + System.Environment.NewLine
                                       + "OK = Nächster Datensatz" + System.Environment.NewLine + System.Environment.NewLine
                                       + "Abbrechen = Aufbereitung abbrechen",
                                       "Hinweis Inventarbewegung", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand);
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
        /// When KrWechselAktiv is false, the account is multiplied by FaktorLaengeSachkonten, so
        /// 4800 with factor 10 gives 48000. When it is true, the account is taken unchanged. Either
        /// way the result overwrites any earlier KontoNrNeu.
        /// </summary>
        public void KontoNummernErweitern(bool KrWechselAktiv, long WgFibuKonto, long FaktorLaengeSachkonten)
        {
            KontoNrNeu = KrWechselAktiv == false ? WgFibuKonto * FaktorLaengeSachkonten : WgFibuKonto;
        }

        /// <summary>
        /// Appends 51 values, each followed by Dlm, and returns the whole accumulated string. A
        /// null string adds nothing, so an unset field leaves an empty column and the column count
        /// stays the same. The order of these lines is the file layout; inserting or moving one
        /// shifts every later column.
        /// </summary>
        public object AusgabeInventarBewegung()
        {
            // Buchungskreis is an int, so it is written as 0 when unset.
            Inventarbewegung = Inventarbewegung + Buchungskreis + Dlm;
            Inventarbewegung = Inventarbewegung + WgId + Dlm;
            Inventarbewegung = Inventarbewegung + BewegKey + Dlm;
            Inventarbewegung = Inventarbewegung + BewegDatum + Dlm;
            Inventarbewegung = Inventarbewegung + BewegArtNr + Dlm;
            Inventarbewegung = Inventarbewegung + BewegArtText + Dlm;
            Inventarbewegung = Inventarbewegung + IntNrBeweg + Dlm;
            Inventarbewegung = Inventarbewegung + KzIntExt + Dlm;
            Inventarbewegung = Inventarbewegung + StWert + Dlm;
            Inventarbewegung = Inventarbewegung + AhkBetrag + Dlm;
            Inventarbewegung = Inventarbewegung + SAfa + Dlm;
            Inventarbewegung = Inventarbewegung + NAfa + Dlm;
            Inventarbewegung = Inventarbewegung + Nachholung + Dlm;
            Inventarbewegung = Inventarbewegung + SAfaAufzuLj + Dlm;
            Inventarbewegung = Inventarbewegung + EndeMonatSchicht + Dlm;
            Inventarbewegung = Inventarbewegung + EndeMonatIndiv + Dlm;
            Inventarbewegung = Inventarbewegung + BmglDatum + Dlm;
            // Written as a plain integer, already extended if the caller ran KontoNummernErweitern
            // first.
            Inventarbewegung = Inventarbewegung + KontoNrNeu + Dlm;
            Inventarbewegung = Inventarbewegung + KstNrNeu + Dlm;
            Inventarbewegung = Inventarbewegung + KtrNrNeu + Dlm;
            Inventarbewegung = Inventarbewegung + FilialNrNeu + Dlm;
            Inventarbewegung = Inventarbewegung + NdNeu + Dlm;
            Inventarbewegung = Inventarbewegung + Proz1 + Dlm;
            Inventarbewegung = Inventarbewegung + Proz2 + Dlm;
            Inventarbewegung = Inventarbewegung + ZuschNd + Dlm;
            Inventarbewegung = Inventarbewegung + FoerderErst + Dlm;
            Inventarbewegung = Inventarbewegung + BuchTxt + Dlm;
            Inventarbewegung = Inventarbewegung + Bmgl + Dlm;
            Inventarbewegung = Inventarbewegung + BmglRestNd + Dlm;
            Inventarbewegung = Inventarbewegung + Erloes + Dlm;
            Inventarbewegung = Inventarbewegung + Buchgewinn + Dlm;
            Inventarbewegung = Inventarbewegung + AltWaehrung + Dlm;
            Inventarbewegung = Inventarbewegung + AltWkz + Dlm;
            Inventarbewegung = Inventarbewegung + Kurs + Dlm;
            Inventarbewegung = Inventarbewegung + NAfaGewinn + Dlm;
            Inventarbewegung = Inventarbewegung + NAfaAufwand + Dlm;
            Inventarbewegung = Inventarbewegung + SAfaGewinn + Dlm;
            Inventarbewegung = Inventarbewegung + SAfaErtrag + Dlm;
            Inventarbewegung = Inventarbewegung + AhkAbzId + Dlm;
            Inventarbewegung = Inventarbewegung + AhkAbzugErst + Dlm;
            Inventarbewegung = Inventarbewegung + AhkAbzugNiag + Dlm;
            Inventarbewegung = Inventarbewegung + AABilMogGewinn + Dlm;
            Inventarbewegung = Inventarbewegung + AABilMogErtrag + Dlm;
            Inventarbewegung = Inventarbewegung + FoerderId + Dlm;
            Inventarbewegung = Inventarbewegung + FBw + Dlm;
            Inventarbewegung = Inventarbewegung + FBetrag + Dlm;
            Inventarbewegung = Inventarbewegung + FKZinsen + Dlm;
            Inventarbewegung = Inventarbewegung + BasisZuschrRL + Dlm;
            Inventarbewegung = Inventarbewegung + BewegID + Dlm;
            Inventarbewegung = Inventarbewegung + ZIBelegID + Dlm;
            // The last column also gets a trailing Dlm.
            Inventarbewegung = Inventarbewegung + UmWgID + Dlm;

            return Inventarbewegung;
        }
    }
}
