/*
 * Drives the writing of one MTA export file. Callers set the client number, fiscal-year dates,
 * target folder and Faktoren, then call StarteMtaDatei, which checks those settings, opens a
 * WriteMtaFile and writes the header block. Record builders such as MtaBuchungssatz pass text
 * through SchreibeMtaDatei. BeendeMtaDatei writes any remaining text and closes the file, which
 * renames or deletes the temporary output. Check and startup failures are reported through
 * FehlerStatus, while write and close failures appear in a message box.
 */
using System;
using System.Windows.Forms;
using static TelroVo.Toolbox.MTABuilder.BuildMTA;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Funktion;

namespace TelroVo.Toolbox.MTABuilder
{
    // Voreinstellung als Objekt
    public class BuildMtaBuchung
    {
        // Datei zu schreiben
        private WriteMtaFile MtaDateiSchreiben;

        // Vorgaben
        // EinzelMTA
        public string FehlerStatus = "OK";
        private DatenArt datenArt;
        private string FilePath;
        private Faktoren faktoren;
        private string MandNr;
        private DateTime WjVonDatum;
        private DateTime WjBisDatum;
        private BkUmleiten bkUmleitung;
        private KkUmleiten kkUmleiten;

        public string MtaFilePath
        {
            set
            {
                FilePath = value;
            }
        }
        public Faktoren Faktoren
        {
            get
            {
                return faktoren;
            }
            set
            {
                faktoren = value;
            }
        }
        public string MandantNr
        {
            set
            {
                MandNr = value;
            }
        }
        public DateTime WjVonDate
        {
            set
            {
                WjVonDatum = value;
            }
        }
        public DateTime WjBisDate
        {
            set
            {
                WjBisDatum = value;
            }
        }
        public BkUmleiten BkUmleitung
        {
            get
            {
                return bkUmleitung;
            }
            set
            {
                bkUmleitung = value;
            }
        }
        public KkUmleiten KkUmleiten
        {
            get
            {
                return kkUmleiten;
            }
            set
            {
                kkUmleiten = value;
            }
        }

        /// <summary>
        /// Returns false without opening anything when VorgabenPruefen fails, leaving the reason in
        /// FehlerStatus. All setters and Faktoren must be set beforehand, because its monthly flag
        /// and ProviderName are read here.
        /// </summary>
        public bool StarteMtaDatei(DatenArt DatenArt)
        {
            datenArt = DatenArt;
            bool Weiter = VorgabenPruefen();
            if (Weiter)
            {
                try
                {
                    MtaDateiSchreiben = new WriteMtaFile();
                    // Both fiscal-year dates are formatted as yyyyMMdd and become part of the
                    // output file name built by WriteMtaFile.
                    MtaDateiSchreiben.StarteMtaAusgabe(
                        datenArt,
                        FilePath,
                        MandNr,
                        WjVonDatum.ToString("yyyyMMdd"),
                        WjBisDatum.ToString("yyyyMMdd"),
                        faktoren.Buchung_Dateien_Monatlich);
                    // The header is written first so that it precedes every record written later
                    // through SchreibeMtaDatei.
                    MtaDateiSchreiben.Schreibe(MtaHeader());
                    return true;
                }
                catch (Exception ex)
                {
                    FehlerStatus = "Ausgabe der MTA-Datei ist fehlgeschlagen \r\n" + ex.Message;
                    return false;
                }
            }
            return Weiter;
        }

        /// <summary>
        /// Needs a prior successful StarteMtaDatei. Before that, or after BeendeMtaDatei, the
        /// writer field is null, so the call throws, the error is shown and false is returned.
        /// </summary>
        public bool SchreibeMtaDatei(string Inhalt)
        {
            bool Erfolg = false;
            try
            {
                MtaDateiSchreiben.Schreibe(Inhalt);
                Erfolg = true;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Schreiben \r\n" + ex.Message);
            }
            return Erfolg;
        }
        public bool BeendeMtaDatei(string Inhalt, bool Loeschen, string ZusatzMonatlich ="")
        {
            bool Erfolg = false;
            try
            {
                // wenn ich jetzt löschen soll, ist es egal ob es noch Inhalt gibt.
                if (!Loeschen)
                {
                    MtaDateiSchreiben.Schreibe(Inhalt);
                }
                Erfolg = MtaDateiSchreiben.Close(Loeschen, ZusatzMonatlich);
                if (MtaDateiSchreiben != null)
                {
                    // The writer is dropped after closing, so another file needs a fresh
                    // StarteMtaDatei call.
                    MtaDateiSchreiben = null;
                }

            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Schließen der Datei \r\n" + ex.Message);
            }
            return Erfolg;
        }

        /// <summary>
        /// Runs all three checks instead of stopping at the first, so FehlerStatus keeps the last
        /// failing message. With both the client number and WjBisDatum missing, it reports the
        /// missing WirtschaftsjahrBis.
        /// </summary>
        private bool VorgabenPruefen()
        {
            bool Res = true;
            if (MandNr.Length == 0)
            {
                FehlerStatus = "Angabe Mandantnummer fehlt";
                Res = false;
            }

            // A date setter that was never called leaves default(DateTime), which equals 1 January
            // of year 1, so that value counts as missing.
            if (WjVonDatum.Equals(new DateTime(1, 1, 1)))
            {
                FehlerStatus = "Angabe WirtschaftsjahrVon fehlt";
                Res = false;
            }
            if (WjBisDatum.Equals(new DateTime(1, 1, 1)))
            {
                FehlerStatus = "Angabe WirtschaftsjahrBis fehlt";
                Res = false;
            }
            return Res;
        }

        /// <summary>
        /// Der Header für die MTA-Datei
        /// </summary>
        /// <returns></returns>
        private string MtaHeader()
        {
            // Lines are joined with CRLF into one string, which Schreibe writes in a single
            // WriteLine call.
            string Header;
            DateTime d = DateTime.Now;
            // The provider name is compared case-insensitively; any value other than "torderel" gives
            // the other system name.
            if (faktoren.ProviderName.ToLower().Equals("torderel"))
            {
                Header = "ExportedSystem=\"TorderelPro\"";
            }
            else
            {
                Header = "ExportedSystem=\"Akte\"";
            }
            Header += "\r\nLangVer=\"3.00\"";
            Header += "\r\nCodePage=\"ANSI\"";
            Header += "\r\nCreated=\"" + d.ToString("dd.MM.yyyy HH:mm:ss") + "\"";
            Header += "\r\nComment=\"Erzeugt mit dem Desktop Konverter\"";
            return Header;
        }
    }
}
