/*
 * Exports the booking rows of creditor account sheets from a Fibu client through COM objects,
 * either collected in a list or appended straight to a delimited file. GetKontenblattKreditoren
 * walks the creditor accounts of the fiscal year found for JahrVon, skips accounts outside the
 * optional number range or listed in the skip dictionary, loads each account's bookings for
 * PeriodeVon to PeriodeBis and hands every row to KontenblattNormalKreditoren. That method copies
 * the current row into a new instance, normalising dates, texts and the origin code, and adds it
 * to the shared result list; for direct output it then writes it out at once and clears the list.
 * AusgabeHeader and AusgabeAddison turn an instance into a header line and a data line with the
 * same column order. Faktoren carries the options and the running row count across all of these
 * calls.
 */
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One instance is one booking row of a creditor account sheet; GetKontenblattKreditoren,
    /// called on any instance, creates the row instances and does not touch the fields of the
    /// instance it runs on.
    /// </summary>
    public class AddKontenKreditoren : IDataItem, IAddKonten
    {
        public int ABGESTIMMT { get; set; }
        public int Mandant { get; set; }
        public string KONTO { get; set; }
        public int BUCHUNGSKREIS { get; set; }
        public string BUCHUNGSSL { get; set; }
        public DateTime BELEGDATUM { get; set; }
        public string BELEGNR { get; set; }
        public string BUCHSTEUERSL { get; set; }
        public string GEGENKONTO { get; set; }
        public double BETRAG { get; set; }
        public string BUCHUNGSTEXT { get; set; }
        public string KOST1 { get; set; }
        public string KOST2 { get; set; }
        public decimal KOSTMENGE { get; set; }
        public string BELEGNR2 { get; set; }
        public string Periode { get; set; }
        public DateTime ErfassungsDatum { get; set; }
        /// <summary>
        /// UktoKONTO, HERKUNFT and HerkunftText can only be set inside this class, in
        /// KontenblattNormalKreditoren, and stay empty on an instance built any other way.
        /// </summary>
        public string UktoKONTO { get; private set; } = string.Empty;
        public string HERKUNFT { get; private set; } = string.Empty;
        public string HerkunftText { get; private set; } = string.Empty;
        public DateTime AenderungsDatum { get; set; }
        public string ErfasstVon { get; set; } = string.Empty;
        public string GeaendertVon { get; set; } = string.Empty;
        public string FALLART_13b { get; set; }
        public int BuchungsJahr { get; set; }
        public int BuchungsMonat { get; set; }
        public int JournalSeite { get; set; }
        public DateTime KOSTLEISTUNGSDATUM { get; set; }
        public string WAEHRUNGSID { get; set; }
        public string WaehrungKuerzel { get; set; }
        public string WKURS { get; set; }
        public decimal TransaktionsBetrag { get; set; }
        public string VORANMELDUNGSZEITRAUM { get; set; }
        public DateTime LEISTUNGSDATUM { get; set; }
        public string BELEGLINK { get; set; }
        /// <summary>
        /// The free fields and m_BuchungsId start empty, so AusgabeAddison writes an empty column
        /// for each one that is never assigned instead of a null.
        /// </summary>
        public string BU_FREIESFELD1 { get; set; } = string.Empty;
        public string BU_FREIESFELD2 { get; set; } = string.Empty;
        public string BU_FREIESFELD3 { get; set; } = string.Empty;
        public string BU_FREIESFELD4 { get; set; } = string.Empty;
        public string BU_FREIESFELD5 { get; set; } = string.Empty;
        public string BU_FREIESFELD6 { get; set; } = string.Empty;
        public string BU_FREIESFELD7 { get; set; } = string.Empty;
        public string BU_FREIESFELD8 { get; set; } = string.Empty;
        public string BU_FREIESFELD9 { get; set; } = string.Empty;
        public string BU_FREIESFELD10 { get; set; } = string.Empty;
        public string BU_FREIESFELD11 { get; set; } = string.Empty;
        public string BU_FREIESFELD12 { get; set; } = string.Empty;
        public string BU_FREIESFELD13 { get; set; } = string.Empty;
        public string BU_FREIESFELD14 { get; set; } = string.Empty;
        public string BU_FREIESFELD15 { get; set; } = string.Empty;
        public string BU_FREIESFELD16 { get; set; } = string.Empty;
        public string BU_FREIESFELD17 { get; set; } = string.Empty;
        public string BU_FREIESFELD18 { get; set; } = string.Empty;
        public string BU_FREIESFELD19 { get; set; } = string.Empty;
        public string BU_FREIESFELD20 { get; set; } = string.Empty;
        public string m_BuchungsId { get; set; } = string.Empty;

        /// <summary>
        /// Returns the collected rows, but when direct output is on, each row is written and
        /// removed from the list as soon as it is built, so the list handed back then holds no
        /// rows.
        /// </summary>
        public List<IDataItem> GetKontenblattKreditoren(Steuerung steuerung, Addison.Connect.ABasic.AddBOManager addBOManager, Faktoren faktoren)
        {
            var returnList = new List<IDataItem>();
            var currentBasicMandant = addBOManager[faktoren.MandantNummer];
            var fibuProject = currentBasicMandant.GetFibuProject;
            // Zeitstempel is read once per call, so every row of this run lands in the same file
            // even if the export takes a while.
            var datum = Faktoren.Zeitstempel;
            var dateiEndung = ".csv";

            if (faktoren.OptExportTxt)
            {
                dateiEndung = ".txt";
            }

            var dateiDirektausgabe = string.Empty;

            // With MandantNummer 7, no timestamp and no txt option, the name comes out as
            // 7_Direkt_Kontenblatt_Kreditoren.csv; with the timestamp option the Zeitstempel value
            // is put in before the extension after an underscore.
            if (faktoren.OptTimestampYes)
            {
                dateiDirektausgabe = faktoren.MandantNummer + "_Direkt_Kontenblatt_Kreditoren" + "_" + datum + dateiEndung;
            }
            else
            {
                dateiDirektausgabe = faktoren.MandantNummer + "_Direkt_Kontenblatt_Kreditoren" + dateiEndung;
            }

            // If the client has no Fibu project, no account is read and the result stays empty,
            // yet the count below is still set to zero when OptDirektAusgabeNein is on.
            if (fibuProject != null)
            {
                var addFibuProject = new AddFibuProjectImp();
                addFibuProject.AttachMandantenNr(faktoren.MandantNummer);
                // The fiscal year is looked up from the month and year of JahrVon, so JahrBis
                // plays no part in choosing which accounts are read.
                var rwFibuWJ = addFibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                var rwKreditorkonten = rwFibuWJ.m_Kreditorkonten;
                // GetFirst and GetNext form a cursor over the creditor accounts; every path
                // through the loop body must end by moving it with GetNext, or the loop never
                // ends.
                var rwFibuKonto = rwKreditorkonten.GetFirst;

                while (rwFibuKonto != null)
                {
                    // Konten von und bis
                    if (faktoren.OptVonBisKreditoren)
                    {
                        // Convert.ToInt64 expects m_KontoNr to hold a whole number; text that does
                        // not parse makes it throw and ends the whole export. Both bounds are
                        // inclusive.
                        if (Convert.ToInt64(rwFibuKonto.m_KontoNr) < faktoren.KontenblattVonKreditoren || Convert.ToInt64(rwFibuKonto.m_KontoNr) > faktoren.KontenblattBisKreditoren)
                        {
                            // The skipped account's COM object is released before the cursor moves
                            // on, the same as at the end of a normal pass.
                            if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                            rwFibuKonto = rwKreditorkonten.GetNext;
                            continue;
                        }
                    }

                    if (faktoren.ChkSkipKontenblaetter)
                    {
                        // The lookup uses the account number text exactly as the COM object
                        // returns it, so the keys in dictSkipkonten must be written the same way.
                        if (steuerung.dictSkipkonten.ContainsKey(rwFibuKonto.m_KontoNr))
                        {
                            if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                            rwFibuKonto = rwKreditorkonten.GetNext;
                            continue;
                        }
                    }

                    // A fresh sheet and Buchungskreis tool are made for every account and released
                    // at the end of the pass, so no state from one account carries into the next.
                    var rwKontenblatt = new Addison.Connect.AFibu.RwKontenblatt();
                    var rwBuchungskreis = new Addison.Connect.AFibu.RwBuchungskreisTool();

                    // Every Buchungskreis from 1 to 31 is switched on in the tool, and the sheet
                    // takes the resulting combined value, so bookings are not filtered by
                    // Buchungskreis.
                    for (int buchungsKreis = 1; buchungsKreis <= 31; buchungsKreis++)
                    {
                        rwBuchungskreis.SetBuchungskreis(buchungsKreis, 1);
                    }

                    rwKontenblatt.SetBuchungskreis(rwBuchungskreis.m_Buchungskreis);
                    rwKontenblatt.LoadBuchungen(faktoren.MandantNummer, rwFibuKonto.m_KontoNr, faktoren.JahrVon, faktoren.PeriodeVon, faktoren.PeriodeBis);
                    var index = 0;

                    // ExpandVerdichtung is set after LoadBuchungen but before the first row is
                    // read by the indexer below.
                    if (faktoren.OptVerdichtExpandJa)
                    {
                        rwKontenblatt.ExpandVerdichtung = 1;
                    }
                    else
                    {
                        rwKontenblatt.ExpandVerdichtung = 0;
                    }

                    // The indexer moves the sheet to the row at index and returns 0 while that row
                    // exists. KontenblattNormalKreditoren then reads the fields of that current
                    // row, so the call must stay between the index and the increment.
                    while (rwKontenblatt[index] == 0)
                    {
                        KontenblattNormalKreditoren(rwKontenblatt, faktoren, returnList, dateiDirektausgabe);
                        index++;
                    }

                    // The COM objects are released in the order tool, sheet, account; the account
                    // is released only after its sheet is done, then the cursor advances.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwBuchungskreis)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwBuchungskreis);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwKontenblatt)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwKontenblatt);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                    rwFibuKonto = rwKreditorkonten.GetNext;
                }
            }

            // This count is only taken when direct output is off; in direct output mode
            // KontenblattNormalKreditoren increments the same counter once per written row
            // instead.
            if (faktoren.OptDirektAusgabeNein)
            {
                faktoren.AnzahlKontenblattKreditoren = returnList.Count;
            }

            return returnList;
        }

        /// <summary>
        /// Reads the row the sheet is currently on, so it must only be called after the indexer has
        /// moved to a row that exists. Its return value is the same object it added to list.
        /// </summary>
        private AddKontenKreditoren KontenblattNormalKreditoren(Addison.Connect.AFibu.RwKontenblatt rwKontenblatt, Faktoren faktoren, List<IDataItem> list, string DateiDirektausgabe)
        {
            var addKontenKreditoren = new AddKontenKreditoren();
            addKontenKreditoren.Mandant = faktoren.MandantNummer;
            addKontenKreditoren.KONTO = rwKontenblatt.m_Konto;
            addKontenKreditoren.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            addKontenKreditoren.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;
            addKontenKreditoren.BELEGDATUM = rwKontenblatt.m_BelegDatum;

            // Dates in year 1753 or earlier count as unset and are replaced by the fixed
            // placeholder 30.12.1899, built from its parts, so it does not depend on the current
            // culture.
            if (addKontenKreditoren.BELEGDATUM.Year <= 1753)
            {
                addKontenKreditoren.BELEGDATUM = new DateTime(1899, 12, 30);
            }

            // TrimStart with an empty character array removes leading white space only, so padded
            // document numbers lose their left padding while trailing characters stay.
            addKontenKreditoren.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart(System.Array.Empty<char>());
            addKontenKreditoren.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            addKontenKreditoren.GEGENKONTO = rwKontenblatt.m_Gegenkonto;
            addKontenKreditoren.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);

            // When the option is on, semicolons are swapped for ReplaceCharBuchungstext; line
            // breaks are always turned into spaces so a booking text never splits a row across
            // lines.
            if (faktoren.ChkSemikolonBuchungstext)
            {
                // With ReplaceCharBuchungstext set to a comma, a text of A;B followed by CR LF and
                // C becomes A,B then two spaces then C, because CR and LF are each replaced by one
                // space.
                addKontenKreditoren.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");

                // The cap of 255 characters is applied after the replacements, so a replacement
                // string longer than one character can push text past the cap and get it cut off.
                if (addKontenKreditoren.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenKreditoren.BUCHUNGSTEXT = addKontenKreditoren.BUCHUNGSTEXT.Substring(0, 255);
                }
            }
            else
            {
                addKontenKreditoren.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");

                if (addKontenKreditoren.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenKreditoren.BUCHUNGSTEXT = addKontenKreditoren.BUCHUNGSTEXT.Substring(0, 255);
                }
            }

            addKontenKreditoren.KOST1 = rwKontenblatt.m_Kost1;
            addKontenKreditoren.KOST2 = rwKontenblatt.m_Kost2;
            addKontenKreditoren.KOSTMENGE = rwKontenblatt.m_Menge;
            addKontenKreditoren.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart(System.Array.Empty<char>());
            string periode;
            // The period is cut from the formatted booking date: in dd.MM.yyyy the characters from
            // index 3 for seven characters are MM.yyyy, so Periode holds month and four-digit year
            // with a dot between.
            periode = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            addKontenKreditoren.Periode = periode.Substring(3, 7);
            addKontenKreditoren.ErfassungsDatum = rwKontenblatt.m_Erfassungsdatum;

            if (addKontenKreditoren.ErfassungsDatum.Year <= 1753)
            {
                addKontenKreditoren.ErfassungsDatum = new DateTime(1899, 12, 30);
            }

            // When the COM value is null the property keeps its empty default, so these user
            // columns never print a null.
            if (rwKontenblatt.m_ErfasstVon != null)
            {
                addKontenKreditoren.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }

            addKontenKreditoren.AenderungsDatum = rwKontenblatt.m_GeaendertAm;

            if (addKontenKreditoren.AenderungsDatum.Year <= 1753)
            {
                addKontenKreditoren.AenderungsDatum = new DateTime(1899, 12, 30);
            }

            if (rwKontenblatt.m_GeaendertVon != null)
            {
                addKontenKreditoren.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }

            addKontenKreditoren.FALLART_13b = rwKontenblatt.m_13bFallart;
            addKontenKreditoren.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            addKontenKreditoren.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            addKontenKreditoren.JournalSeite = rwKontenblatt.m_JournalSeite;
            addKontenKreditoren.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;

            if (addKontenKreditoren.KOSTLEISTUNGSDATUM.Year <= 1753)
            {
                addKontenKreditoren.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }

            addKontenKreditoren.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            addKontenKreditoren.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            // The exchange rate is turned to text with the current culture, so its decimal
            // separator depends on the machine running the export.
            addKontenKreditoren.WKURS = rwKontenblatt.m_Kurs.ToString();
            addKontenKreditoren.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            // The date is formatted first and the placeholder text is then removed, so a period
            // that carries the placeholder date ends up as an empty string instead of a date.
            addKontenKreditoren.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            addKontenKreditoren.VORANMELDUNGSZEITRAUM = addKontenKreditoren.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);
            addKontenKreditoren.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;

            if (addKontenKreditoren.LEISTUNGSDATUM.Year <= 1753)
            {
                addKontenKreditoren.LEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }

            addKontenKreditoren.BELEGLINK = rwKontenblatt.m_BelegLink;
            addKontenKreditoren.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            addKontenKreditoren.UktoKONTO = rwKontenblatt.m_FilialNr;
            addKontenKreditoren.HERKUNFT = rwKontenblatt.m_Herkunft;

            // Only the part before the first semicolon is kept as the origin code, so a value of
            // 2;extra becomes 2; null or empty becomes an empty string.
            if (!string.IsNullOrEmpty(addKontenKreditoren.HERKUNFT))
            {
                if (addKontenKreditoren.HERKUNFT.Contains(";"))
                {
                    string[] herkunftsplit = addKontenKreditoren.HERKUNFT.Split(';');
                    addKontenKreditoren.HERKUNFT = herkunftsplit[0];
                }
            }
            else
            {
                addKontenKreditoren.HERKUNFT = string.Empty;
            }

            // The code is matched as text against 0 to 12; an empty code or any other value, such
            // as 13 or a code with spaces around it, gets the label Unbekannt.
            switch (addKontenKreditoren.HERKUNFT)
            {
                case "0":

                    addKontenKreditoren.HerkunftText = "Undefiniert";

                    break;
                case "1":

                    addKontenKreditoren.HerkunftText = "Erfassung";

                    break;
                case "2":

                    addKontenKreditoren.HerkunftText = "Import";

                    break;
                case "3":

                    addKontenKreditoren.HerkunftText = "TopBank";

                    break;
                case "4":

                    addKontenKreditoren.HerkunftText = "Automatik";

                    break;
                case "5":

                    addKontenKreditoren.HerkunftText = "SBA";

                    break;
                case "6":

                    addKontenKreditoren.HerkunftText = "Rechnungseingangsbuch";

                    break;
                case "7":

                    addKontenKreditoren.HerkunftText = "Anlagenbuchhaltung";

                    break;
                case "8":

                    addKontenKreditoren.HerkunftText = "Kanzlei";

                    break;
                case "9":

                    addKontenKreditoren.HerkunftText = "Lohn";

                    break;
                case "10":

                    addKontenKreditoren.HerkunftText = "ADDISON SMART Connect";

                    break;
                case "11":

                    addKontenKreditoren.HerkunftText = "Dauerbuchen";

                    break;
                case "12":

                    addKontenKreditoren.HerkunftText = "Zahlungsverkehr automatisch";

                    break;
                default:
                    addKontenKreditoren.HerkunftText = "Unbekannt";
                    break;
            }

            // The shared helper from AddKontenSachkonten gets the filled row before it is added to
            // the list, so anything it sets is part of both the list entry and a direct output
            // line.
            AddKontenSachkonten.FillBuchungInfo(rwKontenblatt, faktoren, addKontenKreditoren);

            // In direct output mode this list holds only this row by now, because every earlier
            // call cleared it after writing.
            list.Add(addKontenKreditoren);

            // Direkt Ausgabe
            if (faktoren.OptDirektAusgabeJa)
            {
                // The folder is PathExport, then the client number, then JahrVon and JahrBis as
                // culture-dependent short dates joined by a hyphen; it is made on first use.
                var pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                if (!Directory.Exists(pfad))
                {
                    Directory.CreateDirectory(pfad);
                }

                var exportList = new List<string>();
                // The list holds the row just added, so first is that row and is never null here.
                var first = list.FirstOrDefault();

                // The header line is written only when the file does not exist yet, so the first
                // row of a new file gets a header and later rows, including those of later runs
                // with the same file name, are appended below it.
                if (!File.Exists(Path.Combine(pfad, DateiDirektausgabe)))
                {
                    exportList.Add(first.AusgabeHeader(faktoren).ToString());
                }

                foreach (IDataItem item in list)
                {
                    exportList.Add(item.AusgabeAddison(faktoren).ToString());
                }

                // Lines are appended with the system's default ANSI code page, so the file is not
                // UTF-8 and characters outside that code page may not survive.
                File.AppendAllLines(Path.Combine(pfad, DateiDirektausgabe), exportList.ToArray(), Encoding.Default);
                list.Clear();
                exportList.Clear();
                // In direct output mode the counter grows by one per written row, since the final
                // count in GetKontenblattKreditoren is taken only when OptDirektAusgabeNein is
                // set.
                faktoren.AnzahlKontenblattKreditoren += 1;
            }

            return addKontenKreditoren;
        }

        /// <summary>
        /// Gives the name part used for this export type, with a leading underscore so it can be
        /// joined straight after a client number.
        /// </summary>
        public string ExportName()
        {
            return "_Kontenblatt_Kreditoren";
        }

        /// <summary>
        /// The column names must stay in the same order as the values in AusgabeAddison; every name
        /// is followed by the delimiter, so the line ends with one, as data lines do.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            var row = new StringBuilder();
            row.Append("Mandant" + faktoren.Delimiter);
            // Wirtschaftsjahr and Exportdatum are not properties of the row; AusgabeAddison fills
            // them from Faktoren and the clock.
            row.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            row.Append("Exportdatum" + faktoren.Delimiter);
            row.Append("KONTO" + faktoren.Delimiter);
            row.Append("BUCHUNGSKREIS" + faktoren.Delimiter);
            row.Append("BUCHUNGSSL" + faktoren.Delimiter);
            row.Append("BELEGDATUM" + faktoren.Delimiter);
            row.Append("BELEGNR" + faktoren.Delimiter);
            row.Append("BUCHSTEUERSL" + faktoren.Delimiter);
            row.Append("GEGENKONTO" + faktoren.Delimiter);
            row.Append("BETRAG" + faktoren.Delimiter);
            row.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            row.Append("KOST1" + faktoren.Delimiter);
            row.Append("KOST2" + faktoren.Delimiter);
            row.Append("KOSTMENGE" + faktoren.Delimiter);
            row.Append("BELEGNR2" + faktoren.Delimiter);
            row.Append("Periode" + faktoren.Delimiter);
            row.Append("ErfassungsDatum" + faktoren.Delimiter);
            row.Append("ErfasstVon" + faktoren.Delimiter);
            row.Append("AenderungsDatum" + faktoren.Delimiter);
            row.Append("GeaendertVon" + faktoren.Delimiter);
            row.Append("FALLART_13b" + faktoren.Delimiter);
            row.Append("BuchungsJahr" + faktoren.Delimiter);
            row.Append("BuchungsMonat" + faktoren.Delimiter);
            row.Append("JournalSeite" + faktoren.Delimiter);
            row.Append("KOSTLEISTUNGSDATUM" + faktoren.Delimiter);
            row.Append("WAEHRUNGSID" + faktoren.Delimiter);
            row.Append("WaehrungKuerzel" + faktoren.Delimiter);
            row.Append("WKURS" + faktoren.Delimiter);
            row.Append("TransaktionsBetrag" + faktoren.Delimiter);
            row.Append("VORANMELDUNGSZEITRAUM" + faktoren.Delimiter);
            row.Append("LEISTUNGSDATUM" + faktoren.Delimiter);
            row.Append("BELEGLINK" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD1" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD2" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD3" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD4" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD5" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD6" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD7" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD8" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD9" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD10" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD11" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD12" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD13" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD14" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD15" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD16" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD17" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD18" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD19" + faktoren.Delimiter);
            row.Append("BU_FREIESFELD20" + faktoren.Delimiter);
            row.Append("m_BuchungsId" + faktoren.Delimiter);
            // WirtschaftsjahrAnfang and WirtschaftsjahrEnde come after m_BuchungsId here and must
            // stay in that place, matching the values written from JahrVon and JahrBis.
            row.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            row.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);
            row.Append("UktoKONTO" + faktoren.Delimiter);
            row.Append("ABGESTIMMT" + faktoren.Delimiter);
            row.Append("HERKUNFT" + faktoren.Delimiter);
            row.Append("HerkunftText" + faktoren.Delimiter);
            return row.ToString();
        }

        /// <summary>
        /// Builds one data line in header order; dates and numbers go through string interpolation,
        /// so their format follows the current culture.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            var row = new StringBuilder();
            row.Append($"{Mandant}{faktoren.Delimiter}");
            row.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // The export date is taken when each line is built, so rows written during one run can
            // show different times.
            row.Append($"{DateTime.Now}{faktoren.Delimiter}");
            row.Append(KONTO + faktoren.Delimiter);
            row.Append($"{BUCHUNGSKREIS}{faktoren.Delimiter}");
            row.Append(BUCHUNGSSL + faktoren.Delimiter);
            // The placeholder for an unset date is printed like any other date, with its time
            // part, since the DateTime is written without a format.
            row.Append($"{BELEGDATUM}{faktoren.Delimiter}");
            row.Append(BELEGNR + faktoren.Delimiter);
            row.Append(BUCHSTEUERSL + faktoren.Delimiter);
            row.Append(GEGENKONTO + faktoren.Delimiter);
            row.Append($"{BETRAG}{faktoren.Delimiter}");
            row.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            row.Append(KOST1 + faktoren.Delimiter);
            row.Append(KOST2 + faktoren.Delimiter);
            row.Append($"{KOSTMENGE}{faktoren.Delimiter}");
            row.Append(BELEGNR2 + faktoren.Delimiter);
            row.Append(Periode + faktoren.Delimiter);
            row.Append($"{ErfassungsDatum}{faktoren.Delimiter}");
            row.Append(ErfasstVon + faktoren.Delimiter);
            row.Append($"{AenderungsDatum}{faktoren.Delimiter}");
            row.Append(GeaendertVon + faktoren.Delimiter);
            row.Append(FALLART_13b + faktoren.Delimiter);
            row.Append($"{BuchungsJahr}{faktoren.Delimiter}");
            row.Append($"{BuchungsMonat}{faktoren.Delimiter}");
            row.Append($"{JournalSeite}{faktoren.Delimiter}");
            row.Append($"{KOSTLEISTUNGSDATUM}{faktoren.Delimiter}");
            row.Append(WAEHRUNGSID + faktoren.Delimiter);
            row.Append(WaehrungKuerzel + faktoren.Delimiter);
            row.Append(WKURS + faktoren.Delimiter);
            row.Append($"{TransaktionsBetrag}{faktoren.Delimiter}");
            row.Append(VORANMELDUNGSZEITRAUM + faktoren.Delimiter);
            row.Append($"{LEISTUNGSDATUM}{faktoren.Delimiter}");
            row.Append(BELEGLINK + faktoren.Delimiter);
            row.Append(BU_FREIESFELD1 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD2 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD3 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD4 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD5 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD6 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD7 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD8 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD9 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD10 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD11 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD12 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD13 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD14 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD15 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD16 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD17 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD18 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD19 + faktoren.Delimiter);
            row.Append(BU_FREIESFELD20 + faktoren.Delimiter);
            row.Append(m_BuchungsId + faktoren.Delimiter);
            // Unlike the Wirtschaftsjahr column, these two are written as full DateTime values
            // including the time part.
            row.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            row.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");
            row.Append(UktoKONTO + faktoren.Delimiter);
            row.Append($"{ABGESTIMMT}{faktoren.Delimiter}");
            row.Append(HERKUNFT + faktoren.Delimiter);
            // HerkunftText is the last column and still gets a trailing delimiter, matching the
            // header line.
            row.Append(HerkunftText + faktoren.Delimiter);
            return row.ToString();
        }
    }
}
