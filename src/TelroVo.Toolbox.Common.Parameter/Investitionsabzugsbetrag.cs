/*
 * Holds one record, as named by the class, and renders it as a semicolon-separated line. The
 * caller sets BereichsId and the record properties, then calls AusgabeInvestitionsabzugsbetrag.
 * That method appends 53 columns to the IAB field in declaration order and returns the text. No
 * header method exists here, so the order of appends is the only statement of the layout.
 */
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class Investitionsabzugsbetrag
    {
        /// <summary>
        /// Grows with each output call. Reusing an instance without clearing this field puts
        /// several records on one line.
        /// </summary>
        public string IAB = "";
        string Dlm = ";";

        /// <summary>
        /// Written as the first column of every record.
        /// </summary>
        public string BereichsId { get; set; }

        //pro Datensatz
        public string InvestID { get; set; }
        public string FlagStatus { get; set; }
        public string InvestJahr { get; set; }
        public string InvestBez { get; set; }
        public string InvestAnfDat { get; set; }
        public string InvestEndDat { get; set; }

        //Geplante AHK
        public double GeplAhk { get; set; }
        /// <summary>
        /// The double amounts are formatted with the current culture, so 1500.5 appears as 1500,5
        /// under German settings and 1500.5 under English ones.
        /// </summary>
        public double GeplAhkSumme { get; set; }
        public double GeplAhkWjBeg { get; set; }
        public double GeplAhkWjEnd { get; set; }
        public double GeplAhkErhAkt { get; set; }
        public double GeplAhkErh2 { get; set; }
        public double GeplAhkErh3 { get; set; }
        public double GeplAhkAuflAkt { get; set; }
        public double GeplAhkAufl2 { get; set; }
        public double GeplAhkAufl3 { get; set; }
        public double GeplAhkAufl4 { get; set; }
        public double GeplAhkUebAkt { get; set; }
        public double GeplAhkUeb2 { get; set; }
        public double GeplAhkUeb3 { get; set; }
        public double GeplAhkUeb4 { get; set; }
        /// <summary>
        /// The date-like fields are strings and are written exactly as set, with null giving an
        /// empty column.
        /// </summary>
        public string GeplAhkErhDat2 { get; set; }
        public string GeplAhkErhDat3 { get; set; }
        public string GeplAhkAuflDat2 { get; set; }
        public string GeplAhkAuflDat3 { get; set; }
        public string GeplAhkAuflDat4 { get; set; }
        public string GeplAhkUebDat2 { get; set; }
        public string GeplAhkUebDat3 { get; set; }
        public string GeplAhkUebDat4 { get; set; }

        //Invest
        public string FlagInvest1 { get; set; }
        public string FlagInvest2 { get; set; }
        public string FlagInvest3 { get; set; }
        /// <summary>
        /// Percentages are stored as strings, so they go out with no rounding or number formatting
        /// applied.
        /// </summary>
        public string InvestProz1 { get; set; }
        public string InvestProz2 { get; set; }
        public string InvestProz3 { get; set; }
        public string InvestProzGes { get; set; }
        public double Invest { get; set; }
        public double InvestSumme { get; set; }
        public double InvestWjBeg { get; set; }
        public double InvestWjEnd { get; set; }
        public double InvestErhAkt { get; set; }
        public double InvestErh2 { get; set; }
        public double InvestErh3 { get; set; }
        public double InvestAuflAkt { get; set; }
        public double InvestAufl2 { get; set; }
        public double InvestAufl3 { get; set; }
        public double InvestAufl4 { get; set; }
        public double InvestUebAkt { get; set; }
        public double InvestUeb2 { get; set; }
        public double InvestUeb3 { get; set; }
        public double InvestUeb4 { get; set; }

        //Rückzahlung
        public string InvestRueckJahr { get; set; }

        /// <summary>
        /// Appends each property followed by Dlm, from BereichsId to InvestRueckJahr, so every line
        /// carries 53 separators. The method only reads properties and computes nothing. Totals
        /// such as GeplAhkSumme or InvestSumme must therefore be filled in before the call.
        /// </summary>
        public object AusgabeInvestitionsabzugsbetrag()
        {
            this.IAB = this.IAB + BereichsId + Dlm;
            this.IAB = this.IAB + InvestID + Dlm;
            this.IAB = this.IAB + FlagStatus + Dlm;
            this.IAB = this.IAB + InvestJahr + Dlm;
            this.IAB = this.IAB + InvestBez + Dlm;
            this.IAB = this.IAB + InvestAnfDat + Dlm;
            this.IAB = this.IAB + InvestEndDat + Dlm;
            this.IAB = this.IAB + GeplAhk + Dlm;
            this.IAB = this.IAB + GeplAhkSumme + Dlm;
            this.IAB = this.IAB + GeplAhkWjBeg + Dlm;
            this.IAB = this.IAB + GeplAhkWjEnd + Dlm;
            this.IAB = this.IAB + GeplAhkErhAkt + Dlm;
            this.IAB = this.IAB + GeplAhkErh2 + Dlm;
            this.IAB = this.IAB + GeplAhkErh3 + Dlm;
            this.IAB = this.IAB + GeplAhkAuflAkt + Dlm;
            this.IAB = this.IAB + GeplAhkAufl2 + Dlm;
            this.IAB = this.IAB + GeplAhkAufl3 + Dlm;
            this.IAB = this.IAB + GeplAhkAufl4 + Dlm;
            this.IAB = this.IAB + GeplAhkUebAkt + Dlm;
            this.IAB = this.IAB + GeplAhkUeb2 + Dlm;
            this.IAB = this.IAB + GeplAhkUeb3 + Dlm;
            this.IAB = this.IAB + GeplAhkUeb4 + Dlm;
            // These date columns follow all 15 GeplAhk amount columns instead of sitting next to
            // their amounts, so readers must rely on position.
            this.IAB = this.IAB + GeplAhkErhDat2 + Dlm;
            this.IAB = this.IAB + GeplAhkErhDat3 + Dlm;
            this.IAB = this.IAB + GeplAhkAuflDat2 + Dlm;
            this.IAB = this.IAB + GeplAhkAuflDat3 + Dlm;
            this.IAB = this.IAB + GeplAhkAuflDat4 + Dlm;
            this.IAB = this.IAB + GeplAhkUebDat2 + Dlm;
            this.IAB = this.IAB + GeplAhkUebDat3 + Dlm;
            this.IAB = this.IAB + GeplAhkUebDat4 + Dlm;
            this.IAB = this.IAB + FlagInvest1 + Dlm;
            this.IAB = this.IAB + FlagInvest2 + Dlm;
            this.IAB = this.IAB + FlagInvest3 + Dlm;
            this.IAB = this.IAB + InvestProz1 + Dlm;
            this.IAB = this.IAB + InvestProz2 + Dlm;
            this.IAB = this.IAB + InvestProz3 + Dlm;
            this.IAB = this.IAB + InvestProzGes + Dlm;
            // The Invest block repeats the amount columns of the GeplAhk block but has no date
            // columns after them.
            this.IAB = this.IAB + Invest + Dlm;
            this.IAB = this.IAB + InvestSumme + Dlm;
            this.IAB = this.IAB + InvestWjBeg + Dlm;
            this.IAB = this.IAB + InvestWjEnd + Dlm;
            this.IAB = this.IAB + InvestErhAkt + Dlm;
            this.IAB = this.IAB + InvestErh2 + Dlm;
            this.IAB = this.IAB + InvestErh3 + Dlm;
            this.IAB = this.IAB + InvestAuflAkt + Dlm;
            this.IAB = this.IAB + InvestAufl2 + Dlm;
            this.IAB = this.IAB + InvestAufl3 + Dlm;
            this.IAB = this.IAB + InvestAufl4 + Dlm;
            this.IAB = this.IAB + InvestUebAkt + Dlm;
            this.IAB = this.IAB + InvestUeb2 + Dlm;
            this.IAB = this.IAB + InvestUeb3 + Dlm;
            this.IAB = this.IAB + InvestUeb4 + Dlm;
            // InvestRueckJahr is the last column and, like all others, gets a trailing separator.
            this.IAB = this.IAB + InvestRueckJahr + Dlm;

            return IAB;
        }
    }
}
