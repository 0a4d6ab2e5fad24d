' Loads and saves the data converter's administration settings in a fixed-size form. On load it
' fills the combo boxes with fixed item lists. It then pulls license fields, settings and the
' chart of accounts through one shared ParameterImport instance and shows them in the controls.
' Saving writes the license fields Base64-encoded to Lizenz.tko and the settings as combo indexes
' and check states to EinstellungenDatenKonverter.ini, both in the Config folder. The license
' group is editable, and Lizenz.tko is written, only when Administration.ini exists there.
Imports System.Text
Imports System.IO
Imports Microsoft.Win32

Public Class AdministrationForm
    ''' <summary>
    ''' Shared by all three import steps; each Get or Import call fills properties or lists on it
    ''' that are read right after the call.
    ''' </summary>
    Private ReadOnly parameterimport As New TelroVo.Toolbox.Common.Parameter.ParameterImport
    ''' <summary>
    ''' Resolved against the current working directory when the form is created, so it can differ
    ''' from the application folder that Versionsnummern reads.
    ''' </summary>
    Private PathLizenz As String = IO.Path.Combine(IO.Directory.GetCurrentDirectory, "Config")
    ''' <summary>
    ''' Declared without a type, so it holds an Object: the registry value, the "" default if the
    ''' value is missing, or Nothing if the key is absent.
    ''' </summary>
    Private PathInstallation = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\DORRINEX\Setup\Destinations", "ZMIS", "")
    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, so without the registry entry
    ''' Path.Combine yields the relative path Daten\DesktopToolbox\DatenKonverter.
    ''' </summary>
    Private PathExportStandard As String = IO.Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "DatenKonverter")

