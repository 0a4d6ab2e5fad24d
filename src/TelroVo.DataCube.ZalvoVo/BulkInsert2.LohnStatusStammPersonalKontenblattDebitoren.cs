/*
 * Writes lists of LohnStatus, StammPersonal and KontenblattDebitoren items into SQL Server tables
 * through SqlBulkCopy. Each method opens its own connection from the instance's server, database,
 * user and password fields and maps a fixed set of same-named columns. It then copies the public
 * properties of every item into a string-typed DataTable by reflection and hands that table, with
 * the connection and the SqlBulkCopy, to WriteToServerWithStringLengthHandling. The bool result
 * reports success; failures are logged, and shown in a message box when
 * Statics.ApplicationRunOnpremise is set. The KontenblattDebitoren method sends rows in batches of
 * 50,000 and, unlike the other two, leaves the caller's list filled when it fails.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;

#endregion

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        /// <summary>
        /// Bulk-copies the LohnStatus items of the list into the table named by tabellenname in a
        /// single write. Exceptions raised in the try are logged and not rethrown; the method then
        /// returns false.
        /// </summary>
        internal bool Insert_Lohn_LohnStatus(List<IDataItem> list, string tabellenname)
        {
            // The early return on a failed connection also sits inside this try, so the finally
            // below empties the list on that path too, not only after a write or an exception.
            try
            {
                // The helper returns the connection together with an out flag that says whether it
                // could be opened; the using block disposes the connection on every exit,
                // including the early return below.
                using (SqlConnection myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(this.server, this.database, this.user, this.password, out var connectionSucceeded))
                {
                    // On a failed connection nothing is copied, and the false result still passes
                    // through the finally, so the items are dropped without being written.
                    if (!connectionSucceeded)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    // SqlBulkCopy works over the connection it is given and does not dispose it,
                    // which is why the connection has its own outer using.
                    using (SqlBulkCopy bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        // The destination is whatever table name the caller passes, so this method
                        // can fill any table whose columns carry the mapped names.
                        bulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is in seconds and applies to each write made with this
                        // SqlBulkCopy; zero would mean no limit.
                        bulkCopy.BulkCopyTimeout = TelroVo.DataCube.Parameter.Statics.TimeoutInsert;

                        // Once any mapping exists, SqlBulkCopy sends only mapped columns, and any
                        // other DataTable column built from a LohnStatus property is left out.
                        // Each source name must match a property name exactly, because the
                        // DataTable columns are created from those names; a mapping with no such
                        // column makes the write fail.
                        bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy.ColumnMappings.Add("Mandant", "Mandant");

                        // The month is sent both whole and as separate year and month columns,
                        // each read from its own property rather than derived here.
                        bulkCopy.ColumnMappings.Add("AbrMonat", "AbrMonat");
                        bulkCopy.ColumnMappings.Add("AbrMonat_Year", "AbrMonat_Year");
                        bulkCopy.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");

                        // Every status flag maps one-to-one by name, so adding a column needs a
                        // property on LohnStatus, a column in the table and a mapping line here.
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

                        // The table is only a transfer buffer; its name, taken from the type, has
                        // no effect on which table receives the rows.
                        DataTable dt = new DataTable(typeof(LohnStatus).Name);
                        // GetProperties returns no guaranteed order, but this one Props array
                        // drives both the column list and each value array, so value i always
                        // lands in column i.
                        PropertyInfo[] Props = typeof(LohnStatus).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo prop in Props)
                        {
                            // A column added by name alone is typed as string, so every value is
                            // stored as text and converted to the destination column type during
                            // the bulk copy.
                            dt.Columns.Add(prop.Name);
                        }

                        // The foreach casts each IDataItem to LohnStatus; an item of another type
                        // throws InvalidCastException, which the catch turns into a false result.
                        foreach (LohnStatus item in list)
                        {
                            object[] values = new object[Props.Length];
                            for (int i = 0; i < Props.Length; i++)
                            {
                                // A null property value becomes the column's default, DBNull, in
                                // the row and is written as NULL.
                                values[i] = Props[i].GetValue(item, null);
                            }
                            // All rows are built before anything is written, so the data is held
                            // both as items and as table rows until the list is cleared.
                            dt.Rows.Add(values);
                        }

                        // Clearing here means the list no longer holds the items while the write
                        // runs; the DataTable now carries the data.
                        list.Clear();

                        // All rows go out in one call; for an empty list this call gets a table
                        // with zero rows.
                        this.WriteToServerWithStringLengthHandling(myConnection, bulkCopy, dt);

                        dt.Clear();
                        dt.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The message box appears only when the application runs on premise, with the
                // method name as caption, and it blocks until the user closes it.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Lohn_LohnStatus", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // The exception is logged whether or not the box was shown, and the method then
                // reports failure.
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs after the returns in the try and after the catch, so the list is empty when
                // the method exits, whether it succeeded, failed to connect or threw.
                list.Clear();
            }
            // Reached only when the write returns without an exception.
            return true;
        }

        /// <summary>
        /// Bulk-copies StammPersonal items into the table named by tabellenname in a single write,
        /// with the same connection check, mapping, reflection and cleanup steps as
        /// Insert_Lohn_LohnStatus; failures are logged and give false, and the finally empties the
        /// list in every case.
        /// </summary>
        internal bool Insert_Lohn_StammPersonal(List<IDataItem> list, string tabellenname)
        {
            try
            {
                // Connection handling matches the method above: the out flag decides whether any
                // copy happens, and the using block closes the connection on every exit.
                using (SqlConnection myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(this.server, this.database, this.user, this.password, out var connectionSucceeded))
                {
                    if (!connectionSucceeded)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (SqlBulkCopy bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = TelroVo.DataCube.Parameter.Statics.TimeoutInsert;

                        // These mappings name the StammPersonal properties that reach the table;
                        // the DataTable gets a column for every public property, but only mapped
                        // ones are sent, and each name here must exist as a property.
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
                        // Dates such as Eintritt, Austritt and GebDatum are sent both whole and as
                        // separate year, month and day columns, each read from its own property.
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
                        // First and last payroll month are each sent whole and split into year and
                        // month, again from separate properties.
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

                        DataTable dt = new DataTable(typeof(StammPersonal).Name);
                        // As above, the shared Props array keeps column order and value order
                        // aligned whatever order reflection returns.
                        PropertyInfo[] Props = typeof(StammPersonal).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo prop in Props)
                        {
                            dt.Columns.Add(prop.Name);
                        }

                        // Any item that is not a StammPersonal throws here and ends the whole copy
                        // with false; no rows are written, because the write comes after this
                        // loop.
                        foreach (StammPersonal item in list)
                        {
                            object[] values = new object[Props.Length];
                            for (int i = 0; i < Props.Length; i++)
                            {
                                values[i] = Props[i].GetValue(item, null);
                            }
                            dt.Rows.Add(values);
                        }

                        // The list is emptied before the write; the finally clears it again, which
                        // is harmless on an empty list.
                        list.Clear();

                        // One write carries every row, so the table size grows with the list size.
                        this.WriteToServerWithStringLengthHandling(myConnection, bulkCopy, dt);

                        dt.Clear();
                        dt.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Shown only on premise, with this method's name as caption; the exception is then
                // logged.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_Lohn_StammPersonal", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Guarantees an empty list on every exit, including the early return after a
                // failed connection.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Bulk-copies KontenblattDebitoren items into tabellenname in batches of 50,000 rows over
        /// one connection and one SqlBulkCopy. Unlike the two methods above it has no finally, so
        /// the list is cleared only on the success path and still holds its items when the
        /// connection fails or an exception is thrown.
        /// </summary>
        internal bool Insert_KontenblattDebitoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection myConnection = Sql_Helper.ErstelleVerbindung_Datenbank(this.server, this.database, this.user, this.password, out var connectionSucceeded))
                {
                    // A failed connection returns false with the caller's list untouched, because
                    // no finally clears it here.
                    if (!connectionSucceeded)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (SqlBulkCopy bulkCopy = new SqlBulkCopy(myConnection))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = TelroVo.DataCube.Parameter.Statics.TimeoutInsert;

                        // The mappings start at OrgIdName; KontenblattDebitoren properties without
                        // a mapping stay in the DataTable but are not sent.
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
                        // The document date is sent whole, under a second name, and split into
                        // year, month and day, each from its own property.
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
                        // The twenty free-field columns are mapped one by one, so changing their
                        // number on the type or in the table needs matching lines here.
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

                        DataTable dt = new DataTable(typeof(KontenblattDebitoren).Name);
                        // Columns and values again come from the same Props array, so they stay
                        // aligned across every batch.
                        PropertyInfo[] Props = typeof(KontenblattDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo prop in Props)
                        {
                            dt.Columns.Add(prop.Name);
                        }

                        // lix counts rows added since the last write and is reset after each
                        // batch, so it never passes 50,000.
                        long lix = 0;
                        // An item of another type throws InvalidCastException here; rows from
                        // batches already sent are not taken back by this method.
                        foreach (KontenblattDebitoren item in list)
                        {
                            object[] values = new object[Props.Length];
                            for (int i = 0; i < Props.Length; i++)
                            {
                                values[i] = Props[i].GetValue(item, null);
                            }
                            dt.Rows.Add(values);
                            ++lix;

                            // Batching caps the buffer at 50,000 rows. For 120,000 items the
                            // writes carry 50,000, then 50,000, then the 20,000 left over in the
                            // call after the loop.
                            if (lix == 50_000)
                            {
                                // Each batch reuses the same connection and SqlBulkCopy, so the
                                // mappings and timeout set above apply to every batch.
                                this.WriteToServerWithStringLengthHandling(myConnection, bulkCopy, dt);
                                // Clear removes only the rows and keeps the columns, so the next
                                // batch fills the same layout.
                                dt.Clear();
                                lix = 0;
                            }
                        }

                        // Reached after every item has become a row; the list is emptied before
                        // the last write.
                        list.Clear();

                        // Sends the rows left after the last full batch. When the item count is an
                        // exact multiple of 50,000, or the list is empty, this call gets a table
                        // with zero rows.
                        this.WriteToServerWithStringLengthHandling(myConnection, bulkCopy, dt);

                        dt.Clear();
                        dt.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // As in the methods above, the box appears only on premise; MessageBoxIcon.Hand
                // has the same value as MessageBoxIcon.Error, and nameof yields the method name as
                // caption.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, nameof(this.Insert_KontenblattDebitoren), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            // Success is reported only after the final write returns; on this path the list has
            // already been cleared.
            return true;
        }
    }
}
