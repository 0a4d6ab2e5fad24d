/*
 * Copies an account's ISO code and quote-stripped country name into fields, turns the fields into
 * indented lines with SammleInhalt, and passes that text to SchreibeMta only when it is non-empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoLand : MtaObjekt
    {
        private string psKurzbezeichnung = "";
        private string psBezeichnung = "";
        private string psISOCode = "";
            
        public MtapoLand() : base("poLand")
        {
            // leer
        }


        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto KuLie, int Einzug = 8,bool Komplett = true)
        {
            // The ISO code is used as is; only the country name has quotes removed.
            this.psISOCode = KuLie.LandIsoCode;
            this.psKurzbezeichnung = Static.HochkommaEntfernen(KuLie.LAND);

            string x = this.SammleInhalt(Einzug);
            // If SammleInhalt returns no text, SchreibeMta is skipped, so no empty country object
            // is written.
            if (x.Length > 0)
            {
                this.SchreibeMta(buildMtaAusgabe, x, Einzug, Komplett);
            }
        }
        /// <summary>
        /// Appends one line per field, in a fixed order, each indented by Einzug.
        /// </summary>
        private string SammleInhalt(int Einzug)
        {
            string x = "";

            x += Static.AusgabeZeile(psKurzbezeichnung, "psKurzbezeichnung", Einzug, true, true);
            x += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, true, true);
            x += Static.AusgabeZeile(psISOCode, "psISOCode", Einzug, true, true);

            return x;
        }
    }
}
