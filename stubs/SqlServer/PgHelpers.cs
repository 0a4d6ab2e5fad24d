// Stand-in for Microsoft SQL Server: what SQL Server has built in and PostgreSQL lacks, installed
// once per database: "+" on strings, bit/string = integer comparisons, the type names tinyint and
// datetime(2), OBJECT_ID, DB_ID, GETDATE, LEN, IS_SRVROLEMEMBER, a table for CREATE PROCEDURE
// texts, a table of names as written (SQL Server keeps the case of names, PostgreSQL folds them)
// and the sys.* / INFORMATION_SCHEMA views the suite reads.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn
{
    internal static class PgHelpers
    {
        private static readonly ConcurrentDictionary<string, bool> Done = new ConcurrentDictionary<string, bool>();

        /// <summary>
        /// In the script, object_id strips any schema or database prefix, quotes and brackets,
        /// looks only in the public schema, and gives -1 for every procedure, while SQL Server
        /// resolves the qualified name and returns each object's own id; is_srvrolemember checks
        /// only sysadmin, using the current role's superuser flag, and gives 0 for any other role;
        /// getdate returns the transaction's start time, so it stays fixed across a transaction,
        /// unlike GETDATE; and sys.columns reports no identity or computed columns and one fixed
        /// collation.
        /// </summary>
        private const string Script = @"
CREATE EXTENSION IF NOT EXISTS citext;
DO $$ BEGIN
  -- SQL Server type names that PostgreSQL lacks, kept as names so the sys.* views report them
  IF NOT EXISTS (SELECT 1 FROM pg_type WHERE typname = 'tinyint') THEN CREATE DOMAIN tinyint AS smallint; END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_type WHERE typname = 'datetime') THEN CREATE DOMAIN datetime AS timestamp(3); END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_type WHERE typname = 'datetime2') THEN CREATE DOMAIN datetime2 AS timestamp; END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_type WHERE typname = 'smalldatetime') THEN CREATE DOMAIN smalldatetime AS timestamp(0); END IF;
END $$;
CREATE TABLE IF NOT EXISTS standin_procedures (name text PRIMARY KEY, params text NOT NULL, body text NOT NULL);
CREATE TABLE IF NOT EXISTS standin_names (lower text PRIMARY KEY, name text NOT NULL);
CREATE OR REPLACE FUNCTION standin_bool_int_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION standin_bool_int_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE OR REPLACE FUNCTION standin_text_int_eq(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::numeric = $2';
CREATE OR REPLACE FUNCTION standin_int_text_eq(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = $2::numeric';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
  END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'boolean'::regtype AND oprright = 'integer'::regtype) THEN
    CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = standin_bool_int_eq);
    CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = standin_bool_int_ne);
    CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = standin_text_int_eq);
    CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = text, FUNCTION = standin_int_text_eq);
  END IF;
END $$;
-- SQL Server converts 0/1 to bit on assignment (INSERT ... VALUES (..., 0))
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype AND castcontext = 'e';
CREATE OR REPLACE FUNCTION standin_simple_name(n text) RETURNS text LANGUAGE sql IMMUTABLE AS
  $f$ SELECT lower(regexp_replace(regexp_replace(n, '^.*[.]', ''), '[\[\]""]', '', 'g')) $f$;
