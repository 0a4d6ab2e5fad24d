/*
 * Writes a poVerwendungszweck block from eight private fields formatted in a fixed order at one
 * indent, and writes nothing when all eight lines come back empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoVerwendungszweck : MtaObjekt
    {
        private string DTA = "";
        private string Scheck = "";
        private string Ueberweisung = "";
        private string DTAZV = "";
        private string Lastschrift = "";
        private string SEPAUeberweisung = "";
        private string SEPALastschrift = "";
        private string SEPAUeberweisungBeleg = "";

        public MtapoVerwendungszweck() : base("poVerwendungszweck")
        {
            // leer
        }

        /// <summary>
        /// Einzug sets the indent for both the lines and SchreibeMta, and Komplett is passed on
        /// unchanged. Its default is true, unlike in MtapoBank and MtapoKommunikationTyp.
        /// </summary>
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


            // All eight calls use true for both flags, so the fields differ only in value, name
            // and position in the output.
            x += Static.AusgabeZeile(DTA, "DTA", Einzug, true,true);
            x += Static.AusgabeZeile(Scheck, "Scheck", Einzug, true, true);
            x += Static.AusgabeZeile(Ueberweisung, "Ueberweisung", Einzug, true, true);
            x += Static.AusgabeZeile(DTAZV, "DTAZV", Einzug, true, true);
            x += Static.AusgabeZeile(Lastschrift, "Lastschrift", Einzug, true, true);
            x += Static.AusgabeZeile(SEPAUeberweisung, "SEPAUeberweisung", Einzug, true, true);
            x += Static.AusgabeZeile(SEPALastschrift, "SEPALastschrift", Einzug, true, true);
            x += Static.AusgabeZeile(SEPAUeberweisungBeleg, "SEPAUeberweisungBeleg", Einzug, true, true);

            return x;
        }

    }
}
