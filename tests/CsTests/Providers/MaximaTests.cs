/*
 * Runs the Maxima import on two GDPdU samples: the full one checks client, import file, postings
 * and balances, and MaximaUmlaut checks that an umlaut in the client name comes through unchanged.
 */
using Xunit;

/// <summary>Maxima: folder GDPdU_&lt;year&gt;_&lt;client&gt; with mandantendaten, sachkontenstamm, debitorenkreditorenstammdaten (collective accounts left out of the postings), kontobuchungen (each line against the clearing account), mvz-susaverkehrszahlen (balances, opening balances as postings).</summary>
public class MaximaTests : ProviderLauf
{
    [Fact]
    public void Maxima_NachAddison()
    {
        Lauf("Maxima", Daten("Maxima"));

        Assert.Equal("Maxima Muster GmbH", mandant.Name1);
        Assert.Equal("1001", mandant.Mandantennummer);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        // 1400 must not be the account of any posting row, since collective accounts are left out
        // of the postings.
        Assert.DoesNotContain(b, z => z[4] == "1400");
        // The opening balance from the balance list becomes voucher SV against Vortrag, while
        // sheet lines go against Verrechnung.
        EnthaeltBuchung(b, "1200", "SV", "1000", Vortrag);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void Maxima_MandantMitUmlaut()
    {
        Lauf("Maxima", Daten("MaximaUmlaut"));

        Assert.Equal("Maxima Müller GmbH", mandant.Name1);
    }
}
