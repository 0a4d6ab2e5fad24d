/*
 * Loads lists of items into SQL Server tables with SqlBulkCopy. BulkInsert_To_SqlDatabase picks an
 * Insert method by table name. Each Insert method opens a connection, maps columns by name and
 * fills a DataTable from the item type's public properties through reflection. It flushes that
 * table in batches through WriteToServerWithStringLengthHandling. Before each write the helper
 * sets default dates in nullable date columns to NULL. If the server reports a length error, it
 * cuts strings to the column limits read from sys.columns and retries once, then records the load.
 * Column metadata is cached per server, database, schema and table under locks, and both Insert
 * methods here empty the caller's list on every exit.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using System.Reflection;
using System.Globalization;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        #region Prameter

        /// <summary>
        /// Number of rows buffered before each flush. For example, 120,000 items give two flushes
        /// of 50,000 inside the loop and a final flush of 20,000.
        /// </summary>
        private const int BulkInsertBatchSize = 50000;

        /// <summary>
        /// server, database, user and password are passed to
        /// Sql_Helper.ErstelleVerbindung_Datenbank on every insert call. server and database also
        /// open each metadata cache key, so different targets never share cached column data.
        /// </summary>
        public string database { get; set; }

        public string server { get; set; }

        public string user { get; set; }

        public string password { get; set; }

        #endregion

        #region BulkInsert

        /// <summary>
        /// Writes one batch to bulkCopy's destination table and then records it with
        /// Sql_Helper.Protocol_TabelleBefuellt. Default dates are nulled first. A length-type
        /// SqlException gets one retry after trimming, and every other exception propagates to the
        /// calling Insert method.
        /// </summary>
        private void WriteToServerWithStringLengthHandling(SqlConnection conn, SqlBulkCopy bulkCopy, DataTable dt)
        {
            // An empty batch writes nothing and adds no protocol entry. This happens on the final
            // flush when the list size is an exact multiple of BulkInsertBatchSize.
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }

            // Start time, row count and table name are captured before the date rewrite, so the
            // recorded span includes metadata lookups and any trim and retry. Trimming and nulling
            // never change the row count.
            DateTime starttime = DateTime.Now;
            long row_anzahl = dt.Rows.Count;
            string tabellenname = bulkCopy.DestinationTableName;
            string FilterOrgIdName = GetOrgIdNameFromDataTable(dt);
            // Must run before the first WriteToServer so the server receives the NULLs. Failures
            // inside it are only logged, and the write goes ahead.
            ReplaceDefaultDateValuesWithNull(conn, bulkCopy.DestinationTableName, dt);

            try
            {
                bulkCopy.WriteToServer(dt);
            }
            catch (SqlException sqlEx) when (IsStringLengthException(sqlEx))
            {
                // Entered only when IsStringLengthException matched, because other SqlExceptions
                // skip this block. throw; rethrows the original exception when no column limits
                // are known or no value was too long, since a retry would fail the same way.
                if (!TryTrimStringValuesToColumnLength(conn, bulkCopy.DestinationTableName, dt, out int truncatedValues) || truncatedValues == 0)
                {
                    throw;
                }

                ErrorLogger.Log(string.Format("Warnung: Beim BulkInsert in Tabelle '{0}' wurden {1} Stringwerte auf Feldlänge gekürzt.", bulkCopy.DestinationTableName, truncatedValues));
                // Single retry. A second failure propagates to the Insert method's catch, after
                // the warning above has already been logged.
                bulkCopy.WriteToServer(dt);
            }

            // Reached only after a successful write. FilterOrgIdName comes from the batch's first
            // row.
            Sql_Helper.Protocol_TabelleBefuellt(conn, FilterOrgIdName, tabellenname, row_anzahl, starttime, DateTime.Now);
        }

        /// <summary>
        /// Returns the first row's OrgIdName as text. It returns "-" when the table is empty, the
        /// column is missing, the value is DBNull or reading throws, and every exception is
        /// swallowed.
        /// </summary>
        private string GetOrgIdNameFromDataTable(DataTable dt)
        {
            try
            {
                if (dt != null && dt.Rows.Count > 0 && dt.Columns.Contains("OrgIdName"))
                {
                    object value = dt.Rows[0]["OrgIdName"];
                    if (value != null && value != DBNull.Value)
                    {
                        return Convert.ToString(value);
                    }
                }
            }
            catch
            {
            }

            return "-";
        }

        /// <summary>
        /// Sets a cell to DBNull when its column is a nullable date column of the destination and
        /// IsDefaultNullDateValue matches the value. Column names match case-insensitively. If an
        /// exception occurs, it is logged, rows already changed stay changed and the rest keep
        /// their values.
        /// </summary>
        private void ReplaceDefaultDateValuesWithNull(SqlConnection conn, string destinationTableName, DataTable dt)
        {
            try
            {
                // The cached set for this table. An empty set means the destination has no
                // nullable date columns, so no cell is scanned.
                HashSet<string> nullableDateColumns = GetNullableDateColumnNames(conn, destinationTableName);
                if (nullableDateColumns.Count == 0)
                {
                    return;
                }

                // Columns of dt that are not nullable date columns in the destination are skipped
                // whole. Iterating by column keeps the lookup to one per column.
                foreach (DataColumn column in dt.Columns)
                {
                    if (!nullableDateColumns.Contains(column.ColumnName))
                    {
                        continue;
                    }

                    foreach (DataRow row in dt.Rows)
                    {
                        object value = row[column];
                        if (value == null || value == DBNull.Value)
                        {
                            continue;
                        }

                        if (IsDefaultNullDateValue(value))
                        {
                            row[column] = DBNull.Value;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log("Warnung: Default-Datum konnte nicht auf NULL umgesetzt werden.", ex);
            }
        }

        /// <summary>
        /// Three checks in order. A DateTime compares its date part, a numeric value is read as an
        /// OLE Automation date, and anything else is parsed as text. Null and DBNull give false.
        /// </summary>
        private bool IsDefaultNullDateValue(object value)
        {
            if (value == null || value == DBNull.Value)
            {
                return false;
            }

            if (value is DateTime dateValue)
            {
                // Time of day is ignored, so any time on DefaultNullDate matches.
                return dateValue.Date == DefaultNullDate;
            }

            if (IsNumericType(value) && value is IConvertible convertibleValue)
            {
                try
                {
                    // For example, 2.5 becomes 1900-01-01 12:00 with date 1900-01-01. Values
                    // outside the OA range make FromOADate throw, and the empty catch then lets
                    // the text check run. A non-matching number also continues to the text check.
                    double oaDate = convertibleValue.ToDouble(CultureInfo.InvariantCulture);
                    if (DateTime.FromOADate(oaDate).Date == DefaultNullDate)
                    {
                        return true;
                    }
                }
                catch
                {
                }
            }

            // The Insert methods create untyped, and therefore string, DataTable columns. Their
            // date cells arrive here as text, so this path is the one that handles them.
            string text = Convert.ToString(value)?.Trim();
            if (string.IsNullOrEmpty(text))
            {
                return false;
            }

            // Cultures are tried in the order de-DE, invariant, current. The first successful
            // parse alone decides: "01.02.2000" is read day-first by de-DE as 1 February 2000, and
            // no other reading is tried.
            if ((DateTime.TryParse(text, CultureInfo.GetCultureInfo("de-DE"), DateTimeStyles.None, out DateTime parsedDe)
                    || DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out parsedDe)
                    || DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsedDe))
                && parsedDe.Date == DefaultNullDate)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// True only for the eleven built-in numeric types. char, bool, DateTime and strings give
        /// false and skip the OA date path.
        /// </summary>
        private bool IsNumericType(object value)
        {
            switch (value)
            {
                case byte _:
                case sbyte _:
                case short _:
                case ushort _:
                case int _:
                case uint _:
                case long _:
                case ulong _:
                case float _:
                case double _:
                case decimal _:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Classifies by lowercased message text, looking for an English word or two German
        /// phrases. The result therefore depends on the language of the server's messages, and a
        /// null or blank message gives false.
        /// </summary>
        private bool IsStringLengthException(SqlException ex)
        {
            if (ex == null || string.IsNullOrWhiteSpace(ex.Message))
            {
                return false;
            }

            string errorText = ex.Message.ToLowerInvariant();
            return errorText.Contains("truncated")
                || errorText.Contains("abgeschnitten")
                || errorText.Contains("zu lang");
        }

        /// <summary>
        /// Cuts each string cell longer than its destination column's character limit and counts
        /// the cuts. With a limit of 10, "ABCDEFGHIJKL" becomes "ABCDEFGHIJ" and the count rises by
        /// one. Returns false only when no string column limits are known, and returns true even
        /// with zero cuts.
        /// </summary>
        private bool TryTrimStringValuesToColumnLength(SqlConnection conn, string destinationTableName, DataTable dt, out int truncatedValues)
        {
            truncatedValues = 0;

            Dictionary<string, int> maxLengths = GetStringColumnMaxLengths(conn, destinationTableName);
            if (maxLengths.Count == 0)
            {
                return false;
            }

            foreach (DataColumn column in dt.Columns)
            {
                // Columns with no known limit are left unchanged. These are columns absent from
                // the destination, non-string columns, and (max) columns dropped during the
                // metadata read.
                if (!maxLengths.TryGetValue(column.ColumnName, out int maxLength) || maxLength <= 0)
                {
                    continue;
                }

                foreach (DataRow row in dt.Rows)
                {
                    object value = row[column];
                    if (value == null || value == DBNull.Value)
                    {
                        continue;
                    }

                    // Convert.ToString makes non-string cells text, so any trimmed cell ends up as
                    // a string.
                    string text = Convert.ToString(value);
                    if (string.IsNullOrEmpty(text))
                    {
                        continue;
                    }

                    if (text.Length > maxLength)
                    {
                        row[column] = text.Substring(0, maxLength);
                        truncatedValues++;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns a case-insensitive map from column name to character limit for the destination's
        /// char, varchar, nchar and nvarchar columns. The cached instance is shared between callers
        /// and must only be read.
        /// </summary>
        private Dictionary<string, int> GetStringColumnMaxLengths(SqlConnection conn, string destinationTableName)
        {
            // Brackets are stripped and the name is split at the first dot, so "[dbo].[Kunden]"
            // gives schema "dbo" and table "Kunden". A name without a dot, or with a dot at
            // position 0, is taken as a table in dbo.
            string normalizedTableName = NormalizeSqlIdentifier(destinationTableName);
            string schemaName = "dbo";
            string tableName = normalizedTableName;

            int splitIdx = normalizedTableName.IndexOf('.');
            if (splitIdx > 0)
            {
                schemaName = normalizedTableName.Substring(0, splitIdx);
                tableName = normalizedTableName.Substring(splitIdx + 1);
            }

            string cacheKey = $"{server}|{database}|{schemaName}|{tableName}";
            // The lock guards only the lookup, and the query runs outside it. Two threads missing
            // the same key may both query, the first Add wins and both return that stored entry.
            lock (StringColumnLengthCacheLock)
            {
                if (StringColumnLengthCache.TryGetValue(cacheKey, out Dictionary<string, int> cached))
                {
                    return cached;
                }
            }

            var maxLengthsInBytes = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            // Schema and table go in as parameters. Only the four listed string types are
            // returned.
            string sql = @"SELECT c.name AS ColumnName, t.name AS TypeName, c.max_length AS MaxLength
                           FROM sys.columns c
                           INNER JOIN sys.tables tb ON c.object_id = tb.object_id
                           INNER JOIN sys.schemas s ON tb.schema_id = s.schema_id
                           INNER JOIN sys.types t ON c.user_type_id = t.user_type_id
                           WHERE s.name = @SchemaName
                             AND tb.name = @TableName
                             AND t.name IN ('varchar', 'nvarchar', 'char', 'nchar')";

            using (SqlCommand cmd = new SqlCommand(sql, conn))
            {
                cmd.Parameters.AddWithValue("@SchemaName", schemaName);
                cmd.Parameters.AddWithValue("@TableName", tableName);

                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        string columnName = Convert.ToString(reader["ColumnName"]);
                        string typeName = Convert.ToString(reader["TypeName"]);
                        int maxLength = Convert.ToInt32(reader["MaxLength"]);

                        // max_length is -1 for (max) columns. They are skipped, so their values
                        // are never trimmed.
                        if (maxLength <= 0)
                        {
                            continue;
                        }

                        // sys.columns.max_length ist bei Unicode-Typen in Bytes (2 Byte pro Zeichen)
                        if (typeName.Equals("nvarchar", StringComparison.OrdinalIgnoreCase)
                            || typeName.Equals("nchar", StringComparison.OrdinalIgnoreCase))
                        {
                            // An nvarchar(50) column reports max_length 100, which halves to 50
                            // characters. char and varchar byte counts are used directly as
                            // character limits.
                            maxLength = maxLength / 2;
                        }

                        if (maxLength > 0)
                        {
                            maxLengthsInBytes[columnName] = maxLength;
                        }
                    }
                }
            }

            // An empty map is cached too, so a table without matching columns is not queried again
            // under the same key.
            lock (StringColumnLengthCacheLock)
            {
                if (!StringColumnLengthCache.ContainsKey(cacheKey))
                {
                    StringColumnLengthCache.Add(cacheKey, maxLengthsInBytes);
                }

                return StringColumnLengthCache[cacheKey];
            }
        }

        /// <summary>
        /// Returns the case-insensitive names of the destination's nullable date, datetime,
        /// datetime2, smalldatetime and datetimeoffset columns. It uses the same name split, cache
        /// key and lock pattern as GetStringColumnMaxLengths. NOT NULL date columns are excluded
        /// because they cannot take DBNull, and the shared set must only be read.
        /// </summary>
        private HashSet<string> GetNullableDateColumnNames(SqlConnection conn, string destinationTableName)
        {
            string normalizedTableName = NormalizeSqlIdentifier(destinationTableName);
            string schemaName = "dbo";
            string tableName = normalizedTableName;

            int splitIdx = normalizedTableName.IndexOf('.');
            if (splitIdx > 0)
            {
                schemaName = normalizedTableName.Substring(0, splitIdx);
                tableName = normalizedTableName.Substring(splitIdx + 1);
            }

            string cacheKey = $"{server}|{database}|{schemaName}|{tableName}";
            lock (NullableDateColumnCacheLock)
            {
                if (NullableDateColumnCache.TryGetValue(cacheKey, out HashSet<string> cachedColumns))
                {
                    return cachedColumns;
                }
            }

            var result = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            string sql = @"SELECT c.name AS ColumnName
                           FROM sys.columns c
                           INNER JOIN sys.tables tb ON c.object_id = tb.object_id
                           INNER JOIN sys.schemas s ON tb.schema_id = s.schema_id
                           INNER JOIN sys.types t ON c.user_type_id = t.user_type_id
                           WHERE s.name = @SchemaName
                             AND tb.name = @TableName
                             AND c.is_nullable = 1
                             AND t.name IN ('date', 'datetime', 'datetime2', 'smalldatetime', 'datetimeoffset')";

            using (SqlCommand cmd = new SqlCommand(sql, conn))
            {
                cmd.Parameters.AddWithValue("@SchemaName", schemaName);
                cmd.Parameters.AddWithValue("@TableName", tableName);

                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        string columnName = Convert.ToString(reader["ColumnName"]);
                        // Empty column names are never added.
                        if (!string.IsNullOrEmpty(columnName))
                        {
                            result.Add(columnName);
                        }
                    }
                }
            }

            // Same race handling as the string-length cache: the first stored set is returned to
            // every caller.
            lock (NullableDateColumnCacheLock)
            {
                if (!NullableDateColumnCache.ContainsKey(cacheKey))
                {
                    NullableDateColumnCache.Add(cacheKey, result);
                }

                return NullableDateColumnCache[cacheKey];
            }
        }

        /// <summary>
        /// Removes every square bracket anywhere in the name and trims the result. Null or blank
        /// input gives an empty string, which resolves to table "" in dbo and yields empty
        /// metadata.
        /// </summary>
        private string NormalizeSqlIdentifier(string identifier)
        {
            if (string.IsNullOrWhiteSpace(identifier))
            {
                return string.Empty;
            }

            return identifier.Replace("[", string.Empty).Replace("]", string.Empty).Trim();
        }

        /// <summary>
        /// Dispatches on the exact, case-sensitive table name, which is also the destination table.
        /// Unknown names and empty lists do nothing, leave the list untouched and return true.
        /// Otherwise the insert's result is returned: false when it could not connect or failed.
        /// </summary>
        public bool BulkInsert_To_SqlDatabase(List<IDataItem> list, string TabelleName)
        {
            // Unknown names never touch the list, so a null list with an unknown name returns
            // true. For a known name, a null list throws at Count.
            switch (TabelleName)
            {
                case "BilanzGuv":
                    if (list.Count > 0) { return Insert_BilanzGuv(list, TabelleName); }
                    break;
                case "AusgeziffertePostenDebitoren":
                    if (list.Count > 0) { return Insert_AusgeziffertePostenDebitoren(list, TabelleName); }
                    break;
                case "AusgeziffertePostenKreditoren":
                    if (list.Count > 0) { return Insert_AusgeziffertePostenKreditoren(list, TabelleName); }
                    break;
                case "FreieFelderMandant":
                    if (list.Count > 0) { return Insert_FreieFelderMandant(list, TabelleName); }
                    break;
                case "FreieFelderStamm":
                    if (list.Count > 0) { return Insert_FreieFelderStamm(list, TabelleName); }
                    break;
                case "KanzLeistungen":
                    if (list.Count > 0) { return Insert_KanzLeistungen(list, TabelleName); }
                    break;
                case "KanzMitarbeiter":
                    if (list.Count > 0) { return Insert_KanzMitarbeiter(list, TabelleName); }
                    break;
                case "KanzRechnungsausgangsbuch":
                    if (list.Count > 0) { return Insert_KanzRechnungsausgangsbuch(list, TabelleName); }
                    break;
                case "KanzRechnungspositionen":
                    if (list.Count > 0) { return Insert_KanzRechnungspositionen(list, TabelleName); }
                    break;
                case "KanzVorgaenge":
                    if (list.Count > 0) { return Insert_KanzVorgaenge(list, TabelleName); }
                    break;
                case "KontenblattDebitoren":
                    if (list.Count > 0) { return Insert_KontenblattDebitoren(list, TabelleName); }
                    break;
                case "KontenblattKreditoren":
                    if (list.Count > 0) { return Insert_KontenblattKreditoren(list, TabelleName); }
                    break;
                case "KontenblattSachkonten":
                    if (list.Count > 0) { return Insert_KontenblattSachkonten(list, TabelleName); }
                    break;
                case "Kost1Bewegung":
                    if (list.Count > 0) { return Insert_Kost1Bewegung(list, TabelleName); }
                    break;
                case "Kost1Plan":
                    if (list.Count > 0) { return Insert_Kost1Plan(list, TabelleName); }
                    break;
                case "Kost2Bewegung":
                    if (list.Count > 0) { return Insert_Kost2Bewegung(list, TabelleName); }
                    break;
                case "Kost2Plan":
                    if (list.Count > 0) { return Insert_Kost2Plan(list, TabelleName); }
                    break;
                case "LohnKrankenkassen":
                    if (list.Count > 0) { return Insert_Lohn_Krankenkassen(list, TabelleName); }
                    break;
                case "LohnLohnarten":
                    if (list.Count > 0) { return Insert_Lohn_Lohnarten(list, TabelleName); }
                    break;
                case "LohnBewegungen":
                    if (list.Count > 0) { return Insert_Lohn_Bewegungen(list, TabelleName); }
                    break;
                case "LohnKonten":
                    if (list.Count > 0) { return Insert_Lohn_LohnKonten(list, TabelleName); }
                    break;
                case "LohnStatus":
                    if (list.Count > 0) { return Insert_Lohn_LohnStatus(list, TabelleName); }
                    break;
                case "OffenePostenDebitoren":
                    if (list.Count > 0) { return Insert_OffenePostenDebitoren(list, TabelleName); }
                    break;
                case "OffenePostenKreditoren":
                    if (list.Count > 0) { return Insert_OffenePostenKreditoren(list, TabelleName); }
                    break;
                case "SaldenDebitoren":
                    if (list.Count > 0) { return Insert_SaldenDebitoren(list, TabelleName); }
                    break;
                case "SaldenKreditoren":
                    if (list.Count > 0) { return Insert_SaldenKreditoren(list, TabelleName); }
                    break;
                case "SaldenSachkonten":
                    if (list.Count > 0) { return Insert_SaldenSachkonten(list, TabelleName); }
                    break;
                case "StammDebitoren":
                    if (list.Count > 0) { return Insert_StammDebitoren(list, TabelleName); }
                    break;
                case "StammKreditoren":
                    if (list.Count > 0) { return Insert_StammKreditoren(list, TabelleName); }
                    break;
                case "StammKost1":
                    if (list.Count > 0) { return Insert_StammKost1(list, TabelleName); }
                    break;
                case "StammKost2":
                    if (list.Count > 0) { return Insert_StammKost2(list, TabelleName); }
                    break;
                case "StammPersonal":
                    if (list.Count > 0) { return Insert_Lohn_StammPersonal(list, TabelleName); }
                    break;
                case "StammSachkonten":
                    if (list.Count > 0) { return Insert_StammSachkonten(list, TabelleName); }
                    break;
                case "StammUnterkonten":
                    if (list.Count > 0) { return Insert_StammUnterkonten(list, TabelleName); }
                    break;
                case "SteuerSL":
                    if (list.Count > 0) { return Insert_SteuerSL(list, TabelleName); }
                    break;
                case "TaxElster":
                    if (list.Count > 0) { return Insert_TaxElster(list, TabelleName); }
                    break;
                case "Zahlungskonditionen":
                    if (list.Count > 0) { return Insert_Zahlungskonditionen(list, TabelleName); }
                    break;
            }
            return true;
        }

        /// <summary>
        /// Loads list into tabellenname. Every item must be an AusgezifferteDebitoren, or the cast
        /// in the loop throws and the method returns false. Returns false on a failed connection or
        /// any exception and true otherwise, and the finally block leaves the list empty after
        /// every return.
        /// </summary>
        internal bool Insert_AusgeziffertePostenDebitoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    // Returning inside try still runs finally, so the list is cleared even though
                    // nothing was written.
                    if (!verbunden)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(conn))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        // Statics.TimeoutInsert applies to each WriteToServer call, that is, to
                        // each batch separately.
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // Mappings go by source column name. Each name must be a property of
                        // AusgezifferteDebitoren, because dt's columns come from those properties,
                        // and WriteToServer throws InvalidOperationException for an unmatched
                        // mapping. Properties without a mapping are not sent.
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

                        // Erstellen Sie eine leere DataTable, die der Zieltabelle in SQL Server entspricht
                        var dt = new DataTable(typeof(AusgezifferteDebitoren).Name);

                        // add columns to the DataTable
                        PropertyInfo[] columns = typeof(AusgezifferteDebitoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        // Columns added without a type are string columns, so each property value
                        // is stored as text. Column order follows the columns array, which
                        // row_value also indexes, so cells line up with names.
                        foreach (var aaa in columns)
                        {
                            dt.Columns.Add(aaa.Name);
                        }

                        long count = 0;

                        // add records to the DataTable
                        foreach (AusgezifferteDebitoren item in list)
                        {
                            object[] row_value = new object[columns.Length];
                            for (int x = 0; x < columns.Length; x++)
                            {
                                row_value[x] = columns[x].GetValue(item, null);
                            }
                            dt.Rows.Add(row_value);
                            count++;

                            // On reaching the batch size the batch is flushed. dt.Clear keeps the
                            // columns so the table is reused. If the list length is an exact
                            // multiple of the batch size, the final flush below gets an empty
                            // table and does nothing.
                            if (count == BulkInsertBatchSize)
                            {
                                // Schreiben Sie die Daten in die Datenbank
                                WriteToServerWithStringLengthHandling(conn, bulkCopy, dt);

                                // Leeren Sie die DataTable, um Platz für den nächsten Stapel von Daten zu schaffen
                                dt.Clear();
                                count = 0;
                            }
                        }

                        // Leeren Sie die IDataItem-Collection
                        list.Clear();

                        // Schreiben Sie jeden noch nicht geschriebene Daten-Brief vor dem Weiterlaufen der Methode
                        WriteToServerWithStringLengthHandling(conn, bulkCopy, dt);

                        // Leeren Sie die DataTable final
                        dt.Clear();

                        // Dispose DataTable
                        dt.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The dialog is shown only for on-premise runs. Both branches log and return
                // false. Batches flushed earlier are not rolled back by this method.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_AusgeziffertePostenDebitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Runs on every exit, including the early return and exceptions. The caller must
                // not expect its items to survive the call.
                list.Clear();
            }
            return true;
        }

        /// <summary>
        /// Same flow as Insert_AusgeziffertePostenDebitoren, for items of type
        /// AusgezifferteKreditoren. A different item type throws at the cast and returns false, and
        /// the list is empty after any return.
        /// </summary>
        internal bool Insert_AusgeziffertePostenKreditoren(List<IDataItem> list, string tabellenname)
        {
            try
            {
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool verbunden))
                {
                    if (!verbunden)
                    {
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        return false;
                    }

                    using (var bulkCopy = new SqlBulkCopy(conn))
                    {
                        bulkCopy.DestinationTableName = tabellenname;
                        bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;

                        // The mapping list is identical to the Debitoren one, so both item types
                        // must expose all these property names. The two lists have to be kept in
                        // step when the tables change.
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

                        // Erstellen Sie eine leere DataTable, die der Zieltabelle in SQL Server entspricht
                        var dt = new DataTable(typeof(AusgezifferteKreditoren).Name);

                        // add columns to the DataTable
                        PropertyInfo[] columns = typeof(AusgezifferteKreditoren).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        // Untyped string columns here too, so the date and length helpers see text
                        // values.
                        foreach (var aaa in columns)
                        {
                            dt.Columns.Add(aaa.Name);
                        }

                        long count = 0;

                        // add records to the DataTable
                        foreach (AusgezifferteKreditoren item in list)
                        {
                            object[] row_value = new object[columns.Length];
                            for (int x = 0; x < columns.Length; x++)
                            {
                                row_value[x] = columns[x].GetValue(item, null);
                            }
                            dt.Rows.Add(row_value);
                            count++;

                            // Flushes every BulkInsertBatchSize rows, and the final flush after
                            // the loop writes the remainder.
                            if (count == BulkInsertBatchSize)
                            {
                                // Schreiben Sie die Daten in die Datenbank
                                WriteToServerWithStringLengthHandling(conn, bulkCopy, dt);

                                // Leeren Sie die DataTable, um Platz für den nächsten Stapel von Daten zu schaffen
                                dt.Clear();
                                count = 0;
                            }
                        }

                        // Leeren Sie die IDataItem-Collection
                        list.Clear();

                        // Schreiben Sie jeden noch nicht geschriebene Daten-Brief vor dem Weiterlaufen der Methode
                        WriteToServerWithStringLengthHandling(conn, bulkCopy, dt);

                        // Leeren Sie die DataTable final
                        dt.Clear();

                        // Dispose DataTable
                        dt.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // The dialog title names this method so the failing table type can be told apart
                // from the Debitoren load.
                if (Statics.ApplicationRunOnpremise)
                {
                    MessageBox.Show(ex.Message, "Insert_AusgeziffertePostenKreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                ErrorLogger.Log("Fehler: ", ex);
                return false;
            }
            finally
            {
                // Clears the list on every exit, just as the Debitoren method does.
                list.Clear();
            }
            return true;
        }
        #endregion
    }
}
