/*
 * Writes a poBank block from a bank code, SWIFT code and bank name given as plain strings, each
 * passed through Static.HochkommaEntfernen. Writing is skipped when all four formatted lines are
 * empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoBank : MtaObjekt
    {
        private string psBLZ = "";
        private string psSWIFTCode = "";
        private string psName = "";

        //aktuell nicht benötigte Parameter
        private string psKurzname = "";

        public MtapoBank() : base("poBank")
        {
            // leer
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, string BLZ, string Swiftcode, string Bankname, int Einzug = 4, bool Komplett = false)
        {
            this.psBLZ = Static.HochkommaEntfernen(BLZ);
            this.psSWIFTCode = Static.HochkommaEntfernen(Swiftcode);
            this.psName = Static.HochkommaEntfernen(Bankname);


            string x = this.SammleInhalt(Einzug);
            if (x.Length > 0)
            {
                // The three fields are overwritten on every call, so one instance can be reused
                // for several banks. psKurzname is not set here and keeps its value.
                this.SchreibeMta(buildMtaAusgabe, x, Einzug, Komplett);
            }
        }

        private string SammleInhalt(int Einzug)
        {
            string x = "";

            x += Static.AusgabeZeile(psBLZ, "psBLZ", Einzug, true, true);
            x += Static.AusgabeZeile(psSWIFTCode, "psSWIFTCode", Einzug, true, true);
            x += Static.AusgabeZeile(psName, "psName", Einzug, true, true);
            x += Static.AusgabeZeile(psKurzname, "psKurzname", Einzug, true, true);

            return x;
        }
    }
}
