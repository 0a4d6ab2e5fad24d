/*
 * Runs the Gdi import on two samples: the full one checks client data, import file and all posting
 * rows, and GdiEroeffnung checks that one opening posting is dropped.
 */
using Xunit;

/// <summary>Gdi: sachkonten, kunden, lieferanten, buchung .csv with header rows; each line is posted against the clearing account, opening balances with key 7.</summary>
public class GdiTests : ProviderLauf
{
    [Fact]
    public void Gdi_NachAddison()
    {
        Lauf("Gdi", Daten("Gdi"));

        Assert.Equal("Gdi Muster GmbH", mandant.Name1);
        Assert.Equal("Hamburg", mandant.Ort);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        EnthaeltBuchung(b, "1200", "EB1", "1000", Vortrag);
        EnthaeltBuchung(b, "4930", "ER7", "50", Verrechnung);
        // Five rows in all: four against Verrechnung plus EB1 against Vortrag, so no extra row may
        // appear.
        Assert.Equal(5, b.Length);
    }

    [Fact]
    public void Gdi_Eroeffnungsbuchung_AufSichSelbst_Entfaellt()
    {
        var tpi = Lauf("Gdi", Daten("GdiEroeffnung"));

        // EB2 books an account against itself and must not appear.
        Assert.DoesNotContain(tpi.ListeBuchung, x => x.BELEGNR == "EB2");
    }
}
