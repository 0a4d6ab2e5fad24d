/*
 * Runs the abas2 conversion on the Abas2 sample through Lauf. It then checks the client name, the
 * accounts in Addisonimport.csv, three postings and two balances.
 */
using Xunit;

/// <summary>abas2 (UTF-8): kontenstamm_h, buchungen_r (one line per side), kontoverkehrszahlen_h (closing balance and opening balance).</summary>
public class Abas2Tests : ProviderLauf
{
    [Fact]
    public void Abas2_NachAddison()
    {
        Lauf("abas2", "Abas2");

        Assert.Equal("Abas Zwei GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        // The supplier's ER7 amount is negative.
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        // 1119 is the 1000 of the SV posting plus 119.
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
