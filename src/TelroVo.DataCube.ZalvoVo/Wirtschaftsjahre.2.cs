/*
 * Describes one fiscal year of a client, with its account chart, taxation type, status and export
 * details, and writes it to the Wirtschaftsjahre table. The readable period and the two year
 * columns are derived from the start and end dates. InsertOrUpdateWirtschaftsjahre opens a
 * connection from the decoded configuration, counts the rows that already have the item's WjId,
 * and then runs either an UPDATE or an INSERT over the same 17 columns.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// All setters are private, so values can only be assigned inside this class.
    /// </summary>
    public class Wirtschaftsjahre : IDataItem
    {
        /// <summary>
        /// String properties that have an initializer are sent as empty strings rather than null
        /// when they were never set. OrgId, OrgIdName, MandantId and WjId have no initializer.
        /// </summary>
        public string MandantGuid { get; private set; } = string.Empty;
        public int Mandant { get; private set; }

        public System.DateTime WirtschaftsjahrAnfang { get; private set; }
        public System.DateTime WirtschaftsjahrEnde { get; private set; }

        /// <summary>
        /// Uses the current culture's short date format. In a German culture, a year from 1 July
        /// 2023 to 30 June 2024 gives "01.07.2023-30.06.2024".
        /// </summary>
        public string Wirtschaftsjahr => WirtschaftsjahrAnfang.ToShortDateString() + "-" + WirtschaftsjahrEnde.ToShortDateString();

        /// <summary>
        /// For that same example, JahrAnfang is 2023 and JahrEnde is 2024, so a year that spans two
        /// calendar years has different values in the two columns.
        /// </summary>
        public int JahrAnfang => WirtschaftsjahrAnfang.Year;
        public int JahrEnde => WirtschaftsjahrEnde.Year;

        public string Kontenrahmen { get; private set; } = string.Empty;

        public string Versteuerung { get; private set; } = string.Empty;

        public string Status { get; private set; } = string.Empty;

        /// <summary>
        /// Set when the object is created, not when it is written, so the stored value is the
        /// creation time.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = System.DateTime.Now;

        public string StandardBilanzSchema { get; private set; } = string.Empty;

        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        /// <summary>
        /// The key for the upsert: the presence of this value in the table decides between UPDATE
        /// and INSERT.
        /// </summary>
        public string WjId { get; private set; }
        public int BuStapelOffen { get; private set; }

        /// <summary>
        /// Writes the item passed in as wirtschaftsjahre, not this instance, so the object it is
        /// called on only serves as a host.
        /// </summary>
        internal void InsertOrUpdateWirtschaftsjahre(Wirtschaftsjahre wirtschaftsjahre, Faktoren faktoren)
        {
            // The configuration holds the connection values encoded, and they are decoded the same
            // way as in TaxElster.Get_Tax_Elster.
            string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            string sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // The using block disposes the connection after the write. The out flag decides
            // whether any SQL runs at all.
            using (SqlConnection sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(sqlServer, sqlDbo, sqlUser, sqlPassword, out bool sqlConnectionErrorExist))
            {
                if (sqlConnectionErrorExist)
                {
                    // Überprüfen, ob der Datensatz bereits vorhanden ist
                    string checkQuery = "SELECT COUNT(*) FROM Wirtschaftsjahre WHERE WjId = @WjId";
                    using (SqlCommand checkCommand = new SqlCommand(checkQuery, sqlConnection))
                    {
                        checkCommand.Parameters.AddWithValue("@WjId", wirtschaftsjahre.WjId);
                        // COUNT(*) returns an int in SQL Server, so the direct cast holds. Any
                        // count above zero, including duplicates, leads to an update.
                        bool recordExists = (int)checkCommand.ExecuteScalar() > 0;

                        // The update rewrites every column of every row with this WjId, including
                        // WjId itself, which keeps its value.
                        if (recordExists)
                        {
                            // Datensatz aktualisieren
                            string updateQuery = @"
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

                            // Every parameter name must match a placeholder in updateQuery. Adding
                            // a column means extending both the SQL and the parameter list.
                            using (SqlCommand updateCommand = new SqlCommand(updateQuery, sqlConnection))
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

                                // The number of affected rows is not checked.
                                updateCommand.ExecuteNonQuery();
                            }
                        }
                        else
                        {
                            // Datensatz einfügen
                            string insertQuery = @"
                                            INSERT INTO Wirtschaftsjahre (OrgId, OrgIdName, MandantGuid, MandantId, WjId, Mandant, Wirtschaftsjahr, Exportdatum, Kontenrahmen,
                                                    Versteuerung, Status, StandardBilanzSchema, BuStapelOffen, WirtschaftsjahrAnfang, WirtschaftsjahrEnde, JahrAnfang, JahrEnde)

                                            VALUES (@OrgId, @OrgIdName, @MandantGuid, @MandantId, @WjId, @Mandant, @Wirtschaftsjahr, @Exportdatum, @Kontenrahmen,
                                                    @Versteuerung, @Status, @StandardBilanzSchema, @BuStapelOffen, @WirtschaftsjahrAnfang, @WirtschaftsjahrEnde, @JahrAnfang, @JahrEnde)";

                            // The column list and the VALUES list must stay in the same order, 17
                            // entries each, because values are matched by position.
                            using (SqlCommand insertCommand = new SqlCommand(insertQuery, sqlConnection))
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

                                // Inserts one row. The existence check and this insert run as
                                // separate commands on the same connection.
                                insertCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
        }
    }
}
