/*
 * Builds the text of one [Stammkonto] block from an account number and description;
 * GetMtaStammkonto copies both from a Sachkonto and then calls SchreibeMtaObjekt, which returns
 * the block instead of writing it anywhere.
 */
using System;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaStammSachkonto
    {
        public string plNr = "";
        public string psBezeichnung = "";

        public string SchreibeMtaObjekt(int Einzug = 4)
        {
            string TextMta  = "";
            string sBezeichnungHC = Static.HochkommaEntfernen(psBezeichnung);
        
            // Both lines depend on the description alone, so an account whose description is empty
            // after Static.HochkommaEntfernen yields an empty string, even when plNr is set.
            if (!string.IsNullOrEmpty(sBezeichnungHC))
            {
                TextMta += Static.AusgabeZeile(plNr, "plNr", Einzug);
                TextMta += Static.AusgabeZeile(sBezeichnungHC, "psBezeichnung", Einzug);
            }

            if (TextMta.Length > 0)
            {
                TextMta = Static.Einzug(Einzug) + "[Stammkonto]" + TextMta;
                TextMta = TextMta + Environment.NewLine + Static.Einzug(Einzug) + "[END]";
            }

            return TextMta;
        }

        public string GetMtaStammkonto(Common.Parameter.Sachkonto EinzelSachkto, int Einzug)
        {
            // Null or empty values from the Sachkonto become "", so SchreibeMtaObjekt never
            // receives null.
            plNr = string.IsNullOrEmpty(EinzelSachkto.KONTO) ? "" : EinzelSachkto.KONTO;
            psBezeichnung = string.IsNullOrEmpty(EinzelSachkto.BEZEICHNUNG) ? "" : EinzelSachkto.BEZEICHNUNG;
            return SchreibeMtaObjekt(Einzug);
        }
    }
}
