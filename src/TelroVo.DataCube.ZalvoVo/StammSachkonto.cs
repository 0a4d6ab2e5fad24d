/*
 * Reads one client's general-ledger accounts for the fiscal year found from faktoren.JahrVon,
 * turns each account into a StammSachkonto row and bulk-inserts the rows into the StammSachkonten
 * table. GetSachkontenstamm attaches an AddFibuProjectImp to the client number and walks the
 * year's account collection with GetFirst/GetNext. For each account it copies the account fields,
 * the tax keys at both ends of the period and twelve plan figures, then adds export metadata from
 * faktoren. An account whose number is already in the list is logged and skipped, so the first
 * occurrence wins. The method returns null when no fiscal year is found; otherwise it returns a
 * list, which is empty once rows have been written.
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
    /// Row type for the StammSachkonten bulk insert. Most setters are private and are filled in
    /// GetSachkontenstamm, while Mandant, KONTO and UNTERKONTENJA stay settable from outside, as
    /// GetUnterkontenstamm uses them.
    /// </summary>
    public class StammSachkonto : IDataItem
    {
        #region IDataItem-Properties
        public int Mandant { get; set; }
        public String KONTO { get; set; }
        public String KURZBEZ { get; private set; }
        public String BEZEICHNUNG { get; private set; }
        public String KONTENART { get; private set; }
        public String STEUERSLBeginnWJ { get; private set; }
        public String STEUERSLEndeWJ { get; private set; }
        /// <summary>
        /// Plan figures default to 0. PlanzahlGesamt holds the value queried for periods 1 to 12 in
        /// one call, while Planzahl1 to Planzahl12 hold one period each.
        /// </summary>
        public double PlanzahlGesamt { get; private set; } = 0;
        public double Planzahl1 { get; private set; } = 0;
        public double Planzahl2 { get; private set; } = 0;
        public double Planzahl3 { get; private set; } = 0;
        public double Planzahl4 { get; private set; } = 0;
        public double Planzahl5 { get; private set; } = 0;
        public double Planzahl6 { get; private set; } = 0;
        public double Planzahl7 { get; private set; } = 0;
        public double Planzahl8 { get; private set; } = 0;
        public double Planzahl9 { get; private set; } = 0;
        public double Planzahl10 { get; private set; } = 0;
        public double Planzahl11 { get; private set; } = 0;
        public double Planzahl12 { get; private set; } = 0;
        
        public int KOST1EiNGABE { get; private set; }
        public int KOST2EINGABE { get; private set; }
        public int GESPERRT { get; private set; }
        public String HINWEIS { get; private set; }
        /// <summary>
        /// Taken from the account's m_HasUnterkonten flag; GetUnterkontenstamm reads sub-accounts
        /// only when this is exactly 1.
        /// </summary>
        public int UNTERKONTENJA { get; set; }

        /// <summary>
        /// The fields from here on come from faktoren and the run time, not from the account.
        /// </summary>
        public String OrgIdName { get; private set; }
        public String MandantId { get; private set; }
        public String WjId { get; private set; }
        public String Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set;}
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Display key built from account number and short name, e.g. KONTO "4400" and KURZBEZ
        /// "Erlöse" give "4400 - Erlöse".
        /// </summary>
        public String Konto_KurzBez { get; private set; }
        #endregion

        #region IDataItem-Methods

        /// <summary>
        /// gallaNex is not read here. faktoren supplies the client number, the period bounds
        /// JahrVon/JahrBis, OrgIdName and the SQL connection values.
        /// </summary>
        public List<IDataItem> GetSachkontenstamm(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Get List with Sachkontenstamm
            List<IDataItem> objectListSachkontenstamm = new List<IDataItem>();

            int nMandantenNr = 0;
            AddProject oProject;
            int nResult;
            AddFibuProjectImp oFibuProject;
            RwSachkonten oSachkonten = new RwSachkonten();
            RwFibuKonto oKonto = new RwFibuKonto();
            RwFibuWJ rwFibuWJ = new RwFibuWJ();

            nMandantenNr = faktoren.MandantNummer;

            IAddMandant AddMandant;

            AddMandant = addBOManager[nMandantenNr];
            
            oProject = AddMandant.GetFibuProject;
            // Without a fibu project for the client, nothing is read and the empty list is
            // returned.
            if (oProject != null)
            {
                oFibuProject = new AddFibuProjectImp();

                nResult = oFibuProject.AttachMandantenNr(nMandantenNr);

                // The fiscal year is located by the month and year of JahrVon only. JahrBis is
                // used later for the tax key and the labels, not for the search.
                rwFibuWJ = oFibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                // A missing year, or a JahrVon year up to 1899 (e.g. DateTime.MinValue, year 1),
                // ends the method with null instead of a list, so callers must handle null.
                if (rwFibuWJ == null || faktoren.JahrVon.Year <= 1899)
                {
                    return null;
                }

                // The year's account collection works as a cursor: GetFirst here, GetNext at the
                // end of each pass, and null ends the loop.
                oSachkonten = rwFibuWJ.m_Sachkonten;

                oKonto = oSachkonten.GetFirst;

                // Connection values pass through Profile.Base64Decode once, before the loop, and
                // are used only for the bulk insert after it.
                string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
                string database = Profile.Base64Decode(faktoren.SqlDbo);
                string user = Profile.Base64Decode(faktoren.SqlUser);
                string password = Profile.Base64Decode(faktoren.SqlPassword);


                while (oKonto != null)
                {
                    StammSachkonto konkretesKonto = new StammSachkonto();

                    konkretesKonto.Mandant = faktoren.MandantNummer;
                    konkretesKonto.KONTO = oKonto.m_KontoNr;
                    konkretesKonto.KURZBEZ = oKonto.m_Kurzbezeichnung;
                    konkretesKonto.BEZEICHNUNG = oKonto.m_Name;
                    konkretesKonto.KONTENART = oKonto.m_Kontenart;
                    konkretesKonto.HINWEIS = oKonto.m_Hinweis;
                    konkretesKonto.KOST1EiNGABE = oKonto.m_Kost1EingabePflicht;
                    konkretesKonto.KOST2EINGABE = oKonto.m_Kost2EingabePflicht;
                    konkretesKonto.GESPERRT = oKonto.m_Gesperrt;
                    konkretesKonto.UNTERKONTENJA = oKonto.m_HasUnterkonten;
                    // Tax keys are read at the start date and the end date of the period and
                    // stored as strings, so a key change within the year shows up as two different
                    // values.
                    konkretesKonto.STEUERSLBeginnWJ = Convert.ToString(oKonto.get_m_SteuerSL(faktoren.JahrVon));
                    konkretesKonto.STEUERSLEndeWJ = Convert.ToString(oKonto.get_m_SteuerSL(faktoren.JahrBis));

                    // Each monthly figure is queried with the same period as from and to, e.g.
                    // (3,3) for period 3. The total is a separate query over the range 1 to 12.
                    konkretesKonto.Planzahl1 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(1,1));
                    konkretesKonto.Planzahl2 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(2,2));
                    konkretesKonto.Planzahl3 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(3,3));
                    konkretesKonto.Planzahl4 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(4,4));
                    konkretesKonto.Planzahl5 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(5, 5));
                    konkretesKonto.Planzahl6 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(6, 6));
                    konkretesKonto.Planzahl7 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(7, 7));
                    konkretesKonto.Planzahl8 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(8, 8));
                    konkretesKonto.Planzahl9 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(9, 9));
                    konkretesKonto.Planzahl10 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(10, 10));
                    konkretesKonto.Planzahl11 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(11, 11));
                    konkretesKonto.Planzahl12 = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(12, 12));
                    konkretesKonto.PlanzahlGesamt = Convert.ToDouble(oKonto.get_GetPlanzahlVonBis(1,12));

                    // Festzuschreibende Felder
                    konkretesKonto.OrgIdName = faktoren.OrgIdName;
                    // MandantId joins OrgIdName and the client number, e.g. "Org" and 5 give
                    // "Org_5".
                    konkretesKonto.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                    // WjId appends JahrVon and JahrBis in the current culture's short date format,
                    // as in "Org_5_<JahrVon>-<JahrBis>", so the key text depends on the culture of
                    // the running process.
                    konkretesKonto.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, konkretesKonto.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                    konkretesKonto.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                    // Taken per row, so rows of one run can differ slightly in time.
                    konkretesKonto.Exportdatum = DateTime.Now;
                    konkretesKonto.WirtschaftsjahrAnfang = faktoren.JahrVon;
                    konkretesKonto.Konto_KurzBez = konkretesKonto.KONTO + " - " + konkretesKonto.KURZBEZ;

                    if (konkretesKonto != null && objectListSachkontenstamm != null)
                    {
                        // Check if Key already exists in List.
                        bool isExisting = objectListSachkontenstamm.OfType<StammSachkonto>().Any(kk => kk.KONTO == konkretesKonto.KONTO);
                        if (isExisting == false)
                        {
                            objectListSachkontenstamm.Add(konkretesKonto);
                        }
                        else
                        {
                            // A later account whose number already exists is dropped and only
                            // logged.
                            ErrorLogger.Log("Sachkonto " + konkretesKonto.KONTO
                                + " mehrfach in ADDISON vorhanden.");
                        }
                    }

                    // The account COM object is released after its values are copied into the row
                    // and before the cursor moves on.
                    if (Marshal.IsComObject(oKonto)) Marshal.ReleaseComObject(oKonto);
                    oKonto = oSachkonten.GetNext;
                }

                // Nothing is written when no account was collected.
                if (objectListSachkontenstamm?.Count > 0)
                {
                    BulkInsert2 bulkInsert = new BulkInsert2();
                    bulkInsert.database = database;
                    bulkInsert.user = user;
                    bulkInsert.password = password;
                    bulkInsert.server = sqlServer;

                    // All rows of this client and year go to the StammSachkonten table in one bulk
                    // call.
                    bulkInsert.BulkInsert_To_SqlDatabase(objectListSachkontenstamm, "StammSachkonten");

                    // After the insert, the list is replaced by a new empty one, so the caller
                    // gets an empty list rather than the written rows.
                    objectListSachkontenstamm.TrimExcess();
                    objectListSachkontenstamm.Clear();
                    objectListSachkontenstamm = null;
                    objectListSachkontenstamm = new List<IDataItem>();
                }
            }


            // Empty when the client has no fibu project or after the bulk insert; null is returned
            // only from the fiscal-year check above.
            return objectListSachkontenstamm;
        }


        #endregion #region IDataItem-Methods
    }

    
}
