/*
 * Converts sixteen columns spread over five tables (KanzLeistungen, KanzMitarbeiter,
 * KanzRechnungsausgangsbuch, KanzRechnungspositionen, KanzVorgaenge) to the SQL Server DATE type,
 * with one private static method per column. Each method runs the same four-step script over its
 * own SqlConnection inside one transaction: it adds a temporary "_neu" DATE column, fills it with
 * a CAST of the old value, drops the old column and renames the temporary one to the old name. The
 * methods share no state and do not call each other, so they can run in any order, and each
 * commits or rolls back on its own. Failures are caught, rolled back and shown in a MessageBox
 * instead of being rethrown.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter.Properties;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Has no fields, and every member is a private static method whose only input is a connection
    /// string.
    /// </summary>
    public class WkMsSQL
    {
        /// <summary>
        /// Retypes KanzLeistungen.Fakturierzeitraum to DATE. verbindung is the connection string;
        /// the using block closes the connection whether the conversion commits or fails.
        /// </summary>
        private static void KanzLeistungen_Fakturierzeitraum(string verbindung)
        {

            // The order matters. The copy must exist and be filled before the old column is
            // dropped, and the rename can reuse the old name only once that column is gone.
            // Because the new column is appended, the converted column ends up last in the table's
            // column order.
            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzLeistungen ADD Fakturierzeitraum_neu DATE;",
                "UPDATE KanzLeistungen SET Fakturierzeitraum_neu = CAST(Fakturierzeitraum AS DATE);",
                "ALTER TABLE KanzLeistungen DROP COLUMN Fakturierzeitraum;",
                "EXEC sp_rename 'KanzLeistungen.Fakturierzeitraum_neu', 'Fakturierzeitraum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                // Open and BeginTransaction sit outside the try, so a connection failure reaches
                // the caller as an exception instead of being shown in the message box.
                conn.Open();
                // DDL in SQL Server is transactional, so all four steps, including the DROP and
                // sp_rename, are undone together if any one of them fails.
                var transaction = conn.BeginTransaction();

                try
                {
                    // Each step runs as its own command because SQL Server compiles a whole batch
                    // before running it. An UPDATE sent together with the ADD would fail, because
                    // the _neu column it names does not exist yet when the batch is compiled.
                    foreach (var sql in sqlSchritte)
                    {
                        // Every command must carry the transaction, because SqlClient refuses to
                        // run a command whose Transaction is unset on a connection with a pending
                        // local transaction.
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            // Zero means no time limit, so the full-table UPDATE is not cut off by
                            // the default 30-second command timeout on a large table.
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }


                    // Reached only after all four steps have succeeded; nothing is made permanent
                    // before this point.
                    transaction.Commit();

                }
                catch (Exception ex)
                {
                    // Undoes whichever steps had already run. For example, if the DROP fails after
                    // ADD and UPDATE, the _neu column and its filled values disappear again and
                    // the table is left as it was.
                    transaction.Rollback();
                    // The error is only displayed. The method then returns normally, so a caller
                    // gets no signal that the column was left unconverted.
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }

        }
        /// <summary>
        /// Retypes KanzLeistungen.Vorgangszeitraum to DATE with the same four steps and transaction
        /// handling as the Fakturierzeitraum method.
        /// </summary>
        private static void KanzLeistungen_Vorgangszeitraum(string verbindung)
        {

            // CAST to DATE keeps only the day, so a stored value with a time of 14:30 loses its
            // time of day. A NULL stays NULL, because the new column is added without NOT NULL or
            // a default.
            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzLeistungen ADD Vorgangszeitraum_neu DATE;",
                "UPDATE KanzLeistungen SET Vorgangszeitraum_neu = CAST(Vorgangszeitraum AS DATE);",
                "ALTER TABLE KanzLeistungen DROP COLUMN Vorgangszeitraum;",
                "EXEC sp_rename 'KanzLeistungen.Vorgangszeitraum_neu', 'Vorgangszeitraum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    // Commit follows only the last step. A failure in any earlier step jumps to
                    // the catch with nothing committed.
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
        /// Retypes KanzLeistungen.RechDatum to DATE. A rerun on a column that is already converted
        /// still succeeds, because casting DATE to DATE changes nothing and the _neu name is free
        /// again after the earlier rename.
        /// </summary>
        private static void KanzLeistungen_RechDatum(string verbindung)
        {

            // If RechDatum holds a value that cannot be converted to DATE, the UPDATE raises an
            // error and the catch rolls back, so RechDatum keeps its old type and data.
            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzLeistungen ADD RechDatum_neu DATE;",
                "UPDATE KanzLeistungen SET RechDatum_neu = CAST(RechDatum AS DATE);",
                "ALTER TABLE KanzLeistungen DROP COLUMN RechDatum;",
                "EXEC sp_rename 'KanzLeistungen.RechDatum_neu', 'RechDatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();

                }
                catch (Exception ex)
                {
                    // Rollback runs on the still-open connection, before the using block disposes
                    // it.
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }
        /// <summary>
        /// Retypes KanzMitarbeiter.Eintritt to DATE. The connection string is passed to
        /// SqlConnection as given, with no checks here.
        /// </summary>
        private static void KanzMitarbeiter_Eintritt(string verbindung)
        {

            // The DROP step fails if an index, constraint or other dependency still references
            // Eintritt. The whole conversion is then rolled back and the error is reported.
            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzMitarbeiter ADD Eintritt_neu DATE;",
                "UPDATE KanzMitarbeiter SET Eintritt_neu = CAST(Eintritt AS DATE);",
                "ALTER TABLE KanzMitarbeiter DROP COLUMN Eintritt;",
                "EXEC sp_rename 'KanzMitarbeiter.Eintritt_neu', 'Eintritt', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzMitarbeiter.Austritt to DATE. It runs apart from the Eintritt conversion, so
        /// either one can succeed while the other fails.
        /// </summary>
        private static void KanzMitarbeiter_Austritt(string verbindung)
        {

            // sp_rename changes only the name of Austritt_neu and keeps its data and DATE type, so
            // queries that name Austritt read the new column afterwards.
            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzMitarbeiter ADD Austritt_neu DATE;",
                "UPDATE KanzMitarbeiter SET Austritt_neu = CAST(Austritt AS DATE);",
                "ALTER TABLE KanzMitarbeiter DROP COLUMN Austritt;",
                "EXEC sp_rename 'KanzMitarbeiter.Austritt_neu', 'Austritt', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzRechnungsausgangsbuch.RgDatum to DATE.
        /// </summary>
        private static void KanzRechnungsausgangsbuch_RgDatum(string verbindung)
        {

            // The UPDATE changes every row in a single statement, and because it runs inside the
            // transaction, its locks on the table are held until the commit or rollback.
            string[] sqlSchritte = new string[]
            {

                "ALTER TABLE KanzRechnungsausgangsbuch ADD RgDatum_neu DATE;",
                "UPDATE KanzRechnungsausgangsbuch SET RgDatum_neu = CAST(RgDatum AS DATE);",
                "ALTER TABLE KanzRechnungsausgangsbuch DROP COLUMN RgDatum;",
                "EXEC sp_rename 'KanzRechnungsausgangsbuch.RgDatum_neu', 'RgDatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {

                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzRechnungsausgangsbuch.FkRgDatum to DATE. It shares no connection or
        /// transaction with the RgDatum method for the same table, so each makes its own pass over
        /// all rows.
        /// </summary>
        private static void KanzRechnungsausgangsbuch_FkRgDatum(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzRechnungsausgangsbuch ADD FkRgDatum_neu DATE;",
                "UPDATE KanzRechnungsausgangsbuch SET FkRgDatum_neu = CAST(FkRgDatum AS DATE);",
                "ALTER TABLE KanzRechnungsausgangsbuch DROP COLUMN FkRgDatum;",
                "EXEC sp_rename 'KanzRechnungsausgangsbuch.FkRgDatum_neu', 'FkRgDatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzRechnungspositionen.RgDatum to DATE. The temporary name RgDatum_neu matches
        /// the one used for KanzRechnungsausgangsbuch, but the two do not clash because column
        /// names are scoped to their table.
        /// </summary>
        private static void KanzRechnungspositionen_RgDatum(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {

                "ALTER TABLE KanzRechnungspositionen ADD RgDatum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET RgDatum_neu = CAST(RgDatum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN RgDatum;",
                "EXEC sp_rename 'KanzRechnungspositionen.RgDatum_neu', 'RgDatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {

                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzRechnungspositionen.FkRgDatum to DATE.
        /// </summary>
        private static void KanzRechnungspositionen_FkRgDatum(string verbindung)
        {

            // Each column gets its own ADD, UPDATE and DROP, so converting the four
            // KanzRechnungspositionen columns means four full-table UPDATEs, each in its own
            // transaction.
            string[] sqlSchritte = new string[]
            {
                "ALTER TABLE KanzRechnungspositionen ADD FkRgDatum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET FkRgDatum_neu = CAST(FkRgDatum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN FkRgDatum;",
                "EXEC sp_rename 'KanzRechnungspositionen.FkRgDatum_neu', 'FkRgDatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzRechnungspositionen.Zeitraum to DATE.
        /// </summary>
        private static void KanzRechnungspositionen_Zeitraum(string verbindung)
        {

            // After sp_rename, Zeitraum sits where the _neu column was added, at the end of the
            // table. SELECT * output and any reads by column position on KanzRechnungspositionen
            // therefore see a changed order.
            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzRechnungspositionen ADD Zeitraum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET Zeitraum_neu = CAST(Zeitraum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN Zeitraum;",
                "EXEC sp_rename 'KanzRechnungspositionen.Zeitraum_neu', 'Zeitraum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzRechnungspositionen.UStLeistungsdatum to DATE.
        /// </summary>
        private static void KanzRechnungspositionen_UStLeistungsdatum(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzRechnungspositionen ADD UStLeistungsdatum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET UStLeistungsdatum_neu = CAST(UStLeistungsdatum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN UStLeistungsdatum;",
                "EXEC sp_rename 'KanzRechnungspositionen.UStLeistungsdatum_neu', 'UStLeistungsdatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }

                    // After this commit the column's earlier type and any time-of-day parts cannot
                    // be recovered from the table, because the original column has been dropped.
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
        /// Retypes KanzVorgaenge.Zeitraum to DATE. It is one of five KanzVorgaenge conversions, and
        /// each opens its own connection and transaction.
        /// </summary>
        private static void KanzVorgaenge_Zeitraum(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzVorgaenge ADD Zeitraum_neu DATE;",
                "UPDATE KanzVorgaenge SET Zeitraum_neu = CAST(Zeitraum AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Zeitraum;",
                "EXEC sp_rename 'KanzVorgaenge.Zeitraum_neu', 'Zeitraum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzVorgaenge.Vorgangsbeginn to DATE.
        /// </summary>
        private static void KanzVorgaenge_Vorgangsbeginn(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzVorgaenge ADD Vorgangsbeginn_neu DATE;",
                "UPDATE KanzVorgaenge SET Vorgangsbeginn_neu = CAST(Vorgangsbeginn AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Vorgangsbeginn;",
                "EXEC sp_rename 'KanzVorgaenge.Vorgangsbeginn_neu', 'Vorgangsbeginn', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzVorgaenge.Vorgangsende to DATE. Vorgangsbeginn and Vorgangsende are
        /// converted separately, so if one fails the two columns keep different types until it is
        /// run again.
        /// </summary>
        private static void KanzVorgaenge_Vorgangsende(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzVorgaenge ADD Vorgangsende_neu DATE;",
                "UPDATE KanzVorgaenge SET Vorgangsende_neu = CAST(Vorgangsende AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Vorgangsende;",
                "EXEC sp_rename 'KanzVorgaenge.Vorgangsende_neu', 'Vorgangsende', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzVorgaenge.Erstellungsdatum to DATE.
        /// </summary>
        private static void KanzVorgaenge_Erstellungsdatum(string verbindung)
        {

            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzVorgaenge ADD Erstellungsdatum_neu DATE;",
                "UPDATE KanzVorgaenge SET Erstellungsdatum_neu = CAST(Erstellungsdatum AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Erstellungsdatum;",
                "EXEC sp_rename 'KanzVorgaenge.Erstellungsdatum_neu', 'Erstellungsdatum', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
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
        /// Retypes KanzVorgaenge.erledigtam to DATE.
        /// </summary>
        private static void KanzVorgaenge_erledigtam(string verbindung)
        {

            // The lowercase name is spelled the same in every statement and in sp_rename. Under a
            // case-sensitive collation, the column must be named exactly erledigtam for these
            // statements to find it.
            string[] sqlSchritte = new string[]
            {
                 "ALTER TABLE KanzVorgaenge ADD erledigtam_neu DATE;",
                "UPDATE KanzVorgaenge SET erledigtam_neu = CAST(erledigtam AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN erledigtam;",
                "EXEC sp_rename 'KanzVorgaenge.erledigtam_neu', 'erledigtam', 'COLUMN';"
            };

            using (SqlConnection conn = new SqlConnection(verbindung))
            {
                conn.Open();
                var transaction = conn.BeginTransaction();

                try
                {
                    foreach (var sql in sqlSchritte)
                    {
                        using (var cmd = new SqlCommand(sql, conn, transaction))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }

                    transaction.Commit();

                }
                catch (Exception ex)
                {
                    // Rolls back this column's steps only. Conversions that other methods have
                    // already committed stay in place.
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }
        
    }
}
