/*
 * Reads two fixed-width text exports line by line, one of ledger accounts and one of postings, and
 * turns each line into Sachkonto or Buchung objects stored on the ThirdPartyProvidersImport passed
 * in. Each line is first split on tabs by TextFieldParser, but only the first field is used;
 * values are then cut out at fixed character positions after double quotes are removed. Account
 * numbers are mapped through the old Kontenrahmen and the settings in Faktoren, and lines without
 * a usable target account are set aside in static hint lists on ThirdPartyProvidersImport. Lines
 * that throw are reported through ErrorResult, where OK skips the line and any other answer ends
 * the read. Sachkonten also fills the shared dictKontenbeschriftungen with account labels, and
 * both readers stop at the first empty line.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    internal partial class Schilling : IThirdPartyProvider
    {
        /// <summary>
        /// Reads the account export until the first empty line or end of file, so lines after a
        /// blank one are never read. Each old account number is normalized and mapped; unmappable
        /// numbers are set aside, dotted results become an account plus a subaccount, and the rest
        /// go to ListeStammSachkonten. Both account lists are sorted numerically only when the loop
        /// runs to its end; cancelling in the error dialog returns before sorting.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StreamReader datei = new StreamReader(path, encoding);

            string zeile = "";
            zeile = datei.ReadLine();

            int zaehler = 0;
            while (!String.IsNullOrEmpty(zeile))
            {
                zaehler++;
                Sachkonto neuSachkonto = new Sachkonto();
                Unterkonto neuUnterkonto = new Unterkonto();
                StringReader datenstream;
                string[] zeilenFelder;
                // The first attempt honors quoted fields; if TextFieldParser throws on malformed
                // quoting, the same line is parsed again with quotes treated as plain text.
                try
                {
                    datenstream = new StringReader(zeile);
                    using (TextFieldParser parser = new TextFieldParser((TextReader)datenstream))
                    {
                        parser.Delimiters = new string[] { "\t"};
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        // Only zeilenFelder[0] is used afterwards, since the record is
                        // fixed-width; a tab inside a line would cut off everything the later
                        // offsets expect after it.
                        zeilenFelder = parser.ReadFields();
			 
                        parser.Dispose();
                        datenstream.Dispose();
                        datenstream = null;
                    }
                }
                catch (Exception ex)
                {
                    datenstream = new StringReader(zeile);
                    using (TextFieldParser parser = new TextFieldParser((TextReader)datenstream))
                    {
                        parser.Delimiters = new string[] { "\t"};
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        zeilenFelder = parser.ReadFields();
			 
                        parser.Dispose();
                        datenstream.Dispose();
                        datenstream = null;
                    };
                }

                try
                {	
                    neuSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    neuSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Characters 0 to 7 hold the old account number. A numeric value is rewritten
                    // through double, which drops leading zeros, so "00001200" becomes "1200".
                    neuSachkonto.AltKonto = zeilenFelder[0].Replace("\"", "").Substring(0, 8).TrimEnd();
                    if (double.TryParse(neuSachkonto.AltKonto, out double altKonto))
                        neuSachkonto.AltKonto = altKonto.ToString();

                    neuSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(neuSachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // A mapped number that is not numeric means there is no target account.
                    // Without a chart change the account is flagged Abgelehnt and noted in the
                    // static hint list; with the change active the line is dropped without a note.
                    if (!double.TryParse(neuSachkonto.KONTO, out double _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            neuSachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(neuSachkonto);
                            zeile = datei.ReadLine();
                            continue;
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv)
                            {
                                zeile = datei.ReadLine();
                                continue;
                            }
                        }
                    }

                    // Both names come from the same 31 characters starting at position 9, so a
                    // line shorter than 40 characters after quote removal throws and goes to the
                    // error dialog.
                    neuSachkonto.KURZBEZ = zeilenFelder[0].Replace("\"", "").Substring(9, 31).TrimEnd();
                    neuSachkonto.BEZEICHNUNG = zeilenFelder[0].Replace("\"", "").Substring(9, 31).TrimEnd();

                    // A mapped result such as "1200.3" yields account "1200" and subaccount part
                    // "3". The name then goes to the subaccount, so the account's own names are
                    // cleared.
                    string[] sKTO = neuSachkonto.KONTO.Split('.');
                    if (sKTO.Length > 1)
                    {
                        neuSachkonto.KONTO = sKTO[0];
                        neuUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sKTO[1], neuSachkonto.BEZEICHNUNG, sKTO[0]);
                        neuSachkonto.KURZBEZ = "";
                        neuSachkonto.BEZEICHNUNG = "";
                    }

                    if (double.TryParse(neuSachkonto.KONTO, out double _))
                        neuSachkonto.Sachkonto_Nummern_Erweitern(neuSachkonto, faktoren);

                    neuSachkonto.TypKonto = "S";


                    thirdPartyProvidersImport.ListeStammSachkonten.Add(neuSachkonto);
                    // The first label seen for a KONTO wins; later accounts mapping to the same
                    // number do not overwrite it in the shared dictionary.
                    if (!dictKontenbeschriftungen.ContainsKey(neuSachkonto.KONTO))
                        dictKontenbeschriftungen.Add(neuSachkonto.KONTO, neuSachkonto.KURZBEZ);

                    // The subaccount is kept only when its record type reads "UK".
                    if (neuUnterkonto.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(neuUnterkonto);
                }
                catch (Exception exExtraktion)
                {
                    // The answer from ErrorResult is compared by its text against OK. OK skips
                    // this line; anything else disposes the reader and leaves without sorting.
                    if ((neuSachkonto.ErrorResult(exExtraktion, zaehler)).ToString() == System.Windows.Forms.DialogResult.OK.ToString())
                    {
                        zeile = datei.ReadLine();
                        continue;
                    }
                    else
                    {
                        datei.Dispose();
                        return;
                    }
                }

                zeile = datei.ReadLine();
            }

            datei.Dispose();

            // Sorting parses every KONTO as Int64. One non-numeric number throws, the message is
            // shown, and any list not yet reassigned stays in read order.
            try
            {
                //Sortierung
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy((Sachkonto k) => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy((Unterkonto k) => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception exSortieren)
            {
                System.Windows.Forms.MessageBox.Show(exSortieren.Message, "Sortieren Konten", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Reads the postings export until the first empty line, turning each fixed-width line into
        /// a Buchung in ListeBuchung. Lines are dropped without a note when the old account is on
        /// the skip list or the amount is zero, and set aside when no target account is found.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StreamReader datei = new StreamReader(path, encoding);

            string zeile = "";
            zeile = datei.ReadLine();

            int zaehler = 0;
            while (!String.IsNullOrEmpty(zeile))
            {
                zaehler++;
                Buchung neuBuchung = new Buchung();
                Unterkonto neuWjUnterkonto = new Unterkonto();
                StringReader datenstream;
                string[] zeilenFelder;
                // Unlike the account export, both attempts parse with quotes off, so the retry
                // repeats the same settings.
                try
                {
                    datenstream = new StringReader(zeile);
                    using (TextFieldParser parser = new TextFieldParser((TextReader)datenstream))
                    {
                        parser.Delimiters = new string[] { "\t"};
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        zeilenFelder = parser.ReadFields();
			 
                        parser.Dispose();
                        datenstream.Dispose();
                        datenstream = null;
                    }
                }
                catch (Exception ex)
                {
                    datenstream = new StringReader(zeile);
                    using (TextFieldParser parser = new TextFieldParser((TextReader)datenstream))
                    {
                        parser.Delimiters = new string[] { "\t"};
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        zeilenFelder = parser.ReadFields();
			 
                        parser.Dispose();
                        datenstream.Dispose();
                        datenstream = null;
                    };
                }

                try
                {
                    neuBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Offsets below index into the line after quote removal: record number 0 to
                    // 11, voucher number 29 to 37, fiscal month 39 to 40, voucher date 46 to 55,
                    // old account 56 to 63.
                    neuBuchung.Buchungssatznummer = zeilenFelder[0].Replace("\"", "").Substring(0, 12).TrimEnd();
                    neuBuchung.BELEGNR = zeilenFelder[0].Replace("\"", "").Substring(29, 9).TrimEnd();
                    neuBuchung.WjMonat = Convert.ToInt32(zeilenFelder[0].Replace("\"", "").Substring(39, 2).TrimEnd());
                    // The posting date is derived from the fiscal month through Faktoren and kept
                    // as a short date string. It is then parsed back to fill calendar month and
                    // year, so formatting and parsing both follow the current culture.
                    neuBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(neuBuchung.WjMonat)).ToShortDateString();
                    neuBuchung.KaldenderJahrMonat = DateTime.Parse(neuBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                    neuBuchung.KaldenderJahrJahr = DateTime.Parse(neuBuchung.BUCHUNGSDATUMTAG).Year.ToString();

                    neuBuchung.BELEGDATUM = zeilenFelder[0].Replace("\"", "").Substring(46, 10).TrimEnd();
                    neuBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(neuBuchung.BELEGDATUM), faktoren);

                    neuBuchung.AltKonto = zeilenFelder[0].Replace("\"", "").Substring(56, 8).TrimEnd();
                    // Same leading-zero normalization as for ledger accounts.
                    if (double.TryParse(neuBuchung.AltKonto, out double altKonto))
                        neuBuchung.AltKonto = altKonto.ToString();

                    bool skip = false;
                    // The skip check receives the number in Int64 form when it looks numeric;
                    // other values are checked as text.
                    if (double.TryParse(neuBuchung.AltKonto, out double _))
                        skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(neuBuchung.AltKonto).ToString());
                    else
                        skip = kontenrahmen_Alt.SkipKonto_Check(neuBuchung.AltKonto);

                    if (skip == true)
                    {
                        zeile = datei.ReadLine();
                        continue;
                    }

                    neuBuchung.KONTO = neuBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, neuWjUnterkonto).ToString();
                    // A posting for which no target account was found is noted in the static hint
                    // list and not imported.
                    if (neuBuchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(neuBuchung);
                        zeile = datei.ReadLine();
                        continue;
                    }

                    // Quotes are removed here as for the other fields, so all offsets of this line
                    // read from the same string. An empty counter account falls back to the
                    // clearing account.
                    neuBuchung.AltGegenkonto = zeilenFelder[0].Replace("\"", "").Substring(97, 8).TrimEnd();
                    if (neuBuchung.AltGegenkonto == "")
                        neuBuchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    // The sign flag at 156 and the amount at 141 to 155 are read before the zero
                    // check, so a zero amount is dropped whatever its flag. "H" negates the
                    // amount, so 150 becomes -150; any other flag keeps it positive.
                    neuBuchung.BetragVorzeichen = zeilenFelder[0].Replace("\"", "").Substring(156, 1).TrimEnd();
                    neuBuchung.BETRAG = Convert.ToDouble(zeilenFelder[0].Replace("\"", "").Substring(141, 15).Trim());
                    if (neuBuchung.BETRAG == 0)
                    {
                        zeile = datei.ReadLine();
                        continue;
                    }
                    if (neuBuchung.BetragVorzeichen == "H")
                        neuBuchung.BETRAG = neuBuchung.BETRAG * -1;

                    // The free fields carry the counter account and the texts at 157 to 158 and
                    // 160 to 174.
                    neuBuchung.BU_FREIESFELD1 = neuBuchung.AltGegenkonto.Trim();
                    neuBuchung.BU_FREIESFELD2 = zeilenFelder[0].Replace("\"", "").Substring(157, 2).Trim();
                    neuBuchung.BU_FREIESFELD3 = zeilenFelder[0].Replace("\"", "").Substring(160, 15).Trim();

                    // Currency id, rate and foreign amount come from fixed positions 175, 178 and
                    // 190. The rate stays text, while the foreign amount must parse as a number or
                    // the line goes to ErrorResult.
                    neuBuchung.WAEHRUNGSID = zeilenFelder[0].Replace("\"", "").Substring(175, 2).Trim();
                    neuBuchung.WKURS = zeilenFelder[0].Replace("\"", "").Substring(178, 9).Trim();
                    neuBuchung.BetragFW = Convert.ToDouble(zeilenFelder[0].Replace("\"", "").Substring(190, 14).Trim());

                    // Semicolons in the posting text become hyphens. The second text at 241 to 260
                    // is kept unchanged.
                    neuBuchung.BUCHUNGSTEXT = zeilenFelder[0].Replace("\"", "").Substring(221, 20).TrimEnd().Replace(";", "-");
                    neuBuchung.GBUTEXT = zeilenFelder[0].Replace("\"", "").Substring(241, 20).TrimEnd();

                    // Reading the origin flag at position 333 requires every line to be at least
                    // 334 characters long after quote removal; shorter lines throw and reach the
                    // error dialog.
                    neuBuchung.Herkunftskz = zeilenFelder[0].Replace("\"", "").Substring(333, 1).TrimEnd();

                    // The old account number is scaled by the multiplier and the result decides
                    // the type. For example, old account 1000 with multiplier 10 gives 10000; if
                    // that lies in the debtor range, the type is "D". Debtors are tested first, so
                    // a number inside both ranges counts as a debtor, and one outside both becomes
                    // "S". A non-numeric old account throws here.
                    if ((Convert.ToInt64(neuBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Debitoren)) & (Convert.ToInt64(neuBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Debitoren)))
                    {
                        neuBuchung.TypKonto = "D";
                    }
                    else if ((Convert.ToInt64(neuBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Kreditoren)) & (Convert.ToInt64(neuBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Kreditoren)))
                    {
                        neuBuchung.TypKonto = "K";
                    }
                    else
                        neuBuchung.TypKonto = "S";

                    // The counter account must be numeric at this point; a non-numeric text throws
                    // and goes to the error dialog.
                    neuBuchung.KontenblattGegenkonto(Convert.ToInt64(neuBuchung.AltGegenkonto), neuBuchung.BETRAG, faktoren);

                    //Saldovorträge
                    if (Convert.ToInt64(neuBuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(neuBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // A posting whose account or counter account equals any of the three
                        // carryforward accounts gets key "7", and its amount is copied to
                        // BetragSaldovortrag. All other postings get "4" and leave
                        // BetragSaldovortrag unset.
                        neuBuchung.BUCHUNGSSL = "7";
                        neuBuchung.BetragSaldovortrag = neuBuchung.BETRAG;
                    }
                    else if (Convert.ToInt64(neuBuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(neuBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        neuBuchung.BUCHUNGSSL = "7";
                        neuBuchung.BetragSaldovortrag = neuBuchung.BETRAG;
                    }
                    else if (Convert.ToInt64(neuBuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(neuBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        neuBuchung.BUCHUNGSSL = "7";
                        neuBuchung.BetragSaldovortrag = neuBuchung.BETRAG;
                    }
                    else
                        neuBuchung.BUCHUNGSSL = "4";

                    //Hinzufügen zur Buchungsliste 
                    thirdPartyProvidersImport.ListeBuchung.Add(neuBuchung);
                }
                catch (Exception exextraktion)
                {
                    // On OK the faulty line is skipped and reading goes on. Any other answer ends
                    // the import at once.
                    if ((neuBuchung.ErrorResult(exextraktion, zaehler)).ToString() == System.Windows.Forms.DialogResult.OK.ToString())
                    {
                        zeile = datei.ReadLine();
                        continue;
                    }
                    else
                    {
                        datei.Dispose();
                        return;
                    }
                }

                zeile = datei.ReadLine();
            }

            datei.Dispose();
        }
    }

}
