/*
 * Builds the account block for one Sachkonto and returns it as a string. GetMtaStammkonto copies
 * KONTO and BEZEICHNUNG into the public fields and then calls SchreibeMtaObjekt, which reads only
 * those fields, so calling SchreibeMtaObjekt directly uses whatever values were set last.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaStammSachkonto
    {
        public string plNr = "";
        public string psBezeichnung = "";

        public string SchreibeMtaObjekt(int Einzug = 4)
        {
            var mtaString = "";

            var sBezeichnung = Static.HochkommaEntfernen(psBezeichnung);

            // An account with a number but an empty cleaned description produces no lines, so the
            // method returns an empty string rather than an empty block.
            if (!string.IsNullOrEmpty(sBezeichnung))
            {
                mtaString += Static.AusgabeZeile(plNr, "plNr", Einzug);
                mtaString += Static.AusgabeZeile(sBezeichnung, "psBezeichnung", Einzug);
            }

            if (mtaString.Length > 0)
            {
                mtaString = Static.Einzug(Einzug) + "[Stammkonto]" + mtaString;
                mtaString = mtaString + "\r\n" + Static.Einzug(Einzug) + "[END]";
            }

            return mtaString;
        }

        public string GetMtaStammkonto(Sachkonto EinzelSachkto, int Einzug)
        {
            plNr = string.IsNullOrEmpty(EinzelSachkto.KONTO) ? "" : EinzelSachkto.KONTO;
            psBezeichnung = string.IsNullOrEmpty(EinzelSachkto.BEZEICHNUNG) ? "" : EinzelSachkto.BEZEICHNUNG;

            return SchreibeMtaObjekt(Einzug);
        }
    }
}
