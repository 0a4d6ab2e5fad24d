/*
 * Turns one supplier account into a Lieferant record followed by its nested sub-records.
 * SchreibeMtaObjekt copies six values from the Personenkonto into fields, and every other field
 * keeps its empty default. SammleInhalt then renders all fields in a fixed order through
 * Static.AusgabeZeile. If that text is non-empty, it is written through SchreibeMta, followed by
 * the address, communication, contact, salutation and bank-account objects, each two indent steps
 * deeper. The caller writes the surrounding start and end tags.
 */
using System;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaLieferant : MtaObjekt
    {
        /// <summary>
        /// Every field is held as text and starts empty; only the six assigned in SchreibeMtaObjekt
        /// ever change.
        /// </summary>
        private String plLILiefNr                    = "";     // Nummer des Lieferanten
        private String psBezeichnung                 = "";     // Name des Lieferanten
        private String psKurzname                    = "";     // Kurzname des Lieferanten
        private String pdtZeitraumVon                = "";     // Gültigkeitszeitraum des Lieferanten
        private String pdtZeitraumBis                = "";
        private String psZuHaenden                   = "";     // Nummer einer Person, an welche die Korrespondenz
                                                              // gerichtet werden soll
        private String psUStIdfk                     = "";     // USt-IdNr. Beim Mandanten darf die USt-IdNr nicht oder nur
                                                              // einmalig vorhanden sein!
        private String psLIMemo                      = "";     // Memo
        private String pbyLIVorzugswaehrung          = "";     // Bearbeitung in Devisenbuchhaltung
        private String psDevisenWaehr                = "";     // ISO-Waehrungscode des Vorzugsdevisensachkontos (nur bei Pubyic 21)
        private String PlDevisenTyp                  = "";     // Devisensachkontotyp des Vorzugsdevisensachkontos (nur bei Pubyic 21)
        private String plSammel                      = "";     // Sammelkonto fuer Lieferant
        private String pbyLIOhneZave                 = "";     // Neuerfassung von OPs erlaubt
        private String pbyLIZahlart                  = "";     // Typ des Zahlungsverkehrs
        private String pbyZahlungsAvis               = "";     // Zahlungsavis
        private String pbLIZahlAvis                  = "";     // Zahlungsavis vorhanden (nur bei Pubyic 21 und davor!)
        private String piLiDruckZahlungsAvis         = "";     // Druckindikator fuer Zahlungsavis (nur bei Pubyic 21)
        private String pbyLIGutschrift               = "";     // Lastschriftverfahren
        private String pbyLIMaxStufe                 = "";     // Mahnverfahren: max. Stufe
        private String pbyLISperren                  = "";     // Kontosperre
        private String psLISperrgrund                = "";     // Kontosperrung Grund
        private String pbyMailversand                = "";     // E-Mailversand zulässig
        private String pdNummerBeiLief               = "";     // Our account number at vendor
        private String psEntgeltregelung             = "";     // Entgeltregelung"
        private String psEntgeltregelungKz           = "";     // Entgeltregelung (Sonstiger Wert)
        private String psAusfuehrungsart             = "";     // Ausfuehrungsart
        private String psAusfuehrungsartKz           = "";     // Ausfuehrungsart (Sonstiger Wert)
        private String psWeisungsschluessel          = "";     // Weisungsschluessel (SEPA)
        private String psWeisungsschluesselKz        = "";     // Weisungsschluessel (SEPA) Sonstiger Wert
        private String pbLIKappung                   = "";     // Sammellastschrift zulässig
        private String pbLILiefDivers                = "";     // pbyLIDiverse
        private String pbyPreNotification            = "";     // Vorabinformation verwenden
        private String pbyPreNotificationArt         = "";     // Vorabinformation
        private String plPreNotificationTage         = "";     // Vorabinformation Anzahl Tage

        public MtaLieferant() : base("Lieferant")
        {
           
        }

        /// <summary>
        /// Einzug is the indent of the supplier's own lines and the sub-objects use Einzug + 2, so
        /// with the default 0 they are written at 2. Each instance keeps the values of the last
        /// supplier passed in, which is why MtaPersKundLief creates a new one for every account.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto Lieferant, int Einzug = 0, bool Komplett = false)
        {
            // Each value passes through Static.HochkommaEntfernen before it is stored.
            this.plLILiefNr = Static.HochkommaEntfernen(Lieferant.KONTO);
            // The three name parts are joined with one space between each pair, and the spaces are
            // added even when a part is empty.
            this.psBezeichnung = Static.HochkommaEntfernen(Lieferant.BEZEICHNUNG) + " " + Static.HochkommaEntfernen(Lieferant.BEZEICHNUNG2) + " " + Static.HochkommaEntfernen(Lieferant.BEZEICHNUNG3);
            this.psKurzname = Static.HochkommaEntfernen(Lieferant.KURZBEZ);
            this.psUStIdfk = Static.HochkommaEntfernen(Lieferant.USTID);
            this.pbyLIZahlart = Static.HochkommaEntfernen(Lieferant.ZAHLUNGSART);
            this.plSammel = Static.HochkommaEntfernen(Lieferant.VERDICHTKONTO);

            String Inhalt = SammleInhalt(Einzug);
            // When the collected text is empty, neither the supplier nor any of its sub-objects is
            // written.
            if (Inhalt.Length > 0)
            {
                SchreibeMta(buildMtaAusgabe, Inhalt, Einzug);

                // The order of these six calls is the order of the nested records in the file.
                // Each sub-object receives the same Personenkonto and is written with Komplett set
                // to true.
                MtapoHausAnschrift mtapoHausAnschrift = new MtapoHausAnschrift();
                mtapoHausAnschrift.SchreibeMtaObjekt(buildMtaAusgabe, Lieferant, Einzug + 2, true);

                MtapoPostAnschrift mtapoPostAnschrift = new MtapoPostAnschrift();
                mtapoPostAnschrift.SchreibeMtaObjekt(buildMtaAusgabe, Lieferant, Einzug + 2, true);

                MtapoKommunikation mtapoKommunikation = new MtapoKommunikation();
                mtapoKommunikation.SchreibeMtaObjekt(buildMtaAusgabe, Lieferant, Einzug + 2, true);

                MtapoAnsprechpartner mtapoAnsprechpartner = new MtapoAnsprechpartner();
                mtapoAnsprechpartner.SchreibeMtaObjekt(buildMtaAusgabe, Lieferant, Einzug + 2, true);

                MtapoAnrede mtapoAnrede = new MtapoAnrede();
                mtapoAnrede.SchreibeMtaObjekt(buildMtaAusgabe, Lieferant, Einzug + 2, true);

                MtapoBankKonto mtapoBankKonto = new MtapoBankKonto();
                mtapoBankKonto.SchreibeMtaObjekt(buildMtaAusgabe, Lieferant, Einzug + 2, true);
            }
        }

        /// <summary>
        /// Produces the lines in field order, which is also their order in the record. plSammel is
        /// the only field passed without requiered: true.
        /// </summary>
        private String SammleInhalt(int Einzug)
        {
            return "" +
                Static.AusgabeZeile(plLILiefNr, "plLILiefNr", Einzug, requiered: true) +
                Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug, requiered: true) +
                Static.AusgabeZeile(psKurzname, "psKurzname", Einzug, requiered: true) +
                Static.AusgabeZeile(pdtZeitraumVon, "pdtZeitraumVon", Einzug, requiered: true) +
                Static.AusgabeZeile(pdtZeitraumBis, "pdtZeitraumBis", Einzug, requiered: true) +
                Static.AusgabeZeile(psZuHaenden, "psZuHaenden", Einzug, requiered: true) +
                Static.AusgabeZeile(psUStIdfk, "psUStIdfk", Einzug, requiered: true) +
                Static.AusgabeZeile(psLIMemo, "psLIMemo", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyLIVorzugswaehrung, "pbyLIVorzugswaehrung", Einzug, requiered: true) +
                Static.AusgabeZeile(psDevisenWaehr, "psDevisenWaehr", Einzug, requiered: true) +
                Static.AusgabeZeile(PlDevisenTyp, "PlDevisenTyp", Einzug, requiered: true) +
                Static.AusgabeZeile(plSammel, "plSammel", Einzug) +
                Static.AusgabeZeile(pbyLIOhneZave, "pbyLIOhneZave", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyLIZahlart, "pbyLIZahlart", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyZahlungsAvis, "pbyZahlungsAvis", Einzug, requiered: true) +
                Static.AusgabeZeile(pbLIZahlAvis, "pbLIZahlAvis", Einzug, requiered: true) +
                Static.AusgabeZeile(piLiDruckZahlungsAvis, "piLiDruckZahlungsAvis", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyLIGutschrift, "pbyLIGutschrift", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyLIMaxStufe, "pbyLIMaxStufe", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyLISperren, "pbyLISperren", Einzug, requiered: true) +
                Static.AusgabeZeile(psLISperrgrund, "psLISperrgrund", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyMailversand, "pbyMailversand", Einzug, requiered: true) +
                Static.AusgabeZeile(pdNummerBeiLief, "pdNummerBeiLief", Einzug, requiered: true) +
                Static.AusgabeZeile(psEntgeltregelung, "psEntgeltregelung", Einzug, requiered: true) +
                Static.AusgabeZeile(psEntgeltregelungKz, "psEntgeltregelungKz", Einzug, requiered: true) +
                Static.AusgabeZeile(psAusfuehrungsart, "psAusfuehrungsart", Einzug, requiered: true) +
                Static.AusgabeZeile(psAusfuehrungsartKz, "psAusfuehrungsartKz", Einzug, requiered: true) +
                Static.AusgabeZeile(psWeisungsschluessel, "psWeisungsschluessel", Einzug, requiered: true) +
                Static.AusgabeZeile(psWeisungsschluesselKz, "psWeisungsschluesselKz", Einzug, requiered: true) +
                Static.AusgabeZeile(pbLIKappung, "pbLIKappung", Einzug, requiered: true) +
                Static.AusgabeZeile(pbLILiefDivers, "pbLILiefDivers", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyPreNotification, "pbyPreNotification", Einzug, requiered: true) +
                Static.AusgabeZeile(pbyPreNotificationArt, "pbyPreNotificationArt", Einzug, requiered: true) +
                Static.AusgabeZeile(plPreNotificationTage, "plPreNotificationTage", Einzug, requiered: true) +
                "";
        }
    }
}
