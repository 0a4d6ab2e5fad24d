/*
 * Turns a list of row objects into a DataTable by reflection and bulk-copies it into the named
 * table. It then writes one protocol row for the load. The connection is built from the four
 * properties below. Columns follow the public instance properties of the first item's type, and
 * each maps to a destination column of the same name, so the target table must have those columns.
 * A null or empty list writes nothing. A failed connection is logged, and the rows are not
 * written.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.DALTETEC
{
    /// <summary>
    /// Writes the rows of one DALTETEC file into its table: every public property of the row
    /// class goes to the column of the same name (SqlBulkCopy).
    /// </summary>
    public class BulkinsertDALTETEC
    {
        public string Dbo { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
        public string Server { get; set; }

        public void BulkInsert_To_SqlDatabase(List<IDataDALTETEC> list, string tabellenname)
        {
            if (list == null || list.Count == 0) return;

            // Every item is read through these PropertyInfo objects, so all items must share the
            // first item's runtime type.
            PropertyInfo[] properties = list[0].GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance);
            DataTable table = new DataTable(tabellenname);
            foreach (PropertyInfo property in properties)
            {
                // A DataTable column cannot be typed Nullable<T>, so an int? property becomes an
                // int column. Its null values go in as DBNull in the loop below.
                table.Columns.Add(property.Name, Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType);
            }
            foreach (IDataDALTETEC item in list)
            {
                DataRow row = table.NewRow();
                foreach (PropertyInfo property in properties)
                {
                    row[property.Name] = property.GetValue(item, null) ?? DBNull.Value;
                }
                table.Rows.Add(row);
            }

            DateTime start = DateTime.Now;
            using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(Server, Dbo, User, Password, out bool verbunden))
            {
                if (!verbunden)
                {
                    ErrorLogger.Log("Verbindungsfehler SqlBulkCopy " + tabellenname);
                    return;
                }
                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(connection) { DestinationTableName = tabellenname, BulkCopyTimeout = Statics.TimeoutInsert })
                {
                    foreach (DataColumn column in table.Columns)
                    {
                        bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName);
                    }
                    bulkCopy.WriteToServer(table);
                }
                // The first row stands for the whole load, so one list is expected to carry a
                // single OrgIdName. Tables without that column are logged as "-".
                string orgIdName = table.Columns.Contains("OrgIdName") ? Convert.ToString(table.Rows[0]["OrgIdName"]) : "-";
                Sql_Helper.Protocol_TabelleBefuellt(connection, orgIdName, tabellenname, table.Rows.Count, start, DateTime.Now);
            }
        }
    }
}
