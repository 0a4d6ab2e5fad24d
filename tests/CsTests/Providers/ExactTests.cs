using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>Exact Online (UTF-8, amounts in en-US form): balancesglaccounts / balancesaccountsreceivable / balancesaccountspayable give accounts and balances, fintransactions the postings, accounts.csv the addresses; index.xml gives the fiscal year of GLAccounts.csv.</summary>
public class ExactTests : ProviderLauf
{
    [Fact]
    public void Exact_NachAddison()
    {
        Lauf("Exact Online", "Exact");

        Assert.Equal("Exact Online Demo B.V.", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        // accounts.csv holds the customer's address in its last (and only) row.
        Assert.Contains("K;" + faktoren.Mandant_Nummer_Neu + ";01.01.2024;10001;\"Kunde Müller\";\"Kunde Müller\";\"\";\"\";\"Hauptstr. 1\";35390;\"Giessen\";D;;;;;;;;;;;;;;;;;;;;;;;;;;;;;", import);
    }

    /// <summary>Customer lengths come from the receivables list, supplier lengths from the payables list.</summary>
    [Fact]
    public void Exact_PersonenkontenLaengen_JeSeite()
    {
        string quelle = Kopie(Daten("Exact"));
        File.AppendAllText(Path.Combine(quelle, "balancesaccountspayable.csv"), "1;700002;Lieferant Zwei;0.00;0.00;10.00\r\n");
        var tpi = new ThirdPartyProvidersImport();
        using (new Meldungen())
            tpi.MandantenDaten("Exact Online", quelle, faktoren);

        Mandantenstamm m = tpi.ListeStammMandanten.Single();
        Assert.Equal(new[] { "5", "5", "5", "6", "6" },
            new[] { m.Laenge_Debitoren_Min, m.Laenge_Debitoren_Max, m.Laenge_Kreditoren_Min, m.Laenge_Kreditoren_Max, m.LaengePersonenkonten });
    }
}
