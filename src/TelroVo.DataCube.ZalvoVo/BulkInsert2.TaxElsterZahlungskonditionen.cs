/*
 * Copies lists of TaxElster or Zahlungskonditionen items into a SQL Server table with SqlBulkCopy.
 * Each insert method opens its own connection and maps destination columns by the same name. It
 * then builds a DataTable from the item type's public instance properties, one row per item, and
 * passes it to WriteToServerWithStringLengthHandling. Before inserting, Zahlungskonditionen checks
 * whether the table already holds rows for the first item's OrgIdName and, if so, skips the
 * insert. Both methods log errors instead of throwing, return false on failure and leave the
 * caller's list empty in every outcome.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
	// Bulk-Insert-Hilfsklasse für DataCube.
	//
	// Jede Insert_<Typ>()-Methode holt sich die Property-Liste der Zieltyp-Klasse
	// (TaxElster, Zahlungskonditionen) per Reflection, baut daraus eine DataTable und
	// schickt sie via SqlBulkCopy nach SQL-Server.
	public partial class BulkInsert2
	{
		private static readonly DateTime DefaultNullDate = new DateTime(1899, 12, 30);
		/// <summary>
		/// The caches are static, so all instances and threads share them; each is paired with its
		/// own lock object, which any access to it should hold.
		/// </summary>
		private static readonly Dictionary<string, Dictionary<string, int>> StringColumnLengthCache = new Dictionary<string, Dictionary<string, int>>();
		private static readonly object StringColumnLengthCacheLock = new object();
		private static readonly Dictionary<string, HashSet<string>> NullableDateColumnCache = new Dictionary<string, HashSet<string>>();
		private static readonly object NullableDateColumnCacheLock = new object();

		/// <summary>
		/// Returns true after a completed write and false on a failed connection or any exception.
		/// Every item in the list must be a TaxElster, because the loop below casts each one.
		/// </summary>
		internal bool Insert_TaxElster(List<IDataItem> list, string tabellenname)
		{
			try
			{
				bool verbunden;
				// When verbunden comes back false, the method logs and returns false, and the
				// using block still disposes the connection object.
				using (SqlConnection verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out verbunden))
				{
					if (!verbunden)
					{
						ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
						return false;
					}
					using (SqlBulkCopy bulkCopy = new SqlBulkCopy(verbindung))
					{
						bulkCopy.DestinationTableName = tabellenname;
						bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
						// Mappings match names, so each source name must exist as a property on
						// TaxElster, or the write throws and the method returns false. Properties
						// left unmapped are not sent.
						bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
						bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
						bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
						bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
						bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
						bulkCopy.ColumnMappings.Add("AuftragStatus", "AuftragStatus");
						bulkCopy.ColumnMappings.Add("AuftragStatusBezeichnung", "AuftragStatusBezeichnung");
						bulkCopy.ColumnMappings.Add("ProjektNr", "ProjektNr");
						bulkCopy.ColumnMappings.Add("ProjektBezeichnung", "ProjektBezeichnung");
						bulkCopy.ColumnMappings.Add("Name1", "Name1");
						bulkCopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
						bulkCopy.ColumnMappings.Add("Auftragsname", "Auftragsname");
						bulkCopy.ColumnMappings.Add("AuftragsDatum", "AuftragsDatum");
						bulkCopy.ColumnMappings.Add("AuftragsDatum_Jahr", "AuftragsDatum_Jahr");
						bulkCopy.ColumnMappings.Add("AuftragsDatum_Monat", "AuftragsDatum_Monat");
						bulkCopy.ColumnMappings.Add("AuftragsDatum_Tag", "AuftragsDatum_Tag");
						bulkCopy.ColumnMappings.Add("ZeitraumValue", "ZeitraumValue");
						bulkCopy.ColumnMappings.Add("Zeitraum", "Zeitraum");
						bulkCopy.ColumnMappings.Add("Zeitraum_Jahr", "Zeitraum_Jahr");
						bulkCopy.ColumnMappings.Add("Zeitraum_Monat", "Zeitraum_Monat");
						bulkCopy.ColumnMappings.Add("Zeitraum_Tag", "Zeitraum_Tag");
						bulkCopy.ColumnMappings.Add("UnterfallArt", "UnterfallArt");
						bulkCopy.ColumnMappings.Add("UnterfallArtBezeichnung", "UnterfallArtBezeichnung");
						bulkCopy.ColumnMappings.Add("Gesamtbetrag", "Gesamtbetrag");
						bulkCopy.ColumnMappings.Add("Transferticket", "Transferticket");
						bulkCopy.ColumnMappings.Add("Betreff", "Betreff");
						bulkCopy.ColumnMappings.Add("GeaendertAm", "GeaendertAm");
						bulkCopy.ColumnMappings.Add("GeaendertAm_Jahr", "GeaendertAm_Jahr");
						bulkCopy.ColumnMappings.Add("GeaendertAm_Monat", "GeaendertAm_Monat");
						bulkCopy.ColumnMappings.Add("GeaendertAm_Tag", "GeaendertAm_Tag");
						bulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon");
						bulkCopy.ColumnMappings.Add("DatenuebermittlungAm", "DatenuebermittlungAm");
						bulkCopy.ColumnMappings.Add("DatenuebermittlungAm_Jahr", "DatenuebermittlungAm_Jahr");
						bulkCopy.ColumnMappings.Add("DatenuebermittlungAm_Monat", "DatenuebermittlungAm_Monat");
						bulkCopy.ColumnMappings.Add("DatenuebermittlungAm_Tag", "DatenuebermittlungAm_Tag");
						bulkCopy.ColumnMappings.Add("ArchiviertAm", "ArchiviertAm");
						bulkCopy.ColumnMappings.Add("ArchiviertAm_Jahr", "ArchiviertAm_Jahr");
						bulkCopy.ColumnMappings.Add("ArchiviertAm_Monat", "ArchiviertAm_Monat");
						bulkCopy.ColumnMappings.Add("ArchiviertAm_Tag", "ArchiviertAm_Tag");

						DataTable tabelle = new DataTable(typeof(TaxElster).Name);
						// The same property array defines both the column order and the value
						// order, so index i in werte always lands in the column made from
						// eigenschaften[i].
						PropertyInfo[] eigenschaften = typeof(TaxElster).GetProperties(BindingFlags.Instance | BindingFlags.Public);
						foreach (PropertyInfo eigenschaft in eigenschaften)
						{
							// Adding a column by name alone gives it the default string type, so
							// the row values are held as strings until the bulk copy converts
							// them.
							tabelle.Columns.Add(eigenschaft.Name);
						}
						foreach (TaxElster eintrag in list)
						{
							object[] werte = new object[eigenschaften.Length];
							for (int i = 0; i < eigenschaften.Length; i++)
							{
								werte[i] = eigenschaften[i].GetValue(eintrag, null);
							}
							tabelle.Rows.Add(werte);
						}
						// Emptying the list before the write drops the caller's references while
						// the table holds the data; the finally block clears it again for the
						// error paths.
						list.Clear();
						WriteToServerWithStringLengthHandling(verbindung, bulkCopy, tabelle);
						tabelle.Clear();
						tabelle.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				// The dialog appears only on-premise; otherwise the error is logged and nothing
				// else.
				if (Statics.ApplicationRunOnpremise)
				{
					MessageBox.Show(ex.Message, "Insert_TaxElster", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				ErrorLogger.Log("Fehler: ", ex);
				return false;
			}
			finally
			{
				// This runs on every exit, including the early return false and exceptions, so the
				// caller never gets its items back.
				list.Clear();
			}
			return true;
		}

		internal bool Insert_Zahlungskonditionen(List<IDataItem> list, string tabellenname)
		{
			try
			{
				bool verbunden;
				using (SqlConnection verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out verbunden))
				{
					if (!verbunden)
					{
						ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
						return false;
					}

					// Bereits vorhandene Daten derselben Organisation werden nicht erneut eingefügt
					string orgIdName = null;
					// Only the first Zahlungskonditionen item supplies orgIdName; other item types
					// are skipped here, but the Cast further down throws on them.
					foreach (IDataItem eintrag in list)
					{
						Zahlungskonditionen kondition = eintrag as Zahlungskonditionen;
						if (kondition != null)
						{
							orgIdName = kondition.OrgIdName;
							break;
						}
					}
					// With no matching item, or a null or empty OrgIdName, the duplicate check is
					// skipped and every item is inserted.
					if (!string.IsNullOrEmpty(orgIdName))
					{
						// The table name is quoted through QuoteTableName, while the organisation
						// name goes in as a parameter rather than into the SQL text.
						using (SqlCommand befehl = new SqlCommand("SELECT COUNT(*) FROM " + QuoteTableName(tabellenname) + " WHERE OrgIdName = @OrgIdName", verbindung))
						{
							befehl.Parameters.AddWithValue("@OrgIdName", orgIdName);
							// If one or more rows exist, the method reports success without
							// inserting anything. Items in the same list with a different
							// OrgIdName are dropped too, because the finally block clears the
							// list.
							int anzahl = (int)befehl.ExecuteScalar();
							if (anzahl > 0)
							{
								return true;
							}
						}
					}

					using (SqlBulkCopy bulkCopy = new SqlBulkCopy(verbindung))
					{
						bulkCopy.DestinationTableName = tabellenname;
						bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
						bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
						bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
						bulkCopy.ColumnMappings.Add("ZkId", "ZkId");
						bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
						bulkCopy.ColumnMappings.Add("Nummer", "Nummer");
						bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
						bulkCopy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
						bulkCopy.ColumnMappings.Add("NettoTage", "NettoTage");
						bulkCopy.ColumnMappings.Add("SkontoProzent1", "SkontoProzent1");
						bulkCopy.ColumnMappings.Add("SkontoProzent2", "SkontoProzent2");
						bulkCopy.ColumnMappings.Add("SkontoProzent3", "SkontoProzent3");
						bulkCopy.ColumnMappings.Add("SkontoTage1", "SkontoTage1");
						bulkCopy.ColumnMappings.Add("SkontoTage2", "SkontoTage2");
						bulkCopy.ColumnMappings.Add("SkontoTage3", "SkontoTage3");
						bulkCopy.ColumnMappings.Add("SkontoNettoFix", "SkontoNettoFix");

						DataTable tabelle = new DataTable(typeof(Zahlungskonditionen).Name);
						PropertyInfo[] eigenschaften = typeof(Zahlungskonditionen).GetProperties(BindingFlags.Instance | BindingFlags.Public);
						foreach (PropertyInfo eigenschaft in eigenschaften)
						{
							tabelle.Columns.Add(eigenschaft.Name);
						}
						// Cast throws InvalidCastException on any item that is not a
						// Zahlungskonditionen; the catch turns that into false.
						foreach (Zahlungskonditionen eintrag in list.Cast<Zahlungskonditionen>())
						{
							object[] werte = new object[eigenschaften.Length];
							for (int i = 0; i < eigenschaften.Length; i++)
							{
								werte[i] = eigenschaften[i].GetValue(eintrag, null);
							}
							tabelle.Rows.Add(werte);
						}
						list.Clear();
						WriteToServerWithStringLengthHandling(verbindung, bulkCopy, tabelle);
						tabelle.Clear();
						tabelle.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				if (Statics.ApplicationRunOnpremise)
				{
					MessageBox.Show(ex.Message, "Insert_Zahlungskonditionen", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				ErrorLogger.Log("Fehler: ", ex);
				return false;
			}
			finally
			{
				list.Clear();
			}
			return true;
		}

		// Tabellenname als SQL-Bezeichner quotieren (auch mehrteilige Namen wie Schema.Tabelle)
		private static string QuoteTableName(string tabellenname)
		{
			// A fresh builder is used here only for QuoteIdentifier, which needs no connection.
			SqlCommandBuilder builder = new SqlCommandBuilder();
			// The name is split at each dot, existing brackets are trimmed from each part, and the
			// part is quoted again. For example, "dbo.[Konditionen]" becomes
			// "[dbo].[Konditionen]", and "Tab" becomes "[Tab]".
			return string.Join(".", tabellenname.Split('.').Select(teil => builder.QuoteIdentifier(teil.Trim('[', ']'))));
		}
	}

}
