using Xunit;

/// <summary>ISF-Finanzbuchhaltung: one mdr*.csv posting table (amounts in cents, dates yyyyMMdd) that also names the accounts; tax key 99 marks opening balances and skipped collective postings.</summary>
public class IsfFibuTests : ProviderLauf
{
    [Fact]
    public void IsfFibu_NachAddison()
    {
        Lauf("ISF-Finanzbuchhaltung", Daten("IsfFibu"));

        Assert.Equal("Isf Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        Assert.Contains(b, z => z[4] == "1200" && z[6] == "EB1" && z[9] == "1000" && z[15] == "7");
        Assert.DoesNotContain(b, z => z[6] == "S1");
    }
}
