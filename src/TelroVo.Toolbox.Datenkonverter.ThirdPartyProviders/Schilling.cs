/*
 * Reads two line-based export files, one of ledger accounts and one of postings, and fills the
 * lists of the import object. Each line is split on tabs, but only the first field is used, and
 * every value is cut out of it at fixed character offsets after quotes are removed. Old account
 * numbers are normalised and converted through the old chart of accounts. Lines whose accounts are
 * unmapped, skipped or rejected are either dropped or recorded in notice lists. Both readers stop
 * at the first empty line, and the account reader sorts its collected lists only after its loop
 * has finished.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class Schilling : IThirdPartyProvider
    {
        /// <summary>
        /// Builds one ledger account per line, plus a sub-account when the converted number has a
        /// dotted suffix. Accepted accounts go into ListeStammSachkonten and their first label into
        /// dictKontenbeschriftungen. Unmapped accounts are either noted or dropped, depending on
        /// KrWechselAktiv.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int zeilen_nr = 0;

            using (StreamReader _srSachkontenDateiDesErpAnbieterslesen = new StreamReader(path, encoding))
            {
                string zeile = _srSachkontenDateiDesErpAnbieterslesen.ReadLine();
                // An empty line ends the import just like end of file does, so any lines after a
                // blank one are never read.
                while (!string.IsNullOrEmpty(zeile))
                {
                    zeilen_nr++;
                    Sachkonto stammSachkonto = new Sachkonto();
                    Unterkonto stammUnterkonto = new Unterkonto();

                    string[] felder;

                    //werte aus einer fixlength datei lesen
                    try
                    {
                        // Reading is first tried with quote handling and falls back to plain tab
                        // splitting when the parser throws. Either way, only felder[0] is used
                        // below.
                        StringReader stringReaderLine = new StringReader(zeile);
                        TextFieldParser tfpreader = new TextFieldParser(stringReaderLine);
                        tfpreader.Delimiters = new string[] { ("\t") };
                        tfpreader.TextFieldType = FieldType.Delimited;
                        tfpreader.HasFieldsEnclosedInQuotes = true;
                        felder = tfpreader.ReadFields();
                        tfpreader.Dispose();
                        stringReaderLine.Dispose();
                        stringReaderLine = null;
                    }
                    catch (Exception) // fehler bedeutet, dass quoten nicht verwendet werden
                    {
                        StringReader stringReaderLine = new StringReader(zeile);
                        TextFieldParser tfpreader = new TextFieldParser(stringReaderLine);
                        tfpreader.Delimiters = new string[] { ("\t") };
                        tfpreader.TextFieldType = FieldType.Delimited;
                        tfpreader.HasFieldsEnclosedInQuotes = false;
                        felder = tfpreader.ReadFields();
                        tfpreader.Dispose();
                        stringReaderLine.Dispose();
                        stringReaderLine = null;
                    }

                    try
                    {
                        #region Stammsachkonto füllen

                        stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // The first 8 characters hold the old account number, and a line shorter
                        // than that throws here and goes to the catch below.
                        stammSachkonto.AltKonto = felder[0].Replace("\"", "").Substring(0, 8).TrimEnd();
                        double _alt_konto = 0;
                        // Numeric numbers are normalised through double, so "00001200" becomes
                        // "1200" and matches the conversion table. Non-numeric numbers such as
                        // "ABC" are kept as they are.
                        if (double.TryParse(stammSachkonto.AltKonto, out _alt_konto))
                        {
                            stammSachkonto.AltKonto = _alt_konto.ToString();
                        }
                        stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double _konto_check = 0;
                        // A converted number that is not numeric counts as having no mapping, and
                        // the line is not imported in either branch below.
                        if (!double.TryParse(stammSachkonto.KONTO, out _konto_check))
                        {
                            // Without a chart-of-accounts change, the rejected account is recorded
                            // in the type-level notice list so it can be reported, and then the
                            // next line is read.
                            if (!faktoren.KrWechselAktiv)
                            {
                                //gibt es keine altkonto entsprechung wird es nicht importiert
                                //da geht es um die bilanz oder guv struktur
                                stammSachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);

                                //nächste zeile holen
                                zeile = _srSachkontenDateiDesErpAnbieterslesen.ReadLine();
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                //nur in ausgesuchte Wechsel
                                zeile = _srSachkontenDateiDesErpAnbieterslesen.ReadLine();
                                // With a chart-of-accounts change active, an account without a
                                // numeric mapping is skipped silently, without any notice entry.
                                continue;
                            }
                        }

                        // Characters 9 to 39 hold the account name, which fills both the short and
                        // the long label.
                        stammSachkonto.KURZBEZ = felder[0].Replace("\"", "").Substring(9, 31).TrimEnd();
                        stammSachkonto.BEZEICHNUNG = felder[0].Replace("\"", "").Substring(9, 31).TrimEnd();


                        //logik für unterkonten
                        string[] _umwandeln = stammSachkonto.KONTO.Split('.');
                        // A converted number such as "1200.5" marks a sub-account. The ledger
                        // account keeps "1200", the sub-account gets "5" together with the name,
                        // and the ledger account's labels are cleared.
                        if (_umwandeln.Length > 1)
                        {

                            stammSachkonto.KONTO = _umwandeln[0]; 
                            stammUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, _umwandeln[1], stammSachkonto.BEZEICHNUNG, _umwandeln[0]);
                            stammSachkonto.KURZBEZ = "";
                            stammSachkonto.BEZEICHNUNG = "";
                        }

                        double _nummer_ist_gueltig = 0;
                        // Only purely numeric numbers are extended to the full length. A number
                        // that is still not numeric passes through unchanged.
                        if (double.TryParse(stammSachkonto.KONTO, out _nummer_ist_gueltig))
                        {
                            //kontonummer auf eine maximale länge verlängern
                            stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                        }

                        stammSachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);

                        // If an account number appears more than once, only its first label is
                        // kept.
                        if (!dictKontenbeschriftungen.ContainsKey(stammSachkonto.KONTO))
                        {
                            dictKontenbeschriftungen.Add(stammSachkonto.KONTO, stammSachkonto.KURZBEZ);
                        }

                        // Only a sub-account whose record type was set to "UK" is stored, so lines
                        // without a dotted suffix add no sub-account.
                        if (stammUnterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonto);
                        }

                        #endregion
                    }
                    catch (Exception ausnahme)
                    {
                        // If ErrorResult reports "OK", the failing line is skipped and reading
                        // goes on. Any other result ends the method at once, leaving the remaining
                        // lines unread and the lists unsorted.
                        if (stammSachkonto.ErrorResult(ausnahme, zeilen_nr).ToString() == "OK")
                        {
                            zeile = _srSachkontenDateiDesErpAnbieterslesen.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    zeile = _srSachkontenDateiDesErpAnbieterslesen.ReadLine();
                }

            }

            try
            {
                // Sorting goes by the numeric value, so "900" comes before "1200". A non-numeric
                // KONTO throws inside ToList, the assignment never happens, and the list keeps its
                // insertion order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ausnahme)
            {
                // A sorting failure is only shown to the user and does not stop the import.
                MessageBox.Show(ausnahme.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }


        /// <summary>
        /// Turns each posting line into a Buchung. It derives dates from the fiscal month, drops
        /// skipped, rejected and zero-amount lines, signs the amount, and sets the account type and
        /// posting key before the posting is added to ListeBuchung.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int zeilen_nr = 0;

            using (StreamReader _srBuchungsdateiDesErpAnbieterslesen = new StreamReader(path, encoding))
            {
                string zeile = _srBuchungsdateiDesErpAnbieterslesen.ReadLine();
                // As with accounts, a blank line ends the reading of postings.
                while (!string.IsNullOrEmpty(zeile))
                {
                    zeilen_nr++;
                    Buchung buchung = new Buchung();
                    Unterkonto stammUnterkonto = new Unterkonto();

                    string[] felder;

                    //werte aus einer fixlength datei lesen
                    try
                    {
                        // Both attempts split without quote handling, and only felder[0] is used
                        // below.
                        StringReader stringReaderLine = new StringReader(zeile);
                        TextFieldParser tfpreader = new TextFieldParser(stringReaderLine);
                        tfpreader.Delimiters = new string[] { ("\t") };
                        tfpreader.TextFieldType = FieldType.Delimited;
                        tfpreader.HasFieldsEnclosedInQuotes = false;
                        felder = tfpreader.ReadFields();
                        tfpreader.Dispose();
                        stringReaderLine.Dispose();
                        stringReaderLine = null;
                    }
                    catch (Exception) // fehler bedeutet, dass quoten nicht verwendet werden
                    {
                        StringReader stringReaderLine = new StringReader(zeile);
                        TextFieldParser tfpreader = new TextFieldParser(stringReaderLine);
                        tfpreader.Delimiters = new string[] { ("\t") };
                        tfpreader.TextFieldType = FieldType.Delimited;
                        tfpreader.HasFieldsEnclosedInQuotes = false;
                        felder = tfpreader.ReadFields();
                        tfpreader.Dispose();
                        stringReaderLine.Dispose();
                        stringReaderLine = null;
                    }

                    try
                    {
                        #region Buchung satz

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // Offsets 0, 29 and 39 hold the posting number, the document number and
                        // the two-digit fiscal month.
                        buchung.Buchungssatznummer = felder[0].Replace("\"", "").Substring(0, 12).TrimEnd();
                        buchung.BELEGNR = felder[0].Replace("\"", "").Substring(29, 9).TrimEnd();
                        buchung.WjMonat = Convert.ToInt32(felder[0].Replace("\"", "").Substring(39, 2).TrimEnd());
                        // The posting date comes from the fiscal month through faktoren, not from
                        // the line. Its calendar month and year are then read back from that date
                        // string.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = felder[0].Replace("\"", "").Substring(46, 10).TrimEnd();
                        // The document date at offset 46 is checked against the posting date. A
                        // date that cannot be parsed throws into the catch below.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                        buchung.AltKonto = felder[0].Replace("\"", "").Substring(56, 8).TrimEnd();
                        double _alt_konto = 0;
                        // The old account is normalised the same way as in Sachkonten before the
                        // skip check.
                        if (double.TryParse(buchung.AltKonto, out _alt_konto))
                        {
                            buchung.AltKonto = _alt_konto.ToString();
                        }

                        bool _konto_verwerfen = false;
                        // A numeric account is passed to the skip check as an integer string, for
                        // example "1200". A non-numeric one is passed as it stands.
                        if (double.TryParse(buchung.AltKonto, out _alt_konto))
                        {
                            _konto_verwerfen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            _konto_verwerfen = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Accounts listed to be skipped are dropped without any notice.
                        if (_konto_verwerfen)
                        {
                            zeile = _srBuchungsdateiDesErpAnbieterslesen.ReadLine();
                            continue;
                        }

                        // A rejected posting is recorded in the type-level notice list and is not
                        // imported.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stammUnterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            zeile = _srBuchungsdateiDesErpAnbieterslesen.ReadLine();
                            continue;
                        }


                        // Quotes are removed here as for the other fields, so all offsets of
                        // this line read from the same string.
                        buchung.AltGegenkonto = felder[0].Replace("\"", "").Substring(97, 8).TrimEnd();
                        
                        // A posting without a counter account is booked against the configured
                        // clearing account.
                        if (buchung.AltGegenkonto == "")
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }

                        //zeile ist umfangreib
                        buchung.BetragVorzeichen = felder[0].Replace("\"", "").Substring(156, 1).TrimEnd();
                        // The amount is at offsets 141 to 155 and the debit/credit flag is at
                        // offset 156. Postings with a zero amount are dropped.
                        buchung.BETRAG = Convert.ToDouble(felder[0].Replace("\"", "").Substring(141, 15).Trim());
                        if (buchung.BETRAG==0)
                        {
                            zeile = _srBuchungsdateiDesErpAnbieterslesen.ReadLine();
                            continue;
                        }
                        //zeile ist umfangreib

                        if (buchung.BetragVorzeichen == "H")
                        {
                            // A credit posting is stored as negative, so 150.00 flagged "H"
                            // becomes -150.00.
                            buchung.BETRAG = buchung.BETRAG * -1;
                        }


                        // The free fields keep the old counter account and two further raw values
                        // from offsets 157 and 160.
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto.Trim();
                        buchung.BU_FREIESFELD2 = felder[0].Replace("\"", "").Substring(157, 2).Trim();
                        buchung.BU_FREIESFELD3 = felder[0].Replace("\"", "").Substring(160, 15 ).Trim();

                        buchung.WAEHRUNGSID = felder[0].Replace("\"", "").Substring(175, 2).Trim();
                        buchung.WKURS = felder[0].Replace("\"", "").Substring(178, 9).Trim();

                        //zeile ist umfangreib
                        buchung.BetragFW = Convert.ToDouble(felder[0].Replace("\"", "").Substring(190, 14).Trim());
                        //zeile ist umfangreib

                        buchung.BUCHUNGSTEXT = felder[0].Replace("\"", "").Substring(221, 20).TrimEnd().Replace(";", "-");
                        //zeile ist umfangreib
                        buchung.GBUTEXT = felder[0].Replace("\"", "").Substring(241, 20).TrimEnd();
                        //zeile ist umfangreib

                        buchung.Herkunftskz = felder[0].Replace("\"", "").Substring(333, 1).TrimEnd();


                        /// personenkonto
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Debitoren) & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Debitoren))
                        {
                            // The old account is scaled by the multiplier and compared with the
                            // new debtor range first, then with the creditor range. Anything
                            // outside both is a ledger posting. For example, 10005 with a
                            // multiplier of 10 becomes 100050 and is tested against both ranges. A
                            // non-numeric old account throws here into the catch below.
                            buchung.TypKonto = "D";
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= Convert.ToInt64(faktoren.Neu_Skr_Von_Kreditoren) & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= Convert.ToInt64(faktoren.Neu_Skr_Bis_Kreditoren))
                        {
                            buchung.TypKonto = "K";
                        }
                        else
                        {
                            buchung.TypKonto = "S";
                        }

                        // This call runs before the posting-key check below, which compares
                        // GEGENKONTO.
                        buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);

                        //SALDEN
                        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            // When either side of a posting touches one of the three
                            // opening-balance accounts (ledger, debtor or creditor), the posting
                            // gets key "7" and its signed amount is copied to BetragSaldovortrag.
                            // All other postings get key "4".
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = (buchung.BETRAG);
                        }
                        else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = (buchung.BETRAG);
                        }
                        else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = (buchung.BETRAG);
                        }
                        else
                        {
                            buchung.BUCHUNGSSL = "4";
                        }

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        #endregion
                    }
                    catch (Exception ausnahme)
                    {
                        // As in Sachkonten: if ErrorResult reports "OK", the failing line is
                        // skipped and reading goes on. Any other result ends the method at once.
                        if (buchung.ErrorResult(ausnahme, zeilen_nr).ToString() == "OK")
                        {
                            zeile = _srBuchungsdateiDesErpAnbieterslesen.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    zeile = _srBuchungsdateiDesErpAnbieterslesen.ReadLine();
                }
            }
        }
    }
}
