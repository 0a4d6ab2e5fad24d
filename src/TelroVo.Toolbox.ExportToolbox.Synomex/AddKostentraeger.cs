/*
 * Exports the cost objects of the client named in Faktoren as delimited rows. GetKostentraeger
 * reads the client's cost-object circle from the Addison controlling API and maps each entry into
 * a new AddKostentraeger instance. With direct output it appends every row to a file straight away
 * and empties the list, otherwise it returns all rows. AusgabeHeader and AusgabeAddison produce
 * matching thirteen-column lines, and Faktoren supplies the delimiter, the paths, the flags and
 * the counter AnzahlKost2.
 */
using Addison.Connect.AKost;
using System;
using System.IO;
using System.Linq;
using Addison.Connect.ABasic;
using System.Text;
using System.Collections.Generic;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One cost-object row; the instance that calls GetKostentraeger only creates new rows and
    /// keeps its own properties unset.
    /// </summary>
    public class AddKostentraeger : IDataItem
    {
        
        public int Mandant { get; private set; }

        public int Nummer { get; private set; }

        public string Bezeichnung { get; private set; }

        public string Kurzbezeichnung { get; private set; }

        /// <summary>
        /// Publicly settable, unlike the other properties; a value of 1 turns Typ into "Bereich".
        /// </summary>
        public int Bereich { get; set; }

        public string Typ { get; private set; }

        public string Verantwortlich { get; private set; }

        public string Leitkostenstelle { get; private set; }

        /// <summary>
        /// Empty by default, and GetKostentraeger clears it again when the read start date matches
        /// the dotted date checked below.
        /// </summary>
        public string Startdatum { get; private set; }  = string.Empty;

        public int Abgerechnet { get; private set; }

        /// <summary>
        /// Filled only for entries whose Abgerechnet flag is 1.
        /// </summary>
        public string AbgerechnetDatum { get; private set; } = string.Empty;

        public string Notiz { get; private set; } = string.Empty;

        public int Vortrag { get; private set; }

        /// <summary>
        /// Produces the rows for faktoren.MandantNummer. The result is empty when the client or the
        /// cost-object circle is missing, and in direct mode, since each row is removed again once
        /// written.
        /// </summary>
        public List<IDataItem> GetKostentraeger(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> AddKostenMandant = new List<IDataItem>();
                        
            IAddMandant clMandant;
            AddControllingProject clControlling;
            AddKostkreis clKostenTraeger;
            AddKostenstelle clKostenstelle = new AddKostenstelle();
            IAddKostenstellenVerwaltung clKostenstellenVerwaltung;
             
            // Colons, spaces and slashes are removed for the file name; other culture-specific
            // characters remain.
            string strDatumZeit = Faktoren.Zeitstempel;
            string endung = ".csv";
            // A ".txt" extension replaces ".csv" when OptExportTxt is on.
            if (faktoren.OptExportTxt) endung = ".txt";
            
            string strDatei = string.Empty;
            // Example: client 7 with timestamps off writes to "7_Direkt_Stamm_Kostentraeger.csv".
            if (faktoren.OptTimestampYes)
                strDatei = faktoren.MandantNummer.ToString() + "_Direkt_Stamm_Kostentraeger" + "_" + strDatumZeit + endung;
            else
                strDatei = faktoren.MandantNummer.ToString() + "_Direkt_Stamm_Kostentraeger" + endung;

            // A null client from the manager's indexer skips reading and leaves the count at zero
            // in collecting mode.
            clMandant = addBOManager[faktoren.MandantNummer];
            if (clMandant != null)
            {
                clControlling = new AddControllingProject();
                // The project is tied to the client number first, so that the circle lookup reads
                // this client.
                clControlling.AttachMandantenNr(faktoren.MandantNummer);
                // Picks the cost-object circle via kstType; the cost-centre objects below are
                // reused for its entries.
                clKostenTraeger = clControlling[(int)kstType.ekstKostentraeger];
                if (clKostenTraeger != null)
                {
                    clKostenstellenVerwaltung = clKostenTraeger.KostenstellenVerwaltung;
                    for (int i = 0; i < clKostenstellenVerwaltung.Count; i++)
                    {
                        AddKostentraeger itemKostenTraeger = new AddKostentraeger();

                        itemKostenTraeger.Mandant = faktoren.MandantNummer;
                        clKostenstelle = clKostenstellenVerwaltung[i];
                        itemKostenTraeger.Nummer = clKostenstelle.Nummer;
                        itemKostenTraeger.Bezeichnung = clKostenstelle.Bezeichnung;
                        itemKostenTraeger.Kurzbezeichnung = clKostenstelle.KurzBezeichnung;
                        itemKostenTraeger.Bereich = clKostenstelle.Bereich;
                        // Example: Bereich 1 gives "Bereich"; every other value gives "Ktr".
                        if (itemKostenTraeger.Bereich == 1)
                            itemKostenTraeger.Typ = "Bereich";
                        else
                            itemKostenTraeger.Typ = "Ktr";
                        itemKostenTraeger.Verantwortlich = clKostenstelle.Verantwortlicher;
                        itemKostenTraeger.Leitkostenstelle = clKostenstelle.Leitkostenstelle.ToString();
                        itemKostenTraeger.Startdatum = clKostenstelle.Startdatum.ToShortDateString();
                        // The check compares culture-formatted text, so it only fires where short
                        // dates use day.month.year with dots.
                        if (itemKostenTraeger.Startdatum == "30.12.1899")
                            itemKostenTraeger.Startdatum = string.Empty;
                        // The out parameter holds the settled-to date; it is formatted only when
                        // the returned flag equals 1.
                        itemKostenTraeger.Abgerechnet = clKostenstelle.GetAbgerechnet(out DateTime gerechnetBis);
                        if (itemKostenTraeger.Abgerechnet == 1)
                            itemKostenTraeger.AbgerechnetDatum = gerechnetBis.ToShortDateString();

                        itemKostenTraeger.Notiz = clKostenstelle.Notiz;

                        itemKostenTraeger.Vortrag = clKostenstelle.Vortrag;

                        AddKostenMandant.Add(itemKostenTraeger);

                        if (faktoren.OptDirektAusgabeJa)
                        {
                            // The folder is built from PathExport, the client number and the
                            // culture-formatted JahrVon and JahrBis dates, and is created on
                            // demand.
                            string strPfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                            if (!Directory.Exists(strPfad))
                                Directory.CreateDirectory(strPfad);

                            List<string> buffer = new List<string>();
                            // The list holds only the item just added, so first is not null.
                            IDataItem first = AddKostenMandant.FirstOrDefault();
                            // Testing for the file before writing adds the header once per file,
                            // no matter how many passes or runs append to it.
                            if (!File.Exists(Path.Combine(strPfad, strDatei)))
                                buffer.Add(first.AusgabeHeader(faktoren).ToString());

                            foreach (IDataItem item in AddKostenMandant)
                            {
                                buffer.Add(item.AusgabeAddison(faktoren).ToString());
                            }

                            // Appends the lines with Encoding.Default, creating the file if
                            // needed.
                            File.AppendAllLines(Path.Combine(strPfad, strDatei), buffer.ToArray(), Encoding.Default);
                            // Emptying the list after each write keeps the next pass from writing
                            // earlier rows again.
                            AddKostenMandant.Clear();
                            buffer.Clear();
                            // One increment per written row; the counter is not reset here.
                            faktoren.AnzahlKost2++;
                        }
                    }
                }
            }
            // In collecting mode the count is the list size; with neither flag set, the count is
            // left as it was.
            if (faktoren.OptDirektAusgabeNein)
                faktoren.AnzahlKost2 = AddKostenMandant.Count;

            return AddKostenMandant;
        }

        /// <summary>
        /// Suffix of this export kind; the direct file uses "_Direkt_Stamm_Kostentraeger".
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Kostentraeger";
        }

        /// <summary>
        /// Header names without a prefix, in the same order as the values, each followed by the
        /// delimiter.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder strBufferHeader = new StringBuilder();

            strBufferHeader.Append("Mandant" + faktoren.Delimiter);
            strBufferHeader.Append("Exportdatum" + faktoren.Delimiter);
            strBufferHeader.Append("Nummer" + faktoren.Delimiter);
            strBufferHeader.Append("Bezeichnung" + faktoren.Delimiter);
            strBufferHeader.Append("Kurzbezeichnung" + faktoren.Delimiter);
            strBufferHeader.Append("Verantwortlich" + faktoren.Delimiter);
            strBufferHeader.Append("Typ" + faktoren.Delimiter);
            strBufferHeader.Append("Vortrag" + faktoren.Delimiter);
            strBufferHeader.Append("Leitkostenstelle" + faktoren.Delimiter);
            strBufferHeader.Append("Startdatum" + faktoren.Delimiter);
            strBufferHeader.Append("Abgerechnet" + faktoren.Delimiter);
            strBufferHeader.Append("AbgerechnetDatum" + faktoren.Delimiter);
            strBufferHeader.Append("Notiz" + faktoren.Delimiter);

            return strBufferHeader.ToString();
        }

        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder strBufferAusgabe = new StringBuilder();

            // string.Format renders Mandant, the current time, Nummer, Vortrag and Abgerechnet in
            // the current culture.
            strBufferAusgabe.Append(string.Format("{0}{1}", Mandant, faktoren.Delimiter));
            // The export time is taken per row when this method runs, not when the row was read.
            strBufferAusgabe.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));
            strBufferAusgabe.Append(string.Format("{0}{1}", Nummer, faktoren.Delimiter));
            strBufferAusgabe.Append(Bezeichnung + faktoren.Delimiter);
            strBufferAusgabe.Append(Kurzbezeichnung + faktoren.Delimiter);
            strBufferAusgabe.Append(Verantwortlich + faktoren.Delimiter);
            strBufferAusgabe.Append(Typ + faktoren.Delimiter);
            strBufferAusgabe.Append(string.Format("{0}{1}", Vortrag, faktoren.Delimiter));
            strBufferAusgabe.Append(Leitkostenstelle + faktoren.Delimiter);
            strBufferAusgabe.Append(Startdatum + faktoren.Delimiter);
            strBufferAusgabe.Append(string.Format("{0}{1}", Abgerechnet, faktoren.Delimiter));
            strBufferAusgabe.Append(AbgerechnetDatum + faktoren.Delimiter);
            strBufferAusgabe.Append(Notiz + faktoren.Delimiter);

            return strBufferAusgabe.ToString();
        }

    }

}
