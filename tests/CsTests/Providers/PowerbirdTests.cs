using Xunit;

/// <summary>Powerbird (cp1252, no header rows): ELFDA (client), ELOPE (fiscal year), ELOSK, ELKUN, ELLIF (accounts), ELOPJ (posting lines with contra account; the lines of one posting number are joined), ELJKT (opening balance and year movement per account).</summary>
public class PowerbirdTests : ProviderLauf
{
    [Fact]
    public void Powerbird_NachAddison()
    {
        Lauf("Powerbird", Daten("Powerbird"));

        Assert.Equal("Powerbird Muster GmbH", mandant.Name1);
        Assert.Equal("4712", mandant.Mandantennummer);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "4930");
        Assert.Equal(4, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        EnthaeltSaldo("70001", "-50");
    }
}
