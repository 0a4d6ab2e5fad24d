/*
 * Writes a salutation-key list record with the fields psAnredeSchl and psKeyBriefanrede. This
 * class never assigns either field, so both keep their empty initial values. SchreibeMtaObjekt
 * collects both lines and passes them to SchreibeMta only when the collected text is non-empty.
 */
using System;
using System.Windows.Forms;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaAnredeSchluesselListe : MtaObjekt
    {
        private String psAnredeSchl = "";
        private String psKeyBriefanrede = "";

        public MtaAnredeSchluesselListe() : base("AnredeSchluesselListe")
        {

        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Common.Parameter.Personenkonto Person, int Einzug = 4, bool Komplett = true)
        {
            String Inhalt = SammleInhalt(Einzug);
            if (Inhalt.Length > 0)
            {
                SchreibeMta(buildMtaAusgabe, Inhalt, Einzug, Komplett);
            }
        }

        private String SammleInhalt(int Einzug)
        {
            return "" +
                Static.AusgabeZeile(psAnredeSchl, "psAnredeSchl", Einzug, requiered: true) +
                Static.AusgabeZeile(psKeyBriefanrede, "psKeyBriefanrede", Einzug, requiered: true) +
                "";
        }
    }
}
