/*
 * Loads the chart-of-accounts parameter table from skr.ini into ParameterImport.ListeKontenrahmen,
 * then reads it and builds the lookup tables an account conversion uses. Kontenrahmenimport must
 * run first, because Get_Skr_Alt, Get_Skr_Neu, the SkrLaenge lookup, both Get_Multiplikator
 * methods and the fallback of Get_Skipkonten index that list by a row number derived from the SKR
 * code. Get_Skipkonten, Get_KrUmleitung, Get_Controlling_Umleitung and Get_SSL each fill a
 * dictionary held by the instance. SkipKonto_Check and the four Konverter_Konto methods then read
 * dictSkipkonten and dictKrUmleitung, log outcomes into static Kontencheck lists shared by every
 * instance, and record unmatched accounts in dictKrUmleitungFehlende.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using System.Text.Json;


namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Holds one row of the chart-of-accounts parameter table. Instances built by Get_Skr_Alt and
    /// Get_Skr_Neu hold values already scaled to a configured account length. The same class also
    /// owns the skip, redirection, cost-centre and tax-key lookups that the conversion uses.
    /// </summary>
    public class Kontenrahmen
    {
        #region Variablen

        /// <summary>
        /// Column 0 of skr.ini, kept as text with its quotes removed. Get_Skr_Alt and Get_Skr_Neu
        /// copy it unchanged, so a filled instance carries the label of the row it was taken from,
        /// not the int code passed to those methods.
        /// </summary>
        public string Skr { get; set; }
        /// <summary>
        /// SachktoVon and SachktoBis, like the Debitor and Kreditor pairs below, are stored as read
        /// from skr.ini. They change only when Get_Skr_Alt or Get_Skr_Neu multiply them by a length
        /// factor. A row taken straight from ListeKontenrahmen therefore holds unscaled numbers,
        /// while an instance filled by those methods holds scaled ones. Comparing one with the
        /// other mixes two scales.
        /// </summary>
        public long SachktoVon { get; set; }
        public long SachktoBis { get; set; }
        /// <summary>
        /// The Debitor and Kreditor bounds and the DifferenzenDebitorenkonto and
        /// DifferenzenKreditorenkonto fields are the only six values that Get_Skr_Alt and
        /// Get_Skr_Neu multiply by the personal-account factor. Every other numeric field uses the
        /// general-ledger factor.
        /// </summary>
        public long DebitorVon { get; set; }
        public long DebitorBis { get; set; }
        public long KreditorVon { get; set; }
        public long KreditorBis { get; set; }
        /// <summary>
        /// FordLL0 to FordLL5 and VerbLL0 to VerbLL5 come from columns 7 to 18. Besides being
        /// scaled in Get_Skr_Alt and Get_Skr_Neu, all twelve become skip keys in the fallback of
        /// Get_Skipkonten whenever no dtb_skipkonten.csv is found, whatever the AufbereitungsArt.
        /// </summary>
        public long FordLL0 { get; set; }
        public long FordLL1 { get; set; }
        public long FordLL2 { get; set; }
        public long FordLL3 { get; set; }
        public long FordLL4 { get; set; }
        public long FordLL5 { get; set; }
        public long VerbLL0 { get; set; }
        public long VerbLL1 { get; set; }
        public long VerbLL2 { get; set; }
        public long VerbLL3 { get; set; }
        public long VerbLL4 { get; set; }
        public long VerbLL5 { get; set; }
        /// <summary>
        /// SvSachkonten, SvDebitoren and SvKreditoren come from columns 19 to 21. None of them is
        /// added to dictSkipkonten by the fallback of Get_Skipkonten, unlike the AltSv fields
        /// further down.
        /// </summary>
        public long SvSachkonten { get; set; }
        public long SvDebitoren { get; set; }
        public long SvKreditoren { get; set; }
        /// <summary>
        /// Verrechnungskonto and the three Differenzen fields occupy columns 22 to 25.
        /// Verrechnungskonto and DifferenzenSachkonto take the general-ledger factor, and the other
        /// two take the personal factor.
        /// </summary>
        public long Verrechnungskonto { get; set; }
        public long DifferenzenSachkonto { get; set; }
        public long DifferenzenDebitorenkonto { get; set; }
        public long DifferenzenKreditorenkonto { get; set; }
        /// <summary>
        /// AltSvSachkonten1 to AltSvSachkonten8 and the four AltSv debtor and creditor fields come
        /// from columns 26 to 37. The fallback of Get_Skipkonten adds them as skip keys only when
        /// AufbereitungsArt is 1. For any other value they are still scaled and copied by
        /// Get_Skr_Alt and Get_Skr_Neu, but that fallback does not add them to dictSkipkonten.
        /// </summary>
        public long AltSvSachkonten1 { get; set; }
        public long AltSvSachkonten2 { get; set; }
        public long AltSvSachkonten3 { get; set; }
        public long AltSvSachkonten4 { get; set; }
        public long AltSvSachkonten5 { get; set; }
        public long AltSvSachkonten6 { get; set; }
        public long AltSvSachkonten7 { get; set; }
        public long AltSvSachkonten8 { get; set; }
        public long AltSvDebitoren { get; set; }
        public long AltSvDebitoren2 { get; set; }
        public long AltSvKreditoren { get; set; }
        public long AltSvKreditoren2 { get; set; }
        /// <summary>
        /// OpDebitoren, OpKreditoren and OpSachkonten come from columns 38 to 40. They are copied
        /// and scaled but never turned into skip keys or redirections in this class.
        /// </summary>
        public long OpDebitoren { get; set; }
        public long OpKreditoren { get; set; }
        public long OpSachkonten { get; set; }
        /// <summary>
        /// Parsed with Convert.ToInt32 and copied unchanged by Get_Skr_Alt and Get_Skr_Neu. No
        /// method in this class multiplies or compares it.
        /// </summary>
        public int SiWertLaengeSachkonten { get; set; }
        /// <summary>
        /// SkrLaenge4 to SkrLaenge15 hold one int per general-ledger length from 4 to 15. Only the
        /// static SkrLaenge lookup reads them, and it takes the field whose suffix equals the
        /// target length, so SkrLaenge9 answers for length 9.
        /// </summary>
        public int SkrLaenge4 { get; set; }
        public int SkrLaenge5 { get; set; }
        public int SkrLaenge6 { get; set; }
        public int SkrLaenge7 { get; set; }
        public int SkrLaenge8 { get; set; }
        public int SkrLaenge9 { get; set; }
        public int SkrLaenge10 { get; set; }
        public int SkrLaenge11 { get; set; }
        public int SkrLaenge12 { get; set; }
        public int SkrLaenge13 { get; set; }
        public int SkrLaenge14 { get; set; }
        public int SkrLaenge15 { get; set; }
        /// <summary>
        /// Faktor1 to Faktor12 are picked by position, and the position means different things per
        /// caller. Get_Skr_Alt, Get_Skr_Neu and Get_Skipkonten pick FaktorN for general-ledger
        /// length N+3, and the first two pick it for personal length N+4. The two Get_Multiplikator
        /// methods pick FaktorN for a length difference of N-1. For example, Faktor3 serves
        /// general-ledger length 6, personal length 7 and a difference of 2.
        /// </summary>
        public long Faktor1 { get; set; }
        public long Faktor2 { get; set; }
        public long Faktor3 { get; set; }
        public long Faktor4 { get; set; }
        public long Faktor5 { get; set; }
        public long Faktor6 { get; set; }
        public long Faktor7 { get; set; }
        public long Faktor8 { get; set; }
        public long Faktor9 { get; set; }
        public long Faktor10 { get; set; }
        public long Faktor11 { get; set; }
        public long Faktor12 { get; set; }
        #endregion

        #region Kontenrahmenimport
        /// <summary>
        /// Reads skr.ini from PathImport and appends one Kontenrahmen per data row to
        /// parameterImport.ListeKontenrahmen. Every lookup below reads that list by position (0 for
        /// "Frei", 1 for 3, and so on up to 13 for 586). The file's row order must therefore follow
        /// that sequence. A row that fails to convert is reported and left out, which shifts every
        /// later row down by one index.
        /// </summary>
        public void Kontenrahmenimport(ParameterImport parameterImport,
                                       string PathImport)
        {
            // Declared once and reassigned for every row. The successful quoted parse sets it back
            // to null after disposing it, and the fallback parse creates its own reader from the
            // same line text.
            StringReader tr;
            string file = "skr.ini";
            // Rows are appended to ListeKontenrahmen without clearing it first. A second call
            // therefore leaves two copies of each row, and the fixed indices 0 to 13 used by every
            // lookup still point at the first copy.
            List<string> rows = new List<string>();
            try
            {
                // Encoding.Default is the system ANSI code page, so the file must not be saved as
                // UTF-8 if it holds umlauts. A missing file or folder is caught by the outer
                // handler and leaves the list unchanged.
                rows = File.ReadAllLines(Path.Combine(PathImport, file), Encoding.Default).ToList();

                // Starts at 1 because row 0 is a header. An empty row yields no fields, so
                // indexing Werte throws below and the row is reported and skipped.
                for (int RowX = 1; RowX < rows.Count; RowX++)
                {
                    // A new row object is a full Kontenrahmen, so it also gets its own empty
                    // dictionaries and instance lists. Only its properties are filled here, and it
                    // is discarded when any column fails.
                    Kontenrahmen kontenrahmen = new Kontenrahmen();

                    // Assigned in both the try and the catch below. If the unquoted fallback parse
                    // also throws, that exception leaves the catch, escapes the row loop and
                    // reaches the outer catch, which ends the import for all remaining rows.
                    string[] Werte;
                    // The line is parsed with quote handling first. If the quotes are unbalanced,
                    // the line is parsed again as plain semicolon text. The stray quotes left in
                    // that case are stripped from each field below.
                    try
                    {
                        // The parser reads from a StringReader over this one line only, so a
                        // quoted field cannot continue onto the next line of the file. Each row is
                        // parsed on its own.
                        tr = new StringReader(rows[RowX]);
                        TextFieldParser parser = new TextFieldParser(tr)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };
                        // ReadFields splits on semicolons. With HasFieldsEnclosedInQuotes true, a
                        // semicolon inside double quotes stays part of its field. A quote that
                        // cannot be closed makes ReadFields throw, which sends the same line to
                        // the catch for a second attempt.
                        Werte = parser.ReadFields();
                        parser.Dispose();
                        tr.Dispose();
                        tr = null;
                    }
                    catch (System.Exception)
                    {
                        // Second attempt with quote handling off. Quotes are now ordinary
                        // characters, so a semicolon inside quotes splits the field. The Replace
                        // calls below remove the quote characters that remain in each field.
                        tr = new StringReader(rows[RowX]);
                        TextFieldParser parser = new TextFieldParser(tr)
                        {
                            Delimiters = new string[] { ";" },
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };
                        Werte = parser.ReadFields();
                        parser.Dispose();
                        tr.Dispose();
                    }

                    try
                    {
                        // Skr is the only column kept as text. It cannot make the row fail unless
                        // the line produced no fields at all, because then Werte itself is null.
                        kontenrahmen.Skr = Werte[0].Replace("\"", string.Empty);
                        // Convert.ToInt64 uses the current culture. An empty or non-numeric field
                        // throws, and the whole row is dropped after the message box.
                        kontenrahmen.SachktoVon = Convert.ToInt64(Werte[1].Replace("\"", string.Empty));
                        // Every numeric column follows the same pattern: quotes are stripped, then
                        // the text is passed to Convert.ToInt64. Leading and trailing spaces and a
                        // leading sign are accepted. A thousands separator, a decimal point or a
                        // value beyond the long range throws, and the row is dropped.
                        kontenrahmen.SachktoBis = Convert.ToInt64(Werte[2].Replace("\"", string.Empty));
                        kontenrahmen.DebitorVon = Convert.ToInt64(Werte[3].Replace("\"", string.Empty));
                        kontenrahmen.DebitorBis = Convert.ToInt64(Werte[4].Replace("\"", string.Empty));
                        kontenrahmen.KreditorVon = Convert.ToInt64(Werte[5].Replace("\"", string.Empty));
                        kontenrahmen.KreditorBis = Convert.ToInt64(Werte[6].Replace("\"", string.Empty));
                        kontenrahmen.FordLL0 = Convert.ToInt64(Werte[7].Replace("\"", string.Empty));
                        kontenrahmen.FordLL1 = Convert.ToInt64(Werte[8].Replace("\"", string.Empty));
                        kontenrahmen.FordLL2 = Convert.ToInt64(Werte[9].Replace("\"", string.Empty));
                        kontenrahmen.FordLL3 = Convert.ToInt64(Werte[10].Replace("\"", string.Empty));
                        kontenrahmen.FordLL4 = Convert.ToInt64(Werte[11].Replace("\"", string.Empty));
                        kontenrahmen.FordLL5 = Convert.ToInt64(Werte[12].Replace("\"", string.Empty));
                        kontenrahmen.VerbLL0 = Convert.ToInt64(Werte[13].Replace("\"", string.Empty));
                        kontenrahmen.VerbLL1 = Convert.ToInt64(Werte[14].Replace("\"", string.Empty));
                        kontenrahmen.VerbLL2 = Convert.ToInt64(Werte[15].Replace("\"", string.Empty));
                        kontenrahmen.VerbLL3 = Convert.ToInt64(Werte[16].Replace("\"", string.Empty));
                        kontenrahmen.VerbLL4 = Convert.ToInt64(Werte[17].Replace("\"", string.Empty));
                        kontenrahmen.VerbLL5 = Convert.ToInt64(Werte[18].Replace("\"", string.Empty));
                        kontenrahmen.SvSachkonten = Convert.ToInt64(Werte[19].Replace("\"", string.Empty));
                        kontenrahmen.SvDebitoren = Convert.ToInt64(Werte[20].Replace("\"", string.Empty));
                        kontenrahmen.SvKreditoren = Convert.ToInt64(Werte[21].Replace("\"", string.Empty));
                        kontenrahmen.Verrechnungskonto = Convert.ToInt64(Werte[22].Replace("\"", string.Empty));
                        kontenrahmen.DifferenzenSachkonto = Convert.ToInt64(Werte[23].Replace("\"", string.Empty));
                        kontenrahmen.DifferenzenDebitorenkonto = Convert.ToInt64(Werte[24].Replace("\"", string.Empty));
                        kontenrahmen.DifferenzenKreditorenkonto = Convert.ToInt64(Werte[25].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten1 = Convert.ToInt64(Werte[26].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten2 = Convert.ToInt64(Werte[27].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten3 = Convert.ToInt64(Werte[28].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten4 = Convert.ToInt64(Werte[29].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten5 = Convert.ToInt64(Werte[30].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten6 = Convert.ToInt64(Werte[31].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten7 = Convert.ToInt64(Werte[32].Replace("\"", string.Empty));
                        kontenrahmen.AltSvSachkonten8 = Convert.ToInt64(Werte[33].Replace("\"", string.Empty));
                        kontenrahmen.AltSvDebitoren = Convert.ToInt64(Werte[34].Replace("\"", string.Empty));
                        kontenrahmen.AltSvDebitoren2 = Convert.ToInt64(Werte[35].Replace("\"", string.Empty));
                        kontenrahmen.AltSvKreditoren = Convert.ToInt64(Werte[36].Replace("\"", string.Empty));
                        kontenrahmen.AltSvKreditoren2 = Convert.ToInt64(Werte[37].Replace("\"", string.Empty));
                        kontenrahmen.OpDebitoren = Convert.ToInt64(Werte[38].Replace("\"", string.Empty));
                        kontenrahmen.OpKreditoren = Convert.ToInt64(Werte[39].Replace("\"", string.Empty));
                        kontenrahmen.OpSachkonten = Convert.ToInt64(Werte[40].Replace("\"", string.Empty));
                        // Column 41 holds SiWertLaengeSachkonten. From column 42 on, the columns
                        // alternate between SkrLaenge and Faktor, from SkrLaenge4/Faktor1 up to
                        // SkrLaenge15/Faktor12. A row needs all 66 columns, 0 to 65.
                        kontenrahmen.SiWertLaengeSachkonten = Convert.ToInt32(Werte[41].Replace("\"", string.Empty));
                        // The length columns use Convert.ToInt32, so a value above int.MaxValue
                        // fails here, while the Faktor columns next to them accept the full long
                        // range.
                        kontenrahmen.SkrLaenge4 = Convert.ToInt32(Werte[42].Replace("\"", string.Empty));
                        kontenrahmen.Faktor1 = Convert.ToInt64(Werte[43].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge5 = Convert.ToInt32(Werte[44].Replace("\"", string.Empty));
                        kontenrahmen.Faktor2 = Convert.ToInt64(Werte[45].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge6 = Convert.ToInt32(Werte[46].Replace("\"", string.Empty));
                        kontenrahmen.Faktor3 = Convert.ToInt64(Werte[47].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge7 = Convert.ToInt32(Werte[48].Replace("\"", string.Empty));
                        kontenrahmen.Faktor4 = Convert.ToInt64(Werte[49].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge8 = Convert.ToInt32(Werte[50].Replace("\"", string.Empty));
                        kontenrahmen.Faktor5 = Convert.ToInt64(Werte[51].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge9 = Convert.ToInt32(Werte[52].Replace("\"", string.Empty));
                        kontenrahmen.Faktor6 = Convert.ToInt64(Werte[53].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge10 = Convert.ToInt32(Werte[54].Replace("\"", string.Empty));
                        kontenrahmen.Faktor7 = Convert.ToInt64(Werte[55].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge11 = Convert.ToInt32(Werte[56].Replace("\"", string.Empty));
                        kontenrahmen.Faktor8 = Convert.ToInt64(Werte[57].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge12 = Convert.ToInt32(Werte[58].Replace("\"", string.Empty));
                        kontenrahmen.Faktor9 = Convert.ToInt64(Werte[59].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge13 = Convert.ToInt32(Werte[60].Replace("\"", string.Empty));
                        kontenrahmen.Faktor10 = Convert.ToInt64(Werte[61].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge14 = Convert.ToInt32(Werte[62].Replace("\"", string.Empty));
                        kontenrahmen.Faktor11 = Convert.ToInt64(Werte[63].Replace("\"", string.Empty));
                        kontenrahmen.SkrLaenge15 = Convert.ToInt32(Werte[64].Replace("\"", string.Empty));
                        // Column 65 is the last one read. Any columns after it are ignored, so a
                        // longer row still loads, while a shorter row throws
                        // IndexOutOfRangeException at its first missing index.
                        kontenrahmen.Faktor12 = Convert.ToInt64(Werte[65].Replace("\"", string.Empty));

                        // Added only when every column converted, so the list never holds a
                        // half-filled row.
                        parameterImport.ListeKontenrahmen.Add(kontenrahmen);
                    }
                    catch (System.Exception ex)
                    {
                        // The loop resumes with the next row after the user closes the box. A file
                        // with many bad rows shows one modal box per row before the import
                        // finishes.
                        MessageBox.Show(ex.Message, "Klasse Kontenrahmen");
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Reached when skr.ini cannot be read or when the unquoted fallback parse throws.
                // Rows added before that point stay in ListeKontenrahmen.
                MessageBox.Show(ex.Message, "Import Kontenrahmen");
            }
        }
        #endregion

        #region SearchSkr
        /// <summary>
        /// Maps the SKR text to its row index in ListeKontenrahmen. An unknown text returns the
        /// RowX passed in unchanged, so the caller's value acts as the fallback.
        /// </summary>
        public int SearchSkr(int RowX, string Skr)
        {
            // Comparisons are exact and case-sensitive, so "frei", " 3" or "03" match nothing. For
            // example, SearchSkr(5, "4") returns 2, and SearchSkr(5, "99") returns 5.
            if (Skr == "Frei")
                RowX = 0;
            else if (Skr == "3")
                RowX = 1;
            else if (Skr == "4")
                RowX = 2;
            else if (Skr == "13")
                RowX = 3;
            else if (Skr == "42")
                RowX = 4;
            else if (Skr == "45")
                RowX = 5;
            else if (Skr == "49")
                RowX = 6;
            else if (Skr == "51")
                RowX = 7;
            else if (Skr == "520")
                RowX = 8;
            else if (Skr == "521")
                RowX = 9;
            else if (Skr == "580")
                RowX = 10;
            else if (Skr == "581")
                RowX = 11;
            else if (Skr == "585")
                RowX = 12;
            else if (Skr == "586")
                RowX = 13;

            return RowX;
        }
        #endregion

        #region SkipKonto_Check
        /// <summary>
        /// Exact string match against the keys built by Get_Skipkonten. "01200" and "1200" are
        /// different keys.
        /// </summary>
        public bool SkipKonto_Check(string KontoAlt)
        {
            // ContainsKey on a SortedDictionary throws ArgumentNullException for a null key, so a
            // null KontoAlt throws here instead of returning false. An empty string is an ordinary
            // key. It matches only if the skip file had a line whose first column was empty.
            bool Skip = false;
            if (dictSkipkonten.ContainsKey(KontoAlt))
                Skip = true;

            return Skip;
        }
        #endregion

        #region Konverter_Konto
        /// <summary>
        /// Returns the account to write for a general-ledger account and logs the redirection
        /// outcome to list_Umleitung_Konvertierung_Sachkonten. When KrWechsel is false, the account
        /// comes back unchanged and nothing is logged. A null KontoAlt makes the SortedDictionary
        /// lookup throw.
        /// </summary>
        public string Konverter_Konto_Sachkonten(string KontoAlt, bool KrWechsel)
        {
            // Starts as the input, so both the early return and a missing redirection hand back
            // the account text unchanged.
            string KontoNeu = KontoAlt;
            string KontoUmgeleitet = string.Empty;

            // Returning here skips the lookup, the log and dictKrUmleitungFehlende. A null
            // KontoAlt only throws when KrWechsel is true.
            if (!KrWechsel)
                return KontoNeu;

            // An account without a redirection keeps its old number. It is recorded once in
            // dictKrUmleitungFehlende. Empty accounts are left out, and a repeated miss does not
            // throw.
            if (dictKrUmleitung.ContainsKey(KontoAlt))
            {
                // The value is whatever Get_KrUmleitung stored. It is already scaled by a power of
                // ten for a built-in table and taken verbatim for an individual file.
                KontoNeu = dictKrUmleitung[KontoAlt];
                KontoUmgeleitet = KontoNeu;
            }
            else if (!dictKrUmleitungFehlende.ContainsKey(KontoAlt) && !string.IsNullOrEmpty(KontoAlt))
                dictKrUmleitungFehlende.Add(KontoAlt, string.Empty);

            // A Kontencheck is created on every call but added only by one of the branches below.
            // A normal redirection to a different, non-zero account leaves no entry in the log.
            Kontencheck kontencheck = new Kontencheck();
            double Zahl;
            // double.TryParse follows the current culture, so values such as "1,5" or "1e3" count
            // as numeric here.
            bool IstNumerisch = double.TryParse(KontoAlt, out Zahl);

            // True only when the table redirects the account to itself. Such an entry is flagged
            // for checking.
            if (KontoUmgeleitet == KontoAlt)
            {
                // Checked first, so an account redirected to itself is logged as "nicht
                // umgeleitet" even when both sides are "0". For KontoAlt "0" mapped to "0", the
                // "Kein Konto" branch is never reached.
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = KontoNeu;
                kontencheck.Ergebnis = "nicht umgeleitet";
                kontencheck.Kriterium = "prüfen";
                list_Umleitung_Konvertierung_Sachkonten.Add(kontencheck);
            }
            else if (string.IsNullOrEmpty(KontoUmgeleitet))
            {
                // This branch is a lookup miss, because Get_KrUmleitung never stores an empty
                // target. Traced without a redirection: "AB12" fails double.TryParse and is logged
                // as alphanumerisch, "01200" parses and starts with 0 and gives führende Null, and
                // "1200" gives leer. In every case the method returns the input itself.
                if (!IstNumerisch)
                {
                    // An empty KontoAlt also lands here, since double.TryParse fails on it. It is
                    // logged as alphanumerisch even though the step above keeps it out of
                    // dictKrUmleitungFehlende.
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = string.Empty;
                    kontencheck.Ergebnis = "alphanumerisch";
                    kontencheck.Kriterium = "abgelehnt";
                    list_Umleitung_Konvertierung_Sachkonten.Add(kontencheck);
                }
                else if (KontoAlt.StartsWith("0"))
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "führende Null";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Sachkonten.Add(kontencheck);
                }
                else
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "leer";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Sachkonten.Add(kontencheck);
                }
            }
            else if (KontoUmgeleitet == "0")
            {
                // Reached when the table maps an account other than "0" to "0". The caller still
                // receives "0" as the new account. Only this log entry marks it as abgelehnt.
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = "0";
                kontencheck.Ergebnis = "Kein Konto";
                kontencheck.Kriterium = "abgelehnt";
                list_Umleitung_Konvertierung_Sachkonten.Add(kontencheck);
            }

            return KontoNeu;
        }

        /// <summary>
        /// Same flow as Konverter_Konto_Sachkonten, but it logs to
        /// list_Umleitung_Konvertierung_Personenkonten. It also logs a redirect target that is not
        /// a whole number.
        /// </summary>
        public string Konverter_Konto_Personenkonten(string KontoAlt, bool KrWechsel)
        {
            // Apart from its target list and the extra check on the redirect target, each step
            // matches Konverter_Konto_Sachkonten, so the traces given there hold here too.
            string KontoNeu = KontoAlt;
            string KontoUmgeleitet = string.Empty;

            if (!KrWechsel)
                return KontoNeu;

            if (dictKrUmleitung.ContainsKey(KontoAlt))
            {
                KontoNeu = dictKrUmleitung[KontoAlt];
                KontoUmgeleitet = KontoNeu;
            }
            else if (!dictKrUmleitungFehlende.ContainsKey(KontoAlt) && !string.IsNullOrEmpty(KontoAlt))
                dictKrUmleitungFehlende.Add(KontoAlt, string.Empty);

            Kontencheck kontencheck = new Kontencheck();
            double Zahl;
            bool IstNumerisch = double.TryParse(KontoAlt, out Zahl);

            if (KontoUmgeleitet == KontoAlt)
            {
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = KontoNeu;
                kontencheck.Ergebnis = "nicht umgeleitet";
                kontencheck.Kriterium = "prüfen";
                list_Umleitung_Konvertierung_Personenkonten.Add(kontencheck);
            }
            else if (string.IsNullOrEmpty(KontoUmgeleitet))
            {
                if (!IstNumerisch)
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = string.Empty;
                    kontencheck.Ergebnis = "alphanumerisch";
                    kontencheck.Kriterium = "abgelehnt";
                    list_Umleitung_Konvertierung_Personenkonten.Add(kontencheck);
                }
                else if (KontoAlt.StartsWith("0"))
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "führende Null";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Personenkonten.Add(kontencheck);
                }
                else
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "leer";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Personenkonten.Add(kontencheck);
                }
            }
            else if (KontoUmgeleitet == "0")
            {
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = "0";
                kontencheck.Ergebnis = "Kein Konto";
                kontencheck.Kriterium = "abgelehnt";
                list_Umleitung_Konvertierung_Personenkonten.Add(kontencheck);
            }
            else
            {
                // long.TryParse rejects targets with letters, separators or more than 19 digits.
                // Such a target is still returned after it is logged.
                long KontoNummer;
                if (!long.TryParse(KontoUmgeleitet, out KontoNummer))
                {
                    // For a redirection from "70000" to "7000A", long.TryParse fails, and the
                    // entry records Konto_Alt "70000" with Konto_Neu "7000A".
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "alpahnumerisch";
                    kontencheck.Kriterium = "abgelehnt";
                    list_Umleitung_Konvertierung_Personenkonten.Add(kontencheck);
                }
            }

            return KontoNeu;
        }

        /// <summary>
        /// Same flow as Konverter_Konto_Sachkonten, logging to
        /// list_Umleitung_Konvertierung_Kontenplan.
        /// </summary>
        public string Konverter_Konto_Kontenplan(string KontoAlt, bool KrWechsel)
        {
            // Identical to the general-ledger variant except for the list it writes, so its log
            // uses the same Ergebnis and Kriterium values.
            string KontoNeu = KontoAlt;
            string KontoUmgeleitet = string.Empty;

            if (!KrWechsel)
                return KontoNeu;

            if (dictKrUmleitung.ContainsKey(KontoAlt))
            {
                KontoNeu = dictKrUmleitung[KontoAlt];
                KontoUmgeleitet = KontoNeu;
            }
            else if (!dictKrUmleitungFehlende.ContainsKey(KontoAlt) && !string.IsNullOrEmpty(KontoAlt))
                dictKrUmleitungFehlende.Add(KontoAlt, string.Empty);

            Kontencheck kontencheck = new Kontencheck();
            double Zahl;
            bool IstNumerisch = double.TryParse(KontoAlt, out Zahl);

            if (KontoUmgeleitet == KontoAlt)
            {
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = KontoNeu;
                kontencheck.Ergebnis = "nicht umgeleitet";
                kontencheck.Kriterium = "prüfen";
                list_Umleitung_Konvertierung_Kontenplan.Add(kontencheck);
            }
            else if (string.IsNullOrEmpty(KontoUmgeleitet))
            {
                if (!IstNumerisch)
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = string.Empty;
                    kontencheck.Ergebnis = "alphanumerisch";
                    kontencheck.Kriterium = "abgelehnt";
                    list_Umleitung_Konvertierung_Kontenplan.Add(kontencheck);
                }
                else if (KontoAlt.StartsWith("0"))
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "führende Null";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Kontenplan.Add(kontencheck);
                }
                else
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "leer";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Kontenplan.Add(kontencheck);
                }
            }
            else if (KontoUmgeleitet == "0")
            {
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = "0";
                kontencheck.Ergebnis = "Kein Konto";
                kontencheck.Kriterium = "abgelehnt";
                list_Umleitung_Konvertierung_Kontenplan.Add(kontencheck);
            }

            return KontoNeu;
        }

        /// <summary>
        /// Same flow as Konverter_Konto_Sachkonten, logging to
        /// list_Umleitung_Konvertierung_Buchungen. An unredirected account with a leading zero is
        /// logged as "ziffer 0" / "aufteilung".
        /// </summary>
        public string Konverter_Konto_Buchungen(string KontoAlt, bool KrWechsel)
        {
            string KontoNeu = KontoAlt;
            string KontoUmgeleitet = string.Empty;

            if (!KrWechsel)
                return KontoNeu;

            if (dictKrUmleitung.ContainsKey(KontoAlt))
            {
                KontoNeu = dictKrUmleitung[KontoAlt];
                KontoUmgeleitet = KontoNeu;
            }
            else if (!dictKrUmleitungFehlende.ContainsKey(KontoAlt) && !string.IsNullOrEmpty(KontoAlt))
                dictKrUmleitungFehlende.Add(KontoAlt, string.Empty);

            Kontencheck kontencheck = new Kontencheck();
            double Zahl;
            bool IstNumerisch = double.TryParse(KontoAlt, out Zahl);

            if (KontoUmgeleitet == KontoAlt)
            {
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = KontoNeu;
                kontencheck.Ergebnis = "nicht umgeleitet";
                kontencheck.Kriterium = "prüfen";
                list_Umleitung_Konvertierung_Buchungen.Add(kontencheck);
            }
            else if (string.IsNullOrEmpty(KontoUmgeleitet))
            {
                if (!IstNumerisch)
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = string.Empty;
                    kontencheck.Ergebnis = "alphanumerisch";
                    kontencheck.Kriterium = "abgelehnt";
                    list_Umleitung_Konvertierung_Buchungen.Add(kontencheck);
                }
                else if (KontoAlt.StartsWith("0"))
                {
                    if (KontoUmgeleitet == string.Empty)
                    {
                        // Example: "0815" with no redirection is numeric and starts with 0. It is
                        // logged with an empty Konto_Neu, and "0815" is returned unchanged.
                        kontencheck.Konto_Alt = KontoAlt;
                        kontencheck.Konto_Neu = KontoUmgeleitet;
                        kontencheck.Ergebnis = "ziffer 0";
                        kontencheck.Kriterium = "aufteilung";
                        list_Umleitung_Konvertierung_Buchungen.Add(kontencheck);
                    }
                    else
                    {
                        kontencheck.Konto_Alt = KontoAlt;
                        kontencheck.Konto_Neu = KontoUmgeleitet;
                        kontencheck.Ergebnis = "führende Null";
                        kontencheck.Kriterium = "nicht umgeleitet";
                        list_Umleitung_Konvertierung_Buchungen.Add(kontencheck);
                    }
                }
                else
                {
                    kontencheck.Konto_Alt = KontoAlt;
                    kontencheck.Konto_Neu = KontoUmgeleitet;
                    kontencheck.Ergebnis = "leer";
                    kontencheck.Kriterium = "nicht umgeleitet";
                    list_Umleitung_Konvertierung_Buchungen.Add(kontencheck);
                }
            }
            else if (KontoUmgeleitet == "0")
            {
                kontencheck.Konto_Alt = KontoAlt;
                kontencheck.Konto_Neu = "0";
                kontencheck.Ergebnis = "Kein Konto";
                kontencheck.Kriterium = "abgelehnt";
                list_Umleitung_Konvertierung_Buchungen.Add(kontencheck);
            }

            return KontoNeu;
        }
        #endregion

        #region Get_Skr_Alt
        /// <summary>
        /// Fills kontenrahmen with the parameters of the source chart, scaled to the source account
        /// lengths. An unknown Skr keeps the RowX passed in. ListeKontenrahmen must already be
        /// loaded, or indexing throws.
        /// </summary>
        public void Get_Skr_Alt(ParameterImport parameterImport,
                                int RowX,
                                int Skr,
                                Kontenrahmen kontenrahmen,
                                int Laenge_Sachkonten_Alt,
                                int Laenge_Personen_Alt)
        {
            // The int codes mirror the strings in SearchSkr, with 0 in the place of "Frei". For
            // example, Skr 520 selects row 8. Any other code keeps the RowX argument, and a RowX
            // outside ListeKontenrahmen then throws ArgumentOutOfRangeException at the first read
            // of the list.
            if (Skr == 0)
                RowX = 0;
            else if (Skr == 3)
                RowX = 1;
            else if (Skr == 4)
                RowX = 2;
            else if (Skr == 13)
                RowX = 3;
            else if (Skr == 42)
                RowX = 4;
            else if (Skr == 45)
                RowX = 5;
            else if (Skr == 49)
                RowX = 6;
            else if (Skr == 51)
                RowX = 7;
            else if (Skr == 520)
                RowX = 8;
            else if (Skr == 521)
                RowX = 9;
            else if (Skr == 580)
                RowX = 10;
            else if (Skr == 581)
                RowX = 11;
            else if (Skr == 585)
                RowX = 12;
            else if (Skr == 586)
                RowX = 13;

            // General-ledger length 4 selects Faktor1, and each further digit selects the next
            // factor up to length 15. Any other length leaves the factor at 1, so values stay
            // unscaled.
            long Faktor_SachkontoAlt = 1;
            // Example: with Laenge_Sachkonten_Alt 6, Faktor_SachkontoAlt becomes Faktor3 of the
            // chosen row. If that column held 100, a SachktoVon of 1000 would be written as
            // 100000.
            if (Laenge_Sachkonten_Alt == 4)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            else if (Laenge_Sachkonten_Alt == 5)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            else if (Laenge_Sachkonten_Alt == 6)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            else if (Laenge_Sachkonten_Alt == 7)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            else if (Laenge_Sachkonten_Alt == 8)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            else if (Laenge_Sachkonten_Alt == 9)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            else if (Laenge_Sachkonten_Alt == 10)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            else if (Laenge_Sachkonten_Alt == 11)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            else if (Laenge_Sachkonten_Alt == 12)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            else if (Laenge_Sachkonten_Alt == 13)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            else if (Laenge_Sachkonten_Alt == 14)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            else if (Laenge_Sachkonten_Alt == 15)
                Faktor_SachkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor12;

            // Personal accounts are offset by one digit: length 5 selects Faktor1 and length 16
            // selects Faktor12. If Faktor2 held 10, a 6-digit personal length would turn
            // DebitorVon 10000 into 100000.
            long Faktor_PersonenkontoAlt = 1;
            if (Laenge_Personen_Alt == 5)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            else if (Laenge_Personen_Alt == 6)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            else if (Laenge_Personen_Alt == 7)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            else if (Laenge_Personen_Alt == 8)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            else if (Laenge_Personen_Alt == 9)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            else if (Laenge_Personen_Alt == 10)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            else if (Laenge_Personen_Alt == 11)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            else if (Laenge_Personen_Alt == 12)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            else if (Laenge_Personen_Alt == 13)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            else if (Laenge_Personen_Alt == 14)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            else if (Laenge_Personen_Alt == 15)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            else if (Laenge_Personen_Alt == 16)
                Faktor_PersonenkontoAlt = parameterImport.ListeKontenrahmen[RowX].Faktor12;

            // Length fields and the Faktor/SkrLaenge columns are copied unscaled. Only account
            // numbers are multiplied.
            kontenrahmen.Skr = parameterImport.ListeKontenrahmen[RowX].Skr;
            // All products are computed in long. In the default unchecked context, a product
            // beyond long.MaxValue wraps to another value without an exception, so the factors and
            // accounts in skr.ini must stay small enough for their product to fit.
            kontenrahmen.Verrechnungskonto = parameterImport.ListeKontenrahmen[RowX].Verrechnungskonto * Faktor_SachkontoAlt;
            kontenrahmen.SiWertLaengeSachkonten = parameterImport.ListeKontenrahmen[RowX].SiWertLaengeSachkonten;
            kontenrahmen.SachktoVon = parameterImport.ListeKontenrahmen[RowX].SachktoVon * Faktor_SachkontoAlt;
            kontenrahmen.SachktoBis = parameterImport.ListeKontenrahmen[RowX].SachktoBis * Faktor_SachkontoAlt;
            kontenrahmen.DifferenzenSachkonto = parameterImport.ListeKontenrahmen[RowX].DifferenzenSachkonto * Faktor_SachkontoAlt;
            kontenrahmen.DebitorVon = parameterImport.ListeKontenrahmen[RowX].DebitorVon * Faktor_PersonenkontoAlt;
            kontenrahmen.DebitorBis = parameterImport.ListeKontenrahmen[RowX].DebitorBis * Faktor_PersonenkontoAlt;
            kontenrahmen.DifferenzenDebitorenkonto = parameterImport.ListeKontenrahmen[RowX].DifferenzenDebitorenkonto * Faktor_PersonenkontoAlt;
            kontenrahmen.KreditorVon = parameterImport.ListeKontenrahmen[RowX].KreditorVon * Faktor_PersonenkontoAlt;
            kontenrahmen.KreditorBis = parameterImport.ListeKontenrahmen[RowX].KreditorBis * Faktor_PersonenkontoAlt;
            kontenrahmen.DifferenzenKreditorenkonto = parameterImport.ListeKontenrahmen[RowX].DifferenzenKreditorenkonto * Faktor_PersonenkontoAlt;
            kontenrahmen.SvSachkonten = parameterImport.ListeKontenrahmen[RowX].SvSachkonten * Faktor_SachkontoAlt;
            // The SV and OP accounts for debtors and creditors use the general-ledger factor, not
            // the personal one.
            kontenrahmen.SvDebitoren = parameterImport.ListeKontenrahmen[RowX].SvDebitoren * Faktor_SachkontoAlt;
            kontenrahmen.SvKreditoren = parameterImport.ListeKontenrahmen[RowX].SvKreditoren * Faktor_SachkontoAlt;
            kontenrahmen.OpSachkonten = parameterImport.ListeKontenrahmen[RowX].OpSachkonten * Faktor_SachkontoAlt;
            kontenrahmen.OpDebitoren = parameterImport.ListeKontenrahmen[RowX].OpDebitoren * Faktor_SachkontoAlt;
            kontenrahmen.OpKreditoren = parameterImport.ListeKontenrahmen[RowX].OpKreditoren * Faktor_SachkontoAlt;
            kontenrahmen.FordLL0 = parameterImport.ListeKontenrahmen[RowX].FordLL0 * Faktor_SachkontoAlt;
            kontenrahmen.FordLL1 = parameterImport.ListeKontenrahmen[RowX].FordLL1 * Faktor_SachkontoAlt;
            kontenrahmen.FordLL2 = parameterImport.ListeKontenrahmen[RowX].FordLL2 * Faktor_SachkontoAlt;
            kontenrahmen.FordLL3 = parameterImport.ListeKontenrahmen[RowX].FordLL3 * Faktor_SachkontoAlt;
            kontenrahmen.FordLL4 = parameterImport.ListeKontenrahmen[RowX].FordLL4 * Faktor_SachkontoAlt;
            kontenrahmen.FordLL5 = parameterImport.ListeKontenrahmen[RowX].FordLL5 * Faktor_SachkontoAlt;
            kontenrahmen.VerbLL0 = parameterImport.ListeKontenrahmen[RowX].VerbLL0 * Faktor_SachkontoAlt;
            kontenrahmen.VerbLL1 = parameterImport.ListeKontenrahmen[RowX].VerbLL1 * Faktor_SachkontoAlt;
            kontenrahmen.VerbLL2 = parameterImport.ListeKontenrahmen[RowX].VerbLL2 * Faktor_SachkontoAlt;
            kontenrahmen.VerbLL3 = parameterImport.ListeKontenrahmen[RowX].VerbLL3 * Faktor_SachkontoAlt;
            kontenrahmen.VerbLL4 = parameterImport.ListeKontenrahmen[RowX].VerbLL4 * Faktor_SachkontoAlt;
            kontenrahmen.VerbLL5 = parameterImport.ListeKontenrahmen[RowX].VerbLL5 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten1 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten1 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten2 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten2 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten3 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten3 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten4 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten4 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten5 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten5 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten6 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten6 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten7 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten7 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvSachkonten8 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten8 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvDebitoren = parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren * Faktor_SachkontoAlt;
            kontenrahmen.AltSvDebitoren2 = parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren2 * Faktor_SachkontoAlt;
            kontenrahmen.AltSvKreditoren = parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren * Faktor_SachkontoAlt;
            kontenrahmen.AltSvKreditoren2 = parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren2 * Faktor_SachkontoAlt;

            // Unlike the account fields above, these values match the row in ListeKontenrahmen
            // exactly. Reading a factor from kontenrahmen therefore gives the raw column, not a
            // value tied to the lengths passed in.
            kontenrahmen.SkrLaenge4 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge4;
            kontenrahmen.Faktor1 = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            kontenrahmen.SkrLaenge5 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge5;
            kontenrahmen.Faktor2 = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            kontenrahmen.SkrLaenge6 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge6;
            kontenrahmen.Faktor3 = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            kontenrahmen.SkrLaenge7 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge7;
            kontenrahmen.Faktor4 = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            kontenrahmen.SkrLaenge8 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge8;
            kontenrahmen.Faktor5 = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            kontenrahmen.SkrLaenge9 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge9;
            kontenrahmen.Faktor6 = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            kontenrahmen.SkrLaenge10 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge10;
            kontenrahmen.Faktor7 = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            kontenrahmen.SkrLaenge11 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge11;
            kontenrahmen.Faktor8 = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            kontenrahmen.SkrLaenge12 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge12;
            kontenrahmen.Faktor9 = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            kontenrahmen.SkrLaenge13 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge13;
            kontenrahmen.Faktor10 = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            kontenrahmen.SkrLaenge14 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge14;
            kontenrahmen.Faktor11 = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            kontenrahmen.SkrLaenge15 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge15;
            kontenrahmen.Faktor12 = parameterImport.ListeKontenrahmen[RowX].Faktor12;
        }
        #endregion

        #region Get_Skr_Neu
        /// <summary>
        /// Mirror of Get_Skr_Alt for the target chart and target lengths. It uses the same index
        /// mapping and the same factor offsets, and fills NewKontenrahmen.
        /// </summary>
        public void Get_Skr_Neu(ParameterImport parameterImport,
                                int RowX,
                                int Skr,
                                Kontenrahmen NewKontenrahmen,
                                int Laenge_Sachkonten_Neu,
                                int Laenge_Personen_Neu)
        {
            // Same mapping as Get_Skr_Alt, but for the target code. The source and target objects
            // can come from different rows, each scaled with its own lengths. For equal codes and
            // equal lengths they hold the same numbers.
            if (Skr == 0)
                RowX = 0;
            else if (Skr == 3)
                RowX = 1;
            else if (Skr == 4)
                RowX = 2;
            else if (Skr == 13)
                RowX = 3;
            else if (Skr == 42)
                RowX = 4;
            else if (Skr == 45)
                RowX = 5;
            else if (Skr == 49)
                RowX = 6;
            else if (Skr == 51)
                RowX = 7;
            else if (Skr == 520)
                RowX = 8;
            else if (Skr == 521)
                RowX = 9;
            else if (Skr == 580)
                RowX = 10;
            else if (Skr == 581)
                RowX = 11;
            else if (Skr == 585)
                RowX = 12;
            else if (Skr == 586)
                RowX = 13;

            // Factor for the target general-ledger length. For example, Laenge_Sachkonten_Neu 8
            // selects Faktor5, while length 3 or 16 keeps 1 and copies the accounts unscaled.
            long Faktor_SachkontoNeu = 1;
            if (Laenge_Sachkonten_Neu == 4)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            else if (Laenge_Sachkonten_Neu == 5)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            else if (Laenge_Sachkonten_Neu == 6)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            else if (Laenge_Sachkonten_Neu == 7)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            else if (Laenge_Sachkonten_Neu == 8)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            else if (Laenge_Sachkonten_Neu == 9)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            else if (Laenge_Sachkonten_Neu == 10)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            else if (Laenge_Sachkonten_Neu == 11)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            else if (Laenge_Sachkonten_Neu == 12)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            else if (Laenge_Sachkonten_Neu == 13)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            else if (Laenge_Sachkonten_Neu == 14)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            else if (Laenge_Sachkonten_Neu == 15)
                Faktor_SachkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor12;

            // Target personal factor, one digit offset as in Get_Skr_Alt. Laenge_Personen_Neu 9
            // selects Faktor5, the same column that general-ledger length 8 selects.
            long Faktor_PersonenkontoNeu = 1;
            if (Laenge_Personen_Neu == 5)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            else if (Laenge_Personen_Neu == 6)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            else if (Laenge_Personen_Neu == 7)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            else if (Laenge_Personen_Neu == 8)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            else if (Laenge_Personen_Neu == 9)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            else if (Laenge_Personen_Neu == 10)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            else if (Laenge_Personen_Neu == 11)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            else if (Laenge_Personen_Neu == 12)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            else if (Laenge_Personen_Neu == 13)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            else if (Laenge_Personen_Neu == 14)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            else if (Laenge_Personen_Neu == 15)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            else if (Laenge_Personen_Neu == 16)
                Faktor_PersonenkontoNeu = parameterImport.ListeKontenrahmen[RowX].Faktor12;

            // NewKontenrahmen is filled in place and nothing is returned, so the caller must pass
            // the object it reads afterwards. Every property of the row is overwritten, while the
            // dictionaries and instance lists of NewKontenrahmen keep their contents.
            NewKontenrahmen.Skr = parameterImport.ListeKontenrahmen[RowX].Skr;
            NewKontenrahmen.Verrechnungskonto = parameterImport.ListeKontenrahmen[RowX].Verrechnungskonto * Faktor_SachkontoNeu;
            NewKontenrahmen.SiWertLaengeSachkonten = parameterImport.ListeKontenrahmen[RowX].SiWertLaengeSachkonten;
            NewKontenrahmen.SachktoVon = parameterImport.ListeKontenrahmen[RowX].SachktoVon * Faktor_SachkontoNeu;
            NewKontenrahmen.SachktoBis = parameterImport.ListeKontenrahmen[RowX].SachktoBis * Faktor_SachkontoNeu;
            NewKontenrahmen.DifferenzenSachkonto = parameterImport.ListeKontenrahmen[RowX].DifferenzenSachkonto * Faktor_SachkontoNeu;
            NewKontenrahmen.DebitorVon = parameterImport.ListeKontenrahmen[RowX].DebitorVon * Faktor_PersonenkontoNeu;
            NewKontenrahmen.DebitorBis = parameterImport.ListeKontenrahmen[RowX].DebitorBis * Faktor_PersonenkontoNeu;
            NewKontenrahmen.DifferenzenDebitorenkonto = parameterImport.ListeKontenrahmen[RowX].DifferenzenDebitorenkonto * Faktor_PersonenkontoNeu;
            NewKontenrahmen.KreditorVon = parameterImport.ListeKontenrahmen[RowX].KreditorVon * Faktor_PersonenkontoNeu;
            NewKontenrahmen.KreditorBis = parameterImport.ListeKontenrahmen[RowX].KreditorBis * Faktor_PersonenkontoNeu;
            NewKontenrahmen.DifferenzenKreditorenkonto = parameterImport.ListeKontenrahmen[RowX].DifferenzenKreditorenkonto * Faktor_PersonenkontoNeu;
            NewKontenrahmen.SvSachkonten = parameterImport.ListeKontenrahmen[RowX].SvSachkonten * Faktor_SachkontoNeu;
            NewKontenrahmen.SvDebitoren = parameterImport.ListeKontenrahmen[RowX].SvDebitoren * Faktor_SachkontoNeu;
            NewKontenrahmen.SvKreditoren = parameterImport.ListeKontenrahmen[RowX].SvKreditoren * Faktor_SachkontoNeu;
            NewKontenrahmen.OpSachkonten = parameterImport.ListeKontenrahmen[RowX].OpSachkonten * Faktor_SachkontoNeu;
            NewKontenrahmen.OpDebitoren = parameterImport.ListeKontenrahmen[RowX].OpDebitoren * Faktor_SachkontoNeu;
            NewKontenrahmen.OpKreditoren = parameterImport.ListeKontenrahmen[RowX].OpKreditoren * Faktor_SachkontoNeu;
            NewKontenrahmen.FordLL0 = parameterImport.ListeKontenrahmen[RowX].FordLL0 * Faktor_SachkontoNeu;
            NewKontenrahmen.FordLL1 = parameterImport.ListeKontenrahmen[RowX].FordLL1 * Faktor_SachkontoNeu;
            NewKontenrahmen.FordLL2 = parameterImport.ListeKontenrahmen[RowX].FordLL2 * Faktor_SachkontoNeu;
            NewKontenrahmen.FordLL3 = parameterImport.ListeKontenrahmen[RowX].FordLL3 * Faktor_SachkontoNeu;
            NewKontenrahmen.FordLL4 = parameterImport.ListeKontenrahmen[RowX].FordLL4 * Faktor_SachkontoNeu;
            NewKontenrahmen.FordLL5 = parameterImport.ListeKontenrahmen[RowX].FordLL5 * Faktor_SachkontoNeu;
            NewKontenrahmen.VerbLL0 = parameterImport.ListeKontenrahmen[RowX].VerbLL0 * Faktor_SachkontoNeu;
            NewKontenrahmen.VerbLL1 = parameterImport.ListeKontenrahmen[RowX].VerbLL1 * Faktor_SachkontoNeu;
            NewKontenrahmen.VerbLL2 = parameterImport.ListeKontenrahmen[RowX].VerbLL2 * Faktor_SachkontoNeu;
            NewKontenrahmen.VerbLL3 = parameterImport.ListeKontenrahmen[RowX].VerbLL3 * Faktor_SachkontoNeu;
            NewKontenrahmen.VerbLL4 = parameterImport.ListeKontenrahmen[RowX].VerbLL4 * Faktor_SachkontoNeu;
            NewKontenrahmen.VerbLL5 = parameterImport.ListeKontenrahmen[RowX].VerbLL5 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten1 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten1 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten2 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten2 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten3 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten3 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten4 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten4 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten5 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten5 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten6 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten6 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten7 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten7 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvSachkonten8 = parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten8 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvDebitoren = parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvDebitoren2 = parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren2 * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvKreditoren = parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren * Faktor_SachkontoNeu;
            NewKontenrahmen.AltSvKreditoren2 = parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren2 * Faktor_SachkontoNeu;
            NewKontenrahmen.SkrLaenge4 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge4;
            NewKontenrahmen.Faktor1 = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            NewKontenrahmen.SkrLaenge5 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge5;
            NewKontenrahmen.Faktor2 = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            NewKontenrahmen.SkrLaenge6 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge6;
            NewKontenrahmen.Faktor3 = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            NewKontenrahmen.SkrLaenge7 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge7;
            NewKontenrahmen.Faktor4 = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            NewKontenrahmen.SkrLaenge8 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge8;
            NewKontenrahmen.Faktor5 = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            NewKontenrahmen.SkrLaenge9 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge9;
            NewKontenrahmen.Faktor6 = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            NewKontenrahmen.SkrLaenge10 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge10;
            NewKontenrahmen.Faktor7 = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            NewKontenrahmen.SkrLaenge11 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge11;
            NewKontenrahmen.Faktor8 = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            NewKontenrahmen.SkrLaenge12 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge12;
            NewKontenrahmen.Faktor9 = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            NewKontenrahmen.SkrLaenge13 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge13;
            NewKontenrahmen.Faktor10 = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            NewKontenrahmen.SkrLaenge14 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge14;
            NewKontenrahmen.Faktor11 = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            NewKontenrahmen.SkrLaenge15 = parameterImport.ListeKontenrahmen[RowX].SkrLaenge15;
            NewKontenrahmen.Faktor12 = parameterImport.ListeKontenrahmen[RowX].Faktor12;
        }
        #endregion

        #region Get_Addison_SKR
        /// <summary>
        /// Returns the SkrLaenge value stored for the target general-ledger length, e.g. SkrLaenge6
        /// for length 6. For a length outside 4 to 15, the SKR number passed in comes back
        /// unchanged.
        /// </summary>
        public static int Get_Addison_SKR(ParameterImport parameterImport,
                                          int RowX,
                                          int Skr,
                                          int Neu_Laenge_Sachkonten)
        {
            // Preset to the SKR code, so a target length outside 4 to 15 returns that code. For
            // example, Skr 4 with length 20 returns 4, while Skr 4 with length 6 returns
            // SkrLaenge6 of row 2. Being static, the method reads no instance state and needs only
            // ListeKontenrahmen loaded.
            int skr_addison = Skr;

            // Same row mapping as the instance methods. RowX is read only when the length is
            // between 4 and 15, so an unknown code with a bad RowX returns the code without an
            // exception for any other length.
            if (Skr == 0)
                RowX = 0;
            else if (Skr == 3)
                RowX = 1;
            else if (Skr == 4)
                RowX = 2;
            else if (Skr == 13)
                RowX = 3;
            else if (Skr == 42)
                RowX = 4;
            else if (Skr == 45)
                RowX = 5;
            else if (Skr == 49)
                RowX = 6;
            else if (Skr == 51)
                RowX = 7;
            else if (Skr == 520)
                RowX = 8;
            else if (Skr == 521)
                RowX = 9;
            else if (Skr == 580)
                RowX = 10;
            else if (Skr == 581)
                RowX = 11;
            else if (Skr == 585)
                RowX = 12;
            else if (Skr == 586)
                RowX = 13;

            if (Neu_Laenge_Sachkonten == 4)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge4;
            else if (Neu_Laenge_Sachkonten == 5)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge5;
            else if (Neu_Laenge_Sachkonten == 6)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge6;
            else if (Neu_Laenge_Sachkonten == 7)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge7;
            else if (Neu_Laenge_Sachkonten == 8)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge8;
            else if (Neu_Laenge_Sachkonten == 9)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge9;
            else if (Neu_Laenge_Sachkonten == 10)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge10;
            else if (Neu_Laenge_Sachkonten == 11)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge11;
            else if (Neu_Laenge_Sachkonten == 12)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge12;
            else if (Neu_Laenge_Sachkonten == 13)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge13;
            else if (Neu_Laenge_Sachkonten == 14)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge14;
            else if (Neu_Laenge_Sachkonten == 15)
                skr_addison = parameterImport.ListeKontenrahmen[RowX].SkrLaenge15;

            return skr_addison;
        }
        #endregion

        #region Skipkonten
        /// <summary>
        /// Keys are account numbers as text. The int value is never read here and is always 0.
        /// </summary>
        public SortedDictionary<string, int> dictSkipkonten = new SortedDictionary<string, int>();

        /// <summary>
        /// Rebuilds dictSkipkonten on every call. It uses the first dtb_skipkonten.csv found
        /// anywhere under PathImport. If there is none, it uses the payment-term and, for
        /// AufbereitungsArt 1, the old SV accounts of the source chart, scaled to the source
        /// length.
        /// </summary>
        public void Get_Skipkonten(ParameterImport parameterImport,
                                   int Skr,
                                   int Alt_Laenge_Sachkonten,
                                   int AufbereitungsArt,
                                   string PathImport)
        {
            // The field gets a new dictionary instead of being cleared. Any reference to the
            // previous dictSkipkonten held elsewhere keeps its old keys, while SkipKonto_Check
            // sees only the new set.
            dictSkipkonten = new SortedDictionary<string, int>();
            StringReader tr;
            // This name feeds only the error message. That message therefore shows PathImport
            // joined with the name even when the file actually read sits in a subfolder.
            string file = "dtb_skipkonten.csv";

            int RowX = 0;
            // An unknown Skr falls back to row 0.
            if (Skr == 0)
                RowX = 0;
            else if (Skr == 0)
                RowX = 0;
            else if (Skr == 3)
                RowX = 1;
            else if (Skr == 4)
                RowX = 2;
            else if (Skr == 13)
                RowX = 3;
            else if (Skr == 42)
                RowX = 4;
            else if (Skr == 45)
                RowX = 5;
            else if (Skr == 49)
                RowX = 6;
            else if (Skr == 51)
                RowX = 7;
            else if (Skr == 520)
                RowX = 8;
            else if (Skr == 521)
                RowX = 9;
            else if (Skr == 580)
                RowX = 10;
            else if (Skr == 581)
                RowX = 11;
            else if (Skr == 585)
                RowX = 12;
            else if (Skr == 586)
                RowX = 13;

            // Holds at most one path because of the break. It serves as the found-or-not flag for
            // the branch below and as the carrier of that path.
            List<string> listNames = new List<string>();
            // Searches subfolders as well and stops at the first match. With several copies, the
            // one picked depends on the enumeration order.
            foreach (var f in Directory.EnumerateFiles(PathImport, "dtb_skipkonten.csv", System.IO.SearchOption.AllDirectories))
            {

                FileInfo fi = new FileInfo(f);
                listNames.Add(fi.FullName);
                break;
            }

            if (listNames.Count > 0)
            {
                try
                {
                    // The using block closes the file even when an exception leaves it. A line
                    // that fails both parse attempts ends the read at that line, and the outer
                    // catch reports it.
                    using (StreamReader sr = new StreamReader(listNames[0], Encoding.Default))
                    {
                        string line = sr.ReadLine();
                        // Reading stops at the first empty line. Rows after a blank line are
                        // ignored, and the file has no header row.
                        while (!string.IsNullOrEmpty(line))
                        {
                            string[] Werte;
                            try
                            {
                                // Same two-step parse as in Kontenrahmenimport: quoted first, then
                                // unquoted when the quotes cannot be closed.
                                tr = new StringReader(line);
                                TextFieldParser parser = new TextFieldParser(tr)
                                {
                                    Delimiters = new string[] { ";" },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };
                                Werte = parser.ReadFields();
                                parser.Dispose();
                                tr.Dispose();
                                tr = null;
                            }
                            catch (System.Exception)
                            {
                                tr = new StringReader(line);
                                TextFieldParser parser = new TextFieldParser(tr)
                                {
                                    Delimiters = new string[] { ";" },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };
                                Werte = parser.ReadFields();
                                parser.Dispose();
                                tr.Dispose();
                                tr = null;
                            }

                            // Only the first column is used. Duplicates are kept once.
                            string key = Werte[0].Replace("\"", "");
                            // Example: the lines "1200;x" and "\"1200\"" both yield the key "1200"
                            // and one entry, while "01200" becomes a separate key that
                            // SkipKonto_Check matches only as "01200".
                            if (!dictSkipkonten.ContainsKey(key))
                                dictSkipkonten.Add(key, 0);

                            line = sr.ReadLine();
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // A read or parse error keeps the accounts added so far. Herkunft is still set
                    // to "Datei".
                    MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine
                                                         + Path.Combine(PathImport, file) + Environment.NewLine + Environment.NewLine + "Bitte wenden Sie sich an den TelroVo Support",
                                                         "Hinweis",
                                                         MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                // Records which source filled dictSkipkonten. The fallback below writes "Standard"
                // instead.
                parameterImport.Herkunft_Datei_Skipkonten = "Datei";
            }
            else
            {
                // Starts at 0, not 1. A source length outside 4 to 15 multiplies every account to
                // 0, leaving a single "0" key.
                long Faktor_SachkontoAlt = 0;
                // Example: Alt_Laenge_Sachkonten 5 uses Faktor2 of the row. If that held 10, a
                // FordLL1 of 1400 would give the key "14000". Convert.ToInt64 on a value that is
                // already long returns it unchanged.
                if (Alt_Laenge_Sachkonten == 4)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor1);
                else if (Alt_Laenge_Sachkonten == 5)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor2);
                else if (Alt_Laenge_Sachkonten == 6)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor3);
                else if (Alt_Laenge_Sachkonten == 7)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor4);
                else if (Alt_Laenge_Sachkonten == 8)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor5);
                else if (Alt_Laenge_Sachkonten == 9)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor6);
                else if (Alt_Laenge_Sachkonten == 10)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor7);
                else if (Alt_Laenge_Sachkonten == 11)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor8);
                else if (Alt_Laenge_Sachkonten == 12)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor9);
                else if (Alt_Laenge_Sachkonten == 13)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor10);
                else if (Alt_Laenge_Sachkonten == 14)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor11);
                else if (Alt_Laenge_Sachkonten == 15)
                    Faktor_SachkontoAlt = Convert.ToInt64(parameterImport.ListeKontenrahmen[RowX].Faktor12);

                // Keys are the decimal text of the scaled number, with no leading zeros. An
                // account of 0 in skr.ini therefore becomes the key "0".
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL0 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL0 * Faktor_SachkontoAlt), 0);
                // Each product is computed once for the check and once for the key. Two fields
                // with the same scaled value give a single key, because every Add is guarded by
                // ContainsKey.
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL1 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL1 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL2 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL2 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL3 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL3 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL4 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL4 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL5 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].FordLL5 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL0 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL0 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL1 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL1 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL2 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL2 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL3 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL3 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL4 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL4 * Faktor_SachkontoAlt), 0);
                if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL5 * Faktor_SachkontoAlt)))
                    dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].VerbLL5 * Faktor_SachkontoAlt), 0);

                // AufbereitungsArt is compared only with 1. Every other value, including 0 and
                // negative numbers, leaves these twelve accounts out of the skip set.
                if (AufbereitungsArt == 1)
                {
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten1 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten1 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten2 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten2 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten3 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten3 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten4 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten4 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten5 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten5 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten6 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten6 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten7 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten7 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten8 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvSachkonten8 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren2 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvDebitoren2 * Faktor_SachkontoAlt), 0);
                    if (!dictSkipkonten.ContainsKey(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren2 * Faktor_SachkontoAlt)))
                        dictSkipkonten.Add(Convert.ToString(parameterImport.ListeKontenrahmen[RowX].AltSvKreditoren2 * Faktor_SachkontoAlt), 0);
                }

                // Set even when every key collapsed to "0" because the source length was outside 4
                // to 15.
                parameterImport.Herkunft_Datei_Skipkonten = "Standard";
            }
        }
        #endregion

        #region Get_KrUmleitung

        /// <summary>
        /// Old account to new account, both as text. Filled by Get_KrUmleitung and read by the
        /// Konverter_Konto methods.
        /// </summary>
        public SortedDictionary<string, string> dictKrUmleitung = new SortedDictionary<string, string>();
        /// <summary>
        /// Cost-centre mapping from column 0 to column 1 of dtb_controlling.csv, filled by
        /// Get_Controlling_Umleitung. Its values can be empty strings.
        /// </summary>
        public SortedDictionary<string, string> Dict_Kost1 = new SortedDictionary<string, string>();
        /// <summary>
        /// Same as Dict_Kost1, keyed by the Kostentraeger in column 2 with the new value from
        /// column 3.
        /// </summary>
        public SortedDictionary<string, string> Dict_Kost2 = new SortedDictionary<string, string>();
        public SortedDictionary<string, string> Dict_KrUmleitung_Doppelte = new SortedDictionary<string, string>();
        /// <summary>
        /// Accounts met during conversion that had no redirection. Nothing shown here clears this
        /// dictionary, so misses from earlier runs remain.
        /// </summary>
        public SortedDictionary<string, string> dictKrUmleitungFehlende = new SortedDictionary<string, string>();
        /// <summary>
        /// These lists are static, so every Kontenrahmen instance writes to the same logs. Only
        /// list_Umleitung_Vorabpruefung is reset, in Get_KrUmleitung.
        /// </summary>
        public static List<Kontencheck> list_Umleitung_Vorabpruefung = new List<Kontencheck>();
        /// <summary>
        /// Each logged conversion appends its own Kontencheck, so an account converted many times
        /// appears many times. Unlike dictKrUmleitungFehlende, these lists are not deduplicated.
        /// </summary>
        public static List<Kontencheck> list_Umleitung_Konvertierung_Buchungen = new List<Kontencheck>();
        public static List<Kontencheck> list_Umleitung_Konvertierung_Kontenplan = new List<Kontencheck>();
        public static List<Kontencheck> list_Umleitung_Konvertierung_Personenkonten = new List<Kontencheck>();
        public static List<Kontencheck> list_Umleitung_Konvertierung_Sachkonten = new List<Kontencheck>();

        /// <summary>
        /// Loads dictKrUmleitung either from a built-in table for the SKR pair (Individual false)
        /// or from the user's file Umleitungsdatei (Individual true). Built-in entries are scaled
        /// by powers of ten to the chosen lengths. Individual entries are taken verbatim.
        /// </summary>
        public void Get_KrUmleitung(ParameterImport parameterImport,
                                    int Skr_Alt,
                                    int Skr_Neu,
                                    int Alt_Laenge_Sachkonten,
                                    int Neu_Laenge_Sachkonten,
                                    string PathImport,
                                    string Umleitungsdatei,
                                    bool Individual)
        {
            // Clear empties the dictionary object itself before the field gets a fresh instance.
            // Other code still holding the old reference sees it empty too.
            dictKrUmleitung.Clear();
            dictKrUmleitung = new SortedDictionary<string, string>();

            // This first Kontencheck is never added. The individual branch creates a new object
            // before each log entry, so no two entries share an instance.
            Kontencheck kontencheck = new Kontencheck();
            // Replaced on every call, so only the checks of the latest call remain. The built-in
            // branch never adds to it and leaves it empty after a standard load.
            list_Umleitung_Vorabpruefung = new List<Kontencheck>();

            StringReader tr;
            // Stays empty when the chart pair has no table. The branches below describe what
            // happens then.
            string file = string.Empty;

            long Faktor_SachkontoAlt;
            long Faktor_SachkontoNeu;
            if (Individual == false)
            {
                // A length outside 4 to 15 leaves a factor of 0, which turns every account in the
                // table into "0".
                Faktor_SachkontoAlt = 0;
                // These are exact powers of ten and do not depend on the Faktor columns of
                // skr.ini. The redirection table can therefore scale differently from Get_Skr_Alt
                // and Get_Skr_Neu when those columns hold other values.
                Faktor_SachkontoNeu = 0;
                // The tables hold 4-digit accounts, so length n multiplies by 10^(n-4). For
                // example, at length 6, 1200 becomes 120000.
                if (Alt_Laenge_Sachkonten == 4)
                    Faktor_SachkontoAlt = 1;
                else if (Alt_Laenge_Sachkonten == 5)
                    Faktor_SachkontoAlt = 10;
                else if (Alt_Laenge_Sachkonten == 6)
                    Faktor_SachkontoAlt = 100;
                else if (Alt_Laenge_Sachkonten == 7)
                    Faktor_SachkontoAlt = 1000;
                else if (Alt_Laenge_Sachkonten == 8)
                    Faktor_SachkontoAlt = 10000;
                else if (Alt_Laenge_Sachkonten == 9)
                    Faktor_SachkontoAlt = 100000;
                else if (Alt_Laenge_Sachkonten == 10)
                    Faktor_SachkontoAlt = 1000000;
                else if (Alt_Laenge_Sachkonten == 11)
                    Faktor_SachkontoAlt = 10000000;
                else if (Alt_Laenge_Sachkonten == 12)
                    Faktor_SachkontoAlt = 100000000;
                else if (Alt_Laenge_Sachkonten == 13)
                    Faktor_SachkontoAlt = 1000000000;
                else if (Alt_Laenge_Sachkonten == 14)
                    Faktor_SachkontoAlt = 10000000000;
                else if (Alt_Laenge_Sachkonten == 15)
                    Faktor_SachkontoAlt = 100000000000;

                // Example: Alt length 4 and Neu length 6 give factors 1 and 100, so the table row
                // "1200;1300" becomes the entry "1200" to "130000".
                if (Neu_Laenge_Sachkonten == 4)
                    Faktor_SachkontoNeu = 1;
                else if (Neu_Laenge_Sachkonten == 5)
                    Faktor_SachkontoNeu = 10;
                else if (Neu_Laenge_Sachkonten == 6)
                    Faktor_SachkontoNeu = 100;
                else if (Neu_Laenge_Sachkonten == 7)
                    Faktor_SachkontoNeu = 1000;
                else if (Neu_Laenge_Sachkonten == 8)
                    Faktor_SachkontoNeu = 10000;
                else if (Neu_Laenge_Sachkonten == 9)
                    Faktor_SachkontoNeu = 100000;
                else if (Neu_Laenge_Sachkonten == 10)
                    Faktor_SachkontoNeu = 1000000;
                else if (Neu_Laenge_Sachkonten == 11)
                    Faktor_SachkontoNeu = 10000000;
                else if (Neu_Laenge_Sachkonten == 12)
                    Faktor_SachkontoNeu = 100000000;
                else if (Neu_Laenge_Sachkonten == 13)
                    Faktor_SachkontoNeu = 1000000000;
                else if (Neu_Laenge_Sachkonten == 14)
                    Faktor_SachkontoNeu = 10000000000;
                else if (Neu_Laenge_Sachkonten == 15)
                    Faktor_SachkontoNeu = 100000000000;

                // When the charts are equal, no table is loaded and dictKrUmleitung stays empty,
                // so every converted account counts as missing.
                if (Skr_Alt != Skr_Neu)
                {
                    // Example: Skr_Alt 4 with Skr_Neu 51 loads KR04KR51.csv. A listed source with
                    // an unlisted target only shows the message, and file stays empty.
                    // Path.Combine then yields the folder itself, File.Exists returns false for a
                    // folder, and nothing is loaded.
                    if (Skr_Alt == 3)
                    {
                        if (Skr_Neu == 4)
                            file = "KR03KR04.csv";
                        else if (Skr_Neu == 51)
                            file = "KR03KR51.csv";
                        else if (Skr_Neu == 580)
                            file = "KR03KR580.csv";
                        else if (Skr_Neu == 585)
                            file = "KR03KR585.csv";
                        else
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else if (Skr_Alt == 4)
                    {
                        if (Skr_Neu == 3)
                            file = "KR04KR03.csv";
                        else if (Skr_Neu == 51)
                            file = "KR04KR51.csv";
                        else if (Skr_Neu == 581)
                            file = "KR04KR581.csv";
                        else if (Skr_Neu == 586)
                            file = "KR04KR586.csv";
                        else
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else if (Skr_Alt == 13)
                    {
                        if (Skr_Neu == 3)
                            file = "KR13KR03.csv";
                        else if (Skr_Neu == 4)
                            file = "KR13KR04.csv";
                        else
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else if (Skr_Alt == 0)
                    {
                        // Source chart 0 never uses a built-in table.
                        return;
                    }
                    else
                    {
                        // Any other source code shows the message and returns, so
                        // Herkunft_Datei_KrUmleitung keeps its previous value.
                        MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        return;
                    }

                    // The tables ship under the application folder, not PathImport. All rows are
                    // data rows, with no header.
                    string Pfad = Path.Combine(new string[] {Application.StartupPath, "DesktopToolbox", "Config" ,"KrUmleitung", "Standard"});
                    List<string> rows = new List<string>();
                    // A missing table file loads nothing and shows no message, leaving
                    // dictKrUmleitung empty and Herkunft_Datei_KrUmleitung unchanged.
                    if (File.Exists(System.IO.Path.Combine(Pfad, file)))
                    {
                        // A blank line inside the table is not skipped. It yields no fields,
                        // Werte[0] throws in the per-row try, and that row is reported by its
                        // catch.
                        rows = File.ReadAllLines(Path.Combine(Pfad, file), Encoding.Default).ToList();
                        // RowX here is the line index in the table file. It is unrelated to the
                        // ListeKontenrahmen row numbers used elsewhere in this class.
                        for (int RowX = 0; RowX < rows.Count; RowX++)
                        {
                            string[] Werte;
                            try
                            {
                                tr = new StringReader(rows[RowX]);
                                TextFieldParser parser = new TextFieldParser(tr)
                                {
                                    Delimiters = new string[] { ";" },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };
                                Werte = parser.ReadFields();
                                parser.Dispose();
                                tr.Dispose();
                                tr = null;
                            }
                            catch (System.Exception)
                            {
                                tr = new StringReader(rows[RowX]);
                                TextFieldParser parser = new TextFieldParser(tr)
                                {
                                    Delimiters = new string[] { ";" },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };
                                Werte = parser.ReadFields();
                                parser.Dispose();
                                tr.Dispose();
                                tr = null;
                            }

                            try
                            {
                                // Standard SKR Alt 4-stellig = SKR Neu 4-stellig
                                string KrUmleiKontoAlt = Convert.ToString(Convert.ToInt64(Werte[0].Replace("\"", ""))
                                                                           * Faktor_SachkontoAlt);
                                // A one-column row throws IndexOutOfRangeException here. The
                                // per-row catch reports it, and the loop goes on with the next
                                // row.
                                string KrUmleiKontoNeu = Werte[1].Replace("\"", "");

                                // A row with no target is skipped without a log entry.
                                if (!string.IsNullOrEmpty(KrUmleiKontoNeu))
                                    KrUmleiKontoNeu = Convert.ToString(Convert.ToInt64(KrUmleiKontoNeu) * Faktor_SachkontoNeu);
                                else
                                    continue;

                                // The first mapping of an account wins. Each later duplicate shows
                                // a message box.
                                if (!dictKrUmleitung.ContainsKey(KrUmleiKontoAlt))
                                    dictKrUmleitung.Add(KrUmleiKontoAlt, KrUmleiKontoNeu);
                                else
                                    MessageBox.Show("Das Konto wird doppelt umgeleitet." + "\r\n\r\n" + KrUmleiKontoAlt + " -> " + KrUmleiKontoNeu + "\r\n\r\n"
                                                                 + "Bitte prüfen Sie die Umleitungstabelle.", "GetKrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            }
                            catch (System.Exception ex)
                            {
                                // One box appears per bad row, for example for a non-numeric
                                // account. Because the catch falls through,
                                // Herkunft_Datei_KrUmleitung is still set for that row, whereas a
                                // row skipped by continue never reaches that assignment.
                                MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine
                                                           + Path.Combine(Pfad, file) + Environment.NewLine + Environment.NewLine +  "Bitte wenden Sie sich an den TelroVo Support",
                                                           "Hinweis",
                                                           MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            }
                            // Set inside the loop, so it is set only when the table has at least
                            // one row.
                            parameterImport.Herkunft_Datei_KrUmleitung = "Standard";
                        }
                    }
                }
            }
            else if (Individual == true)
            {
                // The existence check uses the exact file name in PathImport. The search below
                // uses the lower-cased name across all subfolders and takes the first match, which
                // can be a different copy.
                if (File.Exists(System.IO.Path.Combine(PathImport, Umleitungsdatei)))
                {
                    List<string> listNames = new List<string>();
                    // Umleitungsdatei serves both as part of a path and as the search pattern of
                    // EnumerateFiles. Wildcard characters in it would match other files in the
                    // search.
                    foreach (var f in Directory.EnumerateFiles(PathImport, Umleitungsdatei.ToLower(), System.IO.SearchOption.AllDirectories))
                    {

                        FileInfo fi = new FileInfo(f);
                        listNames.Add(fi.FullName);
                        break;
                    }

                    // If the exact-name check passed but the lower-cased search found nothing, the
                    // method ends without loading entries or setting Herkunft_Datei_KrUmleitung.
                    if (listNames.Count > 0)
                    {
                        try
                        {
                            using (StreamReader sr = new StreamReader(listNames[0], Encoding.Default))
                            {
                                string line = sr.ReadLine();
                                string[] Werte;
                                // Reading stops at the first empty line, and the first line is
                                // read as data.
                                while (!string.IsNullOrEmpty(line))
                                {
                                    try
                                    {
                                        tr = new StringReader(line);
                                        TextFieldParser parser = new TextFieldParser(tr)
                                        {
                                            Delimiters = new string[] { ";" },
                                            TextFieldType = FieldType.Delimited,
                                            HasFieldsEnclosedInQuotes = true
                                        };
                                        Werte = parser.ReadFields();
                                        parser.Dispose();
                                        tr.Dispose();
                                        tr = null;
                                    }
                                    catch (System.Exception)
                                    {
                                        tr = new StringReader(line);
                                        TextFieldParser parser = new TextFieldParser(tr)
                                        {
                                            Delimiters = new string[] { ";" },
                                            TextFieldType = FieldType.Delimited,
                                            HasFieldsEnclosedInQuotes = false
                                        };
                                        Werte = parser.ReadFields();
                                        parser.Dispose();
                                        tr.Dispose();
                                        tr = null;
                                    }

                                    // A line without a semicolon has no Werte[1]. That exception
                                    // is not caught inside the loop, so it ends reading the whole
                                    // file at that line, and the outer catch shows the file path.
                                    string KrUmleiKontoAlt = Werte[0].Replace("\"", "");
                                    // Both sides keep their text form, so "01200" and "1200" are
                                    // different keys. The accounts later passed to the converters
                                    // must use the same formatting to be found.
                                    string KrUmleiKontoNeu = Werte[1].Replace("\"", "");

                                    // The first occurrence of an old account decides. Later ones
                                    // are only logged as "mehrfach".
                                    if (!dictKrUmleitung.ContainsKey(KrUmleiKontoAlt))
                                    {
                                        // An empty target is not stored, so that account stays
                                        // unredirected during conversion.
                                        if (!string.IsNullOrEmpty(KrUmleiKontoNeu))
                                        {
                                            // Targets are stored verbatim, without scaling and
                                            // without a numeric check. A target of "0" is stored
                                            // as well, and the converters later report it as Kein
                                            // Konto.
                                            dictKrUmleitung.Add(KrUmleiKontoAlt, KrUmleiKontoNeu);
                                        }

                                        if (string.IsNullOrEmpty(KrUmleiKontoNeu))
                                        {
                                            // An empty target is only logged. Because it is not
                                            // stored, a later line for the same account counts as
                                            // a first occurrence and can still supply a
                                            // redirection.
                                            kontencheck = new Kontencheck();
                                            kontencheck.Konto_Alt = KrUmleiKontoAlt;
                                            kontencheck.Konto_Neu = KrUmleiKontoNeu;
                                            kontencheck.Ergebnis = "leer";
                                            kontencheck.Kriterium = "nicht berücksichtigt";
                                            list_Umleitung_Vorabpruefung.Add(kontencheck);
                                        }

                                        else if (KrUmleiKontoNeu == "0")
                                        {
                                            // A "0" target is both stored above and logged here,
                                            // so the pre-check shows it before any conversion
                                            // runs.
                                            kontencheck = new Kontencheck();
                                            kontencheck.Konto_Alt = KrUmleiKontoAlt;
                                            kontencheck.Konto_Neu = KrUmleiKontoNeu;
                                            kontencheck.Ergebnis = "Kein Konto";
                                            kontencheck.Kriterium = "abgelehnt";
                                            list_Umleitung_Vorabpruefung.Add(kontencheck);
                                        }
                                    }
                                    else
                                    {
                                        // Konto_Neu reads "diverse" instead of the ignored target,
                                        // so the conflicting value itself is not recorded
                                        // anywhere.
                                        kontencheck = new Kontencheck();
                                        kontencheck.Konto_Alt = KrUmleiKontoAlt;
                                        kontencheck.Konto_Neu = "diverse";
                                        kontencheck.Ergebnis = "mehrfach";
                                        kontencheck.Kriterium = "kritisch";
                                        list_Umleitung_Vorabpruefung.Add(kontencheck);
                                    }

                                    line = sr.ReadLine();
                                }
                            }
                        }
                        catch (System.Exception ex)
                        {
                            // Entries read before the failing line stay in dictKrUmleitung, so a
                            // partly read file still redirects its earlier accounts.
                            MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine
                                                                 + Path.Combine(PathImport, Umleitungsdatei) + Environment.NewLine + Environment.NewLine +  "Bitte prüfen Sie Ihre Umleitungsdatei.",
                                                                 "GetKrUmleitung",
                                                                 MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                        // Set even when reading failed partway.
                        parameterImport.Herkunft_Datei_KrUmleitung = "Datei";
                    }
                }
            }
        }

        /// <summary>
        /// Reads the first dtb_controlling.csv under PathImport into Dict_Kost1 and Dict_Kost2. The
        /// file needs a header row and then Kostenstelle;neu;Kostentraeger;neu. The dictionaries
        /// are not cleared, so a repeat call keeps the earlier entries, and the first mapping of a
        /// key wins.
        /// </summary>
        public void Get_Controlling_Umleitung(Faktoren faktoren, ParameterImport parameterImport, string PathImport)
        {
            string datei = "dtb_controlling.csv";

            // Only the first match in PathImport or any subfolder is used. With no match, the
            // method returns without a message, and both dictionaries keep their contents.
            List<string> listNames = new List<string>();
            foreach (var f in Directory.EnumerateFiles(PathImport, datei, System.IO.SearchOption.AllDirectories))
            {

                FileInfo fi = new FileInfo(f);
                listNames.Add(fi.FullName);
                break;
            }

            if (listNames.Count > 0)
            {
                List<string> rows = new List<string>();
                // ReadAllLines is outside the try, so a read error is not caught here.
                rows = File.ReadAllLines(listNames.First(), Encoding.Default).Skip(1).ToList();
                try
                {
                    foreach (string row in rows)
                    {
                        string Kostenstelle = string.Empty;
                        string Kostenstelle_Neu = string.Empty;
                        string Kostentraeger = string.Empty;
                        string Kostentraeger_Neu = string.Empty;

                        // Empty rows are skipped. A row of only semicolons passes this test but
                        // adds nothing, because both keys are empty.
                        if (!string.IsNullOrEmpty(row))
                        {
                            // A plain split with no quote handling. A row with fewer than four
                            // columns throws, and the catch ends the whole import at that row.
                            string[] columns = row.Split(';');
                            // Example: the row "100;200;A1;B1" maps cost centre "100" to "200" and
                            // Kostentraeger "A1" to "B1". Extra columns are ignored, and values
                            // keep any spaces or quotes found in the file.
                            Kostenstelle = columns[0];
                            Kostenstelle_Neu = columns[1];
                            Kostentraeger = columns[2];
                            Kostentraeger_Neu = columns[3];

                            // An empty new value is stored as given.
                            if (!string.IsNullOrEmpty(Kostenstelle) && !Dict_Kost1.ContainsKey(Kostenstelle))
                                Dict_Kost1.Add(Kostenstelle, Kostenstelle_Neu);

                            // The two keys are independent, so a row can fill only one dictionary
                            // by leaving the other key empty.
                            if (!string.IsNullOrEmpty(Kostentraeger) && !Dict_Kost2.ContainsKey(Kostentraeger))
                                Dict_Kost2.Add(Kostentraeger, Kostentraeger_Neu);
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // The path shown is PathImport joined with the file name, even when the file
                    // read sat in a subfolder. Entries added before the failing row remain in both
                    // dictionaries.
                    MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine
                                                         + Path.Combine(PathImport, datei) + Environment.NewLine + Environment.NewLine + "Bitte wenden Sie sich an den TelroVo Support",
                                                         "Hinweis Controlling Umleitung Import",
                                                         MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
        }
        #endregion

        #region Get_Multiplikator_Erweiterung_SachKonten
        /// <summary>
        /// Selects a factor by how many digits the target general-ledger length exceeds the source
        /// length: a difference of 0 selects Faktor1, 1 selects Faktor2, and so on. A negative
        /// difference or one above 11 returns 1.
        /// </summary>
        public long Get_Multiplikator_Erweiterung_SachKonten(ParameterImport parameterImport,
                                                             int RowX,
                                                             int Skr,
                                                             int Neu_Laenge_Sachkonten,
                                                             int Alt_Laenge_Sachkonten)
        {
            // Starts at 1, so an unsupported difference leaves values unscaled. The factor comes
            // from the row of Skr, so the same length difference can give different multipliers
            // for different charts.
            long Multiplikator = 1;

            if (Skr == 0)
                RowX = 0;
            else if (Skr == 3)
                RowX = 1;
            else if (Skr == 4)
                RowX = 2;
            else if (Skr == 13)
                RowX = 3;
            else if (Skr == 42)
                RowX = 4;
            else if (Skr == 45)
                RowX = 5;
            else if (Skr == 49)
                RowX = 6;
            else if (Skr == 51)
                RowX = 7;
            else if (Skr == 520)
                RowX = 8;
            else if (Skr == 521)
                RowX = 9;
            else if (Skr == 580)
                RowX = 10;
            else if (Skr == 581)
                RowX = 11;
            else if (Skr == 585)
                RowX = 12;
            else if (Skr == 586)
                RowX = 13;

            // Example: Alt length 4 and Neu length 6 differ by 2 and select Faktor3. Alt 6 and Neu
            // 4 differ by -2 and return 1.
            if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 0)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 1)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 2)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 3)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 4)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 5)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 6)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 7)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 8)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 9)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 10)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            else if (Neu_Laenge_Sachkonten - Alt_Laenge_Sachkonten == 11)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor12;

            return Multiplikator;
        }
        #endregion

        #region Get_Multiplikator_Erweiterung_PersonenKonten
        /// <summary>
        /// Same selection as for general-ledger accounts, but by the difference between the target
        /// personal length and the target general-ledger length.
        /// </summary>
        public long Get_Multiplikator_Erweiterung_PersonenKonten(ParameterImport parameterImport,
                                                                 int RowX,
                                                                 int Skr,
                                                                 int Neu_Laenge_Personen,
                                                                 int Neu_Laenge_Sachkonten)
        {
            long Multiplikator = 1;

            if (Skr == 0)
                RowX = 0;
            else if (Skr == 3)
                RowX = 1;
            else if (Skr == 4)
                RowX = 2;
            else if (Skr == 13)
                RowX = 3;
            else if (Skr == 42)
                RowX = 4;
            else if (Skr == 45)
                RowX = 5;
            else if (Skr == 49)
                RowX = 6;
            else if (Skr == 51)
                RowX = 7;
            else if (Skr == 520)
                RowX = 8;
            else if (Skr == 521)
                RowX = 9;
            else if (Skr == 580)
                RowX = 10;
            else if (Skr == 581)
                RowX = 11;
            else if (Skr == 585)
                RowX = 12;
            else if (Skr == 586)
                RowX = 13;

            // Example: a target personal length of 5 and a general-ledger length of 4 differ by 1
            // and select Faktor2, while equal lengths select Faktor1. The source lengths play no
            // part here.
            if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 0)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor1;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 1)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor2;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 2)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor3;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 3)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor4;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 4)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor5;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 5)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor6;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 6)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor7;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 7)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor8;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 8)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor9;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 9)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor10;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 10)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor11;
            else if (Neu_Laenge_Personen - Neu_Laenge_Sachkonten == 11)
                Multiplikator = parameterImport.ListeKontenrahmen[RowX].Faktor12;

            return Multiplikator;
        }
        #endregion

        #region GetMultiplikatorErweiterungPersonenKontenPraefix
        /// <summary>
        /// For "Ziffer voranstellen": the prefixed digit is already one of the added digits, so
        /// the factor is that of Get_Multiplikator_Erweiterung_PersonenKonten for one digit less.
        /// </summary>
        public long GetMultiplikatorErweiterungPersonenKontenPraefix(ParameterImport parameterImport,
                                                                      int RowX,
                                                                      int Skr,
                                                                      int Neu_Laenge_Personen,
                                                                      int Neu_Laenge_Sachkonten)
        {
            // Example: Neu_Laenge_Personen 6 and Neu_Laenge_Sachkonten 4 are passed on as 5 and 4.
            // That is a difference of 1, so Faktor2 is returned instead of Faktor3. Equal lengths
            // become a difference of -1 and return 1.
            return Get_Multiplikator_Erweiterung_PersonenKonten(parameterImport, RowX, Skr, Neu_Laenge_Personen - 1, Neu_Laenge_Sachkonten);
        }
        #endregion

        #region Get_SSL
        /// <summary>
        /// Keys and values are doubles, so the int literals in Get_SSL are converted, and a lookup
        /// with 21 or 21.0 finds the same entry. Only Get_SSL fills it.
        /// </summary>
        public SortedDictionary<double, double> Dict_SSL = new SortedDictionary<double, double>();
        public SortedDictionary<string, string> Dict_SSL_Fehlende = new SortedDictionary<string, string>();

        /// <summary>
        /// Rebuilds the tax-key map for the source system named in ProviderName, compared
        /// case-insensitively. Any other provider leaves the map empty. A null ProviderName throws.
        /// </summary>
        public void Get_SSL(Faktoren faktoren)
        {
            // Cleared first, because Add would throw on the second call with the same keys.
            Dict_SSL.Clear();
            // The name is lower-cased with the current culture and then compared with a lower-case
            // literal, so any capitalisation of this first provider name matches.
            if (faktoren.ProviderName.ToLower().Equals("torderel"))
            {
                // The key is the source tax key and the value is the key to write. Several source
                // keys can map to the same target.
                Dict_SSL.Add(1, 1);
                Dict_SSL.Add(2, 2);
                Dict_SSL.Add(3, 3);
                Dict_SSL.Add(4, 4);
                Dict_SSL.Add(5, 5);
                Dict_SSL.Add(6, 6);
                Dict_SSL.Add(7, 7);
                Dict_SSL.Add(8, 8);
                Dict_SSL.Add(9, 9);
                Dict_SSL.Add(10, 10);
                Dict_SSL.Add(11, 11);
                Dict_SSL.Add(12, 12);
                Dict_SSL.Add(13, 13);
                Dict_SSL.Add(14, 14);
                Dict_SSL.Add(15, 15);
                Dict_SSL.Add(16, 16);
                Dict_SSL.Add(17, 17);
                Dict_SSL.Add(18, 18);
                Dict_SSL.Add(19, 19);
                // From here on, several source keys map onto targets that already exist. For
                // example, 21 maps to 1 and 51 maps to 9, so the map cannot be inverted into a
                // unique reverse lookup.
                Dict_SSL.Add(21, 1);
                Dict_SSL.Add(22, 2);
                Dict_SSL.Add(23, 3);
                Dict_SSL.Add(24, 4);
                Dict_SSL.Add(25, 5);
                Dict_SSL.Add(26, 6);
                Dict_SSL.Add(27, 7);
                Dict_SSL.Add(28, 8);
                Dict_SSL.Add(29, 9);
                Dict_SSL.Add(44, 44);
                Dict_SSL.Add(46, 46);
                Dict_SSL.Add(47, 47);
                Dict_SSL.Add(49, 49);
                Dict_SSL.Add(51, 9);
                Dict_SSL.Add(91, 91);
                Dict_SSL.Add(92, 92);
                Dict_SSL.Add(94, 94);
                Dict_SSL.Add(95, 95);
                Dict_SSL.Add(96, 96);
                Dict_SSL.Add(97, 97);
                Dict_SSL.Add(98, 98);
                Dict_SSL.Add(99, 99);
                Dict_SSL.Add(100, 100);
                // More collapsing entries: 101 maps to 3, 201 and 202 both map to 46, and 490 maps
                // to 50.
                Dict_SSL.Add(101, 3);
                Dict_SSL.Add(102, 2);
                Dict_SSL.Add(171, 1);
                Dict_SSL.Add(173, 173);
                Dict_SSL.Add(191, 191);
                Dict_SSL.Add(201, 46);
                Dict_SSL.Add(202, 46);
                Dict_SSL.Add(221, 13);
                Dict_SSL.Add(222, 12);
                Dict_SSL.Add(231, 11);
                Dict_SSL.Add(240, 240);
                Dict_SSL.Add(241, 241);
                Dict_SSL.Add(242, 242);
                Dict_SSL.Add(250, 250);
                Dict_SSL.Add(251, 251);
                Dict_SSL.Add(252, 252);
                Dict_SSL.Add(270, 47);
                Dict_SSL.Add(280, 44);
                Dict_SSL.Add(285, 285);
                Dict_SSL.Add(286, 286);
                Dict_SSL.Add(290, 290);
                Dict_SSL.Add(291, 291);
                Dict_SSL.Add(295, 295);
                Dict_SSL.Add(296, 296);
                Dict_SSL.Add(400, 400);
                Dict_SSL.Add(401, 9);
                Dict_SSL.Add(402, 8);
                Dict_SSL.Add(490, 50);
                Dict_SSL.Add(506, 94);
                Dict_SSL.Add(507, 91);
                Dict_SSL.Add(511, 94);
                Dict_SSL.Add(512, 91);
                Dict_SSL.Add(516, 94);
                Dict_SSL.Add(517, 91);
                Dict_SSL.Add(521, 94);
                Dict_SSL.Add(522, 91);
                Dict_SSL.Add(526, 94);
                Dict_SSL.Add(527, 91);
                Dict_SSL.Add(531, 94);
                Dict_SSL.Add(532, 91);
                Dict_SSL.Add(536, 94);
                Dict_SSL.Add(537, 91);
                Dict_SSL.Add(541, 94);
                Dict_SSL.Add(542, 91);
                Dict_SSL.Add(546, 94);
                Dict_SSL.Add(547, 91);
                Dict_SSL.Add(551, 94);
                Dict_SSL.Add(552, 91);
                Dict_SSL.Add(556, 94);
                Dict_SSL.Add(557, 91);
                Dict_SSL.Add(561, 94);
                Dict_SSL.Add(562, 91);
                Dict_SSL.Add(566, 94);
                Dict_SSL.Add(567, 91);
                Dict_SSL.Add(571, 94);
                Dict_SSL.Add(572, 91);
                Dict_SSL.Add(701, 19);
                Dict_SSL.Add(702, 18);
                Dict_SSL.Add(750, 750);
                // The four-digit keys from 6501 on alternate between targets 95 and 92, just as
                // the three-digit keys from 506 to 572 alternate between 94 and 91.
                Dict_SSL.Add(6501, 95);
                Dict_SSL.Add(6502, 92);
                Dict_SSL.Add(6506, 95);
                Dict_SSL.Add(6507, 92);
                Dict_SSL.Add(6511, 95);
                Dict_SSL.Add(6512, 92);
                Dict_SSL.Add(6516, 95);
                Dict_SSL.Add(6517, 92);
                Dict_SSL.Add(6521, 95);
                Dict_SSL.Add(6522, 92);
                Dict_SSL.Add(6526, 95);
                Dict_SSL.Add(6527, 92);
                Dict_SSL.Add(6531, 95);
                Dict_SSL.Add(6532, 92);
                Dict_SSL.Add(6536, 95);
                Dict_SSL.Add(6537, 92);
                Dict_SSL.Add(6541, 95);
                Dict_SSL.Add(6542, 92);
                Dict_SSL.Add(6546, 95);
                Dict_SSL.Add(6547, 92);
                Dict_SSL.Add(6551, 95);
                Dict_SSL.Add(6552, 92);
                Dict_SSL.Add(6556, 95);
                Dict_SSL.Add(6557, 92);
                Dict_SSL.Add(6561, 95);
                Dict_SSL.Add(6562, 92);
                Dict_SSL.Add(6566, 95);
                Dict_SSL.Add(6567, 92);
                Dict_SSL.Add(6751, 95);
                Dict_SSL.Add(6752, 92);
            }
            else if (faktoren.ProviderName.ToLower().Equals("vectronkasse") || faktoren.ProviderName.Equals("Vectron Kassensystem") || faktoren.ProviderName.Equals("bluepos"))
            {
                // Four entries only: 1 maps to 3, 2 to 2, and both 5 and 6 to 1. The first name in
                // the condition above is lower-cased before comparing, while the other two are
                // compared as written.
                Dict_SSL.Add(1, 3);
                Dict_SSL.Add(2, 2);
                Dict_SSL.Add(5, 1);
                Dict_SSL.Add(6, 1);
            }
        }
        #endregion
    }
}
