/*
 * Writes one Zahlungskondition object, passing the name and its ID to the MtaObjekt base.
 * SammleInhalt joins the twelve private fields into Tag=Wert lines. SchreibeMtaObjekt then hands
 * these lines, with the indent and the Komplett flag, to the inherited SchreibeMta, but only when
 * some line is left.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaZahlungskondition : MtaObjekt
    {
        public MtaZahlungskondition(string ID) : base("Zahlungskondition", ID) { }

        private string PsBezeichnung = "";
        private string PiGueltig = "";
        private string PiHauptkondition = "";
        private string piTageZahlungsziel = "";
        private string piSkTage1 = "";
        private string piSkTage2 = "";
        private string pcSkProz1 = "";
        private string pcSkProz2 = "";
        private string pcToleranzSkontobetrag = "";
        private string pcToleranzSkontoprozent = "";
        private string plFristverlaengerungSkonto = "";
        private string psFremdsystem = "";

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Person, int Einzug = 6, bool Komplett = false)
        {
            string zeilen = SammleInhalt(Einzug);
            // An empty result means every field was empty or was dropped as zero, and then no
            // block is written at all.
            if (zeilen.Length > 0)
            {
                SchreibeMta(buildMtaAusgabe, zeilen, Einzug, Komplett);
            }
        }

        /// <summary>
        /// Returns an empty string when nothing is set, since every line brings its own leading
        /// line break and nothing else is added.
        /// </summary>
        private string SammleInhalt(int Einzug)
        {
            string inhalt = "";
            // PiGueltig, PiHauptkondition, pcToleranzSkontobetrag and plFristverlaengerungSkonto
            // pass false, so a "0" or "0,00" in them is still written, while zero values in the
            // other fields are left out.
            inhalt = inhalt +
                      Static.AusgabeZeile(this.PsBezeichnung, "PsBezeichnung", Einzug) +
                      Static.AusgabeZeile(this.PiGueltig, "PiGueltig", Einzug, false) +
                      Static.AusgabeZeile(this.PiHauptkondition, "PiHauptkondition", Einzug, false) +
                      Static.AusgabeZeile(this.piTageZahlungsziel, "piTageZahlungsziel", Einzug) +
                      Static.AusgabeZeile(this.piSkTage1, "piSkTage1", Einzug) +
                      Static.AusgabeZeile(this.piSkTage2, "piSkTage2", Einzug) +
                      Static.AusgabeZeile(this.pcSkProz1, "pcSkProz1", Einzug) +
                      Static.AusgabeZeile(this.pcSkProz2, "pcSkProz2", Einzug) +
                      Static.AusgabeZeile(this.pcToleranzSkontobetrag, "pcToleranzSkontobetrag", Einzug, false) +
                      Static.AusgabeZeile(this.pcToleranzSkontoprozent, "pcToleranzSkontoprozent", Einzug) +
                      Static.AusgabeZeile(this.plFristverlaengerungSkonto, "plFristverlaengerungSkonto", Einzug, false) +
                      Static.AusgabeZeile(this.psFremdsystem, "psFremdsystem", Einzug);

            return inhalt;
        }
    }
}
