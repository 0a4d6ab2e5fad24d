/*
 * Reads creditor account balances for one Mandant and fiscal year through the Fibu COM objects and
 * bulk-inserts them into the SQL table SaldenKreditoren. GetSalden walks every creditor account of
 * the fiscal year found for faktoren.JahrBis. For each account it runs one pass per Buchungskreis
 * setting from 0 to faktoren.BuKrSaldenliste, filling a new SaldenKreditoren row with opening,
 * cumulative and per-period debit and credit values. Only rows whose account reports HasBuchungen
 * == 1 are kept, and COM references are released through ReleaseCom as they are replaced and after
 * the walk. The rows go to the database, not to the caller, which gets null or an empty list.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Serves both as the row type written to the database and as the producer of those rows:
    /// GetSalden never touches the instance it is called on, it creates a fresh SaldenKreditoren
    /// per account and pass. The private setters mean values are only filled inside GetSalden.
    /// </summary>
    public class SaldenKreditoren : IDataItem
    {

        /// <summary>
        /// Copied from faktoren.MandantNummer, the same number used to look up the Mandant and
        /// attach the Fibu project.
        /// </summary>
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string BEZEICHNUNG { get; private set; }
        /// <summary>
        /// Index of the pass in GetSalden's Buchungskreis loop, from 0 up to and including
        /// faktoren.BuKrSaldenliste, so one account can yield several rows that differ only here
        /// and in the amounts.
        /// </summary>
        public int BUCHUNGSKREIS { get; private set; }
		
        // Salden Eröffnung

        public double EbSaldo { get; private set; } = 0.0;


        // Salden Kummulativ

        public double JvkzSoll { get; private set; } = 0.0;

        /// <summary>
        /// JvkzSoll and JvkZHaben hold the cumulative debit and credit read for period 14, the last
        /// period the method reads.
        /// </summary>
        public double JvkZHaben { get; private set; } = 0.0;

        /// <summary>
        /// Read through the account indexer with period 14, rounded to two decimals like every
        /// amount.
        /// </summary>
        public double EndSaldo { get; private set; } = 0.0;

        // Saldoentwicklung im Wirtschaftsjahr
        public double Soll01 { get; private set; } = 0.0;
        /// <summary>
        /// Each SollNN/HabenNN pair holds the movement of period NN alone. It is derived as the
        /// cumulative value of period NN minus that of period NN-1. Period 01 is taken as read,
        /// since nothing precedes it.
        /// </summary>
        public double Haben01 { get; private set; } = 0.0;

        public double Soll02 { get; private set; } = 0.0;
        public double Haben02 { get; private set; } = 0.0;

        public double Soll03 { get; private set; } = 0.0;
        public double Haben03 { get; private set; } = 0.0;

        public double Soll04 { get; private set; } = 0.0;
        public double Haben04 { get; private set; } = 0.0;

        public double Soll05 { get; private set; } = 0.0;
        public double Haben05 { get; private set; } = 0.0;

        public double Soll06 { get; private set; } = 0.0;
        public double Haben06 { get; private set; } = 0.0;

        public double Soll07 { get; private set; } = 0.0;
        public double Haben07 { get; private set; } = 0.0;

        public double Soll08 { get; private set; } = 0.0;
        public double Haben08 { get; private set; } = 0.0;

        public double Soll09 { get; private set; } = 0.0;
        public double Haben09 { get; private set; } = 0.0;

        public double Soll10 { get; private set; } = 0.0;
        public double Haben10 { get; private set; } = 0.0;

        public double Soll11 { get; private set; } = 0.0;
        public double Haben11 { get; private set; } = 0.0;

        public double Soll12 { get; private set; } = 0.0;
        public double Haben12 { get; private set; } = 0.0;

        public double Soll13 { get; private set; } = 0.0; 
        public double Haben13 { get; private set; } = 0.0;
        
        public double Soll14 { get; private set; } = 0.0;
        public double Haben14 { get; private set; } = 0.0;
        /// <summary>
        /// Copied unchanged from m_Kontenart of the account.
        /// </summary>
        public string KontenArt { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// OrgIdName and the Mandant number joined by an underscore, for example "Org_12" for
        /// OrgIdName "Org" and Mandant 12.
        /// </summary>
        public string MandantId { get; private set; }
        /// <summary>
        /// Combines OrgIdName, Mandant and both period dates as short date strings of the current
        /// culture. The text therefore depends on the culture the export runs under.
        /// </summary>
        public string WjId { get; private set; }
        /// <summary>
        /// Start and end date of faktoren's range as short date strings joined by a hyphen; the
        /// same text forms the tail of WjId.
        /// </summary>
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// Taken from faktoren.JahrVon, the start of the range. The fiscal year itself is looked up
        /// by JahrBis.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }

        // Variablen 
        public DateTime Exportdatum { get; private set; } //  Zeitpunkt des Datenexports
        /// <summary>
        /// Account number and short description joined by " - ", cut to at most 254 characters in
        /// GetSalden.
        /// </summary>
        public string Konto_Bezeichnung { get; private set; }

        // Methode zur Umwandlung in eine Liste von IDataItem-Objekten
        public List<IDataItem> GetSalden(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Salden Kreditoren
            List<IDataItem> lIDataItem = new List<IDataItem>();

            // Mandanten auslesen
            IAddMandant mandant;

            // If the Mandant's Fibu project is not an AddProject, the whole block is skipped and
            // the method returns the still empty list, not null.
            mandant = addBOManager[faktoren.MandantNummer];
            if (mandant.GetFibuProject is AddProject gen)
            {

                var fibu = new AddFibuProjectImp();

                // These placeholders are created only so each later ReleaseCom has an object to
                // release before the variable is overwritten. The Buchungskreis tool is the one
                // placeholder that is actually used.
                RwKreditorkonten i_RwKreditorkonten = new RwKreditorkonten();
                RwFibuKonto i_RwFibuKonto = new RwFibuKonto();
                RwFibuWJ irwFibuWJ = new RwFibuWJ();
                RwBuchungskreisTool i_RwBuchungskreisTool = new RwBuchungskreisTool();

                // The project must be attached to the Mandant before the fiscal year search below,
                // which runs against it.
                fibu.AttachMandantenNr(faktoren.MandantNummer);
                ReleaseCom(irwFibuWJ);
                // The fiscal year is searched by the month and year of JahrBis, the end of the
                // requested range. A null result leads to the cleanup branch and a null return.
                irwFibuWJ = fibu.get_SearchFibuWJ(faktoren.JahrBis.Month, faktoren.JahrBis.Year);

                // A JahrVon before year 1900 is treated like a missing fiscal year. For instance,
                // DateTime.MinValue (year 1) takes the else branch.
                if (faktoren.JahrVon.Year > 1899 && irwFibuWJ != null)
                {

                    ReleaseCom(i_RwKreditorkonten);
                    i_RwKreditorkonten = irwFibuWJ.m_Kreditorkonten;
                    ReleaseCom(i_RwFibuKonto);
                    // GetFirst starts the walk over the creditor accounts. The while loop below
                    // advances with GetNext until it yields null.
                    i_RwFibuKonto = i_RwKreditorkonten.GetFirst;

                    // The four connection values are passed through Profile.Base64Decode once,
                    // before the walk. They are used only if rows were collected.
                    var sqlserver_Database = Profile.Base64Decode(faktoren.SqlServer);
                    var sqlserver_dbo = Profile.Base64Decode(faktoren.SqlDbo);
                    var sqlserver_user = Profile.Base64Decode(faktoren.SqlUser);
                    var sqlserver_passwort = Profile.Base64Decode(faktoren.SqlPassword);

                    while (i_RwFibuKonto != null)
                    {
                        // A new Buchungskreis tool per account, so each account's pass 0 runs with
                        // a tool on which SetBuchungskreis has not been called.
                        ReleaseCom(i_RwBuchungskreisTool);
                        i_RwBuchungskreisTool = new RwBuchungskreisTool();

                        // von 0 - x alle Saldenlisten 
                        for (int i_BuKrSaldenliste = 0; i_BuKrSaldenliste <= faktoren.BuKrSaldenliste; i_BuKrSaldenliste++)
                        {
                            SaldenKreditoren saldenKreditoren = new SaldenKreditoren();
                            
                            // Pass 0 leaves the tool as created. Each later pass i sets index i-1
                            // to 0 and index i to 1. With BuKrSaldenliste = 2, pass 1 gives (0→0,
                            // 1→1) and pass 2 gives (1→0, 2→1).
                            if (i_BuKrSaldenliste != 0)
                            {
                                i_RwBuchungskreisTool.SetBuchungskreis(i_BuKrSaldenliste - 1, 0);
                                i_RwBuchungskreisTool.SetBuchungskreis(i_BuKrSaldenliste, 1);
                            }

                            // The tool is applied to the account before any value of this pass is
                            // read, so all reads below come after this pass's setting.
                            i_RwFibuKonto.SetBuchungskreis(i_RwBuchungskreisTool);

                            saldenKreditoren.BUCHUNGSKREIS = i_BuKrSaldenliste;
                            saldenKreditoren.Mandant = faktoren.MandantNummer;
                            saldenKreditoren.KONTO = i_RwFibuKonto.m_KontoNr;
                            saldenKreditoren.BEZEICHNUNG = i_RwFibuKonto.m_Kurzbezeichnung;

                            // Descriptions longer than 250 characters are cut to 250 and trailing
                            // spaces trimmed, so the result may be shorter than 250.
                            if (Convert.ToInt64(saldenKreditoren.BEZEICHNUNG.Length) > 250)
                            {
                                saldenKreditoren.BEZEICHNUNG = saldenKreditoren.BEZEICHNUNG.Substring(0, 250).TrimEnd();
                            }

                            //Eröffnung i_RwFibuKonto
                            double DblAnfangsbestand = 0.0;

                            // Saldo Anfangsbestand

                            DblAnfangsbestand = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_AB(14)), 2);

                            // Opening balance as read for period 14, rounded to two decimals.
                            saldenKreditoren.EbSaldo = Math.Round(DblAnfangsbestand, 2);

                            double DblEnde = 0.0;
                            DblEnde = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(14)), 2);

                            saldenKreditoren.JvkzSoll = Math.Round(DblEnde, 2);


                            // DblEnde is reused for the three cumulative values; each is reset,
                            // read, rounded and stored before the next.
                            DblEnde = 0.0;

                            DblEnde = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(14)), 2);

                            saldenKreditoren.JvkZHaben = Math.Round(DblEnde, 2);

                            DblEnde = 0.0;

                            DblEnde = Math.Round(Convert.ToDouble(i_RwFibuKonto[14]), 2);

                            saldenKreditoren.EndSaldo = Math.Round(DblEnde, 2);


                            saldenKreditoren.KontenArt = i_RwFibuKonto.m_Kontenart;

                            // Einträge der Buchungen 
                            double Dblsoll_01 = 0.0;
                            // Period 1 is stored as the cumulative debit of period 1 itself.
                            Dblsoll_01 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(1)), 2);
                            saldenKreditoren.Soll01 = Math.Round(Dblsoll_01, 2);

                            double Dblsoll_02 = 0.0;
                            // Both cumulative values are rounded to two decimals before
                            // subtracting. Example: cumulative 150.004 rounds to 150.00 and
                            // 100.006 to 100.01, so Soll02 = 49.99. The outer Math.Round then
                            // strips floating point noise from the difference.
                            Dblsoll_02 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(2)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(1)), 2);
                            saldenKreditoren.Soll02 = Math.Round(Dblsoll_02, 2);

                            double Dblsoll_03 = 0.0;
                            Dblsoll_03 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(3)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(2)), 2);
                            saldenKreditoren.Soll03 = Math.Round(Dblsoll_03, 2);

                            double Dblsoll_04 = 0.0;
                            Dblsoll_04 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(4)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(3)), 2);
                            saldenKreditoren.Soll04 = Math.Round(Dblsoll_04, 2);

                            double Dblsoll_05 = 0.0;
                            Dblsoll_05 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(5)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(4)), 2);
                            saldenKreditoren.Soll05 = Math.Round(Dblsoll_05, 2);

                            double Dblsoll_06 = 0.0;
                            Dblsoll_06 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(6)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(5)), 2);
                            saldenKreditoren.Soll06 = Math.Round(Dblsoll_06, 2);

                            double Dblsoll_07 = 0.0;
                            Dblsoll_07 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(7)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(6)), 2);
                            saldenKreditoren.Soll07 = Math.Round(Dblsoll_07, 2);

                            double Dblsoll_08 = 0.0;
                            Dblsoll_08 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(8)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(7)), 2);
                            saldenKreditoren.Soll08 = Math.Round(Dblsoll_08, 2);

                            double Dblsoll_09 = 0.0;
                            Dblsoll_09 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(9)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(8)), 2);
                            saldenKreditoren.Soll09 = Math.Round(Dblsoll_09, 2);

                            double Dblsoll_10 = 0.0;
                            Dblsoll_10 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(10)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(9)), 2);
                            saldenKreditoren.Soll10 = Math.Round(Dblsoll_10, 2);

                            double Dblsoll_11 = 0.0;
                            Dblsoll_11 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(11)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(10)), 2);
                            saldenKreditoren.Soll11 = Math.Round(Dblsoll_11, 2);

                            double Dblsoll_12 = 0.0;
                            Dblsoll_12 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(12)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(11)), 2);
                            saldenKreditoren.Soll12 = Math.Round(Dblsoll_12, 2);

                            double Dblsoll_13 = 0.0;
                            Dblsoll_13 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(13)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(12)), 2);
                            saldenKreditoren.Soll13 = Math.Round(Dblsoll_13, 2);

                            double Dblsoll_14 = 0.0;
                            Dblsoll_14 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(14)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoSoll(13)), 2);
                            saldenKreditoren.Soll14 = Math.Round(Dblsoll_14, 2);




                            // Credit movements follow the same scheme as the debit ones: period 1
                            // as read, each later period as its rounded cumulative value minus
                            // that of the period before.
                            double dblHaben_01 = 0.0;
                            dblHaben_01 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(1)), 2);
                            saldenKreditoren.Haben01 = Math.Round(dblHaben_01, 2);

                            double dblHaben_02 = 0.0;
                            // Example: cumulative credit 80.00 in period 2 and 30.00 in period 1
                            // gives Haben02 = 50.00.
                            dblHaben_02 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(2)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(1)), 2);
                            saldenKreditoren.Haben02 = Math.Round(dblHaben_02, 2);

                            double dblHaben_03 = 0.0;
                            dblHaben_03 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(3)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(2)), 2);
                            saldenKreditoren.Haben03 = Math.Round(dblHaben_03, 2);

                            double dblHaben_04 = 0.0;
                            dblHaben_04 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(4)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(3)), 2);
                            saldenKreditoren.Haben04 = Math.Round(dblHaben_04, 2);

                            double dblHaben_05 = 0.0;
                            dblHaben_05 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(5)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(4)), 2);
                            saldenKreditoren.Haben05 = Math.Round(dblHaben_05, 2);

                            double dblHaben_06 = 0.0;
                            dblHaben_06 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(6)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(5)), 2);
                            saldenKreditoren.Haben06 = Math.Round(dblHaben_06, 2);

                            double dblHaben_07 = 0.0;
                            dblHaben_07 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(7)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(6)), 2);
                            saldenKreditoren.Haben07 = Math.Round(dblHaben_07, 2);

                            double dblHaben_08 = 0.0;
                            dblHaben_08 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(8)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(7)), 2);
                            saldenKreditoren.Haben08 = Math.Round(dblHaben_08, 2);

                            double dblHaben_09 = 0.0;
                            dblHaben_09 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(9)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(8)), 2);
                            saldenKreditoren.Haben09 = Math.Round(dblHaben_09, 2);

                            double dblHaben_10 = 0.0;
                            dblHaben_10 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(10)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(9)), 2);
                            saldenKreditoren.Haben10 = Math.Round(dblHaben_10, 2);

                            double dblHaben_11 = 0.0;
                            dblHaben_11 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(11)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(10)), 2);
                            saldenKreditoren.Haben11 = Math.Round(dblHaben_11, 2);

                            double dblHaben_12 = 0.0;
                            dblHaben_12 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(12)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(11)), 2);
                            saldenKreditoren.Haben12 = Math.Round(dblHaben_12, 2);

                            double dblHaben_13 = 0.0;
                            dblHaben_13 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(13)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(12)), 2);
                            saldenKreditoren.Haben13 = Math.Round(dblHaben_13, 2);

                            double dblHaben_14 = 0.0;
                            dblHaben_14 = Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(14)), 2) - Math.Round(Convert.ToDouble(i_RwFibuKonto.get_m_SaldoHaben(13)), 2);
                            saldenKreditoren.Haben14 = Math.Round(dblHaben_14, 2);


                            // Identity and period fields come from faktoren and are the same for
                            // every row of this call, apart from Exportdatum.
                            saldenKreditoren.OrgIdName = faktoren.OrgIdName;
                            saldenKreditoren.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                            saldenKreditoren.WjId = $"{faktoren.OrgIdName}_{saldenKreditoren.Mandant}_{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}";
                            saldenKreditoren.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                            // Taken per row with DateTime.Now, so rows of one call can carry
                            // slightly different timestamps.
                            saldenKreditoren.Exportdatum = DateTime.Now;
                            saldenKreditoren.WirtschaftsjahrAnfang = faktoren.JahrVon;

                            saldenKreditoren.Konto_Bezeichnung = saldenKreditoren.KONTO + " - " + saldenKreditoren.BEZEICHNUNG;

                            if (!string.IsNullOrEmpty(saldenKreditoren.Konto_Bezeichnung))
                            {
                                // Cut to the first 254 characters with no trimming, unlike
                                // BEZEICHNUNG above.
                                if (saldenKreditoren.Konto_Bezeichnung.Length > 254)
                                {
                                    saldenKreditoren.Konto_Bezeichnung = saldenKreditoren.Konto_Bezeichnung.Substring(0, 254);
                                }
                            }

                            // Nur Konten mit Buchungen
                            if (i_RwFibuKonto.HasBuchungen == 1)
                            {
                                // A row is built for every pass, but only kept when the account
                                // reports exactly 1 for HasBuchungen. Accounts without postings
                                // therefore add no rows for any pass.
                                lIDataItem.Add(saldenKreditoren);
                            }
                        }


                        // Zeiger auf RwFibuKonto setzen
                        if (Marshal.IsComObject(i_RwFibuKonto)) Marshal.ReleaseComObject(i_RwFibuKonto);
                        // The current account's COM reference is released before GetNext moves on.
                        // When GetNext returns null the loop ends, so no account is left for
                        // release afterwards.
                        i_RwFibuKonto = i_RwKreditorkonten.GetNext;

                    }

                    // Only the tool of the last account is still held here; the earlier ones were
                    // released at the start of each iteration.
                    ReleaseCom(i_RwBuchungskreisTool);
                    ReleaseCom(i_RwKreditorkonten);
                    ReleaseCom(irwFibuWJ);
                    ReleaseCom(fibu);

                    // The bulk insert runs only when at least one row was kept. Rows from all
                    // accounts and passes go into one batch for the table SaldenKreditoren.
                    if (lIDataItem?.Count > 0)
                    {
                        var c = new BulkInsert2();
                        c.database = sqlserver_dbo;
                        c.user = sqlserver_user;
                        c.password = sqlserver_passwort;
                        c.server = sqlserver_Database;

                        c.BulkInsert_To_SqlDatabase(lIDataItem, "SaldenKreditoren");

                        // After the insert the list is emptied and replaced by a new empty one.
                        // The return value on this path is therefore always an empty list; the
                        // rows reach the caller only through the database.
                        lIDataItem.TrimExcess();
                        lIDataItem.Clear();
                        lIDataItem = null;

                        lIDataItem = new List<IDataItem>();
                    }

                }
                else
                {
                    // Cleanup when the range start is before 1900 or no fiscal year was found.
                    // i_RwFibuKonto is still the placeholder here, so it is released too. A null
                    // return marks this case, unlike the empty list of the other paths.
                    ReleaseCom(i_RwBuchungskreisTool);
                    ReleaseCom(i_RwFibuKonto);
                    ReleaseCom(i_RwKreditorkonten);
                    ReleaseCom(irwFibuWJ);
                    ReleaseCom(fibu);
                    return null;
                }

            }

            // Reached with an empty list: either the project was not an AddProject, or the rows
            // were already written and the list replaced.
            return lIDataItem;

        }

        /// <summary>
        /// Releases o only when it is non-null and a COM object; any other value is ignored, so
        /// calls on null or managed objects are harmless.
        /// </summary>
        private static void ReleaseCom(object o)
        {
            if (o != null && Marshal.IsComObject(o))
            {
                Marshal.ReleaseComObject(o);
            }
        }
    }
}
