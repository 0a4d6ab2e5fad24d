/*
 * Copies lists of StammUnterkonto, StammKost1, StammKost2, SteuerSL, OffenePostenDebitoren and
 * OffenePostenKreditoren records into a named SQL Server table with SqlBulkCopy, one method per
 * record type. Each method opens its own connection from the server, database, user and password
 * fields and maps source to destination columns by identical name. It then builds a DataTable
 * whose columns are the record type's public properties and hands that table to
 * WriteToServerWithStringLengthHandling. The caller's list is emptied on every path, success or
 * failure. Errors never reach the caller: they are logged, shown in a message box on local
 * installs, and reported as false. Insert_SteuerSL first checks whether its key values are already
 * stored, and the two OffenePosten methods send rows in batches of BulkInsertBatchSize.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        #region Stammdaten

        /// <summary>
        /// Writes every item of list, each of which must be a StammUnterkonto, into tabellenname
        /// and returns true. A failed connection or any exception gives false. Whatever the
        /// outcome, list is empty on return because the finally block clears it, so callers cannot
        /// reuse its contents afterwards. An empty list still opens a connection and passes a table
        /// with no rows to WriteToServerWithStringLengthHandling.
        /// </summary>
        internal bool Insert_StammUnterkonten(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // The helper reports success through the out flag Rueckgabe, which is checked
                // before the connection is used. The using block disposes the connection on every
                // exit, including the early return below.
                using (SqlConnection Verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool Rueckgabe))
                {

                    if (Rueckgabe == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // This return happens inside the try, so the finally block still clears
                        // list. No message box is shown on this path, only the log entry.
                        return false;
                    }

                    // SqlBulkCopy Initialisieren
                    using (var Copy = new SqlBulkCopy(Verbindung))
                    {

                        // Tabelle angeben
                        Copy.DestinationTableName = tabellenname;

                        // Timeout festlegen
                        Copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Spaltenübereinstimmung aktivieren

                        Copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        // Source and destination names are identical, so each name must match both
                        // a public property of StammUnterkonto and a column of the target table.
                        // The DataTable columns come from those properties. Once any mapping is
                        // added, SqlBulkCopy copies only mapped columns, so a property left out
                        // here is not written. A mapped name missing on either side makes the
                        // write fail and the method return false.
                        Copy.ColumnMappings.Add("MandantId", "MandantId");
                        Copy.ColumnMappings.Add("WjId", "WjId");
                        Copy.ColumnMappings.Add("Mandant", "Mandant");
                        Copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        Copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        Copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                        Copy.ColumnMappings.Add("KONTO", "KONTO");
                        Copy.ColumnMappings.Add("UKTO_KONTONR", "UKTO_KONTONR");
                        Copy.ColumnMappings.Add("UKTO_KONTOBEZEICHNUNG", "UKTO_KONTOBEZEICHNUNG");
                        Copy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        Copy.ColumnMappings.Add("Konto_Ukto_KurzBez", "Konto_Ukto_KurzBez");
                        Copy.ColumnMappings.Add("KONTENART", "KONTENART");
                        // The twelve UKTO_Saldo columns are mapped one by one. Adding or removing
                        // one needs a matching property on StammUnterkonto as well as a column in
                        // the table.
                        Copy.ColumnMappings.Add("UKTO_Saldo1", "UKTO_Saldo1");
                        Copy.ColumnMappings.Add("UKTO_Saldo2", "UKTO_Saldo2");
                        Copy.ColumnMappings.Add("UKTO_Saldo3", "UKTO_Saldo3");
                        Copy.ColumnMappings.Add("UKTO_Saldo4", "UKTO_Saldo4");
                        Copy.ColumnMappings.Add("UKTO_Saldo5", "UKTO_Saldo5");
                        Copy.ColumnMappings.Add("UKTO_Saldo6", "UKTO_Saldo6");
                        Copy.ColumnMappings.Add("UKTO_Saldo7", "UKTO_Saldo7");
                        Copy.ColumnMappings.Add("UKTO_Saldo8", "UKTO_Saldo8");
                        Copy.ColumnMappings.Add("UKTO_Saldo9", "UKTO_Saldo9");
                        Copy.ColumnMappings.Add("UKTO_Saldo10", "UKTO_Saldo10");
                        Copy.ColumnMappings.Add("UKTO_Saldo11", "UKTO_Saldo11");
                        Copy.ColumnMappings.Add("UKTO_Saldo12", "UKTO_Saldo12");


                        // List in DataTable umwandeln
                        var table = new DataTable(typeof(StammUnterkonto).Name);
                        // Only public instance properties are read, once per call. The same array
                        // orders both the column definitions and each row's values, so column i
                        // always holds property i, whatever order reflection returns.
                        PropertyInfo[] infos = (typeof(StammUnterkonto).GetProperties(BindingFlags.Instance | BindingFlags.Public));

                        foreach (PropertyInfo info in infos)
                        {
                            // Columns.Add with only a name creates a string column, so every
                            // property value is held as text in the DataTable. Each value must be
                            // convertible to the destination column's type when the copy runs.
                            table.Columns.Add(info.Name);
                        }

                        // The foreach casts each IDataItem to StammUnterkonto. An item of any
                        // other type throws InvalidCastException before anything is written, and
                        // the catch turns that into false.
                        foreach (StammUnterkonto t in list)
                        {

                            // A fresh array per record is sized to the property count, which
                            // equals the column count, so Rows.Add accepts it.
                            object[] values = new object[infos.Length];


                            for (int i = 0; i < infos.Length; i++)
                            {
                                // A null property value takes the column's default in the row,
                                // which is DBNull because no default is set, so it reaches the
                                // table as NULL.
                                values[i] = infos[i].GetValue(t, null);
                            }

                            // All records go into one table held in memory at once and are sent in
                            // a single call; only the OffenePosten methods split them into
                            // batches.
                            table.Rows.Add(values);
                        }

                        // Liste clearen
                        list.Clear();

                        // Liste schreiben
                        WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                        // table clearen
                        table.Clear();
                        // Clear and Dispose run only after the write call returns. If the write
                        // throws, neither line runs and the table is left for the garbage
                        // collector.
                        table.Dispose();

                    }
                }

            }
            catch (Exception e)
            {

                // Fehler bei ausführbaren Dateien in ein Fenster anzeigen
                if (Statics.ApplicationRunOnpremise)
                {
                    // The box shows only the message text, with the method name as its title. It
                    // is modal, so the method does not return until the box is closed.
                    MessageBox.Show(e.Message, "Insert_StammUnterkonten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                };
                // The exception is not rethrown; the method returns false, and the log and, on
                // local installs, the message box show it.
                ErrorLogger.Log("Fehler: ", e);
                // Returning from the catch still runs the finally block, so list is cleared after
                // a failure as well.
                return false;
            }
            finally
            {
                // Clear List 
                list.Clear();
            }
            // Reached only when the write call returned without an exception, after both using
            // blocks have disposed the bulk copy and the connection.
            return true;
        }

        /// <summary>
        /// Same flow as Insert_StammUnterkonten, for StammKost1 records. Every list item must be a
        /// StammKost1, list ends empty on every path, and the result is false for a failed
        /// connection or any exception.
        /// </summary>
        internal bool Insert_StammKost1(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // Each call opens a separate connection through the helper and closes it on
                // leaving the using block.
                using (SqlConnection Verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool Rueckgabe))
                {

                    if (Rueckgabe == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // SqlBulkCopy Initialisieren
                    using (var Copy = new SqlBulkCopy(Verbindung))
                    {

                        // Tabelle angeben
                        Copy.DestinationTableName = tabellenname;

                        // Timeout festlegen
                        Copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Spaltenübereinstimmung aktivieren

                        Copy.ColumnMappings.Add("Abgerechnet", "Abgerechnet");
                        // Each name must exist as a public property of StammKost1 and as a column
                        // of the target table. Any further StammKost1 property becomes a DataTable
                        // column but is not copied, because only mapped columns are sent.
                        Copy.ColumnMappings.Add("AbgerechnetDatum", "AbgerechnetDatum");
                        Copy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        Copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        Copy.ColumnMappings.Add("KostId", "KostId");
                        Copy.ColumnMappings.Add("Leitkostenstelle", "Leitkostenstelle");
                        Copy.ColumnMappings.Add("Kurzbezeichnung", "Kurzbezeichnung");
                        Copy.ColumnMappings.Add("Mandant", "Mandant");
                        Copy.ColumnMappings.Add("MandantId", "MandantId");
                        Copy.ColumnMappings.Add("Notiz", "Notiz");
                        Copy.ColumnMappings.Add("Nummer", "Nummer");
                        Copy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        Copy.ColumnMappings.Add("Nr_Kurzbezeichnung", "Nr_Kurzbezeichnung");
                        Copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        Copy.ColumnMappings.Add("Startdatum", "Startdatum");
                        Copy.ColumnMappings.Add("Typ", "Typ");
                        Copy.ColumnMappings.Add("Verantwortlich", "Verantwortlich");
                        Copy.ColumnMappings.Add("Vortrag", "Vortrag");

                        // List in DataTable umwandeln
                        var table = new DataTable(typeof(StammKost1).Name);
                        // The property order from reflection decides only the DataTable column
                        // order. The mappings above go by name, so that order does not have to
                        // match the target table.
                        PropertyInfo[] infos = (typeof(StammKost1).GetProperties(BindingFlags.Instance | BindingFlags.Public));

                        foreach (PropertyInfo info in infos)
                        {
                            table.Columns.Add(info.Name);
                        }

                        // Each item is cast to StammKost1, so a list mixing record types fails
                        // with InvalidCastException before anything is written.
                        foreach (StammKost1 t in list)
                        {

                            object[] values = new object[infos.Length];


                            for (var i = 0; i < infos.Length; i++)
                            {
                                values[i] = infos[i].GetValue(t, null);
                            }

                            table.Rows.Add(values);
                        }

                        // Liste clearen
                        list.Clear();

                        // Liste schreiben
                        WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                        // table clearen
                        table.Clear();
                        table.Dispose();
                    }
                }

            }
            catch (Exception e)
            {
                // Fehler bei ausführbaren Dateien in ein Fenster anzeigen
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(e.Message, "Insert_StammKost1", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                };

                // Not rethrown; the method returns false, and the finally block still empties the
                // list.
                ErrorLogger.Log("Fehler: ", e);
                return false;
            }
            finally
            {
                // Clear List 
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Copies StammKost2 records with the same column set as Insert_StammKost1 and the same
        /// error handling. The target table is chosen by tabellenname alone, and list ends empty on
        /// every path.
        /// </summary>
        internal bool Insert_StammKost2(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection Verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool Rueckgabe))
                {

                    if (Rueckgabe == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // SqlBulkCopy Initialisieren
                    using (var Copy = new SqlBulkCopy(Verbindung))
                    {

                        // Tabelle angeben
                        Copy.DestinationTableName = tabellenname;

                        // Timeout festlegen
                        Copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Spaltenübereinstimmung aktivieren

                        Copy.ColumnMappings.Add("Abgerechnet", "Abgerechnet");
                        // Identical to the mapping list in Insert_StammKost1. Each name must also
                        // be a public property of StammKost2.
                        Copy.ColumnMappings.Add("AbgerechnetDatum", "AbgerechnetDatum");
                        Copy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        Copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        Copy.ColumnMappings.Add("KostId", "KostId");
                        Copy.ColumnMappings.Add("Leitkostenstelle", "Leitkostenstelle");
                        Copy.ColumnMappings.Add("Kurzbezeichnung", "Kurzbezeichnung");
                        Copy.ColumnMappings.Add("Mandant", "Mandant");
                        Copy.ColumnMappings.Add("MandantId", "MandantId");
                        Copy.ColumnMappings.Add("Notiz", "Notiz");
                        Copy.ColumnMappings.Add("Nummer", "Nummer");
                        Copy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        Copy.ColumnMappings.Add("Nr_Kurzbezeichnung", "Nr_Kurzbezeichnung");
                        Copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        Copy.ColumnMappings.Add("Startdatum", "Startdatum");
                        Copy.ColumnMappings.Add("Typ", "Typ");
                        Copy.ColumnMappings.Add("Verantwortlich", "Verantwortlich");
                        Copy.ColumnMappings.Add("Vortrag", "Vortrag");


                        // List in DataTable umwandeln
                        var table = new DataTable(typeof(StammKost2).Name);
                        PropertyInfo[] infos = (typeof(StammKost2).GetProperties(BindingFlags.Instance | BindingFlags.Public));

                        foreach (PropertyInfo info in infos)
                        {
                            table.Columns.Add(info.Name);
                        }

                        // The cast works as in the other methods. The whole list is turned into
                        // one DataTable and sent in a single call, with no batching.
                        foreach (StammKost2 t in list)
                        {

                            object[] values = new object[infos.Length];


                            for (var i = 0; i < infos.Length; i++)
                            {
                                values[i] = infos[i].GetValue(t, null);
                            }

                            table.Rows.Add(values);
                        }

                        // Liste clearen
                        list.Clear();

                        // Liste schreiben
                        WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                        // table clearen
                        table.Clear();
                    }
                }

            }
            catch (Exception e)
            {
                // Fehler bei ausführbaren Dateien in ein Fenster anzeigen
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(e.Message, "Insert_StammKost2", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                };

                // Not rethrown; the method returns false, and the finally block still empties the
                // list.
                ErrorLogger.Log("Fehler: ", e);
                return false;
            }
            finally
            {
                // Clear List 
                list.Clear();
            }
            // By the time this line runs, the finally block has already emptied list.
            return true;
        }

        /// <summary>
        /// Copies SteuerSL records, but first checks whether the target table already holds rows
        /// with the OrgIdName and KontenRahmen of the first SteuerSL item. If it does, nothing is
        /// written and the method still returns true, so true means either written or already
        /// present. list is emptied in every case, and any exception, in the check or in the write,
        /// gives false.
        /// </summary>
        internal bool Insert_SteuerSL(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection Verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool Rueckgabe))
                {

                    if (Rueckgabe == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // Hier prüfen wir, ob die Daten bereits in der Datenbank vorhanden sind
                    string OrgIdName = null;
                    string KontenRahmen = null;

                    // Wir nehmen den ersten vorhandenen Eintrag vom Typ SteuerSL, um OrgIdName und KontenRahmen zu holen
                    foreach (var item in list)
                    {
                        // The type pattern passes over items of other types during this search,
                        // unlike the cast in the copy loop below, which throws on them. Only the
                        // first SteuerSL is read, so a list holding several OrgIdName and
                        // KontenRahmen pairs is skipped or written as a whole on the strength of
                        // the first pair alone.
                        if (item is SteuerSL steuerItem)
                        {
                            OrgIdName = steuerItem.OrgIdName;
                            // KontenRahmen is compared as text: its ToString result is what the
                            // query parameter receives.
                            KontenRahmen = steuerItem.KontenRahmen.ToString();
                            break; // Wir haben die Werte, wir können rausspringen
                        }
                    }

                    // If either value is null or empty, no check is made and the list is copied
                    // regardless. An empty list also takes this path and passes a table with no
                    // rows to the write.
                    if (!string.IsNullOrEmpty(OrgIdName) && !string.IsNullOrEmpty(KontenRahmen))
                    {
                        // SQL abfrage für die Abfrage, um zu prüfen, ob OrgIdName und KontenRahmen bereits in der Datenbank vorhanden sind
                        string checkQuery = $"SELECT COUNT(*) FROM {tabellenname} WHERE OrgIdName = @OrgIdName AND KontenRahmen = @KontenRahmen";

                        // The table name is placed into the SQL text, because SQL Server does not
                        // accept table names as parameters, while the two values go in as
                        // parameters. The command runs on the same connection the bulk copy uses
                        // afterwards.
                        using (SqlCommand cmd = new SqlCommand(checkQuery, Verbindung))
                        {
                            // Parameter definieren
                            cmd.Parameters.AddWithValue("@OrgIdName", OrgIdName);
                            // AddWithValue infers the parameter type from the string values, so
                            // both are sent as nvarchar.
                            cmd.Parameters.AddWithValue("@KontenRahmen", KontenRahmen);

                            // COUNT(*) returns an int, so the direct cast holds. A missing table
                            // or column throws here, and the method returns false from the catch.
                            int result = (int)cmd.ExecuteScalar();

                            // Example: if the table already holds two rows with the first item's
                            // OrgIdName and KontenRahmen, result is 2. The method returns true at
                            // once, and the finally block discards the whole list unwritten.
                            if (result > 0)
                            {
                                // Wenn der Eintrag bereits vorhanden ist, brechen wir ab
                                return true;
                            }
                        }
                    }

                    // SqlBulkCopy Initialisieren
                    using (var Copy = new SqlBulkCopy(Verbindung))
                    {

                        // Tabelle angeben
                        Copy.DestinationTableName = tabellenname;

                        // Timeout festlegen
                        Copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Spaltenübereinstimmung aktivieren

                        Copy.ColumnMappings.Add("OrgId", "OrgId");
                        // OrgIdName and KontenRahmen must stay among the mapped columns. Otherwise
                        // the rows written now would lack the values the check above looks for,
                        // and a later call with the same pair would write them again.
                        Copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        Copy.ColumnMappings.Add("SslId", "SslId");
                        Copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        Copy.ColumnMappings.Add("KontenRahmen", "KontenRahmen");
                        Copy.ColumnMappings.Add("Nummer", "Nummer");
                        Copy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        Copy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        Copy.ColumnMappings.Add("Art", "Art");
                        Copy.ColumnMappings.Add("Prozentsatz", "Prozentsatz");
                        Copy.ColumnMappings.Add("Rechenformel", "Rechenformel");
                        Copy.ColumnMappings.Add("KontoAusbuchung", "KontoAusbuchung");
                        Copy.ColumnMappings.Add("KontoErwerbST", "KontoErwerbST");
                        Copy.ColumnMappings.Add("KontoNichtFaellig", "KontoNichtFaellig");
                        Copy.ColumnMappings.Add("KontoSkonto", "KontoSkonto");
                        Copy.ColumnMappings.Add("KontoSteuer", "KontoSteuer");
                        Copy.ColumnMappings.Add("UStVAKeZi", "UStVAKeZi");
                        Copy.ColumnMappings.Add("UStJEKeZi", "UStJEKeZi");


                        // List in DataTable umwandeln
                        var table = new DataTable(typeof(SteuerSL).Name);
                        PropertyInfo[] infos = (typeof(SteuerSL).GetProperties(BindingFlags.Instance | BindingFlags.Public));

                        foreach (PropertyInfo info in infos)
                        {
                            table.Columns.Add(info.Name);
                        }

                        // Every item must be a SteuerSL here. Another type throws
                        // InvalidCastException, even though the search above passed over it.
                        foreach (SteuerSL t in list)
                        {

                            object[] values = new object[infos.Length];


                            for (int i = 0; i < infos.Length; i++)
                            {
                                values[i] = infos[i].GetValue(t, null);
                            }

                            table.Rows.Add(values);
                        }

                        // Liste clearen
                        list.Clear();

                        // Liste schreiben
                        WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                        // table clearen
                        table.Clear();
                        table.Dispose();
                    }
                }

            }
            catch (Exception e)
            {
                // Fehler bei ausführbaren Dateien in ein Fenster anzeigen
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(e.Message, "Insert_SteuerSL", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                };

                // Not rethrown; a failed duplicate check or write returns false.
                ErrorLogger.Log("Fehler: ", e);
                return false;
            }
            finally
            {
                // Clear List 
                list.Clear();
            }
            return true;
        }

        #endregion

        #region OffenePosten

        /// <summary>
        /// Copies OffenePostenDebitoren records in batches instead of one table. Rows are collected
        /// until BulkInsertBatchSize is reached, then sent, and the table is refilled; a last call
        /// sends the rest. When BulkInsertBatchSize is positive, the DataTable never holds more
        /// than that many rows. list ends empty on every path, and a failure at any point returns
        /// false.
        /// </summary>
        internal bool Insert_OffenePostenDebitoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection Verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool Rueckgabe))
                {

                    if (Rueckgabe == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // SqlBulkCopy Initialisieren
                    using (var Copy = new SqlBulkCopy(Verbindung))
                    {

                        // Tabelle angeben
                        Copy.DestinationTableName = tabellenname;

                        // Timeout festlegen
                        Copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Spaltenübereinstimmung aktivieren

                        Copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        // This mapping list is the same as in Insert_OffenePostenKreditoren. Each
                        // name must be a public property of OffenePostenDebitoren and a column of
                        // the target table.
                        Copy.ColumnMappings.Add("MandantId", "MandantId");
                        Copy.ColumnMappings.Add("WjId", "WjId");
                        Copy.ColumnMappings.Add("Mandant", "Mandant");
                        Copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        Copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        Copy.ColumnMappings.Add("KONTO", "KONTO");
                        Copy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        Copy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        Copy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                        // BELEGDATUM and its Jahr, Monat and Tag parts are separate properties and
                        // columns. Nothing here derives the parts; they are copied as the record
                        // holds them.
                        Copy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                        Copy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                        Copy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                        Copy.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                        Copy.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");
                        Copy.ColumnMappings.Add("NETTODATUM", "NETTODATUM");
                        Copy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                        Copy.ColumnMappings.Add("BETRAG", "BETRAG");
                        Copy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        Copy.ColumnMappings.Add("KOST1", "KOST1");
                        Copy.ColumnMappings.Add("KOST2", "KOST2");
                        Copy.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                        Copy.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                        Copy.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                        Copy.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                        Copy.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                        Copy.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");
                        Copy.ColumnMappings.Add("STEUERART", "STEUERART");
                        Copy.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");
                        Copy.ColumnMappings.Add("WHRGID", "WHRGID");
                        Copy.ColumnMappings.Add("WKURS", "WKURS");
                        Copy.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                        Copy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        Copy.ColumnMappings.Add("VERMERK", "VERMERK");
                        Copy.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                        Copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");


                        // List in DataTable umwandeln
                        var table = new DataTable(typeof(OffenePostenDebitoren).Name);
                        PropertyInfo[] infos = (typeof(OffenePostenDebitoren).GetProperties(BindingFlags.Instance | BindingFlags.Public));

                        foreach (PropertyInfo info in infos)
                        {
                            table.Columns.Add(info.Name);
                        }

                        long I = 0;

                        // Each item is cast to OffenePostenDebitoren. Another type throws
                        // InvalidCastException, which ends the loop and returns false.
                        foreach (OffenePostenDebitoren t in list)
                        {

                            object[] values = new object[infos.Length];


                            for (int i = 0; i < infos.Length; i++)
                            {
                                values[i] = infos[i].GetValue(t, null);
                            }

                            table.Rows.Add(values);

                            I += 1;

                            if (I == BulkInsertBatchSize)
                            {
                                // Liste schreiben
                                WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                                // Counter clearen
                                table.Clear();
                                I = 0;
                            }

                        }

                        // Liste clearen
                        list.Clear();

                        // Letzte Liste schreiben
                        WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                        // table clearen
                        table.Clear();
                        table.Dispose();
                    }
                }

            }
            catch (Exception e)
            {
                // Fehler bei ausführbaren Dateien in ein Fenster anzeigen
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(e.Message, "Insert_OffenePostenDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                };

                // The exception is not rethrown: the method returns false, and the finally block
                // still empties the list. Batches sent before the error are not undone by this
                // code.
                ErrorLogger.Log("Fehler: ", e);
                return false;
            }
            finally
            {
                // Clear List 
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Same batched flow as Insert_OffenePostenDebitoren, with the same mapping list, for
        /// OffenePostenKreditoren records. The two methods differ only in the record type used for
        /// the columns and the cast.
        /// </summary>
        internal bool Insert_OffenePostenKreditoren(List<IDataItem> list, string tabellenname)
        {
            try
            {

                using (SqlConnection Verbindung = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool Rueckgabe))
                {

                    if (Rueckgabe == false)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // SqlBulkCopy Initialisieren
                    using (var Copy = new SqlBulkCopy(Verbindung))
                    {

                        // Tabelle angeben
                        Copy.DestinationTableName = tabellenname;

                        // Timeout festlegen
                        Copy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Spaltenübereinstimmung aktivieren

                        Copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        // Identical mapping list to Insert_OffenePostenDebitoren. Each name must
                        // also exist as a public property of OffenePostenKreditoren.
                        Copy.ColumnMappings.Add("MandantId", "MandantId");
                        Copy.ColumnMappings.Add("WjId", "WjId");
                        Copy.ColumnMappings.Add("Mandant", "Mandant");
                        Copy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        Copy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        Copy.ColumnMappings.Add("KONTO", "KONTO");
                        Copy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        Copy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        Copy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                        Copy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                        Copy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                        Copy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                        Copy.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                        Copy.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");
                        Copy.ColumnMappings.Add("NETTODATUM", "NETTODATUM");
                        Copy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                        Copy.ColumnMappings.Add("BETRAG", "BETRAG");
                        Copy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        Copy.ColumnMappings.Add("KOST1", "KOST1");
                        Copy.ColumnMappings.Add("KOST2", "KOST2");
                        Copy.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                        Copy.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                        Copy.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                        Copy.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                        Copy.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                        Copy.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");
                        Copy.ColumnMappings.Add("STEUERART", "STEUERART");
                        Copy.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");
                        Copy.ColumnMappings.Add("WHRGID", "WHRGID");
                        Copy.ColumnMappings.Add("WKURS", "WKURS");
                        Copy.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                        Copy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        Copy.ColumnMappings.Add("VERMERK", "VERMERK");
                        Copy.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                        Copy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");


                        // List in DataTable umwandeln
                        var table = new DataTable(typeof(OffenePostenKreditoren).Name);
                        PropertyInfo[] infos = (typeof(OffenePostenKreditoren).GetProperties(BindingFlags.Instance | BindingFlags.Public));

                        foreach (PropertyInfo info in infos)
                        {
                            table.Columns.Add(info.Name);
                        }

                        long I = 0;

                        // Each item is cast to OffenePostenKreditoren. A record of another type
                        // throws, and the method returns false from the catch.
                        foreach (OffenePostenKreditoren t in list)
                        {

                            object[] values = new object[infos.Length];


                            for (int i = 0; i < infos.Length; i++)
                            {
                                values[i] = infos[i].GetValue(t, null);
                            }

                            table.Rows.Add(values);

                            I += 1;

                            // Same equality test as in the Debitoren method. With
                            // BulkInsertBatchSize 500 and 1200 records, writes follow records 500
                            // and 1000, and the final call sends 200.
                            if (I == BulkInsertBatchSize)
                            {
                                // Liste schreiben
                                WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                                // Counter clearen
                                table.Clear();
                                I = 0;
                            }

                        }

                        // Liste clearen
                        list.Clear();

                        // Letzte Liste schreiben
                        WriteToServerWithStringLengthHandling(Verbindung, Copy, table);

                        // table clearen
                        table.Clear();
                        table.Dispose();
                    }
                }

            }
            catch (Exception e)
            {
                // Fehler bei ausführbaren Dateien in ein Fenster anzeigen
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(e.Message, "Insert_OffenePostenKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                };

                // The error is logged and reported as false. The finally block clears list either
                // way.
                ErrorLogger.Log("Fehler: ", e);
                return false;
            }
            finally
            {
                // Clear List 
                list.Clear();
            }
            return true;
        }

        #endregion

    }
}
