/*
 * Reads a semicolon-separated posting file line by line and turns each line into a Buchung,
 * finding each field's column by its name in thirdPartyProvidersImport.Dict_Buchungen, so a field
 * without a mapping is simply not set. Accounts go through kontenrahmen_Alt and the item's
 * Ermitteln_Konto/Ermitteln_Gegenkonto methods, and one Unterkonto is shared between the two calls
 * for each line. Skipped lines are dropped, and lines rejected by the account mapping go to the
 * static ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen. Accepted lines get signed
 * amounts, a foreign-currency check, document lookup through BelegeErmitteln and a posting key
 * chosen from faktoren. Only after the whole file is read does the collected list go to
 * Buchungen_Einzeln_BSL4, and an early return from the error handler skips that handoff.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class Torderel : IThirdPartyProvider
    {
        //Wird nur genutzt wenn bei einem Drittpartneranbieter Buchungen und Stammdaten in getrennten Dateien hinterlegt sind
        private void Buchungen_Matching_Zeilenweise(string path, string pathImportBelege, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Holds only the lines that got through every skip, rejection and exception path, kept
            // in file order.
            var buchungen = new List<Buchung>();
            // Counts every line read, skipped and rejected ones included, because it goes up
            // before any check runs. ErrorResult gets it, so the third line of the file reports as
            // 3.
            int iZaehler = 0;

            using (var strmRed = new StreamReader(path, encoding))
            {
                string line = strmRed.ReadLine();
                // Reading stops at end of file, where ReadLine returns null, and also at the first
                // empty line, so nothing after a blank line is imported. Every continue below
                // reads the next line first; without that the loop would handle the same line
                // again and again.
                while (!String.IsNullOrEmpty(line))
                {
                    iZaehler = iZaehler + 1;
                    Buchung item = new Buchung();

                    // A fresh Unterkonto for each line, so sub-account data from one posting never
                    // carries over into the next.
                    Unterkonto item_Unterkonto = new Unterkonto();

                    //Zu einer Zeile auslesen
                    string[] rows;
                    // The first pass honours quoted fields, so a semicolon inside quotes stays
                    // part of the text. If the parser throws on that line, the catch parses it
                    // again without quote handling. In that retry the quote characters stay in the
                    // fields, which is why every field read below strips them.
                    try
                    {
                        //Txt - Puffern
                        var sr = new StringReader(line);

                        Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;

                        // ReadFields returns the fields of this single line. A mapped index beyond
                        // the line's field count throws IndexOutOfRangeException in the try below
                        // and ends in its catch.
                        rows = parser.ReadFields();
                        parser.Dispose();

                        sr.Dispose();
                        sr = null;
                    }
                    catch (Exception EXWA)
                    {
                        //Txt - Puffern
                        var sr = new StringReader(line);

                        // The fallback parse is outside the later try block, so an exception
                        // thrown here is not handled by ErrorResult and leaves the method.
                        Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        rows = parser.ReadFields();
                        parser.Dispose();

                        sr.Dispose();
                        sr = null;
                    }
                    try
                    {
                        // Every posting gets the new client number from faktoren, whatever the
                        // file holds.
                        item.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // The area is set only when the column is mapped and its text, quotes
                        // removed, parses as an integer. Otherwise BUCHUNGSKREIS keeps its default
                        // value.
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BereichsId", out int iBereichsId)) && Int32.TryParse(rows[iBereichsId].Replace(@"""", string.Empty), out int iParsedValue))
                        {
                            item.BUCHUNGSKREIS = iParsedValue;

                            // A redirect entry replaces the parsed area. For example, 5 becomes 7
                            // if Dict_Buchungskreise_Umleitung maps "5" to 7.
                            if (Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.BUCHUNGSKREIS.ToString()))
                            {
                                item.BUCHUNGSKREIS = Buchungskreis.Dict_Buchungskreise_Umleitung[item.BUCHUNGSKREIS.ToString()];
                            }
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("WjMonat", out int iWjMonat)))
                        {
                            // Convert.ToInt32 throws on text that is not a number, and that sends
                            // the line to the catch. The month date from BuchungsMonat is kept as
                            // a short date string.
                            item.WjMonat = Convert.ToInt32(rows[iWjMonat].Replace(@"""", string.Empty));
                            //Drittpartnerschnittstelle liefert als Stichtag die Monatsbeginn
                            item.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(item.WjMonat)).ToShortDateString();
                            // Month and year are parsed back from that string. ToShortDateString
                            // and DateTime.Parse both use the current culture, so the round trip
                            // gives back the same date.
                            item.KaldenderJahrMonat = DateTime.Parse(item.BUCHUNGSDATUMTAG).Month.ToString();
                            item.KaldenderJahrJahr = DateTime.Parse(item.BUCHUNGSDATUMTAG).Year.ToString();
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Ktonr", out int iKontonummer)))
                        {
                            // A numeric account is normalised through double, so "0001200" becomes
                            // "1200" and the file's leading zeros don't stop matches against the
                            // chart of accounts.
                            item.AltKonto = rows[iKontonummer].Replace(@"""", string.Empty);

                            if (Double.TryParse(item.AltKonto, out double doParsedValue))
                            {
                                item.AltKonto = doParsedValue.ToString();
                            }

                            //Prüfen ob das Konto übersprungen wird
                            //für das 0000 Konto
                            var bErgebnis = false;

                            // Numeric accounts go to SkipKonto_Check as whole-number text, for
                            // example "1200". Any other text is passed as it is.
                            if ((Double.TryParse(item.AltKonto, out double dValue)))
                            {
                                bErgebnis = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(item.AltKonto).ToString());
                            }
                            else
                            {
                                bErgebnis = kontenrahmen_Alt.SkipKonto_Check(item.AltKonto);
                            }

                            // A skipped account drops the line completely: it is neither collected
                            // nor listed as a hint.
                            if (bErgebnis == true)
                            {
                                line = strmRed.ReadLine();

                                continue;
                            }

                            // Ermitteln_Konto uses faktoren, the old chart of accounts and the
                            // shared Unterkonto. It can set Abgelehnt, which is checked right
                            // after.
                            item.KONTO = item.Ermitteln_Konto(faktoren, kontenrahmen_Alt, item_Unterkonto).ToString();

                            // A rejected line goes to a static list shared beyond this call, is
                            // left out of buchungen and processing moves on to the next line.
                            if (item.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(item);
                                line = strmRed.ReadLine();
                                continue;
                            }
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKtonr", out int iGegenkonto)))
                        {
                            item.AltGegenkonto = rows[iGegenkonto].Replace(@"""", string.Empty);

                            if (Double.TryParse(item.AltGegenkonto, out double dbParsedValue))
                            {
                                item.AltGegenkonto = dbParsedValue.ToString();
                            }

                            // Abgelehnt is checked again after the contra account is mapped. If
                            // Ktonr is not mapped, KONTO has not been set by this point.
                            item.GEGENKONTO = item.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, item_Unterkonto).ToString();

                            if (item.Abgelehnt == true)
                            {
                                // Before a rejected contra-account line is listed, the account
                                // fields are overwritten with the contra values. The hint entry
                                // then shows the contra account that failed.
                                item.AltKonto = item.AltGegenkonto;
                                item.KONTO = item.GEGENKONTO;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(item);
                                line = strmRed.ReadLine();
                                continue;
                            }
                        }

                        //0
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Stapelnummer", out int iStapelnummer)))
                        {
                            item.Stapelnummer = rows[iStapelnummer].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BSNr", out int iBuchungssatznummer)))
                        {
                            item.Buchungssatznummer = rows[iBuchungssatznummer].Replace(@"""", string.Empty);
                        }

                        //8
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out int iBelegdatum)))
                        {
                            item.BELEGDATUM = rows[iBelegdatum].Replace(@"""", string.Empty);
                            // Convert.ToDateTime throws on an unreadable document date, and the
                            // line then goes to ErrorResult.
                            item.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(item.BELEGDATUM), faktoren);
                        }

                        //9
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg1", out int iBeleg1)))
                        {
                            item.BELEGNR = rows[iBeleg1].Replace(@"""", string.Empty);
                        }

                        //10
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg2", out int iBeleg2)))
                        {
                            item.BELEGNR2 = rows[iBeleg2].Replace(@"""", string.Empty);
                        }

                        //11
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost1", out int ikost1)))
                        {
                            // Both cost-centre fields get the raw value. When Dict_Kost1 has a
                            // mapping, both take the mapped value, so KOST1 and GKOST1 always stay
                            // equal here.
                            item.KOST1 = rows[ikost1].Replace(@"""", string.Empty);
                            item.GKOST1 = rows[ikost1].Replace(@"""", string.Empty);

                            if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(item.KOST1))
                            {
                                item.KOST1 = kontenrahmen_Alt.Dict_Kost1[item.KOST1];
                                item.GKOST1 = item.KOST1;
                            }
                        }

                        //12
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost2", out int iKost2)))
                        {
                            item.KOST2 = rows[iKost2].Replace(@"""", string.Empty);
                            item.GKOST2 = rows[iKost2].Replace(@"""", string.Empty);

                            if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(item.KOST2))
                            {
                                item.KOST2 = kontenrahmen_Alt.Dict_Kost2[item.KOST2];
                                item.GKOST2 = item.KOST2;
                            }
                        }

                        //13
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Menge1Wert", out int iMenge)))
                        {
                            item.KOSTMENGE = rows[iMenge].Replace(@"""", string.Empty);
                        }

                        //14                        
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_Schl", out int iBuSchl)))
                        {
                            // A numeric key is normalised through double, so "040" becomes "40".
                            // Text that is not numeric is kept unchanged and gets no lookup.
                            item.Torderel_BuSl = rows[iBuSchl].Replace(@"""", string.Empty);

                            if (Double.TryParse(item.Torderel_BuSl, out double doParsedValue))
                            {
                                item.Torderel_BuSl = doParsedValue.ToString();

                                // A known key fills BUCHSTEUERSL from Dict_SSL. An unknown key
                                // other than 40 and 20 is recorded once in Dict_SSL_Fehlende on
                                // kontenrahmen_Alt, and that dictionary collects keys across all
                                // lines of the import.
                                if (kontenrahmen_Alt.Dict_SSL.TryGetValue(Convert.ToDouble(item.Torderel_BuSl), out double doSL))
                                {
                                    item.BUCHSTEUERSL = doSL.ToString();
                                }
                                else if (doParsedValue.ToString() != "40" & doParsedValue.ToString() != "20")
                                {
                                    if (!kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(item.Torderel_BuSl))
                                    {
                                        kontenrahmen_Alt.Dict_SSL_Fehlende.Add(item.Torderel_BuSl, "");
                                    }
                                }
                            }

                            // The blanking runs after the lookup, so a 20 found in Dict_SSL still
                            // sets BUCHSTEUERSL. The empty key then counts as "not 40" in the
                            // reversal check at the end.
                            if (item.Torderel_BuSl.Equals("20"))
                            {
                                item.Torderel_BuSl = string.Empty;
                            }

                        }

                        //15
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EU_Land", out int iMosseuland)))
                        {
                            // The country is stored twice, and the EU VAT ID block below prefixes
                            // it, so this block has to run first.
                            item.Land = rows[iMosseuland].Replace(@"""", string.Empty);
                            item.MOSSEULAND_ISO = rows[iMosseuland].Replace(@"""", string.Empty);
                        }

                        //16
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EU_UStID", out int iBuchUstId)))
                        {
                            var Ustid = rows[iBuchUstId].Replace(@"""", string.Empty);

                            // An empty or whitespace ID leaves BUCH_USTID unset. Otherwise the
                            // country code is prefixed, so "DE" and "123" give "DE123".
                            if (!string.IsNullOrWhiteSpace(Ustid))
                            {
                                item.BUCH_USTID = item.Land + Ustid;
                            }
                        }

                        //17
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EingegUmsatzSH_Kz", out int iBetragVorzeichen)))
                        {
                            // Only the exact value "S" counts as debit in the sign logic below.
                            // Any other value, including an empty or unmapped flag, is treated as
                            // credit.
                            item.BetragVorzeichen = rows[iBetragVorzeichen].Replace(@"""", string.Empty);
                        }

                        //19
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out int iBuchungstext)))
                        {
                            item.BUCHUNGSTEXT = rows[iBuchungstext].Replace(@"""", string.Empty).Replace(";", " ");
                        }

                        //31
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Umsatz_Soll", out int iBetragSoll)))
                        {
                            item.BetragSoll = Convert.ToDouble(rows[iBetragSoll].Replace(@"""", string.Empty));
                        }

                        //32
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Umsatz_Haben", out int iBetragHaben)))
                        {
                            item.BetragHaben = Convert.ToDouble(rows[iBetragHaben].Replace(@"""", string.Empty));

                        }

                        // Example: flag "S" with Soll 100 gives BETRAG 100. Flag "H" with Haben
                        // 100 makes BetragHaben -100, which then becomes both BETRAG and HWBETRAG.
                        if (item.BetragVorzeichen == "S")
                        {
                            item.BETRAG = item.BetragSoll;
                            item.HWBETRAG = item.BetragSoll;
                        }
                        else
                        {
                            item.BetragHaben = item.BetragHaben * -1;

                            item.BETRAG = item.BetragHaben;
                            item.HWBETRAG = item.BetragHaben;
                        }

                        //33
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EingegUmsatz", out int iBetragEingegeben)))
                        {
                            item.BetragEingegeben = Convert.ToDouble(rows[iBetragEingegeben].Replace(@"""", string.Empty));
                        }

                        //34
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("WKZ_EingegUmsatz", out int iWaehrungId)))
                        {
                            // "EUR" is removed from the currency ID, so euro lines get an empty
                            // WAEHRUNGSID and other codes such as "USD" stay as they are.
                            item.WAEHRUNGSID = rows[iWaehrungId].Replace(@"""", string.Empty).Replace("EUR", string.Empty);

                            //Umsätze in Fremdwährung
                            if (rows[iWaehrungId].Replace(@"""", string.Empty) == "EUR")
                            {
                                item.WKURS = string.Empty;
                            }
                            else
                            {
                                item.WKURS = rows[13].Replace(@"""", string.Empty);
                                item.BetragFW = Convert.ToDouble(rows[10].Replace(@"""", string.Empty));

                                // In this block only "H" negates the foreign amount. The home
                                // amount above negates every flag except "S", so an empty flag
                                // gives a negative BETRAG and a positive BetragFW.
                                if (item.BetragVorzeichen == "H")
                                {
                                    item.BetragFWHaben = item.BetragFW * -1;
                                    item.BetragFW = item.BetragFWHaben;
                                }
                                else
                                {
                                    item.BetragFWSoll = item.BetragFW;
                                }

                                // Checks that the foreign amount divided by the rate, rounded to
                                // cents, gives back BETRAG. Example: BETRAG -100 at rate 1.1 with
                                // FW -110 passes. FW 50 fails, so FW is recalculated as -100 × 1.1
                                // = -110 and, being negative, stored as BetragFWHaben.
                                if (Math.Round(item.BetragFW / Convert.ToDouble(item.WKURS), 2) != item.BETRAG)
                                {
                                    item.BetragFW = Math.Round(item.BETRAG * Convert.ToDouble(item.WKURS), 2);

                                    if (item.BetragFW < 0)
                                    {
                                        item.BetragFWHaben = item.BetragFW;
                                    }
                                    else
                                    {
                                        item.BetragFWSoll = item.BetragFW;
                                    }
                                }
                            }

                            // For foreign-currency lines BETRAG becomes the foreign amount while
                            // HWBETRAG keeps the home amount. A zero BetragFW leaves BETRAG as the
                            // home amount.
                            if (item.BetragFW != 0)
                            {
                                item.BETRAG = item.BetragFW;
                            }

                        }

                        // 35
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuersatz", out int isteuersatz)))
                        {
                            item.Torderel_Steuersatz = rows[isteuersatz].Replace(@"""", string.Empty);
                            // A rate of "0,00" is blanked in the free field, while
                            // Torderel_Steuersatz keeps it for the check further down.
                            item.BU_FREIESFELD2 = item.Torderel_Steuersatz == "0,00" ? string.Empty : item.Torderel_Steuersatz;
                        }

                        // 36
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EUSteuerSatz", out int iEuSteuersatz)))
                        {
                            item.Torderel_Eu_Steuersatz = rows[iEuSteuersatz].Replace(@"""", string.Empty);

                            // The EU rate is normalised with the current culture, so under a
                            // comma-decimal culture "19,00" becomes "19".
                            if (Double.TryParse(item.Torderel_Eu_Steuersatz, out double doParsedValue))
                            {
                                item.Torderel_Eu_Steuersatz = doParsedValue.ToString();
                            }
                        }

                        // 37
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EBKennzeichen", out int iEbkennung)))
                        {
                            item.KennungEB = rows[iEbkennung].Replace(@"""", string.Empty);
                        }

                        // 38
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstyp", out int iBuchungstyp)))
                        {
                            item.Buchungstyp = rows[iBuchungstyp].Replace(@"""", string.Empty);
                        }

                        // 39
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Bearbeitungsstatus", out int iBearbeitungsstatus)))
                        {
                            item.Bearbeitungsstatus = rows[iBearbeitungsstatus].Replace(@"""", string.Empty);
                        }

                        // 40
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegpruefungsstatus", out int iBelegpruefungsstatus)))
                        {
                            item.Belegpruefungsstatus = rows[iBelegpruefungsstatus].Replace(@"""", string.Empty);
                        }

                        // 41
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontobewegungstyp", out int iKontobewegungstyp)))
                        {
                            item.Kontobewegungstyp = rows[iKontobewegungstyp].Replace(@"""", string.Empty);
                        }

                        // 42               
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontorolle", out int iRolleKonto)))
                        {
                            item.RolleKonto = rows[iRolleKonto].Replace(@"""", string.Empty);
                        }

                        // 43
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Folgebuchungszaehler", out int iFolgebuchungssatzzaehler)))
                        {
                            item.Folgebuchungssatzzaehler = rows[iFolgebuchungssatzzaehler].Replace(@"""", string.Empty);
                        }

                        // 44
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("AbwBesteuerungsart", out int iBesteuerArtABW)))
                        {
                            item.BesteuerArtABW = rows[iBesteuerArtABW].Replace(@"""", string.Empty);
                        }

                        // 45
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SachverhaltLuL", out int iSachverhaltLL)))
                        {
                            item.SachverhaltLL = rows[iSachverhaltLL].Replace(@"""", string.Empty);
                        }

                        // 46
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FunktionsergLuL", out int iFunktionsergaenzungLL)))
                        {
                            item.FunktionsergaenzungLL = rows[iFunktionsergaenzungLL].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("HauptfktTypSchl49", out int iHauptfunktionstypSteuerschluessel49)))
                        {
                            item.HauptfunktionstypSteuerschluessel49 = rows[iHauptfunktionstypSteuerschluessel49].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("HauptfktNrSchl49", out int iHauptfktNrSchl49)))
                        {
                            item.HauptfktNrSchl49 = rows[iHauptfktNrSchl49].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FktErgSchl49", out int iFktErgSchl49)))
                        {
                            item.FktErgSchl49 = rows[iFktErgSchl49].Replace(@"""", string.Empty);
                        }

                        // 47
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Herkunftskz", out int iHerkunftskz)))
                        {
                            item.Herkunftskz = rows[iHerkunftskz].Replace(@"""", string.Empty);
                        }

                        // 85
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleglink", out int iBeleglink) && faktoren.Dokumente_Aufbereiten == true))
                        {
                            // Document links are read only when faktoren asks for documents to be
                            // prepared. Leading spaces are cut so the prefix check sees the first
                            // word.
                            item.SuchstringBelegLink = rows[iBeleglink].Replace(@"""", string.Empty).TrimStart();

                            if (item.SuchstringBelegLink != "")
                            {
                                //DDMS 1012_111111 1012 steht für die Mandantennummer //nur bei Kanzleiabrechnung Torderel Eigenorganisation
                                if (item.SuchstringBelegLink.ToLower().StartsWith("ddms"))
                                {
                                    item.Belegidentifikator = "ddms";
                                    item.BELEGLINK = item.SuchstringBelegLink.Replace("DDMS ", string.Empty).Replace(@"""", string.Empty).TrimStart();
                                    item.SuchstringBelegLink = item.BELEGLINK;

                                    BelegeErmitteln(item, pathImportBelege, faktoren, thirdPartyProvidersImport);
                                }

                                //BEDI FIBU 2008 2008 steht für das Jahr des Wirtschaftsjahres
                                else if (item.SuchstringBelegLink.ToLower().StartsWith("bedi"))
                                {
                                    item.Belegidentifikator = "archivdvd";
                                    // The raw column is read again and "BEDI " is replaced by
                                    // "Beleg_", so "BEDI FIBU 2008" becomes "Beleg_FIBU 2008". The
                                    // search string and the link stay equal apart from trailing
                                    // spaces.
                                    item.SuchstringBelegLink = rows[iBeleglink].Replace(@"""", string.Empty).Replace("BEDI ", "Beleg_").TrimStart();
                                    item.BELEGLINK = item.SuchstringBelegLink.TrimEnd();

                                    BelegeErmitteln(item, pathImportBelege, faktoren, thirdPartyProvidersImport);
                                }
                                else
                                {
                                    // A link with neither prefix is used as it is, with an empty
                                    // identifier.
                                    item.Belegidentifikator = string.Empty;
                                    item.BELEGLINK = item.SuchstringBelegLink.TrimEnd();

                                    BelegeErmitteln(item, pathImportBelege, faktoren, thirdPartyProvidersImport);
                                }
                            }
                        }

                        // 114
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Stapelidentifikator", out int iStapelidentifikator)))
                        {
                            item.Stapelidentifikator = rows[iStapelidentifikator].Replace(@"""", string.Empty);
                        }

                        // 30
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegidentifikator", out int iBelegidentifikator)))
                        {
                            // A mapped Belegidentifikator column overwrites the value set in the
                            // link branches, but only after BelegeErmitteln has already run with
                            // the earlier value.
                            item.Belegidentifikator = rows[iBelegidentifikator].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Stueck", out int iStueck)))
                        {
                            item.Stueck = rows[iStueck].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gewicht", out int iGewicht)))
                        {
                            item.Gewicht = rows[iGewicht].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gesellschaftername", out int iGesellschaftername)))
                        {
                            // The partner name is copied into free field 3 as well.
                            item.Gesellschaftername = rows[iGesellschaftername].Replace(@"""", string.Empty);
                            item.BU_FREIESFELD3 = rows[iGesellschaftername].Replace(@"""", string.Empty);
                        }

                        // 53
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beteiligtennummer", out int iBeteiligtennummer)))
                        {
                            // The participant number also goes into free field 4. A non-empty
                            // number becomes the sub-account of every side whose account matches a
                            // master account with KONTENART "10". This relies on KONTO and
                            // GEGENKONTO already being converted above.
                            item.Beteiligtennummer = rows[iBeteiligtennummer].Replace(@"""", string.Empty);
                            item.BU_FREIESFELD4 = rows[iBeteiligtennummer].Replace(@"""", string.Empty);

                            //Wird Beteiligtennummer ausgelesen wird Gegenkonto = Unterkonto
                            if (item.Beteiligtennummer != "")
                            {
                                for (int i = 0; i < thirdPartyProvidersImport.ListeStammSachkonten.Count; i++)
                                {
                                    //UKTOGK
                                    if (item.GEGENKONTO == thirdPartyProvidersImport.ListeStammSachkonten[i].KONTO)
                                    {
                                        // The blank line does not end the if: the assignment after
                                        // it is still its body.
                                        if (thirdPartyProvidersImport.ListeStammSachkonten[i].KONTENART == "10")

                                            item.UKONTO_GKONTO = item.Beteiligtennummer;
                                    }

                                    //UKTO
                                    if (item.KONTO == thirdPartyProvidersImport.ListeStammSachkonten[i].KONTO)
                                    {
                                        if (thirdPartyProvidersImport.ListeStammSachkonten[i].KONTENART == "10")

                                            item.UKONTO_KONTO = item.Beteiligtennummer;
                                    }
                                }
                            }
                        }

                        // 57
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Identifikationsnummer", out int iIdentifikationsnummer)))
                        {
                            item.Identifikationsnummer = rows[iIdentifikationsnummer].Replace(@"""", string.Empty);

                        }

                        // 58
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Zeichnernummer", out int iZeichnernummer)))
                        {
                            item.Zeichnernummer = rows[iZeichnernummer].Replace(@"""", string.Empty);
                        }

                        // 22
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Leistungsdatum", out int iLeistungsdatum)))
                        {
                            item.LEISTUNGSDATUM = rows[iLeistungsdatum].Replace(@"""", string.Empty);
                        }

                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DatumZuordSteuerperiode", out int iDatumZuordSteuerperiode)))
                        {
                            item.DatumZuordSteuerperiode = rows[iDatumZuordSteuerperiode].Replace(@"""", string.Empty);
                        }

                        // 21
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Faelligkeit", out int iFaelligkeit)))
                        {
                            item.Faelligkeit = rows[iFaelligkeit].Replace(@"""", string.Empty);
                        }

                        // 16
                        if ((thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Generalumkehr (GU)", out int iGeneralumkehrGU)))
                        {
                            item.GeneralumkehrGU = rows[iGeneralumkehrGU].Replace(@"""", string.Empty);
                        }

                        // The sort key joins the raw text of five fields, and unset fields add
                        // nothing. Quotes, commas and periods are then stripped, so "12", "5",
                        // "R.7" and "0" give "125R70".
                        item.SortNumber = item.Stapelnummer + item.Buchungssatznummer + item.BELEGDATUM + item.BELEGNR + item.Folgebuchungssatzzaehler;
                        item.SortNumber = item.SortNumber.Replace(@"""", "");
                        item.SortNumber = item.SortNumber.Replace(",", "").Replace(".", "");

                        // Opening-balance lines get key "7" and carry their amount in
                        // BetragSaldovortrag. Soll and Haben are zeroed, but BETRAG keeps the
                        // amount.
                        if (item.KennungEB == "1")
                        {
                            item.BUCHUNGSSL = "7";

                            item.BetragSaldovortrag = item.BETRAG;
                            item.BetragSoll = 0;
                            item.BetragHaben = 0;
                        }
                        else
                        {

                            // Mode 0 always gives key "4". Mode 2 depends on the fiscal year, and
                            // any other mode leaves BUCHUNGSSL unset.
                            if (faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                item.BUCHUNGSSL = "4";
                            }
                            //Kassensturzverfahren Buchung: EUSTSATZ = 0,00% + BUSCHL = 40 -> keine Zeilenwiederholung im Buchungssatz erforderlich
                            else if (faktoren.Aufbereitung_Buchungssatz == 2)
                            {
                                // Convert.ToDateTime throws on an unreadable fiscal-year start,
                                // which sends the line to ErrorResult.
                                if (Convert.ToDateTime(faktoren.Wj_Beginn).Year >= 2022)
                                {
                                    // Non-short-circuit & here evaluates both comparisons. Only
                                    // rate "0,00" with key "40" keeps "4", and any other
                                    // combination gets an empty key.
                                    if ((item.Torderel_Steuersatz == "0,00" & item.Torderel_BuSl == "40"))
                                    {
                                        item.BUCHUNGSSL = "4";
                                    }
                                    else
                                    {
                                        item.BUCHUNGSSL = string.Empty;
                                    }
                                }
                                else
                                {
                                    item.BUCHUNGSSL = "4";
                                }
                            }
                        }

                        // The reversal check runs after the key choice above and overrides it,
                        // including key "7" on opening-balance lines. In mode 2 from fiscal year
                        // 2022 on, key "40" keeps the earlier value and any other key, the blanked
                        // "20" included, gives "2".
                        if (item.GeneralumkehrGU == "1")
                        {
                            if (faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                item.BUCHUNGSSL = "8";
                            }
                            else if (faktoren.Aufbereitung_Buchungssatz == 2)
                            {
                                if (Convert.ToDateTime(faktoren.Wj_Beginn).Year >= 2022)
                                {
                                    if ((item.Torderel_BuSl != "40"))
                                    {
                                        item.BUCHUNGSSL = "2";
                                    }
                                }
                                else
                                {
                                    item.BUCHUNGSSL = "8";
                                }
                            }
                        }

                        // A line reaches this point only if no skip, rejection or exception ended
                        // it earlier.
                        buchungen.Add(item);

                    }
                    catch (Exception ex)
                    {
                        // ErrorResult gets the exception and the line count. "OK" drops this line
                        // and carries on with the next one. Any other answer leaves the method, so
                        // postings already collected never reach Buchungen_Einzeln_BSL4.
                        var strResult = item.ErrorResult(ex, iZaehler);

                        if (strResult.ToString() == "OK")
                        {
                            line = strmRed.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    line = strmRed.ReadLine();
                }
            }

            // Runs after the reader is disposed, and passes every accepted posting in file order
            // together with faktoren for further processing.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungen, faktoren);
        }
    }
}
