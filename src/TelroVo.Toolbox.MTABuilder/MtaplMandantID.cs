/*
 * Writes a plMandantID block from plManNr and psKurzname, formatted in that order, when the result
 * is not empty. Einzug and Komplett go straight to SchreibeMta.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaplMandantID : MtaObjekt
    {

        private string plManNr = "";
        private string psKurzname = "";




        public MtaplMandantID() : base("plMandantID")
        {
            // leer
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 2, bool Komplett = true)
        {

            string x = this.SammleInhalt(Einzug);
            if (x.Length > 0)
            {
                this.SchreibeMta(buildMtaAusgabe, x, Einzug, Komplett);
            }
        }


        private string SammleInhalt(int Einzug)
        {
            string x = "";

            // plManNr is formatted with false as the fourth argument, psKurzname with true.
            x += Static.AusgabeZeile(plManNr, "plManNr", Einzug, false,true);
            x += Static.AusgabeZeile(psKurzname, "psKurzname", Einzug,true,true);

            return x;
        }


    }
}
