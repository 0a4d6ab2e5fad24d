/*
 * Runs the 2025-01 update of a SQL Server database by running a fixed order of steps on it. The
 * steps pass table names to helpers for tables and foreign keys, execute ALTER TABLE batches that
 * replace the primary keys of StammKost1, StammKost2 and StammPersonal, run column batches for
 * StammPersonal and Protocol, and run further batches for a stored procedure or view, indexes and
 * two stored-procedure removals. Update_2025_01_NEU runs the steps either at once or after a Yes
 * answer to a prompt, and the private builders at the end supply the key batches it executes. The
 * connection details are kept in the class fields so that a new connection can be built whenever a
 * step has disposed the current one. Each SQL command run in this file is wrapped so that an
 * exception only shows a message box and the next step still runs.
 */
using System;
using System.Data.SqlClient;
using System.Text;

namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        /// <summary>
        /// Returns true once the whole sequence has been run, either because automatic is set or
        /// because the user answered Yes. Exceptions caught along the way do not change the result.
        /// With automatic false and any answer but Yes, none of the steps run and false is
        /// returned.
        /// </summary>
        public bool Update_2025_01_NEU(string dbo, string server, string user, string password, bool automatic)
        {
            var ausgefuehrt = false;
            string sql;
            // The arguments are stored in the fields because NeueVerbindung builds every later
            // connection from these fields, not from the parameters.
            database = dbo;
            this.server = server;
            this.user = user;
            this.password = password;

            // The first connection is built from the parameters directly, with each null argument
            // turned into an empty string for the builder.
            var sqlConn = new SqlConnection(new SqlConnectionStringBuilder
            {
                DataSource = server ?? string.Empty,
                InitialCatalog = dbo ?? string.Empty,
                UserID = user ?? string.Empty,
                Password = password ?? string.Empty
            }.ConnectionString);

            var sqlOpen = sqlConn.State;
            // The connection is opened before automatic is checked, so it is already open even
            // when the user later declines; in that case the Dispose at the end closes it.
            if (sqlOpen.ToString() == "Closed") sqlConn.Open();

            // Each later step's connection is built from the stored fields; the one before it,
            // which a helper may have left open, is disposed first.
            SqlConnection NeueVerbindung()
            {
                sqlConn.Dispose();
                // The new connection is returned unopened. Each step below either opens it itself
                // or hands it to a helper.
                return new SqlConnection(Sql_Helper.BuildConnectionString(this.server, database, this.user, this.password));
            }

            if (automatic)
            {
                // These five calls and the next batches share the connection opened above, as long
                // as no step replaces or disposes it.
                Anlegen_Tabellen("WkBBS", sqlConn);
                Anlegen_Tabellen("LohnKrankenkassen", sqlConn);
                Anlegen_Tabellen("LohnLohnarten", sqlConn);
                Anlegen_Tabellen("LohnStatus", sqlConn);
                Anlegen_Tabellen("BilanzGuv", sqlConn);

                // Each ALTER TABLE step opens sqlConn again only when its state is Closed. An
                // exception from Open or ExecuteNonQuery is shown under the step's name, and the
                // next step runs anyway.
                sql = New_PrimaryKey_2025_01_StammKost1("StammKost1").ToString();
                try
                {
                    sqlOpen = sqlConn.State;
                    if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                    SqlCommand command = new SqlCommand(sql, sqlConn);
                    command.ExecuteNonQuery();
                }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "New_PrimaryKey_2025_01_StammKost1", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                sql = New_PrimaryKey_2025_01_StammKost2("StammKost2").ToString();
                try
                {
                    sqlOpen = sqlConn.State;
                    if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                    SqlCommand command = new SqlCommand(sql, sqlConn);
                    command.ExecuteNonQuery();
                }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "New_PrimaryKey_2025_01_StammKost2", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                Anlegen_Tabellen("Kost1Bewegung", sqlConn);
                Anlegen_Tabellen("Kost2Bewegung", sqlConn);
                Anlegen_Tabellen("Kost1Plan", sqlConn);
                Anlegen_Tabellen("Kost2Plan", sqlConn);

                // The StammPersonal column batch runs before the DlsId copy and the key change
                // below.
                sql = Update_Columns_2025_01_StammPersonal("StammPersonal").ToString();
                try
                {
                    sqlOpen = sqlConn.State;
                    if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                    SqlCommand command = new SqlCommand(sql, sqlConn);
                    command.ExecuteNonQuery();
                }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Update_Columns_2025_01_StammPersonal", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                // This helper disposes sqlConn through its using block, so the connection must not
                // be used again afterwards. Its Open lies outside the helper's try, so a failure
                // to open ends this method with an exception.
                Vorbereitung_New_PrimaryKey_2025_01_StammPersonal(sqlConn);

                // Because of that disposal, a new connection is built inside the try before the
                // key batch runs. The key on DlsId is added only after every row has received
                // DlsId = PersId.
                sql = New_PrimaryKey_2025_01_StammPersonal("StammPersonal").ToString();
                try
                {
                    sqlConn = NeueVerbindung();

                    sqlOpen = sqlConn.State;
                    if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                    SqlCommand command = new SqlCommand(sql, sqlConn);
                    command.ExecuteNonQuery();
                }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "New_PrimaryKey_2025_01_StammPersonal", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                // Runs on the connection opened for the StammPersonal key, which is still open at
                // this point.
                sql = Update_Columns_2025_01_Protocol("Protocol").ToString();
                try
                {
                    sqlOpen = sqlConn.State;
                    if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                    SqlCommand command = new SqlCommand(sql, sqlConn);
                    command.ExecuteNonQuery();
                }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Update_Columns_2025_01_Protocol", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                // From here on, each helper call gets a connection of its own. ForeignKeys_Set
                // runs on BilanzGuv before ForeignKeys_NOCHECK is applied to the same table.
                sqlConn = NeueVerbindung();
                ForeignKeys_Set("BilanzGuv", sqlConn);
                sqlConn = NeueVerbindung();
                ForeignKeys_NOCHECK("BilanzGuv", sqlConn);
                // The assignment inside the argument does two things in one expression. It
                // disposes the previous connection and passes the new one to the helper, and it
                // leaves sqlConn pointing at the new one so that the next call disposes it.
                Anlegen_Tabellen("LohnBewegungen", sqlConn = NeueVerbindung());
                Anlegen_Tabellen("LohnKonten", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("LohnBewegungen", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("LohnKonten", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("Kost1Bewegung", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("Kost2Bewegung", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("Kost1Plan", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("Kost2Plan", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammKost1", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammKost2", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("LohnStatus", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammPersonal", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("OffenePostenDebitoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("OffenePostenKreditoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("AusgeziffertePostenDebitoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("AusgeziffertePostenKreditoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammSachkonten", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammUnterkonten", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammDebitoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("StammKreditoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("KontenblattDebitoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("KontenblattKreditoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("KontenblattSachkonten", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("SaldenSachkonten", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("SaldenDebitoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("SaldenKreditoren", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("FreieFelderMandant", sqlConn = NeueVerbindung());
                ForeignKeys_NOCHECK("Wirtschaftsjahre", sqlConn = NeueVerbindung());

                // Each of these four batches disposes its connection through using. A batch runs
                // only when its builder returned text, so an empty builder skips the step without
                // opening the connection.
                sqlConn = NeueVerbindung();
                sql = Create_StoredProcedure_View_BilanzGuv().ToString();
                if (!string.IsNullOrEmpty(sql))
                {
                    try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                    catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Create_StoredProcedure_View_BilanzGuv"); }
                }

                sqlConn = NeueVerbindung();
                // The caption shown on failure differs from the builder's name. Match on the
                // caption when you trace an error back to this step.
                sql = Create_NonClusteredIndex_MissingIndex_2025_01().ToString();
                if (!string.IsNullOrEmpty(sql))
                {
                    try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                    catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Update_NonClusteredIndex_MissingIndex_2025_01"); }
                }

                sqlConn = NeueVerbindung();
                // Stored procedures are removed one name at a time, each with a new connection and
                // its own message box on failure.
                sql = Delete_StoredProcedure("GetProtocoll").ToString();
                if (!string.IsNullOrEmpty(sql))
                {
                    try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                    catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Remove Stored Procedures"); }
                }

                sqlConn = NeueVerbindung();
                sql = Delete_StoredProcedure("OrgIdName_Protocoll").ToString();
                if (!string.IsNullOrEmpty(sql))
                {
                    try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                    catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Remove Stored Procedures"); }
                }
                // Set even when steps above failed, because failures are only reported in message
                // boxes.
                ausgefuehrt = true;
            }
            else
            {
                // A YesNo box returns only Yes or No. Only Yes runs the update, and every other
                // case leaves ausgefuehrt false.
                var nachfrage = System.Windows.Forms.MessageBox.Show(
                    "Bitte führen Sie das Datenbankupdate 2025-01 für die Microsoft SQL-Server Datenbank durch.",
                    dbo,
                    System.Windows.Forms.MessageBoxButtons.YesNo,
                    System.Windows.Forms.MessageBoxIcon.Question);

                switch (nachfrage)
                {
                    case System.Windows.Forms.DialogResult.None:
                        break;

                    case System.Windows.Forms.DialogResult.OK:
                        break;

                    case System.Windows.Forms.DialogResult.Cancel:
                        break;

                    // The same steps as the automatic branch, in the same order. A change to the
                    // sequence has to be made in both branches.
                    case System.Windows.Forms.DialogResult.Yes:
                        Anlegen_Tabellen("WkBBS", sqlConn);
                        Anlegen_Tabellen("LohnKrankenkassen", sqlConn);
                        Anlegen_Tabellen("LohnLohnarten", sqlConn);
                        Anlegen_Tabellen("LohnStatus", sqlConn);
                        Anlegen_Tabellen("BilanzGuv", sqlConn);

                        sql = New_PrimaryKey_2025_01_StammKost1("StammKost1").ToString();
                        try
                        {
                            sqlOpen = sqlConn.State;
                            if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                            SqlCommand command = new SqlCommand(sql, sqlConn);
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "New_PrimaryKey_2025_01_StammKost1", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                        sql = New_PrimaryKey_2025_01_StammKost2("StammKost2").ToString();
                        try
                        {
                            sqlOpen = sqlConn.State;
                            if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                            SqlCommand command = new SqlCommand(sql, sqlConn);
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "New_PrimaryKey_2025_01_StammKost2", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                        Anlegen_Tabellen("Kost1Bewegung", sqlConn);
                        Anlegen_Tabellen("Kost2Bewegung", sqlConn);
                        Anlegen_Tabellen("Kost1Plan", sqlConn);
                        Anlegen_Tabellen("Kost2Plan", sqlConn);

                        sql = Update_Columns_2025_01_StammPersonal("StammPersonal").ToString();
                        try
                        {
                            sqlOpen = sqlConn.State;
                            if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                            SqlCommand command = new SqlCommand(sql, sqlConn);
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Update_Columns_2025_01_StammPersonal", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                        // As in the automatic branch, this disposes sqlConn, and the key step
                        // below builds a new connection before it runs.
                        Vorbereitung_New_PrimaryKey_2025_01_StammPersonal(sqlConn);

                        sql = New_PrimaryKey_2025_01_StammPersonal("StammPersonal").ToString();
                        try
                        {

                            // Required here because the helper above disposed the previous
                            // connection.
                            sqlConn = NeueVerbindung();

                            sqlOpen = sqlConn.State;
                            if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                            SqlCommand command = new SqlCommand(sql, sqlConn);
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "New_PrimaryKey_2025_01_StammPersonal", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                        sql = Update_Columns_2025_01_Protocol("Protocol").ToString();
                        try
                        {
                            sqlOpen = sqlConn.State;
                            if (sqlOpen.ToString() == "Closed") sqlConn.Open();
                            SqlCommand command = new SqlCommand(sql, sqlConn);
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Update_Columns_2025_01_Protocol", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); }

                        // Each helper call below gets its own new connection, as in the automatic
                        // branch.
                        sqlConn = NeueVerbindung();
                        ForeignKeys_Set("BilanzGuv", sqlConn);
                        sqlConn = NeueVerbindung();
                        ForeignKeys_NOCHECK("BilanzGuv", sqlConn);
                        Anlegen_Tabellen("LohnBewegungen", sqlConn = NeueVerbindung());
                        Anlegen_Tabellen("LohnKonten", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("LohnBewegungen", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("LohnKonten", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("Kost1Bewegung", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("Kost2Bewegung", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("Kost1Plan", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("Kost2Plan", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammKost1", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammKost2", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("LohnStatus", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammPersonal", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("OffenePostenDebitoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("OffenePostenKreditoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("AusgeziffertePostenDebitoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("AusgeziffertePostenKreditoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammSachkonten", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammUnterkonten", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammDebitoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("StammKreditoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("KontenblattDebitoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("KontenblattKreditoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("KontenblattSachkonten", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("SaldenSachkonten", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("SaldenDebitoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("SaldenKreditoren", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("FreieFelderMandant", sqlConn = NeueVerbindung());
                        ForeignKeys_NOCHECK("Wirtschaftsjahre", sqlConn = NeueVerbindung());

                        sqlConn = NeueVerbindung();
                        sql = Create_StoredProcedure_View_BilanzGuv().ToString();
                        if (!string.IsNullOrEmpty(sql))
                        {
                            try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                            catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Create_StoredProcedure_View_BilanzGuv"); }
                        }

                        sqlConn = NeueVerbindung();
                        sql = Create_NonClusteredIndex_MissingIndex_2025_01().ToString();
                        if (!string.IsNullOrEmpty(sql))
                        {
                            try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                            catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Update_NonClusteredIndex_MissingIndex_2025_01"); }
                        }

                        sqlConn = NeueVerbindung();
                        sql = Delete_StoredProcedure("GetProtocoll").ToString();
                        if (!string.IsNullOrEmpty(sql))
                        {
                            try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                            catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Remove Stored Procedures"); }
                        }

                        sqlConn = NeueVerbindung();
                        sql = Delete_StoredProcedure("OrgIdName_Protocoll").ToString();
                        if (!string.IsNullOrEmpty(sql))
                        {
                            try { using (sqlConn) { if (sqlConn.State != System.Data.ConnectionState.Open) sqlConn.Open(); using (var command = new System.Data.SqlClient.SqlCommand(sql, sqlConn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); } }
                            catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Remove Stored Procedures"); }
                        }
                        // Reached only on Yes. Every other DialogResult falls through a case that
                        // only breaks, which keeps the result false.
                        ausgefuehrt = true;
                        break;

                    case System.Windows.Forms.DialogResult.Abort:
                        break;

                    case System.Windows.Forms.DialogResult.Retry:
                        break;

                    case System.Windows.Forms.DialogResult.Ignore:
                        break;

                    case System.Windows.Forms.DialogResult.No:
                        break;

                    default:
                        break;
                }
            }
            // Disposes the connection sqlConn last referred to. That is the first connection when
            // no step ran, and otherwise the one from the final step, which its using has already
            // disposed.
            sqlConn.Dispose();
            return ausgefuehrt;
        }

        /// <summary>
        /// Copies PersId into DlsId for every row of StammPersonal, so that the key built on DlsId
        /// afterwards finds a value in each row. The using block disposes the connection passed in,
        /// so the caller has to build a new one. A failing UPDATE is only shown in a message box.
        /// </summary>
        private void Vorbereitung_New_PrimaryKey_2025_01_StammPersonal(SqlConnection conn)
        {
            using (conn)
            {
                if (conn.State != System.Data.ConnectionState.Open) conn.Open();
                var sql = "UPDATE StammPersonal SET DlsId = PersId";
                try { using (var command = new System.Data.SqlClient.SqlCommand(sql, conn) { CommandType = System.Data.CommandType.Text }) command.ExecuteNonQuery(); }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message, "Vorbereitung_New_PrimaryKey_2025_01_StammPersonal"); }
            }
        }

        /// <summary>
        /// Builds one two-statement batch that drops PK_Personal_ID and adds it again on DlsId,
        /// with the table name inserted as given. For "StammPersonal" it yields "alter table
        /// StammPersonal drop constraint PK_Personal_ID alter table StammPersonal add constraint
        /// PK_Personal_ID PRIMARY KEY (DlsId)". The trailing space after the first statement keeps
        /// the two statements apart.
        /// </summary>
        private StringBuilder New_PrimaryKey_2025_01_StammPersonal(string tabellenname)
        {
            var createTablesql = new StringBuilder();
            createTablesql.Append("alter table " + tabellenname + " drop constraint PK_Personal_ID ");
            createTablesql.Append("alter table " + tabellenname + " add constraint PK_Personal_ID PRIMARY KEY (DlsId)");
            return createTablesql;
        }

        /// <summary>
        /// Uses the same drop-and-add pattern for PK_Kost1 with KostId as the key column. Both
        /// statements go to the server as one command.
        /// </summary>
        private StringBuilder New_PrimaryKey_2025_01_StammKost1(string tabellenname)
        {
            var createTablesql = new StringBuilder();
            createTablesql.Append("alter table " + tabellenname + " drop constraint PK_Kost1 ");
            createTablesql.Append("alter table " + tabellenname + " add constraint PK_Kost1 PRIMARY KEY (KostId)");
            return createTablesql;
        }

        /// <summary>
        /// Uses the same drop-and-add pattern for PK_Kost2 on KostId. Only the constraint name
        /// differs from the StammKost1 builder.
        /// </summary>
        private StringBuilder New_PrimaryKey_2025_01_StammKost2(string tabellenname)
        {
            var createTablesql = new StringBuilder();
            createTablesql.Append("alter table " + tabellenname + " drop constraint PK_Kost2 ");
            createTablesql.Append("alter table " + tabellenname + " add constraint PK_Kost2 PRIMARY KEY (KostId)");
            return createTablesql;
        }
    }
}
