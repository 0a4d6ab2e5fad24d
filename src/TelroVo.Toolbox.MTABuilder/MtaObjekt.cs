/*
 * Base for MTA objects that write themselves through BuildMtaBuchung. It holds a tag name and an
 * optional Id, and writes "[name]" or "[name,Id]" as the start tag and "[END]" as the end tag,
 * both indented by Static.Einzug. Subclasses pass their collected content to SchreibeMta, which
 * adds the tags only when Komplett is true.
 */
namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaObjekt
    {
        private string name;
        private string Id;
        /// <summary>
        /// Set only by the two-argument constructor; it selects the "[name,Id]" form of the start
        /// tag.
        /// </summary>
        private bool ObjektMitId;

        public MtaObjekt(string ObjektName)
        {
            name = ObjektName;
        }

        public MtaObjekt(string ObjektName, string ObjektId)
        {
            name = ObjektName;
            Id = ObjektId;
            ObjektMitId = true;
        }

        public void SchreibeMtaStartTag(BuildMtaBuchung buildMtaAusgabe, int Einzug = 0)
        {
            if (ObjektMitId)
                buildMtaAusgabe.SchreibeMtaDatei(Static.Einzug(Einzug) + "[" + name + "," + Id + "]");
            else
                buildMtaAusgabe.SchreibeMtaDatei(Static.Einzug(Einzug) + "[" + name + "]");
        }

        public void SchreibeMtaEndTag(BuildMtaBuchung buildMtaAusgabe, int Einzug = 0)
        {
            buildMtaAusgabe.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
        }

        private protected void SchreibeMta(BuildMtaBuchung buildMtaAusgabe, string Inhalt, int Einzug = 0, bool Komplett = false)
        {
            // A leading "\r\n" is dropped so the written content does not begin with a line break;
            // this check needs content at least two characters long.
            if (Inhalt.Substring(0, 2) == "\r\n") Inhalt = Inhalt.Substring(2);
            if (Inhalt.Length > 0)
            {
                if (Komplett)
                    SchreibeMtaStartTag(buildMtaAusgabe, Einzug);

                buildMtaAusgabe.SchreibeMtaDatei(Inhalt);

                if (Komplett)
                    SchreibeMtaEndTag(buildMtaAusgabe, Einzug);
            }
        }
    }

}
