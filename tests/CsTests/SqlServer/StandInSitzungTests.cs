using System;
using System.Data.SqlClient;
using System.Threading;
using Xunit;

namespace CsTests.SqlServer
{
    /// <summary>
    /// Each session of the stand-in works on its own PostgreSQL connection, which must end with
    /// the session: left open, a few databases exhaust PostgreSQL's connections.
    /// </summary>
    public class StandInSitzungTests : IClassFixture<SqlServerStandIn>
    {
        public StandInSitzungTests(SqlServerStandIn standIn) { }

        /// <summary>PostgreSQL connections to the two test databases, read through the stand-in.</summary>
        private static int Verbindungen()
        {
            using (var cn = new SqlConnection(SqlServerStandIn.ConnectionString("master")))
            {
                cn.Open();
                using (var cmd = new SqlCommand("SELECT COUNT(*) FROM pg_stat_activity WHERE datname IN ('sitzungeins', 'sitzungzwei')", cn))
                    return Convert.ToInt32(cmd.ExecuteScalar());
            }
        }

        [Fact]
        public void Sessions_into_several_databases_leave_no_PostgreSQL_connection()
        {
            foreach (string db in new[] { "SitzungEins", "SitzungZwei" })
            {
                SqlServerStandIn.Execute("", "IF DB_ID('" + db + "') IS NULL CREATE DATABASE [" + db + "]");
                SqlServerStandIn.Execute(db, "SELECT 1");
            }
            SqlConnection.ClearAllPools(); // SqlClient ends its sessions

            int verbindungen = Verbindungen();
            for (int i = 0; i < 50 && verbindungen > 0; i++) { Thread.Sleep(100); verbindungen = Verbindungen(); }
            Assert.Equal(0, verbindungen);
        }
    }
}
