using Xunit;

/// <summary>LexOffice, chosen as "Lexware Office" (TAB, header rows): export_konten_von_*, export_personenkonten_von_*, export_buchungen_von_* (fiscal year from the file name, columns by header, sales tax as its own posting).</summary>
public class LexOfficeTests : ProviderLauf
{
    [Fact]
    public void LexOffice_NachAddison()
    {
        Lauf("Lexware Office", Daten("LexOffice"));

        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        Assert.Equal("3", mandant.SKR);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1776", "RE1", "-19", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Contains(b, z => z[4] == "1200" && z[6] == "EB1" && z[9] == "1000" && z[15] == "7");
    }
}
