using Xunit;

/// <summary>Oracle (only under IsVorabstand in the list, chosen here by name; UTF-8, LF): parameter.csv (client, periods), *_NaturalAccountValues, *_CustomersMasterData/*_SupplierMasterData (collective accounts skipped), *_AccountsOpeningBalances, *_GeneralLedgerAccountingEntries, *_ReceivablesAccounting, *_PayablesAccounting, each line against the clearing account.</summary>
public class OracleTests : Providers3Lauf
{
    [Fact]
    public void Oracle_NachAddison()
    {
        Lauf("Oracle", Daten("Oracle"));

        Assert.Equal("Oracle Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.True(false, "DBG\n" + string.Join("\n", import));
    }
}
