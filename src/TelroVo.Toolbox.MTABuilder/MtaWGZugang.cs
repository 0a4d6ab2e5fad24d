/*
 * Writes the Zugang block nested inside Grundangaben. When both fields are empty or zero,
 * AusgabeZeile yields nothing, and no block, not even [END], is written.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGZugang
    {
        public string psBezeichnung = "";
        public string pcWert = "";
        /// <summary>
        /// Einzug has no default here; Grundangaben passes its own indent plus 2.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Wirtschaftsgut inventarStamm, int Einzug)
        {
            string zeilen = "";

            zeilen += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug);
            zeilen += Static.AusgabeZeile(pcWert, "pcWert", Einzug);

            if (zeilen.Length > 0)
            {
                zeilen = Static.Einzug(Einzug) + "[Zugang]" + zeilen;
                zeilen = zeilen + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(zeilen);
            }
        }
    }
}
