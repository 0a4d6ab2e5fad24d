/*
 * Writes a supplier reference inside a list in the same way as MtaKundeInListe. It writes one
 * plNummer line under the tag name "Lieferant" and hands it to SchreibeMta with true, even when
 * the line is empty.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaLieferantInListe : MtaObjekt
    {
        public string plNummer = "";      // PktNr

        public MtaLieferantInListe()
            : base("Lieferant")
        {
            // leer
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, string LieferantenNummer, int Einzug = 6)
        {
            this.plNummer = Static.HochkommaEntfernen(LieferantenNummer);
            string x = "";
            x += Static.AusgabeZeile(plNummer, "plNummer", Einzug, true, false);
            

            this.SchreibeMta(buildMtaAusgabe, x, Einzug, true);
        }




    }
}
