/*
 * Seeds a database with client, fiscal-year, account, balance and settings tables, then drives
 * SaldenAkteDALTETEC through SqlServerStandIn and checks what it reads. The constructor runs
 * before each test and rebuilds the tables, so every test sees the same rows. Akte() opens the
 * reader on that database, and Within() bounds each call so that a blocking failure ends the test
 * instead of hanging it. The expected values are worked out from the seeded rows, so any change to
 * the inserts must be matched in the assertions.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using TelroVo.Toolbox.Saldenabgleich.AkteDALTETECSalden;
using Xunit;

namespace CsTests.SqlServer
{
    /// <summary>
    /// Saldenabgleich's AKTE side (Saldenabgleich.AkteDALTETECSalden) reads clients, fiscal years,
    /// balances and the product name from an AKTE database; here the AKTE tables live in PostgreSQL
    /// behind the SQL Server stand-in.
    /// </summary>
    public class AkteSaldenTests : IClassFixture<SqlServerStandIn>
    {
        private const string Db = "AkteSaldenTest";

        public AkteSaldenTests(SqlServerStandIn standIn)
        {
            // Creates the database only when DB_ID finds none, so later runs reuse it.
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
            // Each table is dropped and recreated before the inserts, so every test starts from
            // exactly these rows.
            SqlServerStandIn.Execute(Db, @"
DROP TABLE IF EXISTS dbo.tTempMandantenBrowser, dbo.Stammkonto, dbo.Rahmenkonto, dbo.Verkehrszahl, dbo.Person_Wirtschaftsjahr, dbo.Zeitraum, dbo.Einstellungen;
CREATE TABLE dbo.tTempMandantenBrowser (idPerson INT NOT NULL, dlNr INT NOT NULL, dsKurzname NVARCHAR(50) NULL, dbKanzlei BIT NOT NULL);
CREATE TABLE dbo.Rahmenkonto (Rk_Id INT NOT NULL, Rk_Bezeichnung NVARCHAR(100) NULL, Rk_Art SMALLINT NULL);
CREATE TABLE dbo.Stammkonto (Sk_Id INT NOT NULL, Sk_Nr NVARCHAR(15) NOT NULL, Sk_Bezeichnung NVARCHAR(100) NULL, Sk_Art SMALLINT NULL, Rk_Id INT NOT NULL, WJ_Id INT NOT NULL);
CREATE TABLE dbo.Verkehrszahl (Sk_Id INT NOT NULL, VZ_Typ SMALLINT NOT NULL,
  VZ_SollMonat1 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat2 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat3 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_SollMonat4 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat5 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat6 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_SollMonat7 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat8 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat9 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_SollMonat10 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat11 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_SollMonat12 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_HabenMonat1 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat2 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat3 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_HabenMonat4 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat5 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat6 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_HabenMonat7 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat8 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat9 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_HabenMonat10 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat11 DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenMonat12 DECIMAL(18,2) NOT NULL DEFAULT 0,
  VZ_SollAbschluss DECIMAL(18,2) NOT NULL DEFAULT 0, VZ_HabenAbschluss DECIMAL(18,2) NOT NULL DEFAULT 0,
  flDevisenWaehr INT NULL, VZ_DEM_EUR SMALLINT NOT NULL);
CREATE TABLE dbo.Person_Wirtschaftsjahr (WJ_Id INT NOT NULL, PS_Id INT NOT NULL, Zt_Id INT NOT NULL, dlWJTyp INT NOT NULL);
CREATE TABLE dbo.Zeitraum (Zt_Id INT NOT NULL, Zt_Von DATETIME NOT NULL, Zt_Bis DATETIME NOT NULL);
CREATE TABLE dbo.Einstellungen (Ein_Schluessel NVARCHAR(50) NOT NULL, Ein_String NVARCHAR(255) NULL);

INSERT INTO dbo.tTempMandantenBrowser VALUES (100, 12, N'Muster', 0), (101, 7, N'Alpha', 0), (102, 99, N'Kanzlei Eigen', 1);
INSERT INTO dbo.Zeitraum VALUES (1, '2023-01-01', '2023-12-31'), (2, '2024-01-01', '2024-12-31'), (3, '2022-01-01', '2022-12-31');
INSERT INTO dbo.Person_Wirtschaftsjahr VALUES (1, 100, 1, 1), (2, 100, 2, 1), (3, 100, 3, 0), (4, 101, 2, 1);
INSERT INTO dbo.Rahmenkonto VALUES (1, N'Bank', 1), (2, N'Erlöse 19 % USt', 2);
INSERT INTO dbo.Stammkonto VALUES (10, N'1200', N'Bank Musterbank', 1, 1, 2), (11, N'4400', NULL, NULL, 2, 2), (12, N'1000', N'Kasse', 1, 1, 1);
INSERT INTO dbo.Verkehrszahl (Sk_Id, VZ_Typ, VZ_SollMonat1, VZ_HabenMonat1, flDevisenWaehr, VZ_DEM_EUR) VALUES (10, 0, 100, 30, NULL, 1), (10, 0, 999, 0, 2, 1);
INSERT INTO dbo.Verkehrszahl (Sk_Id, VZ_Typ, VZ_SollMonat3, VZ_HabenMonat5, VZ_DEM_EUR) VALUES (10, 1, 500, 200, 1), (10, 1, 800, 0, 0);
INSERT INTO dbo.Verkehrszahl (Sk_Id, VZ_Typ, VZ_HabenMonat12, VZ_DEM_EUR) VALUES (11, 1, 1190.5, 1);
INSERT INTO dbo.Verkehrszahl (Sk_Id, VZ_Typ, VZ_SollAbschluss, VZ_DEM_EUR) VALUES (12, 0, 50, 1);
INSERT INTO dbo.Einstellungen VALUES (N'InfoSetupTyp', N'1'), (N'Anderes', N'4');");
        }

        /// <summary>
        /// The reader takes one Base64 string holding host and port, database, user and password,
        /// separated by '|'.
        /// </summary>
        private static SaldenAkteDALTETEC Akte() =>
            new SaldenAkteDALTETEC(Convert.ToBase64String(Encoding.UTF8.GetBytes("127.0.0.1," + SqlServerStandIn.Port + "|" + Db + "|toolbox|toolbox")));

        /// <summary>The AKTE side shows a modal message box on any failure: run it with a time limit.</summary>
        private static T Within<T>(Func<T> f)
        {
            // Running the call on the thread pool lets the test give up after 30 seconds; Wait's
            // timeout does not cancel the call, which keeps running.
            var task = Task.Run(f);
            Assert.True(task.Wait(TimeSpan.FromSeconds(30)), "The AKTE side did not answer (an error message box is open)");
            return task.Result;
        }

        [Fact]
        public void ReadsClientsYearsBalancesAndProduct()
        {
            var akte = Akte();
            Assert.True(akte.ConnectionOk);

            // Only rows with dbKanzlei 0 are expected, as "number|short name" sorted by number: 7
            // comes before 12, and 99 is left out.
            Assert.Equal(new[] { "7|Alpha", "12|Muster" }, Within(akte.GetMandanten));
            // Client 12 is person 100, which has years 1, 2 and 3. Year 3 (dlWJTyp 0) is not
            // expected, and the other two come latest first.
            Assert.Equal(new[] { "01.01.2024 - 31.12.2024", "01.01.2023 - 31.12.2023" }, Within(() => akte.GetWJMandant(12)));
            Assert.Equal("DALTETEC Rewe neo®", Within(akte.GetProduktname));

            // The client is addressed by its number 12, not by person id 100. The 2024 range
            // selects fiscal year 2, so account 1000, which belongs to year 1, is absent.
            var salden = Within(() => akte.GetSalden(12, new DateTime(2024, 1, 1), new DateTime(2024, 12, 31)));
            Assert.Equal(new[] { "1200", "4400" }, salden.Select(s => s.KONTO));
            var bank = salden[0];
            // The opening balance is 100 − 30 = 70; the 999 row with currency 2 is not counted.
            // Movements are 500 debit and 200 credit; the 800 row with VZ_DEM_EUR 0 is not
            // counted. The end balance is 70 + 500 − 200 = 370.
            Assert.Equal(("Bank Musterbank", 1, 70.0, 500.0, 200.0, 370.0), (bank.BEZEICHNUNG, bank.KTOART, bank.EbSaldo, bank.JvkzSoll, bank.JvkZHaben, bank.EndSaldo));
            var erloese = salden[1];
            // Account 11 has no name or type of its own, so both come from frame account 2. Its
            // only figure, a credit of 1190.5 in month 12, gives an end balance of −1190.5.
            Assert.Equal(("Erlöse 19 % USt", 2, 0.0, 0.0, 1190.5, -1190.5), (erloese.BEZEICHNUNG, erloese.KTOART, erloese.EbSaldo, erloese.JvkzSoll, erloese.JvkZHaben, erloese.EndSaldo));
        }
    }
}
