/*
 * Writes a poMahnbedingung block with piStufe, pcMahngebuehr, pcVerzugszins and piPostlaufzeit
 * lines when the formatted result is not empty. Einzug and Komplett go unchanged to SchreibeMta.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoMahnbedingung : MtaObjekt
    {
        private string piStufe = "";
        private string pcMahngebuehr = "";
        private string pcVerzugszins = "";
        private string piPostlaufzeit = "";



        public MtapoMahnbedingung() : base("poMahnbedingung")
        {
            // leer
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 4, bool Komplett = true)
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

           // The fourth argument alternates: true for piStufe and pcVerzugszins, false for
           // pcMahngebuehr and piPostlaufzeit.
           x += Static.AusgabeZeile(piStufe, "piStufe", Einzug,true,true);
           x += Static.AusgabeZeile(pcMahngebuehr, "pcMahngebuehr", Einzug,false,true);
           x += Static.AusgabeZeile(pcVerzugszins, "pcVerzugszins", Einzug,true,true);
           x += Static.AusgabeZeile(piPostlaufzeit, "piPostlaufzeit", Einzug,false,true);


            return x;
        }

    }



}
