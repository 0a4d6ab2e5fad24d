/*
 * Converts date-and-time columns of existing SQL Server tables to the DATE type, and builds SQL
 * text for other schema updates. Update_2025_07 decides, either at once or after a confirmation
 * dialog, whether to run Reihenfolge, which calls one static method per table column in a fixed
 * order. Each of those methods runs the same four statements on its own connection and in its own
 * transaction: add a DATE column with a _neu suffix, fill it with the cast of the old values, drop
 * the old column, and rename the new column to the old name. A column that fails is rolled back
 * and reported in a message box, and the sequence goes on with the next column. The StringBuilder
 * helpers only assemble ALTER TABLE or DROP PROCEDURE text and leave running it to their callers.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using FileMode = System.IO.FileMode;
using TelroVo.DataCube.Parameter;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Text.Json;

namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        /// <summary>
        /// Builds one ALTER TABLE ... ADD statement that adds the whole list of personnel columns
        /// to the given table in a single step, and returns the unexecuted text to the caller. The
        /// table name is pasted in as it is, with no brackets or quoting, so it must already be a
        /// valid identifier. SQL Server applies a multi-column ADD as one statement, so if any
        /// column already exists the whole statement fails and none of the columns are added.
        /// </summary>
        private StringBuilder Update_Columns_2025_01_StammPersonal(string tabellenname)
        {
            StringBuilder stringBuilderDB = new StringBuilder();
            // The column definitions after this prefix are separated by commas. Each appended
            // piece ends in a comma except the last one, which SQL Server's syntax requires; a
            // column added at the end must keep that rule.
            stringBuilderDB.Append("alter table " + tabellenname + " add ");
            // A NOT NULL column can only be added to a table that already has rows if it has a
            // default, so existing rows get the string '0' here. DlsId at the end of the list uses
            // the same pattern.
            stringBuilderDB.Append("OrgId VARCHAR(100) NOT NULL DEFAULT '0',");
            stringBuilderDB.Append("Familienstand VARCHAR(100),");
            stringBuilderDB.Append("Konfession VARCHAR(50),");
            stringBuilderDB.Append("KonfessionEG VARCHAR(50),");
            stringBuilderDB.Append("Kirchensteuerpflicht VARCHAR(10),");
            // Each of the three DATETIME accounting-month columns, AbrMonatFirst, AbrMonatLast and
            // AbrMonat, comes with separate BIGINT _Year and _Month columns. AbrZeitpunkt further
            // down also gets a _Day column. Reihenfolge later converts the first three of these
            // DATETIME columns to DATE.
            stringBuilderDB.Append("AbrMonatFirst DATETIME,");
            stringBuilderDB.Append("AbrMonatFirst_Year BIGINT,");
            stringBuilderDB.Append("AbrMonatFirst_Month BIGINT,");
            stringBuilderDB.Append("AbrMonatLast DATETIME,");
            stringBuilderDB.Append("AbrMonatLast_Year BIGINT,");
            stringBuilderDB.Append("AbrMonatLast_Month BIGINT,");
            stringBuilderDB.Append("PortalStatus VARCHAR(2),");
            stringBuilderDB.Append("PortalLohnTyp VARCHAR(2),");
            stringBuilderDB.Append("PortalBeantragt VARCHAR(10),");
            stringBuilderDB.Append("PortalDeaktiviert VARCHAR(10),");
            stringBuilderDB.Append("PortalLogin VARCHAR(10),");
            stringBuilderDB.Append("PortalAusschluss VARCHAR(10),");
            stringBuilderDB.Append("Stammktr VARCHAR(100),");
            stringBuilderDB.Append("Personengruppe VARCHAR(100),");
            stringBuilderDB.Append("RVVersnr VARCHAR(100),");
            stringBuilderDB.Append("TaetigkSchlNeu VARCHAR(100), ");
            stringBuilderDB.Append("TaetigkSchlNeuBezeichnung VARCHAR(255), ");
            stringBuilderDB.Append("Status VARCHAR(255),");
            stringBuilderDB.Append("KVSchl VARCHAR(2),");
            stringBuilderDB.Append("RVSchl VARCHAR(2),");
            stringBuilderDB.Append("AVSchl VARCHAR(2),");
            stringBuilderDB.Append("PVSchl VARCHAR(2),");
            stringBuilderDB.Append("KVKasse VARCHAR(255),");
            stringBuilderDB.Append("KVKasseBez VARCHAR(255),");
            stringBuilderDB.Append("KVKasseBetrNr VARCHAR(255),");
            stringBuilderDB.Append("RVKasse VARCHAR(255),");
            stringBuilderDB.Append("RVKasseBetrNr VARCHAR(255),");
            stringBuilderDB.Append("RVKasseBez VARCHAR(255),");
            stringBuilderDB.Append("ULKasse VARCHAR(255),");
            stringBuilderDB.Append("ULKasseBetrNr VARCHAR(255),");
            stringBuilderDB.Append("ULKasseBez VARCHAR(255),");
            stringBuilderDB.Append("GFKasse VARCHAR(255),");
            stringBuilderDB.Append("GFKasseBez VARCHAR(255),");
            stringBuilderDB.Append("PBI_Betriebzugeh BIGINT,");
            stringBuilderDB.Append("PKVersichert VARCHAR(2),");
            stringBuilderDB.Append("InLandwirtschaftlKasse VARCHAR(10),");
            stringBuilderDB.Append("Steuerklasse VARCHAR(4),");
            stringBuilderDB.Append("STIDNR VARCHAR(100),");
            stringBuilderDB.Append("AbrGruppe BIGINT, ");
            stringBuilderDB.Append("AbrMonat DATETIME, ");
            stringBuilderDB.Append("AbrMonat_Year BIGINT,");
            stringBuilderDB.Append("AbrMonat_Month BIGINT,");
            stringBuilderDB.Append("AbrPrgVersion VARCHAR(255), ");
            stringBuilderDB.Append("AbrStatus VARCHAR(255), ");
            stringBuilderDB.Append("AbrStatusSimuliert VARCHAR(255), ");
            stringBuilderDB.Append("AbrStatusTxt VARCHAR(255), ");
            stringBuilderDB.Append("AbrTyp VARCHAR(255), ");
            stringBuilderDB.Append("AbrUser VARCHAR(255), ");
            stringBuilderDB.Append("AbrZeitpunkt DATETIME, ");
            stringBuilderDB.Append("AbrZeitpunkt_Year BIGINT,");
            stringBuilderDB.Append("AbrZeitpunkt_Month BIGINT,");
            stringBuilderDB.Append("AbrZeitpunkt_Day BIGINT,");
            stringBuilderDB.Append("AbschlagZahlung BIGINT, ");
            stringBuilderDB.Append("AbschlagZuVerr BIGINT, ");
            stringBuilderDB.Append("Abteilung BIGINT, ");
            stringBuilderDB.Append("AbteilungBez VARCHAR(255), ");
            stringBuilderDB.Append("AbwBetriebsstaette VARCHAR(255), ");
            stringBuilderDB.Append("AbwBetriebsstaetteBez VARCHAR(255), ");
            stringBuilderDB.Append("SchwerbehinderterMensch VARCHAR(255), ");
            // FLOAT is used here for a count that may be fractional, and also for the Lohnsatz
            // columns below. FLOAT is an approximate type, so compare its values with care.
            stringBuilderDB.Append("AnzKiFreibetr FLOAT, ");
            stringBuilderDB.Append("Mehrfachbesch VARCHAR(255), ");
            stringBuilderDB.Append("MitarbeiterTyp BIGINT, ");
            stringBuilderDB.Append("BeschaeftArt VARCHAR(255), ");
            stringBuilderDB.Append("VergModell VARCHAR(255), ");
            stringBuilderDB.Append("BefreiungRV2013 VARCHAR(10), ");
            stringBuilderDB.Append("StatusKZAnmeld VARCHAR(10), ");
            stringBuilderDB.Append("DLS_Pers_Nr BIGINT, ");
            stringBuilderDB.Append("DLS_Pers_Version BIGINT, ");
            stringBuilderDB.Append("Lohnsatz1 FLOAT,");
            stringBuilderDB.Append("Lohnsatz2 FLOAT,");
            stringBuilderDB.Append("Lohnsatz3 FLOAT,");
            stringBuilderDB.Append("Lohnsatz4 FLOAT,");
            stringBuilderDB.Append("Lohnsatz5 FLOAT,");
            // The validity ranges below (ImmatrikuliertVon/Bis, AufenthaltVon/Bis,
            // ArbErlaubnVon/Bis) are stored as VARCHAR(20) text, not as dates, so the date
            // conversion in this file does not reach them.
            stringBuilderDB.Append("ImmatrikuliertVon VARCHAR(20), ");
            stringBuilderDB.Append("ImmatrikuliertBis VARCHAR(20), ");
            stringBuilderDB.Append("AufenthaltVon VARCHAR(20), ");
            stringBuilderDB.Append("AufenthaltBis VARCHAR(20), ");
            stringBuilderDB.Append("ArbErlaubnVon VARCHAR(20), ");
            stringBuilderDB.Append("ArbErlaubnBis VARCHAR(20), ");
            // This is the last column in the list and has no trailing comma. Like OrgId, it is NOT
            // NULL with a default of '0', so the ALTER succeeds even on a table that already holds
            // rows.
            stringBuilderDB.Append("DlsId VARCHAR(100) NOT NULL DEFAULT '0'");
            return stringBuilderDB;
        }

        /// <summary>
        /// Builds an ALTER TABLE ... ADD statement for seven BIGINT columns on the given table and
        /// returns the text without running it. Every column is NOT NULL DEFAULT (0), so rows that
        /// already exist start at 0 and the statement works on a table that is not empty.
        /// </summary>
        private StringBuilder Update_Columns_2025_01_Protocol(string tabellenname)
        {
            StringBuilder stringBuilderDB = new StringBuilder();
            // As in the personnel variant, the table name goes into the SQL text unchanged.
            stringBuilderDB.Append("alter table " + tabellenname + " add ");
            stringBuilderDB.Append("Krankenkassen BIGINT NOT NULL DEFAULT (0), ");
            stringBuilderDB.Append("Lohnarten BIGINT NOT NULL DEFAULT (0), ");
            stringBuilderDB.Append("Lohnbewegung BIGINT NOT NULL DEFAULT (0), ");
            stringBuilderDB.Append("Lohnkonten BIGINT NOT NULL DEFAULT (0),");
            stringBuilderDB.Append("LohnAbJahr BIGINT NOT NULL DEFAULT (0), ");
            stringBuilderDB.Append("LohnVorjahre BIGINT NOT NULL DEFAULT (0), ");
            stringBuilderDB.Append("LohnStatus BIGINT NOT NULL DEFAULT (0)");
            return stringBuilderDB;
        }

        /// <summary>
        /// Builds a DROP PROCEDURE statement for one procedure name. Only the text is returned;
        /// running it is left to the caller.
        /// </summary>
        private StringBuilder Delete_StoredProcedure(string name)
        {
            StringBuilder stringBuilderDB = new StringBuilder();
            // The name is wrapped in square brackets, and each ']' inside it is doubled, which is
            // how SQL Server escapes a closing bracket within a bracketed identifier. For example,
            // a]b becomes DROP PROCEDURE [a]]b]. A null name is treated as an empty string. The
            // whole value becomes a single identifier, so a schema-qualified input such as dbo.x
            // is read as one name containing a dot, not as schema plus procedure.
            stringBuilderDB.Append("DROP PROCEDURE [" + (name ?? string.Empty).Replace("]", "]]") + "]");
            return stringBuilderDB;
        }

        /// <summary>
        /// Runs the DATETIME-to-DATE conversion and returns true when the conversion sequence was
        /// started. If automatic is true, Reihenfolge runs without asking. Otherwise the user is
        /// asked with an OK/Cancel dialog: OK runs the sequence, and Cancel shows a warning and
        /// returns false. The result only tells whether Reihenfolge was called. Errors on single
        /// columns are reported inside the sequence and do not change it.
        /// </summary>
        public bool Update_2025_07(bool automatic, string user, string password)
        {
            bool success = false;

            // The switch is on the constant true, and the guarded pattern in the first case
            // matches when automatic equals true. It therefore works like if (automatic) { ... }
            // else { dialog }.
            switch (true)
            {
                case var value when value == automatic:
                    // The connection string is built from the class's server and database fields
                    // and the SQL login passed in. Each conversion step opens its own connection
                    // from this string.
                    Reihenfolge("Server=" + server + ";Database=" + database + ";User Id=" + user + ";Password=" + password + ";");
                    success = true;
                    break;

                default:
                    // The dialog uses the database name as its caption. Its text tells the user
                    // that the update may take a long time on large data sets, which matches the
                    // unlimited command timeouts in the conversion methods.
                    switch(MessageBox.Show("Bitte führen Sie das Datenbankupdate\r\n\r\n(2025-07 - Konvertierung DateTime to Date)\r\n\r\nfür die Microsoft SQL-Server Datenbank durch. Das Update darf je nach Datenmenge einige Zeit in Anspruch nehmen.", database, MessageBoxButtons.OKCancel, MessageBoxIcon.Question))
                    {
                        case DialogResult.OK:
                            Reihenfolge("Server=" + server + ";Database=" + database + ";User Id=" + user + ";Password=" + password + ";");
                            success = true;
                            break;

                        case DialogResult.Cancel:
                            // On Cancel no schema change is made. The warning asks the user to
                            // restart the program and run the update then, and the method returns
                            // false.
                            MessageBox.Show("Ohne das Update wird die Synchronisation zu fehlerhaften Ergebnissen führen.\r\n\r\nBitte starten Sie den DataCube neu und führen das Update durch.", "Kritisch", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            break;

                        case DialogResult.No:
                            break;
                    }
                    break;
            }

            // Stays false unless one of the two branches that call Reihenfolge ran.
            return success;
        }

        /// <summary>
        /// Calls every column conversion one after another, in the order written. Each call commits
        /// or rolls back on its own, so a failure in one column neither undoes earlier columns nor
        /// stops later ones. After a partly failed run the database can hold some columns already
        /// as DATE and others still as DATETIME.
        /// </summary>
        private static void Reihenfolge(string verbindung)
        {
            // StammPersonal columns first: birth date, entry, exit and the three accounting-month
            // columns. Each of these is a separate swap on the same table.
            Stammpersonal_GebDatum_Neu(verbindung);
            Stammpersonal_Eintritt_Neu(verbindung);
            Stammpersonal_Austritt_Neu(verbindung);
            Stammpersonal_AbrMonatFirst_Neu(verbindung);
            Stammpersonal_AbrMonatLast_Neu(verbindung);
            Stammpersonal_AbrMonat_Neu(verbindung);

            // Next come the columns of the Lohn tables, then LohnKrankenkassen.GueltigBis.
            LohnBewegungen_Abrechnungsmonat_Neu(verbindung);
            LohnBewegungen_Verrechnungsmonat_Neu(verbindung);
            LohnKonten_AbrMonat_Neu(verbindung);
            LohnStatus_AbrMonat_Neu(verbindung);
            LohnKrankenkassen_GueltigBis(verbindung);

            // The BELEGDATUM, FkBELEGDATUM, KOSTLEISTUNGSDATUM and LEISTUNGSDATUM columns of the
            // three Kontenblatt tables. After them come the date and MAHNDATUM0 to MAHNDATUM2
            // columns of the settled-items and open-items tables, for debtors and for creditors
            // alike.
            KontenblattDebitoren_BELEGDATUM(verbindung);
            KontenblattDebitoren_FkBELEGDATUM(verbindung);
            KontenblattDebitoren_KOSTLEISTUNGSDATUM(verbindung);
            KontenblattDebitoren_LEISTUNGSDATUM(verbindung);
            KontenblattKreditoren_BELEGDATUM(verbindung);
            KontenblattKreditoren_FkBELEGDATUM(verbindung);
            KontenblattKreditoren_KOSTLEISTUNGSDATUM(verbindung);
            KontenblattKreditoren_LEISTUNGSDATUM(verbindung);
            KontenblattSachkonten_BELEGDATUM(verbindung);
            KontenblattSachkonten_FkBELEGDATUM(verbindung);
            KontenblattSachkonten_KOSTLEISTUNGSDATUM(verbindung);
            KontenblattSachkonten_LEISTUNGSDATUM(verbindung);
            AusgeziffertePostenDebitoren_BELEGDATUM(verbindung);
            AusgeziffertePostenDebitoren_NETTODATUM(verbindung);
            AusgeziffertePostenDebitoren_MAHNDATUM0(verbindung);
            AusgeziffertePostenDebitoren_MAHNDATUM1(verbindung);
            AusgeziffertePostenDebitoren_MAHNDATUM2(verbindung);
            AusgeziffertePostenDebitoren_Auszifferungsdatum(verbindung);
            AusgeziffertePostenKreditoren_BELEGDATUM(verbindung);
            AusgeziffertePostenKreditoren_NETTODATUM(verbindung);
            AusgeziffertePostenKreditoren_MAHNDATUM0(verbindung);
            AusgeziffertePostenKreditoren_MAHNDATUM1(verbindung);
            AusgeziffertePostenKreditoren_MAHNDATUM2(verbindung);
            AusgeziffertePostenKreditoren_Auszifferungsdatum(verbindung);
            OffenePostenDebitoren_BELEGDATUM(verbindung);
            OffenePostenDebitoren_NETTODATUM(verbindung);
            OffenePostenDebitoren_MAHNDATUM0(verbindung);
            OffenePostenDebitoren_MAHNDATUM1(verbindung);
            OffenePostenDebitoren_MAHNDATUM2(verbindung);
            OffenePostenDebitoren_Auszifferungsdatum(verbindung);
            OffenePostenKreditoren_BELEGDATUM(verbindung);
            OffenePostenKreditoren_NETTODATUM(verbindung);
            OffenePostenKreditoren_MAHNDATUM0(verbindung);
            OffenePostenKreditoren_MAHNDATUM1(verbindung);
            OffenePostenKreditoren_MAHNDATUM2(verbindung);
            OffenePostenKreditoren_Auszifferungsdatum(verbindung);

            // Last come the Kost, BilanzGuv, StammMandant, Wirtschaftsjahre and Kanz tables. Every
            // call follows the same four-statement pattern, with the table and column given in its
            // name.
            StammKost1_Startdatum(verbindung);
            StammKost2_Startdatum(verbindung);
            Kost1Bewegung_PeriodeDatum(verbindung);
            Kost1Bewegung_BELEGDATUM(verbindung);
            Kost1Bewegung_FkBELEGDATUM(verbindung);
            Kost2Bewegung_PeriodeDatum(verbindung);
            Kost2Bewegung_BELEGDATUM(verbindung);
            Kost2Bewegung_FkBELEGDATUM(verbindung);
            Kost1Plan_PeriodeDatum(verbindung);
            Kost2Plan_PeriodeDatum(verbindung);
            BilanzGuv_WirtschaftsjahrAnfang(verbindung);
            BilanzGuv_WirtschaftsjahrEnde(verbindung);
            StammMandant_PDoB(verbindung);
            StammMandant_MandatBeginnAm(verbindung);
            StammMandant_MandatEndetAm(verbindung);
            Wirtschaftsjahre_WirtschaftsjahrEnde(verbindung);
            KanzLeistungen_LeDatum(verbindung);
            KanzLeistungen_Fakturierzeitraum(verbindung);
            KanzLeistungen_Vorgangszeitraum(verbindung);
            KanzLeistungen_RechDatum(verbindung);
            KanzMitarbeiter_Eintritt(verbindung);
            KanzMitarbeiter_Austritt(verbindung);
            KanzRechnungsausgangsbuch_RgDatum(verbindung);
            KanzRechnungsausgangsbuch_FkRgDatum(verbindung);
            KanzRechnungspositionen_RgDatum(verbindung);
            KanzRechnungspositionen_FkRgDatum(verbindung);
            KanzRechnungspositionen_Zeitraum(verbindung);
            KanzRechnungspositionen_UStLeistungsdatum(verbindung);
            KanzVorgaenge_Zeitraum(verbindung);
            KanzVorgaenge_Vorgangsbeginn(verbindung);
            KanzVorgaenge_Vorgangsende(verbindung);
            KanzVorgaenge_Erstellungsdatum(verbindung);
            KanzVorgaenge_erledigtam(verbindung);
        }

        /// <summary>
        /// Converts StammPersonal.GebDatum from a date-time type to DATE and keeps the column name.
        /// The four statements must run in this order. The new column has to exist before it is
        /// filled. The old column has to be dropped before the rename, because otherwise the target
        /// name would already be taken. CAST to DATE drops the time of day, so 2024-03-15 14:30
        /// becomes 2024-03-15, and NULL stays NULL. Because the column is dropped and added again,
        /// it moves to the end of the table's column order.
        /// </summary>
        private static void Stammpersonal_GebDatum_Neu(string verbindung)
        {
            // Each statement is sent as a separate command. SQL Server parses the UPDATE only
            // after the ALTER before it has run, so it can refer to the column that was just
            // added.
            string[] sqlBefehle =
            {
                "ALTER TABLE StammPersonal ADD GebDatum_neu DATE;",
                "UPDATE StammPersonal SET GebDatum_neu = CAST(GebDatum AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN GebDatum;",
                "EXEC sp_rename 'StammPersonal.GebDatum_neu', 'GebDatum', 'COLUMN';"
            };
            // The using block closes the connection when the method ends, whether the statements
            // committed or rolled back.
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                // The transaction is started before any statement and handed to every command. SQL
                // Server can undo ALTER TABLE and sp_rename inside a transaction, so a failure at
                // any step leaves the original DATETIME column untouched.
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            // A CommandTimeout of 0 removes the client-side time limit. The UPDATE
                            // touches every row in the table, and on large tables the default
                            // timeout of 30 seconds could end it early.
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    // The commit is reached only if all four statements succeeded. It makes the
                    // add, fill, drop and rename visible together.
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    // Any exception, including one from a missing source column, a column that
                    // already exists or a drop the server refuses, undoes the steps already done.
                    // The exception is then shown to the user and not thrown further, so
                    // Reihenfolge goes on with the next column.
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Same swap as for GebDatum, for StammPersonal.Eintritt. It runs on its own connection and
        /// in its own transaction, so it does not depend on whether the birth-date conversion
        /// before it succeeded.
        /// </summary>
        private static void Stammpersonal_Eintritt_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE StammPersonal ADD Eintritt_neu DATE;",
                "UPDATE StammPersonal SET Eintritt_neu = CAST(Eintritt AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN Eintritt;",
                "EXEC sp_rename 'StammPersonal.Eintritt_neu', 'Eintritt', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Swaps StammPersonal.Austritt to DATE in the same four steps. A value stored with a time
        /// of day keeps only its calendar date.
        /// </summary>
        private static void Stammpersonal_Austritt_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE StammPersonal ADD Austritt_neu DATE;",
                "UPDATE StammPersonal SET Austritt_neu = CAST(Austritt AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN Austritt;",
                "EXEC sp_rename 'StammPersonal.Austritt_neu', 'Austritt', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts StammPersonal.AbrMonatFirst to DATE. The separate AbrMonatFirst_Year and
        /// AbrMonatFirst_Month columns are not touched by this swap.
        /// </summary>
        private static void Stammpersonal_AbrMonatFirst_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE StammPersonal ADD AbrMonatFirst_neu DATE;",
                "UPDATE StammPersonal SET AbrMonatFirst_neu = CAST(AbrMonatFirst AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN AbrMonatFirst;",
                "EXEC sp_rename 'StammPersonal.AbrMonatFirst_neu', 'AbrMonatFirst', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts StammPersonal.AbrMonatLast to DATE in the same way. Its _Year and _Month
        /// companion columns are left as they are.
        /// </summary>
        private static void Stammpersonal_AbrMonatLast_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE StammPersonal ADD AbrMonatLast_neu DATE;",
                "UPDATE StammPersonal SET AbrMonatLast_neu = CAST(AbrMonatLast AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN AbrMonatLast;",
                "EXEC sp_rename 'StammPersonal.AbrMonatLast_neu', 'AbrMonatLast', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts StammPersonal.AbrMonat to DATE. This is the last of the six StammPersonal swaps
        /// that Reihenfolge makes.
        /// </summary>
        private static void Stammpersonal_AbrMonat_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE StammPersonal ADD AbrMonat_neu DATE;",
                "UPDATE StammPersonal SET AbrMonat_neu = CAST(AbrMonat AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN AbrMonat;",
                "EXEC sp_rename 'StammPersonal.AbrMonat_neu', 'AbrMonat', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts LohnBewegungen.Abrechnungsmonat to DATE, on its own connection and in its own
        /// transaction like every other step.
        /// </summary>
        private static void LohnBewegungen_Abrechnungsmonat_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE LohnBewegungen ADD Abrechnungsmonat_neu DATE;",
                "UPDATE LohnBewegungen SET Abrechnungsmonat_neu = CAST(Abrechnungsmonat AS DATE);",
                "ALTER TABLE LohnBewegungen DROP COLUMN Abrechnungsmonat;",
                "EXEC sp_rename 'LohnBewegungen.Abrechnungsmonat_neu', 'Abrechnungsmonat', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts LohnBewegungen.Verrechnungsmonat to DATE. It runs after the Abrechnungsmonat
        /// swap on the same table, but each swap commits or rolls back by itself.
        /// </summary>
        private static void LohnBewegungen_Verrechnungsmonat_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE LohnBewegungen ADD Verrechnungsmonat_neu DATE;",
                "UPDATE LohnBewegungen SET Verrechnungsmonat_neu = CAST(Verrechnungsmonat AS DATE);",
                "ALTER TABLE LohnBewegungen DROP COLUMN Verrechnungsmonat;",
                "EXEC sp_rename 'LohnBewegungen.Verrechnungsmonat_neu', 'Verrechnungsmonat', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts LohnKonten.AbrMonat to DATE with the add, fill, drop and rename sequence.
        /// </summary>
        private static void LohnKonten_AbrMonat_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE LohnKonten ADD AbrMonat_neu DATE;",
                "UPDATE LohnKonten SET AbrMonat_neu = CAST(AbrMonat AS DATE);",
                "ALTER TABLE LohnKonten DROP COLUMN AbrMonat;",
                "EXEC sp_rename 'LohnKonten.AbrMonat_neu', 'AbrMonat', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts LohnStatus.AbrMonat to DATE. A failure here, as everywhere in this file, is
        /// shown in a message box and leaves the old column in place.
        /// </summary>
        private static void LohnStatus_AbrMonat_Neu(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE LohnStatus ADD AbrMonat_neu DATE;",
                "UPDATE LohnStatus SET AbrMonat_neu = CAST(AbrMonat AS DATE);",
                "ALTER TABLE LohnStatus DROP COLUMN AbrMonat;",
                "EXEC sp_rename 'LohnStatus.AbrMonat_neu', 'AbrMonat', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts LohnKrankenkassen.GueltigBis to DATE. Rows where the old value is NULL keep
        /// NULL in the new column, because CAST of NULL gives NULL.
        /// </summary>
        private static void LohnKrankenkassen_GueltigBis(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE LohnKrankenkassen ADD GueltigBis_neu DATE;",
                "UPDATE LohnKrankenkassen SET GueltigBis_neu = CAST(GueltigBis AS DATE);",
                "ALTER TABLE LohnKrankenkassen DROP COLUMN GueltigBis;",
                "EXEC sp_rename 'LohnKrankenkassen.GueltigBis_neu', 'GueltigBis', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Builds the same four-step swap for KontenblattDebitoren.WirtschaftsjahrAnfang.
        /// Reihenfolge does not include a call to it, so it takes effect only where some other code
        /// calls it.
        /// </summary>
        private static void KontenblattDebitoren_WirtschaftsjahrAnfang(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE KontenblattDebitoren ADD WirtschaftsjahrAnfang_neu DATE;",
                "UPDATE KontenblattDebitoren SET WirtschaftsjahrAnfang_neu = CAST(WirtschaftsjahrAnfang AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN WirtschaftsjahrAnfang;",
                "EXEC sp_rename 'KontenblattDebitoren.WirtschaftsjahrAnfang_neu', 'WirtschaftsjahrAnfang', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts KontenblattDebitoren.BELEGDATUM to DATE. This is the first conversion
        /// Reihenfolge runs on the Kontenblatt tables.
        /// </summary>
        private static void KontenblattDebitoren_BELEGDATUM(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE KontenblattDebitoren ADD BELEGDATUM_neu DATE;",
                "UPDATE KontenblattDebitoren SET BELEGDATUM_neu = CAST(BELEGDATUM AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN BELEGDATUM;",
                "EXEC sp_rename 'KontenblattDebitoren.BELEGDATUM_neu', 'BELEGDATUM', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts KontenblattDebitoren.FkBELEGDATUM to DATE. Since the column is dropped and
        /// added again, any index or constraint that depends on it on the server makes the DROP
        /// fail, and the transaction then rolls back.
        /// </summary>
        private static void KontenblattDebitoren_FkBELEGDATUM(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE KontenblattDebitoren ADD FkBELEGDATUM_neu DATE;",
                "UPDATE KontenblattDebitoren SET FkBELEGDATUM_neu = CAST(FkBELEGDATUM AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN FkBELEGDATUM;",
                "EXEC sp_rename 'KontenblattDebitoren.FkBELEGDATUM_neu', 'FkBELEGDATUM', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Converts KontenblattDebitoren.KOSTLEISTUNGSDATUM to DATE. Like the other swaps, it reads
        /// the old column only once, in the UPDATE, before that column is dropped.
        /// </summary>
        private static void KontenblattDebitoren_KOSTLEISTUNGSDATUM(string verbindung)
        {
            string[] sqlBefehle =
            {
                "ALTER TABLE KontenblattDebitoren ADD KOSTLEISTUNGSDATUM_neu DATE;",
                "UPDATE KontenblattDebitoren SET KOSTLEISTUNGSDATUM_neu = CAST(KOSTLEISTUNGSDATUM AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN KOSTLEISTUNGSDATUM;",
                "EXEC sp_rename 'KontenblattDebitoren.KOSTLEISTUNGSDATUM_neu', 'KOSTLEISTUNGSDATUM', 'COLUMN';"
            };
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string befehl in sqlBefehle)
                    {
                        using (SqlCommand command = new SqlCommand(befehl, connection, transaction))
                        {
                            // Here too the timeout is switched off, because copying a Kontenblatt
                            // table can take longer than the default limit on large data sets.
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }
    }
}
