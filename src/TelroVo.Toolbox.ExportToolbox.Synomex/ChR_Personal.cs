/*
 * Holds one personnel record as a flat set of string properties with no logic of its own, so
 * callers set and read every value, including yes/no style flags, as text in whatever form they
 * choose.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
	/// <summary>
	/// Klasse die die Daten des Personals enthaelt
	/// </summary>
	internal class ChR_Personal
	{
        #region Properties
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string LoginID { get; set; }
        public string UniqueID { get; set; }
        public string ReportsTo { get; set; }
        public string Email { get; set; }
        public string Status { get; set; }
        public string Title { get; set; }
        public string Entity1 { get; set; }
        public string Entity2 { get; set; }
        public string Entity3 { get; set; }
        /// <summary>
        /// Currency and vendor codes come as two numbered pairs of separate properties, and nothing
        /// in the class links a currency code to its vendor code or checks either value.
        /// </summary>
        public string CurrencyCode1 { get; set; }
        public string Vendor1Code { get; set; }
        public string CurrencyCode2 { get; set; }
        public string Vendor2Code { get; set; }
        public string UDF1 { get; set; }
        public string UDF2 { get; set; }
        public string UDF3 { get; set; }
        public string DateMask { get; set; }
        public string CurrencyMask { get; set; }
        public string ExpenseBar { get; set; }
        public string VATLocation { get; set; }
        public string InteractionUserID { get; set; }
        public string InteractionAccountName { get; set; }
        /// <summary>
        /// IsAdmin, IsCopyingItems, IsFirmReporting, IsSuperDelegate and UseOnline are strings
        /// rather than bool, so no true/false conversion happens here and whatever text the caller
        /// writes is kept unchanged.
        /// </summary>
        public string  IsAdmin { get; set; }
        public string IsCopyingItems { get; set; }
        public string IsFirmReporting { get; set; }
        public string IsSuperDelegate { get; set; }
        public string UseOnline { get; set; }
        public string LanguageID { get; set; }
        public string Password { get; set; }
        public string AnalyticsUserType { get; set; }
        public string AnalyticsView { get; set; }
        public string AnalyticsModules { get; set; }
        public string Command { get; set; }
        public string CommandOnPersonChange { get; set; }
        public string AlternateCurrencyCodes { get; set; }
        /// <summary>
        /// The three alternate email addresses are fixed separate properties rather than a
        /// collection, so a fourth address would need a new property.
        /// </summary>
        public string AlternateEmailAddress1 { get; set; }
        public string AlternateEmailAddress2 { get; set; }
        public string AlternateEmailAddress3 { get; set; }
        public string DefaultApplication { get; set; }
        #endregion
    } // Ende class ChR_Personal
}
