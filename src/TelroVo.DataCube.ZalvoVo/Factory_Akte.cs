/*
 * Reads client (Mandant) and license data from a SQL Server database and installs a fixed set of
 * SQL functions from embedded resource scripts. Each database method opens its own connection from
 * ConnectionString and closes it before returning. GetMandanten must run before Mandantenauswahl,
 * MandantenAutoAktivAlle and DictKanzMand, because those three only iterate the cached _Mandanten
 * list, which is null until then.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;
using static System.Resources.ResXFileRef;

namespace TelroVo.DataCube.ZalvoVo
{
    public class Factory_Akte
    {
        /// <summary>
        /// Seconds per command, set to 30 by the constructor; CreateFunction and both GetMandanten
        /// queries use it, while GetLizenzen sets 0 instead.
        /// </summary>
        public int CommandTimeout { get; private set; }
        public string ConnectionString { get; private set; }
        /// <summary>
        /// Filled only by GetMandanten, which replaces it with a fresh list on every call.
        /// </summary>
        public List<Mandant> _Mandanten;
        public List<string> _OrgIdName { get; internal set; }

        public static string QuellDB;

        public Factory_Akte(string connectionString)
        {
            this.CommandTimeout = 30;
            this.ConnectionString = connectionString;
        }

        /// <summary>
        /// Reverses Base64 and then UTF-8: "QQ==" yields the bytes {65} and so "A"; null passes
        /// through, and input that is not valid Base64 makes Convert throw FormatException.
        /// </summary>
        private string Decode(string value)
        {
            if (value == null) return null;
            else
            {
                byte[] data = Convert.FromBase64String(value);
                string decodet = Encoding.UTF8.GetString(data);
                return decodet;

            }
        }

        /// <summary>
        /// Runs the five scripts in order over one shared connection; an exception stops the
        /// remaining ones without reaching the caller, and functions created before it stay in
        /// place.
        /// </summary>
        public void AddSqlFunctions(bool forceOverWrite)
        {
            try
            {
                using (SqlConnection conn = new SqlConnection(ConnectionString))
                {
                    conn.Open();

                    CreateFunction(conn, "FU_ADD_DC_GetKostenStelle", TelroVo.DataCube.ZalvoVo.Properties.Resources.FU_ADD_DC_GetKostenStelle, forceOverWrite);
                    CreateFunction(conn, "FU_ADD_DC_Herkunft", TelroVo.DataCube.ZalvoVo.Properties.Resources.FU_ADD_DC_Herkunft, forceOverWrite);
                    CreateFunction(conn, "FU_ADD_DC_Mandanten_Wirtschaftsjahre", TelroVo.DataCube.ZalvoVo.Properties.Resources.FU_ADD_DC_Mandanten_Wirtschaftsjahre, forceOverWrite);
                    CreateFunction(conn, "FU_ADD_DC_StammSachkonten", TelroVo.DataCube.ZalvoVo.Properties.Resources.FU_ADD_DC_StammSachkonten, forceOverWrite);
                    CreateFunction(conn, "FU_ADD_DC_SuSa", TelroVo.DataCube.ZalvoVo.Properties.Resources.FU_ADD_DC_SuSa, forceOverWrite);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The existence check calls dbo.FunctionExists, so that function must already be in the
        /// target database; if the query yields no row, the flag stays false and the script runs.
        /// </summary>
        private void CreateFunction(SqlConnection conn, string functionName, string sql, bool forceOverWrite)
        {
            bool sqlFunctionExists = false;
            using (SqlCommand cmd = new SqlCommand("select dbo.FunctionExists(@functionName)", conn))
            {
                cmd.CommandType = System.Data.CommandType.Text;
                cmd.CommandTimeout = this.CommandTimeout;
                cmd.Parameters.AddWithValue("@functionName", functionName);
                // The reader is disposed here, since ExecuteNonQuery on the same connection below
                // depends on it being closed first, unless the connection string allows multiple
                // active result sets.
                using (var result = cmd.ExecuteReader())
                {
                    while (result.Read())
                    {
                        sqlFunctionExists = result.GetBoolean(0);
                    }
                }
            }

            // With forceOverWrite the script runs even for an existing function, so it must be
            // valid SQL in that case too.
            if (!sqlFunctionExists || forceOverWrite)
            {
                using (SqlCommand cmd = new SqlCommand(sql, conn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.CommandTimeout = this.CommandTimeout;
                    int result = cmd.ExecuteNonQuery();
                }
            }
        }

        public IEnumerable<string> GetLizenzen()
        {
            List<string> lizenzen = new List<string>();

            // The three-part name reads db_10it regardless of the connection's initial catalog,
            // keeping only rows whose Ein_Long is -1, sorted by key.
            string sql = @"SELECT [Ein_Schluessel]
  FROM [db_10it].[dbo].[Einstellungen]
  where Ein_Long=-1
  order by 1
";
            try
            {
                using (SqlConnection conn = new SqlConnection(this.ConnectionString))
                {
                    conn.Open();
                    using (SqlCommand cmd = new SqlCommand(sql, conn))
                    {
                        cmd.CommandType = System.Data.CommandType.Text;
                        // A timeout of 0 lets SqlCommand wait without limit.
                        cmd.CommandTimeout = 0;

                        using (var result = cmd.ExecuteReader())
                        {
                            while (result.Read())
                            {
                                lizenzen.Add(result.GetString(0));
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // If opening or reading fails, the keys read up to that point are returned, so an
            // empty list can mean either no rows or an early error.
            return lizenzen;
        }

        /// <summary>
        /// Fills both _Mandanten and _OrgIdName; each query has its own connection, and a failure in
        /// the first is passed to the caller, so the second is not attempted.
        /// </summary>
        internal void GetMandanten(Faktoren faktoren)
        {
            // Name2 is always '' and IstAktiv always 1 in this query, so every loaded client
            // counts as active downstream.
            string sql = @"SELECT m.idPerson, m.dlNr, m.dsZustKanzleiKurzname, m.dsKurzname AS Name1, '' AS Name2, 1 AS IstAktiv FROM dbo.tTempMandantenBrowser m 
                            WHERE m.diPapierkorb = 0 AND m.dbKanzlei = 0 AND m.dlNr > 0 ORDER BY m.dlNr";
            // The new list is assigned before the query, so after a failure it holds only the rows
            // read so far.
            _Mandanten = new List<Mandant>();

            try
            {
                using (SqlConnection conn = new SqlConnection(this.ConnectionString))
                {
                    conn.Open();
                    using (SqlCommand cmd = new SqlCommand(sql, conn))
                    {
                        cmd.CommandType = System.Data.CommandType.Text;
                        cmd.CommandTimeout = this.CommandTimeout;

                        using (var result = cmd.ExecuteReader())
                        {
                            while (result.Read())
                            {
                                // A NULL short name is read as an empty string; GetString throws on
                                // NULL in the other text columns, and that error reaches the caller.
                                Mandant mdt = new Mandant() { Id = result.GetInt32(0), Nummer = result.GetInt32(1), KurzName = result.IsDBNull(2) ? string.Empty : result.GetString(2), Name1 = result.GetString(3), Name2 = result.GetString(4), IstAktiv = result.GetInt32(5) };
                                _Mandanten.Add(mdt);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                // The bare throw keeps the original stack trace for the caller.
                throw;
            }

            // OrgIdName in einer Liste speichern.
            sql = "SELECT DISTINCT dbo.SYS_ConvertIntToUniqueidentifier(0) AS OrgId, dsZustKanzleiKurzname AS OrgIdName FROM dbo.tTempMandantenBrowser WHERE diPapierkorb = 0 AND dlNr > 0 AND dbKanzlei = 0 AND ISNULL(dsKurzname, '') <> ''";
            // DISTINCT over a constant OrgId column leaves one row per distinct
            // dsZustKanzleiKurzname; unlike the client query, rows with an empty or NULL
            // dsKurzname are excluded.
            _OrgIdName = new List<string>();

            try
            {
                using (SqlConnection conn = new SqlConnection(this.ConnectionString))
                {
                    conn.Open();
                    using (SqlCommand cmd = new SqlCommand(sql, conn))
                    {
                        cmd.CommandType = System.Data.CommandType.Text;
                        cmd.CommandTimeout = this.CommandTimeout;

                        using (var result = cmd.ExecuteReader())
                        {
                            while (result.Read())
                            {
                                // Only column 1 is kept; a NULL value makes GetString throw, which
                                // ends the loop and leaves the list partial without an error.
                                _OrgIdName.Add(result.GetString(1));
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        internal List<string> Mandantenauswahl()
        {
            List<string> mdt = new List<string>();

            foreach (Mandant m in _Mandanten)
            {
                // Each entry joins five fields with " ; " after trimming trailing blanks, e.g.
                // Nummer 5, KurzName "A  ", Name1 "Meier", Name2 "" and IstAktiv 1 give "5 ; A ;
                // Meier ;  ; 1".
                mdt.Add(string.Format("{0} ; {1} ; {2} ; {3} ; {4}", m.Nummer, m.KurzName.TrimEnd(), m.Name1.TrimEnd(), m.Name2.TrimEnd(), m.IstAktiv));
            }

            return mdt;
        }

        /// <summary>
        /// With alle true every client number is returned; with false only those whose IstAktiv is
        /// 1, in _Mandanten order; the two conditions exclude each other, so no number is added
        /// twice per client.
        /// </summary>
        internal List<int> MandantenAutoAktivAlle(bool alle)
        {
            List<int> mdt = new List<int>();

            foreach (Mandant m in _Mandanten)
            {
                if (!alle && m.IstAktiv == 1)
                {
                    mdt.Add(m.Nummer);
                }

                if (alle)
                {
                    mdt.Add(m.Nummer);
                }
            }

            return mdt;
        }

        /// <summary>
        /// Erstellt ein Directory mit key = KurzBezeichnung, value = Mandantennummer
        /// </summary>
        /// <returns></returns>
        internal Dictionary<string, long> DictKanzMand()
        {
            // GetMandanten turns a NULL short name into an empty string, so KurzName is never null
            // here, which Dictionary would reject as a key; the empty string can itself become a
            // key.
            Dictionary<string, long> dict = new Dictionary<string, long>();

            foreach (Mandant m in _Mandanten)
            {
                // The first client per short name wins, e.g. A(Nummer 5) and A(Nummer 9) gives A →
                // 5.
                if (!dict.ContainsKey(m.KurzName))
                {
                    // The int client number widens to long without loss.
                    dict.Add(m.KurzName, m.Nummer);
                }
            }

            return dict;
        }

    }
}
