/*
 * Writes the Standort block of an asset. The location name comes from inventarStamm.Standort, and
 * the number and date range come from the public fields. The block header, then the nested
 * StandEigenschaften block two spaces deeper, then [END] are written by separate SchreibeMtaDatei
 * calls.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGStandort
    {
        public string psBezeichnung = "";
        public string plStandortNr = "";
        public string pdtDatumVon = "";
        public string pdtDatumBis = "";

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Wirtschaftsgut inventarStamm, int Einzug = 4)
        {
            psBezeichnung = string.IsNullOrEmpty(inventarStamm.Standort) ? "" : inventarStamm.Standort;
            string zeilen = "";
            // All four values must be non-empty before any line is built; otherwise nothing at all
            // is written.
            if ((psBezeichnung.Length > 0) && (plStandortNr.Length > 0) && (pdtDatumVon.Length > 0) && (pdtDatumBis.Length > 0))
            {
                zeilen += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug);
                zeilen += Static.AusgabeZeile(plStandortNr, "plStandortNr", Einzug);
                zeilen += Static.AusgabeZeile(pdtDatumVon, "pdtDatumVon", Einzug);
                zeilen += Static.AusgabeZeile(pdtDatumBis, "pdtDatumBis", Einzug);
            }
            // AusgabeZeile can still drop values of "0" or "0,00", so this second check decides
            // whether the block appears.
            if (zeilen.Length > 0)
            {
                zeilen = Static.Einzug(Einzug) + "[Standort]" + zeilen;
                buildMtaAusgabe.SchreibeMtaDatei(zeilen);

                MtaWGStandEigenschaften mtaStandEigenschaften = new MtaWGStandEigenschaften();
                mtaStandEigenschaften.SchreibeMtaObjekt(buildMtaAusgabe, inventarStamm, Einzug + 2);
                buildMtaAusgabe.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
            }
        }

    }
}
