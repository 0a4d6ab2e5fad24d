/*
 * Turns one open item, held entirely as strings, into a delimited text line, and supplies the
 * matching header line. Both methods take the delimiter from the passed Faktoren and lay out the
 * same 47 columns in the same order. Values are written as they were set, with no formatting done
 * here, so dates and amounts appear exactly as the caller stored them. A caller would normally
 * write HeaderOPListe once, followed by one StringAusgabe line per item.
 */
using Addison.Connect.AFibu;
using System;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One open item row, already held as preformatted strings; on output the text fields are
    /// enclosed in quotes.
    /// </summary>
    public class IndvADD2513575_Choice_OffenePosten
    {
        /// <summary>
        /// Mandant, Konto, the dates and the amounts are written without quotes, so any delimiter
        /// character inside them would shift all later columns.
        /// </summary>
        public string Mandant { get; set; }
        public string Konto { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Belegdatum { get; set; }
        public string BelegNr1 { get; set; }
        public string BelegNr2 { get; set; }
        public string Fälligkeit { get; set; }
        public string Ggkto { get; set; }
        /// <summary>
        /// Betrag and Restbetrag are stored as preformatted text. For example, "1234,50" would
        /// split into two columns when the delimiter is a comma.
        /// </summary>
        public string Betrag { get; set; }
        public string Restbetrag { get; set; }
        public string Text { get; set; }
        public string Kost1 { get; set; }
        public string Kost2 { get; set; }
        public string Mahnstufe { get; set; }
        public string Mahndatum1 { get; set; }
        public string Mahndatum2 { get; set; }
        public string Mahndatum3 { get; set; }
        public string Mahnstatus { get; set; }
        public string Mahnsperre { get; set; }
        public string Steuerart { get; set; }
        /// <summary>
        /// Steuer is exported under the header "Steuerprozent".
        /// </summary>
        public string Steuer { get; set; }
        /// <summary>
        /// WID is exported under the header "Währungs-ID".
        /// </summary>
        public string WID { get; set; }
        public string Kurs { get; set; }
        public string Zahlstatus { get; set; }
        public string Zahlungsart { get; set; }
        public string Vermerk { get; set; }
        public string BuchID { get; set; }
        public string FF1 { get; set; }
        public string FF2 { get; set; }
        public string FF3 { get; set; }
        public string FF4 { get; set; }
        public string FF5 { get; set; }
        public string FF6 { get; set; }
        public string FF7 { get; set; }
        public string FF8 { get; set; }
        public string FF9 { get; set; }
        public string FF10 { get; set; }
        public string FF11 { get; set; }
        public string FF12 { get; set; }
        public string FF13 { get; set; }
        public string FF14 { get; set; }
        public string FF15 { get; set; }
        public string Ausgleichsdatum { get; set; }
        /// <summary>
        /// Exported under the header "Höchstes Belegdatum", after Ausgleichsdatum.
        /// </summary>
        public string HighestBelegdatumausgleich { get; set; }
        public string BuchDatum { get; set; }
        public DateTime Exportdatum { get; set; }

        /// <summary>
        /// KontenBereich is the second to last column, directly before OPID.
        /// </summary>
        public string KontenBereich { get; set; }
        public string OPID { get; set; }
        /// <summary>
        /// Column order must match StringAusgabe. Like the data line, this header has no delimiter
        /// after "OP-ID", so both have the same number of columns.
        /// </summary>
        public string HeaderOPListe(Faktoren faktoren)
        {
            // The delimiter is a string and is inserted verbatim, so a separator of several
            // characters also works.
            string del = faktoren.Delimiter;
            string ergebnis = "";

            ergebnis += "Mandant" + del;
            ergebnis += "Konto" + del;
            ergebnis += "Kurzbezeichnung" + del;
            ergebnis += "Belegdatum" + del;
            ergebnis += "BelegNr.1" + del;
            ergebnis += "BelegNr.2" + del;
            ergebnis += "Fälligkeit" + del;
            ergebnis += "Gegenkonto" + del;
            ergebnis += "Betrag" + del;
            ergebnis += "Restbetrag" + del;
            ergebnis += "Buchungstext" + del;
            ergebnis += "Kost1" + del;
            ergebnis += "Kost2" + del;
            ergebnis += "Mahnstufe" + del;
            ergebnis += "Mahndatum 1" + del;
            ergebnis += "Mahndatum 2" + del;
            ergebnis += "Mahndatum 3" + del;
            ergebnis += "Mahnstatus" + del;
            ergebnis += "Mahnsperre" + del;
            ergebnis += "Steuerart" + del;
            ergebnis += "Steuerprozent" + del;
            ergebnis += "Währungs-ID" + del;
            ergebnis += "Kurs" + del;
            ergebnis += "Zahlstatus" + del;
            ergebnis += "Zahlungsart" + del;
            ergebnis += "OP-Vermerk" + del;
            ergebnis += "Buchungs-ID" + del;
            ergebnis += "Buchungsdatum" + del;
            // The fifteen free field headers match FF1 to FF15 in the data line.
            ergebnis += "Freies Feld 1" + del;
            ergebnis += "Freies Feld 2" + del;
            ergebnis += "Freies Feld 3" + del;
            ergebnis += "Freies Feld 4" + del;
            ergebnis += "Freies Feld 5" + del;
            ergebnis += "Freies Feld 6" + del;
            ergebnis += "Freies Feld 7" + del;
            ergebnis += "Freies Feld 8" + del;
            ergebnis += "Freies Feld 9" + del;
            ergebnis += "Freies Feld 10" + del;
            ergebnis += "Freies Feld 11" + del;
            ergebnis += "Freies Feld 12" + del;
            ergebnis += "Freies Feld 13" + del;
            ergebnis += "Freies Feld 14" + del;
            ergebnis += "Freies Feld 15" + del;
            ergebnis += "Ausgleichsdatum" + del;
            ergebnis += "Höchstes Belegdatum" + del;
            ergebnis += "Konten Bereich" + del;
            ergebnis += "OP-ID";

            return ergebnis;
        }

        /// <summary>
        /// Null properties concatenate as empty text, so an unset unquoted field leaves an empty
        /// column and an unset quoted field becomes a pair of quotes. The returned line carries no
        /// line break.
        /// </summary>
        public string StringAusgabe(Faktoren faktoren)
        {
            string ergebnis = "";

            string del = faktoren.Delimiter;

            // Text fields are enclosed in quotes, so a delimiter inside them such as in Text or
            // Kurzbezeichnung stays in its column; a quote character inside the document numbers
            // or Text is doubled, in the other text fields it is not escaped.
            ergebnis += Mandant + del;
            ergebnis += Konto + del;
            ergebnis += "\"" + Kurzbezeichnung + "\"" + del;
            ergebnis += Belegdatum + del;
            // The null coalescing is needed because Replace on a null string would throw. The free
            // fields skip Replace, so they need no such guard.
            ergebnis += "\"" + (BelegNr1 ?? "").Replace("\"", "\"\"") + "\"" + del;
            ergebnis += "\"" + (BelegNr2 ?? "").Replace("\"", "\"\"") + "\"" + del;
            ergebnis += Fälligkeit + del;
            ergebnis += Ggkto + del;
            ergebnis += Betrag + del;
            ergebnis += Restbetrag + del;
            ergebnis += "\"" + (Text ?? "").Replace("\"", "\"\"") + "\"" + del;
            ergebnis += Kost1 + del;
            ergebnis += Kost2 + del;
            ergebnis += Mahnstufe + del;
            ergebnis += Mahndatum1 + del;
            ergebnis += Mahndatum2 + del;
            ergebnis += Mahndatum3 + del;
            ergebnis += Mahnstatus + del;
            ergebnis += Mahnsperre + del;
            ergebnis += Steuerart + del;
            ergebnis += Steuer + del;
            ergebnis += WID + del;
            ergebnis += Kurs + del;
            ergebnis += Zahlstatus + del;
            ergebnis += Zahlungsart + del;
            ergebnis += "\"" + Vermerk + "\"" + del;
            ergebnis += BuchID + del;
            // Posting date comes after the booking ID and before the free fields, in line with the
            // header.
            ergebnis += BuchDatum + del;
            // The free fields are quoted but their content is not escaped, so a quote inside FF1
            // to FF15 ends the quoted field early.
            ergebnis += "\"" + FF1 + "\"" + del;
            ergebnis += "\"" + FF2 + "\"" + del;
            ergebnis += "\"" + FF3 + "\"" + del;
            ergebnis += "\"" + FF4 + "\"" + del;
            ergebnis += "\"" + FF5 + "\"" + del;
            ergebnis += "\"" + FF6 + "\"" + del;
            ergebnis += "\"" + FF7 + "\"" + del;
            ergebnis += "\"" + FF8 + "\"" + del;
            ergebnis += "\"" + FF9 + "\"" + del;
            ergebnis += "\"" + FF10 + "\"" + del;
            ergebnis += "\"" + FF11 + "\"" + del;
            ergebnis += "\"" + FF12 + "\"" + del;
            ergebnis += "\"" + FF13 + "\"" + del;
            ergebnis += "\"" + FF14 + "\"" + del;
            ergebnis += "\"" + FF15 + "\"" + del;
            ergebnis += Ausgleichsdatum + del;
            ergebnis += HighestBelegdatumausgleich + del;
            ergebnis += KontenBereich + del;
            // OPID closes the line without a trailing delimiter, matching the header's last column
            // "OP-ID".
            ergebnis += OPID;

            return ergebnis;
        }
    }
}
