/*
 * Reads the creditor accounts of one fiscal year from the accounting system's COM objects and
 * turns each account into rows of balances. For every account, one row is produced per
 * Buchungskreis index from 0 to faktoren.BuKrSaldenliste, and each row holds per-period debit
 * (Soll) and credit (Haben) movements. GetSaldenKreditoren creates new instances of this class as
 * its rows. Depending on the faktoren flags, rows are either collected and returned, or appended
 * to a delimited file one at a time. AusgabeHeader and AusgabeAddison render the header and a row
 * with faktoren.Delimiter, so both must list the same columns in the same order.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Linq;
using Addison;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Acts both as one row record and as the producer of such rows; all setters are private, so
    /// the values are filled only inside GetSaldenKreditoren on freshly created instances.
    /// </summary>
    public class AddSaldoKreditoren : IDataItem
    {
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string BEZEICHNUNG { get; private set; }
        public int BUCHUNGSKREIS { get; private set; }
        /// <summary>
        /// EbSaldo, JvkzSoll, JvkZHaben and EndSaldo are copied unrounded from the period
        /// faktoren.PeriodeBis, unlike the rounded monthly columns below.
        /// </summary>
        public double EbSaldo { get; private set; } = 0.00;
        public double JvkzSoll { get; private set; } = 0.00;
        public double JvkZHaben { get; private set; } = 0.00;
        public double EndSaldo { get; private set; } = 0.00;
        public string KontenArt { get; private set; }
        /// <summary>
        /// Soll01..Haben14 hold the movement of each single period; a column stays 0.00 when its
        /// period number is greater than faktoren.PeriodeBis.
        /// </summary>
        public double Soll01 { get; private set; } = 0.00;
        public double Haben01 { get; private set; } = 0.00;
        public double Soll02 { get; private set; } = 0.00;
        public double Haben02 { get; private set; } = 0.00;
        public double Soll03 { get; private set; } = 0.00;
        public double Haben03 { get; private set; } = 0.00;
        public double Soll04 { get; private set; } = 0.00;
        public double Haben04 { get; private set; } = 0.00;
        public double Soll05 { get; private set; } = 0.00;
        public double Haben05 { get; private set; } = 0.00;
        public double Soll06 { get; private set; } = 0.00;
        public double Haben06 { get; private set; } = 0.00;
        public double Soll07 { get; private set; } = 0.00;
        public double Haben07 { get; private set; } = 0.00;
        public double Soll08 { get; private set; } = 0.00;
        public double Haben08 { get; private set; } = 0.00;
        public double Soll09 { get; private set; } = 0.00;
        public double Haben09 { get; private set; } = 0.00;
        public double Soll10 { get; private set; } = 0.00;
        public double Haben10 { get; private set; } = 0.00;
        public double Soll11 { get; private set; } = 0.00;
        public double Haben11 { get; private set; } = 0.00;
        public double Soll12 { get; private set; } = 0.00;
        public double Haben12 { get; private set; } = 0.00;
        public double Soll13 { get; private set; } = 0.00;
        public double Haben13 { get; private set; } = 0.00;
        public double Soll14 { get; private set; } = 0.00;
        public double Haben14 { get; private set; } = 0.00;

        /// <summary>
        /// Returns the collected rows, or an empty list when the mandant has no Fibu project. In
        /// direct-output mode each row is written to disk and removed from the list at once, so the
        /// returned list is empty there. Either way, faktoren.AnzahlSaldenlisteKreditoren is
        /// updated as a side effect.
        /// </summary>
        public List<IDataItem> GetSaldenKreditoren(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            var result = new List<IDataItem>();
            AddProject fibu_project;
            IAddMandant mand;
            AddFibuProjectImp fibu_project2;
            var kreditorkonten = new RwKreditorkonten();
            var fibukonto = new RwFibuKonto();
            var wj = new RwFibuWJ();
            RwBuchungskreisTool BKTool = new RwBuchungskreisTool();

            // The mandant is looked up in addBOManager by its number; the Fibu project obtained
            // here is only tested for null below, while the data itself is read through
            // fibu_project2.
            mand = addBOManager[faktoren.MandantNummer];
            fibu_project = mand.GetFibuProject;
            // Zeitstempel is read from the Faktoren type, not from the instance, so every file
            // named during a run that reads it shares one stamp.
            string datetimeforexport = Faktoren.Zeitstempel;
            string Fileendung = ".csv";
            if (faktoren.OptExportTxt) { Fileendung = ".txt"; }
            var filenameSaldenlisteKreditoren = string.Empty;
            // Example: MandantNummer 12 with OptExportTxt and OptTimestampYes set gives
            // "12_Direkt_Saldenliste_Kreditoren_" + stamp + ".txt"; without the timestamp option
            // the same run always appends to one fixed file name.
            if (faktoren.OptTimestampYes) { filenameSaldenlisteKreditoren = $"{faktoren.MandantNummer}_Direkt_Saldenliste_Kreditoren" + "_" + datetimeforexport + Fileendung; } else { filenameSaldenlisteKreditoren = $"{faktoren.MandantNummer}_Direkt_Saldenliste_Kreditoren" + Fileendung; }

            if (fibu_project != null)
            {
                fibu_project2 = new AddFibuProjectImp();
                fibu_project2.AttachMandantenNr(faktoren.MandantNummer);




                // The fiscal year is chosen by the month and year of faktoren.JahrBis; JahrVon is
                // used only for the output folder and the text columns.
                wj = fibu_project2.get_SearchFibuWJ(faktoren.JahrBis.Month, faktoren.JahrBis.Year);
                kreditorkonten = wj.m_Kreditorkonten;
                // Accounts are walked as a cursor, GetFirst then GetNext, until null is returned;
                // every path through the loop body has to advance the cursor, or the loop never
                // ends.
                fibukonto = kreditorkonten.GetFirst;
                while (fibukonto != null)
                {
                    // Skipped accounts move straight to the next entry. Their COM object is
                    // released before the next is fetched.
                    if (faktoren.ChkSkipSaldenlisten)
                    {
                        // Skipping only applies when ChkSkipSaldenlisten is set; the dictionary is
                        // keyed by the account number string, so the match must be exact.
                        if (steuerung.dictSkipkonten.ContainsKey(fibukonto.m_KontoNr))
                        {
                            if (System.Runtime.InteropServices.Marshal.IsComObject(fibukonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(fibukonto);
                            fibukonto = kreditorkonten.GetNext;
                            continue;
                        }
                    }
                    // A fresh Buchungskreis tool is created for each account, so index settings
                    // left from the previous account's last iteration do not carry over.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(BKTool)) System.Runtime.InteropServices.Marshal.ReleaseComObject(BKTool);
                    BKTool = new RwBuchungskreisTool();
                    // The loop runs BuKrSaldenliste + 1 times. For example, with 2 it runs buk =
                    // 0, 1, 2 and yields up to three rows per account. buk = 0 leaves the fresh
                    // tool untouched.
                    for (var buk = 0; buk <= faktoren.BuKrSaldenliste; buk++)
                    {
                        AddSaldoKreditoren data = new AddSaldoKreditoren();
                        if (buk != 0)
                        {
                            // Because the same tool is reused across iterations, each step turns
                            // off the index the previous iteration turned on (second argument 0)
                            // and turns on the current one (1). For buk = 2 this clears index 1
                            // and sets index 2, leaving one index selected at a time.
                            BKTool.SetBuchungskreis(buk - 1, 0);
                            BKTool.SetBuchungskreis(buk, 1);
                        }
                        // Must run before any balance is read, so that the values below reflect
                        // the Buchungskreis chosen for this iteration.
                        fibukonto.SetBuchungskreis(BKTool);

                        data.BUCHUNGSKREIS = buk;
                        data.Mandant = faktoren.MandantNummer;
                        data.KONTO = fibukonto.m_KontoNr;
                        data.BEZEICHNUNG = fibukonto.m_Kurzbezeichnung;
                        // All four summary values are taken at faktoren.PeriodeBis, which must be
                        // a valid index into these period arrays.
                        data.EbSaldo = Convert.ToDouble(fibukonto.m_AB[faktoren.PeriodeBis]);
                        data.JvkzSoll = Convert.ToDouble(fibukonto.m_SaldoSoll[faktoren.PeriodeBis]);
                        data.JvkZHaben = Convert.ToDouble(fibukonto.m_SaldoHaben[faktoren.PeriodeBis]);
                        data.EndSaldo = Convert.ToDouble(fibukonto.get_m_Saldo(faktoren.PeriodeBis));
                        data.KontenArt = fibukonto.m_Kontenart;
                        // Period 1 needs no subtraction: its running total is already its own
                        // movement.
                        if (1 <= faktoren.PeriodeBis)
                        {
                            data.Soll01 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[1])), 2);
                            data.Haben01 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[1])), 2);
                        }

                        if (2 <= faktoren.PeriodeBis)
                        {
                            // The period arrays are treated as running totals, so one period's
                            // movement is its total minus the previous total, each rounded to
                            // cents first. Example: m_SaldoSoll[1] = 100.004 rounds to 100.00 and
                            // m_SaldoSoll[2] = 250.5 rounds to 250.50, giving Soll02 = 150.50.
                            data.Soll02 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[2])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[1])), 2);
                            data.Haben02 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[2])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[1])), 2);
                        }

                        if (3 <= faktoren.PeriodeBis)
                        {
                            data.Soll03 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[3])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[2])), 2);
                            data.Haben03 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[3])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[2])), 2);
                        }

                        if (4 <= faktoren.PeriodeBis)
                        {
                            data.Soll04 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[4])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[3])), 2);
                            data.Haben04 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[4])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[3])), 2);
                        }

                        if (5 <= faktoren.PeriodeBis)
                        {
                            data.Soll05 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[5])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[4])), 2);
                            data.Haben05 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[5])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[4])), 2);
                        }

                        if (6 <= faktoren.PeriodeBis)
                        {
                            data.Soll06 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[6])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[5])), 2);
                            data.Haben06 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[6])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[5])), 2);
                        }

                        if (7 <= faktoren.PeriodeBis)
                        {
                            data.Soll07 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[7])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[6])), 2);
                            data.Haben07 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[7])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[6])), 2);
                        }

                        if (8 <= faktoren.PeriodeBis)
                        {
                            data.Soll08 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[8])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[7])), 2);
                            data.Haben08 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[8])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[7])), 2);
                        }

                        if (9 <= faktoren.PeriodeBis)
                        {
                            data.Soll09 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[9])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[8])), 2);
                            data.Haben09 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[9])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[8])), 2);
                        }

                        if (10 <= faktoren.PeriodeBis)
                        {
                            data.Soll10 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[10])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[9])), 2);
                            data.Haben10 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[10])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[9])), 2);
                        }

                        if (11 <= faktoren.PeriodeBis)
                        {
                            data.Soll11 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[11])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[10])), 2);
                            data.Haben11 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[11])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[10])), 2);
                        }

                        if (12 <= faktoren.PeriodeBis)
                        {
                            data.Soll12 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[12])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[11])), 2);
                            data.Haben12 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[12])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[11])), 2);
                        }

                        if (13 <= faktoren.PeriodeBis)
                        {
                            data.Soll13 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[13])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[12])), 2);
                            data.Haben13 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[13])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[12])), 2);
                        }

                        // Period 14 is the last one handled; a PeriodeBis above 14 still drives
                        // the summary columns, but it adds no further movement columns.
                        if (14 <= faktoren.PeriodeBis)
                        {
                            data.Soll14 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[14])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoSoll[13])), 2);
                            data.Haben14 = Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[14])), 2) - Math.Round((Convert.ToDouble(fibukonto.m_SaldoHaben[13])), 2);
                        }


                        // Only accounts that report HasBuchungen equal to 1 produce rows; for the
                        // others the filled instance is dropped, and so is each Buchungskreis row.
                        if (fibukonto.HasBuchungen == 1)
                        {
                            result.Add(data);
                            if (faktoren.OptDirektAusgabeJa)
                            {
                                // The target folder is PathExport\Mandant\JahrVon-JahrBis, built
                                // with short date strings in the current culture, and it is
                                // created if it is missing.
                                var pathjahr = System.IO.Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                                if (!System.IO.Directory.Exists(pathjahr)) { System.IO.Directory.CreateDirectory(pathjahr); }
                                var resultdata = new List<string>();

                                // The header text comes from an instance method, so any row serves
                                // as the source. Right now result holds only the current row,
                                // because the list is cleared after every write.
                                var header = result.FirstOrDefault();

                                // The header is added only when the file does not exist yet. Later
                                // rows, and later runs to the same file name, append data lines
                                // without repeating the header.
                                if (!System.IO.File.Exists(System.IO.Path.Combine(pathjahr, filenameSaldenlisteKreditoren))) { resultdata.Add(header.AusgabeHeader(faktoren).ToString()); }
                                foreach (var item in result)
                                {
                                    resultdata.Add(item.AusgabeAddison(faktoren).ToString());
                                }
                                // Lines are appended in the platform's default encoding; each call
                                // opens, writes and closes the file.
                                System.IO.File.AppendAllLines(System.IO.Path.Combine(pathjahr, filenameSaldenlisteKreditoren), resultdata.ToArray(), System.Text.Encoding.Default);
                                // Clearing here keeps only one row in memory and prevents the next
                                // write from repeating rows already written.
                                result.Clear();
                                resultdata.Clear();

                                // In direct mode the counter grows by one per written row; it is
                                // never reset here, so it adds to whatever value it held before
                                // the call.
                                faktoren.AnzahlSaldenlisteKreditoren = faktoren.AnzahlSaldenlisteKreditoren + 1;
                            }

                        }
                    }
                    // Each account's COM object is released before the next is fetched, so
                    // references do not pile up across a long account list. fibukonto must not be used
                    // after this point.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(fibukonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(fibukonto);
                    // The next account is fetched only after the current COM object has been
                    // released.
                    fibukonto = kreditorkonten.GetNext;
                }
                // In collected mode the counter is overwritten with the number of rows gathered.
                // If neither direct-output flag is set, the counter keeps its earlier value.
                if (faktoren.OptDirektAusgabeNein)
                { faktoren.AnzahlSaldenlisteKreditoren = result.Count; }
            }
            return result;

        }

        /// <summary>
        /// Returns the fixed suffix that names this export kind.
        /// </summary>
        public string ExportName()
        {
            return "_Saldenliste_Kreditoren";
        }
        /// <summary>
        /// Builds 41 column names, each followed by the delimiter, the last one included, so the
        /// line ends with a trailing delimiter that matches the rows from AusgabeAddison.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            var Ausgabe = new System.Text.StringBuilder();
            Ausgabe.Append($"Mandant" + faktoren.Delimiter);
            Ausgabe.Append($"Wirtschaftsjahr" + faktoren.Delimiter);
            Ausgabe.Append($"Exportdatum" + faktoren.Delimiter);
            Ausgabe.Append($"KONTO" + faktoren.Delimiter);
            Ausgabe.Append($"BEZEICHNUNG" + faktoren.Delimiter);
            Ausgabe.Append($"BUCHUNGSKREIS" + faktoren.Delimiter);
            Ausgabe.Append($"EbSaldo" + faktoren.Delimiter);
            Ausgabe.Append($"JvkzSoll" + faktoren.Delimiter);
            Ausgabe.Append($"JvkZHaben" + faktoren.Delimiter);
            Ausgabe.Append($"EndSaldo" + faktoren.Delimiter);
            Ausgabe.Append($"KontenArt" + faktoren.Delimiter);
            Ausgabe.Append($"Soll01" + faktoren.Delimiter);
            Ausgabe.Append($"Haben01" + faktoren.Delimiter);
            Ausgabe.Append($"Soll02" + faktoren.Delimiter);
            Ausgabe.Append($"Haben02" + faktoren.Delimiter);
            Ausgabe.Append($"Soll03" + faktoren.Delimiter);
            Ausgabe.Append($"Haben03" + faktoren.Delimiter);
            Ausgabe.Append($"Soll04" + faktoren.Delimiter);
            Ausgabe.Append($"Haben04" + faktoren.Delimiter);
            Ausgabe.Append($"Soll05" + faktoren.Delimiter);
            Ausgabe.Append($"Haben05" + faktoren.Delimiter);
            Ausgabe.Append($"Soll06" + faktoren.Delimiter);
            Ausgabe.Append($"Haben06" + faktoren.Delimiter);
            Ausgabe.Append($"Soll07" + faktoren.Delimiter);
            Ausgabe.Append($"Haben07" + faktoren.Delimiter);
            Ausgabe.Append($"Soll08" + faktoren.Delimiter);
            Ausgabe.Append($"Haben08" + faktoren.Delimiter);
            Ausgabe.Append($"Soll09" + faktoren.Delimiter);
            Ausgabe.Append($"Haben09" + faktoren.Delimiter);
            Ausgabe.Append($"Soll10" + faktoren.Delimiter);
            Ausgabe.Append($"Haben10" + faktoren.Delimiter);
            Ausgabe.Append($"Soll11" + faktoren.Delimiter);
            Ausgabe.Append($"Haben11" + faktoren.Delimiter);
            Ausgabe.Append($"Soll12" + faktoren.Delimiter);
            Ausgabe.Append($"Haben12" + faktoren.Delimiter);
            Ausgabe.Append($"Soll13" + faktoren.Delimiter);
            Ausgabe.Append($"Haben13" + faktoren.Delimiter);
            Ausgabe.Append($"Soll14" + faktoren.Delimiter);
            Ausgabe.Append($"Haben14" + faktoren.Delimiter);
            Ausgabe.Append($"WirtschaftsjahrAnfang" + faktoren.Delimiter);
            Ausgabe.Append($"WirtschaftsjahrEnde" + faktoren.Delimiter);
            return Ausgabe.ToString();
        }
        /// <summary>
        /// Numbers and dates are formatted by the current culture with no fixed number of decimals.
        /// For example, 150.50 is written as 150.5, and its decimal separator follows the culture.
        /// Text fields are written as they are.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            var Ausgabe = new System.Text.StringBuilder();
            Ausgabe.Append($"{Mandant}{faktoren.Delimiter}");
            Ausgabe.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // The export time is taken separately for each row, so rows written during one run can
            // show slightly different times.
            Ausgabe.Append($"{DateTime.Now}{faktoren.Delimiter}");
            Ausgabe.Append(KONTO + faktoren.Delimiter);
            Ausgabe.Append(BEZEICHNUNG + faktoren.Delimiter);
            Ausgabe.Append($"{BUCHUNGSKREIS}{faktoren.Delimiter}");
            Ausgabe.Append($"{EbSaldo}{faktoren.Delimiter}");
            Ausgabe.Append($"{JvkzSoll}{faktoren.Delimiter}");
            Ausgabe.Append($"{JvkZHaben}{faktoren.Delimiter}");
            Ausgabe.Append($"{EndSaldo}{faktoren.Delimiter}");
            Ausgabe.Append(KontenArt + faktoren.Delimiter);
            Ausgabe.Append($"{Soll01}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben01}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll02}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben02}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll03}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben03}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll04}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben04}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll05}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben05}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll06}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben06}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll07}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben07}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll08}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben08}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll09}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben09}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll10}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben10}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll11}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben11}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll12}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben12}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll13}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben13}{faktoren.Delimiter}");
            Ausgabe.Append($"{Soll14}{faktoren.Delimiter}");
            Ausgabe.Append($"{Haben14}{faktoren.Delimiter}");
            // The last two columns hold the full default DateTime text of JahrVon and JahrBis,
            // including the time, unlike the short-date range in the second column.
            Ausgabe.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            Ausgabe.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");
            return Ausgabe.ToString();
        }
    }
}
