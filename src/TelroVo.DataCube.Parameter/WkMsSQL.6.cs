/*
 * Provides SQL Server schema helpers for a partial class: a static method that turns off checking
 * of one foreign key per known table, and instance methods that build T-SQL text for a stored
 * procedure, a batch of nonclustered indexes and two table definitions. The builder methods only
 * assemble text in a StringBuilder and return it, so the caller must execute it on a connection.
 * ForeignKeys_NOCHECK works on the connection it is given and opens it if needed, but never closes
 * it. A failed statement is shown to the user in a message box rather than reported to the caller.
 */
using System.Data.SqlClient;
using System.Text;
using System.Windows.Forms;
using System;

namespace TelroVo.DataCube.Parameter
{
	public partial class WkMsSQL
	{
		#region  Foreign Keys

		/// <summary>
		/// Maps a table name to the one foreign key constraint the method knows for that table, and
		/// runs ALTER TABLE ... NOCHECK CONSTRAINT on it. The name is matched exactly and
		/// case-sensitively against 32 case labels. An unlisted name, or null, matches no case, so
		/// nothing runs and the connection is not even opened. After a successful call, SQL Server
		/// stops checking that constraint on later inserts and updates until an ALTER TABLE ...
		/// CHECK CONSTRAINT statement turns it back on. Existing rows are not revalidated by either
		/// step.
		/// </summary>
		private static string ForeignKeys_NOCHECK(string tableName, SqlConnection conn)
		{

			// The command created here is not the one executed: each case builds its own command
			// inside its try block, bound to conn.
			SqlCommand sqlcmd = new SqlCommand();
			// Holds the statement text of the matched case; it stays empty when no case matches.
			string strSql = string.Empty;
			switch (tableName)
			{
				// Every case follows the same four steps: open the connection if it is not open,
				// set the statement text, execute it inside try, and show any error. Adding a
				// table means copying one block with its own table and constraint names.
				case "StammMandant":
					// Open is called outside the try, so a failure to connect is not caught here
					// and propagates to the caller. Only the ALTER TABLE execution is guarded.
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammMandant NOCHECK CONSTRAINT FK_StammMandant_OrgIdName";
					sqlcmd.CommandText = strSql;
					try
					{
						// Creating the command with both text and connection ties it to conn.
						// Without the connection argument, ExecuteNonQuery would have no
						// connection to run on.
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						// The returned row count is not used. A statement that succeeds leaves no
						// trace besides the changed constraint state.
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						// Catches any exception from execution, for example when the constraint
						// name does not exist on the table. The message box blocks the calling
						// thread until the user dismisses it, and then the method carries on to
						// break and returns normally.
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK StammMandant");
					}
					break;
				// Wirtschaftsjahre carries the constraint FK_WiJahre_Id, whose name does not
				// follow the FK_<Table>_<Column> pattern of most other cases. Any renaming must
				// keep this string in step with the database.
				case "Wirtschaftsjahre":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE Wirtschaftsjahre NOCHECK CONSTRAINT FK_WiJahre_Id";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK Wirtschaftsjahre");
					}
					break;
				// The four Kanz cases and FreieFelderMandant reuse the command created at method
				// start before reassigning it in the try. The statement that runs is still the one
				// built from strSql, as in the other cases.
				case "KanzLeistungen":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					strSql = "ALTER TABLE KanzLeistungen NOCHECK CONSTRAINT FK_KanzLeistungen_Mandant";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KanzLeistungen");
					}
					break;
				// The invoice book, invoice line and process tables each disable a constraint
				// named after MandantId. So the names follow FK_<Table>_MandantId here, whereas
				// StammMandant's constraint is named after OrgIdName.
				case "KanzRechnungsausgangsbuch":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					strSql = "ALTER TABLE KanzRechnungsausgangsbuch NOCHECK CONSTRAINT FK_KanzRechnungsausgangsbuch_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KanzRechnungsausgangsbuch");
					}
					break;
				case "KanzRechnungspositionen":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					strSql = "ALTER TABLE KanzRechnungspositionen NOCHECK CONSTRAINT FK_KanzRechnungspositionen_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KanzRechnungspositionen");
					}
					break;
				case "KanzVorgaenge":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					strSql = "ALTER TABLE KanzVorgaenge NOCHECK CONSTRAINT FK_KanzVorgaenge_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KanzVorgaenge");
					}
					break;
				case "FreieFelderMandant":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					strSql = "ALTER TABLE FreieFelderMandant NOCHECK CONSTRAINT FK_FreieFelderMandant_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FreieFelderMandant");
					}
					break;
				// StammPersonal's constraint is FK_Personal_MandantId, without the Stamm prefix.
				// The exact string must match the database, not the table name.
				case "StammPersonal":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammPersonal NOCHECK CONSTRAINT FK_Personal_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK StammPersonal");
					}
					break;
				// The two payroll tables LohnBewegungen and LohnKonten disable constraints on
				// DlsId, while LohnStatus disables one on MandantId.
				case "LohnBewegungen":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE LohnBewegungen NOCHECK CONSTRAINT FK_LohnBewegungen_DlsId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK LohnBewegungen");
					}
					break;
				case "LohnKonten":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE LohnKonten NOCHECK CONSTRAINT FK_LohnKonten_DlsId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK LohnKonten");
					}
					break;
				case "LohnStatus":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE LohnStatus NOCHECK CONSTRAINT FK_LohnStatus_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK LohnStatus");
					}
					break;
				// The error captions of the StammKost1, StammKost2, StammDebitoren,
				// StammKreditoren and the four Posten cases name the constraint instead of the
				// table. A message seen by a user can be traced back through either name.
				case "StammKost1":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammKost1 NOCHECK CONSTRAINT FK_Kost1_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_Kost1_MandantId");
					}
					break;
				case "StammKost2":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammKost2 NOCHECK CONSTRAINT FK_Kost2_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_Kost2_MandantId");
					}
					break;
				// Kost1Bewegung's constraint FK_Kost1Bewegung_KostId is the one declared in
				// Create_Table_Kost1_Bewegung below. A table created from that text therefore has
				// a constraint this case can disable.
				case "Kost1Bewegung":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE Kost1Bewegung NOCHECK CONSTRAINT FK_Kost1Bewegung_KostId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK Kost1Bewegung");
					}
					break;
				case "Kost2Bewegung":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE Kost2Bewegung NOCHECK CONSTRAINT FK_Kost2Bewegung_KostId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK Kost2Bewegung");
					}
					break;
				case "Kost1Plan":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE Kost1Plan NOCHECK CONSTRAINT FK_Kost1Plan_KostId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK Kost1Plan");
					}
					break;
				case "Kost2Plan":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE Kost2Plan NOCHECK CONSTRAINT FK_Kost2Plan_KostId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK Kost2Plan");
					}
					break;
				// The master data tables for debtors, creditors, general ledger accounts and
				// sub-accounts use short constraint names ending in _WjId, for example
				// FK_Skto_WjId for StammSachkonten.
				case "StammDebitoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammDebitoren NOCHECK CONSTRAINT FK_Debitoren_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_Debitoren_WjId");
					}
					break;
				case "StammKreditoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammKreditoren NOCHECK CONSTRAINT FK_Kreditoren_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_Kreditoren_WjId");
					}
					break;
				case "StammSachkonten":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammSachkonten NOCHECK CONSTRAINT FK_Skto_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK StammSachkonten");
					}
					break;
				case "StammUnterkonten":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE StammUnterkonten NOCHECK CONSTRAINT FK_Ukto_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK StammUnterkonten");
					}
					break;
				// The three Kontenblatt tables and the three Salden tables disable constraints
				// named FK_<Table>_WjId.
				case "KontenblattDebitoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE KontenblattDebitoren NOCHECK CONSTRAINT FK_KontenblattDebitoren_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KontenblattDebitoren");
					}
					break;
				case "KontenblattKreditoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE KontenblattKreditoren NOCHECK CONSTRAINT FK_KontenblattKreditoren_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KontenblattKreditoren");
					}
					break;
				case "KontenblattSachkonten":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE KontenblattSachkonten NOCHECK CONSTRAINT FK_KontenblattSachkonten_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK KontenblattSachkonten");
					}
					break;
				case "SaldenDebitoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE SaldenDebitoren NOCHECK CONSTRAINT FK_SaldenDebitoren_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK SaldenDebitoren");
					}
					break;
				case "SaldenKreditoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE SaldenKreditoren NOCHECK CONSTRAINT FK_SaldenKreditoren_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK SaldenKreditoren");
					}
					break;
				case "SaldenSachkonten":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE SaldenSachkonten NOCHECK CONSTRAINT FK_SaldenSachkonten_WjId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK SaldenSachkonten");
					}
					break;
				// Create_Table_BilanzGuv below declares no constraints. On a table created only
				// from that text, FK_BilanzGuv_MandantId does not exist, so this case fails and
				// shows the server's error.
				case "BilanzGuv":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE BilanzGuv NOCHECK CONSTRAINT FK_BilanzGuv_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK BilanzGuv");
					}

					break;
				// The open-item and cleared-item tables for debtors and creditors each disable a
				// constraint on MandantId.
				case "OffenePostenDebitoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE OffenePostenDebitoren NOCHECK CONSTRAINT FK_OffenePostenDebitoren_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_OffenePostenDebitoren_MandantId");
					}
					break;
				case "OffenePostenKreditoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE OffenePostenKreditoren NOCHECK CONSTRAINT FK_OffenePostenKreditoren_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_OffenePostenKreditoren_MandantId");
					}
					break;
				case "AusgeziffertePostenDebitoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE AusgeziffertePostenDebitoren NOCHECK CONSTRAINT FK_AusgeziffertePostenDebitoren_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_AusgeziffertePostenDebitoren_MandantId");
					}
					break;
				case "AusgeziffertePostenKreditoren":
					if (conn.State != System.Data.ConnectionState.Open)
					{
						conn.Open();
					}
					sqlcmd = new SqlCommand();
					strSql = "ALTER TABLE AusgeziffertePostenKreditoren NOCHECK CONSTRAINT FK_AusgeziffertePostenKreditoren_MandantId";
					sqlcmd.CommandText = strSql;
					try
					{
						sqlcmd = new SqlCommand(strSql, conn) { CommandType = System.Data.CommandType.Text };
						sqlcmd.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "ForeignKeys_Set NOCHECK FK_AusgeziffertePostenKreditoren_MandantId");
					}
					break;
			}
			// Always returns null, whichever case ran and whether it succeeded. A caller cannot
			// tell success from failure through the return value.
			return null;
		}

		#endregion

		#region Stored Procedure

		private StringBuilder Create_StoredProcedure_View_BilanzGuv()
		{
			StringBuilder query = new StringBuilder();
			// The parameter is declared nvarchar(100), while the MandantId column in
			// Create_Table_BilanzGuv is VARCHAR(100). SQL Server converts between the two types
			// when it compares them.
			query.Append("CREATE PROCEDURE [View_BilanzGuv] @MandantId nvarchar(100)");
			query.AppendLine("AS ");
			query.AppendLine("SELECT * FROM BilanzGuv WHERE MandantId = @MandantId");
			return query;
		}

		#endregion

		#region SQL Server Performance Tuning and Monitoring
		/// <summary>
		/// Builds one batch of 26 CREATE NONCLUSTERED INDEX statements, one per line, for the
		/// caller to execute. Index names only have to be unique within their table, so the same
		/// name, idx_OrgIdName or idx_OrdIdName, can repeat across tables. The indexed column is
		/// the one in the last brackets, not the one the name suggests: OrgIdName for most master
		/// tables, WjId for the account-based tables, MitarbeiterId for KanzLeistungen. Running the
		/// batch again fails for any table that already has an index of that name, and every listed
		/// table and column must exist first.
		/// </summary>
		private StringBuilder Create_NonClusteredIndex_MissingIndex_2025_01()
		{
			StringBuilder query = new StringBuilder();
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammMandant]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammKost1]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammKost2]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost1Bewegung]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost2Bewegung]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost1Plan]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost2Plan]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [BilanzGuv]([OrgIdName])");
			// From here on, several indexes named idx_OrgIdName cover WjId. A lookup by index name
			// alone does not show the column.
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammDebitoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammKreditoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammSachkonten]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammUnterkonten]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [SaldenSachkonten]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [SaldenKreditoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [SaldenDebitoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Wirtschaftsjahre]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [StammPersonal]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [LohnBewegungen]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [LohnKonten]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [LohnStatus]([OrgIdName])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KontenblattDebitoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KontenblattKreditoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KontenblattSachkonten]([WjId])");
			// KanzLeistungen is the only table indexed on MitarbeiterId.
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KanzLeistungen]([MitarbeiterId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [AusgeziffertePostenDebitoren]([WjId])");
			query.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [AusgeziffertePostenKreditoren]([WjId])");

			// The StringBuilder is returned unexecuted. Nothing here checks whether the indexes
			// already exist.
			return query;
		}
		#endregion

		#region BilanzGuv

		/// <summary>
		/// Builds the CREATE TABLE text for BilanzGuv as one line, since every fragment uses Append
		/// without a line break. Each fragment but the last ends with a comma, and the closing
		/// parenthesis comes only after Saldo. A new column must be added before that last
		/// fragment, with its own trailing comma. OrgId, OrgIdName, MandantId, WjId and Mandant are
		/// NOT NULL, so every insert must supply them. No primary key or foreign key is declared.
		/// </summary>
		private StringBuilder Create_Table_BilanzGuv()
		{
			StringBuilder query = new StringBuilder();
			query.Append("CREATE TABLE BilanzGuv (");
			query.Append("OrgId VARCHAR(100) NOT NULL,");
			query.Append("OrgIdName VARCHAR(100) NOT NULL,");
			query.Append("Exportdatum DATETIME,");
			query.Append("MandantId VARCHAR(100) NOT NULL,");
			query.Append("WjId VARCHAR(100) NOT NULL,");
			// Mandant is a BIGINT number kept alongside the VARCHAR MandantId. The procedure built
			// by Create_StoredProcedure_View_BilanzGuv filters on MandantId, not on this column.
			query.Append("Mandant BIGINT NOT NULL,");
			query.Append("Wirtschaftsjahr VARCHAR(255),");
			query.Append("WirtschaftsjahrAnfang DATE,");
			query.Append("WirtschaftsjahrEnde DATE,");
			query.Append("JahrAnfang BIGINT,");
			query.Append("JahrEnde BIGINT,");
			query.Append("Kontenrahmen VARCHAR(255),");
			query.Append("Versteuerung VARCHAR(255),");
			query.Append("Status VARCHAR(255),");
			query.Append("StandardBilanzSchema VARCHAR(255),");
			query.Append("Ebene0 VARCHAR(255),");
			// BilPos and BilPos_Text hold a position number and its text side by side.
			// Auswertungskreis follows the same pattern with a name and a matchcode.
			query.Append("BilPos BIGINT, ");
			query.Append("BilPos_Text VARCHAR(255), ");
			query.Append("Format VARCHAR(255), ");
			query.Append("Gliederung VARCHAR(255), ");
			query.Append("Auswertungskreis BIGINT, ");
			query.Append("AuswertungskreisName VARCHAR(255), ");
			query.Append("AuswertungskreisMatchcode VARCHAR(255), ");
			query.Append("Bezeichnung VARCHAR(255), ");
			// ReportValue and the closing columns AB, Soll, Haben and Saldo are FLOAT and store
			// approximate binary floating-point values.
			query.Append("ReportValue FLOAT, ");
			query.Append("Konto BIGINT,");
			query.Append("KontoBezeichnung VARCHAR(255), ");
			query.Append("KontoMatchcode VARCHAR(255), ");
			query.Append("AB FLOAT, ");
			query.Append("Soll FLOAT, ");
			query.Append("Haben FLOAT, ");
			query.Append("Saldo FLOAT)");
			return query;
		}

		#endregion

		#region Kost1_Bewegung

		/// <summary>
		/// Builds the CREATE TABLE text for Kost1Bewegung as one line of Append fragments, with a
		/// foreign key from KostId to StammKost1(KostId). SQL Server accepts that reference only if
		/// StammKost1 already exists and KostId there is its primary key or has a unique
		/// constraint. So StammKost1 must be created before this statement runs. The constraint
		/// name matches the Kost1Bewegung case of ForeignKeys_NOCHECK.
		/// </summary>
		private StringBuilder Create_Table_Kost1_Bewegung()
		{
			StringBuilder query = new StringBuilder();
			query.Append("CREATE TABLE Kost1Bewegung (");
			query.Append("OrgId VARCHAR(100) NOT NULL, ");
			query.Append("OrgIdName VARCHAR(100) NOT NULL,");
			query.Append("MandantId VARCHAR(100) NOT NULL,");
			// KostId is NOT NULL. With the constraint enabled, every row must point to an existing
			// StammKost1 row, which is why the NOCHECK step exists for bulk loading out of order.
			query.Append("KostId VARCHAR(100) NOT NULL,");
			query.Append("Mandant BIGINT NOT NULL,");
			query.Append("Exportdatum DATETIME,");
			query.Append("KstNr BIGINT,");
			query.Append("Bezeichnung VARCHAR(255),");
			query.Append("KstNr_Bezeichnung VARCHAR(255),");
			query.Append("Kostenart BIGINT,");
			query.Append("KostenartBezeichnung VARCHAR(255),");
			// The date columns are stored together with split numeric parts, such as
			// PeriodeDatum_Jahr and PeriodeDatum_Periode, or the Jahr, Monat and Tag of
			// BELEGDATUM. Nothing in this statement keeps those parts consistent with the date, so
			// whatever writes the rows must fill them together.
			query.Append("PeriodeDatum DATE,");
			query.Append("PeriodeDatum_Jahr BIGINT,");
			query.Append("PeriodeDatum_Periode BIGINT,");
			query.Append("BELEGDATUM DATE,");
			query.Append("FkBELEGDATUM DATE,");
			query.Append("BELEGDATUM_Jahr BIGINT,");
			query.Append("BELEGDATUM_Monat BIGINT,");
			query.Append("BELEGDATUM_Tag BIGINT,");
			query.Append("BELEGNR VARCHAR(255),");
			query.Append("BELEGNR2 VARCHAR(255),");
			query.Append("Konto BIGINT,");
			query.Append("KontoBezeichnung VARCHAR(255),");
			query.Append("KontoKlasse BIGINT,");
			// BUCHUNGSTEXT allows 1020 characters, longer than the 255 used for the other text
			// columns.
			query.Append("BUCHUNGSTEXT VARCHAR(1020),");
			// BETRAG is kept in several derived forms: Soll and Haben parts, a sign-swapped value,
			// an absolute value and a separate Vorzeichen of at most two characters. Each is its
			// own column filled by the writer.
			query.Append("BETRAG FLOAT,");
			query.Append("BETRAG_Soll FLOAT,");
			query.Append("BETRAG_Haben FLOAT,");
			query.Append("BETRAG_VzTausch FLOAT,");
			query.Append("BETRAG_ABS FLOAT,");
			query.Append("Vorzeichen VARCHAR(2),");
			// WjId is NOT NULL here too, but unlike KostId it has no foreign key in this
			// statement.
			query.Append("WjId VARCHAR(100) NOT NULL,");
			query.Append("Wirtschaftsjahr VARCHAR(255),");
			// The constraint is declared inline as the last item, and its closing parenthesis also
			// closes the column list. Anything added after it must go before these two
			// parentheses.
			query.Append("CONSTRAINT FK_Kost1Bewegung_KostId FOREIGN KEY ([KostId]) REFERENCES StammKost1([KostId]))");
			return query;
		}

		#endregion


	}


}
