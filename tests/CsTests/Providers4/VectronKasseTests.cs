using Xunit;

/// <summary>Vectron Kassensystem (UTF-8, GDPdU cash register with header lines): cashpointclosing (client, month of the closing as fiscal period), transactions (which receipts count, "Anfangsbestand" is left out), transactions_vat (gross amount per tax key against the register's transit account; key 1 goes to 8400, key 2 to 8300).</summary>
public class VectronKasseTests : Providers4Lauf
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
}
