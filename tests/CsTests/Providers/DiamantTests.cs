using Xunit;

/// <summary>Diamant: comma-separated kontenstamm, buchungen_ohne_kore and salden .csv (index.xml names the columns, its comment the year); salden holds one line per account and period, period 00 the opening balance.</summary>
public class DiamantTests : ProviderLauf
{
    [Fact]
    public void Diamant_NachAddison()
    {
        Lauf("Diamant", "Diamant");

        Assert.Equal("Diamant Verein e.V.", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        EnthaeltBuchung(b, "1200", "Saldovortrag 2", "1000", "9000");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void Diamant_BuchungenAusSalden_OhneBuchungAufSaldovortragskonto()
    {
        faktoren.Aufbereitung_Buchungssatz = 1;
        Lauf("Diamant", "DiamantSaldovortrag");

        Assert.DoesNotContain(Buchungen(), b => b[4] == "9000");
    }
}
