/*
 * Runs the Lexware Anlagenbuchhaltung Pro import with Chk_Anlagenbuchhaltung set before each run,
 * and checks the client data, the WgId values, the written InventarStamm.csv and
 * Inventarentwicklung.csv, a negative transfer and the acquisition cost of a sum movement.
 */
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

/// <summary>Lexware Anlagenbuchhaltung Pro (TAB, header and sum rows): firma_bp, listeas_bp2024 (assets), spiegeas_bp2024 (asset schedule) into the ANL files.</summary>
public class LexwareAnlagenbuchhaltungTests : ProviderLauf
{
    [Fact]
    public void LexwareAnlagenbuchhaltung_NachAddison()
    {
        faktoren.Chk_Anlagenbuchhaltung = true;
        var tpi = Lauf("Lexware Anlagenbuchhaltung Pro", Daten("LexwareAnlagenbuchhaltung"));

        Assert.Equal("Anlagen Muster GmbH", mandant.Name1);
        Assert.Equal("3", mandant.SKR);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        // Assert.Equal compares the sequences element by element, so the order must be 4201, then
        // 4202.
        Assert.Equal(new[] { "4201", "4202" }, tpi.ListeInventarstamm.Select(w => w.WgId));
        // The file is searched anywhere below Export and must exist once; it is read in code page
        // 1252, and its two lines match the two WgId values.
        string[] stamm = File.ReadAllLines(Directory.GetFiles(Export, "InventarStamm.csv", SearchOption.AllDirectories).Single(), Encoding.GetEncoding(1252));
        Assert.Equal(2, stamm.Length);
        Assert.Contains(stamm, z => z.Contains("PKW") && z.Contains("30000"));
        string[] entwicklung = File.ReadAllLines(Directory.GetFiles(Export, "Inventarentwicklung.csv", SearchOption.AllDirectories).Single(), Encoding.GetEncoding(1252));
        Assert.Contains(entwicklung, z => z.Contains("Laptop") && z.Contains("750"));
    }

    [Fact]
    public void LexwareAnlagenbuchhaltung_NegativeUmbuchungAlsBuchwertMinus()
    {
        faktoren.Chk_Anlagenbuchhaltung = true;
        var tpi = Lauf("Lexware Anlagenbuchhaltung Pro", Daten("LexwareAnlagenbuchhaltungUmbuchung"));

        // A negative transfer in the sample shows up as the positive 500 in
        // Buchwert_UmbuchungMinus of asset 4201.
        Assert.Equal(500d, tpi.ListeInventarEntwicklung.Single(e => e.Inventarnummer == "4201").Buchwert_UmbuchungMinus);
    }

    /// <summary>The sum movement (8000) of an asset carries its acquisition cost at year end (1500), not its tax value (750).</summary>
    [Fact]
    public void LexwareAnlagenbuchhaltung_SummeMitAhkEndeWj()
    {
        faktoren.Chk_Anlagenbuchhaltung = true;
        var tpi = Lauf("Lexware Anlagenbuchhaltung Pro", Daten("LexwareAnlagenbuchhaltung"));

        // AhkBetrag is compared as a string; Single fails unless exactly one movement has WgId
        // 4202 and kind 8000.
        Assert.Equal("1500", tpi.ListeInventarBewegung.Single(b => b.WgId == "4202" && b.BewegArtNr == "8000").AhkBetrag);
    }
}
