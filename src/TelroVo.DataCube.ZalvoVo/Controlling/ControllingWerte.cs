/*
 * Collects controlling master data for several clients and writes it to SQL Server table by table.
 * PrepareMandant runs once per client and returns a context that holds the client's open data
 * service, or null. RunWorkerPool then runs the four loaders for each context in parallel and
 * merges their rows into the shared ControllingExportRun under its lock. FlushRun runs last: it
 * opens one connection from the run's Faktoren, deletes the rows of each client found, and
 * bulk-copies the new rows. The run object carries all state between the three calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo.Controlling;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// The controlling export: a run collects the controlling master data (cost circles, cost
    /// centres, cost types, alternative plans) of every prepared client through the host's
    /// controlling assembly (ControllingExportBruecke) and writes it, table by table, in
    /// FlushRun. Without the assembly no client is prepared and the run writes nothing.
    /// </summary>
    public class ControllingWerte
    {
        /// <summary>The rows of one run, per controlling table.</summary>
        public class ControllingExportRun
        {
            /// <summary>
            /// Guards Tabellen, because the workers in RunWorkerPool add rows to the same run at
            /// the same time.
            /// </summary>
            internal readonly object Sync = new object();
            /// <summary>
            /// Keyed by table name; FlushRun uses each key directly as the destination table name
            /// in dbo.
            /// </summary>
            internal Dictionary<string, List<IDataItem>> Tabellen { get; } = new Dictionary<string, List<IDataItem>>();
            /// <summary>
            /// Set by the first PrepareMandant call and never replaced; FlushRun takes its SQL
            /// connection settings from it.
            /// </summary>
            internal Faktoren Faktoren { get; set; }

            internal void Hinzufuegen(string tabelle, List<IDataItem> zeilen)
            {
                lock (Sync)
                {
                    // The first rows for a table create its list and later calls append, so rows
                    // of every client collect in one list per table.
                    if (!Tabellen.TryGetValue(tabelle, out List<IDataItem> liste)) Tabellen[tabelle] = liste = new List<IDataItem>();
                    liste.AddRange(zeilen);
                }
            }
        }

        /// <summary>One prepared client: its parameters and the open data service.</summary>
        public class MandantRunContext
        {
            internal Faktoren Faktoren { get; set; }
            internal ControllingDatenDienst Dienst { get; set; }
        }

        /// <summary>
        /// Signs in to the host's controlling data service for the client; null when no login or
        /// no controlling assembly is available (the reason goes to the log and the callback).
        /// </summary>
        public MandantRunContext PrepareMandant(Faktoren faktoren, ControllingExportRun run, CancellationToken ct, Action<string> statusCallback = null)
        {
            ct.ThrowIfCancellationRequested();
            // The ?? keeps the first client's Faktoren, even when that client is skipped later.
            run.Faktoren = run.Faktoren ?? faktoren;
            // On a failed login the result is null; RunWorkerPool drops null contexts, so the
            // caller can pass every result on unchecked.
            if (!ControllingLoginResolver.TryResolve(faktoren, out string user, out string password, out string reason))
            {
                Melde(statusCallback, "Controlling: Mandant " + faktoren.MandantNummer + " übersprungen - " + reason);
                return null;
            }
            ControllingDatenDienst dienst = ControllingExportBruecke.ErzeugeDatenDienst(user, password, (uint)faktoren.MandantNummer);
            if (dienst == null)
            {
                Melde(statusCallback, "Controlling: Mandant " + faktoren.MandantNummer + " übersprungen - " + ControllingExportBruecke.Diagnose);
                return null;
            }
            return new MandantRunContext { Faktoren = faktoren, Dienst = dienst };
        }

        /// <summary>
        /// Loads the master data of every prepared client, at most maxParallel at a time (one
        /// after the other with seriellProMandant).
        /// </summary>
        public void RunWorkerPool(ControllingExportRun run, IList<MandantRunContext> contexts, CancellationToken ct, int maxParallel, Action<string> statusCallback = null, Action<double> fractionCallback = null, bool seriellProMandant = false)
        {
            // Null contexts are filtered out first, so liste.Count is the base for the progress
            // fraction.
            List<MandantRunContext> liste = contexts.Where(c => c != null).ToList();
            int fertig = 0;
            // A maxParallel of 0 or less is raised to 1, and seriellProMandant forces 1 whatever
            // maxParallel is.
            ParallelOptions optionen = new ParallelOptions { CancellationToken = ct, MaxDegreeOfParallelism = seriellProMandant ? 1 : Math.Max(1, maxParallel) };
            Parallel.ForEach(liste, optionen, context =>
            {
                // The service is disposed once its four loaders finish, even if one throws, so a
                // context can serve only one RunWorkerPool call.
                using (context.Dienst)
                {
                    Melde(statusCallback, "Controlling: Mandant " + context.Faktoren.MandantNummer);
                    run.Hinzufuegen("ControllingKostkreise", new ControllingKostkreise().LoadData(context.Faktoren, context.Dienst));
                    run.Hinzufuegen("ControllingKostenstellen", new ControllingKostenstellen().LoadData(context.Faktoren, context.Dienst));
                    run.Hinzufuegen("ControllingKostenarten", new ControllingKostenarten().LoadData(context.Faktoren, context.Dienst));
                    run.Hinzufuegen("ControllingAlternativplaene", new ControllingAlternativplaene().LoadData(context.Faktoren, context.Dienst));
                }
                // Workers finish concurrently, so the count goes through Interlocked; with 4
                // clients the callback gets 0.25, 0.5, 0.75 and 1.0 in completion order, possibly
                // from worker threads.
                fractionCallback?.Invoke((double)Interlocked.Increment(ref fertig) / liste.Count);
            });
        }

        /// <summary>
        /// Writes the collected rows: per table the rows of the run's clients are replaced.
        /// </summary>
        public void FlushRun(ControllingExportRun run, Action<string> statusCallback = null, Action<bool> savePhaseCallback = null, Action<double> writeFractionCallback = null)
        {
            // With no prepared client or no rows it returns without calling any callback.
            if (run.Faktoren == null || run.Tabellen.Count == 0) return;
            savePhaseCallback?.Invoke(true);
            Faktoren faktoren = run.Faktoren;
            // Only run.Faktoren is used, so all tables go to the database of the first prepared
            // client.
            using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(Profile.Base64Decode(faktoren.SqlServer), Profile.Base64Decode(faktoren.SqlDbo), Profile.Base64Decode(faktoren.SqlUser), Profile.Base64Decode(faktoren.SqlPassword), out bool verbunden))
            {
                if (!verbunden)
                {
                    savePhaseCallback?.Invoke(false);
                    return;
                }
                int geschrieben = 0;
                foreach (KeyValuePair<string, List<IDataItem>> tabelle in run.Tabellen)
                {
                    Melde(statusCallback, "Controlling: schreibe " + tabelle.Key);
                    DataTable daten = AlsTabelle(tabelle.Value);
                    // Reads the Mandant property by reflection; every row type must have an int
                    // property named Mandant. Existing rows of each client in the run are deleted
                    // first, so a repeated run replaces those rows instead of duplicating them.
                    foreach (int mandant in tabelle.Value.Select(z => (int)z.GetType().GetProperty("Mandant").GetValue(z, null)).Distinct())
                    {
                        using (SqlCommand command = new SqlCommand("DELETE FROM dbo.[" + tabelle.Key + "] WHERE Mandant = @Mandant", connection))
                        {
                            command.Parameters.AddWithValue("@Mandant", mandant);
                            command.ExecuteNonQuery();
                        }
                    }
                    using (SqlBulkCopy bulkCopy = new SqlBulkCopy(connection) { DestinationTableName = "dbo.[" + tabelle.Key + "]", BulkCopyTimeout = Statics.TimeoutInsert })
                    {
                        // Columns are mapped by name, so the DataTable's column order need not
                        // match the destination table.
                        foreach (DataColumn spalte in daten.Columns) bulkCopy.ColumnMappings.Add(spalte.ColumnName, spalte.ColumnName);
                        bulkCopy.WriteToServer(daten);
                    }
                    // Progress is counted per table; with 4 tables each write adds 0.25.
                    writeFractionCallback?.Invoke((double)++geschrieben / run.Tabellen.Count);
                }
            }
            savePhaseCallback?.Invoke(false);
        }

        /// <summary>
        /// Takes the columns from the first row's public instance properties, so all rows must
        /// share that type. Nullable types are unwrapped because DataTable columns take the
        /// underlying type, and null values become DBNull. An empty list gives a table with no
        /// columns.
        /// </summary>
        private static DataTable AlsTabelle(List<IDataItem> zeilen)
        {
            DataTable tabelle = new DataTable();
            if (zeilen.Count == 0) return tabelle;
            PropertyInfo[] eigenschaften = zeilen[0].GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance);
            foreach (PropertyInfo eigenschaft in eigenschaften) tabelle.Columns.Add(eigenschaft.Name, Nullable.GetUnderlyingType(eigenschaft.PropertyType) ?? eigenschaft.PropertyType);
            foreach (IDataItem zeile in zeilen) tabelle.Rows.Add(eigenschaften.Select(e => e.GetValue(zeile, null) ?? DBNull.Value).ToArray());
            return tabelle;
        }

        /// <summary>
        /// Each status text goes both to the error log and to the optional callback.
        /// </summary>
        private static void Melde(Action<string> statusCallback, string text)
        {
            ErrorLogger.Log(text);
            statusCallback?.Invoke(text);
        }
    }
}
