/*
 * Writes one client's fiscal-year export as semicolon-delimited files in code page 1252, then
 * rebuilds a converter configuration that spans every year exported for that client. DoExport sets
 * the folder properties and WjExport first, and the private helpers Aufteilen_Stammdaten and
 * Aufteilen_Buchungen read them, so they rely on that order. Postings go either into one combined
 * file or into a master-data file plus one file per month, each led by a header from a Header_
 * method. Afterwards DoExport fills counters on faktoren, writes a log and reads back the files of
 * all year folders to build tdconv.cfg, merging booking circles into the static
 * Buchungskreis.listBuKrNeu.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Common.Ausgabe
{
    /// <summary>
    /// Apart from Dlm, the properties hold per-export state. DoExport overwrites all four at its
    /// start, so an instance used again for another client or year gets fresh paths on each call,
    /// and the private helpers are called only from DoExport after these values are set.
    /// </summary>
    public class Addison : IAusgabe
    {
        //---------------------------------------------------------------------
        public string Dlm => ";";
        /// <summary>
        /// Target folder for the fixed-asset files, ending in an ANL level and the year folder. It
        /// is created only inside the fixed-asset branch, so it may not exist after an export.
        /// </summary>
        public string Path_Export_Anlagenbuchhaltung { get; set; } = string.Empty;
        /// <summary>
        /// Target folder for all accounting files of one fiscal year, ending in the WjExport folder
        /// name. Both private helpers write into it, and every dtb_ file of this class lands here.
        /// </summary>
        public string Path_Export_Finanzbuchhaltung { get; set; } = string.Empty;
        /// <summary>
        /// Root for the recursive searches that collect dtb_wirtschaftsjahr.txt and
        /// dtb_konvertierung.txt from every year folder of the client. It is also where tdconv.cfg
        /// is written, one level above the year folders.
        /// </summary>
        public string Path_TdConv { get; set; } = string.Empty;
        /// <summary>
        /// Fiscal-year start without dots, used as the last folder level. The tdconv.cfg step
        /// relies on its characters 4 to 7 being the four-digit year.
        /// </summary>
        public string WjExport { get; set; } = string.Empty;

        //---------------------------------------------------------------------


        //---------------------------------------------------------------------
        /// <summary>
        /// Hier werden alle Listen über das [DatenModell] erstellt und exportiert
        /// </summary>
        public void DoExport(Faktoren faktoren, Kontenrahmen kontenrahmenAlt, List<Sachkonto> ListeStammSachkonten, List<Unterkonto> ListeStammUnterkonten, List<Personenkonto> ListeStammDebitoren, List<Personenkonto> ListeStammKreditoren, List<Buchung> ListeBuchung, List<Saldo> ListeSaldenDebitoren, List<Saldo> ListeSaldenKreditoren, List<Saldo> ListeSaldenSachkonten, List<OffenerPosten> ListeOffenePosten, List<Wirtschaftsgut> ListeInventarStamm, List<Inventarentwicklung> ListeInventarentwicklung, List<InventarBewegung> ListeInventarbewegung, List<Investitionsabzugsbetrag> ListeInvestitionsabzugsbetrag, List<InvestitionsabzugsbetragInvZuordnung> ListeInvestitionsabzugsbetragInvZuordnung, List<InvAhkAbzInv> ListeAhkAbzInv, List<Mandantenstamm> ListeStammMandanten)
        {

            // Drops the dots from the fiscal-year start so it can serve as a folder name, e.g.
            // "01.01.2023" becomes "01012023". The tdconv.cfg step later reads the year back from
            // characters 4 to 7 of this folder name.
            WjExport = faktoren.Wj_Beginn.Replace(".", string.Empty);

            // The provider check ignores case. For this provider the accounting path uses the old
            // client number and adds the advisor number, while the fixed-asset path uses the new
            // client number.
            if (faktoren.ProviderName.ToLower().Equals("torderel"))
            {
                // Path_TdConv is a parent of this folder in both branches, so the dtb_ files
                // written below are always found by the recursive searches over Path_TdConv.
                Path_Export_Finanzbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt, "Fibu", WjExport);
                // For this provider the fixed-asset path is keyed by Mandant_Nummer_Neu, so it
                // sits beside the accounting tree rather than below Path_TdConv, unless the old
                // number and the new number give the same text.
                Path_Export_Anlagenbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Neu.ToString(), "ANL", WjExport);
                // Stops at the old client number, so the searches below cover every Fibu year
                // folder of this client under this advisor number. Example: root R, advisor 123
                // and old number 45 give R\123\45.
                Path_TdConv = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt);
            }
            else
            {
                // Without the advisor level every folder is keyed by Mandant_Nummer_Neu, e.g.
                // number 45 and year folder 01012023 give root\45\Fibu\01012023.
                Path_Export_Finanzbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", WjExport);
                Path_Export_Anlagenbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "ANL", WjExport);
                // Here Path_TdConv is the client folder itself, so it holds both the Fibu and the
                // ANL trees. This method writes dtb_ files only into Fibu folders, so the searches
                // still find accounting files.
                Path_TdConv = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString());
            }

            // Only the accounting folder is created here. The fixed-asset folder is created later,
            // and only when fixed-asset data is actually written.
            if (!Directory.Exists(Path_Export_Finanzbuchhaltung))
            {
                // CreateDirectory also creates any missing parent folders, so the advisor and
                // client levels appear here on a first export.
                Directory.CreateDirectory(Path_Export_Finanzbuchhaltung);
            }
            //---------------------------------------------------------------------

            //---------------------------------------------------------------------
            // Datenkonverter komplett
            if (!faktoren.Buchung_Dateien_Monatlich)
            {
                // Each export section has its own try/catch. A failure shows a message box and the
                // remaining files are still written.
                try
                {
                    // Everything goes into one file: the configuration header, then accounts,
                    // sub-accounts, debtors, creditors and postings. Row order and field order
                    // must match the layouts declared in Header_AddisonKomplett.
                    string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "Addisonimport.csv");
                    // Every file is written in code page 1252 and overwrites any existing file of
                    // the same name.
                    using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                    {
                        // The header's inner lines end in explicit \r\n, and its last line
                        // ENDKONFIGURATION has none, so WriteLine supplies the line break before
                        // the first account row.
                        sw.WriteLine(Header_AddisonKomplett(faktoren));
                        // Sachkonten
                        foreach (var it in ListeStammSachkonten)
                        {
                            // Rows of record type "K" have no KONTENART field, matching the
                            // header's K layout. All other account rows follow the KA layout,
                            // which has KONTENART before KURZBEZ.
                            if (it.SATZART == "K")
                            {
                                // Text fields are wrapped in quotes so the delimiter inside a name
                                // does not split the field. Quotes inside the text are not
                                // escaped.
                                sw.WriteLine(it.SATZART + Dlm + it.MANDANT + Dlm + it.BUCHUNGSDATUMTAG + Dlm + it.KONTO + Dlm + "\"" + it.KURZBEZ + "\"" + Dlm + "\"" + it.BEZEICHNUNG + "\"");
                            }
                            else
                            {
                                // The first field ties a row to a header layout. A K row of a
                                // general-ledger account has six fields and stops where the K
                                // layout goes on with address fields, while every other SATZART
                                // gets KONTENART as the fifth of seven fields, as in the KA
                                // layout.
                                sw.WriteLine(it.SATZART + Dlm + it.MANDANT + Dlm + it.BUCHUNGSDATUMTAG + Dlm + it.KONTO + Dlm + it.KONTENART + Dlm + "\"" + it.KURZBEZ + "\"" + Dlm + "\"" + it.BEZEICHNUNG + "\"");
                            }
                        }
                        // Unterkonten
                        foreach (var it in ListeStammUnterkonten)
                        {
                            // Six fields in the order of the UK layout. The first comes from
                            // SATZARTUKTO, not SATZART, and only the name at the end is quoted.
                            sw.WriteLine(it.SATZARTUKTO + Dlm + it.MANDANT + Dlm + it.BUCHUNGSDATUMTAG + Dlm + it.KONTO + Dlm + it.UKTO_KONTONR + Dlm + "\"" + it.UKTO_KONTOBEZEICHNUNG + "\"");
                        }
                        // Debitoren
                        foreach (var it in ListeStammDebitoren)
                        {
                            // Forty-one fields in the exact order of the K layout, from SATZART to
                            // ABWIN3. Only the three name fields, KURZBEZ, street and city are
                            // quoted. Postal codes, phone numbers and bank data go out raw, and a
                            // null value becomes an empty field between its delimiters.
                            sw.WriteLine(
                            it.SATZART + Dlm
                            + it.MANDANT + Dlm
                            + it.BUCHUNGSDATUMTAG + Dlm
                            + it.KONTO + Dlm
                            + "\"" + it.KURZBEZ + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG2 + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG3 + "\"" + Dlm
                            + "\"" + it.STRASSE + "\"" + Dlm
                            + it.PLZ + Dlm
                            + "\"" + it.ORT + "\"" + Dlm
                            + it.LAND + Dlm
                            + it.PLZPOSTFACH + Dlm
                            + it.POSTFACH + Dlm
                            + it.ANREDE + Dlm
                            + it.BRANCHE + Dlm
                            + it.VERDICHTKONTO + Dlm
                            + it.STEUERNUMMER + Dlm
                            + it.USTID + Dlm
                            + it.TELEFON1 + Dlm
                            + it.TELEFON2 + Dlm
                            + it.TELEFAX + Dlm
                            + it.MOBIL + Dlm
                            + it.EMAIL + Dlm
                            + it.WEBADRESSE + Dlm
                            + it.KUNDENNUMMER + Dlm
                            + it.BLZ1 + Dlm
                            + it.BANKKONTO1 + Dlm
                            + it.IBAN1 + Dlm
                            + it.SWIFT1 + Dlm
                            + it.ABWIN1 + Dlm
                            + it.BLZ2 + Dlm
                            + it.BANKKONTO2 + Dlm
                            + it.IBAN2 + Dlm
                            + it.SWIFT2 + Dlm
                            + it.ABWIN2 + Dlm
                            + it.BLZ3 + Dlm
                            + it.BANKKONTO3 + Dlm
                            + it.IBAN3 + Dlm
                            + it.SWIFT3 + Dlm
                            + it.ABWIN3);
                        }
                        // Kreditoren
                        foreach (var it in ListeStammKreditoren)
                        {
                            // Same 41-field order as the debtor rows above and as the two row
                            // writers in Aufteilen_Stammdaten. A change to one of these four
                            // writers, or to the K layout in either header method, needs the same
                            // change in all of them.
                            sw.WriteLine(
                            it.SATZART + Dlm
                            + it.MANDANT + Dlm
                            + it.BUCHUNGSDATUMTAG + Dlm
                            + it.KONTO + Dlm
                            + "\"" + it.KURZBEZ + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG2 + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG3 + "\"" + Dlm
                            + "\"" + it.STRASSE + "\"" + Dlm
                            + it.PLZ + Dlm
                            + "\"" + it.ORT + "\"" + Dlm
                            + it.LAND + Dlm
                            + it.PLZPOSTFACH + Dlm
                            + it.POSTFACH + Dlm
                            + it.ANREDE + Dlm
                            + it.BRANCHE + Dlm
                            + it.VERDICHTKONTO + Dlm
                            + it.STEUERNUMMER + Dlm
                            + it.USTID + Dlm
                            + it.TELEFON1 + Dlm
                            + it.TELEFON2 + Dlm
                            + it.TELEFAX + Dlm
                            + it.MOBIL + Dlm
                            + it.EMAIL + Dlm
                            + it.WEBADRESSE + Dlm
                            + it.KUNDENNUMMER + Dlm
                            + it.BLZ1 + Dlm
                            + it.BANKKONTO1 + Dlm
                            + it.IBAN1 + Dlm
                            + it.SWIFT1 + Dlm
                            + it.ABWIN1 + Dlm
                            + it.BLZ2 + Dlm
                            + it.BANKKONTO2 + Dlm
                            + it.IBAN2 + Dlm
                            + it.SWIFT2 + Dlm
                            + it.ABWIN2 + Dlm
                            + it.BLZ3 + Dlm
                            + it.BANKKONTO3 + Dlm
                            + it.IBAN3 + Dlm
                            + it.SWIFT3 + Dlm
                            + it.ABWIN3);
                        }

                        // Buchungen
                        foreach (var it in ListeBuchung)
                        {
                            // The five free fields are written only when the header also declares
                            // them. Both switches read the same flag, so they must stay in step.
                            if (faktoren.FreieFelderUebernehmen)
                            {
                                // Thirty-one fields, matching the B layout with free fields. The
                                // currency, tax and date values are written for every provider,
                                // because the header keeps their positions even where it leaves
                                // the names empty, so counting by position stays aligned.
                                sw.WriteLine(
                                    it.SATZART + Dlm
                                    + it.MANDANT + Dlm
                                    + it.BUCHUNGSDATUMTAG + Dlm
                                    + it.BUCHUNGSKREIS + Dlm
                                    + it.KONTO + Dlm
                                    + it.UKONTO_KONTO + Dlm
                                    + it.BELEGNR + Dlm
                                    + it.BELEGNR2 + Dlm
                                    + it.BELEGDATUM + Dlm
                                    + it.BETRAG + Dlm
                                    + it.WAEHRUNGSID + Dlm
                                    + it.WKURS + Dlm
                                    + it.GEGENKONTO + Dlm
                                    + it.UKONTO_GKONTO + Dlm
                                    + "\"" + it.BUCHUNGSTEXT + "\"" + Dlm
                                    + it.BUCHUNGSSL + Dlm
                                    + it.BUCHSTEUERSL + Dlm
                                    + it.MOSSEULAND_ISO + Dlm
                                    + it.OPSTEUERSL + Dlm
                                    + it.LEISTUNGSDATUM + Dlm
                                    + it.BELEGLINK + Dlm
                                    + it.BUCH_USTID + Dlm
                                    + it.BU_FREIESFELD1 + Dlm
                                    + it.BU_FREIESFELD2 + Dlm
                                    + it.BU_FREIESFELD3 + Dlm
                                    + it.BU_FREIESFELD4 + Dlm
                                    + it.BU_FREIESFELD5 + Dlm
                                    + it.KOST1 + Dlm
                                    + it.KOST2 + Dlm
                                    + it.GKOST1 + Dlm
                                    + it.GKOST2);
                            }
                            else
                            {
                                // This row has the same order as the branch above, just without
                                // the five free fields.
                                sw.WriteLine(
                                    it.SATZART + Dlm
                                    + it.MANDANT + Dlm
                                    + it.BUCHUNGSDATUMTAG + Dlm
                                    + it.BUCHUNGSKREIS + Dlm
                                    + it.KONTO + Dlm
                                    + it.UKONTO_KONTO + Dlm
                                    + it.BELEGNR + Dlm
                                    + it.BELEGNR2 + Dlm
                                    + it.BELEGDATUM + Dlm
                                    + it.BETRAG + Dlm
                                    + it.WAEHRUNGSID + Dlm
                                    + it.WKURS + Dlm
                                    + it.GEGENKONTO + Dlm
                                    + it.UKONTO_GKONTO + Dlm
                                    + "\"" + it.BUCHUNGSTEXT + "\"" + Dlm
                                    + it.BUCHUNGSSL + Dlm
                                    + it.BUCHSTEUERSL + Dlm
                                    + it.MOSSEULAND_ISO + Dlm
                                    + it.OPSTEUERSL + Dlm
                                    + it.LEISTUNGSDATUM + Dlm
                                    + it.BELEGLINK + Dlm
                                    + it.BUCH_USTID + Dlm
                                    + it.KOST1 + Dlm
                                    + it.KOST2 + Dlm
                                    + it.GKOST1 + Dlm
                                    + it.GKOST2);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The using block disposes the writer on the way out, so a failure partway
                    // leaves the rows written so far in Addisonimport.csv. After the message
                    // DoExport goes on with the balance lists.
                    MessageBox.Show(ex.Message, "Erstellung Addisonimport.csv", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
            else
            {
                // Ausgabe der Stammdaten in eine gemeinsame Datei
                Aufteilen_Stammdaten(ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren);
                // Ausgabe der Buchungen : monatliche Aufteilung
                Aufteilen_Buchungen(faktoren, ListeBuchung);
            }
            //---------------------------------------------------------------------
            // Saldenlisten
            if (faktoren.Chk_Saldenlisten)
            {
                // The balance files are only created when at least one of the three balance lists
                // has entries.
                if (ListeSaldenDebitoren.Count > 0 || ListeSaldenKreditoren.Count > 0 || ListeSaldenSachkonten.Count > 0)
                {
                    // One try covers both balance files, so a failure while writing
                    // Saldenliste.csv also skips SummenSalden.txt.
                    try
                    {
                        // When all three lists are empty, neither balance file is rewritten, so
                        // files from an earlier run in this folder keep their old content.
                        string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "Saldenliste.csv");
                        // Append is false, so an existing Saldenliste.csv is replaced rather than
                        // extended.
                        using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                        {
                            // The same rows go to a delimited file and to a fixed-width text file.
                            // The filter is BuKr < 2 in both, so the two files list the same
                            // accounts.
                            sw.WriteLine(new Saldo().Header_Saldenliste_Alt());
                            // Each of the three loops writes the same four-field row: KONTO,
                            // quoted BEZEICHNUNG, EbSaldo and EndSaldo.
                            foreach (var it in ListeSaldenSachkonten)
                            {
                                // Only balances with a BuKr value below 2 are exported. Higher
                                // values are left out of both balance files.
                                if (it.BuKr < 2)
                                {
                                    // Amounts are rounded to two decimals, e.g. 12.345 becomes
                                    // 12.34 because Math.Round uses banker's rounding. The number
                                    // format follows the current culture.
                                    sw.WriteLine(it.KONTO + Dlm + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                                        + Math.Round(it.EbSaldo, 2) + Dlm + Math.Round(it.EndSaldo, 2));
                                }
                            }
                            // Debtor rows carry no marker of their own. Only their place after the
                            // general-ledger block sets them apart.
                            foreach (var it in ListeSaldenDebitoren)
                            {
                                if (it.BuKr < 2)
                                {
                                    sw.WriteLine(it.KONTO + Dlm + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                                        + Math.Round(it.EbSaldo, 2) + Dlm + Math.Round(it.EndSaldo, 2));
                                }
                            }
                            // The order of the rows is general-ledger accounts, then debtors, then
                            // creditors.
                            foreach (var it in ListeSaldenKreditoren)
                            {
                                if (it.BuKr < 2)
                                {
                                    sw.WriteLine(it.KONTO + Dlm + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                                        + Math.Round(it.EbSaldo, 2) + Dlm + Math.Round(it.EndSaldo, 2));
                                }
                            }
                        }
                        // Textausgabe mit festen Abständen für die Anzeige
                        string filePath2 = Path.Combine(Path_Export_Finanzbuchhaltung, "SummenSalden.txt");
                        // Same three lists in the same order as Saldenliste.csv, but each row is
                        // formatted by TxtSaldenliste, which also receives faktoren.
                        using (StreamWriter sw = new StreamWriter(filePath2, false, Encoding.GetEncoding(1252)))
                        {
                            // The header is taken from a new Saldo instance, not from a list
                            // entry.
                            sw.WriteLine(new Saldo().TxtHeaderSaldenliste());
                            foreach (var it in ListeSaldenSachkonten)
                            {
                                if (it.BuKr < 2)
                                {
                                    sw.WriteLine(it.TxtSaldenliste(faktoren));
                                }
                            }
                            // Debtors follow the general-ledger accounts here too, with the same
                            // BuKr filter as in Saldenliste.csv.
                            foreach (var it in ListeSaldenDebitoren)
                            {
                                if (it.BuKr < 2)
                                {
                                    sw.WriteLine(it.TxtSaldenliste(faktoren));
                                }
                            }
                            foreach (var it in ListeSaldenKreditoren)
                            {
                                if (it.BuKr < 2)
                                {
                                    sw.WriteLine(it.TxtSaldenliste(faktoren));
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Erstellung Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
            }
            //---------------------------------------------------------------------
            // Offene Posten
            if (faktoren.Chk_OpListen)
            {
                // Unlike the balance files, the open-item files are written whenever Chk_OpListen
                // is set. An empty list gives a file holding only the header line.
                try
                {
                    string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "OpListe.csv");
                    // Replaces any earlier OpListe.csv on each run with this flag set.
                    using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                    {
                        // The header comes from a new OffenerPosten, and each row from
                        // AusgabeAddison of its entry, in list order.
                        sw.WriteLine(new OffenerPosten().AusgabeHeader());
                        foreach (var it in ListeOffenePosten)
                        {
                            sw.WriteLine(it.AusgabeAddison());
                        }
                    }
                    // The configuration file that describes OpListe.csv is written right after the
                    // data file.
                    string filePath2 = Path.Combine(Path_Export_Finanzbuchhaltung, "OpImport.cfg");
                    // This file shares the try with OpListe.csv, so a failure there skips the
                    // configuration as well.
                    using (StreamWriter sw = new StreamWriter(filePath2, false, Encoding.GetEncoding(1252)))
                    {
                        // OffenePostenKonfiguration is called on a new instance, so the
                        // configuration text does not depend on the listed items.
                        sw.WriteLine(new OffenerPosten().OffenePostenKonfiguration());
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Erstellung OP-Listen", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
            //---------------------------------------------------------------------
            // Anlagenbuchhaltung
            if (faktoren.Chk_Anlagenbuchhaltung)
            {
                // Fixed-asset files are never written for the "torderel" provider. The fixed-asset
                // count is also left unset for that provider further down.
                if (faktoren.ProviderName.ToLower() != "torderel")
                {
                    // The fixed-asset folder and files are only created when there is inventory
                    // master data or inventory development data.
                    if (ListeInventarentwicklung.Count > 0 || ListeInventarStamm.Count > 0)
                    {
                        // Created only here, after the provider and data checks, so exports
                        // without fixed-asset data leave no ANL folder behind.
                        if (!Directory.Exists(Path_Export_Anlagenbuchhaltung))
                        {
                            Directory.CreateDirectory(Path_Export_Anlagenbuchhaltung);
                        }
                        // All six fixed-asset files share one try. A failure in any of them stops
                        // the rest, while the files already written stay on disk.
                        try
                        {
                            // These three files are built from fresh, empty instances, so their
                            // content depends only on faktoren.
                            string filePath = Path.Combine(Path_Export_Anlagenbuchhaltung, "AhkAbzugsart.csv");
                            using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                            {
                                sw.WriteLine(new Inventarentwicklung().AhkAbzugsart(faktoren));
                            }
                            string filePath2 = Path.Combine(Path_Export_Anlagenbuchhaltung, "bereichsuebersicht.csv");
                            using (StreamWriter sw = new StreamWriter(filePath2, false, Encoding.GetEncoding(1252)))
                            {
                                sw.WriteLine(new Inventarentwicklung().Bereichsuebersicht(faktoren));
                            }
                            string filePath3 = Path.Combine(Path_Export_Anlagenbuchhaltung, "mandantendaten.csv");
                            using (StreamWriter sw = new StreamWriter(filePath3, false, Encoding.GetEncoding(1252)))
                            {
                                sw.WriteLine(new Inventarentwicklung().MandantenstammAnlag(faktoren));
                            }
                            // The master, development and movement files have no header line.
                            string path1 = Path.Combine(Path_Export_Anlagenbuchhaltung, "InventarStamm.csv");
                            // One line per master record from AusgabeInventarstamm. An empty
                            // master list still gives an empty file, as long as development data
                            // exists.
                            using (StreamWriter sw = new StreamWriter(path1, false, Encoding.GetEncoding(1252)))
                            {
                                foreach (var it in ListeInventarStamm)
                                {
                                    sw.WriteLine(it.AusgabeInventarstamm());
                                }
                            }
                            string path2 = Path.Combine(Path_Export_Anlagenbuchhaltung, "Inventarentwicklung.csv");
                            using (StreamWriter sw = new StreamWriter(path2, false, Encoding.GetEncoding(1252)))
                            {
                                // One line per development record, written by
                                // AusgabeInventarEntwicklung in list order.
                                foreach (var it in ListeInventarentwicklung)
                                {
                                    sw.WriteLine(it.AusgabeInventarEntwicklung());
                                }
                            }
                            string path3 = Path.Combine(Path_Export_Anlagenbuchhaltung, "InventarBewegung.csv");
                            // InventarBewegung.csv is written even when ListeInventarbewegung is
                            // empty, since only the master and development lists decide whether
                            // this branch runs.
                            using (StreamWriter sw = new StreamWriter(path3, false, Encoding.GetEncoding(1252)))
                            {
                                foreach (var it in ListeInventarbewegung)
                                {
                                    sw.WriteLine(it.AusgabeInventarBewegung());
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Erstellung Anlagenbuchhaltung", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
            }
            //---------------------------------------------------------------------
            // Mandantendaten
            try
            {
                // Mandantendaten2.txt contains a header line followed by one data line.
                string filePath2 = Path.Combine(Path_Export_Finanzbuchhaltung, "Mandantendaten2.txt");
                // Mandantendaten2.txt and the files after it are written on every run, whatever
                // the check flags say.
                using (StreamWriter sw = new StreamWriter(filePath2, false, Encoding.GetEncoding(1252)))
                {
                    sw.WriteLine(new Mandantenstamm().HeaderMandantenstamm());
                    // The data line is built from faktoren alone by a new Mandantenstamm instance.
                    sw.WriteLine(new Mandantenstamm().Mandantendaten2(faktoren));
                }
                // The tdconv.cfg step below finds this file by name, one per fiscal-year folder,
                // and collects its lines.
                string filePath3 = Path.Combine(Path_Export_Finanzbuchhaltung, "dtb_wirtschaftsjahr.txt");
                using (StreamWriter sw = new StreamWriter(filePath3, false, Encoding.GetEncoding(1252)))
                {
                    // Holds the output of WirtschaftsJahresInfo for this year. The tdconv.cfg step
                    // copies all of it when this is the newest year, and only its lines starting
                    // with "1 WJ" when it is an older one.
                    sw.WriteLine(new Mandantenstamm().WirtschaftsJahresInfo(faktoren, kontenrahmenAlt));
                }

                // Zmis-Mandantenstamm
                if (ListeStammMandanten.Count > 0)
                {
                    // Written only when client master records exist. Without them, a
                    // mandantenErweitert.csv from an earlier run in this folder is left in place
                    // and still feeds the combined file below.
                    string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "mandantenErweitert.csv");
                    using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                    {
                        foreach (var it in ListeStammMandanten)
                        {
                            // One line per record, each formatted by MandantenstammZMIS with
                            // faktoren.
                            sw.WriteLine(it.MandantenstammZMIS(faktoren));
                        }
                    }
                }
                // The configuration is written even when mandantenErweitert.csv was not.
                string filePath4 = Path.Combine(Path_Export_Finanzbuchhaltung, "mandantenErweitert.cfg");
                // Konfiguration, welche mandantenErweitert.csv beschreibt
                using (StreamWriter sw = new StreamWriter(filePath4, false, Encoding.GetEncoding(1252)))
                {
                    sw.WriteLine(new Mandantenstamm().MandantenZmisCfg());
                }
                // Sits in the export root rather than a client folder, because it describes the
                // combined file built from all clients.
                string filePath5 = Path.Combine(faktoren.Path_Export_Konvertierung, "mandantenAlle.cfg");
                // Konfiguration, welche die zusammengefassten Mandantenstämme aller Ordner beschreibt
                using (StreamWriter sw = new StreamWriter(filePath5, false, Encoding.GetEncoding(1252)))
                {
                    // Same text as the per-client configuration, since both describe rows made by
                    // MandantenstammZMIS.
                    sw.WriteLine(new Mandantenstamm().MandantenZmisCfg());
                }
                // 'mandantenAlle.csv' zusammenbasteln
                List<string> filePath_Mandantenstämme = new List<string>();
                // Gathers the lines of every mandantenErweitert.csv found. Distinct then drops
                // exact repeats, so a client exported in several year folders with unchanged data
                // appears only once.
                List<string> CSVFiles = new List<string>();
                // Searches the whole export root, including the folders of other clients and
                // years. The combined file therefore covers every mandantenErweitert.csv found
                // there.
                filePath_Mandantenstämme = Directory.EnumerateFiles(faktoren.Path_Export_Konvertierung, "mandantenErweitert.csv", SearchOption.AllDirectories).ToList();
                // Each file is read whole in code page 1252, the encoding it was written with, so
                // characters outside ASCII come back unchanged.
                foreach (var item in filePath_Mandantenstämme)
                {
                    CSVFiles.AddRange(File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList());
                }
                // Doppelte Zeilen aus der CSVFiles Liste entfernen
                CSVFiles = CSVFiles.Distinct().ToList();
                // csv Datei ohne doppelte Zeilen generieren
                File.WriteAllLines(Path.Combine(faktoren.Path_Export_Konvertierung, "mandantenAlle.csv"), CSVFiles.ToArray(), Encoding.GetEncoding(1252));

            }
            catch (Exception ex)
            {
                // This try covers every client file above, so a failure in Mandantendaten2.txt
                // also skips dtb_wirtschaftsjahr.txt, which the tdconv.cfg step needs in order to
                // find this year.
                MessageBox.Show(ex.Message, "Erstellung Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            //---------------------------------------------------------------------
            // Parameterdatei
            try
            {
                string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "Datenkonverter.cfg");
                // Datenkonverter.cfg is written on every run. Its options depend on Fixierung,
                // Dokumente_SBA and Anzahl_Belege_Alle as faktoren holds them at this point,
                // before the counters below are set.
                using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                {
                    sw.WriteLine(DatenkonverterCfg(faktoren));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Erstellung Datenkonverter.cfg", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            //---------------------------------------------------------------------
            // Erstellung des Parameterfiles
            faktoren.Anzahl_Debitoren = ListeStammDebitoren.Count;
            // These counts replace any earlier values through plain assignment, unlike the +=
            // counters in the loop below, which build on what faktoren already holds.
            faktoren.Anzahl_Kreditoren = ListeStammKreditoren.Count;
            faktoren.Anzahl_Sachkonten = ListeStammSachkonten.Count;
            faktoren.Anzahl_Unterkonten = ListeStammUnterkonten.Count;
            faktoren.Anzahl_Buchungen = ListeBuchung.Count;
            faktoren.Anzahl_SaldenDebitoren = ListeSaldenDebitoren.Count;
            faktoren.Anzahl_SaldenKreditoren = ListeSaldenKreditoren.Count;
            faktoren.Anzahl_SaldenSachkonten = ListeSaldenSachkonten.Count;
            // The fixed-asset count is only set for providers other than "torderel", in line with the
            // fixed-asset export above.
            if (!faktoren.ProviderName.ToLower().Equals("torderel"))
            {
                // Counts master records only. Development and movement records are not counted
                // here.
                faktoren.Anzahl_Inventar_Stamm = ListeInventarStamm.Count;
            }

            // These counters are increased with += on faktoren, so they build on whatever values
            // faktoren already holds.
            foreach (var it in ListeBuchung)
            {
                // Counts postings whose document link is neither null nor empty.
                if (!string.IsNullOrEmpty(it.BELEGLINK))
                {
                    faktoren.Anzahl_Buchungen_Beleglinks += 1;
                }
                // The dates are parsed with the current culture. This loop is outside any try, so
                // a posting date that cannot be parsed ends DoExport here, before the log and
                // tdconv.cfg are written. The | operator evaluates both comparisons.
                if (Convert.ToDateTime(it.BUCHUNGSDATUMTAG) < Convert.ToDateTime(faktoren.Wj_Beginn) | Convert.ToDateTime(it.BUCHUNGSDATUMTAG) > Convert.ToDateTime(faktoren.Wj_Ende))
                {
                    // Example under a German culture: with Wj_Beginn 01.01.2023 and Wj_Ende
                    // 31.12.2023, a posting dated 05.01.2024 lies after the end and raises this
                    // counter, while one dated 31.12.2023 does not, because both bounds count as
                    // inside the year.
                    faktoren.Anzahl_Buchungen_PeriodeFehler += 1;
                }
                // Postings with key "7" are counted as balance carry-forwards.
                if (it.BUCHUNGSSL.Equals("7"))
                {
                    faktoren.Anzahl_Saldovortraege += 1;
                }
                if (!string.IsNullOrEmpty(it.KOST1))
                {
                    // KOST1 and KOST2 are counted separately, so a posting with both filled raises
                    // both counters.
                    faktoren.Anzahl_Kost1 += 1;
                }
                if (!string.IsNullOrEmpty(it.KOST2))
                {
                    faktoren.Anzahl_Kost2 += 1;
                }
                if (!string.IsNullOrEmpty(it.UKONTO_KONTO))
                {
                    // A posting with both sub-account fields filled counts once in each counter,
                    // and therefore twice in Anzahl_Buchungen_Ukto.
                    faktoren.Anzahl_Buchungen_Ukto_Konto += 1;
                }
                if (!string.IsNullOrEmpty(it.UKONTO_GKONTO))
                {
                    faktoren.Anzahl_Buchungen_Ukto_GgKonto += 1;
                }
                // Recomputed on every iteration, so after the loop it equals the sum of the two
                // sub-account counters.
                faktoren.Anzahl_Buchungen_Ukto = faktoren.Anzahl_Buchungen_Ukto_Konto + faktoren.Anzahl_Buchungen_Ukto_GgKonto;
            }



            // Written after the counter loop, so the log carries the values computed above.
            try
            {
                // This log is read back by the tdconv.cfg step. That step expects the year as the
                // second ";" field of line 14, and booking-circle triplets from line 36 onward, so
                // the output layout of FaktorenToList must stay aligned with those fixed
                // positions.
                string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "dtb_konvertierung.txt");
                // Replaces the log of this year folder only. Logs in other year folders stay and
                // are read back by the booking-circle step.
                using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                {
                    // FaktorenToList output comes first. Its own line layout decides where the
                    // [Skipkonten] section starts and whether the fourteenth line still holds the
                    // year.
                    sw.WriteLine(faktoren.FaktorenToList());
                    // Skipped accounts are listed by key, one per line, under this section marker.
                    sw.WriteLine("[Skipkonten]");
                    foreach (var item in kontenrahmenAlt.dictSkipkonten)
                    {
                        // Only the keys are written, one per line. The dictionary values do not
                        // reach the log.
                        sw.WriteLine(item.Key);
                    }
                    // The booking-circle section is written only when the static list exists and
                    // has entries. Each line is "old;new;name", which is the three-field form that
                    // is parsed back below.
                    if (Buchungskreis.listBuKrNeu != null && Buchungskreis.listBuKrNeu.Count > 0)
                    {
                        // The empty line separates the last skipped-account key from the section
                        // marker.
                        sw.WriteLine();
                        sw.WriteLine("[Buchungskreise]");
                        // Entries are written in list order, which includes any entries added by
                        // the merge step of an earlier call in this process.
                        foreach (var item in Buchungskreis.listBuKrNeu)
                        {
                            // Example: old number "01", new number 2 and name Nord give the line
                            // "01;2;Nord", which the read-back below splits into exactly three
                            // fields.
                            sw.WriteLine(item.NummerAlt + ";" + item.NummerNeu + ";" + item.Name);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Erstellung Logfile", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }

            // tdconv.cfg
            try
            {
                // filelistEstr holds the fiscal-year files found, and Dateinamen holds one
                // "year;path" entry for each folder whose name yields a year.
                List<string> filelistEstr = new List<string>();
                List<string> Dateinamen = new List<string>();
                string Dateiname = string.Empty;
                // Receives the TryParse result and is then set again from the same substring.
                int Wirtschaftsjahr;
                // Collects the fiscal-year info of every year folder under the client, including
                // folders from earlier runs. This way tdconv.cfg spans all exported years.
                filelistEstr = Directory.EnumerateFiles(Path_TdConv, "dtb_wirtschaftsjahr.txt".ToLower(), SearchOption.AllDirectories).ToList();
                foreach (var item in filelistEstr)
                {
                    // DirectoryInfo is built on the file path, so Parent is the folder that holds
                    // the file; a file in ...\Fibu\01012023 gives a parent named 01012023.
                    DirectoryInfo dt = new DirectoryInfo(item);
                    dt = dt.Parent;
                    // Takes characters 4 to 7 of the parent folder name as the year, e.g.
                    // "01012023" gives 2023. Names that do not parse are skipped. Names shorter
                    // than 8 characters throw, which lands in the catch below.
                    bool pass = int.TryParse(dt.Name.Substring(4, 4), out Wirtschaftsjahr);
                    // Folders whose four characters do not form a number are left out without an
                    // error.
                    if (pass)
                    {
                        // Parses the same four characters again; the value equals the one TryParse
                        // already produced.
                        Wirtschaftsjahr = Convert.ToInt32(dt.Name.Substring(4, 4));
                        // Example: year 2023 and path P give "2023;P". The later Split reads the
                        // path at index 1, while the year serves only for sorting.
                        Dateiname = Wirtschaftsjahr.ToString() + ";" + item;
                        Dateinamen.Add(Dateiname);
                    }
                }
                // When no year folder is found, no tdconv.cfg is written and the booking-circle
                // merge below is skipped as well.
                if (Dateinamen.Count > 0)
                {
                    // Sorting "year;path" strings and then reversing them puts the newest year
                    // first. This works as a year order because every year has four digits.
                    Dateinamen.Sort();
                    // Example: entries for 2021, 2023 and 2022 sort to 2021, 2022, 2023 and are
                    // reversed to 2023, 2022, 2021, so index 0 is the newest year.
                    Dateinamen.Reverse();
                    List<string> ConvCfg = new List<string>();
                    // The header and free-field blocks from Tdconv open the file, ahead of all
                    // fiscal-year lines.
                    ConvCfg.Add(Tdconv.TdConvHeader(faktoren).ToString());
                    ConvCfg.Add(Tdconv.TdConvFreieFelder(faktoren).ToString());
                    // The position i decides both whether a year is copied in full and which
                    // number its lines receive.
                    for (int i = 0; i < Dateinamen.Count; i++)
                    {
                        var tmpname = Dateinamen[i].Split(';');
                        var tmpliste = new List<string>();
                        // Each fiscal-year file is read in code page 1252, the encoding it was
                        // written in.
                        tmpliste = File.ReadAllLines(tmpname[1], Encoding.GetEncoding(1252)).ToList();
                        // The newest year is copied in full, including its current-booking-month
                        // line.
                        if (i == 0)
                        {
                            foreach (var item in tmpliste)
                            {
                                ConvCfg.Add(item);
                            }
                        }
                        else
                        {
                            foreach (var item in tmpliste)
                            {
                                var strWJ = item;
                                // For older years only the lines starting with "1 WJ" are kept,
                                // and their AktBuchungsmonat line is dropped. Only the newest year
                                // carries the current booking month.
                                if (!strWJ.StartsWith("1 WJ AktBuchungsmonat=") && (strWJ.StartsWith("1 WJ")))
                                {
                                    // The older year is renumbered by its position, e.g. the
                                    // third-newest year becomes "3 WJ". Its type changes from 0 to
                                    // 2. Both are plain text replaces that apply to the whole
                                    // line.
                                    strWJ = strWJ.Replace("1 WJ", (i + 1) + " WJ");
                                    // Worked example for i = 1: the line "1 WJ Typ=0" first
                                    // becomes "2 WJ Typ=0" and then "2 WJ Typ=2". The second
                                    // replace still matches because its search text leaves out the
                                    // number.
                                    strWJ = strWJ.Replace("WJ Typ=0", "WJ Typ=2");
                                    ConvCfg.Add(strWJ);
                                }
                            }
                        }
                    }
                    // Bei Buchungskreisverwaltung die Buchungskreise des letzten Wirtschaftsjahres übernehmen
                    if (faktoren.Buchungskreis_Verwaltung)
                    {
                        // filelist holds every log found under Path_TdConv, and wirtschaftsjahre
                        // holds the year read from each, in the same order.
                        List<string> filelist = new List<string>();
                        List<int> wirtschaftsjahre = new List<int>();
                        // Same recursive search over the client folder as above. It always finds
                        // at least the log written in this run, so Max below has a value.
                        filelist = Directory.EnumerateFiles(Path_TdConv, "dtb_konvertierung.txt".ToLower(), SearchOption.AllDirectories).ToList();
                        // Every log is opened here, including those of older years, only to read
                        // its year.
                        foreach (var item in filelist)
                        {
                            var file = File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList();
                            // Reads the fiscal year as the second ";" field of line 14 of each
                            // log. A log with fewer lines, or with a value that is not a number,
                            // throws into the catch below.
                            wirtschaftsjahre.Add(int.Parse(file[13].Split(';').ElementAt(1)));
                        }
                        // Example: logs reporting 2022, 2023 and 2023 give maxWJ 2023; repeated
                        // years do not change the maximum.
                        var maxWJ = wirtschaftsjahre.Max(x => x);

                        // The booking circles of the newest year are merged from the logs only for
                        // these two providers. For other providers, only what is already in
                        // listBuKrNeu is used.
                        if (faktoren.ProviderName.ToLower().Equals("stotax"))
                        {
                            // This branch and the next one are identical apart from the provider
                            // name they test.
                            foreach (var item in filelist)
                            {
                                // Each log is read once for the year test and, when it matches,
                                // read again for its booking-circle lines.
                                var file = File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList();
                                // Opens only logs whose year equals the newest one. The break
                                // below stops after the first such log, even if several folders
                                // share that year.
                                if ((int.Parse(file[13].Split(';').ElementAt(1)) == (maxWJ)))
                                {
                                    // The first 35 lines are the factor and skipped-account part
                                    // of the log. From there on, only lines with exactly three
                                    // fields are taken as booking circles.
                                    foreach (var a in File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList().Skip(35))
                                    {
                                        var zeile = a.Split(';');
                                        if (zeile.Count() == 3)
                                        {
                                            Buchungskreis bk = new Buchungskreis();
                                            bk.NummerAlt = zeile[0];
                                            // Convert.ToInt32 throws on a second field that is not
                                            // a number, which ends the whole tdconv.cfg step in
                                            // the catch below.
                                            bk.NummerNeu = Convert.ToInt32(zeile[1]);
                                            // The name is taken as the third field exactly as
                                            // written, without trimming.
                                            bk.Name = zeile[2];
                                            // A new number that is already present is not added
                                            // again, so entries already in the static list win
                                            // over those from the log.
                                            if (!Buchungskreis.listBuKrNeu.Exists(x => x.NummerNeu == bk.NummerNeu))
                                            {
                                                // listBuKrNeu is static, so entries added here stay
                                                // for any later call in the same process and go into
                                                // the [Buchungskreise] section of the next log.
                                                Buchungskreis.listBuKrNeu.Add(bk);
                                            }
                                        }
                                    }
                                    break;
                                }
                            }
                        }
                        else if (faktoren.ProviderName.ToLower().Equals("simba"))
                        {
                            // Same merge as in the previous branch, for the second provider name.
                            foreach (var item in filelist)
                            {
                                var file = File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList();
                                if ((int.Parse(file[13].Split(';').ElementAt(1)) == (maxWJ)))
                                {
                                    foreach (var a in File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList().Skip(35))
                                    {
                                        var zeile = a.Split(';');
                                        if (zeile.Count() == 3)
                                        {
                                            Buchungskreis bk = new Buchungskreis();
                                            bk.NummerAlt = zeile[0];
                                            bk.NummerNeu = Convert.ToInt32(zeile[1]);
                                            bk.Name = zeile[2];
                                            // As in the first branch, an entry whose new number is
                                            // already listed keeps the existing entry.
                                            if (!Buchungskreis.listBuKrNeu.Exists(x => x.NummerNeu == bk.NummerNeu))
                                            {
                                                Buchungskreis.listBuKrNeu.Add(bk);
                                            }
                                        }
                                    }
                                    // Stops after the first log of the newest year, as in the
                                    // first branch.
                                    break;
                                }
                            }
                        }


                        // The booking circles are written for the newest fiscal year only.
                        ConvCfg.Add(Tdconv.BuchungsKreise(faktoren, maxWJ).ToString());
                    }
                    // Written only when at least one fiscal-year folder was found. Otherwise any
                    // existing tdconv.cfg is left untouched.
                    File.WriteAllLines(Path.Combine(Path_TdConv, "tdconv.cfg"), ConvCfg.ToArray(), Encoding.GetEncoding(1252));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Erstellung tdconv.cfg", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }
        //---------------------------------------------------------------------
        // Aufteilung Stammdaten 
        private void Aufteilen_Stammdaten(List<Sachkonto> ListeStammSachkonten, List<Unterkonto> ListeStammUnterkonten, List<Personenkonto> ListeStammDebitoren, List<Personenkonto> ListeStammKreditoren)
        {
            // One try covers the whole master-data file. A failure ends this file only, and
            // DoExport still goes on with the monthly posting files.
            try
            {
                // In monthly mode the master data get their own file, with a header that declares
                // only the K, KA and UK layouts.
                string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "dtb_Stammdaten.csv");
                using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                {
                    // Header_Stammdaten takes no arguments, so this header is the same for every
                    // provider.
                    sw.WriteLine(Header_Stammdaten());

                    // Sachkonten
                    foreach (var it in ListeStammSachkonten)
                    {
                        // As in the single-file export, rows of type "K" have no KONTENART field,
                        // matching the K layout in Header_Stammdaten.
                        if (it.SATZART == "K")
                        {
                            // General-ledger K rows with six fields, matching the start of the K
                            // layout.
                            sw.WriteLine(it.SATZART + Dlm + it.MANDANT + Dlm + it.BUCHUNGSDATUMTAG + Dlm + it.KONTO + Dlm + "\"" + it.KURZBEZ + "\"" + Dlm + "\"" + it.BEZEICHNUNG + "\"");
                        }
                        else
                        {
                            // Seven-field row in the KA layout, with KONTENART before KURZBEZ.
                            sw.WriteLine(it.SATZART + Dlm + it.MANDANT + Dlm + it.BUCHUNGSDATUMTAG + Dlm + it.KONTO + Dlm + it.KONTENART + Dlm + "\"" + it.KURZBEZ + "\"" + Dlm + "\"" + it.BEZEICHNUNG + "\"");
                        }
                    }
                    // Unterkonten
                    foreach (var it in ListeStammUnterkonten)
                    {
                        // Same six-field UK row as in the combined file.
                        sw.WriteLine(it.SATZARTUKTO + Dlm + it.MANDANT + Dlm + it.BUCHUNGSDATUMTAG + Dlm + it.KONTO + Dlm + it.UKTO_KONTONR + Dlm + "\"" + it.UKTO_KONTOBEZEICHNUNG + "\"");
                    }
                    // Debitoren
                    foreach (var it in ListeStammDebitoren)
                    {
                        // Same 41-field K rows as in the combined file, so both modes can use one
                        // K layout.
                        sw.WriteLine(
                            it.SATZART + Dlm
                            + it.MANDANT + Dlm
                            + it.BUCHUNGSDATUMTAG + Dlm
                            + it.KONTO + Dlm
                            + "\"" + it.KURZBEZ + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG2 + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG3 + "\"" + Dlm
                            + "\"" + it.STRASSE + "\"" + Dlm
                            + it.PLZ + Dlm
                            + "\"" + it.ORT + "\"" + Dlm
                            + it.LAND + Dlm
                            + it.PLZPOSTFACH + Dlm
                            + it.POSTFACH + Dlm
                            + it.ANREDE + Dlm
                            + it.BRANCHE + Dlm
                            + it.VERDICHTKONTO + Dlm
                            + it.STEUERNUMMER + Dlm
                            + it.USTID + Dlm
                            + it.TELEFON1 + Dlm
                            + it.TELEFON2 + Dlm
                            + it.TELEFAX + Dlm
                            + it.MOBIL + Dlm
                            + it.EMAIL + Dlm
                            + it.WEBADRESSE + Dlm
                            + it.KUNDENNUMMER + Dlm
                            + it.BLZ1 + Dlm
                            + it.BANKKONTO1 + Dlm
                            + it.IBAN1 + Dlm
                            + it.SWIFT1 + Dlm
                            + it.ABWIN1 + Dlm
                            + it.BLZ2 + Dlm
                            + it.BANKKONTO2 + Dlm
                            + it.IBAN2 + Dlm
                            + it.SWIFT2 + Dlm
                            + it.ABWIN2 + Dlm
                            + it.BLZ3 + Dlm
                            + it.BANKKONTO3 + Dlm
                            + it.IBAN3 + Dlm
                            + it.SWIFT3 + Dlm
                            + it.ABWIN3);
                    }
                    // Kreditoren
                    foreach (var it in ListeStammKreditoren)
                    {
                        // Creditor rows follow the same 41-field order as the debtor rows above.
                        sw.WriteLine(
                            it.SATZART + Dlm
                            + it.MANDANT + Dlm
                            + it.BUCHUNGSDATUMTAG + Dlm
                            + it.KONTO + Dlm
                            + "\"" + it.KURZBEZ + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG2 + "\"" + Dlm
                            + "\"" + it.BEZEICHNUNG3 + "\"" + Dlm
                            + "\"" + it.STRASSE + "\"" + Dlm
                            + it.PLZ + Dlm
                            + "\"" + it.ORT + "\"" + Dlm
                            + it.LAND + Dlm
                            + it.PLZPOSTFACH + Dlm
                            + it.POSTFACH + Dlm
                            + it.ANREDE + Dlm
                            + it.BRANCHE + Dlm
                            + it.VERDICHTKONTO + Dlm
                            + it.STEUERNUMMER + Dlm
                            + it.USTID + Dlm
                            + it.TELEFON1 + Dlm
                            + it.TELEFON2 + Dlm
                            + it.TELEFAX + Dlm
                            + it.MOBIL + Dlm
                            + it.EMAIL + Dlm
                            + it.WEBADRESSE + Dlm
                            + it.KUNDENNUMMER + Dlm
                            + it.BLZ1 + Dlm
                            + it.BANKKONTO1 + Dlm
                            + it.IBAN1 + Dlm
                            + it.SWIFT1 + Dlm
                            + it.ABWIN1 + Dlm
                            + it.BLZ2 + Dlm
                            + it.BANKKONTO2 + Dlm
                            + it.IBAN2 + Dlm
                            + it.SWIFT2 + Dlm
                            + it.ABWIN2 + Dlm
                            + it.BLZ3 + Dlm
                            + it.BANKKONTO3 + Dlm
                            + it.IBAN3 + Dlm
                            + it.SWIFT3 + Dlm
                            + it.ABWIN3);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Erstellung Stammdaten.csv", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        //---------------------------------------------------------------------
        // Aufteilung der Buchungen nach Monaten
        private void Aufteilen_Buchungen(Faktoren faktoren, List<Buchung> ListeBuchung)
        {
            //---------------------------------------------------------------------
            //  Buchungen aufteilen auf Monatsebene und je Monat eine Datei schreiben
            foreach (var Group in ListeBuchung.GroupBy(position => position.WjMonat).Select(Group => Group))
            {
                // Each group holds the postings of one WjMonat value, in the order they had in
                // ListeBuchung.
                var buchungenMonat = Group.ToList();
                // A group is never empty, so FirstOrDefault always returns a posting here. Its
                // WjMonat is the group key.
                var Monat = buchungenMonat.FirstOrDefault().WjMonat;
                // The try is per month, so a failure in one month's file still lets the other
                // months be written.
                try
                {
                    // The month number goes into the file name as it is, e.g. month 3 gives
                    // "dtb_Buchungen_Periode_3.csv".
                    string filePath = Path.Combine(Path_Export_Finanzbuchhaltung, "dtb_Buchungen_Periode_" + Monat.ToString() + ".csv");
                    // One file per distinct WjMonat. Months without postings get no file, and
                    // files from an earlier run for such months are not removed.
                    using (StreamWriter sw = new StreamWriter(filePath, false, Encoding.GetEncoding(1252)))
                    {
                        // Every monthly file repeats the posting header, so each file can be read
                        // on its own.
                        sw.WriteLine(Header_Buchungen(faktoren));
                        foreach (var it in buchungenMonat)
                        {
                            if (faktoren.FreieFelderUebernehmen)
                            {
                                // Thirty-one fields with free fields, in the same order as in the
                                // combined export, to match the B layout from Header_Buchungen.
                                sw.WriteLine(it.SATZART + Dlm
                                + it.MANDANT + Dlm
                                + it.BUCHUNGSDATUMTAG + Dlm
                                + it.BUCHUNGSKREIS + Dlm
                                + it.KONTO + Dlm
                                + it.UKONTO_KONTO + Dlm
                                + it.BELEGNR + Dlm
                                + it.BELEGNR2 + Dlm
                                + it.BELEGDATUM + Dlm
                                + it.BETRAG + Dlm
                                + it.WAEHRUNGSID + Dlm
                                + it.WKURS + Dlm
                                + it.GEGENKONTO + Dlm
                                + it.UKONTO_GKONTO + Dlm
                                + "\"" + it.BUCHUNGSTEXT + "\"" + Dlm
                                + it.BUCHUNGSSL + Dlm
                                + it.BUCHSTEUERSL + Dlm
                                + it.MOSSEULAND_ISO + Dlm
                                + it.OPSTEUERSL + Dlm
                                + it.LEISTUNGSDATUM + Dlm
                                + it.BELEGLINK + Dlm
                                + it.BUCH_USTID + Dlm
                                + it.BU_FREIESFELD1 + Dlm
                                + it.BU_FREIESFELD2 + Dlm
                                + it.BU_FREIESFELD3 + Dlm
                                + it.BU_FREIESFELD4 + Dlm
                                + it.BU_FREIESFELD5 + Dlm
                                + it.KOST1 + Dlm
                                + it.KOST2 + Dlm
                                + it.GKOST1 + Dlm
                                + it.GKOST2);
                            }
                            else
                            {
                                // Twenty-six fields, matching Header_Buchungen when
                                // FreieFelderUebernehmen is false.
                                sw.WriteLine(it.SATZART + Dlm
                                + it.MANDANT + Dlm
                                + it.BUCHUNGSDATUMTAG + Dlm
                                + it.BUCHUNGSKREIS + Dlm
                                + it.KONTO + Dlm
                                + it.UKONTO_KONTO + Dlm
                                + it.BELEGNR + Dlm
                                + it.BELEGNR2 + Dlm
                                + it.BELEGDATUM + Dlm
                                + it.BETRAG + Dlm
                                + it.WAEHRUNGSID + Dlm
                                + it.WKURS + Dlm
                                + it.GEGENKONTO + Dlm
                                + it.UKONTO_GKONTO + Dlm
                                + "\"" + it.BUCHUNGSTEXT + "\"" + Dlm
                                + it.BUCHUNGSSL + Dlm
                                + it.BUCHSTEUERSL + Dlm
                                + it.MOSSEULAND_ISO + Dlm
                                + it.OPSTEUERSL + Dlm
                                + it.LEISTUNGSDATUM + Dlm
                                + it.BELEGLINK + Dlm
                                + it.BUCH_USTID + Dlm
                                + it.KOST1 + Dlm
                                + it.KOST2 + Dlm
                                + it.GKOST1 + Dlm
                                + it.GKOST2);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The message title names the month file that failed, e.g.
                    // dtb_Buchungen_Periode_3.csv.
                    MessageBox.Show(ex.Message, "dtb_Buchungen_Periode_" + Monat.ToString() + ".csv", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
        }
        //---------------------------------------------------------------------
        // Erstellt einen Addison Konfigurationskopf
        public StringBuilder Header_AddisonKomplett(Faktoren faktoren)
        {
            // The header is built in one StringBuilder. Each layout is a type line such as
            // "SATZARTTYP;KONTO;K" followed by the line of field names for rows of that type.
            StringBuilder headerKomplett = new StringBuilder();
            // The local delimiter hides the property of the same name. Both are ";".
            string Dlm = ";";
            //------------------------------------------------------------------------------------
            // Stammdaten und Buchungen

            // Sachkonten/Kreditoren/Debitoren
            headerKomplett.Append("BEGINKONFIGURATION\r\n");
            headerKomplett.Append("SATZARTTYP" + Dlm);
            headerKomplett.Append("KONTO" + Dlm);
            headerKomplett.Append("K\r\n");
            // The K layout lists 41 fields. Debtor and creditor rows use all of them, and
            // general-ledger K rows use the first six.
            headerKomplett.Append("K" + Dlm);
            headerKomplett.Append("MANDANT" + Dlm);
            headerKomplett.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerKomplett.Append("KONTO" + Dlm);
            headerKomplett.Append("KURZBEZ" + Dlm);
            headerKomplett.Append("BEZEICHNUNG" + Dlm);
            headerKomplett.Append("BEZEICHNUNG2" + Dlm);
            headerKomplett.Append("BEZEICHNUNG3" + Dlm);
            headerKomplett.Append("STRASSE" + Dlm);
            headerKomplett.Append("PLZ" + Dlm);
            headerKomplett.Append("ORT" + Dlm);
            headerKomplett.Append("LAND" + Dlm);
            headerKomplett.Append("PLZPOSTFACH" + Dlm);
            headerKomplett.Append("POSTFACH" + Dlm);
            headerKomplett.Append("ANREDE" + Dlm);
            headerKomplett.Append("BRANCHE" + Dlm);
            headerKomplett.Append("VERDICHTKONTO" + Dlm);
            headerKomplett.Append("STEUERNUMMER" + Dlm);
            headerKomplett.Append("USTID" + Dlm);
            headerKomplett.Append("TELEFON1" + Dlm);
            headerKomplett.Append("TELEFON2" + Dlm);
            headerKomplett.Append("TELEFAX" + Dlm);
            headerKomplett.Append("MOBIL" + Dlm);
            headerKomplett.Append("EMAIL" + Dlm);
            headerKomplett.Append("WEBADRESSE" + Dlm);
            headerKomplett.Append("KUNDENNUMMER" + Dlm);
            headerKomplett.Append("BLZ1" + Dlm);
            headerKomplett.Append("BANKKONTO1" + Dlm);
            headerKomplett.Append("IBAN1" + Dlm);
            headerKomplett.Append("SWIFT1" + Dlm);
            headerKomplett.Append("ABWIN1" + Dlm);
            headerKomplett.Append("BLZ2" + Dlm);
            headerKomplett.Append("BANKKONTO2" + Dlm);
            headerKomplett.Append("IBAN2" + Dlm);
            headerKomplett.Append("SWIFT2" + Dlm);
            headerKomplett.Append("ABWIN2" + Dlm);
            headerKomplett.Append("BLZ3" + Dlm);
            headerKomplett.Append("BANKKONTO3" + Dlm);
            headerKomplett.Append("IBAN3" + Dlm);
            headerKomplett.Append("SWIFT3" + Dlm);
            headerKomplett.Append("ABWIN3\r\n");
            // Sachkonten 2.Zeile
            headerKomplett.Append("SATZARTTYP" + Dlm);
            headerKomplett.Append("KONTO" + Dlm);
            // The type line ends with the record type, so "KA" here announces the layout on the
            // next line.
            headerKomplett.Append("KA\r\n");
            // The KA layout has seven fields, with KONTENART fifth.
            headerKomplett.Append("KA" + Dlm);
            headerKomplett.Append("MANDANT" + Dlm);
            headerKomplett.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerKomplett.Append("KONTO" + Dlm);
            headerKomplett.Append("KONTENART" + Dlm);
            headerKomplett.Append("KURZBEZ" + Dlm);
            headerKomplett.Append("BEZEICHNUNG\r\n");
            // Unterkonten
            headerKomplett.Append("SATZARTTYP" + Dlm);
            headerKomplett.Append("UNTERKONTO" + Dlm);
            // The sub-account layout is announced with UNTERKONTO in place of KONTO in its type
            // line.
            headerKomplett.Append("UK\r\n");
            // Six fields, with KONTO fourth and UKTO_KONTONR fifth.
            headerKomplett.Append("UK" + Dlm);
            headerKomplett.Append("MANDANT" + Dlm);
            headerKomplett.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerKomplett.Append("KONTO" + Dlm);
            headerKomplett.Append("UKTO_KONTONR" + Dlm);
            headerKomplett.Append("UKTO_KONTOBEZEICHNUNG\r\n");
            // Buchungen
            headerKomplett.Append("SATZARTTYP" + Dlm);
            headerKomplett.Append("BUCHUNG" + Dlm);
            // The posting layout's type line uses BUCHUNG and the type B.
            headerKomplett.Append("B\r\n");
            // The B layout has 31 positions with free fields and 26 without. Empty positions still
            // count as fields.
            headerKomplett.Append("B" + Dlm);
            headerKomplett.Append("MANDANT" + Dlm);
            headerKomplett.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerKomplett.Append("BUCHUNGSKREIS" + Dlm);
            headerKomplett.Append("KONTO" + Dlm);
            headerKomplett.Append("UKONTO_KONTO" + Dlm);
            headerKomplett.Append("BELEGNR" + Dlm);
            headerKomplett.Append("BELEGNR2" + Dlm);
            headerKomplett.Append("BELEGDATUM" + Dlm);
            headerKomplett.Append("BETRAG" + Dlm);
            // Only these providers get named currency columns. For all others the two positions
            // stay empty, so the columns after them keep their places.
            if (faktoren.ProviderName.ToLower() == "torderel"
                    || faktoren.ProviderName.ToLower() == "egecko"
                    || faktoren.ProviderName.ToLower() == "pds"
                    || faktoren.ProviderName.ToLower() == "sage100"
                    || faktoren.ProviderName.ToLower() == "sageofficeline"
                    || faktoren.ProviderName.ToLower() == "sageclassicline"
                    || faktoren.ProviderName.ToLower() == "sagenewclassic")
            {
                // Listed providers get named currency positions. The name is compared in lower
                // case.
                headerKomplett.Append("WAEHRUNGSID" + Dlm);
                headerKomplett.Append("WKURS" + Dlm);
            }
            else
            {
                // Two bare delimiters add two positions with empty names, e.g.
                // "BETRAG;;;GEGENKONTO".
                headerKomplett.Append(Dlm);
                headerKomplett.Append(Dlm);
            }
            headerKomplett.Append("GEGENKONTO" + Dlm);
            headerKomplett.Append("UKONTO_GKONTO" + Dlm);
            headerKomplett.Append("BUCHUNGSTEXT" + Dlm);
            headerKomplett.Append("BUCHUNGSSL" + Dlm);
            // The four tax and date positions depend on the provider and, for these three
            // providers, on Aufbereitung_Buchungssatz. Empty positions keep the count of fields
            // the same as in the posting rows.
            if (faktoren.ProviderName.ToLower() == "torderel" || faktoren.ProviderName.ToLower() == "sage100" || faktoren.ProviderName.ToLower() == "vectronkasse" || faktoren.ProviderName == "Vectron Kassensystem" || faktoren.ProviderName == "bluepos")
            {
                // For Aufbereitung_Buchungssatz 0 or 1 only the third of the four positions is
                // named, giving "BUCHUNGSSL;;;OPSTEUERSL;;BELEGLINK".
                if (faktoren.Aufbereitung_Buchungssatz == 0 || faktoren.Aufbereitung_Buchungssatz == 1)
                {
                    headerKomplett.Append(Dlm);
                    headerKomplett.Append(Dlm);
                    headerKomplett.Append("OPSTEUERSL" + Dlm);
                    headerKomplett.Append(Dlm);
                }
                else if (faktoren.Aufbereitung_Buchungssatz == 2)
                {
                    // With value 2 all four positions are named.
                    headerKomplett.Append("BUCHSTEUERSL" + Dlm);
                    headerKomplett.Append("MOSSEULAND_ISO" + Dlm);
                    headerKomplett.Append("OPSTEUERSL" + Dlm);
                    headerKomplett.Append("LEISTUNGSDATUM" + Dlm);
                }
            }
            else if (faktoren.ProviderName.ToLower() == "cao" || faktoren.ProviderName.ToLower() == "bauav")
            {
                // The first two positions are named and the last two stay empty.
                headerKomplett.Append("BUCHSTEUERSL" + Dlm);
                headerKomplett.Append("MOSSEULAND_ISO" + Dlm);
                headerKomplett.Append(Dlm);
                headerKomplett.Append(Dlm);
            }
            else if (faktoren.ProviderName.ToLower() == "hmd")
            {
                // Three named positions and an empty fourth.
                headerKomplett.Append("BUCHSTEUERSL" + Dlm);
                headerKomplett.Append("MOSSEULAND_ISO" + Dlm);
                headerKomplett.Append("OPSTEUERSL" + Dlm);
                headerKomplett.Append(Dlm);
            }
            else
            {
                // For any other provider all four positions stay unnamed, giving
                // "BUCHUNGSSL;;;;;BELEGLINK".
                headerKomplett.Append(Dlm);
                headerKomplett.Append(Dlm);
                headerKomplett.Append(Dlm);
                headerKomplett.Append(Dlm);
            }
            headerKomplett.Append("BELEGLINK" + Dlm);
            headerKomplett.Append("BUCH_USTID" + Dlm);
            // Must stay in step with the free-field switch in the row writers, or every column
            // after BUCH_USTID shifts by five.
            if (faktoren.FreieFelderUebernehmen)
            {
                headerKomplett.Append("BU_FREIESFELD1" + Dlm);
                headerKomplett.Append("BU_FREIESFELD2" + Dlm);
                headerKomplett.Append("BU_FREIESFELD3" + Dlm);
                headerKomplett.Append("BU_FREIESFELD4" + Dlm);
                headerKomplett.Append("BU_FREIESFELD5" + Dlm);
            }
            // The four KOST fields end the B layout, after the optional free fields.
            headerKomplett.Append("KOST1" + Dlm);
            headerKomplett.Append("KOST2" + Dlm);
            headerKomplett.Append("GKOST1" + Dlm);
            headerKomplett.Append("GKOST2\r\n");
            // The header ends here, and the data rows follow on the next line.
            headerKomplett.Append("ENDKONFIGURATION");
            // Returns the builder itself. Callers pass it to WriteLine, which writes its text.
            return headerKomplett;
        }
        //---------------------------------------------------------------------
        public StringBuilder Header_Stammdaten()
        {
            // Builds the header for the master-data file in monthly mode, with the K, KA and UK
            // layouts but no B layout.
            StringBuilder headerStammdaten = new StringBuilder();
            string Dlm = ";";
            //------------------------------------------------------------------------------------
            // Stammdaten
            headerStammdaten.AppendLine("BEGINKONFIGURATION");
            // 1. Zeile
            headerStammdaten.Append("SATZARTTYP" + Dlm);
            headerStammdaten.Append("KONTO" + Dlm);
            headerStammdaten.Append("K\r\n");
            // Same K layout as in Header_AddisonKomplett, field for field.
            headerStammdaten.Append("K" + Dlm);
            headerStammdaten.Append("MANDANT" + Dlm);
            headerStammdaten.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerStammdaten.Append("KONTO" + Dlm);
            headerStammdaten.Append("KURZBEZ" + Dlm);
            headerStammdaten.Append("BEZEICHNUNG" + Dlm);
            headerStammdaten.Append("BEZEICHNUNG2" + Dlm);
            headerStammdaten.Append("BEZEICHNUNG3" + Dlm);
            headerStammdaten.Append("STRASSE" + Dlm);
            headerStammdaten.Append("PLZ" + Dlm);
            headerStammdaten.Append("ORT" + Dlm);
            headerStammdaten.Append("LAND" + Dlm);
            headerStammdaten.Append("PLZPOSTFACH" + Dlm);
            headerStammdaten.Append("POSTFACH" + Dlm);
            headerStammdaten.Append("ANREDE" + Dlm);
            headerStammdaten.Append("BRANCHE" + Dlm);
            headerStammdaten.Append("VERDICHTKONTO" + Dlm);
            headerStammdaten.Append("STEUERNUMMER" + Dlm);
            headerStammdaten.Append("USTID" + Dlm);
            headerStammdaten.Append("TELEFON1" + Dlm);
            headerStammdaten.Append("TELEFON2" + Dlm);
            headerStammdaten.Append("TELEFAX" + Dlm);
            headerStammdaten.Append("MOBIL" + Dlm);
            headerStammdaten.Append("EMAIL" + Dlm);
            headerStammdaten.Append("WEBADRESSE" + Dlm);
            headerStammdaten.Append("KUNDENNUMMER" + Dlm);
            headerStammdaten.Append("BLZ1" + Dlm);
            headerStammdaten.Append("BANKKONTO1" + Dlm);
            headerStammdaten.Append("IBAN1" + Dlm);
            headerStammdaten.Append("SWIFT1" + Dlm);
            headerStammdaten.Append("ABWIN1" + Dlm);
            headerStammdaten.Append("BLZ2" + Dlm);
            headerStammdaten.Append("BANKKONTO2" + Dlm);
            headerStammdaten.Append("IBAN2" + Dlm);
            headerStammdaten.Append("SWIFT2" + Dlm);
            headerStammdaten.Append("ABWIN2" + Dlm);
            headerStammdaten.Append("BLZ3" + Dlm);
            headerStammdaten.Append("BANKKONTO3" + Dlm);
            headerStammdaten.Append("IBAN3" + Dlm);
            headerStammdaten.Append("SWIFT3" + Dlm);
            headerStammdaten.Append("ABWIN3\r\n");
            //2. Zeile
            headerStammdaten.Append("SATZARTTYP" + Dlm);
            headerStammdaten.Append("KONTO" + Dlm);
            headerStammdaten.Append("KA\r\n");
            headerStammdaten.Append("KA" + Dlm);
            headerStammdaten.Append("MANDANT" + Dlm);
            headerStammdaten.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerStammdaten.Append("KONTO" + Dlm);
            headerStammdaten.Append("KONTENART" + Dlm);
            headerStammdaten.Append("KURZBEZ" + Dlm);
            headerStammdaten.Append("BEZEICHNUNG\r\n");
            //3. Zeile
            headerStammdaten.Append("SATZARTTYP" + Dlm);
            headerStammdaten.Append("UNTERKONTO" + Dlm);
            headerStammdaten.Append("UK\r\n");
            headerStammdaten.Append("UK" + Dlm);
            headerStammdaten.Append("MANDANT" + Dlm);
            headerStammdaten.Append("BUCHUNGSDATUMTAG" + Dlm);
            headerStammdaten.Append("KONTO" + Dlm);
            headerStammdaten.Append("UKTO_KONTONR" + Dlm);
            headerStammdaten.Append("UKTO_KONTOBEZEICHNUNG\r\n");
            // With no B layout declared here, dtb_Stammdaten.csv carries only master-data rows.
            headerStammdaten.Append("ENDKONFIGURATION");
            return headerStammdaten;
        }

        //---------------------------------------------------------------------
        // Erstellt einen Addison Konfigurationskopf für Buchungen
        public StringBuilder Header_Buchungen(Faktoren faktoren)
        {
            // Builds the header repeated in each monthly posting file, framed by its own
            // BEGINKONFIGURATION and ENDKONFIGURATION. The B layout is shaped by the provider
            // name, Aufbereitung_Buchungssatz and FreieFelderUebernehmen.
            StringBuilder Dateikopf = new StringBuilder();
            var Dlm = ";";
            Dateikopf.AppendLine("BEGINKONFIGURATION");

            Dateikopf.Append("SATZARTTYP" + Dlm);
            Dateikopf.Append("BUCHUNG" + Dlm);
            Dateikopf.Append("B\r\n");
            Dateikopf.Append("B" + Dlm);
            Dateikopf.Append("MANDANT" + Dlm);
            Dateikopf.Append("BUCHUNGSDATUMTAG" + Dlm);
            Dateikopf.Append("BUCHUNGSKREIS" + Dlm);
            Dateikopf.Append("KONTO" + Dlm);
            Dateikopf.Append("UKONTO_KONTO" + Dlm);
            Dateikopf.Append("BELEGNR" + Dlm);
            Dateikopf.Append("BELEGNR2" + Dlm);
            Dateikopf.Append("BELEGDATUM" + Dlm);
            Dateikopf.Append("BETRAG" + Dlm);
            // The provider list here must match the one in Header_AddisonKomplett, so that both
            // file modes declare the same columns.
            if (faktoren.ProviderName.ToLower() == "torderel"
                    || faktoren.ProviderName.ToLower() == "egecko"
                    || faktoren.ProviderName.ToLower() == "sage100"
                    || faktoren.ProviderName.ToLower() == "sageofficeline"
                    || faktoren.ProviderName.ToLower() == "sageclassicline"
                    || faktoren.ProviderName.ToLower() == "sagenewclassic")
            {
                Dateikopf.Append("WAEHRUNGSID" + Dlm);
                Dateikopf.Append("WKURS" + Dlm);
            }
            else
            {
                // Unlisted providers get two empty positions, as in the combined header.
                Dateikopf.Append(Dlm);
                Dateikopf.Append(Dlm);
            }
            Dateikopf.Append("GEGENKONTO" + Dlm);
            Dateikopf.Append("UKONTO_GKONTO" + Dlm);
            Dateikopf.Append("BUCHUNGSTEXT" + Dlm);
            Dateikopf.Append("BUCHUNGSSL" + Dlm);
            if (faktoren.ProviderName.ToLower() == "torderel" || faktoren.ProviderName.ToLower() == "sage100" || faktoren.ProviderName.ToLower() == "vectronkasse" || faktoren.ProviderName == "Vectron Kassensystem")
            {
                // Same split as in the combined header: 0 or 1 names only OPSTEUERSL, and 2 names
                // all four positions.
                if (faktoren.Aufbereitung_Buchungssatz == 0 || faktoren.Aufbereitung_Buchungssatz == 1)
                {
                    Dateikopf.Append(Dlm);
                    Dateikopf.Append(Dlm);
                    Dateikopf.Append("OPSTEUERSL" + Dlm);
                    Dateikopf.Append(Dlm);
                }
                else if (faktoren.Aufbereitung_Buchungssatz == 2)
                {
                    Dateikopf.Append("BUCHSTEUERSL" + Dlm);
                    Dateikopf.Append("MOSSEULAND_ISO" + Dlm);
                    Dateikopf.Append("OPSTEUERSL" + Dlm);
                    Dateikopf.Append("LEISTUNGSDATUM" + Dlm);
                }
            }
            else if (faktoren.ProviderName.ToLower() == "cao" || faktoren.ProviderName.ToLower() == "bauav")
            {
                // The first two positions are named and the last two stay empty.
                Dateikopf.Append("BUCHSTEUERSL" + Dlm);
                Dateikopf.Append("MOSSEULAND_ISO" + Dlm);
                Dateikopf.Append(Dlm);
                Dateikopf.Append(Dlm);
            }
            else if (faktoren.ProviderName.ToLower() == "hmd")
            {
                // Three named positions and an empty fourth.
                Dateikopf.Append("BUCHSTEUERSL" + Dlm);
                Dateikopf.Append("MOSSEULAND_ISO" + Dlm);
                Dateikopf.Append("OPSTEUERSL" + Dlm);
                Dateikopf.Append(Dlm);
            }
            else
            {
                // Any other provider leaves all four positions unnamed.
                Dateikopf.Append(Dlm);
                Dateikopf.Append(Dlm);
                Dateikopf.Append(Dlm);
                Dateikopf.Append(Dlm);
            }
            Dateikopf.Append("BELEGLINK" + Dlm);
            Dateikopf.Append("BUCH_USTID" + Dlm);
            // Reads the same flag as the monthly row writer, so the header and the rows both have
            // 31 fields or both have 26.
            if (faktoren.FreieFelderUebernehmen)
            {
                Dateikopf.Append("BU_FREIESFELD1" + Dlm);
                Dateikopf.Append("BU_FREIESFELD2" + Dlm);
                Dateikopf.Append("BU_FREIESFELD3" + Dlm);
                Dateikopf.Append("BU_FREIESFELD4" + Dlm);
                Dateikopf.Append("BU_FREIESFELD5" + Dlm);
            }
            Dateikopf.Append("KOST1" + Dlm);
            Dateikopf.Append("KOST2" + Dlm);
            Dateikopf.Append("GKOST1" + Dlm);
            Dateikopf.Append("GKOST2\r\n");
            // The end marker has no line break. WriteLine in Aufteilen_Buchungen adds it before
            // the first posting.
            Dateikopf.Append("ENDKONFIGURATION");
            return Dateikopf;
        }
        //---------------------------------------------------------------------
        // Erstellt die Parameter für den Datenkonverter
        public StringBuilder DatenkonverterCfg(Faktoren faktoren)
        {
            // Builds the parameter file as bracketed sections of key=value lines, each ending in
            // \r\n.
            StringBuilder Dateikopf = new StringBuilder();
            // [Ausgabe] carries a single setting, followed by an empty line before the next
            // section.
            Dateikopf.Append("[Ausgabe]\r\n");
            Dateikopf.Append("Warnungen=1\r\n");
            Dateikopf.Append("\r\n");
            Dateikopf.Append("[Optionen]\r\n");
            // [Optionen] is written without entries.
            Dateikopf.Append("\r\n");
            Dateikopf.Append("[FORMAT]\r\n");
            Dateikopf.Append("ASCII=0\r\n");
            // The separator matches the ";" delimiter used in every data file, so a change to Dlm
            // must be carried over here.
            Dateikopf.Append("SEPARATOR=;\r\n");
            Dateikopf.Append("BETRAG_ENGLISCH=0\r\n");

            // The option for importing postings as fixed is only written when Fixierung is set.
            if (faktoren.Fixierung)
            {
                Dateikopf.Append("ImportBuchungenFixed=1\r\n");
            }

            // The link transformation is only added when the document option equals 1 and at least
            // one document exists. This line has no line break, which is harmless only because it
            // is the last entry.
            if (faktoren.Dokumente_SBA == 1 && faktoren.Anzahl_Belege_Alle > 0)
            {
                Dateikopf.Append("BelegLinkTransformationType=2");
            }
            // Returned as a builder. DoExport writes it with WriteLine, which adds the final line
            // break.
            return Dateikopf;

        }
        //---------------------------------------------------------------------
    }
}
