/*
 * Exports the open items of every creditor account in one fiscal year of a client from the
 * accounting COM objects as delimited rows. GetOffenePostenKreditoren locates the fiscal year by
 * the month and year of JahrVon, walks the creditor accounts, runs one open-item search per
 * account and turns each hit into a new instance, normalising old dates and cleaning free texts.
 * In direct output mode every row is appended to its file immediately and the list is emptied
 * again; otherwise the whole list is returned for later writing. AusgabeHeader and AusgabeAddison
 * must keep the same column order, because the header is produced by the first item and the data
 * rows by every item.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Works both as the fetcher, through GetOffenePostenKreditoren, and as a single output row;
    /// rows are new instances filled inside that method, so the private setters suffice, and the
    /// instance the fetch is called on keeps its defaults.
    /// </summary>
    public class AddOffenerPostenKreditoren : IDataItem
    {
        #region Properties

        public Int32 Mandant { get; private set; } = 0;
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        /// <summary>
        /// Filled from the document date; a year of 1753 or earlier is replaced by 30.12.1899
        /// 00:00:01 during the fetch, as is NETTODATUM.
        /// </summary>
        public DateTime BELEGDATUM { get; private set; }
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public DateTime NETTODATUM { get; private set; }
        public double BETRAG { get; private set; } = 0;
        public string GEGENKONTO { get; private set; } = string.Empty;
        /// <summary>
        /// At most 255 characters after line breaks became spaces and, if the option is on,
        /// semicolons were replaced.
        /// </summary>
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public Int32 MAHNSTUFE { get; private set; } = 0;
        public string MAHNSTATUS { get; private set; } = string.Empty;
        /// <summary>
        /// The reminder dates come from indexes 0, 1 and 2 of the open item and share the 1753 year
        /// check with BELEGDATUM.
        /// </summary>
        public DateTime MAHNDATUM0 { get; private set; }
        public DateTime MAHNDATUM1 { get; private set; }
        public DateTime MAHNDATUM2 { get; private set; }
        public Int32 MAHNSPERRE { get; private set; } = 0;
        /// <summary>
        /// Remains empty when the open item's tax kind is null, because only a non-null value is
        /// assigned.
        /// </summary>
        public string STEUERART { get; private set; } = string.Empty;
        public double STEUERPROZENT { get; private set; } = 0;
        public Int32 WHRGID { get; private set; } = 0;
        public decimal WKURS { get; private set; } = 0;
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        /// <summary>
        /// Remains empty for a null or empty note; otherwise at most 250 characters, with
        /// semicolons, CR and LF replaced by spaces.
        /// </summary>
        public string VERMERK { get; private set; } = string.Empty;

        #endregion

        #region Specific Methods

        /// <summary>
        /// The list comes back empty when the client has no accounting project, and also in direct
        /// output mode, since each row is cleared from the list once written. The counter on
        /// faktoren is maintained in both modes, either per written row or from the final list
        /// count.
        /// </summary>
        public List<IDataItem> GetOffenePostenKreditoren(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> liste = new List<IDataItem>();

            AddProject addProject;
            IAddMandant addMandant;
            AddFibuProjectImp addFibuProjectImp;
            RwKreditorkonten kreditorkonten = new RwKreditorkonten();
            RwFibuKonto konto = new RwFibuKonto();
            RwFibuWJ fibuWJ = new RwFibuWJ();

            // Serves only to check that the client has an accounting project; the fiscal year is
            // read through a separate AddFibuProjectImp attached to the same client number.
            addMandant = addBOManager[faktoren.MandantNummer];
            addProject = addMandant.GetFibuProject;

            RwOPSuche opSuche;
            RwOP offenePoste;

            // Read once so all rows of this run share one file name. Example: client 12 with
            // timestamp on and TXT off yields 12_Direkt_OffenePosten_Kreditoren_, the timestamp
            // and .csv.
            string dtime = Faktoren.Zeitstempel;
            string extension = ".csv";
            if (faktoren.OptExportTxt) { extension = ".txt"; }
            string filename = string.Empty;
            if (faktoren.OptTimestampYes) { filename = faktoren.MandantNummer + "_Direkt_OffenePosten_Kreditoren" + "_" + dtime + extension; }
            else { filename = faktoren.MandantNummer + "_Direkt_OffenePosten_Kreditoren" + extension; }

            // With no accounting project the loop is skipped, the list stays empty and in list
            // mode the counter ends at 0.
            if (addProject != null)
            {
                addFibuProjectImp = new AddFibuProjectImp();
                addFibuProjectImp.AttachMandantenNr(faktoren.MandantNummer);
                // Only the month and year of JahrVon select the fiscal year; JahrBis is used just
                // for the folder name and the output columns.
                fibuWJ = addFibuProjectImp.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);

                kreditorkonten = fibuWJ.m_Kreditorkonten;
                konto = kreditorkonten.GetFirst;

                // The creditor accounts are walked with GetFirst and GetNext until null comes
                // back.
                while (konto != null)
                {
                    // Each account gets its own search, released after its items are read; the
                    // range flag is set to 0 before SearchBelegNr runs with the account number and
                    // the pattern *.
                    opSuche = fibuWJ.CreateOPSuche;
                    opSuche.m_AusgezifferterBereich = 0;
                    opSuche.SearchBelegNr(konto.m_KontoNr, "*");

                    // Results are read by index starting at 0 until get_GetAt returns null.
                    int k = 0;
                    offenePoste = opSuche.get_GetAt(k);
                    while (offenePoste != null)
                    {
                        var addOffenerPostenKreditoren = new AddOffenerPostenKreditoren();

                        addOffenerPostenKreditoren.Mandant = faktoren.MandantNummer;
                        addOffenerPostenKreditoren.KONTO = konto.m_KontoNr;
                        // Only semicolons in the short name are replaced; line breaks stay.
                        if(faktoren.ChkSemikolonStammdaten) { addOffenerPostenKreditoren.KURZBEZ = konto.m_Kurzbezeichnung.Replace(";", faktoren.ReplaceCharStammdaten); }
                        else { addOffenerPostenKreditoren.KURZBEZ = konto.m_Kurzbezeichnung; }
                        addOffenerPostenKreditoren.BELEGNUMMER1 = offenePoste.m_BelegNr;
                        addOffenerPostenKreditoren.BELEGNUMMER2 = offenePoste.m_BelegNr2;
                        addOffenerPostenKreditoren.BELEGDATUM = offenePoste.m_BelegDatum;
                        // Any date with a year up to 1753, for example DateTime.MinValue in year
                        // 1, is set to 30.12.1899 00:00:01; a 1754 date passes unchanged.
                        if (!(addOffenerPostenKreditoren.BELEGDATUM.Year > 1753)) { addOffenerPostenKreditoren.BELEGDATUM = new DateTime(1899, 12, 30, 0, 0, 1); }
                        addOffenerPostenKreditoren.NETTODATUM = offenePoste.m_NettoFaelligkeit;
                        if (!(addOffenerPostenKreditoren.NETTODATUM.Year > 1753)) { addOffenerPostenKreditoren.NETTODATUM = new DateTime(1899, 12, 30, 0, 0, 1); }
                        if (faktoren.ChkSemikolonBuchungstext)
                        {
                            // Replacement of semicolons, CR and LF happens before the cut to 255
                            // characters, so a multi-character replacement cannot make the stored
                            // text exceed the limit. Example: 280 characters are reduced to the
                            // first 255.
                            addOffenerPostenKreditoren.BUCHUNGSTEXT = offenePoste.m_Buchungstext.Replace(";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                            if (addOffenerPostenKreditoren.BUCHUNGSTEXT.Length > 255) { addOffenerPostenKreditoren.BUCHUNGSTEXT = addOffenerPostenKreditoren.BUCHUNGSTEXT.Substring(0, 255); }
                        }
                        else
                        {
                            // Same cleanup without replacing semicolons, which therefore remain in
                            // the text.
                            addOffenerPostenKreditoren.BUCHUNGSTEXT = offenePoste.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                            if (addOffenerPostenKreditoren.BUCHUNGSTEXT.Length > 255) { addOffenerPostenKreditoren.BUCHUNGSTEXT = addOffenerPostenKreditoren.BUCHUNGSTEXT.Substring(0, 255); }
                        }
                        addOffenerPostenKreditoren.GEGENKONTO = offenePoste.m_Gegenkonto;
                        addOffenerPostenKreditoren.KOST1 = offenePoste.m_Kost1;
                        addOffenerPostenKreditoren.KOST2 = offenePoste.m_Kost2;
                        addOffenerPostenKreditoren.BETRAG = Convert.ToDouble(offenePoste.m_Betrag);
                        addOffenerPostenKreditoren.MAHNSTUFE = offenePoste.m_Mahnstufe;

                        // The indexer returns the reminder dates for levels 0, 1 and 2, each run
                        // through the 1753 check.
                        addOffenerPostenKreditoren.MAHNDATUM0 = offenePoste[0];
                        if (!(addOffenerPostenKreditoren.MAHNDATUM0.Year > 1753)) { addOffenerPostenKreditoren.MAHNDATUM0 = new DateTime(1899, 12, 30, 0, 0, 1); }
                        addOffenerPostenKreditoren.MAHNDATUM1 = offenePoste[1];
                        if (!(addOffenerPostenKreditoren.MAHNDATUM1.Year > 1753)) { addOffenerPostenKreditoren.MAHNDATUM1 = new DateTime(1899, 12, 30, 0, 0, 1); }
                        addOffenerPostenKreditoren.MAHNDATUM2 = offenePoste[2];
                        if (!(addOffenerPostenKreditoren.MAHNDATUM2.Year > 1753)) { addOffenerPostenKreditoren.MAHNDATUM2 = new DateTime(1899, 12, 30, 0, 0, 1); }

                        addOffenerPostenKreditoren.MAHNSTATUS = offenePoste.m_MahnStatus;
                        addOffenerPostenKreditoren.MAHNSPERRE = offenePoste.m_IsMahnungGesperrt;
                        // On a null tax kind the empty-string default is kept.
                        if(offenePoste.m_Steuerart != null) { addOffenerPostenKreditoren.STEUERART = offenePoste.m_Steuerart; }
                        addOffenerPostenKreditoren.STEUERPROZENT = offenePoste.m_SteuerProzentsatz;
                        addOffenerPostenKreditoren.WHRGID = offenePoste.m_WaehrungsID;
                        addOffenerPostenKreditoren.WKURS = offenePoste.m_WaehrungsKurs;
                        addOffenerPostenKreditoren.ZAHLSTATUS = offenePoste.m_Zahlstatus;

                        // Taken from the account's person data, so all items of one account share
                        // the same payment kind.
                        addOffenerPostenKreditoren.ZAHLUNGSART = konto.m_pPersonenKontoData.m_Zahlungsart;
                        if (!String.IsNullOrEmpty(offenePoste.m_Vermerk))
                        {
                            // Notes of 250 characters or more are cut to the first 250 before
                            // cleaning; shorter ones are cleaned in full. Semicolons become spaces
                            // here no matter how ChkSemikolonBuchungstext is set. Example: 300
                            // characters give 250, 200 stay 200.
                            if (!(offenePoste.m_Vermerk.Length < 250)) { addOffenerPostenKreditoren.VERMERK = offenePoste.m_Vermerk.Substring(0, 250).Replace(";", " ").Replace("\r", " ").Replace("\n", " "); }
                            else { addOffenerPostenKreditoren.VERMERK = offenePoste.m_Vermerk.Replace("\r", " ").Replace(";", " ").Replace("\n", " "); }
                        }

                        liste.Add(addOffenerPostenKreditoren);       

                        //START Schreiben der Ausgabe in List<string> und anschließendem Schreiben in die entsprechende Datei
                        if (faktoren.OptDirektAusgabeJa)
                        {
                            // The target folder is PathExport, then the client number, then both
                            // short dates joined by a dash; it is created when missing.
                            string directory = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                            if (!Directory.Exists(directory)) { Directory.CreateDirectory(directory); }

                            List<string> lines = new List<string>();
                            // The list contains only the item just added, because it is cleared
                            // after every write, so this is not null and writes the header only
                            // while the file is still missing.
                            IDataItem firstOfItem = liste.FirstOrDefault();
                            if (!File.Exists(Path.Combine(directory, filename))) { lines.Add(firstOfItem.AusgabeHeader(faktoren).ToString()); }

                            // Adds exactly one data row each pass, for the same reason.
                            foreach (IDataItem item in liste) { lines.Add(item.AusgabeAddison(faktoren).ToString()); }

                            // Appends in the system's default encoding; an existing file of the
                            // same name from an earlier run is extended without another header
                            // rather than overwritten.
                            File.AppendAllLines(Path.Combine(directory, filename), lines.ToArray(), Encoding.Default);
                            liste.Clear();
                            lines.Clear();

                            // Incremented once per written row, so at the end it matches the
                            // number of open items written.
                            faktoren.AnzahlOffenePostenKreditoren += 1;
                        }
                        //ENDE Schreiben der Ausgabe in List<string> und anschließendem Schreiben in die entsprechende Datei
                        if (Marshal.IsComObject(offenePoste)) Marshal.ReleaseComObject(offenePoste);
                        k++;
                        offenePoste = opSuche.get_GetAt(k);
                    }
                    // Search and account are released only once all their items are read, since
                    // the item loop still takes the short name and payment kind from konto.
                    if (Marshal.IsComObject(opSuche)) Marshal.ReleaseComObject(opSuche);
                    if (Marshal.IsComObject(konto)) Marshal.ReleaseComObject(konto);
                    konto = kreditorkonten.GetNext;
                }
            }

            // In list mode the counter becomes the list length; in direct mode it was counted per
            // row and the list is already empty.
            if(faktoren.OptDirektAusgabeNein) { faktoren.AnzahlOffenePostenKreditoren = liste.Count; }

            return liste;
        }

        /// <summary>
        /// Returns a fixed name suffix for this export, without the _Direkt part found in the
        /// direct-output file name.
        /// </summary>
        public string ExportName()
        {
            return "_OffenePosten_Kreditoren";
        }
        #endregion

        #region Output Methods

        /// <summary>
        /// Produces the header row of 29 column names, every one followed by the delimiter
        /// including the last. The order has to match AusgabeAddison exactly; GEGENKONTO precedes
        /// BETRAG here, which differs from the property order.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            var result = new StringBuilder();

            result.Append("Mandant" + faktoren.Delimiter);
            result.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            result.Append("Exportdatum" + faktoren.Delimiter);
            result.Append("KONTO" + faktoren.Delimiter);
            result.Append("KURZBEZ" + faktoren.Delimiter);
            result.Append("BELEGDATUM" + faktoren.Delimiter);
            result.Append("BELEGNUMMER1" + faktoren.Delimiter);
            result.Append("BELEGNUMMER2" + faktoren.Delimiter);
            result.Append("NETTODATUM" + faktoren.Delimiter);
            result.Append("GEGENKONTO" + faktoren.Delimiter);
            result.Append("BETRAG" + faktoren.Delimiter);
            result.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            result.Append("KOST1" + faktoren.Delimiter);
            result.Append("KOST2" + faktoren.Delimiter);
            result.Append("MAHNSTUFE" + faktoren.Delimiter);
            result.Append("MAHNDATUM0" + faktoren.Delimiter);
            result.Append("MAHNDATUM1" + faktoren.Delimiter);
            result.Append("MAHNDATUM2" + faktoren.Delimiter);
            result.Append("MAHNSTATUS" + faktoren.Delimiter);
            result.Append("MAHNSPERRE" + faktoren.Delimiter);
            result.Append("STEUERART" + faktoren.Delimiter);
            result.Append("STEUERPROZENT" + faktoren.Delimiter);
            result.Append("WHRGID" + faktoren.Delimiter);
            result.Append("WKURS" + faktoren.Delimiter);
            result.Append("ZAHLSTATUS" + faktoren.Delimiter);
            result.Append("ZAHLUNGSART" + faktoren.Delimiter);
            result.Append("VERMERK" + faktoren.Delimiter);
            result.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            result.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

            return result.ToString();
        }

        /// <summary>
        /// Produces one data row in the 29-column order of AusgabeHeader, each value followed by
        /// the delimiter. Interpolated dates and numbers use the current culture; null strings such
        /// as KOST2 give empty fields.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            var result = new StringBuilder();

            result.Append($"{Mandant}{faktoren.Delimiter}");
            // The Wirtschaftsjahr column joins both short dates with a dash, matching the export
            // folder name.
            result.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // Exportdatum is read when the row is built, so rows written one at a time in direct
            // mode may show different times.
            result.Append($"{DateTime.Now}{faktoren.Delimiter}");
            result.Append(KONTO + faktoren.Delimiter);
            result.Append(KURZBEZ + faktoren.Delimiter);
            result.Append($"{BELEGDATUM}{faktoren.Delimiter}");
            result.Append(BELEGNUMMER1 + faktoren.Delimiter);
            result.Append(BELEGNUMMER2 + faktoren.Delimiter);
            result.Append($"{NETTODATUM}{faktoren.Delimiter}");
            result.Append(GEGENKONTO + faktoren.Delimiter);
            result.Append($"{BETRAG}{faktoren.Delimiter}");
            result.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            result.Append(KOST1 + faktoren.Delimiter);
            result.Append(KOST2 + faktoren.Delimiter);
            result.Append($"{MAHNSTUFE}{faktoren.Delimiter}");
            result.Append($"{MAHNDATUM0}{faktoren.Delimiter}");
            result.Append($"{MAHNDATUM1}{faktoren.Delimiter}");
            result.Append($"{MAHNDATUM2}{faktoren.Delimiter}");
            result.Append(MAHNSTATUS + faktoren.Delimiter);
            result.Append($"{MAHNSPERRE}{faktoren.Delimiter}");
            result.Append(STEUERART + faktoren.Delimiter);
            result.Append($"{STEUERPROZENT}{faktoren.Delimiter}");
            result.Append($"{WHRGID}{faktoren.Delimiter}");
            result.Append($"{WKURS}{faktoren.Delimiter}");
            result.Append(ZAHLSTATUS + faktoren.Delimiter);
            result.Append(ZAHLUNGSART + faktoren.Delimiter);
            result.Append(VERMERK + faktoren.Delimiter);
            // The final two columns carry the complete JahrVon and JahrBis values with time,
            // unlike the short-date column earlier in the row.
            result.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            result.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");

            return result.ToString();
        }

        #endregion
    }
}
