/*
 * Bulk-loads lists of account-sheet and balance records into SQL Server tables named by the
 * caller. Each method opens its own connection through Sql_Helper and returns false at once if it
 * is not connected. It then sets up a SqlBulkCopy whose column mappings pair each name with
 * itself, copies the public properties of the record type into a DataTable through reflection, and
 * hands that table to WriteToServerWithStringLengthHandling. The two Kontenblatt methods flush the
 * table every BulkInsertBatchSize rows, while the two Salden methods send all rows in one write.
 * Errors are logged and returned as false rather than thrown, and each method empties the caller's
 * list once its rows are in the table.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;


namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {

        /// <summary>
        /// Writes KontenblattKreditoren records from list into tabellenname in batches and returns
        /// true only if every write finished without an exception. Every element must be a
        /// KontenblattKreditoren: the foreach below casts each one, so any other IDataItem throws
        /// InvalidCastException, which the catch turns into false. Unlike the other three methods
        /// it has no finally block, so the caller's list is emptied only when every item has become
        /// a row.
        /// </summary>
        internal bool Insert_KontenblattKreditoren(List<IDataItem> list, string tabellenname)
        {

            try
            {
        
                // The helper reports success through verbunden instead of throwing. The using
                // disposes the connection on every exit, including the early return below and any
                // exception that reaches the catch.
                using (System.Data.SqlClient.SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))

                {
                    // A failed connection is logged without an exception object and returns false
                    // before any SqlBulkCopy exists. In this method the caller's list is left
                    // untouched on that path.
                    if (verbunden == false)
                    {
                       ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

                    // The bulk copy is bound to the connection already opened above, so it needs
                    // no connection string of its own and is disposed before that connection.
                    using (var bulkCopy = new System.Data.SqlClient.SqlBulkCopy(connection))
                    {
               
                                // The name is used exactly as the caller passes it. A table that
                                // does not exist makes the first write throw, which ends in the
                                // catch and a false result.
                                bulkCopy.DestinationTableName = tabellenname;

                                // The timeout applies to each WriteToServer operation separately,
                                // so every batch gets the full limit rather than sharing one limit
                                // for the whole method.
                                bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                                // Setze die Spaltenabbildung manuell
                               bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                                bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                                bulkCopy.ColumnMappings.Add("WjId", "WjId");
                                bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                                bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                                bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");

                                // From here on the mappings keep the same name-for-name scheme.
                                // Insert_KontenblattSachkonten uses the identical list, so both
                                // record types must expose every one of these names as a public
                                // property.
                                bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                                bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
                                bulkCopy.ColumnMappings.Add("BUCHUNGSSL", "BUCHUNGSSL");
                                bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                                bulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
                                bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                                bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                                bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                                bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
                                bulkCopy.ColumnMappings.Add("BUCHSTEUERSL", "BUCHSTEUERSL");
                                bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                                bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                                bulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
                                bulkCopy.ColumnMappings.Add("BETRAG_SOLL", "BETRAG_SOLL");
                                bulkCopy.ColumnMappings.Add("BETRAG_HABEN", "BETRAG_HABEN"); 
                                bulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
                                bulkCopy.ColumnMappings.Add("ErsteZiffer_1", "ErsteZiffer_1");
                                bulkCopy.ColumnMappings.Add("ErsteZiffer_2", "ErsteZiffer_2"); 
                                bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT"); 
                                bulkCopy.ColumnMappings.Add("HERKUNFT", "HERKUNFT");
                                bulkCopy.ColumnMappings.Add("HerkunftText", "HerkunftText"); 
                                bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
                                bulkCopy.ColumnMappings.Add("KOST2", "KOST2"); 
                                bulkCopy.ColumnMappings.Add("KOSTMENGE", "KOSTMENGE");
                                bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2"); 
                                bulkCopy.ColumnMappings.Add("Periode", "Periode"); 
                                bulkCopy.ColumnMappings.Add("ErfassungsDatum", "ErfassungsDatum"); 
                                bulkCopy.ColumnMappings.Add("ErfasstVon", "ErfasstVon"); 
                                bulkCopy.ColumnMappings.Add("AenderungsDatum", "AenderungsDatum"); 
                                bulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon"); 
                                bulkCopy.ColumnMappings.Add("FALLART_13b", "FALLART_13b");
                                bulkCopy.ColumnMappings.Add("BuchungsJahr", "BuchungsJahr"); 
                                bulkCopy.ColumnMappings.Add("BuchungsMonat", "BuchungsMonat"); 
                                bulkCopy.ColumnMappings.Add("JournalSeite", "JournalSeite"); 
                                bulkCopy.ColumnMappings.Add("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM"); 
                                bulkCopy.ColumnMappings.Add("WAEHRUNGSID", "WAEHRUNGSID"); 
                                bulkCopy.ColumnMappings.Add("WaehrungKuerzel", "WaehrungKuerzel"); 
                                bulkCopy.ColumnMappings.Add("WKURS", "WKURS"); 
                                bulkCopy.ColumnMappings.Add("TransaktionsBetrag", "TransaktionsBetrag"); 
                                bulkCopy.ColumnMappings.Add("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM"); 
                                bulkCopy.ColumnMappings.Add("LEISTUNGSDATUM", "LEISTUNGSDATUM"); 
                                bulkCopy.ColumnMappings.Add("BELEGLINK", "BELEGLINK");
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD1", "BU_FREIESFELD1"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD2", "BU_FREIESFELD2"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD3", "BU_FREIESFELD3");
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD4", "BU_FREIESFELD4"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD5", "BU_FREIESFELD5"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD6", "BU_FREIESFELD6"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD7", "BU_FREIESFELD7");
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD8", "BU_FREIESFELD8"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD9", "BU_FREIESFELD9"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD10", "BU_FREIESFELD10"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD11", "BU_FREIESFELD11");
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD12", "BU_FREIESFELD12");
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD13", "BU_FREIESFELD13"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD14", "BU_FREIESFELD14"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD15", "BU_FREIESFELD15"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD16", "BU_FREIESFELD16"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD17", "BU_FREIESFELD17");
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD18", "BU_FREIESFELD18"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD19", "BU_FREIESFELD19"); 
                                bulkCopy.ColumnMappings.Add("BU_FREIESFELD20", "BU_FREIESFELD20");
                                bulkCopy.ColumnMappings.Add("m_BuchungsId", "m_BuchungsId"); 
                                bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                                bulkCopy.ColumnMappings.Add("UktoKONTO", "UktoKONTO");
                                bulkCopy.ColumnMappings.Add("ABGESTIMMT", "ABGESTIMMT");

                            // The DataTable columns are the public properties of
                            // KontenblattKreditoren. Every mapped source name must be one of them
                            // and every target name a column of the destination table, or the
                            // write throws, is logged and returns false. Properties without a
                            // mapping stay in the DataTable but are not copied.
                            DataTable table = new DataTable(typeof(KontenblattKreditoren).Name);

                                // This one array fixes the column order here and the value order
                                // in every row below, so columns and values line up whatever order
                                // reflection returns them in. Inherited public instance properties
                                // are included as well.
                                PropertyInfo[] propertyInfos = typeof(KontenblattKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                                foreach (PropertyInfo propertyInfo in propertyInfos)
                                {
                                    // A column added by name alone gets the DataTable default
                                    // type, string. Every value must therefore be convertible to
                                    // the type of its destination column when it is written.
                                    table.Columns.Add(propertyInfo.Name);
                                }
                                // Counts the rows in the current batch only, not in the whole
                                // list. It goes back to zero after each flush.
                                long  zeile = 0;
                                // The explicit cast in the foreach is what enforces the element
                                // type. A single foreign item stops the loop partway through,
                                // after any earlier batches have already been written.
                                foreach (KontenblattKreditoren item in list)
                                {
                                    // Has one slot per property, indexed in step with
                                    // propertyInfos and therefore with the table columns.
                                    object[] propertyValues = new object[propertyInfos.Length];

                                    for (int i = 0; i < propertyInfos.Length; i++)
                                    {
                                        propertyValues[i] = propertyInfos[i].GetValue(item);
                                    }
                                    table.Rows.Add(propertyValues);
                                    zeile++;
                                    // Example: with BulkInsertBatchSize 1000 and 2500 items, the
                                    // table is flushed after rows 1000 and 2000, and the remaining
                                    // 500 rows go out in the final write after the loop. Because
                                    // zeile is at least 1 whenever this check runs, a batch size
                                    // of zero or below never matches, and then every row waits for
                                    // that final write.
                                    if (zeile == BulkInsertBatchSize)
                                    {
                                        // Batches written before a later failure are not undone by
                                        // this method. A false result can therefore follow rows
                                        // that are already in the destination table.
                                        WriteToServerWithStringLengthHandling(connection, bulkCopy, table);
                                        // Clear drops the rows but keeps the columns, so the next
                                        // batch reuses the same schema and the table never holds
                                        // more than one batch of rows.
                                        table.Clear();
                                        zeile = 0;
                                    }
                                }
                                // Reached only after every item has become a row. If a batch write
                                // or a cast failed earlier, control went to the catch instead, and
                                // the caller's list still holds all its items, including those
                                // already sent in earlier batches.
                                list.Clear();
                                // Sends the rows left over after the last full batch. When the
                                // list is empty, or its length is an exact multiple of the batch
                                // size, this write gets a table with no rows.
                                WriteToServerWithStringLengthHandling(connection, bulkCopy, table);
                                table.Clear();
                                table.Dispose();
                     }
                    }
            }
            catch (Exception ex)
            {
                // Only on-premise installations show the dialog, and it blocks this thread until
                // the user closes it. The exception is logged and not rethrown; the method
                // returns false.
                if (Statics.ApplicationRunOnpremise) System.Windows.Forms.MessageBox.Show(ex.Message, "Insert_KontenblattKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // The message is a fixed prefix. The details reach the log only through the
                // exception passed alongside it.
                ErrorLogger.Log($"Fehler: ", ex);
                return false;
            }
            // Reached only when the connection succeeded and every batch write, including the
            // final one, finished without an exception.
            return true;
        }


        /// <summary>
        /// Follows the same flow as Insert_KontenblattKreditoren, with the same column mappings and
        /// the same batching, but for KontenblattSachkonten records. The difference is the finally
        /// block, which empties the caller's list on every exit, including a failed connection, a
        /// bad cast and a failed write.
        /// </summary>
        internal bool Insert_KontenblattSachkonten(List<IDataItem> list, string tabellenname)
        {

            try
            {
                using (System.Data.SqlClient.SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // On this early return the finally block still runs, so the caller's list is
                    // emptied even though nothing was written.
                    if (verbunden == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

                   
                    // Bound to the connection opened above and disposed before it.
                    using (var bulkCopy = new System.Data.SqlClient.SqlBulkCopy(connection))
                    {
                        // The caller's table name is used unchanged; if it does not exist, the
                        // first write throws and the method returns false.
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Setze die Spaltenabbildung manuell
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");

                        // These names must exist both as public properties of
                        // KontenblattSachkonten and as columns of the destination table. The list
                        // matches the one in Insert_KontenblattKreditoren entry for entry.
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSSL", "BUCHUNGSSL");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                        bulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                        bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
                        bulkCopy.ColumnMappings.Add("BUCHSTEUERSL", "BUCHSTEUERSL");
                        bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                        bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                        bulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
                        bulkCopy.ColumnMappings.Add("BETRAG_SOLL", "BETRAG_SOLL");
                        bulkCopy.ColumnMappings.Add("BETRAG_HABEN", "BETRAG_HABEN"); 
                        bulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
                        bulkCopy.ColumnMappings.Add("ErsteZiffer_1", "ErsteZiffer_1");
                        bulkCopy.ColumnMappings.Add("ErsteZiffer_2", "ErsteZiffer_2"); 
                        bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT"); 
                        bulkCopy.ColumnMappings.Add("HERKUNFT", "HERKUNFT");
                        bulkCopy.ColumnMappings.Add("HerkunftText", "HerkunftText"); 
                        bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
                        bulkCopy.ColumnMappings.Add("KOST2", "KOST2"); 
                        bulkCopy.ColumnMappings.Add("KOSTMENGE", "KOSTMENGE");
                        bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2"); 
                        bulkCopy.ColumnMappings.Add("Periode", "Periode"); 
                        bulkCopy.ColumnMappings.Add("ErfassungsDatum", "ErfassungsDatum"); 
                        bulkCopy.ColumnMappings.Add("ErfasstVon", "ErfasstVon"); 
                        bulkCopy.ColumnMappings.Add("AenderungsDatum", "AenderungsDatum"); 
                        bulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon"); 
                        bulkCopy.ColumnMappings.Add("FALLART_13b", "FALLART_13b");
                        bulkCopy.ColumnMappings.Add("BuchungsJahr", "BuchungsJahr"); 
                        bulkCopy.ColumnMappings.Add("BuchungsMonat", "BuchungsMonat"); 
                        bulkCopy.ColumnMappings.Add("JournalSeite", "JournalSeite"); 
                        bulkCopy.ColumnMappings.Add("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM"); 
                        bulkCopy.ColumnMappings.Add("WAEHRUNGSID", "WAEHRUNGSID"); 
                        bulkCopy.ColumnMappings.Add("WaehrungKuerzel", "WaehrungKuerzel"); 
                        bulkCopy.ColumnMappings.Add("WKURS", "WKURS"); 
                        bulkCopy.ColumnMappings.Add("TransaktionsBetrag", "TransaktionsBetrag"); 
                        bulkCopy.ColumnMappings.Add("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM"); 
                        bulkCopy.ColumnMappings.Add("LEISTUNGSDATUM", "LEISTUNGSDATUM"); 
                        bulkCopy.ColumnMappings.Add("BELEGLINK", "BELEGLINK");
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD1", "BU_FREIESFELD1"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD2", "BU_FREIESFELD2"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD3", "BU_FREIESFELD3");
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD4", "BU_FREIESFELD4"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD5", "BU_FREIESFELD5"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD6", "BU_FREIESFELD6"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD7", "BU_FREIESFELD7");
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD8", "BU_FREIESFELD8"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD9", "BU_FREIESFELD9"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD10", "BU_FREIESFELD10"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD11", "BU_FREIESFELD11");
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD12", "BU_FREIESFELD12");
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD13", "BU_FREIESFELD13"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD14", "BU_FREIESFELD14"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD15", "BU_FREIESFELD15"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD16", "BU_FREIESFELD16"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD17", "BU_FREIESFELD17");
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD18", "BU_FREIESFELD18"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD19", "BU_FREIESFELD19"); 
                        bulkCopy.ColumnMappings.Add("BU_FREIESFELD20", "BU_FREIESFELD20");
                        bulkCopy.ColumnMappings.Add("m_BuchungsId", "m_BuchungsId"); 
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        bulkCopy.ColumnMappings.Add("UktoKONTO", "UktoKONTO");
                        bulkCopy.ColumnMappings.Add("ABGESTIMMT", "ABGESTIMMT");

                        DataTable table = new DataTable(typeof(KontenblattSachkonten).Name);

                        // Column order and value order both come from this array, so each value
                        // lands in the column of its own property.
                        PropertyInfo[] propertyInfos = typeof(KontenblattSachkonten).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (PropertyInfo propertyInfo in propertyInfos)
                        {
                            // Untyped columns default to string, so each value has to convert to
                            // its destination column type at write time.
                            table.Columns.Add(propertyInfo.Name);
                        }
                        // Batch counter, reset after each flush, not a count of all rows.
                        long zeile = 0;
                        // Casting each IDataItem here means any element of another type throws,
                        // the catch returns false, and the finally still empties the list.
                        foreach (KontenblattSachkonten item in list)
                        {
                            object[] propertyValues = new object[propertyInfos.Length];

                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                propertyValues[i] = propertyInfos[i].GetValue(item);
                            }

                            table.Rows.Add(propertyValues);
                            zeile++;
                            // Example: with a batch size of 500 and exactly 1000 items, flushes
                            // happen after rows 500 and 1000, and the final write after the loop
                            // then receives an empty table.
                            if (zeile == BulkInsertBatchSize)
                            {
                                // A later failure does not roll back the batches this method has
                                // already written.
                                WriteToServerWithStringLengthHandling(connection, bulkCopy, table);
                                // Removes only the rows; the columns built from the properties
                                // stay in place for the next batch.
                                table.Clear();
                                zeile = 0;
                            }
                        }
                        // The caller's list is emptied before the last write. If that write fails,
                        // the items are gone; the failure is logged and the method returns false.
                        list.Clear();
                        // Carries whatever remains after the last full batch, possibly no rows at
                        // all.
                        WriteToServerWithStringLengthHandling(connection, bulkCopy, table);
                        table.Clear();
                        table.Dispose();


                    }
                }
                 
            }
            catch (Exception ex)
            {
                // The exception is not rethrown. The caller learns of the failure through the
                // return value false; the user through the log or, on-premise, the dialog.
                if (Statics.ApplicationRunOnpremise) System.Windows.Forms.MessageBox.Show(ex.Message, "Insert_KontenblattSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // The text is a fixed prefix, and the exception itself carries the detail.
                ErrorLogger.Log($"Fehler: ", ex);
                return false;
            }
             finally
            {
                // The finally block runs after the return value has been fixed, so clearing here
                // cannot change the result. On success the list is already empty and this call
                // changes nothing.
                list.Clear();
            }


            // Reached only when the connection succeeded and every write finished without an
            // exception.
            return true;
        }


        /// <summary>
        /// Writes SaldenDebitoren balance rows in one write with no batching: the DataTable holds
        /// every row of the list before anything is sent. Failures are only logged, with no dialog,
        /// and the finally block empties the caller's list on every exit, including a failed
        /// connection.
        /// </summary>
        internal bool Insert_SaldenDebitoren(List<IDataItem> list, string tabellenname)
        {

            try
            {
               

                // The connection is disposed by the using on every exit, including the early
                // return and exceptions caught below.
                using (System.Data.SqlClient.SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool   verbunden))
                {
                    // A failed connection is logged with no exception object. The finally block
                    // still empties the list before false is returned.
                    if (verbunden == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

                    using (var bulkCopy = new System.Data.SqlClient.SqlBulkCopy(connection))
                    {
                        // Used exactly as the caller passes it; a missing table surfaces as an
                        // exception on the single write.
                        bulkCopy.DestinationTableName = tabellenname;

                        // With only one write, this single timeout has to cover the whole list.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // The balance columns form a set separate from the Kontenblatt mappings,
                        // with Soll and Haben paired for each number from 01 to 14. Every name
                        // must exist as a SaldenDebitoren property and as a destination column,
                        // and Insert_SaldenKreditoren uses the identical list.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        bulkCopy.ColumnMappings.Add("Konto_Bezeichnung", "Konto_Bezeichnung"); 
                        bulkCopy.ColumnMappings.Add("EbSaldo", "EbSaldo");
                        bulkCopy.ColumnMappings.Add("JvkzSoll", "JvkzSoll");
                        bulkCopy.ColumnMappings.Add("JvkZHaben", "JvkZHaben"); 
                        bulkCopy.ColumnMappings.Add("EndSaldo", "EndSaldo");
                        bulkCopy.ColumnMappings.Add("KontenArt", "KontenArt");
                        bulkCopy.ColumnMappings.Add("Soll01", "Soll01");
                        bulkCopy.ColumnMappings.Add("Haben01", "Haben01");
                        bulkCopy.ColumnMappings.Add("Soll02", "Soll02");
                        bulkCopy.ColumnMappings.Add("Haben02", "Haben02");
                        bulkCopy.ColumnMappings.Add("Soll03", "Soll03");
                        bulkCopy.ColumnMappings.Add("Haben03", "Haben03"); 
                        bulkCopy.ColumnMappings.Add("Soll04", "Soll04");
                        bulkCopy.ColumnMappings.Add("Haben04", "Haben04"); 
                        bulkCopy.ColumnMappings.Add("Soll05", "Soll05");
                        bulkCopy.ColumnMappings.Add("Haben05", "Haben05"); 
                        bulkCopy.ColumnMappings.Add("Soll06", "Soll06");
                        bulkCopy.ColumnMappings.Add("Haben06", "Haben06");
                        bulkCopy.ColumnMappings.Add("Soll07", "Soll07"); 
                        bulkCopy.ColumnMappings.Add("Haben07", "Haben07");
                        bulkCopy.ColumnMappings.Add("Soll08", "Soll08");
                        bulkCopy.ColumnMappings.Add("Haben08", "Haben08");
                        bulkCopy.ColumnMappings.Add("Soll09", "Soll09"); 
                        bulkCopy.ColumnMappings.Add("Haben09", "Haben09");
                        bulkCopy.ColumnMappings.Add("Soll10", "Soll10");
                        bulkCopy.ColumnMappings.Add("Haben10", "Haben10");
                        bulkCopy.ColumnMappings.Add("Soll11", "Soll11"); 
                        bulkCopy.ColumnMappings.Add("Haben11", "Haben11");
                        bulkCopy.ColumnMappings.Add("Soll12", "Soll12");
                        bulkCopy.ColumnMappings.Add("Haben12", "Haben12");
                        bulkCopy.ColumnMappings.Add("Soll13", "Soll13");
                        bulkCopy.ColumnMappings.Add("Haben13", "Haben13");
                        bulkCopy.ColumnMappings.Add("Soll14", "Soll14");
                        bulkCopy.ColumnMappings.Add("Haben14", "Haben14");
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                        // Erstelle eine DataTable mit den Werten
                        DataTable table = new DataTable(typeof(SaldenDebitoren).Name);

                        // The same array drives the column creation and the per-row values, so
                        // both follow one order whatever reflection returns.
                        PropertyInfo[] propertyInfos = typeof(SaldenDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (PropertyInfo propertyInfo in propertyInfos)
                        {
                            // The column has no explicit type and so holds strings; the values
                            // must convert to the destination types when written.
                            table.Columns.Add(propertyInfo.Name);
                        }
                        // The cast is checked for each item, so a foreign IDataItem throws before
                        // any row has been written, and the method returns false.
                        foreach (SaldenDebitoren item in list)
                        {
                            object[] propertyValues = new object[propertyInfos.Length];

                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                propertyValues[i] = propertyInfos[i].GetValue(item);
                            }

                            // There is no batch check, so the table ends up holding as many rows
                            // as the list has items.
                            table.Rows.Add(propertyValues);
                        }
                        // The caller's list is emptied before the write. If the write fails, the
                        // items are gone; the log shows it and the method returns false.
                        list.Clear();
                        // One call carries all rows. An empty list still reaches this call, with a
                        // table that has no rows.
                        WriteToServerWithStringLengthHandling(connection, bulkCopy, table);

                        table.Clear();
                        table.Dispose();


                    }
                }

            }
            catch (Exception ex)
            {
                // Logged only, with no dialog and no rethrow; the caller sees just false.
                ErrorLogger.Log($"Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on every exit. After a successful write the list is already empty and this
                // call changes nothing.
                list.Clear();
            }


            // Reached only when the connection succeeded and the single write finished without an
            // exception.
            return true;
        }


        /// <summary>
        /// Follows the same flow as Insert_SaldenDebitoren for SaldenKreditoren records: one
        /// unbatched write, failures logged and returned as false, and the list emptied in the
        /// finally block on every exit.
        /// </summary>
        internal bool Insert_SaldenKreditoren(List<IDataItem> list, string tabellenname)
        {

            try
            {

                using (System.Data.SqlClient.SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // The early return still passes through the finally block, so the caller's
                    // list is emptied here too.
                    if (verbunden == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

                    using (var bulkCopy = new System.Data.SqlClient.SqlBulkCopy(connection))
                    {
                        // Taken unchanged from the caller; a missing table makes the write throw.
                        bulkCopy.DestinationTableName = tabellenname;

                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Only these mapped columns reach the destination. Each name must exist
                        // both as a property of SaldenKreditoren and as a column of the target
                        // table, or the write throws, is logged and returns false.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        
                        bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        bulkCopy.ColumnMappings.Add("Konto_Bezeichnung", "Konto_Bezeichnung"); 
                        bulkCopy.ColumnMappings.Add("EbSaldo", "EbSaldo");
                        bulkCopy.ColumnMappings.Add("JvkzSoll", "JvkzSoll");
                        bulkCopy.ColumnMappings.Add("JvkZHaben", "JvkZHaben"); 
                        bulkCopy.ColumnMappings.Add("EndSaldo", "EndSaldo");
                        bulkCopy.ColumnMappings.Add("KontenArt", "KontenArt");
                        bulkCopy.ColumnMappings.Add("Soll01", "Soll01");
                        bulkCopy.ColumnMappings.Add("Haben01", "Haben01");
                        bulkCopy.ColumnMappings.Add("Soll02", "Soll02");
                        bulkCopy.ColumnMappings.Add("Haben02", "Haben02");
                        bulkCopy.ColumnMappings.Add("Soll03", "Soll03");
                        bulkCopy.ColumnMappings.Add("Haben03", "Haben03"); 
                        bulkCopy.ColumnMappings.Add("Soll04", "Soll04");
                        bulkCopy.ColumnMappings.Add("Haben04", "Haben04"); 
                        bulkCopy.ColumnMappings.Add("Soll05", "Soll05");
                        bulkCopy.ColumnMappings.Add("Haben05", "Haben05"); 
                        bulkCopy.ColumnMappings.Add("Soll06", "Soll06");
                        bulkCopy.ColumnMappings.Add("Haben06", "Haben06");
                        bulkCopy.ColumnMappings.Add("Soll07", "Soll07"); 
                        bulkCopy.ColumnMappings.Add("Haben07", "Haben07");
                        bulkCopy.ColumnMappings.Add("Soll08", "Soll08");
                        bulkCopy.ColumnMappings.Add("Haben08", "Haben08");
                        bulkCopy.ColumnMappings.Add("Soll09", "Soll09"); 
                        bulkCopy.ColumnMappings.Add("Haben09", "Haben09");
                        bulkCopy.ColumnMappings.Add("Soll10", "Soll10");
                        bulkCopy.ColumnMappings.Add("Haben10", "Haben10");
                        bulkCopy.ColumnMappings.Add("Soll11", "Soll11"); 
                        bulkCopy.ColumnMappings.Add("Haben11", "Haben11");
                        bulkCopy.ColumnMappings.Add("Soll12", "Soll12");
                        bulkCopy.ColumnMappings.Add("Haben12", "Haben12");
                        bulkCopy.ColumnMappings.Add("Soll13", "Soll13");
                        bulkCopy.ColumnMappings.Add("Haben13", "Haben13");
                        bulkCopy.ColumnMappings.Add("Soll14", "Soll14");
                        bulkCopy.ColumnMappings.Add("Haben14", "Haben14");
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                        // Erstelle eine DataTable mit den Werten
                        DataTable table = new DataTable(typeof(SaldenKreditoren).Name);

                        // Columns and row values are both built from this array, which keeps them
                        // aligned. Inherited public instance properties count as well.
                        PropertyInfo[] propertyInfos = typeof(SaldenKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (PropertyInfo propertyInfo in propertyInfos)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }
                        // Each element is cast to SaldenKreditoren. Any other IDataItem throws
                        // before anything is sent, and the method returns false.
                        foreach (SaldenKreditoren item in list)
                        {
                            object[] propertyValues = new object[propertyInfos.Length];

                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                propertyValues[i] = propertyInfos[i].GetValue(item);
                         
                            }

                            // Unbatched: every item stays in the table until the single write
                            // below.
                            table.Rows.Add(propertyValues);
                        }
                        // Clearing comes before the write, so when the write fails the caller
                        // cannot retry from this same list.
                        list.Clear();
                        // A single call sends every row. An empty list reaches it with an empty
                        // table.
                        WriteToServerWithStringLengthHandling(connection, bulkCopy, table);
                        table.Clear();
                        table.Dispose();


                    }
                }

            }
            catch (Exception ex)
            {
                // Logged only. No dialog and no rethrow; the method returns false.
                ErrorLogger.Log($"Fehler: ", ex);
                return false;
            }
           finally
            {
                // Runs on every exit, including a failed connection. After the clear above it
                // changes nothing.
                list.Clear();
            }


            // Reached only when the connection succeeded and the write finished without an
            // exception.
            return true;
        }


    }
}
