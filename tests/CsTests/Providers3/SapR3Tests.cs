using System.Linq;
using Xunit;

/// <summary>SAP R/3 (TAB, eight header lines per file): TXW_GLACC, TXW_CUST, TXW_VENDOR, TXW_BBACC (balances per period and company code), TXW_FI_POS (document lines; customer or supplier columns put the line on the person account with its prefix, the lines of one document are joined).</summary>
public class SapR3Tests : Providers3Lauf
{
    [Fact]
    public void SapR3_NachAddison()
    {
        var tpi = Lauf("SAP R/3", Daten("SapR3"));

        Assert.Equal("SAP Muster AG", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.True(false, "DBG\n" + string.Join("\n", import) + "\n" + string.Join("\n", Ausgabe("Saldenliste.csv")) + "\nHINW " + string.Join(",", TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Select(x => x.AltKonto + ":" + x.KONTO)) + " P " + string.Join(",", TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Select(x => x.AltKonto + ":" + x.KONTO)) + " S " + tpi.ListeSaldenSachkonten.Count + " D " + string.Join(",", tpi.ListeStammDebitoren.Select(x => x.KONTO)) + " K " + string.Join(",", tpi.ListeStammKreditoren.Select(x => x.KONTO)));
    }
}
