/*
 * Bulk-loads lists of StammKost2, StammPersonal, OffenePostenDebitoren and OffenePostenKreditoren
 * objects into a SQL Server table that the caller names. The four methods follow the same steps.
 * Each opens its own connection from the Server, Dbo, User and Password members of this class,
 * uses reflection to copy every public instance property of each item into a DataTable column of
 * the same name, and sends that table in one SqlBulkCopy call. Only the columns listed in the
 * column mappings reach the destination. The list passed in is empty afterwards, whether the write
 * succeeded or not. Errors are shown in a message box captioned with the method name and are not
 * rethrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Reflection;
using System.Data.SqlClient;

using TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
{
    public partial class BulkInsert
    {
        #region Daten einfuegen

        /// <summary>
        /// Writes the StammKost2 items in list to the table named by tabellenname. Every item must
        /// really be a StammKost2, because each one is cast directly further down. An item of
        /// another IDataItem type throws, which ends in the error dialog with no rows written.
        /// </summary>
        internal void Insert_StammKost2(List<IDataItem> list, string tabellenname)
        {
            // Each call builds and owns a fresh connection from the class's Server, Dbo, User and
            // Password members. The finally block below disposes it on every exit.
            SqlConnection conn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

            try
            {
                // A freshly constructed SqlConnection starts out closed, so Open runs here. An
                // unreachable server or a rejected login throws at this point and goes straight to
                // the catch.
                if (conn.State != System.Data.ConnectionState.Open)
                {
                    conn.Open();
                }

                // The bulk copy borrows the already open connection and does not own it. Disposing
                // the bulk copy at the end of this using block leaves conn to the finally block.
                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(conn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // A timeout of 0 means no time limit, so a long copy of a large list is not
                    // cut off by the default timeout of 30 seconds.
                    bulkCopy.BulkCopyTimeout = 0;

                    System.Data.SqlClient.SqlBulkCopyColumnMapping cm = new System.Data.SqlClient.SqlBulkCopyColumnMapping();

                    // As soon as one mapping exists, SqlBulkCopy sends only mapped columns.
                    // StammKost2 properties missing from this list still become DataTable columns
                    // but are never written. A listed name that has no column in the DataTable or
                    // in the destination table makes WriteToServer throw. Because both sides use
                    // the same name, renaming a property means changing this list and the table
                    // too.
                    bulkCopy.ColumnMappings.Add("Abgerechnet", "Abgerechnet");
                    bulkCopy.ColumnMappings.Add("AbgerechnetDatum", "AbgerechnetDatum");
                    bulkCopy.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                    bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    bulkCopy.ColumnMappings.Add("KostId", "KostId");
                    bulkCopy.ColumnMappings.Add("Leitkostenstelle", "Leitkostenstelle");
                    bulkCopy.ColumnMappings.Add("Kurzbezeichnung", "Kurzbezeichnung");
                    bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    bulkCopy.ColumnMappings.Add("Notiz", "Notiz");
                    bulkCopy.ColumnMappings.Add("Nummer", "Nummer");
                    bulkCopy.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                    bulkCopy.ColumnMappings.Add("Nr_Kurzbezeichnung", "Nr_Kurzbezeichnung");
                    bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    bulkCopy.ColumnMappings.Add("Startdatum", "Startdatum");
                    bulkCopy.ColumnMappings.Add("Typ", "Typ");
                    bulkCopy.ColumnMappings.Add("Verantwortlich", "Verantwortlich");
                    bulkCopy.ColumnMappings.Add("Vortrag", "Vortrag");

                    // The DataTable only stages the rows for WriteToServer. Its name plays no part
                    // in the copy, because the target comes from tabellenname.
                    DataTable table = new DataTable(typeof(StammKost2).Name);
                    // This one array sets the column list and also, by position, which value goes
                    // into which column. The two loops below both walk it in the same order, so
                    // column i and values[i] always belong to the same property.
                    PropertyInfo[] propertyInfo = typeof(StammKost2).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                    foreach (PropertyInfo property in propertyInfo)
                    {
                        // A column added by name alone has type string, so each property value is
                        // stored as text. For example, an int 7 becomes "7", and SQL Server
                        // converts the text back to the destination column's type during the copy.
                        table.Columns.Add(property.Name);
                    }

                    // An empty list produces a table with no rows, so WriteToServer runs but
                    // inserts nothing.
                    foreach (IDataItem item in list)
                    {
                        // The direct cast throws InvalidCastException for any foreign item. This
                        // aborts the whole batch, including the items already turned into rows,
                        // because nothing has been sent yet.
                        StammKost2 stammKost = (StammKost2)item;
                        var values = new object[propertyInfo.Length];

                        for (int i = 0; i < propertyInfo.Length; i++)
                        {
                            // values[i] is read from propertyInfo[i], the same property that named
                            // column i. With properties A and B in that order, values[0] holds A's
                            // value and ends up in column A.
                            values[i] = propertyInfo[i].GetValue(stammKost, null);
                        }

                        table.Rows.Add(values);
                    }

                    // After the items are copied into rows they are no longer needed, so the list
                    // is emptied before the write, which may take a long time.
                    list.Clear();

                    // Every row is sent in one call. If it throws, the Clear below is skipped and
                    // control goes to the catch.
                    bulkCopy.WriteToServer(table);
                    table.Clear();
                }
            }
            catch (Exception e)
            {
                // The error is shown to the user and then swallowed. The method returns normally,
                // so the caller cannot tell success from failure. The caption names the method so
                // the user can see which insert failed.
                MessageBox.Show(e.Message, "Insert_StammKost2", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Clearing again here covers exceptions thrown before the Clear inside the try,
                // such as a failed Open or a bad cast. This way the list is empty on every path
                // out.
                list.Clear();
                // Disposing the connection also closes it, whether the copy worked or not.
                conn.Dispose();
            }
        }

        /// <summary>
        /// Writes StammPersonal items to tabellenname by the same route as Insert_StammKost2:
        /// reflected properties become string columns, mapped columns are bulk-copied, and the list
        /// is emptied on every path. Failures show a dialog captioned Insert_StammPersonal and are
        /// not passed on to the caller.
        /// </summary>
        internal void Insert_StammPersonal(List<IDataItem> list, string tabellenname)
        {
            SqlConnection conn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

            try
            {
                if (conn.State != System.Data.ConnectionState.Open)
                {
                    conn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(conn))
                {
                    // The destination is whatever table name the caller passes. This method does
                    // not check it, and a table that does not exist only shows up as an error when
                    // the data is written.
                    bulkCopy.DestinationTableName = tabellenname;
                    bulkCopy.BulkCopyTimeout = 0;

                    // Each name below must exist both as a StammPersonal property and as a column
                    // of the destination table. Any property not listed is staged but never sent.
                    // A name with no match on either side makes WriteToServer throw, and then no
                    // row of the batch is inserted.
                    bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                    bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    bulkCopy.ColumnMappings.Add("DlsId", "DlsId");
                    bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    bulkCopy.ColumnMappings.Add("PersId", "PersId");
                    bulkCopy.ColumnMappings.Add("PersNummer", "PersNummer");
                    bulkCopy.ColumnMappings.Add("Name", "Name");
                    bulkCopy.ColumnMappings.Add("Vorname", "Vorname");
                    bulkCopy.ColumnMappings.Add("Nr_Name", "Nr_Name");
                    bulkCopy.ColumnMappings.Add("StammKst", "StammKst");
                    bulkCopy.ColumnMappings.Add("Geschlecht", "Geschlecht");
                    bulkCopy.ColumnMappings.Add("Eintritt", "Eintritt");
                    bulkCopy.ColumnMappings.Add("Eintritt_Jahr", "Eintritt_Jahr");
                    bulkCopy.ColumnMappings.Add("Eintritt_Monat", "Eintritt_Monat");
                    bulkCopy.ColumnMappings.Add("Eintritt_Tag", "Eintritt_Tag");
                    bulkCopy.ColumnMappings.Add("Austritt", "Austritt");
                    bulkCopy.ColumnMappings.Add("Austritt_Jahr", "Austritt_Jahr");
                    bulkCopy.ColumnMappings.Add("Austritt_Monat", "Austritt_Monat");
                    bulkCopy.ColumnMappings.Add("Austritt_Tag", "Austritt_Tag");
                    bulkCopy.ColumnMappings.Add("GebDatum", "GebDatum");
                    bulkCopy.ColumnMappings.Add("GebDatum_Jahr", "GebDatum_Jahr");
                    bulkCopy.ColumnMappings.Add("GebDatum_Monat", "GebDatum_Monat");
                    bulkCopy.ColumnMappings.Add("GebDatum_Tag", "GebDatum_Tag");
                    bulkCopy.ColumnMappings.Add("Strasse", "Strasse");
                    bulkCopy.ColumnMappings.Add("PLZ", "PLZ");
                    bulkCopy.ColumnMappings.Add("Ort", "Ort");
                    bulkCopy.ColumnMappings.Add("Nation", "Nation");
                    bulkCopy.ColumnMappings.Add("Staatsangeh", "Staatsangeh");
                    bulkCopy.ColumnMappings.Add("Telefon", "Telefon");
                    bulkCopy.ColumnMappings.Add("Fax", "Fax");
                    bulkCopy.ColumnMappings.Add("Email", "Email");
                    bulkCopy.ColumnMappings.Add("Mobil", "Mobil");
                    bulkCopy.ColumnMappings.Add("Familienstand", "Familienstand");
                    bulkCopy.ColumnMappings.Add("Konfession", "Konfession");
                    bulkCopy.ColumnMappings.Add("KonfessionEG", "KonfessionEG");
                    bulkCopy.ColumnMappings.Add("Kirchensteuerpflicht", "Kirchensteuerpflicht");
                    bulkCopy.ColumnMappings.Add("AbrMonatFirst", "AbrMonatFirst");
                    bulkCopy.ColumnMappings.Add("AbrMonatFirst_Year", "AbrMonatFirst_Year");
                    bulkCopy.ColumnMappings.Add("AbrMonatFirst_Month", "AbrMonatFirst_Month");
                    bulkCopy.ColumnMappings.Add("AbrMonatLast", "AbrMonatLast");
                    bulkCopy.ColumnMappings.Add("AbrMonatLast_Year", "AbrMonatLast_Year");
                    bulkCopy.ColumnMappings.Add("AbrMonatLast_Month", "AbrMonatLast_Month");
                    bulkCopy.ColumnMappings.Add("PortalStatus", "PortalStatus");
                    bulkCopy.ColumnMappings.Add("PortalLohnTyp", "PortalLohnTyp");
                    bulkCopy.ColumnMappings.Add("PortalBeantragt", "PortalBeantragt");
                    bulkCopy.ColumnMappings.Add("PortalDeaktiviert", "PortalDeaktiviert");
                    bulkCopy.ColumnMappings.Add("PortalLogin", "PortalLogin");
                    bulkCopy.ColumnMappings.Add("PortalAusschluss", "PortalAusschluss");
                    bulkCopy.ColumnMappings.Add("Stammktr", "Stammktr");
                    bulkCopy.ColumnMappings.Add("Personengruppe", "Personengruppe");
                    bulkCopy.ColumnMappings.Add("RVVersnr", "RVVersnr");
                    bulkCopy.ColumnMappings.Add("TaetigkSchlNeu", "TaetigkSchlNeu");
                    bulkCopy.ColumnMappings.Add("TaetigkSchlNeuBezeichnung", "TaetigkSchlNeuBezeichnung");
                    bulkCopy.ColumnMappings.Add("BeschaeftArt", "BeschaeftArt");
                    bulkCopy.ColumnMappings.Add("Status", "Status");
                    bulkCopy.ColumnMappings.Add("KVSchl", "KVSchl");
                    bulkCopy.ColumnMappings.Add("RVSchl", "RVSchl");
                    bulkCopy.ColumnMappings.Add("AVSchl", "AVSchl");
                    bulkCopy.ColumnMappings.Add("PVSchl", "PVSchl");
                    bulkCopy.ColumnMappings.Add("KVKasse", "KVKasse");
                    bulkCopy.ColumnMappings.Add("KVKasseBez", "KVKasseBez");
                    bulkCopy.ColumnMappings.Add("KVKasseBetrNr", "KVKasseBetrNr");
                    bulkCopy.ColumnMappings.Add("RVKasse", "RVKasse");
                    bulkCopy.ColumnMappings.Add("RVKasseBetrNr", "RVKasseBetrNr");
                    bulkCopy.ColumnMappings.Add("RVKasseBez", "RVKasseBez");
                    bulkCopy.ColumnMappings.Add("ULKasse", "ULKasse");
                    bulkCopy.ColumnMappings.Add("ULKasseBetrNr", "ULKasseBetrNr");
                    bulkCopy.ColumnMappings.Add("ULKasseBez", "ULKasseBez");
                    bulkCopy.ColumnMappings.Add("GFKasse", "GFKasse");
                    bulkCopy.ColumnMappings.Add("GFKasseBez", "GFKasseBez");
                    bulkCopy.ColumnMappings.Add("PBI_Betriebzugeh", "PBI_Betriebzugeh");
                    bulkCopy.ColumnMappings.Add("PKVersichert", "PKVersichert");
                    bulkCopy.ColumnMappings.Add("InLandwirtschaftlKasse", "InLandwirtschaftlKasse");
                    bulkCopy.ColumnMappings.Add("Steuerklasse", "Steuerklasse");
                    bulkCopy.ColumnMappings.Add("STIDNR", "STIDNR");
                    bulkCopy.ColumnMappings.Add("AbrGruppe", "AbrGruppe");
                    bulkCopy.ColumnMappings.Add("AbrMonat", "AbrMonat");
                    bulkCopy.ColumnMappings.Add("AbrMonat_Year", "AbrMonat_Year");
                    bulkCopy.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");
                    bulkCopy.ColumnMappings.Add("AbrPrgVersion", "AbrPrgVersion");
                    bulkCopy.ColumnMappings.Add("AbrStatus", "AbrStatus");
                    bulkCopy.ColumnMappings.Add("AbrStatusSimuliert", "AbrStatusSimuliert");
                    bulkCopy.ColumnMappings.Add("AbrStatusTxt", "AbrStatusTxt");
                    bulkCopy.ColumnMappings.Add("AbrTyp", "AbrTyp");
                    bulkCopy.ColumnMappings.Add("AbrUser", "AbrUser");
                    bulkCopy.ColumnMappings.Add("AbrZeitpunkt", "AbrZeitpunkt");
                    bulkCopy.ColumnMappings.Add("AbrZeitpunkt_Year", "AbrZeitpunkt_Year");
                    bulkCopy.ColumnMappings.Add("AbrZeitpunkt_Month", "AbrZeitpunkt_Month");
                    bulkCopy.ColumnMappings.Add("AbrZeitpunkt_Day", "AbrZeitpunkt_Day");
                    bulkCopy.ColumnMappings.Add("AbschlagZahlung", "AbschlagZahlung");
                    bulkCopy.ColumnMappings.Add("AbschlagZuVerr", "AbschlagZuVerr");
                    bulkCopy.ColumnMappings.Add("Abteilung", "Abteilung");
                    bulkCopy.ColumnMappings.Add("AbteilungBez", "AbteilungBez");
                    bulkCopy.ColumnMappings.Add("AbwBetriebsstaette", "AbwBetriebsstaette");
                    bulkCopy.ColumnMappings.Add("AbwBetriebsstaetteBez", "AbwBetriebsstaetteBez");
                    bulkCopy.ColumnMappings.Add("SchwerbehinderterMensch", "SchwerbehinderterMensch");
                    bulkCopy.ColumnMappings.Add("AnzKiFreibetr", "AnzKiFreibetr");
                    bulkCopy.ColumnMappings.Add("Mehrfachbesch", "Mehrfachbesch");
                    bulkCopy.ColumnMappings.Add("MitarbeiterTyp", "MitarbeiterTyp");
                    bulkCopy.ColumnMappings.Add("VergModell", "VergModell");
                    bulkCopy.ColumnMappings.Add("BefreiungRV2013", "BefreiungRV2013");
                    bulkCopy.ColumnMappings.Add("StatusKZAnmeld", "StatusKZAnmeld");
                    bulkCopy.ColumnMappings.Add("DLS_Pers_Nr", "DLS_Pers_Nr");
                    bulkCopy.ColumnMappings.Add("DLS_Pers_Version", "DLS_Pers_Version");
                    bulkCopy.ColumnMappings.Add("Lohnsatz1", "Lohnsatz1");
                    bulkCopy.ColumnMappings.Add("Lohnsatz2", "Lohnsatz2");
                    bulkCopy.ColumnMappings.Add("Lohnsatz3", "Lohnsatz3");
                    bulkCopy.ColumnMappings.Add("Lohnsatz4", "Lohnsatz4");
                    bulkCopy.ColumnMappings.Add("Lohnsatz5", "Lohnsatz5");
                    bulkCopy.ColumnMappings.Add("ImmatrikuliertVon", "ImmatrikuliertVon");
                    bulkCopy.ColumnMappings.Add("ImmatrikuliertBis", "ImmatrikuliertBis");
                    bulkCopy.ColumnMappings.Add("AufenthaltVon", "AufenthaltVon");
                    bulkCopy.ColumnMappings.Add("AufenthaltBis", "AufenthaltBis");
                    bulkCopy.ColumnMappings.Add("ArbErlaubnVon", "ArbErlaubnVon");
                    bulkCopy.ColumnMappings.Add("ArbErlaubnBis", "ArbErlaubnBis");

                    // The staging table is built from StammPersonal's public instance properties
                    // in the order reflection returns them. The column loop and the value loop
                    // share that order.
                    DataTable table = new DataTable(typeof(StammPersonal).Name);
                    PropertyInfo[] propertyInfo = typeof(StammPersonal).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                    foreach (PropertyInfo property in propertyInfo)
                    {
                        table.Columns.Add(property.Name);
                    }

                    foreach (IDataItem item in list)
                    {
                        // A list holding any other IDataItem type fails here, and the whole batch
                        // ends in the catch without any write.
                        StammPersonal stammPersonal = (StammPersonal)item;
                        var values = new object[propertyInfo.Length];

                        for (int i = 0; i < propertyInfo.Length; i++)
                        {
                            // The value read for property i is placed at index i, which matches
                            // column i created above.
                            values[i] = propertyInfo[i].GetValue(stammPersonal, null);
                        }

                        table.Rows.Add(values);
                    }

                    // The source items are dropped once their values are in the table, before the
                    // bulk write starts.
                    list.Clear();

                    // The rows are written in one bulk operation. A failure here skips the two
                    // cleanup calls below and goes to the catch.
                    bulkCopy.WriteToServer(table);
                    table.Clear();
                    // This method also disposes the staging table, but that only happens when
                    // WriteToServer succeeded.
                    table.Dispose();
                }
            }
            catch (Exception e)
            {
                // The user sees the exception message, and execution continues in the caller as
                // though the insert had finished.
                MessageBox.Show(e.Message, "Insert_StammPersonal", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Repeats the Clear so the list is empty even when the exception came before the
                // Clear inside the try.
                list.Clear();
                conn.Dispose();
            }
        }

        /// <summary>
        /// Writes OffenePostenDebitoren items to tabellenname with the same staging, mapping and
        /// cleanup steps as the other inserts in this file. Errors are shown in a dialog captioned
        /// with this method's name.
        /// </summary>
        internal void Insert_OffenePostenDebitoren(List<IDataItem> list, string tabellenname)
        {
            SqlConnection conn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

            try
            {
                if (conn.State != System.Data.ConnectionState.Open)
                {
                    conn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(conn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    // Zero removes the timeout, so the copy waits for the server as long as it
                    // takes.
                    bulkCopy.BulkCopyTimeout = 0;

                    // This mapping list matches the one in Insert_OffenePostenKreditoren name for
                    // name. Every name must be a property of OffenePostenDebitoren and a column of
                    // the target table, or WriteToServer throws.
                    bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    bulkCopy.ColumnMappings.Add("WjId", "WjId");
                    bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                    bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                    bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    bulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                    bulkCopy.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                    bulkCopy.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");
                    bulkCopy.ColumnMappings.Add("NETTODATUM", "NETTODATUM");
                    bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                    bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                    bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                    bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
                    bulkCopy.ColumnMappings.Add("KOST2", "KOST2");
                    bulkCopy.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                    bulkCopy.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                    bulkCopy.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                    bulkCopy.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                    bulkCopy.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                    bulkCopy.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");
                    bulkCopy.ColumnMappings.Add("STEUERART", "STEUERART");
                    bulkCopy.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");
                    bulkCopy.ColumnMappings.Add("WHRGID", "WHRGID");
                    bulkCopy.ColumnMappings.Add("WKURS", "WKURS");
                    bulkCopy.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                    bulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                    bulkCopy.ColumnMappings.Add("VERMERK", "VERMERK");
                    bulkCopy.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                    bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                    // Columns are named after OffenePostenDebitoren's public instance properties
                    // and hold text, because no type is given when they are added.
                    DataTable table = new DataTable(typeof(OffenePostenDebitoren).Name);
                    PropertyInfo[] propertyInfo = typeof(OffenePostenDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                    foreach (PropertyInfo property in propertyInfo)
                    {
                        table.Columns.Add(property.Name);
                    }

                    foreach (IDataItem item in list)
                    {
                        // Any item that is not an OffenePostenDebitoren throws here and stops the
                        // batch before anything is sent.
                        OffenePostenDebitoren opd = (OffenePostenDebitoren)item;
                        var values = new object[propertyInfo.Length];

                        for (int i = 0; i < propertyInfo.Length; i++)
                        {
                            // The index ties this value to the column of the same property. For
                            // example, the third property's value fills the third column.
                            values[i] = propertyInfo[i].GetValue(opd, null);
                        }

                        table.Rows.Add(values);
                    }

                    // The caller's list is emptied as soon as the rows are staged.
                    list.Clear();

                    // All staged rows are sent in one call, and only the mapped columns are
                    // included.
                    bulkCopy.WriteToServer(table);
                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception e)
            {
                // The failure is reported only through this dialog, and the method returns
                // normally afterwards.
                MessageBox.Show(e.Message, "Insert_OffenePostenDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Ensures the list is empty on every exit, including exceptions raised before the
                // earlier Clear.
                list.Clear();
                conn.Dispose();
            }
        }

        /// <summary>
        /// Writes OffenePostenKreditoren items to tabellenname by the same route as
        /// Insert_OffenePostenDebitoren, with the same column mapping list and the same cleanup on
        /// success and failure.
        /// </summary>
        internal void Insert_OffenePostenKreditoren(List<IDataItem> list, string tabellenname)
        {
            SqlConnection conn = new SqlConnection("Server = " + Server + " ; Database = " + Dbo + " ; User Id = " + User + " ; Password = " + Password);

            try
            {
                if (conn.State != System.Data.ConnectionState.Open)
                {
                    conn.Open();
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(conn))
                {
                    bulkCopy.DestinationTableName = tabellenname;
                    bulkCopy.BulkCopyTimeout = 0;

                    // Same name list as in Insert_OffenePostenDebitoren. A property or destination
                    // column missing from either side makes the write throw.
                    bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                    bulkCopy.ColumnMappings.Add("WjId", "WjId");
                    bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                    bulkCopy.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                    bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                    bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                    bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    bulkCopy.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                    bulkCopy.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                    bulkCopy.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                    bulkCopy.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");
                    bulkCopy.ColumnMappings.Add("NETTODATUM", "NETTODATUM");
                    bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                    bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                    bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                    bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
                    bulkCopy.ColumnMappings.Add("KOST2", "KOST2");
                    bulkCopy.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                    bulkCopy.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                    bulkCopy.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                    bulkCopy.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                    bulkCopy.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                    bulkCopy.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");
                    bulkCopy.ColumnMappings.Add("STEUERART", "STEUERART");
                    bulkCopy.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");
                    bulkCopy.ColumnMappings.Add("WHRGID", "WHRGID");
                    bulkCopy.ColumnMappings.Add("WKURS", "WKURS");
                    bulkCopy.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                    bulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                    bulkCopy.ColumnMappings.Add("VERMERK", "VERMERK");
                    bulkCopy.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                    bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                    // The staging table's columns come from OffenePostenKreditoren's public
                    // instance properties, in the order reflection returns them.
                    DataTable table = new DataTable(typeof(OffenePostenKreditoren).Name);
                    PropertyInfo[] propertyInfo = typeof(OffenePostenKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                    foreach (PropertyInfo property in propertyInfo)
                    {
                        table.Columns.Add(property.Name);
                    }

                    foreach (IDataItem item in list)
                    {
                        // A list item of another type throws InvalidCastException here, and no row
                        // of the batch is sent.
                        OffenePostenKreditoren opk = (OffenePostenKreditoren)item;
                        var values = new object[propertyInfo.Length];

                        for (int i = 0; i < propertyInfo.Length; i++)
                        {
                            values[i] = propertyInfo[i].GetValue(opk, null);
                        }

                        table.Rows.Add(values);
                    }

                    list.Clear();

                    // The whole table goes to the server in one bulk write. A failure skips the
                    // table cleanup and goes to the catch.
                    bulkCopy.WriteToServer(table);
                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception e)
            {
                // The exception message is shown under this method's name and then swallowed.
                MessageBox.Show(e.Message, "Insert_OffenePostenKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Leaves the list empty even when Open or a cast failed before the Clear inside
                // the try.
                list.Clear();
                conn.Dispose();
            }
        }
        #endregion
    }
}
