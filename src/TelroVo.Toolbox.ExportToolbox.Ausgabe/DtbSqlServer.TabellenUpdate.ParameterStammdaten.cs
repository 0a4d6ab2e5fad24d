/*
 * Pushes schema changes into a SQL Server database and fills command parameters for records
 * written to it. Two public methods make sure the given connection is open and then run a fixed
 * sequence of statements. The SQL text of each statement comes from a builder method of the same
 * partial class, called with one table name. The SetParams overloads fill an SqlCommand's
 * parameter collection from one AddMandant, Wirtschaftsjahre, AddSachkonto, AddUnterkonto or
 * AddPersonenkonto record, plus a Faktoren object whose JahrVon and JahrBis supply the year
 * bounds. Every overload clears the collection first and stamps the current local time as
 * @Exportdatum.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using TelroVo.Toolbox.ExportToolbox.Synomex;

namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    public partial class DtbSqlServer
    {
        /// <summary>
        /// Runs the 2023_09 step in a fixed order: Update_dbo_2023_09 for Wirtschaftsjahre, then
        /// one statement each for KontenblattDebitoren, KontenblattKreditoren,
        /// KontenblattSachkonten and StammMandant. All share the one connection and no transaction
        /// is used here. If one step throws, the steps before it stay applied and the steps after
        /// it are skipped.
        /// </summary>
        public void Dbo_Update_Tables_2023_09(SqlConnection conn)
        {
            try
            {
                // Only the state Closed leads to Open. An already open connection passes straight
                // through. A connection in any other state is not opened, so the check below fails
                // and the method returns without running anything or showing a message.
                if (conn.State.ToString() == "Closed")
                {
                    conn.Open();
                }

                // Statements run only when the connection is open at this point. If Open fails it
                // throws, and control goes to the catch below instead.
                if (conn.State == System.Data.ConnectionState.Open)
                {
                    // DBO
                    Update_dbo_2023_09("Wirtschaftsjahre", conn);

                    // The builder's result becomes the command text through ToString. The
                    // statement runs once without parameters, and the affected-row count returned
                    // by ExecuteNonQuery is discarded.
                    var cmdKontenblattDebitoren = new SqlCommand(Update_Columns_2023_09_Kontenblatt("KontenblattDebitoren").ToString(), conn);
                    cmdKontenblattDebitoren.ExecuteNonQuery();

                    var cmdKontenblattKreditoren = new SqlCommand(Update_Columns_2023_09_Kontenblatt("KontenblattKreditoren").ToString(), conn);
                    cmdKontenblattKreditoren.ExecuteNonQuery();

                    var cmdKontenblattSachkonten = new SqlCommand(Update_Columns_2023_09_Kontenblatt("KontenblattSachkonten").ToString(), conn);
                    cmdKontenblattSachkonten.ExecuteNonQuery();

                    // StammMandant is changed last. On success the method returns with conn still
                    // open, so closing it is left to the caller.
                    var cmdMandant = new SqlCommand(Update_Columns_2023_09_Mandant("StammMandant").ToString(), conn);
                    cmdMandant.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Any exception from opening, from Update_dbo_2023_09, from a builder or from a
                // statement ends up here. Conn is the class member, so the conn parameter is
                // closed here only if the caller passed that same object. The message appears in a
                // modal error box, and the exception is swallowed, so the caller returns normally
                // with no sign that the step failed.
                Conn.Close();
                MessageBox.Show(ex.Message, "Datenbank Update 2023_09", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Runs the 2024_01 step: the three Saldenliste tables (Sachkonten, Debitoren, Kreditoren),
        /// then the three Kontenblatt tables in the same order, each through its own builder.
        /// Opening and ordering work as in the 2023_09 step. This step calls no Update_dbo method
        /// and leaves StammMandant alone.
        /// </summary>
        public void Dbo_Update_Tables_2024_01(SqlConnection conn)
        {
            try
            {
                if (conn.State.ToString() == "Closed")
                {
                    conn.Open();
                }

                if (conn.State == System.Data.ConnectionState.Open)
                {
                    // Suppose the SaldenlisteDebitoren statement fails. SaldenlisteSachkonten has
                    // already been changed, and the four statements after the failing one never
                    // run.
                    var cmdSaldenlisteSachkonten = new SqlCommand(Update_Columns_2024_01_Saldenliste("SaldenlisteSachkonten").ToString(), conn);
                    cmdSaldenlisteSachkonten.ExecuteNonQuery();

                    var cmdSaldenlisteDebitoren = new SqlCommand(Update_Columns_2024_01_Saldenliste("SaldenlisteDebitoren").ToString(), conn);
                    cmdSaldenlisteDebitoren.ExecuteNonQuery();

                    var cmdSaldenlisteKreditoren = new SqlCommand(Update_Columns_2024_01_Saldenliste("SaldenlisteKreditoren").ToString(), conn);
                    cmdSaldenlisteKreditoren.ExecuteNonQuery();

                    var cmdKontenblattSachkonten = new SqlCommand(Update_Columns_2024_01_Kontenblatt("KontenblattSachkonten").ToString(), conn);
                    cmdKontenblattSachkonten.ExecuteNonQuery();

                    var cmdKontenblattDebitoren = new SqlCommand(Update_Columns_2024_01_Kontenblatt("KontenblattDebitoren").ToString(), conn);
                    cmdKontenblattDebitoren.ExecuteNonQuery();

                    var cmdKontenblattKreditoren = new SqlCommand(Update_Columns_2024_01_Kontenblatt("KontenblattKreditoren").ToString(), conn);
                    cmdKontenblattKreditoren.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Same handling as in the 2023_09 step: Conn is closed, the message is shown under
                // this step's title, and the method returns normally.
                Conn.Close();
                MessageBox.Show(ex.Message, "Datenbank Update 2024_01", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void SetParams(SqlCommand command, AddMandant addMandant, Faktoren faktoren)
        {
            // Clearing first matters when the same command is filled again for the next record.
            // Without it, the previous record's parameters would stay next to the new ones.
            command.Parameters.Clear();
            // Each property is passed as an object value. A property holding null rather than
            // DBNull.Value leaves the parameter with no value, and SqlClient reports it as not
            // supplied when the command runs.
            command.Parameters.Add(new SqlParameter("@Mandant", addMandant.Mandant));
            // DateTime.Now is read on each call, so every record gets its own local-time stamp.
            // Records filled moments apart differ slightly in @Exportdatum.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@Name1", addMandant.Name1));
            command.Parameters.Add(new SqlParameter("@Name2", addMandant.Name2));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addMandant.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@Strasse", addMandant.Strasse));
            command.Parameters.Add(new SqlParameter("@Plz", addMandant.Plz));
            command.Parameters.Add(new SqlParameter("@Ort", addMandant.Ort));
            command.Parameters.Add(new SqlParameter("@Land", addMandant.Land));
            command.Parameters.Add(new SqlParameter("@PlzPostfach", addMandant.PlzPostfach));
            command.Parameters.Add(new SqlParameter("@Postfach", addMandant.Postfach));
            command.Parameters.Add(new SqlParameter("@PlzGross", addMandant.PlzGross));
            command.Parameters.Add(new SqlParameter("@Tel1Nr", addMandant.Tel1Nr));
            command.Parameters.Add(new SqlParameter("@Tel2Nr", addMandant.Tel2Nr));
            command.Parameters.Add(new SqlParameter("@Fax", addMandant.Fax));
            command.Parameters.Add(new SqlParameter("@Mobil", addMandant.Mobil));
            command.Parameters.Add(new SqlParameter("@Email", addMandant.Email));
            command.Parameters.Add(new SqlParameter("@Url", addMandant.Url));
            command.Parameters.Add(new SqlParameter("@UnternehmensGegenstand", addMandant.UnternehmensGegenstand));
            command.Parameters.Add(new SqlParameter("@FinanzamtNr", addMandant.FinanzamtNr));
            command.Parameters.Add(new SqlParameter("@FinanzamtName", addMandant.FinanzamtName));
            command.Parameters.Add(new SqlParameter("@Steuernummer", addMandant.Steuernummer));
            command.Parameters.Add(new SqlParameter("@Kontenrahmen", addMandant.Kontenrahmen));
            command.Parameters.Add(new SqlParameter("@Hauswaehrung", addMandant.Hauswaehrung));
            command.Parameters.Add(new SqlParameter("@SvKontoSach", addMandant.SvKontoSach));
            command.Parameters.Add(new SqlParameter("@SvKontoDebitor", addMandant.SvKontoDebitor));
            command.Parameters.Add(new SqlParameter("@SvKontoKreditor", addMandant.SvKontoKreditor));
            command.Parameters.Add(new SqlParameter("@DifferenzKontoSach", addMandant.DifferenzKontoSach));
            command.Parameters.Add(new SqlParameter("@DifferenzKontoDebitor", addMandant.DifferenzKontoDebitor));
            command.Parameters.Add(new SqlParameter("@DifferenzKontoKreditor", addMandant.DifferenzKontoKreditor));
            command.Parameters.Add(new SqlParameter("@VerdichtForderungen", addMandant.VerdichtForderungen));
            command.Parameters.Add(new SqlParameter("@VerdichtVerbindlichkeiten", addMandant.VerdichtVerbindlichkeiten));
            command.Parameters.Add(new SqlParameter("@Versteuerung", addMandant.Versteuerung));
            // The number and the name are joined by " - ". For example, Mandant 1000 and Name1
            // "Alpha" give "1000 - Alpha". A null Name1 gives "1000 - ", because string.Format
            // writes null as an empty string.
            command.Parameters.Add(new SqlParameter("@Nr_Name1", string.Format("{0} - {1}", addMandant.Mandant, addMandant.Name1)));
            command.Parameters.Add(new SqlParameter("@Nr_KurzBez", string.Format("{0} - {1}", addMandant.Mandant, addMandant.KURZBEZ)));
            // The label is the two short dates joined by a hyphen, and its form depends on the
            // current culture. For example, JahrVon 1 January 2023 and JahrBis 31 December 2023
            // give "01.01.2023-31.12.2023" under German settings and "1/1/2023-12/31/2023" under
            // US English.
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // The bounds are also passed as date values, independent of the culture-formatted
            // label above.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Fills the parameters for a Wirtschaftsjahre record. It uses a subset of the AddMandant
        /// names: Mandant, Name1, KURZBEZ, Kontenrahmen and Versteuerung. It adds the same
        /// timestamp and year values, built the same way.
        /// </summary>
        private void SetParams(SqlCommand command, Wirtschaftsjahre wirtschaftsjahre, Faktoren faktoren)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", wirtschaftsjahre.Mandant));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            // Same culture-dependent label as in the AddMandant overload. It is added before
            // @Name1 here, which changes nothing because binding is by name.
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Name1", wirtschaftsjahre.Name1));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", wirtschaftsjahre.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@Kontenrahmen", wirtschaftsjahre.Kontenrahmen));
            command.Parameters.Add(new SqlParameter("@Versteuerung", wirtschaftsjahre.Versteuerung));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Fills the parameters for one AddSachkonto record: KONTO, KURZBEZ, BEZEICHNUNG,
        /// KONTENART, the two STEUERSL values, the KOST entries, GESPERRT, HINWEIS and
        /// UNTERKONTENJA. Then come PlanzahlGesamt and Planzahl1 to Planzahl12, followed by the
        /// year bounds.
        /// </summary>
        private void SetParams(SqlCommand command, AddSachkonto addSachkonto, Faktoren faktoren)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addSachkonto.Mandant));
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addSachkonto.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addSachkonto.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG", addSachkonto.BEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@KONTENART", addSachkonto.KONTENART));
            command.Parameters.Add(new SqlParameter("@STEUERSLBeginnWJ", addSachkonto.STEUERSLBeginnWJ));
            command.Parameters.Add(new SqlParameter("@STEUERSLEndeWJ", addSachkonto.STEUERSLEndeWJ));
            command.Parameters.Add(new SqlParameter("@KOST1EiNGABE", addSachkonto.KOST1EiNGABE));
            // The parameter named @KOST2EiNGABE takes the KOST2EINGABE property. The statement
            // text refers to the parameter by the name written here.
            command.Parameters.Add(new SqlParameter("@KOST2EiNGABE", addSachkonto.KOST2EINGABE));
            command.Parameters.Add(new SqlParameter("@GESPERRT", addSachkonto.GESPERRT));
            command.Parameters.Add(new SqlParameter("@HINWEIS", addSachkonto.HINWEIS));
            command.Parameters.Add(new SqlParameter("@UNTERKONTENJA", addSachkonto.UNTERKONTENJA));
            // PlanzahlGesamt is passed as the record holds it. It is not computed here from
            // Planzahl1 to Planzahl12, so the total and the twelve values can disagree if the
            // record's values do.
            command.Parameters.Add(new SqlParameter("@PlanzahlGesamt", addSachkonto.PlanzahlGesamt));
            command.Parameters.Add(new SqlParameter("@Planzahl1", addSachkonto.Planzahl1));
            command.Parameters.Add(new SqlParameter("@Planzahl2", addSachkonto.Planzahl2));
            command.Parameters.Add(new SqlParameter("@Planzahl3", addSachkonto.Planzahl3));
            command.Parameters.Add(new SqlParameter("@Planzahl4", addSachkonto.Planzahl4));
            command.Parameters.Add(new SqlParameter("@Planzahl5", addSachkonto.Planzahl5));
            command.Parameters.Add(new SqlParameter("@Planzahl6", addSachkonto.Planzahl6));
            command.Parameters.Add(new SqlParameter("@Planzahl7", addSachkonto.Planzahl7));
            command.Parameters.Add(new SqlParameter("@Planzahl8", addSachkonto.Planzahl8));
            command.Parameters.Add(new SqlParameter("@Planzahl9", addSachkonto.Planzahl9));
            command.Parameters.Add(new SqlParameter("@Planzahl10", addSachkonto.Planzahl10));
            command.Parameters.Add(new SqlParameter("@Planzahl11", addSachkonto.Planzahl11));
            command.Parameters.Add(new SqlParameter("@Planzahl12", addSachkonto.Planzahl12));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Fills the parameters for one AddUnterkonto record: KONTO with UKTO_KONTONR,
        /// UKTO_KONTOBEZEICHNUNG, KURZBEZ and KONTENART, then twelve UKTO_Saldo values, then the
        /// year bounds.
        /// </summary>
        private void SetParams(SqlCommand command, AddUnterkonto addUnterkonto, Faktoren faktoren)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addUnterkonto.Mandant));
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addUnterkonto.KONTO));
            command.Parameters.Add(new SqlParameter("@UKTO_KONTONR", addUnterkonto.UKTO_KONTONR));
            command.Parameters.Add(new SqlParameter("@UKTO_KONTOBEZEICHNUNG", addUnterkonto.UKTO_KONTOBEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addUnterkonto.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@KONTENART", addUnterkonto.KONTENART));
            // The twelve parameters map index to index, from @UKTO_Saldo1 for UKTO_Saldo1 up to
            // @UKTO_Saldo12 for UKTO_Saldo12. No total is derived here.
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo1", addUnterkonto.UKTO_Saldo1));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo2", addUnterkonto.UKTO_Saldo2));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo3", addUnterkonto.UKTO_Saldo3));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo4", addUnterkonto.UKTO_Saldo4));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo5", addUnterkonto.UKTO_Saldo5));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo6", addUnterkonto.UKTO_Saldo6));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo7", addUnterkonto.UKTO_Saldo7));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo8", addUnterkonto.UKTO_Saldo8));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo9", addUnterkonto.UKTO_Saldo9));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo10", addUnterkonto.UKTO_Saldo10));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo11", addUnterkonto.UKTO_Saldo11));
            command.Parameters.Add(new SqlParameter("@UKTO_Saldo12", addUnterkonto.UKTO_Saldo12));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        private void SetParams(SqlCommand command, AddPersonenkonto addPersonenkonto, Faktoren faktoren)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addPersonenkonto.Mandant));
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addPersonenkonto.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addPersonenkonto.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG", addPersonenkonto.BEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG2", addPersonenkonto.BEZEICHNUNG2));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG3", addPersonenkonto.BEZEICHNUNG3));
            command.Parameters.Add(new SqlParameter("@STRASSE", addPersonenkonto.STRASSE));
            command.Parameters.Add(new SqlParameter("@PLZ", addPersonenkonto.PLZ));
            command.Parameters.Add(new SqlParameter("@ORT", addPersonenkonto.ORT));
            command.Parameters.Add(new SqlParameter("@LAND", addPersonenkonto.LAND));
            command.Parameters.Add(new SqlParameter("@ANSPRECHPARTNER", addPersonenkonto.ANSPRECHPARTNER));
            command.Parameters.Add(new SqlParameter("@ANREDE", addPersonenkonto.ANREDE));
            command.Parameters.Add(new SqlParameter("@BRIEFANREDE", addPersonenkonto.BRIEFANREDE));
            command.Parameters.Add(new SqlParameter("@GRUSSFORMEL", addPersonenkonto.GRUSSFORMEL));
            command.Parameters.Add(new SqlParameter("@PLZPOSTFACH", addPersonenkonto.PLZPOSTFACH));
            command.Parameters.Add(new SqlParameter("@POSTFACH", addPersonenkonto.POSTFACH));
            command.Parameters.Add(new SqlParameter("@PLZ_GROSS", addPersonenkonto.PLZ_GROSS));
            command.Parameters.Add(new SqlParameter("@BRANCHE", addPersonenkonto.BRANCHE));
            command.Parameters.Add(new SqlParameter("@TELEFON1", addPersonenkonto.TELEFON1));
            command.Parameters.Add(new SqlParameter("@TELEFON2", addPersonenkonto.TELEFON2));
            command.Parameters.Add(new SqlParameter("@MOBIL", addPersonenkonto.MOBIL));
            command.Parameters.Add(new SqlParameter("@TELEFAX", addPersonenkonto.TELEFAX));
            command.Parameters.Add(new SqlParameter("@DFUE", addPersonenkonto.DFUE));
            command.Parameters.Add(new SqlParameter("@EMAIL", addPersonenkonto.EMAIL));
            command.Parameters.Add(new SqlParameter("@WEBADRESSE", addPersonenkonto.WEBADRESSE));
            command.Parameters.Add(new SqlParameter("@USTID", addPersonenkonto.USTID));
            // Three bank blocks follow, each with BANKNAME, IBAN and SWIFT ending in 1, 2 or 3.
            // All nine are always added, whether or not the record fills them, so a statement may
            // reference any of them.
            command.Parameters.Add(new SqlParameter("@BANKNAME1", addPersonenkonto.BANKNAME1));
            command.Parameters.Add(new SqlParameter("@IBAN1", addPersonenkonto.IBAN1));
            command.Parameters.Add(new SqlParameter("@SWIFT1", addPersonenkonto.SWIFT1));
            command.Parameters.Add(new SqlParameter("@BANKNAME2", addPersonenkonto.BANKNAME2));
            command.Parameters.Add(new SqlParameter("@IBAN2", addPersonenkonto.IBAN2));
            command.Parameters.Add(new SqlParameter("@SWIFT2", addPersonenkonto.SWIFT2));
            command.Parameters.Add(new SqlParameter("@BANKNAME3", addPersonenkonto.BANKNAME3));
            command.Parameters.Add(new SqlParameter("@IBAN3", addPersonenkonto.IBAN3));
            command.Parameters.Add(new SqlParameter("@SWIFT3", addPersonenkonto.SWIFT3));
            command.Parameters.Add(new SqlParameter("@VERDICHTKONTO", addPersonenkonto.VERDICHTKONTO));
            command.Parameters.Add(new SqlParameter("@KONTIERHILFE", addPersonenkonto.KONTIERHILFE));
            command.Parameters.Add(new SqlParameter("@STEUERSL", addPersonenkonto.STEUERSL));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addPersonenkonto.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@STEUERNUMMER", addPersonenkonto.STEUERNUMMER));
            command.Parameters.Add(new SqlParameter("@ZAHLUNGSART", addPersonenkonto.ZAHLUNGSART));
            command.Parameters.Add(new SqlParameter("@ZAHLSL", addPersonenkonto.ZAHLSL));
            command.Parameters.Add(new SqlParameter("@MAHNKONTO", addPersonenkonto.MAHNKONTO));
            command.Parameters.Add(new SqlParameter("@MISCHKONTO", addPersonenkonto.MISCHKONTO));
            command.Parameters.Add(new SqlParameter("@DIVERSES", addPersonenkonto.DIVERSES));
            command.Parameters.Add(new SqlParameter("@SPRACHSCHLUESSEL", addPersonenkonto.SPRACHSCHLUESSEL));
            command.Parameters.Add(new SqlParameter("@KUNDENNUMMER", addPersonenkonto.KUNDENNUMMER));
            command.Parameters.Add(new SqlParameter("@KREDITLIMIT", addPersonenkonto.KREDITLIMIT));
            command.Parameters.Add(new SqlParameter("@VERSICHERUNGSNR", addPersonenkonto.VERSICHERUNGSNR));
            command.Parameters.Add(new SqlParameter("@VERSICHERUNG", addPersonenkonto.VERSICHERUNG));
            command.Parameters.Add(new SqlParameter("@KREDITLIMITVERSICHERT", addPersonenkonto.KREDITLIMITVERSICHERT));
            command.Parameters.Add(new SqlParameter("@SORTSL1", addPersonenkonto.SORTSL1));
            command.Parameters.Add(new SqlParameter("@SORTSL2", addPersonenkonto.SORTSL2));
            command.Parameters.Add(new SqlParameter("@SORTSL3", addPersonenkonto.SORTSL3));
            command.Parameters.Add(new SqlParameter("@KOST1EiNGABE", addPersonenkonto.KOST1EiNGABE));
            command.Parameters.Add(new SqlParameter("@KOST2EINGABE", addPersonenkonto.KOST2EINGABE));
            command.Parameters.Add(new SqlParameter("@VERBANDSNR", addPersonenkonto.VERBANDSNR));
            command.Parameters.Add(new SqlParameter("@VERBAND", addPersonenkonto.VERBAND));
            command.Parameters.Add(new SqlParameter("@MITGLIEDSNR", addPersonenkonto.MITGLIEDSNR));
            command.Parameters.Add(new SqlParameter("@GESPERRT", addPersonenkonto.GESPERRT));
            command.Parameters.Add(new SqlParameter("@HINWEIS", addPersonenkonto.HINWEIS));
            command.Parameters.Add(new SqlParameter("@FREIESFELD1", addPersonenkonto.FREIESFELD1));
            command.Parameters.Add(new SqlParameter("@FREIESFELD2", addPersonenkonto.FREIESFELD2));
            command.Parameters.Add(new SqlParameter("@FREIESFELD3", addPersonenkonto.FREIESFELD3));
            command.Parameters.Add(new SqlParameter("@FREIESFELD4", addPersonenkonto.FREIESFELD4));
            command.Parameters.Add(new SqlParameter("@FREIESFELD5", addPersonenkonto.FREIESFELD5));
            // The year bounds come last, as in the other overloads. They are passed as the date
            // values themselves, not as the text label in @Wirtschaftsjahr.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }
    }
}
