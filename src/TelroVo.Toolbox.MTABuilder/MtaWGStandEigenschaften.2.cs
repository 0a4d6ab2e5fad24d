/*
 * Writes a "[StandEigenschaften]" block from plKostenkreis and psKostenstelle, which callers set
 * before calling SchreibeMtaObjekt; its default indent of 6 nests it deeper than the 4 used by the
 * sibling blocks.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGStandEigenschaften
    {
        public string plKostenkreis = "";
        public string psKostenstelle = "";

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Wirtschaftsgut inventarStamm, int Einzug = 6)
        {
            var mtaString = "";

            mtaString += Static.AusgabeZeile(plKostenkreis, "plKostenkreis", Einzug);
            mtaString += Static.AusgabeZeile(psKostenstelle, "psKostenstelle", Einzug);

            // Nothing is written when the two field lines produce no text.
            if (mtaString.Length > 0)
            {
                mtaString = Static.Einzug(Einzug) + "[StandEigenschaften]" + mtaString;
                mtaString = mtaString + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(mtaString);
            }
        }
    }
}
