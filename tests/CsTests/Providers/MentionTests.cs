using Xunit;

/// <summary>Mention: stammdaten_sachkonten/_debitoren/_kreditoren, kontenblaetter_* (each line against the clearing account, "Alter Saldo" lines left to the balance list), saldenliste_* (balances, opening balances as postings); fiscal year from the journal's Description in index.xml.</summary>
public class MentionTests : ProviderLauf
{
    [Fact]
    public void Mention_NachAddison()
    {
        Lauf("Mention", Daten("Mention"));

        Assert.Equal("Mention Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        EnthaeltBuchung(b, "1200", "SV", "1000", Vortrag);
        Assert.DoesNotContain(b, z => z[6] == "EB");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
