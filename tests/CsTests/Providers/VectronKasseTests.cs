using System.IO;
using System.Linq;
using Xunit;

/// <summary>Vectron Kassensystem (UTF-8, GDPdU cash register with header lines): cashpointclosing (client, month of the closing as fiscal period), transactions (which receipts count, "Anfangsbestand" is left out), transactions_vat (gross amount per tax key against the register's transit account; key 1 goes to 8400, key 2 to 8300).</summary>
public class VectronKasseTests : ProviderLauf
{
    [Fact]
    public void VectronKasse_NachAddison()
    {
        Lauf("Vectron Kassensystem", Daten("VectronKasse"));

        Assert.Equal("Vectron Muster GmbH", mandant.Name1);
        Assert.Equal("01.03.2024", mandant.WjBeginn);
        Assert.Equal("31.03.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";1360;") && z.Contains("Geldtransit 0"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1360", "B1", "119", "8400");
        EnthaeltBuchung(b, "1360", "B1", "10,7", "8300");
        Assert.Equal(2, b.Length);
    }

    [Fact]
    public void VectronKasse_DreiKassen()
    {
        string quelle = Kopie(Daten("VectronKasse"));
        File.WriteAllText(Path.Combine(quelle, "transactions.csv"), "Z_KASSE_ID;Z_ERSTELLUNG;Z_NR;BON_ID;BON_NR;BON_TYP;BON_NAME;BEDIENER_NAME;UMS_BRUTTO\r\n"
            + "K1;2024-03-31T20:00:00;1;B1;1;Beleg;Kassenbeleg;Anna;119,00\r\nK2;2024-03-31T20:00:00;1;B2;1;Beleg;Kassenbeleg;Anna;119,00\r\nK3;2024-03-31T20:00:00;1;B3;1;Beleg;Kassenbeleg;Anna;119,00\r\n");
        File.WriteAllText(Path.Combine(quelle, "transactions_vat.csv"), "Z_KASSE_ID;Z_ERSTELLUNG;Z_NR;BON_ID;UST_SCHLUESSEL;BON_BRUTTO;BON_NETTO;BON_UST\r\n"
            + "K1;2024-03-31T20:00:00;1;B1;1;119,00;100,00;19,00\r\nK2;2024-03-31T20:00:00;1;B2;1;119,00;100,00;19,00\r\nK3;2024-03-31T20:00:00;1;B3;1;119,00;100,00;19,00\r\n");

        Lauf("Vectron Kassensystem", quelle);

        Assert.Equal(new[] { "B1:1360", "B2:1361", "B3:1362" }, Buchungen().Select(z => z[6] + ":" + z[4]).OrderBy(z => z).ToArray());
    }
}
