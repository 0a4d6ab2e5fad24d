/*
 * Reads, for one mandant and fiscal year, the accounts in that year's m_Sachkonten collection and
 * turns each posting, or each Kost1 or Kost2 split of it, into an AddKontenSachkonten row of 60
 * delimited columns. GetKontenblattSachkonten filters the accounts by number range and skip list,
 * loads their postings into a kontenblatt and passes each posting to KontenblattNormalSachkonten,
 * Kost1Verteilung or Kost2Verteilung. Those builders fill a new row, add posting details through
 * FillBuchungInfo and put the row into one shared list. With direct output they append the list to
 * a file at once and clear it; otherwise the list is returned. AusgabeHeader and AusgabeAddison
 * must keep one column order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using Addison.Connect.AFibu;
using Addison.Connect.ABasic;

using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Plays two roles: the instance the caller creates runs GetKontenblattSachkonten as the
    /// exporter, and every output row is a fresh instance filled through the private setters by the
    /// builders below. IDataItem lets the shared list be rendered through AusgabeHeader and
    /// AusgabeAddison. IAddKonten lets FillBuchungInfo write the free fields and the Buchungs-ID
    /// without knowing the concrete row type.
    /// </summary>
    public class AddKontenSachkonten : TelroVo.Toolbox.ExportToolbox.Synomex.IDataItem, TelroVo.Toolbox.ExportToolbox.Synomex.IAddKonten
    {
        /// <summary>
        /// Filled from the kontenblatt's m_FilialNr, not from an account field. It starts as an
        /// empty string, so a row where the builder never sets it still prints an empty column.
        /// </summary>
        public string UktoKONTO { get; private set; } = string.Empty;

        /// <summary>
        /// Copied unchanged from m_IsAbgestimmt and printed as its integer value.
        /// </summary>
        public int ABGESTIMMT { get; private set; }

        /// <summary>
        /// Taken from faktoren.MandantNummer rather than from the kontenblatt, so every row of one
        /// run carries the same value.
        /// </summary>
        public int Mandant { get; private set; }

        /// <summary>
        /// Like the other string properties without an initializer, this stays null until a builder
        /// fills it; the string concatenation in AusgabeAddison prints a null value as an empty
        /// column.
        /// </summary>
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

        public decimal KOSTMENGE { get; private set; }

        public string BELEGNR2 { get; private set; }

        /// <summary>
        /// Month and year of the booking date as MM.yyyy, cut out of a dd.MM.yyyy string by each
        /// builder.
        /// </summary>
        public string Periode { get; private set; }

        public DateTime ErfassungsDatum { get; private set; }

        public DateTime AenderungsDatum { get; private set; }

        public string FALLART_13b { get; private set; }

        public Int32 BuchungsJahr { get; private set; }

        public Int32 BuchungsMonat { get; private set; }

        public Int32 JournalSeite { get; private set; }

        public DateTime KOSTLEISTUNGSDATUM { get; private set; }

        public string WAEHRUNGSID { get; private set; }

        public string WaehrungKuerzel { get; private set; }

        /// <summary>
        /// Stored as text produced by ToString() on m_Kurs while the row is filled, so its format
        /// follows the culture active at that moment.
        /// </summary>
        public string WKURS { get; private set; }

        public decimal TransaktionsBetrag { get; private set; }

        /// <summary>
        /// Date text in dd.MM.yyyy form, or an empty string when the source date is 30.12.1899.
        /// </summary>
        public string VORANMELDUNGSZEITRAUM { get; private set; }

        public DateTime LEISTUNGSDATUM { get; private set; }

        public string BELEGLINK { get; private set; }

        /// <summary>
        /// Origin code, cut to the part before its first semicolon; the value selects HerkunftText.
        /// </summary>
        public string HERKUNFT { get; private set; } = string.Empty;

        /// <summary>
        /// Text looked up from HERKUNFT by the switch in each builder; unknown or empty codes give
        /// Unbekannt.
        /// </summary>
        public string HerkunftText { get; private set; } = string.Empty;

        /// <summary>
        /// Keeps its empty default when the kontenblatt returns null for the user, so this column
        /// never prints null.
        /// </summary>
        public string ErfasstVon { get; private set; } = string.Empty;
        public string GeaendertVon { get; private set; } = string.Empty;

        /// <summary>
        /// The twenty free fields have public setters because FillBuchungInfo writes them through
        /// IAddKonten. Each holds at most 254 characters and stays empty when the posting has no
        /// value for it or free fields are not requested.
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

        /// <summary>
        /// Set by FillBuchungInfo only when Opt_BuchID_Yes is on; otherwise its column stays empty.
        /// </summary>
        public string m_BuchungsId { get; set; } = string.Empty;

        /// <summary>
        /// Builds the rows for every selected account of the fiscal year found from
        /// faktoren.JahrVon and returns what is left in the list. With OptDirektAusgabeJa each
        /// builder writes and clears the list after every row, so the returned list is normally
        /// empty and faktoren.AnzahlKontenblattSachkonten carries the running total. With
        /// OptDirektAusgabeNein the full list is returned and its size stored in that counter. If
        /// the mandant has no Fibu project, nothing is read.
        /// </summary>
        public List<TelroVo.Toolbox.ExportToolbox.Synomex.IDataItem> GetKontenblattSachkonten(TelroVo.Toolbox.ExportToolbox.Synomex.Steuerung steuerung, AddBOManager addBOManager, TelroVo.Toolbox.ExportToolbox.Synomex.Faktoren faktoren)
        {
            // Shared accumulator handed to every builder call; builders add rows to it and, in
            // direct mode, empty it again right after writing.
            var liste = new List<TelroVo.Toolbox.ExportToolbox.Synomex.IDataItem>();

            // These first instances are only placeholders: the account is replaced by GetFirst,
            // and the kontenblatt and Buchungskreis tool are released and recreated for each
            // account.
            RwFibuKonto rwFibuKonto = new RwFibuKonto();
            RwKontenblatt rwKontenblatt = new RwKontenblatt();
            RwSachkonten rwSachkonten = new RwSachkonten();

            // Looked up by mandant number through the manager's indexer; only its Fibu project is
            // used, as the gate further down.
            var Mandant = addBOManager[faktoren.MandantNummer];
            var Project = Mandant.GetFibuProject;

            RwFibuWJ rwFibuWj = new RwFibuWJ();

            RwKostVerteilung rwKostVerteilung;

            TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten addKontenSachkonten = new TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten();

            RwBuchungskreisTool rwBuchungskreisTool = new RwBuchungskreisTool();

            // Static timestamp on Faktoren, so all accounts of a run append to the same file name
            // rather than one file per account.
            string DateiDirektausgabe = Faktoren.Zeitstempel;

            // Only the extension changes with OptExportTxt; the column layout and the delimiter
            // handling are the same for .csv and .txt.
            string DateiendungExport = ".csv";
            if (faktoren.OptExportTxt)
            {
                DateiendungExport = ".txt";

            }


            // Example: mandant 12 with OptExportTxt and no timestamp gives
            // 12_Direkt_Kontenblatt_Sachkonten.txt; with OptTimestampYes an underscore and
            // Faktoren.Zeitstempel are placed before the extension. The name is passed to every
            // builder, which appends its rows to that file.
            string DateiDirektausgabeMitEndung = string.Empty;
            if (faktoren.OptTimestampYes)
            {
                DateiDirektausgabeMitEndung = $"{faktoren.MandantNummer}_Direkt_Kontenblatt_Sachkonten" + "_" + DateiDirektausgabe + DateiendungExport;
            }
            else 
            { 
                DateiDirektausgabeMitEndung = $"{faktoren.MandantNummer}_Direkt_Kontenblatt_Sachkonten" + DateiendungExport;
            }



            // Without a Fibu project for the mandant the whole account walk is skipped and the
            // list stays empty, so in direct mode no file is created either.
            if (Project != null)
            {
                // A separate project object is bound to the mandant number before the fiscal-year
                // search; the year is chosen by the month and year of faktoren.JahrVon, its day
                // plays no part.
                var FibuProject = new AddFibuProjectImp();
                FibuProject.AttachMandantenNr(faktoren.MandantNummer);
                rwFibuWj = FibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);

                // GetFirst and GetNext step through the collection, and a null result ends the
                // walk. Every path through the loop body, including both skips, releases the
                // current account before fetching the next one.
                rwSachkonten = rwFibuWj.m_Sachkonten;
                rwFibuKonto = rwSachkonten.GetFirst;
                while (rwFibuKonto != null)
                {

                    // The range test is inclusive on both ends: with Von 1000 and Bis 1999,
                    // accounts 1000 and 1999 are kept and 2000 is skipped. The account number is
                    // converted to a 64-bit integer for this comparison only.
                    if(faktoren.OptVonBisSachkonten == true)
                    {
                        if (Convert.ToInt64(rwFibuKonto.m_KontoNr) < faktoren.KontenblattVonSachkonten || Convert.ToInt64(rwFibuKonto.m_KontoNr) > faktoren.KontenblattBisSachkonten)
                        {
                            if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto);
                            rwFibuKonto = rwSachkonten.GetNext;
                            continue;
                        }
                    }

                    // Accounts present as keys in steuerung.dictSkipkonten are left out; the
                    // lookup uses m_KontoNr as it comes from the account, without conversion.
                    if(faktoren.ChkSkipKontenblaetter == true)
                    {
                        if(steuerung.dictSkipkonten.ContainsKey(rwFibuKonto.m_KontoNr))
                        {
                            if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto);
                            rwFibuKonto = rwSachkonten.GetNext;
                            continue;
                        }
                    }

                    // The previous account's kontenblatt and Buchungskreis tool are released
                    // before new ones are created. The IsComObject check keeps ReleaseComObject
                    // from being called on an object that is not a COM object, where it would
                    // throw.
                    if (Marshal.IsComObject(rwKontenblatt)) Marshal.ReleaseComObject(rwKontenblatt);
                    if (Marshal.IsComObject(rwBuchungskreisTool)) Marshal.ReleaseComObject(rwBuchungskreisTool);

                    rwKontenblatt = new RwKontenblatt();
                    rwBuchungskreisTool = new RwBuchungskreisTool();

                    // The tool gets SetBuchungskreis(index, 1) for every index from 1 to 31, and
                    // its m_Buchungskreis is then handed to the kontenblatt; both steps are done
                    // before LoadBuchungen is called.
                    for (Int32 index1 = 1; index1 <= 31; index1++)
                    {
                        rwBuchungskreisTool.SetBuchungskreis(index1, 1);
                    }

                    rwKontenblatt.SetBuchungskreis(rwBuchungskreisTool.m_Buchungskreis);
                    // Loads the account's postings for faktoren.JahrVon and the period range from
                    // PeriodeVon to PeriodeBis.
                    rwKontenblatt.LoadBuchungen(faktoren.MandantNummer, rwFibuKonto.m_KontoNr, faktoren.JahrVon, faktoren.PeriodeVon, faktoren.PeriodeBis);

                    // Position passed to the kontenblatt indexer; starts at 0 and rises by one
                    // after each handled posting.
                    Int32 index = 0;


                    // ExpandVerdichtung is set after the load but before the first indexer call
                    // below.
                    if (faktoren.OptVerdichtExpandJa)
                    {
                        // Verdichtung
                        rwKontenblatt.ExpandVerdichtung = 1;
                    }
                    else
                    {
                        // Keine Verdichtung
                        rwKontenblatt.ExpandVerdichtung = 0;
                    }

                    // The loop runs while the indexer returns 0 for the current index; any other
                    // value ends this account. The members the builders read (m_Betrag, m_Kost1
                    // and the rest) are taken from the kontenblatt after that call.
                    while (rwKontenblatt[index] == 0)
                    {
                        // Kost1 splitting takes precedence: when OptAufteilungKost1 and
                        // OptAufteilungKost2 are both set, only Kost1 splits are made.
                        if (faktoren.OptAufteilungKost1)
                        {
                            // A posting that already carries its own Kost1 becomes one normal row;
                            // only postings with an empty Kost1 are asked for splits.
                            if (rwKontenblatt.m_Kost1 != string.Empty)
                            {
                                KontenblattNormalSachkonten(rwKontenblatt, faktoren, liste, DateiDirektausgabeMitEndung);
                            }
                            else
                            {
                                // Splits are fetched by index from 0 until GetKostverteilungKreis1
                                // returns null, and each split becomes its own row with the
                                // split's amount and Kost1. Example: a posting with three splits
                                // yields three rows and no normal row; a posting with no split
                                // yields one normal row.
                                Int32 KreisIndex = 0;
                                rwKostVerteilung = rwKontenblatt.GetKostverteilungKreis1(KreisIndex);

                                if (rwKostVerteilung != null)
                                {
                                    while (rwKostVerteilung != null)
                                    {

                                        addKontenSachkonten = Kost1Verteilung(rwKontenblatt, faktoren, rwKostVerteilung, addKontenSachkonten, liste, DateiDirektausgabeMitEndung);

                                        KreisIndex++;

                                        // Each split object is released before the next one is
                                        // fetched, so only one is held at a time.
                                        if (Marshal.IsComObject(rwKostVerteilung)) Marshal.ReleaseComObject(rwKostVerteilung);
                                        rwKostVerteilung = rwKontenblatt.GetKostverteilungKreis1(KreisIndex);
                                    }
                                }
                                else
                                {
                                    KontenblattNormalSachkonten(rwKontenblatt, faktoren, liste, DateiDirektausgabeMitEndung);
                                }
                            }
                        }                            
                        else if (faktoren.OptAufteilungKost2)
                        {
                            // Same scheme as the Kost1 branch, using the posting's Kost2,
                            // GetKostverteilungKreis2 and Kost2Verteilung.
                            if (rwKontenblatt.m_Kost2 != string.Empty)
                            {
                                KontenblattNormalSachkonten(rwKontenblatt, faktoren, liste, DateiDirektausgabeMitEndung);
                            }
                            else
                            {
                                Int32 KreisIndex = 0;
                                rwKostVerteilung = rwKontenblatt.GetKostverteilungKreis2(KreisIndex);

                                if (rwKostVerteilung != null)
                                {
                                    while (rwKostVerteilung != null)
                                    {
                                        addKontenSachkonten = Kost2Verteilung(rwKontenblatt, faktoren, rwKostVerteilung, addKontenSachkonten, liste, DateiDirektausgabeMitEndung);

                                        KreisIndex++;

                                        if (Marshal.IsComObject(rwKostVerteilung)) Marshal.ReleaseComObject(rwKostVerteilung);
                                        rwKostVerteilung = rwKontenblatt.GetKostverteilungKreis2(KreisIndex);
                                    }
                                }
                                else
                                {
                                    KontenblattNormalSachkonten(rwKontenblatt, faktoren, liste, DateiDirektausgabeMitEndung);
                                }
                            }
                        }
                        else
                        {
                            // Without a split option every posting becomes exactly one row.
                            KontenblattNormalSachkonten(rwKontenblatt, faktoren, liste, DateiDirektausgabeMitEndung);
                        }

                        index++;
                    }



                    // Releases this account's tool, account and kontenblatt once all its postings
                    // are handled, before the next account is fetched.
                    if (Marshal.IsComObject(rwBuchungskreisTool)) Marshal.ReleaseComObject(rwBuchungskreisTool);
                    if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto);
                    if (Marshal.IsComObject(rwKontenblatt)) Marshal.ReleaseComObject(rwKontenblatt);

                    rwFibuKonto = rwSachkonten.GetNext;
                }


            }
            
            // Without direct output the counter is overwritten with the number of rows collected
            // for the caller, not added to.
            if(faktoren.OptDirektAusgabeNein)
            {
                faktoren.AnzahlKontenblattSachkonten = liste.Count();
            }
                        
            // Both flags are evaluated, since & does not short-circuit. In direct mode the
            // builders have already emptied the list after each row, so this block only writes
            // rows still left in it.
            if (faktoren.OptDirektAusgabeJa & liste.Count() > 0)
            {
                // Folder per mandant and fiscal year: PathExport, then the mandant number, then
                // JahrVon and JahrBis as short dates joined by a hyphen. Short-date text follows
                // the current culture, so the folder name changes with it.
                string PathExportMandantWJ = System.IO.Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                // CreateDirectory also creates any missing parent folders.
                if (!Directory.Exists(PathExportMandantWJ))
                {
                    Directory.CreateDirectory(PathExportMandantWJ);
                }

                List<string> lines = new List<string>();

                // The header text comes from the first row and is added only while the file does
                // not exist yet, so repeated appends to the same file keep a single header line at
                // the top.
                var firstItem = liste.FirstOrDefault();

                // Header
               if(!File.Exists(System.IO.Path.Combine(PathExportMandantWJ, DateiDirektausgabeMitEndung)))
               {
                    lines.Add($"{firstItem.AusgabeHeader(faktoren)}");
               }

               foreach (var eintrag in liste)
                {
                    lines.Add($"{eintrag.AusgabeAddison(faktoren)}");
                }

                // AppendAllLines creates the file when it is missing and adds every line followed
                // by a line break; the bytes written depend on Encoding.Default of the running
                // runtime and system.
                File.AppendAllLines(Path.Combine(PathExportMandantWJ, DateiDirektausgabeMitEndung), lines.ToArray(), Encoding.Default);


                // Anzahl der Buchungen 
                faktoren.AnzahlKontenblattSachkonten = faktoren.AnzahlKontenblattSachkonten + liste.Count;
                // After this clear the method returns an empty list in this branch.
                liste.Clear();
                lines.Clear();
            }
                        
            return liste;

        }


        /// <summary>
        /// Copies optional posting details onto a row through IAddKonten: the twenty free fields
        /// when Opt_FF_Yes is set and the Buchungs-ID when Opt_BuchID_Yes is set. GetBuchung is
        /// called at most once per call, and only when one of the options needs it; the Buchung
        /// object is released at the end. All three row builders call it after their own fields and
        /// before adding the row.
        /// </summary>
        internal static void FillBuchungInfo(RwKontenblatt rwKontenblatt, Faktoren faktoren, TelroVo.Toolbox.ExportToolbox.Synomex.IAddKonten addKonten)
        {
            RwBuchung rwBuchung = null;

            if (faktoren.Opt_FF_Yes)
            {
                rwBuchung = rwKontenblatt.GetBuchung;
                // Free fields are numbered 1 to 20 on the Buchung indexer; a null value leaves the
                // matching property at its empty default.
                for (Int32 index1 = 1; index1 <= 20; index1++)
                {
                    if (rwBuchung[index1] != null)
                    {
                        string strBuchungsFreiFeld = string.Empty;
                        // Values longer than 254 characters are cut to their first 254; Count() on
                        // a string counts its characters. Example: a 300-character value keeps
                        // characters 0 to 253 and drops the last 46.
                        if (rwBuchung[index1].Count() > 254)
                        {
                            strBuchungsFreiFeld = rwBuchung[index1].Substring(0, 254);
                        }
                        else
                        {
                            strBuchungsFreiFeld = rwBuchung[index1];
                        }

                        // Each index is written to the property with the same number; exactly one
                        // of the twenty tests matches in each pass.
                        if (index1 == 1) { addKonten.BU_FREIESFELD1 = strBuchungsFreiFeld; }
                        if (index1 == 2) { addKonten.BU_FREIESFELD2 = strBuchungsFreiFeld; }
                        if (index1 == 3) { addKonten.BU_FREIESFELD3 = strBuchungsFreiFeld; }
                        if (index1 == 4) { addKonten.BU_FREIESFELD4 = strBuchungsFreiFeld; }
                        if (index1 == 5) { addKonten.BU_FREIESFELD5 = strBuchungsFreiFeld; }
                        if (index1 == 6) { addKonten.BU_FREIESFELD6 = strBuchungsFreiFeld; }
                        if (index1 == 7) { addKonten.BU_FREIESFELD7 = strBuchungsFreiFeld; }
                        if (index1 == 8) { addKonten.BU_FREIESFELD8 = strBuchungsFreiFeld; }
                        if (index1 == 9) { addKonten.BU_FREIESFELD9 = strBuchungsFreiFeld; }
                        if (index1 == 10) { addKonten.BU_FREIESFELD10 = strBuchungsFreiFeld; }
                        if (index1 == 11) { addKonten.BU_FREIESFELD11 = strBuchungsFreiFeld; }
                        if (index1 == 12) { addKonten.BU_FREIESFELD12 = strBuchungsFreiFeld; }
                        if (index1 == 13) { addKonten.BU_FREIESFELD13 = strBuchungsFreiFeld; }
                        if (index1 == 14) { addKonten.BU_FREIESFELD14 = strBuchungsFreiFeld; }
                        if (index1 == 15) { addKonten.BU_FREIESFELD15 = strBuchungsFreiFeld; }
                        if (index1 == 16) { addKonten.BU_FREIESFELD16 = strBuchungsFreiFeld; }
                        if (index1 == 17) { addKonten.BU_FREIESFELD17 = strBuchungsFreiFeld; }
                        if (index1 == 18) { addKonten.BU_FREIESFELD18 = strBuchungsFreiFeld; }
                        if (index1 == 19) { addKonten.BU_FREIESFELD19 = strBuchungsFreiFeld; }
                        if (index1 == 20) { addKonten.BU_FREIESFELD20 = strBuchungsFreiFeld; }
                    }
                }
            }

            //Buchungs ID
            if (faktoren.Opt_BuchID_Yes)
            {
                // Reuses the Buchung already fetched for the free fields, so GetBuchung is not
                // called a second time.
                if (rwBuchung == null)
                {
                    rwBuchung = rwKontenblatt.GetBuchung;
                }
                addKonten.m_BuchungsId = rwBuchung.m_BuchungsId;
            }

            // rwBuchung is still null only when neither option is set, and then there is nothing
            // to release.
            if (rwBuchung != null)
            {
                if (Marshal.IsComObject(rwBuchung)) Marshal.ReleaseComObject(rwBuchung);
            }
        }

        /// <summary>
        /// Builds one row from the kontenblatt's current posting with the posting's own amount,
        /// Kost1 and Kost2, adds it to the shared list and, in direct mode, writes the list to the
        /// file at once. The counter then grows by the number of rows written, and the new row is
        /// returned.
        /// </summary>
        private AddKontenSachkonten KontenblattNormalSachkonten(RwKontenblatt rwKontenblatt, Faktoren faktoren, List<IDataItem> list, string DateiDirektausgabe)
        {
            TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten addKontenSachkonten = new TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten();

            addKontenSachkonten.Mandant = faktoren.MandantNummer;
            addKontenSachkonten.KONTO = rwKontenblatt.m_Konto;
            addKontenSachkonten.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            addKontenSachkonten.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;
            addKontenSachkonten.BELEGDATUM = rwKontenblatt.m_BelegDatum;
            // Dates in the year 1753 or earlier are replaced with 30.12.1899, built from its
            // parts, so it does not depend on the current culture.
            if (addKontenSachkonten.BELEGDATUM.Year <= 1753)
            {
                addKontenSachkonten.BELEGDATUM = new DateTime(1899, 12, 30);
            }
            // TrimStart removes only leading whitespace; trailing characters of the document
            // number are kept.
            addKontenSachkonten.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart();
            addKontenSachkonten.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            addKontenSachkonten.GEGENKONTO = rwKontenblatt.m_Gegenkonto;
            addKontenSachkonten.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);

            // Ersetzung des ; Sonderzeichens im Buchungstext (für TORDEREL-Export)
            if (faktoren.ChkSemikolonBuchungstext)
            {
                // Order matters: semicolons are replaced first, then CR and LF each become a
                // space, and the 255-character cut is applied last to the finished text. Example:
                // a CR LF pair becomes two spaces, and a replacement string longer than one
                // character can push the text past 255 before the cut.
                addKontenSachkonten.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(@";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                if (addKontenSachkonten.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenSachkonten.BUCHUNGSTEXT = addKontenSachkonten.BUCHUNGSTEXT.Substring(0, 255);
                }
            }
            else
            {
                // Without the option only line breaks are replaced; semicolons stay in the text as
                // they are.
                addKontenSachkonten.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                if (addKontenSachkonten.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenSachkonten.BUCHUNGSTEXT = addKontenSachkonten.BUCHUNGSTEXT.Substring(0, 255);
                }
            }


            // Both Kost values come straight from the posting here; the split builders overwrite
            // one of them with the split's KostNummer.
            addKontenSachkonten.KOST1 = rwKontenblatt.m_Kost1;
            addKontenSachkonten.KOST2 = rwKontenblatt.m_Kost2;
            addKontenSachkonten.KOSTMENGE = rwKontenblatt.m_Menge;
            addKontenSachkonten.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart();
            // dd.MM.yyyy always gives ten characters with literal dots; Substring(3, 7) skips the
            // day and its dot and keeps MM.yyyy as the period.
            string BuchungsDatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            addKontenSachkonten.Periode = BuchungsDatum.Substring(3, 7);

            addKontenSachkonten.ErfassungsDatum = rwKontenblatt.m_Erfassungsdatum;
            if (addKontenSachkonten.ErfassungsDatum.Year <= 1753)
            {
                addKontenSachkonten.ErfassungsDatum = new DateTime(1899, 12, 30);
            }

            // A null user name is skipped so the property keeps its empty default.
            if (rwKontenblatt.m_ErfasstVon != null)
            {
                addKontenSachkonten.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }



            addKontenSachkonten.AenderungsDatum = rwKontenblatt.m_GeaendertAm;
            if (addKontenSachkonten.AenderungsDatum.Year <= 1753)
            {
                addKontenSachkonten.AenderungsDatum = new DateTime(1899, 12, 30);
            }

            if (rwKontenblatt.m_GeaendertVon != null)
            {
                addKontenSachkonten.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }

            addKontenSachkonten.FALLART_13b = rwKontenblatt.m_13bFallart;
            addKontenSachkonten.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            addKontenSachkonten.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            addKontenSachkonten.JournalSeite = rwKontenblatt.m_JournalSeite;


            addKontenSachkonten.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
            if (addKontenSachkonten.KOSTLEISTUNGSDATUM.Year <= 1753)
            {
                addKontenSachkonten.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }


            addKontenSachkonten.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            addKontenSachkonten.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            // The rate is turned into text with the current culture, so its decimal separator
            // follows that culture.
            addKontenSachkonten.WKURS = rwKontenblatt.m_Kurs.ToString();
            addKontenSachkonten.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            // The date is formatted as dd.MM.yyyy, and the text 30.12.1899 is then removed, so
            // that date prints as an empty column while every other date keeps its text. This
            // field is not subject to the year-1753 rule used for the other dates.
            addKontenSachkonten.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            addKontenSachkonten.VORANMELDUNGSZEITRAUM = addKontenSachkonten.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);

            addKontenSachkonten.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
            if (addKontenSachkonten.LEISTUNGSDATUM.Year <= 1753)
            {
                addKontenSachkonten.LEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }


            addKontenSachkonten.BELEGLINK = rwKontenblatt.m_BelegLink;

            addKontenSachkonten.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            // UktoKONTO takes the posting's m_FilialNr.
            addKontenSachkonten.UktoKONTO = rwKontenblatt.m_FilialNr;

            // Example: a value of 2;x becomes 2 and maps to Import. A null or empty value becomes
            // an empty string, which falls through to the default text rather than to code 0.
            addKontenSachkonten.HERKUNFT = rwKontenblatt.m_Herkunft;

            if (!string.IsNullOrEmpty(addKontenSachkonten.HERKUNFT))
            {
                if (addKontenSachkonten.HERKUNFT.Contains(@";"))
                {
                    string[] parts = addKontenSachkonten.HERKUNFT.Split(';');
                    addKontenSachkonten.HERKUNFT = parts[0];
                }
            }
            else
            {
                addKontenSachkonten.HERKUNFT = String.Empty;
            }

            // Codes 0 to 12 have fixed texts; any other value, including an empty one, gives
            // Unbekannt. The same table appears in both split builders, so the three copies have
            // to be changed together.
            switch (addKontenSachkonten.HERKUNFT)
            {
                case "0":
                    addKontenSachkonten.HerkunftText = "Undefiniert";
                    break;
                case "1":
                    addKontenSachkonten.HerkunftText = "Erfassung";
                    break;
                case "2":
                    addKontenSachkonten.HerkunftText = "Import";
                    break;
                case "3":
                    addKontenSachkonten.HerkunftText = "TopBank";
                    break;
                case "4":
                    addKontenSachkonten.HerkunftText = "Automatik";
                    break;
                case "5":
                    addKontenSachkonten.HerkunftText = "SBA";
                    break;
                case "6":
                    addKontenSachkonten.HerkunftText = "Rechnungseingangsbuch";
                    break;
                case "7":
                    addKontenSachkonten.HerkunftText = "Anlagenbuchhaltung";
                    break;
                case "8":
                    addKontenSachkonten.HerkunftText = "Kanzlei";
                    break;
                case "9":
                    addKontenSachkonten.HerkunftText = "Lohn";
                    break;
                case "10":
                    addKontenSachkonten.HerkunftText = "ADDISON SMART Connect";
                    break;
                case "11":
                    addKontenSachkonten.HerkunftText = "Dauerbuchen";
                    break;
                case "12":
                    addKontenSachkonten.HerkunftText = "Zahlungsverkehr automatisch";
                    break;

                default:
                    addKontenSachkonten.HerkunftText = "Unbekannt";
                    break;
            }


            // Called after all own fields are set and before the row enters the list, so the row
            // is complete when it is written below.
            FillBuchungInfo(rwKontenblatt, faktoren, addKontenSachkonten);

            list.Add(addKontenSachkonten);

            // In direct mode the list normally holds only this row here, since each earlier direct
            // write cleared it, so each call appends one line, plus the header if the file is new.
            if (faktoren.OptDirektAusgabeJa)
            {
                string PathExportMandantWJ = System.IO.Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                if (!Directory.Exists(PathExportMandantWJ))
                {
                    Directory.CreateDirectory(PathExportMandantWJ);
                }

                // The header line, built before the rows, comes from this exporter instance; its
                // text depends only on faktoren, not on the row.
                List<string> lines = new List<string>();

                // Header
                if(!File.Exists(System.IO.Path.Combine(PathExportMandantWJ, DateiDirektausgabe))) { lines.Add($"{AusgabeHeader(faktoren)}"); }

                foreach (var liste in list)
                {
                    lines.Add($"{liste.AusgabeAddison(faktoren)}");
                }

                File.AppendAllLines(Path.Combine(PathExportMandantWJ, DateiDirektausgabe), lines.ToArray(), Encoding.Default);

                // Anzahl der Buchungen 
                faktoren.AnzahlKontenblattSachkonten = faktoren.AnzahlKontenblattSachkonten + list.Count;
                // Emptying the shared list after the write keeps the next call from writing this
                // row again.
                list.Clear();
                lines.Clear();
            }
            // The returned row is the same object that was added to the list.
            return addKontenSachkonten;
        }




        /// <summary>
        /// Builds one row for a single Kost1 split of the current posting: BETRAG and KOST1 come
        /// from the split, every other field from the posting, so all rows of one posting share its
        /// document data. The incoming row argument is replaced by a new object at once. In direct
        /// mode it writes the way KontenblattNormalSachkonten does, but raises the counter by
        /// exactly one.
        /// </summary>
        private AddKontenSachkonten Kost1Verteilung(RwKontenblatt rwKontenblatt, Faktoren faktoren, RwKostVerteilung rwKostVerteilung, TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten addKontenSachkonten, List<IDataItem> list, string DateiDirektausgabe)
        {

            addKontenSachkonten = new TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten();

            addKontenSachkonten.Mandant = faktoren.MandantNummer;

            // Ausgabe Wert für die Kostverteilung
            addKontenSachkonten.BETRAG = Convert.ToDouble(rwKostVerteilung.betrag);
            // The split's KostNummer becomes KOST1; KOST2 is taken from the posting further down.
            addKontenSachkonten.KOST1 = rwKostVerteilung.KostNummer;

            // Restliche Ausgabe Werte    
            addKontenSachkonten.KONTO = rwKontenblatt.m_Konto;
            addKontenSachkonten.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            addKontenSachkonten.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;

            addKontenSachkonten.BELEGDATUM = rwKontenblatt.m_BelegDatum;
            if (addKontenSachkonten.BELEGDATUM.Year <= 1753)
            {
                addKontenSachkonten.BELEGDATUM = new DateTime(1899, 12, 30);
            }
            addKontenSachkonten.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart();
            addKontenSachkonten.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            addKontenSachkonten.GEGENKONTO = rwKontenblatt.m_Gegenkonto;

            // Ersetzung des ; Sonderzeichens im Buchungstext (für TORDEREL-Export)
            if (faktoren.ChkSemikolonBuchungstext)
            {
                // Text handling matches the normal row, so a posting and all its split rows carry
                // the same BUCHUNGSTEXT.
                addKontenSachkonten.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(@";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                if (addKontenSachkonten.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenSachkonten.BUCHUNGSTEXT = addKontenSachkonten.BUCHUNGSTEXT.Substring(0, 255);
                }
            }
            else
            {
                addKontenSachkonten.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                if (addKontenSachkonten.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenSachkonten.BUCHUNGSTEXT = addKontenSachkonten.BUCHUNGSTEXT.Substring(0, 255);
                }
            }

            // KOST2 stays the posting's value, so a split row shows the split's Kost1 next to the
            // posting's Kost2.
            addKontenSachkonten.KOST2 = rwKontenblatt.m_Kost2;
            addKontenSachkonten.KOSTMENGE = rwKontenblatt.m_Menge;
            addKontenSachkonten.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart();
            string BuchungsDatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            // The period comes from the posting's booking date and is identical for every split of
            // that posting.
            addKontenSachkonten.Periode = BuchungsDatum.Substring(3, 7);

            addKontenSachkonten.ErfassungsDatum = rwKontenblatt.m_Erfassungsdatum;
            if (addKontenSachkonten.ErfassungsDatum.Year <= 1753)
            {
                addKontenSachkonten.ErfassungsDatum = new DateTime(1899, 12, 30);
            }

            if (rwKontenblatt.m_ErfasstVon != null)
            {
                addKontenSachkonten.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }



            addKontenSachkonten.AenderungsDatum = rwKontenblatt.m_GeaendertAm;
            if (addKontenSachkonten.AenderungsDatum.Year <= 1753)
            {
                addKontenSachkonten.AenderungsDatum = new DateTime(1899, 12, 30);
            }

            if (rwKontenblatt.m_GeaendertVon != null)
            {
                addKontenSachkonten.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }

            addKontenSachkonten.FALLART_13b = rwKontenblatt.m_13bFallart;
            addKontenSachkonten.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            addKontenSachkonten.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            addKontenSachkonten.JournalSeite = rwKontenblatt.m_JournalSeite;


            addKontenSachkonten.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
            if (addKontenSachkonten.KOSTLEISTUNGSDATUM.Year <= 1753)
            {
                addKontenSachkonten.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }


            addKontenSachkonten.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            addKontenSachkonten.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            addKontenSachkonten.WKURS = rwKontenblatt.m_Kurs.ToString();
            addKontenSachkonten.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            addKontenSachkonten.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            addKontenSachkonten.VORANMELDUNGSZEITRAUM = addKontenSachkonten.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);

            addKontenSachkonten.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
            if (addKontenSachkonten.LEISTUNGSDATUM.Year <= 1753)
            {
                addKontenSachkonten.LEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }


            addKontenSachkonten.BELEGLINK = rwKontenblatt.m_BelegLink;

            addKontenSachkonten.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            addKontenSachkonten.UktoKONTO = rwKontenblatt.m_FilialNr;

            addKontenSachkonten.HERKUNFT = rwKontenblatt.m_Herkunft;

            if (!string.IsNullOrEmpty(addKontenSachkonten.HERKUNFT))
            {
                if (addKontenSachkonten.HERKUNFT.Contains(@";"))
                {
                    string[] parts = addKontenSachkonten.HERKUNFT.Split(';');
                    addKontenSachkonten.HERKUNFT = parts[0];
                }
            }
            else
            {
                addKontenSachkonten.HERKUNFT = String.Empty;
            }

            switch (addKontenSachkonten.HERKUNFT)
            {
                case "0":
                    addKontenSachkonten.HerkunftText = "Undefiniert";
                    break;
                case "1":
                    addKontenSachkonten.HerkunftText = "Erfassung";
                    break;
                case "2":
                    addKontenSachkonten.HerkunftText = "Import";
                    break;
                case "3":
                    addKontenSachkonten.HerkunftText = "TopBank";
                    break;
                case "4":
                    addKontenSachkonten.HerkunftText = "Automatik";
                    break;
                case "5":
                    addKontenSachkonten.HerkunftText = "SBA";
                    break;
                case "6":
                    addKontenSachkonten.HerkunftText = "Rechnungseingangsbuch";
                    break;
                case "7":
                    addKontenSachkonten.HerkunftText = "Anlagenbuchhaltung";
                    break;
                case "8":
                    addKontenSachkonten.HerkunftText = "Kanzlei";
                    break;
                case "9":
                    addKontenSachkonten.HerkunftText = "Lohn";
                    break;
                case "10":
                    addKontenSachkonten.HerkunftText = "ADDISON SMART Connect";
                    break;
                case "11":
                    addKontenSachkonten.HerkunftText = "Dauerbuchen";
                    break;
                case "12":
                    addKontenSachkonten.HerkunftText = "Zahlungsverkehr automatisch";
                    break;
                default:
                    addKontenSachkonten.HerkunftText = "Unbekannt";
                    break;
            }

            // Free fields and Buchungs-ID come from the posting, so every split row of one posting
            // gets the same values.
            FillBuchungInfo(rwKontenblatt, faktoren, addKontenSachkonten);

            list.Add(addKontenSachkonten);

            if (faktoren.OptDirektAusgabeJa)
            {
                string PathExportMandantWJ = System.IO.Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                if (!Directory.Exists(PathExportMandantWJ))
                {
                    Directory.CreateDirectory(PathExportMandantWJ);
                }

                List<string> lines = new List<string>();

                // The header is taken from the first list entry, which at this point is the row
                // just added.
                var firstItem = list.FirstOrDefault();

                // Header
                if(!File.Exists(System.IO.Path.Combine(PathExportMandantWJ, DateiDirektausgabe))) { lines.Add($"{firstItem.AusgabeHeader(faktoren)}"); }

                foreach (var liste in list)
                {
                    lines.Add($"{liste.AusgabeAddison(faktoren)}");
                }

                File.AppendAllLines(Path.Combine(PathExportMandantWJ, DateiDirektausgabe), lines.ToArray(), Encoding.Default);

                // Anzahl der Buchungen 
                faktoren.AnzahlKontenblattSachkonten = faktoren.AnzahlKontenblattSachkonten + 1;
                // The counter has grown by one for this split row, since the list holds only that
                // row at this point.
                list.Clear();
                lines.Clear();
            }
            return addKontenSachkonten;
        }




        /// <summary>
        /// Mirror of Kost1Verteilung for Kost2 splits: BETRAG and KOST2 come from the split, KOST1
        /// and every other field from the posting. The three builders share no code apart from
        /// FillBuchungInfo, so a change to field handling has to be repeated in each of them.
        /// </summary>
        private AddKontenSachkonten Kost2Verteilung(RwKontenblatt rwKontenblatt, Faktoren faktoren, RwKostVerteilung rwKostVerteilung, TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten addKontenSachkonten, List<IDataItem> list, string DateiDirektausgabe)
        {

            addKontenSachkonten = new TelroVo.Toolbox.ExportToolbox.Synomex.AddKontenSachkonten();

            addKontenSachkonten.Mandant = faktoren.MandantNummer;

            // Ausgabe Wert für die Kostverteilung
            addKontenSachkonten.BETRAG = Convert.ToDouble(rwKostVerteilung.betrag);
            // The split's KostNummer becomes KOST2; KOST1 is taken from the posting further down.
            addKontenSachkonten.KOST2 = rwKostVerteilung.KostNummer;

            // Restliche Ausgabe Werte    
            addKontenSachkonten.KONTO = rwKontenblatt.m_Konto;
            addKontenSachkonten.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            addKontenSachkonten.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;

            addKontenSachkonten.BELEGDATUM = rwKontenblatt.m_BelegDatum;
            if (addKontenSachkonten.BELEGDATUM.Year <= 1753)
            {
                addKontenSachkonten.BELEGDATUM = new DateTime(1899, 12, 30);
            }
            addKontenSachkonten.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart();
            addKontenSachkonten.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            addKontenSachkonten.GEGENKONTO = rwKontenblatt.m_Gegenkonto;

            // Ersetzung des ; Sonderzeichens im Buchungstext (für TORDEREL-Export)
            if (faktoren.ChkSemikolonBuchungstext)
            {
                addKontenSachkonten.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(@";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                if (addKontenSachkonten.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenSachkonten.BUCHUNGSTEXT = addKontenSachkonten.BUCHUNGSTEXT.Substring(0, 255);
                }
            }
            else
            {
                addKontenSachkonten.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                if (addKontenSachkonten.BUCHUNGSTEXT.Length > 255)
                {
                    addKontenSachkonten.BUCHUNGSTEXT = addKontenSachkonten.BUCHUNGSTEXT.Substring(0, 255);
                }
            }

            // KOST1 stays the posting's value, so a split row shows the posting's Kost1 next to
            // the split's Kost2.
            addKontenSachkonten.KOST1 = rwKontenblatt.m_Kost1;
            addKontenSachkonten.KOSTMENGE = rwKontenblatt.m_Menge;
            addKontenSachkonten.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart();
            string BuchungsDatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            addKontenSachkonten.Periode = BuchungsDatum.Substring(3, 7);

            addKontenSachkonten.ErfassungsDatum = rwKontenblatt.m_Erfassungsdatum;
            if (addKontenSachkonten.ErfassungsDatum.Year <= 1753)
            {
                addKontenSachkonten.ErfassungsDatum = new DateTime(1899, 12, 30);
            }

            if (rwKontenblatt.m_ErfasstVon != null)
            {
                addKontenSachkonten.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }



            addKontenSachkonten.AenderungsDatum = rwKontenblatt.m_GeaendertAm;
            if (addKontenSachkonten.AenderungsDatum.Year <= 1753)
            {
                addKontenSachkonten.AenderungsDatum = new DateTime(1899, 12, 30);
            }

            if (rwKontenblatt.m_GeaendertVon != null)
            {
                addKontenSachkonten.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }

            addKontenSachkonten.FALLART_13b = rwKontenblatt.m_13bFallart;
            addKontenSachkonten.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            addKontenSachkonten.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            addKontenSachkonten.JournalSeite = rwKontenblatt.m_JournalSeite;


            addKontenSachkonten.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
            if (addKontenSachkonten.KOSTLEISTUNGSDATUM.Year <= 1753)
            {
                addKontenSachkonten.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }


            addKontenSachkonten.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            addKontenSachkonten.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            addKontenSachkonten.WKURS = rwKontenblatt.m_Kurs.ToString();
            addKontenSachkonten.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            addKontenSachkonten.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            addKontenSachkonten.VORANMELDUNGSZEITRAUM = addKontenSachkonten.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);

            addKontenSachkonten.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
            if (addKontenSachkonten.LEISTUNGSDATUM.Year <= 1753)
            {
                addKontenSachkonten.LEISTUNGSDATUM = new DateTime(1899, 12, 30);
            }


            addKontenSachkonten.BELEGLINK = rwKontenblatt.m_BelegLink;

            addKontenSachkonten.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            addKontenSachkonten.UktoKONTO = rwKontenblatt.m_FilialNr;

            addKontenSachkonten.HERKUNFT = rwKontenblatt.m_Herkunft;

            if (!string.IsNullOrEmpty(addKontenSachkonten.HERKUNFT))
            {
                if (addKontenSachkonten.HERKUNFT.Contains(@";"))
                {
                    string[] parts = addKontenSachkonten.HERKUNFT.Split(';');
                    addKontenSachkonten.HERKUNFT = parts[0];
                }
            }
            else
            {
                addKontenSachkonten.HERKUNFT = String.Empty;
            }

            switch (addKontenSachkonten.HERKUNFT)
            {
                case "0":
                    addKontenSachkonten.HerkunftText = "Undefiniert";
                    break;
                case "1":
                    addKontenSachkonten.HerkunftText = "Erfassung";
                    break;
                case "2":
                    addKontenSachkonten.HerkunftText = "Import";
                    break;
                case "3":
                    addKontenSachkonten.HerkunftText = "TopBank";
                    break;
                case "4":
                    addKontenSachkonten.HerkunftText = "Automatik";
                    break;
                case "5":
                    addKontenSachkonten.HerkunftText = "SBA";
                    break;
                case "6":
                    addKontenSachkonten.HerkunftText = "Rechnungseingangsbuch";
                    break;
                case "7":
                    addKontenSachkonten.HerkunftText = "Anlagenbuchhaltung";
                    break;
                case "8":
                    addKontenSachkonten.HerkunftText = "Kanzlei";
                    break;
                case "9":
                    addKontenSachkonten.HerkunftText = "Lohn";
                    break;
                case "10":
                    addKontenSachkonten.HerkunftText = "ADDISON SMART Connect";
                    break;
                case "11":
                    addKontenSachkonten.HerkunftText = "Dauerbuchen";
                    break;
                case "12":
                    addKontenSachkonten.HerkunftText = "Zahlungsverkehr automatisch";
                    break;
                default:
                    addKontenSachkonten.HerkunftText = "Unbekannt";
                    break;
            }


            // As for Kost1 splits, every Kost2 split row of one posting gets the same free fields
            // and Buchungs-ID.
            FillBuchungInfo(rwKontenblatt, faktoren, addKontenSachkonten);

            list.Add(addKontenSachkonten);

            if (faktoren.OptDirektAusgabeJa)
            {
                string PathExportMandantWJ = System.IO.Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                if (!Directory.Exists(PathExportMandantWJ))
                {
                    Directory.CreateDirectory(PathExportMandantWJ);
                }

                List<string> lines = new List<string>();

                // The header comes from the first list entry, which is the row just added.
                var firstItem = list.FirstOrDefault();

                // Header
                if(!File.Exists(System.IO.Path.Combine(PathExportMandantWJ, DateiDirektausgabe))) { lines.Add($"{firstItem.AusgabeHeader(faktoren)}"); }

                foreach (var liste in list)
                {
                    lines.Add($"{liste.AusgabeAddison(faktoren)}");
                }

                File.AppendAllLines(Path.Combine(PathExportMandantWJ, DateiDirektausgabe), lines.ToArray(), Encoding.Default);

                // Anzahl der Buchungen 
                faktoren.AnzahlKontenblattSachkonten = faktoren.AnzahlKontenblattSachkonten + 1;
                // Clearing after the write leaves the list empty for the next split or posting.
                list.Clear();
                lines.Clear();
            }
            return addKontenSachkonten;
        }
       

        /// <summary>
        /// Returns a fixed suffix; the direct-output file name built in GetKontenblattSachkonten
        /// uses its own text with _Direkt_ and the mandant number.
        /// </summary>
        public string ExportName()
        {
            return "_Kontenblatt_Sachkonten";
        }

        /// <summary>
        /// Builds the 60 column names, each followed by faktoren.Delimiter, so the line ends with a
        /// delimiter. The order must stay identical to AusgabeAddison; a column added to only one
        /// of them shifts every later value under the wrong heading.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            
                StringBuilder sb = new StringBuilder();

                // The first three columns are not row properties: the mandant, the fiscal year as
                // a short-date range, and the export time.
                sb.Append("Mandant" + faktoren.Delimiter);
                sb.Append("Wirtschaftsjahr" + faktoren.Delimiter);
                sb.Append("Exportdatum" + faktoren.Delimiter);                

                sb.Append("KONTO" + faktoren.Delimiter);
                sb.Append("BUCHUNGSKREIS" + faktoren.Delimiter);
                sb.Append("BUCHUNGSSL" + faktoren.Delimiter);
                sb.Append("BELEGDATUM" + faktoren.Delimiter);
                sb.Append("BELEGNR" + faktoren.Delimiter);
                sb.Append("BUCHSTEUERSL" + faktoren.Delimiter);
                sb.Append("GEGENKONTO" + faktoren.Delimiter);
                sb.Append("BETRAG" + faktoren.Delimiter);
                sb.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
                sb.Append("KOST1" + faktoren.Delimiter);
                sb.Append("KOST2" + faktoren.Delimiter);
                sb.Append("KOSTMENGE" + faktoren.Delimiter);
                sb.Append("BELEGNR2" + faktoren.Delimiter);
                sb.Append("Periode" + faktoren.Delimiter);
                sb.Append("ErfassungsDatum" + faktoren.Delimiter);
                sb.Append("ErfasstVon" + faktoren.Delimiter);
                sb.Append("AenderungsDatum" + faktoren.Delimiter);
                sb.Append("GeaendertVon" + faktoren.Delimiter);
                sb.Append("FALLART_13b" + faktoren.Delimiter);
                sb.Append("BuchungsJahr" + faktoren.Delimiter);
                sb.Append("BuchungsMonat" + faktoren.Delimiter);
                sb.Append("JournalSeite" + faktoren.Delimiter);
                sb.Append("KOSTLEISTUNGSDATUM" + faktoren.Delimiter);
                sb.Append("WAEHRUNGSID" + faktoren.Delimiter);
                sb.Append("WaehrungKuerzel" + faktoren.Delimiter);
                sb.Append("WKURS" + faktoren.Delimiter);
                sb.Append("TransaktionsBetrag" + faktoren.Delimiter);
                sb.Append("VORANMELDUNGSZEITRAUM" + faktoren.Delimiter);
                sb.Append("LEISTUNGSDATUM" + faktoren.Delimiter);
                sb.Append("BELEGLINK" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD1" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD2" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD3" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD4" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD5" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD6" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD7" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD8" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD9" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD10" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD11" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD12" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD13" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD14" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD15" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD16" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD17" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD18" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD19" + faktoren.Delimiter);
                sb.Append("BU_FREIESFELD20" + faktoren.Delimiter);
                sb.Append("m_BuchungsId" + faktoren.Delimiter);
                // WirtschaftsjahrAnfang and WirtschaftsjahrEnde are filled from faktoren.JahrVon
                // and faktoren.JahrBis, not from the row.
                sb.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
                sb.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);
                sb.Append("UktoKONTO" + faktoren.Delimiter);
                sb.Append("ABGESTIMMT" + faktoren.Delimiter);
                sb.Append("HERKUNFT" + faktoren.Delimiter);
                sb.Append("HerkunftText" + faktoren.Delimiter);                

                return sb.ToString();

        }

        /// <summary>
        /// Renders one row in the header's column order. Values are written between delimiters as
        /// they are, with no quoting, which is why BUCHUNGSTEXT can have its semicolons replaced
        /// while the row is filled.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append($"{Mandant}{faktoren.Delimiter}");
            // The same culture-dependent short-date range that names the export folder.
            sb.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // DateTime.Now is read for each row, so rows written in one run can show different
            // export times.
            sb.Append($"{DateTime.Now}{faktoren.Delimiter}");
            sb.Append(KONTO + faktoren.Delimiter);
            sb.Append($"{BUCHUNGSKREIS}{faktoren.Delimiter}");
            sb.Append(BUCHUNGSSL + faktoren.Delimiter);
            // Dates print in the current culture's default date-and-time format, time included;
            // only Periode and VORANMELDUNGSZEITRAUM are pre-formatted text.
            sb.Append($"{BELEGDATUM}{faktoren.Delimiter}");
            sb.Append(BELEGNR + faktoren.Delimiter);
            sb.Append(BUCHSTEUERSL + faktoren.Delimiter);
            sb.Append(GEGENKONTO + faktoren.Delimiter);
            // double and decimal values use the current culture's decimal separator.
            sb.Append($"{BETRAG}{faktoren.Delimiter}");
            sb.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            sb.Append(KOST1 + faktoren.Delimiter);
            sb.Append(KOST2 + faktoren.Delimiter);
            sb.Append($"{KOSTMENGE}{faktoren.Delimiter}");
            sb.Append(BELEGNR2 + faktoren.Delimiter);
            sb.Append(Periode + faktoren.Delimiter);
            sb.Append($"{ErfassungsDatum}{faktoren.Delimiter}");
            sb.Append(ErfasstVon + faktoren.Delimiter);
            sb.Append($"{AenderungsDatum}{faktoren.Delimiter}");
            sb.Append(GeaendertVon + faktoren.Delimiter);
            sb.Append(FALLART_13b + faktoren.Delimiter);
            sb.Append($"{BuchungsJahr}{faktoren.Delimiter}");
            sb.Append($"{BuchungsMonat}{faktoren.Delimiter}");
            sb.Append($"{JournalSeite}{faktoren.Delimiter}");
            sb.Append($"{KOSTLEISTUNGSDATUM}{faktoren.Delimiter}");
            sb.Append(WAEHRUNGSID + faktoren.Delimiter);
            sb.Append(WaehrungKuerzel + faktoren.Delimiter);
            sb.Append(WKURS + faktoren.Delimiter);
            sb.Append($"{TransaktionsBetrag}{faktoren.Delimiter}");
            sb.Append(VORANMELDUNGSZEITRAUM + faktoren.Delimiter);
            sb.Append($"{LEISTUNGSDATUM}{faktoren.Delimiter}");
            sb.Append(BELEGLINK + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD1 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD2 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD3 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD4 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD5 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD6 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD7 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD8 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD9 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD10 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD11 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD12 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD13 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD14 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD15 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD16 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD17 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD18 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD19 + faktoren.Delimiter);
            sb.Append(BU_FREIESFELD20 + faktoren.Delimiter);
            sb.Append($"{m_BuchungsId}{faktoren.Delimiter}");
            // JahrVon and JahrBis appear again here in their full default date-time form, unlike
            // the short-date range in the second column.
            sb.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            sb.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");
            sb.Append(UktoKONTO + faktoren.Delimiter);
            sb.Append($"{ABGESTIMMT}{faktoren.Delimiter}");
            sb.Append(HERKUNFT + faktoren.Delimiter);
            // The last value is also followed by a delimiter, matching the trailing delimiter of
            // the header line.
            sb.Append(HerkunftText + faktoren.Delimiter);

            return sb.ToString();

        }
    }
}
