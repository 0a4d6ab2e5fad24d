/*
 * Copies in-memory master-data records into SQL Server tables with SqlBulkCopy, one method per
 * record type: StammDebitoren, StammKreditoren, StammSachkonto, StammUnterkonto and StammKost1.
 * Each method opens its own connection from the class's Server, Dbo, User and Password values and
 * builds a DataTable whose columns are the public instance properties of its record type. It fills
 * one row per list item by reflection and writes the rows to the table the caller names. The
 * StammDebitoren and StammKreditoren methods send rows in blocks of 50000, while the other three
 * send the whole list in one write. Every method shows any exception in a message box instead of
 * throwing, and empties the caller's list whatever the outcome.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
{
    public partial class BulkInsert
    {
        #region methods instance

        /// <summary>
        /// Every item in the list must be a StammDebitoren, and the destination table must have the
        /// mapped columns below. Rows go to the server in blocks of 50000 plus a final remainder,
        /// so the DataTable never holds more than one block. The method returns normally even when
        /// the copy fails, because the error ends in the message box.
        /// </summary>
        internal void Insert_StammDebitoren(List<IDataItem> list, string tabellenname)
        {
            // Builds a SQL Server login connection string by joining the four values. The
            // connection is created fresh on each call and is disposed in finally.
            SqlConnection sqlConnection = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                // A connection created on the line above starts Closed, so this check always leads
                // to Open. If Open fails, for example on a wrong server or login, control goes
                // straight to the catch.
                if (sqlConnection.State != ConnectionState.Open)
                {
                    sqlConnection.Open();
                }

                // The using block disposes the bulk copy even when a write throws. The connection
                // is disposed separately in finally, after this block.
                using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
                {
                    // The caller chooses the destination table. The DataTable name set below plays
                    // no part in where the rows go.
                    sqlBulkCopy.DestinationTableName = tabellenname; //name of the database table
                    // A timeout of 0 means no time limit for each WriteToServer, which lets a
                    // 50000-row block finish on a slow server.
                    sqlBulkCopy.BulkCopyTimeout = 0;
                    // Because mappings are present, only these named columns are copied. A
                    // property added to StammDebitoren reaches the table only if a line for it is
                    // added here. Each source name must match a property name exactly as spelled,
                    // because the DataTable columns are named after the properties. A name with no
                    // matching column makes WriteToServer throw.
                    sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
                    sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                    sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                    sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                    sqlBulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    sqlBulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                    sqlBulkCopy.ColumnMappings.Add("STRASSE", "STRASSE");
                    sqlBulkCopy.ColumnMappings.Add("PLZ", "PLZ");
                    sqlBulkCopy.ColumnMappings.Add("ORT", "ORT");
                    sqlBulkCopy.ColumnMappings.Add("LAND", "LAND");
                    sqlBulkCopy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                    sqlBulkCopy.ColumnMappings.Add("ANREDE", "ANREDE");
                    sqlBulkCopy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                    sqlBulkCopy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                    sqlBulkCopy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                    sqlBulkCopy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                    sqlBulkCopy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                    sqlBulkCopy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                    sqlBulkCopy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                    sqlBulkCopy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                    sqlBulkCopy.ColumnMappings.Add("MOBIL", "MOBIL");
                    sqlBulkCopy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                    sqlBulkCopy.ColumnMappings.Add("DFUE", "DFUE");
                    sqlBulkCopy.ColumnMappings.Add("EMAIL", "EMAIL");
                    sqlBulkCopy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                    sqlBulkCopy.ColumnMappings.Add("USTID", "USTID");
                    sqlBulkCopy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                    sqlBulkCopy.ColumnMappings.Add("IBAN1", "IBAN1");
                    sqlBulkCopy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                    sqlBulkCopy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                    sqlBulkCopy.ColumnMappings.Add("IBAN2", "IBAN2");
                    sqlBulkCopy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                    sqlBulkCopy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                    sqlBulkCopy.ColumnMappings.Add("IBAN3", "IBAN3");
                    sqlBulkCopy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                    sqlBulkCopy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                    sqlBulkCopy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                    sqlBulkCopy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                    sqlBulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                    sqlBulkCopy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                    sqlBulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                    sqlBulkCopy.ColumnMappings.Add("ZAHLSL", "ZAHLSL");
                    sqlBulkCopy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                    sqlBulkCopy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                    sqlBulkCopy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                    sqlBulkCopy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                    sqlBulkCopy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                    sqlBulkCopy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                    sqlBulkCopy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                    sqlBulkCopy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                    sqlBulkCopy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                    sqlBulkCopy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                    sqlBulkCopy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                    sqlBulkCopy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                    sqlBulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                    sqlBulkCopy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                    sqlBulkCopy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                    sqlBulkCopy.ColumnMappings.Add("VERBAND", "VERBAND");
                    sqlBulkCopy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                    sqlBulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                    sqlBulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");

                    //set the destinationTable as per records
                    DataTable dataTable = new DataTable(typeof(StammDebitoren).Name);
                    // The DataTable columns come from these properties. The order reflection
                    // returns them in does not matter, because the mappings match columns by name.
                    PropertyInfo[] props = typeof(StammDebitoren).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    //add columns to destinationTable as per record
                    foreach (var prop in props)
                    {
                        // A column added by name alone gets the default string type. So each
                        // property value is held as text and converted to the destination column
                        // type during the write, and a value the destination cannot take makes the
                        // write throw.
                        dataTable.Columns.Add(prop.Name);
                    }

                    // Counts the rows added since the last write. It goes back to 0 after each
                    // block, so it never goes above 50000.
                    long conter = 0;
                    // The explicit type in foreach casts each IDataItem. An item of any other type
                    // throws InvalidCastException, which stops the loop after any earlier blocks
                    // have already been sent.
                    foreach (StammDebitoren item in list)
                    {
                        //add rows to destinationTable as per record
                        var values = new object[props.Length];
                        for (int i = 0; i < props.Length; i++)
                        {
                            // values[i] is read from props[i], the same order in which the columns
                            // were added, so each value lands in its own property's column. A null
                            // property value becomes a database NULL.
                            values[i] = props[i].GetValue(item, null);
                        }
                        dataTable.Rows.Add(values);

                        // With 120000 items, blocks are written after item 50000 and item 100000,
                        // and the last 20000 rows go out in the final write below.
                        conter++;
                        //write dataTable to sqlBulkCopy
                        if (conter == 50000)
                        {
                            // No transaction is passed to the bulk copy. So blocks already written
                            // stay in the table if a later block or the final write fails.
                            sqlBulkCopy.WriteToServer(dataTable);
                            // Clear removes the rows but keeps the columns, so the same table
                            // layout is reused for the next block.
                            dataTable.Clear();
                            conter = 0;
                        }
                    }

                    // The items are already copied into the DataTable, so emptying the list here
                    // does not affect the final write. If the list is empty, or its length is an
                    // exact multiple of 50000, that final write sends a table with no rows.
                    list.Clear();
                    //write rest to sqlBulkCopy the rest
                    sqlBulkCopy.WriteToServer(dataTable);
                    dataTable.Clear();
                    dataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Shows the exception text with the method name as the caption. MessageBox.Show
                // blocks the calling thread until the user closes it, and the exception is not
                // rethrown.
                MessageBox.Show(ex.Message, "Insert_StammDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs after success and after failure, so the caller's list is empty when the
                // method returns. On success it was already cleared above.
                list.Clear();
                // Disposing closes the connection. It also runs when Open itself failed.
                sqlConnection.Dispose();
            }
        }

        /// <summary>
        /// Follows the same steps as Insert_StammDebitoren for StammKreditoren items. It has its
        /// own copy of the same column list and the same 50000-row blocks, so a change to one
        /// method's mappings does not carry over to the other.
        /// </summary>
        internal void Insert_StammKreditoren(List<IDataItem> list, string tabellenname)
        {
            // Each call opens a separate connection, so calls to different Insert methods share no
            // open connection.
            SqlConnection sqlConnection = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                // A newly built connection is Closed, so Open always runs here. A failure jumps to
                // the catch, which leaves the list cleared and nothing written.
                if (sqlConnection.State != ConnectionState.Open)
                {
                    sqlConnection.Open();
                }

                using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
                {
                    sqlBulkCopy.DestinationTableName = tabellenname; //name of the database table
                    // 0 means no time limit for each block write.
                    sqlBulkCopy.BulkCopyTimeout = 0;
                    // Each source name must match a StammKreditoren property, and each destination
                    // name must match a column of the table named tabellenname.
                    sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
                    sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                    sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                    sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                    sqlBulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    sqlBulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                    sqlBulkCopy.ColumnMappings.Add("STRASSE", "STRASSE");
                    sqlBulkCopy.ColumnMappings.Add("PLZ", "PLZ");
                    sqlBulkCopy.ColumnMappings.Add("ORT", "ORT");
                    sqlBulkCopy.ColumnMappings.Add("LAND", "LAND");
                    sqlBulkCopy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                    sqlBulkCopy.ColumnMappings.Add("ANREDE", "ANREDE");
                    sqlBulkCopy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                    sqlBulkCopy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                    sqlBulkCopy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                    sqlBulkCopy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                    sqlBulkCopy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                    sqlBulkCopy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                    sqlBulkCopy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                    sqlBulkCopy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                    sqlBulkCopy.ColumnMappings.Add("MOBIL", "MOBIL");
                    sqlBulkCopy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                    sqlBulkCopy.ColumnMappings.Add("DFUE", "DFUE");
                    sqlBulkCopy.ColumnMappings.Add("EMAIL", "EMAIL");
                    sqlBulkCopy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                    sqlBulkCopy.ColumnMappings.Add("USTID", "USTID");
                    sqlBulkCopy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                    sqlBulkCopy.ColumnMappings.Add("IBAN1", "IBAN1");
                    sqlBulkCopy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                    sqlBulkCopy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                    sqlBulkCopy.ColumnMappings.Add("IBAN2", "IBAN2");
                    sqlBulkCopy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                    sqlBulkCopy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                    sqlBulkCopy.ColumnMappings.Add("IBAN3", "IBAN3");
                    sqlBulkCopy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                    sqlBulkCopy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                    sqlBulkCopy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                    sqlBulkCopy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                    sqlBulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                    sqlBulkCopy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                    sqlBulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                    sqlBulkCopy.ColumnMappings.Add("ZAHLSL", "ZAHLSL");
                    sqlBulkCopy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                    sqlBulkCopy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                    sqlBulkCopy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                    sqlBulkCopy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                    sqlBulkCopy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                    sqlBulkCopy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                    sqlBulkCopy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                    sqlBulkCopy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                    sqlBulkCopy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                    sqlBulkCopy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                    sqlBulkCopy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                    sqlBulkCopy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                    sqlBulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                    sqlBulkCopy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                    sqlBulkCopy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                    sqlBulkCopy.ColumnMappings.Add("VERBAND", "VERBAND");
                    sqlBulkCopy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                    sqlBulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                    sqlBulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                    sqlBulkCopy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");

                    //set the destinationTable as per records
                    DataTable dataTable = new DataTable(typeof(StammKreditoren).Name);
                    // Only public instance properties become columns. Static or non-public members
                    // of StammKreditoren are never copied.
                    PropertyInfo[] props = typeof(StammKreditoren).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    //add columns to destinationTable as per record
                    foreach (var prop in props)
                    {
                        dataTable.Columns.Add(prop.Name);
                    }

                    long conter = 0;
                    // The cast to StammKreditoren throws on any other item type, including a
                    // StammDebitoren passed by mistake.
                    foreach (StammKreditoren item in list)
                    {
                        //add rows to destinationTable as per record
                        var values = new object[props.Length];
                        for (int i = 0; i < props.Length; i++)
                        {
                            values[i] = props[i].GetValue(item, null);
                        }
                        dataTable.Rows.Add(values);

                        // With exactly 50000 items, one block is written inside the loop and the
                        // final write then sends an empty table.
                        conter++;
                        //write dataTable to sqlBulkCopy
                        if (conter == 50000)
                        {
                            // Each block is sent as its own write. A failure in a later block
                            // leaves the earlier blocks in the destination.
                            sqlBulkCopy.WriteToServer(dataTable);
                            dataTable.Clear();
                            conter = 0;
                        }
                    }

                    // The rows are already held in the DataTable, so clearing the list here has no
                    // effect on what is written next.
                    list.Clear();
                    //write rest to sqlBulkCopy the rest
                    sqlBulkCopy.WriteToServer(dataTable);
                    dataTable.Clear();
                    dataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The caption names this method so the message can be told apart from the other
                // Insert methods.
                MessageBox.Show(ex.Message, "Insert_StammKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Empties the list even when the copy failed, so the caller cannot retry with the
                // same items.
                list.Clear();
                sqlConnection.Dispose();
            }
        }

        /// <summary>
        /// Writes StammSachkonto items in one step, without blocks. The whole list is held in one
        /// DataTable and sent by a single WriteToServer, so memory use grows with the list length.
        /// </summary>
        internal void Insert_StammSachkonten(List<IDataItem> list, string tabellenname)
        {
            // Builds the same kind of connection string as the other methods, from the same four
            // values.
            SqlConnection sqlConnection = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                // The connection is always Closed at this point, so Open runs, and a login or
                // network failure goes to the catch.
                if (sqlConnection.State != ConnectionState.Open)
                {
                    sqlConnection.Open();
                }

                using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
                {
                    sqlBulkCopy.DestinationTableName = tabellenname; //name of the database table
                    // No time limit applies. This matters here because the whole list goes in one
                    // write.
                    sqlBulkCopy.BulkCopyTimeout = 0;
                    // The mapping set differs from the StammDebitoren one: it adds account type,
                    // tax keys and twelve monthly plan values. Source names keep their mixed case
                    // as written, such as KOST2EiNGABE, and must match StammSachkonto property
                    // names exactly.
                    sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
                    sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                    sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                    sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                    sqlBulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    sqlBulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                    sqlBulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                    sqlBulkCopy.ColumnMappings.Add("KONTENART", "KONTENART");
                    sqlBulkCopy.ColumnMappings.Add("STEUERSLBeginnWJ", "STEUERSLBeginnWJ");
                    sqlBulkCopy.ColumnMappings.Add("STEUERSLEndeWJ", "STEUERSLEndeWJ");
                    sqlBulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                    sqlBulkCopy.ColumnMappings.Add("KOST2EiNGABE", "KOST2EiNGABE");
                    sqlBulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                    sqlBulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                    sqlBulkCopy.ColumnMappings.Add("UNTERKONTENJA", "UNTERKONTENJA");
                    sqlBulkCopy.ColumnMappings.Add("PlanzahlGesamt", "PlanzahlGesamt");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl1", "Planzahl1");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl2", "Planzahl2");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl3", "Planzahl3");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl4", "Planzahl4");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl5", "Planzahl5");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl6", "Planzahl6");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl7", "Planzahl7");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl8", "Planzahl8");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl9", "Planzahl9");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl10", "Planzahl10");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl11", "Planzahl11");
                    sqlBulkCopy.ColumnMappings.Add("Planzahl12", "Planzahl12");

                    //set the destinationTable as per records
                    DataTable dataTable = new DataTable(typeof(StammSachkonto).Name);
                    // Columns come from StammSachkonto's public instance properties. Properties
                    // that are not mapped above are put into the DataTable but are not copied.
                    PropertyInfo[] props = typeof(StammSachkonto).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    //add columns to destinationTable as per record
                    foreach (var prop in props)
                    {
                        dataTable.Columns.Add(prop.Name);
                    }

                    // Each item is cast to StammSachkonto, and a different IDataItem type throws
                    // before anything is written, because the only write comes after this loop.
                    foreach (StammSachkonto item in list)
                    {
                        //add rows to destinationTable as per record
                        var values = new object[props.Length];
                        for (int i = 0; i < props.Length; i++)
                        {
                            // Reads each property by reflection, one GetValue call per property
                            // per item. For n items and p properties that is n times p calls.
                            values[i] = props[i].GetValue(item, null);
                        }
                        dataTable.Rows.Add(values);
                    }

                    // Emptying the list here leaves the rows in the DataTable for the single write
                    // that follows.
                    list.Clear();
                    //write rest to sqlBulkCopy the rest
                    sqlBulkCopy.WriteToServer(dataTable);
                    dataTable.Clear();
                    dataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The error is reported and swallowed, so the caller carries on as if the method
                // had returned normally.
                MessageBox.Show(ex.Message, "Insert_StammSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs whether the write worked or not, which leaves the caller's list empty in
                // both cases.
                list.Clear();
                sqlConnection.Dispose();
            }
        }

        /// <summary>
        /// Writes StammUnterkonto items in a single write. Any exception here, including one from
        /// Open or from a bad cast, is shown in a message box and not rethrown. The list is always
        /// emptied.
        /// </summary>
        internal void Insert_StammUnterkonten(List<IDataItem> list, string tabellenname)
        {
            SqlConnection sqlConnection = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                // A new connection is Closed, so this always calls Open.
                if (sqlConnection.State != ConnectionState.Open)
                {
                    sqlConnection.Open();
                }

                // The bulk copy is disposed at the end of the using block. The connection stays
                // open until finally.
                using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
                {
                    sqlBulkCopy.DestinationTableName = tabellenname; //name of the database table
                    sqlBulkCopy.BulkCopyTimeout = 0;
                    // Mapped by name to StammUnterkonto properties. A mismatch makes the write
                    // throw, which is shown in the message box.
                    sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    // Besides the shared header columns, this mapping carries sub-account number,
                    // name and twelve balance columns named UKTO_Saldo1 to UKTO_Saldo12.
                    sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulkCopy.ColumnMappings.Add("WjId", "WjId");
                    sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                    sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    sqlBulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                    sqlBulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_KONTONR", "UKTO_KONTONR");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_KONTOBEZEICHNUNG", "UKTO_KONTOBEZEICHNUNG");
                    sqlBulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    sqlBulkCopy.ColumnMappings.Add("Konto_Ukto_KurzBez", "Konto_Ukto_KurzBez");
                    sqlBulkCopy.ColumnMappings.Add("KONTENART", "KONTENART");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo1", "UKTO_Saldo1");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo2", "UKTO_Saldo2");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo3", "UKTO_Saldo3");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo4", "UKTO_Saldo4");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo5", "UKTO_Saldo5");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo6", "UKTO_Saldo6");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo7", "UKTO_Saldo7");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo8", "UKTO_Saldo8");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo9", "UKTO_Saldo9");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo10", "UKTO_Saldo10");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo11", "UKTO_Saldo11");
                    sqlBulkCopy.ColumnMappings.Add("UKTO_Saldo12", "UKTO_Saldo12");

                    //set the destinationTable as per records
                    DataTable dataTable = new DataTable(typeof(StammUnterkonto).Name);
                    // Columns are built from StammUnterkonto's public instance properties. Their
                    // order does not matter, because the mappings match by name.
                    PropertyInfo[] props = typeof(StammUnterkonto).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    //add columns to destinationTable as per record
                    foreach (var prop in props)
                    {
                        dataTable.Columns.Add(prop.Name);
                    }

                    // The foreach cast requires every item to be a StammUnterkonto. Because the
                    // write comes after the loop, a wrong item type means no row is written.
                    foreach (StammUnterkonto item in list)
                    {
                        //add rows to destinationTable as per record
                        var values = new object[props.Length];
                        for (int i = 0; i < props.Length; i++)
                        {
                            // Values follow the same index order as the columns, so each value
                            // goes into the column named after the property it came from.
                            values[i] = props[i].GetValue(item, null);
                        }
                        dataTable.Rows.Add(values);
                    }

                    // The rows are already in the DataTable, so emptying the list does not change
                    // what is written.
                    list.Clear();
                    //write rest to sqlBulkCopy the rest
                    sqlBulkCopy.WriteToServer(dataTable);
                    dataTable.Clear();
                    dataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Shows the failure with this method's name as the caption and returns without
                // rethrowing.
                MessageBox.Show(ex.Message, "Insert_StammUnterkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The connection is disposed here on every path, including when Open failed.
                list.Clear();
                sqlConnection.Dispose();
            }
        }

        /// <summary>
        /// Writes StammKost1 items in one write, with no blocks. Its column set differs from the
        /// account methods: no fiscal-year columns, and cost-centre fields such as number, type,
        /// lead cost centre and billing state. Errors go to a message box, and the list is emptied
        /// either way.
        /// </summary>
        internal void Insert_StammKost1(List<IDataItem> list, string tabellenname)
        {
            // A separate connection for this call, built from the same four values as the other
            // methods.
            SqlConnection sqlConnection = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                // The connection is always Closed here, so Open runs, and a failure goes to the
                // catch.
                if (sqlConnection.State != ConnectionState.Open)
                {
                    sqlConnection.Open();
                }

                using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlConnection))
                {
                    sqlBulkCopy.DestinationTableName = tabellenname; //name of the database table
                    // No time limit for the single write.
                    sqlBulkCopy.BulkCopyTimeout = 0;
                    new SqlBulkCopyColumnMapping();
                    // The mappings are listed in a different order from the properties, which is
                    // fine because SqlBulkCopy matches them by name. Each name must equal a
                    // StammKost1 property and a destination column.
                    sqlBulkCopy.ColumnMappings.Add("Abgerechnet", "Abgerechnet");
                    sqlBulkCopy.ColumnMappings.Add("AbgerechnetDatum", "AbgerechnetDatum");
                    sqlBulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                    sqlBulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    sqlBulkCopy.ColumnMappings.Add("KostId", "KostId");
                    sqlBulkCopy.ColumnMappings.Add("Leitkostenstelle", "Leitkostenstelle");
                    sqlBulkCopy.ColumnMappings.Add("Kurzbezeichnung", "Kurzbezeichnung");
                    sqlBulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulkCopy.ColumnMappings.Add("Notiz", "Notiz");
                    sqlBulkCopy.ColumnMappings.Add("Nummer", "Nummer");
                    sqlBulkCopy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                    sqlBulkCopy.ColumnMappings.Add("Nr_Kurzbezeichnung", "Nr_Kurzbezeichnung");
                    sqlBulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    sqlBulkCopy.ColumnMappings.Add("Startdatum", "Startdatum");
                    sqlBulkCopy.ColumnMappings.Add("Typ", "Typ");
                    sqlBulkCopy.ColumnMappings.Add("Verantwortlich", "Verantwortlich");
                    sqlBulkCopy.ColumnMappings.Add("Vortrag", "Vortrag");

                    //set the destinationTable as per records
                    DataTable dataTable = new DataTable(typeof(StammKost1).Name);
                    // Every public instance property of StammKost1 becomes a string column in the
                    // DataTable. Only the mapped ones reach the destination.
                    PropertyInfo[] props = typeof(StammKost1).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    //add columns to destinationTable as per record
                    foreach (var prop in props)
                    {
                        dataTable.Columns.Add(prop.Name);
                    }

                    // The cast to StammKost1 throws on any other item type, which ends in the
                    // catch before the write.
                    foreach (StammKost1 item in list)
                    {
                        //add rows to destinationTable as per record
                        var values = new object[props.Length];
                        for (int i = 0; i < props.Length; i++)
                        {
                            // Copies each property value into the row array in column order, and a
                            // null becomes a database NULL.
                            values[i] = props[i].GetValue(item, null);
                        }
                        dataTable.Rows.Add(values);
                    }

                    // The list can be emptied now, because its items are already copied into rows.
                    list.Clear();
                    //write rest to sqlBulkCopy the rest
                    sqlBulkCopy.WriteToServer(dataTable);
                    dataTable.Clear();
                    dataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The exception message appears with this method's name as the caption, and it is
                // not passed on to the caller.
                MessageBox.Show(ex.Message, "Insert_StammKost1", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs on both paths, so the list is empty and the connection is closed when the
                // method returns.
                list.Clear();
                sqlConnection.Dispose();
            }
        }

        #endregion
    }
}
