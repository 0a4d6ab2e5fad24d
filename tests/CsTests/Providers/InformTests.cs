/*
 * Runs the IN-Form import on two samples: a full one checked for client data, import file,
 * postings and balances, and one with an empty balance list, where account 1200 must still get its
 * name "Bank".
 */
using System.Linq;
using Xunit;

/// <summary>IN-Form (TAB, header rows): firma, kontenplan (accounts that carry balances), kontoblattbuchungen (against the clearing account), monatsverkehrszahlen (balances and opening-balance postings); the fiscal year comes from the Validity of index.xml.</summary>
public class InformTests : ProviderLauf
{
    [Fact]
    public void Inform_NachAddison()
    {
        Lauf("IN-Form", Daten("Inform"));

        Assert.Equal("Inform Muster GmbH", mandant.Name1);
        Assert.Equal("20095", mandant.Plz);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        // Kasse is in the chart but is not exported.
        Assert.DoesNotContain(import, z => z.Contains("Kasse"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        // The opening balance arrives as a posting: 1000 on the bank against Vortrag, with key 7
        // in column 15.
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[12] == Vortrag && z[15] == "7");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void Inform_Konten_LeereSaldenliste()
    {
        var tpi = Lauf("IN-Form", Daten("InformLeereSaldenliste"));

        Assert.Equal("Bank", tpi.ListeStammSachkonten.Single(k => k.KONTO == "1200").BEZEICHNUNG);
    }
}
