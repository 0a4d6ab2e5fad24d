/*
 * Holds one booked item per client and account, with document date, amount, dunning data, currency
 * and fiscal-year fields. The year, month and day of BELEGDATUM are computed on each read, and all
 * other values are stored with private setters.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    //ODA-Quellname: "OffenePostenDebitoren"
    public partial class OffenePostenDebitoren : IDataItem
    {
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        /// <summary>
        /// Defaults to 1899-12-30, so the three derived parts return 1899, 12 and 30 until a
        /// document date is assigned.
        /// </summary>
        public DateTime BELEGDATUM { get; private set; } = new DateTime(1899, 12, 30);
        public int BELEGDATUM_Jahr { get => Convert.ToInt32(BELEGDATUM.Year); }
        public int BELEGDATUM_Monat { get => Convert.ToInt32(BELEGDATUM.Month); }
        public int BELEGDATUM_Tag { get => Convert.ToInt32(BELEGDATUM.Day); }
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        /// <summary>
        /// BETRAG and STEUERPROZENT are double while WKURS is decimal. C# has no implicit
        /// conversion between the two, so combining an amount with the rate needs an explicit cast.
        /// </summary>
        public double BETRAG { get; private set; }
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public int MAHNSTUFE { get; private set; }
        public int MAHNSPERRE { get; private set; }
        public double STEUERPROZENT { get; private set; }
        public int WHRGID { get; private set; }
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }

        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        /// <summary>
        /// Stored rather than composed from KONTO and KURZBEZ, so it can differ from them if they
        /// are assigned separately.
        /// </summary>
        public string Konto_KurzBez { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// WirtschaftsjahrAnfang and Exportdatum have no initializer and read as DateTime.MinValue
        /// until assigned.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }



        /// <summary>
        /// The properties from here on all have defaults: dates read 1899-12-30 and strings read
        /// empty when not set.
        /// </summary>
        public DateTime NETTODATUM { get; private set; } = new DateTime(1899, 12, 30);
        public string GEGENKONTO { get; private set; } = string.Empty;
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        /// <summary>
        /// All three dunning dates share the 1899-12-30 default, so a stored value equal to it
        /// cannot be told apart from one that was never assigned.
        /// </summary>
        public DateTime MAHNDATUM0 { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime MAHNDATUM1 { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime MAHNDATUM2 { get; private set; } = new DateTime(1899, 12, 30);
        public string MAHNSTATUS { get; private set; } = string.Empty;
        public string STEUERART { get; private set; } = string.Empty;
        public string VERMERK { get; private set; } = string.Empty;
        public DateTime Auszifferungsdatum { get; private set; } = new DateTime(1899, 12, 30);
    }
}
