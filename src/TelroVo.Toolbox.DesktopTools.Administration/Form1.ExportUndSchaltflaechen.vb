' Saves and loads the administration form's settings as files. Grid rows and option states become
' .ini lines under PathLizenz or PathToolBoxData, and most values pass through ToBase64 before
' they are written. BtnSpeichern_Click drives the save path: it calls the export routines in a
' fixed order and then closes the form. MandantenEinlesen and MandantenSpeichern let the user load
' or store a client list through file dialogs, using the same line format as ExportMandanten.
' Sicherung copies the current .ini and .tko files into a timestamped backup set, and the
' remaining handlers keep dependent controls visible, enabled or masked to match their checkboxes
' and options.
Imports System.IO
Imports System.Text
Imports TelroVo.Toolbox.DesktopTools.Parameter

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Writes every filled row of DgvMandantenExport to Automatik_Mandanten.ini and replaces the
    ''' file. Each row's cells become strings, with Nothing becoming an empty string, and are joined
    ''' with ";". The whole line then goes through ToBase64, so a row with cells "100" and empty
    ''' yields ToBase64("100;").
    ''' </summary>
    Private Sub ExportMandanten()
        Dim _FileName As String = "Automatik_Mandanten.ini"
        Dim _Trenner As String = ";"

        Dim _DateiReNr = Date.Now.ToString("yyyy-MM-dd_HH-mm-ss")

        If Not Directory.Exists(PathLizenz) Then
            My.Computer.FileSystem.CreateDirectory(PathLizenz)
        End If

        ' The query is deferred, so the grid is only read while the loop below enumerates it. That
        ' happens inside the Try, so a failing cell conversion is reported by the same message
        ' box. IsNewRow excludes the editing placeholder row the grid shows at its end.
        Dim dataRows = (
            From row In DgvMandantenExport.Rows.Cast(Of DataGridViewRow)()
            Where Not row.IsNewRow
            Select Array.ConvertAll(row.Cells.Cast(Of DataGridViewCell).ToArray(), Function(c) If(c.Value IsNot Nothing, c.Value.ToString(), ""))
            )

        Try
            ' Append is False, so the file is rewritten from scratch on each save.
            ' Encoding.Default is the platform default encoding, and MandantenEinlesen reads with
            ' the same setting.
            Using _StreamWriterLizenz As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, _FileName), False, System.Text.Encoding.Default)
                For Each _Daten As String() In dataRows
                    _StreamWriterLizenz.WriteLine(ToBase64(String.Join(_Trenner, _Daten)))
                Next
            End Using
        Catch ex As Exception
            ' Write errors are only shown, not rethrown, so BtnSpeichern_Click goes on with the
            ' next export.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes DgvPfadeExport to PfadangabenDesktoptools.ini under PathToolBoxData in plain text,
    ''' without ToBase64. Cells are joined with ";" without quoting, so a row "Fibu", "C:\Daten"
    ''' becomes the line Fibu;C:\Daten.
    ''' </summary>
    Private Sub ExportPfadangaben()
        Dim _FileName As String = "PfadangabenDesktoptools.ini"
        Dim _Trenner As String = ";"

        If Not Directory.Exists(PathToolBoxData) Then
            My.Computer.FileSystem.CreateDirectory(PathToolBoxData)
        End If

        ' Same deferred row query as in ExportMandanten, read only while the Try below writes.
        Dim dataRows = (
            From row In DgvPfadeExport.Rows.Cast(Of DataGridViewRow)()
            Where Not row.IsNewRow
            Select Array.ConvertAll(row.Cells.Cast(Of DataGridViewCell).ToArray(), Function(c) If(c.Value IsNot Nothing, c.Value.ToString(), ""))
            )

        Try
            Using _StreamWriterLizenz As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(CStr(PathToolBoxData), _FileName), False, System.Text.Encoding.Default)
                For Each _Daten As String() In dataRows
                    _StreamWriterLizenz.WriteLine(String.Join(_Trenner, _Daten))
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Export Einstellungen
    ''' </summary>
    Private Sub ExportEinstellungen()
        ' Builds EinstellungenDesktoptools.ini as 24 lines with no keys. The lines hold "1"/"0"
        ' flags for start mode, compaction, semicolon handling, licences, export formats, skips
        ' and timestamp, plus two replacement texts and the encoding index, each passed through
        ' ToBase64. A value's meaning comes only from its line position, so inserting or
        ' reordering a WriteLine shifts every later setting.
        Dim _FileName As String = "EinstellungenDesktoptools.ini"
        Dim _EtbStartModus As String
        Dim _EtbVerdichtung As String
        Dim _EtbSemiBuchung As String
        Dim _EtbSemiBuchungReplace As String
        Dim _EtbSemiStammdaten As String
        Dim _EtbSemiStammReplace As String
        Dim _ExportCSV As String
        Dim _ExportTXT As String
        Dim _ExportSap As String
        Dim _ExportXML As String
        Dim _ExportSQL As String
        Dim _ExportJSON As String
        Dim _LizenzMandant As String
        Dim _LizenzFibu As String
        Dim _LizenzKost As String
        Dim _LizenzLohn As String
        Dim _LizenzAnlag As String
        Dim _LizenzIndiv As String
        Dim _FormatEncoding As String
        Dim _AdminSkipStamm As String
        Dim _AdminSkipKblatt As String
        Dim _AdminSkipSusa As String
        Dim _AdminSkipOpListe As String
        Dim _ExportTimestamp As String

        Try

            'Ermittlung EtbFunkt_Lizenz_Mandant
            If ChkBoxProgrammMandant.Checked = True Then
                ' With implicit conversion, the Integer 1 is stored into the String variable as
                ' "1"; every flag below follows this pattern.
                _LizenzMandant = 1
            ElseIf ChkBoxProgrammMandant.Checked = False Then
                _LizenzMandant = 0
            End If

            'Ermittlung EtbFunkt_Lizenz_Fibu
            If ChkBoxProgrammFibu.Checked = True Then
                _LizenzFibu = 1
            ElseIf ChkBoxProgrammFibu.Checked = False Then
                _LizenzFibu = 0
            End If

            'Ermittlung EtbFunkt_Lizenz_Kost
            If ChkBoxProgrammKost.Checked = True Then
                _LizenzKost = 1
            ElseIf ChkBoxProgrammKost.Checked = False Then
                _LizenzKost = 0
            End If

            'Ermittlung EtbFunkt_Lizenz_Lohn
            If ChkBoxProgrammLohn.Checked = True Then
                _LizenzLohn = 1
            ElseIf ChkBoxProgrammLohn.Checked = False Then
                _LizenzLohn = 0
            End If

            'Ermittlung EtbFunkt_Lizenz_Anlag
            If ChkBoxProgrammAnlag.Checked = True Then
                _LizenzAnlag = 1
            ElseIf ChkBoxProgrammAnlag.Checked = False Then
                _LizenzAnlag = 0
            End If

            'Ermittlung EtbFunkt_Lizenz_Individual
            If ChkBoxProgrammIndividual.Checked = True Then
                _LizenzIndiv = 1
            ElseIf ChkBoxProgrammIndividual.Checked = False Then
                _LizenzIndiv = 0
            End If

            'Ermittlung EtbStartModus
            If OptStartManuell.Checked = True Then
                _EtbStartModus = 0
            End If

            If OptStartAutomatik.Checked = True Then
                _EtbStartModus = 1
            End If

            'Ermittlung EtbVerdichtung
            If OptVerdichtNein.Checked = True Then
                _EtbVerdichtung = 0
            End If

            If OptVerdichtJa.Checked = True Then
                _EtbVerdichtung = 1
            End If

            'Ermittlung EtbSemikolonAus
            If OptSemiBuchungNein.Checked = True Then
                ' With No selected, the replacement is written as empty, so text left in the
                ' hidden TxtSemiBuchungReplace is not saved.
                _EtbSemiBuchung = 0
                _EtbSemiBuchungReplace = ""
            End If
            If OptSemiBuchungJa.Checked = True Then
                _EtbSemiBuchung = 1
                _EtbSemiBuchungReplace = TxtSemiBuchungReplace.Text
            End If
            'Ermittlung EtbSemikolonAus
            If OptSemiStammdatenNein.Checked = True Then
                ' Same rule for master data: the replacement text is kept only when
                ' OptSemiStammdatenJa is checked.
                _EtbSemiStammdaten = 0
                _EtbSemiStammReplace = ""
            End If
            If OptSemiStammdatenJa.Checked = True Then
                _EtbSemiStammdaten = 1
                _EtbSemiStammReplace = TxtSemiStammReplace.Text
            End If

            'Ermittlung ExportCSV
            If ChkExportCsv.Checked = True Then
                _ExportCSV = 1
            ElseIf ChkExportCsv.Checked = False Then
                _ExportCSV = 0
            End If

            'Ermittlung ExportTXT
            If ChkExportTxt.Checked = True Then
                _ExportTXT = 1
            ElseIf ChkExportTxt.Checked = False Then
                _ExportTXT = 0
            End If

            'Ermittlung ExportSap
            If ChkExportSap.Checked = True Then
                _ExportSap = 1
            ElseIf ChkExportSap.Checked = False Then
                _ExportSap = 0
            End If

            'Ermittlung ExportXML
            If ChkExportXml.Checked = True Then
                _ExportXML = 1
            ElseIf ChkExportXml.Checked = False Then
                _ExportXML = 0
            End If

            'Ermittlung ExportJSON
            If ChkExportJson.Checked = True Then
                _ExportJSON = 1
            ElseIf ChkExportJson.Checked = False Then
                _ExportJSON = 0
            End If

            'Ermittlung ExportSQL
            If ChkExportSql.Checked = True Then
                _ExportSQL = 1
            ElseIf ChkExportSql.Checked = False Then
                _ExportSQL = 0
            End If

            'Ermittlung AdminSkipStamm
            If ChkBoxAdminSkipStamm.Checked = True Then
                _AdminSkipStamm = 1
            ElseIf ChkBoxAdminSkipStamm.Checked = False Then
                _AdminSkipStamm = 0
            End If

            'Ermittlung AdminSkipKblatt
            If ChkBoxAdminSkipKblatt.Checked = True Then
                _AdminSkipKblatt = 1
            ElseIf ChkBoxAdminSkipKblatt.Checked = False Then
                _AdminSkipKblatt = 0
            End If

            'Ermittlung AdminSkipSusa
            If ChkBoxAdminSkipSusa.Checked = True Then
                _AdminSkipSusa = 1
            ElseIf ChkBoxAdminSkipSusa.Checked = False Then
                _AdminSkipSusa = 0
            End If


            'Ermittlung AdminSkipOpListe
            If ChkBoxAdminSkipOpListe.Checked = True Then
                _AdminSkipOpListe = 1
            ElseIf ChkBoxAdminSkipOpListe.Checked = False Then
                _AdminSkipOpListe = 0
            End If

            'Ermittlung ExportTimestamp
            If OptTimestampJa.Checked = True Then
                ' Unlike the flags above, this uses Else, so any state other than OptTimestampJa
                ' checked yields 0.
                _ExportTimestamp = 1
            Else
                _ExportTimestamp = 0
            End If

            ' The conversions run only after all values are determined; their own order does not
            ' matter, only the WriteLine order below does.
            _EtbStartModus = ToBase64(_EtbStartModus)
            _EtbVerdichtung = ToBase64(_EtbVerdichtung)
            _EtbSemiBuchung = ToBase64(_EtbSemiBuchung)
            _EtbSemiBuchungReplace = ToBase64(_EtbSemiBuchungReplace)
            _EtbSemiStammdaten = ToBase64(_EtbSemiStammdaten)
            _EtbSemiStammReplace = ToBase64(_EtbSemiStammReplace)
            _ExportCSV = ToBase64(_ExportCSV)
            _ExportTXT = ToBase64(_ExportTXT)
            _ExportSap = ToBase64(_ExportSap)
            _ExportXML = ToBase64(_ExportXML)
            _ExportSQL = ToBase64(_ExportSQL)
            _ExportJSON = ToBase64(_ExportJSON)
            _LizenzFibu = ToBase64(_LizenzFibu)
            _LizenzKost = ToBase64(_LizenzKost)
            _LizenzLohn = ToBase64(_LizenzLohn)
            _LizenzAnlag = ToBase64(_LizenzAnlag)
            _LizenzIndiv = ToBase64(_LizenzIndiv)
            _LizenzMandant = ToBase64(_LizenzMandant)
            ' The encoding is stored as the combo box's SelectedIndex rather than its text, so
            ' reordering the combo items changes which encoding a saved index means. SelectedIndex
            ' is -1 when nothing is selected.
            _FormatEncoding = ToBase64(CbxFormatEncoding.SelectedIndex)
            _AdminSkipStamm = ToBase64(_AdminSkipStamm)
            _AdminSkipKblatt = ToBase64(_AdminSkipKblatt)
            _AdminSkipSusa = ToBase64(_AdminSkipSusa)
            _AdminSkipOpListe = ToBase64(_AdminSkipOpListe)
            _ExportTimestamp = ToBase64(_ExportTimestamp)


            If Not Directory.Exists(PathLizenz) Then
                My.Computer.FileSystem.CreateDirectory(PathLizenz)
            End If

            ' The inner Try reports write failures with their message. Failures before it, in the
            ' conversions or the folder creation, reach the outer Catch, which shows the stack
            ' trace instead.
            Try
                Using _StreamWriterLizenz As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, _FileName), False, System.Text.Encoding.Default)
                    _StreamWriterLizenz.WriteLine(_EtbStartModus)
                    _StreamWriterLizenz.WriteLine(_EtbVerdichtung)
                    _StreamWriterLizenz.WriteLine(_EtbSemiBuchung)
                    _StreamWriterLizenz.WriteLine(_EtbSemiBuchungReplace)
                    _StreamWriterLizenz.WriteLine(_EtbSemiStammdaten)
                    _StreamWriterLizenz.WriteLine(_EtbSemiStammReplace)
                    _StreamWriterLizenz.WriteLine(_LizenzMandant)
                    _StreamWriterLizenz.WriteLine(_LizenzFibu)
                    _StreamWriterLizenz.WriteLine(_LizenzKost)
                    _StreamWriterLizenz.WriteLine(_LizenzLohn)
                    _StreamWriterLizenz.WriteLine(_LizenzAnlag)
                    _StreamWriterLizenz.WriteLine(_LizenzIndiv)
                    _StreamWriterLizenz.WriteLine(_ExportCSV)
                    _StreamWriterLizenz.WriteLine(_ExportTXT)
                    _StreamWriterLizenz.WriteLine(_ExportSap)
                    _StreamWriterLizenz.WriteLine(_ExportXML)
                    _StreamWriterLizenz.WriteLine(_ExportSQL)
                    _StreamWriterLizenz.WriteLine(_ExportJSON)
                    _StreamWriterLizenz.WriteLine(_FormatEncoding)
                    _StreamWriterLizenz.WriteLine(_AdminSkipStamm)
                    _StreamWriterLizenz.WriteLine(_AdminSkipKblatt)
                    _StreamWriterLizenz.WriteLine(_AdminSkipSusa)
                    _StreamWriterLizenz.WriteLine(_AdminSkipOpListe)
                    _StreamWriterLizenz.WriteLine(_ExportTimestamp)
                    ' Close here is followed by Dispose at End Using; disposing an already closed
                    ' writer has no further effect.
                    _StreamWriterLizenz.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

        Catch ex As Exception
            MsgBox(ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the running assembly's version in TxtVersion and the last write date of
    ''' DesktopTools.exe from the application folder in TxtStand, in the current culture's short
    ''' date format.
    ''' </summary>
    Private Sub Versionsnummern()
        Dim _AssmemblyVersion As String
        Dim _File As FileInfo
        Dim _FileDatestamp As String
        Dim _FilePath As String

        'Pfad auslesen zur Datei DesktopTools.exe 
        _FilePath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "DesktopTools.exe")
        ' The path is built from the application folder, independent of the current working
        ' directory.
        _File = FileIO.FileSystem.GetFileInfo(_FilePath)

        _AssmemblyVersion = My.Application.Info.Version.ToString
        ' The date shown is the file's last write time. For a missing file, FileInfo reports a
        ' placeholder date in the year 1601 instead of failing.
        _FileDatestamp = _File.LastWriteTime.ToShortDateString

        'in Textbox anzeigen
        TxtVersion.Text = _AssmemblyVersion
        TxtStand.Text = _FileDatestamp

    End Sub


    ''' <summary>
    ''' Mandanten auslesen, einzelne laden
    ''' </summary>
    Private Sub MandantenEinlesen()
        Dim _MandantenNr As Int64
        Dim _StringReaded As String
        Dim _CurrentLine As String
        Dim Mandantendaten As List(Of String) = New List(Of String)
        Dim _DataPerLine() As String
        Dim _Line As Int64

        ' The dialog starts in the Config folder below the current working directory, which can
        ' differ from the application folder Versionsnummern uses.
        Using _OpenFileDialog As New OpenFileDialog

            _OpenFileDialog.InitialDirectory = System.IO.Path.Combine(Directory.GetCurrentDirectory(), "Config")
            _OpenFileDialog.Filter = "Mandantendateien (Mand*.ini)|Mand*.ini"

            If _OpenFileDialog.ShowDialog = DialogResult.OK Then
                TxtMandantLoadFile.Text = _OpenFileDialog.FileName

                ' The displayed path drops the dialog's start folder, so C:\App\Config\Mand1.ini
                ' shows as \Mand1.ini. A file chosen elsewhere keeps its full path, because
                ' Replace compares case-sensitively and only removes an exact match.
                TxtMandantLoadFile.Text = Replace(TxtMandantLoadFile.Text, _OpenFileDialog.InitialDirectory, "")

                ' The table is cleared before the file is read, so a failed read leaves an empty
                ' or partial list.
                ' Mono's grid misses rows added to its table after a clear, so it is unbound meanwhile.
                DgvMandantenExport.DataSource = Nothing
                DtlMandantenAutomatik.Rows.Clear()

                Try
                    ' All lines are read into Mandantendaten before any is parsed, so an I/O error
                    ' adds no rows. A parse error on a later line keeps the rows added before it.
                    Using Reader As StreamReader = FileIO.FileSystem.OpenTextFileReader(_OpenFileDialog.FileName, System.Text.Encoding.Default)
                        While Reader.Peek <> -1
                            _CurrentLine = Reader.ReadLine()
                            Mandantendaten.Add(_CurrentLine)
                        End While
                        Reader.Close()
                    End Using

                    TxtMandantLoadFile.Text = TxtMandantLoadFile.Text

                    For _Line = 0 To Mandantendaten.Count - 1
                        ' Only the first ";" field of each line is used, so a line "X;Y"
                        ' contributes only X. That field goes through FromBase64 and is converted
                        ' to Int64, and a value that does not convert ends the loop in the Catch.
                        _DataPerLine = Split(Mandantendaten(_Line), ";")
                        _MandantenNr = FromBase64(_DataPerLine(0))
                        ' Each line adds one table row holding only the client number as its first
                        ' value.
                        DtlMandantenAutomatik.Rows.Add(_MandantenNr)
                    Next

                Catch ex As Exception
                    ' The same message covers unreadable files and bad content; the exception
                    ' detail is not shown.
                    MessageBox.Show("Keine gültige Mandantendatei vorhanden", "Kritischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                ' Rebinding happens after the Try, so the grid is reattached whether loading
                ' succeeded or failed.
                DgvMandantenExport.DataSource = DtlMandantenAutomatik
                DgvMandantenExport.BorderStyle = BorderStyle.None
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Saves the grid rows to a file chosen in a save dialog, in the same format as
    ''' ExportMandanten: each row's cells are joined with ";" and passed through ToBase64. There is
    ''' no Try here, so a write error propagates out of this method.
    ''' </summary>
    Private Sub MandantenSpeichern()
        Dim _DelTrennzeichen As String = ";"
        Dim _DelFilePath As String

        Using _SaveFileDialog As SaveFileDialog = New SaveFileDialog()

            _SaveFileDialog.InitialDirectory = System.IO.Path.Combine(Directory.GetCurrentDirectory(), "Config")
            _SaveFileDialog.Filter = "Mandantendateien (Mand*.ini)|Mand*.ini"

            If _SaveFileDialog.ShowDialog = DialogResult.OK Then

                _DelFilePath = _SaveFileDialog.FileName

                Dim dataRows = (
                From row In DgvMandantenExport.Rows.Cast(Of DataGridViewRow)()
                Where Not row.IsNewRow
                Select Array.ConvertAll(row.Cells.Cast(Of DataGridViewCell).ToArray(), Function(c) If(c.Value IsNot Nothing, c.Value.ToString(), ""))
            )


                Using _StreamWriterAddressList As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(_DelFilePath, False, System.Text.Encoding.Default)
                    For Each _Daten As String() In dataRows
                        _StreamWriterAddressList.WriteLine(ToBase64(String.Join(_DelTrennzeichen, _Daten)))
                    Next
                End Using

                TxtMandantLoadFile.Text = _DelFilePath

                ' The displayed name is shortened as in MandantenEinlesen by removing the dialog's
                ' start folder from the path.
                TxtMandantLoadFile.Text = Replace(_DelFilePath,
                    _SaveFileDialog.InitialDirectory, "")
            End If
        End Using


    End Sub

    ''' <summary>
    ''' Copies every top-level .ini and .tko file in PathLizenz into its Safe subfolder. Each copy's
    ''' name gets the time as yyyy-MM-dd_HH-mm-ss plus "_ETB_" as a prefix, so Mandanten.ini becomes
    ''' &lt;time&gt;_ETB_Mandanten.ini. The time is taken once before the loops, so all copies of
    ''' one run share the same prefix.
    ''' </summary>
    Private Sub Sicherung()

        Dim _FileName As String
        Dim _BackupName As String
        Dim _Spaeter As Date = Date.Now
        Dim _DateiReNr = _Spaeter.ToString("yyyy-MM-dd_HH-mm-ss")

        ' Safe lies inside PathLizenz, but both searches below are top-level only, so earlier
        ' backups are never copied again.
        Dim _FolderSave As String = System.IO.Path.Combine(PathLizenz, "Safe")

        If Not Directory.Exists(_FolderSave) Then
            FileIO.FileSystem.CreateDirectory(_FolderSave)
        End If

        'einzeln kopieren für Fibu
        For Each _FileName In FileIO.FileSystem.GetFiles(PathLizenz, FileIO.SearchOption.SearchTopLevelOnly, "*.ini")
            _FileName = FileIO.FileSystem.GetName(_FileName)
            _BackupName = _DateiReNr & "_ETB_" & _FileName.ToString
            ' Overwrite is True, so two backups within the same second replace the earlier copies
            ' instead of failing.
            FileIO.FileSystem.CopyFile(System.IO.Path.Combine(PathLizenz, _FileName), System.IO.Path.Combine(_FolderSave, _BackupName), True)

        Next

        'einzeln kopieren für Lohn
        For Each _FileName In FileIO.FileSystem.GetFiles(PathLizenz, FileIO.SearchOption.SearchTopLevelOnly, "*.tko")
            _FileName = FileIO.FileSystem.GetName(_FileName)
            _BackupName = _DateiReNr & "_ETB_" & _FileName.ToString
            FileIO.FileSystem.CopyFile(System.IO.Path.Combine(PathLizenz, _FileName), System.IO.Path.Combine(_FolderSave, _BackupName), True)
        Next

    End Sub

    ''' <summary>
    ''' Replaces the search text in column 1 of each path row, leaving column 0 unchanged. Start 1
    ''' and count -1 replace all matches case-sensitively, so searching C:\Daten in C:\Daten\Fibu
    ''' gives the replacement text followed by \Fibu.
    ''' </summary>
    Private Sub ReplacePfade()
        Dim _SearchText As String
        Dim _ReplaceText As String
        Dim _Pos As Int32

        _SearchText = TxtPfadeSuche.Text
        _ReplaceText = TxtPfadeErsetze.Text

        For _Pos = 0 To DgvPfadeExport.RowCount - 1
            ' The editing placeholder row is the grid's last row, so the loop stops there.
            If DgvPfadeExport.Rows(_Pos).IsNewRow Then Exit For
            DgvPfadeExport.Rows(_Pos).Cells(1).Value = Replace(DgvPfadeExport.Rows(_Pos).Cells(1).Value, _SearchText,
                                                               _ReplaceText, 1, -1)
        Next

    End Sub

    Private Sub BtnAbbruch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAbbruch.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the exports in this order, then shows the restart notice and closes the form. The
    ''' exports in this file catch and display their own write errors, so the notice appears even
    ''' after one of them failed.
    ''' </summary>
    Private Sub BtnSpeichern_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSpeichern.Click
        ExportLizenzTko()    'Lizenzdaten speichen
        ExportEinstellungen()    'Einstellungen und Parameter speichern
        ExportManuell()
        ExportAutomatik()
        ExportUser()
        ExportMandanten()
        ExportPfadangaben()
        MessageBox.Show("Einstellungen gespeichert. Änderungen werden erst nach einem Neustart wirksam.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The No options only hide the replacement box and keep its text; ExportEinstellungen writes
    ''' an empty replacement for No regardless.
    ''' </summary>
    Private Sub OptSemiStammdatenNein_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptSemiStammdatenNein.CheckedChanged
        TxtSemiStammReplace.Visible = False
    End Sub

    Private Sub OptSemiBuchungNein_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptSemiBuchungNein.CheckedChanged
        TxtSemiBuchungReplace.Visible = False
    End Sub

    ''' <summary>
    ''' Yes both shows and enables the box, so it is editable even if it was disabled before.
    ''' </summary>
    Private Sub OptSemiStammdatenJa_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptSemiStammdatenJa.CheckedChanged
        TxtSemiStammReplace.Visible = True
        TxtSemiStammReplace.Enabled = True
    End Sub

    Private Sub OptSemiBuchungJa_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptSemiBuchungJa.CheckedChanged
        TxtSemiBuchungReplace.Visible = True
        TxtSemiBuchungReplace.Enabled = True
    End Sub

    ''' <summary>
    ''' The button caption is the state. "Klartext" unmasks user and password and unlocks the
    ''' customer address fields. "Verschlüsselt" masks and locks them again, and any other caption
    ''' changes nothing.
    ''' </summary>
    Private Sub BtnKlartextUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnKlartextUser.Click

        If BtnKlartextUser.Text = "Klartext" Then
            TxtUser.PasswordChar = ""
            TxtPasswort.PasswordChar = ""

            TxtKundenNr.Enabled = True
            TxtName1.Enabled = True
            TxtName2.Enabled = True
            TxtStrasse.Enabled = True
            TxtPlzOrt.Enabled = True
            BtnKlartextUser.Text = "Verschlüsselt"

        ElseIf BtnKlartextUser.Text = "Verschlüsselt" Then
            TxtUser.PasswordChar = "*"
            TxtPasswort.PasswordChar = "*"


            TxtKundenNr.Enabled = False
            TxtName1.Enabled = False
            TxtName2.Enabled = False
            TxtStrasse.Enabled = False
            TxtPlzOrt.Enabled = False
            BtnKlartextUser.Text = "Klartext"
        End If



    End Sub

    '##### Freie Felder für Manuellen Start auf Automatik 
    Private Sub ChkBoxManIndiv1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv1.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv1.Checked = True Then
            ' Each of the eight manual checkboxes enables or disables only its own text field; the
            ' text stays when the field is disabled.
            TxtManIndiv1.Enabled = True
        ElseIf ChkBoxManIndiv1.Checked = False Then
            TxtManIndiv1.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv2.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv2.Checked = True Then
            TxtManIndiv2.Enabled = True
        ElseIf ChkBoxManIndiv2.Checked = False Then
            TxtManIndiv2.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv3.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv3.Checked = True Then
            TxtManIndiv3.Enabled = True
        ElseIf ChkBoxManIndiv3.Checked = False Then
            TxtManIndiv3.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv4.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv4.Checked = True Then
            TxtManIndiv4.Enabled = True
        ElseIf ChkBoxManIndiv4.Checked = False Then
            TxtManIndiv4.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv5_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv5.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv5.Checked = True Then
            TxtManIndiv5.Enabled = True
        ElseIf ChkBoxManIndiv5.Checked = False Then
            TxtManIndiv5.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv6_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv6.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv6.Checked = True Then
            TxtManIndiv6.Enabled = True
        ElseIf ChkBoxManIndiv6.Checked = False Then
            TxtManIndiv6.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv7_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv7.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv7.Checked = True Then
            TxtManIndiv7.Enabled = True
        ElseIf ChkBoxManIndiv7.Checked = False Then
            TxtManIndiv7.Enabled = False
        End If
    End Sub
    Private Sub ChkBoxManIndiv8_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBoxManIndiv8.CheckedChanged
        'Checkbox Manuell
        If ChkBoxManIndiv8.Checked = True Then
            TxtManIndiv8.Enabled = True
        ElseIf ChkBoxManIndiv8.Checked = False Then
            TxtManIndiv8.Enabled = False
        End If
    End Sub

    'Indivualfelder Mandant
    Private Sub TxtManIndiv1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtManIndiv1.TextChanged
        'Vorbelegung durch Kopieren des Textes
        TxtAutoIndiv1.Text = TxtManIndiv1.Text

        'Einblenden CheckBox
        If TxtManIndiv1.Text <> "" Then
            ' Every change copies the manual text into TxtAutoIndiv1 first, so the automatic field
            ' mirrors it. Clearing the manual text also disables and unchecks ChkBoxAutoIndiv1, so
            ' an empty field cannot stay selected for automatic start.
            ChkBoxAutoIndiv1.Enabled = True
        ElseIf TxtManIndiv1.Text = "" Then
            ChkBoxAutoIndiv1.Enabled = False
            ChkBoxAutoIndiv1.Checked = False
        End If

    End Sub

End Class
