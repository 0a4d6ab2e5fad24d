' Declares the administration form's fixed file names and working folders, plus fields for
' licence, settings and chart-of-accounts values. Folder paths are built when the form is
' constructed: a Config folder under the current directory, a DesktopToolbox folder under the
' user's documents folder, and a default export folder built from an installation path read from
' the registry. The settings fields start empty and are only declared here. The constructor runs
' the designer setup.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Personal -> Eigene Dateien

    ReadOnly DtlSkr As New DataTable
    ReadOnly BsSkr As New BindingSource
    ReadOnly ParameterUsed As New Common.Parameter.ParameterImport
    ReadOnly DateiLizenz As String = "Lizenz.tko"
    ReadOnly DateiEinstellungen As String = "EinstellungenDatenKonverter.ini"
    ReadOnly DateiSKR As String = "skr.ini"
    ReadOnly DateiPfadangaben As String = "PfadangabenDatenKonverter.ini"
    ''' <summary>
    ''' The plain (unencrypted) export files get their own names, so they never replace the Base64
    ''' files the form reads: .txt for the licence, FREI.ini for the settings, .csv for the chart of
    ''' accounts.
    ''' </summary>
    ReadOnly ExportdateiLizenz_FREI As String = "Lizenz.txt"
    ReadOnly ExportdateiEinstellungenFREI As String = "EinstellungenDatenKonverterFREI.ini"
    ReadOnly ExportdateiSKR_FREI As String = "skr.csv"
    ReadOnly DateiAdmin As String = "Administration.ini"

    ''' <summary>
    ''' Resolved against the process's current working directory at construction, so it follows
    ''' wherever the program was started from rather than where the executable lives.
    ''' </summary>
    Dim PathLizenz As String = IO.Path.Combine(IO.Directory.GetCurrentDirectory, "Config")
    Dim ToolboxData As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    Dim PathToolBoxData = IO.Path.Combine(ToolboxData, "DesktopToolbox")
    ''' <summary>
    ''' Reads the local machine's 32-bit registry view, and returns the "" default when the ZMIS
    ''' value is absent. The result is typed Object, which is why CStr is applied on the next line.
    ''' </summary>
    Dim PathInstallation = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "")
    ''' <summary>
    ''' Example: with the value C:\Prog the path becomes
    ''' C:\Prog\Daten\DesktopToolbox\DatenKonverter; with the empty default it is the relative path
    ''' Daten\DesktopToolbox\DatenKonverter.
    ''' </summary>
    Dim PathExportStandard As String = IO.Path.Combine(CStr(PathInstallation), "Daten", "DesktopToolbox", "DatenKonverter")
    Dim ExeDateiGestartet As String
    Dim Umgebung As String

    '---------------------------------------------------------------------------------------------
    '                             Signifikante Variable in der Datenbank
    '---------------------------------------------------------------------------------------------
    Dim Ausgabeformat As Long
    Dim Aufbereitung As Long
    Dim Versteuerungsart As Long
    Dim Versteuerungszeitraum As Long
    Dim Dokumentenablage As Long
    Dim OpVerwaltung As Long
    Dim Speichern As Long
    Dim DokumenteBewegen As Long

    Dim AutoSpeichernJa As String
    Dim AutoSpeichernNein As String
    Dim AufbereitungBuchungssatz As String
    Dim AufbereitungKontenblatt As String
    Dim ExportFormatAddison As String
    Dim ExportFormatCsv As String
    Dim ExportFormatTxt As String
    Dim ExportFormatAkte As String
    Dim ExportFormatHannibal As String
    Dim EncodingFormat As Long
    Dim PathImport As String
    Dim PathExport As String
    Dim VerschluesseltJa As String
    Dim VerschluesseltNein As String
    Dim PruefMandantImport As String
    Dim PruefMandantExport As String
    Dim DokDocuware As String
    Dim DokFilesystem As String
    Dim DokSBA As String
    Dim MergenTiff As String
    Dim BuchenAutomatisch As String
    Dim BuchenManuell As String
    Dim SkipDebitoren As String
    Dim SkipKreditoren As String
    Dim SkipSachkonten As String
    Dim SkipBuchungen As String
    Dim SkipSusaSach As String
    Dim SkipSusaDeb As String
    Dim SkipSusaKred As String
    Dim SkipOpSach As String
    Dim SkipOpDeb As String
    Dim SkipOpKred As String
    Dim MandantDefault As String
    Dim WjVon As String
    Dim WjBis As String
    Dim OpJa As String
    Dim OpNein As String
    Dim SteuerSoll As String
    Dim SteuerIst As String
    Dim SteuerFrei As String
    Dim SteuerMonatlich As String
    Dim SteuerQuartal As String
    Dim SteuerJaehrlich As String

    ''' <summary>
    ''' Visual Basic runs the field initializers right after MyBase.New, so all the paths above are
    ''' already set when InitializeComponent builds the controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

End Class
