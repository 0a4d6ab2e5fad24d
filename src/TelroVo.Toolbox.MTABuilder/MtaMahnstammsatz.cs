/*
 * Collects the fields of a Mahnstammsatz object into text and hands it to the MtaObjekt base,
 * which writes it under the tag name "Mahnstammsatz". SchreibeMtaObjekt calls SammleInhalt, which
 * concatenates one AusgabeZeile result per field in a fixed order. Only non-empty text is passed
 * on to SchreibeMta. With the default Komplett = false the base writes just the field lines, so
 * any surrounding start and end tags must come from the caller.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaMahnstammsatz : MtaObjekt
    {
        public MtaMahnstammsatz() : base("Mahnstammsatz")
        {
        }

        /// <summary>
        /// Each field is passed to AusgabeZeile with its own name as the key, giving one entry per
        /// field in the collected text.
        /// </summary>
        private string psBezeichnung = "";
        private string psStandardFormular = "";
        private string pbyStandard = "";
        private string piAutobuchMG = "";
        private string pcBetragsgrenzeMG = "";
        private string pdKontoInlandMG = "";
        private string pdKontoAuslandMG = "";
        private string pdKontoEGLandMG = "";
        private string piAutobuchVZ = "";
        private string pcBetragsgrenzeVZ = "";
        private string pdKontoInlandVZ = "";
        private string pdKontoAuslandVZ = "";
        private string pdKontoEGLandVZ = "";
        private string plOpNrMG = "";
        private string psBelegNummerVZ = "";
        private string psDrucktextVZ = "";
        private string psDrucktextMG = "";
        private string piTextZusatzVZ = "";
        private string piOptionenMG = "";
        private string piOptionenVZ = "";
        private string pbyVZBerechnung = "";

        /// <summary>
        /// Einzug (default 2) indents the field lines and, when Komplett is true, also the
        /// [Mahnstammsatz] start tag and the [END] end tag written by the base.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 2, bool Komplett = false)
        {
            string Info = (SammleInhalt(Einzug));
            // Empty content skips the base call entirely, so no tags are written even when
            // Komplett is true.
            if (Info.Length > 0) SchreibeMta(buildMtaAusgabe, Info, Einzug, Komplett);
        }

        /// <summary>
        /// The concatenation order here is the order of the lines in the output.
        /// </summary>
        private string SammleInhalt(int Einzug)
        {
            string Info = "";
            
            Info += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, true, true);
            Info += Static.AusgabeZeile(psStandardFormular, "psStandardFormular", Einzug, true, true);
            // pbyStandard is the only field in this list that passes false as the fourth
            // AusgabeZeile argument; all others pass true.
            Info += Static.AusgabeZeile(pbyStandard, "pbyStandard", Einzug, false, true);
            Info += Static.AusgabeZeile(piAutobuchMG, "piAutobuchMG", Einzug, true, true);
            Info += Static.AusgabeZeile(pcBetragsgrenzeMG, "pcBetragsgrenzeMG", Einzug, true, true);
            Info += Static.AusgabeZeile(pdKontoInlandMG, "pdKontoInlandMG", Einzug, true, true);
            Info += Static.AusgabeZeile(pdKontoAuslandMG, "pdKontoAuslandMG", Einzug, true, true);
            Info += Static.AusgabeZeile(pdKontoEGLandMG, "pdKontoEGLandMG", Einzug, true, true);
            Info += Static.AusgabeZeile(piAutobuchVZ, "piAutobuchVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(pcBetragsgrenzeVZ, "pcBetragsgrenzeVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(pdKontoInlandVZ, "pdKontoInlandVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(pdKontoAuslandVZ, "pdKontoAuslandVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(pdKontoEGLandVZ, "pdKontoEGLandVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(plOpNrMG, "plOpNrMG", Einzug, true, true);
            Info += Static.AusgabeZeile(psBelegNummerVZ, "psBelegNummerVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(psDrucktextVZ, "psDrucktextVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(psDrucktextMG, "psDrucktextMG", Einzug, true, true);
            Info += Static.AusgabeZeile(piTextZusatzVZ, "piTextZusatzVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(piOptionenMG, "piOptionenMG", Einzug, true, true);
            Info += Static.AusgabeZeile(piOptionenVZ, "piOptionenVZ", Einzug, true, true);
            Info += Static.AusgabeZeile(pbyVZBerechnung, "pbyVZBerechnung", Einzug, true, true);
            return Info;
        }
    }
}
