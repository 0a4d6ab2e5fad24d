/*
 * Builds the text of one [OffenerPosten] block and returns it as a string instead of writing it.
 * GetMtaOffenerPosten takes the text from MtaMahndaten as a nested sub-object and copies the
 * document date and the second document number from the OffenerPosten. It then calls
 * SchreibeMtaObjekt, which puts the field lines first and the nested text after them, and wraps
 * both in [OffenerPosten] and [END].
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaOffenerPosten
    {
        public string pbySperr_Kz = "";
        public string pdtGesperrtBis = "";
        public string pcSkto_Proz1 = "";
        public string pcSkto_Proz2 = "";
        public string pcSktofaehig = "";
        public string pdtDatum_Beleg_OP = "";
        public string pdtFaelligkeit = "";
        public string pdtSkto_Datum1  = "";
        public string pdtSkto_Datum2 = "";
        public string pdtValuta = "";
        public string plBeleg2_OP = "";
        public string psText_OP = "";
        public string piOPTyp = "";
        public string pbyLastschrift = "";
        public string psMandatsreferenz = "";

        /// <summary>
        /// Setting this appends the value to the nested text, joined to earlier values by "\r\n";
        /// an empty value is ignored. Values accumulate for the life of the instance, so reusing an
        /// instance carries earlier sub-objects into the next block.
        /// </summary>
        public string AddSubObjekt_OffenerPosten { 
            set
            {
                if (value.Length > 0 )
                {
                    if (SubObjekt_OffenerPosten.Length > 0)
                    {
                        SubObjekt_OffenerPosten += "\r\n" + value;
                    }
                    else
                    {
                        SubObjekt_OffenerPosten = value;
                    }
                }
            } 
            get { return SubObjekt_OffenerPosten; } }

        private string SubObjekt_OffenerPosten = "";

        /// <summary>
        /// Returns "" when neither the fields nor the sub-objects produced any text. Otherwise the
        /// opening tag sits directly in front of the first field line, and the [END] line uses the
        /// same indent Einzug (default 6).
        /// </summary>
        public string SchreibeMtaObjekt(int Einzug = 6)
        {
            string Inhalt = "";

            Inhalt += Static.AusgabeZeile(pbySperr_Kz, "pbySperr_Kz", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pdtGesperrtBis, "pdtGesperrtBis", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pcSkto_Proz1, "pcSkto_Proz1", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pcSkto_Proz2, "pcSkto_Proz2", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pcSktofaehig, "pcSktofaehig", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pdtDatum_Beleg_OP, "pdtDatum_Beleg_OP", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pdtFaelligkeit, "pdtFaelligkeit", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pdtSkto_Datum1, "pdtSkto_Datum1", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pdtSkto_Datum2, "pdtSkto_Datum2", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pdtValuta  , "pdtValuta", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(plBeleg2_OP, "plBeleg2_OP", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(psText_OP, "psText_OP", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(piOPTyp, "piOPTyp", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(pbyLastschrift, "pbyLastschrift", Einzug, true, true);
            Inhalt += Static.AusgabeZeile(psMandatsreferenz, "psMandatsreferenz", Einzug, true, true);

            // Nested blocks go after all field lines, starting on a new line.
            if (SubObjekt_OffenerPosten.Length > 0)
            {
                Inhalt += "\r\n" + SubObjekt_OffenerPosten;
            }

            if (Inhalt.Length > 0) 
            { 
                Inhalt = Static.Einzug(Einzug) + "[OffenerPosten]" + Inhalt;
                Inhalt += "\r\n" + Static.Einzug(Einzug) + "[END]";
            }

            return Inhalt;
        }

        public string GetMtaOffenerPosten(OffenerPosten OffenerPosten, int Einzug)
        {
            MtaMahndaten mtaMahndaten = new MtaMahndaten();
            // The Mahndaten block is indented two steps deeper than the open item it belongs to.
            string Inhalt = mtaMahndaten.GetMtaMahndaten(OffenerPosten, Einzug + 2);
            if ( Inhalt.Length > 0)
            {
                AddSubObjekt_OffenerPosten = Inhalt;
            }
            // Only these two fields are filled from the source item; the other public fields keep
            // whatever values the caller has set, empty by default.
            pdtDatum_Beleg_OP = OffenerPosten.BELEGDATUM;
            plBeleg2_OP = OffenerPosten.BELEGNR2;
            return SchreibeMtaObjekt(Einzug);
        }

    }
}
