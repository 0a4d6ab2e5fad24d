/*
 * Converts exported balance and asset lines into the import lists held by
 * ThirdPartyProvidersImport. SaldenlisteKreditoren reads a semicolon-separated creditor balance
 * file and finds its columns by name through Dict_Saldenliste_Kreditoren. It totals the twelve
 * monthly debit and credit amounts, merges rows that map to the same converted account, and can
 * add an opening-balance booking for each row. The two asset methods take the same raw line
 * layout, split each line with TextFieldParser and read fixed column positions.
 * AnlagenbuchhaltungStamm builds the asset master, the asset development and a carry-forward
 * movement, while AnlagenbuchhaltungBewegungAfa builds only a year-end depreciation movement. All
 * three methods only append to the caller's shared lists, so whatever a run added before it was
 * cancelled stays in place.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;




namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {
        /// <summary>
        /// Column positions come from Dict_Saldenliste_Kreditoren by key. If that dictionary has no
        /// "Kreditorennummer" entry, every row hits the continue below and nothing is added. Every
        /// other key is optional: a missing key leaves the matching Saldo field at whatever the new
        /// object holds.
        /// </summary>
        private void SaldenlisteKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each list entry is one row already split on ";". The reader uses the class's
            // encoding field, so umlauts in the file depend on that setting.
            List<String[]> listeOriginal = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // Counts rows from 1. The count is shown by ErrorResult and is also written into
            // SortNumber and BELEGNR of the opening-balance booking, so each booking can be traced
            // back to its source row.
            int lineNumberException = 0;
            foreach (string[] zeile in listeOriginal)
            {
                // Both objects are created fresh for each row and before the try, so the catch can
                // still call ErrorResult on this row's Saldo.
                Saldo saldenliste = new Saldo();
                Buchung buchungVortrag = new Buchung();
                lineNumberException += 1;
                try
                {
                    saldenliste.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldenliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Kreditorennummer", out int intValue))
                    {
                        // AltKonto keeps the unconverted number with its quotes removed. It is
                        // used again for the booking's AltKonto further down.
                        saldenliste.AltKonto = zeile[intValue].Replace("\"", "");
                        saldenliste.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldenliste.AltKonto, faktoren.KrWechselAktiv);
                        // Only the part before the first dot of the converted account is kept. For
                        // example, "70001.2" becomes "70001".
                        var arrDebitor = saldenliste.KONTO.Split('.');
                        if (arrDebitor.Length > 1)
                        {
                            saldenliste.KONTO = arrDebitor[0];
                        }
                        // Convert.ToInt64 throws on a non-numeric KONTO. The catch below then
                        // hands the row to ErrorResult, so only numeric accounts reach the lists.
                        saldenliste.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldenliste.KONTO), saldenliste.AltKonto, faktoren);
                    }
                    else
                    { continue; }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("EB", out intValue))
                    {
                        saldenliste.EbSaldo = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                        // A zero or positive opening balance goes to EbSoll and a negative one
                        // goes to EbHaben as a positive amount. For example, -250.50 gives EbHaben
                        // 250.50, and EbSoll is not assigned.
                        if (saldenliste.EbSaldo >= 0)
                        {
                            saldenliste.EbSoll = saldenliste.EbSaldo;
                        }
                        else
                        {
                            saldenliste.EbHaben = saldenliste.EbSaldo * (-1);
                        }
                    }
                    // The monthly debit amounts MVZS01 to MVZS12 are stored unchanged in Soll01 to
                    // Soll12.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS01", out intValue))
                    {
                        saldenliste.Soll01 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS02", out intValue))
                    {
                        saldenliste.Soll02 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS03", out intValue))
                    {
                        saldenliste.Soll03 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS04", out intValue))
                    {
                        saldenliste.Soll04 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS05", out intValue))
                    {
                        saldenliste.Soll05 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS06", out intValue))
                    {
                        saldenliste.Soll06 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS07", out intValue))
                    {
                        saldenliste.Soll07 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS08", out intValue))
                    {
                        saldenliste.Soll08 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS09", out intValue))
                    {
                        saldenliste.Soll09 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS10", out intValue))
                    {
                        saldenliste.Soll10 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS11", out intValue))
                    {
                        saldenliste.Soll11 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZS12", out intValue))
                    {
                        saldenliste.Soll12 = Convert.ToDouble(zeile[intValue].Replace("\"", ""));
                    }
                    // Credit amounts are sign-flipped when stored. A file value of -300 becomes
                    // Haben01 = 300, so JvkZHaben below adds up positive credit totals.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH01", out intValue))
                    {
                        saldenliste.Haben01 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH02", out intValue))
                    {
                        saldenliste.Haben02 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH03", out intValue))
                    {
                        saldenliste.Haben03 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH04", out intValue))
                    {
                        saldenliste.Haben04 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH05", out intValue))
                    {
                        saldenliste.Haben05 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH06", out intValue))
                    {
                        saldenliste.Haben06 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH07", out intValue))
                    {
                        saldenliste.Haben07 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH08", out intValue))
                    {
                        saldenliste.Haben08 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH09", out intValue))
                    {
                        saldenliste.Haben09 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH10", out intValue))
                    {
                        saldenliste.Haben10 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH11", out intValue))
                    {
                        saldenliste.Haben11 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("MVZH12", out intValue))
                    {
                        saldenliste.Haben12 = Convert.ToDouble(zeile[intValue].Replace("\"", "")) * -1;
                    }


                    // Only months 01 to 12 are summed, rounded to two decimals. Soll13 and Soll14
                    // are not part of this total.
                    saldenliste.JvkzSoll = Math.Round(saldenliste.Soll01
                                                        + saldenliste.Soll02
                                                        + saldenliste.Soll03
                                                        + saldenliste.Soll04
                                                        + saldenliste.Soll05
                                                        + saldenliste.Soll06
                                                        + saldenliste.Soll07
                                                        + saldenliste.Soll08
                                                        + saldenliste.Soll09
                                                        + saldenliste.Soll10
                                                        + saldenliste.Soll11
                                                        + saldenliste.Soll12, digits: 2);

                    saldenliste.JvkZHaben = Math.Round(saldenliste.Haben01
                                                         + saldenliste.Haben02
                                                         + saldenliste.Haben03
                                                         + saldenliste.Haben04
                                                         + saldenliste.Haben05
                                                         + saldenliste.Haben06
                                                         + saldenliste.Haben07
                                                         + saldenliste.Haben08
                                                         + saldenliste.Haben09
                                                         + saldenliste.Haben10
                                                         + saldenliste.Haben11
                                                         + saldenliste.Haben12, digits: 2);


                    // A row with no yearly movement and no opening balance is skipped entirely. It
                    // is not added or merged, and no booking is created for it.
                    if (saldenliste.JvkzSoll == 0 && saldenliste.JvkZHaben == 0 && saldenliste.EbSaldo == 0)
                    {
                        continue;
                    }

                    // Movement is debit minus credit, and the end balance is the opening balance
                    // plus that movement. Example: EB -1000, Soll 400, Haben 600 gives
                    // JahrBewegung -200 and EndSaldo -1200.
                    saldenliste.JahrBewegung = Math.Round(saldenliste.JvkzSoll - saldenliste.JvkZHaben, digits: 2);
                    saldenliste.EndSaldo = Math.Round(saldenliste.EbSaldo + saldenliste.JahrBewegung, digits: 2);


                    // The label is looked up by the converted account. If Dict_Beschriftungen has
                    // no entry for it, the label is empty.
                    string bezeichnung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(saldenliste.KONTO))
                    {
                        bezeichnung = Dict_Beschriftungen[saldenliste.KONTO];
                    }
                    saldenliste.BEZEICHNUNG = bezeichnung;

                    // The first row for an account is added to both the list and the dictionary.
                    // Later rows with the same converted account are folded into that entry.
                    // Example: two rows with EndSaldo -100 and -50 leave one list entry and a
                    // dictionary value of -150.
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldenliste.KONTO))
                    {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldenliste);
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldenliste.KONTO, saldenliste.EndSaldo);
                    }
                    else
                    {
                        // The dictionary total grows even when the list has no matching entry.
                        // That happens if the account was already in Dict_Abgleich_Saldenliste
                        // from another source, and then only the dictionary changes.
                        var tmpValue = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldenliste.KONTO];
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldenliste.KONTO] = tmpValue + saldenliste.EndSaldo;
                        Saldo updatesal = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldenliste.KONTO);


                        if (updatesal != null)
                        {
                            // The merge adds the opening, yearly and monthly amounts field by
                            // field. JahrBewegung and BEZEICHNUNG of the first entry are left as
                            // they are.
                            updatesal.EbSoll += saldenliste.EbSoll;
                            updatesal.EbHaben += saldenliste.EbHaben;
                            updatesal.EbSaldo += saldenliste.EbSaldo;
                            updatesal.JvkzSoll += saldenliste.JvkzSoll;
                            updatesal.JvkZHaben += saldenliste.JvkZHaben;
                            updatesal.EndSaldo += saldenliste.EndSaldo;
                            updatesal.Soll01 += saldenliste.Soll01;
                            updatesal.Soll02 += saldenliste.Soll02;
                            updatesal.Soll03 += saldenliste.Soll03;
                            updatesal.Soll04 += saldenliste.Soll04;
                            updatesal.Soll05 += saldenliste.Soll05;
                            updatesal.Soll06 += saldenliste.Soll06;
                            updatesal.Soll07 += saldenliste.Soll07;
                            updatesal.Soll08 += saldenliste.Soll08;
                            updatesal.Soll09 += saldenliste.Soll09;
                            updatesal.Soll10 += saldenliste.Soll10;
                            updatesal.Soll11 += saldenliste.Soll11;
                            updatesal.Soll12 += saldenliste.Soll12;
                            updatesal.Soll13 += saldenliste.Soll13;
                            updatesal.Soll14 += saldenliste.Soll14;
                            updatesal.Haben01 += saldenliste.Haben01;
                            updatesal.Haben02 += saldenliste.Haben02;
                            updatesal.Haben03 += saldenliste.Haben03;
                            updatesal.Haben04 += saldenliste.Haben04;
                            updatesal.Haben05 += saldenliste.Haben05;
                            updatesal.Haben06 += saldenliste.Haben06;
                            updatesal.Haben07 += saldenliste.Haben07;
                            updatesal.Haben08 += saldenliste.Haben08;
                            updatesal.Haben09 += saldenliste.Haben09;
                            updatesal.Haben10 += saldenliste.Haben10;
                            updatesal.Haben11 += saldenliste.Haben11;
                            updatesal.Haben12 += saldenliste.Haben12;
                            updatesal.Haben13 += saldenliste.Haben13;
                            updatesal.Haben14 += saldenliste.Haben14;

                        }
                    }


                    // A booking is only created when the row has an opening balance and
                    // Aufbereitung_Buchungssatz is 0. Because the Saldo was already added or
                    // merged above, a failure in this block leaves the balance recorded without
                    // its booking.
                    if (saldenliste.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        buchungVortrag.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungVortrag.BUCHUNGSKREIS = 0;
                        buchungVortrag.SortNumber = $"Saldovortrag {lineNumberException}";
                        buchungVortrag.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // DateTime.Parse uses the current culture. If Wj_Beginn does not parse,
                        // the exception goes to the catch and the row's booking is lost.
                        buchungVortrag.WjMonat = DateTime.Parse(buchungVortrag.BUCHUNGSDATUMTAG).Month;
                        buchungVortrag.KaldenderJahrMonat = DateTime.Parse(buchungVortrag.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungVortrag.KaldenderJahrJahr = DateTime.Parse(buchungVortrag.BUCHUNGSDATUMTAG).Year.ToString();
                        // The round trip through Int64 removes leading zeros, for example
                        // "0070001" becomes "70001". It also throws if the old account number is
                        // not numeric.
                        buchungVortrag.AltKonto = Convert.ToInt64(saldenliste.AltKonto).ToString();
                        buchungVortrag.KONTO = saldenliste.KONTO;
                        buchungVortrag.BETRAG = saldenliste.EbSaldo;
                        if (buchungVortrag.BETRAG == 0)
                        {
                            continue;
                        }
                        else
                        {
                            // The booking keeps the signed opening balance. Its contra account
                            // comes from Neu_Skr_Sv_Kred, and TypKonto "K" marks it as a creditor
                            // posting.
                            buchungVortrag.BetragSaldovortrag = buchungVortrag.BETRAG;
                            buchungVortrag.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungVortrag.BELEGNR = $"Saldovortrag {lineNumberException}";
                            buchungVortrag.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchungVortrag.BUCHUNGSSL = "7";
                            buchungVortrag.BUCHUNGSTEXT = "Saldovortrag";
                            buchungVortrag.TypKonto = "K";


                            thirdPartyProvidersImport.ListeBuchung.Add(buchungVortrag);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides how to go on. Its result "OK" moves to the next row. Any
                    // other result leaves the method at once, which skips the Clear and the sort
                    // below.
                    string Result = saldenliste.ErrorResult(ex, lineNumberException).ToString();

                    if (Result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // The parsed rows are no longer needed once every row has been processed.
            listeOriginal.Clear();
            // The list is replaced by a new one sorted by numeric account. Every KONTO added here
            // has already passed Convert.ToInt64 above.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }


        /// <summary>
        /// Each string is one raw asset line, and columns are read by fixed index: 0 id, 2 name, 10
        /// acquisition date, 14 account, 19 depreciation type, 21/25 cost at year start/end, among
        /// others. A line is skipped without a message when it has no acquisition date or has zero
        /// cost at both year start and year end.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader zeileninfo;
            int lineNumberException = 0;
            foreach (var zeileStamm in listeOriginalAnlagenInventarStamm)
            {
                lineNumberException += 1;

                string[] fields;
                Wirtschaftsgut wg = new Wirtschaftsgut();
                Inventarentwicklung iebewegung = new Inventarentwicklung();
                InventarBewegung inv_bewegungAfa = new InventarBewegung();


                // The line is parsed with quote handling first. If that throws, for example
                // because quotes are unbalanced, it is parsed again with quotes taken as plain
                // text. That is why each field below still strips '"'. If the second attempt also
                // throws, the exception leaves the method, because this catch is not inside
                // another try.
                try
                {
                    zeileninfo = new StringReader(zeileStamm);
                    var parser = new TextFieldParser(zeileninfo);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    zeileninfo.Dispose();
                    zeileninfo = null;
                }
                catch (Exception)
                {
                    zeileninfo = new StringReader(zeileStamm);
                    var parser = new TextFieldParser(zeileninfo);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    zeileninfo.Dispose();
                    zeileninfo = null;
                }

                try

                {
                    wg.Buchungskreis = 0;
                    // The account is converted to a number both before and after the
                    // chart-of-accounts conversion; a sub-account after a dot in the converted
                    // result is dropped. Both numbers must therefore be numeric.
                    wg.FibuKonto = Convert.ToInt64(fields[14].Replace("\"", string.Empty));
                    var arrSachkonto = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Convert.ToString(wg.FibuKonto), faktoren.KrWechselAktiv).Split('.');
                    wg.FibuKonto = Convert.ToInt64(arrSachkonto[0]);
                    wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);
                    // Slashes are removed from the id, so "A/12" becomes "A12". The same value is
                    // the inventory number and the WgId that links the movement record to this
                    // asset.
                    wg.WgId = fields[0].Replace("\"", "").Replace("/", string.Empty);
                    wg.Inventarnummer = wg.WgId;
                    // Semicolons are removed from the name, so the name itself contains no field
                    // separators.
                    wg.InventarBezeichnung = fields[2].Replace("\"", "").Replace(";", string.Empty);


                    // The depreciation text is matched case-insensitively against three known
                    // texts. Empty or "0" becomes "80". Any other text is kept as it is, and
                    // Afa_ArtText is then not assigned.
                    wg.Afa_Art = fields[19].Replace("\"", "");
                    if (string.IsNullOrEmpty(wg.Afa_Art))
                    {
                        wg.Afa_Art = "80"; wg.Afa_ArtText = "keine Afa";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("0"))
                    {
                        wg.Afa_Art = "80"; wg.Afa_ArtText = "keine Afa";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("gebäude afa"))
                    {
                        wg.Afa_Art = "12"; wg.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("lineare afa"))
                    {
                        wg.Afa_Art = "1"; wg.Afa_ArtText = "Linear";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("gwg afa"))
                    {
                        wg.Afa_Art = "8"; wg.Afa_ArtText = "GWG";
                    }

                    // The "00.00.0000" placeholder counts as no date. Such a line is skipped
                    // without a message, and nothing of it is added to any list.
                    wg.AKHKDatum = fields[10].Replace("\"", "").Replace("00.00.0000", string.Empty);
                    if (string.IsNullOrEmpty(wg.AKHKDatum))
                    {
                        continue;
                    }
                    wg.AKHKBeginnWj = Convert.ToDouble(fields[21].Replace("\"", ""));
                    wg.AKHKEndeWj = Convert.ToDouble(fields[25].Replace("\"", ""));

                    wg.Afa_BeginnDatum = fields[11].Replace("\"", "").Replace("00.00.0000", string.Empty);
                    // Useful life in months is the years in field 16 times 12, plus the months in
                    // field 17. For example, 5 and 6 give 66.
                    wg.NutzungsdauerMonate = Convert.ToInt32(fields[16].Replace("\"", "")) * 12 + Convert.ToInt32(fields[17].Replace("\"", ""));
                    wg.NAfaVj = Convert.ToDouble(fields[26].Replace("\"", ""));
                    var Afa_Zugang = Convert.ToDouble(fields[27].Replace("\"", ""));


                    iebewegung.Akhk_Zugang = Convert.ToDouble(fields[22].Replace("\"", ""));
                    iebewegung.Akhk_Abgang = Convert.ToDouble(fields[23].Replace("\"", ""));
                    iebewegung.Akhk_UmbuchungPlus = Convert.ToDouble(fields[24].Replace("\"", ""));
                    // A negative cost transfer is turned into a positive UmbuchungMinus, and
                    // UmbuchungPlus is set to 0. For example, -500 gives Minus 500 and Plus 0.
                    if (iebewegung.Akhk_UmbuchungPlus < 0)
                    {
                        iebewegung.Akhk_UmbuchungMinus = iebewegung.Akhk_UmbuchungPlus * -1;
                        iebewegung.Akhk_UmbuchungPlus = 0;
                    }

                    // The same for the book-value transfer in field 37: a negative value moves
                    // to Buchwert_UmbuchungMinus as a positive amount.
                    iebewegung.Buchwert_UmbuchungPlus = Convert.ToDouble(fields[37].Replace("\"", ""));
                    if (iebewegung.Buchwert_UmbuchungPlus < 0)
                    {
                        iebewegung.Buchwert_UmbuchungMinus = iebewegung.Buchwert_UmbuchungPlus * -1;
                        iebewegung.Buchwert_UmbuchungPlus = 0;
                    }

                    wg.StWertWjBeg = Convert.ToDouble(fields[34].Replace("\"", ""));
                    wg.StWertWjEnd = Convert.ToDouble(fields[38].Replace("\"", ""));
                    wg.NAfaWjEnd = Convert.ToDouble(fields[30].Replace("\"", ""));

                    // With no cost at the start of the year, the prior depreciation from field 26
                    // is cleared.
                    if (wg.AKHKBeginnWj == 0)
                    {
                        wg.NAfaVj = 0;
                    }

                    // This check comes after all fields have been parsed. A bad number in a later
                    // column therefore raises the error dialog even for a line that would have
                    // been skipped here.
                    if ((wg.AKHKBeginnWj == 0) & (wg.AKHKEndeWj == 0))
                    {
                        continue;
                    }


                    wg.Restwert = 1;
                    wg.UebDegLin = "1";
                    wg.WirkGlAfaBetrag = "1";
                    wg.Rundung = "1";
                    wg.UstObjekt = "1";

                    iebewegung.Buchungskreis = 0;
                    iebewegung.Inventarnummer = wg.Inventarnummer;
                    iebewegung.Bezeichnung = wg.InventarBezeichnung;
                    iebewegung.FibuKonto = wg.FibuKonto;
                    iebewegung.GesNd = wg.NutzungsdauerMonate;
                    iebewegung.Akhk_Datum = wg.AKHKDatum;
                    iebewegung.Akhk_BeginnWj = wg.AKHKBeginnWj;
                    iebewegung.Akhk_EndeWj = wg.AKHKEndeWj;
                    // The book-value movements are copied from the cost movements. The
                    // depreciation for the year comes from field 27.
                    iebewegung.Buchwert_Zugang = iebewegung.Akhk_Zugang;
                    iebewegung.Buchwert_Abgang = iebewegung.Akhk_Abgang;
                    iebewegung.Buchwert_Zuschreibung = iebewegung.Akhk_Zuschreibung;
                    iebewegung.Afa_Zugang = Afa_Zugang;
                    iebewegung.Buchwert_Afa = Afa_Zugang;
                    iebewegung.Buchwert_EndeWj = wg.StWertWjEnd;
                    iebewegung.Buchwert_BeginnWj = wg.StWertWjBeg;
                    iebewegung.Afa_BeginnDatum = wg.Afa_BeginnDatum;
                    iebewegung.Afa_BeginnWj = wg.NAfaVj;
                    iebewegung.Afa_EndeWj = wg.NAfaWjEnd;

                    if (iebewegung.Akhk_Zugang > 0)
                    {
                        iebewegung.Afa_Zugang = Afa_Zugang;
                    }

                    iebewegung.Afa_Art = wg.Afa_Art;
                    iebewegung.UstObjekt = "1";
                    // Any non-zero disposal, of either sign, recomputes the book value and
                    // depreciation leaving with the asset. Example: Buchwert_BeginnWj 1200,
                    // Afa_Zugang 200 and Afa_BeginnWj 800 give Buchwert_Abgang 1000 and Afa_Abgang
                    // 1000.
                    if (iebewegung.Akhk_Abgang != 0)
                    {
                        iebewegung.Buchwert_Abgang = iebewegung.Buchwert_BeginnWj - Afa_Zugang;
                        iebewegung.Afa_Abgang = Math.Round(iebewegung.Afa_BeginnWj + iebewegung.Afa_Zugang, digits: 2);
                    }

                    // The master record and the development record are always added together. The
                    // lists are only appended here, so an error earlier in the try leaves no trace
                    // of the asset.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wg);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(iebewegung);

                    // The carry-forward movement is dated at the start of the year. It carries the
                    // book value and the cost at year start, plus the prior depreciation.
                    inv_bewegungAfa.Buchungskreis = 0;
                    inv_bewegungAfa.WgId = wg.WgId;
                    inv_bewegungAfa.BewegKey = "1";
                    inv_bewegungAfa.BewegDatum = faktoren.Wj_Beginn;
                    inv_bewegungAfa.BewegArtNr = "100";
                    // The text value includes literal quote characters.
                    inv_bewegungAfa.BewegArtText = "\"Vortrag\"";
                    inv_bewegungAfa.IntNrBeweg = "1";
                    inv_bewegungAfa.KzIntExt = "i";
                    inv_bewegungAfa.StWert = wg.StWertWjBeg.ToString();
                    inv_bewegungAfa.AhkBetrag = wg.AKHKBeginnWj.ToString();
                    inv_bewegungAfa.NAfa = wg.NAfaVj;


                    // The cost is parsed back from the string set above. Both conversions use the
                    // current culture, so the round trip holds. An asset with no cost at year
                    // start, one only added during the year, gets no carry-forward movement.
                    if (Convert.ToDouble(inv_bewegungAfa.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inv_bewegungAfa);
                    }

                }
                catch (Exception ex)
                {

                    // OK goes on with the next line, and Cancel, which is also what closing the
                    // dialog returns, ends the method. Assets already added stay in the lists
                    // either way.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wg.Inventarnummer + Environment.NewLine +
                     "Bezeichnung: " + wg.InventarBezeichnung + Environment.NewLine + "in Zeile: " + lineNumberException + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }


        /// <summary>
        /// Reads the same line layout as AnlagenbuchhaltungStamm and adds one depreciation movement
        /// per asset, dated at year end. The parsing fallback, the account conversion and the skip
        /// rules match the master conversion. Of the objects built here, only the InventarBewegung
        /// is added to a list.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader zeileninfo;
            int lineNumberException = 0;

            foreach (string zeileStamm in listeOriginalAnlagenInventarStamm)
            {
                string[] fields;
                Wirtschaftsgut wg = new Wirtschaftsgut();
                Inventarentwicklung iebewegung = new Inventarentwicklung();
                InventarBewegung inv_bewegungAfa = new InventarBewegung();

                lineNumberException += 1;

                try
                {
                    // The counter is incremented before this line, so index lineNumberException -
                    // 1 is the current line, the same string as zeileStamm.
                    zeileninfo = new StringReader(listeOriginalAnlagenInventarStamm[lineNumberException - 1]);
                    var parser = new TextFieldParser(zeileninfo);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    zeileninfo.Dispose();
                    zeileninfo = null;
                }
                catch (Exception)
                {
                    zeileninfo = new StringReader(listeOriginalAnlagenInventarStamm[lineNumberException - 1]);
                    var parser = new TextFieldParser(zeileninfo);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    zeileninfo.Dispose();
                    zeileninfo = null;
                }

                try
                {
                    wg.Buchungskreis = 0;
                    wg.FibuKonto = Convert.ToInt64(fields[14].Replace("\"", string.Empty));
                    var arrSachkonto = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Convert.ToString(wg.FibuKonto), faktoren.KrWechselAktiv).Split('.');
                    wg.FibuKonto = Convert.ToInt64(arrSachkonto[0]);

                    wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);
                    wg.WgId = fields[0].Replace("\"", "").Replace("/", string.Empty);
                    wg.Inventarnummer = wg.WgId;

                    wg.InventarBezeichnung = fields[2].Replace("\"", "").Replace(";", string.Empty);

                    wg.Afa_Art = fields[19].Replace("\"", "");
                    if (string.IsNullOrEmpty(wg.Afa_Art))
                    {
                        wg.Afa_Art = "80"; wg.Afa_ArtText = "keine Afa";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("0"))
                    {
                        wg.Afa_Art = "80"; wg.Afa_ArtText = "keine Afa";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("gebäude afa"))
                    {
                        wg.Afa_Art = "12"; wg.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("lineare afa"))
                    {
                        wg.Afa_Art = "1"; wg.Afa_ArtText = "Linear";
                    }
                    else if ((wg.Afa_Art.ToLower()).Equals("gwg afa"))
                    {
                        wg.Afa_Art = "8"; wg.Afa_ArtText = "GWG";
                    }

                    // Asset lines without a real acquisition date, or without cost at both the
                    // start and the end of the year, are skipped here as in the master
                    // conversion, without a message.
                    wg.AKHKDatum = fields[10].Replace("\"", "").Replace("00.00.0000", string.Empty);
                    if (string.IsNullOrEmpty(wg.AKHKDatum))
                    {
                        continue;
                    }

                    wg.AKHKBeginnWj = Convert.ToDouble(fields[21].Replace("\"", ""));
                    wg.AKHKEndeWj = Convert.ToDouble(fields[25].Replace("\"", ""));
                    // Unlike the master conversion, this skip runs before the remaining fields are
                    // parsed. A line with no cost in either year therefore never reaches the error
                    // dialog.
                    if ((wg.AKHKBeginnWj == 0) & (wg.AKHKEndeWj == 0))
                    {
                        continue;
                    }

                    wg.Afa_BeginnDatum = fields[11].Replace("\"", "").Replace("00.00.0000", string.Empty);
                    // The same months formula is used as in the master conversion. For example, 3
                    // years and 0 months gives 36.
                    wg.NutzungsdauerMonate = Convert.ToInt32(fields[16].Replace("\"", "")) * 12 + Convert.ToInt32(fields[17].Replace("\"", ""));
                    wg.NAfaVj = Convert.ToDouble(fields[26].Replace("\"", ""));
                    var Afa_Zugang = Convert.ToDouble(fields[27].Replace("\"", ""));


                    iebewegung.Akhk_Zugang = Convert.ToDouble(fields[22].Replace("\"", ""));
                    iebewegung.Akhk_Abgang = Convert.ToDouble(fields[23].Replace("\"", ""));
                    wg.StWertWjBeg = Convert.ToDouble(fields[34].Replace("\"", ""));
                    wg.StWertWjEnd = Convert.ToDouble(fields[38].Replace("\"", ""));
                    wg.NAfaWjEnd = Convert.ToDouble(fields[30].Replace("\"", ""));

                    // This replaces the field 26 value read above, so in this method prior
                    // depreciation comes from field 7.
                    wg.NAfaVj = Convert.ToDouble(fields[7].Replace("\"", ""));
                    iebewegung.Afa_BeginnWj = wg.NAfaVj;
                    iebewegung.Afa_Zugang = Afa_Zugang;
                    iebewegung.Afa_EndeWj = wg.NAfaWjEnd;

                    inv_bewegungAfa.NAfa = wg.NAfaWjEnd;
                    // The depreciation basis is the cost at year start. The remaining-life value
                    // is the total useful life in months, both stored as text.
                    inv_bewegungAfa.Bmgl = wg.AKHKBeginnWj.ToString();
                    inv_bewegungAfa.BmglRestNd = wg.NutzungsdauerMonate.ToString();
                    inv_bewegungAfa.Buchungskreis = 0;
                    inv_bewegungAfa.WgId = wg.WgId;
                    inv_bewegungAfa.BewegKey = "1";
                    // The movement is dated at year end, while the carry-forward movement is dated
                    // at year start.
                    inv_bewegungAfa.BewegDatum = faktoren.Wj_Ende;
                    inv_bewegungAfa.BewegArtNr = "7000";
                    inv_bewegungAfa.BewegArtText = "\"Normal-Afa\"";
                    inv_bewegungAfa.IntNrBeweg = "1";
                    inv_bewegungAfa.KzIntExt = "i";
                    inv_bewegungAfa.StWert = string.Empty;
                    inv_bewegungAfa.AhkBetrag = string.Empty;
                    // This replaces the NAfa set above, so the movement carries the year's
                    // depreciation from field 27.
                    inv_bewegungAfa.NAfa = Afa_Zugang;
                    // The movement is added even when the year's depreciation is zero. The
                    // carry-forward movement, by contrast, needs a non-zero cost.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inv_bewegungAfa);
                }
                catch (Exception ex)
                {

                    // The dialog works as in the master conversion, and only its title differs.
                    // Cancel keeps the movements added for earlier lines.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wg.Inventarnummer + Environment.NewLine +
                     "Bezeichnung: " + wg.InventarBezeichnung + Environment.NewLine + "in Zeile: " + lineNumberException + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }
    }
}
