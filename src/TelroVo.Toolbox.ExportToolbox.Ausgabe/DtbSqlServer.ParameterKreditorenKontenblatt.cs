/*
 * Copies one export record into the named parameters of a SqlCommand, so that the command's SQL
 * can write it to SQL Server. There are three overloads, one per record type: creditor master
 * data, and debtor and creditor booking lines. The two booking overloads build identical parameter
 * sets and differ only in the entity they read. Each overload empties the command's parameter
 * collection, then adds one parameter per field, plus the Mandant value, the Faktoren fiscal-year
 * range (once as text, once as two separate values) and the local time of the call. The command
 * text must already hold matching placeholders; these methods neither set it nor execute the
 * command.
 */
using System;
using System.Data.SqlClient;
using TelroVo.Toolbox.ExportToolbox.Synomex;

namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    public partial class DtbSqlServer
    {
        #region Hilfsmethoden
        /// <summary>
        /// Parameter setzen
        /// </summary>
        /// <param name="command">Command</param>
        /// <param name="addKreditoren">Entity AddKreditoren</param>
        /// <param name="faktoren">Entity Faktoren</param>
        private void SetParams(SqlCommand command, AddKreditoren addKreditoren, Faktoren faktoren)
        {
            // Clearing the parameters left by the previous call lets one SqlCommand be reused row
            // after row; without it, each call would append a second parameter of every name to
            // those already present. New SqlParameter objects are also created on every call,
            // since SqlClient refuses to add a parameter that another collection already holds.
            command.Parameters.Clear();
            // The (name, object) constructor infers the SqlDbType from the runtime type of the
            // value, here and for every field below. DBNull.Value is sent as SQL NULL, whereas a
            // parameter whose Value is plain null counts as not supplied when the command runs. So
            // every field read from the entity must hold either a real value or DBNull.Value.
            command.Parameters.Add(new SqlParameter("@Mandant", addKreditoren.Mandant));
            // The fiscal year becomes one text value: both range ends in the current thread
            // culture's short date format, joined by a hyphen. The same range therefore yields
            // different text on machines with different regional settings. The typed range ends
            // are added separately at the end of the method.
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // DateTime.Now is read once per call, so every exported row carries its own local (not
            // UTC) timestamp. Rows written in one run differ by the time that passed between
            // calls.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            // From here on, each parameter carries the entity property of the same name. SqlClient
            // binds parameters by name, so their order in the collection does not matter, but each
            // name must match a placeholder in the command text.
            command.Parameters.Add(new SqlParameter("@KONTO", addKreditoren.KONTO));
            command.Parameters.Add(new SqlParameter("@KURZBEZ", addKreditoren.KURZBEZ));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG", addKreditoren.BEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG2", addKreditoren.BEZEICHNUNG2));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG3", addKreditoren.BEZEICHNUNG3));
            command.Parameters.Add(new SqlParameter("@STRASSE", addKreditoren.STRASSE));
            command.Parameters.Add(new SqlParameter("@PLZ", addKreditoren.PLZ));
            command.Parameters.Add(new SqlParameter("@ORT", addKreditoren.ORT));
            command.Parameters.Add(new SqlParameter("@LAND", addKreditoren.LAND));
            command.Parameters.Add(new SqlParameter("@ANSPRECHPARTNER", addKreditoren.ANSPRECHPARTNER));
            command.Parameters.Add(new SqlParameter("@ANREDE", addKreditoren.ANREDE));
            command.Parameters.Add(new SqlParameter("@BRIEFANREDE", addKreditoren.BRIEFANREDE));
            command.Parameters.Add(new SqlParameter("@GRUSSFORMEL", addKreditoren.GRUSSFORMEL));
            command.Parameters.Add(new SqlParameter("@PLZPOSTFACH", addKreditoren.PLZPOSTFACH));
            command.Parameters.Add(new SqlParameter("@POSTFACH", addKreditoren.POSTFACH));
            command.Parameters.Add(new SqlParameter("@PLZ_GROSS", addKreditoren.PLZ_GROSS));
            command.Parameters.Add(new SqlParameter("@BRANCHE", addKreditoren.BRANCHE));
            command.Parameters.Add(new SqlParameter("@TELEFON1", addKreditoren.TELEFON1));
            command.Parameters.Add(new SqlParameter("@TELEFON2", addKreditoren.TELEFON2));
            command.Parameters.Add(new SqlParameter("@MOBIL", addKreditoren.MOBIL));
            command.Parameters.Add(new SqlParameter("@TELEFAX", addKreditoren.TELEFAX));
            command.Parameters.Add(new SqlParameter("@DFUE", addKreditoren.DFUE));
            command.Parameters.Add(new SqlParameter("@EMAIL", addKreditoren.EMAIL));
            command.Parameters.Add(new SqlParameter("@WEBADRESSE", addKreditoren.WEBADRESSE));
            command.Parameters.Add(new SqlParameter("@USTID", addKreditoren.USTID));
            // The three bank connections are sent as three fixed groups of name, IBAN and SWIFT.
            // All nine parameters are added on every call, however many connections the entity
            // actually holds.
            command.Parameters.Add(new SqlParameter("@BANKNAME1", addKreditoren.BANKNAME1));
            command.Parameters.Add(new SqlParameter("@IBAN1", addKreditoren.IBAN1));
            command.Parameters.Add(new SqlParameter("@SWIFT1", addKreditoren.SWIFT1));
            command.Parameters.Add(new SqlParameter("@BANKNAME2", addKreditoren.BANKNAME2));
            command.Parameters.Add(new SqlParameter("@IBAN2", addKreditoren.IBAN2));
            command.Parameters.Add(new SqlParameter("@SWIFT2", addKreditoren.SWIFT2));
            command.Parameters.Add(new SqlParameter("@BANKNAME3", addKreditoren.BANKNAME3));
            command.Parameters.Add(new SqlParameter("@IBAN3", addKreditoren.IBAN3));
            command.Parameters.Add(new SqlParameter("@SWIFT3", addKreditoren.SWIFT3));
            command.Parameters.Add(new SqlParameter("@VERDICHTKONTO", addKreditoren.VERDICHTKONTO));
            command.Parameters.Add(new SqlParameter("@KONTIERHILFE", addKreditoren.KONTIERHILFE));
            command.Parameters.Add(new SqlParameter("@STEUERSL", addKreditoren.STEUERSL));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addKreditoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@STEUERNUMMER", addKreditoren.STEUERNUMMER));
            command.Parameters.Add(new SqlParameter("@ZAHLUNGSART", addKreditoren.ZAHLUNGSART));
            command.Parameters.Add(new SqlParameter("@ZAHLSL", addKreditoren.ZAHLSL));
            command.Parameters.Add(new SqlParameter("@MAHNKONTO", addKreditoren.MAHNKONTO));
            command.Parameters.Add(new SqlParameter("@MISCHKONTO", addKreditoren.MISCHKONTO));
            command.Parameters.Add(new SqlParameter("@DIVERSES", addKreditoren.DIVERSES));
            command.Parameters.Add(new SqlParameter("@SPRACHSCHLUESSEL", addKreditoren.SPRACHSCHLUESSEL));
            command.Parameters.Add(new SqlParameter("@KUNDENNUMMER", addKreditoren.KUNDENNUMMER));
            command.Parameters.Add(new SqlParameter("@KREDITLIMIT", addKreditoren.KREDITLIMIT));
            command.Parameters.Add(new SqlParameter("@VERSICHERUNGSNR", addKreditoren.VERSICHERUNGSNR));
            command.Parameters.Add(new SqlParameter("@VERSICHERUNG", addKreditoren.VERSICHERUNG));
            command.Parameters.Add(new SqlParameter("@KREDITLIMITVERSICHERT", addKreditoren.KREDITLIMITVERSICHERT));
            command.Parameters.Add(new SqlParameter("@SORTSL1", addKreditoren.SORTSL1));
            command.Parameters.Add(new SqlParameter("@SORTSL2", addKreditoren.SORTSL2));
            command.Parameters.Add(new SqlParameter("@SORTSL3", addKreditoren.SORTSL3));
            command.Parameters.Add(new SqlParameter("@KOST1EiNGABE", addKreditoren.KOST1EiNGABE));
            command.Parameters.Add(new SqlParameter("@KOST2EINGABE", addKreditoren.KOST2EINGABE));
            command.Parameters.Add(new SqlParameter("@VERBANDSNR", addKreditoren.VERBANDSNR));
            command.Parameters.Add(new SqlParameter("@VERBAND", addKreditoren.VERBAND));
            command.Parameters.Add(new SqlParameter("@MITGLIEDSNR", addKreditoren.MITGLIEDSNR));
            command.Parameters.Add(new SqlParameter("@GESPERRT", addKreditoren.GESPERRT));
            command.Parameters.Add(new SqlParameter("@HINWEIS", addKreditoren.HINWEIS));
            // All five free fields are added unconditionally, as is every other parameter in this
            // method, so the set of names never depends on the record's content.
            command.Parameters.Add(new SqlParameter("@FREIESFELD1", addKreditoren.FREIESFELD1));
            command.Parameters.Add(new SqlParameter("@FREIESFELD2", addKreditoren.FREIESFELD2));
            command.Parameters.Add(new SqlParameter("@FREIESFELD3", addKreditoren.FREIESFELD3));
            command.Parameters.Add(new SqlParameter("@FREIESFELD4", addKreditoren.FREIESFELD4));
            command.Parameters.Add(new SqlParameter("@FREIESFELD5", addKreditoren.FREIESFELD5));

            // The range ends are sent again as their own values, which gives the SQL typed values
            // for the fiscal year, whereas @Wirtschaftsjahr holds only the culture-formatted text.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
        }

        /// <summary>
        /// Fills the parameters for one debtor booking line. It adds the same names, in the same
        /// order, as the creditor booking overload below. The two share no code, so a parameter
        /// added to one does not appear in the other.
        /// </summary>
        private void SetParams(SqlCommand command, AddKontenDebitoren addKontenDebitoren, Faktoren faktoren)
        {
            // The collection is emptied first, so parameters from any earlier call are gone before
            // this record's values are added, whichever overload filled the command before.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addKontenDebitoren.Mandant));
            // Same culture-dependent text as in the other overloads. For example, under a culture
            // whose short date pattern is day.month.year, the range appears as two such dates with
            // a hyphen between them.
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // The export time comes from the clock at this call; the booking's own capture and
            // change dates are passed separately below and do not affect it.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addKontenDebitoren.KONTO));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSKREIS", addKontenDebitoren.BUCHUNGSKREIS));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSSL", addKontenDebitoren.BUCHUNGSSL));
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addKontenDebitoren.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNR", addKontenDebitoren.BELEGNR));
            command.Parameters.Add(new SqlParameter("@BUCHSTEUERSL", addKontenDebitoren.BUCHSTEUERSL));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addKontenDebitoren.GEGENKONTO));
            // Amounts pass through as their CLR values as well. If the property is a decimal,
            // precision and scale are not set here and are taken from the value being sent.
            command.Parameters.Add(new SqlParameter("@BETRAG", addKontenDebitoren.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addKontenDebitoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@KOST1", addKontenDebitoren.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addKontenDebitoren.KOST2));
            command.Parameters.Add(new SqlParameter("@KOSTMENGE", addKontenDebitoren.KOSTMENGE));
            command.Parameters.Add(new SqlParameter("@BELEGNR2", addKontenDebitoren.BELEGNR2));
            command.Parameters.Add(new SqlParameter("@Periode", addKontenDebitoren.Periode));
            command.Parameters.Add(new SqlParameter("@ErfassungsDatum", addKontenDebitoren.ErfassungsDatum));
            command.Parameters.Add(new SqlParameter("@ErfasstVon", addKontenDebitoren.ErfasstVon));
            command.Parameters.Add(new SqlParameter("@AenderungsDatum", addKontenDebitoren.AenderungsDatum));
            command.Parameters.Add(new SqlParameter("@GeaendertVon", addKontenDebitoren.GeaendertVon));
            command.Parameters.Add(new SqlParameter("@FALLART_13b", addKontenDebitoren.FALLART_13b));
            // BuchungsJahr and BuchungsMonat are copied from the entity as they are; nothing here
            // derives them from BELEGDATUM or from the fiscal-year range.
            command.Parameters.Add(new SqlParameter("@BuchungsJahr", addKontenDebitoren.BuchungsJahr));
            command.Parameters.Add(new SqlParameter("@BuchungsMonat", addKontenDebitoren.BuchungsMonat));
            command.Parameters.Add(new SqlParameter("@JournalSeite", addKontenDebitoren.JournalSeite));
            command.Parameters.Add(new SqlParameter("@KOSTLEISTUNGSDATUM", addKontenDebitoren.KOSTLEISTUNGSDATUM));
            command.Parameters.Add(new SqlParameter("@WAEHRUNGSID", addKontenDebitoren.WAEHRUNGSID));
            command.Parameters.Add(new SqlParameter("@WaehrungKuerzel", addKontenDebitoren.WaehrungKuerzel));
            command.Parameters.Add(new SqlParameter("@WKURS", addKontenDebitoren.WKURS));
            command.Parameters.Add(new SqlParameter("@TransaktionsBetrag", addKontenDebitoren.TransaktionsBetrag));
            command.Parameters.Add(new SqlParameter("@VORANMELDUNGSZEITRAUM", addKontenDebitoren.VORANMELDUNGSZEITRAUM));
            command.Parameters.Add(new SqlParameter("@LEISTUNGSDATUM", addKontenDebitoren.LEISTUNGSDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGLINK", addKontenDebitoren.BELEGLINK));
            // All twenty free booking fields are always added, so every call to this overload
            // produces the same fixed set of parameter names.
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD1", addKontenDebitoren.BU_FREIESFELD1));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD2", addKontenDebitoren.BU_FREIESFELD2));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD3", addKontenDebitoren.BU_FREIESFELD3));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD4", addKontenDebitoren.BU_FREIESFELD4));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD5", addKontenDebitoren.BU_FREIESFELD5));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD6", addKontenDebitoren.BU_FREIESFELD6));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD7", addKontenDebitoren.BU_FREIESFELD7));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD8", addKontenDebitoren.BU_FREIESFELD8));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD9", addKontenDebitoren.BU_FREIESFELD9));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD10", addKontenDebitoren.BU_FREIESFELD10));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD11", addKontenDebitoren.BU_FREIESFELD11));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD12", addKontenDebitoren.BU_FREIESFELD12));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD13", addKontenDebitoren.BU_FREIESFELD13));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD14", addKontenDebitoren.BU_FREIESFELD14));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD15", addKontenDebitoren.BU_FREIESFELD15));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD16", addKontenDebitoren.BU_FREIESFELD16));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD17", addKontenDebitoren.BU_FREIESFELD17));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD18", addKontenDebitoren.BU_FREIESFELD18));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD19", addKontenDebitoren.BU_FREIESFELD19));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD20", addKontenDebitoren.BU_FREIESFELD20));
            command.Parameters.Add(new SqlParameter("@m_BuchungsId", addKontenDebitoren.m_BuchungsId));

            // Typed range ends, as in the master-data overload; the text form was added near the
            // top.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
            // Only the two booking overloads send these last four fields. They follow the
            // fiscal-year values in the collection, which has no effect because binding is by
            // name.
            command.Parameters.Add(new SqlParameter("@UktoKONTO", addKontenDebitoren.UktoKONTO));
            command.Parameters.Add(new SqlParameter("@ABGESTIMMT", addKontenDebitoren.ABGESTIMMT));
            command.Parameters.Add(new SqlParameter("@HERKUNFT", addKontenDebitoren.HERKUNFT));
            command.Parameters.Add(new SqlParameter("@HerkunftText", addKontenDebitoren.HerkunftText));
        }

        /// <summary>
        /// Fills the parameters for one creditor booking line. Line for line it matches the debtor
        /// booking overload above with the entity swapped, so both produce identical parameter
        /// names for the same command text.
        /// </summary>
        private void SetParams(SqlCommand command, AddKontenKreditoren addKontenKreditoren, Faktoren faktoren)
        {
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addKontenKreditoren.Mandant));
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // Each call gets its own timestamp, just as in the other two overloads.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addKontenKreditoren.KONTO));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSKREIS", addKontenKreditoren.BUCHUNGSKREIS));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSSL", addKontenKreditoren.BUCHUNGSSL));
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addKontenKreditoren.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNR", addKontenKreditoren.BELEGNR));
            command.Parameters.Add(new SqlParameter("@BUCHSTEUERSL", addKontenKreditoren.BUCHSTEUERSL));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addKontenKreditoren.GEGENKONTO));
            command.Parameters.Add(new SqlParameter("@BETRAG", addKontenKreditoren.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addKontenKreditoren.BUCHUNGSTEXT));
            command.Parameters.Add(new SqlParameter("@KOST1", addKontenKreditoren.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addKontenKreditoren.KOST2));
            command.Parameters.Add(new SqlParameter("@KOSTMENGE", addKontenKreditoren.KOSTMENGE));
            command.Parameters.Add(new SqlParameter("@BELEGNR2", addKontenKreditoren.BELEGNR2));
            command.Parameters.Add(new SqlParameter("@Periode", addKontenKreditoren.Periode));
            command.Parameters.Add(new SqlParameter("@ErfassungsDatum", addKontenKreditoren.ErfassungsDatum));
            command.Parameters.Add(new SqlParameter("@ErfasstVon", addKontenKreditoren.ErfasstVon));
            command.Parameters.Add(new SqlParameter("@AenderungsDatum", addKontenKreditoren.AenderungsDatum));
            command.Parameters.Add(new SqlParameter("@GeaendertVon", addKontenKreditoren.GeaendertVon));
            command.Parameters.Add(new SqlParameter("@FALLART_13b", addKontenKreditoren.FALLART_13b));
            command.Parameters.Add(new SqlParameter("@BuchungsJahr", addKontenKreditoren.BuchungsJahr));
            command.Parameters.Add(new SqlParameter("@BuchungsMonat", addKontenKreditoren.BuchungsMonat));
            command.Parameters.Add(new SqlParameter("@JournalSeite", addKontenKreditoren.JournalSeite));
            command.Parameters.Add(new SqlParameter("@KOSTLEISTUNGSDATUM", addKontenKreditoren.KOSTLEISTUNGSDATUM));
            command.Parameters.Add(new SqlParameter("@WAEHRUNGSID", addKontenKreditoren.WAEHRUNGSID));
            command.Parameters.Add(new SqlParameter("@WaehrungKuerzel", addKontenKreditoren.WaehrungKuerzel));
            command.Parameters.Add(new SqlParameter("@WKURS", addKontenKreditoren.WKURS));
            command.Parameters.Add(new SqlParameter("@TransaktionsBetrag", addKontenKreditoren.TransaktionsBetrag));
            command.Parameters.Add(new SqlParameter("@VORANMELDUNGSZEITRAUM", addKontenKreditoren.VORANMELDUNGSZEITRAUM));
            command.Parameters.Add(new SqlParameter("@LEISTUNGSDATUM", addKontenKreditoren.LEISTUNGSDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGLINK", addKontenKreditoren.BELEGLINK));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD1", addKontenKreditoren.BU_FREIESFELD1));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD2", addKontenKreditoren.BU_FREIESFELD2));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD3", addKontenKreditoren.BU_FREIESFELD3));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD4", addKontenKreditoren.BU_FREIESFELD4));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD5", addKontenKreditoren.BU_FREIESFELD5));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD6", addKontenKreditoren.BU_FREIESFELD6));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD7", addKontenKreditoren.BU_FREIESFELD7));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD8", addKontenKreditoren.BU_FREIESFELD8));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD9", addKontenKreditoren.BU_FREIESFELD9));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD10", addKontenKreditoren.BU_FREIESFELD10));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD11", addKontenKreditoren.BU_FREIESFELD11));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD12", addKontenKreditoren.BU_FREIESFELD12));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD13", addKontenKreditoren.BU_FREIESFELD13));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD14", addKontenKreditoren.BU_FREIESFELD14));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD15", addKontenKreditoren.BU_FREIESFELD15));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD16", addKontenKreditoren.BU_FREIESFELD16));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD17", addKontenKreditoren.BU_FREIESFELD17));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD18", addKontenKreditoren.BU_FREIESFELD18));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD19", addKontenKreditoren.BU_FREIESFELD19));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD20", addKontenKreditoren.BU_FREIESFELD20));
            command.Parameters.Add(new SqlParameter("@m_BuchungsId", addKontenKreditoren.m_BuchungsId));

            // Together with the text form above, these give the command both views of the same
            // JahrVon and JahrBis.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
            // The master-data overload has no counterpart for this field or the three after it.
            command.Parameters.Add(new SqlParameter("@UktoKONTO", addKontenKreditoren.UktoKONTO));
            command.Parameters.Add(new SqlParameter("@ABGESTIMMT", addKontenKreditoren.ABGESTIMMT));
            command.Parameters.Add(new SqlParameter("@HERKUNFT", addKontenKreditoren.HERKUNFT));
            // This is the last parameter added. The command is not executed here; once this
            // returns, its collection holds only this record's parameters.
            command.Parameters.Add(new SqlParameter("@HerkunftText", addKontenKreditoren.HerkunftText));
        }
        #endregion
    }
}
