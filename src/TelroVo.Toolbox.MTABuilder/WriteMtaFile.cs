/*
 * Writes one MTA export file by streaming text into a temporary .tmp file in ISO-8859-15 and
 * turning it into the final .mta file on Close. StarteMtaAusgabe must run first. It stores the
 * monthly flag, builds both file names in the target folder from the data kind, client number and
 * fiscal-year bounds, clears an old .mta file where needed, and opens the writer. Schreibe then
 * appends lines. Close deletes the temporary file when it is empty or deletion is requested, and
 * otherwise renames it, optionally with a monthly suffix. Errors are shown in message boxes and
 * reported through false return values rather than thrown.
 */
using System;
using System.Text;
using System.IO;
using System.Windows.Forms;
using static TelroVo.Toolbox.MTABuilder.BuildMTA;

namespace TelroVo.Toolbox.MTABuilder
{
    public class WriteMtaFile
    {
        /// <summary>
        /// Dateiname der Mta-Datei mit Pfad
        /// </summary>
        private string FileNameMTA;
        /// <summary>
        /// Temporärer Dateiname der Mta-Datei mit Pfad
        /// </summary>
        private string FileNameTMP;
        /// <summary>
        /// Writer on FileNameTMP, opened by StarteMtaAusgabe or lazily by Schreibe, and closed by
        /// Close.
        /// </summary>
        private StreamWriter wr;
        /// <summary>
        /// Set by StarteMtaAusgabe before MTAFilename reads it; it decides whether an existing Fibu
        /// .mta file is kept.
        /// </summary>
        private bool monatsweise;

