/*
 * Carries one row of identifiers and eight double amounts named after account types, with no
 * logic.
 */
namespace TelroVo.DataCube.Parameter
{
    public class CheckVIndicatorData
    {
        public string OrgIdName
        {
            get;
            set;
        }

        /// <summary>
        /// Unlike CheckVCheckData and CheckVDiffData, this row has Mandant but no MandantId
        /// property.
        /// </summary>
        public string Mandant
        {
            get;
            set;
        }

        public string Name1
        {
            get;
            set;
        }

        /// <summary>
        /// Wj_Beginn is text, so it sorts by characters rather than by date.
        /// </summary>
        public string Wj_Beginn
        {
            get;
            set;
        }

        /// <summary>
        /// All eight amounts start at 0, so an amount never assigned cannot be told apart from a
        /// real zero.
        /// </summary>
        public double Bilanzeroeffnungskonto
        {
            get;
            set;
        }

        public double Anlagenkonto
        {
            get;
            set;
        }

        public double Kassenkonto
        {
            get;
            set;
        }

        public double Finanzkonto
        {
            get;
            set;
        }

        public double Forderungskonto
        {
            get;
            set;
        }

        public double Verbindlichkeitskonto
        {
            get;
            set;
        }

        public double Aufwandskonto
        {
            get;
            set;
        }

        public double Ertragskonto
        {
            get;
            set;
        }
    }
}
