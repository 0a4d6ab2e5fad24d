using System.IO;
using System.Linq;
using System.Text;
using Xunit;
using Xunit.Sdk;

/// <summary>AS400-Schilling (cp1252): fixed-width records in sachstamm, debistamm, kredstamm, bubew, sachsusa/debisusa/kredsusa and debiop; the client from index.xml. The open item also goes to AKTE.</summary>
public class SchillingTests : ProviderLauf
{
    [Fact]
    public void Schilling_NachAddisonUndAkte()
    {
        var tpi = Lauf("AS400-Schilling", Daten("Schilling"), 8, 8);

        Assert.Equal("42", mandant.Mandantennummer);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        // One line per account side, each against the clearing account (Aufbereitungsart "Verrechnungskonto").
        EnthaeltBuchung(b, "10001", "RE1", "119", vk);
        EnthaeltBuchung(b, "8400", "RE1", "-119", vk);
        EnthaeltBuchung(b, "1200", "BA1", "119", vk);
        EnthaeltBuchung(b, "70001", "ER7", "-50", vk);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        Assert.Equal(238, tpi.ListeOffenePosten.Single().BETRAG);

        string[] opos = Akte(tpi, "OPOS");
        Assert.Contains("plSkNr_Soll=10001", opos);
        Assert.Contains("pcBetrag=238", opos);
        Assert.Contains("psBeleg1=RE2", opos);
        Assert.Contains("pdtDatum_Beleg_OP=31.03.2024", opos);
    }

    [Fact]
    public void Schilling_OffenerPostenKreditor_GegenVerrechnungKreditoren()
    {
        string daten = Kopie(Daten("Schilling"));
        // The creditor open item has the debtor layout, with the creditor's account.
        string op = File.ReadAllText(Path.Combine(daten, "debiop.txt"), Encoding.GetEncoding(1252));
        File.WriteAllText(Path.Combine(daten, "kredop.txt"), "00070001" + op.Substring(8), Encoding.GetEncoding(1252));
        faktoren.Neu_Skr_Verrechnung_Op_Debitoren = 1410;
        faktoren.Neu_Skr_Verrechnung_Op_Kreditoren = 1610;

        var tpi = Lauf("AS400-Schilling", daten, 8, 8);

        Assert.Equal(1610, tpi.ListeOpKreditoren.Single().GEGENKONTO);
        Assert.Equal(1410, tpi.ListeOpDebitoren.Single().GEGENKONTO);
    }

    [Fact]
    public void Schilling_SaldenlisteMitLeerzeile_LiestAlleKonten()
    {
        string daten = Kopie(Daten("Schilling"));
        // A blank line after the first account (1200); 8400 and 4930 follow it.
        var sachsusa = File.ReadAllLines(Path.Combine(daten, "sachsusa.txt"), Encoding.GetEncoding(1252)).ToList();
        sachsusa.Insert(1, "");
        File.WriteAllLines(Path.Combine(daten, "sachsusa.txt"), sachsusa, Encoding.GetEncoding(1252));
        faktoren.Aufbereitung_Buchungssatz = 1;

        var tpi = Lauf("AS400-Schilling", daten, 8, 8);

        Assert.Equal(-119, tpi.ListeBuchung.Where(b => b.KONTO == "8400").Sum(b => b.BETRAG));
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void Schilling_BuchungMitUngueltigemBelegdatum_WirdGemeldet()
    {
        string daten = Kopie(Daten("Schilling"));
        // A seventh posting line like the fifth, with the document date 32.03.2024.
        string bubew = Path.Combine(daten, "bubew.txt");
        string fuenfte = File.ReadAllLines(bubew, Encoding.GetEncoding(1252))[4];
        File.AppendAllText(bubew, "7" + fuenfte.Substring(1, 45) + "32.03.2024" + fuenfte.Substring(56) + "\r\n", Encoding.GetEncoding(1252));

        // Lauf fails on the message box the run shows: the posting notice names the line and its date.
        var fehler = Assert.Throws<TrueException>(() => Lauf("AS400-Schilling", daten, 8, 8));

        string[] meldung = fehler.Message.Split(new[] { "\r\n" }, System.StringSplitOptions.None);
        Assert.Equal("in Zeile: 7", meldung[2]);
        Assert.Equal("Belegdatum: 32.03.2024", meldung[6]);
    }
}
