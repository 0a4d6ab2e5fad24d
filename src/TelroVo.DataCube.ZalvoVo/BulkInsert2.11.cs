/*
 * Copies lists of data items into SQL Server tables with SqlBulkCopy, choosing one insert routine
 * per destination table name. BulkInsert_To_SqlDatabase matches the name and forwards the list.
 * Each routine in this file opens a connection from the four connection properties, maps columns
 * by name, and turns every item into a DataTable row by reading its type's public instance
 * properties through reflection before writing the rows. The connection properties must be set
 * before the first call and are read again on every insert. Each routine empties the caller's list
 * before returning, whatever the outcome, and reports failure as false rather than throwing.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;

namespace TelroVo.DataCube.ZalvoVo
{
   public partial class BulkInsert2
   {
      /// <summary>
      /// Database name. Together with server, user and password it is handed unchecked to
      /// Sql_Helper.ErstelleVerbindung_Datenbank on every insert, so changing any of the four
      /// affects the next insert.
      /// </summary>
      public string database { get; set; }
      public string server { get; set; }
      public string user { get; set; }
      public string password { get; set; }

      /// <summary>
      /// Chooses the insert routine by table name. An unknown name matches no case and returns
      /// without any log entry. An empty list is skipped before any connection is opened, so the
      /// routines below always get at least one item. Returns false only when the chosen routine
      /// could not connect or failed.
      /// </summary>
      public bool BulkInsert_To_SqlDatabase( List<IDataItem> list, string TabelleName )
      {
         // The match is an exact, case-sensitive string comparison. The same name is passed on
         // unchanged as the SqlBulkCopy destination table, so each case label has to equal the
         // real table name.
         switch ( TabelleName )
         {
            case "BilanzGuv":
               // A null list throws NullReferenceException here, outside any try block, so it
               // reaches the caller. An unknown name with a null list does not throw, because no
               // case evaluates Count.
               if ( list.Count > 0 )
               {
                  return Insert_BilanzGuv( list, TabelleName );
               }
               break;
            case "AusgeziffertePostenDebitoren":
               if ( list.Count > 0 )
               {
                  return Insert_AusgeziffertePostenDebitoren( list, TabelleName );
               }
               break;
            case "AusgeziffertePostenKreditoren":
               if ( list.Count > 0 )
               {
                  return Insert_AusgeziffertePostenKreditoren( list, TabelleName );
               }
               break;
            case "FreieFelderMandant":
               if ( list.Count > 0 )
               {
                  return Insert_FreieFelderMandant( list, TabelleName );
               }
               break;
            case "FreieFelderStamm":
               if ( list.Count > 0 )
               {
                  return Insert_FreieFelderStamm( list, TabelleName );
               }
               break;
            case "KanzLeistungen":
               if ( list.Count > 0 )
               {
                  return Insert_KanzLeistungen( list, TabelleName );
               }
               break;
            case "KanzMitarbeiter":
               if ( list.Count > 0 )
               {
                  return Insert_KanzMitarbeiter( list, TabelleName );
               }
               break;
            case "KanzRechnungsausgangsbuch":
               if ( list.Count > 0 )
               {
                  return Insert_KanzRechnungsausgangsbuch( list, TabelleName );
               }
               break;
            case "KanzRechnungspositionen":
               if ( list.Count > 0 )
               {
                  return Insert_KanzRechnungspositionen( list, TabelleName );
               }
               break;
            case "KanzVorgaenge":
               if ( list.Count > 0 )
               {
                  return Insert_KanzVorgaenge( list, TabelleName );
               }
               break;
            case "KontenblattDebitoren":
               if ( list.Count > 0 )
               {
                  return Insert_KontenblattDebitoren( list, TabelleName );
               }
               break;
            case "KontenblattKreditoren":
               if ( list.Count > 0 )
               {
                  return Insert_KontenblattKreditoren( list, TabelleName );
               }
               break;
            case "KontenblattSachkonten":
               if ( list.Count > 0 )
               {
                  return Insert_KontenblattSachkonten( list, TabelleName );
               }
               break;
            case "Kost1Bewegung":
               if ( list.Count > 0 )
               {
                  return Insert_Kost1Bewegung( list, TabelleName );
               }
               break;
            case "Kost1Plan":
               if ( list.Count > 0 )
               {
                  return Insert_Kost1Plan( list, TabelleName );
               }
               break;
            case "Kost2Bewegung":
               if ( list.Count > 0 )
               {
                  return Insert_Kost2Bewegung( list, TabelleName );
               }
               break;
            case "Kost2Plan":
               if ( list.Count > 0 )
               {
                  return Insert_Kost2Plan( list, TabelleName );
               }
               break;
            // The Lohn labels carry no underscore although the routines do. The label, not the
            // routine name, becomes the destination table.
            case "LohnKrankenkassen":
               if ( list.Count > 0 )
               {
                  return Insert_Lohn_Krankenkassen( list, TabelleName );
               }
               break;
            case "LohnLohnarten":
               if ( list.Count > 0 )
               {
                  return Insert_Lohn_Lohnarten( list, TabelleName );
               }
               break;
            case "LohnBewegungen":
               if ( list.Count > 0 )
               {
                  return Insert_Lohn_Bewegungen( list, TabelleName );
               }
               break;
            case "LohnKonten":
               if ( list.Count > 0 )
               {
                  return Insert_Lohn_LohnKonten( list, TabelleName );
               }
               break;
            case "LohnStatus":
               if ( list.Count > 0 )
               {
                  return Insert_Lohn_LohnStatus( list, TabelleName );
               }
               break;
            case "OffenePostenDebitoren":
               if ( list.Count > 0 )
               {
                  return Insert_OffenePostenDebitoren( list, TabelleName );
               }
               break;
            case "OffenePostenKreditoren":
               if ( list.Count > 0 )
               {
                  return Insert_OffenePostenKreditoren( list, TabelleName );
               }
               break;
            case "SaldenDebitoren":
               if ( list.Count > 0 )
               {
                  return Insert_SaldenDebitoren( list, TabelleName );
               }
               break;
            case "SaldenKreditoren":
               if ( list.Count > 0 )
               {
                  return Insert_SaldenKreditoren( list, TabelleName );
               }
               break;
            case "SaldenSachkonten":
               if ( list.Count > 0 )
               {
                  return Insert_SaldenSachkonten( list, TabelleName );
               }
               break;
            case "StammDebitoren":
               if ( list.Count > 0 )
               {
                  return Insert_StammDebitoren( list, TabelleName );
               }
               break;
            case "StammKreditoren":
               if ( list.Count > 0 )
               {
                  return Insert_StammKreditoren( list, TabelleName );
               }
               break;
            case "StammKost1":
               if ( list.Count > 0 )
               {
                  return Insert_StammKost1( list, TabelleName );
               }
               break;
            case "StammKost2":
               if ( list.Count > 0 )
               {
                  return Insert_StammKost2( list, TabelleName );
               }
               break;
            case "StammPersonal":
               if ( list.Count > 0 )
               {
                  return Insert_StammPersonal( list, TabelleName );
               }
               break;
            case "StammSachkonten":
               if ( list.Count > 0 )
               {
                  return Insert_StammSachkonten( list, TabelleName );
               }
               break;
            case "StammUnterkonten":
               if ( list.Count > 0 )
               {
                  return Insert_StammUnterkonten( list, TabelleName );
               }
               break;
            case "SteuerSL":
               if ( list.Count > 0 )
               {
                  return Insert_SteuerSL( list, TabelleName );
               }
               break;
            case "TaxElster":
               if ( list.Count > 0 )
               {
                  return Insert_TaxElster( list, TabelleName );
               }
               break;
            case "Zahlungskonditionen":
               if ( list.Count > 0 )
               {
                  return Insert_Zahlungskonditionen( list, TabelleName );
               }
               break;
         }
         // Reached for an unknown name and for an empty list, so true here means nothing was
         // attempted, not that rows were written.
         return true;
      }
      /// <summary>
      /// Writes AusgezifferteDebitoren items in batches of 50000 rows over a single connection and
      /// SqlBulkCopy instance. Every item must be of that type: any other IDataItem in the list
      /// fails the cast in the loop, which lands in the catch block and yields false.
      /// </summary>
      internal bool Insert_AusgeziffertePostenDebitoren( List<IDataItem> list, string tabellenname )
      {
         try
         {
            // The using block disposes the connection on every exit, including the early return on
            // a failed connection. The ok flag is the helper's own signal and is checked before
            // the connection is used.
            using ( SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank( server, database, user, password, out bool ok ) )
            {
               // A failed connection is only logged and shows no message box, even on-premise. The
               // finally block still clears the list, so the caller's items are gone although no
               // rows were written.
               if ( !ok )
               {
                  ErrorLogger.Log( "Verbindungsfehler SqlBulkCopy" );
                  return false;
               }

               // No options or external transaction are given, so each WriteToServer call below
               // stands on its own. If a later batch fails, rows from batches already written stay
               // in the table while the method returns false.
               using ( SqlBulkCopy bulkCopy = new SqlBulkCopy( conn ) )
               {
                  bulkCopy.DestinationTableName = tabellenname;
                  // BulkCopyTimeout is in seconds, with 0 meaning no limit. It applies to each
                  // WriteToServer call separately, not to the whole method.
                  bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                  // Once any mapping is added, only mapped columns are copied. Each source name
                  // must match a DataTable column, which means a public property of
                  // AusgezifferteDebitoren, and each destination name must match a column of the
                  // table. A name missing on either side makes WriteToServer throw.
                  bulkCopy.ColumnMappings.Add( "OrgIdName", "OrgIdName" );
                  bulkCopy.ColumnMappings.Add( "MandantId", "MandantId" );
                  bulkCopy.ColumnMappings.Add( "WjId", "WjId" );
                  bulkCopy.ColumnMappings.Add( "Mandant", "Mandant" );
                  bulkCopy.ColumnMappings.Add( "Wirtschaftsjahr", "Wirtschaftsjahr" );
                  bulkCopy.ColumnMappings.Add( "Exportdatum", "Exportdatum" );
                  bulkCopy.ColumnMappings.Add( "KONTO", "KONTO" );
                  bulkCopy.ColumnMappings.Add( "KURZBEZ", "KURZBEZ" );
                  bulkCopy.ColumnMappings.Add( "Konto_KurzBez", "Konto_KurzBez" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM", "BELEGDATUM" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM_Jahr", "BELEGDATUM_Jahr" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM_Monat", "BELEGDATUM_Monat" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM_Tag", "BELEGDATUM_Tag" );
                  bulkCopy.ColumnMappings.Add( "BELEGNUMMER1", "BELEGNUMMER1" );
                  bulkCopy.ColumnMappings.Add( "BELEGNUMMER2", "BELEGNUMMER2" );
                  bulkCopy.ColumnMappings.Add( "NETTODATUM", "NETTODATUM" );
                  bulkCopy.ColumnMappings.Add( "GEGENKONTO", "GEGENKONTO" );
                  bulkCopy.ColumnMappings.Add( "BETRAG", "BETRAG" );
                  bulkCopy.ColumnMappings.Add( "BUCHUNGSTEXT", "BUCHUNGSTEXT" );
                  bulkCopy.ColumnMappings.Add( "KOST1", "KOST1" );
                  bulkCopy.ColumnMappings.Add( "KOST2", "KOST2" );
                  bulkCopy.ColumnMappings.Add( "MAHNSTUFE", "MAHNSTUFE" );
                  bulkCopy.ColumnMappings.Add( "MAHNDATUM0", "MAHNDATUM0" );
                  bulkCopy.ColumnMappings.Add( "MAHNDATUM1", "MAHNDATUM1" );
                  bulkCopy.ColumnMappings.Add( "MAHNDATUM2", "MAHNDATUM2" );
                  bulkCopy.ColumnMappings.Add( "MAHNSTATUS", "MAHNSTATUS" );
                  bulkCopy.ColumnMappings.Add( "MAHNSPERRE", "MAHNSPERRE" );
                  bulkCopy.ColumnMappings.Add( "STEUERART", "STEUERART" );
                  bulkCopy.ColumnMappings.Add( "STEUERPROZENT", "STEUERPROZENT" );
                  bulkCopy.ColumnMappings.Add( "WHRGID", "WHRGID" );
                  bulkCopy.ColumnMappings.Add( "WKURS", "WKURS" );
                  bulkCopy.ColumnMappings.Add( "ZAHLSTATUS", "ZAHLSTATUS" );
                  bulkCopy.ColumnMappings.Add( "ZAHLUNGSART", "ZAHLUNGSART" );
                  bulkCopy.ColumnMappings.Add( "VERMERK", "VERMERK" );
                  bulkCopy.ColumnMappings.Add( "Auszifferungsdatum", "Auszifferungsdatum" );
                  bulkCopy.ColumnMappings.Add( "WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang" );

                  // The DataTable name is only a label; the destination comes from
                  // DestinationTableName.
                  DataTable tableData = new DataTable( typeof( AusgezifferteDebitoren ).Name );
                  // GetProperties does not promise a fixed order. The columns and the per-row
                  // values are both built from this one array, so they stay aligned, and the
                  // mappings match by name in any case.
                  PropertyInfo[] pinfo = typeof( AusgezifferteDebitoren ).GetProperties( BindingFlags.Public | BindingFlags.Instance );

                  foreach ( PropertyInfo pi in pinfo )
                  {
                     // Columns.Add with only a name creates string columns, so every property
                     // value is stored as text and converted to the destination column type during
                     // the copy. A null property value takes the column default, DBNull, and
                     // arrives as NULL.
                     tableData.Columns.Add( pi.Name );
                  }

                  // Counts the rows held in the DataTable since the last flush; it never goes
                  // above 50000.
                  long i = 0;

                  foreach ( AusgezifferteDebitoren c in list )
                  {
                     object[] propValues = new object[ pinfo.Length ];

                     for ( int j = 0; j < pinfo.Length; j++ )
                     {
                        // GetValue with no index arguments throws for an indexer, so the item type
                        // must not expose a public indexer. A property getter that throws also
                        // ends the whole insert through the catch block.
                        propValues[ j ] = pinfo[ j ].GetValue( c, null );
                     }

                     // Rows.Add with an object array fills columns by position, so the array
                     // length must equal the column count. That holds because both come from
                     // pinfo.
                     tableData.Rows.Add( propValues );

                     i += 1;

                     // Flushes the table every 50000 rows. For 120000 items, batches of 50000 are
                     // written at the 50000th and 100000th item, and the last 20000 after the
                     // loop. For exactly 100000 items, the final write after the loop sends an
                     // empty table.
                     if ( i == 50000 )
                     {
                        bulkCopy.WriteToServer( tableData );
                        // Clear removes the rows but keeps the columns, so the same schema serves
                        // the next batch while the counter restarts at zero.
                        tableData.Clear();
                        i = 0;
                     }
                  }

                  // Clearing must wait until the foreach has ended, since changing a List during
                  // its enumeration throws InvalidOperationException. The remaining rows already
                  // live in the DataTable.
                  list.Clear();
                  // Sends the remainder, between 0 and 49999 rows.
                  bulkCopy.WriteToServer( tableData );
                  tableData.Clear();
                  // The DataTable is disposed only on this success path; an exception skips these
                  // lines.
                  tableData.Dispose();
               }
            }
         }
         catch ( Exception exp )
         {
            // On local installations the user also sees the error. In every case it is logged, and
            // the exception is not rethrown; the method returns false instead.
            if (Statics.ApplicationRunOnpremise )
            {
               // nameof puts the method name in the caption. Show blocks until the user closes the
               // box, so the insert and its caller wait, and the log entry below is written only
               // after that.
               MessageBox.Show( exp.Message, nameof( Insert_AusgeziffertePostenDebitoren ), MessageBoxButtons.OK, MessageBoxIcon.Error );
            }
            ErrorLogger.Log( "Fehler: ", exp );
            return false;
         }
         finally
         {
            // Runs on success, on the connection-failure return and after the catch, so the caller
            // always gets the list back empty. Clearing again after the earlier Clear has no
            // further effect.
            list.Clear();
         }
         // Reached only when the try block finishes without returning, after every batch was
         // written.
         return true;
      }
      /// <summary>
      /// Same flow as the Debitoren routine, including the 50000-row batches and the identical
      /// column list, but every item must be AusgezifferteKreditoren.
      /// </summary>
      internal bool Insert_AusgeziffertePostenKreditoren( List<IDataItem> list, string tabellenname )
      {
         try
         {
            using ( SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank( server, database, user, password, out bool ok ) )
            {
               if ( !ok )
               {
                  ErrorLogger.Log( "Verbindungsfehler SqlBulkCopy" );
                  return false;
               }

               using ( SqlBulkCopy bulkCopy = new SqlBulkCopy( conn ) )
               {
                  bulkCopy.DestinationTableName = tabellenname;
                  bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                  bulkCopy.ColumnMappings.Add( "OrgIdName", "OrgIdName" );
                  bulkCopy.ColumnMappings.Add( "MandantId", "MandantId" );
                  bulkCopy.ColumnMappings.Add( "WjId", "WjId" );
                  bulkCopy.ColumnMappings.Add( "Mandant", "Mandant" );
                  bulkCopy.ColumnMappings.Add( "Wirtschaftsjahr", "Wirtschaftsjahr" );
                  bulkCopy.ColumnMappings.Add( "Exportdatum", "Exportdatum" );
                  bulkCopy.ColumnMappings.Add( "KONTO", "KONTO" );
                  bulkCopy.ColumnMappings.Add( "KURZBEZ", "KURZBEZ" );
                  bulkCopy.ColumnMappings.Add( "Konto_KurzBez", "Konto_KurzBez" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM", "BELEGDATUM" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM_Jahr", "BELEGDATUM_Jahr" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM_Monat", "BELEGDATUM_Monat" );
                  bulkCopy.ColumnMappings.Add( "BELEGDATUM_Tag", "BELEGDATUM_Tag" );
                  bulkCopy.ColumnMappings.Add( "BELEGNUMMER1", "BELEGNUMMER1" );
                  bulkCopy.ColumnMappings.Add( "BELEGNUMMER2", "BELEGNUMMER2" );
                  bulkCopy.ColumnMappings.Add( "NETTODATUM", "NETTODATUM" );
                  bulkCopy.ColumnMappings.Add( "GEGENKONTO", "GEGENKONTO" );
                  bulkCopy.ColumnMappings.Add( "BETRAG", "BETRAG" );
                  bulkCopy.ColumnMappings.Add( "BUCHUNGSTEXT", "BUCHUNGSTEXT" );
                  bulkCopy.ColumnMappings.Add( "KOST1", "KOST1" );
                  bulkCopy.ColumnMappings.Add( "KOST2", "KOST2" );
                  bulkCopy.ColumnMappings.Add( "MAHNSTUFE", "MAHNSTUFE" );
                  bulkCopy.ColumnMappings.Add( "MAHNDATUM0", "MAHNDATUM0" );
                  bulkCopy.ColumnMappings.Add( "MAHNDATUM1", "MAHNDATUM1" );
                  bulkCopy.ColumnMappings.Add( "MAHNDATUM2", "MAHNDATUM2" );
                  bulkCopy.ColumnMappings.Add( "MAHNSTATUS", "MAHNSTATUS" );
                  bulkCopy.ColumnMappings.Add( "MAHNSPERRE", "MAHNSPERRE" );
                  bulkCopy.ColumnMappings.Add( "STEUERART", "STEUERART" );
                  bulkCopy.ColumnMappings.Add( "STEUERPROZENT", "STEUERPROZENT" );
                  bulkCopy.ColumnMappings.Add( "WHRGID", "WHRGID" );
                  bulkCopy.ColumnMappings.Add( "WKURS", "WKURS" );
                  bulkCopy.ColumnMappings.Add( "ZAHLSTATUS", "ZAHLSTATUS" );
                  bulkCopy.ColumnMappings.Add( "ZAHLUNGSART", "ZAHLUNGSART" );
                  bulkCopy.ColumnMappings.Add( "VERMERK", "VERMERK" );
                  bulkCopy.ColumnMappings.Add( "Auszifferungsdatum", "Auszifferungsdatum" );
                  bulkCopy.ColumnMappings.Add( "WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang" );

                  // The DataTable takes its columns from AusgezifferteKreditoren, so each mapped
                  // source name must be a property name of that type.
                  DataTable tableData = new DataTable( typeof( AusgezifferteKreditoren ).Name );
                  PropertyInfo[] pinfo = typeof( AusgezifferteKreditoren ).GetProperties( BindingFlags.Public | BindingFlags.Instance );

                  foreach ( PropertyInfo pi in pinfo )
                  {
                     tableData.Columns.Add( pi.Name );
                  }

                  long i = 0;

                  foreach ( AusgezifferteKreditoren c in list )
                  {
                     object[] propValues = new object[ pinfo.Length ];

                     for ( int j = 0; j < pinfo.Length; j++ )
                     {
                        propValues[ j ] = pinfo[ j ].GetValue( c, null );
                     }

                     tableData.Rows.Add( propValues );

                     i += 1;

                     // Same flush rule as above: at most 50000 rows are held before a write, and
                     // the counter resets after each flush.
                     if ( i == 50000 )
                     {
                        bulkCopy.WriteToServer( tableData );
                        tableData.Clear();
                        i = 0;
                     }
                  }

                  // The list is emptied only after enumeration ends, and the finally block clears
                  // it again on every exit.
                  list.Clear();
                  bulkCopy.WriteToServer( tableData );
                  tableData.Clear();
                  tableData.Dispose();
               }
            }
         }
         catch ( Exception exp )
         {
            if ( Statics.ApplicationRunOnpremise )
            {
               MessageBox.Show( exp.Message, nameof( Insert_AusgeziffertePostenKreditoren ), MessageBoxButtons.OK, MessageBoxIcon.Error );
            }
            ErrorLogger.Log( "Fehler: ", exp );
            return false;
         }
         finally
         {
            list.Clear();
         }
         return true;
      }
      /// <summary>
      /// Unlike the two Ausgeziffert routines, this one has no batching. Every Report_Bilanz item
      /// becomes a row in one DataTable that is sent with a single WriteToServer call, so memory
      /// use grows with the size of the list.
      /// </summary>
      internal bool Insert_BilanzGuv( List<IDataItem> list, string tabellenname )
      {
         try
         {
            using ( SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank( server, database, user, password, out bool ok ) )
            {
               if ( !ok )
               {
                  // Same connection check as the other routines: it is logged without a message
                  // box, and the list is still cleared in finally.
                  ErrorLogger.Log( "Verbindungsfehler SqlBulkCopy" );
                  return false;
               }

               using ( SqlBulkCopy bulkCopy = new SqlBulkCopy( conn ) )
               {
                  bulkCopy.DestinationTableName = tabellenname;
                  bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                  // OrgId is mapped here but not in the Ausgeziffert routines. Report_Bilanz needs
                  // a public property for each of these 32 names.
                  bulkCopy.ColumnMappings.Add( "OrgId", "OrgId" );
                  bulkCopy.ColumnMappings.Add( "OrgIdName", "OrgIdName" );
                  bulkCopy.ColumnMappings.Add( "Exportdatum", "Exportdatum" );
                  bulkCopy.ColumnMappings.Add( "MandantId", "MandantId" );
                  bulkCopy.ColumnMappings.Add( "WjId", "WjId" );
                  bulkCopy.ColumnMappings.Add( "Mandant", "Mandant" );
                  bulkCopy.ColumnMappings.Add( "Wirtschaftsjahr", "Wirtschaftsjahr" );
                  bulkCopy.ColumnMappings.Add( "WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang" );
                  bulkCopy.ColumnMappings.Add( "WirtschaftsjahrEnde", "WirtschaftsjahrEnde" );
                  bulkCopy.ColumnMappings.Add( "JahrAnfang", "JahrAnfang" );
                  bulkCopy.ColumnMappings.Add( "JahrEnde", "JahrEnde" );
                  bulkCopy.ColumnMappings.Add( "Kontenrahmen", "Kontenrahmen" );
                  bulkCopy.ColumnMappings.Add( "Versteuerung", "Versteuerung" );
                  bulkCopy.ColumnMappings.Add( "Status", "Status" );
                  bulkCopy.ColumnMappings.Add( "StandardBilanzSchema", "StandardBilanzSchema" );
                  bulkCopy.ColumnMappings.Add( "Ebene0", "Ebene0" );
                  bulkCopy.ColumnMappings.Add( "BilPos", "BilPos" );
                  bulkCopy.ColumnMappings.Add( "BilPos_Text", "BilPos_Text" );
                  bulkCopy.ColumnMappings.Add( "Format", "Format" );
                  bulkCopy.ColumnMappings.Add( "Gliederung", "Gliederung" );
                  bulkCopy.ColumnMappings.Add( "Auswertungskreis", "Auswertungskreis" );
                  bulkCopy.ColumnMappings.Add( "AuswertungskreisName", "AuswertungskreisName" );
                  bulkCopy.ColumnMappings.Add( "AuswertungskreisMatchcode", "AuswertungskreisMatchcode" );
                  bulkCopy.ColumnMappings.Add( "Bezeichnung", "Bezeichnung" );
                  bulkCopy.ColumnMappings.Add( "ReportValue", "ReportValue" );
                  bulkCopy.ColumnMappings.Add( "Konto", "Konto" );
                  bulkCopy.ColumnMappings.Add( "KontoBezeichnung", "KontoBezeichnung" );
                  bulkCopy.ColumnMappings.Add( "KontoMatchcode", "KontoMatchcode" );
                  bulkCopy.ColumnMappings.Add( "AB", "AB" );
                  bulkCopy.ColumnMappings.Add( "Soll", "Soll" );
                  bulkCopy.ColumnMappings.Add( "Haben", "Haben" );
                  bulkCopy.ColumnMappings.Add( "Saldo", "Saldo" );

                  DataTable tableData = new DataTable( typeof( Report_Bilanz ).Name );
                  PropertyInfo[] pinfo = typeof( Report_Bilanz ).GetProperties( BindingFlags.Public | BindingFlags.Instance );

                  foreach ( PropertyInfo pi in pinfo )
                  {
                     tableData.Columns.Add( pi.Name );
                  }
                  // Each element is cast to Report_Bilanz. Another IDataItem type ends the insert
                  // through the catch block with no rows written by this call, since nothing is
                  // sent before the loop completes.
                  foreach ( Report_Bilanz c in list )
                  {
                     object[] propValues = new object[ pinfo.Length ];

                     for ( int i = 0; i < pinfo.Length; i++ )
                     {
                        propValues[ i ] = pinfo[ i ].GetValue( c, null );
                     }

                     tableData.Rows.Add( propValues );
                  }

                  // The list is emptied before the single write. If that write throws, the items
                  // are already gone and only the log entry remains.
                  list.Clear();
                  bulkCopy.WriteToServer( tableData );
                  tableData.Clear();
                  tableData.Dispose();
               }
            }
         }
         catch ( Exception exp )
         {
            if ( Statics.ApplicationRunOnpremise )
            {
               MessageBox.Show( exp.Message, nameof( Insert_BilanzGuv ), MessageBoxButtons.OK, MessageBoxIcon.Error );
            }
            ErrorLogger.Log( "Fehler: ", exp );
            return false;
         }
         finally
         {
            list.Clear();
         }
         return true;
      }
      /// <summary>
      /// Copies FreieFelderMandant items with the same single-write pattern as Insert_BilanzGuv:
      /// eight mapped columns, no batching, and the list cleared before the write and again in
      /// finally.
      /// </summary>
      internal bool Insert_FreieFelderMandant( List<IDataItem> list, string tabellenname )
      {
         try
         {
            using ( SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank( server, database, user, password, out bool ok ) )
            {
               if ( !ok )
               {
                  ErrorLogger.Log( "Verbindungsfehler SqlBulkCopy" );
                  return false;
               }

               using ( SqlBulkCopy bulkCopy = new SqlBulkCopy( conn ) )
               {
                  bulkCopy.DestinationTableName = tabellenname;
                  bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                  bulkCopy.ColumnMappings.Add( "OrgId", "OrgId" );
                  bulkCopy.ColumnMappings.Add( "OrgIdName", "OrgIdName" );
                  bulkCopy.ColumnMappings.Add( "MandantId", "MandantId" );
                  bulkCopy.ColumnMappings.Add( "ID", "ID" );
                  bulkCopy.ColumnMappings.Add( "Exportdatum", "Exportdatum" );
                  bulkCopy.ColumnMappings.Add( "Mandant", "Mandant" );
                  bulkCopy.ColumnMappings.Add( "FF", "FF" );
                  bulkCopy.ColumnMappings.Add( "Wert", "Wert" );

                  // Columns come from the public properties of FreieFelderMandant, and the eight
                  // mapped names must be among them.
                  DataTable tableData = new DataTable( typeof( FreieFelderMandant ).Name );
                  PropertyInfo[] pinfo = typeof( FreieFelderMandant ).GetProperties( BindingFlags.Public | BindingFlags.Instance );

                  foreach ( PropertyInfo pi in pinfo )
                  {
                     tableData.Columns.Add( pi.Name );
                  }

                  // Any element that is not FreieFelderMandant fails this cast before anything is
                  // written, so the call returns false without sending a row.
                  foreach ( FreieFelderMandant c in list )
                  {
                     object[] propValues = new object[ pinfo.Length ];

                     for ( int i = 0; i < pinfo.Length; i++ )
                     {
                        propValues[ i ] = pinfo[ i ].GetValue( c, null );
                     }

                     tableData.Rows.Add( propValues );
                  }

                  list.Clear();
                  bulkCopy.WriteToServer( tableData );
                  tableData.Clear();
                  tableData.Dispose();
               }
            }
         }
         catch ( Exception exp )
         {
            if ( Statics.ApplicationRunOnpremise )
            {
               MessageBox.Show( exp.Message, nameof( Insert_FreieFelderMandant ), MessageBoxButtons.OK, MessageBoxIcon.Error );
            }
            ErrorLogger.Log( "Fehler: ", exp );
            return false;
         }
         finally
         {
            list.Clear();
         }
         return true;
      }
      /// <summary>
      /// Copies FreiefelderStamm items, using that type for both the DataTable columns and the
      /// cast, into the table named by the caller. Five columns are mapped, and all rows go out in
      /// one WriteToServer call.
      /// </summary>
      internal bool Insert_FreieFelderStamm( List<IDataItem> list, string tabellenname )
      {
         try
         {
            using ( SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank( server, database, user, password, out bool ok ) )
            {
               if ( !ok )
               {
                  ErrorLogger.Log( "Verbindungsfehler SqlBulkCopy" );
                  return false;
               }

               using ( SqlBulkCopy bulkCopy = new SqlBulkCopy( conn ) )
               {
                  bulkCopy.DestinationTableName = tabellenname;
                  bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                  // Only these five names are sent. Any other public property of FreiefelderStamm
                  // still becomes a DataTable column but is left out of the copy, because mappings
                  // are present.
                  bulkCopy.ColumnMappings.Add( "OrgId", "OrgId" );
                  bulkCopy.ColumnMappings.Add( "OrgIdName", "OrgIdName" );
                  bulkCopy.ColumnMappings.Add( "ID", "ID" );
                  bulkCopy.ColumnMappings.Add( "Exportdatum", "Exportdatum" );
                  bulkCopy.ColumnMappings.Add( "FF", "FF" );

                  DataTable tableData = new DataTable( typeof( FreiefelderStamm ).Name );
                  PropertyInfo[] pinfo = typeof( FreiefelderStamm ).GetProperties( BindingFlags.Public | BindingFlags.Instance );

                  foreach ( PropertyInfo pi in pinfo )
                  {
                     tableData.Columns.Add( pi.Name );
                  }

                  foreach ( FreiefelderStamm c in list )
                  {
                     object[] propValues = new object[ pinfo.Length ];

                     for ( int i = 0; i < pinfo.Length; i++ )
                     {
                        propValues[ i ] = pinfo[ i ].GetValue( c, null );
                     }

                     tableData.Rows.Add( propValues );
                  }

                  list.Clear();
                  // One write covers the whole list. On an exception, the catch logs it and the
                  // finally block clears a list that is already empty.
                  bulkCopy.WriteToServer( tableData );
                  tableData.Clear();
                  tableData.Dispose();
               }
            }
         }
         catch ( Exception exp )
         {
            if ( Statics.ApplicationRunOnpremise )
            {
               MessageBox.Show( exp.Message, nameof( Insert_FreieFelderStamm ), MessageBoxButtons.OK, MessageBoxIcon.Error );
            }
            ErrorLogger.Log( "Fehler: ", exp );
            return false;
         }
         finally
         {
            list.Clear();
         }
         return true;
      }
   }
}
