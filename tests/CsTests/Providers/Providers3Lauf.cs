using System;
using System.IO;

/// <summary>
/// The provider tests of this folder run as those of Providers1 do (ProviderLauf: MandantenDaten,
/// Ordnerauslesen, Dateien_Erstellen_NEU with ZalvoVo "addison"); their small exports lie under
/// tests/CsTests/Data/Providers.
/// </summary>
public abstract class Providers3Lauf : ProviderLauf
{
    protected static string Daten(string beispiel)
    {
        return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "Providers", beispiel);
    }
}
