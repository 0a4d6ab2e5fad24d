/*
 * Reads the payment terms of one client's fiscal year through the Addison Connect FIBU objects,
 * maps each one to a Zahlungskonditionen row and bulk-inserts all rows into the SQL table
 * Zahlungskonditionen. The fiscal year is found from the month and year of faktoren.JahrVon, and
 * the connection settings come Base64-decoded from faktoren. The rows reach the database only
 * through the bulk insert, and the list handed back is empty on every path.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public class Zahlungskonditionen : IDataItem
    {
        #region Eigenschaften
        public int Nummer { get; private set; }
        public string Bezeichnung { get; private set; }
        public int NettoTage { get; private set; }
        public double SkontoProzent1 { get; private set; }
        public double SkontoProzent2 { get; private set; }
        public double SkontoProzent3 { get; private set; }
        public int SkontoTage1 { get; private set; }
        public int SkontoTage2 { get; private set; }
        public int SkontoTage3 { get; private set; }
        public int SkontoNettoFix { get; private set; }

        /// <summary>
        /// Ausgabe Feld Nr-Bezeichnung im BI-Tool 
        /// </summary>
        public string Nr_Bezeichnung { get { return this.Nummer + " - " + this.Bezeichnung; } }

        /// <summary>
        /// Set when each instance is created, so all rows of one run carry nearly the same local
        /// time.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Built from OrgIdName, an underscore and Nummer, so OrgIdName "Nord" with term 5 gives
        /// "Nord_5".
        /// </summary>
        public string ZkId { get; private set; }
        #endregion



        #region Methoden
        public List<IDataItem> GetZahlungsKonditionen(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {

            List<IDataItem> dataItemsList = new List<IDataItem>();
            var _RwZahlung = new RwZahlungsSl();
            var _ZahlungsSlContainer = new RwZahlungsSlContainer();

            var addBO = addBOManager[faktoren.MandantNummer];
            var mandantFibuProject = addBO.GetFibuProject;

            // Without a FIBU project for the client, nothing is read and an empty list is
            // returned.
            if (mandantFibuProject != null)
            {
                var fibuBO = new AddFibuProjectImp();
                fibuBO.AttachMandantenNr(faktoren.MandantNummer);
                RwFibuWJ _RwFibuWj = new RwFibuWJ();
                // Looked up by the month and year of JahrVon; a null result skips the read below.
                _RwFibuWj = fibuBO.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);


                // A JahrVon in the year 1899 or earlier, including default(DateTime) with year 1,
                // also skips the read.
                if (faktoren.JahrVon.Year > 1899 && _RwFibuWj != null)
                {
                    _ZahlungsSlContainer = _RwFibuWj.CreateZahlungsSlContainer;
                    // The container is walked with GetFirst and then GetNext until GetNext returns
                    // null.
                    _RwZahlung = _ZahlungsSlContainer.GetFirst;

                    string sqlserver = faktoren.SqlServer.Base64Decode();
                    string sqldbo = faktoren.SqlDbo.Base64Decode();
                    string sqluser = faktoren.SqlUser.Base64Decode();
                    string sqlpassword = faktoren.SqlPassword.Base64Decode();

                    while (_RwZahlung != null)
                    {
                        var zahlungskonditionen = new Zahlungskonditionen();

                        zahlungskonditionen.Nummer = _RwZahlung.m_Nummer;
                        zahlungskonditionen.Bezeichnung = _RwZahlung.m_Bezeichnung;
                        zahlungskonditionen.NettoTage = _RwZahlung.m_NettoTage;

                        zahlungskonditionen.SkontoProzent1 = _RwZahlung.m_SkontoProzent1;
                        zahlungskonditionen.SkontoProzent2 = _RwZahlung.m_SkontoProzent2;
                        zahlungskonditionen.SkontoProzent3 = _RwZahlung.m_SkontoProzent3;
                        zahlungskonditionen.SkontoTage1 = _RwZahlung.m_SkontoTage1;
                        zahlungskonditionen.SkontoTage2 = _RwZahlung.m_SkontoTage2;
                        zahlungskonditionen.SkontoTage3 = _RwZahlung.m_SkontoTage3;
                        zahlungskonditionen.SkontoNettoFix = _RwZahlung.m_SkontoBeiFixNetto;
                        zahlungskonditionen.OrgId = faktoren.OrgId;
                        zahlungskonditionen.OrgIdName = faktoren.OrgIdName;
                        zahlungskonditionen.ZkId = faktoren.OrgIdName + "_" + zahlungskonditionen.Nummer;

                        dataItemsList.Add(zahlungskonditionen);

                        _RwZahlung = _ZahlungsSlContainer.GetNext;
                    }

                    // Writes only when at least one term was read. BulkInsert_To_SqlDatabase
                    // receives the whole list and the target table name.
                    if (dataItemsList?.Count > 0)
                    {
                        var _BulkInsert = new BulkInsert2()
                        {
                            database = sqldbo,
                            user = sqluser,
                            password = sqlpassword,
                            server = sqlserver
                        };

                        _BulkInsert.BulkInsert_To_SqlDatabase(dataItemsList, "Zahlungskonditionen");
                        dataItemsList.TrimExcess();
                        // After the insert the list is cleared and replaced with a new empty one,
                        // so the caller gets no rows back.
                        dataItemsList.Clear();
                        dataItemsList = null;
                        dataItemsList = new List<IDataItem>();
                    }
                }
            }


            return dataItemsList;
        }
        #endregion

    }
}
