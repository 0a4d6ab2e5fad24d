/*
 * Exports the booking lines of debtor account sheets from an Addison accounting client as
 * delimited text. GetKontenblattDebitoren walks the debtor accounts of the fiscal year found from
 * faktoren.JahrVon and skips accounts outside an optional number range or listed in
 * steuerung.dictSkipkonten. For each remaining account it loads the bookings into a fresh
 * RwKontenblatt and hands each row to KontenblattNormalDebitoren, which copies the row into a new
 * AddKontenDebitoren, normalises dates, text and origin codes, and adds the item to a shared list.
 * In direct output mode each item is appended to a file at once and the list is emptied; otherwise
 * the list gathers every item and is returned. AusgabeHeader and AusgabeAddison turn items into a
 * header line and data lines with the same column order.
 */
using System;
using System.Collections.Generic;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One instance does two jobs: it runs the export through GetKontenblattDebitoren, and each
    /// booking row becomes its own new instance holding that row's values. Those values are read
    /// back by AusgabeAddison when lines are written.
    /// </summary>
    public class AddKontenDebitoren : IDataItem, IAddKonten
    {
        /// <summary>
        /// Filled from the sheet's m_FilialNr, not from m_Konto; it is written near the end of each
        /// line.
        /// </summary>
        public string UktoKONTO { get; private set; } = string.Empty;
        /// <summary>
        /// Holds only the part before the first semicolon of the sheet's m_Herkunft value.
        /// HerkunftText is derived from this value.
        /// </summary>
        public string HERKUNFT { get; private set; } = string.Empty;
        public string HerkunftText { get; private set; } = string.Empty;
        /// <summary>
        /// ErfasstVon and GeaendertVon are only overwritten when the sheet value is not null, so a
        /// missing value is written as an empty string.
        /// </summary>
        public string ErfasstVon { get; private set; } = string.Empty;
        public string GeaendertVon { get; private set; } = string.Empty;
        public int ABGESTIMMT { get; private set; }
        /// <summary>
        /// BU_FREIESFELD1 to BU_FREIESFELD20 and m_BuchungsId have public setters and are not
        /// assigned in this class. They start as empty strings and are written as columns in
        /// AusgabeAddison.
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
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public int BUCHUNGSKREIS { get; private set; }
        public string BUCHUNGSSL { get; private set; }
        public DateTime BELEGDATUM { get; private set; }
        public string BELEGNR { get; private set; }
        public string BUCHSTEUERSL { get; private set; }
        public string GEGENKONTO { get; private set; }
        public double BETRAG { get; private set; }
        public string BUCHUNGSTEXT { get; private set; }
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }

        /// <summary>
        /// KOSTMENGE and TransaktionsBetrag are decimal, while BETRAG is converted to double. All
        /// three are formatted with the current culture when a line is built.
        /// </summary>
        public decimal KOSTMENGE { get; private set; }
        public string BELEGNR2 { get; private set; }
        /// <summary>
        /// Month and year of the booking date in MM.yyyy form, cut from a dd.MM.yyyy string.
        /// </summary>
        public string Periode { get; private set; }
        public DateTime ErfassungsDatum { get; private set; }

        public DateTime AenderungsDatum { get; private set; }

        public string FALLART_13b { get; private set; }
        public int BuchungsJahr { get; private set; }
        public int BuchungsMonat { get; private set; }

        public int JournalSeite { get; private set; }
        public DateTime KOSTLEISTUNGSDATUM { get; private set; }

        public string WAEHRUNGSID { get; private set; }
        public string WaehrungKuerzel { get; private set; }
        public string WKURS { get; private set; }

        public decimal TransaktionsBetrag { get; private set; }

        /// <summary>
        /// Kept as a dd.MM.yyyy string rather than a DateTime, so an empty placeholder date can be
        /// blanked out completely.
        /// </summary>
        public string VORANMELDUNGSZEITRAUM { get; private set; }
        public DateTime LEISTUNGSDATUM { get; private set; }
        public string BELEGLINK { get; private set; }

        /// <summary>
        /// Returns the collected items, but in direct output mode every item is written and removed
        /// from the list as soon as it is built, so the list returned is empty. If FibuProject is
        /// null no account is read at all, and the result is an empty list.
        /// </summary>
        public List<IDataItem> GetKontenblattDebitoren(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> listAddKontenDebitoren = new List<IDataItem>();

            #region Addison creating COM Object

            IAddMandant mandantObjectNew;
            AddProject FibuProject;
            AddFibuProjectImp FibuProjectImp;
            RwKontenblatt RwKontenblatt = new RwKontenblatt();
            RwDebitorkonten rwDebitorkonten = new RwDebitorkonten();
            RwFibuKonto rwFibuKonto = new RwFibuKonto();
            RwFibuWJ rwfibu = new RwFibuWJ();
            RwBuchungskreisTool RwBuchungskreisTool = new RwBuchungskreisTool();
            // The client object is looked up by MandantNummer and is only used to test whether a
            // Fibu project exists. The bookings themselves are read through a separate
            // AddFibuProjectImp attached to the same client number.
            mandantObjectNew = addBOManager[faktoren.MandantNummer];
            FibuProject = mandantObjectNew.GetFibuProject;

            #endregion

            // The timestamp uses the current culture's date format with colons, spaces and
            // slashes replaced, so the file name varies by system locale.
            String timestamp = Faktoren.Zeitstempel;
            // The extension only changes the file name. The content is the same delimited format
            // either way.
            String suffix = ".csv";
            if (faktoren.OptExportTxt) { suffix = ".txt"; }
            // With the timestamp option off, the name is fixed for each client, so later runs
            // append to the same file.
            String DateiDirektausgabe = string.Empty;
            if (faktoren.OptTimestampYes)
            {
                DateiDirektausgabe = faktoren.MandantNummer + "_Direkt_Kontenblatt_Debitoren" + "_" + timestamp + suffix;
            }
            else
            {
                DateiDirektausgabe = faktoren.MandantNummer + "_Direkt_Kontenblatt_Debitoren" + suffix;
            }
            if (FibuProject != null)
            {
                // AttachMandantNr
                FibuProjectImp = new AddFibuProjectImp();
                FibuProjectImp.AttachMandantenNr(faktoren.MandantNummer);
                // The fiscal year is searched by the month and year of JahrVon, and its debtor
                // accounts collection drives the loop below. The objects created above for rwfibu
                // and rwDebitorkonten are replaced by these results.
                rwfibu = FibuProjectImp.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                rwDebitorkonten = rwfibu.m_Debitorkonten;

                #region *** DebitorenKonten ***

                // GetFirst and GetNext return null once no account is left, which ends the loop.
                rwFibuKonto = rwDebitorkonten.GetFirst;

                while (rwFibuKonto != null)
                {
                    #region *** NEU *** mit Auswertungsoption Sachkontenauszug / Debitorensaldo

                    // *** Option Konten von, Konten bis ***

                    if (faktoren.OptVonBisDebitoren)
                    {
                        // The bounds are inclusive, so an account equal to the lower or upper
                        // limit is exported. The account number must parse as a 64-bit integer;
                        // otherwise Convert.ToInt64 throws and the export stops.
                        if ((Convert.ToInt64(rwFibuKonto.m_KontoNr) < faktoren.KontenblattVonDebitoren) || (Convert.ToInt64(rwFibuKonto.m_KontoNr) > faktoren.KontenblattBisDebitoren))
                        {
                            // The COM wrapper of the current account is released before the next
                            // one is fetched. GetNext is called on the collection, not on the
                            // released object, and it runs even when the object is not a COM
                            // object, because it follows the if statement on the same line.
                            if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto); rwFibuKonto = rwDebitorkonten.GetNext;
                            continue;
                        }
                    }

                    // *** Option MIT Auswertungsoption Sachkontenauszug / Sachkontensaldo ***

                    if (faktoren.ChkSkipKontenblaetter)
                    {
                        // The skip list is matched by exact account number string.
                        if (steuerung.dictSkipkonten.ContainsKey(rwFibuKonto.m_KontoNr))
                        {
                            if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto); rwFibuKonto = rwDebitorkonten.GetNext;
                            continue;
                        }
                    }
                    #endregion

                    // The sheet and the booking circle tool from the previous account are released
                    // and rebuilt for every account, so no bookings or settings carry over between
                    // accounts.
                    if (Marshal.IsComObject(RwKontenblatt)) Marshal.ReleaseComObject(RwKontenblatt);
                    RwKontenblatt = new RwKontenblatt();

                    if (Marshal.IsComObject(RwBuchungskreisTool)) Marshal.ReleaseComObject(RwBuchungskreisTool);
                    RwBuchungskreisTool = new RwBuchungskreisTool();

                    // SetBuchungskreis(i, 1) is called for every index from 1 to 31, and the
                    // resulting m_Buchungskreis is passed to the sheet. This must happen before
                    // LoadBuchungen so the selection is in place when bookings load.
                    for (int i = 1; i <= 31; i++)
                    {
                        RwBuchungskreisTool.SetBuchungskreis(i, 1);
                    }
                    RwKontenblatt.SetBuchungskreis(RwBuchungskreisTool.m_Buchungskreis);

                    // Bookings are loaded for the current account within PeriodeVon to PeriodeBis
                    // of the fiscal year JahrVon.
                    RwKontenblatt.LoadBuchungen(faktoren.MandantNummer, rwFibuKonto.m_KontoNr, faktoren.JahrVon, faktoren.PeriodeVon, faktoren.PeriodeBis);
                    int iCounter = 0;
                    // ExpandVerdichtung is set after loading but before any row is indexed, so it
                    // takes effect for the rows read below.
                    if (faktoren.OptVerdichtExpandJa) { RwKontenblatt.ExpandVerdichtung = 1; }
                    else { RwKontenblatt.ExpandVerdichtung = 0; }
                    // Each index is tried in turn from 0, and the loop stops at the first index
                    // for which the indexer does not return 0. KontenblattNormalDebitoren reads
                    // the sheet's m_ fields after each indexer call, so the indexer call has to
                    // come first. The returned item is ignored here, because results travel
                    // through listAddKontenDebitoren.
                    while (RwKontenblatt[iCounter] == 0)
                    {
                        KontenblattNormalDebitoren(RwKontenblatt, faktoren, listAddKontenDebitoren, DateiDirektausgabe);
#pragma warning disable S1854 // Unused assignments should be removed
                        iCounter += 1;
#pragma warning restore S1854 // Unused assignments should be removed
                    }

                    if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto); rwFibuKonto = rwDebitorkonten.GetNext;
                }
                #endregion
            }

            #region  *** Schreiben des Exportobjektes ***
            // In list mode the count is the number of items gathered. In direct mode the count was
            // raised once for each written item inside KontenblattNormalDebitoren instead.
            if(faktoren.OptDirektAusgabeNein){ faktoren.AnzahlKontenblattDebitoren = listAddKontenDebitoren.Count; }
            #endregion

            return listAddKontenDebitoren;
        }

        /// <summary>
        /// Builds one item from the sheet row selected by the last indexer call and appends it to
        /// list. In direct mode it also writes everything in list to the output file and then
        /// empties the list.
        /// </summary>
        AddKontenDebitoren KontenblattNormalDebitoren(RwKontenblatt rwKontenblatt, Faktoren faktoren, List<IDataItem> list, String DateiDirektausgabe)
        {
            AddKontenDebitoren AddKontenDebitoren = new AddKontenDebitoren();

            AddKontenDebitoren.Mandant = faktoren.MandantNummer;
            AddKontenDebitoren.KONTO = rwKontenblatt.m_Konto;
            AddKontenDebitoren.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            AddKontenDebitoren.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;
            AddKontenDebitoren.BELEGDATUM = rwKontenblatt.m_BelegDatum;
            // Datum 30.12.1899 wenn Datum leer !!!
            if (!(AddKontenDebitoren.BELEGDATUM.Year > 1753))
            {
                // The value is built from its parts, so it does not depend on the current
                // culture.
                AddKontenDebitoren.BELEGDATUM = new DateTime(1899, 12, 30);
            }
            // TrimStart(null) strips leading white space only; trailing characters are kept.
            AddKontenDebitoren.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart(null);
            AddKontenDebitoren.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            AddKontenDebitoren.GEGENKONTO = rwKontenblatt.m_Gegenkonto;
            AddKontenDebitoren.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);

            // Semikolons im Buchungstext durch Ersatzzeichen ersetzen
            if (faktoren.ChkSemikolonBuchungstext)
            {
                // Line breaks are always turned into spaces so a text cannot split a line, and
                // each of \r and \n becomes its own space, so a CRLF pair yields two spaces.
                // Semicolons are replaced only when the option is set. The result is then cut to
                // at most 255 characters.
                AddKontenDebitoren.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                if (AddKontenDebitoren.BUCHUNGSTEXT.Length > 255) { AddKontenDebitoren.BUCHUNGSTEXT = AddKontenDebitoren.BUCHUNGSTEXT.Substring(0, 255);}
            }
            else
            {
                AddKontenDebitoren.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                if(AddKontenDebitoren.BUCHUNGSTEXT.Length > 255) { AddKontenDebitoren.BUCHUNGSTEXT = AddKontenDebitoren.BUCHUNGSTEXT.Substring(0, 255); }
            }
            AddKontenDebitoren.KOST1 = rwKontenblatt.m_Kost1;
            AddKontenDebitoren.KOST2 = rwKontenblatt.m_Kost2;
            AddKontenDebitoren.KOSTMENGE = rwKontenblatt.m_Menge;
            AddKontenDebitoren.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart(null);
            String strBuchungsdatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            // Substring(3, 7) skips "dd." and takes the seven characters "MM.yyyy". The format
            // string gives the exact length, so the cut fits every date with a four-digit year.
            AddKontenDebitoren.Periode = strBuchungsdatum.Substring(3, 7);
            AddKontenDebitoren.ErfassungsDatum = rwKontenblatt.m_Erfassungsdatum;
            // Datum 30.12.1899 wenn Datum leer !!!
            if (!(AddKontenDebitoren.ErfassungsDatum.Year > 1753))
            {
                AddKontenDebitoren.ErfassungsDatum = new DateTime(1899, 12, 30);
            }
            if (rwKontenblatt.m_ErfasstVon != null)
            {
                AddKontenDebitoren.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }
            AddKontenDebitoren.AenderungsDatum = rwKontenblatt.m_GeaendertAm;
            // Datum 30.12.1899 wenn Datum leer !!!
            if (!(AddKontenDebitoren.AenderungsDatum.Year > 1753))
            {
                AddKontenDebitoren.AenderungsDatum = new DateTime(1899, 12, 30);
            }
            if (rwKontenblatt.m_GeaendertVon != null)
            {
                AddKontenDebitoren.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }
            AddKontenDebitoren.FALLART_13b = rwKontenblatt.m_13bFallart;
            AddKontenDebitoren.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            AddKontenDebitoren.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            AddKontenDebitoren.JournalSeite = rwKontenblatt.m_JournalSeite;
            AddKontenDebitoren.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
            // Datum 30.12.1899 wenn Datum leer !!!
            if (!(AddKontenDebitoren.KOSTLEISTUNGSDATUM.Year > 1753))
            {
                AddKontenDebitoren.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }

            AddKontenDebitoren.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            AddKontenDebitoren.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            AddKontenDebitoren.WKURS = rwKontenblatt.m_Kurs.ToString();
            AddKontenDebitoren.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            // Formatted first and then cleaned: a placeholder date of 30.12.1899 turns into an
            // empty string instead of being written as a date.
            AddKontenDebitoren.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            // Datum 30.12.1899 löschen, wenn Datum leer !!!
            AddKontenDebitoren.VORANMELDUNGSZEITRAUM = AddKontenDebitoren.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);

            AddKontenDebitoren.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
            // Datum 30.12.1899 wenn Datum leer !!!
            if (!(AddKontenDebitoren.LEISTUNGSDATUM.Year > 1753))
            {
                AddKontenDebitoren.LEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }
            AddKontenDebitoren.BELEGLINK = rwKontenblatt.m_BelegLink;
            AddKontenDebitoren.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            AddKontenDebitoren.UktoKONTO = rwKontenblatt.m_FilialNr;
            AddKontenDebitoren.HERKUNFT = rwKontenblatt.m_Herkunft;
            // A value such as "2;x" is cut to "2". A null or empty value becomes an empty string,
            // so HerkunftText falls to the default case.
            if (!string.IsNullOrEmpty(AddKontenDebitoren.HERKUNFT))
            {
                if (AddKontenDebitoren.HERKUNFT.Contains(";"))
                {
                    string[] SplittetHerkunft = AddKontenDebitoren.HERKUNFT.Split(';');
                    AddKontenDebitoren.HERKUNFT = SplittetHerkunft[0];
                }
            }
            else { AddKontenDebitoren.HERKUNFT=string.Empty; }
            // The codes are matched as exact strings from "0" to "12". Anything else, including an
            // empty string or a code with spaces around it, gives "Unbekannt".
            switch(AddKontenDebitoren.HERKUNFT)
            {
                case "0": AddKontenDebitoren.HerkunftText = "Undefiniert"; break;
                case "1": AddKontenDebitoren.HerkunftText = "Erfassung"; break;
                case "2": AddKontenDebitoren.HerkunftText = "Import"; break;
                case "3": AddKontenDebitoren.HerkunftText = "TopBank"; break;
                case "4": AddKontenDebitoren.HerkunftText = "Automatik"; break;
                case "5": AddKontenDebitoren.HerkunftText = "SBA"; break;
                case "6": AddKontenDebitoren.HerkunftText = "Rechnungseingangsbuch"; break;
                case "7": AddKontenDebitoren.HerkunftText = "Anlagenbuchhaltung"; break;
                case "8": AddKontenDebitoren.HerkunftText = "Kanzlei"; break;
                case "9": AddKontenDebitoren.HerkunftText = "Lohn"; break;
                case "10": AddKontenDebitoren.HerkunftText = "ADDISON SMART Connect"; break;
                case "11": AddKontenDebitoren.HerkunftText = "Dauerbuchen"; break;
                case "12": AddKontenDebitoren.HerkunftText = "Zahlungsverkehr automatisch"; break;
                default: AddKontenDebitoren.HerkunftText = "Unbekannt"; break;
            }

            // Called after every other field is set and before the item is added to the list, so
            // whatever it writes is already there when the item is written out.
            AddKontenSachkonten.FillBuchungInfo(rwKontenblatt, faktoren, AddKontenDebitoren);

            list.Add(AddKontenDebitoren);
            // Addison - Konvertierung - Direktausgabe in Datei 
            if (faktoren.OptDirektAusgabeJa)
            {
                // The folder is PathExport, then the client number, then JahrVon-JahrBis as short
                // date strings. Because of that the folder name follows the current culture's date
                // format, and the folder is created on first use.
                String Unterverzeichnis = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                if (!Directory.Exists(Unterverzeichnis)) { Directory.CreateDirectory(Unterverzeichnis); }

                var linesDirektausgabe = new List<string>();
                IDataItem ersterKontoblatt = list.FirstOrDefault();
                // The header is written only when the file does not exist yet, so an existing
                // file, for example one from an earlier run with the same fixed name, gets no
                // second header. The header is taken from the first item in the list, which is the
                // item just added.
                if (!File.Exists(Path.Combine(Unterverzeichnis, DateiDirektausgabe))) { linesDirektausgabe.Add(ersterKontoblatt.AusgabeHeader(faktoren).ToString()); }

                foreach (IDataItem kontenblatt in list)
                {
                    linesDirektausgabe.Add(kontenblatt.AusgabeAddison(faktoren).ToString());
                }
                // All items in the list are appended with Encoding.Default, whose code page
                // depends on the runtime and system. The list is cleared afterwards, so in this
                // mode it never holds more than the current item and no line is written twice.
                File.AppendAllLines(Path.Combine(Unterverzeichnis, DateiDirektausgabe), linesDirektausgabe.ToArray(), Encoding.Default);
                list.Clear();
                linesDirektausgabe.Clear();
                // The counter rises by one for each written item, not for each account.
                faktoren.AnzahlKontenblattDebitoren += 1;
            }
            return AddKontenDebitoren;
        }

        /// <summary>
        /// Name part used for this export; it matches the part used in the direct output file name
        /// after the client number and "_Direkt".
        /// </summary>
        public string ExportName() => "_Kontenblatt_Debitoren";

        /// <summary>
        /// Column order here must stay the same as in AusgabeAddison, because lines are matched by
        /// position only. Every column, including the last, is followed by the delimiter, so each
        /// line ends with a trailing delimiter.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder builder = new StringBuilder();
            builder.Append("Mandant" + faktoren.Delimiter);
            builder.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            builder.Append("Exportdatum" + faktoren.Delimiter);
            builder.Append("KONTO" + faktoren.Delimiter);
            builder.Append("BUCHUNGSKREIS" + faktoren.Delimiter);
            builder.Append("BUCHUNGSSL" + faktoren.Delimiter);
            builder.Append("BELEGDATUM" + faktoren.Delimiter);
            builder.Append("BELEGNR" + faktoren.Delimiter);
            builder.Append("BUCHSTEUERSL" + faktoren.Delimiter);
            builder.Append("GEGENKONTO" + faktoren.Delimiter);
            builder.Append("BETRAG" + faktoren.Delimiter);
            builder.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            builder.Append("KOST1" + faktoren.Delimiter);
            builder.Append("KOST2" + faktoren.Delimiter);
            builder.Append("KOSTMENGE" + faktoren.Delimiter);
            builder.Append("BELEGNR2" + faktoren.Delimiter);
            builder.Append("Periode" + faktoren.Delimiter);
            builder.Append("ErfassungsDatum" + faktoren.Delimiter);
            builder.Append("ErfasstVon" + faktoren.Delimiter);
            builder.Append("AenderungsDatum" + faktoren.Delimiter);
            builder.Append("GeaendertVon" + faktoren.Delimiter);
            builder.Append("FALLART_13b" + faktoren.Delimiter);
            builder.Append("BuchungsJahr" + faktoren.Delimiter);
            builder.Append("BuchungsMonat" + faktoren.Delimiter);
            builder.Append("JournalSeite" + faktoren.Delimiter);
            builder.Append("KOSTLEISTUNGSDATUM" + faktoren.Delimiter);
            builder.Append("WAEHRUNGSID" + faktoren.Delimiter);
            builder.Append("WaehrungKuerzel" + faktoren.Delimiter);
            builder.Append("WKURS" + faktoren.Delimiter);
            builder.Append("TransaktionsBetrag" + faktoren.Delimiter);
            builder.Append("VORANMELDUNGSZEITRAUM" + faktoren.Delimiter);
            builder.Append("LEISTUNGSDATUM" + faktoren.Delimiter);
            builder.Append("BELEGLINK" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD1" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD2" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD3" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD4" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD5" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD6" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD7" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD8" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD9" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD10" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD11" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD12" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD13" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD14" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD15" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD16" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD17" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD18" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD19" + faktoren.Delimiter);
            builder.Append("BU_FREIESFELD20" + faktoren.Delimiter);
            builder.Append("m_BuchungsId" + faktoren.Delimiter);
            builder.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            builder.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);
            builder.Append("UktoKONTO" + faktoren.Delimiter);
            builder.Append("ABGESTIMMT" + faktoren.Delimiter);
            builder.Append("HERKUNFT" + faktoren.Delimiter);
            builder.Append("HerkunftText" + faktoren.Delimiter);
            return builder.ToString();
        }

        /// <summary>
        /// Values are written without quoting or escaping. Only the semicolon option for
        /// BUCHUNGSTEXT changes content, so a delimiter inside any other value shifts the columns
        /// of that line.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder builder = new StringBuilder();
            builder.Append($"{Mandant}{faktoren.Delimiter}");
            // The Wirtschaftsjahr column joins JahrVon and JahrBis as short date strings. Further
            // down, WirtschaftsjahrAnfang and WirtschaftsjahrEnde write the same two values with
            // their full date and time.
            builder.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // Exportdatum is DateTime.Now at the moment this line is built, so rows of one export
            // can carry different times.
            builder.Append($"{DateTime.Now}{faktoren.Delimiter}");
            builder.Append(KONTO + faktoren.Delimiter);
            builder.Append($"{BUCHUNGSKREIS}{faktoren.Delimiter}");
            builder.Append(BUCHUNGSSL + faktoren.Delimiter);
            // DateTime, double and decimal values are interpolated with the current culture.
            // Placeholder dates therefore appear as 30.12.1899 together with a time of day in that
            // culture's format.
            builder.Append($"{BELEGDATUM}{faktoren.Delimiter}");
            builder.Append(BELEGNR + faktoren.Delimiter);
            builder.Append(BUCHSTEUERSL + faktoren.Delimiter);
            builder.Append(GEGENKONTO + faktoren.Delimiter);
            builder.Append($"{BETRAG}{faktoren.Delimiter}");
            builder.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            builder.Append(KOST1 + faktoren.Delimiter);
            builder.Append(KOST2 + faktoren.Delimiter);
            builder.Append($"{KOSTMENGE}{faktoren.Delimiter}");
            builder.Append(BELEGNR2 + faktoren.Delimiter);
            builder.Append(Periode + faktoren.Delimiter);
            builder.Append($"{ErfassungsDatum}{faktoren.Delimiter}");
            builder.Append(ErfasstVon + faktoren.Delimiter);
            builder.Append($"{AenderungsDatum}{faktoren.Delimiter}");
            builder.Append(GeaendertVon + faktoren.Delimiter);
            builder.Append(FALLART_13b + faktoren.Delimiter);
            builder.Append($"{BuchungsJahr}{faktoren.Delimiter}");
            builder.Append($"{BuchungsMonat}{faktoren.Delimiter}");
            builder.Append($"{JournalSeite}{faktoren.Delimiter}");
            builder.Append($"{KOSTLEISTUNGSDATUM}{faktoren.Delimiter}");
            builder.Append(WAEHRUNGSID + faktoren.Delimiter);
            builder.Append(WaehrungKuerzel + faktoren.Delimiter);
            builder.Append(WKURS + faktoren.Delimiter);
            builder.Append($"{TransaktionsBetrag}{faktoren.Delimiter}");
            builder.Append(VORANMELDUNGSZEITRAUM + faktoren.Delimiter);
            builder.Append($"{LEISTUNGSDATUM}{faktoren.Delimiter}");
            builder.Append(BELEGLINK + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD1 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD2 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD3 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD4 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD5 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD6 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD7 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD8 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD9 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD10 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD11 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD12 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD13 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD14 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD15 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD16 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD17 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD18 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD19 + faktoren.Delimiter);
            builder.Append(BU_FREIESFELD20 + faktoren.Delimiter);
            builder.Append(m_BuchungsId + faktoren.Delimiter);
            builder.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            builder.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");
            builder.Append(UktoKONTO + faktoren.Delimiter);
            // ABGESTIMMT is written as the integer taken from the sheet's m_IsAbgestimmt.
            builder.Append($"{ABGESTIMMT}{faktoren.Delimiter}");
            builder.Append(HERKUNFT + faktoren.Delimiter);
            // HerkunftText is the label derived from HERKUNFT in KontenblattNormalDebitoren, so it
            // can only be one of the listed names or "Unbekannt".
            builder.Append(HerkunftText + faktoren.Delimiter);
            return builder.ToString();
        }
    }
}
