/*
 * Copies lists of in-memory bookkeeping items into SQL Server tables, with one loader per item
 * type. Ledger entries go in batches, and three kinds of balance rows each go in a single write.
 * Every loader builds a connection string from the class's Server, Dbo, User and Password members
 * and opens its own connection. It then maps source columns to destination columns by name and
 * fills an untyped DataTable whose columns are the item type's public properties, read through
 * reflection. The list passed in is consumed and is empty after the call on every path. Failures
 * are caught and shown in a message box titled with the loader's name instead of being thrown, and
 * the connection is disposed at the end of every call.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
{
    /// <summary>
    /// Writes lists of bookkeeping items into SQL Server tables with SqlBulkCopy. There is one
    /// method per item type, and each opens its own connection.
    /// </summary>
    public partial class BulkInsert
    {
        /// <summary>
        /// Loads KontenblattSachkonten items into the table tabellenname, in batches of 50,000
        /// rows.
        /// </summary>
        internal void Insert_KontenblattSachkonten(List<IDataItem> list, string tabellenname)
        {
            // Server, Dbo, User and Password must be set before calling. They are put into the
            // connection string as they are, with SQL Server authentication.
            SqlConnection cnn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            // Everything that can fail sits inside this try, from opening the connection to the
            // last write, so no exception leaves the method. The caller has no return value or
            // exception from which to learn that the load failed.
            try
            {
                // A connection that has just been created starts Closed, so this check always
                // passes and Open always runs. A failed Open jumps straight to the catch with
                // nothing written.
                if (!(cnn.State == System.Data.ConnectionState.Open))
                {
                    cnn.Open();
                }
                // The bulk copy is built on a connection that is already open, so disposing it at
                // the end of the using block leaves that connection open. That is why the finally
                // block disposes the connection separately.
                using (SqlBulkCopy sqlBulk = new SqlBulkCopy(cnn))
                {
                    // The table name goes to the server as given. The DataTable's own name, set
                    // further down, plays no part in choosing the destination.
                    sqlBulk.DestinationTableName = tabellenname;
                    // A timeout of 0 means no limit, so a large load is never cut off by the
                    // bulk-copy timeout.
                    sqlBulk.BulkCopyTimeout = 0;

                    // Once any mapping is added, only mapped columns are copied. A property with
                    // no mapping is left out, and a mapping whose source or destination name
                    // doesn't exist makes WriteToServer fail. Matching is by name, so the property
                    // order returned by reflection doesn't matter.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("OrgIdName", "OrgIdName"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("MandantId", "MandantId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WjId", "WjId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Mandant", "Mandant"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Wirtschaftsjahr", "Wirtschaftsjahr"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Exportdatum", "Exportdatum"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KONTO", "KONTO"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHUNGSKREIS", "BUCHUNGSKREIS"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHUNGSSL", "BUCHUNGSSL"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGDATUM", "BELEGDATUM"));
                    // FkBELEGDATUM and the BELEGDATUM_Jahr, _Monat and _Tag columns are copied as
                    // separate values read from their own properties. Nothing in this method
                    // derives them from BELEGDATUM.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("FkBELEGDATUM", "FkBELEGDATUM"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGDATUM_Jahr", "BELEGDATUM_Jahr"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGDATUM_Monat", "BELEGDATUM_Monat"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGDATUM_Tag", "BELEGDATUM_Tag"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGNR", "BELEGNR"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHSTEUERSL", "BUCHSTEUERSL"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("GEGENKONTO", "GEGENKONTO"));
                    // BETRAG, BETRAG_ABS, BETRAG_SOLL and BETRAG_HABEN likewise arrive as four
                    // independent property values. This method does no arithmetic on amounts.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BETRAG", "BETRAG"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BETRAG_ABS", "BETRAG_ABS"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BETRAG_SOLL", "BETRAG_SOLL"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BETRAG_HABEN", "BETRAG_HABEN"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Vorzeichen", "Vorzeichen"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("ErsteZiffer_1", "ErsteZiffer_1"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("ErsteZiffer_2", "ErsteZiffer_2"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHUNGSTEXT", "BUCHUNGSTEXT"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("HERKUNFT", "HERKUNFT"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("HerkunftText", "HerkunftText"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KOST1", "KOST1"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KOST2", "KOST2"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KOSTMENGE", "KOSTMENGE"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGNR2", "BELEGNR2"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Periode", "Periode"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("ErfassungsDatum", "ErfassungsDatum"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("ErfasstVon", "ErfasstVon"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("AenderungsDatum", "AenderungsDatum"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("GeaendertVon", "GeaendertVon"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("FALLART_13b", "FALLART_13b"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BuchungsJahr", "BuchungsJahr"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BuchungsMonat", "BuchungsMonat"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JournalSeite", "JournalSeite"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WAEHRUNGSID", "WAEHRUNGSID"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WaehrungKuerzel", "WaehrungKuerzel"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WKURS", "WKURS"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("TransaktionsBetrag", "TransaktionsBetrag"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("LEISTUNGSDATUM", "LEISTUNGSDATUM"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BELEGLINK", "BELEGLINK"));
                    // BU_FREIESFELD1 through BU_FREIESFELD20 are mapped one by one, twenty lines
                    // in all, so the destination table needs all twenty columns under exactly
                    // these names.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD1", "BU_FREIESFELD1"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD2", "BU_FREIESFELD2"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD3", "BU_FREIESFELD3"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD4", "BU_FREIESFELD4"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD5", "BU_FREIESFELD5"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD6", "BU_FREIESFELD6"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD7", "BU_FREIESFELD7"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD8", "BU_FREIESFELD8"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD9", "BU_FREIESFELD9"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD10", "BU_FREIESFELD10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD11", "BU_FREIESFELD11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD12", "BU_FREIESFELD12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD13", "BU_FREIESFELD13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD14", "BU_FREIESFELD14"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD15", "BU_FREIESFELD15"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD16", "BU_FREIESFELD16"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD17", "BU_FREIESFELD17"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD18", "BU_FREIESFELD18"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD19", "BU_FREIESFELD19"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BU_FREIESFELD20", "BU_FREIESFELD20"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("m_BuchungsId", "m_BuchungsId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("UktoKONTO", "UktoKONTO"));
                    // ABGESTIMMT is the last mapping. The order of the mappings does not set the
                    // column order in the destination, because each mapping names its own
                    // destination column.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("ABGESTIMMT", "ABGESTIMMT"));

                    // Columns are created from the public instance properties of
                    // KontenblattSachkonten and named after them, so every mapped source name
                    // above must match a property name. Each column is added without a type, so it
                    // holds strings and SQL Server converts the values to the destination column
                    // types on insert.
                    DataTable dt = new DataTable(typeof(KontenblattSachkonten).Name);
                    // Props is read once and used both for the column list and for every row's
                    // values. Column i and values[i] therefore always refer to the same property,
                    // whatever order reflection returns.
                    PropertyInfo[] Props = typeof(KontenblattSachkonten).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    // One column is added per public property, including properties that have no
                    // mapping. Those columns are filled for every row but are never sent.
                    foreach (var Prop in Props)
                    {
                        dt.Columns.Add(Prop.Name);
                    }
                    // _anzahl counts the rows in the current batch, not the items overall, and
                    // goes back to 0 after every batch write.
                    long _anzahl = 0;
                    // Items are read in list order, and the list is not changed during the loop.
                    // Clearing it inside the loop would make the enumerator throw on its next
                    // step, so the Clear comes after the loop.
                    foreach (var item in list)
                    {
                        // The list must hold only KontenblattSachkonten. Any other item throws
                        // here, and the error ends up in the dialog. Batches already written stay
                        // in the table, because no transaction spans the writes.
                        KontenblattSachkonten item1 = (KontenblattSachkonten)item;
                        var values = new object[Props.Length];
                        // i runs over every property, so each column of the row gets a value,
                        // whether it is mapped or not.
                        for(int i= 0 ; i<Props.Length; i++)
                        {
                            // GetValue runs each property getter. A getter that throws ends the
                            // whole load through the catch below, and any full batches written
                            // before that stay in the table.
                            values[i] = Props[i].GetValue(item1, null);
                        }
                        // Rows.Add with an object array fills the columns by position, which is
                        // why values follows the order of Props.
                        dt.Rows.Add(values);
                        _anzahl++;
                        // Rows are sent in batches of 50,000 to keep the DataTable from holding
                        // the whole list. For example, 120,000 items give two writes of 50,000
                        // here and a final write of 20,000 below. With exactly 100,000 items, the
                        // final write gets an empty table.
                        if (_anzahl == 50000)
                        {
                            // The table is cleared and the counter reset after each batch, so no
                            // row is sent twice.
                            sqlBulk.WriteToServer(dt);
                            // Clear removes the rows but keeps the columns, so the same table is
                            // refilled for the next batch without its schema being rebuilt.
                            dt.Clear();
                            _anzahl = 0;
                        }
                    }
                    // The list is emptied once every row is in the DataTable and before the last
                    // write. From here on, the rows still to be written exist only in dt.
                    list.Clear();
                    // Sends whatever is left after the last full batch.
                    sqlBulk.WriteToServer(dt);
                    dt.Clear();
                    dt.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Only the exception's Message is shown, so the stack trace and any inner
                // exception are not visible. The title names the method so the dialog shows which
                // loader failed, and the method then returns normally.
                MessageBox.Show(ex.Message, "Insert_KontenblattSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The caller's list is always emptied, on success and on failure alike, so its
                // contents can't be reused after this call.
                list.Clear();
                // Disposing closes the connection even when opening it or the copy threw.
                cnn.Dispose();
            }
        }

        /// <summary>
        /// Loads SaldenDebitoren items into tabellenname. All rows go to the server in a single
        /// write.
        /// </summary>
        internal void Insert_SaldenDebitoren(List<IDataItem> list, string tabellenname)
        {
            // The connection is built the same way as in the ledger loader, from the same four
            // members.
            SqlConnection cnn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            // The only write is the last step in this try, so a failure before it, such as a
            // failed cast, writes nothing from this call.
            try
            {
                // As in the ledger loader, the new connection is Closed, so Open always runs.
                if (!(cnn.State == System.Data.ConnectionState.Open))
                {
                    cnn.Open();
                }
                using (SqlBulkCopy sqlBulk = new SqlBulkCopy(cnn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    // There is no timeout here either. This matters more than in the batched
                    // loader, because a single write carries every row.
                    sqlBulk.BulkCopyTimeout = 0;

                    // The same 44 mappings appear in all three balance loaders. A column added to
                    // the balance tables has to be added to each of these lists and to each item
                    // type.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("OrgIdName", "OrgIdName"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("MandantId", "MandantId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WjId", "WjId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Mandant", "Mandant"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Wirtschaftsjahr", "Wirtschaftsjahr"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Exportdatum", "Exportdatum"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHUNGSKREIS", "BUCHUNGSKREIS"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KONTO", "KONTO"));
                    // BEZEICHNUNG and Konto_Bezeichnung are mapped as two separate properties, and
                    // nothing here builds one from the other.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BEZEICHNUNG", "BEZEICHNUNG"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Konto_Bezeichnung", "Konto_Bezeichnung"));
                    // EbSaldo, JvkzSoll, JvkZHaben and EndSaldo are taken as they are stored on
                    // the item. No totals are computed or checked here.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("EbSaldo", "EbSaldo"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JvkzSoll", "JvkzSoll"));
                    // JvkZHaben is spelled with a capital Z, unlike JvkzSoll. The property and the
                    // destination column have to use the same spelling for the mapping to find
                    // them.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JvkZHaben", "JvkZHaben"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("EndSaldo", "EndSaldo"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KontenArt", "KontenArt"));
                    // Soll01 through Haben14 are mapped as fourteen Soll and Haben pairs with
                    // two-digit numbers, and each value is read from its own property.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll01", "Soll01"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben01", "Haben01"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll02", "Soll02"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben02", "Haben02"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll03", "Soll03"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben03", "Haben03"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll04", "Soll04"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben04", "Haben04"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll05", "Soll05"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben05", "Haben05"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll06", "Soll06"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben06", "Haben06"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll07", "Soll07"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben07", "Haben07"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll08", "Soll08"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben08", "Haben08"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll09", "Soll09"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben09", "Haben09"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll10", "Soll10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben10", "Haben10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll11", "Soll11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben11", "Haben11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll12", "Soll12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben12", "Haben12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll13", "Soll13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben13", "Haben13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll14", "Soll14"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben14", "Haben14"));
                    // WirtschaftsjahrAnfang is mapped in every loader in this class, including the
                    // ledger loader.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang"));
                    // Columns come from the SaldenDebitoren properties, and the mappings above
                    // select which of them are copied by name.
                    DataTable dt = new DataTable(typeof(SaldenDebitoren).Name);
                    // As in the ledger loader, one Props array drives both the columns and the row
                    // values, so their positions line up.
                    PropertyInfo[] Props = typeof(SaldenDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (var Prop in Props)
                    {
                        dt.Columns.Add(Prop.Name);
                    }

                    // Every item becomes exactly one row. An empty list gives a table that has
                    // columns but no rows, and the write below then sends nothing.
                    foreach (var item in list)
                    {
                        // Any item that is not a SaldenDebitoren throws here, and nothing is
                        // written.
                        SaldenDebitoren item1 = (SaldenDebitoren)item;
                        var values = new object[Props.Length];
                        for (int i = 0; i < Props.Length; i++)
                        {
                            values[i] = Props[i].GetValue(item1, null);
                        }
                        dt.Rows.Add(values);

                    }
                    // Clearing happens only after the loop has finished, so the list is not
                    // changed while it is being enumerated. The rows to write now exist only in
                    // dt.
                    list.Clear();
                    // With no batching, the whole list sits in the DataTable at once before this
                    // single write.
                    sqlBulk.WriteToServer(dt);
                    dt.Clear();
                    dt.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The message text comes from the exception, so this title is what tells the user
                // which of the loaders raised the error.
                MessageBox.Show(ex.Message, "Insert_SaldenDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The list is emptied whether or not the write succeeded.
                list.Clear();
                // This runs only after the message box has been closed, because MessageBox.Show
                // waits for the user. Until then the connection stays open.
                cnn.Dispose();
            }
        }
        /// <summary>
        /// Loads SaldenKreditoren items into tabellenname. It uses the same column set as the
        /// debtor balances, and all rows go in a single write.
        /// </summary>
        internal void Insert_SaldenKreditoren(List<IDataItem> list, string tabellenname)
        {
            // This is the same connection string as in the other loaders. A change to how the
            // connection is built has to be made in all four places.
            SqlConnection cnn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                if (!(cnn.State == System.Data.ConnectionState.Open))
                {
                    cnn.Open();
                }
                // Apart from the item type and the dialog title, this loader matches the debtor
                // balance loader line for line.
                using (SqlBulkCopy sqlBulk = new SqlBulkCopy(cnn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    sqlBulk.BulkCopyTimeout = 0;

                    // The mapping list is identical to the debtor loader's, so SaldenKreditoren
                    // has to expose public properties with all of these names.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("OrgIdName", "OrgIdName"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("MandantId", "MandantId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WjId", "WjId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Mandant", "Mandant"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Wirtschaftsjahr", "Wirtschaftsjahr"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Exportdatum", "Exportdatum"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHUNGSKREIS", "BUCHUNGSKREIS"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KONTO", "KONTO"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BEZEICHNUNG", "BEZEICHNUNG"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Konto_Bezeichnung", "Konto_Bezeichnung"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("EbSaldo", "EbSaldo"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JvkzSoll", "JvkzSoll"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JvkZHaben", "JvkZHaben"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("EndSaldo", "EndSaldo"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KontenArt", "KontenArt"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll01", "Soll01"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben01", "Haben01"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll02", "Soll02"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben02", "Haben02"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll03", "Soll03"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben03", "Haben03"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll04", "Soll04"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben04", "Haben04"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll05", "Soll05"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben05", "Haben05"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll06", "Soll06"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben06", "Haben06"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll07", "Soll07"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben07", "Haben07"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll08", "Soll08"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben08", "Haben08"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll09", "Soll09"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben09", "Haben09"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll10", "Soll10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben10", "Haben10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll11", "Soll11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben11", "Haben11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll12", "Soll12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben12", "Haben12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll13", "Soll13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben13", "Haben13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll14", "Soll14"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben14", "Haben14"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang"));

                    // Columns come from the SaldenKreditoren properties and are matched to the
                    // mappings above by name.
                    DataTable dt = new DataTable(typeof(SaldenKreditoren).Name);
                    // Properties are read from SaldenKreditoren itself, so an item of a derived
                    // type still fills only these columns. Properties that exist only on the
                    // derived type are ignored.
                    PropertyInfo[] Props = typeof(SaldenKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (var Prop in Props)
                    {
                        dt.Columns.Add(Prop.Name);
                    }

                    foreach (var item in list)
                    {
                       // Any item that is not a SaldenKreditoren throws here, and nothing is
                       // written.
                       SaldenKreditoren item1 = (SaldenKreditoren)item;
                        var values = new object[Props.Length];
                        for (int i = 0; i < Props.Length; i++)
                        {
                            values[i] = Props[i].GetValue(item1, null);
                        }
                        dt.Rows.Add(values);

                    }
                    // From this point the list is empty, so if WriteToServer throws, the caller
                    // cannot retry with the same list.
                    list.Clear();
                    // Sends all rows in one write, with no batching.
                    sqlBulk.WriteToServer(dt);
                    dt.Clear();
                    dt.Dispose();
                }
            }
            catch (Exception ex)
            {
                // After the dialog is closed, control returns to the caller normally, so the code
                // after the call runs whether or not any rows were written.
                MessageBox.Show(ex.Message, "Insert_SaldenKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The list is emptied whether or not the write succeeded.
                list.Clear();
                // Disposing releases the connection, and the SqlConnection object cannot be opened
                // again afterwards.
                cnn.Dispose();
            }
        }
        /// <summary>
        /// Loads SaldenSachkonten items into tabellenname. It uses the same column set as the
        /// debtor and creditor balances, and all rows go in a single write.
        /// </summary>
        internal void Insert_SaldenSachkonten(List<IDataItem> list, string tabellenname)
        {
            // Each loader creates its own connection, so calling the four loaders one after
            // another opens and closes four separate connections.
            SqlConnection cnn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);
            try
            {
                if (!(cnn.State == System.Data.ConnectionState.Open))
                {
                    cnn.Open();
                }
                // One SqlBulkCopy serves the whole call. Its mappings are all set before the only
                // write and do not change.
                using (SqlBulkCopy sqlBulk = new SqlBulkCopy(cnn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    sqlBulk.BulkCopyTimeout = 0;
                    // This is the same mapping set as in the debtor and creditor loaders. It is
                    // checked against SaldenSachkonten's property names and the table's columns
                    // only when the write runs.
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("OrgIdName", "OrgIdName"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("MandantId", "MandantId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WjId", "WjId"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Mandant", "Mandant"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Wirtschaftsjahr", "Wirtschaftsjahr"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Exportdatum", "Exportdatum"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BUCHUNGSKREIS", "BUCHUNGSKREIS"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KONTO", "KONTO"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("BEZEICHNUNG", "BEZEICHNUNG"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Konto_Bezeichnung", "Konto_Bezeichnung"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("EbSaldo", "EbSaldo"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JvkzSoll", "JvkzSoll"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("JvkZHaben", "JvkZHaben"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("EndSaldo", "EndSaldo"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("KontenArt", "KontenArt"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll01", "Soll01"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben01", "Haben01"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll02", "Soll02"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben02", "Haben02"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll03", "Soll03"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben03", "Haben03"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll04", "Soll04"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben04", "Haben04"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll05", "Soll05"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben05", "Haben05"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll06", "Soll06"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben06", "Haben06"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll07", "Soll07"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben07", "Haben07"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll08", "Soll08"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben08", "Haben08"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll09", "Soll09"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben09", "Haben09"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll10", "Soll10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben10", "Haben10"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll11", "Soll11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben11", "Haben11"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll12", "Soll12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben12", "Haben12"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll13", "Soll13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben13", "Haben13"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Soll14", "Soll14"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("Haben14", "Haben14"));
                    sqlBulk.ColumnMappings.Add(new SqlBulkCopyColumnMapping("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang"));

                    // Columns come from the SaldenSachkonten properties and are matched to the
                    // mappings above by name.
                    DataTable dt = new DataTable(typeof(SaldenSachkonten).Name);
                    // Props reflects SaldenSachkonten. Any public property of that type without a
                    // mapping becomes a DataTable column that is never copied.
                    PropertyInfo[] Props = typeof(SaldenSachkonten).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (var Prop in Props)
                    {
                        dt.Columns.Add(Prop.Name);
                    }

                    // Each item is cast before any of its values are read, so an item of the wrong
                    // type fails before a partial row is added.
                    foreach (var item in list)
                    {
                        // Any item that is not a SaldenSachkonten throws here, and nothing is
                        // written.
                        SaldenSachkonten item1 = (SaldenSachkonten)item;
                        var values = new object[Props.Length];
                        for (int i = 0; i < Props.Length; i++)
                        {
                            values[i] = Props[i].GetValue(item1, null);
                        }
                        dt.Rows.Add(values);

                    }
                    // On success, the Clear in finally then finds the list already empty. On a
                    // failure before this line, that later Clear is the one that empties the list.
                    list.Clear();
                    // Sends all rows in one write, with no batching.
                    sqlBulk.WriteToServer(dt);
                    dt.Clear();
                    dt.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The title is the method name, following the same pattern as the other loaders.
                MessageBox.Show(ex.Message, "Insert_SaldenSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The list is emptied whether or not the write succeeded.
                list.Clear();
                // This is the last step of every call. The connection is released even after the
                // error dialog, so no connection stays open between loader calls.
                cnn.Dispose();
            }
        }
    }
}
