/*
 * Loads lists of export records into SQL Server tables with SqlBulkCopy, one method per record
 * type: KanzleiRechPos, KanzleiVorgang, Kost1Bewegung, Kost1Plan and Kost2Bewegung. Each method
 * follows the same steps. It opens a connection from the instance's server, database, user and
 * password. It configures a SqlBulkCopy with the caller's table name, a timeout and column
 * mappings by name. It turns the records into a DataTable by reading the type's public instance
 * properties through reflection, then passes that table and the connection to
 * WriteToServerWithStringLengthHandling. The first two methods send rows in batches of
 * BulkInsertBatchSize and the three cost methods send everything at once; every method clears the
 * caller's list on exit and turns caught exceptions into a false result.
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
        #region ***** Rechnungspositionen

        /// <summary>
        /// Returns true only when the connection helper reported success and no exception reached
        /// the catch block; otherwise it returns false. The list must hold only KanzleiRechPos
        /// items, because the foreach below casts each element and any other type throws
        /// InvalidCastException. Batches are written while later records are still being read, so a
        /// failure in the middle of the list can come after some rows were already handed to the
        /// server.
        /// </summary>
        internal bool Insert_KanzRechnungspositionen(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // The helper reports through success whether the connection can be used. The using
                // disposes the connection on every exit, including the early return and
                // exceptions, before the catch block runs.
                using (var myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var success))
                {
                    if (!success)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // This return still passes through the finally block, so the caller's list
                        // is cleared even though nothing was written. The failure is only logged
                        // and never shown in a dialog, because the catch block is bypassed.
                        return false;
                    }

                    // The bulk copy is built on the helper's connection and does not close it on
                    // dispose. This one instance, with its table name, timeout and mappings, is
                    // reused for every batch.
                    using (var bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        // Konfiguriere SqlBulkCopy
                        bulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout counts seconds per write operation, so each batch gets
                        // the full limit on its own; a value of 0 means no limit.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Mappings are matched by name. Each source name must exist as a DataTable
                        // column, that is, as a public property of KanzleiRechPos, or the write
                        // fails. A property with no mapping is still built into the table but is
                        // never sent. In this method every mapping uses the same name on both
                        // sides.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        bulkCopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Name1", "Name1");
                        bulkCopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        bulkCopy.ColumnMappings.Add("Auftrag", "Auftrag");
                        bulkCopy.ColumnMappings.Add("Auftragsbezeichnung", "Auftragsbezeichnung");
                        bulkCopy.ColumnMappings.Add("Nr_Auftragsbezeichnung", "Nr_Auftragsbezeichnung");
                        bulkCopy.ColumnMappings.Add("LfdNr", "LfdNr");
                        bulkCopy.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
                        bulkCopy.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
                        bulkCopy.ColumnMappings.Add("Nr_Taetigkeitsbezeichnung", "Nr_Taetigkeitsbezeichnung");
                        bulkCopy.ColumnMappings.Add("Priorität", "Priorität");
                        bulkCopy.ColumnMappings.Add("Art", "Art");
                        bulkCopy.ColumnMappings.Add("Status", "Status");
                        bulkCopy.ColumnMappings.Add("RgNr", "RgNr");
                        bulkCopy.ColumnMappings.Add("RgDatum", "RgDatum");
                        bulkCopy.ColumnMappings.Add("FkRgDatum", "FkRgDatum");
                        bulkCopy.ColumnMappings.Add("RgDatum_Jahr", "RgDatum_Jahr");
                        bulkCopy.ColumnMappings.Add("RgDatum_Monat", "RgDatum_Monat");
                        bulkCopy.ColumnMappings.Add("RgDatum_Tag", "RgDatum_Tag");
                        bulkCopy.ColumnMappings.Add("Zeitraum", "Zeitraum");
                        bulkCopy.ColumnMappings.Add("ZeitraumPeriode", "ZeitraumPeriode");
                        bulkCopy.ColumnMappings.Add("ZeitraumJahr", "ZeitraumJahr");
                        bulkCopy.ColumnMappings.Add("Gebuehr", "Gebuehr");
                        bulkCopy.ColumnMappings.Add("USt", "USt");
                        bulkCopy.ColumnMappings.Add("Standort", "Standort");
                        bulkCopy.ColumnMappings.Add("GGW", "GGW");
                        bulkCopy.ColumnMappings.Add("Zehntelsatz", "Zehntelsatz");
                        bulkCopy.ColumnMappings.Add("Multiplikator", "Multiplikator");
                        bulkCopy.ColumnMappings.Add("Stunden", "Stunden");
                        bulkCopy.ColumnMappings.Add("Stundensatz", "Stundensatz");
                        bulkCopy.ColumnMappings.Add("Stueckzahl", "Stueckzahl");
                        bulkCopy.ColumnMappings.Add("Stueckpreis", "Stueckpreis");
                        bulkCopy.ColumnMappings.Add("Festbetrag", "Festbetrag");
                        bulkCopy.ColumnMappings.Add("Pauschale", "Pauschale");
                        bulkCopy.ColumnMappings.Add("Postpauschale", "Postpauschale");
                        bulkCopy.ColumnMappings.Add("Auslagen", "Auslagen");
                        bulkCopy.ColumnMappings.Add("Reisekosten", "Reisekosten");
                        bulkCopy.ColumnMappings.Add("VZintKosten", "VZintKosten");
                        bulkCopy.ColumnMappings.Add("VZextKosten", "VZextKosten");
                        bulkCopy.ColumnMappings.Add("Vorauszahlung", "Vorauszahlung");
                        bulkCopy.ColumnMappings.Add("Erloesaufteilung", "Erloesaufteilung");
                        bulkCopy.ColumnMappings.Add("LEStunden", "LEStunden");
                        bulkCopy.ColumnMappings.Add("KostenIntern", "KostenIntern");
                        bulkCopy.ColumnMappings.Add("KostenExtern", "KostenExtern");
                        bulkCopy.ColumnMappings.Add("DB1", "DB1");
                        bulkCopy.ColumnMappings.Add("DB2", "DB2");
                        bulkCopy.ColumnMappings.Add("DB3", "DB3");
                        bulkCopy.ColumnMappings.Add("DB4", "DB4");
                        bulkCopy.ColumnMappings.Add("HauptansprechpartnerNummer", "HauptansprechpartnerNummer");
                        bulkCopy.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
                        bulkCopy.ColumnMappings.Add("ZustApNummer", "ZustApNummer");
                        bulkCopy.ColumnMappings.Add("ZustAp", "ZustAp");
                        bulkCopy.ColumnMappings.Add("VolleGebuehr", "VolleGebuehr");
                        bulkCopy.ColumnMappings.Add("GebuehrabzglVZ", "GebuehrabzglVZ");
                        bulkCopy.ColumnMappings.Add("UStLeistungsdatum", "UStLeistungsdatum");

                        // DataTable erstellen
                        DataTable table = new DataTable(typeof(KanzleiRechPos).Name);
                        // Columns and row values are both built from this one array, so each value
                        // lands in its own column whatever order reflection returns. The
                        // name-based mappings do not depend on that order.
                        PropertyInfo[] properties = typeof(KanzleiRechPos).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        // Spalten basierend auf Properties erstellen
                        foreach (PropertyInfo prop in properties)
                        {
                            // Columns.Add with only a name creates a string column, so every
                            // property value is held as text in the table and converted to the
                            // destination column type during the copy.
                            table.Columns.Add(prop.Name);
                        }

                        // DataTable mit Daten füllen
                        long sendCounter = 0;
                        // The foreach casts each element to KanzleiRechPos. A null element passes
                        // the cast but then makes GetValue throw, because these are instance
                        // properties.
                        foreach (KanzleiRechPos record in list)
                        {
                            object[] row = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                // A property that returns null leaves DBNull in that cell when the
                                // row is added, so it reaches the server as NULL.
                                row[i] = properties[i].GetValue(record, null);
                            }
                            table.Rows.Add(row);

                            sendCounter++;
                            // The counter goes back to 0 after each flush, so a write happens
                            // every BulkInsertBatchSize rows. For example, 120,000 records with a
                            // size of 50,000 are written at 50,000 and 100,000, and the final call
                            // sends the last 20,000. A size of 0 or less never matches, since the
                            // counter is at least 1 here, so all rows go out in the final call.
                            if (sendCounter == BulkInsertBatchSize) // For riesen Listen mit mehr als 100.000 Einträge gibt es aus irgendeinem Grund ein Fehler beim Senden, daher wird nach 50.000 gesplittet
                            {
                                // At this point the table holds exactly BulkInsertBatchSize rows,
                                // and they go to the shared write helper together with the
                                // connection.
                                WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                                // Clear removes the rows but keeps the columns, so the next batch
                                // reuses the same schema and the mappings stay valid.
                                table.Clear();
                                sendCounter = 0;
                            }
                        }

                        // Emptying the caller's list here releases the records before the last
                        // write, so from now on they exist only as table rows. The finally block
                        // clears the list again, so the caller sees an empty list on every path.
                        list.Clear();

                        // Import in Datenbank
                        WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                        // The write just above sends the rows left after the last full batch. When
                        // the record count is an exact multiple of BulkInsertBatchSize, or the
                        // list was empty, that call gets a table with no rows.
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // On-premise runs show the message in a modal dialog, which blocks this thread
                // until the user closes it. In other runs the error is only logged.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_KanzRechnungspositionen", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);           
                // Exceptions from setup, property reads, casts or the write all end here. The
                // caller learns of a failure only through false and the log entry.
                return false;
            }
            finally
            {
                list.Clear();
            }
            // Reached only after the final write returned without an exception.
            return true;
        }

        #endregion

        #region ***** Vorgänge

        /// <summary>
        /// Works like Insert_KanzRechnungspositionen but for KanzleiVorgang records, with its own
        /// column set and the same batching by BulkInsertBatchSize. The list must contain only
        /// KanzleiVorgang items. Any failure returns false after the dialog or log entry, and the
        /// list is cleared in every case.
        /// </summary>
        internal bool Insert_KanzVorgaenge(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var success))
                {
                    if (!success)
                    {
                        // A failed connection is only logged here, never shown in a dialog,
                        // because this path returns without going through the catch block.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        // Konfiguriere SqlBulkCopy
                        bulkCopy.DestinationTableName = tabellenname;
                        // The same timeout applies to each batch write separately.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // The source names must be KanzleiVorgang property names, because the
                        // table columns come from those properties. A property left out of this
                        // list is not copied.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        bulkCopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("KanzleiName", "KanzleiName");
                        bulkCopy.ColumnMappings.Add("Name1", "Name1");
                        bulkCopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        // This is the only mapping in the file whose two names differ: the
                        // MitarbeiterName property fills the destination column Mitarbeiter, so
                        // renaming either side means changing this line.
                        bulkCopy.ColumnMappings.Add("MitarbeiterName", "Mitarbeiter");
                        bulkCopy.ColumnMappings.Add("Bereich", "Bereich");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Zeitraum", "Zeitraum");
                        bulkCopy.ColumnMappings.Add("ZeitraumPeriode", "ZeitraumPeriode");
                        bulkCopy.ColumnMappings.Add("ZeitraumJahr", "ZeitraumJahr");
                        bulkCopy.ColumnMappings.Add("Vorgangsbeginn", "Vorgangsbeginn");
                        bulkCopy.ColumnMappings.Add("Vorgangsende", "Vorgangsende");
                        bulkCopy.ColumnMappings.Add("Status", "Status");
                        bulkCopy.ColumnMappings.Add("StatusHauptvorgang", "StatusHauptvorgang");
                        bulkCopy.ColumnMappings.Add("Ersteller", "Ersteller");
                        bulkCopy.ColumnMappings.Add("Erstellungsuhrzeit", "Erstellungsuhrzeit");
                        bulkCopy.ColumnMappings.Add("Erstellungsdatum", "Erstellungsdatum");
                        bulkCopy.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
                        bulkCopy.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
                        bulkCopy.ColumnMappings.Add("Festschreibung", "Festschreibung");
                        bulkCopy.ColumnMappings.Add("Arbeitsablauf", "Arbeitsablauf");
                        bulkCopy.ColumnMappings.Add("Checkliste", "Checkliste");
                        bulkCopy.ColumnMappings.Add("Iststunden", "Iststunden");
                        bulkCopy.ColumnMappings.Add("Zeitaufteilung", "Zeitaufteilung");
                        bulkCopy.ColumnMappings.Add("Planstunden", "Planstunden");
                        bulkCopy.ColumnMappings.Add("erledigtProzentmanuell", "erledigtProzentmanuell");
                        bulkCopy.ColumnMappings.Add("erledigtProzentautomatisch", "erledigtProzentautomatisch");
                        bulkCopy.ColumnMappings.Add("erledigtam", "erledigtam");
                        bulkCopy.ColumnMappings.Add("Team", "Team");
                        bulkCopy.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
                        bulkCopy.ColumnMappings.Add("Standort", "Standort");

                        // DataTable erstellen
                        DataTable table = new DataTable(typeof(KanzleiVorgang).Name);
                        // Column layout and row values share this array, so each row matches the
                        // columns whatever order reflection gives.
                        PropertyInfo[] properties = typeof(KanzleiVorgang).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        // Spalten basierend auf Properties erstellen
                        foreach (PropertyInfo prop in properties)
                        {
                            // These are string columns by default, so values stay as text until
                            // the copy converts them to the destination types.
                            table.Columns.Add(prop.Name);
                        }

                        // DataTable mit Daten füllen
                        long sendCounter = 0;
                        // An element that is not a KanzleiVorgang throws InvalidCastException
                        // here, and the whole call returns false even though earlier full batches
                        // were already written.
                        foreach (KanzleiVorgang record in list)
                        {
                            object[] row = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                // Each cell is read through reflection. A getter that throws
                                // aborts the whole insert through the catch block.
                                row[i] = properties[i].GetValue(record, null);
                            }
                            table.Rows.Add(row);

                            sendCounter++;
                            // This is the flush point for large lists. For example, 100,000
                            // records with a batch size of 50,000 give two full writes here and
                            // then a final write with an empty table.
                            if (sendCounter == BulkInsertBatchSize) // For riesen Listen mit mehr als 100.000 Einträge gibt es aus irgendeinem Grund ein Fehler beim Senden, daher wird nach 50.000 gesplittet
                            {
                                WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                                table.Clear();
                                // Resetting the counter together with the Clear above keeps the
                                // counter equal to the number of rows in the table.
                                sendCounter = 0;
                            }
                        }

                        // From here on the caller's list is already empty, whatever the result of
                        // the write that follows.
                        list.Clear();

                        // Import in Datenbank
                        WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The dialog appears only for on-premise runs; the log entry is written in both
                // cases.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_KanzVorgaenge", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on every exit path, including the early return and the catch block, so the
                // caller never gets its records back after a failure.
                list.Clear();
            }
            return true;
        }

        #endregion

        #region ***** KOST1 Bewegungen

        /// <summary>
        /// Bulk copies Kost1Bewegung records without batching: every row is added to one table and
        /// passed to a single call of the write helper. Memory use therefore grows with the full
        /// list size, and one timeout covers the whole load. Connection handling, name-based
        /// mapping, reflection and error handling match the methods above. The list must hold only
        /// Kost1Bewegung items.
        /// </summary>
        internal bool Insert_Kost1Bewegung(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var success))
                {
                    if (!success)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // Logged only, with no dialog; the finally block still empties the list.
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        // Konfiguriere SqlBulkCopy
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Source names are Kost1Bewegung property names, and each must exist as a
                        // table column or the write fails. Properties not listed here stay behind.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("KostId", "KostId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("KstNr", "KstNr");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("KstNr_Bezeichnung", "KstNr_Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Kostenart", "Kostenart");
                        bulkCopy.ColumnMappings.Add("KostenartBezeichnung", "KostenartBezeichnung");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum", "PeriodeDatum");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum_Jahr", "PeriodeDatum_Jahr");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum_Periode", "PeriodeDatum_Periode");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                        bulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                        bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
                        bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2");
                        bulkCopy.ColumnMappings.Add("Konto", "Konto");
                        bulkCopy.ColumnMappings.Add("KontoBezeichnung", "KontoBezeichnung");
                        bulkCopy.ColumnMappings.Add("KontoKlasse", "KontoKlasse");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                        bulkCopy.ColumnMappings.Add("BETRAG_Soll", "BETRAG_Soll");
                        bulkCopy.ColumnMappings.Add("BETRAG_Haben", "BETRAG_Haben");
                        bulkCopy.ColumnMappings.Add("BETRAG_VzTausch", "BETRAG_VzTausch");
                        bulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
                        bulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");

                        // DataTable erstellen
                        DataTable table = new DataTable(typeof(Kost1Bewegung).Name);
                        // Because one array supplies both the columns and the values, the
                        // positions in each row array always match the columns.
                        PropertyInfo[] properties = typeof(Kost1Bewegung).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        // Spalten basierend auf Properties erstellen
                        foreach (PropertyInfo prop in properties)
                        {
                            // These are text columns, as in the other methods, so the destination
                            // types are applied only during the copy.
                            table.Columns.Add(prop.Name);
                        }

                        // DataTable mit Daten füllen
                        foreach (Kost1Bewegung record in list)
                        {
                            object[] row = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                // A null property value becomes DBNull in the row and NULL in the
                                // destination table.
                                row[i] = properties[i].GetValue(record, null);
                            }
                            // No flush happens inside this loop, so the table keeps growing until
                            // the single write below.
                            table.Rows.Add(row);
                        }

                        // The list is emptied before the write, so a failed write cannot be
                        // retried from it.
                        list.Clear();

                        // Import in Datenbank
                        WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // A bad cast, a reflection error or a failed write all end here with a false
                // result.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Kost1Bewegung", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // The list has already been cleared on the success path; this also clears it on
                // the error paths.
                list.Clear();
            }
            return true;
        }

        #endregion

        #region ***** KOST1 Planungen

        /// <summary>
        /// Bulk copies Kost1Plan records in one unbatched write. It maps paired _Ist and _Plan
        /// amount columns together with the shared key and period columns. In everything else it
        /// behaves like Insert_Kost1Bewegung, including clearing the caller's list on every path
        /// and returning false on any caught exception.
        /// </summary>
        internal bool Insert_Kost1Plan(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var success))
                {
                    if (!success)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // Returns before any mapping or table is built; the finally block still
                        // clears the list.
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        // Konfiguriere SqlBulkCopy
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Each source name must be a public Kost1Plan property, because the table
                        // columns come from those properties. The _Ist and _Plan groups use
                        // matching suffixes, so a new amount variant needs a mapping for each
                        // group.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("KostId", "KostId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("KstNr", "KstNr");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("KstNr_Bezeichnung", "KstNr_Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Kostenart", "Kostenart");
                        bulkCopy.ColumnMappings.Add("KostenartBezeichnung", "KostenartBezeichnung");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum", "PeriodeDatum");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum_Jahr", "PeriodeDatum_Jahr");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum_Periode", "PeriodeDatum_Periode");
                        bulkCopy.ColumnMappings.Add("BETRAG_Ist", "BETRAG_Ist");
                        bulkCopy.ColumnMappings.Add("BETRAG_Ist_Soll", "BETRAG_Ist_Soll");
                        bulkCopy.ColumnMappings.Add("BETRAG_Ist_Haben", "BETRAG_Ist_Haben");
                        bulkCopy.ColumnMappings.Add("BETRAG_Ist_VzTausch", "BETRAG_Ist_VzTausch");
                        bulkCopy.ColumnMappings.Add("BETRAG_Ist_ABS", "BETRAG_Ist_ABS");
                        bulkCopy.ColumnMappings.Add("Vorzeichen_Ist", "Vorzeichen_Ist");
                        bulkCopy.ColumnMappings.Add("BETRAG_Plan", "BETRAG_Plan");
                        bulkCopy.ColumnMappings.Add("BETRAG_Plan_Soll", "BETRAG_Plan_Soll");
                        bulkCopy.ColumnMappings.Add("BETRAG_Plan_Haben", "BETRAG_Plan_Haben");
                        bulkCopy.ColumnMappings.Add("BETRAG_Plan_VzTausch", "BETRAG_Plan_VzTausch");
                        bulkCopy.ColumnMappings.Add("BETRAG_Plan_ABS", "BETRAG_Plan_ABS");
                        bulkCopy.ColumnMappings.Add("Vorzeichen_Plan", "Vorzeichen_Plan");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");

                        // DataTable erstellen
                        DataTable table = new DataTable(typeof(Kost1Plan).Name);
                        // The properties are read once, and this array then drives both the column
                        // creation and every row.
                        PropertyInfo[] properties = typeof(Kost1Plan).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        // Spalten basierend auf Properties erstellen
                        foreach (PropertyInfo prop in properties)
                        {
                            table.Columns.Add(prop.Name);
                        }

                        // DataTable mit Daten füllen
                        foreach (Kost1Plan record in list)
                        {
                            // A new array per record keeps each row separate; it has one slot for
                            // each property, whether or not that property is mapped.
                            object[] row = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                // If a getter throws, the method ends in the catch block and the
                                // table is not written.
                                row[i] = properties[i].GetValue(record, null);
                            }
                            table.Rows.Add(row);
                        }

                        // Clearing before the write means the records survive only as table rows
                        // from here on.
                        list.Clear();

                        // Import in Datenbank
                        WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The on-premise check decides only whether a blocking dialog appears; logging and
                // the false result happen either way.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Kost1Plan", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Guarantees an empty list for the caller whether the method returns true or
                // false.
                list.Clear();
            }
            return true;
        }

        #endregion

        #region ***** KOST2 Bewegungen

        /// <summary>
        /// Works like Insert_Kost1Bewegung, but for Kost2Bewegung records. It maps the same 33
        /// column names, so both destination tables take the same layout for these columns. All
        /// rows go to one write without batching, and the caller's list is cleared on every path.
        /// </summary>
        internal bool Insert_Kost2Bewegung(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var success))
                {
                    if (!success)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // Logged only; nothing is sent and the list is still cleared in the
                        // finally block.
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        // Konfiguriere SqlBulkCopy
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // This mapping list is identical to the one in Insert_Kost1Bewegung, so a
                        // column change usually has to be made in both methods. Every source name
                        // must be a Kost2Bewegung property.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("KostId", "KostId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("KstNr", "KstNr");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("KstNr_Bezeichnung", "KstNr_Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Kostenart", "Kostenart");
                        bulkCopy.ColumnMappings.Add("KostenartBezeichnung", "KostenartBezeichnung");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum", "PeriodeDatum");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum_Jahr", "PeriodeDatum_Jahr");
                        bulkCopy.ColumnMappings.Add("PeriodeDatum_Periode", "PeriodeDatum_Periode");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                        bulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                        bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                        bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
                        bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2");
                        bulkCopy.ColumnMappings.Add("Konto", "Konto");
                        bulkCopy.ColumnMappings.Add("KontoBezeichnung", "KontoBezeichnung");
                        bulkCopy.ColumnMappings.Add("KontoKlasse", "KontoKlasse");
                        bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                        bulkCopy.ColumnMappings.Add("BETRAG_Soll", "BETRAG_Soll");
                        bulkCopy.ColumnMappings.Add("BETRAG_Haben", "BETRAG_Haben");
                        bulkCopy.ColumnMappings.Add("BETRAG_VzTausch", "BETRAG_VzTausch");
                        bulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
                        bulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
                        bulkCopy.ColumnMappings.Add("WjId", "WjId");
                        bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");

                        // DataTable erstellen
                        DataTable table = new DataTable(typeof(Kost2Bewegung).Name);
                        // Column order follows this array, and the row values below use the same
                        // index for each property.
                        PropertyInfo[] properties = typeof(Kost2Bewegung).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        // Spalten basierend auf Properties erstellen
                        foreach (PropertyInfo prop in properties)
                        {
                            // Untyped columns default to string, so values are held as text until
                            // the copy converts them.
                            table.Columns.Add(prop.Name);
                        }

                        // DataTable mit Daten füllen
                        foreach (Kost2Bewegung record in list)
                        {
                            object[] row = new object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                // Null property values become DBNull in the row.
                                row[i] = properties[i].GetValue(record, null);
                            }
                            table.Rows.Add(row);
                        }

                        // After this line the caller's list is empty, whatever the result of the
                        // write that follows.
                        list.Clear();

                        // Import in Datenbank
                        WriteToServerWithStringLengthHandling(myConnection, bulkCopy, table); // Daten in die Datenbank schreiben
                        table.Clear();
                        table.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // On-premise runs block here on a modal dialog before the error is logged.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Kost2Bewegung", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                list.Clear();
            }
            // Returns true only after the single write finished without an exception.
            return true;
        }

        #endregion
    }
}
