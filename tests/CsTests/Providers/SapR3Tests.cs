/*
 * Runs the SAP R/3 import over the sample folder and checks the client name, the Addison import
 * lines, the postings and the balances. The other three tests each work on a copy made by Kopie,
 * add or replace one TXW file, run again and compare Saldenliste.csv line by line, so any extra or
 * missing account fails them.
 */
using System.IO;
using Xunit;

/// <summary>SAP R/3 (UTF-8, TAB, eight header lines per file): TXW_GLACC (accounts that the trial balance names), TXW_CUST, TXW_VENDOR (numbers get the prefix 1/7), TXW_BBACC (balances per period and company code), TXW_FI_POS (document lines; a customer or supplier column puts the line on the person account, the lines of one document are joined).</summary>
public class SapR3Tests : ProviderLauf
{
    [Fact]
    public void SapR3_NachAddison()
    {
        Lauf("SAP R/3", Daten("SapR3"));

        Assert.Equal("SAP Muster AG", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";110001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";770001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        // SV_2800 is the opening posting of 2800, 1000 against 9000; the balance 1119 below is
        // that 1000 plus the 119 of document 100000002.
        EnthaeltBuchung(b, "2800", "SV_2800", "1000", "9000");
        EnthaeltBuchung(b, "8400", "100000001", "-119", "110001");
        EnthaeltBuchung(b, "2800", "100000002", "119", "110001");
        EnthaeltBuchung(b, "4930", "100000003", "50", "770001");
        Assert.Equal(7, b.Length);
        EnthaeltSaldo("2800", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    [Fact]
    public void SapR3_SaldoBleibtWennLetzteZeileAndererBuchungskreis()
    {
        string quelle = Kopie(Daten("SapR3"));
        // Adds a balance line for company code 0002 on 2800 with 500; the expected list still
        // shows 2800 with 1000 and 1119, so this line changes nothing even though it is read last.
        File.AppendAllText(Path.Combine(quelle, "TXW_BBACC.TXT"), "800\t0002\t2024\t1\t2800\t\t500.00\t500.00\tEUR\r\n");

        Lauf("SAP R/3", quelle);

        Assert.Equal(new[] { "Konto;Bezeichnung;AB;Saldo;", "2800;\"Bank\";1000;1119", "4930;\"Bürobedarf\";0;50", "8400;\"Erlöse 19%\";0;-119" }, Ausgabe("Saldenliste.csv"));
    }

    [Fact]
    public void SapR3_KreditorOhneZeileDerPeriode1BehaeltEroeffnungssaldo()
    {
        string quelle = Kopie(Daten("SapR3"));
        // The vendor file keeps the eight header lines and has one line, in period 3 only; 500.00-
        // and 650.00- carry a trailing minus and come out as -500 and -650 on 770001.
        File.WriteAllText(Path.Combine(quelle, "TXW_BBVEN.TXT"), "TXW_BBVEN\r\nMandant 800\r\nSAP Muster AG\r\nExportdatum 31.01.2025\r\nBuchungskreis 0001\r\nFeldliste\r\n----\r\nMANDT\t...\r\n"
            + "800\t70001\t0001\t2024\t3\t500.00-\t650.00-\tEUR\r\n");

        Lauf("SAP R/3", quelle);

        Assert.Equal(new[] { "Konto;Bezeichnung;AB;Saldo;", "2800;\"Bank\";1000;1119", "4930;\"Bürobedarf\";0;50", "8400;\"Erlöse 19%\";0;-119", "770001;\"Lieferant Beispiel\";-500;-650" }, Ausgabe("Saldenliste.csv"));
        // The opening balance also becomes a posting SV_770001 against 9009.
        EnthaeltBuchung(Buchungen(), "770001", "SV_770001", "-500", "9009");
    }

    [Fact]
    public void SapR3_SummenzeileDerSaldenlisteWirdUebergangen()
    {
        string quelle = Kopie(Daten("SapR3"));
        // A sum line with no account and "Summe" in a number column must be skipped, not read as
        // an account.
        File.AppendAllText(Path.Combine(quelle, "TXW_BBACC.TXT"), "800\t\tSumme\t\t\t\t1000.00\t1050.00\tEUR\r\n");

        Lauf("SAP R/3", quelle);

        Assert.Equal(new[] { "Konto;Bezeichnung;AB;Saldo;", "2800;\"Bank\";1000;1119", "4930;\"Bürobedarf\";0;50", "8400;\"Erlöse 19%\";0;-119" }, Ausgabe("Saldenliste.csv"));
    }
}
