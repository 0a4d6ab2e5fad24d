/*
 * Builds SQL Server DDL scripts, one private method per export table, each returning a fresh
 * StringBuilder that holds a CREATE TABLE statement, a CRLF, and then a CREATE CLUSTERED INDEX
 * statement on the same table. The methods share no state and do not depend on each other, so they
 * can be called in any order and as often as needed. Most tables lead with a BIGINT Mandant column
 * and carry an Exportdatum DATETIME. The clustered index is keyed on Mandant plus either
 * Wirtschaftsjahr or Exportdatum. None of the scripts checks for an existing table or index, so
 * they are meant for a database where these objects do not exist yet.
 */
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Ausgabe {
	public partial class DtbSqlServer {
        /// <summary>
        /// Returns the DDL for the StammKreditoren master table: 71 columns followed by a clustered
        /// index on Mandant and Wirtschaftsjahr. Every call builds a new script from constant text,
        /// so the result is identical on every call and the caller owns the returned builder.
        /// </summary>
        private StringBuilder DefinitionTabelleStammKreditoren() {
            // Starts empty; the capacity grows as the roughly seventy Append calls add their text,
            // and no separator is inserted between them.
            StringBuilder sbDefinition = new StringBuilder();

            // The table name is not schema-qualified here, so it is created in the executing
            // user's default schema, while the index statement below names [dbo] explicitly. The
            // two agree only when that default is dbo.
            sbDefinition.Append("CREATE TABLE StammKreditoren (");
            // Each column fragment ends in " ," so the next one can simply be appended. A new
            // column must be placed before the final fragment, or that fragment must take over the
            // closing parenthesis.
            sbDefinition.Append("Mandant BIGINT ,");
            // Wirtschaftsjahr is text, not a date or number, so it is compared and sorted as a
            // string, both here and in the clustered index key.
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            // Exportdatum is a DATETIME, so whatever fills it gets SQL Server's DATETIME range and
            // its rounding to about 3 milliseconds.
            sbDefinition.Append("Exportdatum DATETIME ,");
            // All text columns are VARCHAR(255): non-Unicode and capped at 255 characters, so
            // longer values do not fit when rows are inserted.
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("KURZBEZ VARCHAR(255) ,");
            sbDefinition.Append("BEZEICHNUNG VARCHAR(255) ,");
            sbDefinition.Append("BEZEICHNUNG2 VARCHAR(255) ,");
            sbDefinition.Append("BEZEICHNUNG3 VARCHAR(255) ,");
            sbDefinition.Append("STRASSE VARCHAR(255) ,");
            sbDefinition.Append("PLZ VARCHAR(255) ,");
            sbDefinition.Append("ORT VARCHAR(255) ,");
            sbDefinition.Append("LAND VARCHAR(255) ,");
            sbDefinition.Append("ANSPRECHPARTNER VARCHAR(255) ,");
            sbDefinition.Append("ANREDE VARCHAR(255) ,");
            sbDefinition.Append("BRIEFANREDE VARCHAR(255) ,");
            sbDefinition.Append("GRUSSFORMEL VARCHAR(255) ,");
            sbDefinition.Append("PLZPOSTFACH VARCHAR(255) ,");
            sbDefinition.Append("POSTFACH VARCHAR(255) ,");
            sbDefinition.Append("PLZ_GROSS VARCHAR(255) ,");
            sbDefinition.Append("BRANCHE VARCHAR(255) ,");
            sbDefinition.Append("TELEFON1 VARCHAR(255) ,");
            sbDefinition.Append("TELEFON2 VARCHAR(255) ,");
            sbDefinition.Append("MOBIL VARCHAR(255) ,");
            sbDefinition.Append("TELEFAX VARCHAR(255) ,");
            sbDefinition.Append("DFUE VARCHAR(255) ,");
            sbDefinition.Append("EMAIL VARCHAR(255) ,");
            sbDefinition.Append("WEBADRESSE VARCHAR(255) ,");
            sbDefinition.Append("USTID VARCHAR(255) ,");
            sbDefinition.Append("BANKNAME1 VARCHAR(255) ,");
            sbDefinition.Append("IBAN1 VARCHAR(255) ,");
            sbDefinition.Append("SWIFT1 VARCHAR(255) ,");
            sbDefinition.Append("BANKNAME2 VARCHAR(255) ,");
            sbDefinition.Append("IBAN2 VARCHAR(255) ,");
            sbDefinition.Append("SWIFT2 VARCHAR(255) ,");
            sbDefinition.Append("BANKNAME3 VARCHAR(255) ,");
            sbDefinition.Append("IBAN3 VARCHAR(255) ,");
            sbDefinition.Append("SWIFT3 VARCHAR(255) ,");
            sbDefinition.Append("VERDICHTKONTO VARCHAR(255) ,");
            sbDefinition.Append("KONTIERHILFE VARCHAR(255) ,");
            sbDefinition.Append("STEUERSL VARCHAR(255) ,");
            sbDefinition.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            sbDefinition.Append("STEUERNUMMER VARCHAR(255) ,");
            sbDefinition.Append("ZAHLUNGSART VARCHAR(255) ,");
            // ZAHLSL is a 32-bit INT. It is one of the few numeric columns in this otherwise
            // text-heavy table.
            sbDefinition.Append("ZAHLSL INT ,");
            // MAHNKONTO is TINYINT, which stores only 0 to 255. Values outside that range fail on
            // insert.
            sbDefinition.Append("MAHNKONTO TINYINT ,");
            sbDefinition.Append("MISCHKONTO VARCHAR(255) ,");
            sbDefinition.Append("DIVERSES VARCHAR(255) ,");
            sbDefinition.Append("SPRACHSCHLUESSEL VARCHAR(255) ,");
            sbDefinition.Append("KUNDENNUMMER VARCHAR(255) ,");
            // KREDITLIMIT and KREDITLIMITVERSICHERT are stored as VARCHAR. Numeric comparison or
            // summing in SQL needs an explicit conversion.
            sbDefinition.Append("KREDITLIMIT VARCHAR(255) ,");
            sbDefinition.Append("VERSICHERUNGSNR VARCHAR(255) ,");
            sbDefinition.Append("VERSICHERUNG VARCHAR(255) ,");
            sbDefinition.Append("KREDITLIMITVERSICHERT VARCHAR(255) ,");
            sbDefinition.Append("SORTSL1 VARCHAR(255) ,");
            sbDefinition.Append("SORTSL2 VARCHAR(255) ,");
            sbDefinition.Append("SORTSL3 VARCHAR(255) ,");
            // KOST1EiNGABE keeps its mixed casing exactly as written. On a case-sensitive
            // collation, other SQL must use the same spelling.
            sbDefinition.Append("KOST1EiNGABE TINYINT ,");
            sbDefinition.Append("KOST2EINGABE TINYINT ,");
            sbDefinition.Append("VERBANDSNR VARCHAR(255) ,");
            sbDefinition.Append("VERBAND VARCHAR(255) ,");
            sbDefinition.Append("MITGLIEDSNR VARCHAR(255) ,");
            // GESPERRT is another TINYINT column, limited to 0 to 255 like MAHNKONTO and the two
            // KOST…EINGABE columns.
            sbDefinition.Append("GESPERRT TINYINT ,");
            sbDefinition.Append("HINWEIS VARCHAR(255) ,");
            sbDefinition.Append("FREIESFELD1 VARCHAR(255) ,");
            sbDefinition.Append("FREIESFELD2 VARCHAR(255) ,");
            sbDefinition.Append("FREIESFELD3 VARCHAR(255) ,");
            sbDefinition.Append("FREIESFELD4 VARCHAR(255) ,");
            sbDefinition.Append("FREIESFELD5 VARCHAR(255) ,");
            // WirtschaftsjahrAnfang and WirtschaftsjahrEnde are real DATETIME bounds stored next
            // to the textual Wirtschaftsjahr. Date range queries can use these columns rather than
            // parsing the text.
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            // The last column closes the column list, and the CRLF ends the CREATE TABLE text
            // before the index statement starts. Both statements travel in one string and
            // therefore run as a single batch if executed together.
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME )\r\n");
            
            // Non-unique clustered index on (Mandant, Wirtschaftsjahr), so duplicate rows for the
            // same client and year are allowed and are stored physically grouped by that key. The
            // WITH options are SQL Server defaults spelled out, and ON[PRIMARY] places the index,
            // and with it the table data, on the PRIMARY filegroup.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXStammKreditoren ON[dbo].[StammKreditoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			// Returns the builder itself, not a string, so the caller calls ToString or appends
			// further text.
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for SaldenlisteSachkonten: 41 columns, made of ten leading fields, 14
        /// Soll/Haben pairs and three trailing fields, plus a clustered index on Mandant and
        /// Wirtschaftsjahr. This layout is the same as in the two Saldenliste methods below, with
        /// only the table and index names changed.
        /// </summary>
        private StringBuilder DefinitionTabelleSaldenlisteSachkonten() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE SaldenlisteSachkonten (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("BEZEICHNUNG VARCHAR(255) ,");
            // The balance columns are FLOAT, which is SQL Server's 8-byte binary floating point
            // and matches a C# double. Amounts are stored as approximations, not as exact
            // decimals.
            sbDefinition.Append("EbSaldo FLOAT ,");
            // JvkzSoll and JvkZHaben differ in the casing of the Z and must be spelled exactly
            // that way on a case-sensitive collation.
            sbDefinition.Append("JvkzSoll FLOAT ,");
            sbDefinition.Append("JvkZHaben FLOAT ,");
            sbDefinition.Append("EndSaldo FLOAT ,");
            // KontenArt is free text, up to 255 characters.
            sbDefinition.Append("KontenArt VARCHAR(255) ,");
            // The Soll/Haben pairs are numbered 01 to 14, which gives 28 FLOAT columns. Code that
            // fills them by a loop index has to produce two-digit suffixes, for example 1 becomes
            // "01" and 14 stays "14".
            sbDefinition.Append("Soll01 FLOAT ,");
            sbDefinition.Append("Haben01 FLOAT ,");
            sbDefinition.Append("Soll02 FLOAT ,");
            sbDefinition.Append("Haben02 FLOAT ,");
            sbDefinition.Append("Soll03 FLOAT ,");
            sbDefinition.Append("Haben03 FLOAT ,");
            sbDefinition.Append("Soll04 FLOAT ,");
            sbDefinition.Append("Haben04 FLOAT ,");
            sbDefinition.Append("Soll05 FLOAT ,");
            sbDefinition.Append("Haben05 FLOAT ,");
            sbDefinition.Append("Soll06 FLOAT ,");
            sbDefinition.Append("Haben06 FLOAT ,");
            sbDefinition.Append("Soll07 FLOAT ,");
            sbDefinition.Append("Haben07 FLOAT ,");
            sbDefinition.Append("Soll08 FLOAT ,");
            sbDefinition.Append("Haben08 FLOAT ,");
            sbDefinition.Append("Soll09 FLOAT ,");
            sbDefinition.Append("Haben09 FLOAT ,");
            sbDefinition.Append("Soll10 FLOAT ,");
            sbDefinition.Append("Haben10 FLOAT ,");
            sbDefinition.Append("Soll11 FLOAT ,");
            sbDefinition.Append("Haben11 FLOAT ,");
            sbDefinition.Append("Soll12 FLOAT ,");
            sbDefinition.Append("Haben12 FLOAT ,");
            sbDefinition.Append("Soll13 FLOAT ,");
            sbDefinition.Append("Haben13 FLOAT ,");
            sbDefinition.Append("Soll14 FLOAT ,");
            sbDefinition.Append("Haben14 FLOAT ,");
            // Unlike StammKreditoren, this table does not end with WirtschaftsjahrEnde.
            // BUCHUNGSKREIS follows it, so the closing parenthesis sits on that last column.
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME ,");
            // BUCHUNGSKREIS is BIGINT and closes the column list. The CRLF then separates it from
            // the index statement.
            sbDefinition.Append("BUCHUNGSKREIS BIGINT )\r\n");
            
            // Same non-unique clustered index on (Mandant, Wirtschaftsjahr) with the same explicit
            // option list and filegroup as the other year-based tables.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXSaldenlisteSachkonten ON[dbo].[SaldenlisteSachkonten]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for SaldenlisteDebitoren, with the same 41-column layout and index as
        /// the Sachkonten variant. A change to one Saldenliste layout has to be repeated in all
        /// three methods to keep them aligned.
        /// </summary>
        private StringBuilder DefinitionTabelleSaldenlisteDebitoren() {
            StringBuilder sbDefinition = new StringBuilder();

            // Only the table name here and the index name and target below differ from the
            // Sachkonten script.
            sbDefinition.Append("CREATE TABLE SaldenlisteDebitoren (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("BEZEICHNUNG VARCHAR(255) ,");
            sbDefinition.Append("EbSaldo FLOAT ,");
            sbDefinition.Append("JvkzSoll FLOAT ,");
            sbDefinition.Append("JvkZHaben FLOAT ,");
            sbDefinition.Append("EndSaldo FLOAT ,");
            sbDefinition.Append("KontenArt VARCHAR(255) ,");
            sbDefinition.Append("Soll01 FLOAT ,");
            sbDefinition.Append("Haben01 FLOAT ,");
            sbDefinition.Append("Soll02 FLOAT ,");
            sbDefinition.Append("Haben02 FLOAT ,");
            sbDefinition.Append("Soll03 FLOAT ,");
            sbDefinition.Append("Haben03 FLOAT ,");
            sbDefinition.Append("Soll04 FLOAT ,");
            sbDefinition.Append("Haben04 FLOAT ,");
            sbDefinition.Append("Soll05 FLOAT ,");
            sbDefinition.Append("Haben05 FLOAT ,");
            sbDefinition.Append("Soll06 FLOAT ,");
            sbDefinition.Append("Haben06 FLOAT ,");
            sbDefinition.Append("Soll07 FLOAT ,");
            sbDefinition.Append("Haben07 FLOAT ,");
            sbDefinition.Append("Soll08 FLOAT ,");
            sbDefinition.Append("Haben08 FLOAT ,");
            sbDefinition.Append("Soll09 FLOAT ,");
            sbDefinition.Append("Haben09 FLOAT ,");
            sbDefinition.Append("Soll10 FLOAT ,");
            sbDefinition.Append("Haben10 FLOAT ,");
            sbDefinition.Append("Soll11 FLOAT ,");
            sbDefinition.Append("Haben11 FLOAT ,");
            sbDefinition.Append("Soll12 FLOAT ,");
            sbDefinition.Append("Haben12 FLOAT ,");
            sbDefinition.Append("Soll13 FLOAT ,");
            sbDefinition.Append("Haben13 FLOAT ,");
            sbDefinition.Append("Soll14 FLOAT ,");
            sbDefinition.Append("Haben14 FLOAT ,");
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME ,");
            sbDefinition.Append("BUCHUNGSKREIS BIGINT )\r\n");
            
            // The index name is ADDINDEX plus the table name. Index names only need to be unique
            // per table in SQL Server, but this pattern keeps them unique across the database as
            // well.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXSaldenlisteDebitoren ON[dbo].[SaldenlisteDebitoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for SaldenlisteKreditoren, column for column the same as the other two
        /// Saldenliste tables.
        /// </summary>
        private StringBuilder DefinitionTabelleSaldenlisteKreditoren() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE SaldenlisteKreditoren (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("BEZEICHNUNG VARCHAR(255) ,");
            sbDefinition.Append("EbSaldo FLOAT ,");
            sbDefinition.Append("JvkzSoll FLOAT ,");
            sbDefinition.Append("JvkZHaben FLOAT ,");
            sbDefinition.Append("EndSaldo FLOAT ,");
            sbDefinition.Append("KontenArt VARCHAR(255) ,");
            sbDefinition.Append("Soll01 FLOAT ,");
            sbDefinition.Append("Haben01 FLOAT ,");
            sbDefinition.Append("Soll02 FLOAT ,");
            sbDefinition.Append("Haben02 FLOAT ,");
            sbDefinition.Append("Soll03 FLOAT ,");
            sbDefinition.Append("Haben03 FLOAT ,");
            sbDefinition.Append("Soll04 FLOAT ,");
            sbDefinition.Append("Haben04 FLOAT ,");
            sbDefinition.Append("Soll05 FLOAT ,");
            sbDefinition.Append("Haben05 FLOAT ,");
            sbDefinition.Append("Soll06 FLOAT ,");
            sbDefinition.Append("Haben06 FLOAT ,");
            sbDefinition.Append("Soll07 FLOAT ,");
            sbDefinition.Append("Haben07 FLOAT ,");
            sbDefinition.Append("Soll08 FLOAT ,");
            sbDefinition.Append("Haben08 FLOAT ,");
            sbDefinition.Append("Soll09 FLOAT ,");
            sbDefinition.Append("Haben09 FLOAT ,");
            sbDefinition.Append("Soll10 FLOAT ,");
            sbDefinition.Append("Haben10 FLOAT ,");
            sbDefinition.Append("Soll11 FLOAT ,");
            sbDefinition.Append("Haben11 FLOAT ,");
            sbDefinition.Append("Soll12 FLOAT ,");
            sbDefinition.Append("Haben12 FLOAT ,");
            sbDefinition.Append("Soll13 FLOAT ,");
            sbDefinition.Append("Haben13 FLOAT ,");
            sbDefinition.Append("Soll14 FLOAT ,");
            sbDefinition.Append("Haben14 FLOAT ,");
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME ,");
            sbDefinition.Append("BUCHUNGSKREIS BIGINT )\r\n");
            
            // Clustered on (Mandant, Wirtschaftsjahr), like the other Saldenliste tables, so
            // per-client and per-year reads touch adjacent rows.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXSaldenlisteKreditoren ON[dbo].[SaldenlisteKreditoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for OffenePostenDebitoren: 29 columns describing single items, plus a
        /// clustered index on Mandant and Wirtschaftsjahr. The Kreditoren version below is
        /// identical apart from its names.
        /// </summary>
        private StringBuilder DefinitionTabelleOffenePostenDebitoren() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE OffenePostenDebitoren (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("KURZBEZ VARCHAR(255) ,");
            // BELEGDATUM and NETTODATUM are DATETIME. BELEGNUMMER1 and BELEGNUMMER2 are text, so
            // they keep leading zeros and are sorted as strings.
            sbDefinition.Append("BELEGDATUM DATETIME ,");
            sbDefinition.Append("BELEGNUMMER1 VARCHAR(255) ,");
            sbDefinition.Append("BELEGNUMMER2 VARCHAR(255) ,");
            sbDefinition.Append("NETTODATUM DATETIME ,");
            sbDefinition.Append("GEGENKONTO VARCHAR(255) ,");
            // BETRAG is FLOAT, an 8-byte approximate value like the balance columns.
            sbDefinition.Append("BETRAG FLOAT ,");
            sbDefinition.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            sbDefinition.Append("KOST1 VARCHAR(255) ,");
            sbDefinition.Append("KOST2 VARCHAR(255) ,");
            // MAHNSTUFE is BIGINT. It is followed by exactly three date columns, MAHNDATUM0 to
            // MAHNDATUM2, numbered from zero.
            sbDefinition.Append("MAHNSTUFE BIGINT ,");
            sbDefinition.Append("MAHNDATUM0 DATETIME ,");
            sbDefinition.Append("MAHNDATUM1 DATETIME ,");
            sbDefinition.Append("MAHNDATUM2 DATETIME ,");
            sbDefinition.Append("MAHNSTATUS VARCHAR(255) ,");
            // MAHNSPERRE is TINYINT, so only values 0 to 255 fit.
            sbDefinition.Append("MAHNSPERRE TINYINT ,");
            sbDefinition.Append("STEUERART VARCHAR(255) ,");
            // STEUERPROZENT is a FLOAT percentage, stored next to the textual STEUERART.
            sbDefinition.Append("STEUERPROZENT FLOAT ,");
            // WHRGID is TINYINT, which limits it to 0 to 255. WKURS on the next line is a FLOAT
            // rate.
            sbDefinition.Append("WHRGID TINYINT ,");
            sbDefinition.Append("WKURS FLOAT ,");
            sbDefinition.Append("ZAHLSTATUS VARCHAR(255) ,");
            sbDefinition.Append("ZAHLUNGSART VARCHAR(255) ,");
            sbDefinition.Append("VERMERK VARCHAR(255) ,");
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            // Ends with the two fiscal-year bounds; WirtschaftsjahrEnde closes the column list.
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME )\r\n");
            
            // Clustered index on (Mandant, Wirtschaftsjahr). It is non-unique, so the same item
            // can appear more than once within one client and year.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXOffenePostenDebitoren ON[dbo].[OffenePostenDebitoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for OffenePostenKreditoren, the same 29 columns and index as the
        /// Debitoren script.
        /// </summary>
        private StringBuilder DefinitionTabelleOffenePostenKreditoren() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE OffenePostenKreditoren (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("KURZBEZ VARCHAR(255) ,");
            sbDefinition.Append("BELEGDATUM DATETIME ,");
            sbDefinition.Append("BELEGNUMMER1 VARCHAR(255) ,");
            sbDefinition.Append("BELEGNUMMER2 VARCHAR(255) ,");
            sbDefinition.Append("NETTODATUM DATETIME ,");
            sbDefinition.Append("GEGENKONTO VARCHAR(255) ,");
            sbDefinition.Append("BETRAG FLOAT ,");
            sbDefinition.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            sbDefinition.Append("KOST1 VARCHAR(255) ,");
            sbDefinition.Append("KOST2 VARCHAR(255) ,");
            sbDefinition.Append("MAHNSTUFE BIGINT ,");
            sbDefinition.Append("MAHNDATUM0 DATETIME ,");
            sbDefinition.Append("MAHNDATUM1 DATETIME ,");
            sbDefinition.Append("MAHNDATUM2 DATETIME ,");
            sbDefinition.Append("MAHNSTATUS VARCHAR(255) ,");
            sbDefinition.Append("MAHNSPERRE TINYINT ,");
            sbDefinition.Append("STEUERART VARCHAR(255) ,");
            sbDefinition.Append("STEUERPROZENT FLOAT ,");
            sbDefinition.Append("WHRGID TINYINT ,");
            sbDefinition.Append("WKURS FLOAT ,");
            sbDefinition.Append("ZAHLSTATUS VARCHAR(255) ,");
            sbDefinition.Append("ZAHLUNGSART VARCHAR(255) ,");
            sbDefinition.Append("VERMERK VARCHAR(255) ,");
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME )\r\n");
            
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXOffenePostenKreditoren ON[dbo].[OffenePostenKreditoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for AusgeziffertePostenDebitoren: the 29 open-item columns plus one
        /// extra, 30 in total, with the same clustered index pattern.
        /// </summary>
        private StringBuilder DefinitionTabelleAusgeziffertePostenDebitoren() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE AusgeziffertePostenDebitoren (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("KURZBEZ VARCHAR(255) ,");
            sbDefinition.Append("BELEGDATUM DATETIME ,");
            sbDefinition.Append("BELEGNUMMER1 VARCHAR(255) ,");
            sbDefinition.Append("BELEGNUMMER2 VARCHAR(255) ,");
            sbDefinition.Append("NETTODATUM DATETIME ,");
            sbDefinition.Append("GEGENKONTO VARCHAR(255) ,");
            sbDefinition.Append("BETRAG FLOAT ,");
            sbDefinition.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            sbDefinition.Append("KOST1 VARCHAR(255) ,");
            sbDefinition.Append("KOST2 VARCHAR(255) ,");
            sbDefinition.Append("MAHNSTUFE BIGINT ,");
            sbDefinition.Append("MAHNDATUM0 DATETIME ,");
            sbDefinition.Append("MAHNDATUM1 DATETIME ,");
            sbDefinition.Append("MAHNDATUM2 DATETIME ,");
            sbDefinition.Append("MAHNSTATUS VARCHAR(255) ,");
            sbDefinition.Append("MAHNSPERRE TINYINT ,");
            sbDefinition.Append("STEUERART VARCHAR(255) ,");
            sbDefinition.Append("STEUERPROZENT FLOAT ,");
            sbDefinition.Append("WHRGID TINYINT ,");
            sbDefinition.Append("WKURS FLOAT ,");
            sbDefinition.Append("ZAHLSTATUS VARCHAR(255) ,");
            sbDefinition.Append("ZAHLUNGSART VARCHAR(255) ,");
            sbDefinition.Append("VERMERK VARCHAR(255) ,");
            // Auszifferungsdatum is the only column not found in the OffenePosten tables. It sits
            // just before the fiscal-year bounds, so a positional insert must account for it at
            // that spot.
            sbDefinition.Append("Auszifferungsdatum DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME )\r\n");
            
            // Same index pattern on (Mandant, Wirtschaftsjahr).
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXAusgeziffertePostenDebitoren ON[dbo].[AusgeziffertePostenDebitoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for AusgeziffertePostenKreditoren, identical to the Debitoren variant
        /// including the extra Auszifferungsdatum column.
        /// </summary>
        private StringBuilder DefinitionTabelleAusgeziffertePostenKreditoren() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE AusgeziffertePostenKreditoren (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Wirtschaftsjahr VARCHAR(255) ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("KONTO VARCHAR(255) ,");
            sbDefinition.Append("KURZBEZ VARCHAR(255) ,");
            sbDefinition.Append("BELEGDATUM DATETIME ,");
            sbDefinition.Append("BELEGNUMMER1 VARCHAR(255) ,");
            sbDefinition.Append("BELEGNUMMER2 VARCHAR(255) ,");
            sbDefinition.Append("NETTODATUM DATETIME ,");
            sbDefinition.Append("GEGENKONTO VARCHAR(255) ,");
            sbDefinition.Append("BETRAG FLOAT ,");
            sbDefinition.Append("BUCHUNGSTEXT VARCHAR(255) ,");
            sbDefinition.Append("KOST1 VARCHAR(255) ,");
            sbDefinition.Append("KOST2 VARCHAR(255) ,");
            sbDefinition.Append("MAHNSTUFE BIGINT ,");
            sbDefinition.Append("MAHNDATUM0 DATETIME ,");
            sbDefinition.Append("MAHNDATUM1 DATETIME ,");
            sbDefinition.Append("MAHNDATUM2 DATETIME ,");
            sbDefinition.Append("MAHNSTATUS VARCHAR(255) ,");
            sbDefinition.Append("MAHNSPERRE TINYINT ,");
            sbDefinition.Append("STEUERART VARCHAR(255) ,");
            sbDefinition.Append("STEUERPROZENT FLOAT ,");
            sbDefinition.Append("WHRGID TINYINT ,");
            sbDefinition.Append("WKURS FLOAT ,");
            sbDefinition.Append("ZAHLSTATUS VARCHAR(255) ,");
            sbDefinition.Append("ZAHLUNGSART VARCHAR(255) ,");
            sbDefinition.Append("VERMERK VARCHAR(255) ,");
            sbDefinition.Append("Auszifferungsdatum DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrAnfang DATETIME ,");
            sbDefinition.Append("WirtschaftsjahrEnde DATETIME )\r\n");
            
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXAusgeziffertePostenKreditoren ON[dbo].[AusgeziffertePostenKreditoren]([Mandant] ASC,[Wirtschaftsjahr] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for Kost1: 13 columns with no Wirtschaftsjahr, so the clustered index
        /// uses (Mandant, Exportdatum) instead. Kost2 below is identical apart from its names.
        /// </summary>
        private StringBuilder DefinitionTabelleKost1() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE Kost1 (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            // Nummer is BIGINT here, while KOST1 and KOST2 in the item tables are VARCHAR. Joins
            // between them therefore need a conversion.
            sbDefinition.Append("Nummer BIGINT ,");
            sbDefinition.Append("Bezeichnung VARCHAR(255) ,");
            sbDefinition.Append("Kurzbezeichnung VARCHAR(255) ,");
            sbDefinition.Append("Verantwortlich VARCHAR(255) ,");
            sbDefinition.Append("Typ VARCHAR(255) ,");
            // Vortrag and Abgerechnet are BIGINT rather than TINYINT, so they accept any 64-bit
            // value.
            sbDefinition.Append("Vortrag BIGINT ,");
            sbDefinition.Append("Leitkostenstelle VARCHAR(255) ,");
            // Startdatum and AbgerechnetDatum are VARCHAR, not DATETIME, so their order and
            // comparisons are textual.
            sbDefinition.Append("Startdatum VARCHAR(255) ,");
            sbDefinition.Append("Abgerechnet BIGINT ,");
            sbDefinition.Append("AbgerechnetDatum VARCHAR(255) ,");
            sbDefinition.Append("Notiz VARCHAR(255) )\r\n");
            
            // Keyed on (Mandant, Exportdatum), so rows from one export run of one client sit
            // together. Like the others, this index is non-unique.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXKost1 ON[dbo].[Kost1]([Mandant] ASC,[Exportdatum] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for Kost2, with the same 13 columns and the same (Mandant, Exportdatum)
        /// index as Kost1.
        /// </summary>
        private StringBuilder DefinitionTabelleKost2() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE Kost2 (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("Nummer BIGINT ,");
            sbDefinition.Append("Bezeichnung VARCHAR(255) ,");
            sbDefinition.Append("Kurzbezeichnung VARCHAR(255) ,");
            sbDefinition.Append("Verantwortlich VARCHAR(255) ,");
            sbDefinition.Append("Typ VARCHAR(255) ,");
            sbDefinition.Append("Vortrag BIGINT ,");
            sbDefinition.Append("Leitkostenstelle VARCHAR(255) ,");
            sbDefinition.Append("Startdatum VARCHAR(255) ,");
            sbDefinition.Append("Abgerechnet BIGINT ,");
            sbDefinition.Append("AbgerechnetDatum VARCHAR(255) ,");
            sbDefinition.Append("Notiz VARCHAR(255) )\r\n");
            
            // Same index shape as Kost1, under the name ADDINDEXKost2.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXKost2 ON[dbo].[Kost2]([Mandant] ASC,[Exportdatum] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for StammPersonal: 17 columns with no fiscal-year fields, indexed on
        /// (Mandant, Exportdatum).
        /// </summary>
        private StringBuilder DefinitionTabelleStammPersonal() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE StammPersonal (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            // PersNummer is BIGINT, so any leading zeros in a personnel number are not kept.
            sbDefinition.Append("PersNummer BIGINT ,");
            sbDefinition.Append("Name VARCHAR(255) ,");
            sbDefinition.Append("Vorname VARCHAR(255) ,");
            sbDefinition.Append("Geschlecht VARCHAR(255) ,");
            // GebDatum is stored as VARCHAR, not as a date, so it keeps whatever text format was
            // written.
            sbDefinition.Append("GebDatum VARCHAR(255) ,");
            sbDefinition.Append("Strasse VARCHAR(255) ,");
            sbDefinition.Append("PLZ VARCHAR(255) ,");
            sbDefinition.Append("Ort VARCHAR(255) ,");
            sbDefinition.Append("Nation VARCHAR(255) ,");
            sbDefinition.Append("StammKst VARCHAR(255) ,");
            sbDefinition.Append("Staatsangeh VARCHAR(255) ,");
            sbDefinition.Append("TelefonNummer VARCHAR(255) ,");
            sbDefinition.Append("MobiltelefonNummer VARCHAR(255) ,");
            sbDefinition.Append("FaxNummer VARCHAR(255) ,");
            // EmailAdresse closes the column list. New columns go before it, or it takes over the
            // closing parenthesis.
            sbDefinition.Append("EmailAdresse VARCHAR(255) )\r\n");
            
            // Clustered on (Mandant, Exportdatum) because this table has no Wirtschaftsjahr
            // column.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXStammPersonal ON[dbo].[StammPersonal]([Mandant] ASC,[Exportdatum] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for SteuerSL: 15 columns, including a FLOAT percentage and several
        /// account columns stored as text, with an index on (Mandant, Exportdatum).
        /// </summary>
        private StringBuilder DefinitionTabelleSteuerSL() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE SteuerSL (");
            sbDefinition.Append("Mandant BIGINT ,");
            sbDefinition.Append("Exportdatum DATETIME ,");
            // KontenRahmen and Nummer are both BIGINT. Neither is part of the clustered key, so
            // several rows per client and export can share one Nummer.
            sbDefinition.Append("KontenRahmen BIGINT ,");
            sbDefinition.Append("Nummer BIGINT ,");
            sbDefinition.Append("Bezeichnung VARCHAR(255) ,");
            sbDefinition.Append("Art VARCHAR(255) ,");
            // Prozentsatz is an approximate FLOAT, for example 19 is stored as the double 19.0.
            sbDefinition.Append("Prozentsatz FLOAT ,");
            sbDefinition.Append("Rechenformel VARCHAR(255) ,");
            // The Konto… columns are VARCHAR, which matches the VARCHAR KONTO columns in the other
            // tables.
            sbDefinition.Append("KontoAusbuchung VARCHAR(255) ,");
            sbDefinition.Append("KontoErwerbST VARCHAR(255) ,");
            sbDefinition.Append("KontoNichtFaellig VARCHAR(255) ,");
            sbDefinition.Append("KontoSkonto VARCHAR(255) ,");
            sbDefinition.Append("KontoSteuer VARCHAR(255) ,");
            sbDefinition.Append("UStVAKeZi BIGINT ,");
            // UStJEKeZi closes the column list. It and UStVAKeZi are BIGINT.
            sbDefinition.Append("UStJEKeZi BIGINT )\r\n");
            
            // Same (Mandant, Exportdatum) index shape as Kost1, Kost2 and StammPersonal.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXSteuerSL ON[dbo].[SteuerSL]([Mandant] ASC,[Exportdatum] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			return sbDefinition;
		}

        /// <summary>
        /// Returns the DDL for ZahlungsKonditionen, the only table here without a Mandant column:
        /// 11 columns indexed on (Exportdatum, Nummer).
        /// </summary>
        private StringBuilder DefinitionTabelleZahlungsKonditionen() {
            StringBuilder sbDefinition = new StringBuilder();

            sbDefinition.Append("CREATE TABLE ZahlungsKonditionen (");
            // Exportdatum comes first because there is no client column to lead with. It is also
            // the first index key.
            sbDefinition.Append("Exportdatum DATETIME ,");
            sbDefinition.Append("Nummer BIGINT ,");
            sbDefinition.Append("Bezeichnung VARCHAR(255) ,");
            sbDefinition.Append("NettoTage BIGINT ,");
            // The three discount percentages are FLOAT and the three matching day counts are
            // BIGINT. SkontoProzent1 pairs with SkontoTage1, and likewise for 2 and 3.
            sbDefinition.Append("SkontoProzent1 FLOAT ,");
            sbDefinition.Append("SkontoProzent2 FLOAT ,");
            sbDefinition.Append("SkontoProzent3 FLOAT ,");
            sbDefinition.Append("SkontoTage1 BIGINT ,");
            sbDefinition.Append("SkontoTage2 BIGINT ,");
            sbDefinition.Append("SkontoTage3 BIGINT ,");
            // SkontoNettoFix is VARCHAR and closes the column list before the CRLF.
            sbDefinition.Append("SkontoNettoFix VARCHAR(255) )\r\n");
            
            // Clustered on (Exportdatum, Nummer), so all conditions of one export are stored in
            // Nummer order. Because the index is not unique, the same Nummer may still appear
            // twice in one export.
            sbDefinition.Append("CREATE CLUSTERED INDEX ADDINDEXZahlungsKonditionen ON[dbo].[ZahlungsKonditionen]([Exportdatum] ASC,[Nummer] ASC)WITH(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]");
			
			// Like every method here, this returns a new builder holding two statements separated
			// only by a CRLF.
			return sbDefinition;
		}
	}
}
