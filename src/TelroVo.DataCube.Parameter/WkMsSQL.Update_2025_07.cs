/*
 * Upgrades a SQL Server database schema. Builders return ALTER TABLE and DROP PROCEDURE text for a
 * caller to execute, and the 2025-07 update converts DATETIME columns to DATE in place.
 * Update_2025_07 runs either directly or after an OK in a dialog, builds one connection string and
 * hands it to Reihenfolge, which calls the per-column conversions in a fixed order. Each
 * conversion shown opens its own connection and transaction, adds a DATE column with the suffix
 * _neu, copies the cast values, drops the old column and renames the new one. A failing column is
 * rolled back and reported in a message box, and the next one still runs.
 */
using System;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Text.Json;

namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        #region Stammpersonal

        /// <summary>
        /// Builds, but does not run, one ALTER TABLE statement that adds all listed columns at
        /// once; the caller executes it. Because it is a single statement, one column that already
        /// exists makes SQL Server reject the whole addition. The DATETIME columns AbrMonatFirst,
        /// AbrMonatLast and AbrMonat added here are the ones that Stammpersonal_AbrMonatFirst_Neu,
        /// Stammpersonal_AbrMonatLast_Neu and Stammpersonal_AbrMonat_Neu later turn into DATE.
        /// Their _Year and _Month companions stay BIGINT.
        /// </summary>
        private StringBuilder Update_Columns_2025_01_StammPersonal(string tabellenname)
        {

            StringBuilder vSql = new StringBuilder();
            // The table name is concatenated verbatim, without brackets, so it must already be a
            // valid identifier. Every following fragment ends in a comma except the last, because
            // SQL Server separates the added column definitions by commas.
            vSql.Append("alter table " + tabellenname + " add ");
            // NOT NULL together with a DEFAULT lets the column be added to a table that already
            // has rows: SQL Server fills each existing row with '0'. NOT NULL alone would fail on
            // a non-empty table.
            vSql.Append("OrgId VARCHAR(100) NOT NULL DEFAULT '0',");
            vSql.Append("Familienstand VARCHAR(100),");
            vSql.Append("Konfession VARCHAR(50),");
            vSql.Append("KonfessionEG VARCHAR(50),");
            vSql.Append("Kirchensteuerpflicht VARCHAR(10),");
            vSql.Append("AbrMonatFirst DATETIME,");
            vSql.Append("AbrMonatFirst_Year BIGINT,");
            vSql.Append("AbrMonatFirst_Month BIGINT,");
            vSql.Append("AbrMonatLast DATETIME,");
            vSql.Append("AbrMonatLast_Year BIGINT,");
            vSql.Append("AbrMonatLast_Month BIGINT,");
            vSql.Append("PortalStatus VARCHAR(2),");
            vSql.Append("PortalLohnTyp VARCHAR(2),");
            vSql.Append("PortalBeantragt VARCHAR(10),");
            vSql.Append("PortalDeaktiviert VARCHAR(10),");
            vSql.Append("PortalLogin VARCHAR(10),");
            vSql.Append("PortalAusschluss VARCHAR(10),");
            vSql.Append("Stammktr VARCHAR(100),");
            vSql.Append("Personengruppe VARCHAR(100),");
            vSql.Append("RVVersnr VARCHAR(100),");
            vSql.Append("TaetigkSchlNeu VARCHAR(100), ");
            vSql.Append("TaetigkSchlNeuBezeichnung VARCHAR(255), ");
            vSql.Append("Status VARCHAR(255),");
            vSql.Append("KVSchl VARCHAR(2),");
            vSql.Append("RVSchl VARCHAR(2),");
            vSql.Append("AVSchl VARCHAR(2),");
            vSql.Append("PVSchl VARCHAR(2),");
            vSql.Append("KVKasse VARCHAR(255),");
            vSql.Append("KVKasseBez VARCHAR(255),");
            vSql.Append("KVKasseBetrNr VARCHAR(255),");
            vSql.Append("RVKasse VARCHAR(255),");
            vSql.Append("RVKasseBetrNr VARCHAR(255),");
            vSql.Append("RVKasseBez VARCHAR(255),");
            vSql.Append("ULKasse VARCHAR(255),");
            vSql.Append("ULKasseBetrNr VARCHAR(255),");
            vSql.Append("ULKasseBez VARCHAR(255),");
            vSql.Append("GFKasse VARCHAR(255),");
            vSql.Append("GFKasseBez VARCHAR(255),");
            vSql.Append("PBI_Betriebzugeh BIGINT,");
            vSql.Append("PKVersichert VARCHAR(2),");
            vSql.Append("InLandwirtschaftlKasse VARCHAR(10),");
            vSql.Append("Steuerklasse VARCHAR(4),");
            vSql.Append("STIDNR VARCHAR(100),");
            vSql.Append("AbrGruppe BIGINT, ");
            vSql.Append("AbrMonat DATETIME, ");
            vSql.Append("AbrMonat_Year BIGINT,");
            vSql.Append("AbrMonat_Month BIGINT,");
            vSql.Append("AbrPrgVersion VARCHAR(255), ");
            vSql.Append("AbrStatus VARCHAR(255), ");
            vSql.Append("AbrStatusSimuliert VARCHAR(255), ");
            vSql.Append("AbrStatusTxt VARCHAR(255), ");
            vSql.Append("AbrTyp VARCHAR(255), ");
            vSql.Append("AbrUser VARCHAR(255), ");
            vSql.Append("AbrZeitpunkt DATETIME, ");
            vSql.Append("AbrZeitpunkt_Year BIGINT,");
            vSql.Append("AbrZeitpunkt_Month BIGINT,");
            vSql.Append("AbrZeitpunkt_Day BIGINT,");
            vSql.Append("AbschlagZahlung BIGINT, ");
            vSql.Append("AbschlagZuVerr BIGINT, ");
            vSql.Append("Abteilung BIGINT, ");
            vSql.Append("AbteilungBez VARCHAR(255), ");
            vSql.Append("AbwBetriebsstaette VARCHAR(255), ");
            vSql.Append("AbwBetriebsstaetteBez VARCHAR(255), ");
            vSql.Append("SchwerbehinderterMensch VARCHAR(255), ");
            vSql.Append("AnzKiFreibetr FLOAT, ");
            vSql.Append("Mehrfachbesch VARCHAR(255), ");
            vSql.Append("MitarbeiterTyp BIGINT, ");
            vSql.Append("BeschaeftArt VARCHAR(255), ");
            vSql.Append("VergModell VARCHAR(255), ");
            vSql.Append("BefreiungRV2013 VARCHAR(10), ");
            vSql.Append("StatusKZAnmeld VARCHAR(10), ");
            vSql.Append("DLS_Pers_Nr BIGINT, ");
            vSql.Append("DLS_Pers_Version BIGINT, ");
            vSql.Append("Lohnsatz1 FLOAT,");
            vSql.Append("Lohnsatz2 FLOAT,");
            vSql.Append("Lohnsatz3 FLOAT,");
            vSql.Append("Lohnsatz4 FLOAT,");
            vSql.Append("Lohnsatz5 FLOAT,");
            vSql.Append("ImmatrikuliertVon VARCHAR(20), ");
            vSql.Append("ImmatrikuliertBis VARCHAR(20), ");
            vSql.Append("AufenthaltVon VARCHAR(20), ");
            vSql.Append("AufenthaltBis VARCHAR(20), ");
            vSql.Append("ArbErlaubnVon VARCHAR(20), ");
            vSql.Append("ArbErlaubnBis VARCHAR(20), ");
            // This last definition has no trailing comma. A column appended after it needs a comma
            // added here, or the statement will not parse. Like OrgId, DlsId gets '0' in every
            // existing row.
            vSql.Append("DlsId VARCHAR(100) NOT NULL DEFAULT '0'");
            return vSql;
        }

        /// <summary>
        /// Builds one ALTER TABLE statement that adds seven BIGINT columns, each NOT NULL with
        /// default 0, so rows already in the table read 0 right after the change. Like the
        /// StammPersonal builder, it returns the text without executing it.
        /// </summary>
        private StringBuilder Update_Columns_2025_01_Protocol(string tabellenname)
        {

            StringBuilder vSql = new StringBuilder();
            vSql.Append("alter table " + tabellenname + " add ");
            vSql.Append("Krankenkassen BIGINT NOT NULL DEFAULT (0), ");
            vSql.Append("Lohnarten BIGINT NOT NULL DEFAULT (0), ");
            vSql.Append("Lohnbewegung BIGINT NOT NULL DEFAULT (0), ");
            vSql.Append("Lohnkonten BIGINT NOT NULL DEFAULT (0),");
            vSql.Append("LohnAbJahr BIGINT NOT NULL DEFAULT (0), ");
            vSql.Append("LohnVorjahre BIGINT NOT NULL DEFAULT (0), ");
            vSql.Append("LohnStatus BIGINT NOT NULL DEFAULT (0)");
            return vSql;
        }

        /// <summary>
        /// Builds a DROP PROCEDURE statement for one procedure name. The name is wrapped in square
        /// brackets and each ']' inside it is doubled, so the whole input stays a single quoted
        /// identifier: "a]b" becomes DROP PROCEDURE [a]]b]. For the same reason, a dotted input
        /// such as "dbo.P" becomes [dbo.P], one name rather than schema plus procedure. A null name
        /// is turned into an empty string before Replace, so it yields empty brackets instead of
        /// throwing.
        /// </summary>
        private StringBuilder Delete_StoredProcedure(string name)
        {
            StringBuilder vSql = new StringBuilder();
            vSql.Append("DROP PROCEDURE [" + (name ?? string.Empty).Replace("]", "]]") + "]");
            return vSql;
        }
        #endregion

        #region 2025-07 - Konvertierung DateTime to Date

        /// <summary>
        /// Runs the DATETIME-to-DATE conversion and returns whether Reihenfolge was called, not
        /// whether every column converted. Per-column failures are only shown in message boxes and
        /// do not change the result. With automatic set to true no dialog appears; otherwise only
        /// OK starts the conversion, and Cancel returns false after a warning. user and password go
        /// into the connection string together with the instance's server and database.
        /// </summary>
        public bool Update_2025_07(bool automatic, string user, string password)
        {
            bool ausgefuehrt = false;
            if (automatic) //Automatisch durchführen und ohne Nachfrage
            {
                // Builds the connection string once. Reihenfolge passes it to every step, and each
                // step opens a new connection with it.
                Reihenfolge(Sql_Helper.BuildConnectionString(server, database, user, password));

                ausgefuehrt = true;
            }
            else
            {
                // The dialog's title is the database name, so the user sees which database will be
                // changed. It offers only OK and Cancel, and MessageBox.Show blocks until one is
                // chosen.
                switch (MessageBox.Show("Bitte führen Sie das Datenbankupdate\r\n\r\n(2025-07 - Konvertierung DateTime to Date)\r\n\r\nfür die Microsoft SQL-Server Datenbank durch. Das Update darf je nach Datenmenge einige Zeit in Anspruch nehmen.", database, MessageBoxButtons.OKCancel, MessageBoxIcon.Question))
                {
                    case DialogResult.No:
                        break;
                    case DialogResult.Cancel:
                        // Cancel leaves the schema untouched. After this warning, false is
                        // returned, so the caller can tell that nothing ran.
                        MessageBox.Show("Ohne das Update wird die Synchronisation zu fehlerhaften Ergebnissen führen.\r\n\r\nBitte starten Sie den DataCube neu und führen das Update durch.", "Kritisch", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        break;
                    case DialogResult.OK:

                        // Same call as the automatic branch. Reihenfolge runs synchronously on
                        // this thread, so the caller waits until every step has finished, which on
                        // large tables can take long because the commands have no timeout.
                        Reihenfolge(Sql_Helper.BuildConnectionString(server, database, user, password));
                        ausgefuehrt = true;
                        break;

                    default:
                        break;
                }
            }
            return ausgefuehrt;
        }


        /// <summary>
        /// DATETIME fixed width FullRecord length = 23 Wird mit DATE ersetzt Gesamtlaenge bleibt 10 fest
        /// Kontenblatt DEBITOREN
        /// </summary>
        private static void KontenblattDebitoren_WirtschaftsjahrAnfang(string verbindung)
        {
            // The four statements must run in this order: the copy needs the new column, the drop
            // must follow the copy, and the rename can only take the old name once it is free.
            // They are sent as separate commands because SQL Server compiles a batch before
            // running it, so an UPDATE in the same batch as the ADD would not see the _neu column.
            // CAST to DATE keeps the day, drops the time of day, and leaves NULL as NULL. The
            // renamed column sits at the end of the table, so its ordinal position changes.
            string[] alterSql = new string[]
            {
                "ALTER TABLE KontenblattDebitoren ADD WirtschaftsjahrAnfang_neu DATE;",
                "UPDATE KontenblattDebitoren SET WirtschaftsjahrAnfang_neu = CAST(WirtschaftsjahrAnfang AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN WirtschaftsjahrAnfang;",
                "EXEC sp_rename 'KontenblattDebitoren.WirtschaftsjahrAnfang_neu', 'WirtschaftsjahrAnfang', 'COLUMN';"
            };

            // A connection of its own per column keeps this step's transaction independent: its
            // commit or rollback does not touch the other columns handled by Reihenfolge.
            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                // Open and BeginTransaction run before the try, so an exception from either of
                // them reaches the caller instead of the message box below.
                conn.Open();
                // The transaction covers all four statements, so a failure in any of them leaves
                // the table as it was. One example is a DROP COLUMN blocked by an index or
                // constraint on the old column. Every SqlCommand must be given tran, because
                // SqlClient refuses to run a command without it on a connection with a pending
                // local transaction.
                var tran = conn.BeginTransaction();

                try
                {
                    // Statements run strictly in array order, and the first exception skips the
                    // rest and jumps to the catch.
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            // Commands run without a timeout, so an UPDATE on a large table may
                            // take as long as it needs; errors still roll back the step.
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    // Commit makes the add, copy, drop and rename take effect together.
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    // Rollback also undoes the ADD and any sp_rename already done, since DDL in
                    // SQL Server is transactional. The method then returns normally, so the caller
                    // moves on to the next column.
                    tran.Rollback();
                    // The text shows only ex.Message, not the table or column, so which step
                    // failed follows from the order of calls in Reihenfolge.
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// DATETIME fixed width FullRecord length = 23 Wird mit DATE ersetzt Gesamtlaenge bleibt 10 fest
        /// Kontenblatt DEBITOREN
        /// </summary>
        private static void KontenblattDebitoren_BELEGDATUM(string verbindung)
        {
            // BELEGDATUM of KontenblattDebitoren goes through the same four steps. The added DATE
            // column is declared without NOT NULL, so after the rename the column accepts NULL
            // even if the old one did not.
            string[] alterSql = new string[]
            {
                "ALTER TABLE KontenblattDebitoren ADD BELEGDATUM_neu DATE;",
                "UPDATE KontenblattDebitoren SET BELEGDATUM_neu = CAST(BELEGDATUM AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN BELEGDATUM;",
                "EXEC sp_rename 'KontenblattDebitoren.BELEGDATUM_neu', 'BELEGDATUM', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// DATETIME fixed width FullRecord length = 23 Wird mit DATE ersetzt Gesamtlaenge bleibt 10 fest
        /// Kontenblatt DEBITOREN
        /// </summary>
        private static void KontenblattDebitoren_FkBELEGDATUM(string verbindung)
        {
            // A rerun after a successful conversion goes through again: the _neu name is free,
            // DATE values cast to themselves, and the column is renamed back into place. If
            // FkBELEGDATUM does not exist at all, the UPDATE fails and only this step rolls back.
            string[] alterSql = new string[]
            {
                "ALTER TABLE KontenblattDebitoren ADD FkBELEGDATUM_neu DATE;",
                "UPDATE KontenblattDebitoren SET FkBELEGDATUM_neu = CAST(FkBELEGDATUM AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN FkBELEGDATUM;",
                "EXEC sp_rename 'KontenblattDebitoren.FkBELEGDATUM_neu', 'FkBELEGDATUM', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// DATETIME fixed width FullRecord length = 23 Wird mit DATE ersetzt Gesamtlaenge bleibt 10 fest
        /// Kontenblatt DEBITOREN
        /// </summary>
        private static void KontenblattDebitoren_KOSTLEISTUNGSDATUM(string verbindung)
        {
            // The UPDATE has no WHERE clause, so every row of KontenblattDebitoren is written once
            // per converted column, each time in a separate transaction.
            string[] alterSql = new string[]
            {
                "ALTER TABLE KontenblattDebitoren ADD KOSTLEISTUNGSDATUM_neu DATE;",
                "UPDATE KontenblattDebitoren SET KOSTLEISTUNGSDATUM_neu = CAST(KOSTLEISTUNGSDATUM AS DATE);",
                "ALTER TABLE KontenblattDebitoren DROP COLUMN KOSTLEISTUNGSDATUM;",
                "EXEC sp_rename 'KontenblattDebitoren.KOSTLEISTUNGSDATUM_neu', 'KOSTLEISTUNGSDATUM', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        #region Reihenfolge

        /// <summary>
        /// Calls the conversion steps one after another on the calling thread, grouped by table,
        /// each with the same connection string. No step here checks whether the previous one
        /// succeeded. Steps such as Stammpersonal_GebDatum_Neu catch their own errors, show a
        /// message box and return. A run can therefore end with some columns as DATE and others
        /// still DATETIME, and the user may see one error dialog per failed column.
        /// </summary>
        private static void Reihenfolge(string verbindung)
        {
            // The six StammPersonal columns are converted one by one, each through its own
            // connection and transaction, so every row of StammPersonal is updated six times.
            Stammpersonal_GebDatum_Neu(verbindung);
            Stammpersonal_Eintritt_Neu(verbindung);
            Stammpersonal_Austritt_Neu(verbindung);
            Stammpersonal_AbrMonatFirst_Neu(verbindung);
            Stammpersonal_AbrMonatLast_Neu(verbindung);
            Stammpersonal_AbrMonat_Neu(verbindung);

            LohnBewegungen_Abrechnungsmonat_Neu(verbindung);
            LohnBewegungen_Verrechnungsmonat_Neu(verbindung);

            LohnKonten_AbrMonat_Neu(verbindung);

            LohnStatus_AbrMonat_Neu(verbindung);

            LohnKrankenkassen_GueltigBis(verbindung);

            KontenblattDebitoren_BELEGDATUM(verbindung);
            KontenblattDebitoren_FkBELEGDATUM(verbindung);
            KontenblattDebitoren_KOSTLEISTUNGSDATUM(verbindung);
            KontenblattDebitoren_LEISTUNGSDATUM(verbindung);

            KontenblattKreditoren_BELEGDATUM(verbindung);
            KontenblattKreditoren_FkBELEGDATUM(verbindung);
            KontenblattKreditoren_KOSTLEISTUNGSDATUM(verbindung);
            KontenblattKreditoren_LEISTUNGSDATUM(verbindung);

            KontenblattSachkonten_BELEGDATUM(verbindung);
            KontenblattSachkonten_FkBELEGDATUM(verbindung);
            KontenblattSachkonten_KOSTLEISTUNGSDATUM(verbindung);
            KontenblattSachkonten_LEISTUNGSDATUM(verbindung);

            //Ausgeziffert Start

            AusgeziffertePostenDebitoren_BELEGDATUM(verbindung);
            AusgeziffertePostenDebitoren_NETTODATUM(verbindung);
            AusgeziffertePostenDebitoren_MAHNDATUM0(verbindung);
            AusgeziffertePostenDebitoren_MAHNDATUM1(verbindung);
            AusgeziffertePostenDebitoren_MAHNDATUM2(verbindung);
            AusgeziffertePostenDebitoren_Auszifferungsdatum(verbindung);

            AusgeziffertePostenKreditoren_BELEGDATUM(verbindung);
            AusgeziffertePostenKreditoren_NETTODATUM(verbindung);
            AusgeziffertePostenKreditoren_MAHNDATUM0(verbindung);
            AusgeziffertePostenKreditoren_MAHNDATUM1(verbindung);
            AusgeziffertePostenKreditoren_MAHNDATUM2(verbindung);
            AusgeziffertePostenKreditoren_Auszifferungsdatum(verbindung);

            //Ausgeziffert Ende

            //Offen Start

            OffenePostenDebitoren_BELEGDATUM(verbindung);
            OffenePostenDebitoren_NETTODATUM(verbindung);
            OffenePostenDebitoren_MAHNDATUM0(verbindung);
            OffenePostenDebitoren_MAHNDATUM1(verbindung);
            OffenePostenDebitoren_MAHNDATUM2(verbindung);
            OffenePostenDebitoren_Auszifferungsdatum(verbindung);

            OffenePostenKreditoren_BELEGDATUM(verbindung);
            OffenePostenKreditoren_NETTODATUM(verbindung);
            OffenePostenKreditoren_MAHNDATUM0(verbindung);
            OffenePostenKreditoren_MAHNDATUM1(verbindung);
            OffenePostenKreditoren_MAHNDATUM2(verbindung);
            OffenePostenKreditoren_Auszifferungsdatum(verbindung);

            //Offen Ende

            //Kost

            StammKost1_Startdatum(verbindung);
            StammKost2_Startdatum(verbindung);

            Kost1Bewegung_PeriodeDatum(verbindung);
            Kost1Bewegung_BELEGDATUM(verbindung);
            Kost1Bewegung_FkBELEGDATUM(verbindung);

            Kost2Bewegung_PeriodeDatum(verbindung);
            Kost2Bewegung_BELEGDATUM(verbindung);
            Kost2Bewegung_FkBELEGDATUM(verbindung);

            Kost1Plan_PeriodeDatum(verbindung);

            Kost2Plan_PeriodeDatum(verbindung);

            //Kost Ende

            //BilanzGuv_Extract_SP
            BilanzGuv_WirtschaftsjahrAnfang(verbindung);
            BilanzGuv_WirtschaftsjahrEnde(verbindung);

            //Stammmandant
            StammMandant_PDoB(verbindung);
            StammMandant_MandatBeginnAm(verbindung);
            StammMandant_MandatEndetAm(verbindung);

            //WirtschaftsJahre
            Wirtschaftsjahre_WirtschaftsjahrEnde(verbindung);

            //Kanzleileistungen
            KanzLeistungen_LeDatum(verbindung);
            KanzLeistungen_Fakturierzeitraum(verbindung);
            KanzLeistungen_Vorgangszeitraum(verbindung);
            KanzLeistungen_RechDatum(verbindung);

            //Kanzleimitarbeiter
            KanzMitarbeiter_Eintritt(verbindung);
            KanzMitarbeiter_Austritt(verbindung);

            //AusgabeBuch
            KanzRechnungsausgangsbuch_RgDatum(verbindung);
            KanzRechnungsausgangsbuch_FkRgDatum(verbindung);

            //KanzRechnungspositionen
            KanzRechnungspositionen_RgDatum(verbindung);
            KanzRechnungspositionen_FkRgDatum(verbindung);
            KanzRechnungspositionen_Zeitraum(verbindung);
            KanzRechnungspositionen_UStLeistungsdatum(verbindung);

            //Vorgaenge
            KanzVorgaenge_Zeitraum(verbindung);
            KanzVorgaenge_Vorgangsbeginn(verbindung);
            KanzVorgaenge_Vorgangsende(verbindung);
            KanzVorgaenge_Erstellungsdatum(verbindung);
            KanzVorgaenge_erledigtam(verbindung);
        }

        /// <summary>
        /// Converts StammPersonal.GebDatum. sp_rename gets the table-qualified
        /// 'StammPersonal.GebDatum_neu', so only this table's column is renamed.
        /// </summary>
        private static void Stammpersonal_GebDatum_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE StammPersonal ADD GebDatum_neu DATE;",
                "UPDATE StammPersonal SET GebDatum_neu = CAST(GebDatum AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN GebDatum;",
                "EXEC sp_rename 'StammPersonal.GebDatum_neu', 'GebDatum', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Eintritt is converted in a transaction separate from Austritt, so a failure in one
        /// leaves the other's result in place.
        /// </summary>
        private static void Stammpersonal_Eintritt_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE StammPersonal ADD Eintritt_neu DATE;",
                "UPDATE StammPersonal SET Eintritt_neu = CAST(Eintritt AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN Eintritt;",
                "EXEC sp_rename 'StammPersonal.Eintritt_neu', 'Eintritt', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Runs after Eintritt in Reihenfolge. If this step fails, Eintritt is already DATE while
        /// Austritt stays DATETIME.
        /// </summary>
        private static void Stammpersonal_Austritt_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE StammPersonal ADD Austritt_neu DATE;",
                "UPDATE StammPersonal SET Austritt_neu = CAST(Austritt AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN Austritt;",
                "EXEC sp_rename 'StammPersonal.Austritt_neu', 'Austritt', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Only this DATETIME column is replaced. AbrMonatFirst_Year and AbrMonatFirst_Month, added
        /// beside it as BIGINT by Update_Columns_2025_01_StammPersonal, keep their values.
        /// </summary>
        private static void Stammpersonal_AbrMonatFirst_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE StammPersonal ADD AbrMonatFirst_neu DATE;",
                "UPDATE StammPersonal SET AbrMonatFirst_neu = CAST(AbrMonatFirst AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN AbrMonatFirst;",
                "EXEC sp_rename 'StammPersonal.AbrMonatFirst_neu', 'AbrMonatFirst', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// The old AbrMonatLast column disappears at the DROP, so anything bound to it, such as a
        /// view created WITH SCHEMABINDING, makes the DROP fail and rolls this step back.
        /// </summary>
        private static void Stammpersonal_AbrMonatLast_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE StammPersonal ADD AbrMonatLast_neu DATE;",
                "UPDATE StammPersonal SET AbrMonatLast_neu = CAST(AbrMonatLast AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN AbrMonatLast;",
                "EXEC sp_rename 'StammPersonal.AbrMonatLast_neu', 'AbrMonatLast', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// AbrMonat also exists in LohnKonten and LohnStatus, but every statement here names
        /// StammPersonal, including the sp_rename argument, so only this table changes.
        /// </summary>
        private static void Stammpersonal_AbrMonat_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE StammPersonal ADD AbrMonat_neu DATE;",
                "UPDATE StammPersonal SET AbrMonat_neu = CAST(AbrMonat AS DATE);",
                "ALTER TABLE StammPersonal DROP COLUMN AbrMonat;",
                "EXEC sp_rename 'StammPersonal.AbrMonat_neu', 'AbrMonat', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// The UPDATE writes every row of LohnBewegungen in one transaction, so the transaction log
        /// has to hold the change for the whole table until the commit.
        /// </summary>
        private static void LohnBewegungen_Abrechnungsmonat_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE LohnBewegungen ADD Abrechnungsmonat_neu DATE;",
                "UPDATE LohnBewegungen SET Abrechnungsmonat_neu = CAST(Abrechnungsmonat AS DATE);",
                "ALTER TABLE LohnBewegungen DROP COLUMN Abrechnungsmonat;",
                "EXEC sp_rename 'LohnBewegungen.Abrechnungsmonat_neu', 'Abrechnungsmonat', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Second LohnBewegungen column, converted in its own transaction after Abrechnungsmonat.
        /// </summary>
        private static void LohnBewegungen_Verrechnungsmonat_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE LohnBewegungen ADD Verrechnungsmonat_neu DATE;",
                "UPDATE LohnBewegungen SET Verrechnungsmonat_neu = CAST(Verrechnungsmonat AS DATE);",
                "ALTER TABLE LohnBewegungen DROP COLUMN Verrechnungsmonat;",
                "EXEC sp_rename 'LohnBewegungen.Verrechnungsmonat_neu', 'Verrechnungsmonat', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// sp_rename takes 'LohnKonten.AbrMonat_neu' as table.column and the new name as a bare
        /// column name. Putting the table prefix into the second argument would create a column
        /// whose name contains the dot.
        /// </summary>
        private static void LohnKonten_AbrMonat_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE LohnKonten ADD AbrMonat_neu DATE;",
                "UPDATE LohnKonten SET AbrMonat_neu = CAST(AbrMonat AS DATE);",
                "ALTER TABLE LohnKonten DROP COLUMN AbrMonat;",
                "EXEC sp_rename 'LohnKonten.AbrMonat_neu', 'AbrMonat', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// The same helper name AbrMonat_neu is used for LohnKonten and LohnStatus. The two do not
        /// clash, because column names only have to be unique within a table.
        /// </summary>
        private static void LohnStatus_AbrMonat_Neu(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE LohnStatus ADD AbrMonat_neu DATE;",
                "UPDATE LohnStatus SET AbrMonat_neu = CAST(AbrMonat AS DATE);",
                "ALTER TABLE LohnStatus DROP COLUMN AbrMonat;",
                "EXEC sp_rename 'LohnStatus.AbrMonat_neu', 'AbrMonat', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// After this step, two GueltigBis values on the same day at different times compare equal,
        /// because CAST to DATE discards the time of day.
        /// </summary>
        private static void LohnKrankenkassen_GueltigBis(string verbindung)
        {
            string[] alterSql = new string[]
            {
                "ALTER TABLE LohnKrankenkassen ADD GueltigBis_neu DATE;",
                "UPDATE LohnKrankenkassen SET GueltigBis_neu = CAST(GueltigBis AS DATE);",
                "ALTER TABLE LohnKrankenkassen DROP COLUMN GueltigBis;",
                "EXEC sp_rename 'LohnKrankenkassen.GueltigBis_neu', 'GueltigBis', 'COLUMN';"
            };

            using (var conn = new System.Data.SqlClient.SqlConnection(verbindung))
            {
                conn.Open();
                var tran = conn.BeginTransaction();

                try
                {
                    foreach (string sqlText in alterSql)
                    {
                        using (var cmd = new System.Data.SqlClient.SqlCommand(sqlText, conn, tran))
                        {
                            cmd.CommandTimeout = 0;
                            cmd.ExecuteNonQuery();
                        }
                    }
                    tran.Commit();
                }
                catch (Exception ex)
                {
                    tran.Rollback();
                    MessageBox.Show("Fehler bei der Umstellung: " + ex.Message);
                }
            }
        }

        #endregion
        #endregion

    }
}
