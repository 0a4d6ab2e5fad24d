' An administration dialog that loads license data, settings and a chart-of-accounts table through
' one ParameterImport instance into its controls, and writes the license and settings back into a
' Config folder. Load fills both combo boxes before importing settings, because the imported
' values are used as their selected indices. Save writes the license file first, as Base64 lines
' and only when Administration.ini exists, then the settings file. Before overwriting a read-only
' file, each writer asks whether to clear the attribute.
Imports TelroVo.Toolbox.Common.Parameter
Imports Microsoft.Win32
Imports System.IO.File
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Public Class AdministrationForm
    Private ReadOnly parameterimport As New ParameterImport
    ''' <summary>
    ''' Resolved against the current working directory, not the executable's folder that
    ''' Versionsnummern reads from, so it depends on how the program was started.
    ''' </summary>
    Private PathLizenz As String = Path.Combine(Directory.GetCurrentDirectory(), "Config")
    ''' <summary>
    ''' Untyped, so this holds an Object. If the key is absent, Registry.GetValue returns Nothing,
    ''' which CStr on the next line turns into an empty string, leaving a relative export path.
    ''' </summary>
    Private PathInstallation = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\DORRINEX\Setup\Destinations", "ZMIS", "")
    Private PathExportStandard As String = Path.Combine(CStr(PathInstallation), "Daten", "DesktopToolbox", "ArchivDVDKonverter")

    Private Sub AdministrationForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = "Administration Torderel-Archiv-DVD-Konverter"
        MinimizeBox = False
        MaximizeBox = False
        FormBorderStyle = FormBorderStyle.FixedSingle
        Versionsnummern()

        If Not Directory.Exists(PathLizenz) Then
            FileSystem.CreateDirectory(PathLizenz)
        End If

        ' Index 0 is Filesystem and 1 is SBA. ExportEinstellungen stores these indices, so adding
        ' items in a different order changes the meaning of saved files.
        CbxDokumentenAblage.Items.Add("Filesystem")
        CbxDokumentenAblage.Items.Add("SBA")

        cbxDokumenteBewegen.Items.Add("Kopieren")
        cbxDokumenteBewegen.Items.Add("Verschieben")

        ' Must follow the item setup above; setting SelectedIndex on an empty combo box throws.
        LizenzTkoImport()
        EinstellungenImport()
        SkrImport()

        NeuToolStripButton.Enabled = False
        ÖffnenToolStripButton.Enabled = False
        ChkSkipBuchungen.Enabled = False

        ' Runs after LizenzTkoImport disables the group, so the license fields stay editable only
        ' when this marker file exists. The same check in ExportLizenzTko governs whether they are
        ' saved.
        If Exists(Path.Combine(PathLizenz, "Administration.ini")) Then
            GroupBoxLizenz.Enabled = True
        Else
            GroupBoxLizenz.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Encoding.Default is the system code page here, so FromBase64 must use the same encoding to
    ''' round-trip. For example, "Ab" gives bytes 65,98, which encode to "QWI=".
    ''' </summary>
    Private Function ToBase64(sText As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sText))
    End Function

    ''' <summary>
    ''' Throws FormatException on text that is not valid Base64.
    ''' </summary>
    Private Function FromBase64(sText As String) As String
        Dim bytes As Byte() = Convert.FromBase64String(sText)

        Return System.Text.Encoding.Default.GetString(bytes)
    End Function

    Private Sub Versionsnummern()
        ' The "Stand" date is the last write time of the executable file, not a build date.
        Dim datafileinfo As System.IO.FileInfo = FileSystem.GetFileInfo(Path.Combine(My.Application.Info.DirectoryPath, "ArchivDVDKonverter.exe"))

        TxtVersion.Text = My.Application.Info.Version.ToString
        TxtStand.Text = datafileinfo.LastWriteTime.ToShortDateString
    End Sub

    Private Sub LizenzTkoImport()
        GroupBoxLizenz.Enabled = False
        parameterimport.GetLizenz()
        TxtKundenNr.Text = parameterimport.LizenzKundenNummer
        TxtName1.Text = parameterimport.LizenzName1
        TxtName2.Text = parameterimport.LizenzName2
        TxtStrasse.Text = parameterimport.LizenzStrasse
        TxtPlzOrt.Text = parameterimport.LizenzPlzOrt
    End Sub

    Private Sub EinstellungenImport()
        Try
            parameterimport.ImportEinstellungen("EinstellungenArchivDVDKonverter.ini")
            ' Indices 4, 5, 10 and 11 match the line positions ExportEinstellungen writes,
            ' counting "[Einstellungen]" as 0. Any failure aborts the remaining assignments and
            ' shows the message.
            CbxDokumentenAblage.SelectedIndex = parameterimport.ListeEinstellungen(4)
            cbxDokumenteBewegen.SelectedIndex = parameterimport.ListeEinstellungen(5)
            ChkSkipBuchungen.Checked = parameterimport.ListeEinstellungen(10)
            ChkSkipSusaSach.Checked = parameterimport.ListeEinstellungen(11)
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & Environment.NewLine & "EinstellungenArchivDVDKonverter.ini" & Environment.NewLine & Environment.NewLine & "Bitte wenden Sie sich an den TelroVo Support",
                          "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub SkrImport()
        parameterimport.ImportSKR("skr.ini")

        DgvSkr.DataSource = parameterimport.ListeKontenrahmen

        With DgvSkr
            ' Keeps the first column narrow and visible while the grid scrolls horizontally.
            .Columns(0).Width = 40
            .Columns(0).Frozen = True
            .BorderStyle = BorderStyle.None
            .ReadOnly = True
        End With
    End Sub

    Private Sub ExportLizenzTko()
        'Lizenz Absichern
        If Exists(Path.Combine(PathLizenz, "Lizenz.tko")) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathLizenz, "Lizenz.tko")).IsReadOnly Then
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiLizenz",
                                          MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                ' Yes clears the read-only flag so the writer can open the file; No skips the
                ' whole license export.
                Case System.Windows.Forms.DialogResult.Yes : SetAttributes(Path.Combine(PathLizenz, "Lizenz.tko"), FileAttributes.Normal)
                Case System.Windows.Forms.DialogResult.No : Exit Sub
            End Select
        End If

        ' Without Administration.ini nothing is written and no message appears.
        If Exists(Path.Combine(PathLizenz, "Administration.ini")) Then
            Try
                ' Overwrites the file (append is False) with five Base64 lines in fixed field
                ' order.
                Using tr As StreamWriter = FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, "Lizenz.tko"), False, Encoding.Default)
                    tr.WriteLine(ToBase64(TxtKundenNr.Text))
                    tr.WriteLine(ToBase64(TxtName1.Text))
                    tr.WriteLine(ToBase64(TxtName2.Text))
                    tr.WriteLine(ToBase64(TxtStrasse.Text))
                    tr.WriteLine(ToBase64(TxtPlzOrt.Text))

                    tr.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    Private Sub ExportEinstellungen()
        Dim Dateiname As String = "EinstellungenArchivDVDKonverter.ini"
        If Exists(Path.Combine(PathLizenz, Dateiname)) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathLizenz, Dateiname)).IsReadOnly Then
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiEinstellungen",
                                          MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                Case System.Windows.Forms.DialogResult.Yes : SetAttributes(Path.Combine(PathLizenz, Dateiname), FileAttributes.Normal)
                Case System.Windows.Forms.DialogResult.No : Exit Sub
            End Select
        End If

        Try
            ' Fixed line layout. An unselected combo box writes -1, and checkboxes write True or
            ' False.
            Using tr As StreamWriter = FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, "EinstellungenArchivDVDKonverter.ini"), False, Encoding.Default)
                tr.WriteLine("[Einstellungen]")
                tr.WriteLine("0")
                tr.WriteLine("0")
                tr.WriteLine("0")
                tr.WriteLine(CbxDokumentenAblage.SelectedIndex)
                tr.WriteLine(cbxDokumenteBewegen.SelectedIndex)
                tr.WriteLine("0")
                tr.WriteLine("0")
                tr.WriteLine("")
                tr.WriteLine("[Skipkonten]")
                tr.WriteLine(ChkSkipBuchungen.Checked)
                tr.WriteLine(ChkSkipSusaSach.Checked)
                tr.WriteLine("")
                tr.WriteLine("[Pruefen]")
                tr.WriteLine("False")
                tr.WriteLine("False")
                tr.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub SpeichernToolStripButton_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripButton.Click
        ExportLizenzTko()
        ' Runs even if the license export was cancelled or failed, so each file is saved
        ' independently.
        ExportEinstellungen()
        MessageBox.Show("Die Änderungen werden erst nach einem Neustart wirksam.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
