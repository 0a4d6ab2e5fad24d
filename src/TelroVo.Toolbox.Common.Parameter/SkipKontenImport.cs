/*
 * Builds ListeSkipkonten, a list of account numbers to leave out, and answers per account whether
 * it is on that list. SkipKontenEinlesen must run first. It clears the list, derives a
 * power-of-ten factor from LaengeSachkonten, and reads the first semicolon field of each line from
 * one source: an individual file, a file in the import folder named after AufbereitungITEM, or a
 * bundled standard file chosen by SKR and Aufbereitung. The individual and standard files are
 * scaled by the factor, while the import-folder file is taken as plain text. SkipKontoCheck then
 * marks a listed account by returning "0".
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
    /// Loads the list of accounts to leave out and tests single accounts against it.
    /// </summary>
    public class SkipKontenImport
    {
        public string Mandant { get; set; }
        public string Programm { get; set; }

        /// <summary>
        /// Compared with enSkrList values cast to int to pick the standard file. It matters only
        /// when neither the individual nor the import-folder file applies.
        /// </summary>
        public Int64 SKR { get; set; }
        public Int64 LaengeSachkonten { get; set; }

        public bool OptKontenblatt { get; set; }
        public bool OptBuchungssatz { get; set; }
        public string Aufbereitung { get; set; }
        /// <summary>
        /// Goes unchanged into the import-folder file name, so null and empty both give
        /// skipkonten_.csv.
        /// </summary>
        public string AufbereitungITEM { get; set; }

        /// <summary>
        /// Holds the file name in its original casing, although the file is looked up in lower
        /// case. It is cleared only when that file fails to read.
        /// </summary>
        public string FileLoadedGdpdu { get; set; }
        /// <summary>
        /// Set after every standard-file attempt, successful or not, and "" when the chart was
        /// unsupported.
        /// </summary>
        public string FileLoadedStandard { get; set; }
        public string FileLoadedIndividual { get; set; }

        /// <summary>
        /// Duplicates are kept, and entries read before a failing line stay in the list after an
        /// error.
        /// </summary>
        public List<string> ListeSkipkonten = new List<string>();
        public List<string> ListeSkipkontenNeu = new List<string>();

        /// <summary>
        /// Folder searched for the lower-cased skipkonten file. A file there replaces the standard
        /// file.
        /// </summary>
        public string PathImportGDPdU { get; set; }
        /// <summary>
        /// Any non-empty value makes SkipKontenEinlesen read only this file and then return.
        /// </summary>
        public string DateiIndividual { get; set; }

        /// <summary>
        /// Fills ListeSkipkonten from an individual file, a file in the import folder or a bundled
        /// standard file, in that order of precedence.
        /// </summary>
        public void SkipKontenEinlesen()
        {
            List<string> ReadAllLinesIndividual = new List<string>();
            string KontoAlt = "";
            // The import-folder file name depends on AufbereitungITEM, for example
            // "skipkonten_X.csv" for the value "X".
            string DateiStandard = "skipkonten" + "_" + AufbereitungITEM + ".csv";
            Int64 lFaktorSachkonten = 0;
            string PathStandardSkipkonten = "";
            string ActDir = AppDomain.CurrentDomain.FriendlyName.ToLower();

            // Cleared before any source is chosen, so even an individual file that fails on its
            // first line leaves an empty list rather than the previous one.
            ListeSkipkonten.Clear();

            // Standard files hold four-digit accounts; the factor stretches them to the configured
            // length, for example length 6 gives factor 100 and 1200 becomes 120000. A length
            // outside 4 to 10 leaves factor 0, so every account becomes "0".
            if (LaengeSachkonten == 4)
            {
                lFaktorSachkonten = 1;
            }
            else if (LaengeSachkonten == 5)
            {
                lFaktorSachkonten = 10;
            }
            else if (LaengeSachkonten == 6)
            {
                lFaktorSachkonten = 100;
            }
            else if (LaengeSachkonten == 7)
            {
                lFaktorSachkonten = 1000;
            }
            else if (LaengeSachkonten == 8)
            {
                lFaktorSachkonten = 10000;
            }
            else if (LaengeSachkonten == 9)
            {
                lFaktorSachkonten = 100000;
            }
            else if (LaengeSachkonten == 10)
            {
                lFaktorSachkonten = 1000000;
            }


            // An individual file is scaled like the standard files, so it must hold four-digit
            // numeric accounts.
            if ((DateiIndividual??"") != "")
            {
                // nicht vom Standard 
                // sondern: individuelles
                try
                {
                    // Path.Combine with one argument returns it unchanged, so DateiIndividual must
                    // be a full path or one relative to the current directory.
                    ReadAllLinesIndividual = File.ReadAllLines(Path.Combine(DateiIndividual), Encoding.Default).ToList();
                    for (Int32 i = 0; i <= ReadAllLinesIndividual.Count - 1; i++)
                    {
                        String TestKonto = ReadAllLinesIndividual[i].Split(';')[0];

                        // Example: with length 5 the factor is 10, so 0480 becomes 4800. The
                        // leading zero vanishes because the value passes through double.
                        double Konto = (Convert.ToDouble(TestKonto) * lFaktorSachkonten);
                        KontoAlt = Konto.ToString();
                        ListeSkipkonten.Add(KontoAlt);
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Datei nicht gefunden: " + ex.Message + Environment.NewLine + Environment.NewLine + Path.Combine(DateiIndividual) + Environment.NewLine + Environment.NewLine + "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // Set even when reading failed, and on error the list keeps the accounts read
                // before the failing line.
                FileLoadedIndividual = DateiIndividual;
                // Returning here means neither the import-folder file nor the standard file is
                // consulted, even when the individual file could not be read.
                return;
            }
            else
            {
                // vom Standard
                PathStandardSkipkonten = Path.Combine(Directory.GetCurrentDirectory(), @"Config\Skipkonten\Standard");

                // The import-folder file is taken as is with no scaling, so it must already hold
                // full-length account numbers.
                if (File.Exists(Path.Combine(PathImportGDPdU, DateiStandard.ToLower())))
                {
                    try
                    {
                        ReadAllLinesIndividual = File.ReadAllLines(Path.Combine(PathImportGDPdU, DateiStandard.ToLower()), Encoding.Default).ToList();
                        for (Int32 i = 0; i <= ReadAllLinesIndividual.Count - 1; i++)
                        {
                            string Konto = ReadAllLinesIndividual[i].Split(';')[0];
                            // Entries keep quotes and spaces exactly as written, so they must
                            // match the caller's account strings character for character.
                            ListeSkipkonten.Add(Konto);
                        }

                        FileLoadedGdpdu = DateiStandard;

                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Datei nicht gefunden: " + ex.Message + Environment.NewLine + Environment.NewLine + Path.Combine(PathImportGDPdU , DateiStandard) + Environment.NewLine + Environment.NewLine + "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        // Only this branch clears its FileLoaded value on error; the individual
                        // and standard branches set theirs regardless.
                        this.FileLoadedGdpdu = "";
                    }
                }
                else
                {
                    // Cleared so that an unsupported chart leaves an empty file name, which makes
                    // the read below fail and show the error message.
                    DateiStandard = "";

                    // Every supported chart picks between two files by Aufbereitung: the
                    // Buchfuehrung value gives the _Busatz variant, and the other known value or
                    // any unknown value gives the plain file.
                    switch (SKR)
                    {
                        case (int)ZALBETIA_Data.enSkrList.SKR03:// SKR03
                            // Aufbereitung is parsed up to twice per case, once per comparison,
                            // and compared as a double against the enum values cast to int.
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_03.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_03_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_03.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR04:// SKR04

                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_04.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_04_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_04.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR13:// SKR13

                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_13.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_13_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_13.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR45:// SKR45
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_45.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_45_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_45.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR49:// SKR49

                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_49.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_49_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_49.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR51:// SKR51
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_51.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_51_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_51.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR520:// SKR520
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_520.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_520_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_520.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.SKR521: // SKR521
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_521.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_521_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_521.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Betriebswirtschaft: // Torderel BWA
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_580.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_580_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_580.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Betrieb: // Torderel Betrieb
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_581.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_581_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_581.csv";
                            }

                            break;

                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Basis: // Torderel Basis
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_585.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_585_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_585.csv";
                            }

                            break;
                        case (int)ZALBETIA_Data.enSkrList.TORDEREL_Privat: // Torderel Privat
                            if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.SachbearbeitungGutschriftenweiter)// "1"
                            {
                                DateiStandard = "Skip_SKR_586.csv";
                            }
                            else if (Convert.ToDouble(Aufbereitung) == (int)ZALBETIA_Data.enAufbereitungJanus.Buchfuehrung)// "0"
                            {
                                DateiStandard = "Skip_SKR_586_Busatz.csv";
                            }
                            else
                            {
                                DateiStandard = "Skip_SKR_586.csv";
                            }

                            break;
      
                        default:
                            // The user therefore sees two messages for an unsupported chart: this
                            // notice and then the read error.
                            MessageBox.Show("Kontenrahmen wird nicht unterstützt", "Hinweis Skipkontenimport", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            break;
                    }


                    try
                    {
                        // DateiStandard has no folder part, so the file must sit directly in
                        // Config\Skipkonten\Standard.
                        ReadAllLinesIndividual = File.ReadAllLines(Path.Combine(PathStandardSkipkonten, DateiStandard), Encoding.Default).ToList();
                        for (Int32 i = 0; i <= ReadAllLinesIndividual.Count - 1; i++)
                        {
                            string TestKonto = ReadAllLinesIndividual[i].Split(';')[0];

                            // Same scaling as for the individual file. With LaengeSachkonten 6,
                            // 1590 becomes 159000.
                            double Konto = (Convert.ToDouble(TestKonto) * lFaktorSachkonten);
                            KontoAlt = Konto.ToString();
                            ListeSkipkonten.Add(KontoAlt);
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Datei nicht gefunden: " + ex.Message + Environment.NewLine + Environment.NewLine + Path.Combine(PathStandardSkipkonten, DateiStandard) + Environment.NewLine + Environment.NewLine + "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                    // Set even when the read failed or the chart was unsupported.
                    this.FileLoadedStandard = DateiStandard;
                }

            }
        }

        /// <summary>
        /// Returns "0" when the account is in ListeSkipkonten, else the account unchanged. Null and
        /// empty are treated alike, so a null account matches an empty entry.
        /// </summary>
        public string SkipKontoCheck(String Konto)
        {
            // Linear scan in list order, where the first match ends the search.
            string SkipCheckResult = Konto;

            for (int i = 0; i <= (this.ListeSkipkonten.Count - 1); i++)
            {
                // The comparison is exact and case-sensitive with no trimming, so 0120000 does not
                // match 120000.
                if ((Konto??"") == (ListeSkipkonten[i]??""))
                {
                    // The marker is the string "0", so an input of "0" comes back as "0" whether
                    // or not it is listed.
                    SkipCheckResult = (0).ToString();
                    return SkipCheckResult;
                }
            }
            // Example: with the list holding 120000, SkipKontoCheck("120000") gives "0" and
            // SkipKontoCheck("120001") gives "120001".
            return SkipCheckResult;
        }
        /// <summary>
        /// Same test against ListeSkipkontenNeu, which this class never fills; plain string
        /// equality, so null matches only a null entry.
        /// </summary>
        public string SkipKontoCheckNeu(String KontoBuchung)
        {
            string SkipCheckResult = KontoBuchung;
            // Same linear scan and "0" marker. With an empty ListeSkipkontenNeu, every input comes
            // back unchanged.
            for (int i = 0; i < this.ListeSkipkontenNeu.Count; i++)
            {
                if (KontoBuchung == ListeSkipkontenNeu[i])
                {
                    SkipCheckResult = (0).ToString();
                    return SkipCheckResult;
                }


            }
            return SkipCheckResult;
        }
    }
}
