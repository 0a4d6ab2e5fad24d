namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Column names of the Fibu.Net creditor balance list, as the sibling pieces
    /// read them by string: opening balance, then debit and credit per period.
    /// </summary>
    public enum FibuNet_Saldenliste_Kreditoren
    {
        EB,
        MVZS01, MVZS02, MVZS03, MVZS04, MVZS05, MVZS06, MVZS07, MVZS08, MVZS09, MVZS10, MVZS11, MVZS12,
        MVZH01, MVZH02, MVZH03, MVZH04, MVZH05, MVZH06, MVZH07, MVZH08, MVZH09, MVZH10, MVZH11, MVZH12
    }
}
