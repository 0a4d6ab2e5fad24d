/*
 * Writes a poKundeZentralregu block with a customer number line and a name line when the formatted
 * result is not empty. Einzug and Komplett go unchanged to SchreibeMta.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoKundeZentralregu : MtaObjekt
    {

        private string plKundeNr = "";      // PktNr
        private string psBezeichnung = "";      // Erst11/Erst22/Erst33




        public MtapoKundeZentralregu() : base("poKundeZentralregu")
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

            // plKundeNr is formatted with false as the fourth argument and psBezeichnung with
            // true.
            x += Static.AusgabeZeile(plKundeNr, "plKundeNr", Einzug, false,true);
            x += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug,true,true);


            return x;
        }


    }
}
