/*
 * Writes the AfAZeitraum block of an asset into the MTA output. SchreibeMtaObjekt turns the eight
 * public string fields into Tag=Wert lines through Static.AusgabeZeile, which drops empty values
 * and, by default, "0" and "0,00". The header, the lines and [END] go out in one SchreibeMtaDatei
 * call, and only when at least one line remains.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaWGAfaZeitraum
    {
        public string pcAfABetrag = "";
        public string pcAnschaffungskosten = ""; 
        public string pcBuchwert = ""; 
        public string pdtVon = ""; 
        public string pdtBis = ""; 
        public string peBmgl = ""; 
        public string plAnteil = ""; 
        public string plRestnutzungsdauer = ""; 
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Wirtschaftsgut inventarStamm, int Einzug = 4)
        {
                    string zeilen = "";

            zeilen += Static.AusgabeZeile(pcAfABetrag, "pcAfABetrag", Einzug);
            zeilen += Static.AusgabeZeile(pcAnschaffungskosten, "pcAnschaffungskosten", Einzug);
            zeilen += Static.AusgabeZeile(pcBuchwert, "pcBuchwert", Einzug);
            zeilen += Static.AusgabeZeile(pdtVon, "pdtVon", Einzug);
            zeilen += Static.AusgabeZeile(pdtBis, "pdtBis", Einzug);
            zeilen += Static.AusgabeZeile(peBmgl, "peBmgl", Einzug);
            zeilen += Static.AusgabeZeile(plAnteil, "plAnteil", Einzug);
            zeilen += Static.AusgabeZeile(plRestnutzungsdauer, "plRestnutzungsdauer", Einzug);

            if (zeilen.Length > 0)
            {
                // Each AusgabeZeile line already starts with a line break, so the header needs
                // none, while [END] is given its own break.
                zeilen = Static.Einzug(Einzug) + "[AfAZeitraum]" + zeilen;
                zeilen = zeilen + "\r\n" + Static.Einzug(Einzug) + "[END]";
                buildMtaAusgabe.SchreibeMtaDatei(zeilen);
            }
        }
    }
}
