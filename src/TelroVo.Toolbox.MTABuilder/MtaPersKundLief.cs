/*
 * Writes a list of customer or supplier accounts into the already opened MTA file and then
 * finishes the file. The data kind from the constructor picks MtaKunde or MtaLieferant. Each
 * account gets a new writer, which emits its start tag, content and end tag at indent 0.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaPersKundLief : MtaObjekt
    {
        private BuildMTA.DatenArt DatenArt;

        public MtaPersKundLief(BuildMTA.DatenArt datenart) : base("")
        {
            DatenArt = datenart;
        }
        /// <summary>
        /// Returns the result of BeendeMtaDatei. An empty list still finishes the file, just with
        /// no records, and a data kind other than KU or LIE writes no records either.
        /// </summary>
        public bool SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, List<Personenkonto> PersKunLief, int Einzug = 0, bool Komplett = false)
        // Wird für Kunden und Lieferanten aufgerufen
        {
            foreach (Personenkonto PersKundLief in PersKunLief)
            {
                switch (DatenArt)
                {
                    case BuildMTA.DatenArt.KU:
                        MtaKunde mtaKnd = new MtaKunde();
                        mtaKnd.SchreibeMtaStartTag(buildMtaAusgabe, 0);
                        mtaKnd.SchreibeMtaObjekt(buildMtaAusgabe, PersKundLief, 0, false);
                        mtaKnd.SchreibeMtaEndTag(buildMtaAusgabe, 0);
                        break;
                    case BuildMTA.DatenArt.LIE:
                        MtaLieferant mtaLief = new MtaLieferant();
                        mtaLief.SchreibeMtaStartTag(buildMtaAusgabe, 0);
                        mtaLief.SchreibeMtaObjekt(buildMtaAusgabe, PersKundLief, 0, false);
                        mtaLief.SchreibeMtaEndTag(buildMtaAusgabe, 0);
                        break;
                }

            }

            return buildMtaAusgabe.BeendeMtaDatei("", false, "");
        }
    }
}