#Region "Laden"

    ''' <summary>
    ''' Formeigenschaften setzen
    ''' Combobox füllen mit Daten
    ''' sonstige Daten anzeigen
    ''' Ansichten
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Administration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "Administration Datenkonverter"
        MinimizeBox = False
        MaximizeBox = False
        FormBorderStyle = FormBorderStyle.FixedSingle

        ' Versionsnummern
        Versionsnummern()

        ' wenn Verzeichnis nicht vorhanden neu anlegen
        If Not (IO.Directory.Exists(PathLizenz)) Then
            ' Creating the folder up front lets the later writes open their files in it instead of
            ' failing on a missing directory.
            IO.Directory.CreateDirectory(PathLizenz)
        End If

        ' Daten-Combos füllen
        CbxAufbereitung.Items.Add("Buchungssatz")
        CbxAufbereitung.Items.Add("Verrechnungskonto")

        With CbxVersteuerungsArt
            .Items.Add("Soll")
            .Items.Add("Ist")
            .Items.Add("Frei")
        End With

        With CbxVersteuerungsZeitraum
            .Items.Add("Monatlich")
            .Items.Add("Quartal")
            .Items.Add("Jährlich")
        End With

        With CbxDokumentenAblage
            .Items.Add("Filesystem")
            .Items.Add("SBA")
        End With

        With CbxOpverwaltung
            .Items.Add("Ja")
            .Items.Add("Nein")
        End With

        With CbxSpeichern
            .Items.Add("Automatisch")
            .Items.Add("Manuell")
        End With

        With cbxDokumenteBewegen
            .Items.Add("Kopieren")
            .Items.Add("Verschieben")
        End With

        ' TKO LESEN
        LizenzTkoImport()

        ' EINSTELLUNGEN LESEN
        EinstellungenImport()

        ' SKR LESEN
        SkrImport()

        ' Speichern
        NeuToolStripButton.Enabled = False
        ÖffnenToolStripButton.Enabled = False
        ' The box is disabled, yet its checked state is still loaded from and saved to the
        ' settings file.
        ChkSkipBuchungen.Enabled = False

        ' LizenzTkoImport disabled the license group earlier, so this check decides its final
        ' state.
        If File.Exists(Path.Combine(PathLizenz, "Administration.ini")) Then
            GroupBoxLizenz.Enabled = True
        Else
            GroupBoxLizenz.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Base64 en
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    Private Function ToBase64(ByVal sText As String) As String
        ' Encoding.Default is the system ANSI code page, so characters outside it do not survive,
        ' and decoding only matches on a machine with the same code page. Each 3 bytes become 4
        ' Base64 characters, so "12345" (5 bytes) gives 8.
        Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(sText)
        Return System.Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Base64 ent
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    Private Function FromBase64(ByVal sText As String) As String
        ' Throws FormatException on text that is not valid Base64, such as a hand-edited line.
        Dim bytes As Byte() = System.Convert.FromBase64String(sText)
        Return System.Text.Encoding.Default.GetString(bytes)
    End Function

    ''' <summary>
    ''' Dateien-info
    ''' </summary>
    Private Sub Versionsnummern()
        ' Finds the executable by file name in the application's directory.
        Dim InfoDatenkonverter As IO.FileInfo = FileIO.FileSystem.GetFileInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "Datenkonverter.exe"))
        TxtVersion.Text = My.Application.Info.Version.ToString
        ' Shows the file's last write time from the executable's folder, not the assembly's build
        ' time.
        TxtStand.Text = InfoDatenkonverter.LastWriteTime.ToShortDateString
    End Sub

    ''' <summary>
    ''' Lesen der TKO Datei
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LizenzTkoImport()
        GroupBoxLizenz.Enabled = False
        ' GetLizenz fills the Lizenz properties read below; there is no Try here, so an exception
        ' from it propagates out of the Load handler.
        parameterimport.GetLizenz()

        TxtKundenNr.Text = parameterimport.LizenzKundenNummer
        TxtName1.Text = parameterimport.LizenzName1
        TxtName2.Text = parameterimport.LizenzName2
        TxtStrasse.Text = parameterimport.LizenzStrasse
        TxtPlzOrt.Text = parameterimport.LizenzPlzOrt

    End Sub

    ''' <summary>
    ''' Lesen der ini für Einstellungen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EinstellungenImport()

        Try
            parameterimport.ImportEinstellungen("EinstellungenDatenKonverter.ini")

            CbxAufbereitung.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(1))
            CbxVersteuerungsArt.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(2))
            CbxVersteuerungsZeitraum.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(3))
            CbxDokumentenAblage.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(4))
            cbxDokumenteBewegen.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(5))
            CbxOpverwaltung.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(6))
            CbxSpeichern.SelectedIndex = CInt(parameterimport.ListeEinstellungen.Item(7))

            ' CBool accepts the "True" and "False" text that WriteLine produces for a Boolean.
            ChkSkipBuchungen.Checked = CBool(parameterimport.ListeEinstellungen.Item(10))
            ChkSkipSusaSach.Checked = CBool(parameterimport.ListeEinstellungen.Item(11))

            ChkMeldungBeiImport.Checked = CBool(parameterimport.ListeEinstellungen.Item(14))
            ChkMeldungBeiExport.Checked = CBool(parameterimport.ListeEinstellungen.Item(15))

        Catch ex As Exception
            ' Any failure, such as a missing file, a short list or a non-numeric entry, lands
            ' here. Controls assigned before the failing line keep their new values and the rest
            ' stay at their defaults.
            MessageBox.Show(ex.Message & Environment.NewLine & Environment.NewLine &
                            "EinstellungenDatenKonverter.ini" & Environment.NewLine &
                            Environment.NewLine & "Bitte wenden Sie sich an den TelroVo Support",
                            "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Kontenrahmen laden
    ''' </summary>
    Private Sub SkrImport()

        parameterimport.ImportSKR("skr.ini")

        ' Columns are generated from the bound list, so the Columns(0) settings below need at
        ' least one column.
        DgvSkr.DataSource = parameterimport.ListeKontenrahmen

        With Me.DgvSkr

            .Columns(0).Width = 40
            .Columns(0).Frozen = True

            .BorderStyle = BorderStyle.None

            ' The grid only displays the chart of accounts; nothing in this form writes it back.
            .ReadOnly = True
        End With

    End Sub

#End Region

#Region "Schließen"

#Region "Exporte"

    Private Sub ExportLizenzTko()

        Dim fi As IO.FileInfo = My.Computer.FileSystem.
        GetFileInfo(IO.Path.Combine(PathLizenz, "Lizenz.tko"))

        ' Only an existing read-only file triggers the prompt. No cancels just this export, and
        ' Yes resets all attributes to Normal, not only the read-only flag.
        If fi.Exists AndAlso fi.IsReadOnly Then
            Dim result As DialogResult = MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?",
                                                         "Hinweis DateiLizenz", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            Select Case result
                Case DialogResult.Yes
                    IO.File.SetAttributes(IO.Path.Combine(PathLizenz, "Lizenz.tko"), IO.FileAttributes.Normal)
                Case DialogResult.No
                    Exit Sub
            End Select
        End If

        ' Lizenz.tko is written only when Administration.ini exists, the same condition that
        ' enables the license group on load.
        If IO.File.Exists(IO.Path.Combine(PathLizenz, "Administration.ini")) Then
            Try
                ' Append is False, so each save replaces the whole file with the five current
                ' values in a fixed order that the reader depends on.
                Using sw As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(IO.Path.Combine(PathLizenz, "Lizenz.tko"),
                                                                                        False, System.Text.Encoding.Default)
                    sw.WriteLine(ToBase64(TxtKundenNr.Text))
                    sw.WriteLine(ToBase64(TxtName1.Text))
                    sw.WriteLine(ToBase64(TxtName2.Text))
                    sw.WriteLine(ToBase64(TxtStrasse.Text))
                    sw.WriteLine(ToBase64(TxtPlzOrt.Text))
                    sw.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If

    End Sub

    Private Sub ExportEinstellungen()

        Dim fi As IO.FileInfo = My.Computer.FileSystem.
        GetFileInfo(IO.Path.Combine(PathLizenz, "EinstellungenDatenKonverter.ini"))

        If fi.Exists AndAlso fi.IsReadOnly Then
            Dim result As DialogResult = MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?",
                                                         "Hinweis DateiEinstellungen", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            Select Case result
                Case DialogResult.Yes
                    IO.File.SetAttributes(IO.Path.Combine(PathLizenz, "EinstellungenDatenKonverter.ini"), IO.FileAttributes.Normal)
                Case DialogResult.No
                    Exit Sub
            End Select
        End If

        ' Unlike the license export, this has no Administration.ini condition; settings are
        ' written whenever the read-only check passes.
        Try
            Using sw As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(IO.Path.Combine(PathLizenz, "EinstellungenDatenKonverter.ini"),
                                                                                    False, System.Text.Encoding.Default)

                ' Boolean values are written as "True" or "False". The line order here must stay
                ' in step with the indexes read in EinstellungenImport.
                sw.WriteLine("[Einstellungen]")
                sw.WriteLine(CbxAufbereitung.SelectedIndex)
                sw.WriteLine(CbxVersteuerungsArt.SelectedIndex)
                sw.WriteLine(CbxVersteuerungsZeitraum.SelectedIndex)
                sw.WriteLine(CbxDokumentenAblage.SelectedIndex)
                sw.WriteLine(cbxDokumenteBewegen.SelectedIndex)
                sw.WriteLine(CbxOpverwaltung.SelectedIndex)
                sw.WriteLine(CbxSpeichern.SelectedIndex)
                sw.WriteLine("")
                sw.WriteLine("[Skipkonten]")
                sw.WriteLine(ChkSkipBuchungen.Checked)
                sw.WriteLine(ChkSkipSusaSach.Checked)
                sw.WriteLine("")
                sw.WriteLine("[Pruefen]")
                sw.WriteLine(ChkMeldungBeiImport.Checked)
                sw.WriteLine(ChkMeldungBeiExport.Checked)
                sw.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Button speichern
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SpeichernToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeichernToolStripButton.Click

        ' Each export handles its own prompt and errors, so the settings are still written when
        ' the license export is cancelled or fails.
        ExportLizenzTko()
        ExportEinstellungen()

        ' Appears after both exports return, whatever their outcome.
        MessageBox.Show("Die Änderungen werden erst nach einem Neustart wirksam.", "Hinweis Administration GDPdU Konverter",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

#End Region

End Class
