/*
 * Copies lists of cost and payroll records into SQL Server tables in bulk, with one method per
 * record type. Each method gets a connection from Sql_Helper using the class's server, database,
 * user and password fields. It maps the named columns one to one and turns every public instance
 * property of the record type into a DataTable column. It then adds one row per list item and
 * hands the table to SqlBulkCopy.WriteToServer. The caller picks the target table and
 * Statics.TimeoutInsert sets the timeout. Each method returns true only after the write completes,
 * returns false after logging a failed connection or a caught exception, and clears the caller's
 * list in its finally block.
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
        /// Writes every Kost1Bewegung in list to the table named by tabellenname and returns
        /// whether the bulk copy finished. The list must hold only Kost1Bewegung items, because the
        /// row loop casts each one, and any other IDataItem type throws InvalidCastException, which
        /// the catch turns into false.
        /// </summary>
        internal bool Insert_Kost1Bewegung(List<IDataItem> list, string tabellenname)
        {
            // Every failure inside, from connecting through the server write, ends in the catch
            // below, so this method never throws to its caller; it returns false instead.
            try
            {
                // The helper reports a failed connection through success rather than by throwing.
                // The using block disposes whatever connection it returned, including on the early
                // return below.
                using (var sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool success))
                {
                    // Returning false from inside the try still runs the finally, so a failed
                    // connection also leaves the caller's list empty and keeps nothing for a
                    // retry.
                    if (success == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    // A SqlBulkCopy built on an existing SqlConnection uses it as it is, so
                    // WriteToServer needs that connection open; a closed one throws at the write
                    // and ends in the catch.
                    using (var bulkCopy = new SqlBulkCopy(sqlConnection))
                    {
                        // The caller chooses the target, so the same record type can go into
                        // differently named tables, as long as each one has every mapped
                        // destination column.
                        bulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is in seconds and 0 means no limit; a write that runs
                        // past it throws and the method returns false.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Once any mapping is added, SqlBulkCopy copies only mapped columns, so a
                        // Kost1Bewegung property with no mapping stays in the DataTable but never
                        // reaches the server. Each source name must match a DataTable column built
                        // from a property name below, and each destination name must exist in the
                        // target table, or WriteToServer throws. These 33 mappings are the same
                        // set Insert_Kost2Bewegung uses.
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

                        // The DataTable's name is only the type name; DestinationTableName alone
                        // decides where the rows go.
                        var _dataTable = new DataTable(typeof(Kost1Bewegung).Name);

                        // GetProperties does not guarantee an order. That is harmless here,
                        // because the columns and each row's values are both built by index from
                        // this one array.
                        PropertyInfo[] _properties = typeof(Kost1Bewegung).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo _property in _properties)
                        {
                            // Columns.Add with only a name creates string columns, so each value
                            // is held as text and the server converts it into the destination
                            // column's type.
                            _dataTable.Columns.Add(_property.Name);
                        }
                        // Example: three items give three rows, with one column per public
                        // property, of which only the 33 mapped columns are sent. A null item
                        // passes the cast but makes GetValue throw. An empty list gives an empty
                        // table, which writes nothing and still returns true.
                        foreach (Kost1Bewegung _item in list)
                        {
                            var _values = new object[_properties.Length];
                            for (var i = 0; i < _properties.Length; i++)
                            {
                                // A null property value takes the column's default, DBNull, when
                                // the row is added, and is written as NULL.
                                _values[i] = _properties[i].GetValue(_item, null);
                            }
                            _dataTable.Rows.Add(_values);
                        }
                        // Clearing here, after the values are copied into rows, drops the list's
                        // references before the write; the finally clears it again, which is then
                        // a no-op.
                        list.Clear();
                        // Nothing reaches the server before this call, so a failure while building
                        // rows leaves the target table untouched. A missing column, a conversion
                        // error or a timeout throws here instead.
                        bulkCopy.WriteToServer(_dataTable);
                        // Clear and Dispose run only after a successful write; when an exception
                        // is thrown, this block skips them.
                        _dataTable.Clear();
                        _dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The dialog appears only when Statics.ApplicationRunOnpremise is set; otherwise
                // the error is only logged. MessageBox.Show is modal and blocks this thread until
                // the user closes it, and its caption names the method that failed.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Kost1Bewegung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // The exception is logged in both modes before false is returned.
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on every exit, whether success, early return or caught exception, so
                // callers must not expect their list to keep its items after the call.
                list.Clear();
            }

            // Reached only when WriteToServer returned without throwing.
            return true;
        }

        /// <summary>
        /// Follows the same steps as Insert_Kost1Bewegung for Kost1Plan rows, with 28 mappings. The
        /// document-date and document-number columns are replaced by separate Ist and Plan amount
        /// columns, and every list item must be a Kost1Plan or the cast in the row loop fails the
        /// call.
        /// </summary>
        internal bool Insert_Kost1Plan(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool success))
                {
                    if (success == false)
                    {
                        // Every method in this class logs a failed connection with the same
                        // message, so the log line alone does not show which record type was being
                        // written.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (var bulkCopy = new SqlBulkCopy(sqlConnection))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // The shared organisation, cost-centre and period columns come first. The
                        // Ist and the Plan amount each follow with Soll, Haben, VzTausch and ABS
                        // variants and a Vorzeichen column, and the business-year columns close
                        // the list.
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

                        var _dataTable = new DataTable(typeof(Kost1Plan).Name);

                        PropertyInfo[] _properties = typeof(Kost1Plan).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo _property in _properties)
                        {
                            // Column names come straight from Kost1Plan's property names, so
                            // renaming a property without changing its mapping makes WriteToServer
                            // throw for that mapping.
                            _dataTable.Columns.Add(_property.Name);
                        }
                        // The cast happens item by item, so a wrong type found late still fails
                        // the whole call after earlier rows were built, but before anything is
                        // written.
                        foreach (Kost1Plan _item in list)
                        {
                            var _values = new object[_properties.Length];
                            for (var i = 0; i < _properties.Length; i++)
                            {
                                _values[i] = _properties[i].GetValue(_item, null);
                            }
                            _dataTable.Rows.Add(_values);
                        }
                        list.Clear();
                        // The whole table goes in one call, so the outcome is reported once for
                        // all rows together rather than per item.
                        bulkCopy.WriteToServer(_dataTable);
                        _dataTable.Clear();
                        _dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // The caption differs per method, which is the only place the dialog says
                    // which record type failed.
                    MessageBox.Show(ex.Message, "Insert_Kost1Plan", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // As in every method here, the list is empty afterwards whatever the result.
                list.Clear();
            }

            return true;
        }

        /// <summary>
        /// Uses exactly the mappings of Insert_Kost1Bewegung, but the row type is Kost2Bewegung.
        /// The list must contain only Kost2Bewegung items, and the DataTable columns come from that
        /// type's properties.
        /// </summary>
        internal bool Insert_Kost2Bewegung(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool success))
                {
                    if (success == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (var bulkCopy = new SqlBulkCopy(sqlConnection))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Each mapping must match a Kost2Bewegung property name. A column
                        // Kost1Bewegung has but Kost2Bewegung lacks makes this write throw, even
                        // though the mapping list is the same.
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

                        var _dataTable = new DataTable(typeof(Kost2Bewegung).Name);

                        // Public | Instance leaves out static and non-public properties, so only
                        // public instance properties become columns.
                        PropertyInfo[] _properties = typeof(Kost2Bewegung).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo _property in _properties)
                        {
                            _dataTable.Columns.Add(_property.Name);
                        }
                        foreach (Kost2Bewegung _item in list)
                        {
                            var _values = new object[_properties.Length];
                            for (var i = 0; i < _properties.Length; i++)
                            {
                                _values[i] = _properties[i].GetValue(_item, null);
                            }
                            _dataTable.Rows.Add(_values);
                        }
                        // Only the DataTable holds the values from here on.
                        list.Clear();
                        bulkCopy.WriteToServer(_dataTable);
                        _dataTable.Clear();
                        _dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // The dialog appears only in on-premise mode; in other modes the log is the
                    // only trace of the failure.
                    MessageBox.Show(ex.Message, "Insert_Kost2Bewegung", MessageBoxButtons.OK, MessageBoxIcon.Error);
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
        /// Uses the same 28 mappings as Insert_Kost1Plan, with Kost2Plan as the row type. The list
        /// must therefore hold only Kost2Plan items.
        /// </summary>
        internal bool Insert_Kost2Plan(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool success))
                {
                    if (success == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (var bulkCopy = new SqlBulkCopy(sqlConnection))
                    {
                        // The caller decides the target table; nothing here checks that it matches
                        // the Kost2Plan layout before the write.
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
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

                        var _dataTable = new DataTable(typeof(Kost2Plan).Name);

                        // If Kost2Plan has public properties beyond the mapped ones, they still
                        // become columns and values but are dropped by the mappings.
                        PropertyInfo[] _properties = typeof(Kost2Plan).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo _property in _properties)
                        {
                            _dataTable.Columns.Add(_property.Name);
                        }
                        // Example: a list of five Kost2Plan items yields five rows, each sending
                        // the 28 mapped values.
                        foreach (Kost2Plan _item in list)
                        {
                            var _values = new object[_properties.Length];
                            for (var i = 0; i < _properties.Length; i++)
                            {
                                _values[i] = _properties[i].GetValue(_item, null);
                            }
                            _dataTable.Rows.Add(_values);
                        }
                        list.Clear();
                        // A target table missing one of these destination columns makes this call
                        // throw, and the method returns false.
                        bulkCopy.WriteToServer(_dataTable);
                        _dataTable.Clear();
                        _dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // The caption identifies Kost2Plan as the failing record type.
                    MessageBox.Show(ex.Message, "Insert_Kost2Plan", MessageBoxButtons.OK, MessageBoxIcon.Error);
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
        /// Copies LohnKrankenkassen rows with 23 mappings. Unlike the cost methods, it has no
        /// MandantId, KostId or period columns, and the row loop casts each item to
        /// LohnKrankenkassen.
        /// </summary>
        internal bool Insert_Lohn_Krankenkassen(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool success))
                {
                    if (success == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (var bulkCopy = new SqlBulkCopy(sqlConnection))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Only these 23 columns are sent; any other public property of
                        // LohnKrankenkassen is built into each row and then ignored by the copy.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("ID_KK", "ID_KK");
                        bulkCopy.ColumnMappings.Add("Betriebsnummer", "Betriebsnummer");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Name1", "Name1");
                        bulkCopy.ColumnMappings.Add("Name2", "Name2");
                        bulkCopy.ColumnMappings.Add("GueltigBis", "GueltigBis");
                        bulkCopy.ColumnMappings.Add("GueltigBis_Jahr", "GueltigBis_Jahr");
                        bulkCopy.ColumnMappings.Add("NachfolgeBetrNr", "NachfolgeBetrNr");
                        bulkCopy.ColumnMappings.Add("Strasse", "Strasse");
                        bulkCopy.ColumnMappings.Add("Ort", "Ort");
                        bulkCopy.ColumnMappings.Add("Plz", "Plz");
                        bulkCopy.ColumnMappings.Add("PlzPostfach", "PlzPostfach");
                        bulkCopy.ColumnMappings.Add("Postfach", "Postfach");
                        bulkCopy.ColumnMappings.Add("Bankname", "Bankname");
                        bulkCopy.ColumnMappings.Add("SWIFTBIC", "SWIFTBIC");
                        bulkCopy.ColumnMappings.Add("IBAN", "IBAN");
                        bulkCopy.ColumnMappings.Add("AnnahmestelleBNR", "AnnahmestelleBNR");
                        bulkCopy.ColumnMappings.Add("AnnahmestelleBezeichnung", "AnnahmestelleBezeichnung");
                        bulkCopy.ColumnMappings.Add("IsVersorgungswerk", "IsVersorgungswerk");

                        // The source table follows the LohnKrankenkassen layout, independent of
                        // the target table's name.
                        var _dataTable = new DataTable(typeof(LohnKrankenkassen).Name);

                        PropertyInfo[] _properties = typeof(LohnKrankenkassen).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo _property in _properties)
                        {
                            _dataTable.Columns.Add(_property.Name);
                        }
                        // Each item is cast to LohnKrankenkassen, so a list mixing record types
                        // fails at the first foreign item and writes nothing.
                        foreach (LohnKrankenkassen _item in list)
                        {
                            var _values = new object[_properties.Length];
                            for (var i = 0; i < _properties.Length; i++)
                            {
                                // Text-typed columns hold every value, including any flag such as
                                // IsVersorgungswerk, until the server converts it to the
                                // destination type.
                                _values[i] = _properties[i].GetValue(_item, null);
                            }
                            _dataTable.Rows.Add(_values);
                        }
                        list.Clear();
                        bulkCopy.WriteToServer(_dataTable);
                        _dataTable.Clear();
                        _dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // The caption names this method in the dialog.
                    MessageBox.Show(ex.Message, "Insert_Lohn_Krankenkassen", MessageBoxButtons.OK, MessageBoxIcon.Error);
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
        /// Copies LohnLohnarten rows with 18 mappings, the smallest set in this class, with no
        /// cost-centre or period columns. The list must contain only LohnLohnarten items.
        /// </summary>
        internal bool Insert_Lohn_Lohnarten(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (var sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool success))
                {
                    if (success == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }
                    using (var bulkCopy = new SqlBulkCopy(sqlConnection))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Each of these names must exist both as a LohnLohnarten property and as a
                        // column of the target table, or WriteToServer throws.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("ID", "ID");
                        bulkCopy.ColumnMappings.Add("PlanLoA", "PlanLoA");
                        bulkCopy.ColumnMappings.Add("Nummer", "Nummer");
                        bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        bulkCopy.ColumnMappings.Add("Kostenart", "Kostenart");
                        bulkCopy.ColumnMappings.Add("Sachkonto", "Sachkonto");
                        bulkCopy.ColumnMappings.Add("AbrufBetrag", "AbrufBetrag");
                        bulkCopy.ColumnMappings.Add("AbrufKostenart", "AbrufKostenart");
                        bulkCopy.ColumnMappings.Add("AbrufKostenstelle", "AbrufKostenstelle");
                        bulkCopy.ColumnMappings.Add("AbrufKostentraeger", "AbrufKostentraeger");
                        bulkCopy.ColumnMappings.Add("AbrufLohnsatz", "AbrufLohnsatz");
                        bulkCopy.ColumnMappings.Add("AbrufProzent", "AbrufProzent");
                        bulkCopy.ColumnMappings.Add("AbrufStunden", "AbrufStunden");
                        bulkCopy.ColumnMappings.Add("AbrufTage", "AbrufTage");


                        var _dataTable = new DataTable(typeof(LohnLohnarten).Name);

                        // Columns follow this type's public instance properties, so adding a
                        // property adds a column that is sent only if it is also mapped above.
                        PropertyInfo[] _properties = typeof(LohnLohnarten).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo _property in _properties)
                        {
                            _dataTable.Columns.Add(_property.Name);
                        }
                        // An empty list produces an empty table, and the method still returns true
                        // without sending any rows.
                        foreach (LohnLohnarten _item in list)
                        {
                            var _values = new object[_properties.Length];
                            for (var i = 0; i < _properties.Length; i++)
                            {
                                _values[i] = _properties[i].GetValue(_item, null);
                            }
                            _dataTable.Rows.Add(_values);
                        }

                        list.Clear();
                        // A write that runs past Statics.TimeoutInsert seconds throws here and
                        // leads to false.
                        bulkCopy.WriteToServer(_dataTable);
                        _dataTable.Clear();
                        _dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                if (Statics.ApplicationRunOnpremise)
                {
                    // The caption names this method; the error is also logged below in every mode.
                    MessageBox.Show(ex.Message, "Insert_Lohn_Lohnarten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Empties the caller's list on every exit, matching the other methods.
                list.Clear();
            }

            // True only when every row was handed to the server without an exception.
            return true;
        }
    }
}
