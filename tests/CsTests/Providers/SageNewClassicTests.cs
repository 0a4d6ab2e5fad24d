using System;
using System.IO;
using Xunit;

/// <summary>Sage New Classic end to end: the export that ThirdParty/SageNewClassicEinlesenTests reads, with the v00_mandantfeldformate.csv (account length, fiscal year) that the manual check and MandantenDaten need; the client number comes from the DataSupplier name "(00123) ...".</summary>
public class SageNewClassicTests : ProviderLauf
{
    [Fact]
    public void SageNewClassic_NachAddison()
    {
        Directory.CreateDirectory(Import);
        File.Copy(Path.Combine(Daten("SageNewClassic"), "v00_mandantfeldformate.csv"), Path.Combine(Import, "v00_mandantfeldformate.csv"));
        Lauf("Sage - New Classic", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ThirdParty", "SageNewClassic"));

        Assert.Equal("123", mandant.Mandantennummer);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";1200;") && z.Contains("Bank"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Eins") && z.Contains("DE02120300000000202051"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Eins"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "1200_1", "1000", "9000");
        EnthaeltBuchung(b, "8400", "8400_1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "70001_3", "-50", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("70001", "-50");
    }
}
