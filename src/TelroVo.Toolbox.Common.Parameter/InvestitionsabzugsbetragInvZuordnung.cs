/*
 * Holds an asset ID, an InvestID, two amounts and a text and a date column, and writes them as one
 * seven-column semicolon line. The output method appends to the Inventarbewegung field, so each
 * instance gives one clean line unless that field is cleared between calls.
 */
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class InvestitionsabzugsbetragInvZuordnung
    {
        public string Headlines = "";
        public string Inventarbewegung = "";
        string Dlm = ";";

        public string BereichsId { get; set; }

        //pro Datensatz
        public string WgID { get; set; }
        public string InvestID { get; set; }
        public double GeplAHKUeb { get; set; }
        public double RueckUeb { get; set; }
        public string RueckBez { get; set; }
        public string RueckDat { get; set; }

        /// <summary>
        /// The two doubles follow the current culture's decimal separator.
        /// </summary>
        public object AusgabeInvestitionsabzugsbetragInvZuordnung()
        {
            Inventarbewegung = Inventarbewegung + BereichsId + Dlm;
            Inventarbewegung = Inventarbewegung + WgID + Dlm;
            Inventarbewegung = Inventarbewegung + InvestID + Dlm;
            Inventarbewegung = Inventarbewegung + GeplAHKUeb + Dlm;
            Inventarbewegung = Inventarbewegung + RueckUeb + Dlm;
            Inventarbewegung = Inventarbewegung + RueckBez + Dlm;
            Inventarbewegung = Inventarbewegung + RueckDat + Dlm;

            return Inventarbewegung;
        }
    }
}
