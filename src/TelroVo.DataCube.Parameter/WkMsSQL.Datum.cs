/*
 * Changes DATETIME columns of the cube's accounting, cost, client and fiscal-year tables to DATE,
 * one column per wrapper. Each wrapper passes a fixed table and column name, with the connection
 * string it receives, to Spalte_DateTime_To_Date. Every call opens its own connection and
 * transaction, so columns are converted independently. A failure rolls back only its own column
 * and leaves columns converted earlier as they are. Errors end in a message box instead of
 * propagating, so the method returns normally either way. Table and column names go into the SQL
 * text as they stand, unquoted and unbracketed, so they must be plain identifiers.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        #region 2025-07 - Konvertierung DateTime to Date (weitere Tabellen)

        // Same four steps in one transaction as the conversions above: add <Spalte>_neu DATE,
        // copy with CAST, drop the old column, rename the new one.
        private static void AusgeziffertePostenDebitoren_Auszifferungsdatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenDebitoren", "Auszifferungsdatum");
        /// <summary>
        /// Calling a wrapper again on a column that is already DATE repeats the four steps and
        /// leaves the type DATE.
        /// </summary>
        private static void AusgeziffertePostenDebitoren_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenDebitoren", "BELEGDATUM");
        private static void AusgeziffertePostenDebitoren_MAHNDATUM0(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenDebitoren", "MAHNDATUM0");
        private static void AusgeziffertePostenDebitoren_MAHNDATUM1(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenDebitoren", "MAHNDATUM1");
        private static void AusgeziffertePostenDebitoren_MAHNDATUM2(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenDebitoren", "MAHNDATUM2");
        private static void AusgeziffertePostenDebitoren_NETTODATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenDebitoren", "NETTODATUM");
        /// <summary>
        /// Same six columns as the Debitoren table. Each column is its own transaction, so a
        /// failure in MAHNDATUM1 leaves columns converted by earlier calls converted.
        /// </summary>
        private static void AusgeziffertePostenKreditoren_Auszifferungsdatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenKreditoren", "Auszifferungsdatum");
        private static void AusgeziffertePostenKreditoren_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenKreditoren", "BELEGDATUM");
        private static void AusgeziffertePostenKreditoren_MAHNDATUM0(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenKreditoren", "MAHNDATUM0");
        private static void AusgeziffertePostenKreditoren_MAHNDATUM1(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenKreditoren", "MAHNDATUM1");
        private static void AusgeziffertePostenKreditoren_MAHNDATUM2(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenKreditoren", "MAHNDATUM2");
        private static void AusgeziffertePostenKreditoren_NETTODATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "AusgeziffertePostenKreditoren", "NETTODATUM");
        /// <summary>
        /// CAST AS DATE keeps the calendar day and drops any time of day stored in these columns.
        /// NULL stays NULL.
        /// </summary>
        private static void BilanzGuv_WirtschaftsjahrAnfang(string verbindung) => Spalte_DateTime_To_Date(verbindung, "BilanzGuv", "WirtschaftsjahrAnfang");
        private static void BilanzGuv_WirtschaftsjahrEnde(string verbindung) => Spalte_DateTime_To_Date(verbindung, "BilanzGuv", "WirtschaftsjahrEnde");
        private static void KanzLeistungen_LeDatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KanzLeistungen", "LeDatum");
        private static void KontenblattDebitoren_LEISTUNGSDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattDebitoren", "LEISTUNGSDATUM");
        private static void KontenblattKreditoren_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattKreditoren", "BELEGDATUM");
        private static void KontenblattKreditoren_FkBELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattKreditoren", "FkBELEGDATUM");
        private static void KontenblattKreditoren_KOSTLEISTUNGSDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattKreditoren", "KOSTLEISTUNGSDATUM");
        private static void KontenblattKreditoren_LEISTUNGSDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattKreditoren", "LEISTUNGSDATUM");
        private static void KontenblattSachkonten_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattSachkonten", "BELEGDATUM");
        private static void KontenblattSachkonten_FkBELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattSachkonten", "FkBELEGDATUM");
        private static void KontenblattSachkonten_KOSTLEISTUNGSDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattSachkonten", "KOSTLEISTUNGSDATUM");
        private static void KontenblattSachkonten_LEISTUNGSDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "KontenblattSachkonten", "LEISTUNGSDATUM");
        /// <summary>
        /// Both movement tables get the same three columns; the plan tables only PeriodeDatum.
        /// </summary>
        private static void Kost1Bewegung_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost1Bewegung", "BELEGDATUM");
        private static void Kost1Bewegung_FkBELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost1Bewegung", "FkBELEGDATUM");
        private static void Kost1Bewegung_PeriodeDatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost1Bewegung", "PeriodeDatum");
        private static void Kost1Plan_PeriodeDatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost1Plan", "PeriodeDatum");
        private static void Kost2Bewegung_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost2Bewegung", "BELEGDATUM");
        private static void Kost2Bewegung_FkBELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost2Bewegung", "FkBELEGDATUM");
        private static void Kost2Bewegung_PeriodeDatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost2Bewegung", "PeriodeDatum");
        private static void Kost2Plan_PeriodeDatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Kost2Plan", "PeriodeDatum");
        /// <summary>
        /// If a named column does not exist, the ADD still succeeds but the UPDATE fails. The
        /// rollback then removes the added _neu column again before the message box appears.
        /// </summary>
        private static void OffenePostenDebitoren_Auszifferungsdatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenDebitoren", "Auszifferungsdatum");
        private static void OffenePostenDebitoren_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenDebitoren", "BELEGDATUM");
        private static void OffenePostenDebitoren_MAHNDATUM0(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenDebitoren", "MAHNDATUM0");
        private static void OffenePostenDebitoren_MAHNDATUM1(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenDebitoren", "MAHNDATUM1");
        private static void OffenePostenDebitoren_MAHNDATUM2(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenDebitoren", "MAHNDATUM2");
        private static void OffenePostenDebitoren_NETTODATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenDebitoren", "NETTODATUM");
        private static void OffenePostenKreditoren_Auszifferungsdatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenKreditoren", "Auszifferungsdatum");
        private static void OffenePostenKreditoren_BELEGDATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenKreditoren", "BELEGDATUM");
        private static void OffenePostenKreditoren_MAHNDATUM0(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenKreditoren", "MAHNDATUM0");
        private static void OffenePostenKreditoren_MAHNDATUM1(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenKreditoren", "MAHNDATUM1");
        private static void OffenePostenKreditoren_MAHNDATUM2(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenKreditoren", "MAHNDATUM2");
        private static void OffenePostenKreditoren_NETTODATUM(string verbindung) => Spalte_DateTime_To_Date(verbindung, "OffenePostenKreditoren", "NETTODATUM");
        private static void StammKost1_Startdatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "StammKost1", "Startdatum");
        private static void StammKost2_Startdatum(string verbindung) => Spalte_DateTime_To_Date(verbindung, "StammKost2", "Startdatum");
        /// <summary>
        /// The helper adds &lt;Spalte&gt;_neu, so the table must not already hold a column of that
        /// name. Otherwise the ADD fails and nothing changes.
        /// </summary>
        private static void StammMandant_MandatBeginnAm(string verbindung) => Spalte_DateTime_To_Date(verbindung, "StammMandant", "MandatBeginnAm");
        private static void StammMandant_MandatEndetAm(string verbindung) => Spalte_DateTime_To_Date(verbindung, "StammMandant", "MandatEndetAm");
        private static void StammMandant_PDoB(string verbindung) => Spalte_DateTime_To_Date(verbindung, "StammMandant", "PDoB");
        private static void Wirtschaftsjahre_WirtschaftsjahrEnde(string verbindung) => Spalte_DateTime_To_Date(verbindung, "Wirtschaftsjahre", "WirtschaftsjahrEnde");

        /// <summary>
        /// Converts one DATETIME column of one table to DATE. A failure rolls back all four steps
        /// and is shown in a message box, like the other conversions.
        /// </summary>
        private static void Spalte_DateTime_To_Date(string verbindung, string tabelle, string spalte)
        {
            // The four steps run as separate commands. SQL Server compiles a whole batch before
            // running it, so an UPDATE in the same batch as the ADD could not name the new column.
            // Example for BilanzGuv.WirtschaftsjahrEnde: add WirtschaftsjahrEnde_neu, copy into
            // it, drop WirtschaftsjahrEnde, then rename WirtschaftsjahrEnde_neu to
            // WirtschaftsjahrEnde.
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE " + tabelle + " ADD " + spalte + "_neu DATE;",
                "UPDATE " + tabelle + " SET " + spalte + "_neu = CAST(" + spalte + " AS DATE);",
                "ALTER TABLE " + tabelle + " DROP COLUMN " + spalte + ";",
                "EXEC sp_rename '" + tabelle + "." + spalte + "_neu', '" + spalte + "', 'COLUMN';"
            };

            // verbindung is a full connection string, not a database name.
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                // DDL in SQL Server is transactional, so a rollback also undoes the ADD and DROP
                // COLUMN. A failed step leaves the table as it was.
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        // Each command must carry the transaction: SqlClient rejects a command
                        // without it on a connection that has an open transaction.
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
                            // 0 means no time limit. The UPDATE rewrites every row of the table,
                            // which can take long on large tables.
                            command.CommandTimeout = 0;
                            command.ExecuteNonQuery();
                        }
                    }
                    // Commits only after all four steps have run, so the DATE column is visible
                    // only under the old name.
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    // Undoes whichever of the four steps ran, including a dropped old column.
                    transaction.Rollback();
                    // The exception is not rethrown, so the caller goes on with its next step;
                    // only the message box reports the failure.
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        #endregion
    }
}
