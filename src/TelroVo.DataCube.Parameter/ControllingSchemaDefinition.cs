/*
 * Describes the controlling tables in code and uses that one description for two jobs:
 * BuildCreateStatements turns it into DROP and CREATE TABLE T-SQL, and SchemaIstAktuell checks
 * whether a database already matches it. For the check, ComputeFingerprint writes the expected
 * text from Tabellen and ReadFingerprint writes the same format from the SQL Server catalog: per
 * table a TAB line, one SP line per column, a PK line and a KOMP line. Both sides share
 * FormatiereSpalte and FormatiereSchluessel, so any change to a column, the key or the line format
 * must keep them producing identical text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Text;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Zentrale Beschreibung der Controlling-Tabellen in der BBS-/SQL-Datenbank.
    /// Die Toolbox erzeugt diese Tabellen und vergleicht das vorhandene Schema über einen
    /// Versions-Schlüssel mit der hier beschriebenen Struktur.
    /// 
    /// Schlüssel der Werte-Tabelle: die Dimensionen Mandant / IPS / Kostkreis / Alternativplan /
    /// Kostenstelle / Kostenart / Periode.
    /// </summary>
    public static class ControllingSchemaDefinition
    {
        /// <summary>
        /// Soll-Komprimierung sämtlicher Controlling-Tabellen: keine Komprimierung.
        /// </summary>
        private const string KomprimierungSoll = "KOMP:none";

        /// <summary>Beschreibt eine einzelne Controlling-Tabelle.</summary>
        public sealed class Tabelle
        {
            /// <summary>
            /// A null key list becomes an empty array, so SchluesselSpalten is never null; such a
            /// table gets no PRIMARY KEY clause and the fingerprint line PK:-. Spalten is stored
            /// without a null check.
            /// </summary>
            public Tabelle(string name, Spalte[] spalten, string[] schluesselSpalten)
            {
                this.Name = name;
                this.Spalten = spalten;
                this.SchluesselSpalten = schluesselSpalten ?? new string[0];
            }

            public string Name { get; private set; }
            public Spalte[] Spalten { get; private set; }
            /// <summary>
            /// The order of SchluesselSpalten is the order of the clustered key and must equal
            /// key_ordinal in the database, because LiesSchluessel reads the key in that order.
            /// </summary>
            public string[] SchluesselSpalten { get; private set; }
        }

        /// <summary>Beschreibt eine einzelne Spalte.</summary>
        public sealed class Spalte
        {
            /// <summary>
            /// Laenge and Skala default to 0 and enter the fingerprint even where AlsSqlTyp ignores
            /// them; LiesSpalten reports 0 for every type outside its lists, so for int, date or
            /// float they must stay 0 or the schema never counts as current.
            /// </summary>
            public Spalte(string name, string typName, bool nichtNull, int laenge = 0, int skala = 0)
            {
                this.Name = name;
                this.TypName = typName;
                this.NichtNull = nichtNull;
                this.Laenge = laenge;
                this.Skala = skala;
            }

            public string Name { get; private set; }
            public string TypName { get; private set; }
            public bool NichtNull { get; private set; }
            /// <summary>Zeichenanzahl bei char/varchar/nchar/nvarchar, Genauigkeit bei decimal.</summary>
            public int Laenge { get; private set; }
            /// <summary>Nachkommastellen bei decimal, Genauigkeit des Zeitanteils bei datetime2.</summary>
            public int Skala { get; private set; }

            /// <summary>
            /// Appends Laenge and/or Skala only for the listed types, matching TypName
            /// case-sensitively, so it must be lowercase. Examples: varchar with Laenge 255 gives
            /// VARCHAR(255), datetime2 with Skala 0 gives DATETIME2(0), decimal with 18 and 2 gives
            /// DECIMAL(18,2), smallint gives SMALLINT.
            /// </summary>
            public string AlsSqlTyp()
            {
                switch (TypName)
                {
                    case "nvarchar":
                    case "nchar":
                    case "varchar":
                    case "char":
                        return TypName.ToUpperInvariant() + "(" + Laenge.ToString(CultureInfo.InvariantCulture) + ")";
                    case "datetime2":
                    case "time":
                    case "datetimeoffset":
                        return TypName.ToUpperInvariant() + "(" + Skala.ToString(CultureInfo.InvariantCulture) + ")";
                    case "decimal":
                    case "numeric":
                        return TypName.ToUpperInvariant() + "(" + Laenge.ToString(CultureInfo.InvariantCulture) + "," + Skala.ToString(CultureInfo.InvariantCulture) + ")";
                    default:
                        return TypName.ToUpperInvariant();
                }
            }
        }

        /// <summary>
        /// Alle Controlling-Tabellen, ohne Komprimierung.
        /// </summary>
        public static readonly Tabelle[] Tabellen = new Tabelle[]
        {
            // Summen-/Salden-Tabelle: je Periode eine Zeile je Kombination der 7 Dimensionen mit dem Summenwert.
            new Tabelle("ControllingWerte", new Spalte[]
                {
                    new Spalte("Mandant",           "int",    true),
                    new Spalte("IPS",               "smallint", true),
                    new Spalte("Kostkreis",         "tinyint",  true),
                    new Spalte("Alternativplan",    "smallint", true),
                    new Spalte("KstNr",             "int",    true),
                    new Spalte("KoANr",             "int",    true),
                    new Spalte("PeriodeDatum",      "date",   true),
                    new Spalte("Wert",              "float",  true)
                },
                new[] { "Mandant", "IPS", "Kostkreis", "Alternativplan", "KstNr", "KoANr", "PeriodeDatum" }),

            new Tabelle("ControllingKostkreise", new Spalte[]
                {
                    new Spalte("Mandant",           "int",    true),
                    new Spalte("Kostkreis",         "tinyint",  true),
                    new Spalte("Bezeichnung",       "varchar", true, 255),
                    new Spalte("AbgerechnetMonat",  "varchar", true, 7),
                    new Spalte("Exportdatum",       "datetime2", true)
                }, null),

            new Tabelle("ControllingKostenstellen", new Spalte[]
                {
                    new Spalte("Mandant",           "int",    true),
                    new Spalte("Nummer",            "int",    true),
                    new Spalte("Bezeichnung",       "varchar", true, 255),
                    new Spalte("Typ",               "varchar", true, 255)
                }, null),

            new Tabelle("ControllingKostenarten", new Spalte[]
                {
                    new Spalte("Mandant",           "int",    true),
                    new Spalte("Nummer",            "int",    true),
                    new Spalte("Bezeichnung",       "varchar", true, 255),
                    new Spalte("Typ",               "varchar", true, 255)
                }, null),

            new Tabelle("ControllingAlternativplaene", new Spalte[]
                {
                    new Spalte("Mandant",           "int",    true),
                    new Spalte("Nummer",            "int",    true),
                    new Spalte("Bezeichnung",       "varchar", true, 255),
                    new Spalte("SortReihenfolge",   "int",    true),
                    new Spalte("IPS",               "smallint", true),
                    new Spalte("Alternativplan",    "smallint", true)
                }, null)
        };

        public static IEnumerable<string> Tabellennamen
        {
            get { return Tabellen.Select(function => function.Name); }
        }

        /// <summary>
        /// Alt-Objekte, die nicht mehr angelegt werden.
        /// </summary>
        public static IEnumerable<string> AbgeloesteTabellennamen
        {
            // These names are not in Tabellen, so BuildCreateStatements neither drops nor creates
            // them, the fingerprint ignores them and IstControllingTabelle returns false for them.
            get { return new[] { "ControllingBewegungen" }; }
        }

        /// <summary>Liefert die Tabellenbeschreibung unabhängig von Groß-/Kleinschreibung der Eingabe.</summary>
        public static Tabelle FindeTabelle(string name)
        {
            // Null or empty returns null without scanning, which IstControllingTabelle turns into
            // false.
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }
            // Ordinal comparison ignoring case, so controllingwerte finds the ControllingWerte
            // entry; the first match wins.
            return Tabellen.FirstOrDefault(function => string.Equals(function.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public static bool IstControllingTabelle(string name)
        {
            return FindeTabelle(name) != null;
        }

        /// <summary>
        /// Liefert je Tabelle eine DROP- und danach eine CREATE-Anweisung. Die Tabellen sind
        /// untereinander unabhängig.
        /// </summary>
        public static IList<string> BuildCreateStatements()
        {
            // Produces two statements per table in Tabellen order, ten for the five tables, each
            // DROP directly before its CREATE; running them discards any rows already in these
            // tables.
            List<string> anweisungen = new List<string>();
            foreach (Tabelle tabelle in Tabellen)
            {
                anweisungen.Add(BuildDropStatement(tabelle));
                anweisungen.Add(BuildCreateStatement(tabelle));
            }
            return anweisungen;
        }

        private static string BuildDropStatement(Tabelle tabelle)
        {
            // OBJECT_ID with type U makes the DROP run only when a user table of that name exists
            // in dbo, so the statement runs on a fresh database without error.
            return "IF OBJECT_ID('dbo." + tabelle.Name + "', 'U') IS NOT NULL DROP TABLE dbo.[" + tabelle.Name + "];";
        }

        /// <summary>
        /// Erzeugt die CREATE-TABLE-Anweisung mit gruppiertem Primärschlüssel, ohne Komprimierung.
        /// </summary>
        private static string BuildCreateStatement(Tabelle tabelle)
        {
            StringBuilder anweisung = new StringBuilder();
            anweisung.AppendLine("CREATE TABLE dbo.[" + tabelle.Name + "] (");

            List<string> spaltenZeilen = new List<string>();
            foreach (Spalte spalte in tabelle.Spalten)
            {
                // Each column becomes one line such as [Bezeichnung] VARCHAR(255) NOT NULL.
                spaltenZeilen.Add("    [" + spalte.Name + "] " + spalte.AlsSqlTyp() + (spalte.NichtNull ? " NOT NULL" : " NULL"));
            }
            // Only ControllingWerte has key columns, so only it gets a clustered primary key named
            // PK_ControllingWerte over its seven dimensions in listed order; the other four tables
            // are created as heaps.
            if (tabelle.SchluesselSpalten.Length > 0)
            {
                string schluessel = string.Join(", ", tabelle.SchluesselSpalten.Select(function => "[" + function + "]").ToArray());
                spaltenZeilen.Add("    CONSTRAINT [PK_" + tabelle.Name + "] PRIMARY KEY CLUSTERED (" + schluessel + ")");
            }

            // Joining with a comma and line break puts commas between lines but none after the
            // last column or constraint.
            anweisung.AppendLine(string.Join("," + Environment.NewLine, spaltenZeilen.ToArray()));
            anweisung.Append(")");
            // No DATA_COMPRESSION option is emitted; ComputeFingerprint expects the table to
            // report none.
            anweisung.Append(";");
            return anweisung.ToString();
        }

        /// <summary>
        /// LP-11: Versions-Schlüssel des vorgefertigten Schemas. Jede Spalte einer Controlling-
        /// Tabelle geht zeilenweise mit Namen (kleingeschrieben), SQL-Typ, Länge, Skalierung und
        /// NULL-Status ein, danach der Primärschlüssel; ein Marker benennt den vereinbarten
        /// Soll-Komprimierungszustand (KOMP:none), abgeschlossen je Tabelle.
        /// </summary>
        public static string ComputeFingerprint()
        {
            // Builds the expected text from Tabellen alone, without a database. For
            // ControllingKostkreise it yields TAB:controllingkostkreise, five SP lines such as
            // SP:bezeichnung,varchar,255,0,notnull and SP:exportdatum,datetime2,0,0,notnull, then
            // PK:- and KOMP:none, each ended by a line feed.
            StringBuilder schluessel = new StringBuilder();
            foreach (Tabelle tabelle in Tabellen)
            {
                schluessel.Append("TAB:").Append(tabelle.Name.ToLowerInvariant()).Append('\n');
                foreach (Spalte spalte in tabelle.Spalten)
                {
                    // NichtNull is inverted because FormatiereSpalte takes a nullable flag, the
                    // form is_nullable has on the read side.
                    schluessel.Append(FormatiereSpalte(spalte.Name, spalte.TypName, spalte.Laenge, spalte.Skala, !spalte.NichtNull)).Append('\n');
                }
                // The clustered flag is just whether key columns exist, since BuildCreateStatement
                // always makes the key clustered; ControllingWerte gives
                // PK:clustered:mandant,ips,kostkreis,alternativplan,kstnr,koanr,periodedatum.
                schluessel.Append(FormatiereSchluessel(tabelle.SchluesselSpalten.Length > 0, tabelle.SchluesselSpalten)).Append('\n');
                schluessel.Append(KomprimierungSoll).Append('\n');
            }
            return schluessel.ToString();
        }

        /// <summary>LP-11: liest den Versions-Schlüssel des vorhandenen Schemas aus der Datenbank.</summary>
        public static string ReadFingerprint(SqlConnection verbindung)
        {
            // A null connection throws before any query; the connection must already be open,
            // since the commands below execute on it directly.
            if (verbindung == null) throw new ArgumentNullException("verbindung");

            StringBuilder schluessel = new StringBuilder();
            foreach (Tabelle tabelle in Tabellen)
            {
                schluessel.Append("TAB:").Append(tabelle.Name.ToLowerInvariant()).Append('\n');
                // A missing table contributes the line FEHLT in place of columns, key and
                // compression, which never equals the computed text, and the loop moves on so the
                // other tables are still read.
                if (!TabelleExistiert(verbindung, tabelle.Name))
                {
                    schluessel.Append("FEHLT").Append('\n');
                    continue;
                }

                // Columns come back in column_id order, so matching columns in a different order
                // still count as out of date.
                foreach (string spaltenZeile in LiesSpalten(verbindung, tabelle.Name))
                {
                    schluessel.Append(spaltenZeile).Append('\n');
                }
                schluessel.Append(LiesSchluessel(verbindung, tabelle.Name)).Append('\n');
                schluessel.Append(LiesKomprimierung(verbindung, tabelle.Name)).Append('\n');
            }
            return schluessel.ToString();
        }

        /// <summary>LP-11: prüft per Versions-Schlüssel ohne Migration, ob das vorhandene Schema aktuell ist.</summary>
        public static bool SchemaIstAktuell(SqlConnection verbindung)
        {
            // Compares both texts ordinally. Example: a Bezeichnung created as varchar(200) reads
            // as SP:bezeichnung,varchar,200,0,notnull against the expected 255 and gives false.
            // Query errors from ReadFingerprint are not caught here.
            return string.Equals(ComputeFingerprint(), ReadFingerprint(verbindung), StringComparison.Ordinal);
        }

        /// <summary>
        /// Lowercases name and type so differing case in the catalog does not count as a change; a
        /// null type becomes empty. Mandant int not null gives SP:mandant,int,0,0,notnull.
        /// </summary>
        private static string FormatiereSpalte(string name, string typName, int laenge, int skala, bool nullable)
        {
            return "SP:" + name.ToLowerInvariant() + "," + (typName ?? string.Empty).ToLowerInvariant() + ","
                   + laenge.ToString(CultureInfo.InvariantCulture) + "," + skala.ToString(CultureInfo.InvariantCulture) + ","
                   + (nullable ? "null" : "notnull");
        }

        /// <summary>
        /// A null or empty key list gives PK:- whatever clustered says; otherwise the lowercased
        /// names keep their order, e.g. PK:nonclustered:mandant,nummer when clustered is false.
        /// </summary>
        private static string FormatiereSchluessel(bool clustered, IEnumerable<string> spalten)
        {
            string[] liste = spalten == null ? new string[0] : spalten.Select(function => function.ToLowerInvariant()).ToArray();
            if (liste.Length == 0)
            {
                return "PK:-";
            }
            return "PK:" + (clustered ? "clustered" : "nonclustered") + ":" + string.Join(",", liste);
        }

        /// <summary>Liest die vorhandene Komprimierungsstufe der Tabelle (Heap bzw. gruppierter Index).</summary>
        private static string LiesKomprimierung(SqlConnection verbindung, string tabellenName)
        {
            // index_id 0 is the heap and 1 the clustered index, so this reads the base data's
            // compression with or without a primary key; only the lowest-numbered partition is
            // checked.
            string anweisung = "SELECT TOP (1) p.data_compression_desc "
                             + "FROM sys.partitions p WHERE p.object_id = OBJECT_ID(@t, 'U') AND p.index_id IN (0, 1) "
                             + "ORDER BY p.partition_number";
            using (SqlCommand befehl = new SqlCommand(anweisung, verbindung))
            {
                befehl.CommandTimeout = 60;
                // The dbo-qualified name goes in as an NVarChar parameter for OBJECT_ID rather
                // than being concatenated into the SQL text.
                befehl.Parameters.Add("@t", SqlDbType.NVarChar, 256).Value = "dbo." + tabellenName;
                object wert = befehl.ExecuteScalar();
                // Lowercasing turns the catalog's NONE into none to match KomprimierungSoll; no
                // row or NULL gives KOMP:unbekannt, which never matches.
                string komp = wert == null || wert == DBNull.Value ? "unbekannt" : Convert.ToString(wert, CultureInfo.InvariantCulture).ToLowerInvariant();
                return "KOMP:" + komp;
            }
        }

        private static bool TabelleExistiert(SqlConnection verbindung, string tabellenName)
        {
            // OBJECT_ID with type U only finds user tables, so a view named like the table counts
            // as missing; any result other than 1, including null, gives false.
            string anweisung = "SELECT CASE WHEN OBJECT_ID(@t, 'U') IS NULL THEN 0 ELSE 1 END";
            using (SqlCommand befehl = new SqlCommand(anweisung, verbindung))
            {
                befehl.CommandTimeout = 60;
                befehl.Parameters.Add("@t", SqlDbType.NVarChar, 256).Value = "dbo." + tabellenName;
                object wert = befehl.ExecuteScalar();
                return wert != null && wert != DBNull.Value && Convert.ToInt32(wert, CultureInfo.InvariantCulture) == 1;
            }
        }

        /// <summary>Liest je Spalte eine Zeile aus dem vorhandenen Schema.</summary>
        private static IList<string> LiesSpalten(SqlConnection verbindung, string tabellenName)
        {
            List<string> ergebnis = new List<string>();
            // The CASE expressions map the catalog onto what Spalte stores: nvarchar and nchar use
            // two bytes per character, so NVARCHAR(100) has max_length 200 and reads as 100;
            // decimal reports precision as length; scale is kept only for the types where
            // AlsSqlTyp writes it, otherwise 0.
            const string anweisung =
                "SELECT c.name, t.name AS typname, "
                + "       CASE WHEN t.name IN ('nvarchar','nchar') THEN c.max_length / 2 "
                + "            WHEN t.name IN ('varchar','char','binary','varbinary') THEN c.max_length "
                + "            WHEN t.name IN ('decimal','numeric') THEN c.precision "
                + "            ELSE 0 END AS laenge, "
                + "       CASE WHEN t.name IN ('datetime2','time','datetimeoffset','decimal','numeric') THEN c.scale "
                + "            ELSE 0 END AS skala, "
                + "       c.is_nullable "
                + "FROM sys.columns c INNER JOIN sys.types t ON t.user_type_id = c.user_type_id "
                + "WHERE c.object_id = OBJECT_ID(@t, 'U') "                + "ORDER BY c.column_id";

            using (SqlCommand befehl = new SqlCommand(anweisung, verbindung))
            {
                befehl.CommandTimeout = 60;
                befehl.Parameters.Add("@t", SqlDbType.NVarChar, 256).Value = "dbo." + tabellenName;
                using (SqlDataReader leser = befehl.ExecuteReader())
                {
                    while (leser.Read())
                    {
                        // Columns 0 to 4 are name, type name, length, scale and is_nullable; the
                        // bit is passed straight through as the nullable flag.
                        ergebnis.Add(FormatiereSpalte(leser.GetString(0), leser.GetString(1), Convert.ToInt32(leser.GetValue(2), CultureInfo.InvariantCulture), Convert.ToInt32(leser.GetValue(3), CultureInfo.InvariantCulture), leser.GetBoolean(4)));
                    }
                }
            }
            return ergebnis;
        }

        /// <summary>Liest Typ und Spaltenfolge des Primärschlüssels aus dem vorhandenen Schema.</summary>
        private static string LiesSchluessel(SqlConnection verbindung, string tabellenName)
        {
            // clustered stays false when no primary key row exists, which has no effect because
            // FormatiereSchluessel then returns PK:- anyway.
            bool clustered = false;
            List<string> spalten = new List<string>();
            // key_ordinal > 0 keeps only key columns, and ordering by it lists them in key order,
            // matching SchluesselSpalten.
            const string anweisung =
                "SELECT i.type, c.name "
                + "FROM sys.indexes i INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                + "INNER JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id "
                + "WHERE i.object_id = OBJECT_ID(@t, 'U') AND i.is_primary_key = 1 AND ic.key_ordinal > 0 "
                + "ORDER BY ic.key_ordinal";
            using (SqlCommand befehl = new SqlCommand(anweisung, verbindung))
            {
                befehl.CommandTimeout = 60;
                befehl.Parameters.Add("@t", SqlDbType.NVarChar, 256).Value = "dbo." + tabellenName;
                using (SqlDataReader leser = befehl.ExecuteReader())
                {
                    while (leser.Read())
                    {
                        // i.type 1 means clustered and 2 nonclustered; every row of one primary
                        // key carries the same type, so the last row's value stands for the whole
                        // key.
                        clustered = Convert.ToInt32(leser.GetValue(0), CultureInfo.InvariantCulture) == 1;
                        spalten.Add(leser.GetString(1));
                    }
                }
            }
            return FormatiereSchluessel(clustered, spalten);
        }
    }

} //Namespace
