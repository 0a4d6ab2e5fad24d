/*
 * Immutable record of one export error: the constructor stores its six arguments unchanged in
 * get-only properties. AddSaldoSachkonten passes 0 for row and column, together with the exception
 * message.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex.Helpers
{
    /// <summary>
    /// Ein beim Export aufgetretener Fehler (Mandant, Zeile, Spalte, Meldung, Quelle, Klasse).
    /// </summary>
    public class Exceptions
    {
        public Exceptions(int mandant, int zeile, int spalte, string meldung, string quelle, string klasse)
        {
            Mandant = mandant;
            Zeile = zeile;
            Spalte = spalte;
            Meldung = meldung;
            Quelle = quelle;
            Klasse = klasse;
        }

        public int Mandant { get; }
        public int Zeile { get; }
        public int Spalte { get; }
        public string Meldung { get; }
        public string Quelle { get; }
        public string Klasse { get; }
    }
}
