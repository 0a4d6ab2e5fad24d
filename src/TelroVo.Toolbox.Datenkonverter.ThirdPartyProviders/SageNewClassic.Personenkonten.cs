/*
 * Reads semicolon-separated master data exports for Debitoren and Kreditoren and turns each data
 * row into a Personenkonto appended to a list on the ThirdPartyProvidersImport object. Both
 * methods take the same path for each row. They map the old account number through the
 * Kontenrahmen conversion, optionally multiply it and check it against a target range, then fill
 * text fields via column-index dictionaries. After that they attach bank data and a Verdichtung
 * account from class-level dictionaries keyed by AltKonto, and record a label per KONTO in the
 * shared Dict_Beschriftungen. Rows that fail conversion or the range check go to the static
 * Liste_Hinweis_Konten_Personenkonten, and a dialog result decides whether to skip a failing row
 * or abort the method.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class SageNewClassic : IThirdPartyProvider
    {
        /// <summary>
        /// Parses the file at path with the class field encoding and builds one Debitor
        /// Personenkonto per data row; ListeStammDebitoren is appended to, not reset, so anything
        /// already in it is kept and included in the final sort.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The first parsed row is treated as a header and skipped below; every later row is a
            // string array indexed by the positions stored in Dict_Debitoren.
            List<string[]> data_Stammdaten = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            // One-based number of the data row being processed, excluding the header; passed to
            // ErrorResult so the dialog can name the failing row.
            int count = 0;

            foreach (string[] felder in data_Stammdaten.Skip(1))
            {
                count++;
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    // Kundennummer is the only mandatory column mapping: without it every row
                    // reaches the continue at the end of this if, and no Debitor is imported at
                    // all.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Kundennummer", out int index))
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        personenkonto.TypKonto = "D";
                        personenkonto.AltKonto = felder[index].Replace("\"", "");
                        // Numeric values are normalised through double, which drops leading zeros:
                        // "010042" becomes "10042" before truncation, so the length factor applies
                        // to the number without zeros.
                        if (double.TryParse(personenkonto.AltKonto, out double result))
                        {
                            personenkonto.AltKonto = result.ToString();
                        }
                        // Keeps the first Alt_Skr_Laenge_Personenkonten characters, e.g. "10042"
                        // with length 4 gives "1004"; a value shorter than that length makes
                        // Substring throw, which the catch below turns into an ErrorResult dialog.
                        personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                        // The prefix is added after truncation, so it does not count toward the
                        // configured length and becomes part of the AltKonto key used for the bank
                        // and Verdichtung lookups.
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        // A non-numeric conversion result means the old account could not be
                        // mapped to a new one.
                        if (!double.TryParse(personenkonto.KONTO, out _))
                        {
                            // Without KrWechselAktiv the row is flagged Abgelehnt and listed as a
                            // hint; with it the row is dropped silently and appears nowhere.
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            // The multiplier is only applied above 1; e.g. KONTO "1004" with
                            // multiplier 10 becomes "10040". A KONTO that double.TryParse accepted
                            // but Convert.ToInt64 rejects, such as one with a decimal part, throws
                            // here and is handled by the catch.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // Both bounds are inclusive: with a range of 10000 to 69999, 69999
                            // passes and 70000 fails. On OK the account is listed as a hint
                            // without Abgelehnt and skipped; any other dialog result returns at
                            // once, leaving ListeStammDebitoren unsorted and the parsed data
                            // uncleared.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }
                    // The remaining columns are optional: a missing mapping leaves the property at
                    // its default, and each mapped value only has its double quotes removed.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name1", out index))
                    {
                        personenkonto.BEZEICHNUNG = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out index))
                    {
                        personenkonto.BEZEICHNUNG2 = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Kurzbezeichnung", out index))
                    {
                        personenkonto.KURZBEZ = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out index))
                    {
                        personenkonto.STRASSE = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out index))
                    {
                        personenkonto.ORT = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Waehrung", out index))
                    {
                        personenkonto.WID_KONTO = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USt_Schluessel", out index))
                    {
                        personenkonto.SLKONTIERHILFE = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefon", out index))
                    {
                        personenkonto.TELEFON1 = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefax", out index))
                    {
                        personenkonto.TELEFAX = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Postfach", out index))
                    {
                        personenkonto.POSTFACH = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ust_IdNr", out index))
                    {
                        personenkonto.USTID = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Postleitzahl", out index))
                    {
                        // Besides the quotes, the literal sequence "0   E" is removed from the
                        // postcode wherever it occurs in the value.
                        personenkonto.PLZ = felder[index].Replace("\"", "").Replace("0   E", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Laendercode", out index))
                    {
                        // Replace works on every occurrence, so "DE" becomes "D" in LAND.
                        // LandIsoCode is taken from the unreplaced value, so it keeps "DE", and it
                        // is only set when the unquoted value has exactly two characters.
                        personenkonto.LAND = felder[index].Replace("\"", "").Replace("DE", "D");
                        if (felder[index].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = felder[index].Replace("\"", "");
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Homepage", out index))
                    {
                        personenkonto.WEBADRESSE = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("E_Mail", out index))
                    {
                        personenkonto.EMAIL = felder[index].Replace("\"", "");
                    }
                    // For rows with exactly 84, 88 or 92 fields, fixed positions overwrite USTID,
                    // PLZ, LAND, LandIsoCode, WEBADRESSE and EMAIL taken from the mapped columns.
                    // Each layout shifts every position by four, and rows of any other length keep
                    // the mapped values. Unlike the mapped path, the postcode here does not have
                    // "0   E" removed.
                    if (felder.Length == 84)
                    {
                        personenkonto.USTID = felder[56].Replace("\"", "");
                        personenkonto.PLZ = felder[61].Replace("\"", "");
                        personenkonto.LAND = felder[62].Replace("\"", "").Replace("DE", "D");
                        if (felder[62].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = felder[62].Replace("\"", "");
                        }
                        personenkonto.WEBADRESSE = felder[64].Replace("\"", "");
                        personenkonto.EMAIL = felder[65].Replace("\"", "");
                    }
                    else if (felder.Length == 88)
                    {
                        personenkonto.USTID = felder[60].Replace("\"", "");
                        personenkonto.PLZ = felder[65].Replace("\"", "");
                        personenkonto.LAND = felder[66].Replace("\"", "").Replace("DE", "D");
                        if (felder[66].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = felder[66].Replace("\"", "");
                        }
                        personenkonto.WEBADRESSE = felder[68].Replace("\"", "");
                        personenkonto.EMAIL = felder[69].Replace("\"", "");
                    }
                    else if (felder.Length == 92)
                    {
                        personenkonto.USTID = felder[64].Replace("\"", "");
                        personenkonto.PLZ = felder[69].Replace("\"", "");
                        personenkonto.LAND = felder[70].Replace("\"", "").Replace("DE", "D");
                        if (felder[70].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = felder[70].Replace("\"", "");
                        }
                        personenkonto.WEBADRESSE = felder[72].Replace("\"", "");
                        personenkonto.EMAIL = felder[73].Replace("\"", "");
                    }
                    // Up to three bank connections are copied from Dict_Bank1 to Dict_Bank3. Their
                    // keys must match the final AltKonto form, after quote removal, normalisation,
                    // truncation and prefix, or no bank data is attached.
                    if (Dict_Bank1.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.BANKKONTO1 = Dict_Bank1[personenkonto.AltKonto].BANKKONTO;
                        personenkonto.BLZ1 = Dict_Bank1[personenkonto.AltKonto].BLZ;
                        personenkonto.BANKNAME1 = Dict_Bank1[personenkonto.AltKonto].BANKNAME;
                        personenkonto.IBAN1 = Dict_Bank1[personenkonto.AltKonto].IBAN;
                        personenkonto.SWIFT1 = Dict_Bank1[personenkonto.AltKonto].SWIFT;
                    }
                    if (Dict_Bank2.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.BANKKONTO2 = Dict_Bank2[personenkonto.AltKonto].BANKKONTO;
                        personenkonto.BLZ2 = Dict_Bank2[personenkonto.AltKonto].BLZ;
                        personenkonto.BANKNAME2 = Dict_Bank2[personenkonto.AltKonto].BANKNAME;
                        personenkonto.IBAN2 = Dict_Bank2[personenkonto.AltKonto].IBAN;
                        personenkonto.SWIFT2 = Dict_Bank2[personenkonto.AltKonto].SWIFT;
                    }
                    if (Dict_Bank3.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.BANKKONTO3 = Dict_Bank3[personenkonto.AltKonto].BANKKONTO;
                        personenkonto.BLZ3 = Dict_Bank3[personenkonto.AltKonto].BLZ;
                        personenkonto.BANKNAME3 = Dict_Bank3[personenkonto.AltKonto].BANKNAME;
                        personenkonto.IBAN3 = Dict_Bank3[personenkonto.AltKonto].IBAN;
                        personenkonto.SWIFT3 = Dict_Bank3[personenkonto.AltKonto].SWIFT;
                    }
                    // An AltKonto without an entry in Dict_Verdichtung yields an empty string,
                    // which is still passed through the Sachkonten conversion below.
                    string VerdichtKonto = string.Empty;
                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                    {
                        VerdichtKonto = Dict_Verdichtung[personenkonto.AltKonto];
                    }
                    personenkonto.VERDICHTKONTO = VerdichtKonto;

                    // The Verdichtung account is converted with the Sachkonten mapping rather than
                    // the Personenkonten one. VerdichtungskontoErweitern is only called for a
                    // non-empty result, and a non-numeric result makes Convert.ToInt64 throw into
                    // the catch.
                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    // The list is not checked for duplicates, so two rows that map to the same
                    // KONTO both end up in ListeStammDebitoren.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                    // Only the first KURZBEZ seen for a KONTO is kept as its label, and
                    // Dict_Beschriftungen is shared with Kreditoren, so an existing entry from
                    // either method is never overwritten.
                    if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
                    {
                        Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // The error dialog decides the outcome: OK skips just this row and keeps the
                    // loop running, while any other result ends the method without clearing or
                    // sorting.
                    if (personenkonto.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Releases the parsed rows once all of them have been processed; the early returns
            // above skip this.
            data_Stammdaten.Clear();

            // Sorts numerically rather than as text, so "9" comes before "10"; the list property
            // is replaced by a new sorted list.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Same flow as Debitoren, but for Dict_Kreditoren. It filters rows whose Kurzbezeichnung
        /// is "gelöscht" before any account conversion, reads Vorsteuerschluessel and
        /// EigeneKundenNrBeimLieferanten, and has no fixed-position overrides by field count.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // As in Debitoren, the first row is a header, and ListeStammKreditoren is appended to
            // rather than reset.
            List<string[]> data_Stammdaten = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count = 0;

            foreach (string[] felder in data_Stammdaten.Skip(1))
            {
                count++;
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    // These fields are set before the column check, so rows skipped below still
                    // carry them, although such rows are never stored anywhere.
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.TypKonto = "K";

                    // Semicolons inside the short name become hyphens and leading blanks are
                    // trimmed. Kurzbezeichnung is read first so that deleted accounts are skipped
                    // before they can reach the hint list.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Kurzbezeichnung", out int index))
                    {
                        personenkonto.KURZBEZ = felder[index].Replace("\"", "").Replace(";", "-").TrimStart();
                        // The comparison is exact and case-sensitive after TrimStart only, so a
                        // value with trailing blanks or different casing is imported; without a
                        // Kurzbezeichnung mapping no row is filtered.
                        if (personenkonto.KURZBEZ == "gelöscht") continue; // prevent deleted accounts from being imported
                    }
                    // Lieferantennummer is the mandatory mapping here; without it every row is
                    // skipped, and no Kreditor is imported.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Lieferantennummer", out index))
                    {
                        personenkonto.AltKonto = felder[index].Replace("\"", "");
                        // As in Debitoren, parsing through double drops leading zeros before the
                        // first Alt_Skr_Laenge_Personenkonten characters are kept. A value shorter
                        // than that length throws and is reported through ErrorResult.
                        if (double.TryParse(personenkonto.AltKonto, out double result))
                        {
                            personenkonto.AltKonto = result.ToString();
                        }
                        personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;
                        }
                        // A non-numeric conversion result means no mapping exists; the row is
                        // either flagged Abgelehnt and listed as a hint, or, with KrWechselAktiv,
                        // dropped silently.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(personenkonto.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            // The multiplier and the inclusive range check use the Kreditoren
                            // bounds. An out-of-range KONTO is listed as a hint on OK, or ends the
                            // method on any other dialog result.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }
                    // Optional columns follow; a missing mapping leaves the property unset, and
                    // values only have their double quotes removed.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name1", out index))
                    {
                        personenkonto.BEZEICHNUNG = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out index))
                    {
                        personenkonto.BEZEICHNUNG2 = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out index))
                    {
                        personenkonto.STRASSE = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out index))
                    {
                        personenkonto.ORT = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Waehrung", out index))
                    {
                        personenkonto.WID_KONTO = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Vorsteuerschluessel", out index))
                    {
                        personenkonto.SLKONTIERHILFE = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefon", out index))
                    {
                        personenkonto.TELEFON1 = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefax", out index))
                    {
                        personenkonto.TELEFAX = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EigeneKundenNrBeimLieferanten", out index))
                    {
                        personenkonto.KUNDENNUMMER = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Postfach", out index))
                    {
                        personenkonto.POSTFACH = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ust_IdNr", out index))
                    {
                        personenkonto.USTID = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Postleitzahl", out index))
                    {
                        // The literal sequence "0   E" is stripped from the postcode, just as for
                        // Debitoren.
                        personenkonto.PLZ = felder[index].Replace("\"", "").Replace("0   E", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Laendercode", out index))
                    {
                        // "DE" becomes "D" in LAND, while LandIsoCode keeps the unreplaced
                        // two-character value and stays unset for any other length.
                        personenkonto.LAND = felder[index].Replace("\"", "").Replace("DE", "D");
                        if (felder[index].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = felder[index].Replace("\"", "");
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Homepage", out index))
                    {
                        personenkonto.WEBADRESSE = felder[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("E_Mail", out index))
                    {
                        personenkonto.EMAIL = felder[index].Replace("\"", "");
                    }
                    // Bank data is only attached when the final AltKonto, including any Kreditor
                    // prefix, is a key in Dict_Bank1 to Dict_Bank3.
                    if (Dict_Bank1.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.BANKKONTO1 = Dict_Bank1[personenkonto.AltKonto].BANKKONTO;
                        personenkonto.BLZ1 = Dict_Bank1[personenkonto.AltKonto].BLZ;
                        personenkonto.BANKNAME1 = Dict_Bank1[personenkonto.AltKonto].BANKNAME;
                        personenkonto.IBAN1 = Dict_Bank1[personenkonto.AltKonto].IBAN;
                        personenkonto.SWIFT1 = Dict_Bank1[personenkonto.AltKonto].SWIFT;
                    }
                    if (Dict_Bank2.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.BANKKONTO2 = Dict_Bank2[personenkonto.AltKonto].BANKKONTO;
                        personenkonto.BLZ2 = Dict_Bank2[personenkonto.AltKonto].BLZ;
                        personenkonto.BANKNAME2 = Dict_Bank2[personenkonto.AltKonto].BANKNAME;
                        personenkonto.IBAN2 = Dict_Bank2[personenkonto.AltKonto].IBAN;
                        personenkonto.SWIFT2 = Dict_Bank2[personenkonto.AltKonto].SWIFT;
                    }
                    if (Dict_Bank3.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.BANKKONTO3 = Dict_Bank3[personenkonto.AltKonto].BANKKONTO;
                        personenkonto.BLZ3 = Dict_Bank3[personenkonto.AltKonto].BLZ;
                        personenkonto.BANKNAME3 = Dict_Bank3[personenkonto.AltKonto].BANKNAME;
                        personenkonto.IBAN3 = Dict_Bank3[personenkonto.AltKonto].IBAN;
                        personenkonto.SWIFT3 = Dict_Bank3[personenkonto.AltKonto].SWIFT;
                    }

                    // An AltKonto without a Verdichtung entry gives an empty string, which still
                    // passes through the Sachkonten conversion; VerdichtungskontoErweitern runs
                    // only for a non-empty, Int64-parsable result.
                    string VerdichtKonto = string.Empty;
                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                    {
                        VerdichtKonto = Dict_Verdichtung[personenkonto.AltKonto];
                    }
                    personenkonto.VERDICHTKONTO = VerdichtKonto;

                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    // Duplicate KONTO values are not filtered, so each matching row is added.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                    // Keeps the first label per KONTO across both methods; a Kreditor KONTO
                    // already labelled by a Debitor keeps the Debitor's KURZBEZ.
                    if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
                    {
                        Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the failing row and continues with the next one; any other result
                    // returns immediately, skipping the cleanup and the sort.
                    if (personenkonto.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Drops the parsed rows once the loop has finished normally.
            data_Stammdaten.Clear();

            // Numeric sort by KONTO that replaces the list property, and it includes any entries
            // that were in ListeStammKreditoren before this call.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
    }
}
