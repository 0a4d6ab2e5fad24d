/*
 * Reads the tax keys of one client's accounting year through the Addison Connect objects and
 * copies each one into a SteuerSL record that can later be written out as a delimited text row.
 * GetSteuerschluessel resolves the client by faktoren.MandantNummer and finds the fiscal year that
 * contains faktoren.JahrVon. It then walks that year's tax-key container with GetFirst/GetNext
 * until null comes back. AusgabeHeader and AusgabeAddison emit the same fifteen columns in the
 * same order, so a column added to one must be added to the other.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Instances play two roles: an empty one is used to call GetSteuerschluessel, and the records
    /// it returns are the rows. The private setters mean only that method fills in values.
    /// </summary>
    public class SteuerSL : IDataItem
    {
        public int Mandant { get; private set; }

        public int KontenRahmen { get; private set; }

        public int Nummer { get; private set; }

        public string Bezeichnung { get; private set; } = string.Empty;

        public string Art { get; private set; } = string.Empty;

        public double Prozentsatz { get; private set; } = 0;

        public string Rechenformel { get; private set; } = string.Empty;

        public string KontoAusbuchung { get; private set; } = string.Empty;

        public string KontoErwerbST { get; private set; } = string.Empty;

        public string KontoNichtFaellig { get; private set; } = string.Empty;

        public string KontoSkonto { get; private set; } = string.Empty;

        public string KontoSteuer { get; private set; } = string.Empty;

        public int UStVAKeZi { get; private set; }

        public int UStJEKeZi { get; private set; }

        public List<IDataItem> GetSteuerschluessel(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            #region CreateSteuerstammContainer

            List<IDataItem> steuerDatenliste = new List<IDataItem>();
            AddProject project = null;
            // The project is only checked for null below; a client without an accounting project
            // yields an empty list.
            IAddMandant mand = addBOManager[faktoren.MandantNummer];
            project = mand.GetFibuProject;

            // These starting instances are replaced inside the project branch before they are
            // read.
            RwSteuerSl steuerSL = new RwSteuerSl();
            RwSteuerSlContainer slContainer = new RwSteuerSlContainer();

            AddFibuProjectImp fibuProject;
            RwFibuWJ fibuWJ = new RwFibuWJ();

            // Filename ermitteln
            string time = Faktoren.Zeitstempel;

            string dateiendung = ".csv";
            if (faktoren.OptExportTxt)
            {
                dateiendung = ".txt";
            }

            string saveFileName = string.Empty;

            // For example, client 123 with the timestamp and text options on gives
            // "123_Steuerschluessel_" + Zeitstempel + ".txt", and with both off gives
            // "123_Steuerschluessel.csv".
            if (faktoren.OptTimestampYes)
            {
                saveFileName = faktoren.MandantNummer + "_Steuerschluessel" + "_" + time + dateiendung;
            }
            else
            {
                saveFileName = faktoren.MandantNummer + "_Steuerschluessel" + dateiendung;
            }

            if (project != null)
            {
                fibuProject = new AddFibuProjectImp();

                fibuProject.AttachMandantenNr(faktoren.MandantNummer);

                // The year is chosen by the month and year of JahrVon, so exactly one fiscal
                // year's keys are read.
                fibuWJ = fibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                slContainer = fibuWJ.CreateSteuerSlContainer;
                steuerSL = slContainer.GetFirst;

                // An empty container makes GetFirst return null, so the loop body never runs and
                // the list stays empty.
                while (steuerSL != null)
                {
                    SteuerSL steuerslItem = new SteuerSL();

                    steuerslItem.Mandant = faktoren.MandantNummer;
                    // Every record carries the chart of accounts of the fiscal year, not a value
                    // from the tax key itself.
                    steuerslItem.KontenRahmen = fibuWJ.m_Kontenrahmen;
                    steuerslItem.Nummer = steuerSL.m_Nummer;
                    steuerslItem.Bezeichnung = steuerSL.m_Bezeichnung;
                    steuerslItem.Art = steuerSL.m_SteuerartText;
                    steuerslItem.Prozentsatz = steuerSL.m_ProzentSatz;
                    // Only the gross calculation formula is exported, as its string form.
                    steuerslItem.Rechenformel = steuerSL.m_RechenformelBrutto.ToString();
                    steuerslItem.KontoAusbuchung = steuerSL.m_AusbuchungsKonto;
                    // Each account field that comes back null is normalised to an empty string, so
                    // the account properties never hold null.
                    if (string.IsNullOrEmpty(steuerslItem.KontoAusbuchung))
                    {
                        steuerslItem.KontoAusbuchung = string.Empty;
                    }
                    steuerslItem.KontoErwerbST = steuerSL.m_ErwerbsteuerKonto;
                    if (string.IsNullOrEmpty(steuerslItem.KontoErwerbST))
                    {
                        steuerslItem.KontoErwerbST = string.Empty;
                    }
                    steuerslItem.KontoNichtFaellig = steuerSL.m_NichtFaelligeUStKonto;
                    if (string.IsNullOrEmpty(steuerslItem.KontoNichtFaellig))
                    {
                        steuerslItem.KontoNichtFaellig = string.Empty;
                    }
                    steuerslItem.KontoSkonto = steuerSL.m_SkontoKonto;
                    if (string.IsNullOrEmpty(steuerslItem.KontoSkonto))
                    {
                        steuerslItem.KontoSkonto = string.Empty;
                    }
                    steuerslItem.KontoSteuer = steuerSL.m_SteuerKonto;
                    if (string.IsNullOrEmpty(steuerslItem.KontoSteuer))
                    {
                        steuerslItem.KontoSteuer = string.Empty;
                    }
                    steuerslItem.UStVAKeZi = steuerSL.m_UStVAKezi;
                    steuerslItem.UStJEKeZi = steuerSL.m_UStJEKezi;

                    steuerDatenliste.Add(steuerslItem);

                    steuerSL = slContainer.GetNext;
                }
            }

            #endregion CreateSteuerstammContainer
            return steuerDatenliste;
        }

        /// <summary>
        /// This suffix matches the "_Steuerschluessel" part of the file name built in
        /// GetSteuerschluessel.
        /// </summary>
        public string ExportName()
        {
            return "_Steuerschluessel";
        }

        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder addison = new StringBuilder();

            // Every column, including the last, is followed by the delimiter, so the line ends
            // with a trailing delimiter just like the data rows.
            addison.Append("Mandant" + faktoren.Delimiter);
            addison.Append("Exportdatum" + faktoren.Delimiter);
            addison.Append("KontenRahmen" + faktoren.Delimiter);
            addison.Append("Nummer" + faktoren.Delimiter);
            addison.Append("Bezeichnung" + faktoren.Delimiter);
            addison.Append("Art" + faktoren.Delimiter);
            addison.Append("Prozentsatz" + faktoren.Delimiter);
            addison.Append("Rechenformel" + faktoren.Delimiter);
            addison.Append("KontoAusbuchung" + faktoren.Delimiter);
            addison.Append("KontoErwerbST" + faktoren.Delimiter);
            addison.Append("KontoNichtFaellig" + faktoren.Delimiter);
            addison.Append("KontoSkonto" + faktoren.Delimiter);
            addison.Append("KontoSteuer" + faktoren.Delimiter);
            addison.Append("UStVAKeZi" + faktoren.Delimiter);
            addison.Append("UStJEKeZi" + faktoren.Delimiter);

            return addison.ToString();
        }

        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder addison = new StringBuilder();

            addison.Append($"{Mandant}{faktoren.Delimiter}");
            // The export date is taken when each row is rendered, not when the data was read. It
            // uses the current culture's date format, so rows of one export can differ if
            // rendering crosses a second.
            addison.Append($"{DateTime.Now}{faktoren.Delimiter}");
            addison.Append($"{KontenRahmen}{faktoren.Delimiter}");
            addison.Append($"{Nummer}{faktoren.Delimiter}");
            addison.Append(Bezeichnung + faktoren.Delimiter);
            addison.Append(Art + faktoren.Delimiter);
            // The double is formatted with the current culture; for example, 19.5 becomes "19,5"
            // under a German culture.
            addison.Append($"{Prozentsatz}{faktoren.Delimiter}");
            addison.Append(Rechenformel + faktoren.Delimiter);
            addison.Append(KontoAusbuchung + faktoren.Delimiter);
            addison.Append(KontoErwerbST + faktoren.Delimiter);
            addison.Append(KontoNichtFaellig + faktoren.Delimiter);
            addison.Append(KontoSkonto + faktoren.Delimiter);
            addison.Append(KontoSteuer + faktoren.Delimiter);
            addison.Append($"{UStVAKeZi}{faktoren.Delimiter}");
            // As in the header, the row ends with a delimiter, keeping header and data column
            // counts equal.
            addison.Append($"{UStJEKeZi}{faktoren.Delimiter}");

            return addison.ToString();
        }
    }
}
