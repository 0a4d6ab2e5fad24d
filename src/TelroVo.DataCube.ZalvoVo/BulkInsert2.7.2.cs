/*
 * Copies in-memory lists of records into SQL Server tables with SqlBulkCopy, using one method per
 * record type. Each method opens a connection through Sql_Helper from the class's server,
 * database, user and password fields, maps columns by identical source and target names, and
 * builds a DataTable whose columns are the record type's public instance properties found by
 * reflection. It then fills that table row by row and writes it to the server. Every method
 * reports its outcome as a bool instead of throwing, and every method empties the caller's list on
 * all paths, including failure. Only Insert_KontenblattSachkonten writes in chunks and can show a
 * message box; the three Salden methods send all rows in one write.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
	public partial class BulkInsert2
	{
		/// <summary>
		/// Every element of list must be a KontenblattSachkonten, because the foreach below casts
		/// each one. Any other IDataItem throws InvalidCastException, which the catch turns into
		/// false. tabellenname is used unchanged as the destination table.
		/// </summary>
		internal bool Insert_KontenblattSachkonten(List<IDataItem> list, string tabellenname)
		{
			try
			{
				// The using block disposes the connection on every exit, including the early
				// return and exceptions. erfolgreich reports whether the helper could open it.
				using (SqlConnection sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var erfolgreich))
				{
					// On a failed connection nothing is written and false is returned. The finally
					// block still clears list, so the caller loses the items in this case too.
					if (!erfolgreich)
					{
						ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
						return false;
					}
					using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
					{
						sqlBulkCopy.DestinationTableName = tabellenname;
						// The timeout comes from shared configuration and applies to each
						// WriteToServer call separately, not to the whole method.
						sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
						// Each source name must match a DataTable column, meaning a public
						// property of KontenblattSachkonten, and each target name must be a column
						// of the destination table. A mismatch makes WriteToServer throw, which
						// ends in the catch. Properties that have no mapping here are not copied.
						sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
						sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
						sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
						sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
						sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
						sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
						sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
						sqlBulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
						sqlBulkCopy.ColumnMappings.Add("BUCHUNGSSL", "BUCHUNGSSL");
						sqlBulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
						sqlBulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
						sqlBulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
						sqlBulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
						sqlBulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
						sqlBulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
						sqlBulkCopy.ColumnMappings.Add("BUCHSTEUERSL", "BUCHSTEUERSL");
						sqlBulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
						sqlBulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
						sqlBulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
						sqlBulkCopy.ColumnMappings.Add("BETRAG_SOLL", "BETRAG_SOLL");
						sqlBulkCopy.ColumnMappings.Add("BETRAG_HABEN", "BETRAG_HABEN");
						sqlBulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
						sqlBulkCopy.ColumnMappings.Add("ErsteZiffer_1", "ErsteZiffer_1");
						sqlBulkCopy.ColumnMappings.Add("ErsteZiffer_2", "ErsteZiffer_2");
						sqlBulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
						sqlBulkCopy.ColumnMappings.Add("HERKUNFT", "HERKUNFT");
						sqlBulkCopy.ColumnMappings.Add("HerkunftText", "HerkunftText");
						sqlBulkCopy.ColumnMappings.Add("KOST1", "KOST1");
						sqlBulkCopy.ColumnMappings.Add("KOST2", "KOST2");
						sqlBulkCopy.ColumnMappings.Add("KOSTMENGE", "KOSTMENGE");
						sqlBulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2");
						sqlBulkCopy.ColumnMappings.Add("Periode", "Periode");
						sqlBulkCopy.ColumnMappings.Add("ErfassungsDatum", "ErfassungsDatum");
						sqlBulkCopy.ColumnMappings.Add("ErfasstVon", "ErfasstVon");
						sqlBulkCopy.ColumnMappings.Add("AenderungsDatum", "AenderungsDatum");
						sqlBulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon");
						sqlBulkCopy.ColumnMappings.Add("FALLART_13b", "FALLART_13b");
						sqlBulkCopy.ColumnMappings.Add("BuchungsJahr", "BuchungsJahr");
						sqlBulkCopy.ColumnMappings.Add("BuchungsMonat", "BuchungsMonat");
						sqlBulkCopy.ColumnMappings.Add("JournalSeite", "JournalSeite");
						sqlBulkCopy.ColumnMappings.Add("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM");
						sqlBulkCopy.ColumnMappings.Add("WAEHRUNGSID", "WAEHRUNGSID");
						sqlBulkCopy.ColumnMappings.Add("WaehrungKuerzel", "WaehrungKuerzel");
						sqlBulkCopy.ColumnMappings.Add("WKURS", "WKURS");
						sqlBulkCopy.ColumnMappings.Add("TransaktionsBetrag", "TransaktionsBetrag");
						sqlBulkCopy.ColumnMappings.Add("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM");
						sqlBulkCopy.ColumnMappings.Add("LEISTUNGSDATUM", "LEISTUNGSDATUM");
						sqlBulkCopy.ColumnMappings.Add("BELEGLINK", "BELEGLINK");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD1", "BU_FREIESFELD1");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD2", "BU_FREIESFELD2");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD3", "BU_FREIESFELD3");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD4", "BU_FREIESFELD4");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD5", "BU_FREIESFELD5");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD6", "BU_FREIESFELD6");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD7", "BU_FREIESFELD7");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD8", "BU_FREIESFELD8");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD9", "BU_FREIESFELD9");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD10", "BU_FREIESFELD10");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD11", "BU_FREIESFELD11");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD12", "BU_FREIESFELD12");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD13", "BU_FREIESFELD13");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD14", "BU_FREIESFELD14");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD15", "BU_FREIESFELD15");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD16", "BU_FREIESFELD16");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD17", "BU_FREIESFELD17");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD18", "BU_FREIESFELD18");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD19", "BU_FREIESFELD19");
						sqlBulkCopy.ColumnMappings.Add("BU_FREIESFELD20", "BU_FREIESFELD20");
						sqlBulkCopy.ColumnMappings.Add("m_BuchungsId", "m_BuchungsId");
						sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
						sqlBulkCopy.ColumnMappings.Add("UktoKONTO", "UktoKONTO");
						sqlBulkCopy.ColumnMappings.Add("ABGESTIMMT", "ABGESTIMMT");
						// The table is built once and reused for every chunk; only its rows are
						// cleared between writes.
						DataTable dataTable = new DataTable(typeof(KontenblattSachkonten).Name);
						// Property order from reflection is used both for the columns and for each
						// row's values, so the two line up by index. Destination order does not
						// matter because the mappings match by name.
						PropertyInfo[] properties = typeof(KontenblattSachkonten).GetProperties(BindingFlags.Instance | BindingFlags.Public);
						foreach (PropertyInfo propertyInfo in properties)
						{
							// Columns added by name alone get DataColumn's default type, string.
							// Property values are therefore held as text in the table and
							// converted to the destination column types during the copy.
							dataTable.Columns.Add(propertyInfo.Name);
						}
						// num counts only the rows in the current chunk, not the total, and is
						// reset after each flush.
						long num = 0L;
						foreach (KontenblattSachkonten item in list)
						{
							// The array has one slot per property, in the same order as the
							// columns, so Rows.Add places each value under the column of the same
							// name.
							object[] array = new object[properties.Length];
							for (int j = 0; j < properties.Length; j++)
							{
								array[j] = properties[j].GetValue(item, null);
							}
							dataTable.Rows.Add(array);
							num++;
							// Flushing at 50,000 rows limits how many rows sit in memory at once.
							// For example, 120,000 items give writes of 50,000 and 50,000 inside
							// the loop, then 20,000 after it. With exactly 100,000 items, the
							// final write after the loop sends an empty table.
							if (num == 50000)
							{
								sqlBulkCopy.WriteToServer(dataTable);
								// Clear removes the rows but keeps the columns, so the next chunk
								// reuses the same schema without rebuilding it.
								dataTable.Clear();
								num = 0L;
							}
						}
						// The items are already copied into dataTable at this point, so clearing
						// list here frees them before the last write. The finally block clears the
						// list again on every path.
						list.Clear();
						// This sends the rows left over after the last full chunk. An empty input
						// list reaches this line with an empty table.
						sqlBulkCopy.WriteToServer(dataTable);
						dataTable.Clear();
						dataTable.Dispose();
					}
				}
			}
			catch (Exception ex2)
			{
				// The message box appears only when the on-premise flag is set; in all cases the
				// exception is logged and false is returned. Chunks that earlier WriteToServer
				// calls already sent are not undone here.
				if (Statics.ApplicationRunOnpremise)
				{
					MessageBox.Show(ex2.Message, "Insert_KontenblattSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				ErrorLogger.Log("Fehler: ", ex2);
				return false;
			}
			finally
			{
				// This runs after every return inside try and after the catch, so the caller's
				// list is always left empty.
				list.Clear();
			}
			// This is reached only when no exception occurred and the connection succeeded.
			return true;
		}

		/// <summary>
		/// Uses the same pattern as Insert_KontenblattSachkonten with three differences. Elements
		/// must be SaldenDebitoren, all rows go to the server in a single WriteToServer call with
		/// no chunking, and errors are only logged, with no message box.
		/// </summary>
		internal bool Insert_SaldenDebitoren(List<IDataItem> list, string tabellenname)
		{
			try
			{
				// As in the other methods, a failed connection logs, returns false and still
				// clears list in finally.
				using (SqlConnection sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var erfolgreich))
				{
					if (!erfolgreich)
					{
						ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
						return false;
					}
					using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
					{
						sqlBulkCopy.DestinationTableName = tabellenname;
						sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
						// This mapping set is repeated unchanged in Insert_SaldenKreditoren and
						// Insert_SaldenSachkonten. It covers the identifying columns, KONTO,
						// EbSaldo, EndSaldo and fourteen Soll/Haben pairs. A change to a column
						// name or column count has to be made in all three methods and in the
						// matching property of the record type.
						sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
						sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
						sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
						sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
						sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
						sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
						sqlBulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
						sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
						sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
						sqlBulkCopy.ColumnMappings.Add("Konto_Bezeichnung", "Konto_Bezeichnung");
						sqlBulkCopy.ColumnMappings.Add("EbSaldo", "EbSaldo");
						sqlBulkCopy.ColumnMappings.Add("JvkzSoll", "JvkzSoll");
						sqlBulkCopy.ColumnMappings.Add("JvkZHaben", "JvkZHaben");
						sqlBulkCopy.ColumnMappings.Add("EndSaldo", "EndSaldo");
						sqlBulkCopy.ColumnMappings.Add("KontenArt", "KontenArt");
						sqlBulkCopy.ColumnMappings.Add("Soll01", "Soll01");
						sqlBulkCopy.ColumnMappings.Add("Haben01", "Haben01");
						sqlBulkCopy.ColumnMappings.Add("Soll02", "Soll02");
						sqlBulkCopy.ColumnMappings.Add("Haben02", "Haben02");
						sqlBulkCopy.ColumnMappings.Add("Soll03", "Soll03");
						sqlBulkCopy.ColumnMappings.Add("Haben03", "Haben03");
						sqlBulkCopy.ColumnMappings.Add("Soll04", "Soll04");
						sqlBulkCopy.ColumnMappings.Add("Haben04", "Haben04");
						sqlBulkCopy.ColumnMappings.Add("Soll05", "Soll05");
						sqlBulkCopy.ColumnMappings.Add("Haben05", "Haben05");
						sqlBulkCopy.ColumnMappings.Add("Soll06", "Soll06");
						sqlBulkCopy.ColumnMappings.Add("Haben06", "Haben06");
						sqlBulkCopy.ColumnMappings.Add("Soll07", "Soll07");
						sqlBulkCopy.ColumnMappings.Add("Haben07", "Haben07");
						sqlBulkCopy.ColumnMappings.Add("Soll08", "Soll08");
						sqlBulkCopy.ColumnMappings.Add("Haben08", "Haben08");
						sqlBulkCopy.ColumnMappings.Add("Soll09", "Soll09");
						sqlBulkCopy.ColumnMappings.Add("Haben09", "Haben09");
						sqlBulkCopy.ColumnMappings.Add("Soll10", "Soll10");
						sqlBulkCopy.ColumnMappings.Add("Haben10", "Haben10");
						sqlBulkCopy.ColumnMappings.Add("Soll11", "Soll11");
						sqlBulkCopy.ColumnMappings.Add("Haben11", "Haben11");
						sqlBulkCopy.ColumnMappings.Add("Soll12", "Soll12");
						sqlBulkCopy.ColumnMappings.Add("Haben12", "Haben12");
						sqlBulkCopy.ColumnMappings.Add("Soll13", "Soll13");
						sqlBulkCopy.ColumnMappings.Add("Haben13", "Haben13");
						sqlBulkCopy.ColumnMappings.Add("Soll14", "Soll14");
						sqlBulkCopy.ColumnMappings.Add("Haben14", "Haben14");
						sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
						// Columns come from SaldenDebitoren's public properties, so any property
						// without a mapping above is present in the table but not sent.
						DataTable dataTable = new DataTable(typeof(SaldenDebitoren).Name);
						PropertyInfo[] properties = typeof(SaldenDebitoren).GetProperties(BindingFlags.Instance | BindingFlags.Public);
						foreach (PropertyInfo propertyInfo in properties)
						{
							dataTable.Columns.Add(propertyInfo.Name);
						}
						// An element of another type throws InvalidCastException here, which ends
						// in the catch, so nothing from this list is written.
						foreach (SaldenDebitoren item in list)
						{
							object[] array = new object[properties.Length];
							for (int j = 0; j < properties.Length; j++)
							{
								array[j] = properties[j].GetValue(item, null);
							}
							dataTable.Rows.Add(array);
						}
						// The whole input is now held in dataTable. Memory use grows with the list
						// size because there is no flush threshold.
						list.Clear();
						// One call sends every row. An empty list still reaches this call with an
						// empty table and returns true.
						sqlBulkCopy.WriteToServer(dataTable);
						dataTable.Clear();
						dataTable.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				// Unlike Insert_KontenblattSachkonten, no message box is shown here; the exception
				// is only logged before returning false.
				ErrorLogger.Log("Fehler: ", ex);
				return false;
			}
			finally
			{
				list.Clear();
			}
			return true;
		}

		/// <summary>
		/// This method is identical to Insert_SaldenDebitoren except that it uses the
		/// SaldenKreditoren type for the table schema, the property values and the element cast. It
		/// writes everything in one call and logs failures without a message box.
		/// </summary>
		internal bool Insert_SaldenKreditoren(List<IDataItem> list, string tabellenname)
		{
			try
			{
				using (SqlConnection sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var erfolgreich))
				{
					if (!erfolgreich)
					{
						ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
						return false;
					}
					using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
					{
						sqlBulkCopy.DestinationTableName = tabellenname;
						sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
						sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
						sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
						sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
						sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
						sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
						sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
						sqlBulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
						sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
						sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
						sqlBulkCopy.ColumnMappings.Add("Konto_Bezeichnung", "Konto_Bezeichnung");
						sqlBulkCopy.ColumnMappings.Add("EbSaldo", "EbSaldo");
						sqlBulkCopy.ColumnMappings.Add("JvkzSoll", "JvkzSoll");
						sqlBulkCopy.ColumnMappings.Add("JvkZHaben", "JvkZHaben");
						sqlBulkCopy.ColumnMappings.Add("EndSaldo", "EndSaldo");
						sqlBulkCopy.ColumnMappings.Add("KontenArt", "KontenArt");
						sqlBulkCopy.ColumnMappings.Add("Soll01", "Soll01");
						sqlBulkCopy.ColumnMappings.Add("Haben01", "Haben01");
						sqlBulkCopy.ColumnMappings.Add("Soll02", "Soll02");
						sqlBulkCopy.ColumnMappings.Add("Haben02", "Haben02");
						sqlBulkCopy.ColumnMappings.Add("Soll03", "Soll03");
						sqlBulkCopy.ColumnMappings.Add("Haben03", "Haben03");
						sqlBulkCopy.ColumnMappings.Add("Soll04", "Soll04");
						sqlBulkCopy.ColumnMappings.Add("Haben04", "Haben04");
						sqlBulkCopy.ColumnMappings.Add("Soll05", "Soll05");
						sqlBulkCopy.ColumnMappings.Add("Haben05", "Haben05");
						sqlBulkCopy.ColumnMappings.Add("Soll06", "Soll06");
						sqlBulkCopy.ColumnMappings.Add("Haben06", "Haben06");
						sqlBulkCopy.ColumnMappings.Add("Soll07", "Soll07");
						sqlBulkCopy.ColumnMappings.Add("Haben07", "Haben07");
						sqlBulkCopy.ColumnMappings.Add("Soll08", "Soll08");
						sqlBulkCopy.ColumnMappings.Add("Haben08", "Haben08");
						sqlBulkCopy.ColumnMappings.Add("Soll09", "Soll09");
						sqlBulkCopy.ColumnMappings.Add("Haben09", "Haben09");
						sqlBulkCopy.ColumnMappings.Add("Soll10", "Soll10");
						sqlBulkCopy.ColumnMappings.Add("Haben10", "Haben10");
						sqlBulkCopy.ColumnMappings.Add("Soll11", "Soll11");
						sqlBulkCopy.ColumnMappings.Add("Haben11", "Haben11");
						sqlBulkCopy.ColumnMappings.Add("Soll12", "Soll12");
						sqlBulkCopy.ColumnMappings.Add("Haben12", "Haben12");
						sqlBulkCopy.ColumnMappings.Add("Soll13", "Soll13");
						sqlBulkCopy.ColumnMappings.Add("Haben13", "Haben13");
						sqlBulkCopy.ColumnMappings.Add("Soll14", "Soll14");
						sqlBulkCopy.ColumnMappings.Add("Haben14", "Haben14");
						sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
						// The table name and columns come from SaldenKreditoren, so its public
						// properties must cover every source name mapped above.
						DataTable dataTable = new DataTable(typeof(SaldenKreditoren).Name);
						PropertyInfo[] properties = typeof(SaldenKreditoren).GetProperties(BindingFlags.Instance | BindingFlags.Public);
						foreach (PropertyInfo propertyInfo in properties)
						{
							dataTable.Columns.Add(propertyInfo.Name);
						}
						// Each element must be a SaldenKreditoren; a mismatch throws here and the
						// method returns false from the catch.
						foreach (SaldenKreditoren item in list)
						{
							object[] array = new object[properties.Length];
							for (int j = 0; j < properties.Length; j++)
							{
								array[j] = properties[j].GetValue(item, null);
							}
							dataTable.Rows.Add(array);
						}
						list.Clear();
						// A single write with no chunking, as in the Debitoren method; the list
						// was already cleared on the line before.
						sqlBulkCopy.WriteToServer(dataTable);
						dataTable.Clear();
						dataTable.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				// Connection and write errors both end here with false, and the finally block then
				// empties list.
				ErrorLogger.Log("Fehler: ", ex);
				return false;
			}
			finally
			{
				list.Clear();
			}
			return true;
		}

		/// <summary>
		/// This method is identical to the other two Salden methods, with SaldenSachkonten as the
		/// record type. The result is false on a failed connection or any exception, true
		/// otherwise, and the list is empty afterwards in both cases.
		/// </summary>
		internal bool Insert_SaldenSachkonten(List<IDataItem> list, string tabellenname)
		{
			try
			{
				using (SqlConnection sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var erfolgreich))
				{
					if (!erfolgreich)
					{
						ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
						return false;
					}
					using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
					{
						sqlBulkCopy.DestinationTableName = tabellenname;
						sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
						sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
						sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
						sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
						sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
						sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
						sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
						sqlBulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
						sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
						sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
						sqlBulkCopy.ColumnMappings.Add("Konto_Bezeichnung", "Konto_Bezeichnung");
						sqlBulkCopy.ColumnMappings.Add("EbSaldo", "EbSaldo");
						sqlBulkCopy.ColumnMappings.Add("JvkzSoll", "JvkzSoll");
						sqlBulkCopy.ColumnMappings.Add("JvkZHaben", "JvkZHaben");
						sqlBulkCopy.ColumnMappings.Add("EndSaldo", "EndSaldo");
						sqlBulkCopy.ColumnMappings.Add("KontenArt", "KontenArt");
						sqlBulkCopy.ColumnMappings.Add("Soll01", "Soll01");
						sqlBulkCopy.ColumnMappings.Add("Haben01", "Haben01");
						sqlBulkCopy.ColumnMappings.Add("Soll02", "Soll02");
						sqlBulkCopy.ColumnMappings.Add("Haben02", "Haben02");
						sqlBulkCopy.ColumnMappings.Add("Soll03", "Soll03");
						sqlBulkCopy.ColumnMappings.Add("Haben03", "Haben03");
						sqlBulkCopy.ColumnMappings.Add("Soll04", "Soll04");
						sqlBulkCopy.ColumnMappings.Add("Haben04", "Haben04");
						sqlBulkCopy.ColumnMappings.Add("Soll05", "Soll05");
						sqlBulkCopy.ColumnMappings.Add("Haben05", "Haben05");
						sqlBulkCopy.ColumnMappings.Add("Soll06", "Soll06");
						sqlBulkCopy.ColumnMappings.Add("Haben06", "Haben06");
						sqlBulkCopy.ColumnMappings.Add("Soll07", "Soll07");
						sqlBulkCopy.ColumnMappings.Add("Haben07", "Haben07");
						sqlBulkCopy.ColumnMappings.Add("Soll08", "Soll08");
						sqlBulkCopy.ColumnMappings.Add("Haben08", "Haben08");
						sqlBulkCopy.ColumnMappings.Add("Soll09", "Soll09");
						sqlBulkCopy.ColumnMappings.Add("Haben09", "Haben09");
						sqlBulkCopy.ColumnMappings.Add("Soll10", "Soll10");
						sqlBulkCopy.ColumnMappings.Add("Haben10", "Haben10");
						sqlBulkCopy.ColumnMappings.Add("Soll11", "Soll11");
						sqlBulkCopy.ColumnMappings.Add("Haben11", "Haben11");
						sqlBulkCopy.ColumnMappings.Add("Soll12", "Soll12");
						sqlBulkCopy.ColumnMappings.Add("Haben12", "Haben12");
						sqlBulkCopy.ColumnMappings.Add("Soll13", "Soll13");
						sqlBulkCopy.ColumnMappings.Add("Haben13", "Haben13");
						sqlBulkCopy.ColumnMappings.Add("Soll14", "Soll14");
						sqlBulkCopy.ColumnMappings.Add("Haben14", "Haben14");
						sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
						// The table schema comes from SaldenSachkonten's public properties, so
						// each mapped source name needs a property of that name.
						DataTable dataTable = new DataTable(typeof(SaldenSachkonten).Name);
						PropertyInfo[] properties = typeof(SaldenSachkonten).GetProperties(BindingFlags.Instance | BindingFlags.Public);
						foreach (PropertyInfo propertyInfo in properties)
						{
							dataTable.Columns.Add(propertyInfo.Name);
						}
						// Each element must be a SaldenSachkonten; any other IDataItem throws
						// InvalidCastException and the method returns false.
						foreach (SaldenSachkonten item in list)
						{
							object[] array = new object[properties.Length];
							for (int j = 0; j < properties.Length; j++)
							{
								array[j] = properties[j].GetValue(item, null);
							}
							dataTable.Rows.Add(array);
						}
						list.Clear();
						// All rows are sent in one call. A failure here leaves the destination
						// without any of this list's rows, because the whole table goes in this
						// single call.
						sqlBulkCopy.WriteToServer(dataTable);
						dataTable.Clear();
						dataTable.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Log("Fehler: ", ex);
				return false;
			}
			finally
			{
				// This clears the list whatever the outcome. Callers must not expect to retry with
				// the same list after a false result.
				list.Clear();
			}
			return true;
		}
	}
}
