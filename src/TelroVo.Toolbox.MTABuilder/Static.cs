/*
 * Provides shared string helpers for the MTA writers: fixed indents, truncation, optional Tag=Wert
 * lines, stripping of enclosing quotes, and filtering of Beleg2 text to allowed characters. The
 * writers build each block by putting an Einzug-indented header in front of concatenated
 * AusgabeZeile results.
 */
namespace TelroVo.Toolbox.MTABuilder
{
    public static class Static
    {
        public const string NeueZeile = "\r\n";
        public const string LogdateiName = "MTA-Konvertierung.LOG";
        public const string ProgGDPDU = "GDPdU-Konverter";
        public const string ProgDVD = "DVD-Konverter";

        /// <summary>
        /// Takes the first Tiefe characters of eight spaces, so Tiefe must be 0 to 8; a larger or
        /// negative value makes Substring throw. With the default 4 in MtaWGWirtschaftsgut, the
        /// nested Zugang block reaches 8.
        /// </summary>
        public static string Einzug(int Tiefe)
        {
            return "        ".Substring(0, Tiefe);
        }

        /// <summary>
        /// Left("Drehbank", 3) gives "Dre". Shorter text comes back unchanged, and a null Text
        /// throws on Length.
        /// </summary>
        public static string Left(string Text, int Laenge)
        {
            if (Text.Length == 0) { return ""; }
            if (Text.Length > Laenge)
                return Text.Substring(0, Laenge);
            else
                return Text;

        }

        /// <summary>
        /// Drops null or empty values, and also "0" or "0,00" unless Betrag0NichtAusgeben is false.
        /// A "0.00" value is never dropped. Each line gets two spaces on top of the indent, for
        /// example Tiefe 4 gives six spaces before Tag=Wert. A requiered field is always written,
        /// also when it is empty or zero.
        /// </summary>
        public static string AusgabeZeile(string Wert, string Tag, int Tiefe, bool Betrag0NichtAusgeben = true, bool NeueZeile = true, bool requiered = false)
        {
            if (requiered) { return (NeueZeile ? "\r\n  " : "  ") + Einzug(Tiefe) + Tag + "=" + Wert; }
            if (string.IsNullOrEmpty(Wert))
            {
                return string.Empty;
            }
            if (Wert.Length == 0) { return ""; }
            if ((Betrag0NichtAusgeben) && ((Wert == "0") || (Wert == "0,00"))) { return string.Empty; }
            if (!NeueZeile)
            {
                return "  " + Einzug(Tiefe) + Tag + "=" + Wert;
            }
            else
            {
                return "\r\n  " + Einzug(Tiefe) + Tag + "=" + Wert;
            }
        }

        public static string HochkommaEntfernen(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }

            if (text.IndexOf("\"", 0, text.Length) == -1) { return text; }
            string Ergebnis = text;
            int Schleife = 0;
            // Strips one pair of enclosing quotes per pass, with at most three passes, and only
            // while the text both starts and ends with a quote. Text with a quote only inside,
            // such as A"B, stays unchanged.
            while ((Ergebnis.Length > 1) && (Ergebnis.Substring(0, 1) == "\"") && (Ergebnis.Substring(Ergebnis.Length - 1, 1) == "\"") && (Schleife < 3))
            {
                Ergebnis = Ergebnis.Substring(1, Ergebnis.Length - 2);
                Schleife = Schleife + 1;
            }
            return Ergebnis;
        }

        /// <summary>
        /// Keeps the allowed characters in order and drops the rest, so "RE 12_3,a" becomes
        /// "RE123a"; null or empty input gives an empty string.
        /// </summary>
        public static string Beleg2Konform(string beleg2)
        {
            string erlaubteZeichen = "1234567890abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÜäöüß.;$%&/()=-+#*";

            string Ergebnis = "";
            if (!string.IsNullOrEmpty(beleg2))
            {
                for (int i = 0; i < beleg2.Length; i++)
                {
                    string Zeichen = beleg2.Substring(i, 1);
                    if (erlaubteZeichen.Contains(Zeichen))
                    {
                        Ergebnis += Zeichen;
                    }
                }
            }
            return Ergebnis;
        }
    }
}
