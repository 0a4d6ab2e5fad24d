/*
 * Reads the RwZahlungsSl records of one Mandant from the COM server and turns each into one row of
 * a delimited text export. GetZahlungsKonditionen looks up the Mandant through AddBOManager and
 * opens the RwFibuWJ for the month and year of faktoren.JahrVon. It then walks that year's
 * container from GetFirst through GetNext until null, copying each record into a new
 * ZahlungsKonditionen. AusgabeHeader and AusgabeAddison write lines of 11 delimited columns in the
 * same order, and Feld quotes values that contain the delimiter. Failures are recorded in
 * steuerung.Exceptions and rethrown.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using TelroVo.Toolbox.ExportToolbox.Synomex.Helpers;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public class ZahlungsKonditionen : IDataItem
    {
        #region [ Properties ]
        public int Mandant { get; private set; }

        public DateTime Exportdatum { get; private set; }

        public int Nummer { get; private set; }

        public string Bezeichnung { get; private set; }

        public int NettoTage { get; private set; }
        public double SkontoProzent1 { get; private set; }
        public double SkontoProzent2 { get; private set; }
        public double SkontoProzent3 { get; private set; }
        public int SkontoTage1 { get; private set; }
        public int SkontoTage2 { get; private set; }
        public int SkontoTage3 { get; private set; }
        public int SkontoNettoFix { get; private set; }
        #endregion

        #region [ Creation ]

        /// <summary>
        /// Works as a factory: the instance it runs on only supplies the class name for error
        /// records, while the returned list holds new objects, one per record, in container order.
        /// The list comes back empty when the Mandant has no Fibu project or when JahrVon's year is
        /// 1899 or earlier.
        /// </summary>
        public List<IDataItem> GetZahlungsKonditionen(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> zahlungsKondition = new List<IDataItem>();

            try
            {

                IAddMandant addMandant;

                AddProject addProject;

                RwZahlungsSl rwZahlungsSl = new RwZahlungsSl();
                RwZahlungsSlContainer rwZahlungsSlContainer = new RwZahlungsSlContainer();
                RwFibuWJ rwFibuWJ = new RwFibuWJ();

                addMandant = addBOManager[faktoren.MandantNummer];
                addProject = addMandant.GetFibuProject;

                // DateTime.Now is formatted with the current culture, and then colons and spaces
                // become hyphens so the value can sit in a file name. Other separators the culture
                // uses, such as '/' or '.', stay as they are.
                var zeitstempel = DateTime.Now.ToString().Replace(":", "-").Replace(" ", "-");

                string endung = @".csv";

                if (faktoren.OptExportTxt)
                    endung = @".txt";

                string datei = string.Empty;
                // For example, MandantNummer 7 with OptExportTxt set and no timestamp gives
                // "7_Direkt_Zahlungskonditionen.txt". With the timestamp, "_" and the hyphenated
                // time go in before the extension.
                if (faktoren.OptTimestampYes)
                    datei = faktoren.MandantNummer + "_Direkt_Zahlungskonditionen" + "_" + zeitstempel + endung;
                else
                    datei = faktoren.MandantNummer + "_Direkt_Zahlungskonditionen" + endung;

                if (addProject != null)
                {
                    // A separate AddFibuProjectImp is attached to the Mandant number to search the
                    // RwFibuWJ, and addProject itself only serves as the null check above.
                    AddFibuProjectImp addProject1 = new AddFibuProjectImp();
                    addProject1.AttachMandantenNr(faktoren.MandantNummer);
                    rwFibuWJ = addProject1.SearchFibuWJ[faktoren.JahrVon.Month, faktoren.JahrVon.Year];

                    // The RwFibuWJ lookup above runs before this check, but the container is only
                    // read when JahrVon's year is after 1899.
                    if (faktoren.JahrVon.Year > 1899)
                    {
                        rwZahlungsSlContainer = rwFibuWJ.CreateZahlungsSlContainer;

                        rwZahlungsSl = rwZahlungsSlContainer.GetFirst;
                        // The container is read as a cursor: GetFirst starts it, each GetNext
                        // moves on, and the first null ends the loop.
                        while (rwZahlungsSl != null)
                        {
                            ZahlungsKonditionen r = new ZahlungsKonditionen();
                            r.Nummer = rwZahlungsSl.m_Nummer;
                            r.Bezeichnung = rwZahlungsSl.m_Bezeichnung;
                            r.NettoTage = rwZahlungsSl.m_NettoTage;
                            r.SkontoProzent1 = rwZahlungsSl.m_SkontoProzent1;
                            r.SkontoProzent2 = rwZahlungsSl.m_SkontoProzent2;
                            r.SkontoProzent3 = rwZahlungsSl.m_SkontoProzent3;
                            r.SkontoTage1 = rwZahlungsSl.m_SkontoTage1;
                            r.SkontoTage2 = rwZahlungsSl.m_SkontoTage2;
                            r.SkontoTage3 = rwZahlungsSl.m_SkontoTage3;
                            r.SkontoNettoFix = rwZahlungsSl.m_SkontoBeiFixNetto;
                            zahlungsKondition.Add(r);
                            rwZahlungsSl = rwZahlungsSlContainer.GetNext;
                        }

                    }

                }
            }
            catch (Exception ex)
            {
                // The record holds the Mandant number, two zeros, the exception message, the label
                // "Direkt OLE" and the runtime class name. The bare throw then rethrows with the
                // original stack trace, so the caller gets the failure and no partial list.
                steuerung.Exceptions.Add(new Helpers.Exceptions(faktoren.MandantNummer, 0, 0, ex.Message, "Direkt OLE", this.GetType().Name));
                throw;
            }

            return zahlungsKondition;

        }

        #endregion

        #region [ Output]

        public string ExportName()
        {
            return "_Zahlungskonditionen";
        }

        /// <summary>
        /// Every column name, the last one included, is followed by the delimiter. AusgabeAddison
        /// ends its rows the same way, so header and rows have the same 11 fields and the same
        /// trailing delimiter.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder ausgabe = new StringBuilder();

            ausgabe.Append("Exportdatum" + faktoren.Delimiter);
            ausgabe.Append("Nummer" + faktoren.Delimiter);
            ausgabe.Append("Bezeichnung" + faktoren.Delimiter);
            ausgabe.Append("NettoTage" + faktoren.Delimiter);
            ausgabe.Append("SkontoProzent1" + faktoren.Delimiter);
            ausgabe.Append("SkontoProzent2" + faktoren.Delimiter);
            ausgabe.Append("SkontoProzent3" + faktoren.Delimiter);
            ausgabe.Append("SkontoTage1" + faktoren.Delimiter);
            ausgabe.Append("SkontoTage2" + faktoren.Delimiter);
            ausgabe.Append("SkontoTage3" + faktoren.Delimiter);
            ausgabe.Append("SkontoNettoFix" + faktoren.Delimiter);


            return ausgabe.ToString();
        }

        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder ausgabe = new StringBuilder();

            // The first column is the moment this row is written, in current-culture format, so
            // rows from one run can differ.
            ausgabe.Append($"{DateTime.Now}{faktoren.Delimiter}");
            ausgabe.Append($"{this.Nummer}{faktoren.Delimiter}");
            // Bezeichnung is quoted when it contains the delimiter, so the following columns stay
            // in place.
            ausgabe.Append(Feld(this.Bezeichnung, faktoren) + faktoren.Delimiter);
            ausgabe.Append($"{this.NettoTage}{faktoren.Delimiter}");
            // Percentages use the current culture's decimal separator, e.g. 2.5 becomes "2,5"
            // under German settings; the value is quoted when it contains the delimiter.
            ausgabe.Append(Feld($"{this.SkontoProzent1}", faktoren) + faktoren.Delimiter);
            ausgabe.Append(Feld($"{this.SkontoProzent2}", faktoren) + faktoren.Delimiter);
            ausgabe.Append(Feld($"{this.SkontoProzent3}", faktoren) + faktoren.Delimiter);
            ausgabe.Append($"{this.SkontoTage1}{faktoren.Delimiter}");
            ausgabe.Append($"{this.SkontoTage2}{faktoren.Delimiter}");
            ausgabe.Append($"{this.SkontoTage3}{faktoren.Delimiter}");
            ausgabe.Append($"{this.SkontoNettoFix}{faktoren.Delimiter}");

            return ausgabe.ToString();
        }

        /// <summary>
        /// Quotes a value only when it contains the delimiter and doubles any quotes inside it:
        /// with delimiter ";", A;"B" becomes "A;""B""". A value with quotes but no delimiter, a
        /// null value, or an empty delimiter is returned unchanged, and a null then appends as
        /// nothing.
        /// </summary>
        private static string Feld(string wert, Faktoren faktoren)
        {
            string trenner = faktoren.Delimiter.ToString();
            if (wert == null || trenner.Length == 0 || !wert.Contains(trenner))
                return wert;
            return "\"" + wert.Replace("\"", "\"\"") + "\"";
        }
        #endregion
    }
}
