/*
 * Creates, checks and clears the SQL Server tables of the export on the shared connection Conn,
 * which each method opens through Connect_To_SqlDatabase when it is null or Closed. AnlegenTabelle
 * picks a CREATE statement by a substring of the table name, runs it and confirms the result
 * through VorhandenTabelle, which closes Conn again afterwards. The delete methods remove the rows
 * a reload is about to write again, each keyed by the client number plus the columns that identify
 * a record in that table, such as fiscal-year start, account or booking id. The Update_Columns
 * methods only build ALTER TABLE ADD statements and return them without running them.
 */
using System;
using System.Data.SqlClient;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.ExportToolbox.Synomex;

namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    public partial class DtbSqlServer
    {
        /// <summary>
        /// Builds one ALTER TABLE statement that adds five columns in a single comma-separated ADD
        /// list with no trailing comma, so for table T the text reads 'alter table T add Nr_Name1
        /// VARCHAR(255) ,Nr_KurzBez ... WirtschaftsjahrEnde DATETIME'. If the table already has any
        /// of these columns, SQL Server rejects the whole statement and adds none of them.
        /// </summary>
        private StringBuilder Update_Columns_2023_09_Mandant(string tabellenname)
        {
            StringBuilder b = new StringBuilder();
            b.Append("alter table " + tabellenname + " add ");
            b.Append("Nr_Name1 VARCHAR(255) ,");
            b.Append("Nr_KurzBez VARCHAR(255) ,");
            b.Append("Wirtschaftsjahr VARCHAR(255) ,");
            b.Append("WirtschaftsjahrAnfang DATETIME ,");
            b.Append("WirtschaftsjahrEnde DATETIME");
            return b;
        }

        /// <summary>
        /// Adds the single BUCHUNGSKREIS column as BIGINT; the table name is concatenated into the
        /// text as is, so it must already be a valid identifier.
        /// </summary>
        private StringBuilder Update_Columns_2024_01_Saldenliste(string tabellenname)
        {
            StringBuilder b = new StringBuilder();
            b.Append("alter table " + tabellenname + " add ");
            b.Append("BUCHUNGSKREIS BIGINT");
            return b;
        }

        /// <summary>
        /// Adds HERKUNFT with room for 4 characters plus HerkunftText; the builder is returned so
        /// the caller decides when and where to run it.
        /// </summary>
        private StringBuilder Update_Columns_2024_01_Kontenblatt(string tabellenname)
        {
            StringBuilder b = new StringBuilder();
            b.Append("alter table " + tabellenname + " add ");
            b.Append("HERKUNFT VARCHAR(4) ,");
            b.Append("HerkunftText VARCHAR(255)");
            return b;
        }

        /// <summary>
        /// Returns true only when a CREATE statement was found, ran without error and the table can
        /// then be looked up by exact name; in every other case the result is false.
        /// </summary>
        private bool AnlegenTabelle(string tabellenname)
        {
            bool erg = false;
            string strSQL = "";

            // The first substring match wins, in this order; for example
            // 'Fibu_KontenblattDebitoren' matches KontenblattDebitoren. A name containing none of
            // the keys leaves strSQL empty. Any new key that contains an existing one, or is
            // contained in one, must be placed so the longer key is tested first.
            if (tabellenname.Contains("StammMandant"))
                strSQL = Create_Table_StammMandant().ToString();
            else if (tabellenname.Contains("StammSachkonten"))
                strSQL = DefinitionTabelleStammSachkonten().ToString();
            else if (tabellenname.Contains("StammUnterkonten"))
                strSQL = DefinitionTabelleStammUnterkonten().ToString();
            else if (tabellenname.Contains("StammDebitoren"))
                strSQL = DefinitionTabelleStammDebitoren().ToString();
            else if (tabellenname.Contains("StammKreditoren"))
                strSQL = DefinitionTabelleStammKreditoren().ToString();
            else if (tabellenname.Contains("KontenblattSachkonten"))
                strSQL = Create_Table_KontenblattSachkonten().ToString();
            else if (tabellenname.Contains("KontenblattDebitoren"))
                strSQL = Create_Table_KontenblattDebitoren().ToString();
            else if (tabellenname.Contains("KontenblattKreditoren"))
                strSQL = Create_Table_KontenblattKreditoren().ToString();
            else if (tabellenname.Contains("SaldenlisteSachkonten"))
                strSQL = DefinitionTabelleSaldenlisteSachkonten().ToString();
            else if (tabellenname.Contains("SaldenlisteDebitoren"))
                strSQL = DefinitionTabelleSaldenlisteDebitoren().ToString();
            else if (tabellenname.Contains("SaldenlisteKreditoren"))
                strSQL = DefinitionTabelleSaldenlisteKreditoren().ToString();
            else if (tabellenname.Contains("OffenePostenDebitoren"))
                strSQL = DefinitionTabelleOffenePostenDebitoren().ToString();
            else if (tabellenname.Contains("OffenePostenKreditoren"))
                strSQL = DefinitionTabelleOffenePostenKreditoren().ToString();
            else if (tabellenname.Contains("AusgeziffertePostenDebitoren"))
                strSQL = DefinitionTabelleAusgeziffertePostenDebitoren().ToString();
            else if (tabellenname.Contains("AusgeziffertePostenKreditoren"))
                strSQL = DefinitionTabelleAusgeziffertePostenKreditoren().ToString();
            else if (tabellenname.Contains("Kost1"))
                strSQL = DefinitionTabelleKost1().ToString();
            else if (tabellenname.Contains("Kost2"))
                strSQL = DefinitionTabelleKost2().ToString();
            else if (tabellenname.Contains("StammPersonal"))
                strSQL = DefinitionTabelleStammPersonal().ToString();
            else if (tabellenname.Contains("SteuerSL"))
                strSQL = DefinitionTabelleSteuerSL().ToString();
            else if (tabellenname.Contains("ZahlungsKonditionen"))
                strSQL = DefinitionTabelleZahlungsKonditionen().ToString();
            else if (tabellenname.Contains("Wirtschaftsjahre"))
                strSQL = Create_Table_WirtschaftsJahre().ToString();

            // An empty strSQL means no key matched; the method then returns false without opening
            // a connection.
            if (strSQL != "")
            {
                // Only the Closed state triggers a reconnect; any other state reuses Conn as it
                // is.
                if (Conn == null || Conn.State.ToString() == "Closed")
                    Connect_To_SqlDatabase();

                try
                {
                    SqlCommand sqlComm = new SqlCommand();
                    sqlComm.CommandText = strSQL.ToString();
                    sqlComm.Connection = Conn;
                    // ExecuteNonQuery returns no row count for DDL, so success is judged by
                    // looking the table up afterwards instead of by its return value.
                    sqlComm.ExecuteNonQuery();
                    // VorhandenTabelle closes Conn when done, so the next database call on this
                    // class reconnects.
                    erg = VorhandenTabelle(tabellenname);
                }
                catch (Exception ex)
                {
                    // Errors are shown to the user and swallowed here; erg stays false, and the
                    // caller learns of the failure only through that return value.
                    MessageBox.Show(ex.Message, "Anlegen Tabelle");
                }

            }
            return erg;
        }

        /// <summary>
        /// Looks the name up in INFORMATION_SCHEMA.TABLES as an exact TABLE_NAME match across all
        /// schemas of the current database, so the substring match AnlegenTabelle accepts is not
        /// enough here; the full table name must exist.
        /// </summary>
        private bool VorhandenTabelle(string tabellenname)
        {
            bool tabelleExis = false;
            string strSQL = "select * from INFORMATION_SCHEMA.TABLES where  TABLE_NAME = @TableName";
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.CommandText = strSQL;
            sqlComm.Connection = Conn;
            // A null name is passed as DBNull, and TABLE_NAME = NULL matches no row, so the result
            // is false.
            sqlComm.Parameters.AddWithValue("@TableName", (object)tabellenname ?? DBNull.Value);
            SqlDataReader SQLDataR = sqlComm.ExecuteReader();

            // Any row counts as found; the reader is not read any further.
            if (SQLDataR.HasRows)
            {
                tabelleExis = true;
            }
            // Closes the shared connection instead of leaving it open, which every caller has to
            // expect.
            Conn.Close();
            return tabelleExis;
        }

        /// <summary>
        /// Removes every row of the client before the reload. Unlike the other delete methods, a
        /// failure here is shown first and then rethrown, so the caller does not go on to insert.
        /// </summary>
        private void Update_StammMandant(string tabellenname, long mandantennummer)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            // The table name is concatenated into the statement while the client number is passed
            // as a typed parameter.
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            try
            {
                sqlComm.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Update Mandant");
                // throw without an argument rethrows the same exception with its original stack
                // trace once the message box is closed.
                throw;
            }
        }

        /// <summary>
        /// Removes the fiscal-year rows of a client whose start and end both equal the given
        /// values; they are compared as full DATETIME values, so a stored row with a different time
        /// part stays. Exceptions are not caught here and reach the caller.
        /// </summary>
        private void Update_Wirtschaftsjahre(string tabellenname, long mandantennummer, DateTime WirtschaftsjahrAnfang, DateTime WirtschaftsjahrEnde)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and  WirtschaftsjahrAnfang = @WirtschaftsjahrAnfang and  WirtschaftsjahrEnde = @WirtschaftsjahrEnde";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@WirtschaftsjahrAnfang", WirtschaftsjahrAnfang);
            sqlComm.Parameters.AddWithValue("@WirtschaftsjahrEnde", WirtschaftsjahrEnde);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// Deletes the master record of one account for a client and fiscal-year start. A null
        /// KONTO is sent as DBNull, and under SQL Server's default ANSI_NULLS setting KONTO = NULL
        /// matches nothing, so no row is deleted.
        /// </summary>
        private void Update_Stammdaten_Fibu(string tabellenname, long mandantennummer, DateTime WirtschaftsjahrAnfang, string KONTO)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and  WirtschaftsjahrAnfang = @WirtschaftsjahrAnfang and KONTO = @KONTO";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@WirtschaftsjahrAnfang", WirtschaftsjahrAnfang);
            sqlComm.Parameters.AddWithValue("@KONTO", (object)KONTO ?? DBNull.Value);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// Narrows the account delete further to one sub-account number, so other sub-accounts
        /// under the same KONTO stay in the table.
        /// </summary>
        private void Update_StammUnterkonto(string tabellenname, long mandantennummer, DateTime WirtschaftsjahrAnfang, string KONTO, string ukto_KONTONR)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant" +
                " and  WirtschaftsjahrAnfang = @WirtschaftsjahrAnfang and KONTO = @KONTO" +
                " and  UKTO_KONTONR = @UKTO_KONTONR";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@WirtschaftsjahrAnfang", WirtschaftsjahrAnfang);
            sqlComm.Parameters.AddWithValue("@KONTO", (object)KONTO ?? DBNull.Value);
            sqlComm.Parameters.AddWithValue("@UKTO_KONTONR", (object)ukto_KONTONR ?? DBNull.Value);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// Deletes single postings identified by m_BuchungsId within client, year start and
        /// account; all four values must match for a row to go.
        /// </summary>
        private void Update_Kontenblatt(string tabellenname, long mandantennummer, DateTime WirtschaftsjahrAnfang, string KONTO, string m_BuchungsId)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and  WirtschaftsjahrAnfang = @WirtschaftsjahrAnfang and KONTO = @KONTO and  m_BuchungsId = @m_BuchungsId";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@WirtschaftsjahrAnfang", WirtschaftsjahrAnfang);
            sqlComm.Parameters.AddWithValue("@KONTO", (object)KONTO ?? DBNull.Value);
            sqlComm.Parameters.AddWithValue("@m_BuchungsId", (object)m_BuchungsId ?? DBNull.Value);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// Uses the same key as Update_Stammdaten_Fibu: client, fiscal-year start and account.
        /// </summary>
        private void Update_Saldenlisten(string tabellenname, long mandantennummer, DateTime WirtschaftsjahrAnfang, string KONTO)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and  WirtschaftsjahrAnfang = @WirtschaftsjahrAnfang and KONTO = @KONTO";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@WirtschaftsjahrAnfang", WirtschaftsjahrAnfang);
            sqlComm.Parameters.AddWithValue("@KONTO", (object)KONTO ?? DBNull.Value);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// Clears every row of the client regardless of fiscal year, so the reload has to write the
        /// complete set again. Unlike Update_StammMandant, a failure is not shown here but passes
        /// straight to the caller.
        /// </summary>
        private void Update_OffenePosten(string tabellenname, long mandantennummer)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);

            sqlComm.ExecuteNonQuery();

        }

        /// <summary>
        /// Deletes the rows of one client whose Nummer column equals Kost1Nummer.
        /// </summary>
        private void Update_StammKost1(string tabellenname, long mandantennummer, long Kost1Nummer)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and Nummer = @Nummer";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@Nummer", Kost1Nummer);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// Sends the same statement as Update_StammKost1 against the table passed in; only the
        /// parameter's name differs.
        /// </summary>
        private void Update_StammKost2(string tabellenname, long mandantennummer, long Kost2Nummer)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and Nummer = @Nummer";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@Nummer", Kost2Nummer);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// The personnel number is matched against the PersNummer column, not against Nummer as in
        /// the other master tables.
        /// </summary>
        private void Update_StammPersonal(string tabellenname, long mandantennummer, long personalNr)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and PersNummer = @PersNummer";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@PersNummer", personalNr);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// The key arrives as int while the client number is long; both go in as typed parameters.
        /// </summary>
        private void Update_SteuerSL(string tabellenname, long mandantennummer, int SlNummer)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Mandant = @Mandant and Nummer = @Nummer";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Mandant", mandantennummer);
            sqlComm.Parameters.AddWithValue("@Nummer", SlNummer);

            sqlComm.ExecuteNonQuery();
        }

        /// <summary>
        /// The only delete without a Mandant filter: every row with this Nummer is removed,
        /// whichever client it belongs to.
        /// </summary>
        private void Update_ZahlungsKonditionen(string tabellenname, int Nummer)
        {
            if (Conn == null || Conn.State.ToString() == "Closed")
                Connect_To_SqlDatabase();

            SqlCommand sqlComm = new SqlCommand();
            sqlComm.Connection = Conn;
            string strSQL = "DELETE  from " + tabellenname + " where Nummer = @Nummer";
            sqlComm.CommandText = strSQL;
            sqlComm.Parameters.AddWithValue("@Nummer", Nummer);

            sqlComm.ExecuteNonQuery();
        }

    }
}
