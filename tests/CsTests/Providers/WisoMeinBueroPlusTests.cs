using System.IO;
using System.Text;
using Xunit;

/// <summary>Wiso Mein Büro-Plus / Orgamax (cp1252, header lines): gobdmandant, gobdkontenplan, gobdbuchungssaetze (the collective account 10000 is replaced by the customer or supplier number the posting names, which also creates that person account).</summary>
public class WisoMeinBueroPlusTests : ProviderLauf
{
    [Fact]
    public void WisoMeinBueroPlus_NachAddison()
    {
        Lauf("Wiso Mein Büro-Plus", Daten("WisoMeinBueroPlus"));

        Assert.Equal("Büro Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(3, b.Length);
    }

    [Fact]
    public void WisoMeinBueroPlus_Konto10000OhneKundennummerUndTextkonto_ImportLaeuftDurch()
    {
        // A posting on 10000 that names no customer keeps 10000; a posting on a text account is
        // rejected to the hint list like any account that does not convert. Neither stops the import.
        string quelle = Kopie(Daten("WisoMeinBueroPlus"));
        File.AppendAllText(Path.Combine(quelle, "gobdbuchungssaetze.csv"),
            "10000;8400;0,00;238,00;RE2;RE2;16.03.2024;Rechnung 2;;;;;;;\r\nKASSE;8400;0,00;20,00;KA1;KA1;18.03.2024;Barverkauf;;;;;;;\r\n", Encoding.GetEncoding(1252));

        Lauf("Wiso Mein Büro-Plus", quelle);

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10000", "RE2", "238", "8400");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        Assert.Equal(4, b.Length);
    }
}
