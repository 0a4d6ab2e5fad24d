/*
 * Copies in-memory record lists into SQL Server tables by bulk copy, with one method per record
 * type. Each method opens its own connection from the class's Server, Dbo, User and Password
 * values and maps source columns to destination columns of the same name. It then turns every
 * item's public instance properties into a DataTable row by reflection and sends the whole table
 * in one WriteToServer call. All six methods empty the caller's list whether the write succeeds or
 * not, and report any exception in a message box instead of passing it up. The methods share no
 * state beyond those four connection values.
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
        /// <summary>
        /// Writes a list whose items must all be Kost1Bewegung into the table named by
        /// tabellenname. It returns nothing and lets no exception out, so the only sign of a
        /// failure is the message box and the caller cannot tell from the call whether any rows
        /// arrived. The list is always empty on return.
        /// </summary>
        internal void Insert_Kost1Bewegung(List<IDataItem> list, string tabellenname)
        {
            // The connection string is built by plain concatenation of the four class values. Each
            // call gets a new connection of its own, which the finally block disposes.
            SqlConnection sqlConn = new SqlConnection(@"Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);

            try
            {
                // A newly constructed connection is Closed, so this test always passes here and
                // Open runs. If Open throws, for example on an unknown server or a rejected login,
                // control jumps to the catch and nothing is written.
                if (sqlConn.State != ConnectionState.Open)
                {
                    sqlConn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(sqlConn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // Zero removes the time limit, so a large table is written however long it
                    // takes instead of aborting after the default period.
                    bulkCopy.BulkCopyTimeout = 0;

                    // Mappings go by name, from source column to destination column. Once any
                    // mapping exists, only mapped columns are copied, so a Kost1Bewegung property
                    // with no line here is dropped. A name here that is not a property of
                    // Kost1Bewegung, or not a column of the destination table, makes WriteToServer
                    // throw and ends in the message box. Adding a field therefore needs a
                    // property, a line here and a table column.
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

                    // Columns come from the type's public instance properties. GetProperties
                    // returns them in no guaranteed order, so it is the name-based mappings above,
                    // not column positions, that tie each value to the right destination column.
                    DataTable myDataTable = new DataTable(typeof(Kost1Bewegung).Name);
                    PropertyInfo[] myInfo = typeof(Kost1Bewegung).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    foreach (var prop in myInfo)
                    {
                        // A column added by name alone gets the default DataColumn type, string.
                        // Every property value is therefore stored as text, and the destination
                        // table has to accept conversion from those strings.
                        myDataTable.Columns.Add(prop.Name);
                    }

                    foreach (var item in list)
                    {
                        // This is a direct cast, so an item of any other type throws
                        // InvalidCastException. That aborts the whole batch, including rows
                        // already built, because nothing reaches the server before WriteToServer.
                        Kost1Bewegung myItem = (Kost1Bewegung)item;
                        object[] values = new object[myInfo.Length];

                        for (int i = 0; i < myInfo.Length; i++)
                        {
                            // values[i] lines up with column i because the columns and this array
                            // are both filled in myInfo order. Example: if myInfo were [KstNr,
                            // BETRAG], the columns would be KstNr, BETRAG and values would be
                            // [item.KstNr, item.BETRAG].
                            values[i] = myInfo[i].GetValue(myItem, null);
                        }

                        myDataTable.Rows.Add(values);
                    }

                    // The caller's list is emptied as soon as its contents are copied into the
                    // table, before the write. From here on the data exists only in myDataTable.
                    list.Clear();

                    // A single call sends every row. With an empty input list the table has no
                    // rows, yet the connection is still opened and this call still runs.
                    bulkCopy.WriteToServer(myDataTable);

                    myDataTable.Clear();
                    myDataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The exception ends here after the message. The caption is the method name, which
                // tells the user which load failed, and there is no rethrow.
                MessageBox.Show(ex.Message, "Insert_Kost1Bewegung", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // This runs on every path, so the list is also empty after a failure that happens
                // before the earlier Clear, such as a failed Open or a bad cast. Disposing the
                // connection closes it.
                list.Clear();
                sqlConn.Dispose();
            }
        }
        /// <summary>
        /// Follows the same steps as Insert_Kost1Bewegung for Kost1Plan items. The mappings drop
        /// the BELEGDATUM, BELEGNR, Konto and BUCHUNGSTEXT columns and carry two amount groups, Ist
        /// and Plan, each with its own Vorzeichen column. The list is empty on return on every
        /// path.
        /// </summary>
        internal void Insert_Kost1Plan(List<IDataItem> list, string tabellenname)
        {
            SqlConnection sqlConn = new SqlConnection(@"Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);

            try
            {
                // As above, this connection is new and therefore closed, so Open always runs, and
                // a failure to open ends in the catch.
                if (sqlConn.State != ConnectionState.Open)
                {
                    sqlConn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(sqlConn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // There is no time limit, as in the other methods.
                    bulkCopy.BulkCopyTimeout = 0;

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
                    // Each group maps the amount together with its _Soll, _Haben, _VzTausch and
                    // _ABS variants. Every one of these names must exist both as a Kost1Plan
                    // property and as a destination column, or WriteToServer throws.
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

                    // The table name and the properties both come from Kost1Plan, the same type
                    // the cast below produces. If only one of the two were changed, GetValue would
                    // be called on an object of the wrong type and throw.
                    DataTable myDataTable = new DataTable(typeof(Kost1Plan).Name);
                    PropertyInfo[] myInfo = typeof(Kost1Plan).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    foreach (var prop in myInfo)
                    {
                        myDataTable.Columns.Add(prop.Name);
                    }

                    foreach (var item in list)
                    {
                        // Any item that is not a Kost1Plan stops the whole batch here, and the
                        // catch reports it.
                        Kost1Plan myItem = (Kost1Plan)item;
                        object[] values = new object[myInfo.Length];

                        for (int i = 0; i < myInfo.Length; i++)
                        {
                            values[i] = myInfo[i].GetValue(myItem, null);
                        }

                        myDataTable.Rows.Add(values);
                    }

                    // From here on the caller's list is empty whether or not the write below
                    // succeeds.
                    list.Clear();

                    bulkCopy.WriteToServer(myDataTable);

                    myDataTable.Clear();
                    myDataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Only ex.Message is shown, and the method then returns normally.
                MessageBox.Show(ex.Message, "Insert_Kost1Plan", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                list.Clear();
                sqlConn.Dispose();
            }
        }
        /// <summary>
        /// Does the same as Insert_Kost1Bewegung for Kost2Bewegung items. The mapped column names
        /// are identical, so the destination table passed in needs the same columns as a
        /// Kost1Bewegung target.
        /// </summary>
        internal void Insert_Kost2Bewegung(List<IDataItem> list, string tabellenname)
        {
            SqlConnection sqlConn = new SqlConnection(@"Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);

            try
            {
                // This connection is new and closed, so Open always runs.
                if (sqlConn.State != ConnectionState.Open)
                {
                    sqlConn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(sqlConn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // Zero means no time limit for the bulk copy.
                    bulkCopy.BulkCopyTimeout = 0;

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

                    // Columns are taken from Kost2Bewegung's public instance properties and hold
                    // text, because no type is given when each column is added.
                    DataTable myDataTable = new DataTable(typeof(Kost2Bewegung).Name);
                    PropertyInfo[] myInfo = typeof(Kost2Bewegung).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    foreach (var prop in myInfo)
                    {
                        myDataTable.Columns.Add(prop.Name);
                    }

                    foreach (var item in list)
                    {
                        // An item of any other type throws here and cancels the whole load before
                        // anything is sent.
                        Kost2Bewegung myItem = (Kost2Bewegung)item;
                        object[] values = new object[myInfo.Length];

                        for (int i = 0; i < myInfo.Length; i++)
                        {
                            // Because the columns and the values are read from the same myInfo
                            // array, their positions match within this call.
                            values[i] = myInfo[i].GetValue(myItem, null);
                        }

                        myDataTable.Rows.Add(values);
                    }

                    // The list is cleared before the write, so a failure inside WriteToServer
                    // leaves no copy of the data with the caller.
                    list.Clear();

                    // If a mapped name has no matching property or table column, the exception
                    // comes from here.
                    bulkCopy.WriteToServer(myDataTable);

                    myDataTable.Clear();
                    myDataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The message box caption names this method, and the method returns normally after
                // it.
                MessageBox.Show(ex.Message, "Insert_Kost2Bewegung", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The list is cleared again and the connection disposed on every path, including a
                // failure to open or a failed cast.
                list.Clear();
                sqlConn.Dispose();
            }
        }
        /// <summary>
        /// Does the same as Insert_Kost1Plan for Kost2Plan items, with the same Ist and Plan
        /// mappings. The list is empty on return on every path.
        /// </summary>
        internal void Insert_Kost2Plan(List<IDataItem> list, string tabellenname)
        {
            SqlConnection sqlConn = new SqlConnection(@"Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);

            try
            {
                if (sqlConn.State != ConnectionState.Open)
                {
                    sqlConn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(sqlConn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // There is no time limit on the copy.
                    bulkCopy.BulkCopyTimeout = 0;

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

                    // Kost2Plan here must match the cast below; otherwise GetValue is called on
                    // objects of the wrong type.
                    DataTable myDataTable = new DataTable(typeof(Kost2Plan).Name);
                    PropertyInfo[] myInfo = typeof(Kost2Plan).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    foreach (var prop in myInfo)
                    {
                        myDataTable.Columns.Add(prop.Name);
                    }

                    foreach (var item in list)
                    {
                        // A single item of another type cancels the batch, and the catch shows the
                        // message.
                        Kost2Plan myItem = (Kost2Plan)item;
                        object[] values = new object[myInfo.Length];

                        for (int i = 0; i < myInfo.Length; i++)
                        {
                            values[i] = myInfo[i].GetValue(myItem, null);
                        }

                        myDataTable.Rows.Add(values);
                    }

                    // The input list is emptied before the write takes place.
                    list.Clear();

                    bulkCopy.WriteToServer(myDataTable);

                    myDataTable.Clear();
                    myDataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The failure is shown, not thrown, so callers continue as if the load had
                // finished.
                MessageBox.Show(ex.Message, "Insert_Kost2Plan", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // This runs on every path: the list is cleared and the connection disposed.
                list.Clear();
                sqlConn.Dispose();
            }
        }
        /// <summary>
        /// Loads LohnKrankenkassen items into tabellenname. Unlike the Kost methods, it maps no
        /// MandantId, KostId, period or amount columns, only OrgId, OrgIdName and the record's own
        /// fields such as ID_KK, the address, the bank data and IsVersorgungswerk. The error
        /// handling and list clearing are the same.
        /// </summary>
        internal void Insert_Lohn_Krankenkassen(List<IDataItem> list, string tabellenname)
        {
            SqlConnection sqlConn = new SqlConnection(@"Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);

            try
            {
                if (sqlConn.State != ConnectionState.Open)
                {
                    sqlConn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(sqlConn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // Zero removes the time limit on the copy.
                    bulkCopy.BulkCopyTimeout = 0;

                    // Only these mapped names are copied, and each must exist as a
                    // LohnKrankenkassen property and as a destination column.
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

                    // The properties come from LohnKrankenkassen in no fixed order, and the name
                    // mappings above make that order irrelevant.
                    DataTable myDataTable = new DataTable(typeof(LohnKrankenkassen).Name);
                    PropertyInfo[] myInfo = typeof(LohnKrankenkassen).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    foreach (var prop in myInfo)
                    {
                        // Each column gets the default string type, so values such as
                        // IsVersorgungswerk reach the server as text.
                        myDataTable.Columns.Add(prop.Name);
                    }

                    foreach (var item in list)
                    {
                        // Any item that is not a LohnKrankenkassen throws here, and nothing from
                        // the batch is written.
                        LohnKrankenkassen myItem = (LohnKrankenkassen)item;
                        object[] values = new object[myInfo.Length];

                        for (int i = 0; i < myInfo.Length; i++)
                        {
                            values[i] = myInfo[i].GetValue(myItem, null);
                        }

                        myDataTable.Rows.Add(values);
                    }

                    // The list is emptied before the write, so on a failed write the data is gone
                    // from the caller as well.
                    list.Clear();

                    bulkCopy.WriteToServer(myDataTable);

                    myDataTable.Clear();
                    myDataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The error shows only as a message box captioned with this method's name.
                MessageBox.Show(ex.Message, "Insert_Lohn_Krankenkassen", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Clearing here covers failures that happen before the earlier Clear, and
                // disposing the connection closes it.
                list.Clear();
                sqlConn.Dispose();
            }
        }
        /// <summary>
        /// Loads LohnLohnarten items into tabellenname. It maps OrgId, OrgIdName and Exportdatum
        /// plus the item's own fields, among them ID, Nummer, Kostenart, Sachkonto and the Abruf
        /// columns. The error handling and list clearing are the same as in the other methods.
        /// </summary>
        internal void Insert_Lohn_Lohnarten(List<IDataItem> list, string tabellenname)
        {
            SqlConnection sqlConn = new SqlConnection(@"Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);

            try
            {
                if (sqlConn.State != ConnectionState.Open)
                {
                    // The connection is newly created and closed, so Open always runs.
                    sqlConn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(sqlConn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // There is no time limit on the copy.
                    bulkCopy.BulkCopyTimeout = 0;

                    // Any LohnLohnarten property that is not listed in these mappings is left out
                    // of the copy.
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

                    // The table's column set is every public instance property of LohnLohnarten,
                    // and the mappings decide which of them are written.
                    DataTable myDataTable = new DataTable(typeof(LohnLohnarten).Name);
                    PropertyInfo[] myInfo = typeof(LohnLohnarten).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                    foreach (var prop in myInfo)
                    {
                        myDataTable.Columns.Add(prop.Name);
                    }

                    foreach (var item in list)
                    {
                        // A wrongly typed item throws here and stops the whole batch.
                        LohnLohnarten myItem = (LohnLohnarten)item;
                        object[] values = new object[myInfo.Length];

                        for (int i = 0; i < myInfo.Length; i++)
                        {
                            // Each value is read by reflection in the same order as the columns
                            // were created.
                            values[i] = myInfo[i].GetValue(myItem, null);
                        }

                        myDataTable.Rows.Add(values);
                    }

                    // The caller's list is already empty when the write below runs.
                    list.Clear();

                    // One call writes every row. With an empty list no rows are sent, but the
                    // connection was still opened.
                    bulkCopy.WriteToServer(myDataTable);

                    myDataTable.Clear();
                    myDataTable.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The method returns normally after the message, so a caller cannot tell that the
                // load failed.
                MessageBox.Show(ex.Message, "Insert_Lohn_Lohnarten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // This runs on every path: the list is cleared and the connection disposed, which
                // also closes it.
                list.Clear();
                sqlConn.Dispose();
            }
        }
    }
}
