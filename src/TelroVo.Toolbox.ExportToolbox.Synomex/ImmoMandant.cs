/*
 * Holds master data for one mandant as a mutable record of public properties, with no logic or
 * validation. It has the int mandant and string portfolio also found on the other two classes,
 * followed by strings for names, address, contact, tax and account settings.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public class ImmoMandant
    {
        public int mandant { get; set; }
        public string portfolio { get; set; }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Strasse { get; set; }
        public string Plz { get; set; }
        public string Ort { get; set; }
        public string Land { get; set; }
        /// <summary>
        /// Plz, PlzPostfach and PlzGross are separate strings; nothing here fills one from another
        /// or checks their format.
        /// </summary>
        public string PlzPostfach { get; set; }
        public string Postfach { get; set; }
        public string PlzGross { get; set; }
        public string Tel1 { get; set; }
        public string Tel2 { get; set; }
        public string Fax { get; set; }
        public string Mobil { get; set; }
        public string Email { get; set; }
        public string Url { get; set; }
        public string Gegenstand { get; set; }
        public string HauptFa_Nr { get; set; }
        public string HauptFa_Name { get; set; }
        public string Steuernummer { get; set; }
        /// <summary>
        /// Code-like values such as SKR and the Sv and Diff fields are strings, so leading zeros
        /// stay exactly as set.
        /// </summary>
        public string SKR { get; set; }
        public string HW { get; set; }
        public string SvSachkonto { get; set; }
        public string SvDebitor { get; set; }
        public string SvKreditor { get; set; }
        public string DiffSachkonto { get; set; }
        public string DiffDebitor { get; set; }
        public string DiffKreditor { get; set; }
        public string FoLL { get; set; }
        public string Vll { get; set; }
        public string ArtSteuer { get; set; }
    }
}
