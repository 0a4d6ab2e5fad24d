/*
 * Sets up the SQL Server target for the export by opening a connection kept in Conn, or by
 * creating the database named in Dbo and then its tables. Every connection string is assembled
 * from the shared members Server, Dbo, User and Password with SQL Server login credentials, so
 * these must be set before either public method runs. Create_Database works in two phases on two
 * short-lived connections: a server-level connection issues CREATE DATABASE, and only after that
 * succeeds is a connection to the new database opened while AnlegenTabelle is called once per
 * table name. The private builders each return the T-SQL text for one table, most with a clustered
 * index statement appended in the same batch. Failures while opening or executing are caught and
 * shown in a message box, not rethrown.
 */
namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    using System;
    using System.Data.SqlClient;
    using System.Text;
    using System.Windows.Forms;

    public partial class DtbSqlServer
    {
        /// <summary>
        /// Opens a connection to the database in Dbo and keeps it open in Conn for later use. The
        /// connection is only stored after Open succeeds, so on failure Conn keeps whatever value
        /// it had before and callers must not assume it now holds a usable connection.
        /// </summary>
        public void Connect_To_SqlDatabase()
        {
            // The values are concatenated as they are, so whatever Server, Dbo, User and Password
            // contain goes straight into the connection string that SqlConnection parses.
            String connectionString = "Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password;
            SqlConnection SqlCon = new SqlConnection(connectionString);
            try
            {
                // Open throws for an unreachable server, a bad login or an unknown database. In
                // that case the assignment below is skipped.
                SqlCon.Open();
                // Conn takes over the open connection; this method does not close or dispose it,
                // so its lifetime is up to whoever uses Conn.
                Conn = SqlCon;
            }
            catch (Exception ex)
            {
                // The error is only reported to the user and the method returns normally; callers
                // get no exception or return value telling them the connection failed.
                MessageBox.Show(ex.Message, "SqlServerConnect", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Creates the database named in Dbo, then creates the export tables inside it. If the
        /// first phase fails the method returns before any table is attempted. If a table fails,
        /// the tables after it in the list are not attempted either.
        /// </summary>
        public void Create_Database()
        {
            // This string has no Database keyword, so the login connects to its default database
            // on the server, which is needed because the target database does not exist yet.
            SqlConnection Sqlcon = new SqlConnection("Server = " + Server + " ; User Id = " + User + " ; Password = " + Password);

            try
            {
                // The using block disposes, and so closes, this server-level connection before the
                // second connection is built, even when ExecuteNonQuery throws.
                using (Sqlcon)
                {
                    Sqlcon.Open();

                    var SqlCommand = Sqlcon.CreateCommand();

                    // The name is put in square brackets and every closing bracket is doubled, so
                    // the whole value stays one identifier; for example Dbo "Kunde]A" gives CREATE
                    // DATABASE [Kunde]]A]. A null Dbo is treated as an empty name. If the database
                    // already exists, SQL Server rejects the statement and the catch below handles
                    // it.
                    SqlCommand.CommandText = "CREATE DATABASE [" + (Dbo ?? String.Empty).Replace("]", "]]") + "]";

                    SqlCommand.ExecuteNonQuery();
                    // The confirmation is shown while the connection is still open, right after
                    // the statement succeeded, and before any table has been created.
                    MessageBox.Show("Datenbank angelegt", "Anlegen der Datenbank", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Fehler beim Anlegen der Datenbank", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // Returning here keeps the second phase from trying to connect to a database that
                // was not created.
                return;
            }

            // The variable is reused for a second connection that names the new database, so the
            // table statements run inside it and not in the login's default database.
            Sqlcon = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

            try
            {
                using (Sqlcon)
                {
                    Sqlcon.Open();

                    // AnlegenTabelle receives only a table name. StammMandant is created first and
                    // Wirtschaftsjahre last, and because all calls share one try block, an
                    // exception in any call skips every name after it.
                    AnlegenTabelle("StammMandant");

                    AnlegenTabelle("StammSachkonten");
                    AnlegenTabelle("StammUnterkonten");
                    AnlegenTabelle("StammDebitoren");
                    AnlegenTabelle("StammKreditoren");

                    AnlegenTabelle("KontenblattSachkonten");
                    AnlegenTabelle("KontenblattDebitoren");
                    AnlegenTabelle("KontenblattKreditoren");

                    AnlegenTabelle("SaldenlisteSachkonten");
                    AnlegenTabelle("SaldenlisteDebitoren");
                    AnlegenTabelle("SaldenlisteKreditoren");

                    AnlegenTabelle("OffenePostenDebitoren");
                    AnlegenTabelle("OffenePostenKreditoren");

                    AnlegenTabelle("AusgeziffertePostenDebitoren");
                    AnlegenTabelle("AusgeziffertePostenKreditoren");

                    AnlegenTabelle("Kost1");
                    AnlegenTabelle("Kost2");

                    AnlegenTabelle("StammPersonal");

                    AnlegenTabelle("SteuerSL");

                    AnlegenTabelle("ZahlungsKonditionen");

                    AnlegenTabelle("PbiBelegdatum");

                    // This list is the set of tables the method creates: 22 names in all. Adding a
                    // table means adding its name here.
                    AnlegenTabelle("Wirtschaftsjahre");
                }
            }
            catch (Exception ex)
            {
                // The caption reads SqlServerConnect, but this catch also reports failures raised
                // by any AnlegenTabelle call, not only the failure to open the connection.
                MessageBox.Show(ex.Message, "SqlServerConnect", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Builds a five-column table with every column nullable and no index. Like the other
        /// builders, the text has no existence check, so running it against a database that already
        /// has this table fails.
        /// </summary>
        private StringBuilder Create_Table_DesktopToolbox()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE DESKTOPTOOLBOX (");
            SQL.Append("Exportdatum DATETIME ,");  //0
            SQL.Append("Version VARCHAR(255) ,");  //1
            SQL.Append("Stand DATETIME ,");  //2
            SQL.Append("Start DATETIME ,");  //3
            SQL.Append("Ende DATETIME)"); //4

            return SQL;
        }

        /// <summary>
        /// Builds the client master table as one CREATE TABLE followed by its clustered index,
        /// joined by a line break into a single batch that has to be sent to the server as one
        /// command.
        /// </summary>
        private StringBuilder Create_Table_StammMandant()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE StammMandant (");
            // The trailing numbers count the columns from zero in order, so inserting a column in
            // the middle means renumbering every column after it to keep them matching.
            SQL.Append("Mandant BIGINT ,"); //0
            SQL.Append("Exportdatum DATETIME ,"); //1
            SQL.Append("Name1 VARCHAR(255) ,"); //2
            SQL.Append("Name2 VARCHAR(255) ,"); //3
            SQL.Append("KURZBEZ VARCHAR(255) ,"); //4
            SQL.Append("Strasse VARCHAR(255) ,"); //5
            SQL.Append("Plz VARCHAR(255) ,"); //6
            SQL.Append("Ort VARCHAR(255) ,"); //7
            SQL.Append("Land VARCHAR(255) ,"); //8
            SQL.Append("PlzPostfach VARCHAR(255) ,"); //9
            SQL.Append("Postfach VARCHAR(255) ,"); //10
            SQL.Append("PlzGross VARCHAR(255) ,"); //11
            SQL.Append("Tel1Nr VARCHAR(255) ,"); //12
            SQL.Append("Tel2Nr VARCHAR(255) ,"); //13
            SQL.Append("Fax VARCHAR(255) ,"); //14
            SQL.Append("Mobil VARCHAR(255) ,"); //15
            SQL.Append("Email VARCHAR(255) ,"); //16
            SQL.Append("Url VARCHAR(255) ,"); //17
            SQL.Append("UnternehmensGegenstand VARCHAR(255) ,"); //18
            SQL.Append("FinanzamtNr VARCHAR(255) ,"); //19
            SQL.Append("FinanzamtName VARCHAR(255) ,"); //20
            SQL.Append("Steuernummer VARCHAR(255) ,"); //21
            SQL.Append("Kontenrahmen VARCHAR(255) ,"); //22
            SQL.Append("Hauswaehrung VARCHAR(255) ,"); //23
            SQL.Append("SvKontoSach VARCHAR(255) ,"); //24
            SQL.Append("SvKontoDebitor VARCHAR(255) ,"); //25
            SQL.Append("SvKontoKreditor VARCHAR(255) ,"); //26
            SQL.Append("DifferenzKontoSach VARCHAR(255) ,"); //27
            SQL.Append("DifferenzKontoDebitor VARCHAR(255) ,"); //28
            SQL.Append("DifferenzKontoKreditor VARCHAR(255) ,"); //29
            SQL.Append("VerdichtForderungen VARCHAR(255) ,"); //30
            SQL.Append("VerdichtVerbindlichkeiten VARCHAR(255) ,"); //31
            SQL.Append("Versteuerung VARCHAR(255) ,"); //32
            SQL.Append("Nr_Name1 VARCHAR(255) ,"); //33
            SQL.Append("Nr_KurzBez VARCHAR(255) ,"); //34

            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,"); //35
            // DATETIME in SQL Server only holds dates from the year 1753 onward, so an earlier
            // date written into this or any other DATETIME column is rejected by the server.
            SQL.Append("WirtschaftsjahrAnfang DATETIME ,"); //36
            // The closing parenthesis here ends the column list; the index statement below can
            // only refer to the table because it comes after the CREATE TABLE in the same batch.
            SQL.Append("WirtschaftsjahrEnde DATETIME )"); //37

            SQL.Append("\r\n");
            // The clustered index on Mandant and Exportdatum is not unique, so several rows with
            // the same client and export date are allowed. The rows are stored physically in that
            // key order. ON[PRIMARY] places the index on the primary filegroup.
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXStammMandant ON[dbo].[StammMandant]([Mandant] ASC,[Exportdatum] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }

        /// <summary>
        /// Builds the account-sheet table for general ledger accounts. The debtor and creditor
        /// builders below produce the same column list and differ only in the table and index
        /// names, so a column change usually has to be made in all three.
        /// </summary>
        private StringBuilder Create_Table_KontenblattSachkonten()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE KontenblattSachkonten (");

            // No column here has NOT NULL or a key, so every value may be missing and duplicate
            // rows are accepted.
            SQL.Append("Mandant BIGINT ,");
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,");

            SQL.Append("Exportdatum DATETIME ,");

            SQL.Append("KONTO VARCHAR(255) ,");
            SQL.Append("BUCHUNGSKREIS BIGINT ,");
            SQL.Append("BUCHUNGSSL VARCHAR(255) ,");
            SQL.Append("BELEGDATUM DATETIME ,");
            SQL.Append("BELEGNR VARCHAR(255) ,");
            SQL.Append("BUCHSTEUERSL VARCHAR(255) ,");
            SQL.Append("GEGENKONTO VARCHAR(255) ,");
            // Amounts are stored as FLOAT, which is approximate binary floating point, so decimal
            // amounts can pick up small rounding differences when summed or compared.
            SQL.Append("BETRAG FLOAT ,");
            SQL.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            SQL.Append("KOST1 VARCHAR(255) ,");
            SQL.Append("KOST2 VARCHAR(255) ,");
            SQL.Append("KOSTMENGE FLOAT ,");
            SQL.Append("BELEGNR2 VARCHAR(255) ,");
            SQL.Append("Periode VARCHAR(255) ,");
            SQL.Append("ErfassungsDatum DATETIME ,");
            SQL.Append("ErfasstVon VARCHAR(255) ,");
            SQL.Append("AenderungsDatum DATETIME ,");
            SQL.Append("GeaendertVon VARCHAR(255) ,");
            SQL.Append("FALLART_13b VARCHAR(255) ,");
            SQL.Append("BuchungsJahr BIGINT ,");
            SQL.Append("BuchungsMonat BIGINT ,");
            SQL.Append("JournalSeite BIGINT ,");
            SQL.Append("KOSTLEISTUNGSDATUM DATETIME ,");
            SQL.Append("WAEHRUNGSID VARCHAR(255) ,");
            SQL.Append("WaehrungKuerzel VARCHAR(255) ,");
            SQL.Append("WKURS VARCHAR(255) ,");
            SQL.Append("TransaktionsBetrag FLOAT ,");
            SQL.Append("VORANMELDUNGSZEITRAUM VARCHAR(255) ,");
            SQL.Append("LEISTUNGSDATUM DATETIME ,");
            SQL.Append("BELEGLINK VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD1 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD2 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD3 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD4 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD5 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD6 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD7 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD8 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD9 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD10 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD11 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD12 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD13 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD14 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD15 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD16 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD17 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD18 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD19 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD20 VARCHAR(255) ,");
            SQL.Append("m_BuchungsId VARCHAR(255) ,");
            SQL.Append("WirtschaftsjahrAnfang DATETIME,");
            SQL.Append("WirtschaftsjahrEnde DATETIME,");
            SQL.Append("UktoKONTO VARCHAR(255) ,");
            SQL.Append("ABGESTIMMT VARCHAR(255),");
            // HERKUNFT is the only column here limited to 4 characters, so a longer value makes
            // the insert fail with a truncation error.
            SQL.Append("HERKUNFT VARCHAR(4),");
            SQL.Append("HerkunftText VARCHAR(255) )");

            SQL.Append("\r\n");
            // The clustered index is on Mandant and Wirtschaftsjahr, the two leading columns, and
            // it is not unique, so one client and year may have any number of rows.
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXKontenblattSachkonten ON[dbo].[KontenblattSachkonten]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }

        /// <summary>
        /// Same structure as the general ledger account sheet, written to KontenblattDebitoren with
        /// its own index name. Each index name in this file is ADDINDEX followed by the table name.
        /// </summary>
        private StringBuilder Create_Table_KontenblattDebitoren()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE KontenblattDebitoren (");

            SQL.Append("Mandant BIGINT ,");
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,");

            SQL.Append("Exportdatum DATETIME ,");

            SQL.Append("KONTO VARCHAR(255) ,");
            SQL.Append("BUCHUNGSKREIS BIGINT ,");
            SQL.Append("BUCHUNGSSL VARCHAR(255) ,");
            SQL.Append("BELEGDATUM DATETIME ,");
            SQL.Append("BELEGNR VARCHAR(255) ,");
            SQL.Append("BUCHSTEUERSL VARCHAR(255) ,");
            SQL.Append("GEGENKONTO VARCHAR(255) ,");
            SQL.Append("BETRAG FLOAT ,");
            SQL.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            SQL.Append("KOST1 VARCHAR(255) ,");
            SQL.Append("KOST2 VARCHAR(255) ,");
            SQL.Append("KOSTMENGE FLOAT ,");
            SQL.Append("BELEGNR2 VARCHAR(255) ,");
            SQL.Append("Periode VARCHAR(255) ,");
            SQL.Append("ErfassungsDatum DATETIME ,");
            SQL.Append("ErfasstVon VARCHAR(255) ,");
            SQL.Append("AenderungsDatum DATETIME ,");
            SQL.Append("GeaendertVon VARCHAR(255) ,");
            SQL.Append("FALLART_13b VARCHAR(255) ,");
            SQL.Append("BuchungsJahr BIGINT ,");
            SQL.Append("BuchungsMonat BIGINT ,");
            SQL.Append("JournalSeite BIGINT ,");
            SQL.Append("KOSTLEISTUNGSDATUM DATETIME ,");
            SQL.Append("WAEHRUNGSID VARCHAR(255) ,");
            SQL.Append("WaehrungKuerzel VARCHAR(255) ,");
            SQL.Append("WKURS VARCHAR(255) ,");
            SQL.Append("TransaktionsBetrag FLOAT ,");
            SQL.Append("VORANMELDUNGSZEITRAUM VARCHAR(255) ,");
            SQL.Append("LEISTUNGSDATUM DATETIME ,");
            SQL.Append("BELEGLINK VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD1 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD2 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD3 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD4 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD5 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD6 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD7 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD8 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD9 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD10 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD11 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD12 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD13 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD14 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD15 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD16 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD17 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD18 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD19 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD20 VARCHAR(255) ,");
            SQL.Append("m_BuchungsId VARCHAR(255) ,");
            SQL.Append("WirtschaftsjahrAnfang DATETIME,");
            SQL.Append("WirtschaftsjahrEnde DATETIME,");
            SQL.Append("UktoKONTO VARCHAR(255) ,");
            SQL.Append("ABGESTIMMT VARCHAR(255),");
            SQL.Append("HERKUNFT VARCHAR(4),");
            SQL.Append("HerkunftText VARCHAR(255) )");

            SQL.Append("\r\n");
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXKontenblattDebitoren ON[dbo].[KontenblattDebitoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }

        /// <summary>
        /// Same structure as the other two account-sheet builders, written to
        /// KontenblattKreditoren. The index name follows the same ADDINDEX plus table name pattern.
        /// </summary>
        private StringBuilder Create_Table_KontenblattKreditoren()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE KontenblattKreditoren (");

            SQL.Append("Mandant BIGINT ,");
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,");

            SQL.Append("Exportdatum DATETIME ,");

            SQL.Append("KONTO VARCHAR(255) ,");
            SQL.Append("BUCHUNGSKREIS BIGINT ,");
            SQL.Append("BUCHUNGSSL VARCHAR(255) ,");
            SQL.Append("BELEGDATUM DATETIME ,");
            SQL.Append("BELEGNR VARCHAR(255) ,");
            SQL.Append("BUCHSTEUERSL VARCHAR(255) ,");
            SQL.Append("GEGENKONTO VARCHAR(255) ,");
            SQL.Append("BETRAG FLOAT ,");
            SQL.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            SQL.Append("KOST1 VARCHAR(255) ,");
            SQL.Append("KOST2 VARCHAR(255) ,");
            SQL.Append("KOSTMENGE FLOAT ,");
            SQL.Append("BELEGNR2 VARCHAR(255) ,");
            SQL.Append("Periode VARCHAR(255) ,");
            SQL.Append("ErfassungsDatum DATETIME ,");
            SQL.Append("ErfasstVon VARCHAR(255) ,");
            SQL.Append("AenderungsDatum DATETIME ,");
            SQL.Append("GeaendertVon VARCHAR(255) ,");
            SQL.Append("FALLART_13b VARCHAR(255) ,");
            SQL.Append("BuchungsJahr BIGINT ,");
            SQL.Append("BuchungsMonat BIGINT ,");
            SQL.Append("JournalSeite BIGINT ,");
            SQL.Append("KOSTLEISTUNGSDATUM DATETIME ,");
            SQL.Append("WAEHRUNGSID VARCHAR(255) ,");
            SQL.Append("WaehrungKuerzel VARCHAR(255) ,");
            SQL.Append("WKURS VARCHAR(255) ,");
            SQL.Append("TransaktionsBetrag FLOAT ,");
            SQL.Append("VORANMELDUNGSZEITRAUM VARCHAR(255) ,");
            SQL.Append("LEISTUNGSDATUM DATETIME ,");
            SQL.Append("BELEGLINK VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD1 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD2 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD3 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD4 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD5 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD6 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD7 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD8 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD9 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD10 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD11 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD12 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD13 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD14 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD15 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD16 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD17 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD18 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD19 VARCHAR(255) ,");
            SQL.Append("BU_FREIESFELD20 VARCHAR(255) ,");
            SQL.Append("m_BuchungsId VARCHAR(255) ,");
            SQL.Append("WirtschaftsjahrAnfang DATETIME,");
            SQL.Append("WirtschaftsjahrEnde DATETIME,");
            SQL.Append("UktoKONTO VARCHAR(255) ,");
            SQL.Append("ABGESTIMMT VARCHAR(255),");
            SQL.Append("HERKUNFT VARCHAR(4),");
            SQL.Append("HerkunftText VARCHAR(255) )");

            SQL.Append("\r\n");
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXKontenblattKreditoren ON[dbo].[KontenblattKreditoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }

        /// <summary>
        /// Builds the table of fiscal years per client. It has no index, and Mandant is the only
        /// column declared NOT NULL, so a row without a client number is rejected while every other
        /// column may be empty.
        /// </summary>
        private StringBuilder Create_Table_WirtschaftsJahre()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE Wirtschaftsjahre (");
            SQL.Append("Mandant BIGINT NOT NULL,"); //0
            SQL.Append("Exportdatum DATETIME ,"); //1
            SQL.Append("Name1 VARCHAR(255) ,"); //2
            SQL.Append("KURZBEZ VARCHAR(255) ,"); //3
            SQL.Append("Kontenrahmen VARCHAR(255) ,"); //4
            SQL.Append("Versteuerung VARCHAR(255) ,"); //5
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,"); //6
            SQL.Append("WirtschaftsjahrAnfang DATETIME ,"); //7
            // The concatenation only yields "DATETIME)", closing the column list; no index
            // statement follows for this table.
            SQL.Append("WirtschaftsjahrEnde DATETIME" + ")"); //8

            return SQL;
        }

        /// <summary>
        /// Builds the general ledger master table with its clustered index, in the same
        /// two-statement batch pattern as the other builders.
        /// </summary>
        private StringBuilder DefinitionTabelleStammSachkonten()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE StammSachkonten (");

            SQL.Append("Mandant BIGINT ,");
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,");

            SQL.Append("Exportdatum DATETIME ,");

            SQL.Append("KONTO VARCHAR(255) ,");
            SQL.Append("KURZBEZ VARCHAR(255) ,");
            SQL.Append("BEZEICHNUNG VARCHAR(255) ,");
            SQL.Append("KONTENART VARCHAR(255) ,");
            SQL.Append("STEUERSLBeginnWJ VARCHAR(255) ,");
            SQL.Append("STEUERSLEndeWJ VARCHAR(255) ,");
            // These TINYINT columns hold whole numbers from 0 to 255; a value outside that range
            // is rejected on insert.
            SQL.Append("KOST1EiNGABE TINYINT ,");
            SQL.Append("KOST2EiNGABE TINYINT ,");
            SQL.Append("GESPERRT TINYINT ,");
            SQL.Append("HINWEIS VARCHAR(255) ,");
            SQL.Append("UNTERKONTENJA TINYINT ,");

            // One total plus twelve separate plan figure columns, numbered 1 to 12, all nullable
            // FLOAT.
            SQL.Append("PlanzahlGesamt FLOAT ,");
            SQL.Append("Planzahl1 FLOAT ,");
            SQL.Append("Planzahl2 FLOAT ,");
            SQL.Append("Planzahl3 FLOAT ,");
            SQL.Append("Planzahl4 FLOAT ,");
            SQL.Append("Planzahl5 FLOAT ,");
            SQL.Append("Planzahl6 FLOAT ,");
            SQL.Append("Planzahl7 FLOAT ,");
            SQL.Append("Planzahl8 FLOAT ,");
            SQL.Append("Planzahl9 FLOAT ,");
            SQL.Append("Planzahl10 FLOAT ,");
            SQL.Append("Planzahl11 FLOAT ,");
            SQL.Append("Planzahl12 FLOAT ,");
            SQL.Append("WirtschaftsjahrAnfang DATETIME ,");
            SQL.Append("WirtschaftsjahrEnde DATETIME )");

            SQL.Append("\r\n");
            // Non-unique clustered index on client and fiscal year, like the other master and
            // account-sheet tables.
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXStammSachkonten ON[dbo].[StammSachkonten]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }

        /// <summary>
        /// Builds the subaccount master table. KONTO comes before UKTO_KONTONR, so each row carries
        /// both the parent account and its own subaccount number.
        /// </summary>
        private StringBuilder DefinitionTabelleStammUnterkonten()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE StammUnterkonten (");

            SQL.Append("Mandant BIGINT ,");
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,");

            SQL.Append("Exportdatum DATETIME ,");

            SQL.Append("KONTO VARCHAR(255) ,");
            SQL.Append("UKTO_KONTONR VARCHAR(255) ,");
            SQL.Append("UKTO_KONTOBEZEICHNUNG VARCHAR(255) ,");
            SQL.Append("KURZBEZ VARCHAR(255) ,");

            SQL.Append("KONTENART VARCHAR(255) ,");

            // Twelve balance columns numbered 1 to 12, each a separate nullable FLOAT instead of
            // rows per period.
            SQL.Append("UKTO_Saldo1 FLOAT ,");
            SQL.Append("UKTO_Saldo2 FLOAT ,");
            SQL.Append("UKTO_Saldo3 FLOAT ,");
            SQL.Append("UKTO_Saldo4 FLOAT ,");
            SQL.Append("UKTO_Saldo5 FLOAT ,");
            SQL.Append("UKTO_Saldo6 FLOAT ,");
            SQL.Append("UKTO_Saldo7 FLOAT ,");
            SQL.Append("UKTO_Saldo8 FLOAT ,");
            SQL.Append("UKTO_Saldo9 FLOAT ,");
            SQL.Append("UKTO_Saldo10 FLOAT ,");
            SQL.Append("UKTO_Saldo11 FLOAT ,");
            SQL.Append("UKTO_Saldo12 FLOAT ,");

            SQL.Append("WirtschaftsjahrAnfang DATETIME ,");
            SQL.Append("WirtschaftsjahrEnde DATETIME )");

            SQL.Append("\r\n");
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXStammUnterkonten ON[dbo].[StammUnterkonten]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }

        /// <summary>
        /// Builds the debtor master table with address, contact, bank, posting and free-text
        /// columns, followed by the usual clustered index on client and fiscal year.
        /// </summary>
        private StringBuilder DefinitionTabelleStammDebitoren()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("CREATE TABLE StammDebitoren (");

            SQL.Append("Mandant BIGINT ,");
            SQL.Append("Wirtschaftsjahr VARCHAR(255) ,");

            SQL.Append("Exportdatum DATETIME ,");

            SQL.Append("KONTO VARCHAR(255) ,");

            SQL.Append("KURZBEZ VARCHAR(255) ,");
            SQL.Append("BEZEICHNUNG VARCHAR(255) ,");
            SQL.Append("BEZEICHNUNG2 VARCHAR(255) ,");
            SQL.Append("BEZEICHNUNG3 VARCHAR(255) ,");
            SQL.Append("STRASSE VARCHAR(255) ,");
            SQL.Append("PLZ VARCHAR(255) ,");
            SQL.Append("ORT VARCHAR(255) ,");
            SQL.Append("LAND VARCHAR(255) ,");
            SQL.Append("ANSPRECHPARTNER VARCHAR(255) ,");
            SQL.Append("ANREDE VARCHAR(255) ,");
            SQL.Append("BRIEFANREDE VARCHAR(255) ,");
            SQL.Append("GRUSSFORMEL VARCHAR(255) ,");
            SQL.Append("PLZPOSTFACH VARCHAR(255) ,");
            SQL.Append("POSTFACH VARCHAR(255) ,");
            SQL.Append("PLZ_GROSS VARCHAR(255) ,");
            SQL.Append("BRANCHE VARCHAR(255) ,");
            SQL.Append("TELEFON1 VARCHAR(255) ,");
            SQL.Append("TELEFON2 VARCHAR(255) ,");
            SQL.Append("MOBIL VARCHAR(255) ,");
            SQL.Append("TELEFAX VARCHAR(255) ,");
            SQL.Append("DFUE VARCHAR(255) ,");
            SQL.Append("EMAIL VARCHAR(255) ,");
            SQL.Append("WEBADRESSE VARCHAR(255) ,");
            SQL.Append("USTID VARCHAR(255) ,");
            // Up to three bank connections are stored as numbered column triples of bank name,
            // IBAN and SWIFT. A fourth would need new columns here.
            SQL.Append("BANKNAME1 VARCHAR(255) ,");
            SQL.Append("IBAN1 VARCHAR(255) ,");
            SQL.Append("SWIFT1 VARCHAR(255) ,");
            SQL.Append("BANKNAME2 VARCHAR(255) ,");
            SQL.Append("IBAN2 VARCHAR(255) ,");
            SQL.Append("SWIFT2 VARCHAR(255) ,");
            SQL.Append("BANKNAME3 VARCHAR(255) ,");
            SQL.Append("IBAN3 VARCHAR(255) ,");
            SQL.Append("SWIFT3 VARCHAR(255) ,");
            SQL.Append("VERDICHTKONTO VARCHAR(255) ,");
            SQL.Append("KONTIERHILFE VARCHAR(255) ,");
            SQL.Append("STEUERSL VARCHAR(255) ,");
            SQL.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            SQL.Append("STEUERNUMMER VARCHAR(255) ,");
            SQL.Append("ZAHLUNGSART VARCHAR(255) ,");

            // ZAHLSL is INT and is the only 32-bit integer column in this table.
            SQL.Append("ZAHLSL INT ,");

            SQL.Append("MAHNKONTO TINYINT ,");
            SQL.Append("MISCHKONTO VARCHAR(255) ,");
            SQL.Append("DIVERSES VARCHAR(255) ,");
            SQL.Append("SPRACHSCHLUESSEL VARCHAR(255) ,");
            SQL.Append("KUNDENNUMMER VARCHAR(255) ,");
            // KREDITLIMIT and KREDITLIMITVERSICHERT are VARCHAR, not numeric, so any arithmetic or
            // comparison on them in queries needs a conversion first.
            SQL.Append("KREDITLIMIT VARCHAR(255) ,");
            SQL.Append("VERSICHERUNGSNR VARCHAR(255) ,");
            SQL.Append("VERSICHERUNG VARCHAR(255) ,");
            SQL.Append("KREDITLIMITVERSICHERT VARCHAR(255) ,");
            SQL.Append("SORTSL1 VARCHAR(255) ,");
            SQL.Append("SORTSL2 VARCHAR(255) ,");
            SQL.Append("SORTSL3 VARCHAR(255) ,");
            SQL.Append("KOST1EiNGABE TINYINT ,");
            SQL.Append("KOST2EINGABE TINYINT ,");
            SQL.Append("VERBANDSNR VARCHAR(255) ,");
            SQL.Append("VERBAND VARCHAR(255) ,");
            SQL.Append("MITGLIEDSNR VARCHAR(255) ,");
            SQL.Append("GESPERRT TINYINT ,");
            SQL.Append("HINWEIS VARCHAR(255) ,");
            SQL.Append("FREIESFELD1 VARCHAR(255) ,");
            SQL.Append("FREIESFELD2 VARCHAR(255) ,");
            SQL.Append("FREIESFELD3 VARCHAR(255) ,");
            SQL.Append("FREIESFELD4 VARCHAR(255) ,");
            SQL.Append("FREIESFELD5 VARCHAR(255) ,");
            SQL.Append("WirtschaftsjahrAnfang DATETIME ,");
            SQL.Append("WirtschaftsjahrEnde DATETIME )");

            SQL.Append("\r\n");
            // The index uses the same WITH options as every other index in this file; ONLINE = OFF
            // means the table is locked while the index is built.
            SQL.Append("CREATE CLUSTERED INDEX ADDINDEXStammDebitoren ON[dbo].[StammDebitoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");

            return SQL;
        }
    }
}
