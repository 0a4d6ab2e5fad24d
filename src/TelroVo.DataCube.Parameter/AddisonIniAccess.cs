using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Zugriff auf die Einstellungen in der ADDISON.INI ueber Addison.Configuration.dll.
    /// Die Datei wird im Verzeichnis Assemblies des Basisverzeichnisses gesucht, dessen Pfad
    /// in der Registry hinterlegt ist, danach im Basisverzeichnis selbst. Schlaegt das
    /// Laden oder die Aufloesung fehl, liefern die Aufrufer ihren Standardwert, sodass die
    /// Toolbox weiterlaeuft, als gaebe es keine INI-Schalter.
    /// </summary>
    public static class AddisonIniAccess
    {
        private const string RegistryKeyPath = @"SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations";
        private const string RegistryValueName = "ZMIS";

        private const string ConfigurationAssemblyFile = "Addison.Configuration.dll";
        private const string AssembliesSubfolder = "Assemblies";
        private const string IniAccessTypeName = "Addison.Configuration.IniAccess";
        private const string GetKonfigurationsWertName = "GetKonfigurationsWert";

        private static readonly object SyncRoot = new object();
        private static MethodInfo _getKonfigurationsWert;
        private static bool _aufloesungVersucht;

        /// <summary>
        /// Liest einen ganzzahligen Wert aus der ADDISON.INI. Jeder Fehler beim Lesen wird
        /// unterdrueckt und im Protokoll festgehalten; der Rueckgabewert ist dann der Standardwert.
        /// </summary>
        public static int GetKonfigurationsWert(string abschnitt, string schluessel, int standardWert, string dateiName)
        {
            MethodInfo methode = LoeseGetKonfigurationsWertAuf();
            if (methode == null)
            {
                return standardWert;
            }

            try
            {
                object ergebnis = methode.Invoke(null, new object[] { abschnitt, schluessel, standardWert, dateiName });
                return ergebnis is int ? (int)ergebnis : standardWert;
            }
            catch (Exception ex)
            {
                ProtokolliereStumm(
                    string.Format("AddisonDebug.ini [{0}] {1} nicht lesbar - Standardwert {2} wird verwendet: ",
                                  abschnitt, schluessel, standardWert),
                    ex);
                return standardWert;
            }
        }

        /// <summary>
        /// Loest MethodInfo.GetKonfigurationsWert genau einmal auf und merkt sich auch einen
        /// gescheiterten Versuch, damit nicht bei jedem Aufruf erneut geladen wird.
        /// </summary>
        private static MethodInfo LoeseGetKonfigurationsWertAuf()
        {
            lock (SyncRoot)
            {
                if (_aufloesungVersucht)
                {
                    return _getKonfigurationsWert;
                }
                _aufloesungVersucht = true;

                try
                {
                    string assemblyPfad = FindeKonfigurationsAssembly();
                    if (assemblyPfad == null)
                    {
                        return null;
                    }

                    Assembly konfigurationsAssembly = Assembly.LoadFrom(assemblyPfad);
                    Type iniAccessTyp = konfigurationsAssembly.GetType(IniAccessTypeName);
                    if (iniAccessTyp == null)
                    {
                        return null;
                    }

                    _getKonfigurationsWert = iniAccessTyp.GetMethod(
                        GetKonfigurationsWertName,
                        BindingFlags.Public | BindingFlags.Static,
                        null,
                        new[] { typeof(string), typeof(string), typeof(int), typeof(string) },
                        null);
                }
                catch (Exception ex)
                {
                    ProtokolliereStumm("Addison.Configuration.dll konnte nicht geladen werden - INI-Schalter bleiben AUS: ", ex);
                }

                return _getKonfigurationsWert;
            }
        }

        /// <summary>
        /// Sucht die DLL zuerst im Verzeichnis Assemblies unterhalb des Basisverzeichnisses
        /// und faellt dann auf das Basisverzeichnis selbst zurueck.
        /// </summary>
        private static string FindeKonfigurationsAssembly()
        {
            string basisVerzeichnis;
            using (RegistryKey subKey = Registry.LocalMachine.OpenSubKey(RegistryKeyPath))
            {
                basisVerzeichnis = subKey?.GetValue(RegistryValueName) as string;
            }

            if (string.IsNullOrEmpty(basisVerzeichnis))
            {
                return null;
            }

            string[] kandidaten = new[]
            {
                Path.Combine(basisVerzeichnis, AssembliesSubfolder, ConfigurationAssemblyFile),
                Path.Combine(basisVerzeichnis, ConfigurationAssemblyFile),
            };

            foreach (string kandidat in kandidaten)
            {
                if (File.Exists(kandidat))
                {
                    return kandidat;
                }
            }

            return null;
        }

        /// <summary>Protokolliert eine Meldung, ohne selbst eine Ausnahme zu werfen.</summary>
        private static void ProtokolliereStumm(string meldung, Exception ex)
        {
            try
            {
                TelroVo.DataCube.Parameter.ErrorLogger.Log(meldung, ex);
            }
            catch
            {
            }
        }
    }
}
