/*
 * Holds one bank master record as plain string properties with no logic or validation. Each bank
 * detail comes in four slots, an unsuffixed one plus copies suffixed 1 to 3, so one record can
 * carry up to four sets of account data side by side.
 */
namespace TelroVo.Toolbox.Common.Parameter
{
    public class Bankenstamm
    {
        /// <summary>
        /// The suffixes follow two spellings: the ABWKTOINH_ groups put an underscore before the
        /// digit, while ABWIN, BANKKONTO, BANKNAME, BLZ, IBAN and SWIFT append it directly, so code
        /// that builds property names by pattern must handle both.
        /// </summary>
        public string ABWIN { get; set; }
        public string ABWIN1 { get; set; }
        public string ABWIN2 { get; set; }
        public string ABWIN3 { get; set; }

        public string ABWKTOINH_STRASSE { get; set; }
        public string ABWKTOINH_STRASSE_1 { get; set; }
        public string ABWKTOINH_STRASSE_2 { get; set; }
        public string ABWKTOINH_STRASSE_3 { get; set; }

        public string ABWKTOINH_PLZ { get; set; }
        public string ABWKTOINH_PLZ_1 { get; set; }
        public string ABWKTOINH_PLZ_2 { get; set; }
        public string ABWKTOINH_PLZ_3 { get; set; }

        public string ABWKTOINH_ORT { get; set; }
        public string ABWKTOINH_ORT_1 { get; set; }
        public string ABWKTOINH_ORT_2 { get; set; }
        public string ABWKTOINH_ORT_3 { get; set; }

        public string ABWKTOINH_LAND { get; set; }
        public string ABWKTOINH_LAND_1 { get; set; }
        public string ABWKTOINH_LAND_2 { get; set; }
        public string ABWKTOINH_LAND_3 { get; set; }

        public string BANKKONTO { get; set; }
        public string BANKNAME { get; set; }
        public string BLZ { get; set; }
        public string BANKKONTO1 { get; set; }
        public string BANKNAME1 { get; set; }
        public string BLZ1 { get; set; }
        public string BANKKONTO2 { get; set; }
        public string BANKNAME2 { get; set; }
        public string BLZ2 { get; set; }
        public string BANKKONTO3 { get; set; }
        public string BANKNAME3 { get; set; }
        public string BLZ3 { get; set; }
        public string IBAN { get; set; }
        public string IBAN1 { get; set; }
        public string IBAN2 { get; set; }
        public string IBAN3 { get; set; }
        /// <summary>
        /// Personenkonto_Alt is the one field here without numbered copies.
        /// </summary>
        public string Personenkonto_Alt { get; set; }
        public string SWIFT { get; set; }
        public string SWIFT1 { get; set; }
        public string SWIFT2 { get; set; }
        public string SWIFT3 { get; set; }
    }
}
