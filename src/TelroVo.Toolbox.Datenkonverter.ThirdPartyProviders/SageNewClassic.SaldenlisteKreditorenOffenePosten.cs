/*
 * Reads semicolon-separated Sage exports for the vendor balance list and for customer and vendor
 * open items, turning each data row into a Saldo or OffenerPosten object and appending it to lists
 * on the ThirdPartyProvidersImport instance passed in. The three readers share one pattern: open
 * the file with the encoding property, skip the first line, split each further line with
 * TextFieldParser (quoted first, unquoted if that fails), filter rows, derive the new account
 * number through Kontenrahmen and Faktoren, then sort the collected list by numeric account.
 * Reading ends at end of file or at the first empty line. Errors raised while mapping a row go to
 * the row object's ErrorResult, whose answer decides whether the next line is read or the method
 * returns at once, skipping the final sort. Labels come from Dict_Beschriftungen, keyed by the
 * converted account number.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class SageNewClassic : IThirdPartyProvider
    {
        private System.Collections.Generic.Dictionary<string, string> Dict_Sage_Umleitung = new System.Collections.Generic.Dictionary<string, string>();
        private System.Collections.Generic.Dictionary<string, string> Dict_Verdichtung = new System.Collections.Generic.Dictionary<string, string>();
        /// <summary>
        /// All three readers look this up by converted account number to fill the label field, and
        /// an account with no entry gets an empty string. None of these methods writes to it, so it
        /// must already hold its entries before they run for any label to appear.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, string> Dict_Beschriftungen = new System.Collections.Generic.Dictionary<string, string>();
        private System.Collections.Generic.Dictionary<string, TelroVo.Toolbox.Common.Parameter.Bankenstamm> Dict_Bank1 = new System.Collections.Generic.Dictionary<string, TelroVo.Toolbox.Common.Parameter.Bankenstamm>();
        private System.Collections.Generic.Dictionary<string, TelroVo.Toolbox.Common.Parameter.Bankenstamm> Dict_Bank2 = new System.Collections.Generic.Dictionary<string, TelroVo.Toolbox.Common.Parameter.Bankenstamm>();
        private System.Collections.Generic.Dictionary<string, TelroVo.Toolbox.Common.Parameter.Bankenstamm> Dict_Bank3 = new System.Collections.Generic.Dictionary<string, TelroVo.Toolbox.Common.Parameter.Bankenstamm>();
        private System.Collections.Generic.List<TelroVo.Toolbox.Common.Parameter.Personenkonto> bankenstamm = new System.Collections.Generic.List<TelroVo.Toolbox.Common.Parameter.Personenkonto>();

        #region Properties

        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Encoding used to open every input file. The default is Windows code page 1252, so
        /// non-ASCII characters in labels and texts are decoded with that table unless a caller
        /// sets another encoding before reading.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        #endregion

        #region Saldenliste KREDITOREN

        /// <summary>
        /// Reads a vendor balance list export. For each vendor account it adds one Saldo to
        /// ListeSaldenKreditoren and adds the account's end balance to Dict_Abgleich_Saldenliste,
        /// merging rows that map to the same new account. Columns used: 0 account, 5 filter flag, 6
        /// currency, 7 to 20 debit per period, 21 to 34 credit per period, 35 opening balance.
        /// </summary>
        private void SaldenlisteKreditoren(string pathSaldenlisteKreditoren, Common.Parameter.Faktoren faktoren, Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.IO.StringReader reader;
            // Amounts are parsed with en-US rules, so the export must use a dot as the decimal
            // separator: "1234.56" reads as 1234.56 whatever the machine's culture is.
            System.Globalization.CultureInfo escapedEnUSCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            int indexCounter = 0;

            using (var streamReader = new StreamReader(pathSaldenlisteKreditoren, encoding))
            {
                string readLine = streamReader.ReadLine();
                // The loop stops at end of file and also at the first empty line, so rows after a
                // blank line are never read.
                while (!string.IsNullOrEmpty(readLine))
                {
                    // The first line is treated as a header and is never parsed.
                    if (indexCounter == 0)
                    {
                        indexCounter += 1;
                        readLine = streamReader.ReadLine();
                        continue;
                    }

                    // next index
                    indexCounter += 1;

                    // start new "Saldo"
                    TelroVo.Toolbox.Common.Parameter.Saldo saldo = new TelroVo.Toolbox.Common.Parameter.Saldo();

                    // Splitten

                    string[] spalten;

                    // If a quoted field cannot be parsed, ReadFields throws, and the catch
                    // re-reads the same line with quote marks treated as ordinary characters. That
                    // fallback leaves quote marks inside the fields, which is why every later
                    // field access strips them with Replace.
                    try
                    {
                        // escaping booster! double quotes yes!
                        reader = new System.IO.StringReader(readLine);
                        var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = true;
                        spalten = tfp.ReadFields();
                        tfp.Dispose();
                        reader.Dispose();
                        reader = null;
                    }
                    catch (Exception)
                    {
                        // escaping booster! NO! double quotes!
                        reader = new System.IO.StringReader(readLine);
                        var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = false;
                        spalten = tfp.ReadFields();
                        tfp.Dispose();
                        reader.Dispose();
                        reader = null;
                    }



                    try
                    {
                        // Date, client, type K and counter account come from Faktoren and are the
                        // same for every row. They are set before the row filters, so a skipped
                        // row just discards this object.
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldo.TypKonto = "K";
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // Überprüfung Kontokorrentkonto
                        if (spalten[5].Replace("\"", "") == "01")
                        {
                            // A row whose column 5 holds 01 is dropped without touching any list.
                            // indexCounter has already been advanced, so the line numbers stay
                            // aligned.
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        // Überprüfung Währung
                        if (spalten[6].Replace("\"", "") != "EUR")
                        {
                            // Only EUR rows are kept. Any other currency code, an empty field
                            // included, skips the row.
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        saldo.AltKonto = spalten[0].Replace("\"", "");

                        // A numeric account is passed through double and back, which drops leading
                        // zeros: "0070001" becomes "70001". Both the check and the conversion use
                        // the current culture.
                        if (Double.TryParse(saldo.AltKonto, out _))
                        {
                            saldo.AltKonto = Convert.ToDouble(spalten[0].Replace("\"", "")).ToString();
                        }

                        // Keeps the first Alt_Skr_Laenge_Personenkonten characters. With a length
                        // of 5, "70001" stays "70001" and "700012" becomes "70001". A shorter
                        // account throws ArgumentOutOfRangeException, which the row catch hands to
                        // ErrorResult.
                        saldo.AltKonto = saldo.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));

                        // The prefix is added after truncation, so it does not count toward the
                        // configured length.
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            saldo.AltKonto = faktoren.Praefix_Kreditor + saldo.AltKonto;
                        }

                        // The new account number comes from the old chart of accounts. The
                        // extension call below runs only when that result is numeric; a
                        // non-numeric result is kept as returned.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);

                        if (Double.TryParse(saldo.KONTO, out _))
                        {
                            saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        }

                        // Columns 7 to 20 are the fourteen debit period amounts. A non-numeric or
                        // empty field throws FormatException into the row catch.
                        saldo.Soll01 = Convert.ToDouble(spalten[7].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll02 = Convert.ToDouble(spalten[8].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll03 = Convert.ToDouble(spalten[9].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll04 = Convert.ToDouble(spalten[10].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll05 = Convert.ToDouble(spalten[11].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll06 = Convert.ToDouble(spalten[12].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll07 = Convert.ToDouble(spalten[13].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll08 = Convert.ToDouble(spalten[14].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll09 = Convert.ToDouble(spalten[15].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll10 = Convert.ToDouble(spalten[16].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll11 = Convert.ToDouble(spalten[17].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll12 = Convert.ToDouble(spalten[18].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll13 = Convert.ToDouble(spalten[19].Replace("\"", ""), escapedEnUSCulture);
                        saldo.Soll14 = Convert.ToDouble(spalten[20].Replace("\"", ""), escapedEnUSCulture);
                        // Columns 21 to 34 are credit amounts stored with their sign flipped: a
                        // field holding -50.00 gives 50, and 50.00 gives -50.
                        saldo.Haben01 = Convert.ToDouble(spalten[21].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben02 = Convert.ToDouble(spalten[22].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben03 = Convert.ToDouble(spalten[23].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben04 = Convert.ToDouble(spalten[24].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben05 = Convert.ToDouble(spalten[25].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben06 = Convert.ToDouble(spalten[26].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben07 = Convert.ToDouble(spalten[27].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben08 = Convert.ToDouble(spalten[28].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben09 = Convert.ToDouble(spalten[29].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben10 = Convert.ToDouble(spalten[30].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben11 = Convert.ToDouble(spalten[31].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben12 = Convert.ToDouble(spalten[32].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben13 = Convert.ToDouble(spalten[33].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        saldo.Haben14 = Convert.ToDouble(spalten[34].Replace("\"", ""), escapedEnUSCulture) * -1.0;
                        // Column 35 is the signed opening balance, which is split below into a
                        // debit or a credit side.
                        saldo.EbSaldo = Convert.ToDouble(spalten[35].Replace("\"", ""), escapedEnUSCulture);

                        // A negative balance goes to EbHaben as a positive number, so -200 gives
                        // EbHaben 200. Zero or a positive balance goes to EbSoll, and the other
                        // side keeps its default.
                        if (saldo.EbSaldo < 0)
                        {
                            saldo.EbHaben = saldo.EbSaldo * -1;
                        }
                        else
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }

                        // die Monatsspalten 13 & 14 der SAGE dem Monat 12 zuweisen
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);
                        // Periods 13 and 14 are folded into period 12 and rounded to cents; for
                        // example, 100.10 + 5.00 + 0.25 gives 105.35. Zeroing them afterwards
                        // keeps them out of the yearly sums below and means the merge further down
                        // adds nothing for these periods.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;

                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;

                        // The yearly debit and credit totals cover periods 1 to 12 only, which
                        // after the fold above already includes 13 and 14.
                        saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                        saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);

                        // Movement is the debit total minus the credit total, and the end balance
                        // is the opening balance plus movement. With EbSaldo -200, JvkzSoll 150
                        // and JvkZHaben 50, JahrBewegung is 100 and EndSaldo is -100.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                        string kontobezeichnung = string.Empty;

                        // The label is looked up by the converted account, not the old one;
                        // without a match BEZEICHNUNG stays empty.
                        if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                        {
                            kontobezeichnung = Dict_Beschriftungen[saldo.KONTO];
                        }

                        saldo.BEZEICHNUNG = kontobezeichnung;

                        // Dictonary für die Überprüfung mit der ADT-Saldenliste füllen

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            // The first row for a new account adds the Saldo object itself to the
                            // list and its end balance to the comparison dictionary. Only the
                            // dictionary key test decides between adding and merging.
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            // bereits vorhandene Konto Summen erhöhen (Traps)!

                            double betragneu = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            // A later row for the same account adds its end balance to the stored
                            // total; for example, -100 followed by 40 gives -60. The dictionary
                            // lives on the import object, so a key placed there by other code also
                            // sends this row down the merge path.
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = betragneu + saldo.EndSaldo;

                            // The figures are merged into the first list entry with the same
                            // account. If the key reached the dictionary without a matching list
                            // entry, Find returns null and only the dictionary total grows.
                            TelroVo.Toolbox.Common.Parameter.Saldo saldo4Sum = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);

                            if (saldo4Sum != null)
                            {
                                // Every figure is added field by field without further rounding,
                                // while the label and old account of the first row are kept.
                                // Soll13/14 and Haben13/14 are zero on both sides after the fold,
                                // so those additions leave them at zero.
                                saldo4Sum.EbSoll += saldo.EbSoll;
                                saldo4Sum.EbHaben += saldo.EbHaben;
                                saldo4Sum.EbSaldo += saldo.EbSaldo;

                                saldo4Sum.JvkzSoll += saldo.JvkzSoll;
                                saldo4Sum.JvkZHaben += saldo.JvkZHaben;
                                saldo4Sum.EndSaldo += saldo.EndSaldo;
                                saldo4Sum.JahrBewegung += saldo.JahrBewegung;

                                saldo4Sum.Soll01 += saldo.Soll01;
                                saldo4Sum.Soll02 += saldo.Soll02;
                                saldo4Sum.Soll03 += saldo.Soll03;
                                saldo4Sum.Soll04 += saldo.Soll04;
                                saldo4Sum.Soll05 += saldo.Soll05;
                                saldo4Sum.Soll06 += saldo.Soll06;
                                saldo4Sum.Soll07 += saldo.Soll07;
                                saldo4Sum.Soll08 += saldo.Soll08;
                                saldo4Sum.Soll09 += saldo.Soll09;
                                saldo4Sum.Soll10 += saldo.Soll10;
                                saldo4Sum.Soll11 += saldo.Soll11;
                                saldo4Sum.Soll12 += saldo.Soll12;
                                saldo4Sum.Soll13 += saldo.Soll13;
                                saldo4Sum.Soll14 += saldo.Soll14;

                                saldo4Sum.Haben01 += saldo.Haben01;
                                saldo4Sum.Haben02 += saldo.Haben02;
                                saldo4Sum.Haben03 += saldo.Haben03;
                                saldo4Sum.Haben04 += saldo.Haben04;
                                saldo4Sum.Haben05 += saldo.Haben05;
                                saldo4Sum.Haben06 += saldo.Haben06;
                                saldo4Sum.Haben07 += saldo.Haben07;
                                saldo4Sum.Haben08 += saldo.Haben08;
                                saldo4Sum.Haben09 += saldo.Haben09;
                                saldo4Sum.Haben10 += saldo.Haben10;
                                saldo4Sum.Haben11 += saldo.Haben11;
                                saldo4Sum.Haben12 += saldo.Haben12;
                                saldo4Sum.Haben13 += saldo.Haben13;
                                saldo4Sum.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // ErrorResult receives the exception and the line number. An "OK" result
                        // skips this row and reads on; any other result returns at once, so the
                        // remaining lines are not read and the list is not sorted.
                        var errorResult = saldo.ErrorResult(e, indexCounter);
                        if (errorResult.ToString() == "OK")
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        else return;
                    }

                    // Advances to the next line for rows that finished without a skip.
                    readLine = streamReader.ReadLine();
                }
            }

            // Sorts by the account parsed as Int64, so every collected KONTO must be numeric here.
            // The sort is outside the row catch, so a conversion error propagates to the caller.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        #endregion

        #region Offene Posten DEBITOREN

        /// <summary>
        /// Reads a customer open-items export and adds one OffenerPosten per open item to
        /// ListeOpDebitoren and to the shared ListeOffenePosten. Columns used include 0 account, 3
        /// item number, 6 to 9 document number, document date, text and currency, 10 exchange rate,
        /// 13 filter flag, 20 value date, 23 and 25 invoice and payment amounts, 32 and 33 dunning
        /// level and date, 40 BUCHUNGSKREIS and, when present, 47 open amount.
        /// </summary>
        private void OffenePostenDebitoren(string pathOffenePostenDebitoren, Common.Parameter.Faktoren faktoren, Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.IO.StringReader reader;
            System.Globalization.CultureInfo escapedEnUSCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            int indexCounter = 0;

            // Same header skip, line numbering, blank-line stop and two-pass field parsing as
            // SaldenlisteKreditoren.
            using (var streamReader = new StreamReader(pathOffenePostenDebitoren, encoding))
            {
                string readLine = streamReader.ReadLine();
                while (!string.IsNullOrEmpty(readLine))
                {
                    if (indexCounter == 0)
                    {
                        indexCounter += 1;
                        readLine = streamReader.ReadLine();
                        continue;
                    }

                    // next index
                    indexCounter += 1;

                    // start new "OP"
                    TelroVo.Toolbox.Common.Parameter.OffenerPosten offenerPosten = new TelroVo.Toolbox.Common.Parameter.OffenerPosten();

                    // Splitten

                    string[] spalten;

                    try
                    {
                        // escaping booster! double quotes yes!
                        reader = new System.IO.StringReader(readLine);
                        var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = true;
                        spalten = tfp.ReadFields();
                        tfp.Dispose();
                        reader.Dispose();
                        reader = null;
                    }
                    catch (Exception)
                    {
                        // escaping booster! NO! double quotes!
                        reader = new System.IO.StringReader(readLine);
                        var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = false;
                        spalten = tfp.ReadFields();
                        tfp.Dispose();
                        reader.Dispose();
                        reader = null;
                    }

                    try
                    {
                        // Überprüfung Fälligkeit: wird nicht ausgewertet da einzig Stichtagsbezogen
                        if (spalten[13].Replace("\"", "") == "1")
                        {
                            // A row flagged 1 in column 13 is skipped before any other field is
                            // read.
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        // The posting date is today's date in the current culture's short date
                        // pattern, not a date taken from the file.
                        offenerPosten.BUCHUNGSDATUMTAG = Convert.ToString(System.DateTime.Today.ToShortDateString());
                        offenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // Account normalisation, truncation, prefixing and conversion work as in
                        // SaldenlisteKreditoren, except that the customer prefix is used.
                        offenerPosten.AltKonto = spalten[0].Replace("\"", "");

                        if (Double.TryParse(offenerPosten.AltKonto, out _))
                        {
                            offenerPosten.AltKonto = Convert.ToDouble(spalten[0].Replace("\"", "")).ToString();
                        }

                        offenerPosten.AltKonto = offenerPosten.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            offenerPosten.AltKonto = faktoren.Praefix_Debitor + offenerPosten.AltKonto;
                        }

                        offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);

                        if (Double.TryParse(offenerPosten.KONTO, out _))
                        {
                            offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
                        }

                        offenerPosten.OpNummer = spalten[3].Replace("\"", "");
                        offenerPosten.BELEGNR = spalten[6].Replace("\"", "");
                        offenerPosten.BELEGDATUM = spalten[7].Replace("\"", "");
                        offenerPosten.BUCHUNGSTEXT = spalten[8].Replace("\"", "");
                        offenerPosten.WAEHRUNGSID = spalten[9].Replace("\"", "");

                        if (offenerPosten.WAEHRUNGSID != "EUR")
                        {
                            // An exchange rate is read from column 10 only for non-EUR items. It
                            // is parsed with en-US rules but turned back into text with the
                            // current culture, so 1.25 may be stored as "1,25". EUR items leave
                            // WKURS at its default.
                            offenerPosten.WKURS = Convert.ToString(Convert.ToDouble(spalten[10].Replace("\"", ""), escapedEnUSCulture) * 1.0);
                        }

                        // Value date and document date are kept as the raw text from the file; the
                        // document date is only parsed as a date by the final sort.
                        offenerPosten.VALUTADATUM = spalten[20].Replace("\"", "");
                        offenerPosten.BetragRechnung = Convert.ToDouble(spalten[23].Replace("\"", ""), escapedEnUSCulture);
                        offenerPosten.BetragZahlung = Convert.ToDouble(spalten[25].Replace("\"", ""), escapedEnUSCulture);
                        // Every occurrence of 00 is removed from the dunning field: "00" becomes
                        // empty, "01" stays "01" and "100" becomes "1".
                        offenerPosten.Mahnkennzeichen = spalten[32].Replace("\"", "").Replace("00", "");
                        // The text 30.12.1899 is removed from the dunning date, leaving an empty
                        // field when that is the whole value; other dates pass through as text.
                        offenerPosten.MahnDatum = spalten[33].Replace("\"", "").Replace("30.12.1899", "");
                        // Parsing through Int32 drops leading zeros, so "001" becomes "1". An
                        // empty or non-numeric field throws into the row catch.
                        offenerPosten.BUCHUNGSKREIS = Convert.ToInt32(spalten[40].Replace("\"", "")).ToString();

                        // A row with at least 48 fields supplies the open amount in column 47.
                        // Shorter rows derive it as invoice minus payment; for example, 119.00 -
                        // 19.00 gives 100.00.
                        if (spalten.Length > 47)
                        {
                            offenerPosten.BETRAG = Convert.ToDouble(spalten[47].Replace("\"", ""), escapedEnUSCulture);
                        }
                        else
                        {
                            offenerPosten.BETRAG = Math.Round(offenerPosten.BetragRechnung - offenerPosten.BetragZahlung, 2);
                        }

                        // Items whose open amount is exactly zero are dropped. A value from column
                        // 47 is compared as parsed, without rounding.
                        if (offenerPosten.BETRAG == 0.0)
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        // The counter account comes from Faktoren, and the posting key is the
                        // fixed value 90 for every item.
                        offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
                        offenerPosten.BUCHUNGSSL = "90";

                        string kontobezeichnung = string.Empty;

                        if (Dict_Beschriftungen.ContainsKey(offenerPosten.KONTO))
                        {
                            kontobezeichnung = Dict_Beschriftungen[offenerPosten.KONTO];
                        }

                        offenerPosten.KURZBEZ = kontobezeichnung;

                        // The same item goes into the customer list and into the combined
                        // open-items list. Only the customer list is sorted at the end, so the
                        // combined list keeps insertion order.
                        thirdPartyProvidersImport.ListeOpDebitoren.Add(offenerPosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
                    }
                    catch (Exception e)
                    {
                        // Same handling as the balance reader: "OK" continues with the next line,
                        // and anything else returns before the sort.
                        var errorResult = offenerPosten.ErrorResult(e, indexCounter);
                        if (errorResult.ToString() == "OK")
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        else return;
                    }

                    readLine = streamReader.ReadLine();
                }
            }

            // Sorts by numeric account, then by document date parsed with the current culture. A
            // non-numeric account or an unparseable date throws here, outside the row catch.
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
        }

        #endregion

        #region Offene Posten KREDITOREN

        /// <summary>
        /// Mirrors OffenePostenDebitoren column for column. It differs only in the vendor prefix,
        /// the vendor counter account from Faktoren and the target list ListeOpKreditoren.
        /// </summary>
        private void OffenePostenKreditoren(string pathOffenePostenKreditoren, Common.Parameter.Faktoren faktoren, Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.IO.StringReader reader;
            System.Globalization.CultureInfo escapedEnUSCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            int indexCounter = 0;

            // Opened with the same encoding and read with the same header skip and blank-line stop
            // as the other two readers.
            using (var streamReader = new StreamReader(pathOffenePostenKreditoren, encoding))
            {
                string readLine = streamReader.ReadLine();
                while (!string.IsNullOrEmpty(readLine))
                {
                    if (indexCounter == 0)
                    {
                        indexCounter += 1;
                        readLine = streamReader.ReadLine();
                        continue;
                    }

                    // next index
                    indexCounter += 1;

                    // start new "OP"
                    TelroVo.Toolbox.Common.Parameter.OffenerPosten offenerPosten = new TelroVo.Toolbox.Common.Parameter.OffenerPosten();

                    // Splitten

                    string[] spalten;

                    try
                    {
                        // escaping booster! double quotes yes!
                        reader = new System.IO.StringReader(readLine);
                        var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = true;
                        spalten = tfp.ReadFields();
                        tfp.Dispose();
                        reader.Dispose();
                        reader = null;
                    }
                    catch (Exception)
                    {
                        // escaping booster! NO! double quotes!
                        reader = new System.IO.StringReader(readLine);
                        var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader);
                        tfp.Delimiters = new string[] { ";" };
                        tfp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        tfp.HasFieldsEnclosedInQuotes = false;
                        spalten = tfp.ReadFields();
                        tfp.Dispose();
                        reader.Dispose();
                        reader = null;
                    }

                    try
                    {
                        // Überprüfung Fälligkeit: wird nicht ausgewertet da einzig Stichtagsbezogen
                        if (spalten[13].Replace("\"", "") == "1")
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        offenerPosten.BUCHUNGSDATUMTAG = Convert.ToString(System.DateTime.Today.ToShortDateString());
                        offenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu;

                        offenerPosten.AltKonto = spalten[0].Replace("\"", "");

                        if (Double.TryParse(offenerPosten.AltKonto, out _))
                        {
                            offenerPosten.AltKonto = Convert.ToDouble(spalten[0].Replace("\"", "")).ToString();
                        }

                        // As in the other readers, an account shorter than the configured length
                        // throws here, and ErrorResult decides whether reading goes on.
                        offenerPosten.AltKonto = offenerPosten.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The vendor prefix is the same one the balance reader uses, so both
                            // produce matching old account keys for the same vendor.
                            offenerPosten.AltKonto = faktoren.Praefix_Kreditor + offenerPosten.AltKonto;
                        }

                        offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);

                        if (Double.TryParse(offenerPosten.KONTO, out _))
                        {
                            offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
                        }

                        offenerPosten.OpNummer = spalten[3].Replace("\"", "");
                        offenerPosten.BELEGNR = spalten[6].Replace("\"", "");
                        offenerPosten.BELEGDATUM = spalten[7].Replace("\"", "");
                        offenerPosten.BUCHUNGSTEXT = spalten[8].Replace("\"", "");
                        offenerPosten.WAEHRUNGSID = spalten[9].Replace("\"", "");

                        if (offenerPosten.WAEHRUNGSID != "EUR")
                        {
                            offenerPosten.WKURS = Convert.ToString(Convert.ToDouble(spalten[10].Replace("\"", ""), escapedEnUSCulture) * 1.0);
                        }

                        offenerPosten.VALUTADATUM = spalten[20].Replace("\"", "");
                        offenerPosten.BetragRechnung = Convert.ToDouble(spalten[23].Replace("\"", ""), escapedEnUSCulture);
                        offenerPosten.BetragZahlung = Convert.ToDouble(spalten[25].Replace("\"", ""), escapedEnUSCulture);
                        offenerPosten.Mahnkennzeichen = spalten[32].Replace("\"", "").Replace("00", "");
                        offenerPosten.MahnDatum = spalten[33].Replace("\"", "").Replace("30.12.1899", "");
                        offenerPosten.BUCHUNGSKREIS = Convert.ToInt32(spalten[40].Replace("\"", "")).ToString();

                        if (spalten.Length > 47)
                        {
                            offenerPosten.BETRAG = Convert.ToDouble(spalten[47].Replace("\"", ""), escapedEnUSCulture);
                        }
                        else
                        {
                            offenerPosten.BETRAG = Math.Round(offenerPosten.BetragRechnung - offenerPosten.BetragZahlung, 2);
                        }

                        if (offenerPosten.BETRAG == 0.0)
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        // Counter account for vendor items; the posting key is 90, as for customer
                        // items.
                        offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                        offenerPosten.BUCHUNGSSL = "90";

                        string kontobezeichnung = string.Empty;

                        if (Dict_Beschriftungen.ContainsKey(offenerPosten.KONTO))
                        {
                            kontobezeichnung = Dict_Beschriftungen[offenerPosten.KONTO];
                        }

                        offenerPosten.KURZBEZ = kontobezeichnung;

                        // Added both to the vendor list and to the combined list that the customer
                        // reader also fills, so the combined list holds items from both readers in
                        // insertion order.
                        thirdPartyProvidersImport.ListeOpKreditoren.Add(offenerPosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
                    }
                    catch (Exception e)
                    {
                        var errorResult = offenerPosten.ErrorResult(e, indexCounter);
                        if (errorResult.ToString() == "OK")
                        {
                            readLine = streamReader.ReadLine();
                            continue;
                        }

                        else return;
                    }

                    readLine = streamReader.ReadLine();
                }
            }

            // The same two-level sort as for customers; a non-numeric account or an unparseable
            // document date throws out of the method.
            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
        }

        #endregion
    }
}
