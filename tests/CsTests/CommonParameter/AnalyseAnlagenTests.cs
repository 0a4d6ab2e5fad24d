/*
 * Checks that an import folder holding only the two asset export files is recognised by
 * FremdanbieterCheckManuell, and that MandantenstammAnlag quotes a client name that contains a
 * semicolon. Each instance creates its own temp folder in the constructor, and Dispose deletes it
 * with its contents.
 */
using System;
using System.IO;
using TelroVo.Toolbox.Common.Parameter;
using Xunit;

/// <summary>
/// Common.Parameter's Analyse and Inventarentwicklung: recognising an asset-only export and
/// writing the ANL client line.
/// </summary>
public class AnalyseAnlagenTests : IDisposable
{
    /// <summary>
    /// The GUID suffix keeps the folders of separate instances apart, since xUnit builds a new
    /// instance for each test.
    /// </summary>
    private readonly string Import = Path.Combine(Path.GetTempPath(), "AnalyseAnlagen_" + Guid.NewGuid().ToString("N"));

    public AnalyseAnlagenTests() => Directory.CreateDirectory(Import);

    [Fact]
    public void NurAnlagenDateien_WerdenErkannt()
    {
        // Both files stay empty, so the check has to succeed on the file names alone.
        File.WriteAllText(Path.Combine(Import, "Wirtschaftsgut.csv"), "");
        File.WriteAllText(Path.Combine(Import, "Bewegungen.csv"), "");
        var mandantenstamm = new Mandantenstamm();

        new Analyse().FremdanbieterCheckManuell("tse:nit", Import, mandantenstamm);

        Assert.True(mandantenstamm.Result);
    }

    [Fact]
    public void MandantenstammAnlag_NameMitSemikolon_BleibtEineSpalte()
    {
        var faktoren = new Faktoren { Beraternummer = 4711, Mandant_Nummer_Neu = 10001, Wj_Beginn = "01.01.2024", Wj_Ende = "31.12.2024", Mandant_Name = "Müller; Meier GmbH", Skr_Neu = "3", Versteuerung_Art = "1", Versteuerung_Zeitraum = "2", Alt_Skr_Laenge_Sachkonten = 4 };

        // The name is written twice, each time inside quotes, so its semicolon does not split it
        // into another column.
        Assert.Equal("4711;10001;2024;\"Müller; Meier GmbH\";\"Müller; Meier GmbH\";;;;;;;;;;;;;;;;;;3;1;2;01.01.2024;31.12.2024;EUR;4;;;;;;;DE;;;;31.12.2024;;",
            new Inventarentwicklung().MandantenstammAnlag(faktoren));
    }

    public void Dispose() => Directory.Delete(Import, true);
}
