// Stand-in for the ADDISON host's INI access (Addison.Configuration.IniAccess): reads a whole
// number from an INI file of the host's ZMIS folder (registry value
// HKLM\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations\ZMIS).
using System;
using System.Globalization;
using System.IO;
using Microsoft.Win32;

namespace Addison.Configuration
{
    public static class IniAccess
    {
        private const string Schluessel = @"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations";

        /// <summary>The value of schluessel in [abschnitt] of dateiName; standardWert when the file, the key or a number is missing.</summary>
        public static int GetKonfigurationsWert(string abschnitt, string schluessel, int standardWert, string dateiName)
        {
            string ordner = Registry.GetValue(Schluessel, "ZMIS", null) as string;
            if (string.IsNullOrEmpty(ordner)) return standardWert;
            string datei = Path.Combine(ordner, dateiName);
            if (!File.Exists(datei)) return standardWert;

            bool imAbschnitt = false;
            foreach (string roh in File.ReadAllLines(datei))
            {
                string zeile = roh.Trim();
                if (zeile.StartsWith("[") && zeile.EndsWith("]"))
                {
                    imAbschnitt = string.Equals(zeile.Substring(1, zeile.Length - 2).Trim(), abschnitt, StringComparison.OrdinalIgnoreCase);
                    continue;
                }
                int gleich = zeile.IndexOf('=');
                if (!imAbschnitt || gleich < 0 || !string.Equals(zeile.Substring(0, gleich).Trim(), schluessel, StringComparison.OrdinalIgnoreCase)) continue;
                return int.TryParse(zeile.Substring(gleich + 1).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int wert) ? wert : standardWert;
            }
            return standardWert;
        }
    }
}
