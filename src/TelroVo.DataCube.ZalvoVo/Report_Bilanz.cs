/*
 * Holds one balance-sheet report row for a client: its classification, balance position,
 * evaluation group, account and amounts for opening balance, debit, credit and saldo. Text keys
 * such as BilPos_Text and AuswertungskreisMatchcode are rebuilt from other properties on every
 * read. JahrAnfang and JahrEnde take their years from the fiscal-year dates, which default to
 * 1899-12-30 until set.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class Report_Bilanz : IDataItem
    {
        public int Mandant { get; private set; }
        public string Kontenrahmen { get; private set; } = string.Empty;
        public string Versteuerung { get; private set; } = string.Empty;
        public string Status { get; private set; } = string.Empty;
        public string StandardBilanzSchema { get; private set; } = string.Empty;
        public string Ebene0 { get; private set; } = string.Empty;
        public int BilPos { get; private set; }
        /// <summary>
        /// This is recomputed on each read, e.g. BilPos 120 with Bezeichnung "Kasse" gives "120
        /// Kasse".
        /// </summary>
        public string BilPos_Text { get => BilPos + " " + Bezeichnung; }
        public string Format { get; private set; }
        public int Auswertungskreis { get; private set; }
        /// <summary>
        /// For example, Auswertungskreis 3 with name "Nord" gives "3 - Nord".
        /// </summary>
        public string AuswertungskreisMatchcode { get => Auswertungskreis + " - " + AuswertungskreisName; }
        public string AuswertungskreisName { get; private set; } = string.Empty;
        public string Gliederung { get; private set; }
        public string Bezeichnung { get; private set; }
        public double ReportValue { get; private set; }
        /// <summary>
        /// Konto is the only property with a public setter, so it can be changed after
        /// construction.
        /// </summary>
        public int Konto { get; set; }
        public string KontoMatchcode { get; private set; } = string.Empty;
        public string KontoBezeichnung { get; private set; }
        public decimal AB { get; private set; }
        public decimal Soll { get; private set; }
        public decimal Haben { get; private set; }
        public decimal Saldo { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public int JahrAnfang { get => WirtschaftsjahrAnfang.Year; }
        public DateTime WirtschaftsjahrAnfang { get; private set; } = new DateTime(1899, 12, 30);
        public int JahrEnde { get => WirtschaftsjahrEnde.Year; }
        public DateTime WirtschaftsjahrEnde { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime Exportdatum { get; private set; }

        public Report_Bilanz()
        {
        }

        /// <summary>
        /// Copies position, classification and amount fields from an existing row. KontoMatchcode,
        /// OrgId, OrgIdName, MandantId, WjId, Wirtschaftsjahr, both fiscal-year dates and
        /// Exportdatum are not copied and keep their defaults, so JahrAnfang reads 1899 on the copy
        /// until set.
        /// </summary>
        public Report_Bilanz(Report_Bilanz existingBilanz)
        {
            Mandant = existingBilanz.Mandant;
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
    }
}
