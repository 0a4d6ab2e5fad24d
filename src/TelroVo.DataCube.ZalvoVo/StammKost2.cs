/*
 * Exports the cost objects of one client from the Addison controlling project into a SQL Server
 * table. GetKostentraeger attaches a controlling project to the client number from Faktoren and
 * reads the cost circle at index 1. It maps each entry of that circle's management list onto a
 * StammKost2 row with truncated texts, composite keys and an export timestamp. Afterwards it opens
 * a connection to flag the client in StammMandant and passes the rows to BulkInsert2 for table
 * StammKost2. SQL credentials are Base64-decoded from Faktoren once and reused by the update and
 * the bulk insert.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Runtime.InteropServices;

using Addison.Connect.ABasic;
using Addison.Connect.AKost;
using TelroVo.DataCube.Parameter;
using System.Windows.Forms;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance is one row for table StammKost2; the same class also hosts the method that
    /// builds and stores these rows.
    /// </summary>
    public class StammKost2 : IDataItem
    {
        public Int32 Mandant { get; private set; }
        public Int32 Nummer { get; private set; }
        public string Bezeichnung { get; private set; }
        public string Kurzbezeichnung { get; private set; }
        public Int32 Bereich { get; set; }
        public string Typ { get; private set; }
        public string Verantwortlich { get; private set; }
        public string Leitkostenstelle { get; private set; }
        public Int32 Abgerechnet { get; private set; }
        /// <summary>
        /// Stays empty unless GetAbgerechnet reports 1, so rows without settlement hold an empty
        /// string rather than null.
        /// </summary>
        public string AbgerechnetDatum { get; private set; } = string.Empty;
        public string Notiz { get; private set; } = string.Empty;
        public DateTime? Startdatum { get; private set; }
        public Int32 Vortrag { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string KostId { get; private set; }
        public string Nr_Bezeichnung { get; private set; }
        public string Nr_Kurzbezeichnung { get; private set; }
        /// <summary>
        /// Assigned from DateTime.Now per row inside the loop, so the timestamps of one run can
        /// differ slightly.
        /// </summary>
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Reads every cost object of the client in faktoren.MandantNummer, sets that client's
        /// Has_Kost2 flag in StammMandant, then bulk-inserts the rows. An unknown client or a
        /// missing cost circle returns an empty list and touches no database. gallaNex is not
        /// used here.
        /// </summary>
        public List<IDataItem> GetKostentraeger(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // On success this ends up as a new empty list after the bulk insert; a non-empty
            // result means a failure occurred after rows were collected.
            List<IDataItem> list = new List<IDataItem>();
            IAddMandant         iAddMandant;
            AddControllingProject controllingProject;
            AddKostkreis          addKostkreis;
            AddKostenstelle AddKostenstelle_ = new AddKostenstelle();

            // This lookup runs before the try block, so an exception here propagates to the caller
            // instead of being logged.
            iAddMandant = addBOManager[faktoren.MandantNummer];
            try
            {
                if (iAddMandant != null)
                {
                    controllingProject = new AddControllingProject();
                    controllingProject.AttachMandantenNr(faktoren.MandantNummer);
                    // Only the cost circle at index 1 is read; if it is null, no update or insert
                    // happens and the empty list is returned.
                    addKostkreis = controllingProject[1];
                    if (addKostkreis != null)
                    {
                        IAddKostenstellenVerwaltung addKostenstellenVerwaltung;

                        string sqlServer   = Profile.Base64Decode(faktoren.SqlServer  );
                        string database    = Profile.Base64Decode(faktoren.SqlDbo     );
                        string user        = Profile.Base64Decode(faktoren.SqlUser    );
                        string password    = Profile.Base64Decode(faktoren.SqlPassword);
                        // Equals each row's MandantId; for example, "Org" and client 12 give
                        // "Org_12", which selects the StammMandant row to flag.
                        string schemaName  = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";

                        string conString = Sql_Helper.BuildConnectionString(sqlServer, database, user, password);
                        SqlConnection con = new SqlConnection(conString);

                        addKostenstellenVerwaltung = addKostkreis.KostenstellenVerwaltung;
                        
                        // Fetch Data From Addison
                        for (int i = 0; i < addKostenstellenVerwaltung.Count; i++)
                        {
                            StammKost2 db_Stamm_Kost2 = new StammKost2();

                            db_Stamm_Kost2.Mandant = faktoren.MandantNummer;
                            AddKostenstelle_ = addKostenstellenVerwaltung[i];

                            db_Stamm_Kost2.Nummer = AddKostenstelle_.Nummer;

                            db_Stamm_Kost2.Bezeichnung      = Statics.Truncate(AddKostenstelle_.Bezeichnung     , 240);
                            db_Stamm_Kost2.Kurzbezeichnung  = Statics.Truncate(AddKostenstelle_.KurzBezeichnung , 240);

                            db_Stamm_Kost2.Bereich = AddKostenstelle_.Bereich;
                            // Bereich value 1 becomes "Bereich"; every other value is typed "Ktr".
                            if (db_Stamm_Kost2.Bereich == 1)
                            {
                                db_Stamm_Kost2.Typ = "Bereich";
                            }
                            else
                            {
                                db_Stamm_Kost2.Typ = "Ktr";
                            }
                            db_Stamm_Kost2.Verantwortlich   = Statics.Truncate(AddKostenstelle_.Verantwortlicher , 250);
                            // The lead entry is stored as text via ToString and limited to 250
                            // like the other strings.
                            db_Stamm_Kost2.Leitkostenstelle = Statics.Truncate(AddKostenstelle_.Leitkostenstelle.ToString() , 250);
                            DateTime Start = AddKostenstelle_.Startdatum;

                            // Dates before the year 1900 become null; 1900-01-01 and later are
                            // kept as they are.
                            db_Stamm_Kost2.Startdatum = (Start.Year < 1900) ? ( DateTime? ) null : Start; // Startdatum ist 30. Dez 1899
                            DateTime Abgerechnet_am;
                            // The out parameter carries the settlement date, which is formatted
                            // with the current culture's short date pattern only when the returned
                            // flag is 1.
                            db_Stamm_Kost2.Abgerechnet = AddKostenstelle_.GetAbgerechnet(out Abgerechnet_am);
                            if (db_Stamm_Kost2.Abgerechnet == 1)
                            {
                                db_Stamm_Kost2.AbgerechnetDatum = Abgerechnet_am.ToShortDateString();
                            }
                            db_Stamm_Kost2.Notiz = AddKostenstelle_.Notiz;
                            if (!string.IsNullOrEmpty(db_Stamm_Kost2.Notiz))
                            {
                                // A note of 254 characters passes unchanged; from 255 characters
                                // on it is cut with limit 250.
                                if (db_Stamm_Kost2.Notiz.Length > 254)
                                {
                                    db_Stamm_Kost2.Notiz = Statics.Truncate(db_Stamm_Kost2.Notiz, 250);
                                }
                            }
                            db_Stamm_Kost2.Vortrag = AddKostenstelle_.Vortrag;

                            db_Stamm_Kost2.OrgIdName    = faktoren.OrgIdName;
                            db_Stamm_Kost2.MandantId    = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
                            // Row key, for example "Org_12_815" for "Org", client 12 and number
                            // 815.
                            db_Stamm_Kost2.KostId       = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}_{db_Stamm_Kost2.Nummer}";

                            db_Stamm_Kost2.Nr_Bezeichnung       = $"{db_Stamm_Kost2.Nummer} - {db_Stamm_Kost2.Bezeichnung}"    ;
                            // Uses the truncated names, so "815 - Projekt" never exceeds the name
                            // limit plus the prefix.
                            db_Stamm_Kost2.Nr_Kurzbezeichnung   = $"{db_Stamm_Kost2.Nummer} - {db_Stamm_Kost2.Kurzbezeichnung}";

                            db_Stamm_Kost2.Exportdatum      = DateTime.Now;

                            list.Add(db_Stamm_Kost2);
                        }

                        // Fresh connection for the update only; the using block closes and
                        // disposes it afterwards.
                        con = new SqlConnection(conString);
                        using (con)
                        {
                            if ((con == null) || (con.State.ToString() == "Closed")) con.Open();
                            SqlCommand cmd = new SqlCommand
                            {
                                Connection = con
                            };
                            string sSQLCommand = "Update StammMandant SET Has_Kost2 = 'Ja' WHERE MandantId = @MandantId";
                            cmd.CommandText = sSQLCommand;
                            cmd.Parameters.AddWithValue("@MandantId", schemaName);
                            try
                            {
                                // An update error only shows a message box, and the bulk insert
                                // still runs; an error opening the connection reaches the outer
                                // catch instead.
                                cmd.ExecuteNonQuery();
                            }
                            catch (Exception Exc)
                            {
                                MessageBox.Show(Exc.Message, "Update Has_Kost2");
                            }
                        }

                        // An empty circle produces no rows and no insert.
                        if (list?.Count > 0)
                        {
                            var bulk = new BulkInsert2()
                            {
                                database = database, user = user, password = password, server = sqlServer
                            };

                            bulk.BulkInsert_To_SqlDatabase(list, "StammKost2");

                            // Once inserted, the rows are released and an empty list takes their
                            // place as the return value.
                            list.TrimExcess();
                            list.Clear();
                            list = null;
                            list = new List<IDataItem>();
                        }
                    }
                }
            }
            catch (Exception Exc)
            {
                // Errors after the client lookup are logged, and the rows gathered up to that
                // point are returned.
                ErrorLogger.Log("Fehler: ", Exc);
                return list;
            }
            
            return list;
        }
    }
}
