/*
 * Loads four kinds of accounting records into SQL Server tables with SqlBulkCopy, one method per
 * record type. Each method opens a connection through Sql_Helper with the server, database, user
 * and password held by the partial class, and maps source columns to destination columns of the
 * same name. It then builds an untyped DataTable whose columns are the record type's public
 * instance properties and fills one row per list item by reflection. The filled table goes to
 * WriteToServerWithStringLengthHandling together with the connection and the configured
 * SqlBulkCopy: the Debitoren and Kreditoren methods do this every BulkInsertBatchSize rows, while
 * the Salden and Sachkonten methods send all rows in one call. Each method empties the caller's
 * list on every exit, logs failures through ErrorLogger, and returns false on a failed connection
 * or any exception and true otherwise.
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
        /// Writes every item of list, each of which must be a SaldenSachkonten, into the table
        /// named by tabellenname in a single write. The list must not be null. An item of another
        /// type fails the cast in the foreach, and the method then logs and returns false. Since
        /// nothing is batched, all rows sit in one DataTable at once, so memory use grows with the
        /// length of the list.
        /// </summary>
        internal bool Insert_SaldenSachkonten(List<IDataItem> list, string tabellenname)
        {
            // Everything from connecting to writing is inside this try, so any exception,
            // including one from the connection helper, ends in the catch below and then in the
            // finally that clears the list.
            try
            {
                #region SALDEN SACHKONTEN

                // The out flag verb reports whether the helper could connect; the using disposes
                // the connection on every path, including the early return when verb is false.
                using (SqlConnection rcbCon = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verb))
                {
                    // Returning from inside the try still runs the finally block, so the caller's
                    // list is cleared even though nothing was written.
                    if (verb == false) { ErrorLogger.Log("Verbindungsfehler SqlBulkCopy"); return false; }

                    // The bulk copy is created on the existing connection with no transaction
                    // argument, so this method puts no transaction of its own around the write.
                    using (SqlBulkCopy copy = new SqlBulkCopy(rcbCon))
                    {
                        // The name is used exactly as passed, so the caller decides which table
                        // with this column layout is filled.
                        copy.DestinationTableName = tabellenname;
                        // SqlBulkCopy counts this timeout in seconds for each write operation, and
                        // a value of 0 means no limit.
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Once any mapping is added, SqlBulkCopy copies only mapped columns, so a
                        // SaldenSachkonten property without a mapping here is left out; each pair
                        // names a DataTable column, which is a property name, and a destination
                        // column, and SqlBulkCopy fails the write if either name cannot be found.
                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        copy.ColumnMappings.Add("MandantId", "MandantId");
                        copy.ColumnMappings.Add("WjId", "WjId");
                        copy.ColumnMappings.Add("Mandant", "Mandant");
                        copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
                        copy.ColumnMappings.Add("KONTO", "KONTO");
                        copy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        copy.ColumnMappings.Add("Konto_Bezeichnung", "Konto_Bezeichnung");
                        copy.ColumnMappings.Add("EbSaldo", "EbSaldo");
                        copy.ColumnMappings.Add("JvkzSoll", "JvkzSoll");
                        copy.ColumnMappings.Add("JvkZHaben", "JvkZHaben");
                        copy.ColumnMappings.Add("EndSaldo", "EndSaldo");
                        copy.ColumnMappings.Add("KontenArt", "KontenArt");
                        copy.ColumnMappings.Add("Soll01", "Soll01");
                        copy.ColumnMappings.Add("Haben01", "Haben01");
                        copy.ColumnMappings.Add("Soll02", "Soll02");
                        copy.ColumnMappings.Add("Haben02", "Haben02");
                        copy.ColumnMappings.Add("Soll03", "Soll03");
                        copy.ColumnMappings.Add("Haben03", "Haben03");
                        copy.ColumnMappings.Add("Soll04", "Soll04");
                        copy.ColumnMappings.Add("Haben04", "Haben04");
                        copy.ColumnMappings.Add("Soll05", "Soll05");
                        copy.ColumnMappings.Add("Haben05", "Haben05");
                        copy.ColumnMappings.Add("Soll06", "Soll06");
                        copy.ColumnMappings.Add("Haben06", "Haben06");
                        copy.ColumnMappings.Add("Soll07", "Soll07");
                        copy.ColumnMappings.Add("Haben07", "Haben07");
                        copy.ColumnMappings.Add("Soll08", "Soll08");
                        copy.ColumnMappings.Add("Haben08", "Haben08");
                        copy.ColumnMappings.Add("Soll09", "Soll09");
                        copy.ColumnMappings.Add("Haben09", "Haben09");
                        copy.ColumnMappings.Add("Soll10", "Soll10");
                        copy.ColumnMappings.Add("Haben10", "Haben10");
                        copy.ColumnMappings.Add("Soll11", "Soll11");
                        copy.ColumnMappings.Add("Haben11", "Haben11");
                        copy.ColumnMappings.Add("Soll12", "Soll12");
                        copy.ColumnMappings.Add("Haben12", "Haben12");
                        copy.ColumnMappings.Add("Soll13", "Soll13");
                        copy.ColumnMappings.Add("Haben13", "Haben13");
                        copy.ColumnMappings.Add("Soll14", "Soll14");
                        copy.ColumnMappings.Add("Haben14", "Haben14");
                        // WirtschaftsjahrAnfang comes last here, while the other three methods
                        // list it among their first mappings; because mappings match by name,
                        // their order does not have to follow the order of properties or
                        // destination columns.
                        copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                        // The type name only becomes the DataTable's own TableName; the rows land
                        // in the table set through DestinationTableName.
                        DataTable table = new DataTable(typeof(SaldenSachkonten).Name);
                        // GetProperties does not promise a fixed order, which does no harm here
                        // because both the columns and each row's values are built from this same
                        // array, so index i always refers to the same property.
                        PropertyInfo[] propertyInfos = typeof(SaldenSachkonten).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (var propertyInfo in propertyInfos)
                        {
                            // A column added by name alone gets the DataTable default type string,
                            // so values are stored as text and SqlBulkCopy has to convert them to
                            // the destination column types when writing.
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // copying items via property infos
                        foreach (SaldenSachkonten item in list)
                        {
                            // A fresh array per item, one slot per property in propertyInfos
                            // order; for a type with properties A, B and C the array holds the
                            // item's A, B and C values in that order.
                            object[] propertyValues = new object[propertyInfos.Length];
                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                // The null argument is the index list, which a non-indexed
                                // property needs to be null; a null item makes this read throw,
                                // and the catch then turns that into a false result.
                                propertyValues[i] = propertyInfos[i].GetValue(item, null);
                            }

                            // Rows.Add matches values to columns by position; a null value is
                            // replaced by the column default, DBNull here, so it reaches the
                            // database as NULL.
                            table.Rows.Add(propertyValues);
                        }
                        // Once every item has been copied into the table the list is no longer
                        // read, so it is emptied before the write; the finally clears it again on
                        // every path.
                        list.Clear();
                        // The helper gets the connection, the configured bulk copy and the whole
                        // table; any exception it lets through is handled by the catch below.
                        WriteToServerWithStringLengthHandling(rcbCon, copy, table);
                        // Clear drops the rows and Dispose releases the table; both are skipped
                        // when the write throws, and the local table is then simply left
                        // unreferenced.
                        table.Clear();
                        table.Dispose();

                    }
                }
                #endregion SALDEN SACHKONTEN

            }
            catch (Exception ex)
            {
                // Only when Statics.ApplicationRunOnpremise is true is the error shown in a modal
                // box, which blocks this thread until the user closes it; otherwise the log entry
                // below is the only report.
                if (Statics.ApplicationRunOnpremise)
                {
                    // The box shows only ex.Message under the method name as title, while the full
                    // exception goes to the log.
                    MessageBox.Show(ex.Message, "Insert_SaldenSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // The exception is logged and not rethrown; the method returns false.
                ErrorLogger.Log("Fehler: ", ex); ;
                return false;
            }
            finally
            {
                // Runs after the return in the catch and after the normal path alike, so the
                // caller always gets back an empty list; a caller that needs the items afterwards
                // must keep its own copy.
                list.Clear();
            }

            // Reached only when the connection succeeded and the write returned without an
            // exception; the number of rows that arrived is not checked here.
            return true;
        }

        /// <summary>
        /// Writes StammDebitoren items into tabellenname in batches of BulkInsertBatchSize rows,
        /// reusing one DataTable and one SqlBulkCopy for all batches. Apart from the batching and
        /// the mapped columns it follows the same steps and error handling as
        /// Insert_SaldenSachkonten. No transaction is opened here, so rows of batches already
        /// written are not rolled back by this method when a later batch fails; the result is then
        /// false.
        /// </summary>
        internal bool Insert_StammDebitoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                #region StammDebitoren

                using (SqlConnection rcbCon = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verb))
                {
                    // The finally block also runs after this early return, so the list is emptied
                    // without any row being written.
                    if (verb == false) { ErrorLogger.Log("Verbindungsfehler SqlBulkCopy"); return false; }

                    using (SqlBulkCopy copy = new SqlBulkCopy(rcbCon))
                    {
                        copy.DestinationTableName = tabellenname;
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // These first seven mappings are the same in the Debitoren, Kreditoren and
                        // Sachkonten methods.
                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        copy.ColumnMappings.Add("MandantId", "MandantId");
                        copy.ColumnMappings.Add("WjId", "WjId");
                        copy.ColumnMappings.Add("Mandant", "Mandant");
                        copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");                        

                        // From here on the list matches the one in Insert_StammKreditoren name for
                        // name; the two are separate copies, so editing one does not change the
                        // other.
                        copy.ColumnMappings.Add("KONTO", "KONTO");
                        copy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        copy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        copy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        copy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                        copy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                        copy.ColumnMappings.Add("STRASSE", "STRASSE");
                        copy.ColumnMappings.Add("PLZ", "PLZ");
                        copy.ColumnMappings.Add("ORT", "ORT");
                        copy.ColumnMappings.Add("LAND", "LAND");
                        copy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                        copy.ColumnMappings.Add("ANREDE", "ANREDE");
                        copy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                        copy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                        copy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                        copy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                        copy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                        copy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                        copy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                        copy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                        copy.ColumnMappings.Add("MOBIL", "MOBIL");
                        copy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                        copy.ColumnMappings.Add("DFUE", "DFUE");
                        copy.ColumnMappings.Add("EMAIL", "EMAIL");
                        copy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                        copy.ColumnMappings.Add("USTID", "USTID");
                        copy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                        copy.ColumnMappings.Add("IBAN1", "IBAN1");
                        copy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                        copy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                        copy.ColumnMappings.Add("IBAN2", "IBAN2");
                        copy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                        copy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                        copy.ColumnMappings.Add("IBAN3", "IBAN3");
                        copy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                        copy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                        copy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                        copy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                        copy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        copy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                        copy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        copy.ColumnMappings.Add("ZAHLSL", "ZAHLSL");
                        copy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                        copy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                        copy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                        copy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                        copy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                        copy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                        copy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                        copy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                        copy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                        copy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                        copy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                        copy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                        copy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                        copy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                        copy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                        copy.ColumnMappings.Add("VERBAND", "VERBAND");
                        copy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                        copy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                        copy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                        copy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                        copy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                        copy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                        copy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                        copy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");                        

                        // The DataTable schema is built once here and kept for every batch, since
                        // table.Clear below removes rows but not columns.
                        DataTable table = new DataTable(typeof(StammDebitoren).Name);
                        PropertyInfo[] propertyInfos = typeof(StammDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (var propertyInfo in propertyInfos)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // zaehler counts rows added since the last flush and is reset after each
                        // flush, so with a positive BulkInsertBatchSize it never exceeds that
                        // size.
                        long zaehler = 0;

                        // copying items via property infos
                        foreach (StammDebitoren item in list)
                        {
                            // Each item gets its own value array, so rows added to the table do
                            // not share storage with one another.
                            object[] propertyValues = new object[propertyInfos.Length];
                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                propertyValues[i] = propertyInfos[i].GetValue(item, null);
                            }

                            table.Rows.Add(propertyValues);

                            zaehler += 1;
                            // Flushes as soon as the table holds BulkInsertBatchSize rows. With a
                            // batch size of 1000 and 2500 items, writes of 1000 rows follow items
                            // 1000 and 2000, and the final write after the loop sends the other
                            // 500. If BulkInsertBatchSize is zero or negative this test is never
                            // true, and all rows go out in the final write.
                            if (zaehler == BulkInsertBatchSize)
                            {
                                WriteToServerWithStringLengthHandling(rcbCon, copy, table);
                                // The columns built from propertyInfos stay, so the next batch
                                // fills the same schema, and resetting zaehler starts counting
                                // that batch from zero.
                                table.Clear();
                                zaehler = 0;
                            }                            
                        }
                        // The list is emptied only after every item is either in the table or
                        // already written.
                        list.Clear();
                        // Sends the rows left after the last full batch. With an item count that
                        // is an exact multiple of BulkInsertBatchSize, such as 2000 items at size
                        // 1000, or with an empty list, the table is empty here and the helper is
                        // called with zero rows.
                        WriteToServerWithStringLengthHandling(rcbCon, copy, table);
                        table.Clear();
                        table.Dispose();

                    }
                }
                #endregion StammDebitoren

            }
            catch (Exception ex)
            {
                // The box title names this method, so a user can tell which of the inserts failed.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // If a middle batch threw, the earlier batches were already sent, and the log
                // records only this exception without a count of the rows written.
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Also clears the items of batches that were never written, so after a failure the
                // caller has no record of which items are missing.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Same batched procedure as Insert_StammDebitoren, for StammKreditoren items and with an
        /// identical mapping list; the two methods differ only in the record type, the region name
        /// and the title of the error box.
        /// </summary>
        internal bool Insert_StammKreditoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                #region StammKreditoren

                using (SqlConnection rcbCon = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verb))
                {
                    // A failed connection is only logged here, with no message box even on
                    // premise, since the box appears only in the catch.
                    if (verb == false) { ErrorLogger.Log("Verbindungsfehler SqlBulkCopy"); return false; }

                    using (SqlBulkCopy copy = new SqlBulkCopy(rcbCon))
                    {
                        copy.DestinationTableName = tabellenname;
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        copy.ColumnMappings.Add("MandantId", "MandantId");
                        copy.ColumnMappings.Add("WjId", "WjId");
                        copy.ColumnMappings.Add("Mandant", "Mandant");
                        copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                        copy.ColumnMappings.Add("KONTO", "KONTO");
                        copy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        copy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        copy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        copy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                        copy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                        copy.ColumnMappings.Add("STRASSE", "STRASSE");
                        copy.ColumnMappings.Add("PLZ", "PLZ");
                        copy.ColumnMappings.Add("ORT", "ORT");
                        copy.ColumnMappings.Add("LAND", "LAND");
                        copy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                        copy.ColumnMappings.Add("ANREDE", "ANREDE");
                        copy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                        copy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                        copy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                        copy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                        copy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                        copy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                        copy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                        copy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                        copy.ColumnMappings.Add("MOBIL", "MOBIL");
                        copy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                        copy.ColumnMappings.Add("DFUE", "DFUE");
                        copy.ColumnMappings.Add("EMAIL", "EMAIL");
                        copy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                        copy.ColumnMappings.Add("USTID", "USTID");
                        copy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                        copy.ColumnMappings.Add("IBAN1", "IBAN1");
                        copy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                        copy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                        copy.ColumnMappings.Add("IBAN2", "IBAN2");
                        copy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                        copy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                        copy.ColumnMappings.Add("IBAN3", "IBAN3");
                        copy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                        copy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                        copy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                        copy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                        copy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        copy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                        copy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        copy.ColumnMappings.Add("ZAHLSL", "ZAHLSL");
                        copy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                        copy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                        copy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                        copy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                        copy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                        copy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                        copy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                        copy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                        copy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                        copy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                        copy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                        copy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                        copy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                        copy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                        copy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                        copy.ColumnMappings.Add("VERBAND", "VERBAND");
                        copy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                        copy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                        copy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                        copy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                        copy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                        copy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                        copy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                        copy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");                        

                        // Columns come from StammKreditoren's properties, so the mappings above
                        // must name properties of this type, not those of the Debitoren type.
                        DataTable table = new DataTable(typeof(StammKreditoren).Name);
                        PropertyInfo[] propertyInfos = typeof(StammKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (var propertyInfo in propertyInfos)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // Counter for the current batch, starting at zero for each call.
                        long zaehler = 0;

                        // copying items via property infos
                        foreach (StammKreditoren item in list)
                        {
                            // The item has passed the cast to StammKreditoren in the foreach; an
                            // item of any other type, such as a StammDebitoren, throws there and
                            // the whole call returns false.
                            object[] propertyValues = new object[propertyInfos.Length];
                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                propertyValues[i] = propertyInfos[i].GetValue(item, null);
                            }

                            table.Rows.Add(propertyValues);

                            zaehler += 1;
                            // Same flush rule as in Insert_StammDebitoren: with a batch size of
                            // 500 and 1200 items, writes follow items 500 and 1000, and the last
                            // 200 go out after the loop.
                            if (zaehler == BulkInsertBatchSize)
                            {
                                WriteToServerWithStringLengthHandling(rcbCon, copy, table);
                                table.Clear();
                                zaehler = 0;
                            }

                        }
                        list.Clear();
                        // Final write of the remainder, which can be zero rows when the item count
                        // divides evenly by the batch size.
                        WriteToServerWithStringLengthHandling(rcbCon, copy, table);
                        table.Clear();
                        table.Dispose();

                    }
                }
                #endregion StammKreditoren

            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on every exit, including after the early return for a failed connection.
                list.Clear();
            }
            // True only when every batch and the final write returned without an exception.
            return true;
        }

        /// <summary>
        /// Writes StammSachkonto items into tabellenname in a single call, like
        /// Insert_SaldenSachkonten and without batching. Its mappings share the seven leading
        /// fields and several account fields with the Debitoren and Kreditoren lists, and add
        /// PlanzahlGesamt and Planzahl1 to Planzahl12.
        /// </summary>
        internal bool Insert_StammSachkonten(List<IDataItem> list, string tabellenname)
        {
            try
            {
                #region StammSachkonten

                using (SqlConnection rcbCon = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verb))
                {
                    if (verb == false) { ErrorLogger.Log("Verbindungsfehler SqlBulkCopy"); return false; }

                    using (SqlBulkCopy copy = new SqlBulkCopy(rcbCon))
                    {
                        copy.DestinationTableName = tabellenname;
                        // The same timeout as the other inserts, applied to the one write that
                        // carries every row.
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        copy.ColumnMappings.Add("MandantId", "MandantId");
                        copy.ColumnMappings.Add("WjId", "WjId");
                        copy.ColumnMappings.Add("Mandant", "Mandant");
                        copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                        copy.ColumnMappings.Add("KONTO", "KONTO");
                        copy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        copy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        copy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        // Mapping names have to match the property names of StammSachkonto as they
                        // are spelled, since the DataTable columns are named after those
                        // properties.
                        copy.ColumnMappings.Add("KONTENART", "KONTENART");
                        copy.ColumnMappings.Add("STEUERSLBeginnWJ", "STEUERSLBeginnWJ");
                        copy.ColumnMappings.Add("STEUERSLEndeWJ", "STEUERSLEndeWJ");
                        copy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                        copy.ColumnMappings.Add("KOST2EiNGABE", "KOST2EiNGABE");
                        copy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                        copy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                        copy.ColumnMappings.Add("UNTERKONTENJA", "UNTERKONTENJA");
                        copy.ColumnMappings.Add("PlanzahlGesamt", "PlanzahlGesamt");
                        copy.ColumnMappings.Add("Planzahl1", "Planzahl1");
                        copy.ColumnMappings.Add("Planzahl2", "Planzahl2");
                        copy.ColumnMappings.Add("Planzahl3", "Planzahl3");
                        copy.ColumnMappings.Add("Planzahl4", "Planzahl4");
                        copy.ColumnMappings.Add("Planzahl5", "Planzahl5");
                        copy.ColumnMappings.Add("Planzahl6", "Planzahl6");
                        copy.ColumnMappings.Add("Planzahl7", "Planzahl7");
                        copy.ColumnMappings.Add("Planzahl8", "Planzahl8");
                        copy.ColumnMappings.Add("Planzahl9", "Planzahl9");
                        copy.ColumnMappings.Add("Planzahl10", "Planzahl10");
                        copy.ColumnMappings.Add("Planzahl11", "Planzahl11");
                        copy.ColumnMappings.Add("Planzahl12", "Planzahl12");

                        // The table is built from StammSachkonto, the type every list item must
                        // have to pass the cast below.
                        DataTable table = new DataTable(typeof(StammSachkonto).Name);
                        PropertyInfo[] propertyInfos = typeof(StammSachkonto).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (var propertyInfo in propertyInfos)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // copying items via property infos
                        foreach (StammSachkonto item in list)
                        {
                            object[] propertyValues = new object[propertyInfos.Length];
                            for (int i = 0; i < propertyInfos.Length; i++)
                            {
                                propertyValues[i] = propertyInfos[i].GetValue(item, null);
                            }

                            // All rows collect in this one table before anything is written, so a
                            // list of n items holds n rows in memory at the moment of the write.
                            table.Rows.Add(propertyValues);
                        }
                        list.Clear();
                        // The single write sends every row; an empty list still leads to one call
                        // with an empty table.
                        WriteToServerWithStringLengthHandling(rcbCon, copy, table);
                        table.Clear();
                        table.Dispose();

                    }
                }
                #endregion StammSachkonten

            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // Logged after the optional box, so when running on premise the log entry is
                // written only once the user has closed the box.
                ErrorLogger.Log("Fehler: ", ex); ;
                return false;
            }
            finally
            {
                // Empties the list on every path, matching the other three methods.
                list.Clear();
            }
            // True means the write returned normally; rows are not counted or compared with the
            // list length here.
            return true;
        }

    }

}
