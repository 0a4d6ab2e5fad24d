using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.MTABuilder.Daten;

namespace TelroVo.Toolbox.MTABuilder.Funktion
{
    /// <summary>
    /// Die Klasse BkUmleiten liest die vom User in der CSV zur Verfügung gestellten Dateien
    /// ausserhalb der BEMO Datein und erstellt die nötigen Listen
    /// </summary>
    public class BkUmleiten
    {
        private List<BkUmleitung> _listBkUmleitung;

        public BkUmleiten(string Mandant)
        {
            _listBkUmleitung = new List<BkUmleitung>();
            this.CsvEinlesen(Mandant);
        }

        /// <summary>
        /// The mapped code is parsed as an integer; a replacement that is not numeric returns the
        /// original code.
        /// </summary>
        public int iErsetzeBK(int iBkOriginal) => int.TryParse(this.ErsetzeBk(iBkOriginal.ToString()), out var iBkZiel) ? iBkZiel : iBkOriginal;

        /// <summary>
        /// Returns the first matching target for an exact, case-sensitive match; empty, null or
        /// unmapped codes come back unchanged.
        /// </summary>
        public string ErsetzeBk(string BkOriginal)
        {
            var result = "";
            if (!string.IsNullOrEmpty(BkOriginal) && this._listBkUmleitung.Count > 0 && this._listBkUmleitung.Exists(x => x.BkQuelle == BkOriginal))
            {
                result = this._listBkUmleitung.Find(x => x.BkQuelle == BkOriginal).BkZiel;
            }
            else
            {
                result = BkOriginal;
            }

            return result;
        }

        /// <summary>
        /// With no client number the file "BKAllgemein.csv" from the config folder is used.
        /// </summary>
        private bool CsvEinlesen(string MandNr)
        {
            var pfad = Path.Combine(Application.StartupPath, "DesktopToolbox", "Config", "BkUmleitung");
            var datei = Path.Combine(pfad, "BKAllgemein.csv");
            if (!string.IsNullOrEmpty(MandNr))
            {
                datei = Path.Combine(pfad, "BK_" + MandNr + ".csv");
                if (!File.Exists(datei))
                {
                    datei = Path.Combine(pfad, "BKAllgemein.csv");
                }
            }

            if (!File.Exists(datei)) return false;

            try
            {
                // The reader is disposed when the block ends, which releases the file handle.
                using (var datenleser = new StreamReader(File.OpenRead(datei), System.Text.Encoding.GetEncoding("windows-1252")))
                {
                
                datenleser.ReadLine(); //Erste Zeile wird nicht ausgewertet, da diese die Titelzeile ist
                while (!datenleser.EndOfStream)
                {
                    // Each line needs at least two semicolon-separated fields; a shorter line
                    // throws, is reported by the catch below, and stops reading, keeping only the
                    // rows already added.
                    var tempzeile = datenleser.ReadLine().Split(';');
                    if (tempzeile[0].Equals(tempzeile[1])) continue; //Wenn Bk-Quelle & Bk-Ziel gleich sind, muss nichts umgeleitet werden                                                     

                    // Duplicate source codes are all stored, but lookups only ever use the first
                    // one.
                    var umleitung = new BkUmleitung {BkQuelle = tempzeile[0], BkZiel = tempzeile[1]};
                    this._listBkUmleitung.Add(umleitung);
                }

                return true;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Einlesen der Datei " + Path.GetFileName(datei) + ": " + ex.Message);
                return false;
            }
        }
    }
}
