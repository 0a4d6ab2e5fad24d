/*
 * Reads the wage types of one client through the payroll API and copies each into a flat row whose
 * numeric fields are parsed to int. Each row is tagged with the organization id and name from the
 * Faktoren and an export timestamp. The rows are then bulk-inserted into the SQL table
 * "LohnLohnarten", using connection settings decoded from Base64. Get_Lohn_Lohnarten builds new
 * instances for the rows, so the instance it is called on serves only as an entry point. Errors
 * are logged, not rethrown.
 */
using Addison.Connect.ABasic;
using Addison.Connect.ALohn;
using System;
using System.Collections.Generic;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public class LohnLohnarten : IDataItem
    {
        public int PlanLoA { get; set; }

        public int Nummer { get; set; }

        /// <summary>
        /// Joins number and name for display; Nummer 1000 and Bezeichnung "Lohn" give "1000 -
        /// Lohn".
        /// </summary>
        public string Nr_Bezeichnung => Nummer + " - " + Bezeichnung;

        public int Kostenart { get; set; }

        public int Sachkonto { get; set; }

        /// <summary>
        /// Starts as empty and is only overwritten with a non-null name, so it never holds null.
        /// </summary>
        public string Bezeichnung { get; set; } = string.Empty;

        public int AbrufBetrag { get; set; }

        public int AbrufKostenart { get; set; }

        public int AbrufKostenstelle { get; set; }

        public int AbrufKostentraeger { get; set; }

        public int AbrufLohnsatz { get; set; }

        public int AbrufProzent { get; set; }

        public int AbrufStunden { get; set; }

        public int AbrufTage { get; set; }

        /// <summary>
        /// Key built from organization name, plan and number; OrgIdName "A", PlanLoA 1 and Nummer
        /// 1000 give "A_1_1000", so rows with the same triple share an ID.
        /// </summary>
        public string ID => OrgIdName + "_" + PlanLoA + "_" + Nummer;

        /// <summary>
        /// Private setters mean these three values are filled only by Get_Lohn_Lohnarten, from
        /// faktoren and the clock.
        /// </summary>
        public string OrgId { get; private set; }

        public string OrgIdName { get; private set; }

        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Returns an empty list when the rows were inserted, and the rows collected so far when an
        /// exception was logged.
        /// </summary>
        public List<IDataItem> Get_Lohn_Lohnarten(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> list = new List<IDataItem>();
            try
            {
                AddProject getLohnProject = ((IAddMandant)addBOManager[faktoren.MandantNummer]).GetLohnProject;
                Lohn lohn = new Lohn();
                // The client number from faktoren is attached to the Lohn object before its
                // Lohnarten are enumerated below.
                lohn.AttachMandantenNr(faktoren.MandantNummer);
                if (lohn != null)
                {
                    // The connection settings are kept Base64-encoded in faktoren and are decoded
                    // once, before the loop.
                    string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
                    string sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
                    string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
                    string sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);
                    foreach (ILohnart lohnart in lohn.Lohnarten)
                    {
                        LohnLohnarten lohnLohnarten = new LohnLohnarten();
                        // Each source value goes through ToString and int.TryParse, and a value
                        // that does not parse leaves the field at 0; text such as "12.5" fails and
                        // stays 0. Reusing result is harmless because the assignment runs only on
                        // success.
                        if (int.TryParse(lohnart.Plan.ToString(), out var result))
                        {
                            lohnLohnarten.PlanLoA = result;
                        }
                        if (int.TryParse(lohnart.Nummer.ToString(), out result))
                        {
                            lohnLohnarten.Nummer = result;
                        }
                        if (lohnart.Bezeichnung != null)
                        {
                            lohnLohnarten.Bezeichnung = lohnart.Bezeichnung;
                        }
                        if (int.TryParse(lohnart.Kostenart.ToString(), out result))
                        {
                            lohnLohnarten.Kostenart = result;
                        }
                        if (int.TryParse(lohnart.Sachkonto.ToString(), out result))
                        {
                            lohnLohnarten.Sachkonto = result;
                        }
                        if (int.TryParse(lohnart.AbrufBetrag.ToString(), out result))
                        {
                            lohnLohnarten.AbrufBetrag = result;
                        }
                        if (int.TryParse(lohnart.AbrufKostenart.ToString(), out result))
                        {
                            lohnLohnarten.AbrufKostenart = result;
                        }
                        if (int.TryParse(lohnart.AbrufKostenstelle.ToString(), out result))
                        {
                            lohnLohnarten.AbrufKostenstelle = result;
                        }
                        if (int.TryParse(lohnart.AbrufKostentraeger.ToString(), out result))
                        {
                            lohnLohnarten.AbrufKostentraeger = result;
                        }
                        if (int.TryParse(lohnart.AbrufLohnsatz.ToString(), out result))
                        {
                            lohnLohnarten.AbrufLohnsatz = result;
                        }
                        if (int.TryParse(lohnart.AbrufProzent.ToString(), out result))
                        {
                            lohnLohnarten.AbrufProzent = result;
                        }
                        if (int.TryParse(lohnart.AbrufStunden.ToString(), out result))
                        {
                            lohnLohnarten.AbrufStunden = result;
                        }
                        if (int.TryParse(lohnart.AbrufTage.ToString(), out result))
                        {
                            lohnLohnarten.AbrufTage = result;
                        }
                        // DateTime.Now is read per row, so rows of one run may carry slightly
                        // different timestamps.
                        lohnLohnarten.OrgId = faktoren.OrgId;
                        lohnLohnarten.OrgIdName = faktoren.OrgIdName;
                        lohnLohnarten.Exportdatum = DateTime.Now;
                        list.Add(lohnLohnarten);
                    }
                    // The insert runs only when at least one wage type was read, so an empty
                    // client causes no database call.
                    if (list?.Count > 0)
                    {
                        BulkInsert2 bulkInsert = new BulkInsert2
                        {
                            database = sqlDbo,
                            user = sqlUser,
                            password = sqlPassword,
                            server = sqlServer
                        };
                        // The target table name is passed as text and must match the table in the
                        // decoded database.
                        bulkInsert.BulkInsert_To_SqlDatabase(list, "LohnLohnarten");
                        list.TrimExcess();
                        list.Clear();
                        list = null;
                        list = new List<IDataItem>();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, from the payroll API, decoding or the insert, ends up here and is
                // only logged, so the caller cannot tell failure from an empty result by
                // exception.
                ErrorLogger.Log("Fehler: ", ex);
            }
            // On success the list was replaced by an empty one after the insert, so callers get an
            // empty list. After a logged exception they get whatever was collected up to that
            // point.
            return list;
        }
    }
}
