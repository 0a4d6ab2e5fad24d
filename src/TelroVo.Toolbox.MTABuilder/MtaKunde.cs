/*
 * Writes one customer record to a BuildMtaBuchung. It copies selected Personenkonto values into
 * private fields, formats all fields as lines in a fixed order and passes them to the inherited
 * SchreibeMta under the tag name "Kunde". It then lets six child writers, from MtapoHausAnschrift
 * to MtapoBankKonto, write their parts two indent steps deeper. The private fields are state
 * shared between SchreibeMtaObjekt, which fills them, and SammleInhalt, which reads them, so they
 * must be filled first.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaKunde : MtaObjekt
    {
        private string plKundeNr = "";      // PktNr
        
        private string psBezeichnung = "";      // Erst11/Erst22/Erst33
        private string psKurzname = "";         // Kursch
        /// <summary>
        /// This field, like every other one not assigned in SchreibeMtaObjekt, is private and set
        /// nowhere else in the class, so SammleInhalt formats it with its initial empty string.
        /// </summary>
        private string pdtZeitraumVon = "";
        private string pdtZeitraumBis = "";
        private string psZuHaenden = "";
        private string psUStIdfk = "";            // USTID

        // **************************************************************************************************************

        private string pbyMaxStufe = "";
        private string pbyMaxStufeAusgeben = "";
        
        // *************************************************************************************************************
        private string psMemo = "";

        // *************************************************************************************************************
        private string pbyVorzugswaehrung = "";     // Prefwsi
        private string psDevisenWaehr = "";
        private string PlDevisenTyp = "";

        // *************************************************************************************************************
        private string plSammel = "";         // Sammelk
        private string pcKreditLimit = "";    // kreditl

        private string pbyOhneZave = "";                // olszave
        private string pbyZahlart = "";

        private string pbKappung = "";
        private string pbZahlAvis = "";
        private string pbyZahlungsAvis = "";
        private string piDruckZahlungsAvis = "";
        private string pbyAvisPrenotification = "";
        private string pbyGutschrift = "";
        private string pbySperren = "";
        private string psSperrgrund = "";
        private string pbyMaSperren = "";
        private string psMaSperrgrund = "";
        private string pbyMailversand = "";
        private string pbyMailStufe = "";
        private string psEntgeltregelung = "";
        private string psEntgeltregelungKz = "";
        private string psAusfuehrungsart = "";
        private string psAusfuehrungsartKz = "";
        private string psWeisungsschluessel = "";
        private string psWeisungsschluesselKz = "";
        private string pbyPreNotification = "";
        private string pbyPreNotificationArt = "";
        private string plPreNotificationTage = "";

        /// <summary>
        /// The tag name "Kunde" is the same one MtaKundeInListe uses for its short list entry.
        /// </summary>
        public MtaKunde() : base("Kunde")
        {
            // leer
        }

        /// <summary>
        /// The customer's own lines go to SchreibeMta with false as the last argument, while each
        /// child writer is called with true at Einzug + 2.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Kunde, int Einzug = 0, bool Komplett = false)
        {
            // Seven values are copied from the Personenkonto, each passed through
            // Static.HochkommaEntfernen. The order of these assignments does not matter, because
            // nothing is formatted until SammleInhalt runs.
            this.plKundeNr = Static.HochkommaEntfernen(Kunde.KONTO);
            // The three name parts are joined with single spaces whether or not they are empty. If
            // they come back as "Nord", "" and "", the result is "Nord" with two trailing spaces,
            // and the field is never an empty string.
            this.psBezeichnung = Static.HochkommaEntfernen(Kunde.BEZEICHNUNG) + " " + Static.HochkommaEntfernen(Kunde.BEZEICHNUNG2) + " " + Static.HochkommaEntfernen(Kunde.BEZEICHNUNG3);
            this.psKurzname = Static.HochkommaEntfernen(Kunde.KURZBEZ);
            this.psUStIdfk = Static.HochkommaEntfernen(Kunde.USTID);
            this.pcKreditLimit = Static.HochkommaEntfernen(Kunde.KREDITLIMIT);
            this.pbyZahlart = Static.HochkommaEntfernen(Kunde.ZAHLUNGSART);
            this.plSammel = Static.HochkommaEntfernen(Kunde.VERDICHTKONTO);

            // When SammleInhalt returns an empty string, nothing is written, not even the child
            // objects.
            string x = this.SammleInhalt(Einzug);
            if (x.Length > 0)
            {
                // Einzug is passed unchanged, so the customer's lines sit at the caller's indent
                // while the children sit two steps deeper; with the default of 0 that is 0 and 2.
                this.SchreibeMta(buildMtaAusgabe, x, Einzug, false);

                // The children follow the customer's own lines in this fixed order and each reads
                // the same Personenkonto. Reordering these calls changes the order in which they
                // are written to buildMtaAusgabe.
                var HausAnschrift = new MtapoHausAnschrift();
                HausAnschrift.SchreibeMtaObjekt(buildMtaAusgabe, Kunde, Einzug + 2, true);

                var PostAnschrift = new MtapoPostAnschrift();
                PostAnschrift.SchreibeMtaObjekt(buildMtaAusgabe, Kunde, Einzug + 2, true);

                var poKommunikation = new MtapoKommunikation();
                poKommunikation.SchreibeMtaObjekt(buildMtaAusgabe, Kunde, Einzug + 2, true);

                var poAnsprechpartner = new MtapoAnsprechpartner();
                poAnsprechpartner.SchreibeMtaObjekt(buildMtaAusgabe, Kunde, Einzug + 2, true);

                var poAnrede = new MtapoAnrede();
                poAnrede.SchreibeMtaObjekt(buildMtaAusgabe, Kunde, Einzug + 2, true);

                var poBankKonto = new MtapoBankKonto();
                poBankKonto.SchreibeMtaObjekt(buildMtaAusgabe, Kunde, Einzug + 2, true);
            }
        }

        /// <summary>
        /// Formats every field in a fixed order with the same indent and concatenates the results.
        /// The fourth argument is true for plKundeNr through pbyMaxStufe, for psMemo,
        /// pbyVorzugswaehrung and pbKappung, and false for all others; the fifth is true
        /// throughout.
        /// </summary>
        private string SammleInhalt(int Einzug)
        {
            string x = "";

           x += Static.AusgabeZeile(plKundeNr,"plKundeNr", Einzug,true,true);
           x += Static.AusgabeZeile(psBezeichnung,"psBezeichnung", Einzug,true,true);
           x += Static.AusgabeZeile(psKurzname, "psKurzname", Einzug,true,true);
           x += Static.AusgabeZeile(pdtZeitraumVon, "pdtZeitraumVon", Einzug,true,true);
           x += Static.AusgabeZeile(pdtZeitraumBis, "pdtZeitraumBis", Einzug,true,true);
           x += Static.AusgabeZeile(psZuHaenden, "psZuHaenden", Einzug,true,true);
           x += Static.AusgabeZeile(psUStIdfk, "psUStIdfk", Einzug,true,true);
           x += Static.AusgabeZeile(pbyMaxStufe, "pbyMaxStufe", Einzug,true,true);
           x += Static.AusgabeZeile(pbyMaxStufeAusgeben, "pbyMaxStufeAusgeben", Einzug,false,true);
           x += Static.AusgabeZeile(psMemo, "psMemo",  Einzug,true,true);
           x += Static.AusgabeZeile(pbyVorzugswaehrung, "pbyVorzugswaehrung", Einzug,true,true);
           x += Static.AusgabeZeile(psDevisenWaehr, "psDevisenWaehr", Einzug,false,true);
           x += Static.AusgabeZeile(PlDevisenTyp, "PlDevisenTyp", Einzug,false,true);
           x += Static.AusgabeZeile(plSammel, "plSammel", Einzug,false,true);
           x += Static.AusgabeZeile(pcKreditLimit, "pcKreditLimit", Einzug,false,true);
           x += Static.AusgabeZeile(pbyOhneZave, "pbyOhneZave", Einzug,false,true);
           x += Static.AusgabeZeile(pbyZahlart, "pbyZahlart", Einzug,false,true);
           x += Static.AusgabeZeile(pbKappung, "pbKappung", Einzug,true,true);
           x += Static.AusgabeZeile(pbZahlAvis, "pbZahlAvis", Einzug,false,true);
           x += Static.AusgabeZeile(pbyZahlungsAvis, "pbyZahlungsAvis", Einzug,false,true);
           x += Static.AusgabeZeile(piDruckZahlungsAvis, "piDruckZahlungsAvis", Einzug,false,true);
           x += Static.AusgabeZeile(pbyAvisPrenotification, "pbyAvisPrenotification", Einzug,false,true);
           x += Static.AusgabeZeile(pbyGutschrift, "pbyGutschrift", Einzug,false,true);
           x += Static.AusgabeZeile(pbySperren, "pbySperren", Einzug,false,true);
           x += Static.AusgabeZeile(psSperrgrund, "psSperrgrund", Einzug,false,true);
           x += Static.AusgabeZeile(pbyMaSperren, "pbyMaSperren", Einzug,false,true);
           x += Static.AusgabeZeile(psMaSperrgrund, "psMaSperrgrund", Einzug,false,true);
           x += Static.AusgabeZeile(pbyMailversand, "pbyMailversand", Einzug,false,true);
           x += Static.AusgabeZeile(pbyMailStufe, "pbyMailStufe", Einzug,false,true);
           x += Static.AusgabeZeile(psEntgeltregelung, "psEntgeltregelung", Einzug,false,true);
           x += Static.AusgabeZeile(psEntgeltregelungKz, "psEntgeltregelungKz", Einzug,false,true);
           x += Static.AusgabeZeile(psAusfuehrungsart, "psAusfuehrungsart", Einzug,false,true);
           x += Static.AusgabeZeile(psAusfuehrungsartKz, "psAusfuehrungsartKz", Einzug,false,true);
           x += Static.AusgabeZeile(psWeisungsschluessel, "psWeisungsschluessel", Einzug,false,true);
           x += Static.AusgabeZeile(psWeisungsschluesselKz, "psWeisungsschluesselKz", Einzug,false,true);
           x += Static.AusgabeZeile(pbyPreNotification, "pbyPreNotification", Einzug,false,true);
           x += Static.AusgabeZeile(pbyPreNotificationArt, "pbyPreNotificationArt", Einzug,false,true);
           x += Static.AusgabeZeile(plPreNotificationTage, "plPreNotificationTage", Einzug,false,true);

            // An empty result is possible only if AusgabeZeile returns an empty string for every
            // field, including psBezeichnung, which always holds at least two spaces.
            return x;
        }



    }
}
