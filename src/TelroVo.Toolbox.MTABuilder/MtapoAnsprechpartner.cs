/*
 * Writes the contact-person record of a person account. Only psNachname is filled, from the
 * account's ANSPRECHPARTNER value; first name, title, function and the remaining fields keep their
 * empty defaults.
 */
using System;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoAnsprechpartner : MtaObjekt
    {
        private String psVorname = "";
        private String psNachname = "";
        private String psTitel = "";
        private String psFunktion = "";
        private String pbStandardAnsp = "";
        private String plGeschlecht = "";
        private String psBriefanrede = "";
        private String psAnredeSchluessel = "";

        public MtapoAnsprechpartner() : base("poAnsprechpartner")
        {
            
        }

        /// <summary>
        /// The default indent is 2, but MtaLieferant passes its own indent plus 2. The lines go to
        /// SchreibeMta only when the collected text is non-empty. Whether an account without a
        /// contact name still gets a record therefore depends on what Static.AusgabeZeile returns
        /// for empty values.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 2, bool Komplett = true)
        {
            psNachname = Static.HochkommaEntfernen(Person.ANSPRECHPARTNER);
            String Inhalt = SammleInhalt(Einzug);
            if (Inhalt.Length > 0)
            {
                SchreibeMta(buildMtaAusgabe, Inhalt, Einzug, Komplett);
            }
        }

        /// <summary>
        /// The order of these lines is their order in the record, with psNachname second.
        /// </summary>
        private String SammleInhalt(int Einzug)
        {
            return "" +
                Static.AusgabeZeile(psVorname, "psVorname", Einzug, requiered: true) +
                Static.AusgabeZeile(psNachname, "psNachname", Einzug, requiered: true) +
                Static.AusgabeZeile(psTitel, "psTitel", Einzug, requiered: true) +
                Static.AusgabeZeile(psFunktion, "psFunktion", Einzug, requiered: true) +
                Static.AusgabeZeile(pbStandardAnsp, "pbStandardAnsp", Einzug, requiered: true) +
                Static.AusgabeZeile(plGeschlecht, "plGeschlecht", Einzug, requiered: true) +
                Static.AusgabeZeile(psBriefanrede, "psBriefanrede", Einzug, requiered: true) +
                Static.AusgabeZeile(psAnredeSchluessel, "psAnredeSchluessel", Einzug, requiered: true) +
                "";
        }
    }
}
