namespace TelroVo.DataCube.ZalvoVo.Controlling
{
    /// <summary>
    /// The lists LoadLists can fill, in the order of its result tuple (Item1 ... Item5). The names
    /// are those of the host's ListType, to which ControllingHelferSitzung maps them by name.
    /// </summary>
    [System.Flags]
    internal enum ControllingListenArt
    {
        Kostkreise = 1,
        Wirtschaftsjahre = 2,
        Alternativplaene = 4,
        Kostenstellen = 8,
        Zeilen = 16
    }
}
