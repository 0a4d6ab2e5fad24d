/*
 * Copies a list of wage-type posting objects into a SQL Server table in one bulk operation. The
 * method opens a connection with the instance's connection settings and maps a fixed set of
 * same-named columns. It turns each object into a DataTable row by reading its public properties
 * through reflection, then sends the table with SqlBulkCopy. The caller's list is emptied only
 * when the write succeeds, and the boolean result tells whether it did.
 */
#region Using

using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

#endregion

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Bulkinsert Klasse für Lohn und Buchhaltung
    /// </summary>
    public partial class BulkInsert2
    {
        /// <summary>
        /// Bulk-loads wage-type postings into the given table; every item in the list must be a
        /// LohnBewegungenTko, otherwise the cast in the row loop throws and the whole batch is
        /// not written.
        /// </summary>
        internal bool Insert_Lohn_Bewegungen(List<IDataItem> list, string tabellenname)
        {
            // Set only after WriteToServer returns, so the finally block can tell a finished write
            // from an error or an early exit.
            bool gespeichert = false;
            // Errors are logged, and shown in a dialog only in on-premise mode; they are never
            // rethrown, and the method returns false instead.
            try
            {
                // b reports whether the connection could be opened; the using block disposes the
                // connection on every exit path, including the early return below.
                using (SqlConnection cn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out var b))
                {
                    // When no connection could be opened, the batch is not written and stays in
                    // the list.
                    if (!b)
                    {

                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // The finally block still runs here, but gespeichert is false, so the list
                        // is kept.
                        return false;
                    }

                    using (SqlBulkCopy copy = new SqlBulkCopy(cn))
                    {
                        // tabellenname is passed straight to the copy as its target, so it must
                        // name an existing table the login may insert into.
                        copy.DestinationTableName = tabellenname;
                        // The timeout is in seconds for the whole copy; for SqlBulkCopy a value of
                        // 0 means no limit.
                        copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Each mapping pairs a DataTable column with a destination column of the
                        // same name. A source name that is not a public property of
                        // LohnBewegungenTko makes WriteToServer throw, and properties without a
                        // mapping are not sent.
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

                        DataTable dt;
                        dt = new DataTable((typeof(LohnBewegungenTko)).Name) ;
                        // The same propertyInfo array sets both the column order and the value
                        // order of each row, so the two always line up even though reflection does
                        // not promise a fixed property order.
                        var propertyInfo = (typeof(LohnBewegungenTko)).GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);
                        foreach (var item in propertyInfo)
                        {
                            // Columns are added by name only, without a data type.
                            dt.Columns.Add(item.Name);
                        }

                        // A null list throws here and ends in the catch block. An empty list
                        // yields a table with no rows, which is written and counted as success.
                        foreach (LohnBewegungenTko item in list)
                        {
                            // There is one slot per property: a class with 47 public properties
                            // gives a 47-element array filled at indices 0 to 46.
                            object[] arrParam = new object[propertyInfo.Length];
                            for (int i = 0; i <= propertyInfo.Length - 1; i++)
                            {
                                arrParam[i] = propertyInfo[i].GetValue(item, null);
                            }
                            // Rows.Add with an object array assigns the values to the columns by
                            // position.
                            dt.Rows.Add(arrParam);
                        }
                        // The list is emptied only after the write, so if WriteToServer throws,
                        // the rows stay in the list.

                        copy.WriteToServer(dt);
                        list.Clear();
                        gespeichert = true;
                        // The table's rows are released before the copy object and the connection
                        // are disposed.
                        dt.Clear();
                        dt.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The dialog appears only on-premise; the log entry below is written in every
                // error case.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Lohn_Bewegungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                // Returning from the catch block still runs finally, which leaves the list
                // untouched because gespeichert is false.
                return false;
            }
            finally
            {
                // The list is cleared only after a successful write, so on error or the early
                // return the caller keeps the rows.
                if (gespeichert)
                    list.Clear();
            }
            // This is reached only after the bulk copy has completed.
            return true;
        }
    }
}
