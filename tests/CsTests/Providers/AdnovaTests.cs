using System.IO;
using System.Text;
using Xunit;

/// <summary>Adnova: betrieb_v (client and fiscal year), ktpl_bp, journ_v (opening balances in their own columns), susa_bp; index.xml names the columns.</summary>
public class AdnovaTests : ProviderLauf
{
    [Fact]
    public void Adnova_NachAddison()
    {
        Lauf("Adnova", "Adnova");

        Assert.Equal("Hof Sonnenschein", mandant.Name1);
        Assert.Equal(4711, faktoren.Mandant_Nummer_Neu);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    /// <summary>Opening balances of a customer and a supplier go against the opening-balance account of their kind.</summary>
    [Fact]
    public void Adnova_EroeffnungPersonenkonten_GegenVortragskontoDerArt()
    {
        string quelle = Kopie(Daten("Adnova"));
        File.AppendAllText(Path.Combine(quelle, "journ_v.csv"),
            "3;10001;;20240101;EBD;200,00;;;;Eröffnung\r\n4;70001;;20240101;EBK;;50,00;;;Eröffnung\r\n", Encoding.GetEncoding(1252));

        Lauf("Adnova", quelle);

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "EBD", "200", "9008");
        EnthaeltBuchung(b, "70001", "EBK", "-50", "9009");
    }
}
