/*
 * Wraps document blocks in a [Belege] block for one booking. GetMtaBelege asks a new MtaBeleg for
 * the booking's document block, indented two steps deeper, and adds it through
 * AddSubObjekt_Belege. It then sets the document count and reference kind to 1 and renders
 * everything with SchreibeMtaObjekt.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaBelege
    {
        public string plAnzDok = "";
        public string plAnzArchiv = "";
        public string pbyDokVerweisArt = "";
        private string SubObjekt_Belege = "";

        /// <summary>
        /// Setting appends rather than replaces: non-empty values are joined with CRLF and empty
        /// ones are ignored, so text builds up across calls on the same instance.
        /// </summary>
        public string AddSubObjekt_Belege
        {
            set
            {
                if (value.Length > 0)
                {
                    if (SubObjekt_Belege.Length > 0)
                    {
                        SubObjekt_Belege = SubObjekt_Belege + "\r\n" + value;
                    }
                    else
                    {
                        SubObjekt_Belege = value;
                    }
                }
            }
            get
            {
                return SubObjekt_Belege;
            }
        }

        public string SchreibeMtaObjekt(int Einzug = 6)
        {
            string p = "";
            p += Static.AusgabeZeile(plAnzDok, "plAnzDok", Einzug, true, true);
            p += Static.AusgabeZeile(plAnzArchiv, "plAnzArchiv", Einzug, true, true);
            p += Static.AusgabeZeile(pbyDokVerweisArt, "pbyDokVerweisArt", Einzug, true, true);
            // Nested blocks follow the own field lines on a new line, before the closing tag is
            // added.
            if (SubObjekt_Belege.Length > 0)
            {
                p = p + "\r\n" + SubObjekt_Belege;
            }

            if (p.Length > 0)
            {
                p = Static.Einzug(Einzug) + "[Belege]" + p;
                p += "\r\n" + Static.Einzug(Einzug) + "[END]";
                return p;
            }
            return "";
        }

        public string GetMtaBelege(Buchung Einzelbuchung, int DokSBA, int Einzug)
        {
            MtaBeleg mtaBeleg = new MtaBeleg();
            string p = mtaBeleg.GetMtaBeleg(Einzelbuchung, DokSBA, Einzug + 2);

            // Without a document block the whole [Belege] block is left out and an empty string is
            // returned.
            if (p.Length > 0)
            {
                AddSubObjekt_Belege = p;
                plAnzDok = "1";
                pbyDokVerweisArt = "1";
                return SchreibeMtaObjekt(Einzug);
            }

            return "";
        }


    }
}
