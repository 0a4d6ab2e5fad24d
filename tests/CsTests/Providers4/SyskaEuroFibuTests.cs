using Xunit;

/// <summary>SyskaEuroFibu (cp1252, TAB, LF line ends, header lines): stamm.txt (client, fiscal-year start month), s2024 (year from the file name), d2024, k2024, b2024 (both sides of a posting under one Buchungszaehler), sald2024 (opening balance also as a carry-forward posting).</summary>
public class SyskaEuroFibuTests : Providers4Lauf
{
    [Fact]
    public void SyskaEuroFibu_NachAddison()
    {
        Lauf("SyskaEuroFibu", Daten("SyskaEuroFibu"));

        Assert.Equal("Euro Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("70001", "-50");
    }
}
