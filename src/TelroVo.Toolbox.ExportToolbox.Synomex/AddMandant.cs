/*
 * Reads one client's master data from the Addison business-object manager into an AddMandant
 * record and writes it as a delimited text line; it also collects the client's fiscal years into
 * Steuerung. GetMandantStammdaten looks the client up by the number in Faktoren and fills address
 * data from either the company or the private branch. It then adds tax office data and, when the
 * bookkeeping option is set, fiscal-year account settings, and either returns the record or
 * appends it to a file under the export path. AusgabeHeader and AusgabeAddison produce a matching
 * 33-column header and data line joined by Faktoren.Delimiter, and the NEU pair adds four more
 * columns. WirtschaftsjahreHolen fills the two year lists on Steuerung and relies on
 * Wirtschaftsjahre_auslesen to rebuild the object list first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System.Windows.Forms;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One instance holds one client's exported fields; GetMandantStammdaten creates and fills it,
    /// and the IDataItem output methods turn it into text.
    /// </summary>
    public class AddMandant : IDataItem
    {
        #region public Properties

        /// <summary>
        /// Client number copied from Faktoren.MandantNummer; it opens each data row and prefixes
        /// the two combined name columns of AusgabeAddisonNEU.
        /// </summary>
        public int Mandant
        {
            get;
            private set;
        }

        public string Name1
        {
            get;
            private set; 
        }

        public string Name2
        {
            get;
            private set;
        }

        public string KURZBEZ
        {
            get;
            private set;
        }

        public string Strasse
        {
            get;
            private set;
        }

        public string Plz
        {
            get;
            private set;
        }

        public string Ort
        {
            get;
            private set;
        }

        public string Land
        {
            get;
            private set;
        }

        public string PlzPostfach
        {
            get;
            private set;
        }

        public string Postfach
        {
            get;
            private set;
        }

        public string PlzGross
        {
            get;
            private set;
        }

        public string Tel1Nr
        {
            get;
            private set;
        }

        public string Tel2Nr
        {
            get;
            private set;
        }

        public string Fax
        {
            get;
            private set;
        }

        public string Mobil
        {
            get;
            private set;
        }

        public string Email
        {
            get;
            private set;
        }

        public string Url
        {
            get;
            private set;
        }

        /// <summary>
        /// Capped at 254 characters when read for a company client, and always empty for a private
        /// one.
        /// </summary>
        public string UnternehmensGegenstand
        {
            get;
            private set;
        }

        /// <summary>
        /// These start as empty strings so that branches which skip them (private client, no linked
        /// tax office, bookkeeping option off) still write empty columns.
        /// </summary>
        public string FinanzamtNr
        { get; private set; } = string.Empty;
        public string FinanzamtName
        { get; private set; } = string.Empty;
        public string Steuernummer
        { get; private set; } = string.Empty;
        public string Kontenrahmen
        { get; private set; } = string.Empty;
        /// <summary>
        /// Holds the currency value as text with each '1' replaced by 'EUR', so a stored value of 1
        /// becomes 'EUR'.
        /// </summary>
        public string Hauswaehrung
        { get; private set; } = string.Empty;
        public string SvKontoSach
        { get; private set; } = string.Empty;
        public string SvKontoDebitor
        { get; private set; } = string.Empty;
        public string SvKontoKreditor
        { get; private set; } = string.Empty;
        public string DifferenzKontoSach
        { get; private set; } = string.Empty;
        public string DifferenzKontoDebitor
        { get; private set; } = string.Empty ;
        public string DifferenzKontoKreditor
        { get; private set; } = string.Empty;
        public string VerdichtForderungen
        { get; private set; } = string.Empty;
        public string VerdichtVerbindlichkeiten
        { get; private set; } = string.Empty;
        /// <summary>
        /// Text form of the Istversteuerer flag: 0 becomes 'Soll oder Frei', 1 becomes 'Ist', and
        /// any other number stays as its digits.
        /// </summary>
        public string Versteuerung
        { get; private set; } = string.Empty;


        #endregion

        #region Mandantendaten
        /// <summary>
        /// Zugriff auf Wirtschaftsjahre
        /// </summary>
        public void WirtschaftsjahreHolen(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {


            // MandantNummer goes through Convert.ToInt32, and a result of zero or below shows
            // 'Kein Mandant ausgewählt' and reads nothing.
            int intMandNr = 0;
            //Mandant auswählen
            intMandNr = Convert.ToInt32(faktoren.MandantNummer);
            if (intMandNr > 0)
            {
                AddProject fibuProject;
                // The business-object manager is indexed by client number; whether the client has
                // a bookkeeping project decides between reading real years and the calendar-year
                // fallback.
                IAddMandant mand = addBOManager[intMandNr];

                try
                {

                    fibuProject = mand.GetFibuProject;
                    if (fibuProject != null)
                    {
                        // A separate AddFibuProjectImp is attached to the same client number and
                        // used for reading years; the project from GetFibuProject only decides
                        // which branch runs.
                        AddFibuProjectImp fibuProjekt = new AddFibuProjectImp();

                        fibuProjekt.AttachMandantenNr(intMandNr);
                        // Must run before the formatting loop, because it rebuilds
                        // Liste_wirtschaftsjahre, which that loop reads.
                        Wirtschaftsjahre_auslesen(steuerung, mand, fibuProjekt);
                        //Addison-Faktor für Wirtschaftsjahre - über steuerung.Liste_wirtschaftsjahre füllen
                        if (steuerung.Liste_wirtschaftsjahre.Count > 0)
                        {
                            // Runs only when the bookkeeping project exists; any exception while
                            // reading is reported and leaves the lists as far as they got.
                            foreach (RwFibuWJ wj in steuerung.Liste_wirtschaftsjahre)
                            {
                                // Each year becomes 'begin - end' in the current culture's short
                                // date form; entries are appended to whatever the string list
                                // already holds, since this method does not clear it.
                                steuerung.Liste_wirtschaftsjahreString.Add(string.Format("{0} - {1}", wj.m_Beginn.ToShortDateString(), wj.m_Ende.ToShortDateString()));
                            }
                        }
                    }
                    else
                    {
                        // Without a bookkeeping project the current calendar year is added as one
                        // entry built from fixed day and month text, so for year N it reads
                        // '01.01.N - 31.12.N'; Liste_wirtschaftsjahre is left untouched here.
                        string wjAnfang = string.Format("01.01.{0}", DateTime.Now.Year.ToString());
                        string wjEnde = string.Format("31.12.{0}", DateTime.Now.Year.ToString());

                        steuerung.Liste_wirtschaftsjahreString.Add(string.Format("{0} - {1}", wjAnfang, wjEnde));
                    }


                }
                catch (Exception ex)
                {
                    // After showing the message the method returns normally, so callers cannot
                    // tell from the return that reading failed.
                    System.Windows.Forms.MessageBox.Show("Wirtschaftsjahre konnten nicht gelesen werden: " + ex.Message);
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Kein Mandant ausgewählt");
            }


        }

        /// <summary>
        /// Counts the fiscal years by probing the project's indexer from 0 until it returns null,
        /// then adds them from the highest index down to 0, so the list ends up in reverse index
        /// order. Example: entries at 0, 1 and 2 with null at 3 leave i at 3, step back to 2, and
        /// add 2, 1, 0. If index 0 is already null, i becomes -1 and the list stays empty.
        /// </summary>
        private void Wirtschaftsjahre_auslesen(Steuerung steuerung, IAddMandant addMandant, AddFibuProjectImp fibuprojekt)
        {

            /*********************************************************************
             *                                                                   *
             *Hier sollen alle Wirtschaftsjahre ausgelesen werden und in eine    *
             *   Liste geschrieben werden!                                       *
             *                                                                   *
             *                                                                   *
             *********************************************************************/
            RwFibuWJ wj;
            int i = 0;

            wj = fibuprojekt[i];
            // The list is replaced here, so years from an earlier call are dropped; the string
            // list filled by the caller is cleared by the caller.
            steuerung.Liste_wirtschaftsjahre = new List<RwFibuWJ>();


            // This loop only finds the end; each index is read again in the second loop.
            while (wj != null)
            {
                i++;
                wj = fibuprojekt[i];
            }

            // Steps back from the first null index to the last valid one.
            i--;
            while (i >= 0)
            {
                wj = fibuprojekt[i];
                steuerung.Liste_wirtschaftsjahre.Add(wj);
                i--;
            }
        }
        #endregion

        /// <summary>
        /// Mandantstammdaten holen
        /// </summary>
        public List<IDataItem> GetMandantStammdaten(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Holds at most one item, and it is returned to the caller only when direct output is
            // off, because the direct-output branch clears it after writing.
            List<IDataItem> exportItems = new List<IDataItem>();

            //SPeziell für einzel Mandant 
            //wir definierten eine EINE Addison Wirtschaftsjahr
            AddProject fibuProject;
            IAddMandant addMandant;
            AddFibuProjectImp fibuProjekt;
            RwSachkonten pKonto = new RwSachkonten();
            RwFibuKonto pDebKonto = new RwFibuKonto();
            RwFibuWJ fibuWJ = new RwFibuWJ();

            /***Für Auswahl Mandant und Wirtschaftsjahr muss dieser Code wiederholt werden...*/
            string zeitstempel = Faktoren.Zeitstempel;
            // The file name is fixed before the lookup. Example: client 12 with the text option on
            // and the timestamp option off gives '12_Direkt_Stamm_Mandant.txt'; with the timestamp
            // option on, '_' plus Faktoren.Zeitstempel goes before the extension.
            string sExtension = ".csv";
            if (faktoren.OptExportTxt)
            {
                sExtension = ".txt";
            }

            string exportFileName = string.Empty;

            if (faktoren.OptTimestampYes)
            {
                exportFileName = faktoren.MandantNummer + "_Direkt_Stamm_Mandant" + "_" + zeitstempel + sExtension;
            }
            else
            {
                exportFileName = faktoren.MandantNummer + "_Direkt_Stamm_Mandant" + sExtension;
            }

            // If the manager returns null, nothing is built or written and an empty list comes
            // back.
            addMandant = addBOManager[faktoren.MandantNummer]; //schwer gemacht :) ist aber einfacher in C#

            if (addMandant != null)
            {
                // A new instance is filled rather than this one, so the object the method is
                // called on stays unchanged.
                AddMandant mand = new AddMandant(); 

                mand.Mandant = faktoren.MandantNummer;

                mand.Name1 = addMandant.m_Name;
                mand.Name2 = addMandant.m_Name2;
                mand.KURZBEZ = addMandant.m_Kurzname;

                //Wegen private Zweig darf ich nicht m_pFirmenMandant.m_Strasse direkt  ausgeben
                if (addMandant.IsTypPrivat != 1)
                {

                    // Company clients read address fields from m_pFirmenMandant, and any exception
                    // in this block blanks all address fields and the business purpose together,
                    // so no half-filled address leaves this block.
                    try
                    {
                        mand.Strasse = addMandant.m_pFirmenMandant.m_Strasse;
                        mand.Plz = addMandant.m_pFirmenMandant.m_PLZ;
                        mand.Ort = addMandant.m_pFirmenMandant.m_Ort;
                        mand.Land = addMandant.m_pFirmenMandant.m_Staat;
                        mand.PlzPostfach = addMandant.m_pFirmenMandant.m_PLZPostfach;
                        mand.Postfach = addMandant.m_pFirmenMandant.m_Postfach;
                        mand.PlzGross = addMandant.m_pFirmenMandant.m_PLZGrossempf;
                        mand.Tel1Nr = addMandant.m_pFirmenMandant.m_Tel1;
                        mand.Tel2Nr = addMandant.m_pFirmenMandant.m_Tel2;
                        mand.Fax = addMandant.m_pFirmenMandant.m_Fax;
                        mand.Mobil = addMandant.m_pFirmenMandant.m_Mobil;
                        mand.Email = addMandant.m_pFirmenMandant.m_Email;
                        mand.Url = addMandant.m_pFirmenMandant.m_URL;
                        // andere Felder m_Unternehmensgegenstand 
                        try
                        {
                            // Count() counts characters through LINQ; a text of 300 characters is
                            // cut to its first 254, and one of 254 or fewer is kept. An exception
                            // here, such as from a null value, blanks only this field and keeps
                            // the address.
                            mand.UnternehmensGegenstand = addMandant.m_Unternehmensgegenstand;

                            if (mand.UnternehmensGegenstand.Count() > 254)
                            {
                                mand.UnternehmensGegenstand = mand.UnternehmensGegenstand.Substring(0, 254);
                            }

                        }
                        catch (Exception)
                        {
                            mand.UnternehmensGegenstand = string.Empty;
                        }
                    }
                    catch (Exception)
                    {
                        mand.Strasse = string.Empty;
                        mand.Plz = string.Empty;
                        mand.Ort = string.Empty;
                        mand.Land = string.Empty;
                        mand.PlzPostfach = string.Empty;
                        mand.Postfach = string.Empty;
                        mand.PlzGross = string.Empty;
                        mand.Tel1Nr = string.Empty;
                        mand.Tel2Nr = string.Empty;
                        mand.Fax = string.Empty;
                        mand.Mobil = string.Empty;
                        mand.Email = string.Empty;
                        mand.Url = string.Empty;
                        mand.UnternehmensGegenstand = string.Empty;
                    }
                    // Tax office number, tax office name and the client's tax number are read only
                    // when a tax office is linked; otherwise they keep their empty defaults. Each
                    // has its own try, so one failing value does not blank the others.
                    if (addMandant.m_pFinanzamt != null)
                    {
                        try
                        {
                            // Both null and empty map to empty here, while the name and tax number
                            // below check only for null.
                            mand.FinanzamtNr = !string.IsNullOrEmpty(addMandant.m_pFinanzamt.m_FAnr) ? addMandant.m_pFinanzamt.m_FAnr : string.Empty;
                        }
                        catch (Exception)
                        {
                            mand.FinanzamtNr = string.Empty;
                        }

                        try
                        {
                            mand.FinanzamtName = addMandant.m_pFinanzamt.m_Kurzname != null ? addMandant.m_pFinanzamt.m_Kurzname : string.Empty;
                        }
                        catch (Exception)
                        {
                            mand.FinanzamtName = string.Empty;
                        }

                        try
                        {
                            mand.Steuernummer = addMandant.m_Steuernummer != null ? addMandant.m_Steuernummer : string.Empty;
                        }
                        catch (Exception)
                        {
                            mand.Steuernummer = string.Empty;
                        }

                    }


                    // Account settings are read only for company clients that have a bookkeeping
                    // project, and only when ChkProgFibu is set; otherwise those columns stay
                    // empty.
                    fibuProject = addMandant.GetFibuProject;
                    if (fibuProject != null)
                    {
                        // An exception from creating or attaching the project, or from the year
                        // search, is swallowed by the outer catch; the fiscal-year columns keep
                        // their defaults and the export goes on.
                        try
                        {
                            fibuProjekt = new AddFibuProjectImp();
                            fibuProjekt.AttachMandantenNr(faktoren.MandantNummer);

                            if (faktoren.ChkProgFibu)
                            {
                                // The fiscal year is chosen by the month and year of JahrVon, so
                                // the day of that date has no effect.
                                fibuWJ = fibuProjekt.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                                pKonto = fibuWJ.m_Sachkonten;
                                pDebKonto = pKonto.GetFirst;
                                // Any exception while copying the year's settings blanks all
                                // eleven of them together.
                                try
                                {
                                    mand.Kontenrahmen = fibuWJ.m_Kontenrahmen.ToString();
                                    mand.Hauswaehrung = fibuWJ.m_Hauswaehrung.ToString().Replace("1", "EUR"); ;
                                    mand.SvKontoSach = fibuWJ.m_BilanzEroeffnungsKonto;
                                    mand.SvKontoDebitor = fibuWJ.m_BilanzEroeffnungDebitorKonto;
                                    mand.SvKontoKreditor = fibuWJ.m_BilanzEroeffnungKreditorKonto;
                                    mand.DifferenzKontoSach = fibuWJ.m_DifferenzenKonto;
                                    mand.DifferenzKontoDebitor = fibuWJ.m_DifferenzenDebitorKonto;
                                    mand.DifferenzKontoKreditor = fibuWJ.m_DifferenzenKreditorKonto;
                                    // Both compaction values are read at index 0, the first
                                    // through the year's indexer and the second through its
                                    // accessor method.
                                    mand.VerdichtForderungen = fibuWJ[0];
                                    mand.VerdichtVerbindlichkeiten = fibuWJ.get_m_VerdichtVerbindlichkeiten(0);
                                    mand.Versteuerung = fibuWJ.m_Istversteuerer.ToString();
                                    if (mand.Versteuerung == "0")
                                    {
                                        mand.Versteuerung = "Soll oder Frei";
                                    } else if (mand.Versteuerung == "1")
                                    {
                                        mand.Versteuerung = "Ist";
                                    }
                                }
                                catch (Exception)
                                {
                                    mand.Kontenrahmen = string.Empty;
                                    mand.Hauswaehrung = string.Empty;
                                    mand.SvKontoSach = string.Empty;
                                    mand.SvKontoDebitor = string.Empty;
                                    mand.SvKontoKreditor = string.Empty;
                                    mand.DifferenzKontoSach = string.Empty;
                                    mand.DifferenzKontoDebitor = string.Empty;
                                    mand.DifferenzKontoKreditor = string.Empty;
                                    mand.VerdichtForderungen = string.Empty;
                                    mand.VerdichtVerbindlichkeiten = string.Empty;
                                    mand.Versteuerung = string.Empty;
                                }
                            }
                            else
                            {
                                //Debitorenkonten entfallen
                            }
                                
                        }
                        catch (Exception)
                        {
                        }
                        
                    }
                }
                else
                {
                    // Private clients read the same fields from m_pPrivatMandant without a catch,
                    // so an exception here reaches the caller; their tax office and account
                    // columns stay empty.
                    mand.Strasse = addMandant.m_pPrivatMandant.m_Strasse;
                    mand.Plz = addMandant.m_pPrivatMandant.m_PLZ;
                    mand.Ort = addMandant.m_pPrivatMandant.m_Ort;
                    mand.Land = addMandant.m_pPrivatMandant.m_Staat;
                    mand.PlzPostfach = addMandant.m_pPrivatMandant.m_PLZPostfach;
                    mand.Postfach = addMandant.m_pPrivatMandant.m_Postfach;
                    mand.PlzGross = addMandant.m_pPrivatMandant.m_PLZGrossempf;
                    mand.Tel1Nr = addMandant.m_pPrivatMandant.m_Tel1;
                    mand.Tel2Nr = addMandant.m_pPrivatMandant.m_Tel2;
                    mand.Fax = addMandant.m_pPrivatMandant.m_Fax;
                    mand.Mobil = addMandant.m_pPrivatMandant.m_Mobil;
                    mand.Email = addMandant.m_pPrivatMandant.m_Email;
                    mand.Url = addMandant.m_pPrivatMandant.m_URL;
                    mand.UnternehmensGegenstand = string.Empty;
                }

                exportItems.Add(mand);

                if (faktoren.OptDirektAusgabeJa)
                {
                    // Files go to PathExport, then the client number, then a folder named
                    // 'JahrVon-JahrBis' in short date form, so each client and period gets its own
                    // folder.
                    string exportPath = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                    if (!Directory.Exists(exportPath))
                    {
                        Directory.CreateDirectory(exportPath);
                    }


                    List<string> lines = new List<string>();
                    IDataItem first = exportItems.FirstOrDefault();
                    // The header is written only when the file does not exist yet, and later runs
                    // with the same name append data lines under the existing header. With the
                    // timestamp option each run gets a new file and so its own header.
                    if (!File.Exists(Path.Combine(exportPath, exportFileName)))
                    {
                        // first is the item added just above, so it is not null at this point.
                        lines.Add(first.AusgabeHeader(faktoren).ToString());
                    }
                    
                    foreach (IDataItem row in exportItems)
                    {
                        lines.Add(row.AusgabeAddison(faktoren).ToString());
                    }
                    
                    // AppendAllLines creates the file if it is missing and writes the lines with
                    // Encoding.Default.
                    File.AppendAllLines(Path.Combine(exportPath, exportFileName), lines.ToArray(), Encoding.Default);

                    // Clearing after writing means the method returns an empty list in
                    // direct-output mode, and the record then exists only in the file.
                    exportItems.Clear();
                    lines.Clear();

                }
            }
            return exportItems;
        }



        /// <summary>
        /// Returns the suffix without the '_Direkt' part that the direct-output file name above
        /// contains.
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Mandant";
        }

        /// <summary>
        /// Header for the 37-column layout: the 33 columns of AusgabeHeader in the same order, plus
        /// two combined number-and-name columns and the fiscal-year start and end. As in every
        /// output method here, each name is followed by the delimiter, so the line ends with one.
        /// </summary>
        public string AusgabeHeaderNEU(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Mandant" + faktoren.Delimiter);
            sb.Append("Exportdatum" + faktoren.Delimiter);
            sb.Append("Name1" + faktoren.Delimiter);
            sb.Append("Name2" + faktoren.Delimiter);
            sb.Append("KURZBEZ" + faktoren.Delimiter);
            sb.Append("Strasse" + faktoren.Delimiter);
            sb.Append("Plz" + faktoren.Delimiter);
            sb.Append("Ort" + faktoren.Delimiter);
            sb.Append("Land" + faktoren.Delimiter);
            sb.Append("PlzPostfach" + faktoren.Delimiter);
            sb.Append("Postfach" + faktoren.Delimiter);
            sb.Append("PlzGross" + faktoren.Delimiter);
            sb.Append("Tel1Nr" + faktoren.Delimiter);
            sb.Append("Tel2Nr" + faktoren.Delimiter);
            sb.Append("Fax" + faktoren.Delimiter);
            sb.Append("Mobil" + faktoren.Delimiter);
            sb.Append("Email" + faktoren.Delimiter);
            sb.Append("Url" + faktoren.Delimiter);
            sb.Append("UnternehmensGegenstand" + faktoren.Delimiter);
            sb.Append("FinanzamtNr" + faktoren.Delimiter);
            sb.Append("FinanzamtName" + faktoren.Delimiter);
            sb.Append("Steuernummer" + faktoren.Delimiter);
            sb.Append("Kontenrahmen" + faktoren.Delimiter);
            sb.Append("Hauswaehrung" + faktoren.Delimiter);
            sb.Append("SvKontoSach" + faktoren.Delimiter);
            sb.Append("SvKontoDebitor" + faktoren.Delimiter);
            sb.Append("SvKontoKreditor" + faktoren.Delimiter);
            sb.Append("DifferenzKontoSach" + faktoren.Delimiter);
            sb.Append("DifferenzKontoDebitor" + faktoren.Delimiter);
            sb.Append("DifferenzKontoKreditor" + faktoren.Delimiter);
            sb.Append("VerdichtForderungen" + faktoren.Delimiter);
            sb.Append("VerdichtVerbindlichkeiten" + faktoren.Delimiter);
            sb.Append("Versteuerung" + faktoren.Delimiter);
            sb.Append("Nr_Name1" + faktoren.Delimiter);
            sb.Append("Nr_KurzBez" + faktoren.Delimiter);
            sb.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            sb.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

            return sb.ToString();
        }

        /// <summary>
        /// Data line that matches AusgabeHeaderNEU column for column, so a change to one needs the
        /// same change in the other.
        /// </summary>
        public string AusgabeAddisonNEU(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(string.Format("{0}{1}", Mandant, faktoren.Delimiter));
            // The export date is the time of formatting, taken from DateTime.Now in the current
            // culture's default format.
            sb.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));

            // Null strings concatenate as empty, so fields that were never set still produce an
            // empty column and keep the column count.
            sb.Append(Name1 + faktoren.Delimiter);
            sb.Append(Name2 + faktoren.Delimiter);
            sb.Append(KURZBEZ + faktoren.Delimiter);
            sb.Append(Strasse + faktoren.Delimiter);
            sb.Append(Plz + faktoren.Delimiter);
            sb.Append(Ort + faktoren.Delimiter);
            sb.Append(Land + faktoren.Delimiter);
            sb.Append(PlzPostfach + faktoren.Delimiter);
            sb.Append(Postfach + faktoren.Delimiter);
            sb.Append(PlzGross + faktoren.Delimiter);
            sb.Append(Tel1Nr + faktoren.Delimiter);
            sb.Append(Tel2Nr + faktoren.Delimiter);
            sb.Append(Fax + faktoren.Delimiter);
            sb.Append(Mobil + faktoren.Delimiter);
            sb.Append(Email + faktoren.Delimiter);
            sb.Append(Url + faktoren.Delimiter);

            sb.Append(UnternehmensGegenstand + faktoren.Delimiter);

            sb.Append(FinanzamtNr + faktoren.Delimiter);
            sb.Append(FinanzamtName + faktoren.Delimiter);
            sb.Append(Steuernummer + faktoren.Delimiter);
            sb.Append(Kontenrahmen + faktoren.Delimiter);
            sb.Append(Hauswaehrung + faktoren.Delimiter);
            sb.Append(SvKontoSach + faktoren.Delimiter);
            sb.Append(SvKontoDebitor + faktoren.Delimiter);
            sb.Append(SvKontoKreditor + faktoren.Delimiter);
            sb.Append(DifferenzKontoSach + faktoren.Delimiter);
            sb.Append(DifferenzKontoDebitor + faktoren.Delimiter);
            sb.Append(DifferenzKontoKreditor + faktoren.Delimiter);
            sb.Append(VerdichtForderungen + faktoren.Delimiter);
            sb.Append(VerdichtVerbindlichkeiten + faktoren.Delimiter);

            sb.Append(Versteuerung + faktoren.Delimiter);

            // Combined columns; for client 12 with short name 'ABC' the second one gives '12 -
            // ABC'.
            sb.Append(string.Format("{0}{1}{2}{3}", Mandant, " - ", Name1, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}{2}{3}", Mandant, " - ", KURZBEZ, faktoren.Delimiter));
            // JahrVon and JahrBis use the default DateTime format, which includes the time, unlike
            // the short dates in the export folder name.
            sb.Append(string.Format("{0}{1}", faktoren.JahrVon, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", faktoren.JahrBis, faktoren.Delimiter));

            return sb.ToString();
        }


        /// <summary>
        /// Header of the 33-column layout that GetMandantStammdaten writes in direct output; its
        /// column order must match AusgabeAddison.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Mandant" + faktoren.Delimiter);
            sb.Append("Exportdatum" + faktoren.Delimiter);
            sb.Append("Name1" + faktoren.Delimiter);
            sb.Append("Name2" + faktoren.Delimiter);
            sb.Append("KURZBEZ" + faktoren.Delimiter);
            sb.Append("Strasse" + faktoren.Delimiter);
            sb.Append("Plz" + faktoren.Delimiter);
            sb.Append("Ort" + faktoren.Delimiter);
            sb.Append("Land" + faktoren.Delimiter);
            sb.Append("PlzPostfach" + faktoren.Delimiter);
            sb.Append("Postfach" + faktoren.Delimiter);
            sb.Append("PlzGross" + faktoren.Delimiter);
            sb.Append("Tel1Nr" + faktoren.Delimiter);
            sb.Append("Tel2Nr" + faktoren.Delimiter);
            sb.Append("Fax" + faktoren.Delimiter);
            sb.Append("Mobil" + faktoren.Delimiter);
            sb.Append("Email" + faktoren.Delimiter);
            sb.Append("Url" + faktoren.Delimiter);
            sb.Append("UnternehmensGegenstand" + faktoren.Delimiter);
            sb.Append("FinanzamtNr" + faktoren.Delimiter);
            sb.Append("FinanzamtName" + faktoren.Delimiter);
            sb.Append("Steuernummer" + faktoren.Delimiter);
            sb.Append("Kontenrahmen" + faktoren.Delimiter);
            sb.Append("Hauswaehrung" + faktoren.Delimiter);
            sb.Append("SvKontoSach" + faktoren.Delimiter);
            sb.Append("SvKontoDebitor" + faktoren.Delimiter);
            sb.Append("SvKontoKreditor" + faktoren.Delimiter);
            sb.Append("DifferenzKontoSach" + faktoren.Delimiter);
            sb.Append("DifferenzKontoDebitor" + faktoren.Delimiter);
            sb.Append("DifferenzKontoKreditor" + faktoren.Delimiter);
            sb.Append("VerdichtForderungen" + faktoren.Delimiter);
            sb.Append("VerdichtVerbindlichkeiten" + faktoren.Delimiter);
            sb.Append("Versteuerung" + faktoren.Delimiter);

            return sb.ToString();
        }

        /// <summary>
        /// Data line for the 33-column header; field values are written as they are, with only the
        /// delimiter after each one.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(string.Format("{0}{1}", Mandant, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));

            sb.Append(Name1 + faktoren.Delimiter);
            sb.Append(Name2 + faktoren.Delimiter);
            sb.Append(KURZBEZ + faktoren.Delimiter);
            sb.Append(Strasse + faktoren.Delimiter);
            sb.Append(Plz + faktoren.Delimiter);
            sb.Append(Ort + faktoren.Delimiter);
            sb.Append(Land + faktoren.Delimiter);
            sb.Append(PlzPostfach + faktoren.Delimiter);
            sb.Append(Postfach + faktoren.Delimiter);
            sb.Append(PlzGross + faktoren.Delimiter);
            sb.Append(Tel1Nr + faktoren.Delimiter);
            sb.Append(Tel2Nr + faktoren.Delimiter);
            sb.Append(Fax + faktoren.Delimiter);
            sb.Append(Mobil + faktoren.Delimiter);
            sb.Append(Email + faktoren.Delimiter);
            sb.Append(Url + faktoren.Delimiter);
            sb.Append(UnternehmensGegenstand + faktoren.Delimiter);
            sb.Append(FinanzamtNr + faktoren.Delimiter);
            sb.Append(FinanzamtName + faktoren.Delimiter);
            sb.Append(Steuernummer + faktoren.Delimiter);
            sb.Append(Kontenrahmen + faktoren.Delimiter);
            sb.Append(Hauswaehrung + faktoren.Delimiter);
            sb.Append(SvKontoSach + faktoren.Delimiter);
            sb.Append(SvKontoDebitor + faktoren.Delimiter);
            sb.Append(SvKontoKreditor + faktoren.Delimiter);
            sb.Append(DifferenzKontoSach + faktoren.Delimiter);
            sb.Append(DifferenzKontoDebitor + faktoren.Delimiter);
            sb.Append(DifferenzKontoKreditor + faktoren.Delimiter);
            sb.Append(VerdichtForderungen + faktoren.Delimiter);
            sb.Append(VerdichtVerbindlichkeiten + faktoren.Delimiter);
            sb.Append(Versteuerung + faktoren.Delimiter);

            return sb.ToString();
        }
    }
}
