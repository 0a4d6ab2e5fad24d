/*
 * Formats the dunning data of one open item as a [Mahndaten] block, or returns an empty string
 * when there is no date line.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaMahndaten 
    {
        public string pbyMahnstufe = "";
        public string pdtMahndatum = "";

        public string SchreibeMtaObjekt(int Einzug = 8)
        {
            string x = "";
            // The date line decides everything. The level is formatted only when the date line is
            // non-empty and is then placed before it, so a level without a date gives an empty
            // result.
            string y = Static.AusgabeZeile(pdtMahndatum, "pdtMahndatum", Einzug,true,true);
            if (y.Length > 0)
            {
            x += Static.AusgabeZeile(pbyMahnstufe, "pbyMahnstufe", Einzug,false,true);
            x += y;
            }

            if (x.Length > 0)
            {
                x = Static.Einzug(Einzug) + "[Mahndaten]" + x;
                x = x + "\r\n" + Static.Einzug(Einzug) + "[END]";
            }

            return x;
        }

        public string GetMtaMahndaten(OffenerPosten OffenerPosten,
                                          int Einzug)
        {
            this.pbyMahnstufe = OffenerPosten.Mahnstufe;
            this.pdtMahndatum = OffenerPosten.MahnDatum;
            return this.SchreibeMtaObjekt(Einzug);
        }
    }
}
