/*
 * Converts raw debtor balance lines into Saldo records and, when Faktoren asks for it,
 * opening-balance Buchung records, adding them to the lists of the shared
 * ThirdPartyProvidersImport. Each text line is split into a SapSusa row holding client, account,
 * company code, year, period, opening balance, period balance and currency. The rows are grouped
 * by account, and for every company code in the second list each account group is folded into one
 * Saldo with per-period debit and credit movements and year totals. Account numbers are mapped
 * through the old chart of accounts and given the debtor prefix. Only accounts with a nonzero
 * opening or closing balance are kept, and the debtor balance list is then re-sorted by numeric
 * account number.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {
        #region protected

        #region private
        #region Salden-Debitoren
        /// <summary>
        /// Reads listeOriginalSaldenlisteDebitoren line by line and listeOriginalBuchungskreise as
        /// company codes taken from the first space-separated token. It appends to
        /// thirdPartyProvidersImport.ListeSaldenDebitoren and ListeBuchung rather than replacing
        /// them, apart from the final re-sort of the debtor list. It relies on the
        /// Dict_Beschriftungen member being filled beforehand.
        /// </summary>
        private void SaldenDebitoren(List<string> listeOriginalSaldenlisteDebitoren, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sReader;
            // Amounts are parsed with en-US rules, so "1,234.56" reads as 1234.56. A value written
            // with a decimal comma such as "1234,56" reads as 123456.
            var ci = CultureInfo.CreateSpecificCulture("en-US");
            // Collects every parsed row of a year from 2000 on, across all company codes;
            // filtering by company code happens later, once per code.
            List<SapSusa> susaDebit = new List<SapSusa>();
            string[] row;
            // Each list entry is handled as one self-contained record line, with its own parser on
            // a StringReader.
            for (int i = 0; i < listeOriginalSaldenlisteDebitoren.Count; i++)
            {
                try
                {
                    // First attempt: tab-separated fields with quote handling on. A malformed
                    // quoted field makes TextFieldParser throw, which sends the line to the catch
                    // block below.
                    sReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    TextFieldParser csvReader = new TextFieldParser(sReader);
                    csvReader.Delimiters = new string[] { "\t" };
                    csvReader.TextFieldType = FieldType.Delimited;
                    csvReader.HasFieldsEnclosedInQuotes = true;

                    // ReadFields returns null when the reader holds no data, as for an empty
                    // string, and such lines are skipped by the continue below.
                    row = csvReader.ReadFields();
                    csvReader.Dispose();
                    sReader.Dispose();
                    sReader = null;
                    if (row == null)
                        continue;
                    // Quote characters left inside field values are removed so that the numeric
                    // conversions further down see plain digits.
                    for (int inc = 0; inc < row.Length; inc++)
                    {
                        row[inc] = row[inc]?.Replace("\"", "");
                    }
                }
                catch (Exception)
                {
                    // Second attempt on the same text with quote handling off, so quote characters
                    // become ordinary field content and are stripped by the loop below. If this
                    // parse also throws, the exception leaves the method.
                    sReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    TextFieldParser csvReader = new TextFieldParser(sReader);
                    csvReader.Delimiters = new string[] { "\t" };
                    csvReader.TextFieldType = FieldType.Delimited;
                    csvReader.HasFieldsEnclosedInQuotes = false;

                    row = csvReader.ReadFields();
                    csvReader.Dispose();
                    sReader.Dispose();
                    sReader = null;
                    if (row == null)
                        continue;
                    for (int inc = 0; inc < row.Length; inc++)
                    {
                        row[inc] = row[inc]?.Replace("\"", "");
                    }
                }

                // A single field means no tab was found. The line is then parsed again with ";" as
                // separator, so both tab- and semicolon-separated exports are accepted. Example:
                // "100;4711;1000;2023;1;..." first yields one field and then eight fields.
                if (row.Length == 1)
                {
                    row = null;
                    sReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    TextFieldParser csvReader = new TextFieldParser(sReader);
                    // This semicolon pass keeps quote handling on and does not run the
                    // quote-stripping loop.
                    csvReader.Delimiters = new string[] { ";" };
                    csvReader.TextFieldType = FieldType.Delimited;
                    csvReader.HasFieldsEnclosedInQuotes = true;

                    row = csvReader.ReadFields();
                    csvReader.Dispose();
                    sReader.Dispose();
                    sReader = null;
                }

                // Expected column layout: 0 client, 1 account, 2 company code, 3 year, 4 period, 5
                // opening balance, 6 period balance, 7 currency.
                SapSusa position = new SapSusa();
                // A first column that is not an integer marks a title or header line, and the line
                // is dropped without touching the other columns.
                if (long.TryParse(row[0], out long n))
                {
                    // Rows for years before 2000 are dropped. Convert.ToInt64 throws on
                    // non-numeric text, so a numeric first column with a non-numeric year column
                    // ends the whole method with a FormatException.
                    if (Convert.ToInt64(row[3]) >= 2000)
                    {
                        position.Mandant = Convert.ToInt64(row[0]);
                        position.Buchungskreis = Convert.ToInt32(row[2]);
                        position.Wj = Convert.ToInt64(row[3]);
                        position.Periode = Convert.ToInt32(row[4]);
                        position.Konto = Convert.ToInt64(row[1]);
                        position.Vorzeichen = "";
                        string sfpVorzeichen = "";
                        // A minus sign anywhere in the text counts as credit ("H"), otherwise as
                        // debit ("S"). This covers both leading and trailing minus forms such as
                        // "-150.00" and "150.00-".
                        if (row[5].Contains("-"))
                        {
                            sfpVorzeichen = "H";
                        }
                        else
                        {
                            sfpVorzeichen = "S";
                        }
                        // The minus is removed before parsing and the sign applied afterwards.
                        // Example: "150.00-" becomes 150.00 and then -150.00, while "150.00" stays
                        // +150.00.
                        position.EbSaldo = Convert.ToDouble(row[5].Replace("-", ""), ci);
                        if (sfpVorzeichen == "H")
                        {
                            position.EbSaldo = position.EbSaldo * -1;
                        }

                        string valueVorzeichen = "";
                        // The period balance in column 6 gets the same sign treatment as the
                        // opening balance.
                        if (row[6].Contains("-"))
                        {
                            valueVorzeichen = "H";
                        }
                        else
                        {
                            valueVorzeichen = "S";
                        }
                        // Example: "2,500.00-" parses to 2500 under en-US and is then negated to
                        // -2500.
                        position.Saldoperiode = Convert.ToDouble(row[6].Replace("-", ""), ci);
                        if (valueVorzeichen == "H")
                        {
                            position.Saldoperiode = position.Saldoperiode * -1;
                        }

                        // The currency is stored as read; no conversion between currencies is done
                        // here.
                        position.Waehrung = row[7];
                        susaDebit.Add(position);
                    }
                }
            }

            // Groups rows by account number only, so one group can hold rows of several company
            // codes and years. The query is deferred, so the grouping is computed again on each
            // pass of the company-code loop below, and groups come in order of each account's
            // first appearance.
            IEnumerable<IGrouping<long, SapSusa>> susaGroupedWj = from position in susaDebit
                                                                  group position by position.Konto
                                                                      into Group
                                                                  select Group;

            // Debitor Buchungskreis
            for (int iBuchungsKreise = 0; iBuchungsKreise < listeOriginalBuchungskreise.Count; iBuchungsKreise++)
            {
                // Only the text before the first space is used. Example: "1000 Hauptwerk" gives
                // "1000", which must convert to an int in the comparisons below or a
                // FormatException is thrown.
                string strBuchungskreis = listeOriginalBuchungskreise[iBuchungsKreise].Split(' ').ElementAt(0);
                // One Saldo is built per account group and company code. An account with no row
                // for the current code produces a Saldo that fails the add check further down.
                foreach (IGrouping<long, SapSusa> Group in susaGroupedWj)
                {
                    // A fresh Saldo and Buchung per group ensure that no period values or bookings
                    // leak from one account to the next.
                    var saldoDebitoren = new Saldo();
                    var buchungenDebitoren = new Buchung();
                    var unterkonto = new Unterkonto();
                    {
                        // The client number, the booking date at fiscal-year end and the clearing
                        // counter-account are set from Faktoren for every account, whatever the
                        // row data holds.
                        saldoDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                        saldoDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        saldoDebitoren.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                        // The group is copied into a list so the rows can be visited by index.
                        List<SapSusa> susa = new List<SapSusa>();
                        foreach (SapSusa bared in Group)
                        {
                            susa.Add(bared);
                        }

                        for (int iSusa = 0; iSusa < susa.Count; iSusa++)
                        {
                            // BuKr is set only by rows of the current company code, and the add
                            // check further down relies on that value.
                            if (susa[iSusa].Buchungskreis == Convert.ToInt32(strBuchungskreis))
                            {
                                // The account fields are recomputed from each matching row; all
                                // rows of one group share the same account, so the last matching
                                // row gives the same result.
                                saldoDebitoren.BuKr = susa[iSusa].Buchungskreis;
                                saldoDebitoren.AltKonto = susa[iSusa].Konto.ToString();
                                // The old account number is mapped to the new chart of accounts;
                                // faktoren.KrWechselAktiv is passed through to that conversion.
                                saldoDebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldoDebitoren.AltKonto, faktoren.KrWechselAktiv);
                                // Anything after the first dot in the converted number is dropped.
                                // Example: "10045.1" becomes "10045", so the Convert.ToInt64 below
                                // sees an integer.
                                var arr = saldoDebitoren.KONTO.Split('.');
                                if (arr.Length > 1)
                                    saldoDebitoren.KONTO = arr[0];
                                // This call receives the numeric account, the old account text and
                                // faktoren; KONTO is read back afterwards to build the prefixed
                                // number.
                                saldoDebitoren.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldoDebitoren.KONTO), saldoDebitoren.AltKonto, faktoren);
                                // The debtor prefix is put in front of the number. The final sort
                                // converts KONTO with Convert.ToInt64, so prefix and number
                                // together must form an integer.
                                saldoDebitoren.KONTO = faktoren.Praefix_Debitor + saldoDebitoren.KONTO;

                                // Every row carries the account's opening balance, so it is
                                // taken from any row while EbSaldo is still zero, also for an
                                // account without a period 1 row; the period 1 row sets it again.
                                // The other periods use their row's EbSaldo to compute their
                                // movement. Periods outside 1 to 15 are ignored, and a repeated
                                // period overwrites the earlier value.
                                if (saldoDebitoren.EbSaldo == 0) saldoDebitoren.EbSaldo = susa[iSusa].EbSaldo;
                                if (susa[iSusa].Periode == 1)
                                {
                                    saldoDebitoren.EbSaldo = susa[iSusa].EbSaldo;
                                    // The movement of a period is its period balance minus the
                                    // opening balance, rounded to cents. Example: opening 100.00,
                                    // period balance 250.00, movement 150.00, stored as Soll01.
                                    double value = Math.Round(susa[iSusa].Saldoperiode - saldoDebitoren.EbSaldo, 2);
                                    // A negative movement goes to credit as a positive amount,
                                    // anything else to debit. Example: opening 100.00, period
                                    // balance 40.00, value -60.00, Haben01 = 60.00; a zero
                                    // movement sets Soll01 to 0.
                                    if (value < 0)
                                    {
                                        saldoDebitoren.Haben01 = (value) * (-1);
                                    }
                                    else
                                    {
                                        saldoDebitoren.Soll01 = (value);
                                    }
                                }
                                else
                                {
                                    // Periods 2 to 15 follow the same pattern as period 1, each
                                    // filling its own Soll/Haben pair, but they subtract the row's
                                    // own opening balance and leave saldoDebitoren.EbSaldo
                                    // untouched.
                                    if (susa[iSusa].Periode == 2)
                                    {
                                        double vorw = susa[iSusa].EbSaldo;
                                        // Example for period 2: row opening balance 100.00 and
                                        // period balance 80.00 give -20.00, stored as Haben02 =
                                        // 20.00.
                                        double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                        if (value < 0)
                                        {
                                            saldoDebitoren.Haben02 = (value) * (-1);
                                        }
                                        else
                                        {
                                            saldoDebitoren.Soll02 = (value);
                                        }
                                    }
                                    else
                                    {
                                        if (susa[iSusa].Periode == 3)
                                        {
                                            double vorw = (susa[iSusa].EbSaldo);
                                            double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                            if (value < 0)
                                            {
                                                saldoDebitoren.Haben03 = (value) * (-1);
                                            }
                                            else
                                            {
                                                saldoDebitoren.Soll03 = (value);
                                            }
                                        }
                                        else
                                        {
                                            if (susa[iSusa].Periode == 4)
                                            {
                                                double vorw = (susa[iSusa].EbSaldo);
                                                double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                if (value < 0)
                                                {
                                                    saldoDebitoren.Haben04 = (value) * (-1);
                                                }
                                                else
                                                {
                                                    saldoDebitoren.Soll04 = (value);
                                                }
                                            }
                                            else
                                            {
                                                if (susa[iSusa].Periode == 5)
                                                {
                                                    double vorw = (susa[iSusa].EbSaldo);
                                                    double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                    if (value < 0)
                                                    {
                                                        saldoDebitoren.Haben05 = (value) * (-1);
                                                    }
                                                    else
                                                    {
                                                        saldoDebitoren.Soll05 = (value);
                                                    }
                                                }
                                                else
                                                {
                                                    if (susa[iSusa].Periode == 6)
                                                    {
                                                        double vorw = (susa[iSusa].EbSaldo);
                                                        double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                        if (value < 0)
                                                        {
                                                            saldoDebitoren.Haben06 = (value) * (-1);
                                                        }
                                                        else
                                                        {
                                                            saldoDebitoren.Soll06 = (value);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (susa[iSusa].Periode == 7)
                                                        {
                                                            double vorw = (susa[iSusa].EbSaldo);
                                                            double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                            if (value < 0)
                                                            {
                                                                saldoDebitoren.Haben07 = (value) * (-1);
                                                            }
                                                            else
                                                            {
                                                                saldoDebitoren.Soll07 = (value);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (susa[iSusa].Periode == 8)
                                                            {
                                                                double vorw = (susa[iSusa].EbSaldo);
                                                                double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                if (value < 0)
                                                                {
                                                                    saldoDebitoren.Haben08 = (value) * (-1);
                                                                }
                                                                else
                                                                {
                                                                    saldoDebitoren.Soll08 = (value);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (susa[iSusa].Periode == 9)
                                                                {
                                                                    double vorw = (susa[iSusa].EbSaldo);
                                                                    double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                    if (value < 0)
                                                                    {
                                                                        saldoDebitoren.Haben09 = (value) * (-1);
                                                                    }
                                                                    else
                                                                    {
                                                                        saldoDebitoren.Soll09 = (value);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    if (susa[iSusa].Periode == 10)
                                                                    {
                                                                        double vorw = (susa[iSusa].EbSaldo);
                                                                        double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                        if (value < 0)
                                                                        {
                                                                            saldoDebitoren.Haben10 = value * (-1);
                                                                        }
                                                                        else
                                                                        {
                                                                            saldoDebitoren.Soll10 = value;
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        if (susa[iSusa].Periode == 11)
                                                                        {
                                                                            double vorw = (susa[iSusa].EbSaldo);
                                                                            double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                            if (value < 0)
                                                                            {
                                                                                saldoDebitoren.Haben11 = (value) * (-1);
                                                                            }
                                                                            else
                                                                            {
                                                                                saldoDebitoren.Soll11 = (value);
                                                                            }
                                                                        }
                                                                        else
                                                                        {
                                                                            if (susa[iSusa].Periode == 12)
                                                                            {
                                                                                double vorw = (susa[iSusa].EbSaldo);
                                                                                double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                                if (value < 0)
                                                                                {
                                                                                    saldoDebitoren.Haben12 = (value) * (-1);
                                                                                }
                                                                                else
                                                                                {
                                                                                    saldoDebitoren.Soll12 = (value);
                                                                                }
                                                                            }
                                                                            else
                                                                            {
                                                                                if (susa[iSusa].Periode == 13)
                                                                                {
                                                                                    double vorw = (susa[iSusa].EbSaldo);
                                                                                    double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                                    if (value < 0)
                                                                                    {
                                                                                        saldoDebitoren.Haben13 = (value) * (-1);
                                                                                    }
                                                                                    else
                                                                                    {
                                                                                        saldoDebitoren.Soll13 = (value);
                                                                                    }
                                                                                }
                                                                                else
                                                                                {
                                                                                    if (susa[iSusa].Periode == 14)
                                                                                    {
                                                                                        double vorw = (susa[iSusa].EbSaldo);
                                                                                        double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                                        if (value < 0)
                                                                                        {
                                                                                            saldoDebitoren.Haben14 = (value) * (-1);
                                                                                        }
                                                                                        else
                                                                                        {
                                                                                            saldoDebitoren.Soll14 = (value);
                                                                                        }
                                                                                    }
                                                                                    else
                                                                                    {
                                                                                        // Period 15 is the last one mapped; a row with any
                                                                                        // other period number sets only the account fields
                                                                                        // and, where still zero, the opening balance.
                                                                                        if (susa[iSusa].Periode == 15)
                                                                                        {
                                                                                            double vorw = (susa[iSusa].EbSaldo);
                                                                                            double value = Math.Round((susa[iSusa].Saldoperiode - vorw), 2);
                                                                                            if (value < 0)
                                                                                            {
                                                                                                saldoDebitoren.Haben15 = (value) * (-1);
                                                                                            }
                                                                                            else
                                                                                            {
                                                                                                saldoDebitoren.Soll15 = (value);
                                                                                            }
                                                                                        }
                                                                                    }
                                                                                }
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        // Year debit total: the sum of the fifteen period debit amounts, rounded
                        // to cents.
                        saldoDebitoren.JvkzSoll = Math.Round(saldoDebitoren.Soll01 + saldoDebitoren.Soll02 + saldoDebitoren.Soll03 + saldoDebitoren.Soll04 + saldoDebitoren.Soll05 + saldoDebitoren.Soll06 + saldoDebitoren.Soll07 + saldoDebitoren.Soll08 + saldoDebitoren.Soll09 + saldoDebitoren.Soll10 + saldoDebitoren.Soll11 + saldoDebitoren.Soll12 + saldoDebitoren.Soll13 + saldoDebitoren.Soll14 + saldoDebitoren.Soll15, 2);
                        // Year credit total, built in the same way from the fifteen credit
                        // amounts.
                        saldoDebitoren.JvkZHaben = Math.Round(saldoDebitoren.Haben01 + saldoDebitoren.Haben02 + saldoDebitoren.Haben03 + saldoDebitoren.Haben04 + saldoDebitoren.Haben05 + saldoDebitoren.Haben06 + saldoDebitoren.Haben07 + saldoDebitoren.Haben08 + saldoDebitoren.Haben09 + saldoDebitoren.Haben10 + saldoDebitoren.Haben11 + saldoDebitoren.Haben12 + saldoDebitoren.Haben13 + saldoDebitoren.Haben14 + saldoDebitoren.Haben15, 2);
                        // Net movement of the year. Example: debit total 150.00 and credit total
                        // 60.00 give 90.00.
                        saldoDebitoren.JahrBewegung = Math.Round(saldoDebitoren.JvkzSoll - saldoDebitoren.JvkZHaben, 2);
                        // Closing balance as opening balance plus debits minus credits. Example:
                        // 100.00 + 150.00 - 60.00 = 190.00.
                        saldoDebitoren.EndSaldo = Math.Round(saldoDebitoren.EbSaldo + saldoDebitoren.JvkzSoll - saldoDebitoren.JvkZHaben, 2);

                        //Beschriftung
                        string beschr = string.Empty;
                        // The label is looked up under the final, prefixed account number; an
                        // account without an entry gets an empty label instead of staying unset.
                        if (!string.IsNullOrEmpty(saldoDebitoren.KONTO))
                        {
                            if (Dict_Beschriftungen.ContainsKey(saldoDebitoren.KONTO))
                            {
                                beschr = Dict_Beschriftungen[saldoDebitoren.KONTO];
                            }
                            saldoDebitoren.BEZEICHNUNG = beschr;
                        }

                        saldoDebitoren.EbSaldo = saldoDebitoren.EbSaldo;
                        // The signed opening balance is split into a positive debit or credit
                        // amount. Example: -75.00 gives EbHaben 75.00, while +75.00 gives EbSoll
                        // 75.00.
                        if (saldoDebitoren.EbSaldo < 0)
                        {
                            saldoDebitoren.EbHaben = saldoDebitoren.EbSaldo * (-1);
                        }
                        else
                        {
                            saldoDebitoren.EbSoll = saldoDebitoren.EbSaldo;
                        }
                        //Das Saldo muss in die Liste hinzugefügt werden. Wenn das Konto auf 0 ist, dann nicht. Außer, wenn dasKonto sich im End oder Anfangssaldo befindet. Wenn der EB nicht gleich 0 ist oder der Endsaldo. 
                        if (saldoDebitoren.BuKr == Convert.ToInt32(strBuchungskreis))
                        {
                            // An account whose opening and closing balances are both zero is left
                            // out even if it had movements. Example: opening 0, debit 50, credit
                            // 50, closing 0, so no Saldo is added.
                            if (saldoDebitoren.EbSaldo != 0 || saldoDebitoren.EndSaldo != 0)
                            {
                                saldoDebitoren.TypKonto = "D";
                                thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldoDebitoren);
                                // The carry-forward booking is made only for a nonzero opening
                                // balance, so an account that starts at zero gets a Saldo but no
                                // Buchung.
                                if (saldoDebitoren.EbSaldo != 0)
                                {
                                    // Bookings are created only when faktoren enables them and the
                                    // booking preparation mode is 0.
                                    if (faktoren.Chk_Buchungen && faktoren.Aufbereitung_Buchungssatz == 0)
                                    {
                                        buchungenDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                                        buchungenDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                        // Month and year come from parsing the fiscal-year start
                                        // text with the current culture, so that text must be a
                                        // date the running culture can read.
                                        buchungenDebitoren.KaldenderJahrMonat = DateTime.Parse(buchungenDebitoren.BUCHUNGSDATUMTAG).Month.ToString();
                                        buchungenDebitoren.KaldenderJahrJahr = DateTime.Parse(buchungenDebitoren.BUCHUNGSDATUMTAG).Year.ToString();
                                        buchungenDebitoren.KONTO = saldoDebitoren.KONTO;
                                        buchungenDebitoren.AltKonto = saldoDebitoren.AltKonto;
                                        buchungenDebitoren.BELEGDATUM = faktoren.Wj_Beginn;
                                        // Document number, booking text and sort key are built
                                        // from the prefixed account so each carry-forward booking
                                        // can be recognised and ordered per account.
                                        buchungenDebitoren.BELEGNR = "SV_" + buchungenDebitoren.KONTO;
                                        buchungenDebitoren.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                        buchungenDebitoren.BUCHUNGSTEXT = "Saldovortrag";
                                        // The signed opening balance is used as the amount, so a
                                        // credit opening balance gives a negative BETRAG.
                                        buchungenDebitoren.BETRAG = saldoDebitoren.EbSaldo;
                                        buchungenDebitoren.BetragSaldovortrag = buchungenDebitoren.BETRAG;
                                        buchungenDebitoren.BUCHUNGSSL = "7";
                                        buchungenDebitoren.TypKonto = "D";
                                        // The sort key starts with the index of the company code
                                        // in listeOriginalBuchungskreise, not the code itself.
                                        // Example: the second entry and account "D10045" give
                                        // "1_D10045_SV".
                                        buchungenDebitoren.SortNumber = iBuchungsKreise + "_" + buchungenDebitoren.KONTO + "_SV";
                                        buchungenDebitoren.BUCHUNGSKREIS = Convert.ToInt32(saldoDebitoren.BuKr);
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchungenDebitoren);
                                    }
                                }
                            }
                        }

                    }
                }
            }
            // Sorts the whole debtor balance list, including entries added before this call, by
            // account number converted to Int64. OrderBy is stable, so Saldo records of the same
            // account from different company codes keep their insertion order.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion
        #endregion

        #endregion
    }
}
