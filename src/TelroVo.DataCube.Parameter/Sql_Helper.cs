using System;
using System.Data.SqlClient;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Connection and bookkeeping helpers for the DataCube database. Always SQL authentication.
    /// </summary>
    public static class Sql_Helper
    {
        /// <summary>
        /// Connection string for server, database, login and password (no integrated security).
        /// </summary>
        public static string BuildConnectionString(string server, string database, string user, string password)
        {
            return new SqlConnectionStringBuilder
            {
                DataSource = server ?? string.Empty,
                InitialCatalog = database ?? string.Empty,
                UserID = user ?? string.Empty,
                Password = password ?? string.Empty,
                IntegratedSecurity = false,
                ConnectTimeout = Statics.TimeoutConnect
            }.ConnectionString;
        }

        /// <summary>
        /// Returns an open connection and verbunden = true; when the connection cannot be opened,
        /// the error is logged and null comes back with verbunden = false.
        /// </summary>
        public static SqlConnection ErstelleVerbindung_Datenbank(string server, string database, string user, string password, out bool verbunden)
        {
            verbunden = false;
            SqlConnection connection = new SqlConnection(BuildConnectionString(server, database, user, password));
            try
            {
                connection.Open();
                verbunden = true;
                return connection;
            }
            catch (Exception ex)
            {
                connection.Dispose();
                ErrorLogger.Log("Verbindung zur Datenbank " + database + " auf " + server + " fehlgeschlagen", ex);
                return null;
            }
        }

        /// <summary>
        /// Deletes the rows of one OrgIdName from a table before it is filled again. With
        /// protokollieren the number of deleted rows goes to the log.
        /// </summary>
        public static void ClearTable_Initial_Values_OrgIdName(SqlConnection conn, string tabellenname, string orgIdName, bool protokollieren = true)
        {
            using (SqlCommand command = new SqlCommand("DELETE FROM [" + tabellenname + "] WHERE OrgIdName = @OrgIdName", conn))
            {
                command.CommandTimeout = Statics.TimeoutDelete;
                command.Parameters.AddWithValue("@OrgIdName", (object)orgIdName ?? DBNull.Value);
                int anzahl = command.ExecuteNonQuery();
                if (protokollieren)
                {
                    ErrorLogger.Log(string.Format("Tabelle {0}: {1} Zeilen für {2} gelöscht", tabellenname, anzahl, orgIdName));
                }
            }
        }

        /// <summary>
        /// Writes one protocol row: which table was filled for which OrgIdName, how many rows and
        /// when. A failure is logged and does not fail the load that was already written.
        /// </summary>
        public static void Protocol_TabelleBefuellt(SqlConnection conn, string orgIdName, string tabellenname, long anzahl, DateTime start, DateTime ende)
        {
            try
            {
                using (SqlCommand command = new SqlCommand("INSERT INTO Protocol (OrgIdName, Tabelle, Anzahl, Start, Ende) VALUES (@OrgIdName, @Tabelle, @Anzahl, @Start, @Ende)", conn))
                {
                    command.Parameters.AddWithValue("@OrgIdName", (object)orgIdName ?? DBNull.Value);
                    command.Parameters.AddWithValue("@Tabelle", tabellenname);
                    command.Parameters.AddWithValue("@Anzahl", anzahl);
                    command.Parameters.AddWithValue("@Start", start);
                    command.Parameters.AddWithValue("@Ende", ende);
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log("Protokoll für Tabelle " + tabellenname + " konnte nicht geschrieben werden", ex);
            }
        }

        /// <summary>
        /// 1 when the login holds the server role sysadmin, else 0 (IS_SRVROLEMEMBER).
        /// </summary>
        public static object IsSysAdmin(string server, string database, string user, string password)
        {
            using (SqlConnection connection = new SqlConnection(BuildConnectionString(server, database, user, password)))
            {
                connection.Open();
                using (SqlCommand command = new SqlCommand("SELECT IS_SRVROLEMEMBER('sysadmin')", connection))
                {
                    return command.ExecuteScalar();
                }
            }
        }
    }
}
