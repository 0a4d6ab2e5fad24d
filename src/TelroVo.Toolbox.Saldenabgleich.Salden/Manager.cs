/*
 * Manager holds the connection object, the client and fiscal-year lists and every balance and
 * comparison collection for one reconciliation run. The two helper objects receive this Manager on
 * each call and fill its public collections. The expected order is DatenbankVerbinden,
 * WirtschaftsJahreMandant, Datenabrufe, DatenVerarbeiten, and then Save_Results, which turns the
 * four comparison lists into a semicolon-separated file. Every database call relies on
 * addBOManager, which is assigned only in DatenbankVerbinden.
 */
using addisonbasics;
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace TelroVo.Toolbox.Saldenabgleich.Salden
{
    public class Manager
    {
        /// <summary>
        /// Created on the first DatenbankVerbinden call and reused on later calls, and handed to
        /// the helper objects for every database read.
        /// </summary>
        private AddBOManager addBOManager;  //Desktop-Automation
        public string NameMandant { get; set; }

        /// <summary>
        /// Only a start value, since DatenbankVerbinden calls PathImport and overwrites it with the
        /// application folder.
        /// </summary>
        public string PathExportKonvertierung { get; set; } = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        public string AddisonUser { get; set; }
        public string AddisonPassword { get; set; }
        /// <summary>
        /// One instance of each helper per Manager, which read from and write into this Manager's
        /// public collections.
        /// </summary>
        readonly Addison_Saldo saldo = new Addison_Saldo();
        readonly Addison_Mandant mandant = new Addison_Mandant();
        /// <summary>
        /// Keyed by string and kept in key order by the default string comparer, and replaced with
        /// an empty dictionary on each Datenabrufe call.
        /// </summary>
        public SortedDictionary<string, Addison_Saldo> Dict_Konten_WK = new SortedDictionary<string, Addison_Saldo>();
        public SortedDictionary<string, Addison_Saldo> Dict_Konten_Toolbox = new SortedDictionary<string, Addison_Saldo>();
        public List<string> ListMandantenauswahl = new List<string>();
        public List<afibu.RwFibuWJ> Liste_wirtschaftsjahre = new List<afibu.RwFibuWJ>();
        public List<string> Liste_wirtschaftsjahreString = new List<string>();
        public List<Addison_Saldo> list_Salden_Sachkonten = new List<Addison_Saldo>();
        public List<Addison_Saldo> list_Salden_Debitoren = new List<Addison_Saldo>();
        public List<Addison_Saldo> list_Salden_Kreditoren = new List<Addison_Saldo>();
        public List<Addison_Saldo> list_Salden_Alle = new List<Addison_Saldo>();

        public List<Addison_Saldo> list_Salden_DesktopToolbox = new List<Addison_Saldo>();
        /// <summary>
        /// The four comparison lists below are filled during DatenVerarbeiten and read by
        /// Save_Results, where each list with entries becomes one section of the output file.
        /// </summary>
        public List<Differenzen> list_Salden_Differenzen_WK_Toolbox = new List<Differenzen>();
        public List<Addison_Saldo> list_Salden_NotFound_WK_Toolbox = new List<Addison_Saldo>();
        public List<Differenzen> list_Salden_Differenzen_Toolbox_WK = new List<Differenzen>();
        public List<Addison_Saldo> list_Salden_NotFound_Toolbox_WK = new List<Addison_Saldo>();


        /// <summary>
        /// Static, so every Manager instance shares this one list.
        /// </summary>
        public static List<Addison_Mandant> List_Mandantenauswahl_Search = new List<Addison_Mandant>();

        #region Datenbank

        /// <summary>
        /// Methode DatenbankVerbinden stellt die Verbindung zur Fibu-Datenbank her
        /// Methode setzt vorher auch den Exportpfad
        /// </summary>
        public Int64 DatenbankVerbinden()
        {
            // The export path is reset before connecting, so it holds the application folder even
            // if the connection fails.
            PathImport();
            try
            {
                if (addBOManager == null)
                {
                    //Modul NEU ==> Desktop-Mandant!!!!
                    addBOManager = new AddBOManager();
                }
                // If ConnectEx or building the client selection throws, the catch falls back to
                // the parameterless Connect, and in that path the client selection is not built.
                addBOManager.ConnectEx(AddisonUser, AddisonPassword);
                mandant.MandantenauswahlErstellen(this, addBOManager);
            }
            catch (Exception)
            {
                addBOManager.Connect();
            }
            // The result is 0 on every path, so callers cannot tell from it whether the credential
            // login or the fallback was used.
            return 0;
        }
        /// <summary>
        /// Methode DatenbankTrennen trennt die aktuelle Verbindung zur Fibu-Datenbank 
        /// ACHTUNG: sonst wreden die Daten kind Chaos gepackt
        /// </summary>
        public void DatenbankTrennen()
        {
            // Call only after DatenbankVerbinden has set addBOManager, and Close runs only when
            // IsOpen converts to true.
            if (Convert.ToBoolean(addBOManager.IsOpen))
            {
                addBOManager.Close();
            }
        }

        #endregion

        #region Wirtschaftsjahre & Default-WJs
        /// <summary>
        /// Methode WirtschaftsJahreMandant holt die Wirtschaftjahresdatensaetze des Mandanten aus der Datenbank.
        /// </summary>
        public void WirtschaftsJahreMandant(Faktoren faktoren)
        {
            // Both lists are emptied first, so repeated calls do not add a second copy of each
            // fiscal year.
            Liste_wirtschaftsjahreString.Clear();
            Liste_wirtschaftsjahre.Clear();
            mandant.WirtschaftsjahreHolen(this, addBOManager, faktoren);
        }
        #endregion

        #region Kontensaldo
        public void Datenabrufe(Faktoren faktoren)
        {
            // Fresh dictionaries make sure no accounts from an earlier run mix into this one
            // before the three account groups are loaded.
            Dict_Konten_Toolbox = new SortedDictionary<string, Addison_Saldo>();
            Dict_Konten_WK = new SortedDictionary<string, Addison_Saldo>();
            saldo.SaldenSachkonten(this, addBOManager, faktoren);
            saldo.SaldenDebitoren(this, addBOManager, faktoren);
            saldo.SaldenKreditoren(this, addBOManager, faktoren);
            
        }
        public void DatenVerarbeiten(Faktoren faktoren)
        {
            // All three steps receive this Manager and the same faktoren and work only on its
            // collections, with no database access.
            saldo.SaldenDesktopToolbox(this, faktoren);
            saldo.Differenzenabgleich_WK_Toolbox(this, faktoren);
            saldo.Differenzenabgleich_Toolbox_WK(this, faktoren);
        }
        #endregion

        #region Datei-Import
        /// <summary>
        /// Path-Importdatei auslesen
        /// </summary>
        public void PathImport()
        {
            // Path.Combine with a single argument returns it unchanged, so this sets the path to
            // the application's startup folder.
            PathExportKonvertierung = Path.Combine(Application.StartupPath);
        }
        #endregion

        #region Import-Logfile
        /// <summary>
        /// Reads dtb_konvertierung.txt from the given folder in the system default code page,
        /// leaves the list empty when the file is absent, and shows any read error in a warning
        /// box.
        /// </summary>
        public void ImportKonvertierungLog(string PathImportLogfile)
        {
            List<string> lines = new List<string>();
            try
            {
                if (File.Exists(Path.Combine(PathImportLogfile, "dtb_konvertierung.txt")))
                {
                    
                    lines = File.ReadAllLines(Path.Combine(PathImportLogfile, "dtb_konvertierung.txt"), Encoding.Default).ToList();
                }
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message, "Import Logdatei", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        #endregion

        #region Export_Results
        public void Save_Results(Faktoren faktoren)
        {

            // The dates are formatted by ToShortDateString in the current culture, so the file
            // name changes with the machine's regional settings.
            string filename = "Saldenabgleich_Mandant_"
            + faktoren.Mandant_Nummer.ToString() + "_"
            + faktoren.Jahr_Von.ToShortDateString() + "_"
            + faktoren.Jahr_Bis.ToShortDateString() + ".csv";

            // The file goes to faktoren.Path_Import and not to PathExportKonvertierung.
            string PathDataExport = faktoren.Path_Import;

            //Header Resultfile
            List<string> lines = new List<string>();

            // Each section has a title, a header row, one row per account and a closing blank
            // line; the embedded CRLF in the title adds one more empty line when written.
            if (list_Salden_Differenzen_WK_Toolbox.Count > 0)
            {
                lines.Add("ELDETEC zu Toolbox (Buchungskreis 0)" + "\r\n");
                lines.Add(new Differenzen().Header_Differenzen().ToString());
                foreach (var item in list_Salden_Differenzen_WK_Toolbox)
                {
                    lines.Add(
                      (item.KONTO.ToString()) + ";" +
                      (item.BEZEICHNUNG) + ";" +
                      (item.EbSaldo_Differenz) + ";" +
                      (item.EndSaldo_Differenz));
                }
                lines.Add("");
            }
            if (list_Salden_Differenzen_Toolbox_WK.Count > 0)
            {
                lines.Add("Toolbox zu ELDETEC (Buchungskreis 0)" + "\r\n");
                lines.Add(new Differenzen().Header_Differenzen().ToString());
                foreach (var item in list_Salden_Differenzen_Toolbox_WK)
                {
                    lines.Add(
                      (item.KONTO.ToString()) + ";" +
                      (item.BEZEICHNUNG) + ";" +
                      (item.EbSaldo_Differenz) + ";" +
                      (item.EndSaldo_Differenz));
                }
                lines.Add("");
            }

            // Accounts found on one side only have no difference to report, so these rows carry
            // the account's own opening and closing balances under the missing-accounts header.
            if (list_Salden_NotFound_WK_Toolbox.Count > 0)
            {
                lines.Add("Nicht in der Saldenliste der Toolbox enthalten (Buchungskreis 0)" + "\r\n");
                lines.Add(new Differenzen().Header_FehlendeKonten().ToString());
                foreach (var item in list_Salden_NotFound_WK_Toolbox)
                {
                    lines.Add(
                      (item.KONTO.ToString()) + ";" +
                      (item.BEZEICHNUNG) + ";" +
                      (item.EbSaldo) + ";" +
                      (item.EndSaldo));
                }
                lines.Add("");
            }

            if (list_Salden_NotFound_Toolbox_WK.Count > 0)
            {
                lines.Add("Nicht in der Saldenliste von ELDETEC enthalten (Buchungskreis 0)" + "\r\n");
                lines.Add(new Differenzen().Header_FehlendeKonten().ToString());
                foreach (var item in list_Salden_NotFound_Toolbox_WK)
                {
                    lines.Add(
                      (item.KONTO.ToString()) + ";" +
                      (item.BEZEICHNUNG) + ";" +
                      (item.EbSaldo) + ";" +
                      (item.EndSaldo));
                }
                lines.Add("");
            }

 
            try
            {
                // If all four lists are empty, an empty file is still written and the success
                // message still appears.
                File.WriteAllLines(Path.Combine(PathDataExport, filename), lines.ToArray(), Encoding.GetEncoding(1252));
                MessageBox.Show("Prüfung gespeichert unter " + "\r\n" + "\r\n" + Path.Combine(PathDataExport, filename), "Hinweis",
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Information); 
            }
            catch (Exception x)
            {
                // Write errors are only shown to the user and not thrown on, so the caller cannot
                // tell that saving failed.
                MessageBox.Show(x.Message, "Hinweis",
                                  MessageBoxButtons.OK,
                                  MessageBoxIcon.Error);
            }
        }
        #endregion


    }
}
