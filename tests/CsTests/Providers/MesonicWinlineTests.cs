/*
 * Runs the Mesonic Winline sample export through the shared ProviderLauf driver, then checks the
 * client name, fiscal year, converted accounts, postings and the written balance list. Each test
 * reads the same stored export in its own temporary folder.
 */
using Xunit;

/// <summary>Mesonic Winline (cp1252): mandantenstamm.txt (client, fiscal year), kontenplan/debitoren/kreditoren.txt, kontoblatt.txt (one line per side against the clearing account, period column), saldenliste.txt (opening balances become postings); index.xml names the columns.</summary>
public class MesonicWinlineTests : ProviderLauf
{
    [Fact]
    public void MesonicWinline_NachAddison()
    {
        Lauf("Mesonic Winline", Daten("MesonicWinline"));

        Assert.Equal("Winline Muster GmbH", mandant.Name1);
        // Lauf copies the client's fiscal year into Faktoren and falls back to these same dates
        // when the export gives none.
        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        Assert.Equal("31.12.2024", faktoren.Wj_Ende);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        // The opening balance of 1200 becomes an "SV" posting against Neu_Skr_Sv_Sach, which Lauf
        // sets to 9000.
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        Assert.Equal(7, b.Length);
    }

    [Fact]
    public void MesonicWinline_SaldenlisteWirdAusgegeben()
    {
        Lauf("Mesonic Winline", Daten("MesonicWinline"));

        // The AB column holds 1200's opening balance of 1000, which is also part of its Saldo of
        // 1119.
        Assert.Equal(new[] { "Konto;Bezeichnung;AB;Saldo;", "1200;\"Bank\";1000;1119", "8400;\"Erlöse 19%\";0;-119", "10001;\"Kunde Müller\";0;0", "70001;\"Lieferant Beispiel\";0;-50" }, Ausgabe("Saldenliste.csv"));
    }
}
