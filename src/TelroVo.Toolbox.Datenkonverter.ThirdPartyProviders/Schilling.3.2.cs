using Microsoft.VisualBasic.FileIO;
using System;
using System.IO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class Schilling : IThirdPartyProvider
    {

        #region Buchungen
        /// <summary>
        /// Liste_Buchung_Saldenliste_Debitoren
        /// </summary>
        private void Buchungen_SaldenlisteDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reset to a fresh reader for every record, because each parser disposes the reader it
            // was given.
            StringReader stringReaderDebitoren;

            // Passed to ErrorResult for every failing record.
            int index = 0;

            // The using block closes the file on every way out of the loop, including the return
            // taken when ErrorResult does not answer OK and any exception that escapes the method.
            // The file is decoded with the class's encoding field, so every Substring offset below
            // counts decoded characters, not bytes.
            using (StreamReader sr_Debitoren_Datei = new StreamReader(path, encoding))
            {
                // The loop stops at the first empty line as well as at end of file, so records
                // after a blank line are never read.
                string lineDebitoren = sr_Debitoren_Datei.ReadLine();
                // Every branch that skips a record must read the next line before "continue", or
                // the same line is handled again without end.
                while (!String.IsNullOrEmpty(lineDebitoren))
                {
                    // Saldo, Buchung and Unterkonto are created anew for every record, so nothing
                    // carries over from the previous account.
                    index++;
                    // The Saldo holds only this record's amounts. It is never added to a list, so
                    // its values reach the output only through the postings built from it.
                    Saldo saldo = new Saldo();
                    // This first Buchung receives the mapping results, and ErrorResult is called
                    // on it when the record fails before any posting exists. Once postings are
                    // built, the variable points to the latest posting, so a later failure is
                    // reported through that one.
                    Buchung buchung = new Buchung();
                    // The account mapping call below receives this Unterkonto. This method adds no
                    // Unterkonto to any list of thirdPartyProvidersImport.
                    Unterkonto unterkonto = new Unterkonto();

                    // Every posting built from this record gets Buchungskreis 0.
                    var buchungsKreis = 0;

                    // These keep the account data of the first Buchung, because the variable
                    // "buchung" is replaced by a new object for every posting below.
                    var altKonto_Backup = string.Empty;
                    // If the mapping returns an empty string, this stays empty, and the record
                    // then gives no postings at all, even with non-zero amounts.
                    var konto_Backup = string.Empty;
                    // This value is copied into every posting of the record, so the sub-account
                    // found by the mapping stays attached to the opening and monthly postings
                    // alike.
                    var uKontoKonto_Backup = string.Empty;

                    //Erstmal ein try, weil manuche textfelder in anführungszeichen waren, manche nicht....seltsame CSV exports vom Drittpartner
                    string[] fieldsDebitoren;
                    //https://stackoverflow.com/questions/11346038/are-textfieldparser-objects-disposable

                    try
                    {
                        // The first try treats fields as possibly quoted. If the parser throws on
                        // a quote it cannot match, the catch parses the same line again with
                        // quotes ignored.
                        stringReaderDebitoren = new StringReader(lineDebitoren); //25./29.10.2021 wegen dispose neu eröffnen 

                        //https://stackoverflow.com/questions/3507498/reading-csv-files-using-c-sharp
                        using (TextFieldParser parser_Debitoren = new TextFieldParser(stringReaderDebitoren))
                        {
                            // Tab is the only delimiter. Everything below reads field 0 alone, so
                            // the whole fixed-width record has to sit in the first tab field.
                            parser_Debitoren.Delimiters = new string[] { "\t" };
                            // Delimited mode only cuts the line at tabs. The columns inside the
                            // record are taken afterwards by Substring offsets, not by the
                            // parser's fixed-width mode.
                            parser_Debitoren.TextFieldType = FieldType.Delimited;
                            // With quote handling on, a field that opens with a quote but is not
                            // closed properly makes ReadFields throw a MalformedLineException,
                            // which sends this line to the fallback below.
                            parser_Debitoren.HasFieldsEnclosedInQuotes = true;
                            // The reader holds only the current line, so this single ReadFields
                            // call returns all of that line's fields.
                            fieldsDebitoren = parser_Debitoren.ReadFields();

                            // The fields are already copied into fieldsDebitoren, so disposing the
                            // parser here loses nothing the code below needs.
                            parser_Debitoren.Dispose();
                            // A second Dispose on an already closed StringReader does nothing, so
                            // the order of these clean-up calls does not matter.
                            stringReaderDebitoren.Dispose();
                            // Clearing the variable leaves no reader for the next record to pick
                            // up, because each record assigns a new reader before it parses.
                            stringReaderDebitoren = null;
                        }
                    }
                    catch (Exception)
                    {
                        // A new StringReader is needed here, because the one from the first try
                        // has already been read from or disposed.
                        stringReaderDebitoren = new StringReader(lineDebitoren); //25./29.10.2021 wegen dispose neu eröffnen 

                        //https://stackoverflow.com/questions/3507498/reading-csv-files-using-c-sharp
                        using (TextFieldParser parser_Debitoren = new TextFieldParser(stringReaderDebitoren))
                        {
                            // The fallback uses the same tab delimiter, so field 0 covers the same
                            // part of the line as in the first attempt, only with the quote
                            // characters left in.
                            parser_Debitoren.Delimiters = new string[] { "\t" };
                            parser_Debitoren.TextFieldType = FieldType.Delimited;
                            // Quotes are kept as text here, which is why every read below strips
                            // them with Replace("\"", "") before taking substrings.
                            parser_Debitoren.HasFieldsEnclosedInQuotes = false;
                            // This second attempt sits in a catch block, outside the try below. If
                            // it throws as well, the exception is not passed to ErrorResult and
                            // leaves the method, with the file closed by the using block.
                            fieldsDebitoren = parser_Debitoren.ReadFields();

                            // This is the same clean-up as in the first attempt. fieldsDebitoren
                            // is the only result kept.
                            parser_Debitoren.Dispose();
                            stringReaderDebitoren.Dispose();
                            stringReaderDebitoren = null;
                        }
                    }

                    // Any exception from here on, such as a line too short for a Substring or an
                    // amount that is not a number, goes to ErrorResult. It decides whether to go
                    // on with the next record or stop the whole import.
                    try
                    {
                        //altes Konto
                        buchung.AltKonto = fieldsDebitoren[0].Replace("\"", "").Substring(0, 8).TrimEnd();
                        // The account number is the first 8 characters. A number parse drops
                        // leading zeros, so "00010000" becomes "10000". Text that is not a number
                        // is kept as trimmed.
                        if (double.TryParse(buchung.AltKonto, out double ATempDoubleKONTO))
                        {
                            // The normalised text replaces the raw one, so the skip check, the
                            // mapping call and the backups below all see the form without leading
                            // zeros.
                            buchung.AltKonto = ATempDoubleKONTO.ToString();
                        }

                        //hier wird also skip abgeprüft
                        var skipKonto = false;
                        // The skip list is checked against the whole-number form of a numeric
                        // account, so "10000.0" and "10000" both look up "10000".
                        if (double.TryParse(buchung.AltKonto, out double tempDoubleKONTO))
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        else
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                        // Accounts on the skip list give no postings and are not reported.
                        if (skipKonto)
                        {
                            //dieses konto wird nicht importiert
                            lineDebitoren = sr_Debitoren_Datei.ReadLine();
                            // Reading the next line before continue is what moves the loop forward
                            // here. The index counter has already counted this skipped line.
                            continue;
                        }

                        // The account mapping may set Abgelehnt. Such records are reported instead
                        // of posted.
                        buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        // Rejected records go to the static list on the ThirdPartyProvidersImport
                        // type, not to the instance passed in. No posting is created for them.
                        if (buchung.Abgelehnt)
                        {
                            // This list keeps the Buchung as returned by the mapping, holding the
                            // old and the mapped account.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            // The rejected Buchung goes to the hint list before any amount has
                            // been read. A malformed amount on a rejected line therefore raises no
                            // error and no ErrorResult dialog.
                            lineDebitoren = sr_Debitoren_Datei.ReadLine();
                            continue;
                        }

                        //backup:
                        altKonto_Backup = buchung.AltKonto;
                        // KONTO holds the mapped new account. UKONTO_KONTO is set by the mapping
                        // call above.
                        konto_Backup = buchung.KONTO;
                        // UKONTO_KONTO has to be taken from this object now, because the first
                        // posting below assigns an empty Buchung to the same variable.
                        uKontoKonto_Backup = buchung.UKONTO_KONTO;

                        //Debitoren- und Kreditorenkonten werden in den Mandanten nicht mehr weitergeführt.
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // An account that maps onto the debtor, creditor or general summary
                            // account gives no postings at all, not even an opening balance.
                            lineDebitoren = sr_Debitoren_Datei.ReadLine();
                            // The test compares text, so it matches only when the mapped account
                            // equals the ToString form of one of the three summary numbers.
                            // Because of it, no posting below has the debtor summary account as
                            // its own KONTO.
                            continue;
                        }

                        // The amount columns are 14 characters wide and 15 apart, so one separator
                        // character lies between them. The opening debit is at 17 and the opening
                        // credit at 32. Period n debit starts at 17 + 30·n and its credit 15 after
                        // that, so period 1 debit is at 47 and period 15 credit at 482. A record
                        // needs at least 496 characters after quotes are stripped.
                        saldo.EbSoll = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(17, 14).TrimEnd());
                        saldo.EbHaben = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(32, 14).TrimEnd());
                        // Debit minus credit, rounded to two places. For example, EbSoll 1200.50
                        // and EbHaben 200.25 give 1000.25, while EbSoll 0 and EbHaben 300.00 give
                        // -300.00, a credit balance.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben,2);

                        // All 15 periods are read, including the special periods 13 to 15. These
                        // are folded into period 12 below.
                        saldo.Soll01 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(47, 14).TrimEnd());
                        // The credit field follows its debit field 15 characters later: 47 + 15 =
                        // 62.
                        saldo.Haben01 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(62, 14).TrimEnd());
                        // Period 2 starts 30 characters after period 1, since 17 + 30·2 = 77. Each
                        // later pair moves on by another 30.
                        saldo.Soll02 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(77, 14).TrimEnd());
                        saldo.Haben02 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(92, 14).TrimEnd());
                        saldo.Soll03 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(107, 14).TrimEnd());
                        saldo.Haben03 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(122, 14).TrimEnd());
                        saldo.Soll04 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(137, 14).TrimEnd());
                        saldo.Haben04 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(152, 14).TrimEnd());
                        saldo.Soll05 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(167, 14).TrimEnd());
                        saldo.Haben05 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(182, 14).TrimEnd());
                        saldo.Soll06 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(197, 14).TrimEnd());
                        saldo.Haben06 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(212, 14).TrimEnd());
                        saldo.Soll07 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(227, 14).TrimEnd());
                        saldo.Haben07 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(242, 14).TrimEnd());
                        saldo.Soll08 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(257, 14).TrimEnd());
                        saldo.Haben08 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(272, 14).TrimEnd());
                        saldo.Soll09 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(287, 14).TrimEnd());
                        saldo.Haben09 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(302, 14).TrimEnd());
                        saldo.Soll10 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(317, 14).TrimEnd());
                        saldo.Haben10 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(332, 14).TrimEnd());
                        saldo.Soll11 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(347, 14).TrimEnd());
                        saldo.Haben11 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(362, 14).TrimEnd());
                        // The period 12 debit starts at 17 + 30·12 = 377, and its credit at 392.
                        saldo.Soll12 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(377, 14).TrimEnd());
                        saldo.Haben12 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(392, 14).TrimEnd());
                        // Period 13 comes right after period 12, with its debit at 407 and its
                        // credit at 422. It is read like the regular periods but is folded into
                        // period 12 below.
                        saldo.Soll13 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(407, 14).TrimEnd());
                        saldo.Haben13 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(422, 14).TrimEnd());
                        saldo.Soll14 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(437, 14).TrimEnd());
                        saldo.Haben14 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(452, 14).TrimEnd());
                        saldo.Soll15 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(467, 14).TrimEnd());
                        // The last field, the period 15 credit, covers offsets 482 to 495. A
                        // shorter line makes this Substring throw ArgumentOutOfRangeException,
                        // even when every earlier period was read without error.
                        saldo.Haben15 = Convert.ToDouble(fieldsDebitoren[0].Replace("\"", "").Substring(482, 14).TrimEnd());

                        //Sonderperioden 13,14,15 auf 12 aufsummieren
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15,2);
                        // Setting periods 13 to 15 to zero keeps them from being counted twice if
                        // the Saldo is used again.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Soll15 = 0;

                        // Credits are folded the same way. For example, Haben12 100.00 with 20.00,
                        // 0 and 5.00 in periods 13 to 15 gives 125.00.
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15,2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;
                        saldo.Haben15 = 0;

                        // Postings are made only when the mapping gave a new account number.
                        if (!string.IsNullOrEmpty(konto_Backup))
                        {

                            // The opening balance is posted only when it is not zero. This is one
                            // posting per account for the net amount, with separate debit and
                            // credit kept out.
                            if (saldo.EbSaldo != 0)
                            {
                                // A new Buchung is needed for each posting, because each one is
                                // added to the list by reference. Reusing one object would make
                                // every list entry hold the last values set.
                                buchung = new Buchung();
                                // The Unterkonto variable is also given a new object. UKONTO_KONTO
                                // below still comes from the backup of the mapping result.
                                unterkonto = new Unterkonto();
                                // The client number comes from faktoren, not from the file, and is
                                // the same for every posting of the import.
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                // The opening balance uses key "7" and the debtor summary account
                                // as its counter account. The monthly postings below use key "4"
                                // and the clearing account.
                                buchung.BUCHUNGSSL = "7";
                                // The new Buchung starts empty, so the three account fields are
                                // restored from the backups taken right after the mapping.
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                // Records whose mapped account is the debtor summary account were
                                // dropped above. KONTO and GEGENKONTO of this posting therefore
                                // always differ.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                // The signed net amount is posted unchanged. A positive value is a
                                // debit balance, and a negative one, such as -300.00, is a credit
                                // balance.
                                buchung.BETRAG = saldo.EbSaldo;
                                // The opening balance is always dated in financial-year month 1.
                                buchung.WjMonat = 1;
                                // BuchungsMonat turns the financial-year month into a date. The
                                // date is stored as a short date string in the current culture and
                                // parsed back with the same culture, giving the calendar month and
                                // year. For example, a financial year starting in July would give
                                // month 1 → calendar month 7.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                // The document date is set to the booking date, so no date from
                                // the file takes part in any of these postings.
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // The voucher number is the new account and the financial-year
                                // month, for example "10000_1". The opening balance and the debit
                                // and credit postings of month 1 share this number.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                // This text marks the posting as an opening balance. It keeps this
                                // posting apart from the month-1 postings that share its date and
                                // voucher number.
                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                // The list keeps a reference to this object. The next posting
                                // assigns a new object to buchung, so this entry keeps its own
                                // values.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Every period from 1 to 12 gives up to two postings, one for debit
                            // and one for credit. A zero amount gives none.
                            if (saldo.Soll01 != 0)
                            {
                                // Like the opening balance, every monthly posting starts from a
                                // new Buchung and copies in the same client, mapped account and
                                // sub-account.
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                // Key 4 marks an ordinary monthly posting, as opposed to key 7 on
                                // the opening balance.
                                buchung.BUCHUNGSSL = "4"; 
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                // Monthly totals are posted against the clearing account instead
                                // of the real counter accounts, because the balance list holds
                                // only totals per month.
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Debit totals are posted with their sign unchanged from the file.
                                buchung.BETRAG = saldo.Soll01;
                                // Month 1 is also the month of the opening balance, so these
                                // postings get the same booking date from BuchungsMonat(1).
                                buchung.WjMonat = 1;
                                // BuchungsMonat is called again for each posting, with the
                                // posting's own WjMonat. Postings of the same month therefore
                                // always get the same date.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                // One account can give up to three entries with voucher number
                                // account_1 in month 1: the opening balance, the debit total and
                                // the credit total.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The credit of a month is checked separately from its debit. A month
                            // with both gives two postings, not one net posting.
                            if (saldo.Haben01 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Credit totals are posted as negative amounts on the same
                                // account. For example, Haben01 = 50.00 becomes BETRAG = −50.00,
                                // so debit and credit of a month together give its net movement.
                                buchung.BETRAG = saldo.Haben01 * -1;
                                buchung.WjMonat = 1;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Month 2 follows the month-1 pattern. Only the Soll/Haben field,
                            // WjMonat and therefore the date from BuchungsMonat change.
                            if (saldo.Soll02 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4"; 
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll02;
                                // WjMonat counts months of the financial year, and
                                // BuchungsMonat(2) gives the date used for both month-2 postings.
                                buchung.WjMonat = 2;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                // Debit and credit of one month both get the voucher number
                                // account_month, for example "10000_2". The voucher number is not
                                // unique per posting.
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-2 credit is negated like the month-1 credit. For example,
                            // Haben02 80.00 is posted as -80.00.
                            if (saldo.Haben02 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben02 * -1;
                                buchung.WjMonat = 2;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // A zero debit total, as for an account with no debit movement in
                            // month 3, adds no posting.
                            if (saldo.Soll03 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll03;
                                buchung.WjMonat = 3;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-3 credit is stored negative against the same clearing
                            // account.
                            if (saldo.Haben03 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben03 * -1;
                                buchung.WjMonat = 3;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // From here to month 11, each block differs from the month-2 block
                            // only in its Soll/Haben field and its WjMonat value. A change to one
                            // block has to be made in all of them to keep the months consistent.
                            if (saldo.Soll04 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll04;
                                buchung.WjMonat = 4;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // For example, Soll04 250.00 and Haben04 100.00 give two month-4
                            // postings, +250.00 and -100.00. Together they net to +150.00 against
                            // the clearing account.
                            if (saldo.Haben04 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben04 * -1;
                                buchung.WjMonat = 4;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-5 debit total. It is posted only when it is not
                            // zero, as in every other month.
                            if (saldo.Soll05 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // The amount is taken from Soll05 exactly as read, without
                                // rounding. Only period 12 and the opening balance were rounded
                                // above.
                                buchung.BETRAG = saldo.Soll05;
                                buchung.WjMonat = 5;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-5 credit is posted negated.
                            if (saldo.Haben05 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben05 * -1;
                                buchung.WjMonat = 5;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-6 debit total. It follows the same pattern, with
                            // BuchungsMonat(6) as its date.
                            if (saldo.Soll06 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll06;
                                buchung.WjMonat = 6;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-6 credit is posted negated. Its voucher number account_6
                            // is the same as that of the month-6 debit.
                            if (saldo.Haben06 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben06 * -1;
                                buchung.WjMonat = 6;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-7 debit total.
                            if (saldo.Soll07 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll07;
                                buchung.WjMonat = 7;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-7 credit is posted negated.
                            if (saldo.Haben07 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben07 * -1;
                                buchung.WjMonat = 7;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-8 debit total.
                            if (saldo.Soll08 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll08;
                                buchung.WjMonat = 8;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-8 credit is posted negated.
                            if (saldo.Haben08 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben08 * -1;
                                buchung.WjMonat = 8;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-9 debit total.
                            if (saldo.Soll09 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll09;
                                buchung.WjMonat = 9;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-9 credit is posted negated.
                            if (saldo.Haben09 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben09 * -1;
                                buchung.WjMonat = 9;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-10 debit total. The voucher number becomes
                            // account_10, for example "10000_10".
                            if (saldo.Soll10 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll10;
                                buchung.WjMonat = 10;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-10 credit is posted negated.
                            if (saldo.Haben10 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben10 * -1;
                                buchung.WjMonat = 10;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // This is the month-11 debit total.
                            if (saldo.Soll11 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Soll11;
                                buchung.WjMonat = 11;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // The month-11 credit is posted negated.
                            if (saldo.Haben11 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben11 * -1;
                                buchung.WjMonat = 11;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            // Soll12 and Haben12 already hold the special periods 13 to 15. The
                            // postings for month 12 carry the whole year-end movement.
                            if (saldo.Soll12 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4"; 
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Soll12 can be non-zero even when period 12 itself had no debit,
                                // because the debits of periods 13 to 15 were added into it.
                                buchung.BETRAG = saldo.Soll12;
                                // Month 12 is the highest WjMonat any posting gets here. No
                                // posting carries month 13, 14 or 15.
                                buchung.WjMonat = 12;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            // This credit total includes periods 13 to 15. For example, Haben12 of
                            // 100.00 plus 25.00 from the special periods posts -125.00.
                            if (saldo.Haben12 != 0)
                            {
                                buchung = new Buchung();
                                unterkonto = new Unterkonto();
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                buchung.BUCHUNGSKREIS = buchungsKreis;
                                buchung.BUCHUNGSSL = "4";
                                buchung.AltKonto = altKonto_Backup;
                                buchung.KONTO = konto_Backup;
                                buchung.UKONTO_KONTO = uKontoKonto_Backup;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BETRAG = saldo.Haben12 * -1;
                                buchung.WjMonat = 12;
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                // This is the last possible posting of the record. When the
                                // opening balance and all twelve folded month totals are zero, the
                                // record adds nothing to ListeBuchung.
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // "OK" from ErrorResult drops only this record and goes on with the next
                        // line. Postings already added for this record before the error stay in
                        // the list.
                        if (buchung.ErrorResult(ex, index).ToString() == "OK") //#25
                        {
                            // The next line is read here too, so that "continue" does not handle
                            // the failing line again.
                            lineDebitoren = sr_Debitoren_Datei.ReadLine();
                            // continue jumps past the ReadLine at the end of the loop body, so the
                            // line read just above is the next one handled. The index given to
                            // ErrorResult counts every line read, including skipped and rejected
                            // ones, so it equals the failing line's 1-based position in the file.
                            continue;
                        }
                        else //#cancel oder skip, so wird ein kompletter durchlauf bei fehler vermieden
                            return;
                    }
                    // This is the normal step to the next record after all postings of the current
                    // account are added.
                    lineDebitoren = sr_Debitoren_Datei.ReadLine();
                }
            }
        }
        #endregion
    }
}
