/*
 * Copies in-memory record lists into a SQL Server table chosen by the caller, using SqlBulkCopy.
 * Each method opens a connection through Sql_Helper with the class's server, database, user and
 * password fields. It then maps columns by name and builds a DataTable by reflection from the
 * record type's public properties. Insert_Lohn_LohnStatus sends every row in one call with no
 * transaction. The two Kontenblatt methods send rows in 50,000-row batches inside one transaction
 * and commit at the end. Every method reports success as a bool: errors are logged and turned into
 * false rather than thrown, and each method handles the caller's list differently on failure.
 */
using Microsoft.VisualBasic;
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
        /// Writes every LohnStatus item from list into tabellenname with a single WriteToServer
        /// call. It returns true only if that call finished without an exception. The caller's list
        /// ends up empty on every path: the explicit Clear before the copy handles success, and the
        /// finally block handles the early return and the catch.
        /// </summary>
        internal bool Insert_Lohn_LohnStatus(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // The out flag, not an exception, tells whether the connection could be opened.
                // The using block disposes the connection on every exit, including the returns
                // inside it.
                using (var connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var bIsOpen))
                {
                    // With no open connection the method logs and returns false before anything is
                    // built. The finally block below still runs and empties the list.
                    if (!bIsOpen)
                    {
                        ErrorLogger.Log($"Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // No transaction is passed here. Nothing in this method groups the copy with
                    // other work or rolls it back.
                    using (var bulkCopy = new SqlBulkCopy(connection))
                    {
                        // tabellenname is used as given for the destination, so the caller decides
                        // which table receives the rows.
                        bulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is in seconds, and 0 means no limit. A copy that runs
                        // longer throws and ends in the catch block with false.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Each mapping pairs a source DataTable column with a destination column
                        // of the same name. Because the source columns are built from LohnStatus
                        // property names, every source name here must match a public property. A
                        // name missing on either side makes WriteToServer throw. Once any mapping
                        // is added, only mapped columns are sent, so a new property is ignored
                        // until it is listed here.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("AbrMonat", "AbrMonat");
                        bulkCopy.ColumnMappings.Add("AbrMonat_Year", "AbrMonat_Year");
                        bulkCopy.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");
                        bulkCopy.ColumnMappings.Add("Aktion_Undefiniert", "Aktion_Undefiniert");
                        bulkCopy.ColumnMappings.Add("Manuell", "Manuell");
                        bulkCopy.ColumnMappings.Add("Abrechnung", "Abrechnung");
                        bulkCopy.ColumnMappings.Add("ELO2", "ELO2");
                        bulkCopy.ColumnMappings.Add("LStAnmeldung", "LStAnmeldung");
                        bulkCopy.ColumnMappings.Add("LStBescheinigung", "LStBescheinigung");
                        bulkCopy.ColumnMappings.Add("Beitragsmeldung", "Beitragsmeldung");
                        bulkCopy.ColumnMappings.Add("BeitragsmeldungBNZ", "BeitragsmeldungBNZ");
                        bulkCopy.ColumnMappings.Add("BeitragsmeldungBNV", "BeitragsmeldungBNV");
                        bulkCopy.ColumnMappings.Add("DEUEVMeldung", "DEUEVMeldung");
                        bulkCopy.ColumnMappings.Add("AAGAntrag", "AAGAntrag");
                        bulkCopy.ColumnMappings.Add("ZahlstellenMeldung", "ZahlstellenMeldung");
                        bulkCopy.ColumnMappings.Add("ZVKMeldung", "ZVKMeldung");
                        bulkCopy.ColumnMappings.Add("ZVKMeldungMaler", "ZVKMeldungMaler");
                        bulkCopy.ColumnMappings.Add("Buchungsbeleg", "Buchungsbeleg");
                        bulkCopy.ColumnMappings.Add("Verdiensterhebung", "Verdiensterhebung");
                        bulkCopy.ColumnMappings.Add("Zahlung_AN", "Zahlung_AN");
                        bulkCopy.ColumnMappings.Add("Zahlung_Finanzamt", "Zahlung_Finanzamt");
                        bulkCopy.ColumnMappings.Add("Zahlung_Krankenkasse", "Zahlung_Krankenkasse");
                        bulkCopy.ColumnMappings.Add("Zahlung_ZVK", "Zahlung_ZVK");
                        bulkCopy.ColumnMappings.Add("StateZahlFormGehalt", "StateZahlFormGehalt");
                        bulkCopy.ColumnMappings.Add("StateZahlFormVWL", "StateZahlFormVWL");
                        bulkCopy.ColumnMappings.Add("StateZahlFormDauerauftrag", "StateZahlFormDauerauftrag");
                        bulkCopy.ColumnMappings.Add("StateZahlFormPfaendung", "StateZahlFormPfaendung");
                        bulkCopy.ColumnMappings.Add("StateZahlFormAbschlag", "StateZahlFormAbschlag");
                        bulkCopy.ColumnMappings.Add("StateZahlFormKKBeitrag", "StateZahlFormKKBeitrag");
                        bulkCopy.ColumnMappings.Add("StateZahlFormZVKULAK", "StateZahlFormZVKULAK");
                        bulkCopy.ColumnMappings.Add("StateZahlFormZVKOFD", "StateZahlFormZVKOFD");
                        bulkCopy.ColumnMappings.Add("StateZahlFormZVKAllg", "StateZahlFormZVKAllg");
                        bulkCopy.ColumnMappings.Add("StateZahlFormGruppenunfallFirma", "StateZahlFormGruppenunfallFirma");
                        bulkCopy.ColumnMappings.Add("StateZahlFormFALohnsteuer", "StateZahlFormFALohnsteuer");
                        bulkCopy.ColumnMappings.Add("StateZahlFormWertguthaben", "StateZahlFormWertguthaben");
                        bulkCopy.ColumnMappings.Add("StateZahlFormAuslSV", "StateZahlFormAuslSV");
                        bulkCopy.ColumnMappings.Add("MeldungGeruestbau", "MeldungGeruestbau");
                        bulkCopy.ColumnMappings.Add("UploadPZ", "UploadPZ");
                        bulkCopy.ColumnMappings.Add("MeldungBAUDD", "MeldungBAUDD");
                        bulkCopy.ColumnMappings.Add("Lohnnachweis", "Lohnnachweis");

                        // The table name is only a label; the destination is set by
                        // DestinationTableName.
                        var dt = new DataTable(typeof(LohnStatus).Name);
                        // The same ps array drives both the column list and each row's values.
                        // Column i and value i therefore always belong to the same property,
                        // whatever order GetProperties returns.
                        PropertyInfo[] ps = typeof(LohnStatus).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var item in ps)
                        {
                            // Columns.Add with only a name creates a string column, so each
                            // property value is stored in the row in that column type. The copy
                            // then has to convert it to the destination column's type. A value
                            // that cannot be converted makes WriteToServer throw.
                            dt.Columns.Add(item.Name);
                        }

                        // The foreach performs an explicit cast from IDataItem. An item of any
                        // other type throws InvalidCastException, which the catch turns into
                        // false.
                        foreach (LohnStatus item in list)
                        {
                            // A fresh array per item, sized to the property count, so each row
                            // gets exactly one value per column.
                            var values = new object[ps.Length];
                            for (var i = 0; i < ps.Length; i++)
                            {
                                // Reads property i of the current item into slot i, the same
                                // position as column i in the table.
                                values[i] = ps[i].GetValue(item, null);
                            }

                            // Rows.Add fills columns by position from the array, which is why
                            // values must follow the ps order.
                            dt.Rows.Add(values);
                        }
                        // The list is emptied before the copy starts. From here the rows exist
                        // only in dt, so a failing WriteToServer leaves the caller with an empty
                        // list.
                        list.Clear();
                        // One call sends the whole table, so dt holds the full list in memory at
                        // once. An empty list gives a table with no rows, and the method still
                        // returns true.
                        bulkCopy.WriteToServer(dt);
                        // Clear and Dispose run only when the copy succeeded, because an exception
                        // jumps straight to the catch block.
                        dt.Clear();
                        dt.Dispose();
                    }
                }
            }
            catch (Exception exw)
            {
                // The message box only appears on local installations. The error is logged in
                // every case, and the exception is never rethrown; the method returns false
                // instead.
                if (Statics.ApplicationRunOnpremise)
                    _ = MessageBox.Show($"{exw.Message}", "Insert_LohnStatus", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ErrorLogger.Log($"Fehler: ", exw);
                return false;
            }
            finally
            {
                // Runs on every exit from the try, including the early return false and the return
                // in the catch. That guarantees the emptied list in all cases.
                list.Clear();
            }
            // Reached only when the try block completed without returning early or throwing.
            return true;
        }

        /// <summary>
        /// Writes KontenblattDebitoren items in batches of 50,000 rows, all inside one transaction
        /// that is committed after the last batch. On success the list is cleared. On a connection
        /// failure or any exception it returns false and leaves the list as it was, because there
        /// is no finally block.
        /// </summary>
        internal bool Insert_KontenblattDebitoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // The connection comes from the same helper and fields as in
                // Insert_Lohn_LohnStatus and is disposed by the using block on every exit.
                using (var connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var bIsOpen))
                {
                    // Returning here happens before any transaction or write, so the database is
                    // untouched and the list keeps all items.
                    if (!bIsOpen)
                    {
                        ErrorLogger.Log($"Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // The transaction belongs to this connection and is handed to SqlBulkCopy, so
                    // every WriteToServer call below joins it. The using block disposes it on
                    // exit. If Commit has not run by then, disposal rolls the whole transaction
                    // back.
                    using (var transaction = connection.BeginTransaction())
                    using (var bulkCopy = new SqlBulkCopy(connection, SqlBulkCopyOptions.Default, transaction))
                    {
                        // The caller chooses the destination table, and all batches go to the same
                        // table.
                        bulkCopy.DestinationTableName = tabellenname;
                        // The timeout in seconds applies to each WriteToServer call separately, so
                        // every 50,000-row batch gets its own limit.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Every source name must be a public property of KontenblattDebitoren,
                        // because the table columns are built from those property names. A name
                        // without a matching column on either side makes the first WriteToServer
                        // throw.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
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

                        // One DataTable is reused for every batch: it is filled, written and
                        // cleared again.
                        var dt = new DataTable(typeof(KontenblattDebitoren).Name);
                        // The property array fixes both the column order and the value order, so
                        // positions match in every row of every batch.
                        PropertyInfo[] ps = typeof(KontenblattDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var item in ps)
                        {
                            // Untyped columns hold strings; conversion to the destination column
                            // types happens during the copy.
                            dt.Columns.Add(item.Name);
                        }
                        // counter counts rows in the current batch, not the total. It is reset to
                        // 0 after each batch, so it never goes above 50,000.
                        long counter = 0;
                        // An item that is not a KontenblattDebitoren throws. Batches already
                        // written before that item are rolled back with the transaction.
                        foreach (KontenblattDebitoren item in list)
                        {
                            // The array is sized to the property count so Rows.Add receives one
                            // value per column.
                            var values = new object[ps.Length];
                            for (var i = 0; i < ps.Length; i++)
                            {
                                values[i] = ps[i].GetValue(item, null);
                            }

                            // Rows are added in list order, so batch boundaries follow list
                            // positions.
                            dt.Rows.Add(values);
                            counter++;
                            // Example: 120,000 items. Batches are sent when counter reaches 50,000
                            // at items 50,000 and 100,000, and the final call after the loop sends
                            // the remaining 20,000.
                            if (counter == 50000)
                            {
                                // Each batch is written within the transaction. If a later batch
                                // fails, earlier batches are rolled back, so a failed call leaves
                                // no partial import behind.
                                bulkCopy.WriteToServer(dt);
                                // Clearing after each batch stops the next WriteToServer from
                                // sending the same rows again. Without it the first batch would be
                                // inserted twice. The reset counter then starts the next batch at
                                // zero.
                                dt.Clear();
                                counter = 0;
                            }
                        }
                        // Sends whatever is left after the last full batch. With exactly 100,000
                        // items, or with an empty list, the table is empty here and the call sends
                        // no rows.
                        bulkCopy.WriteToServer(dt);
                        // Commit makes all batches visible together. Until this line none of the
                        // inserted rows are committed.
                        transaction.Commit();
                        // Clearing here runs only after every batch has been written and
                        // committed. If an exception is thrown first, the list keeps all its items.
                        list.Clear();
                        // Clear and Dispose are reached only after the commit has succeeded.
                        dt.Clear();
                        dt.Dispose();
                    }
                }
            }
            catch (Exception exw)
            {
                // The dialog title names this method, so an on-premise user can tell which import
                // failed.
                if (Statics.ApplicationRunOnpremise)
                    _ = MessageBox.Show($"{exw.Message}", "Insert_KontenblattDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ErrorLogger.Log($"Fehler: ", exw);
                // False covers cast failures, mapping or type mismatches, timeouts and a failed
                // commit. In each case the transaction is not committed and the list keeps its
                // items.
                return false;
            }
            // Reached only after Commit and the list clear have both completed.
            return true;
        }

        /// <summary>
        /// Same flow as Insert_KontenblattDebitoren, but it copies KontenblattKreditoren postings,
        /// with batches of 50,000 rows written in one transaction. It has no finally block, so
        /// the list stays filled after an error.
        /// </summary>
        internal bool Insert_KontenblattKreditoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // Opened the same way as in the other two methods; the using block disposes the
                // connection on every exit.
                using (var connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var bIsOpen))
                {
                    // This early return leaves the list filled and starts no transaction.
                    if (!bIsOpen)
                    {
                        ErrorLogger.Log($"Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // All WriteToServer calls below share this transaction, so disposal without
                    // Commit undoes every batch already sent.
                    using (var transaction = connection.BeginTransaction())
                    using (var bulkCopy = new SqlBulkCopy(connection, SqlBulkCopyOptions.Default, transaction))
                    {
                        // The caller decides which table receives the Kreditoren rows.
                        bulkCopy.DestinationTableName = tabellenname;
                        // The limit is in seconds and counts separately for each batch call.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // The mapping names are the same, in the same order, as in
                        // Insert_KontenblattDebitoren. Each must also be a public property name of
                        // KontenblattKreditoren, or WriteToServer throws.
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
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

                        // The table is reused across batches and emptied after each write.
                        var dt = new DataTable(typeof(KontenblattKreditoren).Name);
                        // Columns and values both come from this array, so position i always
                        // refers to the same property.
                        PropertyInfo[] ps = typeof(KontenblattKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (var item in ps)
                        {
                            // Each column gets the string type; the copy converts values to the
                            // destination column types.
                            dt.Columns.Add(item.Name);
                        }
                        // counter holds the row count of the current batch only.
                        long counter = 0;
                        // Each item is cast to KontenblattKreditoren; any other IDataItem type
                        // throws InvalidCastException, which ends in the catch with false.
                        foreach (KontenblattKreditoren item in list)
                        {
                            var values = new object[ps.Length];
                            for (var i = 0; i < ps.Length; i++)
                            {
                                // Slot i receives property i of the current item, matching column
                                // i.
                                values[i] = ps[i].GetValue(item, null);
                            }

                            dt.Rows.Add(values);
                            counter++;
                            // Example: 50,001 items. At item 50,000 one full batch is sent and the
                            // table is emptied, and the final call after the loop sends the last
                            // single row.
                            if (counter == 50000)
                            {
                                // Each batch is written within the transaction. A later failure
                                // rolls back batches that were already written.
                                bulkCopy.WriteToServer(dt);
                                // Without this clear, the next write would resend rows that are
                                // already inserted in the transaction.
                                dt.Clear();
                                counter = 0;
                            }
                        }
                        // Sends the rows left after the last full batch; with no leftover rows it
                        // sends nothing.
                        bulkCopy.WriteToServer(dt);
                        // Every batch becomes visible only at this commit.
                        transaction.Commit();
                        // Clearing happens only after the commit. If an exception is thrown,
                        // the caller keeps all items and none of them stays written.
                        list.Clear();
                        dt.Clear();
                        // Disposing the table releases the last batch's schema and is reached only
                        // on success.
                        dt.Dispose();
                    }
                }
            }
            catch (Exception exw)
            {
                // The dialog appears only when Statics.ApplicationRunOnpremise is true; the log
                // entry below is written either way.
                if (Statics.ApplicationRunOnpremise)
                    _ = MessageBox.Show($"{exw.Message}", "Insert_KontenblattKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ErrorLogger.Log($"Fehler: ", exw);
                // The exception is swallowed here; callers see only false, and the logged details
                // carry the cause.
                return false;
            }
            // True means every batch was written and committed and the list has been emptied.
            return true;
        }
    }
}
