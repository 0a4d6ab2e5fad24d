using Xunit;

/// <summary>Wiso Sparbuch (cp1252, header lines): firmenstammblatt (client, chart), susaliste (accounts, customers and suppliers with their balances), buchungsliste (both sides of a posting under one Buchungsnummer).</summary>
public class WisoSparbuchTests : ProviderLauf
{
    [Fact]
    public void WisoSparbuch_NachAddison()
    {
        Lauf("Wiso Sparbuch", Daten("WisoSparbuch"));

        Assert.Equal("Sparbuch Muster GmbH", mandant.Name1);
        Assert.Equal("3", mandant.SKR);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(3, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("70001", "-50");
    }
}
