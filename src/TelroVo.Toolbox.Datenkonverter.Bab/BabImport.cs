/*
 * Reads pipe-delimited .unl export files and index.xml files from a folder tree. It turns them
 * into account master data, booking records and trial-balance rows, all held in public lists on
 * one BabImport instance. FaktorenImportieren must run first, because the import steps read number
 * ranges, multipliers and flags from faktoren. Ordnerauslesen clears the lists and then, depending
 * on faktoren.Aufbereitung, feeds fib_prisum.unl lines to Kontenstamm and Buchungssaetze and
 * bil_bk.unl lines to Saldenlisten; MandantenstammEinlesen fills the client list on its own.
 * DateienErstellen then passes the collected lists to the common output writer, and throughout,
 * account numbers go through the KonverterKonto mapping and are split into main and sub account
 * where the result holds a dot.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using System.Text.RegularExpressions;

namespace TelroVo.Toolbox.Datenkonverter.Bab
{
    /// <summary>
    /// Holds all imported data as mutable lists that Ordnerauslesen clears and refills, so one
    /// instance can serve several runs. Callers should read the lists only after an import:
    /// Kontenstamm and Saldenlisten replace them with new List instances, so references taken
    /// earlier no longer see the results.
    /// </summary>
    public class BabImport
    {
        /// <summary>
        /// Maps each raw account number through KonverterKonto depending on
        /// faktoren.KrWechselAktiv; the callers treat a result that contains a dot as main account
        /// and sub account separated by that dot.
        /// </summary>
        public KrUmleitungImport krUmleitungImport = new KrUmleitungImport();
        /// <summary>
        /// Used only by Buchungssaetze: SkipKontoCheck yields the account to book on, and a result
        /// below 1 drops the whole source line, its split bookings included.
        /// </summary>
        public SkipKontenImport skipKontenImport = new SkipKontenImport();
        /// <summary>
        /// Settings for the run, set only by FaktorenImportieren; until then it is null and
        /// Ordnerauslesen and the parsers fail with a NullReferenceException on first access.
        /// </summary>
        public Faktoren faktoren { get; private set; }

        //Listen
        public List<string> ListeStammMandant { get; set; } = new List<string>();
        /// <summary>
        /// Sachkonten taken from fib_prisum.unl; after Kontenstamm they are sorted by numeric
        /// account and hold each account number once, and Saldenlisten looks up account names here.
        /// </summary>
        public List<Sachkonto> ListeStammSachkonten { get; set; } = new List<Sachkonto>();
        /// <summary>
        /// Sub accounts split off from dotted account numbers in Kontenstamm; unlike the other
        /// master lists this one is neither sorted nor de-duplicated.
        /// </summary>
        public List<Unterkonto> ListeStammUnterkonten { get; set; } = new List<Unterkonto>();
        /// <summary>
        /// Person accounts whose number after mapping and expansion lies strictly between
        /// faktoren.NeuBisSachkonten and faktoren.NeuVonKreditoren.
        /// </summary>
        public List<Personenkonto> ListeStammDebitoren { get; set; } = new List<Personenkonto>();
        /// <summary>
        /// Person accounts outside that range, that is every account at or above NeuVonDebitoren
        /// that did not qualify as Debitor.
        /// </summary>
        public List<Personenkonto> ListeStammKreditoren { get; set; } = new List<Personenkonto>();
        /// <summary>
        /// Booking records from Buchungssaetze in file order, each main booking followed by its
        /// split bookings; only bookings whose business-year month lies in the configured period
        /// are kept.
        /// </summary>
        public List<Buchung> ListeBuchung { get; set; } = new List<Buchung>();
        /// <summary>
        /// Trial-balance rows from bil_bk.unl, re-sorted by numeric account after every added row.
        /// </summary>
        public List<Saldo> ListeSaldenSachkonten { get; set; } = new List<Saldo>();
        public List<Saldo> ListeSaldenDebitoren { get; set; } = new List<Saldo>();
        public List<Saldo> ListeSaldenKreditoren { get; set; } = new List<Saldo>();
        public List<OffenerPosten> ListeOpDebitoren { get; set; } = new List<OffenerPosten>();
        public List<OffenerPosten> ListeOpKreditoren { get; set; } = new List<OffenerPosten>();
        public List<OffenerPosten> ListeOpSachkonten { get; set; } = new List<OffenerPosten>();
        private List<OffenerPosten> ListeOffenePosten { get; set; } = new List<OffenerPosten>();

        /// <summary>
        ///  faktoren defaults aus listefaktoren übernehmen
        /// </summary>
        /// <param name="ListeFaktoren"></param>
        public void FaktorenImportieren(List<Faktoren> ListeFaktoren)
        {
            // Takes the first entry as the run settings; further entries are ignored, and an empty
            // list throws ArgumentOutOfRangeException.
            this.faktoren = ListeFaktoren[0];
        }

        /// <summary>
        /// Runs the import for faktoren.PathImport and all its subfolders. Each pass enumerates
        /// every *.unl file again and reacts only to the file names it knows. If several subfolders
        /// hold a matching file, all of them are processed and their results accumulate.
        /// Aufbereitung "0" reads accounts, bookings and balances, "1" reads balances and bookings,
        /// and any other value imports nothing.
        /// </summary>
        public void Ordnerauslesen()
        {
            //Liste zum einlesen der Stammkonten
            List<string> FileContent = new List<string> { };
            List<string> FileContentSachkonten = new List<string> { };
            List<string> FileContentBuchung = new List<string> { };
            List<string> FileContentSaldoList = new List<string> { };

            //löschen vorher bücher für variable Planung
            ListeStammDebitoren.Clear();
            ListeStammKreditoren.Clear();
            ListeStammSachkonten.Clear();
            ListeStammUnterkonten.Clear();
            ListeBuchung.Clear();            
            ListeSaldenDebitoren.Clear();
            ListeSaldenKreditoren.Clear();
            ListeSaldenSachkonten.Clear();
            ListeOffenePosten.Clear();

            string pathStammkontenDebitoren;
            string pathSaldolistenDateiname, pathFibuBuchungssatzDatei;

            FileInfo PathEingabeBabOrdner;

            // The passes inside each case run one after another. In case "0" Kontenstamm must
            // finish before Saldenlisten, because Saldenlisten takes account names from
            // ListeStammSachkonten.
            switch (this.faktoren.Aufbereitung)
            {
                case "0":
                    // Array für alle unl files
                    // Einlesen Kontenstamm                    
                    foreach (string _fileStammkonten in Directory.EnumerateFiles(this.faktoren.PathImport, "*.unl", SearchOption.AllDirectories))
                    {
                        PathEingabeBabOrdner = new FileInfo(_fileStammkonten);                         
                        // Lower-casing makes the file name check case-insensitive, so
                        // FIB_PRISUM.UNL matches as well.
                        string _low = PathEingabeBabOrdner.Name.ToLower();
                        
                        switch (_low)
                        {
                            case "fib_prisum.unl":
                                // Account master data comes from the same fib_prisum.unl as the
                                // bookings. It is read when either Debitoren or Kreditoren are
                                // requested, and Sachkonten are filled in both cases because
                                // Kontenstamm fills all master lists.
                                if ((this.faktoren.ChkDebitoren) || (this.faktoren.ChkKreditoren))
                                {
                                    pathStammkontenDebitoren = PathEingabeBabOrdner.ToString();
                                    try
                                    {
                                        // Reads with Encoding.Default, whose meaning depends on
                                        // the runtime and system; names with umlauts come through
                                        // correctly only when it matches the encoding of the
                                        // export.
                                        FileContent = System.IO.File.ReadAllLines(pathStammkontenDebitoren, System.Text.Encoding.Default).ToList();

                                        // Kontenstamm appends to the master lists and then
                                        // re-sorts and de-duplicates them, so a second matching
                                        // file in another subfolder merges with the first.
                                        Kontenstamm(FileContent);
                                    }
                                    catch (Exception mistake)
                                    {
                                        // Shows the exception text and rethrows, so the caller
                                        // sees the failure and the remaining passes do not run.
                                        MessageBox.Show(mistake.Message, "Hinweis Import Konten aus Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        throw;
                                    }

                                }
                                break;
                        }

                    }

                    // Einlesen Buchungssätze
                    foreach (string _fileBuchung in Directory.EnumerateFiles(this.faktoren.PathImport, "*.unl", SearchOption.AllDirectories))
                    {
                        PathEingabeBabOrdner = new FileInfo(_fileBuchung);                                                 
                        string _low = PathEingabeBabOrdner.Name.ToLower();
                        
                        switch (_low)
                        {
                            case "fib_prisum.unl":
                                // A second pass over the same files; bookings are read
                                // independently of the account flags.
                                if (this.faktoren.ChkBuchungen)
                                {
                                    pathFibuBuchungssatzDatei = PathEingabeBabOrdner.ToString();
                                    try
                                    {
                                        FileContentBuchung = System.IO.File.ReadAllLines(pathFibuBuchungssatzDatei, System.Text.Encoding.Default).ToList();

                                        // Buchungssaetze handles errors in single lines itself
                                        // through a dialog, so only what it lets escape, such as a
                                        // failure in its second parse attempt, reaches the catch
                                        // below.
                                        Buchungssaetze(FileContentBuchung);
                                    }
                                    catch (Exception)
                                    {
                                        // Any exception from reading the file or from
                                        // Buchungssaetze is caught here, shown with this fixed
                                        // text and rethrown.
                                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        throw;
                                    }

                                    
                                }
                                break;
                        }
                        
                    }

                    //Einlesen Saldenlisten
                    foreach (string _fileSalden in Directory.EnumerateFiles(this.faktoren.PathImport, "*.unl", SearchOption.AllDirectories))
                    {

                        PathEingabeBabOrdner = new FileInfo(_fileSalden);
                        string _low = PathEingabeBabOrdner.Name.ToLower();
                        
                        switch (_low)
                        {
                            case "bil_bk.unl":
                                // Balances come from bil_bk.unl and are read only when
                                // ChkSaldenlisten is set.
                                if (this.faktoren.ChkSaldenlisten)
                                {
                                    pathSaldolistenDateiname = PathEingabeBabOrdner.ToString();
                                    try
                                    {
                                        FileContentSaldoList = System.IO.File.ReadAllLines(pathSaldolistenDateiname, System.Text.Encoding.Default).ToList();
                                        // Saldenlisten appends rows and keeps the list sorted, so
                                        // balances from several bil_bk.unl files end up in one
                                        // list without any merging of equal accounts.
                                        Saldenlisten(FileContentSaldoList);
                                    }
                                    catch (Exception)
                                    {
                                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        throw;
                                    }

                                    break;
                                }
                                break;
                        }
                        
                    }
                    break;

                // Case "1" reads bil_bk.unl through Saldenlisten under the ChkSachkonten flag
                // without running Kontenstamm, so ListeStammSachkonten stays empty and the balance
                // rows get no BEZEICHNUNG.
                case "1":
                    // Einlesen Stammkonten Sachkonten

                    foreach (string _fileBuchung in Directory.EnumerateFiles(this.faktoren.PathImport, "*.unl", SearchOption.AllDirectories))
                    {

                        PathEingabeBabOrdner = new FileInfo(_fileBuchung);
                        string _low = PathEingabeBabOrdner.Name.ToLower();
                        
                        switch (_low)
                        {
                            case "bil_bk.unl":
                                if (this.faktoren.ChkSachkonten)
                                {
                                    pathSaldolistenDateiname = PathEingabeBabOrdner.ToString();
                                    try
                                    {
                                        FileContentSachkonten = System.IO.File.ReadAllLines(pathSaldolistenDateiname, System.Text.Encoding.Default).ToList();
                                        // Fills ListeSaldenSachkonten, not the account master
                                        // list, although it runs under the Sachkonten flag.
                                        Saldenlisten(FileContentSachkonten);
                                    }
                                    catch (Exception)
                                    {
                                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        throw;
                                    }

                                }
                                break;
                        }
                        
                    }

                    // Einlesen Buchungssätze
                    foreach (string _fileBuchung in Directory.EnumerateFiles(this.faktoren.PathImport, "*.unl", SearchOption.AllDirectories))
                    {
                        PathEingabeBabOrdner = new FileInfo(_fileBuchung);                        
                        string _low = PathEingabeBabOrdner.Name.ToLower();
                        
                        switch (_low)
                        {
                            case "fib_prisum.unl":
                                if (this.faktoren.ChkBuchungen)
                                {
                                    pathFibuBuchungssatzDatei = PathEingabeBabOrdner.ToString();
                                    try
                                    {
                                        FileContentBuchung = System.IO.File.ReadAllLines(pathFibuBuchungssatzDatei, System.Text.Encoding.Default).ToList();

                                        // Same booking import as in case "0", run after the
                                        // balances here.
                                        Buchungssaetze(FileContentBuchung);
                                    }
                                    catch (Exception)
                                    {
                                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        throw;
                                    }


                                }
                                break;
                        }
                        
                    }

                    break;
            }

        }

        /// <summary>
        /// Builds one semicolon-separated client line per DataSupplier element found in any
        /// index.xml below PathMandant. Year and client number come from the name of the folder
        /// that holds fib_prisum.unl, while name, location and business-year range come from the
        /// XML. This method does not read faktoren.
        /// </summary>
        public void MandantenstammEinlesen(string PathMandant)
        {
            //Liste zum einlesen der Stammkonten
            List<string> FileContentMandant = new List<string> { };
            FileInfo PathEingabeBabOrdner;

            string _paths = PathMandant;

            // Stammdaten/Madanten löschen
            ListeStammMandant.Clear();

            // A single Mandantenstamm object is reused. Every entry added below shares the Jahr
            // and Mandantennummer of the last fib_prisum.unl folder found, and its other fields
            // are overwritten for each DataSupplier.
            Mandantenstamm _Mandant = new Mandantenstamm();
            // Searches the tree for fib_prisum.unl only to learn the name of its folder; when
            // several are found, the last one decides.
            foreach (string _fileStammkonten in Directory.EnumerateFiles(_paths, "fib_prisum.unl", SearchOption.AllDirectories))
            {
                PathEingabeBabOrdner = new FileInfo(_fileStammkonten);
                FileContentMandant = System.IO.File.ReadAllLines(PathEingabeBabOrdner.ToString(), System.Text.Encoding.Default).ToList();
                string _test = PathEingabeBabOrdner.Directory.Name;
                // The folder name must have at least four characters: the first four become Jahr
                // and the rest Mandantennummer, and a shorter name throws
                // ArgumentOutOfRangeException. With no fib_prisum.unl in the tree, both stay unset
                // by this loop.
                _Mandant.Jahr = _test.Substring(0, 4);
                _Mandant.Mandantennummer = _test.Substring(4);
            }

            // Every index.xml in the tree is read, and each DataSupplier in each of these files
            // adds its own entry.
            foreach (string _index in Directory.EnumerateFiles(_paths, "index.xml", SearchOption.AllDirectories))
            {
                PathEingabeBabOrdner = new FileInfo(_index);
                string _test = PathEingabeBabOrdner.Directory.Name;

                List<string> _FileContents = new List<string> { };
                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                // Setting XmlResolver to null keeps XmlDocument from resolving external resources
                // such as DTDs while it loads.
                doc.XmlResolver = null;
                // Load throws on malformed XML, and nothing in this method catches it, so the
                // exception reaches the caller.
                doc.Load(PathEingabeBabOrdner.ToString());

                // GetElementsByTagName searches all descendants, so DataSupplier elements at any
                // depth are found.
                System.Xml.XmlNodeList elemList = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                for (int i = 0; i < elemList.Count; i++)
                {
                    // If InnerXml reads <Name>A</Name><Location>B</Location><Comment>C</Comment>,
                    // removing every "/" also turns the closing tags into opening ones, giving
                    // <Name>A<Name><Location>B<Location><Comment>C<Comment>.
                    _FileContents.Add(elemList[i].InnerXml.Replace("/", ""));
                    //Zeichen für Schrägstriche in Namen löschen, da sonst Fehlermeldungen ergibt und Datei nicht als TXT ausgegeben werden kann                   
                }

                // Splitting that string on these three tags gives "", A, "", B, "", C, "": index 1
                // is the name, 3 the location and 5 the comment. This needs each of the three
                // children exactly once and in this order; a missing one shifts the indexes or
                // makes _split2[5] throw IndexOutOfRangeException.
                string[] _test1 = { "<Name>", "<Location>", "<Comment>" };

                for (int i = 0; i < _FileContents.Count; i++)
                {
                    string[] _split2 = _FileContents[i].Split(_test1, StringSplitOptions.None);

                    // InnerXml keeps an ampersand escaped as &amp;, so the entity is replaced by
                    // the word und instead of being decoded.
                    string _name = _split2[1].Replace("&amp;", "und");
                    string _ort = _split2[3];
                    string _datum = _split2[5];
                    string[] _split3 = { "(Fibu ", ")", "-" };

                    // The comment is expected to hold "(Fibu MM.JJJJ - MM.JJJJ)" or, with the
                    // slashes removed above, "(Fibu MM/JJJJ - MM/JJJJ)". Splitting on
                    // "(Fibu ", ")" and "-" puts the start at index 1 and the end at index 2.
                    // After spaces are removed, characters 0–1 are the month and the last four
                    // the year. A comment that lacks this pattern throws.
                    string[] _split4 = _datum.Split(_split3, StringSplitOptions.None);
                    string _datumVon = _split4[1].Replace(" ", "");
                    string _monatVon = _datumVon.Substring(0, 2);
                    string _jahrVon = _datumVon.Substring(_datumVon.Length - 4);
                    // The business year is taken to start on the first day of the start month.
                    string _tagVon = "01";

                    string _datumBis = _split4[2].Replace(" ", "");
                    string _monatBis = _datumBis.Substring(0, 2);
                    string _jahrBis = _datumBis.Substring(_datumBis.Length - 4);
                    // The end day is the last day of the end month, for example 30 for month 04. A
                    // non-numeric month or year throws FormatException, and a month outside 1 to
                    // 12 makes DaysInMonth throw.
                    int _tagBis = DateTime.DaysInMonth(Convert.ToInt32(_jahrBis), Convert.ToInt32(_monatBis));

                    _Mandant.Name1 = _name;
                    _Mandant.Ort = _ort;
                    _Mandant.WjBeginnTag = _tagVon.ToString();
                    _Mandant.WjBeginnMonat = _monatVon.ToString();
                    _Mandant.WjBeginnJahr = _jahrVon.ToString();
                    _Mandant.WjEndeTag = _tagBis.ToString();
                    _Mandant.WjEndeMonat = _monatBis.ToString();
                    _Mandant.WjEndeJahr = _jahrBis.ToString();
                    // WjBeginn and WjEnde are built as day.month.year strings from the parts
                    // above.
                    _Mandant.WjBeginn = _Mandant.WjBeginnTag + "." + _Mandant.WjBeginnMonat + "." + _Mandant.WjBeginnJahr;
                    _Mandant.WjEnde = _Mandant.WjEndeTag + "." + _Mandant.WjEndeMonat + "." + _Mandant.WjEndeJahr;

                    // Each entry holds eleven fields in this order: Mandantennummer, Name1, Ort,
                    // WjBeginn, WjEnde, then the begin day, month and year and the end day, month
                    // and year.
                    ListeStammMandant.Add(_Mandant.Mandantennummer + ";" + _Mandant.Name1 + ";" + _Mandant.Ort + ";" + _Mandant.WjBeginn + ";" + _Mandant.WjEnde + ";"
                        + _Mandant.WjBeginnTag + ";" + _Mandant.WjBeginnMonat + ";" + _Mandant.WjBeginnJahr + ";" + _Mandant.WjEndeTag + ";"
                        + _Mandant.WjEndeMonat + ";" + _Mandant.WjEndeJahr);

                }


            }

        }

        /// <summary>
        /// Converts each bil_bk.unl line into a Saldo. Fields are separated by "|" and may be
        /// quoted; field 3 is the account, 4 BuKr, 12 the opening balance, 14 the debit and 16 the
        /// credit movement. There is no per-line error handling here, so one bad line ends the
        /// import through the catch in Ordnerauslesen.
        /// </summary>
        private void Saldenlisten(List<string> listeOriginalSalden)
        {
            for (int i = 0; i < listeOriginalSalden.Count; i++)
            {
                // A fresh Saldo for every line, because the list stores references to what is
                // added.
                Saldo _saldo = new Saldo();
                var sr = new StringReader(listeOriginalSalden[i]);
                // A new TextFieldParser for each line lets every line be parsed on its own;
                // ReadFields returns the fields of that one line.
                var parser = new TextFieldParser(sr);
                parser.Delimiters = new string[] { "|" };
                parser.TextFieldType = FieldType.Delimited;
                parser.HasFieldsEnclosedInQuotes = true;
                string[] testsArr;
                testsArr = parser.ReadFields();
                parser.Dispose();
                parser = null;
                sr.Dispose();
                sr = null;

                // The account goes through the KonverterKonto mapping before
                // KontoNummernErweiternSusaSachKto with MultiplikatorSachkonten; the numeric sort
                // below then needs KONTO to be an integer string.
                _saldo.KONTO = krUmleitungImport.KonverterKonto(testsArr[3].Replace("\"", ""), faktoren.KrWechselAktiv);
                _saldo.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, _saldo.KONTO, faktoren.MultiplikatorSachkonten);
                _saldo.BuKr = testsArr[4].Replace("\"", "");
                _saldo.EbSaldo = Convert.ToDouble(testsArr[12].Replace("\"", ""));
                _saldo.JvkzSoll = Convert.ToDouble(testsArr[14].Replace("\"", ""));
                // Credit is stored negated so that debit plus credit gives the net movement. An
                // opening balance of 100.00, debit 50.00 and credit 20.00 give JahrBewegung 50.00
                // + (-20.00) = 30.00 and Saldo 100.00 + 30.00 = 130.00, each rounded to two
                // places.
                _saldo.JvkZHaben = (Convert.ToDouble(testsArr[16].Replace("\"", "")) * -1);
                _saldo.JahrBewegung = Math.Round(_saldo.JvkzSoll + _saldo.JvkZHaben, 2);
                _saldo.Saldo = Math.Round(_saldo.EbSaldo + _saldo.JahrBewegung, 2);

                // Names come from the account master only when Kontenstamm ran earlier in the same
                // run. If several master entries shared the account the last match would win, but
                // after the de-duplication in Kontenstamm there is at most one.
                if (ListeStammSachkonten.Count > 0)
                {
                    for (int j = 0; j < ListeStammSachkonten.Count; j++)
                    {
                        if (_saldo.KONTO == ListeStammSachkonten[j].KONTO)
                        {
                            _saldo.BEZEICHNUNG = ListeStammSachkonten[j].KURZBEZ;
                        }
                    }
                }

                ListeSaldenSachkonten.Add(_saldo);
                // The list is re-sorted by numeric KONTO after every added row, so it is in
                // account order when the loop ends; a KONTO that is not an integer throws
                // FormatException.
                var ListeSaldoSachkonteSort = ListeSaldenSachkonten.OrderBy(SaldoSachkonten => Convert.ToInt64(SaldoSachkonten.KONTO));
                this.ListeSaldenSachkonten = ListeSaldoSachkonteSort.ToList();

            }

        }

        /// <summary>
        /// Derives account master data from fib_prisum.unl booking lines, two accounts per line:
        /// the one in field 11 named by field 12 and the one in field 16 named by field 17. Numbers
        /// below faktoren.NeuVonDebitoren become Sachkonten, and the rest become person accounts
        /// divided into Debitoren and Kreditoren. Because one account appears on many lines, the
        /// lists are de-duplicated at the end.
        /// </summary>
        private void Kontenstamm(List<string> listeOriginalPersonenkonten)
        {
            for (int i = 0; i < listeOriginalPersonenkonten.Count; i++)
            {
                // New objects for every line, because the lists hold references to what is added.
                Sachkonto _sachkonto = new Sachkonto();
                Unterkonto _unterkonto = new Unterkonto();
                Personenkonto _personenkonto = new Personenkonto();
                StringReader sr;
                TextFieldParser parser;
                string[] testsArr;
                var orgaContent = listeOriginalPersonenkonten[i];
                // First parses with quote handling. A line whose quotes TextFieldParser rejects
                // throws MalformedLineException and is parsed again with quotes read as plain
                // characters, which the Replace calls below then strip. An error in that second
                // attempt is not caught here.
                try
                {
                    sr = new StringReader(orgaContent);
                    parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    testsArr = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    sr.Dispose();
                    sr = null;

                }
                catch (Exception)
                {
                    sr = new StringReader(orgaContent);
                    parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;

                    testsArr = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    sr.Dispose();
                    sr = null;

                }

                string _kontoKlass = testsArr[11].Replace("\"", "");
                // The raw number chooses the branch before any mapping is done; a non-numeric
                // field throws here, outside any catch in this method.
                if (Convert.ToInt64(_kontoKlass) < faktoren.NeuVonDebitoren)
                {
                    // Master records are stamped with record type K, the business-year start as
                    // date and the target client number from faktoren.
                    _sachkonto.SATZART = "K";
                    _sachkonto.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    _sachkonto.MANDANT = faktoren.MandantNeu;
                    _sachkonto.KONTO = krUmleitungImport.KonverterKonto(_kontoKlass, faktoren.KrWechselAktiv);
                    _sachkonto.KURZBEZ = testsArr[12].Replace("\"", "");
                    _sachkonto.BEZEICHNUNG = testsArr[12].Replace("\"", "");
                    string[] _test = _sachkonto.KONTO.Split('.');
                    // A dot in the mapped number marks a sub account. For 4400.1 the Sachkonto
                    // becomes 4400, and an Unterkonto is built from 4400 and 1 together with the
                    // client, the business-year start and the name. The Sachkonto then keeps empty
                    // names, so the name is held only by the Unterkonto.
                    if (_test.Length > 1)
                    {
                        _sachkonto.KONTO = _test[0];
                        _unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.MandantNeu), faktoren.WjBeginn, _test[1], _sachkonto.BEZEICHNUNG, _test[0]);

                        _sachkonto.KURZBEZ = "";
                        _sachkonto.BEZEICHNUNG = "";

                    }
                    _sachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, _sachkonto.KONTO, faktoren.MultiplikatorSachkonten);
                    _sachkonto.KONTO = _sachkonto.KONTO;

                    // The Sachkonto is added even when a sub account was split off, so the main
                    // account exists in the master list as well.
                    ListeStammSachkonten.Add(_sachkonto);

                    // Only an Unterkonto whose SATZARTUKTO reads "UK" is stored.
                    if (_unterkonto.SATZARTUKTO == "UK")
                    {
                        ListeStammUnterkonten.Add(_unterkonto);
                    }


                }
                else if (Convert.ToInt64(_kontoKlass) >= faktoren.NeuVonDebitoren)
                {


                    _personenkonto.SATZART = "K";
                    _personenkonto.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    _personenkonto.MANDANT = faktoren.MandantNeu;
                    _personenkonto.KONTO = krUmleitungImport.KonverterKonto(_kontoKlass, faktoren.KrWechselAktiv);
                    // Unlike Sachkonten, person accounts get no dot split, and they are expanded
                    // with MultiplikatorPersonenkonten.
                    _personenkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, _personenkonto.KONTO, faktoren.MultiplikatorPersonenkonten);
                    _personenkonto.KURZBEZ = testsArr[12].Replace("\"", "");
                    _personenkonto.BEZEICHNUNG = testsArr[12].Replace("\"", "");

                    // The range test uses KONTO after mapping and KontoNummernErweitern, not the
                    // raw number that chose this branch. Strictly above NeuBisSachkonten and below
                    // NeuVonKreditoren means Debitor; everything else goes to Kreditoren,
                    // including values not above NeuBisSachkonten.
                    if (Convert.ToInt64(_personenkonto.KONTO) > faktoren.NeuBisSachkonten && Convert.ToInt64(_personenkonto.KONTO) < faktoren.NeuVonKreditoren)
                    {
                        ListeStammDebitoren.Add(_personenkonto);
                    }
                    else
                    {
                        ListeStammKreditoren.Add(_personenkonto);
                    }
                }

                // Fresh objects for the second account of the line: the ones just added are
                // referenced by the lists, so reusing them would overwrite the first account.
                _sachkonto = new Sachkonto();
                _unterkonto = new Unterkonto();
                _personenkonto = new Personenkonto();

                // The account in field 16, named by field 17, goes through the same rules as field
                // 11 above.
                string _kontoKonten = testsArr[16].Replace("\"", "");
                if (Convert.ToInt64(_kontoKonten) < faktoren.NeuVonDebitoren)
                {
                    _sachkonto.SATZART = "K";
                    _sachkonto.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    _sachkonto.MANDANT = faktoren.MandantNeu;
                    _sachkonto.KONTO = krUmleitungImport.KonverterKonto(_kontoKonten, faktoren.KrWechselAktiv);
                    _sachkonto.KURZBEZ = testsArr[17].Replace("\"", "");
                    _sachkonto.BEZEICHNUNG = testsArr[17].Replace("\"", "");
                    string[] _test = _sachkonto.KONTO.Split('.');
                    if (_test.Length > 1)
                    {
                        _sachkonto.KONTO = _test[0];
                        _unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.MandantNeu), faktoren.WjBeginn, _test[1], _sachkonto.BEZEICHNUNG, _test[0]);
                        _sachkonto.KURZBEZ = "";
                        _sachkonto.BEZEICHNUNG = "";
                    }
                    _sachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, _sachkonto.KONTO, faktoren.MultiplikatorSachkonten);
                    _sachkonto.KONTO = _sachkonto.KONTO;
                    ListeStammSachkonten.Add(_sachkonto);

                    if (_unterkonto.SATZARTUKTO == "UK")
                    {
                        ListeStammUnterkonten.Add(_unterkonto);
                    }
                }
                else if (Convert.ToInt64(_kontoKonten) >= faktoren.NeuVonDebitoren)
                {
                    _personenkonto.SATZART = "K";
                    _personenkonto.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    _personenkonto.MANDANT = faktoren.MandantNeu;
                    _personenkonto.KONTO = krUmleitungImport.KonverterKonto(_kontoKonten, faktoren.KrWechselAktiv);
                    _personenkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, _personenkonto.KONTO, faktoren.MultiplikatorPersonenkonten);
                    _personenkonto.KURZBEZ = testsArr[17].Replace("\"", "");
                    _personenkonto.BEZEICHNUNG = testsArr[17].Replace("\"", "");

                    if (Convert.ToInt64(_personenkonto.KONTO) > faktoren.NeuBisSachkonten && Convert.ToInt64(_personenkonto.KONTO) < faktoren.NeuVonKreditoren)
                    {
                        ListeStammDebitoren.Add(_personenkonto);
                    }
                    else
                    {
                        ListeStammKreditoren.Add(_personenkonto);
                    }
                }


            }

            // Each list is sorted by numeric account number, then only the first entry per KONTO
            // is kept. GroupBy keeps its groups in the order of first appearance, so the result
            // stays sorted. Because OrderBy is stable, the kept entry is the one from the earliest
            // line, and a later line with another spelling of the name does not replace it.
            var listeSachkontoRemoveDubletten = ListeStammSachkonten.OrderBy(StammSachkonto => Convert.ToInt64(StammSachkonto.KONTO));
            this.ListeStammSachkonten = listeSachkontoRemoveDubletten.ToList();

            var listeDebitorRemoveDubletten = ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            this.ListeStammDebitoren = listeDebitorRemoveDubletten.ToList();

            var listeKreditorRemoveDubletten = ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
            this.ListeStammKreditoren = listeKreditorRemoveDubletten.ToList();

            var uniqueEmployeesSachkonten = ListeStammSachkonten.GroupBy(x => x.KONTO)
                         .Select(y => y.First())
                         .ToList();
            this.ListeStammSachkonten = uniqueEmployeesSachkonten;

            var uniqueEmployeesDebitoren = ListeStammDebitoren.GroupBy(x => x.KONTO)
                         .Select(y => y.First())
                         .ToList();
            this.ListeStammDebitoren = uniqueEmployeesDebitoren;

            var uniqueEmployeesKreditoren = ListeStammKreditoren.GroupBy(x => x.KONTO)
                         .Select(y => y.First())
                         .ToList();
            this.ListeStammKreditoren = uniqueEmployeesKreditoren;


        }

        /// <summary>
        /// Turns each fib_prisum.unl line into one main booking and up to two split bookings. A
        /// split is added when field 20 or field 25 holds a nonzero account: the first split books
        /// amount field 23 on account field 20, the second amount field 29 on account field 25.
        /// Lines outside the configured period, or whose account SkipKontoCheck maps below 1, add
        /// nothing. Errors in a line open a dialog that lets the user skip the line or stop.
        /// </summary>
        private void Buchungssaetze(List<string> ListeOriginalBuchungen)
        {

            for (int i = 0; i < ListeOriginalBuchungen.Count; i++)
            {
                Buchung _buchung = new Buchung();
                Unterkonto _unterkonto = new Unterkonto();
                StringReader sr;
                TextFieldParser parser;
                string[] testsArr;
                var orgaContent = ListeOriginalBuchungen[i];
                // Same two-step parse as in Kontenstamm; an exception from the second attempt is
                // not caught in this method and reaches Ordnerauslesen.
                try
                {
                    sr = new StringReader(orgaContent);
                    parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    testsArr = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    sr.Dispose();
                    sr = null;

                }
                catch (Exception)
                {
                    sr = new StringReader(orgaContent);
                    parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;

                    testsArr = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    sr.Dispose();
                    sr = null;

                }

                try
                {
                    _buchung.SATZART = "B";
                    // Every booking carries the target client from faktoren and Buchungskreis 0; a
                    // non-numeric MandantNeu throws into the dialog below.
                    _buchung.MANDANT = Convert.ToInt64(faktoren.MandantNeu);
                    _buchung.BUCHUNGSKREIS = 0;
                    // The posting date is the first day of the month built from field 3 and field
                    // 5, so the fields MM and YYYY give 01.MM.YYYY.
                    _buchung.BUCHUNGSDATUMTAG = "01." + testsArr[3] + "." + testsArr[5];
                    // WjMonat is the month number within the business year that starts at
                    // faktoren.WjBeginn, and it drives the period filter below.
                    _buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonatCsharp(Convert.ToString(faktoren.WjBeginn), Convert.ToString(_buchung.BUCHUNGSDATUMTAG));
                    // DateTime.Parse reads the built date with the current culture, so the
                    // day.month.year order parses as intended only under a culture that uses that
                    // order.
                    _buchung.KaldenderJahrMonat = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    _buchung.KaldenderJahrJahr = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    _buchung.BELEGDATUM = testsArr[7].Replace("\"", "");
                    // Fields 9 and 10 go to BELEGNR and BELEGNR2; the split bookings copy only
                    // field 9.
                    _buchung.BELEGNR = testsArr[9].Replace("\"", "");
                    _buchung.BELEGNR2 = testsArr[10].Replace("\"", "");
                    _buchung.AltKonto = testsArr[11].Replace("\"", "");
                    // Account 0 is replaced by faktoren.NeuSkrVerrechnungsKonto before any further
                    // check.
                    if (Convert.ToInt64(_buchung.AltKonto) == 0)
                    {
                        _buchung.AltKonto = Convert.ToString(faktoren.NeuSkrVerrechnungsKonto);
                    }

                    _buchung.KONTO = skipKontenImport.SkipKontoCheck(_buchung.AltKonto);
                    // A result below 1 drops the whole line, including its split bookings;
                    // continue moves to the next line without showing the error dialog.
                    if (Convert.ToInt64(_buchung.KONTO) < 1)
                    {
                        continue;
                    }
                    // Mapping happens after the skip check, so SkipKontoCheck sees the original
                    // number.
                    _buchung.KONTO = krUmleitungImport.KonverterKonto(_buchung.KONTO, faktoren.KrWechselAktiv);
                    string[] _test = _buchung.KONTO.Split('.');
                    // For a dotted account, UnterkontoBuchungErmitteln resolves main and sub
                    // account, and KONTO and UKONTO_KONTO are then taken from the Unterkonto.
                    if (_test.Length > 1)
                    {
                        _unterkonto.UnterkontoBuchungErmitteln((_test[0]), (_test[1]));
                        _buchung.UKONTO_KONTO = _unterkonto.UKTO_KONTONR;
                        _buchung.KONTO = _unterkonto.KONTO;
                    }

                    // The class of the account is decided after multiplying by
                    // MultiplikatorSachkonten. With KONTO 12000, multiplier 10 and
                    // NeuBisSachkonten 99999, 120000 exceeds the limit and the person-account
                    // expansion is used; KONTO 4400 gives 44000 and is expanded as a Sachkonto.
                    if ((Convert.ToInt64(_buchung.KONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                    {
                        _buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorPersonenkonten);
                    }
                    else
                    {
                        _buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorSachkonten);
                    }
                    // BetragSoll, BetragHaben and BetragEingegeben keep the raw fields 13, 18 and
                    // 36; the signed BETRAG is derived from field 36 below.
                    _buchung.BetragSoll = Convert.ToDouble(testsArr[13].Replace("\"", ""));
                    _buchung.BetragHaben = Convert.ToDouble(testsArr[18].Replace("\"", ""));
                    _buchung.BetragEingegeben = Convert.ToDouble(testsArr[36].Replace("\"", ""));
                    _buchung.GeneralumkehrGU = testsArr[37].Replace("\"", "");
                    // Field 37 marks a reversal: 0 keeps field 36 as it is, and 1 negates it
                    // unless field 17 contains "§ 13b Abs. 1", in which case the sign stays. Any
                    // other number leaves BETRAG untouched by this switch, and a non-numeric value
                    // throws into the error dialog.
                    switch (Convert.ToInt64(_buchung.GeneralumkehrGU))
                    {
                        case 0:
                            _buchung.BETRAG = Convert.ToDouble(testsArr[36].Replace("\"", ""));
                            break;

                        case 1:
                            if (testsArr[17].Contains("§ 13b Abs. 1"))
                            {
                                _buchung.BETRAG = Convert.ToDouble(testsArr[36].Replace("\"", ""));
                            }
                            else
                            {
                                _buchung.BETRAG = Convert.ToDouble(testsArr[36].Replace("\"", "")) * -1;
                            }
                            break;
                    }

                    _buchung.BUCHUNGSTEXT = testsArr[15].Replace("\"", "");
                    //  Buchungstext GheostCHar entfernen 
                    GhostCharClean(_buchung.BUCHUNGSTEXT);
                    // Removes the sequence of a space, the control character U+001A and a space
                    // from the text.
                    _buchung.BUCHUNGSTEXT = _buchung.BUCHUNGSTEXT.Replace(" \x1A ", "");
                  
                    _buchung.BUCH_USTID = testsArr[35].Replace("\"", "");
                    _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                    // The Gegenkonto takes the same path as the account: mapping, optional dot
                    // split through UnterkontoBuchungErmitteln, then expansion according to its
                    // class.
                    _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                    _test = _buchung.GEGENKONTO.Split('.');
                    if (_test.Length > 1)
                    {
                        _unterkonto.UnterkontoBuchungErmitteln((_test[0]), (_test[1]));
                        _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                        _buchung.GEGENKONTO = _unterkonto.KONTO;
                    }

                    // Same class test as for the account, applied to the Gegenkonto.
                    if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                    {
                        _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                    }
                    else
                    {
                        _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                    }
                    // The BU_FREIESFELD values carry the split data to the output. Fields 11 and
                    // 14 hold the split accounts from fields 20 and 25, fields 3 and 12 their
                    // amounts from fields 23 and 29, and fields 10 and 13 their S/H markers from
                    // fields 24 and 30. Numeric ones are parsed and turned back into strings, so
                    // their format follows the current culture.
                    _buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(testsArr[22].Replace("\"", "")));
                    _buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(testsArr[23].Replace("\"", "")));
                    _buchung.BU_FREIESFELD10 = testsArr[24].Replace("\"", "");
                    _buchung.BU_FREIESFELD11 = testsArr[20].Replace("\"", "");
                    _buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(testsArr[29].Replace("\"", "")));
                    _buchung.BU_FREIESFELD13 = testsArr[30].Replace("\"", "");
                    _buchung.BU_FREIESFELD14 = testsArr[25].Replace("\"", "");
                    _buchung.KennungEB = testsArr[34].Replace("\"", "");
                    // Lines with J in field 34 get BUCHUNGSSL 7; all others get 4, and so do all
                    // split bookings.
                    switch (_buchung.KennungEB)
                    {
                        case "J":
                            _buchung.BUCHUNGSSL = "7";
                            break;

                        default:
                            _buchung.BUCHUNGSSL = "4";
                            break;
                    }
                    //Erkennung Personenkonto
                    _buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(_buchung.AltKonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren,
                                                 faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, Convert.ToInt32(faktoren.KrWechselAktiv), faktoren.MultiplikatorSachkonten);

                    //Erkennung Personenkonto Gegenkonto
                    _buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(_buchung.AltGegenkonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren,
                                                             faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, Convert.ToInt32(faktoren.KrWechselAktiv), faktoren.MultiplikatorSachkonten);


                    // Only bookings whose WjMonat lies between PeriodeVon and PeriodeBis, both
                    // included, are kept. The split bookings are created only inside this branch,
                    // so they follow the month of their main booking.
                    if (Convert.ToInt64(_buchung.WjMonat) >= Convert.ToInt64(faktoren.PeriodeVon) && Convert.ToInt64(_buchung.WjMonat) <= Convert.ToInt64(faktoren.PeriodeBis))
                    {
                        ListeBuchung.Add(_buchung);
                        // A nonzero account in field 20 produces the first split booking, which
                        // repeats the date and document number of the main line and books amount
                        // field 23 on that account.
                        if (Convert.ToInt64(_buchung.BU_FREIESFELD11) != 0)
                        {
                            // _buchung now refers to a new object, so the main booking already in
                            // the list stays unchanged.
                            _buchung = new Buchung();
                            _buchung.SATZART = "B";
                            _buchung.MANDANT = Convert.ToInt64(faktoren.MandantNeu);
                            _buchung.BUCHUNGSKREIS = 0;
                            _buchung.BUCHUNGSDATUMTAG = "01." + testsArr[3] + "." + testsArr[5];
                            _buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonatCsharp(Convert.ToString(faktoren.WjBeginn), Convert.ToString(_buchung.BUCHUNGSDATUMTAG));
                            _buchung.KaldenderJahrMonat = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _buchung.KaldenderJahrJahr = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _buchung.AltKonto = testsArr[20].Replace("\"", "");
                            // The account of the split is mapped but, unlike the main account, not
                            // passed through SkipKontoCheck or a dot split before the class test.
                            _buchung.KONTO = krUmleitungImport.KonverterKonto(testsArr[20].Replace("\"", ""), faktoren.KrWechselAktiv);

                            if ((Convert.ToInt64(_buchung.KONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                            {
                                _buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorPersonenkonten);
                            }
                            else
                            {
                                _buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorSachkonten);
                            }
                            _buchung.BELEGNR = testsArr[9].Replace("\"", "");

                            // Fields 14 and 19 hold S/H markers that choose the Gegenkonto, field
                            // 24 the split's own S/H marker, and field 27 an amount that is tested
                            // against zero.
                            string _testSSSH = testsArr[14].Replace("\"", "");
                            string _testGkSSSH = testsArr[19].Replace("\"", "");
                            string _testSSSHNeuSH = testsArr[24].Replace("\"", "");
                            string _testBetraegeProSplitt = testsArr[27].Replace("\"", "");


                            // Field 24 sets the sign: S keeps field 23, H negates it, and any
                            // other value keeps it positive and sets no Gegenkonto. Under S the
                            // Gegenkonto is chosen by field 14, under H by field 19.
                            switch (_testSSSHNeuSH)
                            {
                                case "S":
                                    _buchung.BETRAG = Convert.ToDouble(testsArr[23].Replace("\"", ""));
                                    switch (_testSSSH)
                                    {
                                        // When field 27 is zero, the split is booked against the
                                        // main line's account from field 11; otherwise it is
                                        // booked against the main line's Gegenkonto from field 16.
                                        case "S":
                                            if (Convert.ToDouble(_testBetraegeProSplitt) == 0)
                                            {
                                                _buchung.AltGegenkonto = testsArr[11].Replace("\"", "");
                                                _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[11].Replace("\"", ""), faktoren.KrWechselAktiv);
                                            }
                                            else
                                            {
                                                _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                                                _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                            }

                                            // A dotted Gegenkonto is only cut at the dot here;
                                            // UnterkontoBuchungErmitteln is not called for split
                                            // bookings, so both parts are used as they stand.
                                            _test = _buchung.GEGENKONTO.Split('.');
                                            if (_test.Length > 1)
                                            {
                                                _unterkonto.UKTO_KONTONR = _test[1];
                                                _buchung.GEGENKONTO = _test[0];
                                                _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                                            }
                                            if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                            {
                                                _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                                            }
                                            else
                                            {
                                                _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                                            }
                                            break;

                                        // Marker H always books against field 16.
                                        case "H":
                                            _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                                            _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                            _test = _buchung.GEGENKONTO.Split('.');
                                            if (_test.Length > 1)
                                            {
                                                _unterkonto.UKTO_KONTONR = _test[1];
                                                _buchung.GEGENKONTO = _test[0];
                                                _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                                            }
                                            if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                            {
                                                _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                                            }
                                            else
                                            {
                                                _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                                            }
                                            break;
                                    }
                                    break;

                                // Same Gegenkonto choice as under S, keyed by field 19 instead of
                                // field 14, with the amount negated.
                                case "H":
                                    _buchung.BETRAG = Convert.ToDouble(testsArr[23].Replace("\"", "")) * -1;
                                    switch (_testGkSSSH)
                                    {
                                        case "S":
                                            if (Convert.ToDouble(_testBetraegeProSplitt) == 0)
                                            {
                                                _buchung.AltGegenkonto = testsArr[11].Replace("\"", "");
                                                _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[11].Replace("\"", ""), faktoren.KrWechselAktiv);
                                            }
                                            else
                                            {
                                                _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                                                _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                            }

                                            _test = _buchung.GEGENKONTO.Split('.');
                                            if (_test.Length > 1)
                                            {
                                                _unterkonto.UKTO_KONTONR = _test[1];
                                                _buchung.GEGENKONTO = _test[0];
                                                _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                                            }
                                            if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                            {
                                                _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                                            }
                                            else
                                            {
                                                _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                                            }
                                            break;

                                        case "H":
                                            _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                                            _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                            _test = _buchung.GEGENKONTO.Split('.');
                                            if (_test.Length > 1)
                                            {
                                                _unterkonto.UKTO_KONTONR = _test[1];
                                                _buchung.GEGENKONTO = _test[0];
                                                _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                                            }
                                            if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                            {
                                                _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                                            }
                                            else
                                            {
                                                _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                                            }
                                            break;
                                    }
                                    break;

                                // Any other marker sets only the amount, so Gegenkonto and
                                // AltGegenkonto stay unset on this booking.
                                default:
                                    _buchung.BETRAG = Convert.ToDouble(testsArr[23].Replace("\"", ""));
                                    break;
                            }
                            _buchung.BUCHUNGSTEXT = testsArr[15].Replace("\"", "");
                            //  Buchungstext GheostCHar entfernen 
                            GhostCharClean(_buchung.BUCHUNGSTEXT);
                            _buchung.BUCHUNGSTEXT = _buchung.BUCHUNGSTEXT.Replace(" \x1A ", "");
                            _buchung.BUCH_USTID = testsArr[35].Replace("\"", "");
                            _buchung.BELEGDATUM = testsArr[7].Replace("\"", "");
                            _buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(testsArr[22].Replace("\"", "")));
                            _buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(testsArr[23].Replace("\"", "")));
                            _buchung.BU_FREIESFELD10 = testsArr[24].Replace("\"", "");
                            _buchung.BU_FREIESFELD11 = testsArr[20].Replace("\"", "");
                            _buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(testsArr[29].Replace("\"", "")));
                            _buchung.BU_FREIESFELD13 = testsArr[30].Replace("\"", "");
                            _buchung.BU_FREIESFELD14 = testsArr[25].Replace("\"", "");
                            // Split bookings always get BUCHUNGSSL 4, whatever field 34 holds.
                            _buchung.BUCHUNGSSL = "4";
                            //Erkennung Personenkonto
                            _buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(_buchung.AltKonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren,
                                                         faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, Convert.ToInt32(faktoren.KrWechselAktiv), faktoren.MultiplikatorSachkonten);

                            //Erkennung Personenkonto Gegenkonto
                            _buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(_buchung.AltGegenkonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren,
                                                                     faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, Convert.ToInt32(faktoren.KrWechselAktiv), faktoren.MultiplikatorSachkonten);
                            // The split booking is stored right after its main booking, so the
                            // list keeps them together.
                            ListeBuchung.Add(_buchung);

                        }


                        // At this point _buchung may already be the first split booking, but that
                        // booking also holds field 25 in BU_FREIESFELD14, just like the main
                        // booking, so this test reads field 25 either way.
                        if (Convert.ToInt64(_buchung.BU_FREIESFELD14) != 0)
                        {
                            // A nonzero account in field 25 produces the second split booking:
                            // account field 25, amount field 29 with its sign set by field 30, and
                            // the Gegenkonto always from field 16.
                            _buchung = new Buchung();
                            _buchung.SATZART = "B";
                            _buchung.MANDANT = Convert.ToInt64(faktoren.MandantNeu);
                            _buchung.BUCHUNGSKREIS = 0;
                            _buchung.BUCHUNGSDATUMTAG = "01." + testsArr[3] + "." + testsArr[5];
                            _buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonatCsharp(Convert.ToString(faktoren.WjBeginn), Convert.ToString(_buchung.BUCHUNGSDATUMTAG));
                            _buchung.KaldenderJahrMonat = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            _buchung.KaldenderJahrJahr = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            _buchung.BELEGNR = testsArr[9].Replace("\"", "");

                            string _testSSSHGK = testsArr[30].Replace("\"", "");
                            string _testGkSSSH = testsArr[19].Replace("\"", "");

                            // Markers other than S or H leave amount, account and Gegenkonto unset
                            // on this booking.
                            switch (_testSSSHGK)
                            {
                                case "S":
                                    _buchung.BETRAG = Convert.ToDouble(testsArr[29].Replace("\"", ""));
                                    _buchung.AltKonto = testsArr[25].Replace("\"", "");
                                    _buchung.KONTO = krUmleitungImport.KonverterKonto(testsArr[25].Replace("\"", ""), faktoren.KrWechselAktiv);

                                    if ((Convert.ToInt64(_buchung.KONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                    {
                                        _buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorPersonenkonten);
                                    }
                                    else
                                    {
                                        _buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorSachkonten);
                                    }

                                    _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                                    _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                    _test = _buchung.GEGENKONTO.Split('.');
                                    if (_test.Length > 1)
                                    {
                                        _unterkonto.UKTO_KONTONR = _test[1];
                                        _buchung.GEGENKONTO = _test[0];
                                        _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                                    }
                                    if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                    {
                                        _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                                    }
                                    else
                                    {
                                        _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                                    }

                                    break;

                                case "H":
                                    _buchung.BETRAG = Convert.ToDouble(testsArr[29].Replace("\"", "")) * -1;
                                    _buchung.AltKonto = testsArr[25].Replace("\"", "");
                                    _buchung.KONTO = krUmleitungImport.KonverterKonto(testsArr[25].Replace("\"", ""), faktoren.KrWechselAktiv);
                                    if ((Convert.ToInt64(_buchung.KONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                    {
                                        _buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorPersonenkonten);
                                    }
                                    else
                                    {
                                        _buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, _buchung.KONTO, faktoren.MultiplikatorSachkonten);
                                    }
                                    _buchung.AltGegenkonto = testsArr[16].Replace("\"", "");
                                    _buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(testsArr[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                    _test = _buchung.GEGENKONTO.Split('.');
                                    if (_test.Length > 1)
                                    {
                                        _unterkonto.UKTO_KONTONR = _test[1];
                                        _buchung.GEGENKONTO = _test[0];
                                        _buchung.UKONTO_GKONTO = _unterkonto.UKTO_KONTONR;
                                    }
                                    if ((Convert.ToInt64(_buchung.GEGENKONTO) * faktoren.MultiplikatorSachkonten) > faktoren.NeuBisSachkonten)
                                    {
                                        _buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten);
                                    }
                                    else
                                    {
                                        _buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, _buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten);
                                    }
                                    break;
                            }
                            _buchung.BUCHUNGSTEXT = testsArr[15].Replace("\"", "");
                            //  Buchungstext GheostCHar entfernen 
                            GhostCharClean(_buchung.BUCHUNGSTEXT);
                            _buchung.BUCHUNGSTEXT = _buchung.BUCHUNGSTEXT.Replace(" \x1A ", "");
                            _buchung.BUCH_USTID = testsArr[35].Replace("\"", "");
                            _buchung.BELEGDATUM = testsArr[7].Replace("\"", "");
                            _buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(testsArr[22].Replace("\"", "")));
                            _buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(testsArr[23].Replace("\"", "")));
                            _buchung.BU_FREIESFELD10 = testsArr[24].Replace("\"", "");
                            _buchung.BU_FREIESFELD11 = testsArr[20].Replace("\"", "");
                            _buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(testsArr[29].Replace("\"", "")));
                            _buchung.BU_FREIESFELD13 = testsArr[30].Replace("\"", "");
                            _buchung.BU_FREIESFELD14 = testsArr[25].Replace("\"", "");
                            _buchung.BUCHUNGSSL = "4";
                            //Erkennung Personenkonto
                            _buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(_buchung.AltKonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren,
                                                         faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, Convert.ToInt32(faktoren.KrWechselAktiv), faktoren.MultiplikatorSachkonten);

                            //Erkennung Personenkonto Gegenkonto
                            _buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(_buchung.AltGegenkonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren,
                                                                     faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, Convert.ToInt32(faktoren.KrWechselAktiv), faktoren.MultiplikatorSachkonten);

                            // Stored after the main booking and, if there is one, after the first
                            // split.
                            ListeBuchung.Add(_buchung);

                        }
                    }

                }
                catch (Exception mistake)
                {
                    // Any exception while building the bookings of a line is shown here. OK moves
                    // on to the next line and keeps the earlier bookings. Cancel returns at once,
                    // leaving the bookings collected so far in ListeBuchung, and Ordnerauslesen
                    // then goes on with its remaining passes. Any other result rethrows. If the
                    // failure came in a split booking, its main booking is already in the list and
                    // stays there.
                    switch (MessageBox.Show(
                        "Fehler im Buchungssatz: " +
                        Environment.NewLine +
                        Environment.NewLine +
                        "OK = Nächster Buchungssatz" +
                        Environment.NewLine +
                        Environment.NewLine +
                        "Abbrechen = Aufbereitung abbrechen" +
                        Environment.NewLine +
                        Environment.NewLine +
                        mistake,
                        "Hinweis Buchungssätze", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;

                        case DialogResult.Cancel:
                            return;

                        default:
                            throw;
                    }
                }

            }
        }

        /// <summary>
        ///  Ausgabe der ASCII-Datei mit der Erkennung die die Datei bereits für AddOn 
        ///  Datenkonverter vorliegt
        /// </summary>
        public void DateienErstellen()
        {
            // Hands the settings and the result lists to the shared output writer in one call. Run
            // it after Ordnerauslesen so the lists hold this run's data, because it passes
            // whatever list objects the properties hold at the moment of the call.
            Common.Ausgabe.Ausgabe _ausgabe = new Common.Ausgabe.Ausgabe();

            _ausgabe.DateienErstellen(faktoren, ListeStammSachkonten, ListeStammUnterkonten
                 , ListeStammDebitoren, ListeStammKreditoren
                 , ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten);
        }
        /// <summary>
        /// Returns the text with every character removed that is not a word character, dot, @ or
        /// hyphen, so spaces go as well; "Rg. 12/3 abc" becomes "Rg.123abc". If the regular
        /// expression runs longer than 1.5 seconds, the result is an empty string.
        /// </summary>
        private static string GhostCharClean(string buchungstext)
        {
            try
            {
                return System.Text.RegularExpressions.Regex.Replace(buchungstext, @"[^\w\.@-]", "",
                                                RegexOptions.None, TimeSpan.FromSeconds(1.5));
            }
            catch (RegexMatchTimeoutException)
            {
                return String.Empty;

            }
        }

        private static string Test(string buchungstext)
        {


            String input = buchungstext;
            byte[] utf8Bytes = Encoding.UTF8.GetBytes(input);


            var ascii = Encoding.ASCII.EncodingName;
            Encoding latin8 = Encoding.GetEncoding(ascii, new EncoderReplacementFallback(string.Empty), new DecoderExceptionFallback()); //throws exceptions
            byte[] asciiBytes = Encoding.Convert(Encoding.UTF8, latin8, utf8Bytes);

            String output = Encoding.ASCII.GetString(asciiBytes);



            return string.Empty;
        }
    }
}
