/*
 * Holds one report line with its grouping keys, account data and amounts. A copy constructor
 * clones most of another line. BilPos_Text, AuswertungskreisMatchcode and the two year numbers are
 * computed from stored values on every read, so they follow any change to those values.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Konto is the only property with a public setter. Every other stored value can only be
    /// assigned inside the class, for example by the copy constructor.
    /// </summary>
    public class Report_Bilanz : IDataItem
    {

        /// <summary>
        /// Leaves every property at its initializer or its type default.
        /// </summary>
        public Report_Bilanz()
        {
        }
        /// <summary>
        /// Copies Mandant through Saldo. KontoMatchcode, both Wirtschaftsjahr dates, OrgId,
        /// OrgIdName, MandantId, WjId, Wirtschaftsjahr and Exportdatum are not copied and keep
        /// their defaults. A null argument throws NullReferenceException on the first read.
        /// </summary>
        public Report_Bilanz(Report_Bilanz existingBilanz)
        {
            this.Mandant = existingBilanz.Mandant;

            Kontenrahmen = existingBilanz.Kontenrahmen;
            Versteuerung = existingBilanz.Versteuerung;
            Status = existingBilanz.Status;
            StandardBilanzSchema = existingBilanz.StandardBilanzSchema;
            Ebene0 = existingBilanz.Ebene0;
            BilPos = existingBilanz.BilPos;
            Format = existingBilanz.Format;
            Auswertungskreis = existingBilanz.Auswertungskreis;
            AuswertungskreisName = existingBilanz.AuswertungskreisName;
            Gliederung = existingBilanz.Gliederung;
            Bezeichnung = existingBilanz.Bezeichnung;
            ReportValue = existingBilanz.ReportValue;
            Konto = existingBilanz.Konto;
            KontoBezeichnung = existingBilanz.KontoBezeichnung;
            AB = existingBilanz.AB;
            Soll = existingBilanz.Soll;
            Haben = existingBilanz.Haben;
            Saldo = existingBilanz.Saldo;
        }



        public int Mandant { get; private set; }

        public string Kontenrahmen { get; private set; } = string.Empty;
        public string Versteuerung { get; private set; } = string.Empty;
        public string Status { get; private set; } = string.Empty;
        public string StandardBilanzSchema { get; private set; } = string.Empty;
        public string Ebene0 { get; private set; } = string.Empty;
        public int BilPos { get; private set; }
        /// <summary>
        /// BilPos 12 with Bezeichnung "Umsatz" gives "12 Umsatz". A null Bezeichnung gives "12 ",
        /// because concatenation treats null as empty text.
        /// </summary>
        public string BilPos_Text => BilPos + " " + Bezeichnung;
        public string Format { get; private set; }
        public int Auswertungskreis { get; private set; }
        public string AuswertungskreisName { get; private set; } = string.Empty;
        /// <summary>
        /// Auswertungskreis 3 with the name "Nord" gives "3 - Nord". The name starts as empty text,
        /// so an unset line gives "0 - ".
        /// </summary>
        public string AuswertungskreisMatchcode => Auswertungskreis + " - " + AuswertungskreisName;
        public string Gliederung { get; private set; }
        public string Bezeichnung { get; private set; }
        /// <summary>
        /// ReportValue is double, while AB, Soll, Haben and Saldo are decimal.
        /// </summary>
        public double ReportValue { get; private set; }
        public int Konto { get; set; }
        public string KontoMatchcode { get; private set; } = string.Empty;
        public string KontoBezeichnung { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime WirtschaftsjahrEnde { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// With the dates unset, both year properties return the year of the fixed default date.
        /// </summary>
        public int JahrAnfang { get => WirtschaftsjahrAnfang.Year; }
        public int JahrEnde { get => WirtschaftsjahrEnde.Year; }
        public decimal AB { get; private set; }
        public decimal Soll { get; private set; }
        public decimal Haben { get; private set; }
        public decimal Saldo { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime Exportdatum { get; private set; }
    }
}
