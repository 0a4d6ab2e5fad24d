// Stand-in for Microsoft SQL Server (the server that System.Data.SqlClient talks to over TDS).
// SQL Server can't be had here: this listener on 127.0.0.1 speaks the part of TDS 7.4 that the
// suite's SqlClient calls use and hands every statement, rewritten from T-SQL where needed
// (TSql.cs), to PostgreSQL, which does the real work.
// Settings: App.config (Port, PostgreSQL) or the command line -Port:N -PostgreSQL:"conn".
using System;
using System.Configuration;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServerStandIn
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            int port = int.Parse(ConfigurationManager.AppSettings["Port"] ?? "14330");
            string pg = ConfigurationManager.AppSettings["PostgreSQL"];
            foreach (string a in args)
            {
                if (a.StartsWith("-Port:", StringComparison.OrdinalIgnoreCase)) port = int.Parse(a.Substring(6));
                if (a.StartsWith("-PostgreSQL:", StringComparison.OrdinalIgnoreCase)) pg = a.Substring(12);
            }

            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," + port);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                var session = new TdsSession(client, pg);
                new Thread(session.Run) { IsBackground = true }.Start();
            }
        }
    }
}
