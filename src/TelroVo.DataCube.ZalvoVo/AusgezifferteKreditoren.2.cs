/*
 * Holds one posting record for a creditor account, with the same fields as the debtor record,
 * exposed through IDataItem. Every setter is private, so assignment happens only inside the class.
 * Most dates begin at one shared fixed default, and several text fields begin empty rather than
 * null.
 */
using System;
using System.Collections.Concurrent;
using TelroVo.DataCube.Vasco;


namespace TelroVo.DataCube.ZalvoVo
{
    public class AusgezifferteKreditoren : IDataItem
    {
        /// <summary>
        /// BELEGDATUM and the other initialized dates share this default, so an unset date differs
        /// from DateTime.MinValue.
        /// </summary>
        public DateTime BELEGDATUM { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Year, month and day are read from BELEGDATUM at each access and never stored, so
        /// changing BELEGDATUM updates all three.
        /// </summary>
        public int BELEGDATUM_Jahr { get => Convert.ToInt32(BELEGDATUM.Year); }
        public int BELEGDATUM_Monat { get => Convert.ToInt32(BELEGDATUM.Month); }
        public int BELEGDATUM_Tag { get => Convert.ToInt32(BELEGDATUM.Day); }
        /// <summary>
        /// Fields without an initializer are null (strings) or zero (numbers) until set, while
        /// GEGENKONTO and VERMERK start empty.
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
        /// <summary>
        /// The rate is a decimal, while BETRAG and STEUERPROZENT are doubles.
        /// </summary>
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Konto_KurzBez { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// These two dates have no initializer, so they start at DateTime.MinValue.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        public DateTime Auszifferungsdatum { get; private set; } = new DateTime(1899, 12, 30);

    }
}
