/*
 * Writes a poKommunikationTyp block from a type code and a label, followed by a remark field, when
 * the formatted lines are not all empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoKommunikationTyp : MtaObjekt
    {
        private string plKomMittTyp = "";
        private string psBezeichnung = "";
        private string psBemerkung = "";

        public MtapoKommunikationTyp() : base("poKommunikationTyp")
        {
            // leer
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, string KommunikatioTyp, string Kommunikationsbezeichung, int Einzug = 4, bool Komplett = false)
        {
            // The type code is stored as given, while the label goes through
            // Static.HochkommaEntfernen. MtapoKommunikation passes codes such as "1" or "7" here.
            this.plKomMittTyp = KommunikatioTyp;
            this.psBezeichnung = Static.HochkommaEntfernen(Kommunikationsbezeichung);

            string x = this.SammleInhalt(Einzug);

            if (x.Length > 0)
            {
                this.SchreibeMta(buildMtaAusgabe, x, Einzug, Komplett);
            }


        }
        private string SammleInhalt(int Einzug)
        {
            string x = "";

            x += Static.AusgabeZeile(plKomMittTyp, "plKomMittTyp", Einzug, true, true);
            x += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, true, true);
            x += Static.AusgabeZeile(psBemerkung, "psBemerkung", Einzug, true, true);
            return x;
        }
    }
}
