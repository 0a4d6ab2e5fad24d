/*
 * Exports the tax keys of one client's fiscal year into the SteuerSL table. GetSteuerschluessel
 * finds the year from JahrVon, creates the year's tax-key container and walks it with
 * GetFirst/GetNext. It copies number, name, type, percentage, booking accounts and report codes
 * into SteuerSL rows keyed by OrgIdName, chart of accounts and key number. If no key in the
 * container has a percentage above 0, all rows are discarded and nothing is written. Unlike the
 * account exports, these rows are not checked for duplicates.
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
    /// Row type for the SteuerSL bulk insert. Setters are private, so rows are filled only by
    /// GetSteuerschluessel.
    /// </summary>
    public class SteuerSL : IDataItem
    {
        public Int32 KontenRahmen { get; private set; }
        public Int32 Nummer { get; private set; }
        public String Bezeichnung { get; private set; } = string.Empty;
        public String Art { get; private set; } = string.Empty;
        public Double Prozentsatz { get; private set; } = 0;
        public String Rechenformel { get; private set; } = string.Empty;
        /// <summary>
        /// The Konto fields start as string.Empty and are set back to string.Empty when the source
        /// gives null, so these columns never receive null.
        /// </summary>
        public String KontoAusbuchung { get; private set; } = string.Empty;
        public String KontoErwerbST { get; private set; } = string.Empty;
        public String KontoNichtFaellig { get; private set; } = string.Empty;
        public String KontoSkonto { get; private set; } = string.Empty;
        public String KontoSteuer { get; private set; } = string.Empty;
        public Int32 UStVAKeZi { get; private set; }
        public Int32 UStJEKeZi { get; private set; }
        public String OrgId { get; private set; }
        public String OrgIdName { get; private set; }
        public string SslId { get; private set; }

        /// <summary>
        /// Set when the row object is constructed, not when it is written.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Computed on each read, e.g. Nummer 10 and Bezeichnung "Vorsteuer" give "10 - Vorsteuer".
        /// </summary>
        public string Nr_Bezeichnung
        {
            get { return Nummer + " - " + Bezeichnung; }
        }

        #region IDataItem
        /// <summary>
        /// gallaNex is not read. faktoren supplies the client number, JahrVon, OrgId, OrgIdName and
        /// the SQL connection values.
        /// </summary>
        public List<IDataItem> GetSteuerschluessel(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Get List with SteuerSL
            List<IDataItem> objectListSteuerSchluessel = new List<IDataItem>();

            AddProject oProject;
            IAddMandant addMandant;
            AddFibuProjectImp oFibuProject;
            RwFibuWJ rwFibuWJ = new RwFibuWJ();
            RwSteuerSl rwSteuerSl = new RwSteuerSl();
            RwSteuerSlContainer rwSteuerSlContainer = new RwSteuerSlContainer();

            addMandant = addBOManager[faktoren.MandantNummer];
            oProject = addMandant.GetFibuProject;

            // Becomes true once any key has a percentage above 0 and then stays true. After the
            // loop, it decides whether anything is written.
            bool SlProzent = false;

            // Without a fibu project the method returns an empty list.
            if (oProject != null)
            {
                oFibuProject = new AddFibuProjectImp();

                oFibuProject.AttachMandantenNr(faktoren.MandantNummer);

                rwFibuWJ = oFibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                // A missing year, or a JahrVon year up to 1899, returns null.
                if (rwFibuWJ == null || faktoren.JahrVon.Year <= 1899)
                {
                    return null;
                }

                // The tax keys come from a container created from the fiscal year and are read
                // until GetNext yields null.
                rwSteuerSlContainer = rwFibuWJ.CreateSteuerSlContainer;

                rwSteuerSl = rwSteuerSlContainer.GetFirst;

                string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
                string database = Profile.Base64Decode(faktoren.SqlDbo);
                string user = Profile.Base64Decode(faktoren.SqlUser);
                string password = Profile.Base64Decode(faktoren.SqlPassword);

                while (rwSteuerSl != null)
                {
                    SteuerSL konkretesSteuerSl = new SteuerSL();

                    // The chart-of-accounts number is taken from the year, so every row of one run
                    // carries the same value.
                    konkretesSteuerSl.KontenRahmen = rwFibuWJ.m_Kontenrahmen;
                    konkretesSteuerSl.Nummer = rwSteuerSl.m_Nummer;
                    konkretesSteuerSl.Bezeichnung = rwSteuerSl.m_Bezeichnung;
                    konkretesSteuerSl.Art = rwSteuerSl.m_SteuerartText;
                    konkretesSteuerSl.Prozentsatz = rwSteuerSl.m_ProzentSatz;

                    // With keys at 0, 0 and 19 percent, the flag is set at the third key; with
                    // only 0 percent keys, it stays false.
                    if (SlProzent == false)
                    {
                        if (konkretesSteuerSl.Prozentsatz > 0)
                        {
                            SlProzent = true;
                        }
                    }
                    
                    konkretesSteuerSl.Rechenformel = rwSteuerSl.m_RechenformelBrutto.ToString();
                    konkretesSteuerSl.KontoAusbuchung = rwSteuerSl.m_AusbuchungsKonto;
                    // IsNullOrEmpty turns a null account number into string.Empty; an empty one
                    // stays empty.
                    if (string.IsNullOrEmpty(konkretesSteuerSl.KontoAusbuchung) == true)
                    {
                        konkretesSteuerSl.KontoAusbuchung = string.Empty;
                    }
                    konkretesSteuerSl.KontoErwerbST = rwSteuerSl.m_ErwerbsteuerKonto;
                    if (string.IsNullOrEmpty(konkretesSteuerSl.KontoErwerbST) == true)
                    {
                        konkretesSteuerSl.KontoErwerbST = string.Empty;
                    }
                    konkretesSteuerSl.KontoNichtFaellig = rwSteuerSl.m_NichtFaelligeUStKonto;
                    if (string.IsNullOrEmpty(konkretesSteuerSl.KontoNichtFaellig) == true)
                    {
                        konkretesSteuerSl.KontoNichtFaellig = string.Empty;
                    }
                    konkretesSteuerSl.KontoSkonto = rwSteuerSl.m_SkontoKonto;
                    if (string.IsNullOrEmpty(konkretesSteuerSl.KontoSkonto) == true)
                    {
                        konkretesSteuerSl.KontoSkonto = string.Empty;
                    }
                    konkretesSteuerSl.KontoSteuer = rwSteuerSl.m_SteuerKonto;
                    if (string.IsNullOrEmpty(konkretesSteuerSl.KontoSteuer) == true)
                    {
                        konkretesSteuerSl.KontoSteuer = string.Empty;
                    }
                    konkretesSteuerSl.UStVAKeZi = rwSteuerSl.m_UStVAKezi;
                    konkretesSteuerSl.UStJEKeZi = rwSteuerSl.m_UStJEKezi;
                    konkretesSteuerSl.OrgId = faktoren.OrgId;
                    konkretesSteuerSl.OrgIdName = faktoren.OrgIdName;
                    // SslId joins OrgIdName, chart of accounts and key number, e.g. "Org", 3 and
                    // 10 give "Org_3_10".
                    konkretesSteuerSl.SslId = faktoren.OrgIdName + "_" + konkretesSteuerSl.KontenRahmen + "_" + konkretesSteuerSl.Nummer;

                    // Every key read is added, including keys at 0 percent.
                    objectListSteuerSchluessel.Add(konkretesSteuerSl);

                    rwSteuerSl = rwSteuerSlContainer.GetNext;
                }

                // With no positive percentage in the whole container, the collected rows are
                // dropped and the empty list is returned without a write.
                if(SlProzent == false)
                {
                    objectListSteuerSchluessel.Clear();
                }

                if (objectListSteuerSchluessel?.Count > 0)
                {
                    BulkInsert2 bulkInsert = new BulkInsert2();
                    bulkInsert.database = database;
                    bulkInsert.user = user;
                    bulkInsert.password = password;
                    bulkInsert.server = sqlServer;

                    // One bulk call writes all rows to the SteuerSL table.
                    bulkInsert.BulkInsert_To_SqlDatabase(objectListSteuerSchluessel, "SteuerSL");

                    // The list is then replaced by a new empty one, so callers receive an empty
                    // list after the write.
                    objectListSteuerSchluessel.TrimExcess();
                    objectListSteuerSchluessel.Clear();
                    objectListSteuerSchluessel = null;
                    objectListSteuerSchluessel = new List<IDataItem>();
                }
            }

            return objectListSteuerSchluessel;
        }


        #endregion
    }
}
