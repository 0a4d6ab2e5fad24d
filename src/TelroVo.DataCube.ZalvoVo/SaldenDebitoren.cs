/*
 * Reads debit and credit balances of debtor accounts for one client and fiscal year through the
 * Addison.Connect Fibu API and bulk-inserts them into the SQL table SaldenDebitoren. GetSalden
 * finds the client and the fiscal year from the Faktoren settings, then walks the debtor accounts
 * with GetFirst/GetNext. For each account it builds one record per Buchungskreis pass, turning
 * running debit and credit totals into amounts per period. Records are kept only for accounts
 * whose HasBuchungen flag is 1, and all of them are written in a single bulk insert after the
 * walk. The list is then emptied, so the returned list never carries rows; errors are logged and
 * give null.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One row of the SaldenDebitoren table. All setters are private and only GetSalden fills them,
    /// on new instances it creates. The instance GetSalden is called on is never filled itself.
    /// </summary>
    public class SaldenDebitoren : IDataItem
    {
        // Table: SaldenDebitoren
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string BEZEICHNUNG { get; private set; }
        public int BUCHUNGSKREIS { get; private set; }
        /// <summary>
        /// Set from get_m_AB(14), the value at index 14, the same last index used for the year
        /// totals and EndSaldo.
        /// </summary>
        public double EbSaldo { get; private set; } = 0;
        public double JvkzSoll { get; private set; } = 0;
        public double JvkZHaben { get; private set; } = 0;
        public double EndSaldo { get; private set; } = 0;
        public string KontenArt { get; private set; }
        /// <summary>
        /// Each SollNN/HabenNN holds the amount of period NN alone, taken as the difference of two
        /// running totals, not the running total itself.
        /// </summary>
        public double Soll01 { get; private set; } = 0;
        public double Haben01 { get; private set; } = 0;
        public double Soll02 { get; private set; } = 0;
        public double Haben02 { get; private set; } = 0;
        public double Soll03 { get; private set; } = 0;
        public double Haben03 { get; private set; } = 0;
        public double Soll04 { get; private set; } = 0;
        public double Haben04 { get; private set; } = 0;
        public double Soll05 { get; private set; } = 0;
        public double Haben05 { get; private set; } = 0;
        public double Soll06 { get; private set; } = 0;
        public double Haben06 { get; private set; } = 0;
        public double Soll07 { get; private set; } = 0;
        public double Haben07 { get; private set; } = 0;
        public double Soll08 { get; private set; } = 0;
        public double Haben08 { get; private set; } = 0;
        public double Soll09 { get; private set; } = 0;
        public double Haben09 { get; private set; } = 0;
        public double Soll10 { get; private set; } = 0;
        public double Haben10 { get; private set; } = 0;
        public double Soll11 { get; private set; } = 0;
        public double Haben11 { get; private set; } = 0;
        public double Soll12 { get; private set; } = 0;
        public double Haben12 { get; private set; } = 0;
        public double Soll13 { get; private set; } = 0;
        public double Haben13 { get; private set; } = 0;
        public double Soll14 { get; private set; } = 0;
        public double Haben14 { get; private set; } = 0;

        /// <summary>
        /// These fields repeat the same Faktoren values on every row, so rows from several clients
        /// and years can share one table.
        /// </summary>
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }

        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        public string Konto_Bezeichnung { get; private set; }


        /// <summary>
        /// Returns null when no fiscal year is found, when JahrVon lies in or before 1899, or when
        /// anything throws. Otherwise it returns an empty list: either nothing was collected, or
        /// the rows were already bulk-inserted and the list was replaced. The gallaNex argument is
        /// not read here.
        /// </summary>
        public List<IDataItem> GetSalden(GallaNex gallaNex, Addison.Connect.ABasic.AddBOManager addBOManager, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {

            List<IDataItem> data = new List<IDataItem>();

           Addison.Connect.AFibu.RwDebitorkonten dKs = new Addison.Connect.AFibu.RwDebitorkonten();
            Addison.Connect.AFibu.AddFibuProjectImp aF;
            Addison.Connect.ABasic.AddProject aP;
            Addison.Connect.ABasic.IAddMandant iIf;
           Addison.Connect.AFibu.RwFibuKonto FibuKonto = new Addison.Connect.AFibu.RwFibuKonto();
            Addison.Connect.AFibu.RwFibuWJ rwFibuWJ = new Addison.Connect.AFibu.RwFibuWJ();
             Addison.Connect.AFibu.RwBuchungskreisTool RwBuchungskreisTool = new Addison.Connect.AFibu.RwBuchungskreisTool();
            try
            {

                // The client is looked up by MandantNummer through the manager's indexer. Without
                // a Fibu project, nothing is read and the empty list is returned.
                iIf = addBOManager[faktoren.MandantNummer];

                aP = iIf.GetFibuProject;
                if (aP != null)
                {
                    aF = new Addison.Connect.AFibu.AddFibuProjectImp();
                    aF.AttachMandantenNr(faktoren.MandantNummer);
                    // The fiscal year is found by the month and year of JahrBis, the end of the
                    // range. JahrVon is used only for the 1899 check below and the text fields.
                    rwFibuWJ = aF.get_SearchFibuWJ(faktoren.JahrBis.Month, faktoren.JahrBis.Year);

                    if (rwFibuWJ == null || faktoren.JahrVon.Year <= 1899) return null;

                    // All rows come from this one fiscal year's debtor accounts, walked in the
                    // order GetFirst/GetNext yield them.
                    dKs = rwFibuWJ.m_Debitorkonten;



                    FibuKonto = dKs.GetFirst;

                    // The four connection values are Base64-decoded once, before the walk. They
                    // are used only for the bulk insert at the end.
                    string server = Profile.Base64Decode(faktoren.SqlServer);
                    string dbo = Profile.Base64Decode(faktoren.SqlDbo);
                    string user = Profile.Base64Decode(faktoren.SqlUser);
                    string pwd = Profile.Base64Decode(faktoren.SqlPassword);


                    while (FibuKonto != null)
                    {

                        // A fresh tool for each account, so the Buchungskreis set in the previous
                        // account's last pass does not carry over. Pass 0 runs with a tool on
                        // which no index has been set.
                        RwBuchungskreisTool = new Addison.Connect.AFibu.RwBuchungskreisTool();
                        // The upper bound is inclusive. With BuKrSaldenliste = 2 there are passes
                        // 0, 1 and 2, so up to three rows per account. A negative value gives no
                        // passes and no rows.
                        for (int BuKr = 0; BuKr <= faktoren.BuKrSaldenliste; BuKr++)
                        {
                            SaldenDebitoren sKD = new SaldenDebitoren();
                            if (BuKr != 0)
                            {
                        
                                // The tool is reused across passes. Calling the previous index
                                // with 0 before calling the current one with 1 means only the
                                // current index holds 1. Example: pass 2 calls (1, 0) and then (2,
                                // 1).
                                RwBuchungskreisTool.SetBuchungskreis(BuKr - 1, 0);
                                RwBuchungskreisTool.SetBuchungskreis(BuKr, 1);
                            }

                            // Applied in every pass, including pass 0, before any amount is read,
                            // so the amounts below are read under this pass's setting.
                            FibuKonto.SetBuchungskreis(RwBuchungskreisTool);


                            sKD.BUCHUNGSKREIS = BuKr;
                        
                            sKD.Mandant = faktoren.MandantNummer;
                            sKD.KONTO = FibuKonto.m_KontoNr;
                            sKD.BEZEICHNUNG = FibuKonto.m_Kurzbezeichnung;
                            // Descriptions longer than 250 characters are cut to 250, and trailing
                            // blanks left by the cut are removed.
                            if (Convert.ToInt64(sKD.BEZEICHNUNG.Length) > 250) sKD.BEZEICHNUNG = sKD.BEZEICHNUNG.Substring(0, 250).TrimEnd();
                            Double intWertT = 0;
                        
                            // Each value is rounded to two decimals when read and again when
                            // stored. The second rounding leaves an already rounded value as it
                            // is.
                            intWertT = Math.Round((Convert.ToDouble(FibuKonto.get_m_AB(14))), 2);
                        
                            sKD.EbSaldo = Math.Round(intWertT, 2);
                            intWertT = 0;
                            intWertT = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(14))), 2);
                            sKD.JvkzSoll = Math.Round(intWertT, 2);
                            intWertT = 0;
                            intWertT = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(14))), 2);
                            sKD.JvkZHaben = Math.Round(intWertT, 2);
                            intWertT = 0;
                        
                            // EndSaldo comes from the account's indexer at 14, not from the Soll
                            // or Haben totals.
                            intWertT = Math.Round((Convert.ToDouble(FibuKonto[14])), 2);
                            sKD.EndSaldo = Math.Round(intWertT, 2);
                            sKD.KontenArt = FibuKonto.m_Kontenart;
                        
                            Double dW = 0;
                            //Soll
                            //1. Periode
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(1))), 2);
                            // Period 1 is taken as read. Every later period subtracts the previous
                            // running total.
                            sKD.Soll01 = Math.Round(dW, 2);
                            //2.Periode
                            dW = 0;
                            // Both totals are rounded before they are subtracted. Example:
                            // SaldoSoll(1) = 100.004 and SaldoSoll(2) = 250.506 give 100.00 and
                            // 250.51, so Soll02 = 150.51. Because each step subtracts the previous
                            // rounded total, Soll01 to Soll14 add up to JvkzSoll, apart from
                            // double rounding noise.
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(2))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(1))), 2); ;
                            sKD.Soll02 = Math.Round(dW, 2);
                            //3.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(3))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(2))), 2);
                            sKD.Soll03 = Math.Round(dW, 2);
                            //4.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(4))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(3))), 2);
                            sKD.Soll04 = Math.Round(dW, 2);

                            //5.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(5))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(4))), 2); ;
                            sKD.Soll05 = Math.Round(dW, 2);
                            //6.Periode
                            dW = 0;

                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(6))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(5))), 2);
                            sKD.Soll06 = Math.Round(dW, 2);
                            //7.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(7))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(6))), 2);
                            sKD.Soll07 = Math.Round(dW, 2);
                            //8.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(8))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(7))), 2);
                            sKD.Soll08 = Math.Round(dW, 2);
                            //9.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(9))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(8))), 2); ;
                            sKD.Soll09 = Math.Round(dW, 2);
                            //10.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(10))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(9))), 2);
                            sKD.Soll10 = Math.Round(dW, 2);
                            //11.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(11))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(10))), 2);
                            sKD.Soll11 = Math.Round(dW, 2);
                            //12.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(12))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(11))), 2); ;
                            sKD.Soll12 = Math.Round(dW, 2);
                            //13.Periode
                            dW = 0;
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(13))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(12))), 2);
                            sKD.Soll13 = Math.Round(dW, 2);
                            //14.Periode
                            dW = 0;
                            // Period 14 is the last difference. It closes the chain at the same
                            // index 14 that JvkzSoll was read from.
                            dW = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(14))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoSoll(13))), 2);
                            sKD.Soll14 = Math.Round(dW, 2);
                            //Haben

                            Double dwH = 0;
                            //1. Periode
                            dwH = 0;
                            // The credit side uses the same scheme with get_m_SaldoHaben. So
                            // Haben01 to Haben14 add up to JvkZHaben, and a running total that
                            // does not change from one period to the next gives 0 for that period.
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(1))), 2);
                            sKD.Haben01 = Math.Round(dwH, 2);
                            //2.Periode
                            dwH = 0;

                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(2))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(1))), 2); ;
                            sKD.Haben02 = Math.Round(dwH, 2);
                            //3.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(3))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(2))), 2);
                            sKD.Haben03 = Math.Round(dwH, 2);
                            //4.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(4))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(3))), 2);
                            sKD.Haben04 = Math.Round(dwH, 2);

                            //5.Periode
                            dwH = 0;

                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(5))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(4))), 2); ;
                            sKD.Haben05 = Math.Round(dwH, 2);
                            //6.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(6))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(5))), 2);
                            sKD.Haben06 = Math.Round(dwH, 2);
                            //7.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(7))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(6))), 2);
                            sKD.Haben07 = Math.Round(dwH, 2);
                            //8.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(8))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(7))), 2);
                            sKD.Haben08 = Math.Round(dwH, 2);
                            //9.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(9))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(8))), 2); ;
                            sKD.Haben09 = Math.Round(dwH, 2);
                            //10.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(10))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(9))), 2);
                            sKD.Haben10 = Math.Round(dwH, 2);
                            //11.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(11))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(10))), 2);
                            sKD.Haben11 = Math.Round(dwH, 2);
                            //12.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(12))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(11))), 2); ;
                            sKD.Haben12 = Math.Round(dwH, 2);
                            //13.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(13))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(12))), 2);
                            sKD.Haben13 = Math.Round(dwH, 2);
                            //14.Periode
                            dwH = 0;
                            dwH = Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(14))), 2) - Math.Round((Convert.ToDouble(FibuKonto.get_m_SaldoHaben(13))), 2);
                            sKD.Haben14 = Math.Round(dwH, 2);



                            sKD.OrgIdName = faktoren.OrgIdName;
                            // Client key of the form OrgIdName_MandantNummer. Example: OrgIdName
                            // "Nord" and client 12 give "Nord_12".
                            sKD.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                            // Joins OrgIdName, client number, and start and end of the range as
                            // short date strings. The text therefore follows the current culture's
                            // date format, as does Wirtschaftsjahr below.
                            sKD.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, sKD.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                            sKD.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();

                            // Taken per row in local time, so rows of one run can differ by the
                            // time the walk takes.
                            sKD.Exportdatum = DateTime.Now;
                            sKD.WirtschaftsjahrAnfang = faktoren.JahrVon;
                            // The text always contains " - ", so it is never empty. Only the
                            // 254-character cap below can change it.
                            sKD.Konto_Bezeichnung = sKD.KONTO + " - " + sKD.BEZEICHNUNG;
                            if (!string.IsNullOrEmpty(sKD.Konto_Bezeichnung))
                            {


                                if (sKD.Konto_Bezeichnung.Length > 254)
                                    sKD.Konto_Bezeichnung = sKD.Konto_Bezeichnung.Substring(0, 254);
                            }

                           
                            // The record is built in every pass but kept only when HasBuchungen is
                            // 1. The flag is read after SetBuchungskreis, so the result can differ
                            // between the passes of one account.
                            if (FibuKonto.HasBuchungen == 1)
                            {
                                data.Add(sKD);
                          }



                        }

                        // The account object is released before GetNext replaces the reference. It
                        // is not used after this line, and the release happens only when it really
                        // is a COM object.
                        if (System.Runtime.InteropServices.Marshal.IsComObject(FibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(FibuKonto);

                        // The walk ends when GetNext yields null. The last account object is
                        // therefore released before the loop exits.
                        FibuKonto = dKs.GetNext;
                     
                    }

                    // With no collected rows, nothing is written and no connection is opened.
                    if (data?.Count > 0)
                    {
                       BulkInsert2 blk = new BulkInsert2()
                        {
                            database = dbo,
                            user = user,
                            password = pwd,
                            server = server
                        };
                        // All rows of the run go to the table SaldenDebitoren in one call, after
                        // every account has been walked. A throw here reaches the catch and makes
                        // the method return null.
                        blk.BulkInsert_To_SqlDatabase(data, "SaldenDebitoren");

                        data.TrimExcess();
                        // After a successful insert, the rows are dropped and an empty list takes
                        // their place. Callers see only the empty list and must read the data from
                        // the database.
                        data.Clear();
                        data = null;
                        data = new List<IDataItem>();
                    }


                }
            }
            catch (Exception ex)
            {
               // Exceptions are logged and swallowed. After a failure null is returned, so callers
               // can tell a failure from a client without data.
               SnowFlake.LogToFile(ex);
               // This replaces any rows collected before the failure. Rows not yet inserted are
               // lost, and callers cannot tell how far the walk got.
               data = null;




            }

            // Gives null on failure or an early stop, and an empty list otherwise.
            return data;
        }
    }
}
