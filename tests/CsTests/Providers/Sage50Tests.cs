using System.IO;
using System.Linq;
using System.Text;
using Xunit;

/// <summary>Sage 50 (cp1252): sg_fib_perioden (fiscal year from 12 periods), sg_adressen (names of D/K numbers), sg_fib_konten (accounts S/D/K with opening, movement and closing balances in fixed columns; D/K replaced by the prefix 1/7), sg_fib_buch (debit and credit account per posting); index.xml names the posting columns.</summary>
public class Sage50Tests : ProviderLauf
{
    [Fact]
    public void Sage50_NachAddison()
    {
        Lauf("Sage50", Daten("Sage50"));

        Assert.Equal("Sage50 Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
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
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        EnthaeltSaldo("70001", "-50");
    }

    [Fact]
    public void Sage50_GegenkontoAusDerSpalteDerIndexXml()
    {
        // KontoHaben and Kost1 change places in index.xml and in the journal.
        string quelle = Kopie(Daten("Sage50"));
        string index = Path.Combine(quelle, "index.xml");
        File.WriteAllText(index, File.ReadAllText(index).Replace("<Name>KontoHaben<", "<Name>x<").Replace("<Name>Kost1<", "<Name>KontoHaben<").Replace("<Name>x<", "<Name>Kost1<"));
        string journal = Path.Combine(quelle, "sg_fib_buch.csv");
        Encoding cp1252 = Encoding.GetEncoding(1252);
        File.WriteAllText(journal, string.Concat(File.ReadAllLines(journal, cp1252).Select(z =>
        {
            string[] f = z.Split(';');
            string haben = f[10];
            f[10] = f[15];
            f[15] = haben;
            return string.Join(";", f) + "\r\n";
        })), cp1252);

        Lauf("Sage50", quelle);

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
    }
}
