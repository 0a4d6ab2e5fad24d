using System.IO;
using System.Linq;
using Xunit;

/// <summary>GSD: sachkonten-, debitoren-, kreditorenstamm and a booking file named 2*.csv with fixed columns; both lines of a voucher share its number and make one posting.</summary>
public class GsdTests : ProviderLauf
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

    /// <summary>A voucher of five lines with one customer: the customer line carries the sum, the others book against it.</summary>
    [Fact]
    public void Gsd_FuenfZeilenEinKunde()
    {
        string quelle = Kopie(Daten("Gsd"));
        File.AppendAllText(Path.Combine(quelle, "2024_buchungen.csv"),
            "10001;;20.06.2024;20.06.2024;;8400;;Rechnung 2;;RE2;238,00;4;;;;;;;;;;;;;;;\r\n" +
            "8400;;20.06.2024;20.06.2024;;10001;;Rechnung 2;;RE2;-100,00;4;;;;;;;;;;;;;;;\r\n" +
            "8400;;20.06.2024;20.06.2024;;10001;;Rechnung 2;;RE2;-100,00;4;;;;;;;;;;;;;;;\r\n" +
            "4930;;20.06.2024;20.06.2024;;10001;;Rechnung 2;;RE2;-19,00;4;;;;;;;;;;;;;;;\r\n" +
            "4930;;20.06.2024;20.06.2024;;10001;;Rechnung 2;;RE2;-19,00;4;;;;;;;;;;;;;;;\r\n");
        Lauf("GSD", quelle);

        string[][] re2 = Buchungen().Where(z => z[6] == "RE2").ToArray();
        Assert.Equal(new[] { "10001;238;", "8400;-100;10001", "8400;-100;10001", "4930;-19;10001", "4930;-19;10001" },
            re2.Select(z => z[4] + ";" + z[9] + ";" + z[12]));
    }
}
