/*
 * Converts the Adata sample with the Adata provider. It then checks the client name, the accounts
 * written to Addisonimport.csv, four postings and two balances.
 */
using Xunit;

/// <summary>Adata: sachkonten/personenkonten .txt (comma), fibg*.csv account ledger (opening balances as "Vortrag"), saldenliste.txt; suppliers get 100000 added.</summary>
public class AdataTests : ProviderLauf
{
    [Fact]
    public void Adata_NachAddison()
    {
        Lauf("Adata", "Adata");

        Assert.Equal("Adata GDPdU", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        // The supplier appears as 160001, with 100000 added.
        Assert.Contains(import, z => z.Contains(";160001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        // The opening balance of 1200 comes in with receipt EB against 9000.
        EnthaeltBuchung(b, "1200", "EB", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "160001", "ER7", "-50", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
