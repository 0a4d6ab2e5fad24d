/*
 * Builds and runs T-SQL for the data cube's SQL Server schema. One routine turns off checking of a
 * single named foreign key on a table chosen by name. The others only return StringBuilders
 * holding DDL text: a stored procedure, a set of nonclustered indexes and two tables. None of
 * these builders touches a connection, so the caller has to execute the returned text. The
 * Kost1Bewegung table text declares FK_Kost1Bewegung_KostId, the same constraint the routine can
 * switch off, so StammKost1 has to exist before that table is created.
 */
namespace TelroVo.DataCube.Parameter
{
    using Microsoft.VisualBasic;
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Security.Cryptography;
    using System.Text;
    using System.Text.Json;
    using System.Windows.Forms;

    public partial class WkMsSQL
    {
        /// <summary>
        /// Runs ALTER TABLE ... NOCHECK CONSTRAINT for the one foreign key tied to tableName. Later
        /// inserts and updates on that table are then not validated against the referenced table
        /// until the constraint is enabled again with CHECK CONSTRAINT. tableName only picks one of
        /// the fixed statements below and never enters the SQL text. The C# switch compares exactly
        /// and case-sensitively, so "stammmandant" or an unknown name matches no case, leaves conn
        /// untouched and does nothing.
        /// </summary>
        private static string ForeignKeys_NOCHECK(string tableName, SqlConnection conn)
        {
            SqlCommand command = new SqlCommand();
            string str = string.Empty;
            // Every case follows the same steps: open conn if it is not already open, run its
            // single ALTER TABLE statement, and report an SQL error in a message box. Each case
            // disables exactly one constraint. Open sits outside the try, so a failure to connect
            // propagates to the caller. A failing statement, such as a missing table or constraint
            // name, is only shown, and the method still returns null.
            switch (tableName)
            {
                // StammMandant disables FK_StammMandant_OrgIdName. The name comes only from the
                // fixed string below, not from any lookup in the database.
                case "StammMandant":
                {
                    // StammMandant -> FK_StammMandant_OrgIdName
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); } 
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammMandant NOCHECK CONSTRAINT FK_StammMandant_OrgIdName";
                    command.CommandText = str;
                    try
                    {
                        // The ALTER is a schema change stored with the table, not a session
                        // setting. The constraint therefore stays disabled for every later
                        // connection and session until it is re-enabled, not only for conn.
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        // The row count from ExecuteNonQuery is ignored. For a DDL statement such
                        // as ALTER TABLE, SqlCommand reports -1 rather than a number of rows.
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception5)
                    {
                        // The exception stops here after the modal box is closed. The caller
                        // learns nothing of the failure, because the return value is null on
                        // success and on failure alike.
                        MessageBox.Show(exception5.Message, "ForeignKeys_Set NOCHECK StammMandant");
                    }
                    break;
                }
                // Wirtschaftsjahre disables FK_WiJahre_Id. The constraint name uses a short form
                // rather than the table name, so a search for the table name will not find it.
                case "Wirtschaftsjahre":
                {
                    // Wirtschaftsjahre -> FK_WiJahre_Id
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE Wirtschaftsjahre NOCHECK CONSTRAINT FK_WiJahre_Id";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception55)
                    {
                        MessageBox.Show(exception55.Message, "ForeignKeys_Set NOCHECK Wirtschaftsjahre");
                    }
                    break;
                }
                // KanzLeistungen disables FK_KanzLeistungen_Mandant. This name ends in Mandant,
                // while the other Kanz tables below end in MandantId.
                case "KanzLeistungen":
                {
                    // KanzLeistungen -> FK_KanzLeistungen_Mandant
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    str = $"ALTER TABLE KanzLeistungen NOCHECK CONSTRAINT FK_KanzLeistungen_Mandant";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception34)
                    {
                        MessageBox.Show(exception34.Message, "ForeignKeys_Set NOCHECK KanzLeistungen");
                    }
                    break;
                }
                // KanzRechnungsausgangsbuch disables FK_KanzRechnungsausgangsbuch_MandantId.
                case "KanzRechnungsausgangsbuch":
                {
                    // The state test lets several calls share one open connection. The method
                    // opens conn when needed but never closes it, so closing stays with the
                    // caller.
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    str = $"ALTER TABLE KanzRechnungsausgangsbuch NOCHECK CONSTRAINT FK_KanzRechnungsausgangsbuch_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception16)
                    {
                        MessageBox.Show(exception16.Message, "ForeignKeys_Set NOCHECK KanzRechnungsausgangsbuch");
                    }
                    break;
                }
                // KanzRechnungspositionen disables FK_KanzRechnungspositionen_MandantId.
                case "KanzRechnungspositionen":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    str = $"ALTER TABLE KanzRechnungspositionen NOCHECK CONSTRAINT FK_KanzRechnungspositionen_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception24)
                    {
                        MessageBox.Show(exception24.Message, "ForeignKeys_Set NOCHECK KanzRechnungspositionen");
                    }
                    break;
                }
                // KanzVorgaenge disables FK_KanzVorgaenge_MandantId.
                case "KanzVorgaenge":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    str = $"ALTER TABLE KanzVorgaenge NOCHECK CONSTRAINT FK_KanzVorgaenge_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception18)
                    {
                        MessageBox.Show(exception18.Message, "ForeignKeys_Set NOCHECK KanzVorgaenge");
                    }
                    break;
                }
                // FreieFelderMandant disables FK_FreieFelderMandant_MandantId.
                case "FreieFelderMandant":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    str = $"ALTER TABLE FreieFelderMandant NOCHECK CONSTRAINT FK_FreieFelderMandant_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception14)
                    {
                        MessageBox.Show(exception14.Message, "ForeignKeys_Set NOCHECK FreieFelderMandant");
                    }
                    break;
                }
                // StammPersonal disables FK_Personal_MandantId. The Stamm prefix is missing from
                // the constraint name, so a search for the table name will not find it.
                case "StammPersonal":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammPersonal NOCHECK CONSTRAINT FK_Personal_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception42)
                    {
                        MessageBox.Show(exception42.Message, "ForeignKeys_Set NOCHECK StammPersonal");
                    }
                    break;
                }
                // LohnBewegungen disables FK_LohnBewegungen_DlsId, one of two constraints here
                // whose name ends in DlsId.
                case "LohnBewegungen":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE LohnBewegungen NOCHECK CONSTRAINT FK_LohnBewegungen_DlsId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception22)
                    {
                        MessageBox.Show(exception22.Message, "ForeignKeys_Set NOCHECK LohnBewegungen");
                    }
                    break;
                }
                // LohnKonten disables FK_LohnKonten_DlsId, the other DlsId-named constraint.
                case "LohnKonten":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE LohnKonten NOCHECK CONSTRAINT FK_LohnKonten_DlsId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception23)
                    {
                        MessageBox.Show(exception23.Message, "ForeignKeys_Set NOCHECK LohnKonten");
                    }
                    break;
                }
                // LohnStatus disables FK_LohnStatus_MandantId, unlike the two Lohn tables above.
                case "LohnStatus":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE LohnStatus NOCHECK CONSTRAINT FK_LohnStatus_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception24)
                    {
                        MessageBox.Show(exception24.Message, "ForeignKeys_Set NOCHECK LohnStatus");
                    }
                    break;
                }
                // StammKost1 disables FK_Kost1_MandantId. Here the message box caption names the
                // constraint instead of the table, so an error report for this table mentions
                // FK_Kost1_MandantId.
                case "StammKost1":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammKost1 NOCHECK CONSTRAINT FK_Kost1_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception58)
                    {
                        MessageBox.Show(exception58.Message, "ForeignKeys_Set NOCHECK FK_Kost1_MandantId");
                    }
                    break;
                }
                // StammKost2 disables FK_Kost2_MandantId. As for StammKost1, the caption shows the
                // constraint name rather than the table name.
                case "StammKost2":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammKost2 NOCHECK CONSTRAINT FK_Kost2_MandantId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception56)
                    {
                        MessageBox.Show(exception56.Message, "ForeignKeys_Set NOCHECK FK_Kost2_MandantId");
                    }
                    break;
                }
                // Kost1Bewegung disables FK_Kost1Bewegung_KostId, the constraint declared in
                // Create_Table_Kost1_Bewegung. While it is off, rows whose KostId has no match in
                // StammKost1 can be inserted.
                case "Kost1Bewegung":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE Kost1Bewegung NOCHECK CONSTRAINT FK_Kost1Bewegung_KostId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception28)
                    {
                        MessageBox.Show(exception28.Message, "ForeignKeys_Set NOCHECK Kost1Bewegung");
                    }
                    break;
                }
                // Kost2Bewegung disables FK_Kost2Bewegung_KostId.
                case "Kost2Bewegung":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE Kost2Bewegung NOCHECK CONSTRAINT FK_Kost2Bewegung_KostId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception29)
                    {
                        MessageBox.Show(exception29.Message, "ForeignKeys_Set NOCHECK Kost2Bewegung");
                    }
                    break;
                }
                // Kost1Plan disables FK_Kost1Plan_KostId.
                case "Kost1Plan":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE Kost1Plan NOCHECK CONSTRAINT FK_Kost1Plan_KostId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception30)
                    {
                        MessageBox.Show(exception30.Message, "ForeignKeys_Set NOCHECK Kost1Plan");
                    }
                    break;
                }
                // Kost2Plan disables FK_Kost2Plan_KostId.
                case "Kost2Plan":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE Kost2Plan NOCHECK CONSTRAINT FK_Kost2Plan_KostId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception31)
                    {
                        MessageBox.Show(exception31.Message, "ForeignKeys_Set NOCHECK Kost2Plan");
                    }
                    break;
                }
                // StammDebitoren disables FK_Debitoren_WjId. The caption shows this constraint
                // name, not the table.
                case "StammDebitoren":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammDebitoren NOCHECK CONSTRAINT FK_Debitoren_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception6)
                    {
                        MessageBox.Show(exception6.Message, "ForeignKeys_Set NOCHECK FK_Debitoren_WjId");
                    }
                    break;
                }
                // StammKreditoren disables FK_Kreditoren_WjId. The caption shows the constraint
                // name, not the table.
                case "StammKreditoren":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammKreditoren NOCHECK CONSTRAINT FK_Kreditoren_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception7)
                    {
                        MessageBox.Show(exception7.Message, "ForeignKeys_Set NOCHECK FK_Kreditoren_WjId");
                    }
                    break;
                }
                // StammSachkonten disables FK_Skto_WjId. The constraint uses a short form of the
                // table name, but the caption names the table.
                case "StammSachkonten":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammSachkonten NOCHECK CONSTRAINT FK_Skto_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception48)
                    {
                        MessageBox.Show(exception48.Message, "ForeignKeys_Set NOCHECK StammSachkonten");
                    }
                    break;
                }
                // StammUnterkonten disables FK_Ukto_WjId, again a short form of the table name.
                case "StammUnterkonten":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE StammUnterkonten NOCHECK CONSTRAINT FK_Ukto_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception47)
                    {
                        MessageBox.Show(exception47.Message, "ForeignKeys_Set NOCHECK StammUnterkonten");
                    }
                    break;
                }
                // KontenblattDebitoren disables FK_KontenblattDebitoren_WjId. Here and in the
                // Kontenblatt and Salden cases that follow, the constraint name repeats the full
                // table name.
                case "KontenblattDebitoren":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE KontenblattDebitoren NOCHECK CONSTRAINT FK_KontenblattDebitoren_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception78)
                    {
                        MessageBox.Show(exception78.Message, "ForeignKeys_Set NOCHECK KontenblattDebitoren");
                    }
                    break;
                }
                // KontenblattKreditoren disables FK_KontenblattKreditoren_WjId.
                case "KontenblattKreditoren":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE KontenblattKreditoren NOCHECK CONSTRAINT FK_KontenblattKreditoren_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception86)
                    {
                        MessageBox.Show(exception86.Message, "ForeignKeys_Set NOCHECK KontenblattKreditoren");
                    }
                    break;
                }
                // KontenblattSachkonten disables FK_KontenblattSachkonten_WjId.
                case "KontenblattSachkonten":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE KontenblattSachkonten NOCHECK CONSTRAINT FK_KontenblattSachkonten_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception67)
                    {
                        MessageBox.Show(exception67.Message, "ForeignKeys_Set NOCHECK KontenblattSachkonten");
                    }
                    break;
                }
                // SaldenDebitoren disables FK_SaldenDebitoren_WjId.
                case "SaldenDebitoren":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE SaldenDebitoren NOCHECK CONSTRAINT FK_SaldenDebitoren_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception68)
                    {
                        MessageBox.Show(exception68.Message, "ForeignKeys_Set NOCHECK SaldenDebitoren");
                    }
                    break;
                }
                // SaldenKreditoren disables FK_SaldenKreditoren_WjId.
                case "SaldenKreditoren":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE SaldenKreditoren NOCHECK CONSTRAINT FK_SaldenKreditoren_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception70)
                    {
                        MessageBox.Show(exception70.Message, "ForeignKeys_Set NOCHECK SaldenKreditoren");
                    }
                    break;
                }
                // SaldenSachkonten disables FK_SaldenSachkonten_WjId.
                case "SaldenSachkonten":
                {
                    if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                    command = new SqlCommand();
                    str = $"ALTER TABLE SaldenSachkonten NOCHECK CONSTRAINT FK_SaldenSachkonten_WjId";
                    command.CommandText = str;
                    try
                    {
                        command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                        command.ExecuteNonQuery();
                    }
                    catch (Exception exception38)
                    {
                        MessageBox.Show(exception38.Message, "ForeignKeys_Set NOCHECK SaldenSachkonten");
                    }
                    break;
                }
                // BilanzGuv disables FK_BilanzGuv_MandantId. The table text from
                // Create_Table_BilanzGuv declares no foreign key, so this statement only succeeds
                // where the constraint is present in the database.
                case "BilanzGuv":
                    {
                        if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                        command = new SqlCommand();
                        str = $"ALTER TABLE BilanzGuv NOCHECK CONSTRAINT FK_BilanzGuv_MandantId";
                        command.CommandText = str;
                        try
                        {
                            command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                            command.ExecuteNonQuery();
                        }
                        catch (Exception exception92)
                        {
                            MessageBox.Show(exception92.Message, "ForeignKeys_Set NOCHECK BilanzGuv");
                        }
                        break;
                    }
                // OffenePostenDebitoren disables FK_OffenePostenDebitoren_MandantId. From here to
                // the end of the switch, every caption names the constraint rather than the table.
                case "OffenePostenDebitoren":
                    {
                        if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                        command = new SqlCommand();
                        str = $"ALTER TABLE OffenePostenDebitoren NOCHECK CONSTRAINT FK_OffenePostenDebitoren_MandantId";
                        command.CommandText = str;
                        try
                        {
                            command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                            command.ExecuteNonQuery();
                        }
                        catch (Exception exception80)
                        {
                            MessageBox.Show(exception80.Message, "ForeignKeys_Set NOCHECK FK_OffenePostenDebitoren_MandantId");
                        }
                        break;
                    }
                // OffenePostenKreditoren disables FK_OffenePostenKreditoren_MandantId.
                case "OffenePostenKreditoren":
                    {
                        if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                        command = new SqlCommand();
                        str = $"ALTER TABLE OffenePostenKreditoren NOCHECK CONSTRAINT FK_OffenePostenKreditoren_MandantId";
                        command.CommandText = str;
                        try
                        {
                            command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                            command.ExecuteNonQuery();
                        }
                        catch (Exception exception83)
                        {
                            MessageBox.Show(exception83.Message, "ForeignKeys_Set NOCHECK FK_OffenePostenKreditoren_MandantId");
                        }
                        break;
                    }
                // AusgeziffertePostenDebitoren disables FK_AusgeziffertePostenDebitoren_MandantId.
                case "AusgeziffertePostenDebitoren":
                    {
                        if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                        command = new SqlCommand();
                        str = $"ALTER TABLE AusgeziffertePostenDebitoren NOCHECK CONSTRAINT FK_AusgeziffertePostenDebitoren_MandantId";
                        command.CommandText = str;
                        try
                        {
                            command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                            command.ExecuteNonQuery();
                        }
                        catch (Exception exception77)
                        {
                            MessageBox.Show(exception77.Message, "ForeignKeys_Set NOCHECK FK_AusgeziffertePostenDebitoren_MandantId");
                        }
                        break;
                    }
                // AusgeziffertePostenKreditoren disables
                // FK_AusgeziffertePostenKreditoren_MandantId, the last case. A table name outside
                // these cases leaves the method here with nothing done.
                case "AusgeziffertePostenKreditoren":
                    {
                        if (conn.State != System.Data.ConnectionState.Open) { conn.Open(); }
                        command = new SqlCommand();
                        str = $"ALTER TABLE AusgeziffertePostenKreditoren NOCHECK CONSTRAINT FK_AusgeziffertePostenKreditoren_MandantId";
                        command.CommandText = str;
                        try
                        {
                            command = new SqlCommand(str, conn) { CommandType = System.Data.CommandType.Text };
                            command.ExecuteNonQuery();
                        }
                        catch (Exception exception77)
                        {
                            MessageBox.Show(exception77.Message, "ForeignKeys_Set NOCHECK FK_AusgeziffertePostenKreditoren_MandantId");
                        }
                        break;
                    }
            }
            // This line is reached after any case has finished and also when no case matched, so
            // the result is null on every path.
            return null;
        }

        /// <summary>
        /// Returns the text of a CREATE PROCEDURE named View_BilanzGuv that selects the BilanzGuv
        /// rows for one MandantId, passed as an nvarchar(100) parameter. Nothing is executed here.
        /// SQL Server requires CREATE PROCEDURE to be the first statement of its batch, so the
        /// caller must send this text alone. Running it again after the procedure exists fails with
        /// an error.
        /// </summary>
        private StringBuilder Create_StoredProcedure_View_BilanzGuv()
        {
            StringBuilder builder = new StringBuilder();
            // Append adds no line break, so the text reads ...nvarchar(100)AS. The closing
            // parenthesis already separates the tokens for the T-SQL parser.
            builder.Append("CREATE PROCEDURE [View_BilanzGuv] @MandantId nvarchar(100)");
            builder.AppendLine("AS ");
            // With the default ANSI_NULLS setting, a NULL argument compares as unknown and returns
            // no rows. A value matching no row returns an empty result set, not an error.
            builder.AppendLine("SELECT * FROM BilanzGuv WHERE MandantId = @MandantId");

            return builder;
        }

        /// <summary>
        /// Returns one CREATE NONCLUSTERED INDEX statement per line, each on a single column of a
        /// different table, for the caller to run as one batch. SQL Server requires index names to
        /// be unique only within their table, so idx_OrgIdName and idx_OrdIdName can repeat across
        /// tables. Running the text where an index of the same name already exists on a table makes
        /// that statement raise an error.
        /// </summary>
        private StringBuilder Create_NonClusteredIndex_MissingIndex_2025_01()
        {
            StringBuilder sb = new StringBuilder();

            // AppendLine ends each statement with a line break. Whitespace is enough to separate
            // statements inside one T-SQL batch, so no semicolon or GO is needed between them.
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammMandant]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammKost1]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammKost2]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost1Bewegung]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost2Bewegung]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost1Plan]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Kost2Plan]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [BilanzGuv]([OrgIdName])");
            // The next idx_OrgIdName indexes in this block cover WjId, not OrgIdName. An index
            // name does not fix its column, so a script that drops or checks these indexes by name
            // has to know each table's column from this list.
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammDebitoren]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammKreditoren]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammSachkonten]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [StammUnterkonten]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [SaldenSachkonten]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [SaldenKreditoren]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [SaldenDebitoren]([WjId])");
            // Wirtschaftsjahre returns to OrgIdName and is the last table using the spelling
            // idx_OrgIdName.
            sb.AppendLine("CREATE nonclustered INDEX idx_OrgIdName ON [Wirtschaftsjahre]([OrgIdName])");
            // The remaining ten statements use the name idx_OrdIdName. Any later DROP INDEX or
            // index lookup for StammPersonal through AusgeziffertePostenKreditoren has to use
            // exactly this spelling.
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [StammPersonal]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [LohnBewegungen]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [LohnKonten]([OrgIdName])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [LohnStatus]([OrgIdName])");
            // The three Kontenblatt tables are indexed on WjId, as are the Salden and Stamm
            // account tables above.
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KontenblattDebitoren]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KontenblattKreditoren]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KontenblattSachkonten]([WjId])");
            // KanzLeistungen is the only table in this list indexed on MitarbeiterId.
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [KanzLeistungen]([MitarbeiterId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [AusgeziffertePostenDebitoren]([WjId])");
            sb.AppendLine("CREATE nonclustered INDEX idx_OrdIdName ON [AusgeziffertePostenKreditoren]([WjId])");

            return sb;
        }

        /// <summary>
        /// Returns the CREATE TABLE text for BilanzGuv: 32 columns with no primary key and no
        /// constraint other than NOT NULL. Only OrgId, OrgIdName, MandantId, WjId and Mandant are
        /// NOT NULL, so an insert must supply those five. Every other column may stay NULL.
        /// </summary>
        private StringBuilder Create_Table_BilanzGuv()
        {
            StringBuilder sb = new StringBuilder();
            // Append adds no separator, so the column list rests on the trailing comma of each
            // fragment. The closing parenthesis comes with the last column, Saldo, so a new column
            // added after it needs that parenthesis moved.
            sb.Append("CREATE TABLE BilanzGuv (");
            sb.Append("OrgId VARCHAR(100) NOT NULL,");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL,");
            sb.Append("Exportdatum DATETIME,");

            // MandantId is VARCHAR(100) here, while View_BilanzGuv filters it with an
            // nvarchar(100) parameter.
            sb.Append("MandantId VARCHAR(100) NOT NULL,");
            sb.Append("WjId VARCHAR(100) NOT NULL,");

            // Mandant is a required BIGINT held next to the string MandantId. The table itself
            // does not tie the two values together.
            sb.Append("Mandant BIGINT NOT NULL,");
            sb.Append("Wirtschaftsjahr VARCHAR(255),");
            sb.Append("WirtschaftsjahrAnfang DATE,");
            sb.Append("WirtschaftsjahrEnde DATE,");

            sb.Append("JahrAnfang BIGINT,");
            sb.Append("JahrEnde BIGINT,");

            sb.Append("Kontenrahmen VARCHAR(255),");
            sb.Append("Versteuerung VARCHAR(255),");
            sb.Append("Status VARCHAR(255),");

            sb.Append("StandardBilanzSchema VARCHAR(255),");
            sb.Append("Ebene0 VARCHAR(255),");
            sb.Append("BilPos BIGINT, ");
            sb.Append("BilPos_Text VARCHAR(255), ");
            sb.Append("Format VARCHAR(255), ");
            sb.Append("Gliederung VARCHAR(255), ");
            sb.Append("Auswertungskreis BIGINT, ");
            sb.Append("AuswertungskreisName VARCHAR(255), ");
            sb.Append("AuswertungskreisMatchcode VARCHAR(255), ");
            sb.Append("Bezeichnung VARCHAR(255), ");
            // ReportValue and the amount columns AB, Soll, Haben and Saldo are FLOAT, an
            // approximate binary type. Sums over many rows can therefore differ from exact decimal
            // arithmetic in the last digits.
            sb.Append("ReportValue FLOAT, ");
            sb.Append("Konto BIGINT,");
            sb.Append("KontoBezeichnung VARCHAR(255), ");
            sb.Append("KontoMatchcode VARCHAR(255), ");
            sb.Append("AB FLOAT, ");
            sb.Append("Soll FLOAT, ");
            sb.Append("Haben FLOAT, ");
            // The final fragment closes the column list with the statement's only closing
            // parenthesis.
            sb.Append("Saldo FLOAT)");

            return sb;
        }

        /// <summary>
        /// Returns the CREATE TABLE text for Kost1Bewegung, including a foreign key from KostId to
        /// StammKost1.KostId. SQL Server requires the referenced column to be the primary or a
        /// unique key of an existing table, so StammKost1 must be created first. Each insert then
        /// needs a KostId present in StammKost1, unless the constraint has been switched off
        /// through ForeignKeys_NOCHECK for Kost1Bewegung.
        /// </summary>
        private StringBuilder Create_Table_Kost1_Bewegung()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("CREATE TABLE Kost1Bewegung (");

            // Six columns are NOT NULL: OrgId, OrgIdName, MandantId, KostId, Mandant and WjId.
            // Since KostId cannot be NULL, every row is subject to the foreign key check while it
            // is enabled.
            sb.Append("OrgId VARCHAR(100) NOT NULL, ");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL,");

            sb.Append("MandantId VARCHAR(100) NOT NULL,");
            sb.Append("KostId VARCHAR(100) NOT NULL,");

            sb.Append("Mandant BIGINT NOT NULL,");
            sb.Append("Exportdatum DATETIME,");

            sb.Append("KstNr BIGINT,");
            sb.Append("Bezeichnung VARCHAR(255),");
            sb.Append("KstNr_Bezeichnung VARCHAR(255),");
            sb.Append("Kostenart BIGINT,");
            sb.Append("KostenartBezeichnung VARCHAR(255),");
            // Period and document dates are stored as DATE values and again as split BIGINT parts
            // (year and period, or year, month and day). The table does not keep the two in step,
            // so whoever writes a row must fill both consistently.
            sb.Append("PeriodeDatum DATE,");
            sb.Append("PeriodeDatum_Jahr BIGINT,");
            sb.Append("PeriodeDatum_Periode BIGINT,");
            sb.Append("BELEGDATUM DATE,");
            sb.Append("FkBELEGDATUM DATE,");
            sb.Append("BELEGDATUM_Jahr BIGINT,");
            sb.Append("BELEGDATUM_Monat BIGINT,");
            sb.Append("BELEGDATUM_Tag BIGINT,");
            // BELEGNR and BELEGNR2 are text up to 255 characters. With the default ANSI_WARNINGS
            // setting, a longer value makes the insert fail with a truncation error instead of
            // being cut.
            sb.Append("BELEGNR VARCHAR(255),");
            sb.Append("BELEGNR2 VARCHAR(255),");
            sb.Append("Konto BIGINT,");
            sb.Append("KontoBezeichnung VARCHAR(255),");
            sb.Append("KontoKlasse BIGINT,");
            // BUCHUNGSTEXT allows up to 1020 characters, longer than the 255 used for the other
            // text columns. Longer values are rejected in the same way.
            sb.Append("BUCHUNGSTEXT VARCHAR(1020),");
            // BETRAG, BETRAG_Soll, BETRAG_Haben, BETRAG_VzTausch and BETRAG_ABS are independent
            // FLOAT columns. No check constraint links them, so any relation among them is kept
            // only by the code that writes them.
            sb.Append("BETRAG FLOAT,");
            sb.Append("BETRAG_Soll FLOAT,");
            sb.Append("BETRAG_Haben FLOAT,");
            sb.Append("BETRAG_VzTausch FLOAT,");
            sb.Append("BETRAG_ABS FLOAT,");
            // Vorzeichen holds at most two characters.
            sb.Append("Vorzeichen VARCHAR(2),");
            // WjId is required here as well, but unlike KostId it has no foreign key in this text.
            sb.Append("WjId VARCHAR(100) NOT NULL,");
            sb.Append("Wirtschaftsjahr VARCHAR(255),");

            // The constraint clause follows the last column's comma. It ends with two closing
            // parentheses, one for REFERENCES and one for CREATE TABLE. Its name must stay in step
            // with the Kost1Bewegung case in ForeignKeys_NOCHECK, which names it literally.
            sb.Append("CONSTRAINT FK_Kost1Bewegung_KostId FOREIGN KEY ([KostId]) REFERENCES StammKost1([KostId]))");

            return sb;
        }
    }
}
