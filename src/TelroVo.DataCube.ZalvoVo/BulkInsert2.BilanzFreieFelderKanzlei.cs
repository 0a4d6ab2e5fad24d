/*
 * Bulk-loads lists of exported records into SQL Server tables, with one method for each record
 * type: Report_Bilanz, FreieFelderMandant, FreiefelderStamm, KanzleiLeistungen, KanzleiMitarbeiter
 * and KanzleiRab. Each method gets a connection from Sql_Helper and sets up a SqlBulkCopy with
 * fixed name-to-name column mappings. It then turns the record type's public properties into the
 * columns of a DataTable, fills one row per list item and hands the table to
 * WriteToServerWithStringLengthHandling. The last three methods flush the table every
 * BulkInsertBatchSize rows and write the remainder at the end, while the first three write
 * everything in one call. Every method returns false on a failed connection or a caught exception,
 * and each clears the caller's list in its finally block.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        #region INSERT

        /// <summary>
        /// Writes all items as Report_Bilanz rows to tabellenname in one bulk copy. Errors are
        /// logged, not rethrown, and the method returns false. The list is always
        /// empty afterwards.
        /// </summary>
        internal bool Insert_BilanzGuv(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // The helper reports success through ok rather than by throwing. The using block
                // disposes the connection on every path, including the early return below.
                using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var ok) as SqlConnection)
                {
                    if (!ok)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // Returning here still runs the finally block, so the caller's list is
                        // cleared even though nothing was written.
                        return false;
                    }
                    using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(connection))
                    {
                        // The destination table name is taken unchanged from the caller, so the
                        // same record type can be loaded into different tables.
                        sqlBulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is measured in seconds, and a value of 0 lets the copy
                        // run without a time limit.
                        sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Mappings pair columns by name on both sides. Once any mapping is added,
                        // SqlBulkCopy copies only mapped columns, so a public Report_Bilanz
                        // property with no mapping here is built into the DataTable but never
                        // sent. A mapped name that is missing from the DataTable or the
                        // destination makes the write throw, and the catch then returns false.
                        sqlBulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
                        sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrEnde", "WirtschaftsjahrEnde");
                        sqlBulkCopy.ColumnMappings.Add("JahrAnfang", "JahrAnfang");
                        sqlBulkCopy.ColumnMappings.Add("JahrEnde", "JahrEnde");
                        sqlBulkCopy.ColumnMappings.Add("Kontenrahmen", "Kontenrahmen");
                        sqlBulkCopy.ColumnMappings.Add("Versteuerung", "Versteuerung");
                        sqlBulkCopy.ColumnMappings.Add("Status", "Status");
                        sqlBulkCopy.ColumnMappings.Add("StandardBilanzSchema", "StandardBilanzSchema");
                        sqlBulkCopy.ColumnMappings.Add("Ebene0", "Ebene0");
                        sqlBulkCopy.ColumnMappings.Add("BilPos", "BilPos");
                        sqlBulkCopy.ColumnMappings.Add("BilPos_Text", "BilPos_Text");
                        sqlBulkCopy.ColumnMappings.Add("Format", "Format");
                        sqlBulkCopy.ColumnMappings.Add("Gliederung", "Gliederung");
                        sqlBulkCopy.ColumnMappings.Add("Auswertungskreis", "Auswertungskreis");
                        sqlBulkCopy.ColumnMappings.Add("AuswertungskreisName", "AuswertungskreisName");
                        sqlBulkCopy.ColumnMappings.Add("AuswertungskreisMatchcode", "AuswertungskreisMatchcode");
                        sqlBulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("ReportValue", "ReportValue");
                        sqlBulkCopy.ColumnMappings.Add("Konto", "Konto");
                        sqlBulkCopy.ColumnMappings.Add("KontoBezeichnung", "KontoBezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("KontoMatchcode", "KontoMatchcode");
                        sqlBulkCopy.ColumnMappings.Add("AB", "AB");
                        sqlBulkCopy.ColumnMappings.Add("Soll", "Soll");
                        sqlBulkCopy.ColumnMappings.Add("Haben", "Haben");
                        sqlBulkCopy.ColumnMappings.Add("Saldo", "Saldo");

                        // The columns follow the property order that reflection returns, and each
                        // row below is filled by position in that same order. This keeps values
                        // aligned with their columns without looking them up by name.
                        DataTable dataTable = new DataTable(typeof(Report_Bilanz).Name);
                        PropertyInfo[] properties = typeof(Report_Bilanz).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo propertyInfo in properties)
                        {
                            // A column added by name only gets the default DataType of string, so
                            // values are held in string form. Conversion to the destination column
                            // types is left to the bulk copy.
                            dataTable.Columns.Add(propertyInfo.Name);
                        }

                        // The foreach casts each IDataItem to Report_Bilanz. An item of any other
                        // type throws InvalidCastException, which the catch turns into a false
                        // result. An empty list yields a table with columns and no rows, and that
                        // table is still written.
                        foreach (Report_Bilanz rza in list)
                        {
                            // A fresh array is created for each item, and Rows.Add reads its
                            // values into the new row in column order.
                            var values = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                values[i] = properties[i].GetValue(rza, null);
                            }
                            dataTable.Rows.Add(values);
                        }
                        // By this point every value sits in the DataTable, so the list can be
                        // emptied before the write. The finally block clears it again to cover the
                        // error and early-return paths.
                        list.Clear();


                        // The helper receives the connection, the configured bulk copy and the
                        // filled table. Any exception that escapes it is caught below and yields
                        // false.
                        this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                        // These cleanup lines run only when the write returns normally. If it
                        // throws, they are skipped and the table is left to the garbage collector.
                        dataTable.Clear();
                        dataTable.Dispose();
                        dataTable = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike the other five methods, this one only logs and shows no message box, even
                // when Statics.ApplicationRunOnpremise is set.
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs after every return above, so the list is empty whether the method returns
                // true or false.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Loads FreieFelderMandant items with the same single-write flow as Insert_BilanzGuv,
        /// using eight mapped columns. On failure it also shows a message box when the application
        /// runs on-premise.
        /// </summary>
        internal bool Insert_FreieFelderMandant(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var ok) as SqlConnection)
                {
                    if (!ok)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(connection))
                    {
                        sqlBulkCopy.DestinationTableName = tabellenname;
                        sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Mapping order need not match the DataTable's column order, because each
                        // mapping pairs its columns by name.
                        sqlBulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        sqlBulkCopy.ColumnMappings.Add("ID", "ID");
                        sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        sqlBulkCopy.ColumnMappings.Add("FF", "FF");
                        sqlBulkCopy.ColumnMappings.Add("Wert", "Wert");

                        DataTable dataTable = new DataTable(typeof(FreieFelderMandant).Name);
                        PropertyInfo[] properties = typeof(FreieFelderMandant).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }

                        // The cast to FreieFelderMandant throws for an item of another type; the
                        // catch then reports the error and returns false.
                        foreach (FreieFelderMandant rza in list)
                        {
                            var values = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                values[i] = properties[i].GetValue(rza, null);
                            }
                            dataTable.Rows.Add(values);
                        }
                        // The list is emptied before the write and again in finally, so it ends up
                        // empty on every path.
                        list.Clear();

                        // Everything goes to the server in this single call; no batching happens
                        // here.
                        this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                        dataTable = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // MessageBox.Show is modal, so in an on-premise run the method waits until the
                // user dismisses the box, and the error is logged only after that.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_FreieFelderMandant", MessageBoxButtons.OK, MessageBoxIcon.Hand);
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
        /// <summary>
        /// Loads FreiefelderStamm items with the same single-write flow, mapping only five columns,
        /// and writes the whole list at once.
        /// </summary>
        internal bool Insert_FreieFelderStamm(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var ok) as SqlConnection)
                {
                    if (!ok)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(connection))
                    {
                        sqlBulkCopy.DestinationTableName = tabellenname;
                        sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        sqlBulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sqlBulkCopy.ColumnMappings.Add("ID", "ID");
                        sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sqlBulkCopy.ColumnMappings.Add("FF", "FF");

                        // The DataTable name only labels the in-memory table and has no effect on
                        // DestinationTableName.
                        DataTable dataTable = new DataTable(typeof(FreiefelderStamm).Name);
                        PropertyInfo[] properties = typeof(FreiefelderStamm).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }

                        // Each item must be castable to FreiefelderStamm. Otherwise the loop
                        // throws, no write happens and the method returns false.
                        foreach (FreiefelderStamm rza in list)
                        {
                            var values = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                values[i] = properties[i].GetValue(rza, null);
                            }
                            dataTable.Rows.Add(values);
                        }
                        list.Clear();

                        // Any public FreiefelderStamm property beyond the five mapped names is
                        // carried in the table but not copied.
                        this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                        dataTable = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // Message box and log use the same exception, so an on-premise user sees
                // ex.Message while the log receives the full exception object.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_FreieFelderStamm", MessageBoxButtons.OK, MessageBoxIcon.Hand);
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
        /// <summary>
        /// Loads KanzleiLeistungen items in batches. With a positive BulkInsertBatchSize, the
        /// DataTable never holds more than that many rows before it is written.
        /// </summary>
        internal bool Insert_KanzLeistungen(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var ok) as SqlConnection)
                {
                    if (!ok)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    // One SqlBulkCopy serves every batch, so its table name, timeout and fifty
                    // mappings are set only once.
                    using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(connection))
                    {
                        sqlBulkCopy.DestinationTableName = tabellenname;
                        sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        sqlBulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        sqlBulkCopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sqlBulkCopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        sqlBulkCopy.ColumnMappings.Add("Name1", "Name1");
                        sqlBulkCopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterNr", "MitarbeiterNr");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterId", "MitarbeiterId");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterName", "MitarbeiterName");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterNachname", "MitarbeiterNachname");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterVorname", "MitarbeiterVorname");
                        sqlBulkCopy.ColumnMappings.Add("Nr_MitarbeiterNachname", "Nr_MitarbeiterNachname");
                        sqlBulkCopy.ColumnMappings.Add("Auftrag", "Auftrag");
                        sqlBulkCopy.ColumnMappings.Add("Auftragsbezeichnung", "Auftragsbezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("Nr_Auftragsbezeichnung", "Nr_Auftragsbezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
                        sqlBulkCopy.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("Nr_Taetigkeitsbezeichnung", "Nr_Taetigkeitsbezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("LfdNr", "LfdNr");
                        sqlBulkCopy.ColumnMappings.Add("Art", "Art");
                        sqlBulkCopy.ColumnMappings.Add("Status", "Status");
                        sqlBulkCopy.ColumnMappings.Add("LeDatum", "LeDatum");
                        sqlBulkCopy.ColumnMappings.Add("LeDatum_Jahr", "LeDatum_Jahr");
                        sqlBulkCopy.ColumnMappings.Add("LeDatum_Monat", "LeDatum_Monat");
                        sqlBulkCopy.ColumnMappings.Add("LeDatum_Tag", "LeDatum_Tag");
                        sqlBulkCopy.ColumnMappings.Add("Fakturierzeitraum", "Fakturierzeitraum");
                        sqlBulkCopy.ColumnMappings.Add("FakturierzeitraumPeriode", "FakturierzeitraumPeriode");
                        sqlBulkCopy.ColumnMappings.Add("FakturierzeitraumJahr", "FakturierzeitraumJahr");
                        sqlBulkCopy.ColumnMappings.Add("Vorgangszeitraum", "Vorgangszeitraum");
                        sqlBulkCopy.ColumnMappings.Add("VorgangszeitraumPeriode", "VorgangszeitraumPeriode");
                        sqlBulkCopy.ColumnMappings.Add("VorgangszeitraumJahr", "VorgangszeitraumJahr");
                        sqlBulkCopy.ColumnMappings.Add("Stunden", "Stunden");
                        sqlBulkCopy.ColumnMappings.Add("KostenIntern", "KostenIntern");
                        sqlBulkCopy.ColumnMappings.Add("KostenExtern", "KostenExtern");
                        sqlBulkCopy.ColumnMappings.Add("Kost1", "Kost1");
                        sqlBulkCopy.ColumnMappings.Add("Kost1Bezeichnung", "Kost1Bezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("UnterTaetigkeit", "UnterTaetigkeit");
                        sqlBulkCopy.ColumnMappings.Add("UnterTaetigkeitsBezeichnung", "UnterTaetigkeitsBezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("HauptansprechpartnerNummer", "HauptansprechpartnerNummer");
                        sqlBulkCopy.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
                        sqlBulkCopy.ColumnMappings.Add("ZustApNummer", "ZustApNummer");
                        sqlBulkCopy.ColumnMappings.Add("ZustAp", "ZustAp");
                        sqlBulkCopy.ColumnMappings.Add("LeVon", "LeVon");
                        sqlBulkCopy.ColumnMappings.Add("LeBis", "LeBis");
                        sqlBulkCopy.ColumnMappings.Add("RechNummer", "RechNummer");
                        sqlBulkCopy.ColumnMappings.Add("RechDatum", "RechDatum");
                        sqlBulkCopy.ColumnMappings.Add("JahrRgDatum", "JahrRgDatum");

                        DataTable dataTable = new DataTable(typeof(KanzleiLeistungen).Name);
                        PropertyInfo[] properties = typeof(KanzleiLeistungen).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        // counter counts the rows added since the last flush, not the total,
                        // because it is reset to 0 after each batch.
                        var counter = 0;
                        foreach (KanzleiLeistungen rza in list)
                        {
                            var values = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                values[i] = properties[i].GetValue(rza, null);
                            }
                            dataTable.Rows.Add(values);
                            counter = counter + 1;
                            // Suppose BulkInsertBatchSize is 1000 and there are 2500 items.
                            // Batches are written after the 1000th and 2000th rows, and the
                            // remaining 500 rows go out in the write after the loop. With exactly
                            // 2000 items, that final write receives a table with no rows. A value
                            // of zero or below never matches, so every row waits for the final
                            // write.
                            if (counter == BulkInsertBatchSize)
                            {
                                this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                                // Clear removes the rows but keeps the columns, so the same schema
                                // and the same bulk copy with its mappings serve the next batch.
                                dataTable.Clear();
                                counter = 0;
                            }
                        }

                        // This code opens no transaction around the batches. If the final write
                        // throws, the method returns false even though earlier batches were
                        // already passed to the helper.
                        list.Clear();

                        // Writes the rows left over since the last flush, which is the whole list
                        // when the item count is below BulkInsertBatchSize.
                        this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                        dataTable = null;
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // The caption names this method so the message box shows which loader failed.
                    MessageBox.Show(ex.Message, "Insert_KanzLeistungen", MessageBoxButtons.OK, MessageBoxIcon.Hand);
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
        /// <summary>
        /// Uses the same batched flow as Insert_KanzLeistungen for KanzleiMitarbeiter records, with
        /// eighteen mapped columns.
        /// </summary>
        internal bool Insert_KanzMitarbeiter(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var ok) as SqlConnection)
                {
                    if (!ok)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(connection))
                    {
                        sqlBulkCopy.DestinationTableName = tabellenname;
                        sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        sqlBulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sqlBulkCopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sqlBulkCopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterId", "MitarbeiterId");
                        sqlBulkCopy.ColumnMappings.Add("MitarbeiterNr", "MitarbeiterNr");
                        sqlBulkCopy.ColumnMappings.Add("BBSUser", "BBSUser");
                        sqlBulkCopy.ColumnMappings.Add("Eintritt", "Eintritt");
                        sqlBulkCopy.ColumnMappings.Add("Austritt", "Austritt");
                        sqlBulkCopy.ColumnMappings.Add("Nachname", "Nachname");
                        sqlBulkCopy.ColumnMappings.Add("Vorname", "Vorname");
                        sqlBulkCopy.ColumnMappings.Add("KurzBezeichnung", "KurzBezeichnung");
                        sqlBulkCopy.ColumnMappings.Add("Standort", "Standort");
                        sqlBulkCopy.ColumnMappings.Add("Team", "Team");
                        sqlBulkCopy.ColumnMappings.Add("Kostenstelle", "Kostenstelle");
                        sqlBulkCopy.ColumnMappings.Add("StundensatzIntern", "StundensatzIntern");
                        sqlBulkCopy.ColumnMappings.Add("StundensatzExtern", "StundensatzExtern");

                        DataTable dataTable = new DataTable(typeof(KanzleiMitarbeiter).Name);
                        PropertyInfo[] properties = typeof(KanzleiMitarbeiter).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        var counter = 0;
                        // The cast to KanzleiMitarbeiter throws for an item of another type.
                        // Batches flushed before that point are not undone.
                        foreach (KanzleiMitarbeiter rza in list)
                        {
                            var values = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                values[i] = properties[i].GetValue(rza, null);
                            }
                            dataTable.Rows.Add(values);
                            counter = counter + 1;
                            // Same flush rule as in Insert_KanzLeistungen. Because counter
                            // restarts after each write, every batch except the last has exactly
                            // BulkInsertBatchSize rows when that value is positive.
                            if (counter == BulkInsertBatchSize)
                            {
                                this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                                dataTable.Clear();
                                counter = 0;
                            }
                        }

                        list.Clear();

                        // Sends the remainder. With 2400 items and a batch size of 1000, this call
                        // gets the last 400 rows.
                        this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                        dataTable = null;
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // Shown only when Statics.ApplicationRunOnpremise is set. In every case the
                    // exception is logged afterwards and the method returns false.
                    MessageBox.Show(ex.Message, "Insert_KanzMitarbeiter", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Also runs after the return inside the catch, so a failed load leaves the list
                // empty as well.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Uses the same batched flow for KanzleiRab records, with twenty-two mapped columns, and
        /// reports errors like the other on-premise-aware methods.
        /// </summary>
        internal bool Insert_KanzRechnungsausgangsbuch(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var ok) as SqlConnection)
                {
                    if (!ok)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(connection))
                    {
                        sqlBulkCopy.DestinationTableName = tabellenname;
                        sqlBulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        sqlBulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        sqlBulkCopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sqlBulkCopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        sqlBulkCopy.ColumnMappings.Add("Name1", "Name1");
                        sqlBulkCopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        sqlBulkCopy.ColumnMappings.Add("DebitorFibu", "DebitorFibu");
                        sqlBulkCopy.ColumnMappings.Add("RgNr", "RgNr");
                        sqlBulkCopy.ColumnMappings.Add("RgDatum", "RgDatum");
                        sqlBulkCopy.ColumnMappings.Add("FkRgDatum", "FkRgDatum");
                        sqlBulkCopy.ColumnMappings.Add("RgDatum_Jahr", "RgDatum_Jahr");
                        sqlBulkCopy.ColumnMappings.Add("RgDatum_Monat", "RgDatum_Monat");
                        sqlBulkCopy.ColumnMappings.Add("RgDatum_Tag", "RgDatum_Tag");
                        sqlBulkCopy.ColumnMappings.Add("Netto", "Netto");
                        sqlBulkCopy.ColumnMappings.Add("Steuer", "Steuer");
                        sqlBulkCopy.ColumnMappings.Add("Brutto", "Brutto");
                        sqlBulkCopy.ColumnMappings.Add("Postpauschale", "Postpauschale");
                        sqlBulkCopy.ColumnMappings.Add("Status", "Status");
                        sqlBulkCopy.ColumnMappings.Add("Versandweg", "Versandweg");

                        // Only the record type changes between the loaders; the DataTable still
                        // gets one column for each public instance property of KanzleiRab.
                        DataTable dataTable = new DataTable(typeof(KanzleiRab).Name);
                        PropertyInfo[] properties = typeof(KanzleiRab).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        var counter = 0;
                        // Each item is cast to KanzleiRab. A mismatched item ends the load through
                        // the catch, with a false result.
                        foreach (KanzleiRab rza in list)
                        {
                            var values = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                values[i] = properties[i].GetValue(rza, null);
                            }
                            dataTable.Rows.Add(values);
                            counter = counter + 1;
                            // When the row count since the last flush reaches BulkInsertBatchSize,
                            // the batch is sent and counting starts again from zero.
                            if (counter == BulkInsertBatchSize)
                            {
                                this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                                dataTable.Clear();
                                counter = 0;
                            }
                        }

                        // The items are cleared here while any unflushed rows still wait in the
                        // DataTable for the write below.
                        list.Clear();

                        // Writes the rows left over since the last flush. When the item count is
                        // an exact multiple of BulkInsertBatchSize, the table passed here is
                        // empty.
                        this.WriteToServerWithStringLengthHandling(connection, sqlBulkCopy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                        dataTable = null;
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // Modal on-premise notice, with this method's name as the caption.
                    MessageBox.Show(ex.Message, "Insert_KanzRechnungsausgangsbuch", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Guarantees the caller gets back an empty list on success, failure and the
                // connection-error return alike.
                list.Clear();
            }
            return true;
        }

        #endregion
    }
}
