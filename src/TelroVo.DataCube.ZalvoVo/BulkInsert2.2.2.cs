/*
 * Copies lists of in-memory records into SQL Server tables through SqlBulkCopy, with one method
 * per record type and the same steps in each. A method opens a connection through Sql_Helper using
 * the class's server, database, user and password fields, then maps source columns to destination
 * columns by name. It builds an untyped DataTable from the record type's public instance
 * properties by reflection and sends the rows in chunks of 50000, followed by a final remainder.
 * Each method reports its outcome as a bool, logs failures, shows a message box when running
 * on-premise, and empties the caller's list on the way out.
 */
using Microsoft.CSharp.RuntimeBinder;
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
        #region [--- BulkCopy ---]
        /// <summary>
        /// Copies KanzleiLeistungen records into the table named by tabellenname. It returns true
        /// only when the locked flag was true and every chunk was written without an exception. It
        /// returns false when the flag is false or anything throws.
        /// </summary>
        internal bool Insert_KanzLeistungen(List<IDataItem> list, string tabellenname)
        {
            // Every failure is caught here and reaches the caller only as false, so the caller
            // cannot tell a partial copy from a skipped one. Batches already sent by WriteToServer
            // before an error stay in the destination table. No transaction is shown around them.
            try
            {
                /// ganz am anfang 
                /// verbindung erstellen mit den Zugangsdaten (lokaler/cloud) 
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool locked))
                {
                    // Prüfe, ob Datenbank gesperrt ist 
                    if (locked == false)
                    {
                        // A false locked flag stops the method before any bulk copy object exists,
                        // so nothing is written. The finally block below still empties the list.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }


                    // The bulk copy object works on the connection created above, so it is
                    // disposed first, at the end of the inner using block. Both objects are
                    // disposed even when an exception leaves the blocks.
                    using (SqlBulkCopy sbc = new SqlBulkCopy(conn))
                    {

                        // The destination comes only from the caller's tabellenname, not from the
                        // DataTable name set below. This lets the same record type be loaded into
                        // different tables.
                        sbc.DestinationTableName = tabellenname;
                        // The timeout, in seconds, applies to each WriteToServer call separately.
                        // A run of several 50000-row chunks can therefore take longer in total
                        // than this value.
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Once any mapping is added, only mapped columns are sent, and any extra
                        // public property of the record type is left out of the copy. Each source
                        // name must match a property name exactly, or the write throws and the
                        // method returns false.
                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("MandantId", "MandantId");
                        sbc.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sbc.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sbc.ColumnMappings.Add("Mandant", "Mandant");
                        sbc.ColumnMappings.Add("Name1", "Name1");
                        sbc.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        sbc.ColumnMappings.Add("MitarbeiterNr", "MitarbeiterNr");
                        sbc.ColumnMappings.Add("MitarbeiterId", "MitarbeiterId");
                        sbc.ColumnMappings.Add("MitarbeiterName", "MitarbeiterName");
                        sbc.ColumnMappings.Add("MitarbeiterNachname", "MitarbeiterNachname");
                        sbc.ColumnMappings.Add("MitarbeiterVorname", "MitarbeiterVorname");
                        sbc.ColumnMappings.Add("Nr_MitarbeiterNachname", "Nr_MitarbeiterNachname");
                        sbc.ColumnMappings.Add("Auftrag", "Auftrag");
                        sbc.ColumnMappings.Add("Auftragsbezeichnung", "Auftragsbezeichnung");
                        sbc.ColumnMappings.Add("Nr_Auftragsbezeichnung", "Nr_Auftragsbezeichnung");
                        sbc.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
                        sbc.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
                        sbc.ColumnMappings.Add("Nr_Taetigkeitsbezeichnung", "Nr_Taetigkeitsbezeichnung");
                        sbc.ColumnMappings.Add("LfdNr", "LfdNr");
                        sbc.ColumnMappings.Add("Art", "Art");
                        sbc.ColumnMappings.Add("Status", "Status");
                        sbc.ColumnMappings.Add("LeDatum", "LeDatum");
                        sbc.ColumnMappings.Add("LeDatum_Jahr", "LeDatum_Jahr");
                        sbc.ColumnMappings.Add("LeDatum_Monat", "LeDatum_Monat");
                        sbc.ColumnMappings.Add("LeDatum_Tag", "LeDatum_Tag");
                        sbc.ColumnMappings.Add("Fakturierzeitraum", "Fakturierzeitraum");
                        sbc.ColumnMappings.Add("FakturierzeitraumPeriode", "FakturierzeitraumPeriode");
                        sbc.ColumnMappings.Add("FakturierzeitraumJahr", "FakturierzeitraumJahr");
                        sbc.ColumnMappings.Add("Vorgangszeitraum", "Vorgangszeitraum");
                        sbc.ColumnMappings.Add("VorgangszeitraumPeriode", "VorgangszeitraumPeriode");
                        sbc.ColumnMappings.Add("VorgangszeitraumJahr", "VorgangszeitraumJahr");
                        sbc.ColumnMappings.Add("Stunden", "Stunden");
                        sbc.ColumnMappings.Add("KostenIntern", "KostenIntern");
                        sbc.ColumnMappings.Add("KostenExtern", "KostenExtern");
                        sbc.ColumnMappings.Add("Kost1", "Kost1");
                        sbc.ColumnMappings.Add("Kost1Bezeichnung", "Kost1Bezeichnung");
                        sbc.ColumnMappings.Add("UnterTaetigkeit", "UnterTaetigkeit");
                        sbc.ColumnMappings.Add("UnterTaetigkeitsBezeichnung", "UnterTaetigkeitsBezeichnung");
                        sbc.ColumnMappings.Add("HauptansprechpartnerNummer", "HauptansprechpartnerNummer");
                        sbc.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
                        sbc.ColumnMappings.Add("ZustApNummer", "ZustApNummer");
                        sbc.ColumnMappings.Add("ZustAp", "ZustAp");
                        sbc.ColumnMappings.Add("LeVon", "LeVon");
                        sbc.ColumnMappings.Add("LeBis", "LeBis");
                        sbc.ColumnMappings.Add("RechNummer", "RechNummer");
                        sbc.ColumnMappings.Add("RechDatum", "RechDatum");
                        sbc.ColumnMappings.Add("JahrRgDatum", "JahrRgDatum");

                        // The columns come from the properties, not from the mappings above, so
                        // the table holds every public instance property even when no mapping
                        // exists for it.
                        DataTable dtbl = new DataTable(typeof(KanzleiLeistungen).Name);
                        // This one array fixes both the column order and the value order below.
                        // Position i in each row therefore always lines up with column i, whatever
                        // order reflection returns.
                        PropertyInfo[] piArray = typeof(KanzleiLeistungen).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo p in piArray)
                        {
                            // Adding a column by name alone gives it the string type. Each value
                            // is converted to text when its row is added, and SQL Server converts
                            // it again to the destination column's type.
                            dtbl.Columns.Add(p.Name);
                        }

                        // Counts the rows waiting in dtbl since the last write. It is reset after
                        // each flush, so it never exceeds 50000.
                        long zähler1 = 0;
                        // The foreach casts each IDataItem to KanzleiLeistungen. An item of
                        // another type throws an InvalidCastException, which the catch turns into
                        // false, possibly after earlier chunks were already written.
                        foreach (KanzleiLeistungen instance in list)
                        {
                            object[] o = new object[piArray.Length];
                            // GetValue with a null index reads an ordinary, non-indexed property.
                            // An indexer among the public properties would make this call throw.
                            for (int i = 0; i < piArray.Length; ++i)
                                o[i] = piArray[i].GetValue(instance, null);

                            dtbl.Rows.Add(o);
                                        
                            zähler1++;
                            // Flushes every 50000 rows to bound the table's memory. For example,
                            // 120000 items give writes of 50000 at the 50000th and 100000th item,
                            // then the remaining 20000 after the loop.
                            if (zähler1 == 50000)
                            {
                                sbc.WriteToServer(dtbl);
                                // Clear removes the rows already sent but keeps the columns, so
                                // the same table and mappings serve the next chunk.
                                dtbl.Clear();
                                zähler1 = 0;
                            }
                        }
                        // The source list is emptied before the final write. From here on, the
                        // record data exists only as rows in dtbl.
                        list.Clear();

                        // Sends the rows left from the last incomplete chunk. When the item count
                        // is a multiple of 50000, including zero, the table is empty here and no
                        // rows are sent.
                        sbc.WriteToServer(dtbl);
                        dtbl.Clear();
                        dtbl.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // On-premise runs also show the error in a modal message box captioned with the
                // method name, which blocks this thread until the user confirms. Other runs only
                // log.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, MethodBase.GetCurrentMethod().Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on every exit, including the early return for a false locked flag and the
                // catch. For a non-null list, the caller receives it empty whatever the result.
                list.Clear();
            }
            // Reached only after the locked flag was true and both the chunked writes and the
            // final write completed without an exception.
            return true;
        }

        /// <summary>
        /// Copies KanzleiMitarbeiter records into the table named by tabellenname, using the same
        /// connection, chunking and clean-up steps as Insert_KanzLeistungen. A true result means
        /// every chunk was written.
        /// </summary>
        internal bool Insert_KanzMitarbeiter(List<IDataItem> list, string tabellenname)
        {
            try
            {
                /// ganz am anfang 
                /// verbindung erstellen mit den Zugangsdaten (lokaler/cloud) 
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool locked))
                {
                    // Prüfe, ob Datenbank gesperrt ist 
                    if (locked == false)
                    {
                        // Returns false without creating the bulk copy object. Nothing reaches the
                        // table, and the finally block still clears the list.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }


                    using (SqlBulkCopy sbc = new SqlBulkCopy(conn))
                    {

                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        // The eighteen mappings all keep their names, so each must equal a
                        // KanzleiMitarbeiter property name. A KanzleiMitarbeiter property that is
                        // not listed here is built into the DataTable but never sent.
                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sbc.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sbc.ColumnMappings.Add("MitarbeiterId", "MitarbeiterId");
                        sbc.ColumnMappings.Add("MitarbeiterNr", "MitarbeiterNr");
                        sbc.ColumnMappings.Add("BBSUser", "BBSUser");
                        sbc.ColumnMappings.Add("Eintritt", "Eintritt");
                        sbc.ColumnMappings.Add("Austritt", "Austritt");
                        sbc.ColumnMappings.Add("Nachname", "Nachname");
                        sbc.ColumnMappings.Add("Vorname", "Vorname");
                        sbc.ColumnMappings.Add("KurzBezeichnung", "KurzBezeichnung");
                        sbc.ColumnMappings.Add("Standort", "Standort");
                        sbc.ColumnMappings.Add("Team", "Team");
                        sbc.ColumnMappings.Add("Kostenstelle", "Kostenstelle");
                        sbc.ColumnMappings.Add("StundensatzIntern", "StundensatzIntern");
                        sbc.ColumnMappings.Add("StundensatzExtern", "StundensatzExtern");

                        DataTable dtbl = new DataTable(typeof(KanzleiMitarbeiter).Name);
                        // Columns and row values both follow this array's order, which keeps every
                        // value under its own column.
                        PropertyInfo[] piArray = typeof(KanzleiMitarbeiter).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo p in piArray)
                        {
                            dtbl.Columns.Add(p.Name);
                        }

                        long zähler1 = 0;
                        // Each item must be a KanzleiMitarbeiter. Any other IDataItem type throws
                        // at this cast and ends the copy with false.
                        foreach (KanzleiMitarbeiter instance in list)
                        {
                            object[] o = new object[piArray.Length];
                            for (int i = 0; i < piArray.Length; ++i)
                                o[i] = piArray[i].GetValue(instance, null);

                            dtbl.Rows.Add(o);

                            zähler1++;
                            // After every 50000th row the pending rows are written and the counter
                            // restarts. For example, 50001 items give one full write here and a
                            // single row in the final write.
                            if (zähler1 == 50000)
                            {
                                sbc.WriteToServer(dtbl);
                                dtbl.Clear();
                                zähler1 = 0;
                            }
                        }
                        // Empties the caller's list before the final write. The finally block
                        // clears it again on the error paths that skip this line.
                        list.Clear();

                        // Writes whatever remains after the last full chunk. With an empty input
                        // list, this call is made with an empty table.
                        sbc.WriteToServer(dtbl);
                        dtbl.Clear();
                        dtbl.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The message box appears only when running on-premise. In either case, the
                // exception is logged and the method returns false.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, MethodBase.GetCurrentMethod().Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Guarantees an empty list on success, on failure and on the early return for a
                // false locked flag.
                list.Clear();
            }
            // The caller learns only success or failure here, not how many rows were written.
            return true;
        }

        /// <summary>
        /// Copies KanzleiRab records into the table named by tabellenname, with the same steps as
        /// the other Insert methods and the invoice-register columns mapped below.
        /// </summary>
        internal bool Insert_KanzRechnungsausgangsbuch(List<IDataItem> list, string tabellenname)
        {
            try
            {
                /// ganz am anfang 
                /// verbindung erstellen mit den Zugangsdaten (lokaler/cloud) 
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool locked))
                {
                    // Prüfe, ob Datenbank gesperrt ist 
                    if (locked == false)
                    {
                        // A false flag from the connection helper ends the call before any mapping
                        // or data work. The result is false, and the list is still cleared in the
                        // finally block.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }


                    using (SqlBulkCopy sbc = new SqlBulkCopy(conn))
                    {

                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("MandantId", "MandantId");
                        sbc.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sbc.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sbc.ColumnMappings.Add("Mandant", "Mandant");
                        sbc.ColumnMappings.Add("Name1", "Name1");
                        sbc.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        // All mappings keep their names, so each source name must be a public
                        // KanzleiRab property, or WriteToServer throws.
                        sbc.ColumnMappings.Add("DebitorFibu", "DebitorFibu");
                        sbc.ColumnMappings.Add("RgNr", "RgNr");
                        sbc.ColumnMappings.Add("RgDatum", "RgDatum");
                        sbc.ColumnMappings.Add("FkRgDatum", "FkRgDatum");
                        sbc.ColumnMappings.Add("RgDatum_Jahr", "RgDatum_Jahr");
                        sbc.ColumnMappings.Add("RgDatum_Monat", "RgDatum_Monat");
                        sbc.ColumnMappings.Add("RgDatum_Tag", "RgDatum_Tag");
                        sbc.ColumnMappings.Add("Netto", "Netto");
                        sbc.ColumnMappings.Add("Steuer", "Steuer");
                        sbc.ColumnMappings.Add("Brutto", "Brutto");
                        sbc.ColumnMappings.Add("Postpauschale", "Postpauschale");
                        sbc.ColumnMappings.Add("Status", "Status");
                        sbc.ColumnMappings.Add("Versandweg", "Versandweg");


                        // The DataTable is named after KanzleiRab, but the rows still go to
                        // tabellenname. Its columns are all untyped string columns built from the
                        // properties below.
                        DataTable dtbl = new DataTable(typeof(KanzleiRab).Name);
                        PropertyInfo[] piArray = typeof(KanzleiRab).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo p in piArray)
                        {
                            dtbl.Columns.Add(p.Name);
                        }

                        long zähler1 = 0;
                        // Items are cast to KanzleiRab, so the caller's list must contain only
                        // that type. A mixed list fails at the first foreign item.
                        foreach (KanzleiRab instance in list)
                        {
                            object[] o = new object[piArray.Length];
                            for (int i = 0; i < piArray.Length; ++i)
                                o[i] = piArray[i].GetValue(instance, null);

                            dtbl.Rows.Add(o);

                            zähler1++;
                            // Writes and clears the pending rows each time the counter reaches
                            // 50000. This keeps at most 50000 rows in memory at once.
                            if (zähler1 == 50000)
                            {
                                sbc.WriteToServer(dtbl);
                                dtbl.Clear();
                                zähler1 = 0;
                            }

                        }
                        list.Clear();

                        // Sends the remaining rows. When none remain, the call sends nothing and
                        // the method still returns true.
                        sbc.WriteToServer(dtbl);
                        dtbl.Clear();
                        dtbl.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, MethodBase.GetCurrentMethod().Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Clears the caller's list on every exit path, including after the early false
                // return.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Copies KanzleiRechPos records into the table named by tabellenname, with the same
        /// chunked bulk copy steps as the other Insert methods. This record type maps the largest
        /// set of invoice-line columns.
        /// </summary>
        internal bool Insert_KanzRechnungspositionen(List<IDataItem> list, string tabellenname)
        {
            try
            {
                /// ganz am anfang 
                /// verbindung erstellen mit den Zugangsdaten (lokaler/cloud) 
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool locked))
                {
                    // Prüfe, ob Datenbank gesperrt ist 
                    if (locked == false)
                    {
                        // Logs and returns false before any rows are prepared. The finally block
                        // still clears the list.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }


                    using (SqlBulkCopy sbc = new SqlBulkCopy(conn))
                    {

                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Every mapping here keeps its name, so each entry must match a
                        // KanzleiRechPos property and a column of the destination table.
                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("MandantId", "MandantId");
                        sbc.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sbc.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sbc.ColumnMappings.Add("Mandant", "Mandant");
                        sbc.ColumnMappings.Add("Name1", "Name1");
                        sbc.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        sbc.ColumnMappings.Add("Auftrag", "Auftrag");
                        sbc.ColumnMappings.Add("Auftragsbezeichnung", "Auftragsbezeichnung");
                        sbc.ColumnMappings.Add("Nr_Auftragsbezeichnung", "Nr_Auftragsbezeichnung");
                        sbc.ColumnMappings.Add("LfdNr", "LfdNr");
                        sbc.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
                        sbc.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
                        sbc.ColumnMappings.Add("Nr_Taetigkeitsbezeichnung", "Nr_Taetigkeitsbezeichnung");
                        // This name contains an umlaut and must match the KanzleiRechPos property
                        // name character for character, because mappings are matched against the
                        // DataTable column names taken from the properties.
                        sbc.ColumnMappings.Add("Priorität", "Priorität");
                        sbc.ColumnMappings.Add("Art", "Art");
                        sbc.ColumnMappings.Add("Status", "Status");
                        sbc.ColumnMappings.Add("RgNr", "RgNr");
                        sbc.ColumnMappings.Add("RgDatum", "RgDatum");
                        sbc.ColumnMappings.Add("FkRgDatum", "FkRgDatum");
                        sbc.ColumnMappings.Add("RgDatum_Jahr", "RgDatum_Jahr");
                        sbc.ColumnMappings.Add("RgDatum_Monat", "RgDatum_Monat");
                        sbc.ColumnMappings.Add("RgDatum_Tag", "RgDatum_Tag");
                        sbc.ColumnMappings.Add("Zeitraum", "Zeitraum");
                        sbc.ColumnMappings.Add("ZeitraumPeriode", "ZeitraumPeriode");
                        sbc.ColumnMappings.Add("ZeitraumJahr", "ZeitraumJahr");
                        sbc.ColumnMappings.Add("Gebuehr", "Gebuehr");
                        sbc.ColumnMappings.Add("USt", "USt");
                        sbc.ColumnMappings.Add("Standort", "Standort");
                        sbc.ColumnMappings.Add("GGW", "GGW");
                        sbc.ColumnMappings.Add("Zehntelsatz", "Zehntelsatz");
                        sbc.ColumnMappings.Add("Multiplikator", "Multiplikator");
                        sbc.ColumnMappings.Add("Stunden", "Stunden");
                        sbc.ColumnMappings.Add("Stundensatz", "Stundensatz");
                        sbc.ColumnMappings.Add("Stueckzahl", "Stueckzahl");
                        sbc.ColumnMappings.Add("Stueckpreis", "Stueckpreis");
                        sbc.ColumnMappings.Add("Festbetrag", "Festbetrag");
                        sbc.ColumnMappings.Add("Pauschale", "Pauschale");
                        sbc.ColumnMappings.Add("Postpauschale", "Postpauschale");
                        sbc.ColumnMappings.Add("Auslagen", "Auslagen");
                        sbc.ColumnMappings.Add("Reisekosten", "Reisekosten");
                        sbc.ColumnMappings.Add("VZintKosten", "VZintKosten");
                        sbc.ColumnMappings.Add("VZextKosten", "VZextKosten");
                        sbc.ColumnMappings.Add("Vorauszahlung", "Vorauszahlung");
                        sbc.ColumnMappings.Add("Erloesaufteilung", "Erloesaufteilung");
                        sbc.ColumnMappings.Add("LEStunden", "LEStunden");
                        sbc.ColumnMappings.Add("KostenIntern", "KostenIntern");
                        sbc.ColumnMappings.Add("KostenExtern", "KostenExtern");
                        sbc.ColumnMappings.Add("DB1", "DB1");
                        sbc.ColumnMappings.Add("DB2", "DB2");
                        sbc.ColumnMappings.Add("DB3", "DB3");
                        sbc.ColumnMappings.Add("DB4", "DB4");
                        sbc.ColumnMappings.Add("HauptansprechpartnerNummer", "HauptansprechpartnerNummer");
                        sbc.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
                        sbc.ColumnMappings.Add("ZustApNummer", "ZustApNummer");
                        sbc.ColumnMappings.Add("ZustAp", "ZustAp");
                        sbc.ColumnMappings.Add("VolleGebuehr", "VolleGebuehr");
                        sbc.ColumnMappings.Add("GebuehrabzglVZ", "GebuehrabzglVZ");
                        sbc.ColumnMappings.Add("UStLeistungsdatum", "UStLeistungsdatum");

                        DataTable dtbl = new DataTable(typeof(KanzleiRechPos).Name);
                        // The property array defines both the columns and the value order of each
                        // row, so the two stay aligned.
                        PropertyInfo[] piArray = typeof(KanzleiRechPos).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo p in piArray)
                        {
                            dtbl.Columns.Add(p.Name);
                        }

                        long zähler1 = 0;
                        // The cast to KanzleiRechPos throws for any other IDataItem type, and the
                        // catch turns that exception into false.
                        foreach (KanzleiRechPos instance in list)
                        {
                            object[] o = new object[piArray.Length];
                            for (int i = 0; i < piArray.Length; ++i)
                                o[i] = piArray[i].GetValue(instance, null);

                            dtbl.Rows.Add(o);

                            zähler1++;
                            // For example, 100000 items give two full writes here. The final write
                            // after the loop then sends an empty table.
                            if (zähler1 == 50000)
                            {
                                sbc.WriteToServer(dtbl);
                                dtbl.Clear();
                                zähler1 = 0;
                            }
                        }
                        // Empties the caller's list before the remaining rows are written.
                        list.Clear();

                        // Sends the final partial chunk of fewer than 50000 rows, if any.
                        sbc.WriteToServer(dtbl);
                        dtbl.Clear();
                        dtbl.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, MethodBase.GetCurrentMethod().Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on success, on failure and on the early return, leaving the caller's list
                // empty.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Copies KanzleiVorgang records into the table named by tabellenname, following the same
        /// steps as the other Insert methods. Unlike the others, it maps one column to a different
        /// destination name.
        /// </summary>
        internal bool Insert_KanzVorgaenge(List<IDataItem> list, string tabellenname)
        {
            try
            {
                /// ganz am anfang 
                /// verbindung erstellen mit den Zugangsdaten (lokaler/cloud) 
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool locked))
                {
                    // Prüfe, ob Datenbank gesperrt ist 
                    if (locked == false)
                    {
                        // Stops with false before the bulk copy object is created. The list is
                        // still cleared in the finally block.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (SqlBulkCopy sbc = new SqlBulkCopy(conn))
                    {

                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("MandantId", "MandantId");
                        sbc.ColumnMappings.Add("KanzleiId", "KanzleiId");
                        sbc.ColumnMappings.Add("Kanzlei", "Kanzlei");
                        sbc.ColumnMappings.Add("Mandant", "Mandant");
                        sbc.ColumnMappings.Add("KanzleiName", "KanzleiName");
                        sbc.ColumnMappings.Add("Name1", "Name1");
                        sbc.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        // The only renamed mapping: the MitarbeiterName property feeds the
                        // destination column Mitarbeiter. Changing either name requires changing
                        // this pair.
                        sbc.ColumnMappings.Add("MitarbeiterName", "Mitarbeiter");
                        sbc.ColumnMappings.Add("Bereich", "Bereich");
                        sbc.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        sbc.ColumnMappings.Add("Zeitraum", "Zeitraum");
                        sbc.ColumnMappings.Add("ZeitraumPeriode", "ZeitraumPeriode");
                        sbc.ColumnMappings.Add("ZeitraumJahr", "ZeitraumJahr");
                        sbc.ColumnMappings.Add("Vorgangsbeginn", "Vorgangsbeginn");
                        sbc.ColumnMappings.Add("Vorgangsende", "Vorgangsende");
                        sbc.ColumnMappings.Add("Status", "Status");
                        sbc.ColumnMappings.Add("StatusHauptvorgang", "StatusHauptvorgang");
                        sbc.ColumnMappings.Add("Ersteller", "Ersteller");
                        sbc.ColumnMappings.Add("Erstellungsuhrzeit", "Erstellungsuhrzeit");
                        sbc.ColumnMappings.Add("Erstellungsdatum", "Erstellungsdatum");
                        sbc.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
                        sbc.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
                        sbc.ColumnMappings.Add("Festschreibung", "Festschreibung");
                        sbc.ColumnMappings.Add("Arbeitsablauf", "Arbeitsablauf");
                        sbc.ColumnMappings.Add("Checkliste", "Checkliste");
                        sbc.ColumnMappings.Add("Iststunden", "Iststunden");
                        sbc.ColumnMappings.Add("Zeitaufteilung", "Zeitaufteilung");
                        sbc.ColumnMappings.Add("Planstunden", "Planstunden");
                        sbc.ColumnMappings.Add("erledigtProzentmanuell", "erledigtProzentmanuell");
                        sbc.ColumnMappings.Add("erledigtProzentautomatisch", "erledigtProzentautomatisch");
                        sbc.ColumnMappings.Add("erledigtam", "erledigtam");
                        sbc.ColumnMappings.Add("Team", "Team");
                        sbc.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
                        sbc.ColumnMappings.Add("Standort", "Standort");

                        DataTable dtbl = new DataTable(typeof(KanzleiVorgang).Name);
                        // Column order and row value order both come from this array, so every
                        // value lands in its own column.
                        PropertyInfo[] piArray = typeof(KanzleiVorgang).GetProperties(BindingFlags.Instance | BindingFlags.Public);
                        foreach (PropertyInfo p in piArray)
                        {
                            dtbl.Columns.Add(p.Name);
                        }

                        long zähler1 = 0;
                        // Every item must be a KanzleiVorgang. Any other type throws here and
                        // makes the method return false.
                        foreach (KanzleiVorgang instance in list)
                        {
                            object[] o = new object[piArray.Length];
                            for (int i = 0; i < piArray.Length; ++i)
                                o[i] = piArray[i].GetValue(instance, null);

                            dtbl.Rows.Add(o);

                            zähler1++;
                            // Writes and clears the buffered rows at each 50000-row mark. For
                            // example, 75000 items give one write here and 25000 rows in the final
                            // write.
                            if (zähler1 == 50000)
                            {
                                sbc.WriteToServer(dtbl);
                                dtbl.Clear();
                                zähler1 = 0;
                            }
                        }
                        list.Clear();

                        // Sends the rows left after the last full chunk. An empty table here sends
                        // nothing.
                        sbc.WriteToServer(dtbl);
                        dtbl.Clear();
                        dtbl.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, MethodBase.GetCurrentMethod().Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Clears the caller's list on every exit, so a caller cannot retry with the same
                // list after a false result.
                list.Clear();
            }
            return true;
        }
        #endregion
    }
}
