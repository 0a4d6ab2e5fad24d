/*
 * Holds one record's IDs and five double values, and AusgabeAhkAbzInv renders them as a
 * semicolon-separated text line.
 */
namespace TelroVo.Toolbox.Common.Parameter
{
    public class InvAhkAbzInv
    {
        public string Headlines = "";
        public string BereichsId { get; set; }
        public string WgId { get; set; }
        public string AhkAbzId { get; set; }
        public double AhkAbzugNiagSum { get; set; }
        public double AhkAbzugNiag { get; set; }
        public double AhkAbzugErstSum { get; set; }
        public double AhkAbzugAbLj { get; set; }
        public double AhkAbzugErst { get; set; }
        public string Inventarbewegung = "";
        private string Dlm = ";";
                
        public object AusgabeAhkAbzInv()
        {
            // Appends to Inventarbewegung without resetting it, so a second call adds a second
            // copy. Every field, the last one included, is followed by a semicolon, and the
            // doubles use the current culture's number format.
            Inventarbewegung += BereichsId + Dlm;
            Inventarbewegung += WgId + Dlm;
            Inventarbewegung += AhkAbzId + Dlm;
            Inventarbewegung += AhkAbzugNiagSum.ToString() + Dlm;
            Inventarbewegung += AhkAbzugNiag.ToString() + Dlm;
            Inventarbewegung += AhkAbzugErstSum.ToString() + Dlm;
            Inventarbewegung += AhkAbzugAbLj.ToString() + Dlm;
            Inventarbewegung += AhkAbzugErst.ToString() + Dlm;

            return Inventarbewegung;
        }
    }
}
