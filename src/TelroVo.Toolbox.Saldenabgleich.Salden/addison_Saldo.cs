/*
 * Reads account balances from the accounting system for general-ledger, debtor and creditor
 * accounts, reads a semicolon-separated balance file, and compares the two sources in both
 * directions. Each reader walks its account collection with GetFirst/GetNext and reads one row per
 * booking circle. It then groups those rows by account number, sums groups of more than one row,
 * and writes the results into the Manager's shared lists and the Dict_Konten_WK lookup.
 * SaldenDesktopToolbox fills list_Salden_DesktopToolbox and Dict_Konten_Toolbox from the file. The
 * two comparison methods only read those lists and dictionaries, so the readers must run first;
 * otherwise accounts end up in the not-found lists. Nothing here clears the Manager's collections,
 * so repeated calls append to them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic;

using addisonbasics;
using afibu;
using System.Runtime.InteropServices;



namespace TelroVo.Toolbox.Saldenabgleich.Salden
{
    /// <summary>
    /// One account balance row, used both for values read from the accounting system and for rows
    /// from the CSV balance list.
    /// </summary>
    public class Addison_Saldo
    {
 
        /// <summary>
        /// Account number as text. It is the grouping key and the dictionary key in both sources,
        /// so matching is an exact string compare: "01000" and "1000", or a trailing space, count
        /// as different accounts.
        /// </summary>
        public string KONTO { get; set; }
        public string BEZEICHNUNG { get; set; }
        /// <summary>
        /// Filled from get_m_AB at Periode_Bis for system rows, and from the third or fourth CSV
        /// field for file rows. It is one of the two values the comparisons check.
        /// </summary>
        public double EbSaldo { get; set; }
        /// <summary>
        /// Filled only from system reads and summed across booking circles. CSV rows leave this at
        /// 0, and neither comparison looks at it.
        /// </summary>
        public double JvkzSoll { get; set; }
        /// <summary>
        /// Debit counterpart's partner: filled and summed like JvkzSoll, never set from the CSV and
        /// never compared.
        /// </summary>
        public double JvkZHaben { get; set; }
        /// <summary>
        /// Taken from the account's period indexer at Periode_Bis. This is the second value checked
        /// by both comparisons.
        /// </summary>
        public double EndSaldo { get; set; }

        /// <summary>
        /// Booking circles 0 through BuKrMax are read, so each account yields BuKrMax + 1 rows
        /// before grouping.
        /// </summary>
        private const int BuKrMax = 1;

        #region Salden WK

        //Salden WK Sachkonten

        public void SaldenSachkonten(Manager manager, AddBOManager addBOManager,Faktoren faktoren)
        {

            // If Convert.ToInt32 cannot turn Mandant_Nummer into a number, it throws here, outside
            // the try block, before any account is read.
            int MandantenNr_AddMandant = 0;

            RwSachkonten FibuSachkonten = new RwSachkonten();
            RwFibuKonto FibuSachkonto = new RwFibuKonto();
            RwBuchungskreisTool BuKrTool = new RwBuchungskreisTool();

            MandantenNr_AddMandant = Convert.ToInt32(faktoren.Mandant_Nummer);

            // When the client has no fibu project, the read block below is skipped. The grouping
            // then runs over an empty list and adds nothing to the Manager.
            AddProject AddFibuProject = addBOManager[MandantenNr_AddMandant].GetFibuProject;

            List<Addison_Saldo> addison_saldoFibu = new List<Addison_Saldo>();
     

            if (AddFibuProject != null)
            {
                // AddFibuProject is only used as a presence check; the fiscal-year search runs
                // through this separate tool, attached to the same client number.
                AddFibuProjectImp AddFibuProjektTool = new AddFibuProjectImp();
                AddFibuProjektTool.AttachMandantenNr(MandantenNr_AddMandant);
             

                // The fiscal year is looked up by Jahr_Bis here, as for debtors and creditors.
                FibuSachkonten = AddFibuProjektTool.get_SearchFibuWJ(faktoren.Jahr_Bis.Month, faktoren.Jahr_Bis.Year).m_Sachkonten;
            
                // The collection keeps its own cursor: GetFirst starts it and GetNext advances it,
                // and a null result ends the loop.
                FibuSachkonto = FibuSachkonten.GetFirst;

                while (FibuSachkonto != null)
                {

                    // A fresh tool per account means the next account does not start with the
                    // previous account's last circle still switched on.
                    BuKrTool = new RwBuchungskreisTool();

                    // Traced with BuKrMax = 1: pass 0 switches circle 0 on; pass 1 switches circle
                    // 0 off and circle 1 on. That gives two rows per account.
                    for (int aktNr = 0; aktNr <= BuKrMax; aktNr++)
                    {
                        Addison_Saldo addison_saldo = new Addison_Saldo();

                        // Before switching to the next booking circle, the previous one is turned
                        // off so only one is active per read.
                        if (aktNr > 0)
                        {
                            BuKrTool.SetBuchungskreis(aktNr - 1, 0);
                        }

                        BuKrTool.SetBuchungskreis(aktNr, 1);
                        // The circle selection is applied to the account before the reads below,
                        // so each row holds the values for the circle that is active in that pass.
                        FibuSachkonto.SetBuchungskreis(BuKrTool);
                        addison_saldo.KONTO = FibuSachkonto.m_KontoNr;
                        addison_saldo.BEZEICHNUNG = FibuSachkonto.m_Kurzbezeichnung;
                        // All values are read as of Periode_Bis, which defaults to period 14.
                        addison_saldo.EbSaldo = Convert.ToDouble(FibuSachkonto.get_m_AB(faktoren.Periode_Bis));
                        addison_saldo.JvkzSoll = Convert.ToDouble(FibuSachkonto.get_m_SaldoSoll(faktoren.Periode_Bis));
                        addison_saldo.JvkZHaben = Convert.ToDouble(FibuSachkonto.get_m_SaldoHaben(faktoren.Periode_Bis));
                        addison_saldo.EndSaldo = Convert.ToDouble(FibuSachkonto[faktoren.Periode_Bis]);

                        // Rows only go into the local list here. The Manager is not touched until
                        // the grouping step after the loop.
                        addison_saldoFibu.Add(addison_saldo);

                    }



                    // Each account COM object is released before moving on to the next one.
                    if (Marshal.IsComObject(FibuSachkonto)) Marshal.ReleaseComObject(FibuSachkonto);
                    // The cursor moves on after the release, so the released object is not used
                    // again.
                    FibuSachkonto = FibuSachkonten.GetNext;
                }

            }

            try
            {
                // As long as BuKrMax is at least 1 and m_KontoNr stays the same across circles,
                // every group here has at least two rows. In that case the single-row branch below
                // applies only if BuKrMax is set to 0.
                var query = from konto in addison_saldoFibu
                            group konto by konto.KONTO into Group
                            select Group;


                foreach (var Konto in query)
                {

                    // For a single-row group this new object is replaced by the row already read.
                    // For larger groups it becomes the summed row, with its debit and credit
                    // starting at 0.
                    Addison_Saldo addison_saldo = new Addison_Saldo();

                    // With a single row the object is reused as is; with several rows, opening and
                    // closing balances and the year's debit and credit are summed across booking circles.
                    if (Konto.Count() == 1)
                    {
                        // The Manager's lists get the same instance that sits in the local list;
                        // no copy is made.
                        addison_saldo = Konto.First();
                        manager.list_Salden_Alle.Add(addison_saldo);
                        manager.list_Salden_Sachkonten.Add(addison_saldo);
                        // Only the first entry per account number goes into the lookup; later
                        // duplicates from other account types are skipped.
                        if (!manager.Dict_Konten_WK.ContainsKey(addison_saldo.KONTO))
                        {
                            manager.Dict_Konten_WK.Add(addison_saldo.KONTO, addison_saldo);
                        }
                    }
                    else
                    {
                        // Opening and closing balances are summed in locals and assigned after the
                        // loop, while debit and credit are summed directly on the new object. Both
                        // approaches start from 0.
                        double ebSaldo = 0;
                        double endSaldo = 0;

                        // Number and name come from the first row of the group; names in later
                        // rows are ignored.
                        addison_saldo.KONTO = Konto.First().KONTO;
                        addison_saldo.BEZEICHNUNG = Konto.First().BEZEICHNUNG;

                        foreach (var k in Konto)
                        {
                            // Rounded to two places after each addition to keep float drift out of
                            // the later exact comparison, e.g. 0.1 + 0.2 stays 0.3.
                            ebSaldo = Math.Round(ebSaldo + k.EbSaldo, 2);
                            // Example: closing balances of 250.40 and -50.15 give 200.25.
                            // Math.Round rounds exact midpoints to even, so a sum of 0.125 becomes
                            // 0.12.
                            endSaldo = Math.Round(endSaldo + k.EndSaldo, 2);
                            addison_saldo.JvkzSoll = Math.Round(addison_saldo.JvkzSoll + k.JvkzSoll, 2);
                            addison_saldo.JvkZHaben = Math.Round(addison_saldo.JvkZHaben + k.JvkZHaben, 2);
                        }

                        addison_saldo.EbSaldo = ebSaldo;
                        addison_saldo.EndSaldo = endSaldo;

                        // list_Salden_Alle receives every grouped row from all three readers, so
                        // the system-to-file comparison checks duplicates too. The dictionary
                        // below keeps only one row per number.
                        manager.list_Salden_Alle.Add(addison_saldo);
                        manager.list_Salden_Sachkonten.Add(addison_saldo);
                      
                        if (!manager.Dict_Konten_WK.ContainsKey(addison_saldo.KONTO))
                        {
                            // Each of the three readers checks ContainsKey first, so the call
                            // order decides which reader's row the lookup holds for a number that
                            // several of them share.
                            manager.Dict_Konten_WK.Add(addison_saldo.KONTO, addison_saldo);
                        }
                    }
                }


            }

            catch (Exception ex)
            {
                // Any grouping error is swallowed, so the lists may be filled only partly.
                string test = ex.Message;
            }


        }

        //Salden WK Debitoren

        public void SaldenDebitoren(Manager manager, AddBOManager addBOManager,Faktoren faktoren)
        {

            // Same flow as the general-ledger reader, but it walks the debtor accounts of the same
            // fiscal year.
            int MandantenNr_AddMandant = 0;

            RwDebitorkonten FibuDebitoren = new RwDebitorkonten();
            RwFibuKonto FibuDebitor = new RwFibuKonto();
            RwBuchungskreisTool BuKrTool = new RwBuchungskreisTool();

            MandantenNr_AddMandant = Convert.ToInt32(faktoren.Mandant_Nummer);

            AddProject AddFibuProject = addBOManager[MandantenNr_AddMandant].GetFibuProject;

            List<Addison_Saldo> addison_saldoFibu = new List<Addison_Saldo>();

         

            if (AddFibuProject != null)
            {
                AddFibuProjectImp AddFibuProjektTool = new AddFibuProjectImp();
                AddFibuProjektTool.AttachMandantenNr(MandantenNr_AddMandant);
            

                // Month and year of Jahr_Bis select the fiscal year, so all three readers work on
                // the same year as long as faktoren is unchanged between calls.
                FibuDebitoren = AddFibuProjektTool.get_SearchFibuWJ(faktoren.Jahr_Bis.Month, faktoren.Jahr_Bis.Year).m_Debitorkonten;

                FibuDebitor = FibuDebitoren.GetFirst;

                while (FibuDebitor != null)
                {

                    // A new tool per debtor again keeps the circle flags of the previous account
                    // out of this one.
                    BuKrTool = new RwBuchungskreisTool();

                    for (int aktNr = 0; aktNr <= BuKrMax; aktNr++)
                    {
                        Addison_Saldo addison_saldo = new Addison_Saldo();

                        if (aktNr > 0)
                        {
                            BuKrTool.SetBuchungskreis(aktNr - 1, 0);
                        }

                        BuKrTool.SetBuchungskreis(aktNr, 1);
                        // The circle must be set on the account before the values below are read,
                        // exactly as in the general-ledger loop.
                        FibuDebitor.SetBuchungskreis(BuKrTool);

                        addison_saldo.KONTO = FibuDebitor.m_KontoNr;
                        addison_saldo.BEZEICHNUNG = FibuDebitor.m_Kurzbezeichnung;
                        addison_saldo.EbSaldo = Convert.ToDouble(FibuDebitor.get_m_AB(faktoren.Periode_Bis));
                        addison_saldo.JvkzSoll = Convert.ToDouble(FibuDebitor.get_m_SaldoSoll(faktoren.Periode_Bis));
                        addison_saldo.JvkZHaben = Convert.ToDouble(FibuDebitor.get_m_SaldoHaben(faktoren.Periode_Bis));
                        addison_saldo.EndSaldo = Convert.ToDouble(FibuDebitor[faktoren.Periode_Bis]);


                        addison_saldoFibu.Add(addison_saldo);

                    }


                    // The release happens after both circles of this debtor have been read,
                    // because the loop above still needs the object.
                    if (Marshal.IsComObject(FibuDebitor)) Marshal.ReleaseComObject(FibuDebitor);
                    FibuDebitor = FibuDebitoren.GetNext;
                }

            }

            try
            {
                var query = from konto in addison_saldoFibu
                            group konto by konto.KONTO into Group
                            select Group;


                foreach (var Konto in query)
                {

                    Addison_Saldo addison_saldo = new Addison_Saldo();

                    // With BuKrMax at 1, debtor groups normally carry two rows and take the branch
                    // below.
                    if (Konto.Count() == 1)
                    {
                        addison_saldo = Konto.First();
                        manager.list_Salden_Alle.Add(addison_saldo);
                        // A debtor with a single row is added to the general-ledger list rather
                        // than the debtor list.
                        manager.list_Salden_Sachkonten.Add(addison_saldo);
                        if (!manager.Dict_Konten_WK.ContainsKey(addison_saldo.KONTO))
                        {
                            manager.Dict_Konten_WK.Add(addison_saldo.KONTO, addison_saldo);
                        }
                    }
                    else
                    {
                        double ebSaldo = 0;
                        double endSaldo = 0;

                        addison_saldo.KONTO = Konto.First().KONTO;
                        addison_saldo.BEZEICHNUNG = Konto.First().BEZEICHNUNG;

                        foreach (var k in Konto)
                        {
                            ebSaldo = Math.Round(ebSaldo + k.EbSaldo, 2);
                            endSaldo = Math.Round(endSaldo + k.EndSaldo, 2);
                            addison_saldo.JvkzSoll = Math.Round(addison_saldo.JvkzSoll + k.JvkzSoll, 2);
                            addison_saldo.JvkZHaben = Math.Round(addison_saldo.JvkZHaben + k.JvkZHaben, 2);
                        }

                        addison_saldo.EbSaldo = ebSaldo;
                        addison_saldo.EndSaldo = endSaldo;

                        manager.list_Salden_Alle.Add(addison_saldo);
                        // A debtor with several rows goes to the debtor list, besides the
                        // all-accounts list.
                        manager.list_Salden_Debitoren.Add(addison_saldo);
                    
                        if (!manager.Dict_Konten_WK.ContainsKey(addison_saldo.KONTO))
                        {
                            manager.Dict_Konten_WK.Add(addison_saldo.KONTO, addison_saldo);
                        }
                    }
                }


            }

            catch (Exception ex)
            {
                // The message is kept in a local and not used further, so a failure here stops the
                // remaining groups without any notice.
                string test = ex.Message;
            }


        }

        //Salden WK Kreditoren

        public void SaldenKreditoren(Manager manager, AddBOManager addBOManager,Faktoren faktoren)
        {
            // Mirrors the debtor reader step for step, reading creditor accounts instead.
            int MandantenNr_AddMandant = 0;

            RwKreditorkonten FibuKreditoren = new RwKreditorkonten();
            RwFibuKonto FibuKreditor = new RwFibuKonto();
            RwBuchungskreisTool BuKrTool = new RwBuchungskreisTool();

            MandantenNr_AddMandant = Convert.ToInt32(faktoren.Mandant_Nummer);

            AddProject AddFibuProject = addBOManager[MandantenNr_AddMandant].GetFibuProject;

            List<Addison_Saldo> addison_saldoFibu = new List<Addison_Saldo>();
          
   
            if (AddFibuProject != null)
            {
                AddFibuProjectImp AddFibuProjektTool = new AddFibuProjectImp();
                AddFibuProjektTool.AttachMandantenNr(MandantenNr_AddMandant);


                // The creditor collection comes from the same fiscal-year search as the other two
                // account types.
                FibuKreditoren = AddFibuProjektTool.get_SearchFibuWJ(faktoren.Jahr_Bis.Month, faktoren.Jahr_Bis.Year).m_Kreditorkonten;

                FibuKreditor = FibuKreditoren.GetFirst;

                while (FibuKreditor != null)
                {

                    // The tool is recreated for each creditor before its circles are switched.
                    BuKrTool = new RwBuchungskreisTool();

                    for (int aktNr = 0; aktNr <= BuKrMax; aktNr++)
                    {
                        Addison_Saldo addison_saldo = new Addison_Saldo();

                        if (aktNr > 0)
                        {
                            BuKrTool.SetBuchungskreis(aktNr - 1, 0);
                        }

                        BuKrTool.SetBuchungskreis(aktNr, 1);
                        // The switched circle is applied before the balances below are taken.
                        FibuKreditor.SetBuchungskreis(BuKrTool);

                        addison_saldo.KONTO = FibuKreditor.m_KontoNr;
                        addison_saldo.BEZEICHNUNG = FibuKreditor.m_Kurzbezeichnung;
                        addison_saldo.EbSaldo = Convert.ToDouble(FibuKreditor.get_m_AB(faktoren.Periode_Bis));
                        addison_saldo.JvkzSoll = Convert.ToDouble(FibuKreditor.get_m_SaldoSoll(faktoren.Periode_Bis));
                        addison_saldo.JvkZHaben = Convert.ToDouble(FibuKreditor.get_m_SaldoHaben(faktoren.Periode_Bis));
                        addison_saldo.EndSaldo = Convert.ToDouble(FibuKreditor[faktoren.Periode_Bis]);


                        addison_saldoFibu.Add(addison_saldo);

                    }


                    // The COM object is released only once all circles of this creditor have been
                    // read.
                    if (Marshal.IsComObject(FibuKreditor)) Marshal.ReleaseComObject(FibuKreditor);
                    FibuKreditor = FibuKreditoren.GetNext;
                }

            }

            try
            {
                var query = from konto in addison_saldoFibu
                            group konto by konto.KONTO into Group
                            select Group;


                foreach (var Konto in query)
                {

                    Addison_Saldo addison_saldo = new Addison_Saldo();

                    // The group count decides between reusing the single read row and building a
                    // summed row.
                    if (Konto.Count() == 1)
                    {
                        addison_saldo = Konto.First();
                        manager.list_Salden_Alle.Add(addison_saldo);
                        // A creditor with a single row is added to the general-ledger list rather
                        // than the creditor list.
                        manager.list_Salden_Sachkonten.Add(addison_saldo);
                        if (!manager.Dict_Konten_WK.ContainsKey(addison_saldo.KONTO))
                        {
                            manager.Dict_Konten_WK.Add(addison_saldo.KONTO, addison_saldo);
                        }
                    }
                    else
                    {
                        double ebSaldo = 0;
                        double endSaldo = 0;

                        addison_saldo.KONTO = Konto.First().KONTO;
                        addison_saldo.BEZEICHNUNG = Konto.First().BEZEICHNUNG;

                        foreach (var k in Konto)
                        {
                            // The same rounded summation as for the other account types: each step
                            // is rounded to two places.
                            ebSaldo = Math.Round(ebSaldo + k.EbSaldo, 2);
                            endSaldo = Math.Round(endSaldo + k.EndSaldo, 2);
                            addison_saldo.JvkzSoll = Math.Round(addison_saldo.JvkzSoll + k.JvkzSoll, 2);
                            addison_saldo.JvkZHaben = Math.Round(addison_saldo.JvkZHaben + k.JvkZHaben, 2);
                        }

                        addison_saldo.EbSaldo = ebSaldo;
                        addison_saldo.EndSaldo = endSaldo;

                        manager.list_Salden_Alle.Add(addison_saldo);                   
                        // A summed creditor row goes to the creditor list, besides the
                        // all-accounts list.
                        manager.list_Salden_Kreditoren.Add(addison_saldo);
                       
                        if (!manager.Dict_Konten_WK.ContainsKey(addison_saldo.KONTO))
                        {
                            manager.Dict_Konten_WK.Add(addison_saldo.KONTO, addison_saldo);
                        }
                    }
                }


            }

            catch (Exception ex)
            {
                // The error text is only stored locally; groups after the failing one are not
                // added.
                string test = ex.Message;
            }

        }

        //Kontostand Toolbox

        public void SaldenDesktopToolbox(Manager manager, Faktoren faktoren)
        {

           
            // One reader is created per line and disposed after parsing, so this variable is
            // reused for each line.
            StringReader strReader;
            List<string> FileContent = new List<string>();

            // A missing or unreadable file leaves FileContent empty, so no CSV rows are loaded.
            if (File.Exists(faktoren.Datei_Saldenabgleich))
            {
                try
                {
                    // The file is read whole, with Encoding.Default, so names with characters
                    // outside that encoding may come through altered.
                    FileContent = File.ReadAllLines(faktoren.Datei_Saldenabgleich, Encoding.Default).ToList();
                }catch (Exception)
                {
                    // After the message the method goes on with FileContent still empty, so no
                    // rows are added.
                    MessageBox.Show("Die Datei Saldenliste.csv kann nicht exklusiv gelesen werden.", "Hinweis Originaldatei", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
             
            }
         

            // Starts at 1 to skip the header row.
            for (int i = 1; i < FileContent.Count; i++)
            {

                // A new row object per line. Its debit and credit stay 0 because the file does not
                // supply them.
                Addison_Saldo addison_saldoTool = new Addison_Saldo();

                string[] fields;

                try
                {

                    // The first attempt honours quotes, so a semicolon inside a quoted name stays
                    // in one field. If ReadFields throws on a malformed line, the catch parses the
                    // same line again without quote handling.
                    strReader = new StringReader(FileContent[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception)
                {
                    // Without quote handling, quote characters remain inside the fields and are
                    // removed by the Replace calls below.
                    strReader = new StringReader(FileContent[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    strReader.Dispose();
                    strReader = null;
                }


                // TextFieldParser skips blank lines, so a blank line yields no fields and the line
                // is passed over.
                if (fields == null)
                {
                    continue;
                }

                // Four fields are account, name, opening and closing balance; with five, the third
                // field is skipped. An empty or non-numeric balance counts as 0.
                if (fields.Length == 4)
                {
                    addison_saldoTool.KONTO = fields[0].Replace("\"", String.Empty);
                    // Any semicolon left in the name, such as one kept from a quoted field,
                    // becomes a space: "Kasse;Bar" turns into "Kasse Bar".
                    addison_saldoTool.BEZEICHNUNG = fields[1].Replace("\"", String.Empty).Replace(";", " ");
                    // TryParse follows the current culture, so under German settings "1.234,56"
                    // becomes 1234.56. Text it cannot parse gives 0 instead of an error.
                    addison_saldoTool.EbSaldo = double.TryParse(fields[2].Replace("\"", String.Empty), out double ebSaldo) ? ebSaldo : 0;
                    addison_saldoTool.EndSaldo = double.TryParse(fields[3].Replace("\"", String.Empty), out double endSaldo) ? endSaldo : 0;
                }

                else if (fields.Length == 5)
                {
                    addison_saldoTool.KONTO = fields[0].Replace("\"", String.Empty);
                    addison_saldoTool.BEZEICHNUNG = fields[1].Replace("\"", String.Empty).Replace(";", " ");
                    // In the five-field layout, fields[2] is never read; the balances come from
                    // the fourth and fifth fields.
                    addison_saldoTool.EbSaldo = double.TryParse(fields[3].Replace("\"", String.Empty), out double ebSaldo) ? ebSaldo : 0;
                    addison_saldoTool.EndSaldo = double.TryParse(fields[4].Replace("\"", String.Empty), out double endSaldo) ? endSaldo : 0;
                }

                else
                {
                    continue;
                }

                // Every parsed line is listed, duplicates included. The reverse comparison walks
                // this list, so a duplicate number is compared once per line.
                manager.list_Salden_DesktopToolbox.Add(addison_saldoTool);

                // Only the first CSV row per account number is used in comparisons.
                if (!manager.Dict_Konten_Toolbox.ContainsKey(addison_saldoTool.KONTO))
                {
                    manager.Dict_Konten_Toolbox.Add(addison_saldoTool.KONTO, addison_saldoTool);
                }

            }

        }

        //Differenzenabgleich WK

        public void Differenzenabgleich_WK_Toolbox(Manager manager, Faktoren faktoren)
        {

            // Compares system balances against the CSV; a difference is recorded when either
            // balance is not exactly equal.
            foreach (Addison_Saldo addison_saldo in manager.list_Salden_Alle)
            {

                // A copy holding only number, name and the two balances. This copy is what goes
                // into the not-found list.
                Addison_Saldo saldo = new Addison_Saldo();
                // A new difference record per system row; it is only stored when a balance
                // differs.
                Differenzen differenz = new Differenzen();

                saldo.KONTO = addison_saldo.KONTO;
                saldo.BEZEICHNUNG = addison_saldo.BEZEICHNUNG;
                saldo.EbSaldo = addison_saldo.EbSaldo;
                saldo.EndSaldo = addison_saldo.EndSaldo;

                if (manager.Dict_Konten_Toolbox.ContainsKey(saldo.KONTO))
                {

                    // Number and name of the difference come from the file's row, not from the
                    // system row.
                    differenz.KONTO = manager.Dict_Konten_Toolbox[saldo.KONTO].KONTO;
                    differenz.BEZEICHNUNG = manager.Dict_Konten_Toolbox[saldo.KONTO].BEZEICHNUNG;
                    // System minus file: a system value of 100.00 against a file value of 90.50
                    // gives 9.50. The file values are not rounded before subtracting.
                    differenz.EbSaldo_Differenz = saldo.EbSaldo - manager.Dict_Konten_Toolbox[saldo.KONTO].EbSaldo;
                    differenz.EndSaldo_Differenz = saldo.EndSaldo - manager.Dict_Konten_Toolbox[saldo.KONTO].EndSaldo;

                    if (differenz.EbSaldo_Differenz != 0 || differenz.EndSaldo_Differenz != 0)
                    {
                        manager.list_Salden_Differenzen_WK_Toolbox.Add(differenz);
                    }

                }
                else
                {
                    // Accounts missing from the CSV are reported only if they have a nonzero
                    // opening or closing balance.
                    if (!(saldo.EbSaldo == 0 && saldo.EndSaldo == 0))
                    {
                        // The stored copy carries no debit or credit values, only number, name and
                        // the two balances.
                        manager.list_Salden_NotFound_WK_Toolbox.Add(saldo);
                    }


                }

            }

        }

        //Differenzenabgleich Toolbox

        public void Differenzenabgleich_Toolbox_WK(Manager manager, Faktoren faktoren)
        {

            // Reverse direction: CSV balances minus system balances, so signs are opposite to the
            // other comparison.
            foreach (Addison_Saldo addison_saldo in manager.list_Salden_DesktopToolbox)
            {

                // The copy is built from the file row, so a not-found entry shows the file's name
                // and values.
                Addison_Saldo saldo = new Addison_Saldo();
                Differenzen differenz = new Differenzen();

                saldo.KONTO = addison_saldo.KONTO;
                saldo.BEZEICHNUNG = addison_saldo.BEZEICHNUNG;
                saldo.EbSaldo = addison_saldo.EbSaldo;
                saldo.EndSaldo = addison_saldo.EndSaldo;

                // The lookup holds only the first system row added for each number, so later rows
                // with the same number from other readers are never compared here.
                if (manager.Dict_Konten_WK.ContainsKey(saldo.KONTO))
                {

                    differenz.KONTO = manager.Dict_Konten_WK[saldo.KONTO].KONTO;
                    differenz.BEZEICHNUNG = manager.Dict_Konten_WK[saldo.KONTO].BEZEICHNUNG;
                    // File minus system: a file value of 90.50 against a system value of 100.00
                    // gives -9.50.
                    differenz.EbSaldo_Differenz = saldo.EbSaldo - manager.Dict_Konten_WK[saldo.KONTO].EbSaldo;
                    differenz.EndSaldo_Differenz = saldo.EndSaldo - manager.Dict_Konten_WK[saldo.KONTO].EndSaldo;

                    // Only the two balances are tested, each for exact inequality; debit and
                    // credit are not part of the test.
                    if (differenz.EbSaldo_Differenz != 0 || differenz.EndSaldo_Differenz != 0)
                    {
                        manager.list_Salden_Differenzen_Toolbox_WK.Add(differenz);
                    }

                }
                else
                {
                    // Unlike the other direction, CSV accounts absent from the system are reported
                    // even with zero balances.
                    manager.list_Salden_NotFound_Toolbox_WK.Add(saldo);
                }

            }

        }

        #endregion

    }


}
