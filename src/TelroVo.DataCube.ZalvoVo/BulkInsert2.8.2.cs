/*
 * Copies lists of master-data records into SQL Server tables with SqlBulkCopy, with one method per
 * record type. Each method takes the same path: it opens a connection from the four connection
 * properties, maps source columns to destination columns by name, and builds a DataTable whose
 * columns come from the record type's public properties through reflection. It then fills that
 * table row by row with reflected property values and writes it to the table the caller names. The
 * debtor and creditor inserts flush every 50,000 rows, while the others write everything in one
 * call. Every method returns true on success and false after logging, and it empties the caller's
 * list on every path.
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
    /// <summary>
    /// The class holds only the connection settings, so one instance can run several inserts one
    /// after another. Each call opens and disposes its own connection.
    /// </summary>
    public class BulkInsert2
    {
        /// <summary>
        /// This property and server, user and password are read on every insert call and passed
        /// unchanged to Sql_Helper.ErstelleVerbindung_Datenbank. Nothing here checks them, so they
        /// have to be set before the first insert.
        /// </summary>
        public string database { get; set; }
        public string server { get; set; }
        public string user { get; set; }
        public string password { get; set; }
        /// <summary>
        /// Every element of list must be a StammDebitoren. The foreach below casts each IDataItem,
        /// and an element of another type raises InvalidCastException, which the catch turns into a
        /// false result. tabellenname is used as given as the destination table.
        /// </summary>
        internal bool Insert_StammDebitoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
 
                // The out flag reports whether the helper produced a usable connection. The using
                // block disposes the connection when it ends, including on the early return below.
                using (SqlConnection _verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(Server: server, Datenbank: database, User: user, Password: password, KeineFehlermeldung: out Boolean _erfolgsmeldung))
                {

                    // A connection failure returns false after a log entry but shows no message
                    // box, unlike the exception path. The finally block still clears the list.
                    if (!_erfolgsmeldung)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // No SqlTransaction is passed, so each WriteToServer call stands on its own.
                    // Rows from a chunk that was already written stay in the table if a later
                    // chunk fails.
                    using (var bulkCopy = new SqlBulkCopy(_verbindung))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is in seconds and applies to each WriteToServer call
                        // separately, not to the whole method.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Each mapping ties a DataTable column to the destination column of the
                        // same name. Once any mapping exists, SqlBulkCopy copies only mapped
                        // columns, so a StammDebitoren property with no mapping here is left out.
                        // A mapping whose source name matches no property makes WriteToServer
                        // throw.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        bulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                        bulkCopy.ColumnMappings.Add("STRASSE", "STRASSE");
                        bulkCopy.ColumnMappings.Add("PLZ", "PLZ");
                        bulkCopy.ColumnMappings.Add("ORT", "ORT");
                        bulkCopy.ColumnMappings.Add("LAND", "LAND");
                        bulkCopy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                        bulkCopy.ColumnMappings.Add("ANREDE", "ANREDE");
                        bulkCopy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                        bulkCopy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                        bulkCopy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                        bulkCopy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                        bulkCopy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                        bulkCopy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                        bulkCopy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                        bulkCopy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                        bulkCopy.ColumnMappings.Add("MOBIL", "MOBIL");
                        bulkCopy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                        bulkCopy.ColumnMappings.Add("DFUE", "DFUE");
                        bulkCopy.ColumnMappings.Add("EMAIL", "EMAIL");
                        bulkCopy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                        bulkCopy.ColumnMappings.Add("USTID", "USTID");
                        bulkCopy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                        bulkCopy.ColumnMappings.Add("IBAN1", "IBAN1");
                        bulkCopy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                        bulkCopy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                        bulkCopy.ColumnMappings.Add("IBAN2", "IBAN2");
                        bulkCopy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                        bulkCopy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                        bulkCopy.ColumnMappings.Add("IBAN3", "IBAN3");
                        bulkCopy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                        bulkCopy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                        bulkCopy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                        bulkCopy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        bulkCopy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                        bulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        bulkCopy.ColumnMappings.Add("ZAHLSL", "ZAHLSL");
                        bulkCopy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                        bulkCopy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                        bulkCopy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                        bulkCopy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                        bulkCopy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                        bulkCopy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                        bulkCopy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                        bulkCopy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                        bulkCopy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                        bulkCopy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                        bulkCopy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                        bulkCopy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                        bulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                        bulkCopy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                        bulkCopy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                        bulkCopy.ColumnMappings.Add("VERBAND", "VERBAND");
                        bulkCopy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                        bulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                        bulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                        bulkCopy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                        bulkCopy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                        bulkCopy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                        bulkCopy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                        bulkCopy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");

                        // The name only labels the in-memory table. The rows go to tabellenname.
                        DataTable table = new DataTable(typeof(StammDebitoren).Name);

                        // This one property array sets both the column order and the order of
                        // values per row, so column j always receives property j's value.
                        PropertyInfo[] _eigeschaften = typeof(StammDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var propertyInfo in _eigeschaften)
                        {
                            // A column added by name alone is typed as string, so every value is
                            // held as text in the DataTable. The copy has to convert it to the
                            // destination column's type.
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // Counts the rows currently held in table, not the rows written overall.
                        // It is reset to 0 after each flush.
                        Int64 i = 0;
                        // The explicit type in foreach casts each IDataItem to StammDebitoren.
                        foreach (StammDebitoren item in list)
                        {

                            var values = new Object[_eigeschaften.Length];
                            for (var j = 0; j < _eigeschaften.Length; j++)
                            {
                                // GetValue reads the property of item through reflection.
                                // values[j] lines up with column j because both come from
                                // _eigeschaften.
                                values[j] = _eigeschaften[j].GetValue(item, null);
                            }

                            table.Rows.Add(values);
                            i++;

                            // Flushing at 50,000 rows limits how many rows the DataTable holds at
                            // once. Example: 120,000 items give writes of 50,000 and 50,000 inside
                            // the loop, then 20,000 after it. With exactly 100,000 items, the
                            // write after the loop sends an empty table.
                            if (i == 50000)
                            {
                                bulkCopy.WriteToServer(table);
                                // Clear removes the rows but keeps the columns, so the same table
                                // is refilled for the next chunk.
                                table.Clear();
                                i = 0;
                            }
                        }
                        // The caller's list is emptied before the last write, and the rows it
                        // still needs are already in table. The finally block clears the list
                        // again, so it ends empty on every path.
                        list.Clear();
                        // Sends the remaining rows. For an empty list this writes an empty table,
                        // and the method still returns true.
                        bulkCopy.WriteToServer(table);
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The message box appears only when Statics.ApplicationRunOnpremise is set, and it
                // blocks until it is dismissed. Its caption names the method, so the failing
                // record type can be told apart. Logging follows in both cases.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // Exceptions from the connection helper, the mappings, the casts, reflection and
                // WriteToServer all end here.
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs after every exit, including the early return on a failed connection and the
                // error path. The caller therefore gets an empty list back after any insert
                // attempt.
                list.Clear();
            }
            // Reached only when the connection flag was true and no exception occurred.
            return true;
        }

        /// <summary>
        /// Follows the same steps as Insert_StammDebitoren, with the same column mappings. Here the
        /// items are cast to StammKreditoren and the DataTable is built from that type's
        /// properties, so every mapped name must exist as a StammKreditoren property.
        /// </summary>
        internal bool Insert_StammKreditoren(List<IDataItem> list, string tabellenname)
        {
            try
            {

                // Each call opens a fresh connection from the current property values. The
                // connection is disposed when the block ends.
                using (SqlConnection _verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(Server: server, Datenbank: database, User: user, Password: password, KeineFehlermeldung: out Boolean _erfolgsmeldung))
                {

                    // On a failed connection the method returns false after a log entry, and the
                    // finally block still clears the list.
                    if (!_erfolgsmeldung)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // No transaction is passed here either, so 50,000-row chunks that were already
                    // written remain if a later chunk fails.
                    using (var bulkCopy = new SqlBulkCopy(_verbindung))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Mappings match source and destination by name. Only the columns listed
                        // here are copied.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        bulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                        bulkCopy.ColumnMappings.Add("STRASSE", "STRASSE");
                        bulkCopy.ColumnMappings.Add("PLZ", "PLZ");
                        bulkCopy.ColumnMappings.Add("ORT", "ORT");
                        bulkCopy.ColumnMappings.Add("LAND", "LAND");
                        bulkCopy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                        bulkCopy.ColumnMappings.Add("ANREDE", "ANREDE");
                        bulkCopy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                        bulkCopy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                        bulkCopy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                        bulkCopy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                        bulkCopy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                        bulkCopy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                        bulkCopy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                        bulkCopy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                        bulkCopy.ColumnMappings.Add("MOBIL", "MOBIL");
                        bulkCopy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                        bulkCopy.ColumnMappings.Add("DFUE", "DFUE");
                        bulkCopy.ColumnMappings.Add("EMAIL", "EMAIL");
                        bulkCopy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                        bulkCopy.ColumnMappings.Add("USTID", "USTID");
                        bulkCopy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                        bulkCopy.ColumnMappings.Add("IBAN1", "IBAN1");
                        bulkCopy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                        bulkCopy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                        bulkCopy.ColumnMappings.Add("IBAN2", "IBAN2");
                        bulkCopy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                        bulkCopy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                        bulkCopy.ColumnMappings.Add("IBAN3", "IBAN3");
                        bulkCopy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                        bulkCopy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                        bulkCopy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                        bulkCopy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        bulkCopy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                        bulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        bulkCopy.ColumnMappings.Add("ZAHLSL", "ZAHLSL");
                        bulkCopy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                        bulkCopy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                        bulkCopy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                        bulkCopy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                        bulkCopy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                        bulkCopy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                        bulkCopy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                        bulkCopy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                        bulkCopy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                        bulkCopy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                        bulkCopy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                        bulkCopy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                        bulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                        bulkCopy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                        bulkCopy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                        bulkCopy.ColumnMappings.Add("VERBAND", "VERBAND");
                        bulkCopy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                        bulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                        bulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                        bulkCopy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                        bulkCopy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                        bulkCopy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                        bulkCopy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                        bulkCopy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");

                        DataTable table = new DataTable(typeof(StammKreditoren).Name);

                        // Both the column creation and the per-row values use this array, which
                        // keeps each value under the right column.
                        PropertyInfo[] _eigeschaften = typeof(StammKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var propertyInfo in _eigeschaften)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // Counts only the rows waiting in table, from 0 up to 50,000.
                        Int64 i = 0;
                        // Every element must be a StammKreditoren. Any other IDataItem ends in the
                        // catch, and the method returns false.
                        foreach (StammKreditoren item in list)
                        {

                            var values = new Object[_eigeschaften.Length];
                            for (var j = 0; j < _eigeschaften.Length; j++)
                            {
                                values[j] = _eigeschaften[j].GetValue(item, null);
                            }

                            table.Rows.Add(values);
                            i++;

                            // Same 50,000-row flush as the debtor insert. Example: 70,000 items
                            // give one write of 50,000 in the loop and one of 20,000 after it.
                            if (i == 50000)
                            {
                                bulkCopy.WriteToServer(table);
                                table.Clear();
                                i = 0;
                            }
                        }
                        // The list is cleared before the final write, and the pending rows already
                        // sit in table.
                        list.Clear();
                        // Writes the last partial chunk, or an empty table when the count was a
                        // multiple of 50,000 or the list was empty.
                        bulkCopy.WriteToServer(table);
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Shown only in the on-premise mode. The error is logged in every mode.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Empties the caller's list on success, on a connection failure and on an
                // exception alike.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Uses the same connection, error and list-clearing handling as the methods above, but for
        /// StammSachkonto items, with account columns and twelve Planzahl columns mapped. Unlike
        /// the debtor and creditor inserts it has no row limit. All items are held in one DataTable
        /// and sent in a single WriteToServer call, so memory grows with the length of the list.
        /// </summary>
        internal bool Insert_StammSachkonten(List<IDataItem> list, string tabellenname)
        {
            try
            {

                // The out flag decides whether the bulk copy runs at all. The connection is
                // disposed at the end of the block.
                using (SqlConnection _verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(Server: server, Datenbank: database, User: user, Password: password, KeineFehlermeldung: out Boolean _erfolgsmeldung))
                {

                    if (!_erfolgsmeldung)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(_verbindung))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        // One timeout covers the single write of all rows, so a large list has to
                        // finish within Statics.TimeoutInsert seconds.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // As above, only these names are copied. Each must match a StammSachkonto
                        // property and a column of tabellenname.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        bulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        bulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                        bulkCopy.ColumnMappings.Add("KONTENART", "KONTENART");
                        bulkCopy.ColumnMappings.Add("STEUERSLBeginnWJ", "STEUERSLBeginnWJ");
                        bulkCopy.ColumnMappings.Add("STEUERSLEndeWJ", "STEUERSLEndeWJ");
                        bulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                        bulkCopy.ColumnMappings.Add("KOST2EiNGABE", "KOST2EiNGABE");
                        bulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                        bulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                        bulkCopy.ColumnMappings.Add("UNTERKONTENJA", "UNTERKONTENJA");
                        bulkCopy.ColumnMappings.Add("PlanzahlGesamt", "PlanzahlGesamt");
                        bulkCopy.ColumnMappings.Add("Planzahl1", "Planzahl1");
                        bulkCopy.ColumnMappings.Add("Planzahl2", "Planzahl2");
                        bulkCopy.ColumnMappings.Add("Planzahl3", "Planzahl3");
                        bulkCopy.ColumnMappings.Add("Planzahl4", "Planzahl4");
                        bulkCopy.ColumnMappings.Add("Planzahl5", "Planzahl5");
                        bulkCopy.ColumnMappings.Add("Planzahl6", "Planzahl6");
                        bulkCopy.ColumnMappings.Add("Planzahl7", "Planzahl7");
                        bulkCopy.ColumnMappings.Add("Planzahl8", "Planzahl8");
                        bulkCopy.ColumnMappings.Add("Planzahl9", "Planzahl9");
                        bulkCopy.ColumnMappings.Add("Planzahl10", "Planzahl10");
                        bulkCopy.ColumnMappings.Add("Planzahl11", "Planzahl11");
                        bulkCopy.ColumnMappings.Add("Planzahl12", "Planzahl12");

                        DataTable table = new DataTable(typeof(StammSachkonto).Name);

                        // Columns and row values both follow this array's order.
                        PropertyInfo[] _eigeschaften = typeof(StammSachkonto).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var propertyInfo in _eigeschaften)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // There is no counter or chunking here. The loop only fills the table, and
                        // every row stays in memory until the write below.
                        foreach (StammSachkonto item in list)
                        {

                            var values = new Object[_eigeschaften.Length];
                            for (var j = 0; j < _eigeschaften.Length; j++)
                            {
                                values[j] = _eigeschaften[j].GetValue(item, null);
                            }

                            table.Rows.Add(values);
                        }
                        // The table already holds every row, so emptying the caller's list here
                        // loses nothing.
                        list.Clear();
                        // A single write sends all rows gathered from the list. For an empty list
                        // it sends an empty table.
                        bulkCopy.WriteToServer(table);
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Clears the list on every exit path, as the other inserts do.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Inserts StammUnterkonto items, mapping the sub-account number, name and account kind
        /// plus twelve UKTO_Saldo columns. Like the Sachkonten insert it sends all rows in one
        /// write, with the same connection, error and list handling.
        /// </summary>
        internal bool Insert_StammUnterkonten(List<IDataItem> list, string tabellenname)
        {
            try
            {

                // Opens a connection of its own, independent of any earlier insert call on this
                // instance.
                using (SqlConnection _verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(Server: server, Datenbank: database, User: user, Password: password, KeineFehlermeldung: out Boolean _erfolgsmeldung))
                {

                    if (!_erfolgsmeldung)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(_verbindung))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Only the names mapped here are copied. A StammUnterkonto property that
                        // is not listed is left out of the insert.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                        bulkCopy.ColumnMappings.Add("UKTO_KONTONR", "UKTO_KONTONR");
                        bulkCopy.ColumnMappings.Add("UKTO_KONTOBEZEICHNUNG", "UKTO_KONTOBEZEICHNUNG");
                        bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        bulkCopy.ColumnMappings.Add("Konto_Ukto_KurzBez", "Konto_Ukto_KurzBez");
                        bulkCopy.ColumnMappings.Add("KONTENART", "KONTENART");

                        // The twelve balance columns are mapped by name like the rest, so their
                        // position in the class does not matter.
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo1", "UKTO_Saldo1");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo2", "UKTO_Saldo2");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo3", "UKTO_Saldo3");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo4", "UKTO_Saldo4");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo5", "UKTO_Saldo5");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo6", "UKTO_Saldo6");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo7", "UKTO_Saldo7");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo8", "UKTO_Saldo8");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo9", "UKTO_Saldo9");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo10", "UKTO_Saldo10");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo11", "UKTO_Saldo11");
                        bulkCopy.ColumnMappings.Add("UKTO_Saldo12", "UKTO_Saldo12");
           

                        DataTable table = new DataTable(typeof(StammUnterkonto).Name);

                        // The property array drives both the column list and the per-row values,
                        // which keeps them aligned.
                        PropertyInfo[] _eigeschaften = typeof(StammUnterkonto).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var propertyInfo in _eigeschaften)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // Casts each element to StammUnterkonto. A different IDataItem type raises
                        // InvalidCastException, and the method returns false.
                        foreach (StammUnterkonto item in list)
                        {

                            var values = new Object[_eigeschaften.Length];
                            for (var j = 0; j < _eigeschaften.Length; j++)
                            {
                                values[j] = _eigeschaften[j].GetValue(item, null);
                            }

                            table.Rows.Add(values);
                        }
                        list.Clear();
                        // One write for all rows, limited by a single BulkCopyTimeout.
                        bulkCopy.WriteToServer(table);
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammUnterkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // The list ends empty whether the write succeeded or not.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Inserts StammKost1 items with eighteen mapped columns. It uses the same single-write
        /// pattern and the same connection, error and list handling as the Sachkonten and
        /// Unterkonten inserts.
        /// </summary>
        internal bool Insert_StammKost1(List<IDataItem> list, string tabellenname)
        {
            try
            {

                using (SqlConnection _verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(Server: server, Datenbank: database, User: user, Password: password, KeineFehlermeldung: out Boolean _erfolgsmeldung))
                {

                    if (!_erfolgsmeldung)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(_verbindung))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Because SqlBulkCopy matches source and destination columns by name, the
                        // order of these mappings does not have to follow the order of the
                        // StammKost1 properties.
                        bulkCopy.ColumnMappings.Add("Abgerechnet", "Abgerechnet");
                        bulkCopy.ColumnMappings.Add("AbgerechnetDatum", "AbgerechnetDatum");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("KostId", "KostId");
                        bulkCopy.ColumnMappings.Add("Leitkostenstelle", "Leitkostenstelle");
                        bulkCopy.ColumnMappings.Add("Kurzbezeichnung", "Kurzbezeichnung");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("Notiz", "Notiz");
                        bulkCopy.ColumnMappings.Add("Nummer", "Nummer");
                        bulkCopy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Nr_Kurzbezeichnung", "Nr_Kurzbezeichnung");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("Startdatum", "Startdatum");
                        bulkCopy.ColumnMappings.Add("Typ", "Typ");
                        bulkCopy.ColumnMappings.Add("Verantwortlich", "Verantwortlich");
                        bulkCopy.ColumnMappings.Add("Vortrag", "Vortrag");

                        DataTable table = new DataTable(typeof(StammKost1).Name);

                        // Columns come from the public instance properties of StammKost1, so each
                        // source name mapped above must be among them.
                        PropertyInfo[] _eigeschaften = typeof(StammKost1).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var propertyInfo in _eigeschaften)
                        {
                            table.Columns.Add(propertyInfo.Name);
                        }

                        // The cast to StammKost1 fails for any other IDataItem type, and that
                        // failure ends in the catch.
                        foreach (StammKost1 item in list)
                        {

                            var values = new Object[_eigeschaften.Length];
                            for (var j = 0; j < _eigeschaften.Length; j++)
                            {
                                values[j] = _eigeschaften[j].GetValue(item, null);
                            }
                            table.Rows.Add(values);
                        }
                        list.Clear();
                        // Writes all collected rows after the caller's list has been cleared. The
                        // DataTable still holds the values, so clearing the list first does not
                        // lose them.
                        bulkCopy.WriteToServer(table);
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // As in the other inserts, the blocking message box appears only in the on-premise
                // mode, and the log entry follows either way.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_StammKost1", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Clears the caller's list on every path, as in the other inserts.
                list.Clear();
            }
            // Returns true only when the connection flag was set and nothing threw. An empty list
            // also gives true.
            return true;
        }
    }
}
