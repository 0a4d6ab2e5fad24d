/*
 * Reads the personnel master records of one client from the payroll data, flattens each into a
 * text record and returns one record per personnel number. It can write that list into the SQL
 * Server table 1721994_ELO_Personal instead of returning it. GetPersonalstaemme drives the flow:
 * abrufenMitarbeiter builds each record, and verarbeitungSQL runs the export. The export connects,
 * checks for the table and creates it if missing, deletes the client's old rows, then inserts each
 * record. The shared connection field carries the open link between these steps, and each step
 * opens it again if an earlier step closed it.
 */
using Addison.Connect.ABasic;
using Addison.Connect.ALohn;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.InteropServices;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    class IndvADD1721994_Personalstaemme_ELO
    {
        /// <summary>
        /// Set only by verbindenSQLDatenbank, and only once the connection reports the Open state;
        /// it stays null when no SQL export runs, and verarbeitungSQL checks it before touching the
        /// database.
        /// </summary>
        SqlConnection connection = null;

        /// <summary>
        /// Returns an empty list when the client has no payroll project. Any exception while
        /// reading or exporting lands in the empty catch, so the method then returns whatever the
        /// list held at that point, possibly partial.
        /// </summary>
        internal List<IDataItem> GetPersonalstaemme(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren, Parameter paramater)
        {
            List<IDataItem> personalstaemme = new List<IDataItem>();
            List<IndvADD1721994_Personalstamm_ELO> gelesenePersonalstaemme = new List<IndvADD1721994_Personalstamm_ELO>();

            IAddMandant addMandant = addBOManager[faktoren.MandantNummer];
            // One timestamp taken before the loop, so every record of a run carries the same
            // export date.
            DateTime exportdatum = DateTime.Now;

            if (addMandant.GetLohnProject != null)
            {
                Lohn lohn = new Lohn();
                try
                {
                    lohn.AttachMandantenNr(addMandant.m_MandantenNr);
                    
                    IEnumerable<IPersonal> dynamicCollection = lohn.Personal;
                    foreach (Personal personal in dynamicCollection)
                    {
                        gelesenePersonalstaemme.Add(abrufenMitarbeiter(personal, addMandant, exportdatum));
                    }
                    // Clears any null entries before grouping, because the grouping key reads
                    // PersNummer from every element.
                    gelesenePersonalstaemme.RemoveAll(s => s == null);

                    // Records are grouped by personnel number as text. Each group puts exactly one
                    // record into personalstaemme.
                    var payeNummerGroup = gelesenePersonalstaemme.GroupBy((p) => p.PersNummer);
                    foreach (var pers in payeNummerGroup)
                    {
                        if (pers.Count() == 1)
                        {
                            personalstaemme.Add(pers.First());
                        }
                        else
                        {
                            // Ordering is by the Austritt text, not by date, and the empty string
                            // sorts first, so a record with no leaving date wins over one that has
                            // one. Between two dates the text order decides. With a dd.MM.yyyy
                            // short date format, "01.02.2021" comes before "31.12.2020".
                            var personalDens = from d in pers orderby d.Austritt select d;
                            personalstaemme.Add(personalDens.First());
                        }
                    }

                    if (faktoren.OptExportSql)
                    {
                        // The export replaces the list with the one verarbeitungSQL returns, which
                        // the existing comment there describes.
                        personalstaemme = verarbeitungSQL(paramater, faktoren, personalstaemme);
                    }
                }
                catch (Exception errorMessage)
                {
                }
            }

            return personalstaemme;
        }

        private IndvADD1721994_Personalstamm_ELO abrufenMitarbeiter(Personal personal, IAddMandant addMandant, DateTime exportdatum)
        {
            IPersonalVersion personalVersion = new IPersonalVersion();
            // Takes the version the Personal indexer returns for DateTime.MinValue and 0, and
            // every field below is read from that one version.
            personalVersion = personal[DateTime.MinValue, 0];

            IndvADD1721994_Personalstamm_ELO personalstamm = new IndvADD1721994_Personalstamm_ELO();
            personalstamm.Mandant = addMandant.m_MandantenNr.ToString();
            personalstamm.Exportdatum = exportdatum.ToShortDateString();
            personalstamm.PersNummer = personalVersion["PersNummer"].ToString();
            personalstamm.NameVorname = personalVersion["NameVorname"];
            personalstamm.GebName = personalVersion["GebName"];
            DateTime date = DateTime.FromOADate(Convert.ToDouble(personalVersion["GebDatum"]));
            personalstamm.GebDatum = date.ToShortDateString();
            date = DateTime.MinValue;
            personalstamm.Geschlecht = personalVersion["GeschlechtAls_mw"];
            personalstamm.Strasse = personalVersion["Strasse"];
            personalstamm.PLZ = personalVersion["PLZ"];
            personalstamm.Ort = personalVersion["Ort"];
            personalstamm.TelefonNummer = personalVersion["TelefonNummer"];
            personalstamm.MobiltelefonNummer = personalVersion["MobiltelefonNummer"];
            personalstamm.EmailAdresse = personalVersion["EmailAdresse"];
            personalstamm.StammkstBez = personalVersion["StammkstBez"];
            personalstamm.Staatsangeh = personalVersion["Staatsangeh"];
            date = DateTime.FromOADate(Convert.ToDouble(personalVersion["Eintritt"]));
            personalstamm.Eintritt = date.ToShortDateString();
            date = DateTime.MinValue;
            date = DateTime.FromOADate(Convert.ToDouble(personalVersion["Austritt"]));
            // An OLE Automation date of 0 converts to 30.12.1899, which stands for "no leaving
            // date" and is written as an empty string.
            if (date.Date == new DateTime(1899, 12, 30))
            {
                personalstamm.Austritt = "";
            }
            else
            {
                // Converts the same Austritt value a second time, which gives the same date as the
                // check above.
                date = DateTime.FromOADate(Convert.ToDouble(personalVersion["Austritt"]));
                personalstamm.Austritt = date.ToShortDateString();
                date = DateTime.MinValue;
            }
            personalstamm.KVKasseBez = personalVersion["KVKasseBez"];
            personalstamm.Steuerklasse0Bis6 = personalVersion["Steuerklasse0Bis6"].ToString();
            personalstamm.Konfession = personalVersion["KonfessionKuerzel"].ToString();
            personalstamm.KonfessionEG = personalVersion["KonfessionEGKuerzel"].ToString();
            personalstamm.AnzKiFreibetr = personalVersion["AnzKiFreibetr"].ToString();
            personalstamm.STIDNR = personalVersion["STIDNR"];
            personalstamm.StFreibetrMon = personalVersion["StFreibetrMon"].ToString();
            personalstamm.StFreibetrJhr = personalVersion["StFreibetrJhr"].ToString();
            // SchBePersgruppe is the only field given an explicit null check, and a null value
            // becomes an empty string.
            if (personalVersion["SchBePersgruppe"] == null)
            {
                personalstamm.SchBePersgruppe = "";
            }
            else
            {
                personalstamm.SchBePersgruppe = personalVersion["SchBePersgruppe"].ToString();
            }
            // PersID is filled here but is not among the columns insertSQL writes.
            personalstamm.PersID = personalVersion["PersId"].ToString();

            return personalstamm;
        }

        private List<IDataItem> verarbeitungSQL(Parameter paramater, Faktoren faktoren, List<IDataItem> personalstaemme)
        {
            // A failing Open throws out of here and ends in the catch of GetPersonalstaemme, so no
            // rows are deleted or inserted.
            verbindenSQLDatenbank(paramater);

            if (connection != null)
            {
                if (!vorhandenSQLTabelle())
                {
                    anlegenSQLTabelle();
                }
                // Checks again after the create step, so rows are only deleted and inserted when
                // the table now exists.
                if (vorhandenSQLTabelle())
                {
                    // Deleting the client's rows before inserting means a rerun replaces that
                    // client's data instead of adding to it. Rows of other clients stay.
                    loeschenInhaltSQLTabelle(faktoren.MandantNummer);
                    foreach (var item in personalstaemme)
                    {
                        anlegenPersonalstamm(item);
                    }
                    // This is the caller's list object, so clearing it also empties the
                    // caller's list. After a successful SQL export, GetPersonalstaemme returns an
                    // empty list.
                    personalstaemme.Clear();
                }
            }

            return personalstaemme;
        }

        private void verbindenSQLDatenbank(Parameter parameter)
        {
            // The connection string is assembled from the four parameter values by plain
            // concatenation, with no escaping of separators inside them.
            SqlConnection zugriff = new SqlConnection("Server = " + parameter.SqlServer
                                                            + " ; Database = " + parameter.SqlDatenbank
                                                            + " ; User Id = " + parameter.SqlUser
                                                            + " ; Password = " + parameter.SqlPassword);
            zugriff.Open();

            if (zugriff.State.ToString() == "Open")
            {
                connection = zugriff;
            }
        }

        private bool vorhandenSQLTabelle()
        {
            bool result = false;

            // HasRows is true when a table of this name exists in any schema of the database. The
            // name is a string literal here, but later statements must bracket it because it
            // starts with a digit.
            string sql = "select * from INFORMATION_SCHEMA.TABLES where  TABLE_NAME = " +
                "'1721994_ELO_Personal'";
            
            if (connection.State.ToString() == "Closed")
            {
                connection.Open();
            }
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.CommandText = sql;
            sqlcmd.Connection = connection;
            SqlDataReader reader = sqlcmd.ExecuteReader();
            if (reader.HasRows)
            {
                result = true;
            }
            // Closing the connection also ends the open reader. verbindenSQLDatenbank leaves the
            // connection open, so this is the first point where it is closed.
            connection.Close();

            return result;
        }

        private void loeschenInhaltSQLTabelle(int mandantNummer)
        {
            // The client number is passed as text and SQL Server converts it for the comparison
            // with the BIGINT column.
            string sql = "Delete  from [1721994_ELO_Personal]" +
                " where Mandant = @Mandant";
            
            if (connection.State.ToString() == "Closed")
            {
                connection.Open();
            }
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.CommandText = sql;
            sqlcmd.Parameters.AddWithValue("@Mandant", mandantNummer.ToString());
            sqlcmd.Connection = connection;
            // The connection is left open here, so the first insert reuses it and later inserts
            // reopen it.
            sqlcmd.ExecuteNonQuery();
        }

        private void anlegenSQLTabelle()
        {
            string sql = definitionSQLTabelle();
            
            if (connection.State.ToString() == "Closed")
            {
                connection.Open();
            }
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.CommandText = sql;
            sqlcmd.Connection = connection;
            sqlcmd.ExecuteNonQuery();
            connection.Close();
        }

        /// <summary>
        /// Exportdatum, GebDatum and Eintritt are DATETIME and PersNummer is BIGINT, but they
        /// receive text, so SQL Server converts the strings on insert. An empty date string becomes
        /// 1900-01-01 there, while Austritt is VARCHAR and keeps its empty text.
        /// </summary>
        private string definitionSQLTabelle()
        {
            string sql = "";
            sql = "CREATE TABLE [1721994_ELO_Personal] (";
            sql += "Mandant BIGINT ,";
            sql += "Exportdatum DATETIME ,";
            sql += "PersNummer BIGINT ,";
            sql += "NameVorname VARCHAR (255) ,";
            sql += "GebName VARCHAR (255) ,";
            sql += "GebDatum DATETIME ,";
            sql += "Geschlecht VARCHAR (255) ,";
            sql += "Strasse VARCHAR (255) ,";
            sql += "PLZ VARCHAR (255) ,";
            sql += "Ort VARCHAR (255) ,";
            sql += "TelefonNummer VARCHAR (255) ,";
            sql += "MobiltelefonNummer VARCHAR (255) ,";
            sql += "EmailAdresse VARCHAR (255) ,";
            sql += "StammkstBez VARCHAR (255) ,";
            sql += "Staatsangeh VARCHAR (255) ,";
            sql += "Eintritt DATETIME ,";
            sql += "Austritt VARCHAR (255) ,";
            sql += "KVKasseBez VARCHAR (255) ,";
            sql += "Steuerklasse0Bis6 VARCHAR (255) ,";
            sql += "Konfession VARCHAR (255) ,";
            sql += "KonfessionEG VARCHAR (255) ,";
            sql += "AnzKiFreibetr VARCHAR (255) ,";
            sql += "STIDNR VARCHAR (255) ,";
            sql += "StFreibetrMon VARCHAR (255) ,";
            sql += "StFreibetrJhr VARCHAR (255) ,";
            // The CREATE TABLE and CREATE INDEX statements are sent as one batch, separated only
            // by this line break.
            sql += "SchBePersgruppe VARCHAR (255)) \r\n ";
            // The clustered index on Mandant and PersNummer is not unique, so it does not reject
            // duplicate pairs.
            sql += "CREATE CLUSTERED INDEX ADDINDEX" + "1721994_ELO_Personal" + " ON" +
                "[dbo].[" + "1721994_ELO_Personal" + "]([Mandant] ASC, [PersNummer] ASC) WITH " +
                "(PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, " +
                "DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]";
            return sql;
        }

        private void anlegenPersonalstamm(IDataItem item)
        {
            SqlCommand sqlcmd = new SqlCommand();
            // Each record gets its own command and its own open and close cycle, with one round
            // trip per row.
            sqlcmd.CommandText = insertSQL(item);
            hinzufuegenParameter(sqlcmd, item);
            if (connection.State.ToString() == "Closed")
            {
                connection.Open();
            }
            sqlcmd.Connection = connection;
            sqlcmd.ExecuteNonQuery();
            connection.Close();
        }

        /// <summary>
        /// Lists 26 columns and 26 placeholders in the same order. Adding a field means changing
        /// both lists here and adding the matching parameter in hinzufuegenParameter.
        /// </summary>
        private string insertSQL(IDataItem item)
        {
            string sql = "";
            sql = "INSERT INTO ";
            sql += "[1721994_ELO_Personal]";
            sql += " (";
            sql += "[Mandant], ";
            sql += "[Exportdatum], ";
            sql += "[PersNummer], ";
            sql += "[NameVorname], ";
            sql += "[GebName], ";
            sql += "[GebDatum], ";
            sql += "[Geschlecht], ";
            sql += "[Strasse], ";
            sql += "[PLZ], ";
            sql += "[Ort], ";
            sql += "[TelefonNummer], ";
            sql += "[MobiltelefonNummer], ";
            sql += "[EmailAdresse], ";
            sql += "[StammkstBez], ";
            sql += "[Staatsangeh], ";
            sql += "[Eintritt], ";
            sql += "[Austritt], ";
            sql += "[KVKasseBez], ";
            sql += "[Steuerklasse0Bis6], ";
            sql += "[Konfession], ";
            sql += "[KonfessionEG], ";
            sql += "[AnzKiFreibetr], ";
            sql += "[STIDNR], ";
            sql += "[StFreibetrMon], ";
            sql += "[StFreibetrJhr], ";
            sql += "[SchBePersgruppe]) ";
            sql += "values (";
            sql += "@Mandant , ";
            sql += "@Exportdatum , ";
            sql += "@PersNummer , ";
            sql += "@NameVorname , ";
            sql += "@GebName , ";
            sql += "@GebDatum , ";
            sql += "@Geschlecht , ";
            sql += "@Strasse , ";
            sql += "@PLZ , ";
            sql += "@Ort , ";
            sql += "@TelefonNummer , ";
            sql += "@MobiltelefonNummer , ";
            sql += "@EmailAdresse , ";
            sql += "@StammkstBez , ";
            sql += "@Staatsangeh , ";
            sql += "@Eintritt , ";
            sql += "@Austritt , ";
            sql += "@KVKasseBez , ";
            sql += "@Steuerklasse0Bis6 , ";
            sql += "@Konfession , ";
            sql += "@KonfessionEG , ";
            sql += "@AnzKiFreibetr , ";
            sql += "@STIDNR , ";
            sql += "@StFreibetrMon , ";
            sql += "@StFreibetrJhr , ";
            sql += "@SchBePersgruppe ) ";

            return sql;
        }

        private void hinzufuegenParameter(SqlCommand sqlcmd, IDataItem item)
        {
            // The cast throws if an item is of any other IDataItem type. Only this method reads
            // record fields, so every item reaching the export must come from abrufenMitarbeiter.
            IndvADD1721994_Personalstamm_ELO record = (IndvADD1721994_Personalstamm_ELO)item;
            // Each null becomes an empty string because ADO.NET does not send a parameter whose
            // value is null, and the INSERT would then fail for a missing parameter. AddWithValue
            // sends every value as text, so column typing rests on server-side conversion.
            sqlcmd.Parameters.AddWithValue("@Mandant", record.Mandant ?? "");
            sqlcmd.Parameters.AddWithValue("@Exportdatum", record.Exportdatum ?? "");
            sqlcmd.Parameters.AddWithValue("@PersNummer", record.PersNummer ?? "");
            sqlcmd.Parameters.AddWithValue("@NameVorname", record.NameVorname ?? "");
            sqlcmd.Parameters.AddWithValue("@GebName", record.GebName ?? "");
            sqlcmd.Parameters.AddWithValue("@GebDatum", record.GebDatum ?? "");
            sqlcmd.Parameters.AddWithValue("@Geschlecht", record.Geschlecht ?? "");
            sqlcmd.Parameters.AddWithValue("@Strasse", record.Strasse ?? "");
            sqlcmd.Parameters.AddWithValue("@PLZ", record.PLZ ?? "");
            sqlcmd.Parameters.AddWithValue("@Ort", record.Ort ?? "");
            sqlcmd.Parameters.AddWithValue("@TelefonNummer", record.TelefonNummer ?? "");
            sqlcmd.Parameters.AddWithValue("@MobiltelefonNummer", record.MobiltelefonNummer ?? "");
            sqlcmd.Parameters.AddWithValue("@EmailAdresse", record.EmailAdresse ?? "");
            sqlcmd.Parameters.AddWithValue("@StammkstBez", record.StammkstBez ?? "");
            sqlcmd.Parameters.AddWithValue("@Staatsangeh", record.Staatsangeh ?? "");
            sqlcmd.Parameters.AddWithValue("@Eintritt", record.Eintritt ?? "");
            sqlcmd.Parameters.AddWithValue("@Austritt", record.Austritt ?? "");
            sqlcmd.Parameters.AddWithValue("@KVKasseBez", record.KVKasseBez ?? "");
            sqlcmd.Parameters.AddWithValue("@Steuerklasse0Bis6", record.Steuerklasse0Bis6 ?? "");
            sqlcmd.Parameters.AddWithValue("@Konfession", record.Konfession ?? "");
            sqlcmd.Parameters.AddWithValue("@KonfessionEG", record.KonfessionEG ?? "");
            sqlcmd.Parameters.AddWithValue("@AnzKiFreibetr", record.AnzKiFreibetr ?? "");
            sqlcmd.Parameters.AddWithValue("@STIDNR", record.STIDNR ?? "");
            sqlcmd.Parameters.AddWithValue("@StFreibetrMon", record.StFreibetrMon ?? "");
            sqlcmd.Parameters.AddWithValue("@StFreibetrJhr", record.StFreibetrJhr ?? "");
            sqlcmd.Parameters.AddWithValue("@SchBePersgruppe", record.SchBePersgruppe ?? "");
        }

    }
}
