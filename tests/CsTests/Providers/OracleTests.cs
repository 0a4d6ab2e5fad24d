using Xunit;

/// <summary>Oracle (only under IsVorabstand in the list, chosen here by name; UTF-8, LF): parameter.csv (client, periods), *_NaturalAccountValues, *_CustomersMasterData/*_SupplierMasterData (collective accounts skipped), *_AccountsOpeningBalances, *_GeneralLedgerAccountingEntries, *_ReceivablesAccounting, *_PayablesAccounting (expense lines; the supplier gets the reversed amount), each line against the clearing account; the manual check needs a clx_job file.</summary>
public class OracleTests : ProviderLauf
{
    [Fact]
    public void Oracle_NachAddison()
    {
        Lauf("Oracle", Daten("Oracle"));

        Assert.Equal("Oracle Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "10001", "BA1", "-119", "1590");
        EnthaeltBuchung(b, "4930", "ER7", "50", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        Assert.Equal(7, b.Length);
    }
}
