/*
 * Writes one poMahntexte object whose start tag carries an Id, as "[poMahntexte,ID]". SammleInhalt
 * collects its eight fields into text, which is passed to the base SchreibeMta.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoMahntexte : MtaObjekt
    {
        /// <summary>
        /// The Id goes into the start tag, so each instance is written as its own tagged block.
        /// </summary>
        public MtapoMahntexte(string ID) : base("poMahntexte", ID)
        {
        }
        private string piStufe = "";
        private string psStufeText = "";
        private string psMahntext = "";
        private string psAbschlusstext = "";
        private string psAbwFormular = "";
        private string piKulanztage = "";
        private string psMailBetreff = "";
        private string psMailText = "";
        /// <summary>
        /// Komplett defaults to true here, so start and [END] tags are written around the fields at
        /// indent Einzug (default 4); empty content writes nothing.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 4, bool Komplett = true)
        {
            string Info = (SammleInhalt(Einzug));
            if (Info.Length > 0) SchreibeMta(buildMtaAusgabe, Info, Einzug, Komplett);
        }

        private string SammleInhalt(int Einzug)
        {
            string Info = "";
            // piStufe and piKulanztage pass false as the fourth AusgabeZeile argument; the other
            // six fields pass true.
            Info += Static.AusgabeZeile(piStufe, "piStufe", Einzug, false, true);
            Info += Static.AusgabeZeile(psStufeText, "psStufeText", Einzug, true, true);
            Info += Static.AusgabeZeile(psMahntext, "psMahntext", Einzug, true, true);
            Info += Static.AusgabeZeile(psAbschlusstext, "psAbschlusstext", Einzug, true, true);
            Info += Static.AusgabeZeile(psAbwFormular, "psAbwFormular", Einzug, true, true);
            Info += Static.AusgabeZeile(piKulanztage , "piKulanztage", Einzug, false, true);
            Info += Static.AusgabeZeile(psMailBetreff, "psMailBetreff", Einzug, true, true);
            Info += Static.AusgabeZeile(psMailText, "psMailText", Einzug, true, true);

            return Info;
        }
    }
}
