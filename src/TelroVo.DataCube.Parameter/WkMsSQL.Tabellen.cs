using System;
using System.Data.SqlClient;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        // Target of the update, set by Update_2025_01_NEU; every later connection is built from it.
        private string database;
        private string server;
        private string user;
        private string password;

        /// <summary>
        /// Creates the cube's base tables (Properties/_001_Datacube_CreateTables_WithDB.sql) in a
        /// database that has no StammMandant yet. Returns true when it created them; the caller
        /// then runs Update_2025_01_NEU and Update_2025_07 on the new cube.
        /// </summary>
        public bool Anlegen_Datenbank(string dbo, string server, string user, string password)
        {
            database = dbo;
            this.server = server;
            this.user = user;
            this.password = password;
            using (SqlConnection conn = new SqlConnection(Sql_Helper.BuildConnectionString(server, dbo, user, password)))
            {
                conn.Open();
                using (SqlCommand command = new SqlCommand("SELECT OBJECT_ID(N'StammMandant', N'U')", conn))
                {
                    if (command.ExecuteScalar() != DBNull.Value) { return false; }
                }
                foreach (string batch in System.Text.RegularExpressions.Regex.Split(Properties.Resources._001_Datacube_CreateTables_WithDB, @"^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline))
                {
                    using (SqlCommand command = new SqlCommand(batch, conn))
                    {
                        command.ExecuteNonQuery();
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Creates one table from its Create_Table_* text when it does not exist yet. The
        /// connection is opened when closed and stays open for the caller's next step.
        /// </summary>
        private void Anlegen_Tabellen(string tabellenname, SqlConnection conn)
        {
            StringBuilder create;
            switch (tabellenname)
            {
                case "WkBBS": create = Create_Table_WkBBS(); break;
                case "LohnKrankenkassen": create = Create_Table_Lohn_Krankenkassen(); break;
                case "LohnLohnarten": create = Create_Table_Lohn_Lohnarten(); break;
                case "LohnStatus": create = Create_Table_Lohn_Status(); break;
                case "LohnBewegungen": create = Create_Table_Lohn_Bewegungen(); break;
                case "LohnKonten": create = Create_Table_Lohn_Lohnkonten(); break;
                case "BilanzGuv": create = Create_Table_BilanzGuv(); break;
                case "Kost1Bewegung": create = Create_Table_Kost1_Bewegung(); break;
                case "Kost2Bewegung": create = Create_Table_Kost2_Bewegung(); break;
                case "Kost1Plan": create = Create_Table_Kost1_Plan(); break;
                case "Kost2Plan": create = Create_Table_Kost2_Plan(); break;
                default: return;
            }

            try
            {
                if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                using (SqlCommand command = new SqlCommand("IF OBJECT_ID(N'" + tabellenname + "', N'U') IS NULL " + create.ToString(), conn) { CommandType = System.Data.CommandType.Text })
                {
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Anlegen_Tabellen " + tabellenname);
            }
        }

        /// <summary>
        /// Adds the foreign key of a table that was created without one; the counterpart of
        /// ForeignKeys_NOCHECK, which refers to the same constraint name.
        /// </summary>
        private static string ForeignKeys_Set(string tableName, SqlConnection conn)
        {
            string str;
            switch (tableName)
            {
                case "BilanzGuv":
                    // BilanzGuv -> FK_BilanzGuv_MandantId
                    str = "ALTER TABLE BilanzGuv ADD CONSTRAINT FK_BilanzGuv_MandantId FOREIGN KEY ([MandantId]) REFERENCES StammMandant([MandantId])";
                    break;
                default:
                    return null;
            }

            try
            {
                if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                using (SqlCommand command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text })
                {
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "ForeignKeys_Set " + tableName);
            }
            return null;
        }
    }
}
