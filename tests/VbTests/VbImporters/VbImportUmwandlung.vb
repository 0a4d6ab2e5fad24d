Imports System.Text
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

''' <summary>
''' Drives ThirdPartyProvidersImport as the Datenkonverter form drives it for a provider whose
''' reading lives in an older VB importer: MandantenDaten (provider chosen by its name) gives the
''' client entry, Ordnerauslesen runs the importer, Dateien_Erstellen_NEU writes the ADDISON files.
''' The export is copied from TestData\VbImporters\&lt;name&gt; into a folder of its own.
''' </summary>
Public Class VbImportUmwandlung
    Implements IDisposable

    Public ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "VbImporters_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Import As String
    Public ReadOnly Export As String

    Public Sub New(daten As String)
        Import = Path.Combine(Arbeit, "in")
        Export = Path.Combine(Arbeit, "out")
        Dim quelle As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "VbImporters", daten)
        For Each datei As String In Directory.GetFiles(quelle, "*", SearchOption.AllDirectories)
            Dim ziel As String = Path.Combine(Import, datei.Substring(quelle.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(ziel))
            File.Copy(datei, ziel)
        Next
        Directory.CreateDirectory(Export)
    End Sub

    ''' <summary>
    ''' What the form takes over from the chosen client and its settings: SKR 03, four-digit general
    ''' ledger and five-digit person accounts, no chart change, fiscal year 2024 unless the client
    ''' entry brings its own.
    ''' </summary>
    Public Function Umwandeln(providerName As String, faktoren As Faktoren, Optional kontenrahmen As Kontenrahmen = Nothing) As ThirdPartyProvidersImport
        Dim tpi As New ThirdPartyProvidersImport()
        tpi.MandantenDaten(providerName, Import, faktoren)
        Dim mandant As Mandantenstamm = tpi.ListeStammMandanten.Single()

        faktoren.ProviderName = providerName
        faktoren.ZalvoVo = "Addison"
        faktoren.Path_Import = mandant.PathOriginalFibu
        faktoren.Path_Export_Konvertierung = Export
        faktoren.Mandant_Nummer_Alt = mandant.Mandantennummer
        faktoren.Mandant_Nummer_Neu = Convert.ToInt64(mandant.Mandantennummer)
        faktoren.Mandant_Name = mandant.Name1
        faktoren.Wj_Beginn = If(mandant.WjBeginn = "", "01.01.2024", mandant.WjBeginn)
        faktoren.Wj_Ende = If(mandant.WjEnde = "", "31.12.2024", mandant.WjEnde)
        faktoren.Alt_Skr_Laenge_Sachkonten = 4
        faktoren.Alt_Skr_Laenge_Personenkonten = 5
        faktoren.Neu_Skr_Laenge_Sachkonten = 4
        faktoren.Neu_Skr_Laenge_Personenkonten = 5
        faktoren.Multiplikator_Sachkonten = 1
        faktoren.Multiplikator_Personenkonten = 1
        faktoren.Multiplikator_Personenkonten_VorPraefix = 1
        faktoren.Neu_Skr_Von_Sachkonten = 1
        faktoren.Neu_Skr_Bis_Sachkonten = 9999
        faktoren.Neu_Skr_Von_Debitoren = 10000
        faktoren.Neu_Skr_Bis_Debitoren = 69999
        faktoren.Neu_Skr_Von_Kreditoren = 70000
        faktoren.Neu_Skr_Bis_Kreditoren = 99999
        faktoren.Neu_Skr_VerrechnungsKonto = 1360
        faktoren.Neu_Skr_Sv_Sach = 9000
        faktoren.Neu_Skr_Sv_Deb = 9008
        faktoren.Neu_Skr_Sv_Kred = 9009
        faktoren.Neu_Skr_Verrechnung_Op_Debitoren = 1410
        faktoren.Neu_Skr_Verrechnung_Op_Kreditoren = 1610
        faktoren.Neu_Skr_Verrechnung_Op_Sachkonten = 1590
        faktoren.Alt_Skr_Sv_Sach = 9000
        faktoren.Alt_Skr_Sv_Deb = 9008
        faktoren.Alt_Skr_Sv_Kred = 9009
        faktoren.Skr_Alt = "3"
        faktoren.Skr_Neu = "3"
        faktoren.Skr_TdConv = 3
        faktoren.Chk_Finanzbuchhaltung = True
        faktoren.Chk_Sachkonten = True
        faktoren.Chk_Debitoren = True
        faktoren.Chk_Kreditoren = True
        faktoren.Chk_Buchungen = True
        faktoren.Chk_Saldenlisten = True
        faktoren.Chk_OpListen = True

        If kontenrahmen Is Nothing Then kontenrahmen = New Kontenrahmen()
        tpi.Ordnerauslesen(faktoren, kontenrahmen, kontenrahmen)
        tpi.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
        Return tpi
    End Function

    ''' <summary>
    ''' Addisonimport.csv of the client's fiscal year, split into fields.
    ''' </summary>
    Public Function Addisonimport(mandant As Long) As String()()
        Dim datei As String = Path.Combine(Export, mandant.ToString(), "Fibu", "01012024", "Addisonimport.csv")
        Assert.True(File.Exists(datei), String.Join(", ", Directory.GetFiles(Export, "*", SearchOption.AllDirectories)))
        Return File.ReadAllLines(datei, Encoding.GetEncoding(1252)).Select(Function(z) z.Split(";"c)).ToArray()
    End Function

    ''' <summary>The status bar an importer that is driven directly reports to.</summary>
    Public Shared Function Status() As StatusBarValues
        Return New StatusBarValues(New ToolStripProgressBar(), New ToolStripLabel(), New ToolStripLabel(), New ToolStripLabel())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Arbeit, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
