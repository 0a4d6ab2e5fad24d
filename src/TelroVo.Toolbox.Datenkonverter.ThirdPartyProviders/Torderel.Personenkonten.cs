/*
 * Turns each row of a semicolon-separated export into a debtor or creditor account on the import
 * object and ends by sorting both lists by account number. Columns are found by name through
 * Dict_Personenkonten, so a missing column leaves that field unset rather than failing. The
 * account number is normalised, converted through the old chart of accounts, optionally multiplied
 * and range-checked. Rows that fail these checks are skipped, or are added to the static hint list
 * that every import shares. Dict_Verdichtung and encoding are members of the class and must be set
 * before this runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class Torderel : IThirdPartyProvider
    {
        /// <summary>
        /// A "cancel" answer in either dialog returns at once. The rows already added then stay in
        /// the debtor and creditor lists in insertion order, because the sort at the end is never
        /// reached.
        /// </summary>
        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each element is one row split into columns, and the row is indexed by the column
            // positions stored in Dict_Personenkonten.
            List<string[]> ArrayInput = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            // Counts every row, including skipped ones, so the number passed to ErrorResult is the
            // 1-based position of the row in the input.
            int count_row = 0;
            foreach (string[] row in ArrayInput)
            {
                // Incremented before any check so that rows skipped by continue still advance the
                // count.
                count_row++;
                Personenkonto personenkonto = new Personenkonto();
                // Reused as the out target of every column lookup, so it only holds a valid
                // position right after a TryGetValue that returned true.
                int index;
                try
                {
                    // besondere Spalten Konvertierung
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    // The booking date is set to the start of the financial year for every
                    // account, whatever the row contains.
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without a PKKtonr column, every row reaches the continue in the else branch,
                    // and both lists stay empty.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("PKKtonr", out index) == true)
                    {
                        personenkonto.AltKonto = row[index].Replace("\"", "");
                        // Normalises numeric text by dropping leading zeros, e.g. "0012345" parses
                        // to 12345 and becomes "12345". Dict_Verdichtung is later looked up with
                        // this normalised form.
                        if (double.TryParse(personenkonto.AltKonto, out double number))
                        {
                            personenkonto.AltKonto = number.ToString();
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        // The converted number must be numeric. Otherwise the row is rejected and
                        // recorded when no chart switch is active, or dropped silently when a
                        // switch is active.
                        if (double.TryParse(personenkonto.KONTO, out double dummy) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                // ungültig, kein Kontenrahmen Wechsel
                                personenkonto.Abgelehnt = true;
                                // Referenced through the type name, so this list is static and
                                // shared by all import instances.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            // Kontenrahmen Wechsel, Pfad 1 oder 2
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                // With a chart switch active, a non-numeric result is skipped
                                // without any record.
                                continue;
                            }
                        }
                        else
                        {
                            // Multiplikation ausführen
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // Example: KONTO "12345" with multiplier 10 becomes "123450". Text
                                // that parsed as a double but is not an integer, such as "123.5",
                                // makes Convert.ToInt64 throw, and the outer catch handles it.
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // Prüfung, ob außerhalb, fehlermeldung
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                                Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // The range is inclusive on both ends. With a range of 10000 to
                                // 99999, a multiplied account 123450 falls outside it and opens
                                // the dialog. OK records the account and skips the row. Any other
                                // answer ends the whole import.
                                if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    // Abbruch
                                    return;
                                }
                            }
                        }

                    }
                    else
                    {
                        continue;
                    }

                    //=======================
                    // Unternehmen
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name_Unternehmen", out index) == true)
                    {
                        // A company name fills both the long and the short description, which
                        // blocks the name fallbacks below.
                        personenkonto.BEZEICHNUNG = row[index].Replace("\"", "");
                        personenkonto.KURZBEZ = row[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Unternehmensgegenst", out index) == true)
                        personenkonto.UnternehmenGegestand = row[index].Replace("\"", "");

                    //====================
                    // Name
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name_Nachname", out index) == true)
                        personenkonto.Nachname = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Vorname", out index) == true)
                        personenkonto.Vorname = row[index].Replace("\"", "");

                    //=========
                    // Personenkonten BEZEICHNUNG /KURZ, Fehlen
                    if (personenkonto.BEZEICHNUNG == "" && personenkonto.KURZBEZ == "" &&
                        string.IsNullOrEmpty(personenkonto.Nachname) == false)
                    {
                        // Used only when no company name was found. A missing first name still
                        // gives a trailing ", " because concatenating null adds nothing.
                        personenkonto.BEZEICHNUNG = personenkonto.Nachname + ", " + personenkonto.Vorname;
                        personenkonto.KURZBEZ = personenkonto.Nachname + ", " + personenkonto.Vorname;
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name", out index) == true)
                        personenkonto.AdressatNameNeutral = row[index].Replace("\"", "");

                    if (personenkonto.BEZEICHNUNG == "" && personenkonto.KURZBEZ == "")
                    {
                        // Appending "" turns a null neutral name into an empty string, so the
                        // final check below sees an empty value rather than null.
                        personenkonto.BEZEICHNUNG = personenkonto.AdressatNameNeutral + "";
                        personenkonto.KURZBEZ = personenkonto.AdressatNameNeutral + "";
                    }

                    // The non-short-circuit & evaluates both sides, and the result is the same as
                    // with &&. The fixed placeholder text is used only when every earlier source
                    // left both fields empty.
                    if (String.IsNullOrEmpty(personenkonto.KURZBEZ) & String.IsNullOrEmpty(personenkonto.BEZEICHNUNG) == true)
                    {
                        personenkonto.KURZBEZ = "automatische Anlage";
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                    }

                    // Adrtyp
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Adresstyp", out index) == true)
                        personenkonto.Adresstyp = row[index].Replace("\"", "");

                    //==================
                    // UIST Adresse
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("EU_Land", out index) == true)
                        personenkonto.EuLand = row[index].Replace("\"", "");

                    // Must come after EU_Land, because the country prefix is read from EuLand.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("EU_UStID", out index) == true)
                    {
                        personenkonto.USTID = row[index].Replace("\"", "");
                        if (personenkonto.USTID != "")
                        {
                            // The country code is prepended only to a non-empty ID, e.g. EuLand
                            // "AT" and "U12345678" give "ATU12345678". Without an EU_Land column,
                            // nothing is prepended.
                            personenkonto.USTID = personenkonto.EuLand + personenkonto.USTID;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Adressart", out index) == true)
                        personenkonto.AdressArt = row[index].Replace("\"", "");

                    //==============
                    // Straße
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Strasse", out index) == true)
                        personenkonto.STRASSE = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Postfach", out index) == true)
                        personenkonto.POSTFACH = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("PLZ", out index) == true)
                        personenkonto.PLZ = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Ort", out index) == true)
                        personenkonto.ORT = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Nation", out index) == true)
                    {
                        // Replace swaps every "DE" in the value, not only a value that is exactly
                        // "DE". So "DE" becomes "D", and any other text that contains "DE" is
                        // changed as well.
                        personenkonto.LAND = row[index].Replace("\"", "").Replace("DE", "D");
                        // The ISO code takes the unreplaced value, so "DE" stays "DE" here while
                        // LAND holds "D".
                        if (row[index].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = row[index].Replace("\"", "");
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("AdresseGueltig_von", out index) == true)
                        personenkonto.AdressGueltigVon = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("AdresseGueltig_bis", out index) == true)
                        personenkonto.AdressGueltigBis = row[index].Replace("\"", "");

                    //=================
                    // Bank, soweit vorhanden in den Rohdaten
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("BLZ_1", out index) == true)
                        personenkonto.BLZ1 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Bankbezeichnung_1", out index) == true)
                        personenkonto.BANKNAME1 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Bankkontonr_1", out index) == true)
                        personenkonto.BANKKONTO1 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("IBAN_1", out index) == true)
                        personenkonto.IBAN1 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("BIC_1", out index) == true)
                        personenkonto.SWIFT1 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("AbwKontoinhaber_1", out index) == true)
                        personenkonto.ABWIN1 = row[index].Replace("\"", "");

                    //--------------
                    // 2

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("BLZ_2", out index) == true)
                        personenkonto.BLZ2 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Bankbezeichnung_2", out index) == true)
                        personenkonto.BANKNAME2 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Bankkontonr_2", out index) == true)
                        personenkonto.BANKKONTO2 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("IBAN_2", out index) == true)
                        personenkonto.IBAN2 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("BIC_2", out index) == true)
                        personenkonto.SWIFT2 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("AbwKontoinhaber_2", out index) == true)
                        personenkonto.ABWIN2 = row[index].Replace("\"", "");

                    //--------------
                    // 3
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("BLZ_3", out index) == true)
                        personenkonto.BLZ3 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Bankbezeichnung_3", out index) == true)
                        personenkonto.BANKNAME3 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Bankkontonr_3", out index) == true)
                        personenkonto.BANKKONTO3 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("IBAN_3", out index) == true)
                        personenkonto.IBAN3 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("BIC_3", out index) == true)
                        personenkonto.SWIFT3 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("AbwKontoinhaber_3", out index) == true)
                        personenkonto.ABWIN3 = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Geschaeftspartner-Typ", out index) == true)
                        personenkonto.PersonenArt = row[index].Replace("\"", "");

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Steuernummer", out index) == true)
                    {
                        // A row too short for this column throws inside this inner try and leaves
                        // an empty tax number. For every other column, a short row goes to the
                        // outer handler.
                        try
                        {
                            personenkonto.STEUERNUMMER = row[index].Replace("\"", "");
                        }
                        catch (Exception)
                        {
                            personenkonto.STEUERNUMMER = string.Empty;
                        }
                    }

                    //Verdichtungskonto
                    string verdichtkonto;
                    // The key is the normalised old account number, so an entry stored with
                    // leading zeros is not matched.
                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto) == true)
                        verdichtkonto = Dict_Verdichtung[personenkonto.AltKonto];
                    else
                        verdichtkonto = string.Empty;

                    personenkonto.VERDICHTKONTO = verdichtkonto;
                    // Prüfung ob andere Länge, Konvertierung, Neue Länge
                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        // Erst Kontoumbau
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        // The compression account is converted with the general-ledger converter
                        // before it is extended. A non-numeric result makes Convert.ToInt64 throw
                        // into the outer catch.
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    // Unterscheiden, Debitor / Kreditor
                    if (personenkonto.PersonenArt == "D")
                    {
                        // Only the exact value "D" makes a debtor. Any other value, or a missing
                        // partner-type column, files the account as a creditor.
                        personenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {
                        personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // The dialog result is compared by its text. "OK" skips the failing row and
                    // goes on. Anything else ends the import before the lists are sorted.
                    var suggestion = personenkonto.ErrorResult(ex, count_row);
                    if (suggestion.ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // Releases the parsed rows. This is reached only when the loop finishes without an
            // abort.
            ArrayInput.Clear();

            // Sortieren der Stammdaten nach Konto
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Both lists are replaced with new sorted copies. OrderBy is stable, so accounts with
            // equal numbers keep their row order. A KONTO that is not an integer string makes
            // Convert.ToInt64 throw here, and no catch surrounds it.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
