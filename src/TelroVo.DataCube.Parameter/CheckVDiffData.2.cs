/*
 * Carries one row of identifiers, an account number and name, and three double sums; it has no
 * logic.
 */
namespace TelroVo.DataCube.Parameter
{
    public class CheckVDiffData
    {
        public string OrgIdName
        {
            get;
            set;
        }

        public string MandantId
        {
            get;
            set;
        }

        public string Mandant
        {
            get;
            set;
        }

        public string Wj_Beginn
        {
            get;
            set;
        }

        /// <summary>
        /// Konto is text, so an account number is kept exactly as given, including leading zeros.
        /// </summary>
        public string Konto
        {
            get;
            set;
        }

        public string Bezeichnung
        {
            get;
            set;
        }

        /// <summary>
        /// Sum_Diff is stored as given; nothing in this class derives it from Sum_Buchung and
        /// Sum_Susa_Sach.
        /// </summary>
        public double Sum_Diff
        {
            get;
            set;
        }

        public double Sum_Buchung
        {
            get;
            set;
        }

        public double Sum_Susa_Sach
        {
            get;
            set;
        }
    }
}
