using System.IO;
using System.Linq;
using System.Text;
using Xunit;

/// <summary>Novaline (cp1252, TAB): sachkonten, adressen + debitoren/kreditoren (collective accounts skipped), buchungen.csv (one line per side with S/H flag and period; the lines of one posting number are joined), staaten.csv; index.xml gives client and fiscal year.</summary>
public class NovalineTests : ProviderLauf
{
    [Fact]
    public void Novaline_NachAddison()
    {
        Lauf("Novaline", Daten("Novaline"));

        Assert.Equal("Novaline Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
    }

    [Fact]
    public void Novaline_SammelkontoMitNullen_BuchungWirdUebersprungen()
    {
        // The customer's collective account is written "01400"; the journal line on 1400 must be
        // skipped as a collective-account line, not imported beside the customer line.
        string quelle = Kopie(Daten("Novaline"));
        Encoding cp1252 = Encoding.GetEncoding(1252);
        string debitoren = Path.Combine(quelle, "debitoren.csv");
        File.WriteAllText(debitoren, File.ReadAllText(debitoren, cp1252).Replace("\t1400\r\n", "\t01400\r\n"), cp1252);
        File.AppendAllText(Path.Combine(quelle, "buchungen.csv"), "1\t2024\t2\t2\t15.03.2024\t15.03.2024\tRE1\t\t1400\t\t\t\t\t\tRechnung 1\t119,00\tEUR\t\t\t1\t\t\t\t3\r\n", cp1252);

        Lauf("Novaline", quelle);

        string[][] b = Buchungen();
        Assert.Equal(new[] { "10001;119;8400" }, b.Where(x => x[6] == "RE1").Select(x => x[4] + ";" + x[9] + ";" + x[12]).ToArray());
        Assert.Equal(4, b.Length);
    }
}
