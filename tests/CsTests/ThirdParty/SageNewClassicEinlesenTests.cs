using System;
using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>
/// ThirdPartyProviders' SageNewClassic.DatenEinlesen as Ordnerauslesen reaches it: field maps from
/// index.xml, bank details and collective accounts looked up by the customer reader, general ledger
/// accounts, the three balance lists (Haben written negative, other currencies left out) and the
/// postings built from them.
/// </summary>
public class SageNewClassicEinlesenTests : IDisposable
{
    private readonly string Import = Path.Combine(Path.GetTempPath(), "SageNewClassicEinlesen_" + Guid.NewGuid().ToString("N"));

    public SageNewClassicEinlesenTests()
    {
        Directory.CreateDirectory(Import);
        foreach (string datei in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ThirdParty", "SageNewClassic")))
        {
            File.Copy(datei, Path.Combine(Import, Path.GetFileName(datei)));
        }
    }

    public void Dispose()
    {
        try { Directory.Delete(Import, true); } catch (IOException) { }
    }

    [Fact]
    public void SageNewClassic_StammdatenSaldenUndBuchungen()
    {
        var faktoren = new Faktoren
        {
            ProviderName = "Sage - New Classic",
            Path_Import = Import,
            Mandant_Nummer_Neu = 123,
            Wj_Beginn = "01.01.2024",
            Wj_Ende = "31.12.2024",
            Alt_Skr_Laenge_Sachkonten = 4,
            Alt_Skr_Laenge_Personenkonten = 5,
            Neu_Skr_Laenge_Sachkonten = 4,
            Neu_Skr_Laenge_Personenkonten = 5,
            Multiplikator_Sachkonten = 1,
            Multiplikator_Personenkonten = 1,
            Multiplikator_Personenkonten_VorPraefix = 1,
            Neu_Skr_Von_Sachkonten = 1,
            Neu_Skr_Bis_Sachkonten = 9999,
            Neu_Skr_Von_Debitoren = 10000,
            Neu_Skr_Bis_Debitoren = 69999,
            Neu_Skr_Von_Kreditoren = 70000,
            Neu_Skr_Bis_Kreditoren = 99999,
            Neu_Skr_VerrechnungsKonto = 9000,
            Neu_Skr_Sv_Sach = 9000,
            Neu_Skr_Sv_Deb = 9008,
            Neu_Skr_Sv_Kred = 9009,
            Praefix_Debitor = "1",
            Praefix_Kreditor = "7",
            Chk_Sachkonten = true,
            Chk_Debitoren = true,
            Chk_Kreditoren = true,
            Chk_Buchungen = true,
            Chk_Saldenlisten = true,
        };
        var tpi = new ThirdPartyProvidersImport();
        var kontenrahmen = new Kontenrahmen();

        using (var m = new Meldungen())
        {
            tpi.Ordnerauslesen(faktoren, kontenrahmen, kontenrahmen);
            Assert.True(m.Texte.Count == 0, string.Join(" | ", m.Texte));
        }

        Assert.Equal(new[] { "1200", "1400", "8400" }, tpi.ListeStammSachkonten.Select(s => s.KONTO));
        Assert.Equal("Bank", tpi.ListeStammSachkonten[0].BEZEICHNUNG);

        Personenkonto kunde = Assert.Single(tpi.ListeStammDebitoren);
        Assert.Equal("10001", kunde.KONTO);
        Assert.Equal("Kunde Eins", kunde.BEZEICHNUNG);
        Assert.Equal("DE02120300000000202051", kunde.IBAN1);
        Assert.Equal("Testbank", kunde.BANKNAME1);
        // Collective account: the general ledger row of the same posting record with the same amount.
        Assert.Equal("1400", kunde.VERDICHTKONTO);
        // "gelöscht" suppliers are left out.
        Assert.Equal(new[] { "70001" }, tpi.ListeStammKreditoren.Select(k => k.KONTO));

        // Balances: Haben is written negative in the export; USD rows are left out.
        Assert.Equal(new[] { "1200", "8400" }, tpi.ListeSaldenSachkonten.Select(s => s.KONTO));
        Assert.Equal(1119, tpi.ListeSaldenSachkonten[0].EndSaldo);
        Assert.Equal("Bank", tpi.ListeSaldenSachkonten[0].BEZEICHNUNG);
        Assert.Equal(-119, tpi.ListeSaldenSachkonten[1].EndSaldo);
        Saldo debitor = Assert.Single(tpi.ListeSaldenDebitoren);
        Assert.Equal(119, debitor.JvkzSoll);
        Assert.Equal(119, debitor.JvkZHaben);
        Assert.Equal(0, debitor.EndSaldo);
        Assert.Equal(-50, Assert.Single(tpi.ListeSaldenKreditoren).EndSaldo);

        // Postings from the balance lists: opening balance and period movements, against the
        // clearing account.
        Assert.Contains(tpi.ListeBuchung, b => b.KONTO == "1200" && b.BETRAG == 1000);
        Assert.Contains(tpi.ListeBuchung, b => b.KONTO == "10001" && b.BETRAG == 119);
        Assert.Contains(tpi.ListeBuchung, b => b.KONTO == "70001" && b.BETRAG == -50);
    }
}
