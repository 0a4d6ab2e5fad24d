/*
 * Fills a SqlCommand's parameter collection from one export record, choosing the SetParams
 * overload by the record's type: a single booking line for ledger accounts (AddKontenSachkonten),
 * or a balance row for debtor, creditor or ledger accounts. Each overload first empties the
 * collection and then adds named parameters, taking values from the record and the fiscal-year
 * bounds from the Faktoren argument. The cleared collection lets the caller reuse one command
 * object across many records by calling SetParams before each execution. The command text must
 * refer to these exact names, because binding happens by name and not by position. All three
 * balance overloads add the same names in the same order.
 */
using System;
using System.Data.SqlClient;
using TelroVo.Toolbox.ExportToolbox.Synomex;

namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    public partial class DtbSqlServer
    {
        /// <summary>
        /// Binds one booking line to the command, covering the account, booking key, document data,
        /// cost centre fields, currency data, twenty free fields, the booking id and reconciliation
        /// and origin details, plus the three values derived from faktoren that every overload
        /// shares.
        /// </summary>
        private void SetParams(SqlCommand command, AddKontenSachkonten addKontenSachkonten, Faktoren faktoren)
        {
            // Clearing comes first so the command carries only this record's values. Without it, a
            // command reused for the next record would still hold the previous record's parameters
            // next to the new ones.
            command.Parameters.Clear();
            // Each value below goes into SqlParameter(string, object), so ADO.NET infers the SQL
            // type from the runtime type of the property value. If a property returns a C# null
            // rather than DBNull.Value, ADO.NET treats the parameter as having no value, and a
            // statement that expects it will fail instead of storing NULL.
            command.Parameters.Add(new SqlParameter("@Mandant", addKontenSachkonten.Mandant));
            // Builds a text label from both year bounds joined by a hyphen. ToShortDateString
            // follows the current thread culture, so under a German culture the text has the form
            // dd.MM.yyyy-dd.MM.yyyy and under en-US the form M/d/yyyy-M/d/yyyy. The same fiscal
            // year can therefore yield different strings on differently configured machines.
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // Reads local time once per call, not once per export run. Rows written in one run can
            // therefore carry slightly different Exportdatum values, and the values are not UTC.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            // The record's own fields start here and pass through unchanged. Their parameter names
            // mirror the property names, including their upper- and mixed-case spelling, and must
            // match the placeholders in the command text exactly.
            command.Parameters.Add(new SqlParameter("@KONTO", addKontenSachkonten.KONTO));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSKREIS", addKontenSachkonten.BUCHUNGSKREIS));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSSL", addKontenSachkonten.BUCHUNGSSL));
            // The record's date and number values are passed as typed values, not as formatted
            // strings, so culture settings affect them only if the property types themselves are
            // strings.
            command.Parameters.Add(new SqlParameter("@BELEGDATUM", addKontenSachkonten.BELEGDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGNR", addKontenSachkonten.BELEGNR));
            command.Parameters.Add(new SqlParameter("@BUCHSTEUERSL", addKontenSachkonten.BUCHSTEUERSL));
            command.Parameters.Add(new SqlParameter("@GEGENKONTO", addKontenSachkonten.GEGENKONTO));
            command.Parameters.Add(new SqlParameter("@BETRAG", addKontenSachkonten.BETRAG));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSTEXT", addKontenSachkonten.BUCHUNGSTEXT));
            // KOST1, KOST2, KOSTMENGE and, further down, KOSTLEISTUNGSDATUM form the record's cost
            // fields. Each is passed through one to one with no checks or defaults.
            command.Parameters.Add(new SqlParameter("@KOST1", addKontenSachkonten.KOST1));
            command.Parameters.Add(new SqlParameter("@KOST2", addKontenSachkonten.KOST2));
            command.Parameters.Add(new SqlParameter("@KOSTMENGE", addKontenSachkonten.KOSTMENGE));
            command.Parameters.Add(new SqlParameter("@BELEGNR2", addKontenSachkonten.BELEGNR2));
            command.Parameters.Add(new SqlParameter("@Periode", addKontenSachkonten.Periode));
            command.Parameters.Add(new SqlParameter("@ErfassungsDatum", addKontenSachkonten.ErfassungsDatum));
            command.Parameters.Add(new SqlParameter("@ErfasstVon", addKontenSachkonten.ErfasstVon));
            command.Parameters.Add(new SqlParameter("@AenderungsDatum", addKontenSachkonten.AenderungsDatum));
            command.Parameters.Add(new SqlParameter("@GeaendertVon", addKontenSachkonten.GeaendertVon));
            command.Parameters.Add(new SqlParameter("@FALLART_13b", addKontenSachkonten.FALLART_13b));
            command.Parameters.Add(new SqlParameter("@BuchungsJahr", addKontenSachkonten.BuchungsJahr));
            command.Parameters.Add(new SqlParameter("@BuchungsMonat", addKontenSachkonten.BuchungsMonat));
            command.Parameters.Add(new SqlParameter("@JournalSeite", addKontenSachkonten.JournalSeite));
            command.Parameters.Add(new SqlParameter("@KOSTLEISTUNGSDATUM", addKontenSachkonten.KOSTLEISTUNGSDATUM));
            // WAEHRUNGSID, WaehrungKuerzel, WKURS and TransaktionsBetrag are bound side by side
            // with BETRAG above. No conversion happens here, so any relation between these amounts
            // is only what the record already holds.
            command.Parameters.Add(new SqlParameter("@WAEHRUNGSID", addKontenSachkonten.WAEHRUNGSID));
            command.Parameters.Add(new SqlParameter("@WaehrungKuerzel", addKontenSachkonten.WaehrungKuerzel));
            command.Parameters.Add(new SqlParameter("@WKURS", addKontenSachkonten.WKURS));
            command.Parameters.Add(new SqlParameter("@TransaktionsBetrag", addKontenSachkonten.TransaktionsBetrag));
            command.Parameters.Add(new SqlParameter("@VORANMELDUNGSZEITRAUM", addKontenSachkonten.VORANMELDUNGSZEITRAUM));
            command.Parameters.Add(new SqlParameter("@LEISTUNGSDATUM", addKontenSachkonten.LEISTUNGSDATUM));
            command.Parameters.Add(new SqlParameter("@BELEGLINK", addKontenSachkonten.BELEGLINK));
            // The twenty free fields BU_FREIESFELD1 to BU_FREIESFELD20 map one to one onto
            // parameters with the same suffix. Adding or removing one means changing both this
            // list and the command text.
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD1", addKontenSachkonten.BU_FREIESFELD1));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD2", addKontenSachkonten.BU_FREIESFELD2));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD3", addKontenSachkonten.BU_FREIESFELD3));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD4", addKontenSachkonten.BU_FREIESFELD4));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD5", addKontenSachkonten.BU_FREIESFELD5));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD6", addKontenSachkonten.BU_FREIESFELD6));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD7", addKontenSachkonten.BU_FREIESFELD7));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD8", addKontenSachkonten.BU_FREIESFELD8));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD9", addKontenSachkonten.BU_FREIESFELD9));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD10", addKontenSachkonten.BU_FREIESFELD10));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD11", addKontenSachkonten.BU_FREIESFELD11));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD12", addKontenSachkonten.BU_FREIESFELD12));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD13", addKontenSachkonten.BU_FREIESFELD13));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD14", addKontenSachkonten.BU_FREIESFELD14));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD15", addKontenSachkonten.BU_FREIESFELD15));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD16", addKontenSachkonten.BU_FREIESFELD16));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD17", addKontenSachkonten.BU_FREIESFELD17));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD18", addKontenSachkonten.BU_FREIESFELD18));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD19", addKontenSachkonten.BU_FREIESFELD19));
            command.Parameters.Add(new SqlParameter("@BU_FREIESFELD20", addKontenSachkonten.BU_FREIESFELD20));
            // The parameter name keeps the m_ prefix of the property name, so the command text
            // must use @m_BuchungsId exactly.
            command.Parameters.Add(new SqlParameter("@m_BuchungsId", addKontenSachkonten.m_BuchungsId));
            // The year bounds are also passed as raw DateTime values next to the formatted
            // @Wirtschaftsjahr label. This gives the target typed start and end dates that do not
            // depend on culture.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
            // UktoKONTO, ABGESTIMMT, HERKUNFT and HerkunftText close the list. Because binding is
            // by name, their position after the year bounds does not matter to the command.
            command.Parameters.Add(new SqlParameter("@UktoKONTO", addKontenSachkonten.UktoKONTO));
            command.Parameters.Add(new SqlParameter("@ABGESTIMMT", addKontenSachkonten.ABGESTIMMT));
            command.Parameters.Add(new SqlParameter("@HERKUNFT", addKontenSachkonten.HERKUNFT));
            command.Parameters.Add(new SqlParameter("@HerkunftText", addKontenSachkonten.HerkunftText));
        }

        /// <summary>
        /// Binds one debtor balance row: account and description, the EbSaldo, JvkzSoll, JvkZHaben
        /// and EndSaldo figures, KontenArt, fourteen numbered Soll/Haben pairs and the booking
        /// circle, plus the shared values derived from faktoren. Its parameter set matches the
        /// creditor and ledger overloads name for name, so a change to one usually has to be made
        /// in all three.
        /// </summary>
        private void SetParams(SqlCommand command, AddSaldoDebitoren addSaldoDebitoren, Faktoren faktoren)
        {
            // Clearing the collection keeps one command reusable for every debtor row, as in the
            // booking-line overload.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addSaldoDebitoren.Mandant));
            // Produces the same culture-dependent label as in the booking-line overload, so
            // balance rows and booking lines from one run and machine get identical
            // @Wirtschaftsjahr text.
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addSaldoDebitoren.KONTO));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG", addSaldoDebitoren.BEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@EbSaldo", addSaldoDebitoren.EbSaldo));
            command.Parameters.Add(new SqlParameter("@JvkzSoll", addSaldoDebitoren.JvkzSoll));
            // JvkZHaben has a capital Z, unlike JvkzSoll. The parameter name copies that spelling,
            // so the command text must spell it the same way.
            command.Parameters.Add(new SqlParameter("@JvkZHaben", addSaldoDebitoren.JvkZHaben));
            command.Parameters.Add(new SqlParameter("@EndSaldo", addSaldoDebitoren.EndSaldo));
            command.Parameters.Add(new SqlParameter("@KontenArt", addSaldoDebitoren.KontenArt));
            // Fourteen pairs follow, numbered 01 to 14, and each number carries over unchanged
            // into both parameter names. Adding a fifteenth pair means adding two lines here and
            // two placeholders in the command text.
            command.Parameters.Add(new SqlParameter("@Soll01", addSaldoDebitoren.Soll01));
            command.Parameters.Add(new SqlParameter("@Haben01", addSaldoDebitoren.Haben01));
            command.Parameters.Add(new SqlParameter("@Soll02", addSaldoDebitoren.Soll02));
            command.Parameters.Add(new SqlParameter("@Haben02", addSaldoDebitoren.Haben02));
            command.Parameters.Add(new SqlParameter("@Soll03", addSaldoDebitoren.Soll03));
            command.Parameters.Add(new SqlParameter("@Haben03", addSaldoDebitoren.Haben03));
            command.Parameters.Add(new SqlParameter("@Soll04", addSaldoDebitoren.Soll04));
            command.Parameters.Add(new SqlParameter("@Haben04", addSaldoDebitoren.Haben04));
            command.Parameters.Add(new SqlParameter("@Soll05", addSaldoDebitoren.Soll05));
            command.Parameters.Add(new SqlParameter("@Haben05", addSaldoDebitoren.Haben05));
            command.Parameters.Add(new SqlParameter("@Soll06", addSaldoDebitoren.Soll06));
            command.Parameters.Add(new SqlParameter("@Haben06", addSaldoDebitoren.Haben06));
            command.Parameters.Add(new SqlParameter("@Soll07", addSaldoDebitoren.Soll07));
            command.Parameters.Add(new SqlParameter("@Haben07", addSaldoDebitoren.Haben07));
            command.Parameters.Add(new SqlParameter("@Soll08", addSaldoDebitoren.Soll08));
            command.Parameters.Add(new SqlParameter("@Haben08", addSaldoDebitoren.Haben08));
            command.Parameters.Add(new SqlParameter("@Soll09", addSaldoDebitoren.Soll09));
            command.Parameters.Add(new SqlParameter("@Haben09", addSaldoDebitoren.Haben09));
            command.Parameters.Add(new SqlParameter("@Soll10", addSaldoDebitoren.Soll10));
            command.Parameters.Add(new SqlParameter("@Haben10", addSaldoDebitoren.Haben10));
            command.Parameters.Add(new SqlParameter("@Soll11", addSaldoDebitoren.Soll11));
            command.Parameters.Add(new SqlParameter("@Haben11", addSaldoDebitoren.Haben11));
            command.Parameters.Add(new SqlParameter("@Soll12", addSaldoDebitoren.Soll12));
            command.Parameters.Add(new SqlParameter("@Haben12", addSaldoDebitoren.Haben12));
            command.Parameters.Add(new SqlParameter("@Soll13", addSaldoDebitoren.Soll13));
            command.Parameters.Add(new SqlParameter("@Haben13", addSaldoDebitoren.Haben13));
            command.Parameters.Add(new SqlParameter("@Soll14", addSaldoDebitoren.Soll14));
            command.Parameters.Add(new SqlParameter("@Haben14", addSaldoDebitoren.Haben14));
            // The year bounds and BUCHUNGSKREIS come after the pairs in this overload, but binding
            // by name means their position in the collection does not matter to the statement.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSKREIS", addSaldoDebitoren.BUCHUNGSKREIS));
        }

        /// <summary>
        /// Binds one creditor balance row. The method body is identical to the debtor overload
        /// except for the record type, so both can feed commands that share the same parameter
        /// names.
        /// </summary>
        private void SetParams(SqlCommand command, AddSaldoKreditoren addSaldoKreditoren, Faktoren faktoren)
        {
            // Clearing makes each call start from an empty collection, so the parameters describe
            // only the current creditor row.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addSaldoKreditoren.Mandant));
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // Each creditor row gets its own local timestamp at the moment of this call.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addSaldoKreditoren.KONTO));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG", addSaldoKreditoren.BEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@EbSaldo", addSaldoKreditoren.EbSaldo));
            command.Parameters.Add(new SqlParameter("@JvkzSoll", addSaldoKreditoren.JvkzSoll));
            command.Parameters.Add(new SqlParameter("@JvkZHaben", addSaldoKreditoren.JvkZHaben));
            command.Parameters.Add(new SqlParameter("@EndSaldo", addSaldoKreditoren.EndSaldo));
            command.Parameters.Add(new SqlParameter("@KontenArt", addSaldoKreditoren.KontenArt));
            // As in the debtor overload, there are fourteen Soll/Haben pairs, numbered 01 to 14
            // and passed through without any summing or checks. EndSaldo is taken from the record
            // and is not computed from these pairs here.
            command.Parameters.Add(new SqlParameter("@Soll01", addSaldoKreditoren.Soll01));
            command.Parameters.Add(new SqlParameter("@Haben01", addSaldoKreditoren.Haben01));
            command.Parameters.Add(new SqlParameter("@Soll02", addSaldoKreditoren.Soll02));
            command.Parameters.Add(new SqlParameter("@Haben02", addSaldoKreditoren.Haben02));
            command.Parameters.Add(new SqlParameter("@Soll03", addSaldoKreditoren.Soll03));
            command.Parameters.Add(new SqlParameter("@Haben03", addSaldoKreditoren.Haben03));
            command.Parameters.Add(new SqlParameter("@Soll04", addSaldoKreditoren.Soll04));
            command.Parameters.Add(new SqlParameter("@Haben04", addSaldoKreditoren.Haben04));
            command.Parameters.Add(new SqlParameter("@Soll05", addSaldoKreditoren.Soll05));
            command.Parameters.Add(new SqlParameter("@Haben05", addSaldoKreditoren.Haben05));
            command.Parameters.Add(new SqlParameter("@Soll06", addSaldoKreditoren.Soll06));
            command.Parameters.Add(new SqlParameter("@Haben06", addSaldoKreditoren.Haben06));
            command.Parameters.Add(new SqlParameter("@Soll07", addSaldoKreditoren.Soll07));
            command.Parameters.Add(new SqlParameter("@Haben07", addSaldoKreditoren.Haben07));
            command.Parameters.Add(new SqlParameter("@Soll08", addSaldoKreditoren.Soll08));
            command.Parameters.Add(new SqlParameter("@Haben08", addSaldoKreditoren.Haben08));
            command.Parameters.Add(new SqlParameter("@Soll09", addSaldoKreditoren.Soll09));
            command.Parameters.Add(new SqlParameter("@Haben09", addSaldoKreditoren.Haben09));
            command.Parameters.Add(new SqlParameter("@Soll10", addSaldoKreditoren.Soll10));
            command.Parameters.Add(new SqlParameter("@Haben10", addSaldoKreditoren.Haben10));
            command.Parameters.Add(new SqlParameter("@Soll11", addSaldoKreditoren.Soll11));
            command.Parameters.Add(new SqlParameter("@Haben11", addSaldoKreditoren.Haben11));
            command.Parameters.Add(new SqlParameter("@Soll12", addSaldoKreditoren.Soll12));
            command.Parameters.Add(new SqlParameter("@Haben12", addSaldoKreditoren.Haben12));
            command.Parameters.Add(new SqlParameter("@Soll13", addSaldoKreditoren.Soll13));
            command.Parameters.Add(new SqlParameter("@Haben13", addSaldoKreditoren.Haben13));
            command.Parameters.Add(new SqlParameter("@Soll14", addSaldoKreditoren.Soll14));
            command.Parameters.Add(new SqlParameter("@Haben14", addSaldoKreditoren.Haben14));
            // The typed start and end dates repeat the bounds already written into the
            // @Wirtschaftsjahr label above.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSKREIS", addSaldoKreditoren.BUCHUNGSKREIS));
        }

        /// <summary>
        /// Binds one ledger-account balance row with the same parameter names as the debtor and
        /// creditor overloads. This keeps balance rows for all three account groups in a single
        /// shape, while the booking lines for ledger accounts use the separate, much larger
        /// overload at the top.
        /// </summary>
        private void SetParams(SqlCommand command, AddSaldoSachkonten addSaldoSachkonten, Faktoren faktoren)
        {
            // Clearing the collection lets the caller reuse one command for every ledger balance
            // row.
            command.Parameters.Clear();
            command.Parameters.Add(new SqlParameter("@Mandant", addSaldoSachkonten.Mandant));
            command.Parameters.Add(new SqlParameter("@Wirtschaftsjahr", faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString()));
            // Each call takes a fresh local timestamp here too, so the values differ slightly from
            // row to row.
            command.Parameters.Add(new SqlParameter("@Exportdatum", DateTime.Now));
            command.Parameters.Add(new SqlParameter("@KONTO", addSaldoSachkonten.KONTO));
            command.Parameters.Add(new SqlParameter("@BEZEICHNUNG", addSaldoSachkonten.BEZEICHNUNG));
            command.Parameters.Add(new SqlParameter("@EbSaldo", addSaldoSachkonten.EbSaldo));
            command.Parameters.Add(new SqlParameter("@JvkzSoll", addSaldoSachkonten.JvkzSoll));
            command.Parameters.Add(new SqlParameter("@JvkZHaben", addSaldoSachkonten.JvkZHaben));
            command.Parameters.Add(new SqlParameter("@EndSaldo", addSaldoSachkonten.EndSaldo));
            command.Parameters.Add(new SqlParameter("@KontenArt", addSaldoSachkonten.KontenArt));
            // Fourteen Soll/Haben pairs again, 01 to 14, copied one to one from the record.
            command.Parameters.Add(new SqlParameter("@Soll01", addSaldoSachkonten.Soll01));
            command.Parameters.Add(new SqlParameter("@Haben01", addSaldoSachkonten.Haben01));
            command.Parameters.Add(new SqlParameter("@Soll02", addSaldoSachkonten.Soll02));
            command.Parameters.Add(new SqlParameter("@Haben02", addSaldoSachkonten.Haben02));
            command.Parameters.Add(new SqlParameter("@Soll03", addSaldoSachkonten.Soll03));
            command.Parameters.Add(new SqlParameter("@Haben03", addSaldoSachkonten.Haben03));
            command.Parameters.Add(new SqlParameter("@Soll04", addSaldoSachkonten.Soll04));
            command.Parameters.Add(new SqlParameter("@Haben04", addSaldoSachkonten.Haben04));
            command.Parameters.Add(new SqlParameter("@Soll05", addSaldoSachkonten.Soll05));
            command.Parameters.Add(new SqlParameter("@Haben05", addSaldoSachkonten.Haben05));
            command.Parameters.Add(new SqlParameter("@Soll06", addSaldoSachkonten.Soll06));
            command.Parameters.Add(new SqlParameter("@Haben06", addSaldoSachkonten.Haben06));
            command.Parameters.Add(new SqlParameter("@Soll07", addSaldoSachkonten.Soll07));
            command.Parameters.Add(new SqlParameter("@Haben07", addSaldoSachkonten.Haben07));
            command.Parameters.Add(new SqlParameter("@Soll08", addSaldoSachkonten.Soll08));
            command.Parameters.Add(new SqlParameter("@Haben08", addSaldoSachkonten.Haben08));
            command.Parameters.Add(new SqlParameter("@Soll09", addSaldoSachkonten.Soll09));
            command.Parameters.Add(new SqlParameter("@Haben09", addSaldoSachkonten.Haben09));
            command.Parameters.Add(new SqlParameter("@Soll10", addSaldoSachkonten.Soll10));
            command.Parameters.Add(new SqlParameter("@Haben10", addSaldoSachkonten.Haben10));
            command.Parameters.Add(new SqlParameter("@Soll11", addSaldoSachkonten.Soll11));
            command.Parameters.Add(new SqlParameter("@Haben11", addSaldoSachkonten.Haben11));
            command.Parameters.Add(new SqlParameter("@Soll12", addSaldoSachkonten.Soll12));
            command.Parameters.Add(new SqlParameter("@Haben12", addSaldoSachkonten.Haben12));
            command.Parameters.Add(new SqlParameter("@Soll13", addSaldoSachkonten.Soll13));
            command.Parameters.Add(new SqlParameter("@Haben13", addSaldoSachkonten.Haben13));
            command.Parameters.Add(new SqlParameter("@Soll14", addSaldoSachkonten.Soll14));
            command.Parameters.Add(new SqlParameter("@Haben14", addSaldoSachkonten.Haben14));
            // Both the typed bounds and BUCHUNGSKREIS close the list, in the same order as the
            // other two balance overloads.
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrAnfang", faktoren.JahrVon));
            command.Parameters.Add(new SqlParameter("@WirtschaftsjahrEnde", faktoren.JahrBis));
            command.Parameters.Add(new SqlParameter("@BUCHUNGSKREIS", addSaldoSachkonten.BUCHUNGSKREIS));
        }
    }
}
