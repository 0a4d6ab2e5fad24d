/*
 * Two independent helpers. KkUmleiten loads a Kostenkreis redirection CSV once, at construction,
 * choosing a client-specific file or the general one. It then maps source codes to targets and
 * passes unknown codes through unchanged. LogdateiSchreiben appends timestamped lines to a log
 * file under root\Berater\Mandant. Client, adviser, program and root path sit in static fields
 * shared by all instances, while each instance owns its own writer. Callers start the log first,
 * then write lines, the footer and Close, and every write swallows its own exceptions.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Text;

namespace TelroVo.Toolbox.MTABuilder.Funktion
{
    public class KkUmleiten
    {
        /// <summary>
        /// Source/target pairs in file order, with self-redirections left out; the list stays empty
        /// when no file is found.
        /// </summary>
        private List<TelroVo.Toolbox.MTABuilder.Daten.KkUmleitung> _listKkUmleitung;

        /// <summary>
        /// Reads the CSV immediately and discards its success flag, so a missing file just yields
        /// an instance that returns every code unchanged.
        /// </summary>
        public KkUmleiten(String Mandant)
        {
            _listKkUmleitung = new List<Daten.KkUmleitung>();
            CsvEinlesen(Mandant);
        }

        /// <summary>
        /// Uses an exact, case-sensitive string match on KkQuelle, and with duplicate sources the
        /// first row wins. Example: with rows "100;200" and "100;300", "100" maps to "200", while
        /// "400" comes back as "400".
        /// </summary>
        public String ErsetzeKk(String KostkkreisQuelle)
        {
            string StringRet = "";
            if (_listKkUmleitung.Count > 0)
            {
                if (_listKkUmleitung.Exists(x => x.KkQuelle == KostkkreisQuelle))
                {
                    //==============================
                    // Kostenkreis, der umgeleitet werden soll, ist in der Datei enthalten
                    //==============================
                    StringRet = _listKkUmleitung.Find(x => x.KkQuelle == KostkkreisQuelle).KkZiel;
                }
                else
                {
                    //==============================
                    // Kostenkreis, der umgeleitet werden soll, ist nicht in der Datei vorhanden
                    //==============================
                    StringRet = KostkkreisQuelle;
                }
            }
            else
            {
                StringRet = KostkkreisQuelle;
            }
            return StringRet;
        }

        private bool CsvEinlesen(string MandNr)
        {
            // Files live under the application's start folder in
            // Desktoptoolbox\Config\KostenkreisUmleitung.
            string Pfad = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Desktoptoolbox", "Config", "KostenkreisUmleitung");
            string csvFile = System.IO.Path.Combine(Pfad, "KostenkreisAllgemein.csv");

            // A client number selects Kostenkreis_<MandNr>.csv, so "123" gives
            // Kostenkreis_123.csv, with a fallback to the general file if that is absent. An empty
            // number uses the general file directly.
            if (!String.IsNullOrEmpty(MandNr))
            {
                csvFile = System.IO.Path.Combine(Pfad, "Kostenkreis_"+ MandNr+ ".csv");
                if (!System.IO.File.Exists(csvFile))
                {
                    csvFile = System.IO.Path.Combine(Pfad, "KostenkreisAllgemein.csv");
                }
            }

            if (!System.IO.File.Exists(csvFile))
            {
                return false;
            }

            System.IO.FileStream fsr = null;
            try
            {
                fsr = System.IO.File.OpenRead(csvFile);
                // Decodes as Windows-1252; the first line is treated as a header and never parsed.
                System.IO.StreamReader sr = new System.IO.StreamReader(fsr, Encoding.GetEncoding("windows-1252"));

                //Kopfzeile überspringen
                sr.ReadLine();

                while (!sr.EndOfStream)
                {
                    // Only the first two semicolon fields count, and extra columns are ignored. A
                    // line without a semicolon throws on Splitted[1], which ends reading with a
                    // message box and keeps the rows already added.
                    string[] Splitted = sr.ReadLine().Split(';');
                    //==============================
                    // Sicherstellen, dass Kostenkreis nicht auf sich selber umgeleitet wird
                    //==============================
                    if (!Splitted[0].Equals(Splitted[1]))
                    {
                        Daten.KkUmleitung sl = new Daten.KkUmleitung();
                        sl.KkQuelle = Splitted[0];
                        sl.KkZiel = Splitted[1];
                        _listKkUmleitung.Add(sl);
                    }
                }
                return true;
            }
            catch (Exception Ex)
            {
                // Errors are shown to the user rather than rethrown, so the constructor still
                // completes.
                MessageBox.Show("Fehler beim Einlesen der Datei " + System.IO.Path.GetFileName(csvFile) + ": " + Ex.Message);
                return false;
            }
            finally
            {
                // Releases the stream even when reading stops part-way.
                if (fsr != null)
                    fsr.Dispose();
            }
        }
    }

    public class LogdateiSchreiben
    {
        /// <summary>
        /// Per-instance writer, null until StarteLOGAusgabe succeeds; calls made before that fail
        /// inside their own catch and write nothing.
        /// </summary>
        private System.IO.StreamWriter wr;
        /// <summary>
        /// Static, like the fields at the end of the class, so every instance shares the last
        /// started client and path.
        /// </summary>
        private static String rootPfad;
        public String StarteLOGAusgabe(String path, String ProgrammName, String BeraterNr, String MandantNr)
        {
            // Compares against the client stored by the previous start before it is overwritten.
            // The header is written only when the client changes, and after SchreibeFooter has
            // cleared mandNr any non-empty client counts as new.
            Boolean DarfSchreiben = !mandNr.Equals(MandantNr);
            rootPfad = path;
            progName = ProgrammName;
            beraterNr = BeraterNr;
            mandNr = MandantNr;
            String Return = StarteLOGAusgabe();
            if (DarfSchreiben)
            {
                SchreibeHeader(progName, mandNr);
            }
            return Return;
        }
        /// <summary>
        /// Reopens the log from the stored static values. It returns the full file name on success,
        /// or "" when no name could be built or the file could not be opened, and in that case
        /// leaves wr as it was.
        /// </summary>
        public String StarteLOGAusgabe()
        {
            string RueckgabeString = "";
            //------------------------------------------------------------------------------------
            // umfassende bzw. globale Log-Datei ausgeben
            //------------------------------------------------------------------------------------
            String LOG_Name_Global = LOGFilename(rootPfad, beraterNr, mandNr);
            if (LOG_Name_Global.Length > 0)
            {
                try
                {
                    // Opens in append mode with ISO-8859-15, so repeated starts for the same
                    // client add to one file.
                    wr = new System.IO.StreamWriter(LOG_Name_Global, true, Encoding.GetEncoding("ISO-8859-15"));
                    RueckgabeString = LOG_Name_Global;
                }
                catch (Exception)
                { }
            }
            return RueckgabeString;
        }

        /// <summary>
        /// Returns "" when the root is empty or does not exist, or when any step throws; otherwise
        /// it creates missing adviser and client subfolders. Example: root "Logs" yields
        /// Logs\&lt;BeraterNr&gt;\&lt;MandantenNr&gt;\ joined with Static.LogdateiName.
        /// </summary>
        private String LOGFilename(String path, String BeraterNr, String MandantenNr)
        {
            //------------------------------------------------------------------------------------
            // Pfad-Aufbau für Log-Dateien zusammenstellen
            //------------------------------------------------------------------------------------
            string Pfad;
            string RootProg = "";
            try
            {
                if (!String.IsNullOrEmpty(path) && path.Length > 0)
                {
                    if (!path.EndsWith("\\"))
                        path += "\\";
                    if (System.IO.Directory.Exists(path))
                    {
                        //------------------------------------------------------------------------------------
                        // Berater-Neuorganisation mit Mandanten in Unterverzeichnis-Ordnern
                        //------------------------------------------------------------------------------------
                        Pfad = System.IO.Path.Combine(path, BeraterNr);
                        if (!System.IO.Directory.Exists(Pfad))
                            System.IO.Directory.CreateDirectory(Pfad);
                        Pfad = System.IO.Path.Combine(Pfad, MandantenNr);
                        if (!System.IO.Directory.Exists(Pfad))
                            System.IO.Directory.CreateDirectory(Pfad);
                        RootProg = System.IO.Path.Combine(Pfad, Static.LogdateiName);
                    }
                }
            }
            catch (Exception)
            { }

            return RootProg;
        }

        public void Schreibe(string Inhalt, string Wirtschaftsjahr)
        {
            // Empty content writes nothing. Wirtschaftsjahr needs at least ten characters:
            // characters 0–1, 3–4 and 6–9 are joined, so "12.34.5678" becomes "12345678". A
            // shorter value throws and the line is silently dropped.
            if (Inhalt.Length > 0)
            {
                try
                {
                    wr.WriteLine(System.DateTime.Now.ToString() + " - " + Wirtschaftsjahr.Substring(0, 2) + Wirtschaftsjahr.Substring(3, 2) + Wirtschaftsjahr.Substring(6, 4) + " - " + Inhalt);
                }
                catch (Exception)
                { }
            }
        }
        private void SchreibeHeader(String ProgrammName, String Mandant)
        {
            try
            {
                wr.WriteLine("****** " + System.DateTime.Now.ToString() + " - START - Konvertierung Anlagenbuchhaltung mit " + ProgrammName + " für Mandant " + Mandant + " ****** ");
            }
            catch (Exception)
            { }
        }
        public void SchreibeFooter()
        {
            // Runs only while a client is set, then clears all static fields. A later header is
            // therefore written for any new non-empty client, and the parameterless
            // StarteLOGAusgabe finds no root path and returns "".
            if (mandNr.Length > 0)
            {
                try
                {
                    wr.WriteLine("****** " + System.DateTime.Now.ToString() + " - ENDE - Konvertierung Anlagenbuchhaltung mit " + progName + " für Mandant " + mandNr + " ****** ");
                    wr.WriteLine("");
                    progName = "";
                    mandNr = "";
                    beraterNr = "";
                    rootPfad = "";
                }
                catch (Exception)
                { }
            }
        }
        /// <summary>
        /// Returns true once the writer is closed, or false if it was never opened or closing
        /// threw. wr is not reset, so writes after this fail silently until StarteLOGAusgabe opens
        /// a new writer.
        /// </summary>
        public bool Close()
        {
            bool Rueckgabe = false;
            try
            {
                wr.Close();
                wr.Dispose();
                Rueckgabe = true;
            }
            catch (Exception)
            { }
            return Rueckgabe;
        }
        /// <summary>
        /// These start as "", so the first start for any non-empty client writes a header.
        /// </summary>
        private static string progName = "";
        private static string beraterNr = "";
        private static string mandNr = "";
    }

}
