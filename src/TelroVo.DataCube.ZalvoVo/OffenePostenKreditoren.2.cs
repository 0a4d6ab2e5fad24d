/*
 * Carries one record as plain properties. Its only logic is three read-only parts of BELEGDATUM.
 * It implements IDataItem, so it can sit in the same List<IDataItem> collections as the other
 * record classes.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Every settable property has a private setter, so code outside the class cannot assign values
    /// through normal property access.
    /// </summary>
    public class OffenePostenKreditoren : ZalvoVo.IDataItem
    {
        public int Mandant { get; private set; }

        #region "spalten"

        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }

        /// <summary>
        /// Several dates start at a fixed default date rather than DateTime.MinValue, which lets an
        /// unfilled date be told apart from a filled one.
        /// </summary>
        public DateTime BELEGDATUM { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Convert.ToInt32 returns the int unchanged. For an unset BELEGDATUM the three parts give
        /// the default's year, month and day, not zeros.
        /// </summary>
        public int BELEGDATUM_Jahr { get => Convert.ToInt32(BELEGDATUM.Year); }
        public int BELEGDATUM_Monat { get => Convert.ToInt32(BELEGDATUM.Month); }
        public int BELEGDATUM_Tag { get => Convert.ToInt32(BELEGDATUM.Day); }
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public double BETRAG { get; private set; }
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public DateTime NETTODATUM { get; private set; } = new DateTime(1899, 12, 30);
        public int MAHNSTUFE { get; private set; }
        public int MAHNSPERRE { get; private set; }

        #endregion "spalten"

        /// <summary>
        /// From here on, strings start as empty text. KONTO, KURZBEZ, the BELEGNUMMER and KOST
        /// fields, ZAHLSTATUS, ZAHLUNGSART and the key strings below have no initializer and stay
        /// null.
        /// </summary>
        public string GEGENKONTO { get; private set; } = string.Empty;
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public DateTime MAHNDATUM0 { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime MAHNDATUM1 { get; private set; } = new DateTime(1899, 12, 30);
        public DateTime MAHNDATUM2 { get; private set; } = new DateTime(1899, 12, 30);
        public string MAHNSTATUS { get; private set; } = string.Empty;
        public double STEUERPROZENT { get; private set; }
        public string STEUERART { get; private set; } = string.Empty;
        public int WHRGID { get; private set; }
        /// <summary>
        /// WKURS is decimal while BETRAG and STEUERPROZENT are double, so any arithmetic that mixes
        /// them needs an explicit conversion.
        /// </summary>
        public decimal WKURS { get; private set; }
        public string VERMERK { get; private set; } = string.Empty;
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public DateTime Auszifferungsdatum { get; private set; } = new DateTime(1899, 12, 30);

        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Konto_KurzBez { get; private set; }

        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// Unlike the dates above, WirtschaftsjahrAnfang and Exportdatum have no initializer and
        /// start at DateTime.MinValue.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
    }
}
