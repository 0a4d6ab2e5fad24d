/*
 * Defines a flat data record that implements IDataItem and has no methods. Every property has a
 * public getter and a private setter, so code outside the class can read the values but cannot
 * assign them. Some string properties start as string.Empty, and the rest start as null.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    using System;

    /// <summary>
    /// Stamm Kreditoren
    /// </summary>
    public class StammKreditoren : IDataItem
    {
        /// <summary>
        /// Starts as string.Empty rather than null, so it is not null unless something inside the
        /// class sets it to null.
        /// </summary>
        public string ANREDE { get; private set; } = string.Empty;

        /// <summary>
        /// Has no initialiser, so it is null until assigned. The same holds for every string
        /// property below without "= string.Empty", so readers must check these for null.
        /// </summary>
        public string ANSPRECHPARTNER { get; private set; }

        public string BANKNAME1 { get; private set; }

        public string BANKNAME2 { get; private set; }

        public string BANKNAME3 { get; private set; }

        public string BEZEICHNUNG { get; private set; } = string.Empty;

        public string BEZEICHNUNG2 { get; private set; } = string.Empty;

        public string BEZEICHNUNG3 { get; private set; } = string.Empty;

        public string BRANCHE { get; private set; }

        public string BRIEFANREDE { get; private set; } = string.Empty;

        public string BUCHUNGSTEXT { get; private set; }

        public string DFUE { get; private set;}

        /// <summary>
        /// An int that is never assigned keeps its default of 0, so a stored 0 cannot be told apart
        /// from an unset value.
        /// </summary>
        public int DIVERSES { get; private set; }

        public string EMAIL { get; private set; }

        public int GESPERRT { get; private set; }

        public string FREIESFELD1 { get; private set; } = string.Empty;

        public string FREIESFELD2 { get; private set; } = string.Empty;

        public string FREIESFELD3 { get; private set; } = string.Empty;

        public string FREIESFELD4 { get; private set; } = string.Empty;

        public string FREIESFELD5 { get; private set; } = string.Empty;

        public string GRUSSFORMEL { get; private set; } = string.Empty;

        public string HINWEIS { get; private set; }

        public string IBAN1 { get; private set; }

        public string IBAN2 { get; private set; }

        public string IBAN3 { get; private set; }

        public string KONTIERHILFE { get; private set; }

        public string KONTO { get; private set; }

        public int KOST1EiNGABE { get; private set; }

        public int KOST2EINGABE { get; private set; }

        public string KURZBEZ { get; private set; }

        public string KUNDENNUMMER { get; private set; }

        /// <summary>
        /// A decimal keeps base-ten amounts exact with no binary rounding. Like the int properties,
        /// it is 0 when unset.
        /// </summary>
        public decimal KREDITLIMIT { get; private set; }

        public decimal KREDITLIMITVERSICHERT { get; private set; }

        public int MAHNKONTO { get; private set; }

        public int MISCHKONTO { get; private set; }

        public string MITGLIEDSNR { get; private set; }

        public string MOBIL { get; private set; }

        /// <summary>
        /// Mandant holds an int and MandantId holds a string. They are separate values, and nothing
        /// in this class keeps them in step.
        /// </summary>
        public int Mandant { get; private set; }

        public string MandantId { get; private set; }

        public string LAND { get; private set; } = string.Empty;

        public string ORT { get; private set; }

        public string PLZ { get; private set; }

        /// <summary>
        /// PLZ_GROSS, PLZPOSTFACH and POSTFACH default to string.Empty, while PLZ above defaults to
        /// null. Code that compares these fields must allow for that difference.
        /// </summary>
        public string PLZ_GROSS { get; private set; } = string.Empty;

        public string PLZPOSTFACH { get; private set; } = string.Empty;

        public string POSTFACH { get; private set; } = string.Empty;

        public string STRASSE { get; private set; }

        public string STEUERSL { get; private set; }

        public string STEUERNUMMER { get; private set; }

        public int SORTSL1 { get; private set; }

        public int SORTSL2 { get; private set; }

        public int SORTSL3 { get; private set; }

        public int SPRACHSCHLUESSEL { get; private set; }
       
        public string SWIFT1 { get; private set; }
       
        public string SWIFT2 { get; private set; }
       
        public string SWIFT3 { get; private set; }

        public string TELEFON1 { get; private set; }

        public string TELEFON2 { get; private set; }

        public string TELEFAX { get; private set; }

        public string USTID { get; private set; }

        public string VERBANDSNR { get; private set; }

        public string VERBAND { get; private set; }

        public string VERDICHTKONTO { get; private set; }

        public string VERSICHERUNGSNR { get; private set; }

        public string VERSICHERUNG { get; private set; }

        public string WEBADRESSE { get; private set; }

        public string ZAHLUNGSART { get; private set; }

        public int ZAHLSL { get; private set; }

        public string OrgIdName { get; private set; }

        public string WjId { get; private set; }

        public string Wirtschaftsjahr { get; private set; }

        /// <summary>
        /// A DateTime that is never assigned holds default(DateTime), which is DateTime.MinValue.
        /// Treat that value as unset rather than as a real date.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }

        /// <summary>
        /// Follows the same DateTime default rule as WirtschaftsjahrAnfang.
        /// </summary>
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Like most strings here, it has no initialiser and starts as null.
        /// </summary>
        public string Konto_KurzBez { get; private set; }
    }
}
