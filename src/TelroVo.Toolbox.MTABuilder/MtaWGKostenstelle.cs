/*
 * Writes one [Kostenstelle] block from the four public fields, which the caller sets before
 * calling. The block is framed by [END] and appended to the BuildMtaBuchung output only when the
 * fields produced any text.
 */
namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGKostenstelle
    {
        public string psKostenstelle = "";
        public string plKreis = "";
        public string pcBetrag = "";
        public string pcProzent = "";

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, object EinzelBuchung, int Einzug = 4)
        {
            string ZeileMta = "";

            ZeileMta += Static.AusgabeZeile(psKostenstelle, "psKostenstelle", Einzug);
            ZeileMta += Static.AusgabeZeile(plKreis, "plKreis", Einzug);
            ZeileMta += Static.AusgabeZeile(pcBetrag, "pcBetrag", Einzug);
            ZeileMta += Static.AusgabeZeile(pcProzent, "pcProzent", Einzug);

            if (ZeileMta.Length > 0)
            {
                ZeileMta = Static.Einzug(Einzug) + "[Kostenstelle]" + ZeileMta;
                ZeileMta = ZeileMta + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(ZeileMta);
            }
        }
    }
}
