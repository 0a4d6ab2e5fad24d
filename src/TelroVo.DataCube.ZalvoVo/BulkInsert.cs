/*
 * Loads lists of data items into SQL Server tables with SqlBulkCopy, and builds a SQL Server
 * connection string from INI configuration. Each Insert_ method opens a connection through
 * Sql_Helper using the class's server, database, user and password fields. It maps a fixed set of
 * same-named columns and copies every public instance property of the item type into a DataTable
 * by reflection. It then writes that table to the named destination and empties the caller's list
 * whatever the outcome. CConnectionStringBS gets a master INI path from a COM object and follows
 * it to a configuration INI with server, database and trusted-connection settings. It then adds a
 * decrypted fixed login; GetConnectionString is its only non-private method.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Reflection;
using System.Data.SqlClient;
using System.Data;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        /// <summary>
        /// Orientierung an Meta Struktur OffenePostenKreditoren
        /// </summary>
        /// <param name="list">Liste der zu importierenden OffenePostenKreditoren-Objekte</param>
        /// <param name="tabellenname">Name der Zieltabelle in der Datenbank</param>
        internal bool Insert_OffenePostenKreditoren(List<IDataItem> list, string tabellenname)
        {
            // Returns true on success and false on any failure; every path, the early returns
            // included, passes through the finally block that empties the caller's list.
            try
            {
                // The helper reports through isNew whether it produced a usable connection; the
                // using block disposes it on every exit.
                using (SqlConnection cnSql = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool isNew))
                {
                    // Korrektur 2019.07.11
                    if (!isNew)
                    {
                        // A connection not reported as new counts as a connection failure, so the
                        // method logs it and returns false without copying anything.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

                    // No external transaction or options are passed, so each WriteToServer call
                    // below stands alone and rows from an earlier batch stay in the table if a
                    // later batch fails.
                    using (SqlBulkCopy sbc = new SqlBulkCopy(cnSql))
                    {
                        // The table name is used as given; a name that does not exist makes
                        // WriteToServer throw, which the catch turns into false.
                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Once any mapping is added, only mapped columns are copied, and each
                        // source name must equal a property name of OffenePostenKreditoren, or
                        // WriteToServer fails because the DataTable has no such column.
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("MandantId", "MandantId");
                        sbc.ColumnMappings.Add("WjId", "WjId");
                        sbc.ColumnMappings.Add("Mandant", "Mandant");
                        sbc.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("KONTO", "KONTO");
                        sbc.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                        sbc.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");
                        sbc.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                        sbc.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                        sbc.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                        sbc.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");
                        sbc.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                        sbc.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");
                        sbc.ColumnMappings.Add("NETTODATUM", "NETTODATUM");
                        sbc.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                        sbc.ColumnMappings.Add("BETRAG", "BETRAG");
                        sbc.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                        sbc.ColumnMappings.Add("KOST1", "KOST1");
                        sbc.ColumnMappings.Add("KOST2", "KOST2");
                        sbc.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                        sbc.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                        sbc.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                        sbc.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                        sbc.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                        sbc.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");
                        sbc.ColumnMappings.Add("STEUERART", "STEUERART");
                        sbc.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");
                        sbc.ColumnMappings.Add("WHRGID", "WHRGID");
                        sbc.ColumnMappings.Add("WKURS", "WKURS");
                        sbc.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                        sbc.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                        sbc.ColumnMappings.Add("VERMERK", "VERMERK");
                        sbc.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                        sbc.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                        // Columns are added without a type, so each is a DataTable string column,
                        // and SQL Server converts the values to the destination column types on
                        // write.
                        DataTable tableData = new DataTable(typeof(OffenePostenKreditoren).Name);
                        // The same property array drives both the column list and each row's
                        // values, so position i in a row always matches column i.
                        PropertyInfo[] pro = typeof(OffenePostenKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (PropertyInfo pi in pro)
                        {
                            tableData.Columns.Add(pi.Name);
                        }

                        // Counts rows added since the last flush, not the total, so the table
                        // never holds more than 50000 rows at once.
                        long z = 0;
                        // The foreach casts each IDataItem to OffenePostenKreditoren; an item of
                        // any other type throws InvalidCastException, which the catch logs and
                        // reports as false.
                        foreach (OffenePostenKreditoren item in list)
                        {
                            object[] row = new object[pro.Length];
                            for (int i = 0; i < pro.Length; i++)
                            {
                                // Reads each property by reflection in declaration order; null
                                // property values are stored as they are.
                                row[i] = pro[i].GetValue((object)item, null);
                            }
                            tableData.Rows.Add(row);
                            z++;

                            // Example: 120000 items flush at 50000 and at 100000, and the final
                            // write below sends the remaining 20000; with exactly 100000 items the
                            // final write gets an empty table.
                            if (z == 50000)
                            {
                                sbc.WriteToServer(tableData);
                                // Clearing keeps the column schema, so the next rows go into the
                                // same structure.
                                tableData.Clear();
                                z = 0;
                            }
                        }
                        // The list is cleared before the last write; the finally block clears it
                        // again, which has no further effect.
                        list.Clear();
                        // Sends whatever rows are left after the last full batch of 50000.
                        sbc.WriteToServer(tableData);
                        tableData.Clear();
                        tableData.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // A message box appears only when the application runs on premise; the error is
                // logged in every case.
                if (Statics.ApplicationRunOnpremise)
                    MessageBox.Show(ex.Message, "Insert_OffenePostenKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs after success, after an exception and after the early connection-failure
                // return, so the caller's list is always empty afterwards.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Orientierung an Meta Struktur TaxElster
        /// </summary>
        /// <param name="list"></param>
        /// <param name="tabellenname"></param>
        internal bool Insert_TaxElster(List<IDataItem> list, string tabellenname)
        {
            // Same flow as Insert_OffenePostenKreditoren, except that all rows are built in one
            // DataTable and written with a single WriteToServer call, with no 50000-row batching.
            try
            {
                // The connection is only used when the helper reports it as new; otherwise the
                // failure is logged and false is returned.
                using (SqlConnection cnSql = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool isNew))
                {
                    // Korrektur 2019.07.11
                    if (!isNew)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

                    using (SqlBulkCopy sbc = new SqlBulkCopy(cnSql))
                    {
                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        // ---------------------------------
                        // Mapping: ggf. alt: generisch mit Tabellenname, sonst neu fest

                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        // Source names must match public properties of TaxElster, because the
                        // DataTable columns are created from exactly those properties.
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("MandantId", "MandantId");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("Mandant", "Mandant");
                        sbc.ColumnMappings.Add("AuftragStatus", "AuftragStatus");
                        sbc.ColumnMappings.Add("AuftragStatusBezeichnung", "AuftragStatusBezeichnung");
                        sbc.ColumnMappings.Add("ProjektNr", "ProjektNr");
                        sbc.ColumnMappings.Add("ProjektBezeichnung", "ProjektBezeichnung");
                        sbc.ColumnMappings.Add("Name1", "Name1");
                        sbc.ColumnMappings.Add("Nr_Name1", "Nr_Name1");
                        sbc.ColumnMappings.Add("Auftragsname", "Auftragsname");
                        sbc.ColumnMappings.Add("AuftragsDatum", "AuftragsDatum");
                        sbc.ColumnMappings.Add("AuftragsDatum_Jahr", "AuftragsDatum_Jahr");
                        sbc.ColumnMappings.Add("AuftragsDatum_Monat", "AuftragsDatum_Monat");
                        sbc.ColumnMappings.Add("AuftragsDatum_Tag", "AuftragsDatum_Tag");
                        sbc.ColumnMappings.Add("ZeitraumValue", "ZeitraumValue");
                        sbc.ColumnMappings.Add("Zeitraum", "Zeitraum");
                        sbc.ColumnMappings.Add("Zeitraum_Jahr", "Zeitraum_Jahr");
                        sbc.ColumnMappings.Add("Zeitraum_Monat", "Zeitraum_Monat");
                        sbc.ColumnMappings.Add("Zeitraum_Tag", "Zeitraum_Tag");
                        sbc.ColumnMappings.Add("UnterfallArt", "UnterfallArt");
                        sbc.ColumnMappings.Add("UnterfallArtBezeichnung", "UnterfallArtBezeichnung");
                        sbc.ColumnMappings.Add("Gesamtbetrag", "Gesamtbetrag");
                        sbc.ColumnMappings.Add("Transferticket", "Transferticket");
                        sbc.ColumnMappings.Add("Betreff", "Betreff");
                        sbc.ColumnMappings.Add("GeaendertAm", "GeaendertAm");
                        sbc.ColumnMappings.Add("GeaendertAm_Jahr", "GeaendertAm_Jahr");
                        sbc.ColumnMappings.Add("GeaendertAm_Monat", "GeaendertAm_Monat");
                        sbc.ColumnMappings.Add("GeaendertAm_Tag", "GeaendertAm_Tag");
                        sbc.ColumnMappings.Add("GeaendertVon", "GeaendertVon");
                        sbc.ColumnMappings.Add("DatenuebermittlungAm", "DatenuebermittlungAm");
                        sbc.ColumnMappings.Add("DatenuebermittlungAm_Jahr", "DatenuebermittlungAm_Jahr");
                        sbc.ColumnMappings.Add("DatenuebermittlungAm_Monat", "DatenuebermittlungAm_Monat");
                        sbc.ColumnMappings.Add("DatenuebermittlungAm_Tag", "DatenuebermittlungAm_Tag");
                        sbc.ColumnMappings.Add("ArchiviertAm", "ArchiviertAm");
                        sbc.ColumnMappings.Add("ArchiviertAm_Jahr", "ArchiviertAm_Jahr");
                        sbc.ColumnMappings.Add("ArchiviertAm_Monat", "ArchiviertAm_Monat");
                        sbc.ColumnMappings.Add("ArchiviertAm_Tag", "ArchiviertAm_Tag");

                        // Columns come from TaxElster's public instance properties and are added
                        // without a type, so they are string columns.
                        DataTable tableData = new DataTable(typeof(TaxElster).Name);
                        PropertyInfo[] pro = typeof(TaxElster).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (PropertyInfo pi in pro)
                        {
                            tableData.Columns.Add(pi.Name);
                        }

                        // Each item is cast to TaxElster; another item type throws
                        // InvalidCastException and the method returns false through the catch.
                        foreach (TaxElster item in list)
                        {
                            object[] row = new object[pro.Length];
                            for (int i = 0; i < pro.Length; i++)
                            {
                                row[i] = pro[i].GetValue((object)item, null);
                            }
                            tableData.Rows.Add(row);
                        }
                        list.Clear();

                        // The whole list goes to the server in one call, so memory grows with the
                        // list size.
                        sbc.WriteToServer(tableData);
                        tableData.Clear();
                        tableData.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The message box is shown only on premise; the exception is logged either way.
                if (Statics.ApplicationRunOnpremise)
                    MessageBox.Show(ex.Message, "Insert_TaxElster", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Empties the caller's list on success, failure and early return alike.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Orientierung an Meta Struktur Zahlungskonditionen
        /// </summary>
        /// <param name="list"></param>
        /// <param name="tabellenname"></param>
        internal bool Insert_Zahlungskonditionen(List<IDataItem> list, string tabellenname)
        {
            // Inserts payment conditions, but first checks whether the destination already holds
            // rows for the organisation of the list, and skips the insert entirely if so.
            try
            {
                // Only a connection reported as new is used; otherwise false is returned after
                // logging.
                using (SqlConnection cnSql = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool isNew))
                {
                    // Korrektur 2019.07.11
                    if (!isNew)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy", null);
                        return false;
                    }

            // Takes OrgIdName from the first item that is a Zahlungskonditionen, so the whole list
            // is skipped or inserted based on that one value.
            string testOrg = null;
            foreach (var item in list)
            {
                if (item is Zahlungskonditionen zkItem)
                {
                    testOrg = zkItem.OrgIdName;
                    break;
                }
            }
            // With no Zahlungskonditionen item or an empty OrgIdName, the check is skipped and the
            // insert always runs.
            if (!string.IsNullOrEmpty(testOrg))
            {
                // Bracket-quotes each dot-separated part after trimming existing brackets and
                // doubling inner closing brackets; for example dbo.Zahlungskonditionen and
                // [dbo].[Zahlungskonditionen] both become [dbo].[Zahlungskonditionen].
                string quotedTable = string.Join(".", tabellenname.Split('.').Select(p => "[" + p.Trim('[', ']').Replace("]", "]]") + "]"));
                // The organisation value is passed as a parameter; only the table name is built
                // into the command text.
                using (SqlCommand cmd = new SqlCommand("SELECT COUNT(*) FROM " + quotedTable + " WHERE OrgIdName = @OrgIdName", cnSql))
                {
                    cmd.Parameters.AddWithValue("@OrgIdName", testOrg);
                    // COUNT(*) returns an int, so the direct cast holds; a missing table throws
                    // here and leads to false.
                    int existing = (int)cmd.ExecuteScalar();
                    // Existing rows for this organisation count as success: the method returns
                    // true without inserting, and the finally block still clears the list.
                    if (existing > 0) return true;
                }
            }

                    // Reached only when no rows for the organisation were found or no organisation
                    // value was available.
                    using (SqlBulkCopy sbc = new SqlBulkCopy(cnSql))
                    {
                        sbc.DestinationTableName = tabellenname;
                        sbc.BulkCopyTimeout = Statics.TimeoutInsert;

                        // ---------------------------------
                        // Mapping: ggf. alt: generisch mit Tabellenname, sonst neu fest

                        sbc.ColumnMappings.Add("OrgId", "OrgId");
                        // Each source name must match a public property of Zahlungskonditionen,
                        // which defines the DataTable columns below.
                        sbc.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sbc.ColumnMappings.Add("ZkId", "ZkId");
                        sbc.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sbc.ColumnMappings.Add("Nummer", "Nummer");
                        sbc.ColumnMappings.Add("Bezeichnung", "Bezeichnung");
                        sbc.ColumnMappings.Add("Nr_Bezeichnung", "Nr_Bezeichnung");
                        sbc.ColumnMappings.Add("NettoTage", "NettoTage");
                        sbc.ColumnMappings.Add("SkontoProzent1", "SkontoProzent1");
                        sbc.ColumnMappings.Add("SkontoProzent2", "SkontoProzent2");
                        sbc.ColumnMappings.Add("SkontoProzent3", "SkontoProzent3");
                        sbc.ColumnMappings.Add("SkontoTage1", "SkontoTage1");
                        sbc.ColumnMappings.Add("SkontoTage2", "SkontoTage2");
                        sbc.ColumnMappings.Add("SkontoTage3", "SkontoTage3");
                        sbc.ColumnMappings.Add("SkontoNettoFix", "SkontoNettoFix");
                 
                        // Columns are untyped, so they are string columns filled from property
                        // values by reflection.
                        DataTable tableData = new DataTable(typeof(Zahlungskonditionen).Name);
                        PropertyInfo[] pro = typeof(Zahlungskonditionen).GetProperties(BindingFlags.Public | BindingFlags.Instance);

                        foreach (PropertyInfo pi in pro)
                        {
                            tableData.Columns.Add(pi.Name);
                        }

                        // Each item is cast to Zahlungskonditionen; another item type throws
                        // InvalidCastException and ends in the catch.
                        foreach (Zahlungskonditionen item in list)
                        {
                            object[] row = new object[pro.Length];
                            for (int i = 0; i < pro.Length; i++)
                            {
                                row[i] = pro[i].GetValue((object)item, null);
                            }
                            tableData.Rows.Add(row);
                        }
                        list.Clear();

                        // The list is written in one call, with no batching.
                        sbc.WriteToServer(tableData);
                        tableData.Clear();
                        tableData.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // A message box appears only on premise; logging always happens.
                if (Statics.ApplicationRunOnpremise)
                    MessageBox.Show(ex.Message, "Insert_Zahlungskonditionen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Clears the caller's list on every exit path, including the skip when rows
                // already exist.
                list.Clear();
            }
            return true;
        }
    }

    /// <summary>
    /// Builds a SQL Server connection string: GetConnectionString reads the master INI path through
    /// COM, _BuildConnectString10itUser sets the fixed login, and _BuildConnectString reads server
    /// and database from the configuration INI and assembles the string.
    /// </summary>
    class CConnectionStringBS
    {
        /// <summary>
        /// Key under section RELATIV of the configuration INI whose value holds server and database
        /// separated by the last backslash.
        /// </summary>
        private readonly string DatabaseToken = "DATABASE";
        /// <summary>
        /// Section name used for the KONF, INIDIR, CommandTimeout and TrustedConnection keys.
        /// </summary>
        private readonly string SectionDaten = "DATEN";
        /// <summary>
        /// Key in the master INI naming the directory that holds the configuration INI.
        /// </summary>
        private readonly string IniDirToken = "INIDIR";
        /// <summary>
        /// Key in the master INI naming the configuration INI file without extension; DateN is used
        /// when it is missing.
        /// </summary>
        private readonly string ConfigNameToken = "KONF";
        /// <summary>
        /// Path of the master INI, set by GetConnectionString from the COM property before any INI
        /// reading.
        /// </summary>
        private string INIFILE = string.Empty;
        /// <summary>
        /// When empty, the configuration INI is located through the master INI; otherwise DateN.ini
        /// is read directly from this directory.
        /// </summary>
        private string DataPath = string.Empty;
        /// <summary>
        /// Filled from the INI by _BuildConnectString when it and _Server are both null, and reused
        /// on later builds.
        /// </summary>
        public string _Database = null;
        /// <summary>
        /// Ends up as the directory that contains the configuration INI that was found.
        /// </summary>
        private string _IniDir = null;
        private string _Password = null;
        private string _Server = null;
        private string _User = null;
        private string _ConnectionString;

        private readonly string TimeoutToken = "CommandTimeout";
        /// <summary>
        /// Defaults to 120 and is replaced only when the CommandTimeout key parses as an integer.
        /// </summary>
        private int _commandTimeout = 120;
        private readonly string IntegratedSecurityToken = "TrustedConnection";
        /// <summary>
        /// Cached result of the TrustedConnection setting, reused when server and database are
        /// already known.
        /// </summary>
        private bool _UseIntegratedSecurity = false;

        /// <summary>
        /// Helper Class zum Zugriff auf verschlüsselte Werte
        /// </summary>
        private static class EncryptionHelper
        {
            #region API import for encryption

            /// <summary>
            /// Encrypts data.
            /// </summary>
            /// <param name="key">The key.</param>
            /// <param name="lengthD">Length of the source.</param>
            /// <param name="testD">The source.</param>
            /// <param name="textH">The destination.</param>
            /// <returns></returns>
            [DllImport("srpsystools.dll", EntryPoint = "StringCrossFootRH", CharSet = CharSet.Ansi)]
            private static extern ulong StringCrossFootRH(int key, int lengthD, StringBuilder testD, StringBuilder textH);

            /// <summary>
            /// Decrypts data.
            /// </summary>
            /// <param name="key">The key.</param>
            /// <param name="lengthD">Length of the source.</param>
            /// <param name="testD">The source.</param>
            /// <param name="textH">The destination.</param>
            /// <returns></returns>
            [DllImport("srpsystools.dll", EntryPoint = "StringCrossFootRD", CharSet = CharSet.Ansi)]
            private static extern ulong StringCrossFootRD(int key, int lengthD, StringBuilder testD, StringBuilder textH);

            #endregion API import for encryption

            /// <summary>
            /// Decrypts the value.
            /// </summary>
            /// <param name="key">The key.</param>
            /// <param name="encryptedValue">The encrypted value.</param>
            /// <returns></returns>
            public static string Decrypt(int key, string encryptedValue)
            {
                // Hands the encrypted text to the native decrypt routine and returns at most half
                // as many characters as the input has.
                StringBuilder testD = new StringBuilder(encryptedValue);

                int lengthH;

                // The plain text is taken to be half the encrypted length, rounded down by integer
                // division; a 10-character input gives 5.
                lengthH = testD.Length / 2;

                // The capacity sets the buffer the native routine writes into.
                StringBuilder sbPlain = new StringBuilder(lengthH);

                // The native return value is ignored; only the buffer contents are used.
                StringCrossFootRD(key, testD.Length, testD, sbPlain);

                // Cuts the result to the expected plain length in case the buffer holds more
                // characters.
                if (sbPlain.Length > lengthH)
                    return sbPlain.ToString().Substring(0, lengthH);
                else
                    return sbPlain.ToString();
            }

            /// <summary>
            /// Encrypts the value.
            /// </summary>
            /// <param name="key">The key.</param>
            /// <param name="value">The plain value.</param>
            /// <returns></returns>
            public static string Encrypt(int key, string value)
            {
                // Mirror of Decrypt: the output buffer gets twice the plain length, matching the
                // half-length rule Decrypt applies.
                StringBuilder sbPlain = new StringBuilder(value);

                StringBuilder sbEncrypt = new StringBuilder(sbPlain.Length * 2);

                // The native return value is ignored; the result is whatever the routine wrote
                // into sbEncrypt.
                StringCrossFootRH(key, sbPlain.Length, sbPlain, sbEncrypt);

                // A 5-character input gives a buffer of capacity 10.
                return sbEncrypt.ToString();
            }
        }

        /// <summary>
        /// Helper Class zum Zugriff auf verschlüsselte Werte User f. NET Anwendungen
        /// </summary>
        private static class EncryptedValues
        {
            /// <summary>
            /// Gets the user.
            /// </summary>
            /// <value>The user.</value>
            public static string SqlServerUser
            {
                // Decrypted on every access with key 5; nothing is cached.
                get { return EncryptionHelper.Decrypt(5, "H\\SPSSM"); }
            }

            /// <summary>
            /// Gets the password.
            /// </summary>
            /// <value>The password.</value>
            public static string SqlServerPassword
            {
                // Also decrypted on every access with key 5.
                get { return EncryptionHelper.Decrypt(5, "LM_WA"); }
            }
        }

        /// <summary>
        /// _S the read ini file.
        /// </summary>
        private void _ReadIniFile(ref string server, ref string db, ref bool useIntegratedSecurity)
        {
            // Only selects the source; both branches fill server, db and useIntegratedSecurity
            // through the ref parameters.
            if (string.IsNullOrEmpty(DataPath))
                _ReadIniFileFromWacIni(ref server, ref db, ref useIntegratedSecurity);
            else
                _ReadIniFileFromDataPath(ref server, ref db, ref useIntegratedSecurity);
        }

        /// <summary>
        /// Resolves the configuration INI through the master INI at INIFILE, then reads database,
        /// timeout and trusted-connection settings from it.
        /// </summary>
        private void _ReadIniFileFromWacIni(ref string server, ref string db, ref bool useIntegratedSecurity)
        {
            IniFile iniFile = new IniFile(INIFILE, false);

            // Konfigurationsdatei auf Basis INIFILE bestimmen 
            string Konf = iniFile.GetString(SectionDaten, ConfigNameToken);
            // A missing INIDIR key is seen as null, which triggers the fallback below.
            _IniDir = iniFile.GetString(SectionDaten, IniDirToken);

            // Without INIDIR, a fixed literal directory value is used only if the master INI file
            // exists; otherwise FileNotFoundException is thrown.
            if (_IniDir == null)
            {
                //  04.08.2014 Ausnahmeapplikationen (>2.650.000 Datens.ätze in SpMuster)
                //             setzen INIDIR immer, deshalb: nur wenn die wie angegebene
                //             WAC.ini im ausführenden Verzeichnis ist
                //             (also bei normalen Anwendung) vereinfachen:
                if (System.IO.File.Exists(iniFile.GetFileName()))
                    _IniDir = "(INIDIR)";
                else
                {
                    throw new System.IO.FileNotFoundException(
                        "Die Datei " + iniFile.GetFileName() + " wurde nicht gefunden.");
                }
            }

            // A missing KONF key falls back to the DateN configuration name.
            if (Konf == null) 
                Konf = "DateN";

            // For example, an INIDIR of C:\Conf and KONF of Daten give C:\Conf\Daten.ini.
            string DateNIni = System.IO.Path.Combine(_IniDir, Konf + ".ini");
            // The configuration INI must exist; otherwise FileNotFoundException names both the
            // master INI and the missing file.
            if (!System.IO.File.Exists(DateNIni))
            {
                throw new System.IO.FileNotFoundException(
                    "Die laut " + iniFile.GetFileName() + " erforderliche Konfigurationsdatei " +
                    DateNIni + " wurde nicht gefunden.");
            }
            // Normalises _IniDir to the directory of the file actually found.
            _IniDir = System.IO.Path.GetDirectoryName(DateNIni);

            // Datenbank-Class auf Basis DateNIni auslesen
            IniFile iniSql = new IniFile(DateNIni);

            // Datenbank auslesen
            string con = iniSql.GetString("RELATIV", DatabaseToken);

            int iPos;
            //
            // Timeout auslesen 
            // 29.07.2014 normalerweise ist diese Option nicht in den 
            //            Anwendungskonfigurationsdateien enthalten.
            // 15.07.2015 für größere Datenmengen und test
            try
            {
                // A missing or non-numeric value makes int.Parse throw; the empty catch keeps the
                // previous _commandTimeout, 120 by default.
                string sITimeout = iniSql.GetString(SectionDaten, TimeoutToken);
                _commandTimeout = int.Parse(sITimeout);
            }
            catch (Exception)
            { }

            //
            // Integrierte Sicherheit auslesen
            // 18.08.2014 normalerweise ist diese Option nicht in den 
            //            Anwendungskonfigurationsdateien enthalten.
            useIntegratedSecurity = false;
            try
            {
                // Only the exact value -1, after trimming, switches to integrated security; any
                // other value, absence or read error leaves it false.
                string sItIntegratedSecurity = iniSql.GetString(SectionDaten, IntegratedSecurityToken);
                if (!string.IsNullOrEmpty(sItIntegratedSecurity) && ("-1" == sItIntegratedSecurity.Trim()))
                    useIntegratedSecurity = true;
            }
            catch
            {
                // Read errors here never stop the connection build; they just mean SQL
                // authentication.
                useIntegratedSecurity = false;
            }

            //
            // Server und Datenbank trennen
            iPos = con.LastIndexOf("\\");
            // Splits at the last backslash, so SRV\INST\DB gives server SRV\INST and database DB;
            // a value without a backslash makes Substring throw ArgumentOutOfRangeException, and a
            // missing value throws on the null string.
            server = con.Substring(0, iPos);
            db = con.Substring(iPos + 1);
        }

        /// <summary>
        /// Same reading as _ReadIniFileFromWacIni, but DateN.ini is taken directly from DataPath,
        /// with no master INI lookup.
        /// </summary>
        private void _ReadIniFileFromDataPath(ref string server, ref string db, ref bool useIntegratedSecurity)
        {
            _IniDir = DataPath;

            // This path always uses DateN.ini; no KONF key is read.
            string Konf = "DateN";

            string DateNIni = System.IO.Path.Combine(_IniDir, Konf + ".ini");
            // A missing DateN.ini in DataPath throws FileNotFoundException.
            if (!System.IO.File.Exists(DateNIni))
            {
                throw new System.IO.FileNotFoundException(
                    "Die erforderliche Konfigurationsdatei " +
                    DateNIni + " wurde nicht gefunden.");
            }
            _IniDir = System.IO.Path.GetDirectoryName(DateNIni);

            // Datenbank-Class auf Basis DateNIni auslesen
            IniFile iniSql = new IniFile(DateNIni);

            // Datenbank auslesen
            string con = iniSql.GetString("RELATIV", DatabaseToken);

            int iPos;
            //
            // Timeout auslesen 
            // 29.07.2014 normalerweise ist diese Option nicht in den 
            //            Anwendungskonfigurationsdateien enthalten.
            // 15.07.2015 für größere Datenmengen und test
            try
            {
                // Unparsable or missing values are ignored and keep the current timeout.
                string sITimeout = iniSql.GetString(SectionDaten, TimeoutToken);
                _commandTimeout = int.Parse(sITimeout);
            }
            catch (Exception)
            { }

            //
            // Integrierte Sicherheit auslesen
            // 18.08.2014 normalerweise ist diese Option nicht in den 
            //            Anwendungskonfigurationsdateien enthalten.
            useIntegratedSecurity = false;
            try
            {
                string sItIntegratedSecurity = iniSql.GetString(SectionDaten, IntegratedSecurityToken);
                // Integrated security is enabled only by the trimmed value -1.
                if (!string.IsNullOrEmpty(sItIntegratedSecurity) && ("-1" == sItIntegratedSecurity.Trim()))
                    useIntegratedSecurity = true;
            }
            catch
            {
                useIntegratedSecurity = false;
            }

            //
            // Server und Datenbank trennen
            iPos = con.LastIndexOf("\\");
            // Server is everything before the last backslash and database everything after it;
            // with no backslash Substring throws.
            server = con.Substring(0, iPos);
            db = con.Substring(iPos + 1);
        }

        /// <summary>
        /// Builds the connect string with the fixed user.
        /// </summary>
        private void _BuildConnectString10itUser()
        {
            //autorisierung mit hartem Benutzer Benutzer

            _User = EncryptedValues.SqlServerUser;
            // Clearing server and database below forces _BuildConnectString to read them from the
            // INI again on every call.
            _Password = EncryptedValues.SqlServerPassword;
            _Server = null;
            _Database = null;

            // Builds with the decrypted login, which is used unless the INI requests integrated
            // security.
            _BuildConnectString();
        }

        /// <summary>
        /// Builds the connect string.
        /// </summary>
        private void _BuildConnectString()
        {
            // Locals filled either from the INI or from the cached fields, so the assembly below
            // works on one source.
            string server = null;
            string db = null;
            bool useIntegratedSecurity = false;

            // The INI is read only when both fields are null; if either is set, the cached values
            // are used as they are.
            if (_Server == null && _Database == null)
            {
                _ReadIniFile(ref server, ref db, ref useIntegratedSecurity);
                _Server = server;
                _Database = db;
                _UseIntegratedSecurity = useIntegratedSecurity;
            }
            else
            {
                server = _Server;
                db = _Database;
                useIntegratedSecurity = _UseIntegratedSecurity;
            }

            #region Integrierte Sicherheit (active directory)

            // Default is Windows authentication; it stays when no user is set or the INI requests
            // integrated security.
            string strU = "Integrated Security=SSPI;Persist Security Info=True";

            // SQL authentication is used only with a non-empty user and integrated security not
            // requested.
            if ((_User != null) && (_User.Length > 0) && (!useIntegratedSecurity))
            {
                if (_Password == null)
                {
                    // A null password becomes an empty one so the string still holds a password
                    // part.
                    _Password = string.Empty;
                }
                strU = "user id=" + _User + ";password=" + _Password + ";Persist Security Info=True";
            }

            #endregion

            // If server or database is null, _ConnectionString keeps the value it had before this
            // call.
            if (server != null && db != null)
            {
                _ConnectionString = "Data Source=" + server + ";" + strU + ";Initial Catalog=" + db;
            }

            // The application name is appended only when one could be found, to whatever
            // _ConnectionString holds.
            string appName = _GetDefaultApplicationName();
            if (!string.IsNullOrEmpty(appName))
                _ConnectionString = _ConnectionString + ";Application Name=" + appName;
        }

        /// <summary>
        /// Gets the name of the default application.
        /// </summary>
        /// <returns></returns>
        private static string _GetDefaultApplicationName()
        {
            // Uses the entry assembly's name; when there is none, falls back to the executing
            // assembly and, for one specific assembly name, to the product name of the Windows
            // Forms application.
            string appName = null;
            System.Reflection.Assembly ea = System.Reflection.Assembly.GetEntryAssembly();
            if (ea != null)
            {
                appName = ea.GetName().Name;
            }
            else
            {
                ea = System.Reflection.Assembly.GetExecutingAssembly();
                appName = ea.GetName().Name;
                // The comparison ignores case because both sides are lower-case.
                if (appName.ToLower() == "wac.data")
                {
                    // Falls back to an empty string, which the caller treats as no name and does
                    // not append.
                    appName = Application.ProductName ?? "";
                }
            }

            return appName;
        }

        /// <summary>
        /// Object _COM create object.
        /// </summary>
        /// <param name="sProgID">The prog id.</param>
        /// <returns></returns>
        private static object _COMCreateObject(string sProgID)
        {
            // Creates a COM object from a ProgID; an unregistered ProgID gives null from
            // GetTypeFromProgID and leads to ApplicationException.
            try
            {
                Type oType = Type.GetTypeFromProgID(sProgID);
                if (oType != null)
                {
                    return Activator.CreateInstance(oType);
                }
                else
                {
                    throw new ApplicationException("Could not resolve ProgID for " + sProgID + " (Ensure the component is registered properly)");
                }
            }
            catch (Exception ex)
            {
                // Any exception, including the one above, is passed on to the caller.
                throw ex;
            }
        }

        /// <summary>
        /// Gets the connection string.
        /// </summary>
        /// <returns></returns>
        internal string GetConnectionString()
        {
            // With throwOnError true, an unregistered ProgID throws here instead of returning
            // null.
            Type oType = Type.GetTypeFromProgID("srvBS.BSToolsClass", true);
            object oObject = Activator.CreateInstance(oType, true);

            // Reads the master INI path from the COM object's psWacIni property by late binding;
            // this must happen before the build below, which reads INIFILE.
            INIFILE = (string)oType.InvokeMember(
                        "psWacIni",
                        BindingFlags.GetProperty,
                        null,
                        oObject,
                        null);

            // Releases the COM object right after reading the path, because it is no longer
            // needed.
            Marshal.ReleaseComObject(oObject);

            _BuildConnectString10itUser();

            string ConStr = _ConnectionString;
            // Multiple active result sets are added to every string this method returns, after the
            // application name.
            ConStr += ";MultipleActiveResultSets=True";

            return ConStr;
        }
    }
}
