/// <summary>
/// Holds four settable ulong values with defaults; both Neu values default alike.
/// </summary>
internal class AutomatikUmleitung
{
    public ulong Alt1 { get; set; } = 9028UL;
    public ulong Alt2 { get; set; } = 9029UL;
    public ulong Neu1 { get; set; } = 9090UL;
    public ulong Neu2 { get; set; } = 9090UL;
}
