/*
 * Copies a list of items into a SQL Server table in one bulk operation. The method builds a
 * connection string from the class's Server, Dbo, User and Password members and maps a fixed set
 * of column names, each to the same name in the destination. It turns each item's public instance
 * properties into a row of an in-memory table and writes that table with SqlBulkCopy. Errors are
 * shown in a message box rather than rethrown, and the caller's list is emptied whether or not the
 * write succeeds.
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
        /// Every element of list must be a LohnBewegungenTko, since the row loop casts each one;
        /// any other element throws, and that exception ends up in the message box. An empty list
        /// produces an empty table.
        /// </summary>
        internal void Insert_Lohn_Bewegungen(List<IDataItem> list, string tabellenname)
        {

            string connection_name = "Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password;
            SqlConnection sqlConn = new SqlConnection(connection_name);

            try
            {         
                if (sqlConn.State != ConnectionState.Open)
                {
                    sqlConn.Open();
                }               

                using (var bulkCopy = new SqlBulkCopy(sqlConn))
                {                   
                    bulkCopy.DestinationTableName = tabellenname;

                    // The default bulk copy timeout of 30 seconds is too short for large batches;
                    // a value of 0 disables the limit.
                    bulkCopy.BulkCopyTimeout = 0;

                    #region "Column Mapping"

                    // Each name must exist both as a column of the in-memory table, which means as
                    // a public property of LohnBewegungenTko, and as a column of the destination
                    // table. A name missing on either side makes WriteToServer fail.
                    string[] spalten =
                    {
                        "OrgId", "OrgIdName", "Exportdatum", "MandantId", "PersId", "SatzId", "DlsId",
                        "PersNummer", "Mandant", "PlanLoA", "LohnartenNummer", "LohnartenBezeichnung",
                        "Nr_Bezeichnung", "Herkunft", "Herkunft_Bezeichnung", "AbrStatus", "AbrStatus_Bezeichnung",
                        "Abrechnungsmonat", "Abrechnungsmonat_Jahr", "Abrechnungsmonat_Monat",
                        "PBI_Abrechnungsmonat_MY", "PBI_Abrechnungsmonat_YM", "Version",
                        "Verrechnungsmonat", "Verrechnungsmonat_Jahr", "Verrechnungsmonat_Monat",
                        "PBI_Verrechnungsmonat", "BewDatumTag", "Lohnsatz", "Prozentsatz", "Tage",
                        "StundenEinheit", "Betrag", "Kostenstelle", "KostenstellenBezeichnung",
                        "Kostentraeger", "KostentraegerBezeichnung", "KontoBuchungsbeleg", "Kostenart",
                        "Kostenart2", "DLS_Lohnartennummer", "DLS_Steuerschluessel", "DLS_PauschalsteuerPrz",
                        "DLS_Masseinheit", "DLS_Pers_Version", "VerknuepfteLohnart"
                    };

                    foreach (string strProperty in spalten)
                    {
                        bulkCopy.ColumnMappings.Add(strProperty, strProperty);
                    }

                    #endregion
                    #region Datasource and sets                   

                    DataTable dtTelefone = new DataTable(nameof(LohnBewegungenTko));

                    PropertyInfo[] Props = typeof(LohnBewegungenTko)
                     .GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (PropertyInfo prop in Props)
                    {
                        // Columns are added without a data type, so they hold strings, and every
                        // property value is converted to text when its row is added.
                        dtTelefone.Columns.Add(prop.Name);
                    }

                    foreach (LohnBewegungenTko ld in list)
                    {
                        // Values follow the order of Props, so each value lands in the column
                        // created from the same property.
                        object[] Values = new object[Props.Length];
                        for (int i = 0; i < Props.Length; i++)
                        {
                            //inserting property values to datatable rows
                            Values[i] = Props[i].GetValue(ld, null);
                        }
                        dtTelefone.Rows.Add(Values);
                    }                    

                    // The list is emptied before the write, so a failing write leaves no items in
                    // it for the caller.
                    list.Clear();
                    bulkCopy.WriteToServer(dtTelefone);

                    dtTelefone.Clear();
                    dtTelefone.Dispose();

                    #endregion
                }
            }
            catch (Exception ex)
            {
                // The exception is not rethrown, so the caller cannot tell from the return that
                // the insert failed.
                MessageBox.Show(ex.Message, "Insert_Lohn_Bewegungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                list.Clear();
                // Disposing the connection also closes it, whether or not the bulk copy ran.
                sqlConn.Dispose();
            }
        }
    }
}
