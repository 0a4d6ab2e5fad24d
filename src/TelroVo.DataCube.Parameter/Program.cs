/*
 * Converts single columns of the tables KanzLeistungen, KanzMitarbeiter,
 * KanzRechnungsausgangsbuch, KanzRechnungspositionen and KanzVorgaenge to the SQL DATE type, with
 * one private static method per column, each taking a connection string. Every method takes the
 * same path: open a connection, start a transaction, and run four statements in order. The
 * statements add a DATE column with the suffix _neu, fill it by casting the old column, drop the
 * old column, and rename the new one to the old name, and the method then commits. An exception
 * from any statement rolls that conversion back and shows its message in a message box instead of
 * rethrowing. The methods share no state and each touches only its own column, so they can be
 * called in any order.
 */
using System;
using System.Data.SqlClient;
using System.Text.Json;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.Parameter.Properties;


namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {

        /// <summary>
        /// Converts KanzLeistungen.Fakturierzeitraum to DATE in place and is the pattern every
        /// method below repeats with its own table and column. The column keeps its name, but
        /// because it is re-added it ends up as the last column of the table, which changes the
        /// column order that SELECT * returns.
        /// </summary>
        private static void KanzLeistungen_Fakturierzeitraum(string verbindung)
        {
            // The order matters: the _neu column has to exist before the UPDATE can fill it, the
            // old column may be dropped only after its values are copied, and the rename comes
            // last, once the name is free again. CAST AS DATE keeps only the day, so a value of
            // some day at 14:30 becomes that day alone. A value that cannot be converted raises an
            // error, and the catch below then undoes the whole sequence.
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzLeistungen ADD Fakturierzeitraum_neu DATE;",
                "UPDATE KanzLeistungen SET Fakturierzeitraum_neu = CAST(Fakturierzeitraum AS DATE);",
                "ALTER TABLE KanzLeistungen DROP COLUMN Fakturierzeitraum;",
                "EXEC sp_rename 'KanzLeistungen.Fakturierzeitraum_neu', 'Fakturierzeitraum', 'COLUMN';"

            };

            // The using block closes the connection on the commit path and the rollback path, and
            // also when an exception escapes the method.
            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                // Open and BeginTransaction sit outside the try, so a failure to connect or to
                // start the transaction propagates to the caller and never reaches the message
                // box.
                connection.Open();
                // The transaction is bound to this connection, and every SqlCommand below must
                // name it, because SqlClient rejects a command on a connection with a pending
                // transaction that does not carry that transaction.
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        // Each statement is sent as its own command on the shared transaction. SQL
                        // Server compiles a batch before running it, so an UPDATE sent in the same
                        // batch as the ALTER TABLE that creates its target column would fail to
                        // compile.
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
                            // The affected-row count is ignored; for the UPDATE it would equal the
                            // number of rows in the table, since that statement has no WHERE
                            // clause.
                            command.ExecuteNonQuery();
                        }
                    }
                    // Commit is reached only after all four statements have succeeded. SQL Server
                    // keeps these ALTER TABLE and sp_rename changes inside the transaction, so the
                    // table ends up either fully converted or unchanged.
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    // The exception is not rethrown, so the caller returns normally whether or not
                    // the conversion happened, and only the message box tells the user. Typical
                    // causes are values that do not cast to DATE, an index or constraint that
                    // depends on the old column and blocks the DROP, or a leftover _neu column
                    // that makes the ADD fail.
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }
        /// <summary>
        /// Runs the same four-step conversion for KanzLeistungen.Vorgangszeitraum. It is
        /// independent of the Fakturierzeitraum and RechDatum conversions on the same table,
        /// because each uses its own temporary column name.
        /// </summary>
        private static void KanzLeistungen_Vorgangszeitraum(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzLeistungen ADD Vorgangszeitraum_neu DATE;",
                "UPDATE KanzLeistungen SET Vorgangszeitraum_neu = CAST(Vorgangszeitraum AS DATE);",
                "ALTER TABLE KanzLeistungen DROP COLUMN Vorgangszeitraum;",
                "EXEC sp_rename 'KanzLeistungen.Vorgangszeitraum_neu', 'Vorgangszeitraum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzLeistungen.RechDatum to DATE. Running it again on a column that is already
        /// DATE repeats all four steps and leaves the data as it was, because casting a DATE to
        /// DATE changes nothing.
        /// </summary>
        private static void KanzLeistungen_RechDatum(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzLeistungen ADD RechDatum_neu DATE;",
                "UPDATE KanzLeistungen SET RechDatum_neu = CAST(RechDatum AS DATE);",
                "ALTER TABLE KanzLeistungen DROP COLUMN RechDatum;",
                "EXEC sp_rename 'KanzLeistungen.RechDatum_neu', 'RechDatum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzMitarbeiter.Eintritt to DATE through a temporary Eintritt_neu column. If
        /// Eintritt does not exist, the UPDATE fails, and the rollback also removes the
        /// Eintritt_neu column added just before it.
        /// </summary>
        private static void KanzMitarbeiter_Eintritt(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzMitarbeiter ADD Eintritt_neu DATE;",
                "UPDATE KanzMitarbeiter SET Eintritt_neu = CAST(Eintritt AS DATE);",
                "ALTER TABLE KanzMitarbeiter DROP COLUMN Eintritt;",
                "EXEC sp_rename 'KanzMitarbeiter.Eintritt_neu', 'Eintritt', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzMitarbeiter.Austritt the same way; NULL values stay NULL, because a CAST of
        /// NULL yields NULL.
        /// </summary>
        private static void KanzMitarbeiter_Austritt(string verbindung)
        {

            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzMitarbeiter ADD Austritt_neu DATE;",
                "UPDATE KanzMitarbeiter SET Austritt_neu = CAST(Austritt AS DATE);",
                "ALTER TABLE KanzMitarbeiter DROP COLUMN Austritt;",
                "EXEC sp_rename 'KanzMitarbeiter.Austritt_neu', 'Austritt', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    // After this rollback, Austritt keeps its original type and values, and no
                    // Austritt_neu column is left behind.
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }


        /// <summary>
        /// Converts KanzRechnungsausgangsbuch.RgDatum to DATE. The table's FkRgDatum column is
        /// handled by the next method in its own transaction, so one conversion can succeed while
        /// the other is rolled back.
        /// </summary>
        private static void KanzRechnungsausgangsbuch_RgDatum(string verbindung)
        {

            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzRechnungsausgangsbuch ADD RgDatum_neu DATE;",
                "UPDATE KanzRechnungsausgangsbuch SET RgDatum_neu = CAST(RgDatum AS DATE);",
                "ALTER TABLE KanzRechnungsausgangsbuch DROP COLUMN RgDatum;",
                "EXEC sp_rename 'KanzRechnungsausgangsbuch.RgDatum_neu', 'RgDatum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzRechnungsausgangsbuch.FkRgDatum to DATE. Its rename names the column
        /// together with its table, which is the form sp_rename needs to locate a column.
        /// </summary>
        private static void KanzRechnungsausgangsbuch_FkRgDatum(string verbindung)
        {

            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzRechnungsausgangsbuch ADD FkRgDatum_neu DATE;",
                "UPDATE KanzRechnungsausgangsbuch SET FkRgDatum_neu = CAST(FkRgDatum AS DATE);",
                "ALTER TABLE KanzRechnungsausgangsbuch DROP COLUMN FkRgDatum;",
                "EXEC sp_rename 'KanzRechnungsausgangsbuch.FkRgDatum_neu', 'FkRgDatum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzRechnungspositionen.RgDatum, which has the same column name as in
        /// KanzRechnungsausgangsbuch. The table prefix in every statement keeps the two conversions
        /// apart, so running one does not touch the other table.
        /// </summary>
        private static void KanzRechnungspositionen_RgDatum(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzRechnungspositionen ADD RgDatum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET RgDatum_neu = CAST(RgDatum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN RgDatum;",
                "EXEC sp_rename 'KanzRechnungspositionen.RgDatum_neu', 'RgDatum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzRechnungspositionen.FkRgDatum to DATE through FkRgDatum_neu, with its own
        /// connection and transaction. A failure here leaves this table's other converted columns
        /// as they are.
        /// </summary>
        private static void KanzRechnungspositionen_FkRgDatum(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzRechnungspositionen ADD FkRgDatum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET FkRgDatum_neu = CAST(FkRgDatum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN FkRgDatum;",
                "EXEC sp_rename 'KanzRechnungspositionen.FkRgDatum_neu', 'FkRgDatum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzRechnungspositionen.Zeitraum; the column of the same name in KanzVorgaenge
        /// is converted separately by KanzVorgaenge_Zeitraum.
        /// </summary>
        private static void KanzRechnungspositionen_Zeitraum(string verbindung)
        {

            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzRechnungspositionen ADD Zeitraum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET Zeitraum_neu = CAST(Zeitraum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN Zeitraum;",
                "EXEC sp_rename 'KanzRechnungspositionen.Zeitraum_neu', 'Zeitraum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzRechnungspositionen.UStLeistungsdatum. The temporary name
        /// UStLeistungsdatum_neu must not already exist on the table, or the ADD fails and nothing
        /// is changed.
        /// </summary>
        private static void KanzRechnungspositionen_UStLeistungsdatum(string verbindung)
        {

            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzRechnungspositionen ADD UStLeistungsdatum_neu DATE;",
                "UPDATE KanzRechnungspositionen SET UStLeistungsdatum_neu = CAST(UStLeistungsdatum AS DATE);",
                "ALTER TABLE KanzRechnungspositionen DROP COLUMN UStLeistungsdatum;",
                "EXEC sp_rename 'KanzRechnungspositionen.UStLeistungsdatum_neu', 'UStLeistungsdatum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzVorgaenge.Zeitraum to DATE. It is the first of five conversions on
        /// KanzVorgaenge in this class, and each of them commits or rolls back on its own.
        /// </summary>
        private static void KanzVorgaenge_Zeitraum(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzVorgaenge ADD Zeitraum_neu DATE;",
                "UPDATE KanzVorgaenge SET Zeitraum_neu = CAST(Zeitraum AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Zeitraum;",
                "EXEC sp_rename 'KanzVorgaenge.Zeitraum_neu', 'Zeitraum', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzVorgaenge.Vorgangsbeginn. A failure here does not affect Vorgangsende,
        /// which has its own method, so the two columns can end up with different types.
        /// </summary>
        private static void KanzVorgaenge_Vorgangsbeginn(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzVorgaenge ADD Vorgangsbeginn_neu DATE;",
                "UPDATE KanzVorgaenge SET Vorgangsbeginn_neu = CAST(Vorgangsbeginn AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Vorgangsbeginn;",
                "EXEC sp_rename 'KanzVorgaenge.Vorgangsbeginn_neu', 'Vorgangsbeginn', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzVorgaenge.Vorgangsende to DATE, using a Vorgangsende_neu column to hold the
        /// copy.
        /// </summary>
        private static void KanzVorgaenge_Vorgangsende(string verbindung)
        {
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzVorgaenge ADD Vorgangsende_neu DATE;",
                "UPDATE KanzVorgaenge SET Vorgangsende_neu = CAST(Vorgangsende AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Vorgangsende;",
                "EXEC sp_rename 'KanzVorgaenge.Vorgangsende_neu', 'Vorgangsende', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzVorgaenge.Erstellungsdatum. Any time of day stored in a value is lost by
        /// the CAST and cannot be recovered once the old column is dropped and the change
        /// committed.
        /// </summary>
        private static void KanzVorgaenge_Erstellungsdatum(string verbindung)
        {
            
            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzVorgaenge ADD Erstellungsdatum_neu DATE;",
                "UPDATE KanzVorgaenge SET Erstellungsdatum_neu = CAST(Erstellungsdatum AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN Erstellungsdatum;",
                "EXEC sp_rename 'KanzVorgaenge.Erstellungsdatum_neu', 'Erstellungsdatum', 'COLUMN';"
                
            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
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
        /// Converts KanzVorgaenge.erledigtam and keeps its lower-case spelling in every statement;
        /// sp_rename gives the new column exactly the name passed, 'erledigtam'.
        /// </summary>
        private static void KanzVorgaenge_erledigtam(string verbindung)
        {

            string[] sqlCommands = new string[]
            {
                "ALTER TABLE KanzVorgaenge ADD erledigtam_neu DATE;",
                "UPDATE KanzVorgaenge SET erledigtam_neu = CAST(erledigtam AS DATE);",
                "ALTER TABLE KanzVorgaenge DROP COLUMN erledigtam;",
                "EXEC sp_rename 'KanzVorgaenge.erledigtam_neu', 'erledigtam', 'COLUMN';"

            };

            using (SqlConnection connection = new SqlConnection(verbindung))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    foreach (string sqlCommand in sqlCommands)
                    {
                        using (SqlCommand command = new SqlCommand(sqlCommand, connection, transaction))
                        {
                            command.ExecuteNonQuery();
                        }
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    // As in the other methods, the rollback restores erledigtam and removes
                    // erledigtam_neu, and the message box is the only sign of the failure.
                    transaction.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }




    }

}
