using Xunit;

/// <summary>Netsuite (UTF-8, TAB): company (client, "FY 2024"), accountslist, receivable/payable_master_data, genledger, receivables, payables (one line per side against the clearing account), account_balances (year balance of each account).</summary>
public class NetsuiteTests : ProviderLauf
{
    [Fact]
    public void Netsuite_NachAddison()
    {
        Lauf("Netsuite", Daten("Netsuite"));

        Assert.Equal("Netsuite Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        Assert.Equal(8, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        EnthaeltSaldo("70001", "-50");
    }
}
