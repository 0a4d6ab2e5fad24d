/*
 * Holds one master record as plain properties. It carries contact and address text, three numbered
 * sets of BANKNAME, IBAN and SWIFT, numeric codes and limits, five free fields, and keys for
 * organisation, client and fiscal year. There are no methods or computed members. It implements
 * IDataItem so it fits the shared List<IDataItem> collections used by the other record classes.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Every property has a private setter, so nothing outside the class can assign them through
    /// normal property access.
    /// </summary>
    public class StammDebitoren : IDataItem
    {
        public int Mandant { get; private set; }

        #region "spalten"

        /// <summary>
        /// Strings in this region have no initializer and stay null until set. The strings after
        /// the region start as empty text, so readers see null in some fields and empty text in
        /// others.
        /// </summary>
        public string ANREDE { get; private set; }
        public string ANSPRECHPARTNER { get; private set; }
        public string BANKNAME1 { get; private set; }
        public string BANKNAME2 { get; private set; }
        public string BANKNAME3 { get; private set; }
        public string BRANCHE { get; private set; }
        public string BUCHUNGSTEXT { get; private set; }
        public string DFUE { get; private set; }
        /// <summary>
        /// DIVERSES, GESPERRT and the other code fields are int, not bool, so any integer value can
        /// be stored in them.
        /// </summary>
        public int DIVERSES { get; private set; }
        public string EMAIL { get; private set; }
        public int GESPERRT { get; private set; }
        public string HINWEIS { get; private set; }
        public string IBAN1 { get; private set; }
        public string IBAN2 { get; private set; }
        public string IBAN3 { get; private set; }
        /// <summary>
        /// KONTO is a string, so account values keep leading zeros and any letters.
        /// </summary>
        public string KONTO { get; private set; }
        public string KONTIERHILFE { get; private set; }
        public string KURZBEZ { get; private set; }
        public string KUNDENNUMMER { get; private set; }

        /// <summary>
        /// Both limits are decimal, unlike the double amounts in the Salden classes.
        /// </summary>
        public decimal KREDITLIMIT { get; private set; }
        public decimal KREDITLIMITVERSICHERT { get; private set; }
        public int KOST1EiNGABE { get; private set; }
        public int KOST2EINGABE { get; private set; }
        public int MAHNKONTO { get; private set; }
        public int MISCHKONTO { get; private set; }
        public string MITGLIEDSNR { get; private set; }
        public string MOBIL { get; private set; }
        public int SORTSL1 { get; private set; }
        public int SORTSL2 { get; private set; }
        public int SORTSL3 { get; private set; }
        public int SPRACHSCHLUESSEL { get; private set; }
        public string STRASSE { get; private set; }
        public string STEUERSL { get; private set; }
        public string STEUERNUMMER { get; private set; }
        public string SWIFT1 { get; private set; }
        public string SWIFT2 { get; private set; }
        public string SWIFT3 { get; private set; }
        public string TELEFON1 { get; private set; }
        public string TELEFON2 { get; private set; }
        public string TELEFAX { get; private set; }
        public string USTID { get; private set; }
        public string VERBAND { get; private set; }
        public string VERBANDSNR { get; private set; }
        public string VERDICHTKONTO { get; private set; }
        public string VERSICHERUNGSNR { get; private set; }
        public string VERSICHERUNG { get; private set; }
        public string WEBADRESSE { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public int ZAHLSL { get; private set; }


        #endregion "spalten"
        public string BEZEICHNUNG { get; private set; } = string.Empty;
        public string BEZEICHNUNG2 { get; private set; } = string.Empty;
        public string BEZEICHNUNG3 { get; private set; } = string.Empty;
        public string BRIEFANREDE { get; private set; } = string.Empty;
        /// <summary>
        /// FREIESFELD1 to FREIESFELD5 are five fixed properties. The number is part of each name
        /// rather than an index.
        /// </summary>
        public string FREIESFELD1 { get; private set; } = string.Empty;
        public string FREIESFELD2 { get; private set; } = string.Empty;
        public string FREIESFELD3 { get; private set; } = string.Empty;
        public string FREIESFELD4 { get; private set; } = string.Empty;
        public string FREIESFELD5 { get; private set; } = string.Empty;
        public string GRUSSFORMEL { get; private set; } = string.Empty;
        public string LAND { get; private set; } = string.Empty;
        public string ORT { get; private set; } = string.Empty;
        public string PLZ { get; private set; } = string.Empty;
        /// <summary>
        /// PLZ and PLZ_GROSS are two stored values. Neither is derived from the other here.
        /// </summary>
        public string PLZ_GROSS { get; private set; } = string.Empty;
        public string POSTFACH { get; private set; } = string.Empty;
        public string PLZPOSTFACH { get; private set; } = string.Empty;

        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// WirtschaftsjahrAnfang and Exportdatum have no initializer, so an unset value is
        /// DateTime.MinValue.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// Konto_KurzBez is stored, not computed from KONTO and KURZBEZ, so changing either does
        /// not update it.
        /// </summary>
        public string Konto_KurzBez { get; private set; }
    }
}
