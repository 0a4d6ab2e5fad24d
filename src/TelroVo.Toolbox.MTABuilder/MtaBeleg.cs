/*
 * Builds the [Beleg] block that describes one booking's linked document by its path or link.
 * GetMtaBeleg fills the fields from the booking's BELEGLINK and renders them with
 * SchreibeMtaObjekt. It returns an empty string when there is no link, so the caller can skip the
 * block.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaBeleg
    {

        public string pbyDokTyp = "";       //1 - Beleg (interne Dokumentennummer)
                                            //2 - Archiv (interne Archivnummer)
                                            //3 - Dokumentenname (URLs)
        public string pbyTyp = "";
        public string psArchivNummer = "";
        public string psDokPfadName = "";

        /// <summary>
        /// Returns an empty string when none of the four lines produced text, so no empty
        /// [Beleg]/[END] pair is written.
        /// </summary>
        public string SchreibeMtaObjekt(int Einzug = 8)
        {
            string p = "";
            p += Static.AusgabeZeile(pbyDokTyp, "pbyDokTyp", Einzug, true, true);
            p += Static.AusgabeZeile(pbyTyp, "pbyTyp", Einzug, true, true);
            p += Static.AusgabeZeile(psArchivNummer, "psArchivNummer", Einzug, true, true);
            p += Static.AusgabeZeile(psDokPfadName, "psDokPfadName", Einzug, true, true);

            if (p.Length > 0)
            {
                p = Static.Einzug(Einzug) + "[Beleg]" + p;
                p += "\r\n" + Static.Einzug(Einzug) + "[END]";
                return p;
            }
            return "";
        }

        public string GetMtaBeleg(Buchung EinzelBuchung, int DokSBA, int Einzug)
        {
            // A null link is treated like an empty one, so both lead to an empty result.
            string p = (string.IsNullOrEmpty(EinzelBuchung.BELEGLINK)) ? "" : EinzelBuchung.BELEGLINK;

            if (p.Length > 0)
            {
                pbyDokTyp = "3";
                psDokPfadName = p;
                return SchreibeMtaObjekt(Einzug);
            }

            return "";
        }

    }
}
