/*
 * Writes the salutation record of a person account. The address and letter salutations come from
 * ANREDE and BRIEFANREDE, while plArt and plAnredeschluessel keep their empty defaults.
 */
using System;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoAnrede : MtaObjekt
    {
        private String plArt = "";
        private String plAnredeschluessel = "";
        private String psAdressanrede = "";
        private String psBriefanrede = "";

        public MtapoAnrede() : base("poAnrede")
        {
            
        }
        /// <summary>
        /// MtaLieferant calls this with its own indent plus 2 and Komplett true; nothing is written
        /// when the collected text is empty.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 6, bool Komplett = true)
        {
            psAdressanrede = Static.HochkommaEntfernen(Person.ANREDE);
            psBriefanrede = Static.HochkommaEntfernen(Person.BRIEFANREDE);

            String Inhalt = SammleInhalt(Einzug);
            if (Inhalt.Length > 0)
            {
                SchreibeMta(buildMtaAusgabe, Inhalt, Einzug, Komplett);
            }
        }

        private String SammleInhalt(int Einzug)
        {
            return "" +
                Static.AusgabeZeile(plArt, "plArt", Einzug, requiered: true) +
                Static.AusgabeZeile(plAnredeschluessel, "plAnredeschluessel", Einzug, requiered: true) +
                Static.AusgabeZeile(psAdressanrede, "psAdressanrede", Einzug, requiered: true) +
                Static.AusgabeZeile(psBriefanrede, "psBriefanrede", Einzug, requiered: true) +
                "";
        }
    }
}