CREATE OR REPLACE FUNCTION object_id(n text, t text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $f$
  SELECT COALESCE(
    (SELECT c.oid::integer FROM pg_class c JOIN pg_namespace s ON s.oid = c.relnamespace
      WHERE s.nspname = 'public' AND c.relname = standin_simple_name(n)
        AND (t IS NULL AND c.relkind IN ('r', 'p', 'v') OR upper(t) = 'U' AND c.relkind IN ('r', 'p') OR upper(t) = 'V' AND c.relkind = 'v')),
    (SELECT -1 FROM standin_procedures p WHERE p.name = standin_simple_name(n) AND (t IS NULL OR upper(t) = 'P'))) $f$;
CREATE OR REPLACE FUNCTION db_id(n text) RETURNS integer LANGUAGE sql STABLE AS
  $f$ SELECT oid::integer FROM pg_database WHERE datname = lower(n) $f$;
CREATE OR REPLACE FUNCTION is_srvrolemember(r text) RETURNS integer LANGUAGE sql STABLE AS
  $f$ SELECT CASE WHEN lower(r) = 'sysadmin' THEN (SELECT rolsuper::integer FROM pg_roles WHERE rolname = current_user) ELSE 0 END $f$;
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE SCHEMA IF NOT EXISTS sys;
CREATE OR REPLACE FUNCTION standin_name(n text) RETURNS citext LANGUAGE sql STABLE AS
  $f$ SELECT COALESCE((SELECT name FROM standin_names WHERE lower = n), n)::citext $f$;
CREATE OR REPLACE VIEW sys.schemas AS SELECT 1 AS schema_id, 'dbo'::citext AS name;
CREATE OR REPLACE VIEW sys.tables AS
  SELECT c.oid::integer AS object_id, standin_name(c.relname) AS name, 1 AS schema_id
  FROM pg_class c JOIN pg_namespace s ON s.oid = c.relnamespace WHERE s.nspname = 'public' AND c.relkind IN ('r', 'p') AND c.relname NOT LIKE 'standin\_%';
CREATE OR REPLACE VIEW sys.types AS
  SELECT t.oid::integer AS user_type_id, t.oid::integer AS system_type_id,
    (CASE t.typname WHEN 'varchar' THEN 'varchar' WHEN 'bpchar' THEN 'char' WHEN 'text' THEN 'varchar' WHEN 'int4' THEN 'int'
      WHEN 'int2' THEN 'smallint' WHEN 'int8' THEN 'bigint' WHEN 'bool' THEN 'bit' WHEN 'float8' THEN 'float' WHEN 'float4' THEN 'real'
      WHEN 'numeric' THEN 'decimal' WHEN 'timestamp' THEN 'datetime2' WHEN 'timestamptz' THEN 'datetimeoffset' WHEN 'bytea' THEN 'varbinary'
      WHEN 'uuid' THEN 'uniqueidentifier' ELSE t.typname::text END)::citext AS name
  FROM pg_type t;
CREATE OR REPLACE VIEW sys.columns AS
  SELECT a.attrelid::integer AS object_id, a.attnum::integer AS column_id, standin_name(a.attname) AS name,
    a.atttypid::integer AS user_type_id, a.atttypid::integer AS system_type_id,
    (CASE WHEN a.atttypid IN ('varchar'::regtype, 'bpchar'::regtype) AND a.atttypmod > 4 THEN a.atttypmod - 4
          WHEN a.atttypid IN ('varchar'::regtype, 'bpchar'::regtype, 'text'::regtype, 'bytea'::regtype) THEN -1
          WHEN a.atttypid = 'numeric'::regtype THEN 17 ELSE GREATEST(t.typlen, 0) END)::smallint AS max_length,
    (CASE WHEN a.atttypid = 'numeric'::regtype AND a.atttypmod > 4 THEN ((a.atttypmod - 4) >> 16) ELSE 0 END)::smallint AS precision,
    (CASE WHEN a.atttypid = 'numeric'::regtype AND a.atttypmod > 4 THEN ((a.atttypmod - 4) & 65535) ELSE 0 END)::smallint AS scale,
    NOT a.attnotnull AS is_nullable, false AS is_identity, false AS is_computed,
    (CASE WHEN a.atttypid IN ('varchar'::regtype, 'bpchar'::regtype, 'text'::regtype) THEN 'SQL_Latin1_General_CP1_CI_AS' END)::citext AS collation_name
  FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace s ON s.oid = c.relnamespace JOIN pg_type t ON t.oid = a.atttypid
  WHERE s.nspname = 'public' AND a.attnum > 0 AND NOT a.attisdropped;
CREATE OR REPLACE VIEW sys.partitions AS
  SELECT c.oid::integer AS object_id, 1 AS index_id, 1 AS partition_number, 'NONE'::citext AS data_compression_desc, c.reltuples::bigint AS rows
  FROM pg_class c JOIN pg_namespace s ON s.oid = c.relnamespace WHERE s.nspname = 'public' AND c.relkind IN ('r', 'p');
CREATE OR REPLACE VIEW sys.indexes AS
  SELECT i.indrelid::integer AS object_id, i.indexrelid::integer AS index_id, standin_name(c.relname) AS name,
    (CASE WHEN i.indisclustered OR i.indisprimary THEN 1 ELSE 2 END)::smallint AS type, i.indisprimary AS is_primary_key, i.indisunique AS is_unique
  FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid;
CREATE OR REPLACE VIEW sys.index_columns AS
  SELECT i.indrelid::integer AS object_id, i.indexrelid::integer AS index_id, k.attnum::integer AS column_id, k.ord::smallint AS key_ordinal
  FROM pg_index i CROSS JOIN LATERAL unnest(i.indkey::smallint[]) WITH ORDINALITY AS k(attnum, ord);
CREATE SCHEMA IF NOT EXISTS standin_information_schema;
CREATE OR REPLACE VIEW standin_information_schema.tables AS
  SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, standin_name(table_name) AS table_name, table_type::citext AS table_type
  FROM information_schema.tables WHERE table_schema = 'public' AND table_name NOT LIKE 'standin\_%';
CREATE OR REPLACE VIEW standin_information_schema.columns AS
  SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, standin_name(table_name) AS table_name,
    standin_name(column_name) AS column_name, ordinal_position, is_nullable::citext AS is_nullable, data_type::citext AS data_type,
    character_maximum_length, numeric_precision, numeric_scale
  FROM information_schema.columns WHERE table_schema = 'public';
CREATE OR REPLACE VIEW sys.foreign_keys AS
  SELECT c.oid::integer AS object_id, standin_name(c.conname) AS name, c.conrelid::integer AS parent_object_id, c.confrelid::integer AS referenced_object_id,
    false AS is_disabled
  FROM pg_constraint c WHERE c.contype = 'f';
";

        public static void Install(NpgsqlConnection pg)
        {
            if (Done.ContainsKey(pg.Database)) return;
            lock (Done)
            {
                if (Done.ContainsKey(pg.Database)) return;
                using (var cmd = new NpgsqlCommand(Script, pg)) cmd.ExecuteNonQuery();
                pg.ReloadTypes(); // citext may be new to this database
                Done[pg.Database] = true;
            }
        }

        /// <summary>
        /// A parameter of the client's command. Values go as untyped text, so PostgreSQL converts
        /// them to the type of the column or expression they meet, as SQL Server converts implicitly.
        /// </summary>
        public static NpgsqlParameter Parameter(string name, object v)
        {
            var p = new NpgsqlParameter(name, NpgsqlDbType.Unknown);
            if (v == null || v is DBNull) { p.Value = DBNull.Value; return p; }
            if (v is byte[] b) { p.NpgsqlDbType = NpgsqlDbType.Bytea; p.Value = b; return p; }
            p.Value = Text(v);
            return p;
        }

        public static string Text(object v)
        {
            switch (v)
            {
                // PostgreSQL timestamps hold microseconds, so PostgreSQL rounds away the seventh
                // fractional digit written here, while SQL Server's datetime2 keeps it.
                case DateTime d: return d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd('.');
                case DateTimeOffset o: return o.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", CultureInfo.InvariantCulture);
                case bool bo: return bo ? "1" : "0";
                case byte[] b: return "\\x" + string.Concat(b.Select(x => x.ToString("x2")));
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                default: return v.ToString();
            }
        }

        /// <summary>A value in COPY's text format.</summary>
        public static string CopyText(object v)
        {
            if (v == null || v is DBNull) return "\\N";
            if (v is byte[] b) return "\\\\x" + string.Concat(b.Select(x => x.ToString("x2")));
            return Text(v).Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\n", "\\n").Replace("\r", "\\r");
        }
    }

    /// <summary>Names as the client wrote them (PostgreSQL folds unquoted names to lower case).</summary>
    internal static class Names
    {
        private static readonly ConcurrentDictionary<string, ConcurrentDictionary<string, string>> ByDb = new ConcurrentDictionary<string, ConcurrentDictionary<string, string>>();

        private static ConcurrentDictionary<string, string> Load(NpgsqlConnection pg, string db)
        {
            return ByDb.GetOrAdd(db.ToLowerInvariant(), _ =>
            {
                var d = new ConcurrentDictionary<string, string>();
                using (var cmd = new NpgsqlCommand("SELECT lower, name FROM standin_names", pg))
                using (var rd = cmd.ExecuteReader())
                    while (rd.Read()) d[rd.GetString(0)] = rd.GetString(1);
                return d;
            });
        }

        public static void Learn(NpgsqlConnection pg, string db, List<string> identifiers, List<string> columns)
        {
            var d = Load(pg, db);
            var names = new List<KeyValuePair<string, string>>();
            foreach (var n in identifiers.Distinct())
                if (!Keywords.Contains(n.ToLowerInvariant())) names.Add(new KeyValuePair<string, string>(n.ToLowerInvariant(), n));
            // table.column keys: the same name may be written differently in two tables
            foreach (var tc in columns)
                names.Add(new KeyValuePair<string, string>(tc.ToLowerInvariant(), tc.Substring(tc.IndexOf('.') + 1)));
            foreach (var kv in names)
            {
                if (kv.Key == kv.Value || (d.TryGetValue(kv.Key, out string had) && had == kv.Value)) continue;
                using (var cmd = new NpgsqlCommand("INSERT INTO standin_names (lower, name) VALUES (@l, @n) ON CONFLICT (lower) DO UPDATE SET name = EXCLUDED.name", pg))
                {
                    cmd.Parameters.AddWithValue("l", kv.Key); cmd.Parameters.AddWithValue("n", kv.Value);
                    cmd.ExecuteNonQuery();
                }
                d[kv.Key] = kv.Value;
            }
        }

        public static string Restore(string name, List<string> identifiers, string db, string table = null)
        {
            // PostgreSQL names an unnamed result column "?column?", while SQL Server gives such a
            // column an empty name, so the empty string is returned instead.
            if (name == "?column?") return "";
            string own = identifiers.LastOrDefault(x => x.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (own != null) return own;
            if (!ByDb.TryGetValue(db.ToLowerInvariant(), out var d)) return name;
            if (table != null && d.TryGetValue(table.Trim('"').ToLowerInvariant() + "." + name, out string tn)) return tn;
            return d.TryGetValue(name, out string n) ? n : name;
        }

        public static void Ensure(NpgsqlConnection pg, string db) => Load(pg, db);

        private static readonly HashSet<string> Keywords = new HashSet<string>
        {
            "create", "table", "alter", "add", "drop", "column", "index", "on", "not", "null", "primary", "key", "constraint", "foreign",
            "references", "varchar", "nvarchar", "char", "nchar", "int", "bigint", "smallint", "tinyint", "bit", "decimal", "numeric", "float",
            "real", "date", "datetime", "datetime2", "time", "text", "ntext", "max", "default", "unique", "clustered", "nonclustered", "with",
            "check", "nocheck", "asc", "desc", "identity", "dbo", "exec", "sp_rename", "pad_index", "off", "statistics_norecompute",
            "ignore_dup_key", "allow_row_locks", "allow_page_locks", "online", "sort_in_tempdb", "fillfactor", "optimize_for_sequential_key",
        };
    }
}
