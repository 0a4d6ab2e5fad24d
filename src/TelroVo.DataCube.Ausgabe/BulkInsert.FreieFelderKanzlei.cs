/*
 * Copies lists of exported data items into SQL Server tables with SqlBulkCopy, using one method
 * per item type. Each method opens its own connection and turns the public instance properties of
 * the item type into the columns of a DataTable. It then fills one row per list item by reflection
 * and writes the table to the caller's destination table through explicit name mappings. The two
 * FreieFelder methods send all rows in one write, while the Kanzlei methods flush every 50000 rows
 * and then send the rest. Every method empties the caller's list and disposes its connection on
 * return, and shows exceptions from opening, filling or writing in a message box instead of
 * throwing them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using WkD = TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
  {
  public partial class BulkInsert
    {
    /// <summary>
    /// Bulk-inserts FreieFelderMandant items into the table named by tabellenname; every element of
    /// list must be a FreieFelderMandant.
    /// </summary>
    internal void Insert_FreieFelderMandant(List<WkD.IDataItem> list, string tabellenname)
      {
      // Server, Dbo, User and Password are concatenated into a SQL Server login string. The
      // constructor sits outside the try block, so a malformed string throws to the caller instead
      // of reaching the message box.
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        // A newly constructed connection is always Closed, so this opens it; an unreachable server
        // throws here and lands in the catch below.
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // A timeout of 0 lets a write run without a time limit, which matters for large tables.
          bulkcopy.BulkCopyTimeout = 0;

          // Each mapping pairs a DataTable column, named after a property, with a destination
          // column of the same name. Properties without a mapping are not sent. A source name that
          // matches no property makes WriteToServer throw.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkcopy.ColumnMappings.Add("ID", "ID");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkcopy.ColumnMappings.Add("FF", "FF");
          bulkcopy.ColumnMappings.Add("Wert", "Wert");

          // The DataTable name is only a label; the target table comes from DestinationTableName.
          DataTable tabelle = new DataTable(typeof(WkD.FreieFelderMandant).Name);

          // The same properties array later orders the row values, so columns and values line up
          // no matter in which order reflection returns the properties.
          PropertyInfo[] properties = typeof(WkD.FreieFelderMandant).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            // Columns.Add with only a name creates string-typed columns, so every value is held as
            // text and SQL Server converts it to the destination column type on insert.
            tabelle.Columns.Add(prop.Name);
            }

          // The typed loop variable casts each IDataItem. An element of another type throws
          // InvalidCastException, the catch shows it, and no rows are written.
          foreach (WkD.FreieFelderMandant item in list)
            {
            // values[i] belongs to column i because both come from properties[i].
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            }
          // Once the rows are in the table, the item list is no longer needed, so it is emptied
          // before the write.
          list.Clear();

          // All rows go to the server in a single write; with an empty list, an empty table is
          // sent and nothing is inserted.
          bulkcopy.WriteToServer(tabelle);
          // The DataTable is a local that is only used here, so clearing and disposing it releases
          // the row data once the write has succeeded.
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // The exception is only displayed, with the method name as caption, and is not rethrown,
        // so the caller cannot tell success from failure.
        MessageBox.Show(ex.Message, "Insert_FreieFelderMandant", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // Clearing again here empties the list on the failure paths too; after a successful run it
        // is already empty.
        list.Clear();
        // Disposing the connection closes it; the bulk copy object was already disposed by its
        // using block.
        con.Dispose();
        }
      }

    /// <summary>
    /// Bulk-inserts FreiefelderStamm items the same way as Insert_FreieFelderMandant; every element
    /// of list must be a FreiefelderStamm.
    /// </summary>
    internal void Insert_FreieFelderStamm(List<WkD.IDataItem> list, string tabellenname)
      {
      // The connection is built from the same four members as in the other methods and is opened
      // fresh for this call.
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // 0 removes the time limit on the write.
          bulkcopy.BulkCopyTimeout = 0;

          // Only these five columns are sent. Each source name must equal a FreiefelderStamm
          // property, or WriteToServer throws.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("ID", "ID");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("FF", "FF");

          DataTable tabelle = new DataTable(typeof(WkD.FreiefelderStamm).Name);

          // Property order fixes both the column order and the value order below.
          PropertyInfo[] properties = typeof(WkD.FreiefelderStamm).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            // The columns are string-typed, so values reach the server as text.
            tabelle.Columns.Add(prop.Name);
            }

          // An element of another type fails the cast, and the whole insert is abandoned through
          // the catch.
          foreach (WkD.FreiefelderStamm item in list)
            {
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            }
          // The list is emptied before the write because the table now holds the row values.
          list.Clear();

          // A single write sends every row; this method does not split into batches.
          bulkcopy.WriteToServer(tabelle);
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // Failures are reported only by this dialog.
        MessageBox.Show(ex.Message, "Insert_FreieFelderStamm", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // This guarantees an empty list on return, whether the insert succeeded or not.
        list.Clear();
        con.Dispose();
        }
      }

    /// <summary>
    /// Bulk-inserts KanzleiLeistungen items in chunks of at most 50000 rows; every element of list
    /// must be a KanzleiLeistungen.
    /// </summary>
    internal void Insert_KanzLeistungen(List<WkD.IDataItem> list, string tabellenname)
      {
      // Each call opens its own connection, so calls do not share connection state.
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // 0 lets long batch writes run without a timeout.
          bulkcopy.BulkCopyTimeout = 0;

          // Each mapping source must equal a KanzleiLeistungen property name; properties without a
          // mapping are not sent.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkcopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
          bulkcopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
          bulkcopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkcopy.ColumnMappings.Add("Name1", "Name1");
          bulkcopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
          bulkcopy.ColumnMappings.Add("MitarbeiterNr", "MitarbeiterNr");
          bulkcopy.ColumnMappings.Add("MitarbeiterId", "MitarbeiterId");
          bulkcopy.ColumnMappings.Add("MitarbeiterName", "MitarbeiterName");
          bulkcopy.ColumnMappings.Add("MitarbeiterNachname", "MitarbeiterNachname");
          bulkcopy.ColumnMappings.Add("MitarbeiterVorname", "MitarbeiterVorname");
          bulkcopy.ColumnMappings.Add("Nr_MitarbeiterNachname", "Nr_MitarbeiterNachname");
          bulkcopy.ColumnMappings.Add("Auftrag", "Auftrag");
          bulkcopy.ColumnMappings.Add("Auftragsbezeichnung", "Auftragsbezeichnung");
          bulkcopy.ColumnMappings.Add("Nr_Auftragsbezeichnung", "Nr_Auftragsbezeichnung");
          bulkcopy.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
          bulkcopy.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
          bulkcopy.ColumnMappings.Add("Nr_Taetigkeitsbezeichnung", "Nr_Taetigkeitsbezeichnung");
          bulkcopy.ColumnMappings.Add("LfdNr", "LfdNr");
          bulkcopy.ColumnMappings.Add("Art", "Art");
          bulkcopy.ColumnMappings.Add("Status", "Status");
          bulkcopy.ColumnMappings.Add("LeDatum", "LeDatum");
          bulkcopy.ColumnMappings.Add("LeDatum_Jahr", "LeDatum_Jahr");
          bulkcopy.ColumnMappings.Add("LeDatum_Monat", "LeDatum_Monat");
          bulkcopy.ColumnMappings.Add("LeDatum_Tag", "LeDatum_Tag");
          bulkcopy.ColumnMappings.Add("Fakturierzeitraum", "Fakturierzeitraum");
          bulkcopy.ColumnMappings.Add("FakturierzeitraumPeriode", "FakturierzeitraumPeriode");
          bulkcopy.ColumnMappings.Add("FakturierzeitraumJahr", "FakturierzeitraumJahr");
          bulkcopy.ColumnMappings.Add("Vorgangszeitraum", "Vorgangszeitraum");
          bulkcopy.ColumnMappings.Add("VorgangszeitraumPeriode", "VorgangszeitraumPeriode");
          bulkcopy.ColumnMappings.Add("VorgangszeitraumJahr", "VorgangszeitraumJahr");
          bulkcopy.ColumnMappings.Add("Stunden", "Stunden");
          bulkcopy.ColumnMappings.Add("KostenIntern", "KostenIntern");
          bulkcopy.ColumnMappings.Add("KostenExtern", "KostenExtern");
          bulkcopy.ColumnMappings.Add("Kost1", "Kost1");
          bulkcopy.ColumnMappings.Add("Kost1Bezeichnung", "Kost1Bezeichnung");
          bulkcopy.ColumnMappings.Add("UnterTaetigkeit", "UnterTaetigkeit");
          bulkcopy.ColumnMappings.Add("UnterTaetigkeitsBezeichnung", "UnterTaetigkeitsBezeichnung");
          bulkcopy.ColumnMappings.Add("HauptansprechpartnerNummer", "HauptansprechpartnerNummer");
          bulkcopy.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
          bulkcopy.ColumnMappings.Add("ZustApNummer", "ZustApNummer");
          bulkcopy.ColumnMappings.Add("ZustAp", "ZustAp");
          bulkcopy.ColumnMappings.Add("LeVon", "LeVon");
          bulkcopy.ColumnMappings.Add("LeBis", "LeBis");
          bulkcopy.ColumnMappings.Add("RechNummer", "RechNummer");
          bulkcopy.ColumnMappings.Add("RechDatum", "RechDatum");
          bulkcopy.ColumnMappings.Add("JahrRgDatum", "JahrRgDatum");

          DataTable tabelle = new DataTable(typeof(WkD.KanzleiLeistungen).Name);

          // The column order and value order both follow this one array.
          PropertyInfo[] properties = typeof(WkD.KanzleiLeistungen).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            // The columns are untyped, that is string, so dates and amounts travel as text and are
            // converted by SQL Server.
            tabelle.Columns.Add(prop.Name);
            }

          // werte counts the rows currently held in the DataTable, not the total processed.
          long werte = 0;
          // The cast to KanzleiLeistungen throws for any foreign element, which stops the loop and
          // skips all remaining writes.
          foreach (WkD.KanzleiLeistungen item in list)
            {
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            werte++;
            // When the table reaches 50000 rows, it is written and cleared so memory holds at most
            // one chunk. For example, 120000 items give writes of 50000 and 50000 here and then
            // 20000 after the loop.
            if (werte == 50000)
              {
              // No transaction is passed to SqlBulkCopy, so rows from a finished flush stay in the
              // destination even if a later write fails.
              bulkcopy.WriteToServer(tabelle);
              tabelle.Clear();
              werte = 0;
              }
            }
          // The list is emptied once all items have been copied into rows or already sent.
          list.Clear();

          // This sends the rows left after the last full chunk. If the count is an exact multiple
          // of 50000, or the list is empty, the table is empty here and no rows are added.
          bulkcopy.WriteToServer(tabelle);
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // The dialog is the only sign of failure; earlier flushed chunks are not rolled back.
        MessageBox.Show(ex.Message, "Insert_KanzLeistungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // The list is always empty on return.
        list.Clear();
        // Closes the connection opened at the start of the call.
        con.Dispose();
        }
      }

    /// <summary>
    /// Bulk-inserts KanzleiMitarbeiter items with the same 50000-row chunking as
    /// Insert_KanzLeistungen.
    /// </summary>
    internal void Insert_KanzMitarbeiter(List<WkD.IDataItem> list, string tabellenname)
      {
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // 0 means no timeout for each chunk write.
          bulkcopy.BulkCopyTimeout = 0;

          // The mapping sources must match KanzleiMitarbeiter property names exactly, or the write
          // throws.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
          bulkcopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
          bulkcopy.ColumnMappings.Add("MitarbeiterId", "MitarbeiterId");
          bulkcopy.ColumnMappings.Add("MitarbeiterNr", "MitarbeiterNr");
          bulkcopy.ColumnMappings.Add("BBSUser", "BBSUser");
          bulkcopy.ColumnMappings.Add("Eintritt", "Eintritt");
          bulkcopy.ColumnMappings.Add("Austritt", "Austritt");
          bulkcopy.ColumnMappings.Add("Nachname", "Nachname");
          bulkcopy.ColumnMappings.Add("Vorname", "Vorname");
          bulkcopy.ColumnMappings.Add("KurzBezeichnung", "KurzBezeichnung");
          bulkcopy.ColumnMappings.Add("Standort", "Standort");
          bulkcopy.ColumnMappings.Add("Team", "Team");
          bulkcopy.ColumnMappings.Add("Kostenstelle", "Kostenstelle");
          bulkcopy.ColumnMappings.Add("StundensatzIntern", "StundensatzIntern");
          bulkcopy.ColumnMappings.Add("StundensatzExtern", "StundensatzExtern");

          DataTable tabelle = new DataTable(typeof(WkD.KanzleiMitarbeiter).Name);

          // One properties array drives both the columns and the row values, keeping them aligned.
          PropertyInfo[] properties = typeof(WkD.KanzleiMitarbeiter).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            tabelle.Columns.Add(prop.Name);
            }

          // Rows currently buffered in the table; reset after each flush.
          long werte = 0;
          foreach (WkD.KanzleiMitarbeiter item in list)
            {
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            werte++;
            // For example, 50001 items give one write of 50000 here and one of 1 after the loop.
            if (werte == 50000)
              {
              // Chunks written here persist even if a later chunk fails.
              bulkcopy.WriteToServer(tabelle);
              tabelle.Clear();
              werte = 0;
              }
            }
          list.Clear();

          // Writes the remainder; with exactly 50000 items, this sends an empty table.
          bulkcopy.WriteToServer(tabelle);
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // Errors are shown and swallowed, so the caller continues as if the insert had finished.
        MessageBox.Show(ex.Message, "Insert_KanzMitarbeiter", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // The caller's list is emptied even when the insert fails partway.
        list.Clear();
        con.Dispose();
        }
      }

    /// <summary>
    /// Bulk-inserts KanzleiRab items in 50000-row chunks; every element of list must be a
    /// KanzleiRab.
    /// </summary>
    internal void Insert_KanzRechnungsausgangsbuch(List<WkD.IDataItem> list, string tabellenname)
      {
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // 0 removes the timeout on each write.
          bulkcopy.BulkCopyTimeout = 0;

          // Source names refer to KanzleiRab property names, and the destination names are the
          // same.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkcopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
          bulkcopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
          bulkcopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkcopy.ColumnMappings.Add("Name1", "Name1");
          bulkcopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
          bulkcopy.ColumnMappings.Add("DebitorFibu", "DebitorFibu");
          bulkcopy.ColumnMappings.Add("RgNr", "RgNr");
          bulkcopy.ColumnMappings.Add("RgDatum", "RgDatum");
          bulkcopy.ColumnMappings.Add("FkRgDatum", "FkRgDatum");
          bulkcopy.ColumnMappings.Add("RgDatum_Jahr", "RgDatum_Jahr");
          bulkcopy.ColumnMappings.Add("RgDatum_Monat", "RgDatum_Monat");
          bulkcopy.ColumnMappings.Add("RgDatum_Tag", "RgDatum_Tag");
          bulkcopy.ColumnMappings.Add("Netto", "Netto");
          bulkcopy.ColumnMappings.Add("Steuer", "Steuer");
          bulkcopy.ColumnMappings.Add("Brutto", "Brutto");
          bulkcopy.ColumnMappings.Add("Postpauschale", "Postpauschale");
          bulkcopy.ColumnMappings.Add("Status", "Status");
          bulkcopy.ColumnMappings.Add("Versandweg", "Versandweg");

          DataTable tabelle = new DataTable(typeof(WkD.KanzleiRab).Name);

          // Shared by the column and value loops, so column i always receives property i.
          PropertyInfo[] properties = typeof(WkD.KanzleiRab).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            tabelle.Columns.Add(prop.Name);
            }

          // Counts buffered rows toward the 50000-row flush.
          long werte = 0;

          // Any element that is not a KanzleiRab ends the loop with InvalidCastException.
          foreach (WkD.KanzleiRab item in list)
            {
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            werte++;
            // For example, 100000 items flush twice here and leave nothing for the final write.
            if (werte == 50000)
              {
              bulkcopy.WriteToServer(tabelle);
              tabelle.Clear();
              werte = 0;
              }
            }
          // All items are now in the table or already on the server, so the list is released.
          list.Clear();

          // This sends the final partial chunk.
          bulkcopy.WriteToServer(tabelle);
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // The dialog caption names this method, so messages show which insert failed.
        MessageBox.Show(ex.Message, "Insert_KanzRechnungsausgangsbuch", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // The list is guaranteed empty on return.
        list.Clear();
        con.Dispose();
        }
      }

    /// <summary>
    /// Bulk-inserts KanzleiRechPos items in 50000-row chunks; every element of list must be a
    /// KanzleiRechPos.
    /// </summary>
    internal void Insert_KanzRechnungspositionen(List<WkD.IDataItem> list, string tabellenname)
      {
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // 0 lets each write run without a time limit.
          bulkcopy.BulkCopyTimeout = 0;

          // This is the longest mapping list here. A renamed KanzleiRechPos property breaks the
          // write until its mapping is changed to match.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkcopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
          bulkcopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
          bulkcopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkcopy.ColumnMappings.Add("Name1", "Name1");
          bulkcopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
          bulkcopy.ColumnMappings.Add("Auftrag", "Auftrag");
          bulkcopy.ColumnMappings.Add("Auftragsbezeichnung", "Auftragsbezeichnung");
          bulkcopy.ColumnMappings.Add("Nr_Auftragsbezeichnung", "Nr_Auftragsbezeichnung");
          bulkcopy.ColumnMappings.Add("LfdNr", "LfdNr");
          bulkcopy.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
          bulkcopy.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
          bulkcopy.ColumnMappings.Add("Nr_Taetigkeitsbezeichnung", "Nr_Taetigkeitsbezeichnung");
          // The name includes a non-ASCII letter, and it must match the property name and
          // destination column character for character.
          bulkcopy.ColumnMappings.Add("Priorität", "Priorität");
          bulkcopy.ColumnMappings.Add("Art", "Art");
          bulkcopy.ColumnMappings.Add("Status", "Status");
          bulkcopy.ColumnMappings.Add("RgNr", "RgNr");
          bulkcopy.ColumnMappings.Add("RgDatum", "RgDatum");
          bulkcopy.ColumnMappings.Add("FkRgDatum", "FkRgDatum");
          bulkcopy.ColumnMappings.Add("RgDatum_Jahr", "RgDatum_Jahr");
          bulkcopy.ColumnMappings.Add("RgDatum_Monat", "RgDatum_Monat");
          bulkcopy.ColumnMappings.Add("RgDatum_Tag", "RgDatum_Tag");
          bulkcopy.ColumnMappings.Add("Zeitraum", "Zeitraum");
          bulkcopy.ColumnMappings.Add("ZeitraumPeriode", "ZeitraumPeriode");
          bulkcopy.ColumnMappings.Add("ZeitraumJahr", "ZeitraumJahr");
          bulkcopy.ColumnMappings.Add("Gebuehr", "Gebuehr");
          bulkcopy.ColumnMappings.Add("USt", "USt");
          bulkcopy.ColumnMappings.Add("Standort", "Standort");
          bulkcopy.ColumnMappings.Add("GGW", "GGW");
          bulkcopy.ColumnMappings.Add("Zehntelsatz", "Zehntelsatz");
          bulkcopy.ColumnMappings.Add("Multiplikator", "Multiplikator");
          bulkcopy.ColumnMappings.Add("Stunden", "Stunden");
          bulkcopy.ColumnMappings.Add("Stundensatz", "Stundensatz");
          bulkcopy.ColumnMappings.Add("Stueckzahl", "Stueckzahl");
          bulkcopy.ColumnMappings.Add("Stueckpreis", "Stueckpreis");
          bulkcopy.ColumnMappings.Add("Festbetrag", "Festbetrag");
          bulkcopy.ColumnMappings.Add("Pauschale", "Pauschale");
          bulkcopy.ColumnMappings.Add("Postpauschale", "Postpauschale");
          bulkcopy.ColumnMappings.Add("Auslagen", "Auslagen");
          bulkcopy.ColumnMappings.Add("Reisekosten", "Reisekosten");
          bulkcopy.ColumnMappings.Add("VZintKosten", "VZintKosten");
          bulkcopy.ColumnMappings.Add("VZextKosten", "VZextKosten");
          bulkcopy.ColumnMappings.Add("Vorauszahlung", "Vorauszahlung");
          bulkcopy.ColumnMappings.Add("Erloesaufteilung", "Erloesaufteilung");
          bulkcopy.ColumnMappings.Add("LEStunden", "LEStunden");
          bulkcopy.ColumnMappings.Add("KostenIntern", "KostenIntern");
          bulkcopy.ColumnMappings.Add("KostenExtern", "KostenExtern");
          bulkcopy.ColumnMappings.Add("DB1", "DB1");
          bulkcopy.ColumnMappings.Add("DB2", "DB2");
          bulkcopy.ColumnMappings.Add("DB3", "DB3");
          bulkcopy.ColumnMappings.Add("DB4", "DB4");
          bulkcopy.ColumnMappings.Add("HauptansprechpartnerNummer", "HauptansprechpartnerNummer");
          bulkcopy.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
          bulkcopy.ColumnMappings.Add("ZustApNummer", "ZustApNummer");
          bulkcopy.ColumnMappings.Add("ZustAp", "ZustAp");
          bulkcopy.ColumnMappings.Add("VolleGebuehr", "VolleGebuehr");
          bulkcopy.ColumnMappings.Add("GebuehrabzglVZ", "GebuehrabzglVZ");
          bulkcopy.ColumnMappings.Add("UStLeistungsdatum", "UStLeistungsdatum");

          DataTable tabelle = new DataTable(typeof(WkD.KanzleiRechPos).Name);

          // Column and value order both come from this one array.
          PropertyInfo[] properties = typeof(WkD.KanzleiRechPos).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            tabelle.Columns.Add(prop.Name);
            }

          // The count of rows held in the table since the last flush.
          long werte = 0;

          foreach (WkD.KanzleiRechPos item in list)
            {
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            werte++;
            // For example, 75000 items write 50000 rows here and 25000 after the loop.
            if (werte == 50000)
              {
              // A failure in a later chunk leaves this chunk's rows in the table.
              bulkcopy.WriteToServer(tabelle);
              tabelle.Clear();
              werte = 0;
              }
            }
          list.Clear();

          // This writes whatever remains after the last full chunk.
          bulkcopy.WriteToServer(tabelle);
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // The error is only shown, not passed to the caller.
        MessageBox.Show(ex.Message, "Insert_KanzRechnungspositionen", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // This runs on every path, so the list is emptied whether or not the insert failed.
        list.Clear();
        con.Dispose();
        }
      }

    /// <summary>
    /// Bulk-inserts KanzleiVorgang items in 50000-row chunks; every element of list must be a
    /// KanzleiVorgang.
    /// </summary>
    internal void Insert_KanzVorgaenge(List<WkD.IDataItem> list, string tabellenname)
      {
      SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

      try
        {
        if (con.State != ConnectionState.Open)
          {
          con.Open();
          }

        using (SqlBulkCopy bulkcopy = new SqlBulkCopy(con))
          {
          bulkcopy.DestinationTableName = tabellenname;
          // 0 removes the timeout for each chunk.
          bulkcopy.BulkCopyTimeout = 0;

          // Apart from the MitarbeiterName entry, every source name is the same as its destination
          // name.
          bulkcopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkcopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkcopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkcopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkcopy.ColumnMappings.Add("KanzleiId", "KanzleiId");
          bulkcopy.ColumnMappings.Add("Kanzlei", "Kanzlei");
          bulkcopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkcopy.ColumnMappings.Add("KanzleiName", "KanzleiName");
          bulkcopy.ColumnMappings.Add("Name1", "Name1");
          bulkcopy.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
          // The MitarbeiterName property feeds a destination column named Mitarbeiter; this is the
          // only mapping here whose two names differ.
          bulkcopy.ColumnMappings.Add("MitarbeiterName", "Mitarbeiter");
          bulkcopy.ColumnMappings.Add("Bereich", "Bereich");
          bulkcopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
          bulkcopy.ColumnMappings.Add("Zeitraum", "Zeitraum");
          bulkcopy.ColumnMappings.Add("ZeitraumPeriode", "ZeitraumPeriode");
          bulkcopy.ColumnMappings.Add("ZeitraumJahr", "ZeitraumJahr");
          bulkcopy.ColumnMappings.Add("Vorgangsbeginn", "Vorgangsbeginn");
          bulkcopy.ColumnMappings.Add("Vorgangsende", "Vorgangsende");
          bulkcopy.ColumnMappings.Add("Status", "Status");
          bulkcopy.ColumnMappings.Add("StatusHauptvorgang", "StatusHauptvorgang");
          bulkcopy.ColumnMappings.Add("Ersteller", "Ersteller");
          bulkcopy.ColumnMappings.Add("Erstellungsuhrzeit", "Erstellungsuhrzeit");
          bulkcopy.ColumnMappings.Add("Erstellungsdatum", "Erstellungsdatum");
          bulkcopy.ColumnMappings.Add("Taetigkeit", "Taetigkeit");
          bulkcopy.ColumnMappings.Add("Taetigkeitsbezeichnung", "Taetigkeitsbezeichnung");
          bulkcopy.ColumnMappings.Add("Festschreibung", "Festschreibung");
          bulkcopy.ColumnMappings.Add("Arbeitsablauf", "Arbeitsablauf");
          bulkcopy.ColumnMappings.Add("Checkliste", "Checkliste");
          bulkcopy.ColumnMappings.Add("Iststunden", "Iststunden");
          bulkcopy.ColumnMappings.Add("Zeitaufteilung", "Zeitaufteilung");
          bulkcopy.ColumnMappings.Add("Planstunden", "Planstunden");
          bulkcopy.ColumnMappings.Add("erledigtProzentmanuell", "erledigtProzentmanuell");
          bulkcopy.ColumnMappings.Add("erledigtProzentautomatisch", "erledigtProzentautomatisch");
          bulkcopy.ColumnMappings.Add("erledigtam", "erledigtam");
          bulkcopy.ColumnMappings.Add("Team", "Team");
          bulkcopy.ColumnMappings.Add("Hauptansprechpartner", "Hauptansprechpartner");
          bulkcopy.ColumnMappings.Add("Standort", "Standort");

          DataTable tabelle = new DataTable(typeof(WkD.KanzleiVorgang).Name);

          // Reflection over KanzleiVorgang decides which columns the DataTable gets.
          PropertyInfo[] properties = typeof(WkD.KanzleiVorgang).GetProperties(BindingFlags.Public | BindingFlags.Instance);

          foreach (PropertyInfo prop in properties)
            {
            tabelle.Columns.Add(prop.Name);
            }

          // Reset to 0 after each flush of 50000 rows.
          long werte = 0;
          foreach (WkD.KanzleiVorgang item in list)
            {
            object[] values = new object[properties.Length];
            for (int i = 0; i < properties.Length; i++)
              {
              values[i] = properties[i].GetValue(item, null);
              }
            tabelle.Rows.Add(values);
            werte++;
            // For example, 60000 items write 50000 rows here and 10000 in the final write.
            if (werte == 50000)
              {
              bulkcopy.WriteToServer(tabelle);
              tabelle.Clear();
              werte = 0;
              }
            }
          // The items are no longer needed once copied into rows.
          list.Clear();

          // This sends the remaining rows; it sends an empty table when nothing is left.
          bulkcopy.WriteToServer(tabelle);
          tabelle.Clear();
          tabelle.Dispose();
          }
        }
      catch (Exception ex)
        {
        // The message box is the only report of failure; the method returns normally.
        MessageBox.Show(ex.Message, "Insert_KanzVorgaenge", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      finally
        {
        // The list and the connection are cleaned up on every path.
        list.Clear();
        con.Dispose();
        }
      }
    }
  }
