using System;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    /// <summary>
    /// Builds the [Grundangaben] block of one asset: copies master and development values into the
    /// string fields, writes them as tag=value lines, then nests the [Zugang] block before the
    /// closing [END].
    /// </summary>
    public class MtaWGGrundangaben
    {
        public string plNr = "";
        public string plAnlStammKontoNr = "";
        public string psAnlStammKontoBez = "";
        public string psBezeichnung = "";
        public string psKurzBezeichnung = "";
        public string pdtAnschaffungsdatum = "";
        public string pdtAFABeginn = "";
        public string psNoAfAArt = "";
        public string plNoAfAArt_id = "";
        public string pbyBemessungsgrundlage = "";
        public string pcBmglBetrag = "";
        public string plNDJahre = "";
        public string plNDMonate = "";
        public string plRNDJahreVorAfA = "";
        public string plRNDMonateVorAfA = "";
        public string plRNDJahreNachAfA = "";
        public string plRNDMonateNachAfA = "";
        public string pcAnschaffungskosten = "";
        public string pcNeuzugangGrundkosten = "";
        public string pcNeuzugangNebenkosten = "";
        public string pcBuchwertAnfangWJ = "";
        public string pcNoAfAProzent = "";
        public string pcNoAfABetrag = "";
        public string plNoAfAJahr = "";
        public string pckumNoAfAVorjahr = "";
        public string pcTeilAfABetrag = "";
        public string pckumTeilAfAVorjahr = "";
        public string pcBuchwertEndeWJ = "";
        public string pckumGesamtAfA = "";
        public string pcWertBweG = "";
        public string pbyAnsatzVSt = "";
        public string psLieferant = "";
        public string psZusatzText = "";
        public string pdtDatumAbgang = "";

        private string SubObjekt_Grundangaben = "";
        /// <summary>
        /// Setting this appends rather than replaces: a non-empty value is joined to earlier ones
        /// with a CRLF, and an empty value is ignored.
        /// </summary>
        public string AddSubObjekt_Grundangaben
        {
            get { return SubObjekt_Grundangaben; }
            set
            {
                if (value.Length > 0)
                {
                    if (SubObjekt_Grundangaben.Length>0) {
                        SubObjekt_Grundangaben = SubObjekt_Grundangaben + "\r\n" + value;
                    } else {                   
                        SubObjekt_Grundangaben = value;
                    }
                }

            }
        }
        public string plKostenstellenID = "";
        public string plSoAfAArt_ID = "";
        public string pckumSoAfAVorjahr = "";
        public string pcSoAfABmgl = "";
        public string pcSoAfABetrag = "";
        public string plSoAfAJahr = "";
        public string pcSoAfAProzent = "";
        public string pcSoAfAVerbrauchtProzentVorjahr = "";
        public string pcSoAfARestProzent = "";
        public string pcSoAfARestBetrag = "";
        public string plRestBZSoAfA = "";
        public string psTextSonderAfA = "";
        public string pbyAbschreibungsform = "";
        public string pbyHerkunft = "";
        public string plRahmenKontoNr = "";
        public string plSonderposten = "";
        public string pcSoPoKumVorjahr = "";
        public string pcSoPoEinstellungAktJahr = "";
        public string pcSoPoAufloesungAktJahr = "";
        public string pcSoPoGesamt = "";
        public string pcSoAfAGesamt = "";
        public string psFremdSoAfAArt = "";
        public string pcAHKEndeWJ = "";
        public string plNrBuchungskreis = "";
        public string PsKostNr1 = "";
        public string PsKostNr2 = "";
        public string PsKostNr3 = "";
        public string pbNegativesWG = "";

        /// <summary>
        /// Einzug is the indent depth in spaces; Static.Einzug takes a substring of an eight-space
        /// string, so Einzug + 2 for the nested block must stay at or below 8.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung,
                                      Wirtschaftsgut inventarStamm,
                                      Inventarentwicklung inventarEntwicklung,
                                      int Einzug = 4)
        {
            plNr = inventarStamm.Inventarnummer;
            plAnlStammKontoNr = Convert.ToString(inventarStamm.FibuKonto);
            psAnlStammKontoBez = "";
            // Left calls Text.Length, so a null InventarBezeichnung throws here.
            psBezeichnung = Static.Left(inventarStamm.InventarBezeichnung, 255);
            psKurzBezeichnung = Static.Left(inventarStamm.InventarBezeichnung, 15);
            pdtAnschaffungsdatum = inventarStamm.AKHKDatum;
            pdtAFABeginn = inventarStamm.Afa_BeginnDatum;
            psNoAfAArt = "";
            // Maps the source depreciation type code to the target id; unknown codes fall back to
            // "1".
            plNoAfAArt_id = BestimmeNoAFAId(inventarStamm.Afa_Art);
            pbyBemessungsgrundlage = "";
            pcBmglBetrag = "";
            // Splits useful life in months into whole years plus leftover months, e.g. 30 months
            // gives years "2" and months "6". Zero or negative months write "0" and "0".
            if (inventarStamm.NutzungsdauerMonate > 0)
            {
                // Convert.ToInt16 throws for more than 32767 months.
                int Jahre = Convert.ToInt16(inventarStamm.NutzungsdauerMonate) / 12;
                double dJahre = Convert.ToDouble(inventarStamm.NutzungsdauerMonate) / 12;
                plNDJahre = Jahre.ToString();
                // The remainder comes from integer arithmetic, so it always prints as a whole number.
                plNDMonate = (Convert.ToInt16(inventarStamm.NutzungsdauerMonate) % 12).ToString();
            }
            else {
                plNDJahre = "0"; 
                plNDMonate = "0";
            }

            // Without a matching development record, the fallback "0,00" uses a comma literal.
            // AusgabeZeile suppresses "0,00" only when its suppression flag is set, and here it is
            // passed as false.
            pcAnschaffungskosten = inventarEntwicklung != null ? inventarEntwicklung.Akhk_BeginnWj.ToString("0.00") : "0,00";
            pcBuchwertAnfangWJ = inventarStamm.StWertWjBeg.ToString("0.00");
            // Only the exact string "0" is replaced; values such as "0.00" pass through unchanged.
            pcNoAfAProzent = inventarStamm.Afa_Prozent != "0" ? inventarStamm.Afa_Prozent : "0,00";
            pcNoAfABetrag = (inventarEntwicklung != null) ? inventarEntwicklung.Afa_Zugang.ToString("0.00") : "0,00";
            pckumNoAfAVorjahr = inventarStamm.NAfaVj.ToString("0.00");
            pcBuchwertEndeWJ = inventarStamm.StWertWjEnd.ToString("0.00");
            pckumGesamtAfA = (inventarStamm.NAfaWjEnd).ToString("0.00");

            // For this provider the end book value is recomputed as AHK at year end minus the
            // accumulated depreciation, and it is also written as pcWertBweG. The recalculation
            // runs only when beginning AHK minus accumulated depreciation is not zero. Example:
            // AHK end 1000, depreciation 400 gives 600.00.
            if (buildMtaBuchung.Faktoren.ProviderName.ToLower() == "agenda")
            {
                if ((inventarStamm.AKHKBeginnWj - inventarStamm.NAfaWjEnd) != 0)
                {
                    double kumAfaAgenda = inventarStamm.NAfaWjEnd;
                    double buchwertEnde = inventarStamm.AKHKEndeWj - kumAfaAgenda;
                    pcBuchwertEndeWJ = buchwertEnde.ToString("0.00");
                    pcWertBweG = buchwertEnde.ToString("0.00");
                }
            }
            // Same recalculation as above, but the skip test also subtracts the residual value
            // Restwert.
            if (buildMtaBuchung.Faktoren.ProviderName.ToLower() == "addison")
            {
                if ((inventarStamm.AKHKBeginnWj - inventarStamm.NAfaWjEnd - inventarStamm.Restwert) != 0)
                {
                    double kumAfaAgenda = inventarStamm.NAfaWjEnd;
                    double buchwertEnde = inventarStamm.AKHKEndeWj - kumAfaAgenda;
                    pcBuchwertEndeWJ = buchwertEnde.ToString("0.00");
                    pcWertBweG = buchwertEnde.ToString("0.00");
                }
            }

            psLieferant = inventarStamm.LieferantenNr;

            // Only these two exact special-depreciation texts map to id "44"; any other text, or
            // null, gives "0".
            plSoAfAArt_ID = inventarStamm.SAfaArtText != null ? inventarStamm.SAfaArtText.Equals("§7g EStG kleine/mittlere Betriebe (01)") || inventarStamm.SAfaArtText.Equals("Sonderabschreibung § 7g Abs. 5 EStG") ? "44" : "0" : "0";
            // The non-torderel branch and the torderel branch set different special-depreciation fields;
            // pcSoAfABetrag and pcSoAfAProzent stay empty for torderel.
            if (buildMtaBuchung.Faktoren.ProviderName.ToLower() != "torderel")
            {
                pckumSoAfAVorjahr = inventarStamm.SAfaGes == 0 ? "0.00" : inventarStamm.SAfaGes.ToString("0.00");
                pcSoAfABetrag = inventarStamm.SAfaGes.ToString("0.00");
                pcSoAfAProzent = inventarStamm.SAfaGesProz;
            }
            if (buildMtaBuchung.Faktoren.ProviderName.ToLower() == "torderel")
            {
                pckumSoAfAVorjahr = inventarStamm.SAfaAufgeVj == 0 ? "0.00" : inventarStamm.SAfaAufgeVj.ToString("0.00");
            }
            psTextSonderAfA = inventarStamm.SAfaArtText;
            pcAHKEndeWJ = inventarStamm.AKHKEndeWj.ToString("0.00");
            plNrBuchungskreis = Convert.ToString(inventarStamm.Buchungskreis);
            // The booking circle number is passed through the redirection after it is converted,
            // so the written value can differ from the source.
            plNrBuchungskreis = buildMtaBuchung.BkUmleitung.ErsetzeBk(plNrBuchungskreis);
            PsKostNr1 = inventarStamm.Kost1;
            PsKostNr2 = inventarStamm.Kost2;

            string zeilen = "";

            zeilen += Static.AusgabeZeile(plNr, "plNr", Einzug);
            zeilen += Static.AusgabeZeile(plAnlStammKontoNr, "plAnlStammKontoNr", Einzug); //psComment: "'Anlagenstammkontonummer (verlinkt die MTA-Datei mit den Gruppenkontodaten)"),
            zeilen += Static.AusgabeZeile(psAnlStammKontoBez, "psAnlStammKontoBez", Einzug); //psComment: "'Anlagestammkontobezeichnung"),
            zeilen += Static.AusgabeZeile(psBezeichnung, "psBezeichnung", Einzug);
            zeilen += Static.AusgabeZeile(psKurzBezeichnung, "psKurzBezeichnung", Einzug);
            zeilen += Static.AusgabeZeile(pdtAnschaffungsdatum, "pdtAnschaffungsdatum", Einzug);
            zeilen += Static.AusgabeZeile(pdtAFABeginn, "pdtAFABeginn", Einzug); //psComment: "'AFA-Beginn (DD.MM.YYYY)"),
            zeilen += Static.AusgabeZeile(psNoAfAArt, "psNoAfAArt", Einzug); //psComment: "'Bezeichnung der AFA-Art (Häufig nur Informationscharakter!)
            zeilen += Static.AusgabeZeile(plNoAfAArt_id, "plNoAfAArt_id", Einzug);
            zeilen += Static.AusgabeZeile(pbyBemessungsgrundlage, "pbyBemessungsgrundlage", Einzug); //psComment: "'Bemessungsgrundlage der normalen AFA"),
            zeilen += Static.AusgabeZeile(pcBmglBetrag, "pcBmglBetrag", Einzug); //psComment: "'Betrag, der Sollbemessungsgrundlage entspricht"),
            // Passing false writes these fields even when they are "0" or "0,00"; the other fields
            // drop such zero values.
            zeilen += Static.AusgabeZeile(plNDJahre, "plNDJahre", Einzug, false);
            zeilen += Static.AusgabeZeile(plNDMonate, "plNDMonate", Einzug, false);
            zeilen += Static.AusgabeZeile(plRNDJahreVorAfA, "plRNDJahreVorAfA", Einzug);  //psComment: "'Jahre der Restnutzungsdauer vor AfA"),
            zeilen += Static.AusgabeZeile(plRNDMonateVorAfA, "plRNDMonateVorAfA", Einzug);  //psComment: "'Monate der Restnutzungsdauer vor AfA"),
            zeilen += Static.AusgabeZeile(plRNDJahreNachAfA, "plRNDJahreNachAfA", Einzug);  //psComment: "'Jahre der Restnutzungsdauer nach AfA"),
            zeilen += Static.AusgabeZeile(plRNDMonateNachAfA, "plRNDMonateNachAfA", Einzug);  //psComment: "'Monate der Restnutzungsdauer nach AfA"),
            zeilen += Static.AusgabeZeile(pcAnschaffungskosten, "pcAnschaffungskosten", Einzug, false);
            zeilen += Static.AusgabeZeile(pcNeuzugangGrundkosten, "pcNeuzugangGrundkosten", Einzug); //psComment: "'Neuzugang Grundkosten für das laufende Jahr
            zeilen += Static.AusgabeZeile(pcNeuzugangNebenkosten, "pcNeuzugangNebenkosten", Einzug); //psComment: "'Neuzugang Nebenkosten für das laufende Jahr
            zeilen += Static.AusgabeZeile(pcBuchwertAnfangWJ, "pcBuchwertAnfangWJ", Einzug, false);

            zeilen += Static.AusgabeZeile(pcNoAfAProzent, "pcNoAfAProzent", Einzug, false);
            zeilen += Static.AusgabeZeile(pcNoAfABetrag, "pcNoAfABetrag", Einzug, false);
            zeilen += Static.AusgabeZeile(plNoAfAJahr, "plNoAfAJahr", Einzug);  //psComment: "'Jahr einer eventuellen Absetzung für außergewöhnliche Abnutzung
            zeilen += Static.AusgabeZeile(pckumNoAfAVorjahr, "pckumNoAfAVorjahr", Einzug, false);
            zeilen += Static.AusgabeZeile(pcTeilAfABetrag, "pcTeilAfABetrag", Einzug); //psComment: "'Zeitanteilige ProRata-Temporis Abschreibung"),
            zeilen += Static.AusgabeZeile(pckumTeilAfAVorjahr, "pckumTeilAfAVorjahr", Einzug);  //psComment: "'ProRata-Temporis zum Vorjahr"),
            zeilen += Static.AusgabeZeile(pcBuchwertEndeWJ, "pcBuchwertEndeWJ", Einzug, false);
            zeilen += Static.AusgabeZeile(pckumGesamtAfA, "pckumGesamtAfA", Einzug, false);
            zeilen += Static.AusgabeZeile(pcWertBweG, "pcWertBweG", Einzug, false);
            zeilen += Static.AusgabeZeile(pbyAnsatzVSt, "pbyAnsatzVSt", Einzug);
            zeilen += Static.AusgabeZeile(psLieferant, "psLieferant", Einzug);
            zeilen += Static.AusgabeZeile(psZusatzText, "psZusatzText", Einzug);
            zeilen += Static.AusgabeZeile(pdtDatumAbgang, "pdtDatumAbgang", Einzug);
            zeilen += Static.AusgabeZeile(plKostenstellenID, "plKostenstellenID", Einzug);
            zeilen += Static.AusgabeZeile(plSoAfAArt_ID, "plSoAfAArt_ID", Einzug, false);
            zeilen += Static.AusgabeZeile(pckumSoAfAVorjahr, "pckumSoAfAVorjahr", Einzug, false);
            zeilen += Static.AusgabeZeile(pcSoAfABmgl, "pcSoAfABmgl", Einzug);  //psComment: "'Betrag in € der Bemessungsgrundlage der Sonderabschreibung"),
            zeilen += Static.AusgabeZeile(pcSoAfABetrag, "pcSoAfABetrag", Einzug); //psComment: "'Betrag in € abgesetzt"),
            zeilen += Static.AusgabeZeile(plSoAfAJahr, "plSoAfAJahr", Einzug); //psComment: "'Jahr der Sonderabschreibung"),
            zeilen += Static.AusgabeZeile(pcSoAfAProzent, "pcSoAfAProzent", Einzug); //psComment: "'Sonderabschreibung in Prozent"),
            // The tag spelling with a hyphen differs from the field name and is written exactly as
            // it stands.
            zeilen += Static.AusgabeZeile(pcSoAfAVerbrauchtProzentVorjahr, "pcSoAfAVerbraucht-ProzentVorjahr", Einzug);
            zeilen += Static.AusgabeZeile(pcSoAfARestProzent, "pcSoAfARestProzent", Einzug);  //psComment: "'Rest-Sonderabschreibung in Prozent"),
            zeilen += Static.AusgabeZeile(pcSoAfARestBetrag, "pcSoAfARestBetrag", Einzug); //psComment: "'Rest-Sonderabschreibung in Betrag"),
            zeilen += Static.AusgabeZeile(plRestBZSoAfA, "plRestBZSoAfA", Einzug); //psComment: "'Rest-BZ (Restbehaltefrist) für Sonder-AfA (nur bei SoPo)"),
            zeilen += Static.AusgabeZeile(psTextSonderAfA, "psTextSonderAfA", Einzug); //psComment: "'Erläuternder Text für Sonderabschreibung"),
            zeilen += Static.AusgabeZeile(pbyAbschreibungsform, "pbyAbschreibungsform", Einzug); //psComment: "'Abschreibungsform des WG"),
            zeilen += Static.AusgabeZeile(pbyHerkunft, "pbyHerkunft", Einzug); //psComment: "'Herkunft des WG"),
            zeilen += Static.AusgabeZeile(plRahmenKontoNr, "plRahmenKontoNr", Einzug); //psComment: "'Rahmenkontonummer (bei GWG-Sammelposten)"),
            zeilen += Static.AusgabeZeile(plSonderposten, "plSonderposten", Einzug);  //psComment: "'§ 6b-Sonderposten gemäß Entscheidung:"),
            zeilen += Static.AusgabeZeile(pcSoPoKumVorjahr, "pcSoPoKumVorjahr", Einzug); //psComment: "'Bisher kumulierter (Vorjahr) Betrag des Sonderpostens (nur bei SoPo)"),
            zeilen += Static.AusgabeZeile(pcSoPoEinstellungAktJahr, "pcSoPoEinstellungAkt-Jahr", Einzug);  //psComment: "'Einstellung akt. Jahr (SoPoZugang) (nur bei SoPo)"),
            zeilen += Static.AusgabeZeile(pcSoPoAufloesungAktJahr, "pcSoPoAufloesungAkt-Jahr", Einzug);  //psComment: "'Auflösung akt. Jahr (SoPoAbgang) (nur bei SoPo)"),
            zeilen += Static.AusgabeZeile(pcSoPoGesamt, "pcSoPoGesamt", Einzug); // psComment: "'Gesamt des Sonderpostens (nur bei SoPo); kalkuliert Es (SoPo Vj + Ein - Aus)"),
            zeilen += Static.AusgabeZeile(pcSoAfAGesamt, "pcSoAfAGesamt", Einzug);// psComment: "'Gesamt der Sonder-AfA (nur bei SoPo)"),
            zeilen += Static.AusgabeZeile(psFremdSoAfAArt, "psFremdSoAfAArt", Einzug);
            zeilen += Static.AusgabeZeile(pcAHKEndeWJ, "pcAHKEndeWJ", Einzug);// psComment: "'Anschaffungs-/Herstellkosten des Wirtschaftsgutes am 31.12. des laufenden Jahres"),
            zeilen += Static.AusgabeZeile(plNrBuchungskreis, "plNrBuchungskreis", Einzug, false);// psComment: "'Buchungskreissplitting"),
            zeilen += Static.AusgabeZeile(PsKostNr1, "PsKostNr1", Einzug); //psComment: "'Kostenstellennummer"),
            zeilen += Static.AusgabeZeile(PsKostNr2, "PsKostNr2", Einzug);// psComment: "'Kostenstellennummer"),
            zeilen += Static.AusgabeZeile(PsKostNr3, "PsKostNr3", Einzug);// psComment: "'Kostenstellennummer"),
            zeilen += Static.AusgabeZeile(pbNegativesWG, "pbNegativesWG", Einzug);// psComment: "'WG ist ein negatives Wirtschaftsgut?"),

            // The header goes in front of the first line; every field line starts with CRLF, so
            // the header and the fields land on separate lines.
            zeilen = Static.Einzug(Einzug) + "[Grundangaben]" + zeilen;

            buildMtaBuchung.SchreibeMtaDatei(zeilen);

            MtaWGZugang mtaWgZugang = new MtaWGZugang();
            // [Zugang] is nested two spaces deeper and is written before this block's [END], so it
            // stays inside [Grundangaben].
            mtaWgZugang.SchreibeMtaObjekt(buildMtaBuchung, inventarStamm, Einzug + 2);
            buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
        }

        /// <summary>
        /// Several source codes map to the same target id, for example "4" and "8" both map to "8".
        /// </summary>
        private string BestimmeNoAFAId(string AFAArt)
        {
            string ret;
            switch (AFAArt)
            {
                case "1": ret = "3"; break; //psComment: ' Planmäßige AfA nach Staffel/Tabelle
                case "2": ret = "5"; break; //psComment: ' Fixbetrag
                case "4": ret = "8"; break; //psComment: ' Degressive AfA
                case "7": ret = "57"; break; //psComment: ' Leistungs-AfA, hier 57: ausdrücklich für Leistungs-AfA (früher 56)
                case "8": ret = "8"; break; //psComment: ' Degressiv oder Linear (ändert sich)
                case "10": ret = "55"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2)
                case "11": ret = "10"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2a) Sammelposten Sofortabschreibung
                case "12": ret = "11"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2a) Sammelposten 5 Jahre
                case "13": ret = "12"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2a) Sammelposten einmalige Abschreibung
                case "14": ret = "16"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2a) Neuer Sammelposten                            
                case "15": ret = "39"; break; //psComment: ' Aufgelöster Sammelposten
                case "16": ret = "14"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2) 100%ige Abschreibung
                case "17": ret = "13"; break; //psComment: ' Geringwertige Wirtschaftsgüter (EStG § 6 Abs 2) 40%ige Abschreibung
                case "18": ret = "14"; break; //psComment: ' Geringwertige Wirtschaftsgüter §6 EStG Absatz 2 im Zugangsjahr sofort abzugsfähig
                case "40":
                case "60":
                case "41":
                case "61":
                case "42":
                case "62":
                case "82":
                case "43":
                case "63":
                case "44":
                case "64":
                case "58":
                case "59": ret = "3"; break; //psComment: ' Planmässige AfA nach Staffel/Tabelle
                case "80":
                case "81":
                case "83": ret = "1"; break; //psComment: ' Keine PlanmäßigeAfA
                case "84": ret = "9"; break; //psComment: ' Geringwertige Wirtschaftsgüter §6 EStG Absatz 2 im Jahr des Go-Live im Altsystem abgeschrieben
                case "85": ret = "9"; break; //psComment: ' Sammelposten EStG § 6 Abs. 2a im Jahr des Go-Live im Altsystem abgeschrieben
                default: ret = "1"; break;
            }
            return ret;
        }

    }
}
