/*
 * Bulk-loads lists of exported records into SQL Server tables, one method per record type: cost
 * centre plan/actual figures (Kost2Plan), health insurers, wage types and wage movements. Every
 * method follows the same path: it opens a connection through Sql_Helper using the class fields
 * server, database, user and password, then sets up a SqlBulkCopy with a fixed list of same-named
 * column mappings. It fills a DataTable from the record type's public properties by reflection,
 * empties the caller's list and hands connection, bulk copy and table to
 * WriteToServerWithStringLengthHandling. Each method returns true on success and false on a failed
 * connection or any exception, and the caller's list is empty afterwards in every case.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        #region Sql. Hilfsfunktionen

        /// <summary>
        /// Returns false without throwing when the connection fails or any step throws. Every
        /// element of list must be a Kost2Plan, and the rows go into tabellenname.
        /// </summary>
        internal bool Insert_Kost2Plan(List<IDataItem> list, string tabellenname)
        {
            // Everything, including the reflection and the write, runs inside this try, so callers
            // only ever see the bool result.
            try
            {
                // Bulk Insert in Datenbank
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // Prüfe ob Verbindung aufgebaut werden konnte?
                    if (verbunden == false)
                    {
                        // No exception exists at this point, so null is passed and only the
                        // message text identifies the failure.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        // Leaving here still disposes the connection through using, and the
                        // finally block still clears the list.
                        return false;
                    }
                    using (SqlBulkCopy copy = new SqlBulkCopy(conn))
                    {
                        // The target table comes from the caller, so the same column layout can be
                        // written into different tables.
                        copy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is counted in seconds and applies to the whole write.
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Each source name must match a DataTable column, which means a public
                        // property name of Kost2Plan, and a mapping with no matching column makes
                        // the write throw. Public properties with no mapping here are left out of
                        // the insert. This method maps 28 columns.
                        copy.ColumnMappings.Add("OrgId", "OrgId");
                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        copy.ColumnMappings.Add("MandantId", "MandantId");
                        copy.ColumnMappings.Add("KostId", "KostId");
                        copy.ColumnMappings.Add("Mandant", "Mandant");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("KstNr", "KstNr");
                        copy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        copy.ColumnMappings.Add("KstNr_Bezeichnung", "KstNr_Bezeichnung");
                        copy.ColumnMappings.Add("Kostenart", "Kostenart");
                        copy.ColumnMappings.Add("KostenartBezeichnung", "KostenartBezeichnung");
                        copy.ColumnMappings.Add("PeriodeDatum", "PeriodeDatum");
                        copy.ColumnMappings.Add("PeriodeDatum_Jahr", "PeriodeDatum_Jahr");
                        copy.ColumnMappings.Add("PeriodeDatum_Periode", "PeriodeDatum_Periode");
                        copy.ColumnMappings.Add("BETRAG_Ist", "BETRAG_Ist");
                        copy.ColumnMappings.Add("BETRAG_Ist_Soll", "BETRAG_Ist_Soll");
                        copy.ColumnMappings.Add("BETRAG_Ist_Haben", "BETRAG_Ist_Haben");
                        copy.ColumnMappings.Add("BETRAG_Ist_VzTausch", "BETRAG_Ist_VzTausch");
                        copy.ColumnMappings.Add("BETRAG_Ist_ABS", "BETRAG_Ist_ABS");
                        copy.ColumnMappings.Add("Vorzeichen_Ist", "Vorzeichen_Ist");
                        copy.ColumnMappings.Add("BETRAG_Plan", "BETRAG_Plan");
                        copy.ColumnMappings.Add("BETRAG_Plan_Soll", "BETRAG_Plan_Soll");
                        copy.ColumnMappings.Add("BETRAG_Plan_Haben", "BETRAG_Plan_Haben");
                        copy.ColumnMappings.Add("BETRAG_Plan_VzTausch", "BETRAG_Plan_VzTausch");
                        copy.ColumnMappings.Add("BETRAG_Plan_ABS", "BETRAG_Plan_ABS");
                        copy.ColumnMappings.Add("Vorzeichen_Plan", "Vorzeichen_Plan");
                        copy.ColumnMappings.Add("WjId", "WjId");
                        copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");

                        // The table name is only a label. SqlBulkCopy writes to
                        // DestinationTableName, not to this name.
                        DataTable dataTable = new DataTable(typeof(Kost2Plan).Name);
                        // One PropertyInfo array drives both the column creation and the row
                        // filling, so column i and value i always refer to the same property.
                        System.Reflection.PropertyInfo[] properties = typeof(Kost2Plan).GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                        foreach (System.Reflection.PropertyInfo propertyInfo in properties)
                        {
                            // Columns added by name only get the string data type, so values are
                            // held in string form and SQL Server converts them to the destination
                            // column types on insert.
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        // The explicit element type casts each IDataItem. An element of another
                        // type throws InvalidCastException, which the catch turns into a false
                        // result.
                        foreach (Kost2Plan item in list)
                        {
                            // Zu Beginn müssen wir ein Objektarray deklarieren, welches später den Inhalt der Klasseneigenschaften hält.
                            // Die Größe davon ist abhängig von der Anzahl der Reflektion PropertyInfos.
                            Object[] propValues = new Object[properties.Length];
                            // Index i matches the column order created above. For a type with 30
                            // public properties, each row is an object[30] filled from position 0
                            // to 29.
                            for (int i = 0; i < properties.Length; i++)
                            {
                                propValues[i] = properties[i].GetValue(item, null);
                            }
                            // Rows.Add(object[]) assigns the values to columns by position, which
                            // is why the array order must match the column order.
                            dataTable.Rows.Add(propValues);
                        }
                        // The data now lives in the DataTable, so the list is emptied before the
                        // write rather than kept alongside it.
                        list.Clear();

                        // Connection, mapped bulk copy and filled table are passed together. The
                        // mappings and timeout set above only take effect through this call.
                        WriteToServerWithStringLengthHandling(conn, copy, dataTable);
                        // Clear and Dispose are only reached when the write returns normally.
                        dataTable.Clear();
                        dataTable.Dispose();
                    }
                }
            }
            catch (Exception _Exception)
            {
                // Only here, and only when the on-premise flag is set, is the error also shown in
                // a message box. The other three methods only log.
                if (Statics.ApplicationRunOnpremise == true)
                {
                    _ = MessageBox.Show(_Exception.Message, "Insert_Kost2Plan", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // The exception is logged before returning false, so the logger is the only place
                // that keeps the cause.
                ErrorLogger.Log("Fehler: ", _Exception);
                return false;
            }
            finally
            {
                // Runs on success, on the connection-failure return and after an exception, so
                // callers cannot resend the same list after a false result.
                list.Clear();
            }
            // Reached only when the write finished without throwing.
            return true;
        }
        /// <summary>
        /// Same flow as Insert_Kost2Plan for LohnKrankenkassen records, except that errors are only
        /// logged and never shown in a message box.
        /// </summary>
        internal bool Insert_Lohn_Krankenkassen(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // Bulk Insert in Datenbank
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // Prüfe ob Verbindung aufgebaut werden konnte?
                    if (verbunden == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }
                    using (SqlBulkCopy copy = new SqlBulkCopy(conn))
                    {
                        copy.DestinationTableName = tabellenname;
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;
                        copy.ColumnMappings.Add("OrgId", "OrgId");
                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");

                        // This method maps 23 columns, and each name must be a public property of
                        // LohnKrankenkassen.
                        copy.ColumnMappings.Add("ID_KK", "ID_KK");
                        copy.ColumnMappings.Add("Betriebsnummer", "Betriebsnummer");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        copy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        copy.ColumnMappings.Add("Name1", "Name1");
                        copy.ColumnMappings.Add("Name2", "Name2");
                        copy.ColumnMappings.Add("GueltigBis", "GueltigBis");
                        copy.ColumnMappings.Add("GueltigBis_Jahr", "GueltigBis_Jahr");
                        copy.ColumnMappings.Add("NachfolgeBetrNr", "NachfolgeBetrNr");

                        copy.ColumnMappings.Add("Strasse", "Strasse");
                        copy.ColumnMappings.Add("Ort", "Ort");
                        copy.ColumnMappings.Add("Plz", "Plz");
                        copy.ColumnMappings.Add("PlzPostfach", "PlzPostfach");
                        copy.ColumnMappings.Add("Postfach", "Postfach");

                        copy.ColumnMappings.Add("Bankname", "Bankname");
                        copy.ColumnMappings.Add("SWIFTBIC", "SWIFTBIC");
                        copy.ColumnMappings.Add("IBAN", "IBAN");

                        copy.ColumnMappings.Add("AnnahmestelleBNR", "AnnahmestelleBNR");
                        copy.ColumnMappings.Add("AnnahmestelleBezeichnung", "AnnahmestelleBezeichnung");
                        copy.ColumnMappings.Add("IsVersorgungswerk", "IsVersorgungswerk");

                        // The columns and values come from LohnKrankenkassen, so a property added
                        // there without a mapping is carried in the DataTable but not written.
                        DataTable dataTable = new DataTable(typeof(LohnKrankenkassen).Name);
                        System.Reflection.PropertyInfo[] properties = typeof(LohnKrankenkassen).GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                        foreach (System.Reflection.PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        // Any element that is not a LohnKrankenkassen throws on the cast, and the
                        // method returns false.
                        foreach (LohnKrankenkassen item in list)
                        {
                            // Zu Beginn müssen wir ein Objektarray deklarieren, welches später den Inhalt der Klasseneigenschaften hält.
                            // Die Größe davon ist abhängig von der Anzahl der Reflektion PropertyInfos.
                            Object[] propValues = new Object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                propValues[i] = properties[i].GetValue(item, null);
                            }
                            dataTable.Rows.Add(propValues);
                        }
                        // The list is emptied here and again in finally, so it is empty both
                        // before and after the write.
                        list.Clear();

                        // If this call throws, the DataTable is not cleared or disposed here, and
                        // control goes straight to the catch.
                        WriteToServerWithStringLengthHandling(conn, copy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                    }
                }
            }
            catch (Exception _Exception)
            {
                // The log entry is the only report of the failure. Nothing is shown to the user,
                // even when running on premise.
                ErrorLogger.Log("Fehler: ", _Exception);
                return false;
            }
            finally
            {
                // Clears the list on every exit path, including the early return after a failed
                // connection.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Same flow for wage types, writing LohnLohnarten records into tabellenname and returning
        /// false on any failure.
        /// </summary>
        internal bool Insert_Lohn_Lohnarten(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // Bulk Insert in Datenbank
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // Prüfe ob Verbindung aufgebaut werden konnte?
                    if (verbunden == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }
                    using (SqlBulkCopy copy = new SqlBulkCopy(conn))
                    {
                        copy.DestinationTableName = tabellenname;
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // This method maps 18 columns, each of which must be a public property of
                        // LohnLohnarten.
                        copy.ColumnMappings.Add("OrgId", "OrgId");
                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");

                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("ID", "ID");
                        copy.ColumnMappings.Add("PlanLoA", "PlanLoA");
                        copy.ColumnMappings.Add("Nummer", "Nummer");
                        copy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        copy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        copy.ColumnMappings.Add("Kostenart", "Kostenart");
                        copy.ColumnMappings.Add("Sachkonto", "Sachkonto");
                        copy.ColumnMappings.Add("AbrufBetrag", "AbrufBetrag");
                        copy.ColumnMappings.Add("AbrufKostenart", "AbrufKostenart");
                        copy.ColumnMappings.Add("AbrufKostenstelle", "AbrufKostenstelle");
                        copy.ColumnMappings.Add("AbrufKostentraeger", "AbrufKostentraeger");
                        copy.ColumnMappings.Add("AbrufLohnsatz", "AbrufLohnsatz");
                        copy.ColumnMappings.Add("AbrufProzent", "AbrufProzent");
                        copy.ColumnMappings.Add("AbrufStunden", "AbrufStunden");
                        copy.ColumnMappings.Add("AbrufTage", "AbrufTage");

                        // Reflection over LohnLohnarten decides both the column set and the value
                        // order for every row.
                        DataTable dataTable = new DataTable(typeof(LohnLohnarten).Name);
                        System.Reflection.PropertyInfo[] properties = typeof(LohnLohnarten).GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                        foreach (System.Reflection.PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        // A list containing any other IDataItem type fails on this cast, and no
                        // rows are written.
                        foreach (LohnLohnarten item in list)
                        {
                            // Zu Beginn müssen wir ein Objektarray deklarieren, welches später den Inhalt der Klasseneigenschaften hält.
                            // Die Größe davon ist abhängig von der Anzahl der Reflektion PropertyInfos.
                            Object[] propValues = new Object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                propValues[i] = properties[i].GetValue(item, null);
                            }
                            dataTable.Rows.Add(propValues);
                        }
                        // Emptying the list here means the records exist only in the DataTable
                        // during the write.
                        list.Clear();

                        WriteToServerWithStringLengthHandling(conn, copy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                    }
                }
            }
            catch (Exception _Exception)
            {
                // As with the other Lohn methods, the failure is only logged before returning
                // false.
                ErrorLogger.Log("Fehler: ", _Exception);
                return false;
            }
            finally
            {
                // Leaves the caller's list empty whether the insert succeeded or not.
                list.Clear();
            }
            return true;
        }
        /// <summary>
        /// Same flow for wage movement records. The list elements must be LohnBewegungenTko, not a
        /// type named after the method.
        /// </summary>
        internal bool Insert_Lohn_Bewegungen(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // Bulk Insert in Datenbank
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // Prüfe ob Verbindung aufgebaut werden konnte?
                    if (verbunden == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }
                    using (SqlBulkCopy copy = new SqlBulkCopy(conn))
                    {
                        copy.DestinationTableName = tabellenname;
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // This method maps 46 columns, the widest set in the file. Each one must
                        // be a public property of LohnBewegungenTko, or the write throws and the
                        // method returns false.
                        copy.ColumnMappings.Add("OrgId", "OrgId");
                        copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        copy.ColumnMappings.Add("MandantId", "MandantId");
                        copy.ColumnMappings.Add("PersId", "PersId");
                        copy.ColumnMappings.Add("SatzId", "SatzId");
                        copy.ColumnMappings.Add("DlsId", "DlsId");
                        copy.ColumnMappings.Add("PersNummer", "PersNummer");
                        copy.ColumnMappings.Add("Mandant", "Mandant");
                        copy.ColumnMappings.Add("PlanLoA", "PlanLoA");
                        copy.ColumnMappings.Add("LohnartenNummer", "LohnartenNummer");
                        copy.ColumnMappings.Add("LohnartenBezeichnung", "LohnartenBezeichnung");
                        copy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        copy.ColumnMappings.Add("Herkunft", "Herkunft");
                        copy.ColumnMappings.Add("Herkunft_Bezeichnung", "Herkunft_Bezeichnung");
                        copy.ColumnMappings.Add("AbrStatus", "AbrStatus");
                        copy.ColumnMappings.Add("AbrStatus_Bezeichnung", "AbrStatus_Bezeichnung");
                        copy.ColumnMappings.Add("Abrechnungsmonat", "Abrechnungsmonat");
                        copy.ColumnMappings.Add("Abrechnungsmonat_Jahr", "Abrechnungsmonat_Jahr");
                        copy.ColumnMappings.Add("Abrechnungsmonat_Monat", "Abrechnungsmonat_Monat");
                        copy.ColumnMappings.Add("PBI_Abrechnungsmonat_MY", "PBI_Abrechnungsmonat_MY");
                        copy.ColumnMappings.Add("PBI_Abrechnungsmonat_YM", "PBI_Abrechnungsmonat_YM");
                        copy.ColumnMappings.Add("Version", "Version");
                        copy.ColumnMappings.Add("Verrechnungsmonat", "Verrechnungsmonat");
                        copy.ColumnMappings.Add("Verrechnungsmonat_Jahr", "Verrechnungsmonat_Jahr");
                        copy.ColumnMappings.Add("Verrechnungsmonat_Monat", "Verrechnungsmonat_Monat");
                        copy.ColumnMappings.Add("PBI_Verrechnungsmonat", "PBI_Verrechnungsmonat");
                        copy.ColumnMappings.Add("BewDatumTag", "BewDatumTag");
                        copy.ColumnMappings.Add("Lohnsatz", "Lohnsatz");
                        copy.ColumnMappings.Add("Prozentsatz", "Prozentsatz");
                        copy.ColumnMappings.Add("Tage", "Tage");
                        copy.ColumnMappings.Add("StundenEinheit", "StundenEinheit");
                        copy.ColumnMappings.Add("Betrag", "Betrag");
                        copy.ColumnMappings.Add("Kostenstelle", "Kostenstelle");
                        copy.ColumnMappings.Add("KostenstellenBezeichnung", "KostenstellenBezeichnung");
                        copy.ColumnMappings.Add("Kostentraeger", "Kostentraeger");
                        copy.ColumnMappings.Add("KostentraegerBezeichnung", "KostentraegerBezeichnung");
                        copy.ColumnMappings.Add("KontoBuchungsbeleg", "KontoBuchungsbeleg");
                        copy.ColumnMappings.Add("Kostenart", "Kostenart");
                        copy.ColumnMappings.Add("Kostenart2", "Kostenart2");
                        copy.ColumnMappings.Add("DLS_Lohnartennummer", "DLS_Lohnartennummer");
                        copy.ColumnMappings.Add("DLS_Steuerschluessel", "DLS_Steuerschluessel");
                        copy.ColumnMappings.Add("DLS_PauschalsteuerPrz", "DLS_PauschalsteuerPrz");
                        copy.ColumnMappings.Add("DLS_Masseinheit", "DLS_Masseinheit");
                        copy.ColumnMappings.Add("DLS_Pers_Version", "DLS_Pers_Version");
                        copy.ColumnMappings.Add("VerknuepfteLohnart", "VerknuepfteLohnart");

                        // The record type used here is LohnBewegungenTko. Its public properties
                        // define the DataTable columns that the mappings above refer to.
                        DataTable dataTable = new DataTable(typeof(LohnBewegungenTko).Name);
                        System.Reflection.PropertyInfo[] properties = typeof(LohnBewegungenTko).GetProperties(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                        foreach (System.Reflection.PropertyInfo propertyInfo in properties)
                        {
                            dataTable.Columns.Add(propertyInfo.Name);
                        }
                        // Each element is cast to LohnBewegungenTko, and the first element of
                        // another type ends the method through the catch.
                        foreach (LohnBewegungenTko item in list)
                        {
                            // Zu Beginn müssen wir ein Objektarray deklarieren, welches später den Inhalt der Klasseneigenschaften hält.
                            // Die Größe davon ist abhängig von der Anzahl der Reflektion PropertyInfos.
                            Object[] propValues = new Object[properties.Length];
                            for (int i = 0; i < properties.Length; i++)
                            {
                                propValues[i] = properties[i].GetValue(item, null);
                            }
                            dataTable.Rows.Add(propValues);
                        }
                        list.Clear();

                        // The write happens only after the whole table has been built, so a cast
                        // failure earlier means nothing is sent to the server.
                        WriteToServerWithStringLengthHandling(conn, copy, dataTable);
                        dataTable.Clear();
                        dataTable.Dispose();
                    }
                }
            }
            catch (Exception _Exception)
            {
                // Logs the exception and reports failure to the caller only through the false
                // result.
                ErrorLogger.Log("Fehler: ", _Exception);
                return false;
            }
            finally
            {
                // Runs after the earlier Clear as well, so the list is empty on return no matter
                // how the method ends.
                list.Clear();
            }
            // True means the write call finished without an exception. No count of inserted rows
            // is returned.
            return true;
        }

        #endregion
    }
}
