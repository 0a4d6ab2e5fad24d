/*
 * Turns text lines of a ledger-account balance list into balance records and optional
 * opening-balance bookings on the shared import object. The method first parses every line into a
 * SapSusa row, then groups the rows by account number. Each line is read as tab-separated, retried
 * without quote handling if that throws, and re-read with semicolons if it gives one field. For
 * each listed company code it builds one Saldo per account from the matching rows: opening
 * balance, per-period debit and credit movements, year totals and closing balance. Records with a
 * nonzero opening or closing balance go to ListeSaldenSachkonten, and that list is finally sorted
 * by numeric KONTO.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.VisualBasic.FileIO;
using System.Linq;

using System.Globalization;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {
        /// <summary>
        /// Reads listeOriginalSaldenlisteSachkonten once, then walks the grouped rows again for
        /// each entry of listeOriginalBuchungskreise, so an account present in two company codes
        /// yields one record per code. Results are only appended to thirdPartyProvidersImport and
        /// nothing is returned. faktoren supplies the new client number, fiscal-year dates, offset
        /// accounts and switches; kontenrahmen_Alt performs the skip checks and the account
        /// conversion.
        /// </summary>
        private void SaldenSachkonten(List<string> listeOriginalSaldenlisteSachkonten, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            // Amounts are parsed with en-US rules, so "." is the decimal separator and "," a
            // thousands separator: "1,234.50" reads as 1234.5 whatever the machine culture.
            CultureInfo Format = CultureInfo.CreateSpecificCulture("en-US");

            // Holds only rows that passed the numeric and fiscal-year filter below; it is the sole
            // input to the grouping step.
            List<SapSusa> List_Sapsusa = new List<SapSusa>();

            for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count; i++)
            {
                sr = null;
                string[] Data;

                try
                {
                    sr = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

                    // ReadFields reads just the first record of the string, so each list entry is
                    // treated as one line. With quote handling on, a malformed quoted field
                    // throws, which sends the line to the catch block.
                    using (TextFieldParser tfp = new TextFieldParser(sr)
                    {
                        Delimiters = new string[] { "\t" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true,
                    })
                    {
                        Data = tfp.ReadFields();
                    }

                    sr.Dispose();
                    sr = null;

                    // An empty entry gives no fields and is skipped; the catch branch does the
                    // same.
                    if (Data == null)
                        continue;

                    for (int k = 0; k < Data.Length; k++)
                    {
                        // Any quote characters the parser leaves inside a field are stripped, so
                        // the numeric conversions below see bare digits.
                        Data[k] = Data[k]?.Replace("\"", "");
                    }
                }
                catch (Exception)
                {
                    // Second attempt for lines whose quoting made the first parse throw: quotes
                    // are read as ordinary characters and stripped afterwards. An exception thrown
                    // here is not caught and leaves the method.
                    sr = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    using (TextFieldParser tfp = new TextFieldParser(sr)
                    {
                        Delimiters = new string[] { "\t" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false,
                    })
                    {
                        Data = tfp.ReadFields();
                    }

                    sr.Dispose();
                    sr = null;

                    if (Data == null)
                        continue;

                    for (int k = 0; k < Data.Length; k++)
                    {
                        Data[k] = Data[k]?.Replace("\"", "");
                    }
                }

                // A single field means the line held no tab, so the tab result is discarded and
                // the line is parsed again with ";" as separator.
                if (Data.Length == 1)
                {
                    Data = null;

                    sr = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    using (TextFieldParser tfp = new TextFieldParser(sr)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true,
                    })
                    {
                        Data = tfp.ReadFields();
                    }

                    sr.Dispose();
                    sr = null;
                }

                SapSusa ss = new SapSusa();

                // Only lines whose first field is numeric and whose third field, the fiscal year,
                // is at least 2000 are taken. This filters out header rows. Lines whose third
                // field is missing or not numeric are skipped as well.
                if (Int64.TryParse(Data[0], out _) && Data.Length > 2 && Int64.TryParse(Data[2], out long wjWert) && wjWert >= 2000)
                {
                    // Columns are mapped by position: 0 Mandant, 1 Buchungskreis, 2 Wj, 3 Periode,
                    // 4 Konto, 5 Vorzeichen kept as text, 6 opening balance, 7 period balance, 8
                    // Waehrung. Convert throws FormatException on a non-numeric value in columns
                    // 1, 3 or 4.
                    ss.Mandant = Convert.ToInt64(Data[0]);
                    ss.Buchungskreis = Convert.ToInt32(Data[1]);
                    ss.Wj = Convert.ToInt64(Data[2]);
                    ss.Periode = Convert.ToInt32(Data[3]);
                    ss.Konto = Convert.ToInt64(Data[4]);
                    ss.Vorzeichen = Data[5];

                    string Zeichen_Soll_Haben = "";

                    // A minus sign anywhere in the text marks a credit (H) amount; all minus signs
                    // are removed before parsing and the value is negated afterwards. Example:
                    // "1,500.00-" gives 1500 and then -1500, while "250.00" stays 250.
                    if (Data[6].Contains(@"-"))
                        Zeichen_Soll_Haben = @"H";
                    else
                        Zeichen_Soll_Haben = @"S";

                    ss.EbSaldo = Convert.ToDouble((Data[6]).Replace(@"-", @""), Format);

                    if (Zeichen_Soll_Haben == @"H")
                        ss.EbSaldo = ss.EbSaldo * -1;

                    Zeichen_Soll_Haben = "";

                    if (Data[7].Contains(@"-"))
                        Zeichen_Soll_Haben = @"H";
                    else
                        Zeichen_Soll_Haben = @"S";

                    // Same sign rule for the period balance in column 7, so credit values are
                    // stored as negatives.
                    ss.Saldoperiode = Convert.ToDouble((Data[7]).Replace(@"-", @""), Format);

                    if (Zeichen_Soll_Haben == @"H")
                        ss.Saldoperiode = ss.Saldoperiode * -1;

                    ss.Waehrung = Data[8];
                    List_Sapsusa.Add(ss);
                }
            }


            // Deferred LINQ query: it is evaluated anew each time the foreach below enumerates it,
            // once per company code. Groups are keyed by the parsed long account number, so lines
            // with "0042" and "42" fall into one group.
            var ListeGruppiert = from position in List_Sapsusa
                                 group position by position.Konto into Group
                                 select Group;


            for (int i = 0; i < listeOriginalBuchungskreise.Count; i++)
            {
                // Only the text up to the first space is used, e.g. an entry "1000 ABC" gives
                // "1000"; it must be numeric, or Convert.ToInt32 below throws FormatException.
                string Original_BuchungsKreis = listeOriginalBuchungskreise[i].Split(' ').ElementAt(0);

                #region Pro Konto
                // Each account group gets a fresh Saldo and Buchung, so no amounts carry over
                // between accounts or between company codes.
                foreach (var Group in ListeGruppiert)
                {
                    Saldo thirdParty_Saldo = new Saldo();

                    Buchung TP_Buchung = new Buchung();

                    Unterkonto thirdparty_Unterkonto = new Unterkonto();

                    // These fields are set before any row is checked, so they are present even on
                    // records that are later dropped.
                    thirdParty_Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    thirdParty_Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    thirdParty_Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // Copies the group's rows into a list so they can be indexed by j.
                    List<SapSusa> SalenSach = new List<SapSusa>();

                    foreach (SapSusa sachkonten in Group)
                    {
                        SalenSach.Add(sachkonten);
                    }
                    // Rows of other company codes are ignored; if no row of the group matches,
                    // this loop assigns neither BuKr nor any amount.
                    for (int j = 0; j < SalenSach.Count; j++)
                    {
                        // BuKr is only taken from rows of the current company code.
                        #region pro BuKr selektieren
                        if (SalenSach[j].Buchungskreis == Convert.ToInt32(Original_BuchungsKreis))
                        {
                            thirdParty_Saldo.BuKr = SalenSach[j].Buchungskreis;
                            // Konto is already a long, so AltKonto is its plain decimal string
                            // without leading zeros.
                            thirdParty_Saldo.AltKonto = Convert.ToInt64(SalenSach[j].Konto).ToString();

                            #region SkipKonten List
                            if (faktoren.SkipKonten_SusaSachkonten)
                            {
                                // Parsing and reprinting a numeric AltKonto normalises its text,
                                // e.g. "0042" becomes "42"; the skip check then receives the Int64
                                // form of the number.
                                if (Double.TryParse(thirdParty_Saldo.AltKonto, out double altKontoWert))
                                    thirdParty_Saldo.AltKonto = altKontoWert.ToString();

                                bool chk_konto = false;

                                if (Double.TryParse(thirdParty_Saldo.AltKonto, out _))
                                    chk_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(thirdParty_Saldo.AltKonto).ToString());
                                else
                                    chk_konto = kontenrahmen_Alt.SkipKonto_Check(thirdParty_Saldo.AltKonto);

                                // continue skips only this row, after BuKr and AltKonto are
                                // already set; since no amounts are added, an account whose rows
                                // are all skipped keeps zero opening and closing balance and is
                                // not output.
                                if (chk_konto)
                                    continue;
                            }
                            #endregion

                            #region Kostenrechnungskreis anwenden
                            // The old account is converted into the new numbering, with
                            // faktoren.KrWechselAktiv passed through as given.
                            thirdParty_Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(thirdParty_Saldo.AltKonto, faktoren.KrWechselAktiv);
                            #endregion

                            // Only the part before the first dot is kept, e.g. "4400.1" becomes
                            // "4400", because KONTO is converted with Convert.ToInt64 next, which
                            // would throw on the dot.
                            string[] Zaheln = thirdParty_Saldo.KONTO.Split('.');
                            if (Zaheln.Length > 1)
                                thirdParty_Saldo.KONTO = Zaheln[0];

                            #region Neuen Kontonummernjenerator anwenden
                            // KONTO must be a whole number here or Convert.ToInt64 throws; the
                            // call receives both the new numeric account and the old account text.
                            thirdParty_Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(thirdParty_Saldo.KONTO), thirdParty_Saldo.AltKonto, faktoren);
                            #endregion

                            // Every row carries the account's opening balance, so it is taken
                            // from any row while EbSaldo is still zero, also for an account
                            // without a period 1 row; the period 1 row sets it again.
                            if (thirdParty_Saldo.EbSaldo == 0) thirdParty_Saldo.EbSaldo = SalenSach[j].EbSaldo;
                            if (SalenSach[j].Periode == 1)
                            {
                                thirdParty_Saldo.EbSaldo = SalenSach[j].EbSaldo;
                                // The period 1 movement is the period balance minus the opening
                                // balance, rounded to cents; a negative result is booked as
                                // credit, a positive one as debit. Example: EbSaldo 100 and
                                // Saldoperiode 250 give Soll01 += 150; Saldoperiode 40 gives -60
                                // and Haben01 += 60.
                                double Saldo_konv = Math.Round( SalenSach[j].Saldoperiode - thirdParty_Saldo.EbSaldo , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben01 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll01 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 2)
                            {
                                // Periods 2 to 15 repeat the period 1 rule but subtract the row's
                                // own EbSaldo rather than the record's, each writing its own
                                // Soll/Haben pair. += adds up several rows of the same period; a
                                // period outside 1 to 15 adds nothing.
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher, 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben02 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll02 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 3)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben03 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll03 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 4)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher, 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben04 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll04 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 5)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben05 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll05 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 6)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben06 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll06 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 7)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben07 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll07 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 8)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben08 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll08 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 9)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben09 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll09 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 10)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben10 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll10 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 11)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv =Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben11 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll11 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 12)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben12 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll12 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 13)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben13 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll13 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 14)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben14 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll14 += Saldo_konv;
                            }
                            else if (SalenSach[j].Periode == 15)
                            {
                                double Summe_bisher = SalenSach[j].EbSaldo;
                                double Saldo_konv = Math.Round(SalenSach[j].Saldoperiode - Summe_bisher , 2);

                                if (Saldo_konv < 0)
                                    thirdParty_Saldo.Haben15 += Saldo_konv * -1;
                                else
                                    thirdParty_Saldo.Soll15 += Saldo_konv;
                            }

                        }
                        #endregion
                    }
                    // Periods 13 to 15 are folded into period 12 and then cleared, so the output
                    // carries twelve periods. Example: Soll12 10, Soll13 5 and Soll15 2.5 give
                    // Soll12 17.5.
                    thirdParty_Saldo.Soll12 = Math.Round(thirdParty_Saldo.Soll12 + thirdParty_Saldo.Soll13 + thirdParty_Saldo.Soll14 + thirdParty_Saldo.Soll15, 2);
                    thirdParty_Saldo.Soll13 = 0;
                    thirdParty_Saldo.Soll14 = 0;
                    thirdParty_Saldo.Soll15 = 0;
                    thirdParty_Saldo.Haben12 = Math.Round(thirdParty_Saldo.Haben12 + thirdParty_Saldo.Haben13 + thirdParty_Saldo.Haben14 + thirdParty_Saldo.Haben15, 2);
                    thirdParty_Saldo.Haben13 = 0;
                    thirdParty_Saldo.Haben14 = 0;
                    thirdParty_Saldo.Haben15 = 0;

                    // Yearly debit and credit totals over periods 1 to 12, which after the fold
                    // already include 13 to 15.
                    thirdParty_Saldo.JvkzSoll = Math.Round(thirdParty_Saldo.Soll01 + thirdParty_Saldo.Soll02 + thirdParty_Saldo.Soll03 + thirdParty_Saldo.Soll04 + thirdParty_Saldo.Soll05 + thirdParty_Saldo.Soll06 + thirdParty_Saldo.Soll07 + thirdParty_Saldo.Soll08 + thirdParty_Saldo.Soll09 + thirdParty_Saldo.Soll10 + thirdParty_Saldo.Soll11 + thirdParty_Saldo.Soll12, 2);
                    thirdParty_Saldo.JvkZHaben = Math.Round(thirdParty_Saldo.Haben01 + thirdParty_Saldo.Haben02 + thirdParty_Saldo.Haben03 + thirdParty_Saldo.Haben04 + thirdParty_Saldo.Haben05 + thirdParty_Saldo.Haben06 + thirdParty_Saldo.Haben07 + thirdParty_Saldo.Haben08 + thirdParty_Saldo.Haben09 + thirdParty_Saldo.Haben10 + thirdParty_Saldo.Haben11 + thirdParty_Saldo.Haben12, 2);
                    // JahrBewegung is the net movement and EndSaldo adds it to the opening
                    // balance: EbSaldo 100, JvkzSoll 150 and JvkZHaben 60 give JahrBewegung 90 and
                    // EndSaldo 190.
                    thirdParty_Saldo.JahrBewegung = Math.Round(thirdParty_Saldo.JvkzSoll - thirdParty_Saldo.JvkZHaben, 2);
                    thirdParty_Saldo.EndSaldo = Math.Round(thirdParty_Saldo.EbSaldo + thirdParty_Saldo.JvkzSoll - thirdParty_Saldo.JvkZHaben, 2);
                    string BeschriftungSachkonto = string.Empty;

                    if (!string.IsNullOrEmpty(thirdParty_Saldo.KONTO))
                    {
                        // The label is looked up by the converted account number; an account
                        // without an entry gets an empty BEZEICHNUNG, and a record with empty
                        // KONTO keeps whatever BEZEICHNUNG it already had.
                        if (Dict_Beschriftungen.ContainsKey(thirdParty_Saldo.KONTO))
                            BeschriftungSachkonto = Dict_Beschriftungen[thirdParty_Saldo.KONTO];

                        thirdParty_Saldo.BEZEICHNUNG = BeschriftungSachkonto;
                    }

                    // The signed opening balance is split into a positive debit or credit amount:
                    // -300 gives EbHaben 300, 300 gives EbSoll 300, and zero sets EbSoll to 0.
                    if (thirdParty_Saldo.EbSaldo < 0)
                        thirdParty_Saldo.EbHaben = thirdParty_Saldo.EbSaldo * -1;
                    else
                        thirdParty_Saldo.EbSoll = thirdParty_Saldo.EbSaldo;

                    #region Ausgabe_Dictionary
                    // Only records whose BuKr equals the current company code pass. An account
                    // with zero opening and zero closing balance is left out even if it moved
                    // during the year, e.g. +50 in one period and -50 in another.
                    if (thirdParty_Saldo.BuKr == Convert.ToInt32(Original_BuchungsKreis))
                    {
                        if (thirdParty_Saldo.EbSaldo != 0 || thirdParty_Saldo.EndSaldo != 0)
                        {
                            thirdParty_Saldo.TypKonto = "S";
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(thirdParty_Saldo);

                            #region Buchungssatz
                            // A carry-forward booking is created only for a nonzero opening
                            // balance, when faktoren.Chk_Buchungen is on and
                            // Aufbereitung_Buchungssatz is 0.
                            if (thirdParty_Saldo.EbSaldo != 0 && faktoren.Chk_Buchungen && faktoren.Aufbereitung_Buchungssatz == 0)
                            {

                                TP_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                TP_Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                // Wj_Beginn is parsed with the current culture's date rules; month
                                // and year are stored as unpadded strings, e.g. "1" for January.
                                TP_Buchung.KaldenderJahrMonat = DateTime.Parse(TP_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                TP_Buchung.KaldenderJahrJahr = DateTime.Parse(TP_Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                TP_Buchung.AltKonto = thirdParty_Saldo.AltKonto;

                                // Same normalisation and skip check as for the balance record, but
                                // run whatever the skip-list switch says, so an account can lose
                                // its booking here although its Saldo was already added.
                                if (Double.TryParse(TP_Buchung.AltKonto, out double buchungAltKontoWert))
                                    TP_Buchung.AltKonto = buchungAltKontoWert.ToString();

                                TP_Buchung.KONTO = thirdParty_Saldo.KONTO;

                                bool chk_konto = false;

                                if (Double.TryParse(TP_Buchung.AltKonto, out _))
                                    chk_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(TP_Buchung.AltKonto).ToString());
                                else
                                    chk_konto = kontenrahmen_Alt.SkipKonto_Check(TP_Buchung.AltKonto);

                                if (!chk_konto)
                                {
                                    TP_Buchung.BELEGDATUM = faktoren.Wj_Beginn;
                                    // The document number and sort key are built from the new
                                    // account, and the sort key also carries the company code
                                    // index i: i 0 and KONTO 4400 give "0_4400_SV". BETRAG keeps
                                    // the sign of EbSaldo.
                                    TP_Buchung.BELEGNR = "SV_" + TP_Buchung.KONTO;
                                    TP_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                    TP_Buchung.BUCHUNGSTEXT = "Saldovortrag";
                                    TP_Buchung.BETRAG = thirdParty_Saldo.EbSaldo;
                                    TP_Buchung.BetragSaldovortrag = TP_Buchung.BETRAG;
                                    TP_Buchung.BUCHUNGSSL = "7";
                                    TP_Buchung.TypKonto = "S";
                                    TP_Buchung.SortNumber = i + @"_" + TP_Buchung.KONTO + @"_SV";
                                    TP_Buchung.BUCHUNGSKREIS = Convert.ToInt32(thirdParty_Saldo.BuKr);
                                    thirdPartyProvidersImport.ListeBuchung.Add(TP_Buchung);
                                }

                            }
                            #endregion
                        }
                    }
                    #endregion
                }
                #endregion
            }

            // Replaces the list with a copy sorted by numeric KONTO, covering every record in it
            // and not only those added here; any KONTO that is not an integer makes
            // Convert.ToInt64 throw.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

    }
}
