/*
 * Exports the cleared open items of every debtor account in one client's fiscal year. It walks the
 * accounting COM objects account by account and item by item, and copies each item into a new
 * instance of this class, cleaning dates and text along the way. Items are kept either unfiltered
 * or only when they fall within a configured account range and clearing date range. In
 * direct-output mode each kept item is appended to a delimited file at once; otherwise all items
 * are collected and returned. AusgabeHeader and AusgabeAddison build the header and row strings
 * with the same column order, and the item count is reported back through faktoren.
 */
using Addison.Connect.ABasic;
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
    /// One instance both runs the export and stands for one exported item; the instances created
    /// inside GetAusgeziffertePostenDebitoren are filled through the private setters and then
    /// formatted by AusgabeAddison.
    /// </summary>
    public class AddAusgeziffertDebitoren : IDataItem
    {
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        public DateTime BELEGDATUM { get; private set; }
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public DateTime NETTODATUM { get; private set; }
        public string GEGENKONTO { get; private set; } = string.Empty;
        public double BETRAG { get; private set; }
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public int MAHNSTUFE { get; private set; }
        public DateTime MAHNDATUM0 { get; private set; }
        public DateTime MAHNDATUM1 { get; private set; }
        public DateTime MAHNDATUM2 { get; private set; }
        public string MAHNSTATUS { get; private set; } = string.Empty;
        public int MAHNSPERRE { get; private set; }
        /// <summary>
        /// Keeps its empty default when the item's m_Steuerart is null.
        /// </summary>
        public string STEUERART { get; private set; } = string.Empty;
        public double STEUERPROZENT { get; private set; }
        public int WHRGID { get; private set; }
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        /// <summary>
        /// Keeps its empty default when the item's m_Vermerk is null or empty.
        /// </summary>
        public string VERMERK { get; private set; } = string.Empty;
        /// <summary>
        /// Clearing date of the item; the filter below checks this value against the configured
        /// date range.
        /// </summary>
        public DateTime Auszifferungsdatum { get; private set; }

        /// <summary>
        /// Returns the collected items. In direct-output mode the list is cleared after every item,
        /// so the method returns an empty list and the file holds the data. When the client has no
        /// fiscal project, nothing is read and the list comes back empty.
        /// </summary>
        public List<IDataItem> GetAusgeziffertePostenDebitoren(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> exportData = new List<IDataItem>();

            AddProject bmProject;
            IAddMandant bmMandant;
            AddFibuProjectImp objAddFibuProjectImp;
            RwDebitorkonten objRwDebitoren = new RwDebitorkonten();
            RwFibuKonto objRwDebitorenKonto = new RwFibuKonto();
            RwFibuWJ objRwFibuWj = new RwFibuWJ();
            RwOPSuche ofpSuche;
            RwOP OP;
            int indexop;
            // The timestamp comes from the current culture's date format. Colons, spaces and '/'
            // become dashes so the result can be used in a file name.
            string datetime = Faktoren.Zeitstempel;
            string file = ".csv";
            // The extension is the only difference between the two output formats; the delimiter
            // comes from faktoren in both cases.
            if (faktoren.OptExportTxt)
            {
                file = ".txt";
            }

            var exportDateiName = string.Empty;
            // For client 12 the name becomes
            // "12_Direkt_AusgeziffertePosten_Debitoren_<stamp>.csv". Without the stamp the name
            // stays the same on every run, so a later run appends to the existing file because it
            // is written with AppendAllLines.
            if (faktoren.OptTimestampYes)
            {
                exportDateiName = faktoren.MandantNummer + "_Direkt_AusgeziffertePosten_Debitoren" + "_" + datetime + file;
            }
            else
            {
                exportDateiName = faktoren.MandantNummer + "_Direkt_AusgeziffertePosten_Debitoren" + file;
            }

            bmMandant = addBOManager[faktoren.MandantNummer];
            bmProject = bmMandant.GetFibuProject;

            // A null fiscal project skips the whole read, and the count set below becomes 0 in
            // non-direct mode.
            if (bmProject != null)
            {
                // A second project object is attached to the same client number because the fiscal
                // year search is called on it, not on bmProject.
                objAddFibuProjectImp = new AddFibuProjectImp();
                objAddFibuProjectImp.AttachMandantenNr(faktoren.MandantNummer);

                // Picks the fiscal year that contains the month and year of JahrVon; its debtor
                // accounts and its start date drive the rest of the loop.
                objRwFibuWj = objAddFibuProjectImp.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                objRwDebitoren = objRwFibuWj.m_Debitorkonten;
                objRwDebitorenKonto = objRwDebitoren.GetFirst;

                // Accounts are walked with GetFirst and then GetNext until null comes back.
                while (objRwDebitorenKonto != null)
                {
                    // A new search is created for each account. The flag is set before
                    // SearchBelegNrAndDatum so the search runs with it; the search covers every
                    // document number ("*") dated from the fiscal year's start up to
                    // AusgezifferteDatumBis.
                    ofpSuche = objRwFibuWj.CreateOPSuche;
                    ofpSuche.m_AusgezifferterBereich = 1;
                    ofpSuche.SearchBelegNrAndDatum(objRwDebitorenKonto.m_KontoNr, "*", objRwFibuWj.m_Beginn, faktoren.AusgezifferteDatumBis);
                    // Results are read by zero-based index until get_GetAt returns null.
                    indexop = 0;
                    OP = ofpSuche.get_GetAt(indexop);

                    while (OP != null)
                    {
                        AddAusgeziffertDebitoren newEntry = new AddAusgeziffertDebitoren();
                        newEntry.Mandant = faktoren.MandantNummer;
                        newEntry.KONTO = objRwDebitorenKonto.m_KontoNr;
                        // Semicolons in the short name are replaced only when this option is set;
                        // otherwise they are written through unchanged.
                        if (faktoren.ChkSemikolonStammdaten)
                        {
                            newEntry.KURZBEZ = objRwDebitorenKonto.m_Kurzbezeichnung.Replace(";", faktoren.ReplaceCharStammdaten);
                        }
                        else
                        {
                            newEntry.KURZBEZ = objRwDebitorenKonto.m_Kurzbezeichnung;
                        }
                        newEntry.BELEGNUMMER1 = OP.m_BelegNr;
                        newEntry.BELEGNUMMER2 = OP.m_BelegNr2;
                        newEntry.BELEGDATUM = OP.m_BelegDatum;
                        // Any year up to and including 1753 is swapped for the fixed value; for
                        // example an unset DateTime.MinValue (year 1) is exported as 1899-12-30
                        // 00:00:01. The same rule is applied below to the due date, all three
                        // dunning dates and the clearing date.
                        if (!(newEntry.BELEGDATUM.Year > 1753))
                        {
                            // The value is built from its parts, so it does not depend on the
                            // current culture.
                            newEntry.BELEGDATUM = new DateTime(1899, 12, 30, 0, 0, 1);
                        }
                        newEntry.NETTODATUM = OP.m_NettoFaelligkeit;
                        if (!(newEntry.NETTODATUM.Year > 1753))
                        {
                            newEntry.NETTODATUM = new DateTime(1899, 12, 30, 0, 0, 1);
                        }
                        // Carriage returns and line feeds become spaces so each item stays on one
                        // output line. The text is then cut to 255 characters, so a 300-character
                        // text keeps its first 255. Both branches do this and differ only in the
                        // semicolon replacement.
                        if (faktoren.ChkSemikolonBuchungstext)
                        {
                            newEntry.BUCHUNGSTEXT = OP.m_Buchungstext.Replace(";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                            if (newEntry.BUCHUNGSTEXT.Length > 255)
                            {
                                newEntry.BUCHUNGSTEXT = newEntry.BUCHUNGSTEXT.Substring(0, 255);
                            }
                        }
                        else
                        {
                            newEntry.BUCHUNGSTEXT = OP.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                            if (newEntry.BUCHUNGSTEXT.Length > 255)
                            {
                                newEntry.BUCHUNGSTEXT = newEntry.BUCHUNGSTEXT.Substring(0, 255);
                            }
                        }
                        newEntry.GEGENKONTO = OP.m_Gegenkonto;
                        newEntry.KOST1 = OP.m_Kost1;
                        newEntry.KOST2 = OP.m_Kost2;
                        // The item's amount is converted to double before it is stored in BETRAG.
                        newEntry.BETRAG = Convert.ToDouble(OP.m_Betrag);
                        newEntry.MAHNSTUFE = OP.m_Mahnstufe;
                        // The item's indexer returns the dunning dates for positions 0, 1 and 2.
                        newEntry.MAHNDATUM0 = OP[0];
                        if (!(newEntry.MAHNDATUM0.Year > 1753))
                        {
                            newEntry.MAHNDATUM0 = new DateTime(1899, 12, 30, 0, 0, 1);
                        }
                        newEntry.MAHNDATUM1 = OP[1];
                        if (!(newEntry.MAHNDATUM1.Year > 1753))
                        {
                            newEntry.MAHNDATUM1 = new DateTime(1899, 12, 30, 0, 0, 1);
                        }
                        newEntry.MAHNDATUM2 = OP[2];
                        if (!(newEntry.MAHNDATUM2.Year > 1753))
                        {
                            newEntry.MAHNDATUM2 = new DateTime(1899, 12, 30, 0, 0, 1);
                        }
                        newEntry.MAHNSTATUS = OP.m_MahnStatus;
                        newEntry.MAHNSPERRE = OP.m_IsMahnungGesperrt;
                        if (OP.m_Steuerart != null)
                        {
                            newEntry.STEUERART = OP.m_Steuerart;
                        }
                        newEntry.STEUERPROZENT = OP.m_SteuerProzentsatz;
                        newEntry.WHRGID = OP.m_WaehrungsID;
                        newEntry.WKURS = OP.m_WaehrungsKurs;
                        newEntry.ZAHLSTATUS = OP.m_Zahlstatus;
                        // The payment method comes from the account's personal account data, so
                        // every item of one account gets the same value.
                        newEntry.ZAHLUNGSART = objRwDebitorenKonto.m_pPersonenKontoData.m_Zahlungsart;

                        // Unlike the short name and the booking text, the note always has its
                        // semicolons replaced by spaces, whatever the options say. A note of 250
                        // or more characters is cut to 250 before the replacements, which keep the
                        // length, so the result never exceeds 250.
                        if (!string.IsNullOrEmpty(OP.m_Vermerk))
                        {
                            if (!(OP.m_Vermerk.Length < 250))
                            {
                                newEntry.VERMERK = OP.m_Vermerk.Substring(0, 250).Replace(";", " ").Replace("\r", " ").Replace("\n", " ");
                            }
                            else
                            {
                                newEntry.VERMERK = OP.m_Vermerk.Replace("\r", " ").Replace(";", " ").Replace("\n", " ");
                            }
                        }
                        newEntry.Auszifferungsdatum = OP.m_Auszifferungsdatum;
                        if (!(newEntry.Auszifferungsdatum.Year > 1753))
                        {
                            newEntry.Auszifferungsdatum = new DateTime(1899, 12, 30, 0, 0, 1);
                        }
                        // With OptAusgeziffertAlle every item found is kept. Otherwise KONTO must
                        // convert to Int64, and both the account range and the clearing date range
                        // are inclusive. Example: with range 10000 to 19999, account "10500" is
                        // kept if its clearing date lies within AusgezifferteDatumVon to
                        // AusgezifferteDatumBis.
                        if (faktoren.OptAusgeziffertAlle)
                        {
                            exportData.Add(newEntry);
                        }
                        else
                        {
                            if (Convert.ToInt64(newEntry.KONTO) >= faktoren.AusgezifferteDebitorenVon
                                && Convert.ToInt64(newEntry.KONTO) <= faktoren.AusgezifferteDebitorenBis
                                && newEntry.Auszifferungsdatum >= faktoren.AusgezifferteDatumVon
                                && newEntry.Auszifferungsdatum <= faktoren.AusgezifferteDatumBis)
                            {
                                exportData.Add(newEntry);
                            }
                        }

                        // The output folder is PathExport, then the client number, then "<JahrVon
                        // short date>-<JahrBis short date>", and it is created the first time it
                        // is missing.
                        if (faktoren.OptDirektAusgabeJa)
                        {
                            var pathExportJahr = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                            if (!Directory.Exists(pathExportJahr))
                            {
                                Directory.CreateDirectory(pathExportJahr);
                            }

                            List<string> Lines = new List<string>();
                            // At this point exportData holds only the current item, because it is
                            // cleared after every pass. An item rejected by the filter leaves it
                            // empty, so nothing is written and nothing is counted.
                            IDataItem first = exportData.FirstOrDefault();
                            if (first != null)
                            {
                                // The header is written only when the file does not exist yet, so
                                // appending to an existing file adds rows without a second header.
                                if (!File.Exists(Path.Combine(pathExportJahr, exportDateiName)))
                                {
                                    Lines.Add(first.AusgabeHeader(faktoren).ToString());
                                }

                                foreach (var item in exportData)
                                {
                                    Lines.Add(item.AusgabeAddison(faktoren).ToString());
                                }

                                File.AppendAllLines(Path.Combine(pathExportJahr, exportDateiName), Lines.ToArray(), Encoding.Default);
                                // The count is increased once per written item and is not reset
                                // here, so it builds on whatever value faktoren already held.
                                faktoren.AnzahlAusgeziffertDebitoren = faktoren.AnzahlAusgeziffertDebitoren + 1;
                            }
                            exportData.Clear();
                            Lines.Clear();
                        } // Direkt ausgabe ja

                        // Each item's COM wrapper is released before the next index is fetched;
                        // the search and the account are released the same way once their loop
                        // ends.
                        if (Marshal.IsComObject(OP)) Marshal.ReleaseComObject(OP);
                        indexop = indexop + 1;
                        OP = ofpSuche.get_GetAt(indexop);
                    } // while OP

                    if (Marshal.IsComObject(ofpSuche)) Marshal.ReleaseComObject(ofpSuche);

                    if (Marshal.IsComObject(objRwDebitorenKonto)) Marshal.ReleaseComObject(objRwDebitorenKonto);
                    objRwDebitorenKonto = objRwDebitoren.GetNext;

                } // while objRwDebitorenKonto
            }

            // In non-direct mode the count is simply the number of collected items.
            if (faktoren.OptDirektAusgabeNein)
            {
                faktoren.AnzahlAusgeziffertDebitoren = exportData.Count;
            }
            return exportData;
        }

        /// <summary>
        /// Name suffix for this export type; it matches the part after "_Direkt" in the file name
        /// built above.
        /// </summary>
        public string ExportName()
        {
            return "_AusgeziffertePosten_Debitoren";
        }

        /// <summary>
        /// Builds 30 column names, each followed by the delimiter, including the last one, so the
        /// line ends with a trailing delimiter. The order must stay in step with AusgabeAddison, or
        /// the columns will not line up.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Mandant" + faktoren.Delimiter);
            sb.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            sb.Append("Exportdatum" + faktoren.Delimiter);
            sb.Append("KONTO" + faktoren.Delimiter);
            sb.Append("KURZBEZ" + faktoren.Delimiter);
            sb.Append("BELEGDATUM" + faktoren.Delimiter);
            sb.Append("BELEGNUMMER1" + faktoren.Delimiter);
            sb.Append("BELEGNUMMER2" + faktoren.Delimiter);
            sb.Append("NETTODATUM" + faktoren.Delimiter);
            sb.Append("GEGENKONTO" + faktoren.Delimiter);
            sb.Append("BETRAG" + faktoren.Delimiter);
            sb.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            sb.Append("KOST1" + faktoren.Delimiter);
            sb.Append("KOST2" + faktoren.Delimiter);
            sb.Append("MAHNSTUFE" + faktoren.Delimiter);
            sb.Append("MAHNDATUM0" + faktoren.Delimiter);
            sb.Append("MAHNDATUM1" + faktoren.Delimiter);
            sb.Append("MAHNDATUM2" + faktoren.Delimiter);
            sb.Append("MAHNSTATUS" + faktoren.Delimiter);
            sb.Append("MAHNSPERRE" + faktoren.Delimiter);
            sb.Append("STEUERART" + faktoren.Delimiter);
            sb.Append("STEUERPROZENT" + faktoren.Delimiter);
            sb.Append("WHRGID" + faktoren.Delimiter);
            sb.Append("WKURS" + faktoren.Delimiter);
            sb.Append("ZAHLSTATUS" + faktoren.Delimiter);
            sb.Append("ZAHLUNGSART" + faktoren.Delimiter);
            sb.Append("VERMERK" + faktoren.Delimiter);
            sb.Append("Auszifferungsdatum" + faktoren.Delimiter);
            sb.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            sb.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

            return sb.ToString();
        }

        /// <summary>
        /// Interpolated dates and numbers are formatted with the current culture, so the date and
        /// decimal separators depend on the machine. Null strings such as KOST1 become empty
        /// fields.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append($"{Mandant}{faktoren.Delimiter}");
            sb.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // The export date is read when the row is formatted, so rows written at different
            // moments carry different times.
            sb.Append($"{DateTime.Now}{faktoren.Delimiter}");
            sb.Append(KONTO + faktoren.Delimiter);
            sb.Append(KURZBEZ + faktoren.Delimiter);
            sb.Append($"{BELEGDATUM}{faktoren.Delimiter}");
            sb.Append(BELEGNUMMER1 + faktoren.Delimiter);
            sb.Append(BELEGNUMMER2 + faktoren.Delimiter);
            sb.Append($"{NETTODATUM}{faktoren.Delimiter}");
            sb.Append(GEGENKONTO + faktoren.Delimiter);
            sb.Append($"{BETRAG}{faktoren.Delimiter}");
            sb.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            sb.Append(KOST1 + faktoren.Delimiter);
            sb.Append(KOST2 + faktoren.Delimiter);
            sb.Append($"{MAHNSTUFE}{faktoren.Delimiter}");
            sb.Append($"{MAHNDATUM0}{faktoren.Delimiter}");
            sb.Append($"{MAHNDATUM1}{faktoren.Delimiter}");
            sb.Append($"{MAHNDATUM2}{faktoren.Delimiter}");
            sb.Append(MAHNSTATUS + faktoren.Delimiter);
            sb.Append($"{MAHNSPERRE}{faktoren.Delimiter}");
            sb.Append(STEUERART + faktoren.Delimiter);
            sb.Append($"{STEUERPROZENT}{faktoren.Delimiter}");
            sb.Append($"{WHRGID}{faktoren.Delimiter}");
            sb.Append($"{WKURS}{faktoren.Delimiter}");
            sb.Append(ZAHLSTATUS + faktoren.Delimiter);
            sb.Append(ZAHLUNGSART + faktoren.Delimiter);
            sb.Append(VERMERK + faktoren.Delimiter);
            sb.Append($"{Auszifferungsdatum}{faktoren.Delimiter}");
            // Unlike the second column, which holds only short dates, these two columns use the
            // full DateTime text including the time.
            sb.Append($"{faktoren.JahrVon}{faktoren.Delimiter}");
            sb.Append($"{faktoren.JahrBis}{faktoren.Delimiter}");

            return sb.ToString();
        }

    }
}
