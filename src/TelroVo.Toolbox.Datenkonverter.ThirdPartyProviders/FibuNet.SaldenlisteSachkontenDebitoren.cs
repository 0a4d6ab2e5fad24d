/*
 * Turns two semicolon-separated balance exports, one for general-ledger accounts and one for
 * customer accounts, into Saldo entries and opening-balance Buchung postings on a shared
 * ThirdPartyProvidersImport. For each row, the column positions come from a per-list dictionary,
 * the old account number is mapped to a new one through Kontenrahmen, and the opening balance plus
 * twelve monthly debit and credit columns are read and totalled. Rows mapping to the same new
 * account are merged. Both methods key that merge on the one Dict_Abgleich_Saldenliste, so the
 * method that runs first keeps in its own list an account number that occurs in both files.
 * Postings from both methods go into the same ListeBuchung.
 */
using System;
using System.Linq;
using TelroVo.Toolbox.Common;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
#pragma warning disable IDE1006 // Benennungsstile
    public partial class FibuNet: IThirdPartyProvider
#pragma warning restore IDE1006 // Benennungsstile
    {
        /// <summary>
        /// Reads one general-ledger balance list and fills ListeSaldenSachkonten,
        /// Dict_Abgleich_Saldenliste and, for opening balances, ListeBuchung. Every row is a
        /// separate try block, so a bad row only reaches ErrorResult, which decides whether to go
        /// on or stop.
        /// </summary>
        private void SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row is addressed by column offsets taken from Dict_Saldenliste_Sachkonten. A
            // row shorter than a mapped offset throws inside the try below and reaches ErrorResult
            // like any other bad row.
            var data = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            // Counts every row read, including rows skipped further down, so the "Saldovortrag"
            // numbers below follow the row position in the file.
            int index = 0;

            foreach (var line in data)
            {
                // A new Saldo and Buchung for every row keep values from one row out of the next.
                // The Buchung is stored only if the posting branch runs to its last line.
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();

                // The counter is raised before the try, so the catch block hands ErrorResult the
                // number of the failing row, starting at 1 for the first row.
                index += 1;

                try
                {
                    // Every balance entry is dated at the end of the fiscal year, while the
                    // posting built below uses its start.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The clearing account is set on every row, including rows dropped later for
                    // having no amounts.
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // Without a mapped account column nothing can be assigned, so the row is
                    // skipped before any amount is read.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Sachkontonummer", out var offset))
                    {
                        saldo.AltKonto = line[offset].Replace("\"", "");
                        // Numeric account numbers are normalised through double, so "00480"
                        // becomes "480" and matches the form the chart-of-accounts lookup and the
                        // label dictionary use.
                        if (Double.TryParse(saldo.AltKonto, out var konto))
                        {
                            saldo.AltKonto = konto.ToString();
                        }
                        // The converter receives the normalised old number and the KrWechselAktiv
                        // flag from faktoren. Everything after this works with its result, and the
                        // old number survives only in AltKonto.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldo.AltKonto, faktoren.KrWechselAktiv);

                        // Keep only the part before the first dot, so a converted value like
                        // "1200.5" becomes "1200". Convert.ToInt64 below throws on anything
                        // non-numeric, which sends the row to the catch block.
                        string[] split = saldo.KONTO.Split('.');
                        if (split.Length > 1)
                        {
                            saldo.KONTO = split[0];
                        }
                        // This call comes after the dot trimming, so it receives only the
                        // whole-number part of the converted account, together with the old number
                        // and faktoren.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else
                    {
                        // If the mapping has no Sachkontonummer entry, this skips every row of the
                        // file, and ListeSaldenSachkonten only gets re-sorted.
                        continue;
                    }

                    // The EB column is optional. When it is not mapped, EbSaldo, EbSoll and
                    // EbHaben keep the values that new Saldo() gave them.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("EB", out offset))
                    {
                        // A positive or zero opening balance is a debit, a negative one a credit.
                        // For example -250 gives EbHaben 250 and EbSoll 0.
                        saldo.EbSaldo = Convert.ToDouble(line[offset].Replace("\"", ""));
                        if (saldo.EbSaldo >= 0.0)
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }
                        else
                        {
                            // Only one of EbSoll and EbHaben is set for a row, and the other keeps
                            // its initial value.
                            saldo.EbHaben = saldo.EbSaldo * -1.0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS01", out offset))
                    {
                        saldo.Soll01 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS02", out offset))
                    {
                        saldo.Soll02 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS03", out offset))
                    {
                        saldo.Soll03 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS04", out offset))
                    {
                        saldo.Soll04 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS05", out offset))
                    {
                        saldo.Soll05 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS06", out offset))
                    {
                        saldo.Soll06 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS07", out offset))
                    {
                        saldo.Soll07 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS08", out offset))
                    {
                        saldo.Soll08 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS09", out offset))
                    {
                        saldo.Soll09 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS10", out offset))
                    {
                        saldo.Soll10 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS11", out offset))
                    {
                        saldo.Soll11 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZS12", out offset))
                    {
                        saldo.Soll12 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH01", out offset))
                    {
                        // The export gives credit movements with a negative sign, so each one is
                        // negated to store a positive credit amount. For example "-300" gives
                        // Haben01 300.
                        saldo.Haben01 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH02", out offset))
                    {
                        saldo.Haben02 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH03", out offset))
                    {
                        saldo.Haben03 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH04", out offset))
                    {
                        saldo.Haben04 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH05", out offset))
                    {
                        saldo.Haben05 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH06", out offset))
                    {
                        saldo.Haben06 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH07", out offset))
                    {
                        saldo.Haben07 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH08", out offset))
                    {
                        saldo.Haben08 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH09", out offset))
                    {
                        saldo.Haben09 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH10", out offset))
                    {
                        saldo.Haben10 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH11", out offset))
                    {
                        saldo.Haben11 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("MVZH12", out offset))
                    {
                        saldo.Haben12 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }

                    // Both yearly totals are rounded to cents so the zero test and the differences
                    // below do not carry floating-point remainders.
                    saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04
                                    + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08
                                    + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                    // For example, credits of 120.10 in month 1 and 79.90 in month 2 give
                    // JvkZHaben 200.00.
                    saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04
                                    + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08
                                    + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);

                    // Rows with no movement and no opening balance are dropped entirely. No
                    // balance entry and no posting is created for them.
                    if (saldo.JvkzSoll == 0.0 & saldo.JvkZHaben == 0.0 & saldo.EbSaldo == 0.0)
                    {
                        // The test uses the totals, not their difference. A row with 50 debit, 50
                        // credit and no opening balance is therefore kept, with JahrBewegung 0.
                        continue;
                    }

                    // For example, EB 1000, debits 500 and credits 200 give JahrBewegung 300 and
                    // EndSaldo 1300.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // EndSaldo is rounded again because adding EbSaldo, which is never rounded,
                    // can bring back more than two decimals.
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    string bezeichnung = string.Empty;
                    // Accounts without a label keep an empty BEZEICHNUNG.
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        // Labels are looked up by the new account number, not by AltKonto.
                        bezeichnung = Dict_Beschriftungen[saldo.KONTO];
                    }

                    saldo.BEZEICHNUNG = bezeichnung;

                    // Several old accounts can map to the same new account. The first one creates
                    // the entry, and later ones are added onto it. Dict_Abgleich_Saldenliste is
                    // also filled by SaldenlisteDebitoren, so a key already taken by the other
                    // list ends up in the else branch too.
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                    {
                        // The list holds a reference to this Saldo object, so later rows for the
                        // same account change the stored entry through saldo2.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                        // The ContainsKey test just above keeps Add from meeting a duplicate key.
                        // The value kept per key ends up as the sum of EndSaldo over every row
                        // mapped to that key.
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                    }
                    else
                    {
                        double bisherigerSaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                        // For example, two old accounts that convert to the same KONTO, with
                        // EndSaldo 100 and -40, leave 60 in the dictionary.
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = bisherigerSaldo + saldo.EndSaldo;

                        // If the key came from the other list, Find returns null here, and only
                        // the dictionary total is raised.
                        var saldo2 = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                        if (saldo2 != null)
                        {
                            // The merged sums are not rounded again. AltKonto, BEZEICHNUNG and the
                            // dates of the stored entry stay those of the first row.
                            saldo2.JahrBewegung += saldo.JahrBewegung;
                            saldo2.EbSoll += saldo.EbSoll;
                            saldo2.EbHaben += saldo.EbHaben;
                            saldo2.EbSaldo += saldo.EbSaldo;
                            saldo2.JvkzSoll += saldo.JvkzSoll;
                            saldo2.JvkZHaben += saldo.JvkZHaben;
                            saldo2.EndSaldo += saldo.EndSaldo;
                            saldo2.Soll01 += saldo.Soll01;
                            saldo2.Soll02 += saldo.Soll02;
                            saldo2.Soll03 += saldo.Soll03;
                            saldo2.Soll04 += saldo.Soll04;
                            saldo2.Soll05 += saldo.Soll05;
                            saldo2.Soll06 += saldo.Soll06;
                            saldo2.Soll07 += saldo.Soll07;
                            saldo2.Soll08 += saldo.Soll08;
                            saldo2.Soll09 += saldo.Soll09;
                            saldo2.Soll10 += saldo.Soll10;
                            saldo2.Soll11 += saldo.Soll11;
                            saldo2.Soll12 += saldo.Soll12;
                            // Soll13, Soll14, Haben13 and Haben14 are added too, although this
                            // method never reads them from the file, so they carry only the values
                            // new Saldo() set.
                            saldo2.Soll13 += saldo.Soll13;
                            saldo2.Soll14 += saldo.Soll14;
                            saldo2.Haben01 += saldo.Haben01;
                            saldo2.Haben02 += saldo.Haben02;
                            saldo2.Haben03 += saldo.Haben03;
                            saldo2.Haben04 += saldo.Haben04;
                            saldo2.Haben05 += saldo.Haben05;
                            saldo2.Haben06 += saldo.Haben06;
                            saldo2.Haben07 += saldo.Haben07;
                            saldo2.Haben08 += saldo.Haben08;
                            saldo2.Haben09 += saldo.Haben09;
                            saldo2.Haben10 += saldo.Haben10;
                            saldo2.Haben11 += saldo.Haben11;
                            saldo2.Haben12 += saldo.Haben12;
                            saldo2.Haben13 += saldo.Haben13;
                            saldo2.Haben14 += saldo.Haben14;
                        }
                    }

                    // Opening-balance postings are built only when there is an opening balance and
                    // Aufbereitung_Buchungssatz is 0. This happens once per row, so merged
                    // duplicates still give one posting each.
                    if (saldo.EbSaldo != 0.0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // Nothing reaches ListeBuchung until the last line of this block, so a
                        // continue or an exception part way through leaves no partial posting
                        // behind.
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = 0;

                        // The row index keeps SortNumber and BELEGNR distinct per source row.
                        buchung.SortNumber = "Saldovortrag " + index;
                        // The balance entry and its dictionary total are already stored at this
                        // point. An exception from here on costs only the posting, if ErrorResult
                        // lets the import go on.
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // Wj_Beginn is a date string parsed with the current culture. A value that
                        // does not parse throws and goes to the catch block.
                        buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;

                        // Month and year are stored as strings from int.ToString, so the month has
                        // no leading zero. For example, month 3 gives "3".
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // The posting keeps the old number in the normalised form from above,
                        // which has no leading zeros when it was numeric.
                        buchung.AltKonto = saldo.AltKonto;
                        buchung.KONTO = saldo.KONTO;

                        // Both branches below assign skipKonto before it is read.
                        bool skipKonto;

                        // The skip list is checked against the integer form, so "480.0" and "480"
                        // are treated alike.
                        if (double.TryParse(buchung.AltKonto, out double check_value))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            // Non-numeric old numbers are compared with the skip list unchanged.
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Skipping here only drops the posting. The balance entry above has
                        // already been recorded.
                        if (skipKonto)
                        {
                            // A skipped posting still uses up its row index, so the Saldovortrag
                            // numbers of the remaining postings can have gaps.
                            continue;
                        }

                        // The amount keeps the sign of EbSaldo. A credit opening balance of -250
                        // becomes a posting of -250 against the same GEGENKONTO, and the accounts
                        // are not swapped.
                        buchung.BETRAG = saldo.EbSaldo;

                        if (buchung.BETRAG == 0.0)
                        {
                            continue;
                        }

                        // BetragSaldovortrag carries the same signed value as BETRAG.
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BELEGDATUM = faktoren.Wj_Beginn;
                        // BELEGNR repeats SortNumber. For the fifth row of the file both read
                        // "Saldovortrag 5".
                        buchung.BELEGNR = "Saldovortrag " + index;
                        // The counter account for general-ledger opening balances is
                        // Neu_Skr_Sv_Sach, and for customers it is Neu_Skr_Sv_Deb.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        buchung.BUCHUNGSSL = "7";
                        buchung.BUCHUNGSTEXT = "Saldovortrag";

                        // "S" marks these as general-ledger postings, as against the "D" that
                        // SaldenlisteDebitoren writes into the same ListeBuchung.
                        buchung.TypKonto = "S";

                        // Postings are appended in file order, and this method does not sort them,
                        // unlike the balance list.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides whether the row is ignored or the whole import stops.
                    // When it stops, the list is left unsorted and data is not cleared.
                    if (saldo.ErrorResult(ex,index).ToString() == "OK")
                    { continue; }
                    else { return; }
                }

            }

            // The row collection is emptied once every row has been handled and before the balance
            // list is sorted.
            data.Clear();

            // Sorting on the numeric value puts "2000" before "10000", which a string sort would
            // reverse. Convert.ToInt64 needs every KONTO to be numeric.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Same flow as SaldenlisteSachkonten for customer accounts. Results go to
        /// ListeSaldenDebitoren, and the postings are typed "D".
        /// </summary>
        void SaldenlisteDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The customer file is read with the same separator and encoding. Its column positions
            // come from Dict_Saldenliste_Debitoren, a mapping separate from the general-ledger
            // one.
            var data = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            // This counter starts again at 0, so customer postings are numbered on their own.
            // "Saldovortrag 1" can therefore occur once from each list.
            int index = 0;

            foreach (var line in data)
            {
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();

                index += 1;

                try
                {
                    // Customer balances are also dated at the end of the fiscal year and carry the
                    // same clearing account as general-ledger balances.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // Without a Debitorennummer mapping, every row is skipped at the continue
                    // below.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Debitorennummer", out var offset))
                    {
                        // Unlike the general-ledger list, the old number is passed on without
                        // normalising through double, so leading zeros reach
                        // Konverter_Konto_Personenkonten unchanged.
                        saldo.AltKonto = line[offset].Replace("\"", "");
                        // Customer numbers go through the person-account converter rather than the
                        // general-ledger one, with the same KrWechselAktiv flag.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);

                        string[] split2 = saldo.KONTO.Split('.');
                        // Only the part before the first dot is kept, as for general-ledger
                        // accounts.
                        if (split2.Length > 1) { saldo.KONTO = split2[0]; }

                        // Convert.ToInt64 throws for a converted number that is not numeric. The
                        // row then goes to ErrorResult before any amount is read.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    // A positive or zero opening balance is a debit, a negative one a credit. For
                    // example -250 gives EbHaben 250.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("EB", out offset))
                    {
                        saldo.EbSaldo = Convert.ToDouble(line[offset].Replace("\"", ""));
                        if (saldo.EbSaldo >= 0.0)
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }
                        else
                        {
                            saldo.EbHaben = saldo.EbSaldo * -1.0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS01", out offset))
                    {
                        saldo.Soll01 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS02", out offset))
                    {
                        saldo.Soll02 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS03", out offset))
                    {
                        saldo.Soll03 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS04", out offset))
                    {
                        saldo.Soll04 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS05", out offset))
                    {
                        saldo.Soll05 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS06", out offset))
                    {
                        saldo.Soll06 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS07", out offset))
                    {
                        saldo.Soll07 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS08", out offset))
                    {
                        saldo.Soll08 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS09", out offset))
                    {
                        saldo.Soll09 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS10", out offset))
                    {
                        saldo.Soll10 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS11", out offset))
                    {
                        saldo.Soll11 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZS12", out offset))
                    {
                        saldo.Soll12 = Convert.ToDouble(line[offset].Replace("\"", ""));
                    }

                    // Credit movements arrive negative and are negated to positive amounts.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH01", out offset))
                    {
                        saldo.Haben01 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH02", out offset))
                    {
                        saldo.Haben02 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH03", out offset))
                    {
                        saldo.Haben03 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH04", out offset))
                    {
                        saldo.Haben04 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH05", out offset))
                    {
                        saldo.Haben05 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH06", out offset))
                    {
                        saldo.Haben06 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH07", out offset))
                    {
                        saldo.Haben07 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH08", out offset))
                    {
                        saldo.Haben08 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH09", out offset))
                    {
                        saldo.Haben09 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH10", out offset))
                    {
                        saldo.Haben10 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH11", out offset))
                    {
                        saldo.Haben11 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("MVZH12", out offset))
                    {
                        saldo.Haben12 = Convert.ToDouble(line[offset].Replace("\"", "")) * -1.0;
                    }

                    // For example, debits of 100 in month 1 and 50.5 in month 6 give JvkzSoll
                    // 150.50. Rounding is applied to the total, not to each month.
                    saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04
                                    + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08
                                    + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                    saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04
                                    + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08
                                    + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);

                    // Rows with no movement and no opening balance give neither a balance entry
                    // nor a posting.
                    if (saldo.JvkzSoll == 0.0 & saldo.JvkZHaben == 0.0 & saldo.EbSaldo == 0.0)
                    {
                        continue;
                    }

                    // For example, EB -250, debits 400 and credits 100 give JahrBewegung 300 and
                    // EndSaldo 50.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    string bezeichnung = string.Empty;
                    // Customer labels come from the same Dict_Beschriftungen, keyed by the new
                    // number.
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        bezeichnung = Dict_Beschriftungen[saldo.KONTO];
                    }

                    saldo.BEZEICHNUNG = bezeichnung;

                    // This check uses the dictionary shared with the general-ledger import, so a
                    // customer number equal to an already stored general-ledger number is merged
                    // only in the dictionary total.
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                    {
                        // The first row for a customer number is stored by reference, and later
                        // rows with that number change it through saldo2.
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                    }
                    else
                    {
                        double bisherigerSaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                        // The running total mixes customer and general-ledger EndSaldo values when
                        // both lists produce the same number.
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = bisherigerSaldo + saldo.EndSaldo;

                        // Only ListeSaldenDebitoren is searched. A null result means the key came
                        // from the general-ledger list, and the details of this row are then kept
                        // in neither list.
                        var saldo2 = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                        if (saldo2 != null)
                        {
                            // The merged values are summed without further rounding. The AltKonto
                            // and label of the first row stay on the entry.
                            saldo2.JahrBewegung += saldo.JahrBewegung;
                            saldo2.EbSoll += saldo.EbSoll;
                            saldo2.EbHaben += saldo.EbHaben;
                            saldo2.EbSaldo += saldo.EbSaldo;
                            saldo2.JvkzSoll += saldo.JvkzSoll;
                            saldo2.JvkZHaben += saldo.JvkZHaben;
                            saldo2.EndSaldo += saldo.EndSaldo;
                            saldo2.Soll01 += saldo.Soll01;
                            saldo2.Soll02 += saldo.Soll02;
                            saldo2.Soll03 += saldo.Soll03;
                            saldo2.Soll04 += saldo.Soll04;
                            saldo2.Soll05 += saldo.Soll05;
                            saldo2.Soll06 += saldo.Soll06;
                            saldo2.Soll07 += saldo.Soll07;
                            saldo2.Soll08 += saldo.Soll08;
                            saldo2.Soll09 += saldo.Soll09;
                            saldo2.Soll10 += saldo.Soll10;
                            saldo2.Soll11 += saldo.Soll11;
                            saldo2.Soll12 += saldo.Soll12;
                            saldo2.Soll13 += saldo.Soll13;
                            saldo2.Soll14 += saldo.Soll14;
                            saldo2.Haben01 += saldo.Haben01;
                            saldo2.Haben02 += saldo.Haben02;
                            saldo2.Haben03 += saldo.Haben03;
                            saldo2.Haben04 += saldo.Haben04;
                            saldo2.Haben05 += saldo.Haben05;
                            saldo2.Haben06 += saldo.Haben06;
                            saldo2.Haben07 += saldo.Haben07;
                            saldo2.Haben08 += saldo.Haben08;
                            saldo2.Haben09 += saldo.Haben09;
                            saldo2.Haben10 += saldo.Haben10;
                            saldo2.Haben11 += saldo.Haben11;
                            saldo2.Haben12 += saldo.Haben12;
                            saldo2.Haben13 += saldo.Haben13;
                            saldo2.Haben14 += saldo.Haben14;
                        }
                    }

                    // There is no skip-list check here, so every customer with an opening balance
                    // gets a posting when Aufbereitung_Buchungssatz is 0.
                    if (saldo.EbSaldo != 0.0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // As in the general-ledger method, the posting reaches ListeBuchung only
                        // on the last line of this block.
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = 0;

                        // The sort number uses this method's own row index, which counts skipped
                        // and dropped rows as well.
                        buchung.SortNumber = "Saldovortrag " + index;
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // An unparsable Wj_Beginn throws here, after the balance entry and its
                        // dictionary total have already been stored.
                        buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;

                        // The month is stored without a leading zero, and the year as its full
                        // number.
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // A numeric old number loses its leading zeros; a non-numeric one is
                        // kept as it is.
                        buchung.AltKonto = long.TryParse(saldo.AltKonto, out long altKontoNummer) ? altKontoNummer.ToString() : saldo.AltKonto;
                        // KONTO is the converted customer number after the dot trimming.
                        buchung.KONTO = saldo.KONTO;

                        // As for general-ledger accounts, a credit opening balance gives a
                        // negative BETRAG.
                        buchung.BETRAG = saldo.EbSaldo;

                        if (buchung.BETRAG == 0.0)
                        {
                            continue;
                        }

                        // BetragSaldovortrag carries the same signed value as BETRAG.
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BELEGDATUM = faktoren.Wj_Beginn;
                        // For example, the third row of the customer file gives BELEGNR
                        // "Saldovortrag 3", the same text that a third general-ledger row
                        // produces.
                        buchung.BELEGNR = "Saldovortrag " + index;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        // The booking key and text are the same constants as for general-ledger
                        // postings.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BUCHUNGSTEXT = "Saldovortrag";

                        // "D" separates these customer postings from the "S" postings held in the
                        // same list.
                        buchung.TypKonto = "D";

                        // Whether customer postings come before or after the general-ledger ones
                        // in ListeBuchung depends only on which method is called first.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // Stopping here leaves ListeSaldenDebitoren unsorted.
                    if (saldo.ErrorResult(ex, index).ToString() == "OK")
                    { continue; }
                    else { return; }
                }

            }

            // This line is reached only when the loop ends without ErrorResult stopping the
            // import.
            data.Clear();

            // This is a numeric sort and requires every KONTO to parse as Int64.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