        /// <summary>
        /// Erzeugt den Dateinamen.
        /// </summary>
        /// <param name="DatenArt"></param>
        /// <param name="path"></param>
        /// <param name="MandNr"></param>
        /// <param name="WjVon"></param>
        /// <param name="WjBis"></param>
        /// <returns></returns>
        private bool MTAFilename(DatenArt DatenArt, string path, string MandNr, string WjVon, string WjBis)
        {
            // The names differ only in prefix and extension. For Fibu, client number 100 and the
            // two yyyyMMdd bounds give Buchung_Meta_100_<von>-<bis>.mta, plus the same name ending
            // in .tmp.
            bool Erfolg = false;
            // mit Path angabe
            switch (DatenArt)
            {
                case DatenArt.Fibu:
                    FileNameMTA = "Buchung_Meta_" + MandNr + "_" + WjVon + "-" + WjBis + ".mta";
                    FileNameTMP = "Buchung_Meta_" + MandNr + "_" + WjVon + "-" + WjBis + ".tmp";
                    break;
                case DatenArt.OP:
                    FileNameMTA = "OPOS_" + MandNr + "_" + WjVon + "-" + WjBis + ".mta";
                    FileNameTMP = "OPOS_" + MandNr + "_" + WjVon + "-" + WjBis + ".tmp";
                    break;
                case DatenArt.WG:
                    FileNameMTA = "Wirtschaftsgut_" + MandNr + "_" + WjVon + "-" + WjBis + ".mta";
                    FileNameTMP = "Wirtschaftsgut_" + MandNr + "_" + WjVon + "-" + WjBis + ".tmp";
                    break;
                case DatenArt.VZ:
                    FileNameMTA = "Salden_" + MandNr + "_" + WjVon + "-" + WjBis + ".mta";
                    FileNameTMP = "Salden_" + MandNr + "_" + WjVon + "-" + WjBis + ".tmp";
                    break;
                case DatenArt.KU:
                    FileNameMTA = "Kunde_" + MandNr + "_" + WjVon + "-" + WjBis + ".mta";
                    FileNameTMP = "Kunde_" + MandNr + "_" + WjVon + "-" + WjBis + ".tmp";
                    break;
                case DatenArt.LIE:
                    FileNameMTA = "Lieferant_" + MandNr + "_" + WjVon + "-" + WjBis + ".mta";
                    FileNameTMP = "Lieferant_" + MandNr + "_" + WjVon + "-" + WjBis + ".tmp";
                    break;
            }
            try
            {
                // Returns false when the path, the client number or either date string is empty;
                // the non-short-circuit & evaluates every check.
                if (path.Length > 0 & MandNr.Length > 0 & WjVon.Length > 0 & WjBis.Length > 0)
                {
                    if (!path.EndsWith(@"\"))
                    {
                        path += @"\";
                    }

                    // A missing folder also yields false; it is not created here.
                    if (Directory.Exists(path))
                    {
                        FileNameMTA = Path.Combine(path, FileNameMTA);
                        FileNameTMP = Path.Combine(path, FileNameTMP);

                        if (File.Exists(FileNameMTA))
                        {
                            // An old .mta file is removed so the later rename in Close does not
                            // hit an existing target. Only monthly Fibu output keeps it, since its
                            // files get a suffix at close and are cleared there.
                            if ((DatenArt != DatenArt.Fibu) | (monatsweise == false))
                            {
                                try
                                {
                                    File.Delete(FileNameMTA);
                                    Erfolg = true;
                                }
                                catch (Exception ex)
                                {
                                    // If deletion fails, the message is shown and false is
                                    // returned, so no writer is opened.
                                    MessageBox.Show(ex.Message);
                                }
                            }
                            else
                            {
                                Erfolg = true;
                            }
                        }
                        else
                        {
                            Erfolg = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            return Erfolg;
        }

        /// <summary>
        /// Initialisiert die Ausgabe
        /// </summary>
        /// <param name="DatenArt">Fibu, WirtschaftsGüter, Personenkonten</param>
        /// <param name="path">Pfad des Vorgangs</param>
        /// <param name="MandNr">Mandantnummer</param>
        /// <param name="WjVon">Wirtschaftsjahr Beginn</param>
        /// <param name="WjBis">Wirtsfchaftsjahr Ende</param>
        /// <param name="Monatsweise">Buchungsdateien monatsweise</param>
        /// <returns></returns>
        public bool StarteMtaAusgabe(BuildMTA.DatenArt DatenArt, string path, string MandNr,
                                            string WjVon, string WjBis, bool Monatsweise)
        {
            monatsweise = Monatsweise;
            bool Erfolg = false;
            if (MTAFilename(DatenArt, path, MandNr, WjVon, WjBis))
            {
                try
                {
                    // Opening with append false truncates any leftover .tmp file from an earlier
                    // run.
                    wr = new StreamWriter(FileNameTMP, false, System.Text.Encoding.GetEncoding("ISO-8859-15"));
                    Erfolg = true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
            else
            {
                MessageBox.Show("Die Datei " + FileNameTMP + " kann nicht zum Schreiben geöffnet werden");
            }
            return Erfolg;
        }

        public void Schreibe(string Inhalt)
        {
            // Empty content is skipped, so builders that return an empty string add no blank line.
            if (Inhalt.Length > 0)
            {
                try
                {
                    // If the writer is missing, it is opened here with append false, which starts
                    // the temporary file over.
                    if (wr == null)
                    {
                        wr = new StreamWriter(FileNameTMP, false, System.Text.Encoding.GetEncoding("ISO-8859-15"));
                    }

                    wr.WriteLine(Inhalt);
                }
                catch (Exception Fehler)
                {
                    MessageBox.Show("Fehler beim Schreiben in Datei: " + Fehler.Message);
                }
            }
        }

        /// <summary>
        /// Returns true only when the temporary file was deleted or renamed in the end; a failure
        /// to close the writer skips both steps.
        /// </summary>
        public bool Close(bool Loeschen, string ZusatzMonatlich)
        {
            bool Res = false;

            try
            {
                wr.Close();
                if (wr != null)
                {
                    wr.Dispose();
                }

                Res = true;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Schließen der Datei " + FileNameTMP + ": " + ex.Message);
            }

            if (Res)
            {
                Res = false;
                FileInfo info = new FileInfo(FileNameTMP);
                // A zero-byte file from a run that wrote nothing is deleted instead of becoming an
                // empty .mta file; Loeschen forces the same for a discarded run.
                if ((info.Length == 0) | Loeschen)
                {
                    // Datei löschen
                    try
                    {
                        File.Delete(FileNameTMP);
                        Res = true;
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Fehler beim Löschen der Datei " + FileNameTMP + ": " + ex.Message);
                    }
                }
                else
                {
                    // tmp-Datei umbenennen
                    try
                    {
                        if (string.IsNullOrEmpty(ZusatzMonatlich))
                        {
                            File.Move(FileNameTMP, FileNameMTA);
                        }
                        else
                        {
                            // The suffix goes before the extension: with ZusatzMonatlich _03,
                            // Buchung_Meta_100_<von>-<bis>.mta becomes
                            // Buchung_Meta_100_<von>-<bis>_03.mta.
                            string myFileNameMTA = FileNameMTA.Replace(".mta", ZusatzMonatlich + ".mta");
                            // File.Move fails when the target exists, so an earlier file for the
                            // same month is deleted first. If that deletion fails, the move below
                            // fails too and Res stays false.
                            if (File.Exists(myFileNameMTA))
                            {
                                try
                                {
                                    File.Delete(myFileNameMTA);
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show("Fehler beim Löschen der Datei " + myFileNameMTA + ": " + ex.Message);
                                }
                            }

                            File.Move(FileNameTMP, myFileNameMTA);
                        }
                        Res = true;
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Fehler beim Umbenennen der Datei " + FileNameTMP + " in " + FileNameMTA + ": " + ex.Message);
                    }
                }
            }
            return Res;
        }
    }

}
