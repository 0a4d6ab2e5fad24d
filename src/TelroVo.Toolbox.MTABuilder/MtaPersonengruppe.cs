/*
 * Writes a Personengruppe object with the two fields psBezeichnung and plNummer. SammleInhalt
 * collects them, and the text goes to the base SchreibeMta only when it is non-empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaPersonengruppe : MtaObjekt
    {
        public string psBezeichnung = "";
        public string plNummer = "";

        public MtaPersonengruppe() : base("Personengruppe")
        {
        }

        /// <summary>
        /// With the default Komplett = false, only the field lines are written, without the
        /// [Personengruppe] and [END] tags.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 6, bool Komplett = false)
        {
            string Inhalt = SammleInhalt(Einzug);
            if (Inhalt.Length > 0)
                SchreibeMta(buildMtaAusgabe, Inhalt, Einzug, Komplett);
        }

        private string SammleInhalt(int Einzug)
        {
            string Info = "";

            Info += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, true, true);
            Info += Static.AusgabeZeile(plNummer, "plNummer", Einzug, true, true);

            return Info;
        }
    }
}
