/*
 * Reads every sub-account of one client's financial-accounting data and turns each into a row for
 * a delimited text export. GetUnterkontenstamm walks the general-ledger accounts of the fiscal
 * year that contains faktoren.JahrVon. For each account flagged as having sub-accounts, it builds
 * one AddUnterkonto per sub-account. With direct output on, each item is appended to a file at
 * once and the list is emptied; otherwise all items are collected and returned. AusgabeHeader and
 * AusgabeAddison produce matching 20-column lines, and AusgabeHeader must be written first for a
 * new file.
 */
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Instances are created only inside GetUnterkontenstamm, because every setter is private; one
    /// instance holds one sub-account together with fields copied from its parent account.
    /// </summary>
    public class AddUnterkonto : IDataItem
    {
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string UKTO_KONTONR { get; private set; }
        public string UKTO_KONTOBEZEICHNUNG { get; private set; }
        public string KURZBEZ { get; private set; }
        public string KONTENART { get; private set; }

        /// <summary>
        /// The twelve balances default to 0, so a sub-account whose values are never assigned still
        /// prints 0 in every balance column.
        /// </summary>
        public double UKTO_Saldo1 { get; private set; } = 0;
        public double UKTO_Saldo2 { get; private set; } = 0;
        public double UKTO_Saldo3 { get; private set; } = 0;
        public double UKTO_Saldo4 { get; private set; } = 0;
        public double UKTO_Saldo5 { get; private set; } = 0;
        public double UKTO_Saldo6 { get; private set; } = 0;
        public double UKTO_Saldo7 { get; private set; } = 0;
        public double UKTO_Saldo8 { get; private set; } = 0;
        public double UKTO_Saldo9 { get; private set; } = 0;
        public double UKTO_Saldo10 { get; private set; } = 0;
        public double UKTO_Saldo11 { get; private set; } = 0;
        public double UKTO_Saldo12 { get; private set; } = 0;



        /// <summary>
        /// Returns an empty list when direct output is on, because the list is cleared after each
        /// row is written; only with direct output off do the returned items reach the caller.
        /// </summary>
        public List<IDataItem> GetUnterkontenstamm(Steuerung steuerung, Addison.Connect.ABasic.AddBOManager addBOManager, Faktoren faktoren)
        {

            int i = 0;
            List<IDataItem> unterkontenliste = new List<IDataItem>();
            Addison.Connect.ABasic.AddProject projekt;
            Addison.Connect.ABasic.IAddMandant mandant;
            Addison.Connect.AFibu.AddFibuProjectImp rwFibuProjektTest;
            Addison.Connect.AFibu.RwSachkonten rwSachkonten = new RwSachkonten();
            RwUnterkonto rwUnterkonto = new RwUnterkonto();
            Addison.Connect.AFibu.RwFibuKonto rwFibuKonto = new RwFibuKonto();
            Addison.Connect.AFibu.RwFibuWJ rwFibuWJDE = new RwFibuWJ();
            i = faktoren.MandantNummer;
            mandant = addBOManager[i];
            projekt = mandant.GetFibuProject;

            string Timestamp = Faktoren.Zeitstempel;

            string EndungCSV = ".csv";
            // The delimiter content is the same for both extensions; only the file suffix changes.
            if (faktoren.OptExportTxt)
            {
                EndungCSV = ".txt";
            }

            string Dateiname = string.Empty;
            if (faktoren.OptTimestampYes)
            {
                // For client 10050 this gives "10050_Direkt_Stamm_Unterkonten_" + Zeitstempel +
                // ".csv". Every call in one run shares the static Zeitstempel, so all rows land in
                // the same file.
                Dateiname = string.Format("{0}{1}{2}{3}{4}", faktoren.MandantNummer, "_Direkt_Stamm_Unterkonten", "_", Timestamp, EndungCSV);
            }
            else
            {
                Dateiname = string.Format("{0}{1}{2}", faktoren.MandantNummer, "_Direkt_Stamm_Unterkonten", EndungCSV);
            }


            // Reading only runs when the client has a fibu project. The walk itself uses a
            // separate AddFibuProjectImp attached to the same client number.
            if (projekt != null)
            {

                rwFibuProjektTest = new AddFibuProjectImp();
                rwFibuProjektTest.AttachMandantenNr(i);
                // The fiscal year is looked up by the month and year of JahrVon only; the day is
                // ignored.
                rwFibuWJDE = rwFibuProjektTest.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                rwSachkonten = rwFibuWJDE.m_Sachkonten;
                rwFibuKonto = rwSachkonten.GetFirst;

                // GetFirst and GetNext return null after the last account, which ends the loop.
                while (rwFibuKonto != null)
                {
                    // Only accounts whose flag is exactly 1 are searched for sub-accounts; any
                    // other value skips straight to the next account.
                    if (rwFibuKonto.m_HasUnterkonten == 1)
                    {
                        rwUnterkonto = rwFibuKonto.GetFirstUnterkonto;
                        while (rwUnterkonto != null)
                        {
                            AddUnterkonto unterkonto = new AddUnterkonto();
                            unterkonto.Mandant = faktoren.MandantNummer;
                            unterkonto.KONTO = rwFibuKonto.m_KontoNr;
                            unterkonto.KURZBEZ = rwFibuKonto.m_Kurzbezeichnung;
                            unterkonto.UKTO_KONTONR = rwUnterkonto.m_Nummer;
                            unterkonto.UKTO_KONTOBEZEICHNUNG = rwUnterkonto.m_Bezeichnung;
                            unterkonto.KONTENART = rwFibuKonto.m_Kontenart;

                            unterkonto.UKTO_Saldo1 = Convert.ToDouble(rwUnterkonto[1]);
                            unterkonto.UKTO_Saldo2 = Convert.ToDouble(rwUnterkonto[2]);
                            unterkonto.UKTO_Saldo3 = Convert.ToDouble(rwUnterkonto[3]);
                            unterkonto.UKTO_Saldo4 = Convert.ToDouble(rwUnterkonto[4]);
                            unterkonto.UKTO_Saldo5 = Convert.ToDouble(rwUnterkonto[5]);
                            unterkonto.UKTO_Saldo6 = Convert.ToDouble(rwUnterkonto[6]);
                            unterkonto.UKTO_Saldo7 = Convert.ToDouble(rwUnterkonto[7]);
                            unterkonto.UKTO_Saldo8 = Convert.ToDouble(rwUnterkonto[8]);
                            unterkonto.UKTO_Saldo9 = Convert.ToDouble(rwUnterkonto[9]);
                            unterkonto.UKTO_Saldo10 = Convert.ToDouble(rwUnterkonto[10]);
                            unterkonto.UKTO_Saldo11 = Convert.ToDouble(rwUnterkonto[11]);
                            unterkonto.UKTO_Saldo12 = Convert.ToDouble(rwUnterkonto[12]);


                            unterkontenliste.Add(unterkonto);

                            if (faktoren.OptDirektAusgabeJa)
                            {
                                // The folder is PathExport\client number\JahrVon-JahrBis, both
                                // dates in short-date format. It is created on first use.
                                string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                                if (!Directory.Exists(Pfad))
                                {
                                    Directory.CreateDirectory(Pfad);
                                }

                                List<string> Zeilen = new List<string>();

                                // In direct mode the list holds only the current item here,
                                // because it is cleared after every write; it supplies the header.
                                IDataItem unterkontodaten = unterkontenliste.FirstOrDefault();

                                // The header is written only when the file does not exist yet. A
                                // rerun with the same name, for example when timestamps are off,
                                // appends rows under the existing header.
                                if (!File.Exists(Path.Combine(Pfad, Dateiname)))
                                {
                                    Zeilen.Add(unterkontodaten.AusgabeHeader(faktoren).ToString());

                                }

                                foreach (IDataItem eindatenzeile in unterkontenliste)
                                {
                                    Zeilen.Add(eindatenzeile.AusgabeAddison(faktoren).ToString());
                                }

                                // Rows are appended in the system's default ANSI encoding.
                                File.AppendAllLines(Path.Combine(Pfad, Dateiname), Zeilen.ToArray(), Encoding.Default);



                                // Clearing here keeps the next loop pass from writing this row a
                                // second time.
                                unterkontenliste.Clear();
                                Zeilen.Clear();
                                // In direct mode the counter grows by one per written row. It is
                                // not reset here, so the caller must zero it beforehand if a fresh
                                // count is wanted.
                                faktoren.AnzahlUnterkonten++;

                            }


                            // Each COM wrapper is released before the next sub-account is fetched,
                            // so the native objects do not pile up during the walk.
                            if (Marshal.IsComObject(rwUnterkonto)) Marshal.ReleaseComObject(rwUnterkonto);

                            rwUnterkonto = rwFibuKonto.GetNextUnterkonto;
                        }

                    }
                    if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto);
                    rwFibuKonto = rwSachkonten.GetNext;
                }
            }


            // Without direct output, the count comes from the collected list. When neither option
            // is set, AnzahlUnterkonten is left unchanged.
            if ((faktoren.OptDirektAusgabeNein))
            {
                faktoren.AnzahlUnterkonten = unterkontenliste.Count;
            }
            return unterkontenliste;
        }

        /// <summary>
        /// This suffix differs from the file name built in GetUnterkontenstamm, which carries
        /// "_Direkt" in front.
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Unterkonten";
        }

        /// <summary>
        /// Every column, including the last, is followed by the delimiter, so each line ends with a
        /// trailing delimiter. The column order must match AusgabeAddison.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder unterkontoPool = new StringBuilder();
            unterkontoPool.Append("Mandant" + faktoren.Delimiter);
            unterkontoPool.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            unterkontoPool.Append("Exportdatum" + faktoren.Delimiter);

            unterkontoPool.Append("KONTO" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_KONTONR" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_KONTOBEZEICHNUNG" + faktoren.Delimiter);
            unterkontoPool.Append("KURZBEZ" + faktoren.Delimiter);
            unterkontoPool.Append("KONTENART" + faktoren.Delimiter);


            unterkontoPool.Append("UKTO_Saldo1" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo2" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo3" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo4" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo5" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo6" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo7" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo8" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo9" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo10" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo11" + faktoren.Delimiter);
            unterkontoPool.Append("UKTO_Saldo12" + faktoren.Delimiter);

            unterkontoPool.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            unterkontoPool.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);
            return unterkontoPool.ToString();
        }


        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder unterkontoPool = new StringBuilder();

            unterkontoPool.Append(string.Format("{0}{1}", this.Mandant, faktoren.Delimiter));
            // The "Wirtschaftsjahr" column joins both dates in short-date format, giving the same
            // text as the export folder name.
            unterkontoPool.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // "Exportdatum" is the time at which the line is formatted, not when the data was
            // read, so rows in one file can differ.
            unterkontoPool.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));

            unterkontoPool.Append(this.KONTO + faktoren.Delimiter);
            unterkontoPool.Append(this.UKTO_KONTONR + faktoren.Delimiter);
            unterkontoPool.Append(this.UKTO_KONTOBEZEICHNUNG + faktoren.Delimiter);
            unterkontoPool.Append(this.KURZBEZ + faktoren.Delimiter);
            unterkontoPool.Append(this.KONTENART + faktoren.Delimiter);

            // string.Format applies the current culture, so decimal separators follow the
            // machine's settings. The delimiter setting must not collide with them.
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo1, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo2, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo3, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo4, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo5, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo6, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo7, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo8, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo9, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo10, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo11, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", this.UKTO_Saldo12, faktoren.Delimiter));

            // These two columns print the full DateTime, including the time, rather than the short
            // dates used in the Wirtschaftsjahr column.
            unterkontoPool.Append(string.Format("{0}{1}", faktoren.JahrVon, faktoren.Delimiter));
            unterkontoPool.Append(string.Format("{0}{1}", faktoren.JahrBis, faktoren.Delimiter));

            return unterkontoPool.ToString();
        }


    }
}
