/*
 * Writes a "[Kostenstelle]" block built from the four public fields, so callers set them before
 * calling SchreibeMtaObjekt.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGKostenstelle
    {
        public string psKostenstelle = "";
        public string plKreis = "";
        public string pcBetrag = "";
        public string pcProzent = "";

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, object EinzelBuchung, int Einzug = 4)
        {
            var mtaString = "";

            mtaString += Static.AusgabeZeile(psKostenstelle, "psKostenstelle", Einzug);
            mtaString += Static.AusgabeZeile(plKreis, "plKreis", Einzug);
            mtaString += Static.AusgabeZeile(pcBetrag, "pcBetrag", Einzug);
            mtaString += Static.AusgabeZeile(pcProzent, "pcProzent", Einzug);


            // The block, framed by a "[Kostenstelle]" line and a CRLF plus "[END]" line at the
            // same indent, is written only when the field lines produced text; otherwise nothing
            // reaches the output.
            if (mtaString.Length > 0)
            {
                mtaString = Static.Einzug(Einzug) + "[Kostenstelle]" + mtaString;
                mtaString = mtaString + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(mtaString);
            }
        }
    }
}
