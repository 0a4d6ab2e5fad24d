using System.Linq;
using Xunit;

/// <summary>GSD: sachkonten-, debitoren-, kreditorenstamm and a booking file named 2*.csv with fixed columns; both lines of a voucher share its number and make one posting.</summary>
public class GsdTests : Providers2Lauf
{
    [Fact]
    public void Gsd_NachAddison()
    {
        Lauf("GSD", Daten("Gsd"));

        Assert.Equal("Gsd Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        EnthaeltBuchung(b, "1200", "EB1", "1000", Vortrag);
        Assert.Equal(3, b.Length);
    }

    [Fact]
    public void Gsd_Unterkonto_MitEndnull()
    {
        var tpi = Lauf("GSD", Daten("GsdUnterkonto"));

        Assert.Equal("10", tpi.ListeStammUnterkonten.Single().UKTO_KONTONR);
    }
}
