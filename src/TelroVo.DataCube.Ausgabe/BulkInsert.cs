/*
 * Writes lists of exported records into SQL Server tables with SqlBulkCopy.
 * BulkInsert_To_SqlDatabase picks an insert method by table name and skips empty lists. Each
 * insert method below opens its own connection from the Server, Dbo, User and Password properties,
 * adds named column mappings, copies the items into a DataTable by reflecting over the concrete
 * item type, and writes that table in one bulk operation. The same string acts as the selector and
 * as the destination table name. Errors are shown in a message box instead of being thrown, and
 * the caller's list ends up empty whether or not the write succeeded, so the four properties must
 * be set before the first call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;

using TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
{
    public partial class BulkInsert
    {
        /// <summary>
        /// Database name, placed after Database= in each connection string below; it is read at the
        /// start of every insert, so a change takes effect on the next call.
        /// </summary>
        public string Dbo { get; set; }
        /// <summary>
        /// Server name placed after Server= in the connection string; if it is left unset the key
        /// is empty, the open fails, and the error only appears in a message box.
        /// </summary>
        public string Server { get; set; }
        /// <summary>
        /// Login name sent as User Id=; no integrated security is requested, so the connection
        /// authenticates with this SQL Server login and the password below.
        /// </summary>
        public string User { get; set; }
        /// <summary>
        /// Password for that login, concatenated as plain text into every connection string built
        /// in this class.
        /// </summary>
        public string Password { get; set; }

        /// <summary>
        /// Routes a batch of records to the insert method for its table. TabelleName is both the
        /// case label and the destination table handed on, so it must equal the SQL table name. An
        /// unmatched name or an empty list does nothing and reports nothing. For example,
        /// ("BilanzGuv", 0 items) returns at once; ("Bilanzguv", 5 items) matches no case and the 5
        /// items stay in the list; ("BilanzGuv", 5 items) ends with the list emptied.
        /// </summary>
        public void BulkInsert_To_SqlDatabase(List<IDataItem> list, string TabelleName)
        {
            // The string switch compares exactly and case-sensitively, and there is no default
            // branch, so any other spelling is silently ignored.
            switch (TabelleName)
            {
                case "BilanzGuv":
                    // The empty-list guard is repeated in every case, so no connection is opened
                    // and the destination table is not touched when there is nothing to write.
                    if (list.Count > 0)
                    {
                        Insert_BilanzGuv(list, TabelleName);
                    }
                    break;

                // Debitoren and Kreditoren go to separate methods because each one casts to its
                // own item type; a list of one kind passed under the other's name fails on the
                // first cast.
                case "AusgeziffertePostenDebitoren":
                    if (list.Count > 0)
                    {
                        Insert_AusgeziffertePostenDebitoren(list, TabelleName);
                    }
                    break;

                case "AusgeziffertePostenKreditoren":
                    if (list.Count > 0)
                    {
                        Insert_AusgeziffertePostenKreditoren(list, TabelleName);
                    }
                    break;

                case "FreieFelderMandant":
                    if (list.Count > 0)
                    {
                        Insert_FreieFelderMandant(list, TabelleName);
                    }
                    break;

                case "FreieFelderStamm":
                    if (list.Count > 0)
                    {
                        Insert_FreieFelderStamm(list, TabelleName);
                    }
                    break;

                case "KanzLeistungen":
                    if (list.Count > 0)
                    {
                        Insert_KanzLeistungen(list, TabelleName);
                    }
                    break;

                case "KanzMitarbeiter":
                    if (list.Count > 0)
                    {
                        Insert_KanzMitarbeiter(list, TabelleName);
                    }
                    break;

                case "KanzRechnungsausgangsbuch":
                    if (list.Count > 0)
                    {
                        Insert_KanzRechnungsausgangsbuch(list, TabelleName);
                    }
                    break;

                case "KanzRechnungspositionen":
                    if (list.Count > 0)
                    {
                        Insert_KanzRechnungspositionen(list, TabelleName);
                    }
                    break;

                case "KanzVorgaenge":
                    if (list.Count > 0)
                    {
                        Insert_KanzVorgaenge(list, TabelleName);
                    }
                    break;

                case "KontenblattDebitoren":
                    if (list.Count > 0)
                    {
                        Insert_KontenblattDebitoren(list, TabelleName);
                    }
                    break;

                case "KontenblattKreditoren":
                    if (list.Count > 0)
                    {
                        Insert_KontenblattKreditoren(list, TabelleName);
                    }
                    break;

                case "KontenblattSachkonten":
                    if (list.Count > 0)
                    {
                        Insert_KontenblattSachkonten(list, TabelleName);
                    }
                    break;

                case "Kost1Bewegung":
                    if (list.Count > 0)
                    {
                        Insert_Kost1Bewegung(list, TabelleName);
                    }
                    break;

                case "Kost1Plan":
                    if (list.Count > 0)
                    {
                        Insert_Kost1Plan(list, TabelleName);
                    }
                    break;

                case "Kost2Bewegung":
                    if (list.Count > 0)
                    {
                        Insert_Kost2Bewegung(list, TabelleName);
                    }
                    break;

                case "Kost2Plan":
                    if (list.Count > 0)
                    {
                        Insert_Kost2Plan(list, TabelleName);
                    }
                    break;

                case "LohnKrankenkassen":
                    if (list.Count > 0)
                    {
                        // The Lohn methods carry an underscore after Lohn but the case label does
                        // not, and the label is what becomes the destination table name.
                        Insert_Lohn_Krankenkassen(list, TabelleName);
                    }
                    break;

                case "LohnLohnarten":
                    if (list.Count > 0)
                    {
                        Insert_Lohn_Lohnarten(list, TabelleName);
                    }
                    break;

                case "LohnBewegungen":
                    if (list.Count > 0)
                    {
                        Insert_Lohn_Bewegungen(list, TabelleName);
                    }
                    break;

                case "LohnKonten":
                    if (list.Count > 0)
                    {
                        Insert_Lohn_LohnKonten(list, TabelleName);
                    }
                    break;

                case "LohnStatus":
                    if (list.Count > 0)
                    {
                        Insert_Lohn_LohnStatus(list, TabelleName);
                    }
                    break;

                case "OffenePostenDebitoren":
                    if (list.Count > 0)
                    {
                        Insert_OffenePostenDebitoren(list, TabelleName);
                    }
                    break;

                case "OffenePostenKreditoren":
                    if (list.Count > 0)
                    {
                        Insert_OffenePostenKreditoren(list, TabelleName);
                    }
                    break;

                case "SaldenDebitoren":
                    if (list.Count > 0)
                    {
                        Insert_SaldenDebitoren(list, TabelleName);
                    }
                    break;

                case "SaldenKreditoren":
                    if (list.Count > 0)
                    {
                        Insert_SaldenKreditoren(list, TabelleName);
                    }
                    break;

                case "SaldenSachkonten":
                    if (list.Count > 0)
                    {
                        Insert_SaldenSachkonten(list, TabelleName);
                    }
                    break;

                case "StammDebitoren":
                    if (list.Count > 0)
                    {
                        Insert_StammDebitoren(list, TabelleName);
                    }
                    break;

                case "StammKreditoren":
                    if (list.Count > 0)
                    {
                        Insert_StammKreditoren(list, TabelleName);
                    }
                    break;

                case "StammKost1":
                    if (list.Count > 0)
                    {
                        Insert_StammKost1(list, TabelleName);
                    }
                    break;

                case "StammKost2":
                    if (list.Count > 0)
                    {
                        Insert_StammKost2(list, TabelleName);
                    }
                    break;

                // The StammMandant insert expects every item in the list to be a StammMandant.
                case "StammMandant":
                    if (list.Count > 0)
                    {
                        Insert_StammMandant(list, TabelleName);
                    }
                    break;

                case "StammPersonal":
                    if (list.Count > 0)
                    {
                        Insert_StammPersonal(list, TabelleName);
                    }
                    break;

                case "StammSachkonten":
                    if (list.Count > 0)
                    {
                        Insert_StammSachkonten(list, TabelleName);
                    }
                    break;

                case "StammUnterkonten":
                    if (list.Count > 0)
                    {
                        Insert_StammUnterkonten(list, TabelleName);
                    }
                    break;

                // The Wirtschaftsjahre insert expects every item to be a Wirtschaftsjahre.
                case "Wirtschaftsjahre":
                    if (list.Count > 0)
                    {
                        Insert_Wirtschaftsjahre(list, TabelleName);
                    }
                    break;
            }
        }

        #region Report-BilanzGuv
        // Report-BilanzGuv
        internal void Insert_BilanzGuv(List<IDataItem> list, string tabellenname)
        {
            // Writes Report_Bilanz items to the named table. A new connection is built on every
            // call from the current property values and disposed in finally, so no connection is
            // shared between inserts or kept between calls.
            SqlConnection conn = new SqlConnection
            {
                ConnectionString =
                "Server = " + Server + " ; " + 
                "Database = " + Dbo + " ; " +
                "User Id = " + User + " ; " + 
                "Password = " + Password
            };

            // Every failure from here on is caught below and shown to the user, including open,
            // cast, reflection and write errors. Nothing is rethrown, so the caller cannot tell a
            // failed write from a successful one.
            try
            {
                // A connection created just above is always closed, so this check always leads to
                // Open.
                if (conn.State != ConnectionState.Open)
                {
                    conn.Open();
                }

                // The bulk copy borrows an already open connection, so disposing it at the end of
                // the using block leaves that connection to conn.Dispose in finally.
                using (var sqlBulk = new SqlBulkCopy(conn))
                {
                    // The table name is the dispatcher's case label, passed through unchanged.
                    sqlBulk.DestinationTableName = tabellenname;
                    // Zero removes the time limit, so a large batch waits as long as the server
                    // needs instead of failing after the default 30 seconds.
                    sqlBulk.BulkCopyTimeout = 0;

                    // Once any mapping exists, only mapped columns are copied. A source name that
                    // no DataTable column carries, or a destination name the table lacks, makes
                    // WriteToServer throw. The source names must therefore equal Report_Bilanz
                    // property names.
                    sqlBulk.ColumnMappings.Add("OrgId", "OrgId");                                                                                   // 01
                    sqlBulk.ColumnMappings.Add("OrgIdName", "OrgIdName");                                                                           // 02
                    sqlBulk.ColumnMappings.Add("Exportdatum", "Exportdatum");                                                                       // 03

                    sqlBulk.ColumnMappings.Add("MandantId", "MandantId");                                                                           // 04
                    sqlBulk.ColumnMappings.Add("WjId", "WjId");                                                                                     // 05

                    sqlBulk.ColumnMappings.Add("Mandant", "Mandant");                                                                               // 06
                    sqlBulk.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");                                                               // 07
                    sqlBulk.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");                                                   // 08
                    sqlBulk.ColumnMappings.Add("WirtschaftsjahrEnde", "WirtschaftsjahrEnde");                                                       // 09

                    sqlBulk.ColumnMappings.Add("JahrAnfang", "JahrAnfang");                                                                         // 10
                    sqlBulk.ColumnMappings.Add("JahrEnde", "JahrEnde");                                                                             // 11

                    sqlBulk.ColumnMappings.Add("Kontenrahmen", "Kontenrahmen");                                                                     // 12
                    sqlBulk.ColumnMappings.Add("Versteuerung", "Versteuerung");                                                                     // 13
                    
                    sqlBulk.ColumnMappings.Add("Status", "Status");
                    sqlBulk.ColumnMappings.Add("StandardBilanzSchema", "StandardBilanzSchema");                                                     // 14

                    sqlBulk.ColumnMappings.Add("Ebene0", "Ebene0");                                                                                 // 15
                    sqlBulk.ColumnMappings.Add("BilPos", "BilPos");                                                                                 // 16
                    sqlBulk.ColumnMappings.Add("BilPos_Text", "BilPos_Text");                                                                       // 17

                    sqlBulk.ColumnMappings.Add("Format", "Format");                                                                                 // 18
                    sqlBulk.ColumnMappings.Add("Gliederung", "Gliederung");                                                                         // 19

                    sqlBulk.ColumnMappings.Add("Auswertungskreis", "Auswertungskreis");                                                             // 20
                    sqlBulk.ColumnMappings.Add("AuswertungskreisName", "AuswertungskreisName");                                                     // 21
                    sqlBulk.ColumnMappings.Add("AuswertungskreisMatchcode", "AuswertungskreisMatchcode");                                           // 22

                    sqlBulk.ColumnMappings.Add("Bezeichnung", "Bezeichnung");                                                                       // 23
                    sqlBulk.ColumnMappings.Add("ReportValue", "ReportValue");                                                                       // 24

                    sqlBulk.ColumnMappings.Add("Konto", "Konto");                                                                                   // 25
                    sqlBulk.ColumnMappings.Add("KontoBezeichnung", "KontoBezeichnung");                                                             // 26
                    sqlBulk.ColumnMappings.Add("KontoMatchcode", "KontoMatchcode");                                                                 // 27

                    sqlBulk.ColumnMappings.Add("AB", "AB");                                                                                         // 28
                    sqlBulk.ColumnMappings.Add("Soll", "Soll");                                                                                     // 29
                    sqlBulk.ColumnMappings.Add("Haben", "Haben");                                                                                   // 30
                    // Saldo is the last mapping. A new Report_Bilanz property reaches the database
                    // only after a mapping line for it is added here.
                    sqlBulk.ColumnMappings.Add("Saldo", "Saldo");


                    // Mappings are only checked when WriteToServer runs, so building the table
                    // after adding them is fine. The DataTable's name has no effect on where the
                    // rows go.
                    DataTable table = new DataTable(typeof(Report_Bilanz).Name);
                    // Public instance properties, inherited ones included, become the columns. The
                    // same array drives both the columns and the row values, so they stay aligned
                    // whatever order reflection returns.
                    PropertyInfo[] propInfos = typeof(Report_Bilanz).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (PropertyInfo propInfo in propInfos)
                    {
                        // The column is given only a name, so its DataType stays string. Each
                        // value is stored as text and converted to the destination column's type
                        // during the copy.
                        table.Columns.Add(propInfo.Name);
                    }
                    // One DataTable row is added per list item, in list order.
                    foreach (var item in list)
                    {
                        // This is a hard cast. An item of any other IDataItem type throws
                        // InvalidCastException, which is caught below, so a single foreign item
                        // stops the whole batch before anything is written.
                        Report_Bilanz tmp_item = (Report_Bilanz)item;
                        // V has one slot per property. For example, with properties [Konto, Soll,
                        // Haben], an item with Konto 1200, Soll 50 and Haben 0 becomes the row
                        // [1200, 50, 0].
                        object[] V = new object[propInfos.Length];
                        for (int i = 0; i < propInfos.Length; i++)
                        {
                            // The property is read through reflection; a getter that throws aborts
                            // the batch the same way a bad cast does.
                            V[i] = propInfos[i].GetValue(tmp_item, null);
                        }
                        table.Rows.Add(V);
                    }
                    // The caller's list is emptied here, before the write, so from this point the
                    // records exist only in the DataTable. If WriteToServer then fails, they are
                    // gone from the list as well.
                    list.Clear();

                    // All rows go to the server in one bulk operation over the open connection.
                    // The whole batch is held in memory until this call returns.
                    sqlBulk.WriteToServer(table);

                    // Reached only when the write succeeds; after an exception the table is not
                    // cleared or disposed here.
                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The method name serves as the caption. Afterwards execution continues into
                // finally and the method returns normally.
                MessageBox.Show(ex.Message, "Insert_BilanzGuv", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Clears a second time because an exception before the first Clear would otherwise
                // leave the items in place. After any call that reaches this method, the list is
                // empty.
                list.Clear();
                // Closes and releases the connection on both the success and the failure path; it
                // was opened only for this call.
                conn.Dispose();
            }
        }   // Report_BilanzGuv
        #endregion  // Report-BilanzGuv

        #region StammMandant
        // StammMandant
        internal void Insert_StammMandant(List<IDataItem> list, string tabellenname)
        {
            // Writes StammMandant items using the same flow as the BilanzGuv insert: a fresh
            // connection, column mappings, a DataTable built by reflection, one bulk write, errors
            // shown in a message box, and the list always cleared.
            SqlConnection conn = new SqlConnection
            {
                ConnectionString =
                "Server = " + Server + " ; " + 
                "Database = " + Dbo + " ; " +
                "User Id = " + User + " ; " + 
                "Password = " + Password
            };

            try
            {
                if (conn.State != ConnectionState.Open)
                {
                    conn.Open();
                }

                using (var sqlBulk = new SqlBulkCopy(conn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    sqlBulk.BulkCopyTimeout = 0;

                    // The mappings cover identity, address, contact, tax, Has_ flag and
                    // contact-person columns. Every source name must be a StammMandant property
                    // and every destination name a column of the target table, or the write
                    // throws.
                    sqlBulk.ColumnMappings.Add("OrgId", "OrgId");                                                                                   // 01
                    sqlBulk.ColumnMappings.Add("OrgIdName", "OrgIdName");                                                                           // 02
                    sqlBulk.ColumnMappings.Add("MandantGuid", "MandantGuid");                                                                       // 03
                    sqlBulk.ColumnMappings.Add("MandantId", "MandantId");                                                                           // 04
                    sqlBulk.ColumnMappings.Add("Mandant", "Mandant");                                                                               // 05

                    sqlBulk.ColumnMappings.Add("Exportdatum", "Exportdatum");

                    sqlBulk.ColumnMappings.Add("TypMandant", "TypMandant");                                                                         // 07
                    sqlBulk.ColumnMappings.Add("IsAktiv", "IsAktiv");                                                                               // 08

                    sqlBulk.ColumnMappings.Add("Name1", "Name1");                                                                                   // 09
                    sqlBulk.ColumnMappings.Add("Nr_Name1", "Nr_Name1");                                                                             // 10
                    sqlBulk.ColumnMappings.Add("Name2", "Name2");                                                                                   // 11

                    sqlBulk.ColumnMappings.Add("KURZBEZ", "KURZBEZ");                                                                               // 12
                    sqlBulk.ColumnMappings.Add("Nr_KurzBez", "Nr_KurzBez");                                                                         // 13

                    sqlBulk.ColumnMappings.Add("Strasse", "Strasse");                                                                               // 14
                    sqlBulk.ColumnMappings.Add("Plz", "Plz");                                                                                       // 15
                    sqlBulk.ColumnMappings.Add("Ort", "Ort");                                                                                       // 16
                    sqlBulk.ColumnMappings.Add("Land", "Land");                                                                                     // 17

                    sqlBulk.ColumnMappings.Add("PlzPostfach", "PlzPostfach");                                                                       // 18
                    sqlBulk.ColumnMappings.Add("Postfach", "Postfach");                                                                             // 19

                    sqlBulk.ColumnMappings.Add("PlzGross", "PlzGross");                                                                             // 20

                    sqlBulk.ColumnMappings.Add("Tel1Nr", "Tel1Nr");                                                                                 // 21
                    sqlBulk.ColumnMappings.Add("Tel2Nr", "Tel2Nr");                                                                                 // 22
                    sqlBulk.ColumnMappings.Add("Fax", "Fax");                                                                                       // 23
                    sqlBulk.ColumnMappings.Add("Mobil", "Mobil");                                                                                   // 24
                    sqlBulk.ColumnMappings.Add("Email", "Email");                                                                                   // 25
                    sqlBulk.ColumnMappings.Add("Url", "Url");                                                                                       // 26

                    sqlBulk.ColumnMappings.Add("UnternehmensGegenstand", "UnternehmensGegenstand");                                                 // 27
                    // This is the only mapping whose two sides are spelled differently: the source
                    // is the property BranchenId and the destination is the column BranchenID.
                    // Keep each spelling in step with its own side.
                    sqlBulk.ColumnMappings.Add("BranchenId", "BranchenID");                                                                         // 28
                    sqlBulk.ColumnMappings.Add("Branche", "Branche");                                                                               // 29

                    sqlBulk.ColumnMappings.Add("FinanzamtNr", "FinanzamtNr");                                                                       // 30
                    sqlBulk.ColumnMappings.Add("FinanzamtName", "FinanzamtName");                                                                   // 31
                    sqlBulk.ColumnMappings.Add("Steuernummer", "Steuernummer");                                                                     // 32

                    sqlBulk.ColumnMappings.Add("Kontenrahmen", "Kontenrahmen");                                                                     // 32
                    sqlBulk.ColumnMappings.Add("Hauswaehrung", "Hauswaehrung");                                                                     // 33
                    sqlBulk.ColumnMappings.Add("Versteuerung", "Versteuerung");                                                                     // 34

                    sqlBulk.ColumnMappings.Add("Has_Finanzbuchhaltung", "Has_Finanzbuchhaltung");                                                   // 35
                    sqlBulk.ColumnMappings.Add("Has_Anlagenbuchhaltung", "Has_Anlagenbuchhaltung");                                                 // 36
                    sqlBulk.ColumnMappings.Add("Has_Lohn", "Has_Lohn");                                                                             // 37
                    sqlBulk.ColumnMappings.Add("Has_Kanzlei", "Has_Kanzlei");                                                                       // 38
                    sqlBulk.ColumnMappings.Add("Has_OnlineId", "Has_OnlineId");                                                                     // 39
                    sqlBulk.ColumnMappings.Add("Has_Banking", "Has_Banking");                                                                       // 40
                    sqlBulk.ColumnMappings.Add("Has_Import", "Has_Import");                                                                         // 41
                    sqlBulk.ColumnMappings.Add("Has_Automatik", "Has_Automatik");                                                                   // 42
                    sqlBulk.ColumnMappings.Add("Has_SBA", "Has_SBA");                                                                               // 43
                    sqlBulk.ColumnMappings.Add("Has_Rechnungseingangsbuch", "Has_Rechnungseingangsbuch");                                           // 44
                    sqlBulk.ColumnMappings.Add("Has_SMART_Connect", "Has_SMART_Connect");                                                           // 45
                    sqlBulk.ColumnMappings.Add("Has_Dauerbuchen", "Has_Dauerbuchen");                                                               // 46
                    sqlBulk.ColumnMappings.Add("Has_Zahlungsverkehr", "Has_Zahlungsverkehr");                                                       // 47
                    sqlBulk.ColumnMappings.Add("Has_BuchungsbelegLohn", "Has_BuchungsbelegLohn");                                                   // 48
                    sqlBulk.ColumnMappings.Add("Has_Kost1", "Has_Kost1");                                                                           // 49
                    sqlBulk.ColumnMappings.Add("Has_Kost2", "Has_Kost2");                                                                           // 50

                    sqlBulk.ColumnMappings.Add("Ap_Haupt_Name", "Ap_Haupt_Name");                                                                   // 51
                    sqlBulk.ColumnMappings.Add("Ap_Fibu_Name", "Ap_Fibu_Name");                                                                     // 52
                    sqlBulk.ColumnMappings.Add("Ap_Lohn_Name", "Ap_Lohn_Name");                                                                     // 53
                    sqlBulk.ColumnMappings.Add("Ap_Bilanz_Name", "Ap_Bilanz_Name");                                                                 // 54

                    sqlBulk.ColumnMappings.Add("Ap_SteuernBetrieb_Name", "Ap_SteuernBetrieb_Name");                                                 // 55
                    sqlBulk.ColumnMappings.Add("Ap_SteuernPrivat_Name", "Ap_SteuernPrivat_Name");                                                   // 56

                    sqlBulk.ColumnMappings.Add("Ap_BeratungSteuern_Name", "Ap_BeratungSteuern_Name");                                               // 57
                    sqlBulk.ColumnMappings.Add("Ap_BeratungSonstige_Name", "Ap_BeratungSonstige_Name");                                             // 58

                    // The mandate dates end the mapping list. Any StammMandant property not mapped
                    // here is loaded into the DataTable but not sent.
                    sqlBulk.ColumnMappings.Add("MandatBeginnAm", "MandatBeginnAm");                                                                 // 59
                    sqlBulk.ColumnMappings.Add("MandatEndetAm", "MandatEndetAm");                                                                   // 60

                    // Columns come from StammMandant's public instance properties, so the
                    // DataTable holds exactly what the cast below can read.
                    DataTable table = new DataTable(typeof(StammMandant).Name);
                    PropertyInfo[] propInfos = typeof(StammMandant).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (PropertyInfo propInfo in propInfos)
                    {
                        table.Columns.Add(propInfo.Name);
                    }
                    foreach (var item in list)
                    {
                        // Every item must be a StammMandant. A list filled for another table fails
                        // here and is still cleared in finally.
                        StammMandant tmp_item = (StammMandant)item;
                        object[] V = new object[propInfos.Length];
                        for (int i = 0; i < propInfos.Length; i++)
                        {
                            V[i] = propInfos[i].GetValue(tmp_item, null);
                        }
                        table.Rows.Add(V);
                    }
                    // Because the list is emptied before the write, a failed write loses this
                    // batch from the caller's list.
                    list.Clear();

                    // Mapping names are validated at this call, so a misspelt name above only
                    // shows up now, as a message box.
                    sqlBulk.WriteToServer(table);

                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The caption names the failing method, which is the only sign of which table's
                // insert went wrong.
                MessageBox.Show(ex.Message, "Insert_StammMandant", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs after both success and failure, so the list is always empty when the method
                // returns.
                list.Clear();
                conn.Dispose();
            }
        }   // Insert_StammMandant
        #endregion // StammMandant

        #region Wirtschaftsjahre
        // Wirtschaftsjahre
        internal void Insert_Wirtschaftsjahre(List<IDataItem> list, string tabellenname)
        {
            // Writes Wirtschaftsjahre items with the same connection, mapping and reflection steps
            // as the inserts above. Fourteen columns are mapped.
            SqlConnection conn = new SqlConnection
            {
                ConnectionString =
                "Server = " + Server + " ; " + 
                "Database = " + Dbo + " ; " +
                "User Id = " + User + " ; " + 
                "Password = " + Password
            };

            try
            {
                if (conn.State != ConnectionState.Open)
                {
                    conn.Open();
                }

                using (var sqlBulk = new SqlBulkCopy(conn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    sqlBulk.BulkCopyTimeout = 0;

                    // Mappings are matched by name, so their order does not need to follow the
                    // DataTable's column order.
                    sqlBulk.ColumnMappings.Add("OrgId", "OrgId");                                                                                   // 01
                    sqlBulk.ColumnMappings.Add("OrgIdName", "OrgIdName");                                                                           // 02

                    sqlBulk.ColumnMappings.Add("MandantGuid", "MandantGuid");                                                                       // 03
                    sqlBulk.ColumnMappings.Add("MandantId", "MandantId");                                                                           // 04
                    sqlBulk.ColumnMappings.Add("WjId", "WjId");                                                                                     // 05
                    sqlBulk.ColumnMappings.Add("Mandant", "Mandant");                                                                               // 06

                    sqlBulk.ColumnMappings.Add("Exportdatum", "Exportdatum");

                    sqlBulk.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");                                                               // 07
                    sqlBulk.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");                                                   // 08
                    sqlBulk.ColumnMappings.Add("WirtschaftsjahrEnde", "WirtschaftsjahrEnde");                                                       // 09

                    sqlBulk.ColumnMappings.Add("JahrAnfang", "JahrAnfang");                                                                         // 10
                    sqlBulk.ColumnMappings.Add("JahrEnde", "JahrEnde");                                                                             // 11

                    sqlBulk.ColumnMappings.Add("Kontenrahmen", "Kontenrahmen");                                                                     // 12
                    sqlBulk.ColumnMappings.Add("Versteuerung", "Versteuerung");                                                                     // 13

                    // The DataTable is named after the item type, but only DestinationTableName
                    // decides which table receives the rows.
                    DataTable table = new DataTable(typeof(Wirtschaftsjahre).Name);
                    PropertyInfo[] propInfos = typeof(Wirtschaftsjahre).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (PropertyInfo propInfo in propInfos)
                    {
                        table.Columns.Add(propInfo.Name);
                    }
                    foreach (var item in list)
                    {
                        // An item of any other type ends the batch here with nothing written; the
                        // exception is shown and the list is cleared.
                        Wirtschaftsjahre tmp_item = (Wirtschaftsjahre)item;
                        object[] V = new object[propInfos.Length];
                        for (int i = 0; i < propInfos.Length; i++)
                        {
                            V[i] = propInfos[i].GetValue(tmp_item, null);
                        }
                        table.Rows.Add(V);
                    }
                    // After this line the caller's list is empty even if the write that follows
                    // fails.
                    list.Clear();

                    sqlBulk.WriteToServer(table);

                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Caption for errors from this table's insert.
                MessageBox.Show(ex.Message, "Insert_Wirtschaftsjahre", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The same cleanup as the other inserts: the list is emptied and the connection
                // released on every path.
                list.Clear();
                conn.Dispose();
            }
        }   // Insert_Wirtschaftsjahre
        #endregion // Wirtschaftsjahre

        #region AusgeziffertePostenDebitoren
        /// <summary>
        /// Writes AusgezifferteDebitoren items. Unlike the inserts above, no OrgId or MandantGuid
        /// mapping is added, so properties with those names are not copied. Otherwise the steps are
        /// the same: fresh connection, no time limit, a DataTable built by reflection, one write,
        /// errors shown and the list cleared.
        /// </summary>
        internal void Insert_AusgeziffertePostenDebitoren(List<IDataItem> list, string tabellenname)
        {
            SqlConnection conn = new SqlConnection
            {
                ConnectionString =
                "Server = " + Server + " ; " + 
                "Database = " + Dbo + " ; " +
                "User Id = " + User + " ; " + 
                "Password = " + Password
            };

            try
            {
                if (conn.State != ConnectionState.Open)
                {
                    conn.Open();
                }

                using (var sqlBulk = new SqlBulkCopy(conn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    sqlBulk.BulkCopyTimeout = 0;

                    // The booking fields use upper-case names such as KONTO and BELEGDATUM, and
                    // both the property and the table column must be spelled that way.
                    sqlBulk.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    sqlBulk.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulk.ColumnMappings.Add("WjId", "WjId");
                    sqlBulk.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulk.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");

                    sqlBulk.ColumnMappings.Add("Exportdatum", "Exportdatum");

                    sqlBulk.ColumnMappings.Add("KONTO", "KONTO");
                    sqlBulk.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    sqlBulk.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");

                    sqlBulk.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                    // Year, month and day of BELEGDATUM are copied as three separate columns, each
                    // taken from its own property.
                    sqlBulk.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                    sqlBulk.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                    sqlBulk.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");

                    sqlBulk.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                    sqlBulk.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");

                    sqlBulk.ColumnMappings.Add("NETTODATUM", "NETTODATUM");

                    sqlBulk.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");

                    sqlBulk.ColumnMappings.Add("BETRAG", "BETRAG");
                    sqlBulk.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");

                    sqlBulk.ColumnMappings.Add("KOST1", "KOST1");
                    sqlBulk.ColumnMappings.Add("KOST2", "KOST2");

                    sqlBulk.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                    sqlBulk.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                    sqlBulk.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                    sqlBulk.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                    sqlBulk.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                    sqlBulk.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");

                    sqlBulk.ColumnMappings.Add("STEUERART", "STEUERART");
                    sqlBulk.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");

                    sqlBulk.ColumnMappings.Add("WHRGID", "WHRGID");
                    sqlBulk.ColumnMappings.Add("WKURS", "WKURS");

                    sqlBulk.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                    sqlBulk.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");

                    sqlBulk.ColumnMappings.Add("VERMERK", "VERMERK");

                    sqlBulk.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                    sqlBulk.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                    // Columns are taken from AusgezifferteDebitoren, which is the same type the
                    // cast below expects.
                    DataTable table = new DataTable(typeof(AusgezifferteDebitoren).Name);
                    PropertyInfo[] propInfos = typeof(AusgezifferteDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (PropertyInfo propInfo in propInfos)
                    {
                        table.Columns.Add(propInfo.Name);
                    }
                    foreach (var item in list)
                    {
                        // A list holding the Kreditoren item type fails at this cast and nothing
                        // is written.
                        AusgezifferteDebitoren tmp_item = (AusgezifferteDebitoren)item;
                        object[] V = new object[propInfos.Length];
                        for (int i = 0; i < propInfos.Length; i++)
                        {
                            V[i] = propInfos[i].GetValue(tmp_item, null);
                        }
                        table.Rows.Add(V);
                    }
                    // The list is emptied before the write, as in the other inserts.
                    list.Clear();

                    sqlBulk.WriteToServer(table);

                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The error is shown with this method's name and is not passed on to the caller.
                MessageBox.Show(ex.Message, "Insert_AusgeziffertePostenDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The list is cleared and the connection released whatever happened above.
                list.Clear();
                conn.Dispose();
            }
        }   // AusgeziffertePostenDebitoren
        #endregion // AusgeziffertePostenDebitoren

        #region AusgeziffertePostenKreditoren
        /// <summary>
        /// Writes AusgezifferteKreditoren items. The column mapping matches the Debitoren variant
        /// name for name and only the item type differs. A column added to one of the two lists is
        /// not added to the other automatically.
        /// </summary>
        internal void Insert_AusgeziffertePostenKreditoren(List<IDataItem> list, string tabellenname)
        {
            SqlConnection conn = new SqlConnection
            {
                ConnectionString =
                "Server = " + Server + " ; " + 
                "Database = " + Dbo + " ; " +
                "User Id = " + User + " ; " + 
                "Password = " + Password
            };

            try
            {
                if (conn.State != ConnectionState.Open)
                {
                    conn.Open();
                }

                using (var sqlBulk = new SqlBulkCopy(conn))
                {
                    sqlBulk.DestinationTableName = tabellenname;
                    sqlBulk.BulkCopyTimeout = 0;

                    // As in the Debitoren variant, there is no OrgId mapping and the list starts
                    // at OrgIdName.
                    sqlBulk.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    sqlBulk.ColumnMappings.Add("MandantId", "MandantId");
                    sqlBulk.ColumnMappings.Add("WjId", "WjId");
                    sqlBulk.ColumnMappings.Add("Mandant", "Mandant");
                    sqlBulk.ColumnMappings.Add("Wirtschaftsjahr", "Wirtschaftsjahr");

                    sqlBulk.ColumnMappings.Add("Exportdatum", "Exportdatum");

                    sqlBulk.ColumnMappings.Add("KONTO", "KONTO");
                    sqlBulk.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                    sqlBulk.ColumnMappings.Add("Konto_KurzBez", "Konto_KurzBez");

                    sqlBulk.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                    sqlBulk.ColumnMappings.Add("BELEGDATUM_Jahr", "BELEGDATUM_Jahr");
                    sqlBulk.ColumnMappings.Add("BELEGDATUM_Monat", "BELEGDATUM_Monat");
                    sqlBulk.ColumnMappings.Add("BELEGDATUM_Tag", "BELEGDATUM_Tag");

                    sqlBulk.ColumnMappings.Add("BELEGNUMMER1", "BELEGNUMMER1");
                    sqlBulk.ColumnMappings.Add("BELEGNUMMER2", "BELEGNUMMER2");

                    sqlBulk.ColumnMappings.Add("NETTODATUM", "NETTODATUM");

                    sqlBulk.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");

                    sqlBulk.ColumnMappings.Add("BETRAG", "BETRAG");
                    sqlBulk.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");

                    sqlBulk.ColumnMappings.Add("KOST1", "KOST1");
                    sqlBulk.ColumnMappings.Add("KOST2", "KOST2");

                    sqlBulk.ColumnMappings.Add("MAHNSTUFE", "MAHNSTUFE");
                    sqlBulk.ColumnMappings.Add("MAHNDATUM0", "MAHNDATUM0");
                    sqlBulk.ColumnMappings.Add("MAHNDATUM1", "MAHNDATUM1");
                    sqlBulk.ColumnMappings.Add("MAHNDATUM2", "MAHNDATUM2");
                    sqlBulk.ColumnMappings.Add("MAHNSTATUS", "MAHNSTATUS");
                    sqlBulk.ColumnMappings.Add("MAHNSPERRE", "MAHNSPERRE");

                    sqlBulk.ColumnMappings.Add("STEUERART", "STEUERART");
                    sqlBulk.ColumnMappings.Add("STEUERPROZENT", "STEUERPROZENT");

                    sqlBulk.ColumnMappings.Add("WHRGID", "WHRGID");
                    sqlBulk.ColumnMappings.Add("WKURS", "WKURS");

                    sqlBulk.ColumnMappings.Add("ZAHLSTATUS", "ZAHLSTATUS");
                    sqlBulk.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");

                    sqlBulk.ColumnMappings.Add("VERMERK", "VERMERK");

                    sqlBulk.ColumnMappings.Add("Auszifferungsdatum", "Auszifferungsdatum");
                    sqlBulk.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");

                    // The columns follow AusgezifferteKreditoren's public instance properties; any
                    // that are not mapped above are not sent.
                    DataTable table = new DataTable(typeof(AusgezifferteKreditoren).Name);
                    PropertyInfo[] propInfos = typeof(AusgezifferteKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                    foreach (PropertyInfo propInfo in propInfos)
                    {
                        table.Columns.Add(propInfo.Name);
                    }
                    foreach (var item in list)
                    {
                        // Every item must be an AusgezifferteKreditoren; an item of the Debitoren
                        // type fails here.
                        AusgezifferteKreditoren tmp_item = (AusgezifferteKreditoren)item;
                        object[] V = new object[propInfos.Length];
                        for (int i = 0; i < propInfos.Length; i++)
                        {
                            V[i] = propInfos[i].GetValue(tmp_item, null);
                        }
                        table.Rows.Add(V);
                    }
                    // From here on the records live only in the DataTable.
                    list.Clear();

                    sqlBulk.WriteToServer(table);

                    table.Clear();
                    table.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The caption identifies the Kreditoren insert, and the method returns normally
                // after the message.
                MessageBox.Show(ex.Message, "Insert_AusgeziffertePostenKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The final cleanup guarantees an empty list and a released connection on every
                // path.
                list.Clear();
                conn.Dispose();
            }
        }   // AusgeziffertePostenKreditoren
        #endregion // AusgeziffertePostenKreditoren
    }
}
