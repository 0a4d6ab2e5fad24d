/*
 * Reads the ledger accounts of one client's fiscal year through the accounting COM objects and
 * turns each account into one row per booking circle. Each row holds the opening balance, the
 * year's debit and credit totals, the end balance and debit and credit movements for each of 14
 * periods. The rows are then bulk-inserted into the SaldenSachkonten SQL table.
 * GetSaldenSachkonten drives the whole flow: it finds the client and its fiscal year from the
 * Faktoren settings, walks the account collection with GetFirst/GetNext, fills new
 * SaldenSachkonten instances and writes them in one bulk insert after the loop. Because rows are
 * only buffered during the loop, an exception partway through writes nothing to the database.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using TelroVo.DataCube.Parameter;
namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One exported row: one account for one booking circle, with amounts rounded to two decimals
    /// and context columns that identify organisation, client and fiscal year. Only
    /// GetSaldenSachkonten sets these values, through the private setters. The instance the method
    /// is called on only serves as the entry point and keeps its own properties unset.
    /// </summary>
    public class SaldenSachkonten : IDataItem
    {
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string BEZEICHNUNG { get; private set; }
        public int BUCHUNGSKREIS { get; private set; }
        public string KontenArt { get; private set; }
        /// <summary>
        /// Year-level amounts, all read at period index 14 of the account: opening balance,
        /// cumulative debit, cumulative credit and end balance.
        /// </summary>
        public double EbSaldo { get; private set; } = 0;
        public double JvkzSoll { get; private set; } = 0;
        public double JvkZHaben { get; private set; } = 0;
        public double EndSaldo { get; private set; } = 0;
        /// <summary>
        /// Movement of a single period, not a running total; each value is the difference between
        /// two consecutive cumulative values, as calculated in GetSaldenSachkonten.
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
        /// Context columns copied from Faktoren or built from it, so every row of one run carries
        /// the same organisation, client and fiscal-year keys.
        /// </summary>
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        public string Konto_Bezeichnung { get; private set; }
        /// <summary>
        /// Builds and stores the rows, and returns null when JahrVon lies before the year 1900.
        /// Every other path returns an empty list, because a filled list is replaced by a new one
        /// after the insert. Callers therefore cannot use the result to read the exported rows.
        /// </summary>
        public List<IDataItem> GetSaldenSachkonten(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> _liste = new List<IDataItem>();
            AddProject Projekt;
            IAddMandant Mandant;

            AddFibuProjectImp fibuProject;
            RwFibuWJ FWJ = new RwFibuWJ();
            RwSachkonten SK = new RwSachkonten();
            RwFibuKonto FK = new RwFibuKonto();
            RwBuchungskreisTool BT = new RwBuchungskreisTool();
            // Looks up the client by number in the business-object manager; the rest of the method
            // depends on that client having a fibu project.
            Mandant = addBOManager[faktoren.MandantNummer];
            Projekt = Mandant.GetFibuProject;
            // Without a fibu project nothing is read or written, and the empty list is returned.
            if (Projekt != null)
            {
                fibuProject = new AddFibuProjectImp();
                fibuProject.AttachMandantenNr(faktoren.MandantNummer);
                // The fiscal year is looked up by the month and year of JahrBis, both cast to
                // short for the COM call; JahrVon is not used for this lookup.
                FWJ = (RwFibuWJ)fibuProject.get_SearchFibuWJ((short)faktoren.JahrBis.Month, (short)faktoren.JahrBis.Year);
                // This check runs after the fiscal-year lookup, and it returns null rather than an
                // empty list, so callers see these two outcomes differently.
                if (faktoren.JahrVon.Year < 1900)
                {
                    return null;
                }
                if (FWJ == null)
                {
                    return _liste;
                }
                // SK is the fiscal year's account collection, and FK is its current account; a
                // null FK from GetFirst means no accounts, and the loop is skipped.
                SK = FWJ.m_Sachkonten;
                FK = (RwFibuKonto)SK.GetFirst;
                SaldenSachkonten _Saldo;
                // The connection settings are decoded once, before the loop, and are only used for
                // the bulk insert after all accounts are read.
                string SqlServer = Profile.Base64Decode(faktoren.SqlServer);
                string SqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
                string SqlUser = Profile.Base64Decode(faktoren.SqlUser);
                string SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

                while (FK != null)
                {
                    // A new circle tool for each account, so the circle settings from the previous
                    // account do not carry over.
                    BT = new RwBuchungskreisTool();
                    // The bounds are inclusive: with BuKrSaldenliste = 2, i takes the values 0, 1
                    // and 2, which gives up to three rows per account. Row 0 uses the tool without
                    // any circle set explicitly.
                    for (int i = 0; i <= faktoren.BuKrSaldenliste; i++)
                    {
                        _Saldo = new SaldenSachkonten();
                        if (i != 0)
                        {
                            // The same tool is reused across i within one account, so circle i - 1
                            // is switched off (0) before circle i is switched on (1), leaving only
                            // the current circle set.
                            BT.SetBuchungskreis(i - 1, 0);
                            BT.SetBuchungskreis(i, 1);
                        }
                        // Applies the current circle selection to the account before any amount is
                        // read, so every amount below belongs to circle i.
                        FK.SetBuchungskreis(BT);
                        _Saldo.BUCHUNGSKREIS = i;
                        _Saldo.Mandant = faktoren.MandantNummer;
                        _Saldo.KONTO = FK.m_KontoNr;
                        _Saldo.BEZEICHNUNG = FK.m_Kurzbezeichnung;
                        // The description is cut to 250 characters and trailing spaces from the
                        // cut are removed.
                        if (Convert.ToInt64(_Saldo.BEZEICHNUNG.Length) > 250)
                        {
                            _Saldo.BEZEICHNUNG = _Saldo.BEZEICHNUNG.Substring(0, 250).TrimEnd();
                        }
                        double AB = 0;
                        // Each amount is rounded to two decimals when read and rounded again when
                        // assigned.
                        AB = Math.Round(Convert.ToDouble(FK.get_m_AB(14)), 2);
                        _Saldo.EbSaldo = Math.Round(AB, 2);
                        AB = 0;
                        AB = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(14)), 2);
                        _Saldo.JvkzSoll = Math.Round(AB, 2);
                        AB = 0;
                        AB = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(14)), 2);
                        _Saldo.JvkZHaben = Math.Round(AB, 2);
                        AB = 0;
                        AB = Math.Round(Convert.ToDouble(FK[14]), 2);
                        _Saldo.EndSaldo = Math.Round(AB, 2);
                        _Saldo.KontenArt = FK.m_Kontenart;

                        double Soll = 0;
                        // Period 1 is taken as read, because there is no earlier period to
                        // subtract.
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(1)), 2);
                        _Saldo.Soll01 = Math.Round(Soll, 2);
                        Soll = 0;
                        // The account returns cumulative debit values, so each period is the
                        // current value minus the previous one, both rounded first. Example:
                        // cumulative 100.00 after period 1 and 250.50 after period 2 give Soll02 =
                        // 150.50. The outer Math.Round removes floating-point remainders such as
                        // 0.19999999999999998 from 0.3 - 0.1.
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(2)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(1)), 2);
                        _Saldo.Soll02 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(3)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(2)), 2);
                        _Saldo.Soll03 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(4)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(3)), 2);
                        _Saldo.Soll04 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(5)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(4)), 2);
                        _Saldo.Soll05 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(6)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(5)), 2);
                        _Saldo.Soll06 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(7)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(6)), 2);
                        _Saldo.Soll07 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(8)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(7)), 2);
                        _Saldo.Soll08 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(9)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(8)), 2);
                        _Saldo.Soll09 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(10)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(9)), 2);
                        _Saldo.Soll10 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(11)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(10)), 2);
                        _Saldo.Soll11 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(12)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(11)), 2);
                        _Saldo.Soll12 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(13)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(12)), 2);
                        _Saldo.Soll13 = Math.Round(Soll, 2);
                        Soll = 0;
                        Soll = Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(14)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoSoll(13)), 2);
                        _Saldo.Soll14 = Math.Round(Soll, 2);

                        // Credit movements are derived exactly like the debit ones: period 1 as
                        // read, every later period as the cumulative value minus the previous
                        // cumulative value.
                        double Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(1)), 2);
                        _Saldo.Haben01 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(2)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(1)), 2);
                        _Saldo.Haben02 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(3)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(2)), 2);
                        _Saldo.Haben03 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(4)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(3)), 2);
                        _Saldo.Haben04 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(5)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(4)), 2);
                        _Saldo.Haben05 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(6)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(5)), 2);
                        _Saldo.Haben06 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(7)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(6)), 2);
                        _Saldo.Haben07 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(8)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(7)), 2);
                        _Saldo.Haben08 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(9)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(8)), 2);
                        _Saldo.Haben09 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(10)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(9)), 2);
                        _Saldo.Haben10 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(11)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(10)), 2);
                        _Saldo.Haben11 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(12)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(11)), 2);
                        _Saldo.Haben12 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(13)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(12)), 2);
                        _Saldo.Haben13 = Math.Round(Haben, 2);
                        Haben = 0;
                        Haben = Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(14)), 2) - Math.Round(Convert.ToDouble(FK.get_m_SaldoHaben(13)), 2);
                        _Saldo.Haben14 = Math.Round(Haben, 2);
                        _Saldo.OrgIdName = faktoren.OrgIdName;
                        // MandantId joins the organisation name and the client number with an
                        // underscore.
                        _Saldo.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                        // WjId has the form organisation_client_start-end, and it uses short date
                        // strings, so its text depends on the current culture.
                        _Saldo.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, _Saldo.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                        _Saldo.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                        // DateTime.Now is read for each row, so rows of one run can carry slightly
                        // different export times.
                        _Saldo.Exportdatum = DateTime.Now;
                        _Saldo.WirtschaftsjahrAnfang = faktoren.JahrVon;
                        // The label joins the account number and the already-truncated description
                        // with " - ". Because the account number adds length, the combined label
                        // is capped separately at 254 characters.
                        _Saldo.Konto_Bezeichnung = _Saldo.KONTO + " - " + _Saldo.BEZEICHNUNG;
                        if (!String.IsNullOrEmpty(_Saldo.Konto_Bezeichnung) && _Saldo.Konto_Bezeichnung.Length > 254)
                        {
                            _Saldo.Konto_Bezeichnung = _Saldo.Konto_Bezeichnung.Substring(0, 254);
                        }
                        // A row is kept only when HasBuchungen is exactly 1 at this point. Rows
                        // for other values are built but then dropped.
                        if (FK.HasBuchungen == 1)
                        {
                            _liste.Add(_Saldo);
                        }

                    }
                    // The COM wrapper of the current account is released before the next account
                    // is fetched; FK is not used again after this release.
                    if (Marshal.IsComObject(FK)) Marshal.ReleaseComObject(FK);
                    FK = (RwFibuKonto)SK.GetNext;
                }
                // An empty list means no database connection is made.
                if (_liste?.Count > 0)
                {
                    var _BulkInsert = new BulkInsert2
                    {
                        database = SqlDbo,
                        user = SqlUser,
                        password = SqlPassword,
                        server = SqlServer
                    };
                    // One bulk insert for the whole run, into the SaldenSachkonten table, using
                    // the credentials decoded before the loop.
                    _BulkInsert.BulkInsert_To_SqlDatabase(_liste, "SaldenSachkonten");

                    // After the insert, the list is emptied and replaced by a new one, which is
                    // why the method returns an empty list in this case.
                    _liste.TrimExcess();
                    _liste.Clear();
                    _liste = null;
                    _liste = new List<IDataItem>();
                }
            }

            return _liste;
        }

    }
}
