using Xunit;

/// <summary>BRZ-Bau: firmen, sachkonten, debitoren, kreditoren, buchungen and sachkontenjahresverkehrszahlen .csv without index.xml (personenkontenverkehrszahlen.csv only in BrzbauVerrechnungskonto); each data file ends with an empty line.</summary>
public class BrzbauTests : ProviderLauf
{
    [Fact]
    public void Brzbau_NachAddison()
    {
        Lauf("BRZ-Bau", "Brzbau");

        Assert.Equal("BRZ Bau GmbH", mandant.Name1);
        Assert.Equal(1001, faktoren.Mandant_Nummer_Neu);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void Brzbau_Verrechnungskonto_SaldoJePersonenkonto()
    {
        faktoren.Aufbereitung_Buchungssatz = 1;
        Lauf("BRZ-Bau", "BrzbauVerrechnungskonto");

        // The customer's balance row gives one balance entry, not a second one without account.
        Assert.Equal(new[] { "Konto;Bezeichnung;AB;Saldo;", "1200;\"\";1000;1119", "8400;\"\";0;-119", "10001;\"\";0;119" }, Ausgabe("Saldenliste.csv"));
    }
}
