/*
 * Runs as a console job whose exit code reports the outcome. It returns 1 when no profile loads,
 * when the ADDISON sign-in leaves no OrgId, or when the schema update throws a SqlException;
 * otherwise it returns 0. One Faktoren instance carries the profile through every step and is
 * overwritten as the run moves on: MandantNummer per client, and JahrVon/JahrBis per fiscal year.
 * That way each GallaNex loader reads the client and year currently set. Schema work comes before
 * any loader. The controlling export works on per-client copies of Faktoren instead of the shared
 * one.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading;
using TelroVo.DataCube.DALTETEC;
using TelroVo.DataCube.Parameter;
using Addison.Connect.AFibu;
using TelroVo.DataCube.ZalvoVo;
using TelroVo.DataCube.ZalvoVo.Controlling;

namespace TelroVo.DataCube.JobServer
{
    /// <summary>
    /// One DataCube run: loads the profile (the master profile, or the one named on the command
    /// line), signs in to ADDISON, creates or upgrades the cube, then loads the parts the profile
    /// checks for each client and the DALTETEC payroll exports. The licensed parts run only when
    /// the host licenses them (Statics.Datacube_Lizenz_*).
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Single-threaded apartment, as Windows Forms needs for the message boxes WkMsSQL shows
        /// during schema conversions.
        /// </summary>
        [STAThread]
        public static int Main(string[] args)
        {
            Profile profile = new Profile();
            // A first argument names the profile for Profil_Automatik; without arguments
            // Profil_Load is used. Further arguments are ignored.
            Faktoren faktoren = args.Length > 0 ? profile.Profil_Automatik(new Faktoren(), args[0]) : profile.Profil_Load(new Faktoren());
            // An empty SqlDbo counts as no profile, because Datenbank_Aktualisieren needs the
            // database name.
            if (faktoren == null || string.IsNullOrEmpty(faktoren.SqlDbo))
            {
                ErrorLogger.Log("DataCube: kein Profil geladen.");
                return 1;
            }

            GallaNex gallaNex = new GallaNex();
            gallaNex.DatenbankVerbinden(faktoren);
            // a refused sign-in leaves OrgId empty (GallaNex logs only exceptions)
            if (string.IsNullOrEmpty(gallaNex.OrgId))
            {
                ErrorLogger.Log("DataCube: Anmeldung an ADDISON fehlgeschlagen.");
                return 1;
            }

            try
            {
                // Schema work runs before any loader, so every loader writes into tables of the
                // current shape.
                Datenbank_Aktualisieren(faktoren);
            }
            catch (SqlException ex)
            {
                ErrorLogger.Log("DataCube: Fehler SQL-Datenbank", ex);
                // The ADDISON connection is closed before returning 1. Only SqlException is caught
                // here.
                gallaNex.DatenbankTrennen();
                return 1;
            }

            // faktoren is shared. Each client overwrites MandantNummer, and Mandant_Laden
            // overwrites JahrVon/JahrBis, before the loaders read them.
            foreach (int mandant in gallaNex.List_Mandanten_Alle)
            {
                faktoren.MandantNummer = mandant;
                // Runs for each client before Mandant_Laden, which reads
                // gallaNex.Liste_Wirtschaftsjahre.
                gallaNex.WirtschaftsJahreMandant(faktoren);
                Mandant_Laden(gallaNex, faktoren);
            }
            // Runs after the client loop, because Controlling_Laden walks List_Mandanten_Alle
            // itself.
            if (faktoren.Projekt_Controlling && Statics.Datacube_Lizenz_Controlling) Controlling_Laden(gallaNex, faktoren);

            if (faktoren.Chk_Auto_Kanzlei && Statics.Datacube_Lizenz_Kanzlei)
            {
                gallaNex.Get_Kanzlei_Mitarbeiter(faktoren);
                gallaNex.Get_Kanzlei_Leistungen(faktoren);
                gallaNex.Get_Kanzlei_Rechnungspositionen(faktoren);
                gallaNex.Get_Kanzlei_Vorgaenge(faktoren);
                gallaNex.Get_Kanzlei_Rab(faktoren);
                gallaNex.Get_FreieFelderStamm(faktoren);
                gallaNex.Get_FreieFelderMandant(faktoren);
            }
            // Tax_Elster is gated by the Kanzlei license, not by one of its own.
            if (faktoren.Chk_Tax_Elster && Statics.Datacube_Lizenz_Kanzlei) gallaNex.Get_Tax_Elster(faktoren);

            if (faktoren.Chk_DALTETEC_Lohn && Statics.Datacube_Lizenz_Lohn)
            {
                // The DALTETEC loaders run once per run, outside the client loop.
                FactoryDALTETEC daltetec = new FactoryDALTETEC();
                daltetec.Get_Mandantenstamm(faktoren);
                daltetec.Get_Personalstamm(faktoren);
                daltetec.Get_Lohn_KrankenKassen(faktoren);
                daltetec.Get_Lohn_LohnArten(faktoren);
                daltetec.Get_Lohn_LohnStatus(faktoren);
                daltetec.Get_Lohn_LohnBewegungen(faktoren);
                daltetec.Get_Lohn_LohnKontenn(faktoren);
            }

            // Reached only on the normal path; the SQL error path above disconnects by itself.
            gallaNex.DatenbankTrennen();
            return 0;
        }

        /// <summary>
        /// Creates the cube in an empty database and runs the updates it still lacks: 2025-01 until
        /// LohnKrankenkassen exists, 2025-07 until StammPersonal.GebDatum is a DATE; then the controlling
        /// tables where their shape differs.
        /// </summary>
        public static void Datenbank_Aktualisieren(Faktoren faktoren)
        {
            // The profile holds the connection values encoded; Profile.Base64Decode turns them
            // back into usable strings.
            string server = Profile.Base64Decode(faktoren.SqlServer);
            string dbo = Profile.Base64Decode(faktoren.SqlDbo);
            string user = Profile.Base64Decode(faktoren.SqlUser);
            string password = Profile.Base64Decode(faktoren.SqlPassword);

            WkMsSQL wkMsSQL = new WkMsSQL();
            // Creates the base tables only when the database has no StammMandant. It also stores
            // dbo, server, user and password in wkMsSQL's fields. Its bool result is not used
            // here.
            wkMsSQL.Anlegen_Datenbank(dbo, server, user, password);

            SqlDatabases sqlDatabases = new SqlDatabases { Name = dbo };
            using (SqlConnection conn = new SqlConnection(Sql_Helper.BuildConnectionString(server, dbo, user, password)))
            {
                conn.Open();
                using (SqlCommand command = new SqlCommand("SELECT OBJECT_ID(N'LohnKrankenkassen', N'U')", conn))
                {
                    // OBJECT_ID yields NULL for a missing table, which ExecuteScalar returns as
                    // DBNull.Value. The flag is then false, and the update below runs.
                    sqlDatabases.Dbo_Update_2025_1_LohnKrankenkassen = command.ExecuteScalar() != DBNull.Value;
                }
                using (SqlCommand command = new SqlCommand("SELECT t.name FROM sys.columns c JOIN sys.types t ON c.user_type_id = t.user_type_id WHERE c.object_id = OBJECT_ID(@Tabelle) AND c.name = @Spalte", conn))
                {
                    command.Parameters.AddWithValue("@Tabelle", "StammPersonal");
                    command.Parameters.AddWithValue("@Spalte", "GebDatum");
                    // The query returns the column's type name, for example "datetime" before the
                    // conversion and "date" after it. With no such column, ExecuteScalar returns
                    // null and Convert.ToString gives an empty string. Either way the flag is
                    // false, and Update_2025_07 runs.
                    sqlDatabases.Dbo_Update_2025_7 = string.Equals(Convert.ToString(command.ExecuteScalar()), "date", StringComparison.OrdinalIgnoreCase);
                }
            }

            if (!sqlDatabases.Dbo_Update_2025_1_LohnKrankenkassen) wkMsSQL.Update_2025_01_NEU(dbo, server, user, password, true);
            // Update_2025_07 is passed no server or database. It runs on the same wkMsSQL, whose
            // fields Anlegen_Datenbank filled.
            if (!sqlDatabases.Dbo_Update_2025_7) wkMsSQL.Update_2025_07(true, user, password);

            // as "Aktualisieren" does (ControllingSchemaValidator's message): controlling tables of
            // another shape, or none, are built anew
            if (ControllingSchemaValidator.TryFindeSchemaProblem(faktoren, out _))
            {
                // Each statement from BuildCreateStatements runs as its own command on one
                // connection, in the order returned, without a transaction.
                using (SqlConnection conn = new SqlConnection(Sql_Helper.BuildConnectionString(server, dbo, user, password)))
                {
                    conn.Open();
                    foreach (string anweisung in ControllingSchemaDefinition.BuildCreateStatements())
                        using (SqlCommand command = new SqlCommand(anweisung, conn)) command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>The Get_* of each part the profile checks, for the current client.</summary>
        private static void Mandant_Laden(GallaNex gallaNex, Faktoren faktoren)
        {
            if (faktoren.Chk_Auto_Mandant)
            {
                // the client row reads the chart of accounts of the client's newest fiscal year (the first listed)
                if (gallaNex.Liste_Wirtschaftsjahre.Count > 0)
                {
                    // With no fiscal years, JahrVon and JahrBis keep whatever the previous client
                    // or year left in faktoren.
                    faktoren.JahrVon = gallaNex.Liste_Wirtschaftsjahre[0].m_Beginn;
                    faktoren.JahrBis = gallaNex.Liste_Wirtschaftsjahre[0].m_Ende;
                }
                gallaNex.Get_Mandantenstamm(faktoren);
                gallaNex.Get_Wirtschaftsjahre(faktoren);
            }

            if (Statics.Datacube_Lizenz_Fibu)
            {
                if (faktoren.Chk_Auto_Kost1) gallaNex.Get_Kost1_Stamm(faktoren);
                if (faktoren.Chk_Auto_Kost2) gallaNex.Get_Kost2_Stamm(faktoren);
                // the accounting parts per fiscal year: JahrVon/JahrBis name the year the loaders read
                foreach (RwFibuWJ wirtschaftsjahr in gallaNex.Liste_Wirtschaftsjahre.ToArray())
                {
                    // The loop goes over a copy (ToArray), so a loader that changes
                    // Liste_Wirtschaftsjahre does not break it. After the loop, JahrVon/JahrBis
                    // hold the last listed year.
                    faktoren.JahrVon = wirtschaftsjahr.m_Beginn;
                    faktoren.JahrBis = wirtschaftsjahr.m_Ende;
                    Wirtschaftsjahr_Laden(gallaNex, faktoren);
                }
            }

            // These payroll loaders read ADDISON per client, unlike the DALTETEC loaders in Main.
            if (Statics.Datacube_Lizenz_Lohn)
            {
                // Either checkbox loads the personnel master.
                if (faktoren.Chk_Auto_Personal || faktoren.Chk_Lohn_Dls) gallaNex.Get_Lohn_Personalstamm(faktoren);
                if (faktoren.Chk_Lohn_Krankenkassen) gallaNex.Get_Lohn_KrankenKassen(faktoren);
                if (faktoren.Chk_Lohn_Lohnarten) gallaNex.Get_Lohn_LohnArten(faktoren);
                if (faktoren.Chk_Lohn_Lohnbewegung) gallaNex.Get_Lohn_Bewegungen(faktoren);
                if (faktoren.Chk_Lohn_Lohnkonten) gallaNex.Get_Lohn_Lohnkonten(faktoren);
                if (faktoren.Chk_Lohn_LohnStatus) gallaNex.Get_Lohn_LohnStatus(faktoren);
            }
        }

        /// <summary>
        /// The controlling export of all clients in GallaNex's four stages: the run, each client
        /// prepared in turn (with its own parameters, which the stages keep), the worker pool, the
        /// flush. Datenbank_Aktualisieren has built the controlling tables in their current shape.
        /// </summary>
        public static void Controlling_Laden(GallaNex gallaNex, Faktoren faktoren)
        {
            // The run object is handed to every later stage, so it is created once and flushed
            // last.
            ControllingWerte.ControllingExportRun run = gallaNex.Controlling_BeginRun();
            List<ControllingWerte.MandantRunContext> contexts = new List<ControllingWerte.MandantRunContext>();
            foreach (int mandant in gallaNex.List_Mandanten_Alle)
                contexts.Add(gallaNex.Controlling_PrepareMandant(new Faktoren(faktoren) { MandantNummer = mandant }, run, CancellationToken.None));
            // One worker per logical processor, for example 8 on a machine with 8.
            // CancellationToken.None means the pool cannot be cancelled.
            gallaNex.Controlling_RunWorkerPool(run, contexts, CancellationToken.None, Environment.ProcessorCount);
            gallaNex.Controlling_FlushRun(run);
        }

        /// <summary>The accounting parts the profile checks, for the fiscal year JahrVon - JahrBis.</summary>
        private static void Wirtschaftsjahr_Laden(GallaNex gallaNex, Faktoren faktoren)
        {
            if (faktoren.Chk_Auto_Sachkonten) gallaNex.Get_Sachkonten(faktoren);
            if (faktoren.Chk_Auto_Unterkonten) gallaNex.Get_Unterkonten(faktoren);
            if (faktoren.Chk_Auto_Debitoren) gallaNex.Get_Debitoren(faktoren);
            if (faktoren.Chk_Auto_Kreditoren) gallaNex.Get_Kreditoren(faktoren);
            // SslZkd loads two parts: tax keys and payment terms.
            if (faktoren.Chk_Auto_SslZkd)
            {
                gallaNex.Get_Steuerschluessel(faktoren);
                gallaNex.Get_Zahlungskonditionen(faktoren);
            }
            if (faktoren.Chk_Auto_Kblatt_Sachkonten) gallaNex.Get_Konten_Sachkonten(faktoren);
            if (faktoren.Chk_Auto_Kblatt_Debitoren) gallaNex.Get_Konten_Debitoren(faktoren);
            if (faktoren.Chk_Auto_Kblatt_Kreditoren) gallaNex.Get_Konten_Kreditoren(faktoren);
            if (faktoren.Chk_Auto_Salden_Sachkonten) gallaNex.Get_SaldenlisteSachkonten(faktoren);
            if (faktoren.Chk_Auto_Salden_Debitoren) gallaNex.Get_SaldenlisteDebitoren(faktoren);
            if (faktoren.Chk_Auto_Salden_Kreditoren) gallaNex.Get_SaldenlisteKreditoren(faktoren);
            if (faktoren.Chk_Auto_Op_Debitoren) gallaNex.Get_Op_Debitoren(faktoren);
            if (faktoren.Chk_Auto_Op_Kreditoren) gallaNex.Get_Op_Kreditoren(faktoren);
            if (faktoren.Chk_Auto_Ausgez_Debitoren) gallaNex.Get_Ausgezifferte_Debitoren(faktoren);
            if (faktoren.Chk_Auto_Ausgez_Kreditoren) gallaNex.Get_Ausgezifferte_Kreditoren(faktoren);
            // Cost movements and cost plans load together, once per fiscal year, like every part
            // here.
            if (faktoren.Chk_Kost1_Bewegungen)
            {
                gallaNex.Get_Kost1_Bewegung(faktoren);
                gallaNex.Get_Kost1_Plan(faktoren);
            }
            if (faktoren.Chk_Kost2_Bewegungen)
            {
                gallaNex.Get_Kost2_Bewegung(faktoren);
                gallaNex.Get_Kost2_Plan(faktoren);
            }
            if (faktoren.Chk_BilanzGuv) gallaNex.Get_Report_Bilanz(faktoren);
        }
    }
}
