namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Chart-of-accounts numbers and processing kinds that the redirect and skip-account
    /// files are chosen by.
    /// </summary>
    public static class ZALBETIA_Data
    {
        public enum enSkrList
        {
            SKR03 = 3,
            SKR04 = 4,
            SKR13 = 13,
            SKR45 = 45,
            SKR49 = 49,
            SKR51 = 51,
            SKR520 = 520,
            SKR521 = 521,
            TORDEREL_Betriebswirtschaft = 580,
            TORDEREL_Betrieb = 581,
            TORDEREL_Basis = 585,
            TORDEREL_Privat = 586
        }

        public enum enAufbereitungJanus
        {
            Buchfuehrung = 0,
            SachbearbeitungGutschriftenweiter = 1
        }
    }
}
