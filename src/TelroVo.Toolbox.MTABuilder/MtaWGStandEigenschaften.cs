/*
 * Writes a [StandEigenschaften] block holding cost circle and cost centre from the public fields,
 * at a default indent of 6. It appends the block to the output only when some text resulted.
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
            string ZeileMta = "";

            ZeileMta += Static.AusgabeZeile(plKostenkreis, "plKostenkreis", Einzug);
            ZeileMta += Static.AusgabeZeile(psKostenstelle, "psKostenstelle", Einzug);

            if (ZeileMta.Length > 0)
            {
                ZeileMta = Static.Einzug(Einzug) + "[StandEigenschaften]" + ZeileMta;
                ZeileMta = ZeileMta + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(ZeileMta);
            }
        }
    }
}
