using Xunit;

/// <summary>DB-Fibu: MANDSTAM (client and fiscal year, one "key;value" line each), KONTPLAN, PERSKONT and BUCHBELG .csv; general ledger accounts are written with six digits, opening balances carry the text "EB-Wert".</summary>
public class DbFibuTests : ProviderLauf
{
    [Fact]
    public void DbFibu_NachAddison()
    {
        Lauf("DB-Fibu", "DbFibu");

        Assert.Equal("DB Fibu Werkstatt GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
    }

    [Fact]
    public void DbFibu_WirtschaftsjahrBisJuni_EndetAm30()
    {
        Lauf("DB-Fibu", "DbFibuWjJuni");

        Assert.Equal("30.06.2024", mandant.WjEnde);
    }
}
