using Xunit;

/// <summary>LexOfficeMac, chosen as "Lexware Office Mac" (UTF-8, header rows): export_kontenplan, export_debitoren-/kreditorenstammdaten, export_journal (postings of later years left out, input tax as its own posting); client and fiscal year from index.xml.</summary>
public class LexOfficeMacTests : ProviderLauf
{
    [Fact]
    public void LexOfficeMac_NachAddison()
    {
        Lauf("Lexware Office Mac", Daten("LexOfficeMac"));

        Assert.Equal("LexMac Muster GmbH", mandant.Name1);
        Assert.Equal("20095", mandant.Plz);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        EnthaeltBuchung(b, "1576", "ER7", "9,5", "4930");
        Assert.DoesNotContain(b, z => z[6] == "X1");
        Assert.Contains(b, z => z[4] == "1200" && z[6] == "EB1" && z[9] == "1000" && z[15] == "7");
    }

    [Fact]
    public void LexOfficeMac_LeereHabenSpalte()
    {
        Lauf("Lexware Office Mac", Daten("LexOfficeMacLeereSpalte"));

        EnthaeltBuchung(Buchungen(), "10001", "RE2", "238", "8400");
    }
}
