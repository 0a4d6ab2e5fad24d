/*
 * Fills the parameter list of a reusable SqlCommand from one export record at a time, and builds
 * or runs schema-update statements. Each SetParams overload empties the command's parameters, then
 * adds one named SqlParameter per record field plus @Exportdatum stamped with the current time.
 * The debitor and creditor overloads also add a fiscal-year label and its start and end dates
 * taken from Faktoren. SqlCommand binds by name, so every placeholder in the command text must
 * match a name added here, and the matching overload must be called before each execution.
 * Update_dbo_2023_09 picks DDL by table name and runs it on an open connection, reporting errors
 * in a message box instead of throwing.
 */
using System;
using System.Text;
using System.Data.SqlClient;
using System.Data.OleDb;
using TelroVo.Toolbox.ExportToolbox.Synomex;


namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
	public partial class DtbSqlServer
	{
        #region Methoden
        #region Private-Methoden
        #region 1. Queries für die Berechnung

        #region Set Params
        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addOffenerPostenDebitoren">The add offener posten debitoren.</param>
        /// <param name="faktoren">Die Faktoren</param>
        private void SetParams(SqlCommand command, AddOffenerPostenDebitoren addOffenerPostenDebitoren, Faktoren faktoren)
        {
            // Clearing first lets one command object be reused for a whole batch of records;
            // without it the previous record's parameters would stay in the collection next to the
            // new ones with the same names.
            command.Parameters.Clear();
            // The SqlParameter(string, object) constructor infers the SQL type from the runtime
            // value. A field that is null, rather than DBNull.Value, leaves the parameter
            // unsupplied when the command runs.
            command.Parameters.Add(new SqlParameter("@Mandant", addOffenerPostenDebitoren.Mandant));
            // The label uses ToShortDateString, so its format follows the current culture. Under
            // de-DE, JahrVon 2023-01-01 and JahrBis 2023-12-31 give "01.01.2023-31.12.2023".
            command.Parameters.Add(
                new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // DateTime.Now is local time read on every call, so rows written in one batch carry
            // slightly different export timestamps.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addOffenerPostenDebitoren.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addOffenerPostenDebitoren.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addOffenerPostenDebitoren.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER1", addOffenerPostenDebitoren.BELEGNUMMER1));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER2", addOffenerPostenDebitoren.BELEGNUMMER2));
            command.Parameters.Add(new SqlParameter("@NETTODATUM", addOffenerPostenDebitoren.NETTODATUM));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addOffenerPostenDebitoren.GEGENKONTO));
            command.Parameters.Add(new SqlParameter("@BETRAG", addOffenerPostenDebitoren.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addOffenerPostenDebitoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@KOST1", addOffenerPostenDebitoren.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addOffenerPostenDebitoren.KOST2));
            command.Parameters.Add(new SqlParameter("@MAHNSTUFE", addOffenerPostenDebitoren.MAHNSTUFE));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM0", addOffenerPostenDebitoren.MAHNDATUM0));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM1", addOffenerPostenDebitoren.MAHNDATUM1));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM2", addOffenerPostenDebitoren.MAHNDATUM2));
            command.Parameters.Add(new SqlParameter("@MAHNSTATUS", addOffenerPostenDebitoren.MAHNSTATUS));
            command.Parameters.Add(new SqlParameter("@MAHNSPERRE", addOffenerPostenDebitoren.MAHNSPERRE));
            command.Parameters.Add(new SqlParameter("@STEUERART", addOffenerPostenDebitoren.STEUERART));
            command.Parameters.Add(new SqlParameter("@STEUERPROZENT", addOffenerPostenDebitoren.STEUERPROZENT));
            command.Parameters.Add(new SqlParameter("@WHRGID", addOffenerPostenDebitoren.WHRGID));
            command.Parameters.Add(new SqlParameter("@WKURS", addOffenerPostenDebitoren.WKURS));
            command.Parameters.Add(new SqlParameter("@ZAHLSTATUS", addOffenerPostenDebitoren.ZAHLSTATUS));
            command.Parameters.Add(new SqlParameter("@ZAHLUNGSART", addOffenerPostenDebitoren.ZAHLUNGSART));
            command.Parameters.Add(new SqlParameter("@VERMERK", addOffenerPostenDebitoren.VERMERK));
            // Start and end are also passed as typed DateTime values, so the query can compare
            // dates directly instead of parsing the text label above.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addOffenerPostenKreditoren">The add offener posten kreditoren.</param>
        /// <param name="faktoren">Die Faktoren.</param>
        private void SetParams(SqlCommand command, AddOffenerPostenKreditoren addOffenerPostenKreditoren, Faktoren faktoren)
        {
            // Adds exactly the same parameter names in the same order as the open debitor
            // overload, so one statement shape can serve both record types once the table name is
            // swapped. Keep the two lists in step when fields change.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addOffenerPostenKreditoren.Mandant));
            // Same culture-dependent label as in the debitor overload; both overloads must produce
            // the same format for rows from one export to match.
            command.Parameters.Add(
                new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addOffenerPostenKreditoren.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addOffenerPostenKreditoren.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addOffenerPostenKreditoren.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER1", addOffenerPostenKreditoren.BELEGNUMMER1));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER2", addOffenerPostenKreditoren.BELEGNUMMER2));
            command.Parameters.Add(new SqlParameter("@NETTODATUM", addOffenerPostenKreditoren.NETTODATUM));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addOffenerPostenKreditoren.GEGENKONTO));
            command.Parameters.Add(new SqlParameter("@BETRAG", addOffenerPostenKreditoren.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addOffenerPostenKreditoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@KOST1", addOffenerPostenKreditoren.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addOffenerPostenKreditoren.KOST2));
            command.Parameters.Add(new SqlParameter("@MAHNSTUFE", addOffenerPostenKreditoren.MAHNSTUFE));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM0", addOffenerPostenKreditoren.MAHNDATUM0));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM1", addOffenerPostenKreditoren.MAHNDATUM1));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM2", addOffenerPostenKreditoren.MAHNDATUM2));
            command.Parameters.Add(new SqlParameter("@MAHNSTATUS", addOffenerPostenKreditoren.MAHNSTATUS));
            command.Parameters.Add(new SqlParameter("@MAHNSPERRE", addOffenerPostenKreditoren.MAHNSPERRE));
            command.Parameters.Add(new SqlParameter("@STEUERART", addOffenerPostenKreditoren.STEUERART));
            command.Parameters.Add(new SqlParameter("@STEUERPROZENT", addOffenerPostenKreditoren.STEUERPROZENT));
            command.Parameters.Add(new SqlParameter("@WHRGID", addOffenerPostenKreditoren.WHRGID));
            command.Parameters.Add(new SqlParameter("@WKURS", addOffenerPostenKreditoren.WKURS));
            command.Parameters.Add(new SqlParameter("@ZAHLSTATUS", addOffenerPostenKreditoren.ZAHLSTATUS));
            command.Parameters.Add(new SqlParameter("@ZAHLUNGSART", addOffenerPostenKreditoren.ZAHLUNGSART));
            command.Parameters.Add(new SqlParameter("@VERMERK", addOffenerPostenKreditoren.VERMERK));
            // As with the debitor records, the fiscal-year bounds are added last and come straight
            // from Faktoren, not from the record.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addAusgeziffertDebitoren">The add ausgezifferte debitoren.</param>
        /// <param name="faktoren">Die Faktoren.</param>
        private void SetParams(SqlCommand command, AddAusgeziffertDebitoren addAusgeziffertDebitoren, Faktoren faktoren)
        {
            // The cleared-item overloads match the open-item ones field for field, with one
            // addition further down.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addAusgeziffertDebitoren.Mandant));
            // The fiscal-year label is built the same way here, so cleared and open items from one
            // run share the same text.
            command.Parameters.Add(
                new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addAusgeziffertDebitoren.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addAusgeziffertDebitoren.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addAusgeziffertDebitoren.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER1", addAusgeziffertDebitoren.BELEGNUMMER1));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER2", addAusgeziffertDebitoren.BELEGNUMMER2));
            command.Parameters.Add(new SqlParameter("@NETTODATUM", addAusgeziffertDebitoren.NETTODATUM));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addAusgeziffertDebitoren.GEGENKONTO));
            command.Parameters.Add(new SqlParameter("@BETRAG", addAusgeziffertDebitoren.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addAusgeziffertDebitoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@KOST1", addAusgeziffertDebitoren.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addAusgeziffertDebitoren.KOST2));
            command.Parameters.Add(new SqlParameter("@MAHNSTUFE", addAusgeziffertDebitoren.MAHNSTUFE));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM0", addAusgeziffertDebitoren.MAHNDATUM0));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM1", addAusgeziffertDebitoren.MAHNDATUM1));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM2", addAusgeziffertDebitoren.MAHNDATUM2));
            command.Parameters.Add(new SqlParameter("@MAHNSTATUS", addAusgeziffertDebitoren.MAHNSTATUS));
            command.Parameters.Add(new SqlParameter("@MAHNSPERRE", addAusgeziffertDebitoren.MAHNSPERRE));
            command.Parameters.Add(new SqlParameter("@STEUERART", addAusgeziffertDebitoren.STEUERART));
            command.Parameters.Add(new SqlParameter("@STEUERPROZENT", addAusgeziffertDebitoren.STEUERPROZENT));
            command.Parameters.Add(new SqlParameter("@WHRGID", addAusgeziffertDebitoren.WHRGID));
            command.Parameters.Add(new SqlParameter("@WKURS", addAusgeziffertDebitoren.WKURS));
            command.Parameters.Add(new SqlParameter("@ZAHLSTATUS", addAusgeziffertDebitoren.ZAHLSTATUS));
            command.Parameters.Add(new SqlParameter("@ZAHLUNGSART", addAusgeziffertDebitoren.ZAHLUNGSART));
            command.Parameters.Add(new SqlParameter("@VERMERK", addAusgeziffertDebitoren.VERMERK));
            // Only the two cleared-item overloads add @Auszifferungsdatum. Command text that
            // references it can only be paired with these overloads; the open-item ones would
            // leave it unsupplied.
            command.Parameters.Add(new SqlParameter("@Auszifferungsdatum", addAusgeziffertDebitoren.Auszifferungsdatum));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addAusgeziffertKreditoren">The add ausgezifferte kreditoren.</param>
        /// <param name="faktoren">Die Faktoren.</param>
        private void SetParams(SqlCommand command, AddAusgeziffertKreditoren addAusgeziffertKreditoren, Faktoren faktoren)
        {
            // Creditor counterpart of the cleared debitor overload, with identical parameter names
            // including @Auszifferungsdatum.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addAusgeziffertKreditoren.Mandant));
            command.Parameters.Add(
                new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addAusgeziffertKreditoren.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addAusgeziffertKreditoren.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addAusgeziffertKreditoren.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER1", addAusgeziffertKreditoren.BELEGNUMMER1));
            command.Parameters.Add(new SqlParameter("@BELEGNUMMER2", addAusgeziffertKreditoren.BELEGNUMMER2));
            command.Parameters.Add(new SqlParameter("@NETTODATUM", addAusgeziffertKreditoren.NETTODATUM));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addAusgeziffertKreditoren.GEGENKONTO));
            command.Parameters.Add(new SqlParameter("@BETRAG", addAusgeziffertKreditoren.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addAusgeziffertKreditoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@KOST1", addAusgeziffertKreditoren.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addAusgeziffertKreditoren.KOST2));
            command.Parameters.Add(new SqlParameter("@MAHNSTUFE", addAusgeziffertKreditoren.MAHNSTUFE));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM0", addAusgeziffertKreditoren.MAHNDATUM0));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM1", addAusgeziffertKreditoren.MAHNDATUM1));
            command.Parameters.Add(new SqlParameter("@MAHNDATUM2", addAusgeziffertKreditoren.MAHNDATUM2));
            command.Parameters.Add(new SqlParameter("@MAHNSTATUS", addAusgeziffertKreditoren.MAHNSTATUS));
            command.Parameters.Add(new SqlParameter("@MAHNSPERRE", addAusgeziffertKreditoren.MAHNSPERRE));
            command.Parameters.Add(new SqlParameter("@STEUERART", addAusgeziffertKreditoren.STEUERART));
            command.Parameters.Add(new SqlParameter("@STEUERPROZENT", addAusgeziffertKreditoren.STEUERPROZENT));
            command.Parameters.Add(new SqlParameter("@WHRGID", addAusgeziffertKreditoren.WHRGID));
            command.Parameters.Add(new SqlParameter("@WKURS", addAusgeziffertKreditoren.WKURS));
            command.Parameters.Add(new SqlParameter("@ZAHLSTATUS", addAusgeziffertKreditoren.ZAHLSTATUS));
            command.Parameters.Add(new SqlParameter("@ZAHLUNGSART", addAusgeziffertKreditoren.ZAHLUNGSART));
            command.Parameters.Add(new SqlParameter("@VERMERK", addAusgeziffertKreditoren.VERMERK));
            // Sits between @VERMERK and the fiscal-year bounds, in the same position as in the
            // debitor overload.
            command.Parameters.Add(new SqlParameter("@Auszifferungsdatum", addAusgeziffertKreditoren.Auszifferungsdatum));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }
        
        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addKostenstellen">The add kostenstellen.</param>
        private void SetParams(SqlCommand command, AddKostenstellen addKostenstellen)
        {
            // Master-data overload: it adds no fiscal-year parameters, so its command text must
            // not reference @Wirtschaftsjahr or the start and end dates.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addKostenstellen.Mandant));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@Nummer", addKostenstellen.Nummer));
            command.Parameters.Add(new SqlParameter("@Bezeichnung", addKostenstellen.Bezeichnung));
            command.Parameters.Add(new SqlParameter("@Kurzbezeichnung", addKostenstellen.Kurzbezeichnung));
            command.Parameters.Add(new SqlParameter("@Verantwortlich", addKostenstellen.Verantwortlich));
            command.Parameters.Add(new SqlParameter("@Typ", addKostenstellen.Typ));
            command.Parameters.Add(new SqlParameter("@Vortrag", addKostenstellen.Vortrag));
            command.Parameters.Add(new SqlParameter("@Leitkostenstelle", addKostenstellen.Leitkostenstelle));
            // Startdatum and AbgerechnetDatum are passed as the record holds them; a null date
            // hits the same unsupplied-parameter rule as any other field.
            command.Parameters.Add(new SqlParameter("@Startdatum", addKostenstellen.Startdatum));
            command.Parameters.Add(new SqlParameter("@Abgerechnet", addKostenstellen.Abgerechnet));
            command.Parameters.Add(new SqlParameter("@AbgerechnetDatum", addKostenstellen.AbgerechnetDatum));
            command.Parameters.Add(new SqlParameter("@Notiz", addKostenstellen.Notiz));
        }

        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addKostentraeger">The add kostentraeger.</param>
        private void SetParams(SqlCommand command, AddKostentraeger addKostentraeger)
        {
            // Adds the same names as the Kostenstellen overload, including @Leitkostenstelle. A
            // statement written for one therefore binds against the other without changes.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addKostentraeger.Mandant));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@Nummer", addKostentraeger.Nummer));
            command.Parameters.Add(new SqlParameter("@Bezeichnung", addKostentraeger.Bezeichnung));
            command.Parameters.Add(new SqlParameter("@Kurzbezeichnung", addKostentraeger.Kurzbezeichnung));
            command.Parameters.Add(new SqlParameter("@Verantwortlich", addKostentraeger.Verantwortlich));
            command.Parameters.Add(new SqlParameter("@Typ", addKostentraeger.Typ));
            command.Parameters.Add(new SqlParameter("@Vortrag", addKostentraeger.Vortrag));
            command.Parameters.Add(new SqlParameter("@Leitkostenstelle", addKostentraeger.Leitkostenstelle));
            command.Parameters.Add(new SqlParameter("@Startdatum", addKostentraeger.Startdatum));
            command.Parameters.Add(new SqlParameter("@Abgerechnet", addKostentraeger.Abgerechnet));
            command.Parameters.Add(new SqlParameter("@AbgerechnetDatum", addKostentraeger.AbgerechnetDatum));
            command.Parameters.Add(new SqlParameter("@Notiz", addKostentraeger.Notiz));
        }

        /// <summary>
        /// Sets the params.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="addPersonalstamm">The add personalstamm.</param>
        private void SetParams(SqlCommand command, AddPersonalstamm addPersonalstamm)
        {
            // Personnel overload. Like the other master-data overloads it carries @Mandant and
            // @Exportdatum, but no fiscal-year values.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addPersonalstamm.Mandant));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@PersNummer", addPersonalstamm.PersNummer));
            command.Parameters.Add(new SqlParameter("@Name", addPersonalstamm.Name));
            command.Parameters.Add(new SqlParameter("@Vorname", addPersonalstamm.Vorname));
            command.Parameters.Add(new SqlParameter("@Geschlecht", addPersonalstamm.Geschlecht));
            // GebDatum goes through the object constructor like every other field, so its SQL type
            // is inferred from whatever type the record property holds.
            command.Parameters.Add(new SqlParameter("@GebDatum", addPersonalstamm.GebDatum));
            command.Parameters.Add(new SqlParameter("@Strasse", addPersonalstamm.Strasse));
            command.Parameters.Add(new SqlParameter("@PLZ", addPersonalstamm.PLZ));
            command.Parameters.Add(new SqlParameter("@Ort", addPersonalstamm.Ort));
            command.Parameters.Add(new SqlParameter("@Nation", addPersonalstamm.Nation));
            command.Parameters.Add(new SqlParameter("@StammKst", addPersonalstamm.StammKst));
            command.Parameters.Add(new SqlParameter("@Staatsangeh", addPersonalstamm.Staatsangeh));
            command.Parameters.Add(new SqlParameter("@TelefonNummer", addPersonalstamm.TelefonNummer));
            command.Parameters.Add(new SqlParameter("@MobiltelefonNummer", addPersonalstamm.MobiltelefonNummer));
            command.Parameters.Add(new SqlParameter("@FaxNummer", addPersonalstamm.FaxNummer));
            command.Parameters.Add(new SqlParameter("@EmailAdresse", addPersonalstamm.EmailAdresse));
        }

        private void SetParams(SqlCommand command, SteuerSL steuerSL)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", steuerSL.Mandant));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));

            // The blank line above separates the shared header parameters (@Mandant, @Exportdatum)
            // from the record's own fields.
            command.Parameters.Add(new SqlParameter("@KontenRahmen", steuerSL.KontenRahmen));
            command.Parameters.Add(new SqlParameter("@Nummer", steuerSL.Nummer));
            command.Parameters.Add(new SqlParameter("@Bezeichnung", steuerSL.Bezeichnung));
            command.Parameters.Add(new SqlParameter("@Art", steuerSL.Art));
            command.Parameters.Add(new SqlParameter("@Prozentsatz", steuerSL.Prozentsatz));
            command.Parameters.Add(new SqlParameter("@Rechenformel", steuerSL.Rechenformel));
            command.Parameters.Add(new SqlParameter("@KontoAusbuchung", steuerSL.KontoAusbuchung));
            command.Parameters.Add(new SqlParameter("@KontoErwerbST", steuerSL.KontoErwerbST));
            command.Parameters.Add(new SqlParameter("@KontoNichtFaellig", steuerSL.KontoNichtFaellig));
            command.Parameters.Add(new SqlParameter("@KontoSkonto", steuerSL.KontoSkonto));
            command.Parameters.Add(new SqlParameter("@KontoSteuer", steuerSL.KontoSteuer));
            command.Parameters.Add(new SqlParameter("@UStVAKeZi", steuerSL.UStVAKeZi));
            command.Parameters.Add(new SqlParameter("@UStJEKeZi", steuerSL.UStJEKeZi));
        }

        private void SetParams(SqlCommand command, ZahlungsKonditionen zahlungsKonditionen)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));

            command.Parameters.Add(new SqlParameter("@Nummer", zahlungsKonditionen.Nummer));
            command.Parameters.Add(new SqlParameter("@Bezeichnung", zahlungsKonditionen.Bezeichnung));
            // NettoTage and the three SkontoTage and SkontoProzent pairs are passed through
            // unchanged; no ordering between the tiers is checked here.
            command.Parameters.Add(new SqlParameter("@NettoTage", zahlungsKonditionen.NettoTage));
            command.Parameters.Add(new SqlParameter("@SkontoProzent1", zahlungsKonditionen.SkontoProzent1));
            command.Parameters.Add(new SqlParameter("@SkontoProzent2", zahlungsKonditionen.SkontoProzent2));
            command.Parameters.Add(new SqlParameter("@SkontoProzent3", zahlungsKonditionen.SkontoProzent3));
            command.Parameters.Add(new SqlParameter("@SkontoTage1", zahlungsKonditionen.SkontoTage1));
            command.Parameters.Add(new SqlParameter("@SkontoTage2", zahlungsKonditionen.SkontoTage2));
            command.Parameters.Add(new SqlParameter("@SkontoTage3", zahlungsKonditionen.SkontoTage3));
            command.Parameters.Add(new SqlParameter("@SkontoNettoFix", zahlungsKonditionen.SkontoNettoFix));
        }
        #endregion

        #endregion

        #region 2. Update der Datenbank

        /// <summary>
        /// Updates dbo on 2023-09
        /// </summary>
        /// <param name="tabellenname">tabellenname</param>
        /// <param name="conn">conn</param>
        private void Update_dbo_2023_09(string tabellenname, SqlConnection conn)
        {
            // The query stays empty unless a table name matches below, and an empty query means
            // nothing is sent to the server.
            string query = String.Empty;
            // ToLower makes the match case-insensitive, so "WirtschaftsJahre" and
            // "WIRTSCHAFTSJAHRE" both select the CREATE statement. ToString turns the returned
            // builder into the SQL text.
            if (tabellenname.ToLower().Equals("wirtschaftsjahre")) { query = Create_Table_WirtschaftsJahre().ToString(); }
            

            // Table names with no matching branch fall through here and return without touching
            // the connection.
            if (!String.IsNullOrEmpty(query))
            {
                // A failure here is reported to the user and swallowed. The method returns
                // normally either way, so the caller cannot tell whether the table was created.
                try
                {
                    // ExecuteNonQuery needs conn to be open already. If it is closed, the
                    // resulting InvalidOperationException is caught by the handler below like any
                    // SQL error.
                    new SqlCommand(query, conn).ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    // Shows only the exception message, captioned "Anlegen Update Tabelle". This
                    // blocks until the user closes the dialog, which ties the method to a UI
                    // thread.
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Anlegen Update Tabelle");
                }
            }
        }

        /// <summary>
        /// Returns the statement without running it; the caller executes it. The table name is
        /// concatenated directly, so it must be a valid identifier. For "Kontenblatt" the text is
        /// "alter table Kontenblatt add UktoKONTO VARCHAR(255) ,ABGESTIMMT VARCHAR(255) ". Running
        /// it twice on the same table fails because the columns already exist.
        /// </summary>
        private StringBuilder Update_Columns_2023_09_Kontenblatt(string tabellenname)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("alter table " + tabellenname + " add ");
            // The trailing comma separates the two column definitions inside a single ADD clause;
            // the last definition has none, or the statement would not parse.
            sb.Append("UktoKONTO VARCHAR(255) ,");
            sb.Append("ABGESTIMMT VARCHAR(255) ");
            return sb;
        }
        #endregion


        #endregion
        #endregion
    }
}
