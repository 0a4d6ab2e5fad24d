/*
 * Checks that DtbSqlServer.Insert_To_SqlDatabase, with Clear_Before_Insert off, replaces the rows
 * an earlier export left for the same client. The constructor creates the database if it is
 * missing, rebuilds OffenePostenDebitoren and seeds one row for client 2000 marked 'ALT'. The test
 * writes a temporary ADDISON data file, points ADDISON_DATEN at it, reads the open items through
 * Steuerung and inserts them. It then reads the table back. The finally block restores the
 * environment variable and deletes the file.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using CsTests.SqlServer;
using TelroVo.Toolbox.ExportToolbox.Ausgabe;
using TelroVo.Toolbox.ExportToolbox.Synomex;
using Xunit;

namespace CsTests.ExportToolbox
{
    /// <summary>
    /// The SQL output of the ExportToolbox (ExportToolbox.Ausgabe's DtbSqlServer) into a database
    /// behind the SQL Server stand-in, with the items read from the ADDISON stand-in.
    /// </summary>
    public class DtbSqlServerTests : IClassFixture<SqlServerStandIn>
    {
        /// <summary>
        /// The same database name is used to create the database, to build the table and in the
        /// connection string the test reads through.
        /// </summary>
        private const string Db = "ExportToolboxSqlTest";

        /// <summary>
        /// xUnit builds a new instance for each test, so the table is reset before every test. The
        /// class fixture itself is shared by all tests of the class.
        /// </summary>
        public DtbSqlServerTests(SqlServerStandIn standIn)
        {
            // The CREATE DATABASE only runs when DB_ID finds no database by that name, so repeated
            // runs do not fail.
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
            // Dropping and recreating the table leaves exactly one row: client 2000, account
            // 10000, document 'ALT'. It shares client and account with the items exported later,
            // so the assertion shows whether the insert removes the client's earlier rows.
            SqlServerStandIn.Execute(Db, @"
DROP TABLE IF EXISTS OffenePostenDebitoren;
CREATE TABLE OffenePostenDebitoren (Mandant BIGINT, Wirtschaftsjahr VARCHAR(255), Exportdatum DATETIME, KONTO VARCHAR(255), KURZBEZ VARCHAR(255),
  BELEGDATUM DATETIME, BELEGNUMMER1 VARCHAR(255), BELEGNUMMER2 VARCHAR(255), NETTODATUM DATETIME, GEGENKONTO VARCHAR(255), BETRAG FLOAT,
  BUCHUNGSTEXT VARCHAR(255), KOST1 VARCHAR(255), KOST2 VARCHAR(255), MAHNSTUFE BIGINT, MAHNDATUM0 DATETIME, MAHNDATUM1 DATETIME, MAHNDATUM2 DATETIME,
  MAHNSTATUS VARCHAR(255), MAHNSPERRE TINYINT, STEUERART VARCHAR(255), STEUERPROZENT FLOAT, WHRGID TINYINT, WKURS FLOAT, ZAHLSTATUS VARCHAR(255),
  ZAHLUNGSART VARCHAR(255), VERMERK VARCHAR(255), WirtschaftsjahrAnfang DATETIME, WirtschaftsjahrEnde DATETIME);
INSERT INTO OffenePostenDebitoren (Mandant, KONTO, BELEGNUMMER1) VALUES (2000, '10000', 'ALT');");
        }

        /// <summary>
        /// A client with two open items exported again without clearing the tables first: the row
        /// of the earlier export goes, and both items stand in the table.
        /// </summary>
        [Fact]
        public void OffenePostenErsetzenDieDesMandantenUndBleibenAlleStehen()
        {
            // The previous value is kept so that the finally block can put it back for later
            // tests.
            string alt = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            // The GUID in "N" format (32 hex digits, no hyphens) gives each run its own file name.
            string daten = Path.Combine(Path.GetTempPath(), "ExportToolboxSql_" + Guid.NewGuid().ToString("N") + ".json");
            try
            {
                // One client, 2000, with the 2024 fiscal year, one debtor 10000 and two open
                // items: RE1 for 119 and RE2 for 238.
                File.WriteAllText(daten, @"{ ""Benutzer"": [ { ""Name"": ""ADMIN"", ""Passwort"": ""geheim"" } ],
  ""Mandanten"": [ { ""Nummer"": 2000, ""Name"": ""Beispiel KG"", ""Kurzname"": ""Beispiel"", ""Fibu"": { ""Wirtschaftsjahre"": [ {
    ""Beginn"": ""2024-01-01"", ""Ende"": ""2024-12-31"",
    ""Debitoren"": [ { ""KontoNr"": ""10000"", ""Kurzbezeichnung"": ""Kunde Müller"" } ],
    ""OffenePosten"": [
      { ""Konto"": ""10000"", ""BelegNr"": ""RE1"", ""BelegDatum"": ""2024-03-01"", ""Betrag"": 119 },
      { ""Konto"": ""10000"", ""BelegNr"": ""RE2"", ""BelegDatum"": ""2024-04-01"", ""Betrag"": 238 } ] } ] } } ] }");
                // The variable is set before Steuerung is created and connected, so it already
                // points at this file when the data is read.
                Environment.SetEnvironmentVariable("ADDISON_DATEN", daten);
                Steuerung steuerung = new Steuerung();
                steuerung.DatenbankVerbinden(new Parameter { AddisonUser = "ADMIN", AddisonPassword = "geheim" });
                // The year range matches the fiscal year in the file, so both open items fall
                // inside it.
                Faktoren faktoren = new Faktoren { MandantNummer = 2000, JahrVon = new DateTime(2024, 1, 1), JahrBis = new DateTime(2024, 12, 31) };
                List<IDataItem> liste = steuerung.GetOffenePostenDebitoren(faktoren);

                using (var meldungen = new Meldungen())
                {
                    // "host,port" is the SQL Server form for an explicit TCP port. With
                    // Clear_Before_Insert false the table is not emptied first, so the ALT row can
                    // only disappear if the insert itself replaces the client's rows.
                    new DtbSqlServer { Server = "127.0.0.1," + SqlServerStandIn.Port, Dbo = Db, User = "toolbox", Password = "toolbox", Clear_Before_Insert = false }
                        .Insert_To_SqlDatabase(faktoren, liste, "OffenePostenDebitoren");
                    // An empty message list means the insert reported no problem.
                    Assert.Empty(meldungen.Texte);
                }

                var zeilen = new List<string>();
                // Ordering by BELEGNUMMER1 gives a fixed row order: RE1, then RE2.
                using (var cn = new SqlConnection(SqlServerStandIn.ConnectionString(Db)))
                using (var cmd = new SqlCommand("SELECT Mandant, KONTO, BELEGNUMMER1, BETRAG FROM OffenePostenDebitoren ORDER BY BELEGNUMMER1", cn))
                {
                    cn.Open();
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                            zeilen.Add(r.GetInt64(0) + ";" + r.GetString(1) + ";" + r.GetString(2) + ";" + r.GetDouble(3));
                }
                // Exactly two rows: the ALT row is gone and both exported items are present.
                Assert.Equal(new[] { "2000;10000;RE1;119", "2000;10000;RE2;238" }, zeilen);
            }
            finally
            {
                // If the variable was unset before, `alt` is null, and setting null deletes the
                // variable again.
                Environment.SetEnvironmentVariable("ADDISON_DATEN", alt);
                File.Delete(daten);
            }
        }
    }
}
