/*
 * Writes one poMandat object with the start tag "[poMandat,ID]". SammleInhalt concatenates the
 * nine field lines in a fixed order, and SchreibeMtaObjekt hands the text to the base SchreibeMta
 * if it is non-empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoMandat : MtaObjekt
    {
        /// <summary>
        /// The constructor's ID becomes part of the start tag, so each instance is written as a
        /// separate tagged block.
        /// </summary>
        public MtapoMandat(string ID) : base("poMandat", ID)
        {
        }
        private string psBezeichnung = "";
        private string psBemerkung = "";
        private string pbHauptmandat = "";
        private string psMandatsreferenz = "";
        private string pbyLastschriftart = "";
        private string pbyZahlungsrythmus = "";
        private string pdtAusstellungsdatum = "";
        private string pdtLetzteVerwendung = "";
        private string pbUmdeutungsmandat = "";
        /// <summary>
        /// Unlike MtaMahnstammsatz and MtaPersonengruppe, Komplett defaults to true here, so the
        /// fields are enclosed in start and [END] tags at the same indent, default 4.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 4, bool Komplett = true)
        {
            string Info = (SammleInhalt(Einzug));
            if (Info.Length > 0) SchreibeMta(buildMtaAusgabe, Info, Einzug, Komplett);
        }

        /// <summary>
        /// All nine fields pass true, true to AusgabeZeile, and their order here is their order in
        /// the output.
        /// </summary>
        private string SammleInhalt(int Einzug)
        {
            string Info = "";
            Info += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, true, true);
            Info += Static.AusgabeZeile(psBemerkung, "psBemerkung", Einzug, true, true);
            Info += Static.AusgabeZeile(pbHauptmandat, "pbHauptmandat", Einzug, true, true);
            Info += Static.AusgabeZeile(psMandatsreferenz , "psMandatsreferenz", Einzug, true, true);
            Info += Static.AusgabeZeile(pbyLastschriftart, "pbyLastschriftart", Einzug, true, true);
            Info += Static.AusgabeZeile(pbyZahlungsrythmus, "pbyZahlungsrythmus", Einzug, true, true);
            Info += Static.AusgabeZeile(pdtAusstellungsdatum, "pdtAusstellungsdatum", Einzug, true, true);
            Info += Static.AusgabeZeile(pdtLetzteVerwendung, "pdtLetzteVerwendung", Einzug, true, true);
            Info += Static.AusgabeZeile(pbUmdeutungsmandat, "pbUmdeutungsmandat", Einzug, true, true);

            return Info;
        }
    }
}
