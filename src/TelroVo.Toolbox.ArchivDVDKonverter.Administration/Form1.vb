Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Imports Microsoft.Win32

Imports TelroVo.Toolbox.ShellV
Imports TelroVo.Toolbox.FileAndDir
Imports TelroVo.Toolbox.CSharpCode
Imports TelroVo.Toolbox.IniFile
Imports TelroVo.Toolbox.tkoDtbs
Imports Microsoft.VisualBasic.Logging
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resolved from the working directory at start-up, not the program folder, so starting the
    ''' tool from another folder looks for Config and Administration.ini somewhere else.
    ''' </summary>
    Private PathLizenz As String = IO.Path.Combine(Directory.GetCurrentDirectory, "Config")

    'Pfadangaben
    Private ToolboxData As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    ''' <summary>
    ''' Depends on ToolboxData above, which must stay declared first.
    ''' </summary>
    Private PathToolBoxData = IO.Path.Combine(ToolboxData, "DesktopToolbox")
    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is missing and "" when only the value is
    ''' missing; the If turns both into "", so PathInstallation is never Nothing. WOW6432Node is the
    ''' 32-bit registry view on 64-bit Windows.
    ''' </summary>
    Private PathInstallation = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", ""), "")
    ''' <summary>
    ''' Field initializers run in declaration order, so PathInstallation must stay above this line.
    ''' With an empty PathInstallation the result is the relative path
    ''' "Daten\DesktopToolbox\ArchivDVDKonverter", resolved against the working directory.
    ''' </summary>
    Private PathExportStandard As String = IO.Path.Combine(PathInstallation, "Daten", "DesktopToolbox", "ArchivDVDKonverter")

    Private ExeDateiGestartet As String
    Private Umgebung As String 'Kennzeichen für die Produktiv- Test- oder Schulungsumbung

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Form1"
    ''' <summary>
    ''' Order of steps: create the folders, fill the lists, load the settings, lock all editing,
    ''' then unlock only for the administrator. Keep the import calls after the lists are filled if
    ''' they select list entries.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Administration Torderel-Archiv-DVD-Konverter"

        ' With both buttons removed and a fixed border below, the window size cannot be changed.
        Me.MinimizeBox = False

        Me.MaximizeBox = False

        Me.FormBorderStyle = FormBorderStyle.FixedSingle

        'Prüfen, ob Ordner zur Toolbox vorhanden
        Versionsnummern()

        ' Both CreateDirectory calls also create missing parent folders and do nothing if the
        ' folder already exists, so the Exists check only skips the call.
        If Not IO.Directory.Exists(PathLizenz) Then
            FileSystem.CreateDirectory(PathLizenz)
        End If

        If Not IO.Directory.Exists(PathToolBoxData) Then
            IO.Directory.CreateDirectory(PathToolBoxData)
        End If

        ' CbxFormatEncoding befüllen
        With CbxFormatEncoding
            ' Items are appended without clearing the list. This runs once per form instance,
            ' because Load fires once; calling it again would duplicate every entry. Index 0 is
            ' "ANSI", in the order added here.
            .Items.Add("ANSI")
            .Items.Add("ASCII")
            .Items.Add("Default")
            .Items.Add("Mac")
            .Items.Add("Unicode")
            .Items.Add("UTF7")
            .Items.Add("UTF8")
            .Items.Add("UTF32")
        End With

        ' Cbx Ausgabeformat befüllen
        With CbxAusgabeformat
            .Items.Add("ADDISON")
            .Items.Add("AKTE - DALTETEC")
        End With

        ' Cbx für Aufbereitung befüllen
        With CbxAufbereitung
            .Items.Add("Buchungssatz")
            .Items.Add("Kontenblatt")
        End With

        ' Cbx für Versteuerungsart befüllen
        With CbxVersteuerungsArt
            .Items.Add("Soll")
            .Items.Add("Ist")
            .Items.Add("Frei")
        End With

        ' Cbx für Versteuerungs-Zeitraum befüllen
        With CbxVersteuerungsZeitraum
            .Items.Add("Monatlich")
            .Items.Add("Quartal")
            .Items.Add("Jährlich")
        End With

        ' Cbx für Ablage der Dokumente befüllen
        With CbxDokumentenAblage
            .Items.Add("Filesystem")
            .Items.Add("SBA")
        End With

        ' Cbx für Opverwaltung befüllen
        With CbxOpverwaltung
            .Items.Add("Ja")
            .Items.Add("Nein")
        End With

        ' Cbx für Speichern befüllen
        With CbxSpeichern
            .Items.Add("Automatisch")
            .Items.Add("Manuell")
        End With
        ' Cbx für Dokumente bewegen befüllen
        With cbxDokumenteBewegen
            .Items.Add("Kopieren")
            .Items.Add("Verschieben")
        End With

        ' The four imports run before the lock section, so a disabled control still shows the
        ' loaded value.
        LizenzTkoImport()

        ImportPfadangaben()

        EinstellungenImport()

        SkrImport()

        '--------------------------------------- Form sperren --------------------------------
        'Buttons und TextBoxes sperren 
        NeuToolStripButton.Enabled = False
        ÖffnenToolStripButton.Enabled = False

        'Pfadangaben Buttons sperren 
        TxtPathImport.Enabled = False
        ' The admin branch below turns the import and export path back on. The Addison and Akte
        ' paths, the option lists and the groups locked here stay locked for everyone.
        TxtPathExport.Enabled = False

        'Pfadangaben Buttons sperren 
        TxtPPathAddisonDaten.Enabled = False
        BtnPfadAddison.Enabled = False

        TxtPPathAkteDaten.Enabled = False
        BtnPfadAkte.Enabled = False

        'tab Pfadangaben Checkboxen und Comboboxen sperren
        ChkSkipBuchungen.Enabled = False
        CbxAufbereitung.Enabled = False
        CbxVersteuerungsArt.Enabled = False
        CbxVersteuerungsZeitraum.Enabled = False
        CbxOpverwaltung.Enabled = False
        CbxSpeichern.Enabled = False

        'tab Pfadangaben Gruppen sperren
        GrpMandantWJ.Enabled = False
        GrpMeldungen.Enabled = False

        'Prüfen, ob Admin-Ini besteht
        Dim ToolboxAdminini As String = "Administration.ini"

        ' Only the existence of the file counts; its content is not read. Deleting or copying this
        ' file into the Config folder switches the form between the two modes.
        If File.Exists(System.IO.Path.Combine(PathLizenz, ToolboxAdminini)) Then
            'Admin, Datensicherung, Pfadangaben und Einstellungen sichtbar machen
            GroupBoxLizenz.Enabled = True 'Lizenz / Umgebung anzeigen
            LblUebVerschluesselt.Visible = True 'Angabe Ini-Datei verschlüsselt
            ChkVerschluesseltJa.Visible = True 'Ja
            ChkVerschluesseltNein.Visible = True 'Nein

            'Import- und Exportpfad freischalten
            BtnPfadImport.Visible = True
            TxtPathImport.Enabled = True
            BtnPfadExport.Visible = True
            TxtPathExport.Enabled = True

            ' Lets the administrator edit the chart-of-accounts grid and add rows through the
            ' empty last row.
            With DgvSkr
                .ReadOnly = False
                .AllowUserToAddRows = True
            End With

        Else
            'Admin, Datensicherung, Pfadangaben und Einstellungen nicht sichtbar
            GroupBoxLizenz.Enabled = False
            LblUebVerschluesselt.Visible = False
            ChkVerschluesseltJa.Visible = False
            ChkVerschluesseltNein.Visible = False
            'Import- und Exportpfad sperren
            BtnPfadImport.Enabled = False
            TxtPathImport.Enabled = False
            BtnPfadExport.Enabled = False
            TxtPathExport.Enabled = False

            'nicht Admin und Lizenz Hannibal gültig, Nutzung der DesktopToolbox verhindern
            TabControl1.TabPages.Remove(TabPageHilfs)
            TabControl1.TabPages.Remove(TabPageBasis1)

            ' Without an admin file the chart of accounts can only be viewed: no edits and no new
            ' row.
            With DgvSkr
                .ReadOnly = True
                .AllowUserToAddRows = False
            End With
        End If

    End Sub

#End Region

#Region "Base64 verschlüsselnn"
    'Base64 Verschlüsseln
    Private Function ToBase64(ByVal sText As String) As String
        ' This is Base64 encoding, not encryption; anyone can reverse it without a key.
        ' Encoding.Default is the system ANSI code page, so characters outside it turn into "?"
        ' and cannot be recovered. Example: "Abc" gives the bytes 41 62 63, then "QWJj".
        Return System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sText))
    End Function

    'Base64 Entschlüsseln
    Private Function FromBase64(ByVal sText As String) As String
        ' Throws FormatException when sText is not valid Base64, for example a wrong length or a
        ' foreign character. sText must not be Nothing.
        Dim encoded As Byte() = System.Convert.FromBase64String(sText)
        ' Must decode with the same code page that ToBase64 used to encode. A value encoded on a
        ' machine with another ANSI code page decodes to different characters.
        Return System.Text.Encoding.Default.GetString(encoded)
    End Function
#End Region

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

End Class
