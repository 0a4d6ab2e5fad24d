/*
 * Runs the AS400-Kaps2 import on two samples: Kaps2 for the full run, and Kaps2Spalten, where
 * balances and account names are read by column name.
 */
using System.Linq;
using Xunit;

/// <summary>AS400-Kaps2 (registered only as Vorabstand, chosen by name): fdgobd (client), fdksakp (accounts), fdksa (ledger account sheets, en-US amounts, yyyyMMdd dates), fdksas (balances, opening balances as postings with key 7).</summary>
public class Kaps2Tests : ProviderLauf
{
    [Fact]
    public void Kaps2_NachAddison()
    {
        Lauf("AS400-Kaps2", Daten("Kaps2"));

        Assert.Equal("Kaps Muster GmbH", mandant.Name1);
        Assert.Equal("1001", mandant.Mandantennummer);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";1200;") && z.Contains("Bank"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "1200", "BA1", "119", Verrechnung);
        EnthaeltBuchung(b, "4930", "ER7", "50", Verrechnung);
        // Sheet postings go against Verrechnung, while the opening balance from the balance file
        // goes against Vortrag under voucher SV.
        EnthaeltBuchung(b, "1200", "SV", "1000", Vortrag);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void Kaps2_Salden_NachSpaltennamen()
    {
        var tpi = Lauf("AS400-Kaps2", Daten("Kaps2Spalten"));

        // The bank's end balance must be 1119 here too, the same as in the full run, so the
        // column-name lookup has to reach the same values.
        Assert.Equal(1119, tpi.ListeSaldenSachkonten.Single(s => s.KONTO == "1200").EndSaldo);
    }

    [Fact]
    public void Kaps2_Kontobezeichnung_NachSpaltennamen()
    {
        var tpi = Lauf("AS400-Kaps2", Daten("Kaps2Spalten"));

        Assert.Equal("Bank", tpi.ListeStammSachkonten.Single(k => k.KONTO == "1200").BEZEICHNUNG);
    }
}
