/*
 * Holds one posting record for a debtor account: document, amount, dunning, tax, currency and
 * fiscal-year fields, exposed through IDataItem. All setters are private, so values can only be
 * assigned inside the class. Dates with an initializer start at one fixed default instead of
 * DateTime.MinValue, and some text fields start as empty strings.
 */
using System;
using System.Collections.Concurrent;
using TelroVo.DataCube.Vasco;


namespace TelroVo.DataCube.ZalvoVo
{
    public class AusgezifferteDebitoren : IDataItem
    {
        /// <summary>
        /// This default is shared by BELEGDATUM, the three MAHNDATUM fields, NETTODATUM and
        /// Auszifferungsdatum, so those dates compare equal when unset.
        /// </summary>
        public DateTime BELEGDATUM { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// These three getters recompute from BELEGDATUM on every read, so they always match it,
        /// with Monat in 1–12 and Tag in 1–31.
        /// </summary>
        public int BELEGDATUM_Jahr { get => Convert.ToInt32(BELEGDATUM.Year); }
        public int BELEGDATUM_Monat { get => Convert.ToInt32(BELEGDATUM.Month); }
        public int BELEGDATUM_Tag { get => Convert.ToInt32(BELEGDATUM.Day); }
        /// <summary>
        /// Strings without an initializer, such as the two BELEGNUMMER fields, KONTO, KURZBEZ and
        /// ZAHLSTATUS, stay null until assigned, unlike BUCHUNGSTEXT.
        /// </summary>
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public double BETRAG { get; private set; }
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
      
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public string GEGENKONTO { get; private set; } = string.Empty;
        public int MAHNSTUFE { get; private set; }
        public int MAHNSPERRE { get; private set; }
        public DateTime MAHNDATUM0 { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime MAHNDATUM1 { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime MAHNDATUM2 { get; private set; } = new DateTime(1899, 12, 30);
        public string MAHNSTATUS { get; private set; } = string.Empty;
        public DateTime NETTODATUM { get; private set; } = new DateTime(1899, 12, 30);
        public double STEUERPROZENT { get; private set; }
        public string STEUERART { get; private set; } = string.Empty;
        public string VERMERK { get; private set; } = string.Empty;
        public int WHRGID { get; private set; }
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Konto_KurzBez { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// Unlike the other dates, WirtschaftsjahrAnfang and Exportdatum have no initializer and
        /// default to DateTime.MinValue.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        public DateTime Auszifferungsdatum { get; private set; } = new DateTime(1899, 12, 30);

    }
}
