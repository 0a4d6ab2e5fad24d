/*
 * Exports the settled open items of every creditor account in one mandant's fiscal year as
 * delimited text lines. GetAusgeziffertePostenKreditoren walks the creditor accounts and, for each
 * account, the items found by a settled-item search, copying each item into a new instance with
 * cleaned text and placeholder dates. In direct mode each item is appended to a file as soon as it
 * is built; otherwise the items are returned for the caller to write. AusgabeHeader and
 * AusgabeAddison produce the header and one data line with the same 30 columns in the same order,
 * each ending in the delimiter.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Addison.Connect.AFibu;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{

    /// <summary>Die AddAusgeziffertKreditoren Klasse für den Export und Addison.</summary>
    public class AddAusgeziffertKreditoren : IDataItem
    {

        /// <summary>
        /// Setters are private, so these values are only filled inside
        /// GetAusgeziffertePostenKreditoren on fresh instances; the instance the method is called
        /// on stays empty and serves only as a fallback for writing the header.
        /// </summary>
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
        public string STEUERART { get; private set; } = string.Empty;
        public double STEUERPROZENT { get; private set; }
        public int WHRGID { get; private set; }
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public string VERMERK { get; private set; } = string.Empty;
        public DateTime Auszifferungsdatum { get; private set; }

        /// <summary>
        /// GetAusgeziffertePostenKreditoren()
        /// </summary>
        /// <param name="steuerung">steuerung</param>
        /// <param name="addBOManager">addBOManager</param>
        /// <param name="faktoren">faktoren</param>
        /// <returns>Returns a List of IDataItem.</returns>

        public List<IDataItem> GetAusgeziffertePostenKreditoren(Steuerung steuerung, Addison.Connect.ABasic.AddBOManager addBOManager,
            Faktoren faktoren)
        {
            var outPut = new List<IDataItem>();

            Addison.Connect.ABasic.AddProject Project;
            Addison.Connect.ABasic.IAddMandant mand;

            RwKreditorkonten colKreditoren = new RwKreditorkonten();
            RwFibuKonto objFibuKonto = new RwFibuKonto();
            RwFibuWJ wj = new RwFibuWJ();

            // The mandant's Fibu project is only checked for null; if it is missing, the account
            // loop is skipped and an empty list is returned.
            mand = addBOManager[faktoren.MandantNummer];
            Project = mand.GetFibuProject;

            string dirDateTime = Faktoren.Zeitstempel;

            // The extension only changes the file name; the content and delimiter stay the same.
            string ext1 = ".csv";
            if (faktoren.OptExportTxt)
            {
                ext1 = ".txt";
            }

            string DateiAusgeziffertePosten_Kreditoren = string.Empty;

            if (faktoren.OptTimestampYes)
            {
                // With mandant 5, a timestamp and the txt option, the name is
                // "5_Direkt_AusgeziffertePosten_Kreditoren_" plus the timestamp plus ".txt".
                // Without a timestamp, every run writes to the same file name.
                DateiAusgeziffertePosten_Kreditoren = faktoren.MandantNummer + "_Direkt_" + "AusgeziffertePosten_Kreditoren" + "_" + dirDateTime + ext1;
            }
            else
            {
                DateiAusgeziffertePosten_Kreditoren = faktoren.MandantNummer + "_Direkt_" + "AusgeziffertePosten_Kreditoren" + ext1;
            }


            if (Project != null)
            {
                AddFibuProjectImp FibuProject;
                FibuProject = new AddFibuProjectImp();
                // The mandant is attached before the fiscal year lookup, which is made on this
                // project object.
                FibuProject.AttachMandantenNr(faktoren.MandantNummer);

                // The fiscal year is chosen by the month and year of JahrVon, not by JahrBis.
                wj = FibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);

                colKreditoren = wj.m_Kreditorkonten;

                // The accounts are walked with GetFirst and GetNext until null; GetNext is read
                // only after the current account's search and COM objects are done.
                objFibuKonto = colKreditoren.GetFirst;
                while (objFibuKonto != null)
                {
                    RwOPSuche OPSuche = wj.CreateOPSuche;
                    // The settled-item area is set before the search runs so that it applies to
                    // the search.
                    OPSuche.m_AusgezifferterBereich = 1; 
                    // The search runs from the fiscal year start up to AusgezifferteDatumBis; the
                    // lower date bound is only applied later, in the filter below.
                    OPSuche.SearchBelegNrAndDatum(objFibuKonto.m_KontoNr, "*", wj.m_Beginn, faktoren.AusgezifferteDatumBis);

                    // Results are read by a zero-based index until get_GetAt returns null, so an
                    // account without matches adds nothing.
                    int j = 0;
                    RwOP op = OPSuche.get_GetAt(j);
                    while (op != null)
                    {
                        var Item = new AddAusgeziffertKreditoren();

                        Item.Mandant = faktoren.MandantNummer;
                        Item.KONTO = objFibuKonto.m_KontoNr;

                        if (faktoren.ChkSemikolonStammdaten)
                        {
                            Item.KURZBEZ = objFibuKonto.m_Kurzbezeichnung.Replace(";", faktoren.ReplaceCharStammdaten);
                        }
                        else
                        {
                            Item.KURZBEZ = objFibuKonto.m_Kurzbezeichnung;
                        }

                        Item.BELEGNUMMER1 = op.m_BelegNr;
                        Item.BELEGNUMMER2 = op.m_BelegNr2;
                        Item.BELEGDATUM = op.m_BelegDatum;
                        // Any year up to 1753, including DateTime's default year 1, is replaced by
                        // 1899-12-30 00:00:01; the same rule is repeated for every date field
                        // below.
                        if (!(Item.BELEGDATUM.Year > 1753))
                        {
                            // The value is built from its parts, so it does not depend on the
                            // current culture.
                            Item.BELEGDATUM = new DateTime(1899, 12, 30, 0, 0, 1);
                        }

                        Item.NETTODATUM = op.m_NettoFaelligkeit;
                        if (!(Item.NETTODATUM.Year > 1753))
                        {
                            Item.NETTODATUM = new DateTime(1899, 12, 30, 0, 0, 1);
                        }

                        if (faktoren.ChkSemikolonBuchungstext)
                        {
                            // Semicolons are replaced first and line breaks become spaces so the
                            // record stays on one line; the result is cut to 255 characters only
                            // after the replacements.
                            Item.BUCHUNGSTEXT = op.m_Buchungstext.Replace(";", faktoren.ReplaceCharBuchungstext).Replace("\r", " ").Replace("\n", " ");
                            if (Item.BUCHUNGSTEXT.Length > 255)
                            {
                                Item.BUCHUNGSTEXT = Item.BUCHUNGSTEXT.Substring(0, 255);
                            }
                        }
                        else
                        {
                            Item.BUCHUNGSTEXT = op.m_Buchungstext.Replace("\r", " ").Replace("\n", " ");
                            if (Item.BUCHUNGSTEXT.Length > 255)
                            {
                                Item.BUCHUNGSTEXT = Item.BUCHUNGSTEXT.Substring(0, 255);
                            }
                        }

                        Item.GEGENKONTO = op.m_Gegenkonto;
                        Item.KOST1 = op.m_Kost1;
                        Item.KOST2 = op.m_Kost2;
                        // The amount is stored as double, so the exported value uses double
                        // formatting.
                        Item.BETRAG = Convert.ToDouble(op.m_Betrag);
                        Item.MAHNSTUFE = op.m_Mahnstufe;

                        // The item's indexer supplies the three dunning dates by positions 0, 1
                        // and 2.
                        Item.MAHNDATUM0 = op[0];
                        if (!(Item.MAHNDATUM0.Year > 1753))
                        {
                            Item.MAHNDATUM0 = new DateTime(1899, 12, 30, 0, 0, 1);
                        }

                        Item.MAHNDATUM1 = op[1];
                        if (!(Item.MAHNDATUM1.Year > 1753))
                        {
                            Item.MAHNDATUM1 = new DateTime(1899, 12, 30, 0, 0, 1);
                        }

                        Item.MAHNDATUM2 = op[2];
                        if (!(Item.MAHNDATUM2.Year > 1753))
                        {
                            Item.MAHNDATUM2 = new DateTime(1899, 12, 30, 0, 0, 1);
                        }

                        Item.MAHNSTATUS = op.m_MahnStatus;
                        Item.MAHNSPERRE = op.m_IsMahnungGesperrt;

                        // When the tax type is null, the empty default is kept, so the column is
                        // written empty.
                        if (op.m_Steuerart != null)
                        {
                            Item.STEUERART = op.m_Steuerart;
                        }

                        Item.STEUERPROZENT = op.m_SteuerProzentsatz;
                        Item.WHRGID = op.m_WaehrungsID;
                        Item.WKURS = op.m_WaehrungsKurs;
                        Item.ZAHLSTATUS = op.m_Zahlstatus;
                        
                        // The payment type comes from the account's personal data, so all items of
                        // one account share it.
                        Item.ZAHLUNGSART = objFibuKonto.m_pPersonenKontoData.m_Zahlungsart;

                        // For null or empty notes, VERMERK keeps its empty default.
                        if (!string.IsNullOrEmpty(op.m_Vermerk))
                        {
                            // A note of 250 characters or more is cut to its first 250 before the
                            // replacements; since each replacement swaps one character for one,
                            // the result stays 250 long.
                            if (!(op.m_Vermerk.Length < 250))
                            {
                                Item.VERMERK = op.m_Vermerk.Substring(0, 250).Replace(";", " ").Replace("\r", " ").Replace("\n", " ");
                            }
                            else
                            {
                                Item.VERMERK = op.m_Vermerk.Replace("\r", " ").Replace(";", " ").Replace("\n", " ");
                            }
                        }

                        Item.Auszifferungsdatum = op.m_Auszifferungsdatum;
                        if (!(Item.Auszifferungsdatum.Year > 1753))
                        {
                            Item.Auszifferungsdatum = new DateTime(1899, 12, 30, 0, 0, 1);
                        }

                        // With the all option, every item found is kept. Otherwise, for example
                        // with the range 70000 to 79999, account "70010" is kept only if its
                        // settlement date also lies within AusgezifferteDatumVon to
                        // AusgezifferteDatumBis. A placeholder date of 1899 falls outside any
                        // later range. A non-numeric account number makes Convert.ToInt64 throw.
                        if (faktoren.OptAusgeziffertAlle)
                        {
                            outPut.Add(Item);
                        }
                        else
                        {
                            if (Convert.ToInt64(Item.KONTO) >= faktoren.AusgezifferteKreditorenVon
                                && Convert.ToInt64(Item.KONTO) <= faktoren.AusgezifferteKreditorenBis
                                && Item.Auszifferungsdatum >= faktoren.AusgezifferteDatumVon
                                && Item.Auszifferungsdatum <= faktoren.AusgezifferteDatumBis)
                            {
                                outPut.Add(Item);
                            }
                        }

                        if (faktoren.OptDirektAusgabeJa)
                        {
                            // The folder is export path, mandant number, then JahrVon and JahrBis
                            // as short dates in the current culture joined by a hyphen.
                            string dir = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                            if (!Directory.Exists(dir))
                            {
                                Directory.CreateDirectory(dir);
                            }

                            var lineAu = new List<string>();
                            // In direct mode outPut holds at most the current item, because it is
                            // cleared after every write.
                            var itemFirstAu = outPut.FirstOrDefault();
                            // The header is written only when the file is new, so later runs
                            // append data lines without a header. If the item was filtered out, a
                            // new file still receives the header alone.
                            if (!File.Exists(Path.Combine(dir, DateiAusgeziffertePosten_Kreditoren)))
                            {
                                // Falls back to this instance when the item was filtered out; the
                                // header text does not depend on instance values.
                                lineAu.Add((itemFirstAu ?? this).AusgabeHeader(faktoren).ToString());
                            }
                            foreach (var item in outPut)
                            {
                                lineAu.Add(item.AusgabeAddison(faktoren).ToString());
                            }
                            // AppendAllLines creates the file when it is missing and writes with
                            // Encoding.Default.
                            File.AppendAllLines(Path.Combine(dir, DateiAusgeziffertePosten_Kreditoren), lineAu.ToArray(), Encoding.Default);

                            // Clearing keeps the next item's write from repeating lines already
                            // written and leaves the returned list empty in direct mode.
                            outPut.Clear();
                            lineAu.Clear();

                            // The counter grows once per item that reaches this branch, filtered
                            // or not.
                            faktoren.AnzahlAusgeziffertKreditoren += 1;
                        }

                        // The item's COM object is released only after all its values have been
                        // copied, and before the next index is fetched.
                        if (Marshal.IsComObject(op)) Marshal.ReleaseComObject(op);
                        j++;
                        op = OPSuche.get_GetAt(j);

                    }
                    if (Marshal.IsComObject(OPSuche)) Marshal.ReleaseComObject(OPSuche);

                    if (Marshal.IsComObject(objFibuKonto)) Marshal.ReleaseComObject(objFibuKonto);
                    objFibuKonto = colKreditoren.GetNext;
                }
            }
            // In the non-direct case the count is the number of returned items; in direct mode the
            // count built up inside the loop is kept.
            if (faktoren.OptDirektAusgabeNein)
            {
                faktoren.AnzahlAusgeziffertKreditoren = outPut.Count;
            }
            return outPut;
        }
        /// <summary>
        /// ExportName()
        /// </summary>
        /// <returns>Returns the Export Name.</returns>
        public string ExportName()
        {
            // Name suffix for this export; the direct file name is built separately inside
            // GetAusgeziffertePostenKreditoren.
            return "_AusgeziffertePosten_Kreditoren";
        }
        /// <summary>
        /// AusgabeHeader.
        /// </summary>
        /// <param name="faktoren">faktoren</param>
        /// <returns>Returns the " Header" line string.</returns>
        public string AusgabeHeader(Faktoren faktoren)
        {
            // Column names must stay in the same order as the values in AusgabeAddison, 30 in all,
            // each followed by the delimiter, including the last one.
            var line = new StringBuilder();
            line.Append("Mandant" + faktoren.Delimiter);
            line.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            line.Append("Exportdatum" + faktoren.Delimiter);
            line.Append("KONTO" + faktoren.Delimiter);
            line.Append("KURZBEZ" + faktoren.Delimiter);
            line.Append("BELEGDATUM" + faktoren.Delimiter);
            line.Append("BELEGNUMMER1" + faktoren.Delimiter);
            line.Append("BELEGNUMMER2" + faktoren.Delimiter);
            line.Append("NETTODATUM" + faktoren.Delimiter);
            line.Append("GEGENKONTO" + faktoren.Delimiter);
            line.Append("BETRAG" + faktoren.Delimiter);
            line.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            line.Append("KOST1" + faktoren.Delimiter);
            line.Append("KOST2" + faktoren.Delimiter);
            line.Append("MAHNSTUFE" + faktoren.Delimiter);
            line.Append("MAHNDATUM0" + faktoren.Delimiter);
            line.Append("MAHNDATUM1" + faktoren.Delimiter);
            line.Append("MAHNDATUM2" + faktoren.Delimiter);
            line.Append("MAHNSTATUS" + faktoren.Delimiter);
            line.Append("MAHNSPERRE" + faktoren.Delimiter);
            line.Append("STEUERART" + faktoren.Delimiter);
            line.Append("STEUERPROZENT" + faktoren.Delimiter);
            line.Append("WHRGID" + faktoren.Delimiter);
            line.Append("WKURS" + faktoren.Delimiter);
            line.Append("ZAHLSTATUS" + faktoren.Delimiter);
            line.Append("ZAHLUNGSART" + faktoren.Delimiter);
            line.Append("VERMERK" + faktoren.Delimiter);
            line.Append("Auszifferungsdatum" + faktoren.Delimiter);
            line.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            line.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

            return line.ToString();
        }

        /// <summary>
        /// AusgabeAddison.
        /// </summary>
        /// <param name="faktoren">faktoren</param>
        /// <returns>Returns the Export "AddAusgeziffertKreditoren" line string.</returns>
        public string AusgabeAddison(Faktoren faktoren)
        {
            // string.Format uses the current culture, so dates, amounts and rates are written in
            // its format.
            var line = new StringBuilder();
            line.Append(string.Format("{0}{1}", Mandant, faktoren.Delimiter));
            line.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // The export date is read when each line is built, so lines in one file can carry
            // different times.
            line.Append(string.Format("{0}{1}", System.DateTime.Now, faktoren.Delimiter));
            line.Append(KONTO + faktoren.Delimiter);
            line.Append(KURZBEZ + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", BELEGDATUM, faktoren.Delimiter));
            line.Append(BELEGNUMMER1 + faktoren.Delimiter);
            line.Append(BELEGNUMMER2 + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", NETTODATUM, faktoren.Delimiter));
            line.Append(GEGENKONTO + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", BETRAG, faktoren.Delimiter));
            line.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            line.Append(KOST1 + faktoren.Delimiter);
            line.Append(KOST2 + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", MAHNSTUFE, faktoren.Delimiter));
            line.Append(string.Format("{0}{1}", MAHNDATUM0, faktoren.Delimiter));
            line.Append(string.Format("{0}{1}", MAHNDATUM1, faktoren.Delimiter));
            line.Append(string.Format("{0}{1}", MAHNDATUM2, faktoren.Delimiter));
            line.Append(MAHNSTATUS + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", MAHNSPERRE, faktoren.Delimiter));
            line.Append(STEUERART + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", STEUERPROZENT, faktoren.Delimiter));
            line.Append(string.Format("{0}{1}", WHRGID, faktoren.Delimiter));
            line.Append(string.Format("{0}{1}", WKURS, faktoren.Delimiter));
            line.Append(ZAHLSTATUS + faktoren.Delimiter);
            line.Append(ZAHLUNGSART + faktoren.Delimiter);
            line.Append(VERMERK + faktoren.Delimiter);
            line.Append(string.Format("{0}{1}", Auszifferungsdatum, faktoren.Delimiter));
            // The fiscal year columns are written as full date-time values, unlike the short-date
            // range in the second column.
            line.Append(string.Format("{0}{1}", faktoren.JahrVon, faktoren.Delimiter));
            line.Append(string.Format("{0}{1}", faktoren.JahrBis, faktoren.Delimiter));

            return line.ToString();
        }

    }
}
