/*
 * Holds one fiscal year of a client and stores it in the Wirtschaftsjahre table, using WjId as the
 * key. InsertOrUpdateWirtschaftsjahre decodes the connection settings from faktoren, obtains a
 * connection through Sql_Helper, counts rows with the record's WjId and then runs either an UPDATE
 * or an INSERT that passes all seventeen columns as parameters. Afterwards it writes a protocol
 * entry with table name, affected-row count and start and end times through
 * Sql_Helper.Protocol_TabelleBefuellt. All values written come from the wirtschaftsjahre argument,
 * not from the instance the method is called on.
 */
using System;
using System.Data.SqlClient;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class Wirtschaftsjahre : IDataItem
    {
        // Export
        public int Mandant { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime WirtschaftsjahrEnde { get; private set; }
        /// <summary>
        /// Uses the current culture's short date format; under a German culture a year from
        /// 2023-07-01 to 2024-06-30 gives "01.07.2023-30.06.2024", with JahrAnfang 2023 and
        /// JahrEnde 2024.
        /// </summary>
        public string Wirtschaftsjahr => $"{WirtschaftsjahrAnfang.ToShortDateString()}-{WirtschaftsjahrEnde.ToShortDateString()}";
        public int JahrAnfang => WirtschaftsjahrAnfang.Year;
        public int JahrEnde => WirtschaftsjahrEnde.Year;

        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        /// <summary>
        /// The key of the table: the existence check and the UPDATE's WHERE clause both match on
        /// it, so two records with the same WjId end up in one row.
        /// </summary>
        public string WjId { get; private set; }
        public int BuStapelOffen { get; private set; }

        //Import
        public string MandantGuid { get; private set; } = string.Empty;
        /// <summary>
        /// These import strings default to empty text, so a record that never received them writes
        /// empty strings rather than their previous column values.
        /// </summary>
        public string Kontenrahmen { get; private set; } = string.Empty;
        public string Versteuerung { get; private set; } = string.Empty;
        public string Status { get; private set; } = string.Empty;
        /// <summary>
        /// Set when the object is created and written on both insert and update, so an update
        /// replaces the stored export time.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
        public string StandardBilanzSchema { get; private set; } = string.Empty;

        /// <summary>
        /// Decides between update and insert by counting rows with the record's WjId, runs the
        /// chosen command on the same connection and then logs the affected-row count together with
        /// the time span of the operation.
        /// </summary>
        internal void InsertOrUpdateWirtschaftsjahre(Wirtschaftsjahre wirtschaftsjahre, Faktoren faktoren)
        {
            // Entschlüsseln
            var sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            var sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            var sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            var sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // isreturn decides whether any work happens; when it is false, neither query nor
            // protocol entry runs. The using block disposes the connection at the end.
            using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(sqlServer, sqlDbo, sqlUser, sqlPassword, out bool isreturn))
            {
                if (isreturn)
                {
                    // Start time for the protocol entry written after the insert or update.
                    DateTime dateTime_Anfang = DateTime.Now;
                    // Receives the count reported by ExecuteNonQuery in either branch and is
                    // passed on to the protocol.
                    long affectedRows = 0;
                    // Prüfan, ob der Datensatz bereits vorhanden ist
                    string queryExists = "SELECT COUNT(*) FROM Wirtschaftsjahre WHERE WjId = @WjId";
                    using (SqlCommand command = new SqlCommand(queryExists, connection))
                    {
                        command.Parameters.AddWithValue("@WjId", wirtschaftsjahre.WjId);
                        // SQL Server returns COUNT(*) as int, which makes the cast valid; any
                        // count above zero selects the update path.
                        bool exists = (int)command.ExecuteScalar() > 0;
                        if (exists)
                        {
                            // Update
                            string queryUpdate = @"
                                            UPDATE Wirtschaftsjahre SET 
                                                Exportdatum = @Exportdatum,
                                                OrgIdName = @OrgIdName,
                                                OrgId = @OrgId,
                                                MandantGuid = @MandantGuid,
                                                MandantId = @MandantId,
                                                WjId = @WjId,
                                                Mandant = @Mandant,
                                                Wirtschaftsjahr = @Wirtschaftsjahr,
                                                WirtschaftsjahrAnfang = @WirtschaftsjahrAnfang,
                                                WirtschaftsjahrEnde = @WirtschaftsjahrEnde,
                                                JahrAnfang = @JahrAnfang,
                                                JahrEnde = @JahrEnde,
                                                Kontenrahmen = @Kontenrahmen,
                                                Versteuerung = @Versteuerung,
                                                Status = @Status,
                                                StandardBilanzSchema = @StandardBilanzSchema,
                                                BuStapelOffen = @BuStapelOffen
                                            WHERE WjId = @WjId";
                            // Every column is overwritten, WjId included with its own value, so
                            // the record must carry complete data; nothing already stored is
                            // merged.
                            using (SqlCommand updateCommand = new SqlCommand(queryUpdate, connection))
                            {
                                updateCommand.Parameters.AddWithValue("@Exportdatum", wirtschaftsjahre.Exportdatum);
                                updateCommand.Parameters.AddWithValue("@OrgIdName", wirtschaftsjahre.OrgIdName);
                                updateCommand.Parameters.AddWithValue("@OrgId", wirtschaftsjahre.OrgId);
                                updateCommand.Parameters.AddWithValue("@MandantGuid", wirtschaftsjahre.MandantGuid);
                                updateCommand.Parameters.AddWithValue("@MandantId", wirtschaftsjahre.MandantId);
                                updateCommand.Parameters.AddWithValue("@WjId", wirtschaftsjahre.WjId);
                                updateCommand.Parameters.AddWithValue("@Mandant", wirtschaftsjahre.Mandant);
                                updateCommand.Parameters.AddWithValue("@Wirtschaftsjahr", wirtschaftsjahre.Wirtschaftsjahr);
                                updateCommand.Parameters.AddWithValue("@WirtschaftsjahrAnfang", wirtschaftsjahre.WirtschaftsjahrAnfang);
                                updateCommand.Parameters.AddWithValue("@WirtschaftsjahrEnde", wirtschaftsjahre.WirtschaftsjahrEnde);
                                updateCommand.Parameters.AddWithValue("@JahrAnfang", wirtschaftsjahre.JahrAnfang);
                                updateCommand.Parameters.AddWithValue("@JahrEnde", wirtschaftsjahre.JahrEnde);
                                updateCommand.Parameters.AddWithValue("@Kontenrahmen", wirtschaftsjahre.Kontenrahmen);
                                updateCommand.Parameters.AddWithValue("@Versteuerung", wirtschaftsjahre.Versteuerung);
                                updateCommand.Parameters.AddWithValue("@Status", wirtschaftsjahre.Status);
                                updateCommand.Parameters.AddWithValue("@StandardBilanzSchema", wirtschaftsjahre.StandardBilanzSchema);
                                updateCommand.Parameters.AddWithValue("@BuStapelOffen", wirtschaftsjahre.BuStapelOffen);
                                affectedRows = updateCommand.ExecuteNonQuery();
                            }
                        }
                        else
                        {
                            // Insert
                            string queryInsert = @"
                                            INSERT INTO Wirtschaftsjahre (OrgId, OrgIdName, MandantGuid, MandantId, WjId, Mandant, Wirtschaftsjahr, Exportdatum, Kontenrahmen,
                                                    Versteuerung, Status, StandardBilanzSchema, BuStapelOffen, WirtschaftsjahrAnfang, WirtschaftsjahrEnde, JahrAnfang, JahrEnde)

                                            VALUES (@OrgId, @OrgIdName, @MandantGuid, @MandantId, @WjId, @Mandant, @Wirtschaftsjahr, @Exportdatum, @Kontenrahmen,
                                                    @Versteuerung, @Status, @StandardBilanzSchema, @BuStapelOffen, @WirtschaftsjahrAnfang, @WirtschaftsjahrEnde, @JahrAnfang, @JahrEnde)";
                            // Parameters are bound by name, so the order of the AddWithValue calls
                            // does not matter, but each name in VALUES must have a matching call.
                            using (SqlCommand insertCommand = new SqlCommand(queryInsert, connection))
                            {
                                insertCommand.Parameters.AddWithValue("@OrgId", wirtschaftsjahre.OrgId);
                                insertCommand.Parameters.AddWithValue("@OrgIdName", wirtschaftsjahre.OrgIdName);
                                insertCommand.Parameters.AddWithValue("@MandantGuid", wirtschaftsjahre.MandantGuid);
                                insertCommand.Parameters.AddWithValue("@MandantId", wirtschaftsjahre.MandantId);
                                insertCommand.Parameters.AddWithValue("@WjId", wirtschaftsjahre.WjId);
                                insertCommand.Parameters.AddWithValue("@Mandant", wirtschaftsjahre.Mandant);
                                insertCommand.Parameters.AddWithValue("@Wirtschaftsjahr", wirtschaftsjahre.Wirtschaftsjahr);
                                insertCommand.Parameters.AddWithValue("@Exportdatum", wirtschaftsjahre.Exportdatum);
                                insertCommand.Parameters.AddWithValue("@Kontenrahmen", wirtschaftsjahre.Kontenrahmen);
                                insertCommand.Parameters.AddWithValue("@Versteuerung", wirtschaftsjahre.Versteuerung);
                                insertCommand.Parameters.AddWithValue("@Status", wirtschaftsjahre.Status);
                                insertCommand.Parameters.AddWithValue("@StandardBilanzSchema", wirtschaftsjahre.StandardBilanzSchema);
                                insertCommand.Parameters.AddWithValue("@BuStapelOffen", wirtschaftsjahre.BuStapelOffen);
                                insertCommand.Parameters.AddWithValue("@WirtschaftsjahrAnfang", wirtschaftsjahre.WirtschaftsjahrAnfang);
                                insertCommand.Parameters.AddWithValue("@WirtschaftsjahrEnde", wirtschaftsjahre.WirtschaftsjahrEnde);
                                insertCommand.Parameters.AddWithValue("@JahrAnfang", wirtschaftsjahre.JahrAnfang);
                                insertCommand.Parameters.AddWithValue("@JahrEnde", wirtschaftsjahre.JahrEnde);
                                affectedRows = insertCommand.ExecuteNonQuery();
                            }
                        }
                    }
                    // Written after either branch on the same connection, spanning from
                    // dateTime_Anfang to the current time.
                    Sql_Helper.Protocol_TabelleBefuellt(connection, wirtschaftsjahre.OrgIdName, "Wirtschaftsjahre", affectedRows, dateTime_Anfang, DateTime.Now);
                }
            }
        }
    }
}
