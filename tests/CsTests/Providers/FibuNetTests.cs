/*
 * Runs the Fibu.Net import on sample folders and checks the client data, the Addison import file,
 * the postings and the balances it produces. Several tests first copy a sample with Kopie and
 * rewrite one file, so each edge case changes only that file. The detection test calls
 * MandantenDaten directly instead of Lauf and inspects the recognised client.
 */
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>Fibu.Net: mandant.txt, fibukonto.txt (accounts and persons), debitor/kreditor.txt, fibujournal.txt, *vz.txt balance lists.</summary>
public class FibuNetTests : ProviderLauf
{
    [Fact]
    public void FibuNet_NachAddison()
    {
        Lauf("Fibu.Net", Daten("FibuNet"));

        Assert.Equal("FibuNet Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        // An account named "Nie bebucht" is in the sample but must not be written to the import
        // file.
        Assert.DoesNotContain(import, z => z.Contains("Nie bebucht"));
        string[][] b = Buchungen();
        // Fibu.Net rows keep their real counter accounts (8400, 10001, 4930) rather than a
        // clearing account, and BA1 appears as a bank row with the customer as counter account.
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "4930");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    /// <summary>A client without customers exports no debitorvz.txt; its ledger balances are still read.</summary>
    [Fact]
    public void FibuNet_OhneDebitorenSaldenliste()
    {
        Lauf("Fibu.Net", Daten("FibuNetOhneDebitoren"));

        // Account 1000 still gets both its posting K1 and its balance, so the missing customer
        // list must not stop the other balance lists from being read.
        EnthaeltBuchung(Buchungen(), "1000", "K1", "119", "8400");
        EnthaeltSaldo("1000", "119");
    }

    /// <summary>fibujournal.txt with every field in quotes: the customer still gets its collective account from column 31.</summary>
    [Fact]
    public void FibuNet_SammelkontoAusJournalInAnfuehrungszeichen()
    {
        Lauf("Fibu.Net", Daten("FibuNetJournalInAnfuehrungszeichen"));

        // Single fails unless exactly one customer line starts with record type K, the new client
        // number, the fiscal-year start and 10001.
        string[] kunde = Ausgabe("Addisonimport.csv").Single(z => z.StartsWith("K;" + faktoren.Mandant_Nummer_Neu + ";01.01.2024;10001;")).Split(';');
        // Field 16 of that line is the collective account, and it must be 1400 even though the
        // journal quotes every field.
        Assert.Equal("1400", kunde[16]);
    }

    /// <summary>A negative book-value transfer in inventar.txt becomes a positive minus transfer of the development row.</summary>
    [Fact]
    public void FibuNet_Anlage_NegativeBuchwertUmbuchung()
    {
        string quelle = Kopie(Daten("FibuNet"));
        // All 39 fields start as "0" and only the ones set below differ; field 37 carries the -200
        // transfer.
        string[] felder = Enumerable.Repeat("0", 39).ToArray();
        felder[0] = "A1"; felder[2] = "Maschine"; felder[10] = "01.01.2020"; felder[11] = "01.01.2020"; felder[14] = "0480";
        felder[16] = "5"; felder[19] = "lineare afa"; felder[21] = "1000"; felder[25] = "1000"; felder[37] = "-200";
        // Overwriting inventar.txt leaves one asset, so ListeInventarEntwicklung has exactly the
        // one row that Single expects.
        File.WriteAllText(Path.Combine(quelle, "inventar.txt"), string.Join(";", felder) + "\r\n");
        faktoren.Chk_Anlagenbuchhaltung = true;

        var tpi = Lauf("Fibu.Net", quelle);

        var entwicklung = tpi.ListeInventarEntwicklung.Single();
        // The -200 is split by sign: the plus field stays 0 and the minus field gets the amount as
        // 200.
        Assert.Equal(new[] { 0d, 200d }, new[] { entwicklung.Buchwert_UmbuchungPlus, entwicklung.Buchwert_UmbuchungMinus });
    }

    /// <summary>A non-numeric bank account number in fibukonto.txt fails the client detection (empty number, Result false).</summary>
    [Fact]
    public void FibuNet_Erkennung_KontonummerNichtNumerisch()
    {
        string quelle = Kopie(Daten("FibuNet"));
        string datei = Path.Combine(quelle, "fibukonto.txt");
        // Reading and writing both use code page 1252, so the only change to the file is the bank
        // account 1200 turning into B1200.
        File.WriteAllText(datei, File.ReadAllText(datei, Encoding.GetEncoding(1252)).Replace("1200;Sachkonto;Bank", "B1200;Sachkonto;Bank"), Encoding.GetEncoding(1252));

        var tpi = new ThirdPartyProvidersImport();
        using (var m = new Meldungen())
        {
            tpi.MandantenDaten("Fibu.Net", quelle, faktoren);
            // The check runs inside the using block, while Meldungen is still active; no message
            // text means the bad number fails without a report.
            Assert.Empty(m.Texte);
        }

        Mandantenstamm erkannt = tpi.ListeStammMandanten.Single();
        // Exactly one client is recognised, with an empty number and Result false.
        Assert.Equal(new object[] { "", false }, new object[] { erkannt.Mandantennummer, erkannt.Result });
    }
}
