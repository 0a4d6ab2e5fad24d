/*
 * Builds a lookup from old to new account numbers in dictUmleitung and converts single accounts
 * through it. KrUmleitungEinlesen must run before any conversion. It resets the state, works out
 * power-of-ten factors from the two index properties, and fills the dictionary from one
 * semicolon-separated source: an individual file, Umleitung.csv in the import folder, or a bundled
 * standard file chosen by the pair of charts. Only the standard file is scaled by the factors.
 * KonverterKonto reads dictUmleitung and nothing else, so its results reflect the last load. Read
 * and parse errors inside the loaders are caught and shown in message boxes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Loads the table that maps old account numbers to the new chart of accounts into
    /// dictUmleitung and converts single accounts with it.
    /// </summary>
    public class KrUmleitungImport
    {

        public string Mandant { get; set; }
        /// <summary>
        /// Compared by exact, case-sensitive string with two provider names to decide whether the
        /// fixed AutomatikUmleitung pairs are added. Null or empty stops the load right after the
        /// dictionary is cleared.
        /// </summary>
        public string Provider { get; set; }
        /// <summary>
        /// Compared with enSkrList values cast to int. Together with SkrNeu it picks the standard
        /// file and the scaling, and equal values mean no file is read.
        /// </summary>
        public int SkrAlt { get; set; }
        /// <summary>
        /// Target chart. For the TORDEREL targets it also lowers FaktorNeu by one power of ten, and
        /// a target with no case for the given SkrAlt sets Abbruch to 1.
        /// </summary>
        public int SkrNeu { get; set; }

        /// <summary>
        /// Set to 1 only when no automatic mapping exists for the chosen pair of charts; reset to 0
        /// at the start of every load.
        /// </summary>
        public int Abbruch { get; set; }

        /// <summary>
        /// Keys and values are account numbers as strings, so "4000" and "04000" are different
        /// keys. Only the first entry for a key is kept.
        /// </summary>
        public Dictionary<string, string> dictUmleitung = new Dictionary<string, string>();

        /// <summary>
        /// Index 0 to 6 selects a factor of 10 to that power; any other index leaves the previous
        /// factor in place.
        /// </summary>
        public int FaktorIndexAlt { get; set; }
        /// <summary>
        /// Same mapping as FaktorIndexAlt, applied to the new account numbers, except that the
        /// TORDEREL targets in KrUmleitungEinlesen map it one power lower.
        /// </summary>
        public int FaktorIndexNeu { get; set; }

        /// <summary>
        /// These factors are kept between calls, so an index outside 0 to 6 reuses the factor of
        /// the previous load. Before any load the field is 0, which turns every scaled standard
        /// account into "0", so only the first row of the file survives under that key.
        /// </summary>
        private ulong FaktorAlt;
        private ulong FaktorNeu;


        /// <summary>
        /// Receives only the name Umleitung.csv, not the full path, and only after a complete read.
        /// No load resets it, so it can still hold the value from an earlier call.
        /// </summary>
        public string FileLoadedGDPdU { get; set; }
        /// <summary>
        /// A field rather than a local, so when SkrAlt matches none of the chart cases it keeps the
        /// file name chosen by an earlier call.
        /// </summary>
        private string DateiStandard;
        /// <summary>
        /// Set to the standard file name only when that file was read to the end; like the other
        /// FileLoaded values it is never cleared by a new load.
        /// </summary>
        public string FileLoadedStandard { get; set; }
        /// <summary>
        /// Any non-empty value switches KrUmleitungEinlesen to this file alone, and the method then
        /// returns null after reading.
        /// </summary>
        public string DateiIndividual;
        public string FileLoadedIndividual { get; set; }

        /// <summary>
        /// Folder searched for Umleitung.csv. A file there overrides the bundled standard file but
        /// not an individual file.
        /// </summary>
        public string PathImportGDPdU { get; set; }


        /// <summary>
        /// Returns null for a missing provider, an individual file, equal charts or an unsupported
        /// pair; otherwise returns the lines of the file that was read, or an empty list if none
        /// was read. The dictionary is filled as a side effect either way.
        /// </summary>
        public object KrUmleitungEinlesen()
        {
            // Shared by all three sources. After an import-folder or standard read, the method
            // returns this list, which holds every raw line of that file, including lines after
            // one that failed to convert.
            List<string> ReadAllLinesIndividual = new List<string>();
            string KontoAlt;
            string KontoNeu;
            // Resolved against the process's current directory, so the bundled files are found
            // only when the working directory is the one holding the Config folder.
            string PathStandardUmleitung = Path.Combine(Directory.GetCurrentDirectory(), @"Config\KrUmleitung\Standard");

            Abbruch = 0;
            // Cleared before the provider check, so a call without a provider also empties the
            // mapping left by an earlier call.
            dictUmleitung.Clear();

            // Without a provider nothing is read at all: the factors are not recalculated and the
            // dictionary stays empty.
            if (String.IsNullOrEmpty(Provider))
            {
                return null;
            }

            // Example: FaktorIndexAlt 2 gives FaktorAlt 100, so standard account 4000 becomes
            // 400000.
            switch (this.FaktorIndexAlt)
            {
                case 0:
                    FaktorAlt = 1;
                    break;
                case 1:
                    FaktorAlt = 10;
                    break;
                case 2:
                    FaktorAlt = 100;
                    break;
                case 3:
                    FaktorAlt = 1000;
                    break;
                case 4:
                    FaktorAlt = 10000;
                    break;
                case 5:
                    FaktorAlt = 100000;
                    break;
                case 6:
                    FaktorAlt = 1000000;
                    break;

            }

            // Runs before the chart switch because the TORDEREL targets overwrite FaktorNeu there.
            // Swapping the order would lose that reduction.
            switch (this.FaktorIndexNeu)
            {
                case 0:
                    FaktorNeu = 1;
                    break;
                case 1:
                    FaktorNeu = 10;
                    break;
                case 2:
                    FaktorNeu = 100;
                    break;
                case 3:
                    FaktorNeu = 1000;
                    break;
                case 4:
                    FaktorNeu = 10000;
                    break;
                case 5:
                    FaktorNeu = 100000;
                    break;
                case 6:
                    FaktorNeu = 1000000;
                    break;

            }



            // An individual file takes precedence over everything else and is used as is: its
            // account numbers are not scaled by either factor, and the automatic Sage entries are
            // not added.
            if ((DateiIndividual??"") != "")
            {
                // Declared outside the try so the catch block can show how far the loop got.
                long l = 0;
                try
                {
                    ReadAllLinesIndividual = File.ReadAllLines(DateiIndividual, Encoding.Default).ToList();
                    // Each line must hold at least two fields split by ';', otherwise the index
                    // throws and the message shows the line number l where reading stopped.
                    for (l = 0; l <= ReadAllLinesIndividual.Count - 1; l++)
                    {
                        String[] strarrValues = ReadAllLinesIndividual[(Int32)l].Split(';');
                        // Quotes are removed anywhere in the field but spaces are kept, so a
                        // quoted 4000 gives the key 4000, while "4000 " with a trailing space
                        // stays a separate key.
                        KontoAlt = strarrValues[0].Replace("\"", "");
                        KontoNeu = strarrValues[1].Replace("\"", "");

                        // Rows with an empty new account are skipped, so those accounts keep their
                        // old number in KonverterKonto.
                        if (!String.IsNullOrEmpty(KontoNeu))
                        {
                            // When the same old account appears twice, the first row wins and
                            // later rows are dropped without a message.
                            if (!dictUmleitung.ContainsKey(KontoAlt))
                            {
                                dictUmleitung.Add(KontoAlt, KontoNeu);
                            }
                        }
                    }
                    // Only set when the whole file was read; after an error, entries from lines
                    // before the failing one stay in the dictionary.
                    FileLoadedIndividual = DateiIndividual;
                }
                catch (Exception ex)
                {
                    // The line number shown is the zero-based loop index. If ReadAllLines itself
                    // fails, for example on a missing file, it is 0 and the text still speaks of a
                    // wrong delimiter.
                    MessageBox.Show(
                        "Fehlerhaftes Trennzeichen in Zeile: " + Environment.NewLine + ex +Environment.NewLine + l + Environment.NewLine + Path.Combine(DateiIndividual) + Environment.NewLine + Environment.NewLine + "Bitte prüfen Sie die Umleitungsdatei", "Hinweis Umleitungsdatei", MessageBoxButtons.OK, MessageBoxIcon.Error);

                }

                return null;
                

            }
            else
            {


                // Picks the bundled standard file for the pair of charts. Equal charts return
                // before any file is read.
                if (SkrAlt != SkrNeu)
                {
                    // A SkrAlt matching no case skips this switch entirely, leaving Abbruch at 0
                    // and DateiStandard as it was.
                    switch (SkrAlt)
                    {
                        // Each supported target assigns DateiStandard and breaks out. The default
                        // case shows a message and leaves with Abbruch 1 before any file access.
                        case (int)ZALBETIA_Data.enSkrList.SKR03:
                            switch (SkrNeu)
                            {
                                case (int)ZALBETIA_Data.enSkrList.SKR03:
                                    return null;
                                case (int)ZALBETIA_Data.enSkrList.SKR04:
                                    DateiStandard = "KR03KR04.csv";
                                    break;
                                case (int)ZALBETIA_Data.enSkrList.SKR51:
                                    DateiStandard = "KR03KR51.csv";
                                    break;
                                case (int)ZALBETIA_Data.enSkrList.TORDEREL_Betriebswirtschaft:
                                    {
                                        // The TORDEREL targets get one power of ten less for index 3
                                        // and up, and factor 1 for indexes 0 to 2. Example: index
                                        // 4 gives 100 here against 10000 for the other targets.
                                        switch (this.FaktorIndexNeu)
                                        {
                                            case 0:
                                                FaktorNeu = 1;
                                                break;
                                            case 1:
                                                FaktorNeu = 1;
                                                break;
                                            case 2:
                                                FaktorNeu = 1;
                                                break;
                                            case 3:
                                                FaktorNeu = 10;
                                                break;
                                            case 4:
                                                FaktorNeu = 100;
                                                break;
                                            case 5:
                                                FaktorNeu = 1000;
                                                break;
                                            case 6:
                                                FaktorNeu = 10000;
                                                break;

                                        }
                                        DateiStandard = "KR03KR580.csv";
                                        break;
                                    }
                                case (int)ZALBETIA_Data.enSkrList.TORDEREL_Basis:
                                    {
                                        switch (this.FaktorIndexNeu)
                                        {
                                            case 0:
                                                FaktorNeu = 1;
                                                break;
                                            case 1:
                                                FaktorNeu = 1;
                                                break;
                                            case 2:
                                                FaktorNeu = 1;
                                                break;
                                            case 3:
                                                FaktorNeu = 10;
                                                break;
                                            case 4:
                                                FaktorNeu = 100;
                                                break;
                                            case 5:
                                                FaktorNeu = 1000;
                                                break;
                                            case 6:
                                                FaktorNeu = 10000;
                                                break;

                                        }
                                        DateiStandard = "KR03KR585.csv";
                                        break;
                                    }
                                // An unsupported target stops the load with Abbruch 1 so the
                                // caller can tell it apart from the plain null returns.
                                default:
                                    MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    Abbruch = 1;
                                    return null;
                            }
                            break;

                        case (int)ZALBETIA_Data.enSkrList.SKR04:
                            switch (SkrNeu)
                            {
                                case (int)ZALBETIA_Data.enSkrList.SKR03:
                                    DateiStandard = "KR04KR03.csv";
                                    break;
                                case (int)ZALBETIA_Data.enSkrList.SKR04:
                                    return null;
                                case (int)ZALBETIA_Data.enSkrList.SKR51:
                                    DateiStandard = "KR04KR51.csv";
                                    break;
                                // SKR04 supports a different pair of TORDEREL targets than SKR03,
                                // namely TORDEREL_Betrieb and TORDEREL_Privat, with the same
                                // reduced factors.
                                case (int)ZALBETIA_Data.enSkrList.TORDEREL_Betrieb:
                                    {
                                        switch (this.FaktorIndexNeu)
                                        {
                                            case 0:
                                                FaktorNeu = 1;
                                                break;
                                            case 1:
                                                FaktorNeu = 1;
                                                break;
                                            case 2:
                                                FaktorNeu = 1;
                                                break;
                                            case 3:
                                                FaktorNeu = 10;
                                                break;
                                            case 4:
                                                FaktorNeu = 100;
                                                break;
                                            case 5:
                                                FaktorNeu = 1000;
                                                break;
                                            case 6:
                                                FaktorNeu = 10000;
                                                break;

                                        }
                                        DateiStandard = "KR04KR581.csv";
                                        break;
                                    }
                                case (int)ZALBETIA_Data.enSkrList.TORDEREL_Privat:
                                    {
                                        switch (this.FaktorIndexNeu)
                                        {
                                            case 0:
                                                FaktorNeu = 1;
                                                break;
                                            case 1:
                                                FaktorNeu = 1;
                                                break;
                                            case 2:
                                                FaktorNeu = 1;
                                                break;
                                            case 3:
                                                FaktorNeu = 10;
                                                break;
                                            case 4:
                                                FaktorNeu = 100;
                                                break;
                                            case 5:
                                                FaktorNeu = 1000;
                                                break;
                                            case 6:
                                                FaktorNeu = 10000;
                                                break;

                                        }
                                        DateiStandard = "KR04KR586.csv";
                                        break;
                                    }
                                default:
                                    MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    Abbruch = 1;
                                    return null;
                            }
                            break;
                        // SKR13 can only be converted to SKR03 or SKR04, and both use the factors
                        // from the general switches unchanged.
                        case (int)ZALBETIA_Data.enSkrList.SKR13:
                            switch (SkrNeu)
                            {
                                case (int)ZALBETIA_Data.enSkrList.SKR03:
                                    DateiStandard = "KR13KR03.csv";
                                    break;
                                case (int)ZALBETIA_Data.enSkrList.SKR04:
                                    DateiStandard = "KR13KR04.csv";
                                    break;
                                default:
                                    MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    Abbruch = 1;
                                    return null;
                            }
                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR45:
                            // None of the source charts from here on has a standard file, so any
                            // change away from them ends with the notice and Abbruch 1.
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.SKR45)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.SKR49:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.SKR49)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.SKR51:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.SKR51)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.SKR520:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.SKR520)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.SKR521:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.SKR521)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Betriebswirtschaft:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.TORDEREL_Betriebswirtschaft)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Betrieb:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.TORDEREL_Betrieb)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Basis:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.TORDEREL_Basis)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Privat:
                            if (SkrNeu == (int)ZALBETIA_Data.enSkrList.TORDEREL_Privat)
                            {
                                return null;
                            }
                            MessageBox.Show("Keine automatische Kontenrahmenumleitung vorhanden", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            Abbruch = 1;
                            return null;
                    }
                }

                // A file Umleitung.csv in the import folder wins over the bundled standard file
                // and, like the individual file, is read unscaled.
                if (SkrAlt != SkrNeu)
                {
                    string dateiPath = "Umleitung.csv";
                    // If this file exists it is used even when it fails to read. The standard file
                    // is then not tried as a fallback.
                    if (File.Exists(Path.Combine(PathImportGDPdU, dateiPath)))
                    {
                        try
                        {
                            // Rows are handled as in the individual file: quotes are removed,
                            // nothing is scaled, empty new accounts are skipped, and the first row
                            // per old account is kept.
                            ReadAllLinesIndividual = File.ReadAllLines(Path.Combine(PathImportGDPdU, dateiPath), Encoding.Default).ToList();
                            for (long l = 0; l <= ReadAllLinesIndividual.Count - 1; l++)
                            {
                                String[] strarrValues = ReadAllLinesIndividual[(Int32)l].Split(';');
                                KontoAlt = strarrValues[0].Replace("\"", "");
                                KontoNeu = strarrValues[1].Replace("\"", "");

                                if (!String.IsNullOrEmpty(KontoNeu))
                                {
                                    if (!dictUmleitung.ContainsKey(KontoAlt))
                                    {
                                        dictUmleitung.Add(KontoAlt, KontoNeu);
                                    }
                                }
                            }
                            this.FileLoadedGDPdU = dateiPath;
                        }
                        catch (Exception ex)
                        {
                            // Entries from rows before the failure stay in the dictionary, and
                            // FileLoadedGDPdU is not updated.
                            MessageBox.Show(
                                "Fehlerhaftes Trennzeichen oder Datei nicht lesbar: " + Environment.NewLine + ex + Environment.NewLine + Path.Combine(PathImportGDPdU, dateiPath) + Environment.NewLine + Environment.NewLine + "Bitte prüfen Sie die Umleitungsdatei", "Hinweis Umleitungsdatei", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                    else if (File.Exists(Path.Combine(PathStandardUmleitung, DateiStandard)))
                    {
                        try
                        {
                            // Reached only when no Umleitung.csv exists. The name comes from the
                            // chart switch above, combined with the Config folder under the
                            // current directory.
                            ReadAllLinesIndividual = File.ReadAllLines(Path.Combine(PathStandardUmleitung, DateiStandard), Encoding.Default).ToList();
                            for (long l = 0; l <= ReadAllLinesIndividual.Count - 1; l++)
                            {
                                String[] strarrValues = ReadAllLinesIndividual[(Int32)l].Split(';');
                                KontoAlt = strarrValues[0].Replace("\"", "");
                                // The old account must be a whole non-negative number, or ToUInt64
                                // throws and the rest of the file is dropped. Example: "1200" with
                                // factor 10 gives "12000".
                                KontoAlt = Convert.ToString(Convert.ToUInt64(KontoAlt) * FaktorAlt);
                                KontoNeu = strarrValues[1].Replace("\"", "");

                                if (!String.IsNullOrEmpty(KontoNeu))
                                {
                                    // The new account goes through double, so it must be numeric;
                                    // for example "1800" with factor 100 gives "180000".
                                    KontoNeu =(Convert.ToDouble(KontoNeu) * Convert.ToDouble(FaktorNeu)).ToString();
                        
                                    // The duplicate test uses the scaled key, so rows such as 1200
                                    // and 01200 collide after ToUInt64 and the later one is
                                    // dropped.
                                    if (!dictUmleitung.ContainsKey(KontoAlt))
                                    {
                                        dictUmleitung.Add(KontoAlt, KontoNeu);
                                    }
                                }
                            }

                            this.FileLoadedStandard = DateiStandard;
                        }
                        catch (Exception ex)
                        {
                            // Any error in reading or converting ends up here, not only a missing
                            // file, and entries read before the error remain.
                            MessageBox.Show("Datei nicht gefunden: " + Environment.NewLine + Environment.NewLine + Path.Combine(PathStandardUmleitung, DateiStandard) + Environment.NewLine + Environment.NewLine + "Bitte wenden Sie sich an den TelroVo Support", "Hinweis KrUmleitung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }

                // For these providers two fixed pairs from AutomatikUmleitung are added after the
                // file, scaled by both factors; an entry from the file for the same old account
                // wins.
                if (Provider == "Sage - New Classic" || Provider == "Sage100")
                {
                    // Automatische Umleitung Daten
                    var item = new AutomatikUmleitung();

                    // Both pairs are scaled with this load's factors, including the reduced
                    // FaktorNeu of a TORDEREL target. They therefore match the key format of a
                    // standard file, but not that of an unscaled import-folder file. This block
                    // also runs when the charts are equal, and then these pairs are the only
                    // entries.
                    KontoAlt = (item.Alt1 * FaktorAlt).ToString();
                    KontoNeu = (item.Neu1 * FaktorNeu).ToString();
                    if (!dictUmleitung.ContainsKey(KontoAlt))
                    {
                        dictUmleitung.Add(KontoAlt, KontoNeu);
                    }
                    KontoAlt = (item.Alt2 * FaktorAlt).ToString();
                    KontoNeu = (item.Neu2 * FaktorNeu).ToString();
                    if (!dictUmleitung.ContainsKey(KontoAlt))
                    {
                        dictUmleitung.Add(KontoAlt, KontoNeu);
                    }
                }



                    // With equal charts no file is read, so this returns the empty list created at
                    // the start, after any fixed provider pairs were added.
                    return ReadAllLinesIndividual;
            }
        }


        /// <summary>
        /// For callers that pass Faktoren.KrWechselAktiv: an active chart change is value 1.
        /// </summary>
        public String KonverterKonto(String KontoAlt, bool KrWechsel)
        {
            return KonverterKonto(KontoAlt, KrWechsel ? 1 : 0);
        }

        /// <summary>
        /// With KrWechsel 1 returns the mapped account, or the input when it has no mapping; every
        /// other value returns the input unchanged. KontoAlt must not be null for value 1, as
        /// ContainsKey throws on a null key.
        /// </summary>
        public String KonverterKonto(String KontoAlt, int KrWechsel)
        {
            // gibt einen Konverterwert zurück
            String KontoNeu = KontoAlt;
            // Only the value 1 triggers a lookup. The value 0 returns at once, and any other value
            // falls through to the final return, which gives the same result.
            switch (KrWechsel)
            {
                case 0: // nichts passiert
                    return KontoNeu; // gibt gleichen Wert zurück                                                        
                case 1:
                    // Keys are compared as exact strings, so the caller must pass the account in
                    // the table's form. For example, after a factor of 100 it must pass 400000,
                    // not 4000.
                    if (dictUmleitung.ContainsKey(KontoAlt))
                    {
                        KontoNeu = dictUmleitung[KontoAlt];
                    }
                    break;
                default:
                    break;
            }

            // Example: with 4000 mapped to 6000, KonverterKonto("4000", 1) gives "6000",
            // KonverterKonto("4001", 1) gives "4001", and KonverterKonto("4000", 2) gives "4000".
            return KontoNeu;
        }



    }
}
