/*
 * Writes a customer reference inside a list: one plNummer line under the tag name "Kunde", passed
 * to SchreibeMta with true.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaKundeInListe : MtaObjekt
    {

        public string plNummer = "";      // PktNr

        public MtaKundeInListe() : base("Kunde")
        {
            // leer
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, string KundenNummer, int Einzug = 6)
        {
            this.plNummer = Static.HochkommaEntfernen(KundenNummer);
            string x = "";
            x += Static.AusgabeZeile(plNummer, "plNummer", Einzug,true,false);

            // Unlike the full customer writer, this call is made even when the formatted line is
            // empty.
            this.SchreibeMta(buildMtaAusgabe, x, Einzug, true);
        }





    }
}
