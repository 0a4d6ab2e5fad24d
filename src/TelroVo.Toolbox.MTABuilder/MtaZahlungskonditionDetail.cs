/*
 * Writes a payment-condition detail as an MTA object. It gathers the text for its thirteen fields
 * through Static.AusgabeZeile and hands that text to the inherited SchreibeMta only when it is not
 * empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaZahlungskonditionDetail : MtaObjekt
    {
        private string plValutaVon = "";
        private string plValutaBis = "";
        private string plFallTyp = "";
        private string plFallFolgewert = "";
        private string plFallTag = "";
        private string plSkonto1Typ = "";
        private string plSkonto1Folgewert = "";
        private string plSkonto1Tag = "";
        private string pcSkonto1Prozent = "";
        private string plSkonto2Typ = "";
        private string plSkonto2Folgewert = "";
        private string plSkonto2Tag = "";
        private string pcSkonto2Prozent = "";

        /// <summary>
        /// The base object is named with the fixed type "ZahlungskonditionDetail" plus the given
        /// ID.
        /// </summary>
        public MtaZahlungskonditionDetail(string ID) : base("ZahlungskonditionDetail", ID)
        {
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug=6, bool Komplett=true) 
        {
            // The collected text decides whether anything is written, so an empty result produces
            // no output for this object.
            string data = this.SammleInhalt(Einzug);
            if (data.Length > 0)
              this.SchreibeMta(buildMtaAusgabe, data, Einzug, Komplett);
        }

        /// <summary>
        /// The order of concatenation fixes the order of the output lines, with the valuta fields
        /// first and the second discount last. The fourth argument is true only for plValutaVon,
        /// plValutaBis and pcSkonto1Prozent. Every call passes true as the last argument.
        /// </summary>
        private string SammleInhalt(int Einzug) =>
            string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat(string.Concat("", Static.AusgabeZeile(this.plValutaVon, "plValutaVon", Einzug, true, true)), Static.AusgabeZeile(this.plValutaBis, "plValutaBis", Einzug, true, true)), Static.AusgabeZeile(this.plFallTyp, "plFallTyp", Einzug, false, true)), Static.AusgabeZeile(this.plFallFolgewert, "plFallFolgewert", Einzug, false, true)), Static.AusgabeZeile(this.plFallTag, "plFallTag", Einzug, false, true)), Static.AusgabeZeile(this.plSkonto1Typ, "plSkonto1Typ", Einzug, false, true)), Static.AusgabeZeile(this.plSkonto1Folgewert, "plSkonto1Folgewert", Einzug, false, true)), Static.AusgabeZeile(this.plSkonto1Tag, "plSkonto1Tag", Einzug, false, true)), Static.AusgabeZeile(this.pcSkonto1Prozent, "pcSkonto1Prozent", Einzug, true, true)), Static.AusgabeZeile(this.plSkonto2Typ, "plSkonto2Typ", Einzug, false, true)), Static.AusgabeZeile(this.plSkonto2Folgewert, "plSkonto2Folgewert", Einzug, false, true)), Static.AusgabeZeile(this.plSkonto2Tag, "plSkonto2Tag", Einzug, false, true)), Static.AusgabeZeile(this.pcSkonto2Prozent, "pcSkonto2Prozent", Einzug, false, true));
    }
}
