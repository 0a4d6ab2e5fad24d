/*
 * Carries one row of text identifiers and two double sums, Sum_Sachkonten and Sum_Susa_Sach, with
 * no logic.
 */
namespace TelroVo.DataCube.Parameter
{
    public class CheckVCheckData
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

        public string Name1
        {
            get;
            set;
        }

        /// <summary>
        /// Wj_Beginn is held as text, so sorting or comparing by it follows string order, not date
        /// order.
        /// </summary>
        public string Wj_Beginn
        {
            get;
            set;
        }

        public double Sum_Sachkonten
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
