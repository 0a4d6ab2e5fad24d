/*
 * Exports the sub-accounts of one client's fiscal year. For every ledger account flagged as having
 * sub-accounts, it walks those sub-accounts and builds one StammUnterkonto row each. A row carries
 * the parent's number, type and short name plus twelve values read from the sub-account. The rows
 * are bulk-inserted into StammUnterkonten. The fiscal-year lookup, the null result for a missing
 * year, the connection-value handling and the empty list returned after writing follow the same
 * steps as GetSachkontenstamm in StammSachkonto. Sub-accounts are deduplicated on the combined
 * Konto_Ukto_KurzBez text, and later duplicates are logged and skipped.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using TelroVo.DataCube.Parameter;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System.Windows.Forms;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Row type for StammUnterkonten. All setters are private, so rows are filled only inside
    /// GetUnterkontenstamm.
    /// </summary>
    public class StammUnterkonto : IDataItem
    {
        #region IDataItem-Properties
        public int Mandant { get; private set; }
        public String KONTO { get; private set; }
        /// <summary>
        /// Number and description come from the sub-account, while KONTO, KURZBEZ and KONTENART
        /// come from the parent ledger account.
        /// </summary>
        public String UKTO_KONTONR { get; private set; }
        public String UKTO_KONTOBEZEICHNUNG { get; private set; }
        public String KURZBEZ { get; private set; }
        public String KONTENART { get; private set; }

        /// <summary>
        /// UKTO_Saldo1 to UKTO_Saldo12 hold the sub-account's indexer values at positions 1 to 12
        /// and default to 0.
        /// </summary>
        public double UKTO_Saldo1 { get; private set; } = 0;
        public double UKTO_Saldo2 { get; private set; } = 0;
        public double UKTO_Saldo3 { get; private set; } = 0;
        public double UKTO_Saldo4 { get; private set; } = 0;
        public double UKTO_Saldo5 { get; private set; } = 0;
        public double UKTO_Saldo6 { get; private set; } = 0;
        public double UKTO_Saldo7 { get; private set; } = 0;
        public double UKTO_Saldo8 { get; private set; } = 0;
        public double UKTO_Saldo9 { get; private set; } = 0;
        public double UKTO_Saldo10 { get; private set; } = 0;
        public double UKTO_Saldo11 { get; private set; } = 0;
        public double UKTO_Saldo12 { get; private set; } = 0;

        public String OrgIdName { get; private set; }
        public String MandantId { get; private set; }
        public String WjId { get; private set; }
        public String Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Dedup key and display text: parent number, a dot, the sub-account number, then the
        /// parent's short name, e.g. "1200", "3" and "Bank" give "1200.3 - Bank".
        /// </summary>
        public string Konto_Ukto_KurzBez { get; private set; }

        /// <summary>
        /// gallaNex is not read. faktoren provides the client number, JahrVon/JahrBis, OrgIdName
        /// and the SQL connection values.
        /// </summary>
        public List<IDataItem> GetUnterkontenstamm(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            int nMandantenNr = 0;

            // Get List with Unterkontenstamm
            List<IDataItem> objectListUnterkontenstamm = new List<IDataItem>();

            AddProject oProject;
            int nResult;
            AddFibuProjectImp oFibuProject;
            RwSachkonten oSachkonten = new RwSachkonten();
            RwUnterkonto kontendaten = new RwUnterkonto();
            RwFibuKonto oKonto = new RwFibuKonto();
            RwFibuWJ rwFibuWJ = new RwFibuWJ();

            nMandantenNr = faktoren.MandantNummer;
            IAddMandant AddMandant;

            AddMandant = addBOManager[nMandantenNr];
            
            // If the client has no fibu project, nothing is read and an empty list is returned.
            oProject = AddMandant.GetFibuProject;
            if (oProject != null)
            {
                oFibuProject = new AddFibuProjectImp();

                nResult = oFibuProject.AttachMandantenNr(nMandantenNr);

                // The year is found by JahrVon's month and year; a missing year or a JahrVon year
                // up to 1899 returns null.
                rwFibuWJ = oFibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                if (rwFibuWJ == null || faktoren.JahrVon.Year <= 1899)
                {
                    return null;
                }

                oSachkonten = rwFibuWJ.m_Sachkonten;

                // Walks all ledger accounts of the year with the GetFirst/GetNext cursor until it
                // yields null.
                oKonto = oSachkonten.GetFirst;

                string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
                string database = Profile.Base64Decode(faktoren.SqlDbo);
                string user = Profile.Base64Decode(faktoren.SqlUser);
                string password = Profile.Base64Decode(faktoren.SqlPassword);


                while (oKonto != null)
                {
                    // This StammSachkonto only holds the account number and the sub-account flag.
                    // It is never added to a list or written.
                    StammSachkonto konkretesKonto = new StammSachkonto();

                    konkretesKonto.Mandant = faktoren.MandantNummer;
                    konkretesKonto.KONTO = oKonto.m_KontoNr;

                    konkretesKonto.UNTERKONTENJA = oKonto.m_HasUnterkonten;

                    // Only a flag value of exactly 1 opens the sub-account cursor; any other value
                    // skips straight to the next ledger account.
                    if (konkretesKonto.UNTERKONTENJA == 1)
                    {
                        // Sub-accounts are walked with a second cursor on the parent account
                        // object: GetFirstUnterkonto, then GetNextUnterkonto until null.
                        kontendaten = oKonto.GetFirstUnterkonto;
                        while (kontendaten != null)
                        {
                            StammUnterkonto konkretesUnterKonto = new StammUnterkonto();

                            konkretesUnterKonto.Mandant = faktoren.MandantNummer;
                            konkretesUnterKonto.KONTO = oKonto.m_KontoNr;
                            konkretesUnterKonto.KURZBEZ = oKonto.m_Kurzbezeichnung;
                            konkretesUnterKonto.UKTO_KONTONR = kontendaten.m_Nummer;
                            konkretesUnterKonto.UKTO_KONTOBEZEICHNUNG = kontendaten.m_Bezeichnung;
                            konkretesUnterKonto.KONTENART = oKonto.m_Kontenart;

                            konkretesUnterKonto.UKTO_Saldo1 = Convert.ToDouble(kontendaten[1]);
                            konkretesUnterKonto.UKTO_Saldo2 = Convert.ToDouble(kontendaten[2]);
                            konkretesUnterKonto.UKTO_Saldo3 = Convert.ToDouble(kontendaten[3]);
                            konkretesUnterKonto.UKTO_Saldo4 = Convert.ToDouble(kontendaten[4]);
                            konkretesUnterKonto.UKTO_Saldo5 = Convert.ToDouble(kontendaten[5]);
                            konkretesUnterKonto.UKTO_Saldo6 = Convert.ToDouble(kontendaten[6]);
                            konkretesUnterKonto.UKTO_Saldo7 = Convert.ToDouble(kontendaten[7]);
                            konkretesUnterKonto.UKTO_Saldo8 = Convert.ToDouble(kontendaten[8]);
                            konkretesUnterKonto.UKTO_Saldo9 = Convert.ToDouble(kontendaten[9]);
                            konkretesUnterKonto.UKTO_Saldo10 = Convert.ToDouble(kontendaten[10]);
                            konkretesUnterKonto.UKTO_Saldo11 = Convert.ToDouble(kontendaten[11]);
                            konkretesUnterKonto.UKTO_Saldo12 = Convert.ToDouble(kontendaten[12]);

                            // Festzuschreibende Felder
                            konkretesUnterKonto.OrgIdName = faktoren.OrgIdName;
                            konkretesUnterKonto.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                            // WjId and Wirtschaftsjahr use the culture-dependent short date form
                            // of JahrVon and JahrBis, matching the StammSachkonto rows.
                            konkretesUnterKonto.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, konkretesUnterKonto.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                            konkretesUnterKonto.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                            konkretesUnterKonto.Exportdatum = DateTime.Now;
                            konkretesUnterKonto.WirtschaftsjahrAnfang = faktoren.JahrVon;
                            // The key uses the parent's short name, not the sub-account
                            // description, so sub-accounts of the same parent differ in the key
                            // only by their numbers.
                            konkretesUnterKonto.Konto_Ukto_KurzBez = konkretesUnterKonto.KONTO + "." + konkretesUnterKonto.UKTO_KONTONR + " - " + konkretesUnterKonto.KURZBEZ;

                            if (konkretesUnterKonto != null && objectListUnterkontenstamm != null)
                            {
                                // Check if Key already exists in List.
                                bool isExisting = objectListUnterkontenstamm.OfType<StammUnterkonto>().Any(kk => kk.Konto_Ukto_KurzBez == konkretesUnterKonto.Konto_Ukto_KurzBez);
                                if (isExisting == false)
                                {
                                    objectListUnterkontenstamm.Add(konkretesUnterKonto);
                                }
                                else
                                {
                                    // A repeated key is only logged, and its row is dropped.
                                    ErrorLogger.Log("Unterkonto " + konkretesUnterKonto.Konto_Ukto_KurzBez
                                        + " mehrfach in ADDISON vorhanden.");
                                }
                            }

                            // The next sub-account is fetched from the parent object, so the
                            // parent may only be released after this inner loop ends, as the
                            // release below does.
                            kontendaten = oKonto.GetNextUnterkonto;
                        }
                    }

                    // The parent COM object is released once all its sub-accounts are read, then
                    // the outer cursor moves on.
                    if (Marshal.IsComObject(oKonto)) Marshal.ReleaseComObject(oKonto);
                    oKonto = oSachkonten.GetNext;
                }

                // Nothing is written when no sub-account was collected across all accounts.
                if (objectListUnterkontenstamm?.Count > 0)
                {
                    BulkInsert2 bulkInsert = new BulkInsert2();
                    bulkInsert.database = database;
                    bulkInsert.user = user;
                    bulkInsert.password = password;
                    bulkInsert.server = sqlServer;

                    // One bulk call writes all collected rows to the StammUnterkonten table.
                    bulkInsert.BulkInsert_To_SqlDatabase(objectListUnterkontenstamm, "StammUnterkonten");

                    // The list is then replaced by a new empty one, so callers get an empty list
                    // after the write.
                    objectListUnterkontenstamm.TrimExcess();
                    objectListUnterkontenstamm.Clear();
                    objectListUnterkontenstamm = null;
                    objectListUnterkontenstamm = new List<IDataItem>();
                }
            }

            // Empty when there is no fibu project or after the write; null only for a missing
            // fiscal year or a JahrVon year up to 1899.
            return objectListUnterkontenstamm;
        }
        #endregion
    }
}
