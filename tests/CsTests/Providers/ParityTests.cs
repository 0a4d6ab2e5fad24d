using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using Xunit;

/// <summary>Parity Software (UTF-8): firmenstamm, sachkonten, personenkonten + anschriften, journalzeilen (one line per account side, sign from S/H and the posting key), kontensummen (opening and monthly totals), offeneposten; index.xml names the columns and the fiscal year.</summary>
public class ParityTests : ProviderLauf
{
    [Fact]
    public void Parity_NachAddison()
    {
        var tpi = Lauf("Parity Software", Daten("Parity"));

        Assert.Equal("Parity Muster GmbH", mandant.Name1);
        Assert.Equal("4711", mandant.Mandantennummer);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "10001", "BA1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        Assert.Equal(7, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("70001", "-50");
        OffenerPosten op = tpi.ListeOpKreditoren.Single();
        Assert.Equal(new object[] { "70001", "ER7", "22.03.2024", -50.0 }, new object[] { op.KONTO, op.BELEGNR, op.BELEGDATUM, op.BETRAG });
    }

    [Fact]
    public void Parity_SammelkontoDoppelt_BuchungenWerdenGelesen()
    {
        // Two collective accounts name the same ledger account in column 2.
        Directory.CreateDirectory(Import);
        File.WriteAllText(Path.Combine(Import, "sammelkonten.csv"), "sammelkonto;bezeichnung;ktonr\r\n1;Forderungen Inland;1400\r\n2;Forderungen Ausland;1400\r\n");

        Lauf("Parity Software", Daten("Parity"));

        string[][] b = Buchungen();
        Assert.Equal(new[] { "10001;119;1590", "8400;-119;1590" }, b.Where(x => x[6] == "RE1").Select(x => x[4] + ";" + x[9] + ";" + x[12]).ToArray());
        Assert.Equal(7, b.Length);
    }
}
