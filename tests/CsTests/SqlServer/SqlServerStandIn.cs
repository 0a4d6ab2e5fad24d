using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace CsTests.SqlServer
{
    /// <summary>
    /// Reaches the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1: the one .ci/run started, or
    /// one started here from bin/SqlServer when none is listening. PostgreSQL must be running.
    /// </summary>
    public sealed class SqlServerStandIn : IDisposable
    {
        public static readonly int Port = int.TryParse(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), out int p) ? p : 14330;
        private static Process _started; // shared by parallel test classes; the last stops it and drops its pooled connections
        private static int _users;

        public SqlServerStandIn()
        {
            lock (typeof(SqlServerStandIn))
            {
                _users++;
                if (Listening()) return;
                string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer", "SqlServerStandIn.exe");
                _started = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" -Port:" + Port) { UseShellExecute = false });
                for (int i = 0; i < 100 && !Listening(); i++) Thread.Sleep(100);
            }
        }

        private static bool Listening()
        {
            try { using (var c = new TcpClient()) { c.Connect("127.0.0.1", Port); return true; } }
            catch (SocketException) { return false; }
        }

        public static string ConnectionString(string catalog) =>
            "Data Source=127.0.0.1," + Port + ";User ID=toolbox;Password=toolbox;Initial Catalog=" + catalog;

        /// <summary>Runs T-SQL through SqlClient (test set-up).</summary>
        public static void Execute(string catalog, string sql)
        {
            using (var cn = new SqlConnection(ConnectionString(catalog)))
            {
                cn.Open();
                using (var cmd = new SqlCommand(sql, cn)) cmd.ExecuteNonQuery();
            }
        }

        public void Dispose()
        {
            lock (typeof(SqlServerStandIn))
                if (--_users == 0 && _started != null && !_started.HasExited) { _started.Kill(); _started.WaitForExit(); SqlConnection.ClearAllPools(); }
        }
    }
}
