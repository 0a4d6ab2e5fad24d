/*
 * Converts the lines of an SAP vendor balance list into vendor balance records and, when enabled,
 * into opening-balance bookings, all stored in the passed import object. Each line is split on
 * tabs (with and without quote handling) or on semicolons, and the rows that pass the checks
 * become SapSusa entries. These entries are grouped by account. For each company code in the code
 * list, every group is then folded into one Saldo with opening balance, per-period debit and
 * credit, yearly totals and closing balance. Records for one code come from rows of that code
 * only, and the final list is sorted numerically by account.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP;
using TelroVo.Toolbox.Common.Ausgabe;
using Microsoft.VisualBasic.FileIO;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {
        /// <summary>
        /// Maps converted, prefixed account numbers to labels; this method only reads it when
        /// filling BEZEICHNUNG, and an account with no entry gets an empty label.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        private Dictionary<string, string> Dict_Konten_Einzeln = new Dictionary<string, string>();
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>Liefert oder setzt einen Wert, ob die Optionen für Datenqualitätsverbesserungen aktiviert sind.</summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public Encoding encoding { get; set; } = Encoding.UTF8;
        /// <summary>
        /// Works in two passes. The first parses the raw lines into SapSusa rows. The second loops
        /// over the company codes and, inside each code, over the account groups, so an account
        /// that appears under two codes yields one record per code. Records and bookings are
        /// appended to thirdPartyProvidersImport, whose vendor list is re-sorted at the end.
        /// </summary>
        private void SaldenKreditoren(List<string> listeOriginalSaldenlisteKreditoren, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
            // Amounts are parsed with en-US rules, so "." is the decimal separator and "," is
            // accepted as a thousands separator, whatever the culture of the machine.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");
            // Saldenvortrag(e)
            List<SapSusa> ListeSapKreditor = new List<SapSusa>();
            // Holds the fields of the current line across all parsing attempts; the later checks
            // read whatever the last successful attempt left in it.
            string[] strFields;
            for (int i = 0; i < listeOriginalSaldenlisteKreditoren.Count; i++)
            {
                SapSusa sapSusa = new SapSusa();
                try
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    //Datei format:
                    //Mandant	Bilanz- oder GuV-Konto	Buchungskreis-Nr.	Geschäftsjahr	Periode	Anfangsbestände Summensaldo	BEWBT kum	Reporting-SuSa-Währung	
                    using (TextFieldParser parser = new TextFieldParser(stringReader))
                    {
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;

                        // With quote handling on, a field with broken quoting throws, and control
                        // moves to the catch block, which reads the same line again without quote
                        // handling.
                        parser.HasFieldsEnclosedInQuotes = true;
                        // ReadFields returns null when the reader holds no data line, for example
                        // for an empty line; such lines are skipped by the continue below.
                        strFields = parser.ReadFields();
                        parser.Dispose();
                    }

                    stringReader.Dispose();
                    stringReader = null;

                    if (strFields == null)
                        continue;

                    // Removes quote characters that survive parsing inside field values, so
                    // numeric conversions further down do not fail on them.
                    for (int k = 0; k < strFields.Length; k++)
                        strFields[k] = strFields[k]?.Replace("\"", "");
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    //Datei format:
                    //Mandant	Bilanz- oder GuV-Konto	Buchungskreis-Nr.	Geschäftsjahr	Periode	Anfangsbestände Summensaldo	BEWBT kum	Reporting-SuSa-Währung	
                    using (TextFieldParser parser = new TextFieldParser(stringReader))
                    {
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        // Second attempt for lines whose quoting made the first parse throw;
                        // quotes are read as plain text here and stripped by the loop below.
                        parser.HasFieldsEnclosedInQuotes = false;
                        strFields = parser.ReadFields();
                        parser.Dispose();
                    }

                    stringReader.Dispose();
                    stringReader = null;

                    if (strFields == null)
                        continue;

                    for (int k = 0; k < strFields.Length; k++)
                        strFields[k] = strFields[k]?.Replace("\"", "");
                }
                // A single field means the line contained no tab, so it is parsed again with ";"
                // as the delimiter. This result is not stripped of quotes, and an exception from
                // this parse is not caught.
                if (strFields.Length == 1)
                {
                    strFields = null;
                    stringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    //Datei format:
                    //Mandant	Bilanz- oder GuV-Konto	Buchungskreis-Nr.	Geschäftsjahr	Periode	Anfangsbestände Summensaldo	BEWBT kum	Reporting-SuSa-Währung	
                    using (TextFieldParser parser = new TextFieldParser(stringReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        strFields = parser.ReadFields();
                        parser.Dispose();
                    }

                    stringReader.Dispose();
                    stringReader = null;
                }
                // Only lines whose first field (client) is an integer are kept, which drops header
                // and text lines. Kept lines must hold at least eight fields, because indexes 1 to
                // 7 are read unconditionally.
                if (long.TryParse(strFields[0], out long NumberCheck))
                {
                    // Rows with a fiscal year below 2000 are dropped; a non-numeric year field
                    // throws here.
                    if (Convert.ToInt64(strFields[3]) >= 2000)
                    {
                        sapSusa.Mandant = Convert.ToInt64(strFields[0]);
                        sapSusa.Buchungskreis = Convert.ToInt32(strFields[2]);
                        sapSusa.Wj = Convert.ToInt64(strFields[3]);
                        sapSusa.Periode = Convert.ToInt32(strFields[4]);
                        sapSusa.Konto = Convert.ToInt64(strFields[1]);
                        sapSusa.Vorzeichen = "";
                        string vzEbSaldo = "";
                        // A minus anywhere in the text marks a credit amount. The minus is removed
                        // before parsing and the sign is applied afterwards. For example,
                        // "1,234.50-" becomes 1234.5 and then -1234.5.
                        if (strFields[5].Contains("-")) vzEbSaldo = "H"; else vzEbSaldo = "S";
                        sapSusa.EbSaldo = Convert.ToDouble(strFields[5].Replace("-", ""), culture);
                        if (vzEbSaldo == "H") sapSusa.EbSaldo *= -1;

                        string vzSaldoperiode = "";
                        // Same sign rule for the period column: "1500.00-" gives -1500.
                        if (strFields[6].Contains("-")) vzSaldoperiode = "H"; else vzSaldoperiode = "S";

                        sapSusa.Saldoperiode = Convert.ToDouble(strFields[6].Replace("-", ""), culture);
                        if (vzSaldoperiode == "H") sapSusa.Saldoperiode *= -1;

                        sapSusa.Waehrung = strFields[7];
                        ListeSapKreditor.Add(sapSusa);
                    }
                }
            }
            // Groups rows by the numeric old account number, keeping rows in file order within
            // each group. The query is enumerated again for every company code in the loop below.
            IEnumerable<IGrouping<Int64, SapSusa>> SapKreditorGroupBy = ListeSapKreditor.GroupBy(position => position.Konto).Select(Group => Group);
            for (int i = 0; i < listeOriginalBuchungskreise.Count; i++)
            {
                // Only the first space-separated token of each company-code entry is used. It must
                // parse as an Int32, because it is compared with Convert.ToInt32 for every row.
                string lbBuchungskreis = listeOriginalBuchungskreise[i].Split(' ').ElementAt(0);//XXXXX Buchungskreis
                foreach (IGrouping<Int64, SapSusa> item in SapKreditorGroupBy)
                {
                    // A fresh Saldo is built for every account group under every company code, so
                    // amounts never carry over between codes or accounts.
                    Saldo saldo = new Saldo();
                    Buchung newZeile = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    // Copies the group into a list so its rows can be visited by index in file
                    // order.
                    List<SapSusa> listeSapSusaKrediotren = new List<SapSusa>();
                    foreach (SapSusa detail in item)
                    {
                        listeSapSusaKrediotren.Add(detail);
                    }
                    for (int j = 0; j < listeSapSusaKrediotren.Count; j++)
                    {
                        // BuKr is set only from rows of the company code being processed, so after
                        // this loop it holds that code whenever the group has such a row. The check
                        // further down relies on that value.
                        if (listeSapSusaKrediotren[j].Buchungskreis == Convert.ToInt32(lbBuchungskreis))
                        {
                            saldo.BuKr = listeSapSusaKrediotren[j].Buchungskreis;
                            saldo.AltKonto = (listeSapSusaKrediotren[j].Konto).ToString();
                            // The account number is rebuilt from AltKonto on every matching row.
                            // Because of that, the prefix added below is prepended once per record
                            // rather than once per row.
                            saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
                            // When the converted number contains a dot, only the part before the
                            // first dot is kept. For example, "70001.2" becomes "70001".
                            string[] Arr_konto = saldo.KONTO.Split('.');
                            if (Arr_konto.Length > 1)
                                saldo.KONTO = Arr_konto[0];
                            // Convert.ToInt64 requires the converted account, without prefix, to
                            // be purely numeric at this point; otherwise the method throws.
                            saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto,faktoren);
                            saldo.KONTO = faktoren.Praefix_Kreditor + saldo.KONTO;
                            if (saldo.EbSaldo == 0) saldo.EbSaldo = listeSapSusaKrediotren[j].EbSaldo;
                            if (listeSapSusaKrediotren[j].Periode == 1)
                            {
                                // Every row carries the account's opening balance, so the line
                                // above takes it from any row while saldo.EbSaldo is still zero,
                                // also for an account without a period 1 row; the period 1 row
                                // sets it again. That value is used for EndSaldo and for the
                                // carry-forward booking.
                                saldo.EbSaldo = listeSapSusaKrediotren[j].EbSaldo;

                                // The period movement is the period column minus the opening
                                // balance of the same row. For example, opening -1000 and period
                                // -1500 give -500, stored as Haben01 = 500; a result of +200 would
                                // go to Soll01. The value is rounded to two decimals.
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - saldo.EbSaldo, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben01 = BetragMonat * -1;
                                else
                                    saldo.Soll01 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 2)
                            {
                                // Periods 2 to 15 use the opening balance of their own row rather
                                // than saldo.EbSaldo. If two rows of the same code share a period,
                                // the later row overwrites the earlier amount.
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben02 = BetragMonat * -1;
                                else
                                    saldo.Soll02 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 3)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben03 = BetragMonat * -1;
                                else
                                    saldo.Soll03 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 4)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben04 = BetragMonat * -1;
                                else
                                    saldo.Soll04 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 5)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben05 = BetragMonat * -1;
                                else
                                    saldo.Soll05 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 6)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben06 = BetragMonat * -1;
                                else
                                    saldo.Soll06 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 7)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben07 = BetragMonat * -1;
                                else
                                    saldo.Soll07 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 8)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben08 = BetragMonat * -1;
                                else
                                    saldo.Soll08 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 9)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben09 = BetragMonat * -1;
                                else
                                    saldo.Soll09 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 10)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben10 = BetragMonat * -1;
                                else
                                    saldo.Soll10 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 11)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben11 = BetragMonat * -1;
                                else
                                    saldo.Soll11 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 12)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben12 = BetragMonat * -1;
                                else
                                    saldo.Soll12 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 13)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben13 = BetragMonat * -1;
                                else
                                    saldo.Soll13 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 14)
                            {
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben14 = BetragMonat * -1;
                                else
                                    saldo.Soll14 = BetragMonat;
                            }
                            else if (listeSapSusaKrediotren[j].Periode == 15)
                            {
                                // Rows with a period below 1 or above 15 match no branch and add
                                // no movement, although they can still supply the opening balance
                                // through the check above.
                                double EbSaldoAdd = listeSapSusaKrediotren[j].EbSaldo;
                                double BetragMonat = Math.Round(listeSapSusaKrediotren[j].Saldoperiode - EbSaldoAdd, 2);
                                if (BetragMonat < 0)
                                    saldo.Haben15 = BetragMonat * -1;
                                else
                                    saldo.Soll15 = BetragMonat;
                            }
                        }
                    }
                    // Yearly debit and credit totals are the sums of the fifteen period slots,
                    // rounded to two decimals; slots that no row filled stay at zero.
                    saldo.JvkzSoll = Math.Round((saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 +
                                                                saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12 + saldo.Soll13 +
                                                                    saldo.Soll14 + saldo.Soll15), 2);
                    saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 +
                                                            saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);

                    // Net movement of the year: debit total minus credit total.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // Closing balance equals opening plus debit minus credit. For example, opening
                    // -1000, Haben01 500 and Soll02 200 give -1000 + 200 - 500 = -1300.
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    string Beschriftung = string.Empty;
                    if (!string.IsNullOrEmpty(saldo.KONTO))
                    {
                        // The label lookup uses the prefixed account number, so the dictionary
                        // keys must include the vendor prefix.
                        if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                        {
                            Beschriftung = Dict_Beschriftungen[saldo.KONTO];
                        }
                        saldo.BEZEICHNUNG = Beschriftung;
                    }
                    saldo.EbSaldo = saldo.EbSaldo;
                    // The signed opening balance is split into an unsigned debit or credit value:
                    // -1000 gives EbHaben 1000, and +300 gives EbSoll 300.
                    if (saldo.EbSaldo < 0)
                        saldo.EbHaben = saldo.EbSaldo * -1;
                    else
                        saldo.EbSoll = saldo.EbSaldo;
                    // The group has to hold a row of this company code; a group whose rows
                    // all come from other codes produces no output in this pass.
                    if (saldo.BuKr == Convert.ToInt32(lbBuchungskreis))
                    {
                        // Accounts with a zero opening balance and a zero closing balance are not
                        // exported, even if they had movements that net to zero.
                        if (saldo.EbSaldo != 0 || saldo.EndSaldo != 0)
                        {
                            saldo.TypKonto = "K";
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            // A carry-forward booking is written only for a non-zero opening
                            // balance, when bookings are switched on and Aufbereitung_Buchungssatz
                            // is 0.
                            if ((saldo.EbSaldo != 0) && (faktoren.Chk_Buchungen) && faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                newZeile.MANDANT = faktoren.Mandant_Nummer_Neu;
                                newZeile.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                // DateTime.Parse uses the current culture, so Wj_Beginn must be a
                                // date string in a format that culture accepts; month and year are
                                // stored as text without leading zeros.
                                newZeile.KaldenderJahrMonat = DateTime.Parse(newZeile.BUCHUNGSDATUMTAG).Month.ToString();
                                newZeile.KaldenderJahrJahr = DateTime.Parse(newZeile.BUCHUNGSDATUMTAG).Year.ToString();
                                newZeile.KONTO = saldo.KONTO;
                                newZeile.AltKonto = saldo.AltKonto;
                                newZeile.BELEGDATUM = faktoren.Wj_Beginn;
                                // The document number is "SV_" plus the prefixed account. The same
                                // account under two company codes therefore gets the same number,
                                // and only SortNumber and BUCHUNGSKREIS tell those bookings apart.
                                newZeile.BELEGNR = "SV_" + newZeile.KONTO;
                                newZeile.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                newZeile.BUCHUNGSTEXT = "Saldovortrag";
                                // The amount stays signed: a credit opening balance of -1000 is
                                // booked as -1000 against the vendor carry-forward account.
                                newZeile.BETRAG = saldo.EbSaldo;
                                newZeile.BetragSaldovortrag = newZeile.BETRAG;
                                newZeile.BUCHUNGSSL = "7";
                                newZeile.TypKonto = "K";
                                // SortNumber combines the index of the company code in the input
                                // list, the account and "_SV". For example, code index 0 and
                                // account K70001 give "0_K70001_SV".
                                newZeile.SortNumber = i.ToString() + "_" + newZeile.KONTO + "_SV";
                                newZeile.BUCHUNGSKREIS = Convert.ToInt32(saldo.BuKr);
                                thirdPartyProvidersImport.ListeBuchung.Add(newZeile);
                            }
                        }
                    }
                }
            }
            // Sorts the whole list, including records added before this call, by account number.
            // Every KONTO, prefix included, must parse as an Int64, or Convert.ToInt64 throws.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
