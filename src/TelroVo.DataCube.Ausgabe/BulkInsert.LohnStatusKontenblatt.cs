/*
 * Copies lists of LohnStatus, KontenblattDebitoren and KontenblattKreditoren records into SQL
 * Server tables with SqlBulkCopy, one method per record type. Each method opens its own connection
 * from the class's Server, Dbo, User and Password values. It maps source columns to destination
 * columns of the same name, builds a DataTable by reflecting over the record type's public
 * instance properties, and hands that table to WriteToServer. The two Kontenblatt methods flush
 * the table every 50000 rows, while the LohnStatus method sends all rows in one write. Errors
 * never reach the caller: each method catches them and shows a message box.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
{
  /// <summary>
  /// Klasse führt die Bulk Inserts für die einzelnen Tabellen durch
  /// </summary>
  /// 
  public partial class BulkInsert
  {
    #region Insert Verarbeitung

    /// <summary>
    /// Writes every LohnStatus item in the list to the table named by tabellenname with a single
    /// WriteToServer call, so the DataTable holds the whole list at once. The finally block clears
    /// the list, so it is empty when the method returns, whether the copy succeeded or failed. A
    /// failure shows only as a message box.
    /// </summary>
    internal void Insert_Lohn_LohnStatus(List<IDataItem> list, string tabellenname )
    {
      // The connection string is built by concatenating Server, Dbo, User and Password. The using
      // statement wraps the whole try/catch/finally, so the connection is disposed only after the
      // error box and the list clearing have run.
      using (SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password))

      try
      {
        // A SqlBulkCopy built on an existing SqlConnection needs that connection open before
        // WriteToServer. A newly constructed connection is closed, so this opens it.
        if( con.State != ConnectionState.Open )
        { con.Open();}

        // The bulk copy runs on the connection opened above with no external transaction, so each
        // WriteToServer call stands on its own.
        using (SqlBulkCopy bulkCopy = new SqlBulkCopy(con))
        {

          // Only tabellenname picks the target table. The DataTable's own name, set below, has no
          // effect on where the rows go.
          bulkCopy.DestinationTableName = tabellenname;
          // With this setting a very large list or a blocked target table holds this call, and
          // with it the caller, until the server finishes.
          bulkCopy.BulkCopyTimeout = 0;  // Disable timeout
          // Mappings pair source and destination columns of the same name. Each source name here
          // must exist as a public property of LohnStatus, because the DataTable columns are
          // created from those properties; if one is missing, WriteToServer throws. Properties
          // without a mapping are not copied.
          bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
          bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
          bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkCopy.ColumnMappings.Add("AbrMonat", "AbrMonat");
          bulkCopy.ColumnMappings.Add("AbrMonat_Year","AbrMonat_Year");
          bulkCopy.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");
          bulkCopy.ColumnMappings.Add("Aktion_Undefiniert", "Aktion_Undefiniert");
          bulkCopy.ColumnMappings.Add("Manuell", "Manuell");
          bulkCopy.ColumnMappings.Add("Abrechnung", "Abrechnung");
          bulkCopy.ColumnMappings.Add("ELO2", "ELO2");
          bulkCopy.ColumnMappings.Add("LStAnmeldung", "LStAnmeldung");
          bulkCopy.ColumnMappings.Add("LStBescheinigung", "LStBescheinigung");
          bulkCopy.ColumnMappings.Add("Beitragsmeldung", "Beitragsmeldung");
          bulkCopy.ColumnMappings.Add("BeitragsmeldungBNZ", "BeitragsmeldungBNZ");
          bulkCopy.ColumnMappings.Add("BeitragsmeldungBNV", "BeitragsmeldungBNV");
          bulkCopy.ColumnMappings.Add("DEUEVMeldung", "DEUEVMeldung");
          bulkCopy.ColumnMappings.Add("AAGAntrag", "AAGAntrag");
          bulkCopy.ColumnMappings.Add("ZahlstellenMeldung", "ZahlstellenMeldung");
          bulkCopy.ColumnMappings.Add("ZVKMeldung", "ZVKMeldung");
          bulkCopy.ColumnMappings.Add("ZVKMeldungMaler", "ZVKMeldungMaler");
          bulkCopy.ColumnMappings.Add("Buchungsbeleg", "Buchungsbeleg");
          bulkCopy.ColumnMappings.Add("Verdiensterhebung", "Verdiensterhebung");
          bulkCopy.ColumnMappings.Add("Zahlung_AN", "Zahlung_AN");
          bulkCopy.ColumnMappings.Add("Zahlung_Finanzamt", "Zahlung_Finanzamt");
          bulkCopy.ColumnMappings.Add("Zahlung_Krankenkasse", "Zahlung_Krankenkasse");
          bulkCopy.ColumnMappings.Add("Zahlung_ZVK", "Zahlung_ZVK");
          bulkCopy.ColumnMappings.Add("StateZahlFormGehalt", "StateZahlFormGehalt");
          bulkCopy.ColumnMappings.Add("StateZahlFormVWL", "StateZahlFormVWL");
          bulkCopy.ColumnMappings.Add("StateZahlFormDauerauftrag", "StateZahlFormDauerauftrag");
          bulkCopy.ColumnMappings.Add("StateZahlFormPfaendung", "StateZahlFormPfaendung");
          bulkCopy.ColumnMappings.Add("StateZahlFormAbschlag", "StateZahlFormAbschlag");
          bulkCopy.ColumnMappings.Add("StateZahlFormKKBeitrag", "StateZahlFormKKBeitrag");
          bulkCopy.ColumnMappings.Add("StateZahlFormZVKULAK", "StateZahlFormZVKULAK");
          bulkCopy.ColumnMappings.Add("StateZahlFormZVKOFD", "StateZahlFormZVKOFD");
          bulkCopy.ColumnMappings.Add("StateZahlFormZVKAllg", "StateZahlFormZVKAllg");
          bulkCopy.ColumnMappings.Add("StateZahlFormGruppenunfallFirma", "StateZahlFormGruppenunfallFirma");
          bulkCopy.ColumnMappings.Add("StateZahlFormFALohnsteuer", "StateZahlFormFALohnsteuer");
          bulkCopy.ColumnMappings.Add("StateZahlFormWertguthaben", "StateZahlFormWertguthaben");
          bulkCopy.ColumnMappings.Add("StateZahlFormAuslSV", "StateZahlFormAuslSV");
          bulkCopy.ColumnMappings.Add("MeldungGeruestbau", "MeldungGeruestbau");
          bulkCopy.ColumnMappings.Add("UploadPZ", "UploadPZ");
          bulkCopy.ColumnMappings.Add("MeldungBAUDD", "MeldungBAUDD");
          bulkCopy.ColumnMappings.Add("Lohnnachweis", "Lohnnachweis");

          // Liste wird einer Datatable zugewiesen
            DataTable dt = new DataTable(typeof(LohnStatus).Name);
            // Die Eschenschaften der Entity müssen abgefragt und der Datatable zugewiesen werden.
            PropertyInfo[] Props = typeof(LohnStatus).GetProperties(BindingFlags.Public | BindingFlags.Instance);
            // Columns are added by name only, so each takes DataColumn's default type, string,
            // rather than the property's own type. SqlBulkCopy then converts those values to the
            // destination column types.
            foreach (var prop in Props)
            {
                dt.Columns.Add(prop.Name);
            }
            // An empty list yields a DataTable with columns but no rows, and the write below then
            // sends nothing.
            foreach (var item in list)
            {
                // The direct cast throws InvalidCastException if any item is not a LohnStatus.
                // That exception goes to the catch block before any rows are written, because the
                // only write comes after the loop.
                LohnStatus l = (LohnStatus)item;
                // values is indexed like Props, and the same Props array created the columns.
                // Value i therefore always lands in the column of property i, whatever order
                // reflection returns the properties in.
                var values = new object[Props.Length];
                for (var i = 0; i < Props.Length; i++)
                {
                    values[i] = Props[i].GetValue(l, null);
                }
                // Each item becomes one row holding all public LohnStatus properties, mapped or
                // not. Only the mapped ones reach the server.
                dt.Rows.Add(values);
            }

            // Liste nach dem uebertragen der Daten, entleeren
            list.Clear();

            // Bulk Insert der DataTable 
            bulkCopy.WriteToServer(dt);

            // Datatable loeschen
            dt.Clear();
            dt.Dispose();
        }
      }
      catch (Exception ex)
      {
        // Any failure, from opening the connection through the cast to the write, is shown as a
        // modal error box captioned Insert_LohnStatus and then swallowed. The caller cannot tell
        // success from failure by return value or exception.
        MessageBox.Show(ex.Message, "Insert_LohnStatus", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
      finally
      {
        // Runs after success and failure alike, so the caller's list is always empty afterwards.
        // On success it was already cleared before the write, and clearing it again changes
        // nothing.
        list.Clear();

      }
    }
    /// <summary>
    /// Writes KontenblattDebitoren items to tabellenname in chunks of 50000 rows, reusing one
    /// DataTable. Unlike Insert_Lohn_LohnStatus this method has no finally block. The list is
    /// cleared only when the loop finishes without an exception, so after a failure the caller
    /// keeps its items.
    /// </summary>
    internal void Insert_KontenblattDebitoren(List<IDataItem> list, string tabellenname)
    {
      // Built the same way as in Insert_Lohn_LohnStatus. The connection is disposed after the
      // catch block has run.
      using (SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password))

      try
      {
        if (con.State != ConnectionState.Open)
        { con.Open(); }

        using (SqlBulkCopy bulkCopy = new SqlBulkCopy(con))
        {

          bulkCopy.DestinationTableName = tabellenname;
          bulkCopy.BulkCopyTimeout = 0;  // Disable timeout
          // Same by-name rule as above: every source name here must be a public property of
          // KontenblattDebitoren, or the first WriteToServer call throws.
          bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkCopy.ColumnMappings.Add("WjId", "WjId");
          bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
          bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");

          bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
          bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
          bulkCopy.ColumnMappings.Add("BUCHUNGSSL", "BUCHUNGSSL");
          bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
          bulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
          bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
          bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
          bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
          bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
          bulkCopy.ColumnMappings.Add("BUCHSTEUERSL", "BUCHSTEUERSL");
          bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
          bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
          bulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
          bulkCopy.ColumnMappings.Add("BETRAG_SOLL", "BETRAG_SOLL");
          bulkCopy.ColumnMappings.Add("BETRAG_HABEN", "BETRAG_HABEN");
          bulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
          bulkCopy.ColumnMappings.Add("ErsteZiffer_1", "ErsteZiffer_1");
          bulkCopy.ColumnMappings.Add("ErsteZiffer_2", "ErsteZiffer_2");
          bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
          bulkCopy.ColumnMappings.Add("HERKUNFT", "HERKUNFT");
          bulkCopy.ColumnMappings.Add("HerkunftText", "HerkunftText");
          bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
          bulkCopy.ColumnMappings.Add("KOST2", "KOST2");
          bulkCopy.ColumnMappings.Add("KOSTMENGE", "KOSTMENGE");
          bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2");
          bulkCopy.ColumnMappings.Add("Periode", "Periode");
          bulkCopy.ColumnMappings.Add("ErfassungsDatum", "ErfassungsDatum");
          bulkCopy.ColumnMappings.Add("ErfasstVon", "ErfasstVon");
          bulkCopy.ColumnMappings.Add("AenderungsDatum", "AenderungsDatum");
          bulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon");
          bulkCopy.ColumnMappings.Add("FALLART_13b", "FALLART_13b");
          bulkCopy.ColumnMappings.Add("BuchungsJahr", "BuchungsJahr");
          bulkCopy.ColumnMappings.Add("BuchungsMonat", "BuchungsMonat");
          bulkCopy.ColumnMappings.Add("JournalSeite", "JournalSeite");
          bulkCopy.ColumnMappings.Add("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM");
          bulkCopy.ColumnMappings.Add("WAEHRUNGSID", "WAEHRUNGSID");
          bulkCopy.ColumnMappings.Add("WaehrungKuerzel", "WaehrungKuerzel");
          bulkCopy.ColumnMappings.Add("WKURS", "WKURS");
          bulkCopy.ColumnMappings.Add("TransaktionsBetrag", "TransaktionsBetrag");
          bulkCopy.ColumnMappings.Add("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM");
          bulkCopy.ColumnMappings.Add("LEISTUNGSDATUM", "LEISTUNGSDATUM");
          bulkCopy.ColumnMappings.Add("BELEGLINK", "BELEGLINK");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD1", "BU_FREIESFELD1");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD2", "BU_FREIESFELD2");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD3", "BU_FREIESFELD3");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD4", "BU_FREIESFELD4");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD5", "BU_FREIESFELD5");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD6", "BU_FREIESFELD6");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD7", "BU_FREIESFELD7");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD8", "BU_FREIESFELD8");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD9", "BU_FREIESFELD9");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD10", "BU_FREIESFELD10");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD11", "BU_FREIESFELD11");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD12", "BU_FREIESFELD12");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD13", "BU_FREIESFELD13");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD14", "BU_FREIESFELD14");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD15", "BU_FREIESFELD15");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD16", "BU_FREIESFELD16");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD17", "BU_FREIESFELD17");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD18", "BU_FREIESFELD18");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD19", "BU_FREIESFELD19");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD20", "BU_FREIESFELD20");
          bulkCopy.ColumnMappings.Add("m_BuchungsId", "m_BuchungsId");
          bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
          bulkCopy.ColumnMappings.Add("UktoKONTO", "UktoKONTO");
          bulkCopy.ColumnMappings.Add("ABGESTIMMT", "ABGESTIMMT");

          // Liste wird einer Datatable zugewiesen
          DataTable dt = new DataTable(typeof(KontenblattDebitoren).Name);
          // Die Eschenschaften der Entity müssen abgefragt und der Datatable zugewiesen werden.
          PropertyInfo[] Props = typeof(KontenblattDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
          // As in the LohnStatus method, columns default to string and follow the order of Props,
          // which is also used for the values.
          foreach (var prop in Props)
          {
            dt.Columns.Add(prop.Name);
          }

          // bingoCounter counts the rows added to dt since the last flush, not the total number of
          // rows. It returns to zero after each flush.
          var bingoCounter = (long)0;
          foreach (var item in list)
          {
            // If an item of another type appears, the cast throws. Chunks already flushed remain
            // in the target table, because their WriteToServer calls have completed and this code
            // does not undo them. The rows still waiting in dt are dropped.
            KontenblattDebitoren t = (KontenblattDebitoren)item;
            var values = new object[Props.Length];
            for (var i = 0; i < Props.Length; i++)
            {
              values[i] = Props[i].GetValue(t, null);
            }
            dt.Rows.Add(values);
            bingoCounter++;
            // Worked example: with 120000 items the loop flushes at the 50000th and 100000th rows,
            // and the write after the loop sends the remaining 20000. With exactly 100000 items
            // the loop flushes twice and dt is empty at the final write.
            if (bingoCounter == 50000)
            {
                // Flushing here keeps at most 50000 rows in dt at any time, whatever the length of
                // the list.
                bulkCopy.WriteToServer(dt);
                // Clear removes the rows but keeps the columns, so the next chunk is filled with
                // the same layout and the same mappings apply.
                dt.Clear();
                bingoCounter = (long)0;
            }
          }

          // Liste nach dem uebertragen der Daten, entleeren
          list.Clear();

          // Bulk Insert der DataTable 
          bulkCopy.WriteToServer(dt);

          // Datatable loeschen
          dt.Clear();
          dt.Dispose();
        }
      }
      catch (Exception ex)
      {
        // The error is shown in a message box captioned Insert_KontenblattDebitoren and not
        // rethrown. Because list.Clear comes after the loop, a failure during the loop or a flush
        // leaves the list filled.
        MessageBox.Show(ex.Message, "Insert_KontenblattDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }
    /// <summary>
    /// Writes KontenblattKreditoren items with the same chunked procedure as
    /// Insert_KontenblattDebitoren and the same clearing behaviour. There is no finally block, so
    /// the list survives a failure.
    /// </summary>
    internal void Insert_KontenblattKreditoren(List<IDataItem> list, string tabellenname)
    {
      using (SqlConnection con = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password))

      try
      {
        if (con.State != ConnectionState.Open)
        { con.Open(); }

        using (SqlBulkCopy bulkCopy = new SqlBulkCopy(con))
        {

          bulkCopy.DestinationTableName = tabellenname;
          bulkCopy.BulkCopyTimeout = 0;  // Disable timeout
          // Source names must match public properties of KontenblattKreditoren. This mapping list
          // repeats the Debitoren one as separate code, so a column added to one method is not
          // picked up by the other.
          bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
          bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
          bulkCopy.ColumnMappings.Add("WjId", "WjId");
          bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
          bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
          bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");

          bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
          bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
          bulkCopy.ColumnMappings.Add("BUCHUNGSSL", "BUCHUNGSSL");
          bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
          bulkCopy.ColumnMappings.Add("FkBELEGDATUM", "FkBELEGDATUM");
          bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
          bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
          bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
          bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
          bulkCopy.ColumnMappings.Add("BUCHSTEUERSL", "BUCHSTEUERSL");
          bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
          bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
          bulkCopy.ColumnMappings.Add("BETRAG_ABS", "BETRAG_ABS");
          bulkCopy.ColumnMappings.Add("BETRAG_SOLL", "BETRAG_SOLL");
          bulkCopy.ColumnMappings.Add("BETRAG_HABEN", "BETRAG_HABEN");
          bulkCopy.ColumnMappings.Add("Vorzeichen", "Vorzeichen");
          bulkCopy.ColumnMappings.Add("ErsteZiffer_1", "ErsteZiffer_1");
          bulkCopy.ColumnMappings.Add("ErsteZiffer_2", "ErsteZiffer_2");
          bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
          bulkCopy.ColumnMappings.Add("HERKUNFT", "HERKUNFT");
          bulkCopy.ColumnMappings.Add("HerkunftText", "HerkunftText");
          bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
          bulkCopy.ColumnMappings.Add("KOST2", "KOST2");
          bulkCopy.ColumnMappings.Add("KOSTMENGE", "KOSTMENGE");
          bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2");
          bulkCopy.ColumnMappings.Add("Periode", "Periode");
          bulkCopy.ColumnMappings.Add("ErfassungsDatum", "ErfassungsDatum");
          bulkCopy.ColumnMappings.Add("ErfasstVon", "ErfasstVon");
          bulkCopy.ColumnMappings.Add("AenderungsDatum", "AenderungsDatum");
          bulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon");
          bulkCopy.ColumnMappings.Add("FALLART_13b", "FALLART_13b");
          bulkCopy.ColumnMappings.Add("BuchungsJahr", "BuchungsJahr");
          bulkCopy.ColumnMappings.Add("BuchungsMonat", "BuchungsMonat");
          bulkCopy.ColumnMappings.Add("JournalSeite", "JournalSeite");
          bulkCopy.ColumnMappings.Add("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM");
          bulkCopy.ColumnMappings.Add("WAEHRUNGSID", "WAEHRUNGSID");
          bulkCopy.ColumnMappings.Add("WaehrungKuerzel", "WaehrungKuerzel");
          bulkCopy.ColumnMappings.Add("WKURS", "WKURS");
          bulkCopy.ColumnMappings.Add("TransaktionsBetrag", "TransaktionsBetrag");
          bulkCopy.ColumnMappings.Add("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM");
          bulkCopy.ColumnMappings.Add("LEISTUNGSDATUM", "LEISTUNGSDATUM");
          bulkCopy.ColumnMappings.Add("BELEGLINK", "BELEGLINK");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD1", "BU_FREIESFELD1");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD2", "BU_FREIESFELD2");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD3", "BU_FREIESFELD3");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD4", "BU_FREIESFELD4");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD5", "BU_FREIESFELD5");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD6", "BU_FREIESFELD6");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD7", "BU_FREIESFELD7");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD8", "BU_FREIESFELD8");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD9", "BU_FREIESFELD9");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD10", "BU_FREIESFELD10");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD11", "BU_FREIESFELD11");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD12", "BU_FREIESFELD12");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD13", "BU_FREIESFELD13");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD14", "BU_FREIESFELD14");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD15", "BU_FREIESFELD15");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD16", "BU_FREIESFELD16");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD17", "BU_FREIESFELD17");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD18", "BU_FREIESFELD18");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD19", "BU_FREIESFELD19");
          bulkCopy.ColumnMappings.Add("BU_FREIESFELD20", "BU_FREIESFELD20");
          bulkCopy.ColumnMappings.Add("m_BuchungsId", "m_BuchungsId");
          bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
          bulkCopy.ColumnMappings.Add("UktoKONTO", "UktoKONTO");
          bulkCopy.ColumnMappings.Add("ABGESTIMMT", "ABGESTIMMT");

          // Liste wird einer Datatable zugewiesen
          DataTable dt = new DataTable(typeof(KontenblattKreditoren).Name);
          // Die Eschenschaften der Entity müssen abgefragt und der Datatable zugewiesen werden.
          PropertyInfo[] Props = typeof(KontenblattKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
          foreach (var prop in Props)
          {
            dt.Columns.Add(prop.Name);
          }

          // Chunk counter, reset after each 50000-row flush. A list shorter than 50000 items is
          // sent entirely by the single write after the loop.
          var bingoCounter = (long)0;
          foreach (var item in list)
          {
            // An item of another type throws InvalidCastException here and ends the copy in the
            // catch block. Chunks flushed earlier stay written.
            KontenblattKreditoren t = (KontenblattKreditoren)item;
            var values = new object[Props.Length];
            for (var i = 0; i < Props.Length; i++)
            {
              values[i] = Props[i].GetValue(t, null);
            }
            dt.Rows.Add(values);
            bingoCounter++;
            // Same threshold as in the Debitoren method, written as a separate literal, so
            // changing the chunk size means editing both.
            if (bingoCounter == 50000)
            {
                // Sends the current chunk. The clear and reset that follow must run after it, or
                // rows would be sent twice or lost from the count.
                bulkCopy.WriteToServer(dt);
                dt.Clear();
                bingoCounter = (long)0;
            }
          }

          // Liste nach dem uebertragen der Daten, entleeren
          list.Clear();

          // Bulk Insert der DataTable 
          bulkCopy.WriteToServer(dt);

          // Datatable loeschen
          dt.Clear();
          dt.Dispose();
        }
      }
      catch (Exception ex)
      {
        // The error is shown in a message box captioned Insert_KontenblattKreditoren and
        // swallowed. The caller continues as if the method had returned normally.
        MessageBox.Show(ex.Message, "Insert_KontenblattKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
    }

    #endregion Insert Verarbeitung
  }
}
