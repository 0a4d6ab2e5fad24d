/*
 * Runs the comparison screen against client data read from database tables instead of the host
 * data file. The constructor rebuilds the tables and rows before each test: xUnit creates a new
 * instance for every test, while the class fixture shares one SqlServerStandIn. The test signs in
 * with a Base64 connection text and picks a client through the search dialog. It then opens the
 * Saldenliste.csv that Arbeitsordner copied and checks the result grids against the same numbers
 * the host-file tests expect.
 */
using System;
using System.Text;
using CsTests.SqlServer;
using Xunit;
using static CsTests.Saldenabgleich.SaldenabgleichTests;

namespace CsTests.Saldenabgleich
{
    /// <summary>
    /// Saldenabgleich (with Saldenabgleich.AkteDALTETECSalden) in the AKTE environment: clients,
    /// fiscal years and balances come from AKTE tables, held in PostgreSQL behind the SQL Server
    /// stand-in. The 2024 balances of client 1001 are the same as in the ADDISON test data.
    /// </summary>
    public class SaldenabgleichAkteTests : IClassFixture<SqlServerStandIn>
    {
        private const string Db = "SaldenabgleichTest";

        public SaldenabgleichAkteTests(SqlServerStandIn standIn)
        {
            // Runs with no database named, so the test database can be created on first use; later
            // runs keep it.
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
            // Dropping and recreating the tables gives every test the same rows, whatever earlier
            // runs left behind.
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

INSERT INTO dbo.tTempMandantenBrowser VALUES (200, 1001, N'Beispiel', 0), (201, 1002, N'Muster', 0), (202, 1, N'Kanzlei', 1);
INSERT INTO dbo.Zeitraum VALUES (1, '2023-01-01', '2023-12-31'), (2, '2024-01-01', '2024-12-31');
INSERT INTO dbo.Person_Wirtschaftsjahr VALUES (1, 200, 1, 1), (2, 200, 2, 1), (3, 201, 2, 1);
INSERT INTO dbo.Rahmenkonto VALUES (1, N'Bank', 0), (2, N'Erlöse 19%', 0), (3, N'Erlöse 7%', 0);
INSERT INTO dbo.Stammkonto VALUES (10, N'1200', NULL, NULL, 1, 2), (11, N'4400', NULL, NULL, 2, 2), (12, N'8400', NULL, NULL, 3, 2),
  (13, N'10000', N'Kunde A', 1, 1, 2), (14, N'70000', N'Lieferant B', 2, 1, 2), (15, N'1200', NULL, NULL, 1, 1);
INSERT INTO dbo.Verkehrszahl (Sk_Id, VZ_Typ, VZ_SollMonat1, VZ_HabenMonat1, VZ_DEM_EUR) VALUES
  (10, 0, 1000, 0, 1), (10, 1, 550, 0, 1), (11, 1, 0, 2000, 1), (12, 1, 0, 300, 1), (13, 0, 100, 0, 1), (13, 1, 250, 200, 1),
  (14, 0, 0, 50, 1), (14, 1, 0, 100, 1), (15, 0, 800, 0, 1);
INSERT INTO dbo.Einstellungen VALUES (N'InfoSetupTyp', N'1');");
        }

        [Fact]
        public void MandantJahrUndVergleichAusAkte()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                // Joins server and port, the database name and two further fields with '|', then
                // Base64-encodes the UTF-8 bytes; Starten passes this text to FormMain together
                // with the environment name.
                var verbindung = Convert.ToBase64String(Encoding.UTF8.GetBytes("127.0.0.1," + SqlServerStandIn.Port + "|" + Db + "|toolbox|toolbox"));
                var form = Starten("akte", verbindung);
                // The first filter matches no client and yields the one message asserted next; the
                // second selects tTempMandantenBrowser's person 200, shown as dlNr 1001.
                MandantWaehlen(form, "gibt es nicht", "Beispiel");

                Assert.Equal(new[] { "Kein Mandant ausgewählt" }, meldungen.Texte);
                // One space after '|' here, where the host-file test in SaldenabgleichTests
                // expects two.
                Assert.Equal("1001 | Beispiel", Eingabe(form, "bar_Txt_Mandant").EditValue);
                // Both years come from person 200's Person_Wirtschaftsjahr rows joined to
                // Zeitraum, newest first.
                Assert.Equal(new object[] { "01.01.2024 - 31.12.2024", "01.01.2023 - 31.12.2023" }, Ablauf.Feld<DevExpress.XtraEditors.Repository.RepositoryItemComboBox>(form, "repositoryItemComboBox_Jahr").Items);

                SaldenlisteOeffnen(form, ordner.Pfad);

                // Still only the message from the client search: opening and comparing the list
                // adds none.
                Assert.Single(meldungen.Texte);
                // No 0480 here, because the tables hold only these three ledger accounts for 2024.
                Assert.Equal(new[] { "1200", "4400", "8400" }, Konten(form, "gridControl_WK_Sachkonten"));
                // The columns are opening, debit, credit and balance. Stammkonto 13 has VZ_Typ 0
                // debit 100 and VZ_Typ 1 debit 250 and credit 200, so 100 + 250 − 200 = 150. The
                // name comes from Sk_Bezeichnung, although Rk_Id 1 points at "Bank".
                Assert.Equal(new[] { "10000;Kunde A;100,00;250,00;200,00;150,00" }, Zeilen(form, "gridControl_WK_Debitoren"));
                Assert.Equal(new[] { "70000" }, Konten(form, "gridControl_WK_Kreditoren"));
                // The host balance for 1200 is 1000 + 550 = 1550 from Stammkonto 10 (WJ_Id 2); row
                // 15 with 800 belongs to 2023 and is not used. The list holds 1450, so the balance
                // differs by 100. "Bank" comes from Rahmenkonto 1 because Sk_Bezeichnung is NULL.
                Assert.Equal(new[] { "1200;Bank;0,00;100,00" }, Zeilen(form, "gridControl_WK_Differenzen"));
                // 8400 exists only in the tables, with credit 300 and so −300, and not in the
                // list.
                Assert.Equal(new[] { "8400;Erlöse 7%;0,00;-300,00" }, Zeilen(form, "gridControl_WK_NotFound"));
                // The same difference seen from the list's side, with the opposite sign.
                Assert.Equal(new[] { "1200;Bank;0,00;-100,00" }, Zeilen(form, "gridControl_Toolbox_Differenzen"));
                // 9999 is in the list but has no Stammkonto row.
                Assert.Equal(new[] { "9999;Nur Toolbox;0,00;12,34" }, Zeilen(form, "gridControl_Toolbox_NotFound"));
                form.Close();
            }
        }
    }
}
