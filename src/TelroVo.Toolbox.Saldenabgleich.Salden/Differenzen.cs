/*
 * Holds one account row with its two difference values and builds the semicolon-separated header
 * lines for two text outputs: one listing differences and one listing missing accounts. Both
 * header methods return plain strings typed as object.
 */
using Microsoft.VisualBasic;

namespace TelroVo.Toolbox.Saldenabgleich.Salden
{
    public class Differenzen
    {
        public string KONTO { get; set; }
        public string BEZEICHNUNG { get; set; }
        public double EbSaldo_Differenz { get; set; }
        public double EndSaldo_Differenz { get; set; }


        #region Header

        /// <summary>
        /// Every column name is followed by a semicolon, so the result ends in one:
        /// "Konto;Bezeichnung;Differenz_AB;Differenz_Saldo;".
        /// </summary>
        public object Header_Differenzen()
        {

            string semi = ";";
            string header = "";

            header = header + "Konto" + semi;
            header = header + "Bezeichnung" + semi;
            header = header + "Differenz_AB" + semi;
            header = header + "Differenz_Saldo" + semi;

            return header;

        }

        /// <summary>
        /// Same layout and trailing semicolon as the differences header, with the value columns
        /// named "AB" and "Saldo".
        /// </summary>
        public object Header_FehlendeKonten()
        {

            string semi = ";";
            string header = "";

            header = header + "Konto" + semi;
            header = header + "Bezeichnung" + semi;
            header = header + "AB" + semi;
            header = header + "Saldo" + semi;
            

            return header;

        }

        #endregion


    }

}
