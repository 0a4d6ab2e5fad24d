' Handles the administration form's settings page. It stores the import and export folders in a
' two-line text file, and it runs the save button that calls all the export routines. It keeps the
' output-format check boxes working as a set where exactly one is checked, and the encryption
' yes/no boxes as a pair. It enables folder creation and filters and formats the client number and
' the fiscal-year date fields. The handlers share their state only through the form's controls and
' fields, such as PathImport, PathExport, PathToolBoxData and PathLizenz.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.

    Private Sub ExportPfadangaben()
        ' The fields are updated from the text boxes before the read-only check, so they hold the
        ' new paths even when the user cancels the write below.
        PathImport = TxtPathImport.Text
        PathExport = TxtPathExport.Text
        ' An existing read-only file would make the writer fail, so the user decides first: Yes
        ' clears all attributes, No leaves the file untouched and returns without writing.
        If File.Exists(IO.Path.Combine(PathToolBoxData, DateiPfadangaben)) AndAlso My.Computer.FileSystem.GetFileInfo(IO.Path.Combine(PathToolBoxData, DateiPfadangaben)).IsReadOnly = True Then
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiPfadangaben", MessageBoxButtons.YesNo, MessageBoxIcon.Stop)
                Case DialogResult.Yes
                    File.SetAttributes(IO.Path.Combine(PathToolBoxData, DateiPfadangaben), FileAttributes.Normal)
                Case DialogResult.No
                    Exit Sub
            End Select
        End If
        Try
            ' Append is False, so the file is replaced each time; it is written in the system's
            ' default encoding.
            Using TextSchreiber = FileIO.FileSystem.OpenTextFileWriter(IO.Path.Combine(PathToolBoxData, DateiPfadangaben), False, System.Text.Encoding.Default)
                ' The file holds exactly two lines, the import folder first and the export folder
                ' second, and whatever reads it must use that order.
                TextSchreiber.WriteLine(PathImport)
                TextSchreiber.WriteLine(PathExport)
                TextSchreiber.Close()
            End Using
        Catch ex As Exception
            ' Errors are only shown, not rethrown, so the save button still continues to its
            ' restart notice after a failed write.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub SpeichernToolStripButton_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripButton.Click
        ' The four exports run in this fixed order, and the restart notice is shown afterwards
        ' whether or not the path file was written.
        Call ExportLizenzTko()
        Call ExportEinstellungen()
        Call ExportSKR()
        Call ExportPfadangaben()
        MessageBox.Show(Text:=String.Format("Die Änderungen werden erst nach einem Neustart wirksam."),
                        caption:="Hinweis Administration GDPdU Konverter",
                        buttons:=System.Windows.Forms.MessageBoxButtons.OK,
                        icon:=System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

    Private Sub BtnPfadImport_Click(sender As Object, e As EventArgs) Handles BtnPfadImport.Click
        Using FolderBrowserDialogAkte As New FolderBrowserDialog
            FolderBrowserDialogAkte.Description = "Verzeichnis Import auswählen"
            ' The dialog opens on the folder currently typed in the box, and Cancel leaves the
            ' text unchanged.
            FolderBrowserDialogAkte.SelectedPath = TxtPathImport.Text
            FolderBrowserDialogAkte.ShowNewFolderButton = True

            If FolderBrowserDialogAkte.ShowDialog = DialogResult.OK Then
                Me.TxtPathImport.Text = FolderBrowserDialogAkte.SelectedPath
            End If
        End Using
    End Sub

    Private Sub BtnPfadExport_Click(sender As Object, e As EventArgs) Handles BtnPfadExport.Click
        Using FolderBrowserDialogAkte As New FolderBrowserDialog
            FolderBrowserDialogAkte.Description = "Verzeichnis Export auswählen"
            FolderBrowserDialogAkte.SelectedPath = TxtPathExport.Text
            FolderBrowserDialogAkte.ShowNewFolderButton = True

            If FolderBrowserDialogAkte.ShowDialog = DialogResult.OK Then
                Me.TxtPathExport.Text = FolderBrowserDialogAkte.SelectedPath
            End If
        End Using
    End Sub

    Private Sub BtnAddisonPfad_Click(sender As Object, e As EventArgs) Handles BtnPfadAddison.Click
        Using FolderBrowserDialogAkte As New FolderBrowserDialog
            FolderBrowserDialogAkte.Description = "Verzeichnis Addison auswählen"
            FolderBrowserDialogAkte.SelectedPath = TxtPPathAddisonDaten.Text
            ' Unlike the import and export pickers, this one cannot create a folder, and the
            ' chosen path is stored with a trailing backslash.
            FolderBrowserDialogAkte.ShowNewFolderButton = False

            If FolderBrowserDialogAkte.ShowDialog = DialogResult.OK Then
                Me.TxtPPathAddisonDaten.Text = FolderBrowserDialogAkte.SelectedPath & "\"
            End If
        End Using
    End Sub

    Private Sub ChkAusgabeAddison_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAusgabeAddison.CheckedChanged
        ' Setting the other boxes to False raises their handlers too; each one sees itself
        ' unchecked, skips its block, and only runs the all-false check, which finds this box
        ' checked.
        If ChkAusgabeAddison.Checked = True Then
            ChkAusgabeAddison.Checked = True
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = False
        End If
        ' When the user unchecks the only checked box, this call checks Addison again, so one
        ' output format is always selected.
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeCsv_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAusgabeCsv.CheckedChanged
        If ChkAusgabeCsv.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = True
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = False
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeTxt_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAusgabeTxt.CheckedChanged
        If ChkAusgabeTxt.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = True
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeAkte_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAusgabeAkte.CheckedChanged
        If ChkAusgabeAkte.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = True
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = False
            ' The file-output format forces file-system storage and locks the SBA option;
            ' unchecking this box unlocks the SBA option again without changing the selection.
            OptDokFilesystem.Checked = True
            OptDokSBA.Enabled = False
        Else
            OptDokSBA.Enabled = True
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeHannibal_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAusgabeHannibal.CheckedChanged
        If ChkAusgabeHannibal.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = True
            ChkAusgabeTxt.Checked = False
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub AusgabeCheckAllFalse()
        ' Addison is the fallback format: it is checked only when all five boxes are unchecked,
        ' which happens when the user clears the last checked box.
        If ChkAusgabeAddison.Checked = False And ChkAusgabeAkte.Checked = False And ChkAusgabeCsv.Checked = False And ChkAusgabeHannibal.Checked = False And ChkAusgabeTxt.Checked = False Then
            ChkAusgabeAddison.Checked = True
        End If
    End Sub

    Private Sub ChkVerschluesseltJa_CheckedChanged(sender As Object, e As EventArgs) Handles ChkVerschluesseltJa.CheckedChanged
        ' Only checking a box clears the other one, so unchecking one by hand can leave both boxes
        ' unchecked.
        If ChkVerschluesseltJa.Checked = True Then
            ChkVerschluesseltJa.Checked = True
            ChkVerschluesseltNein.Checked = False
        End If
    End Sub

    Private Sub ChkVerschluesseltNein_CheckedChanged(sender As Object, e As EventArgs) Handles ChkVerschluesseltNein.CheckedChanged
        If ChkVerschluesseltNein.Checked = True Then
            ChkVerschluesseltJa.Checked = False
            ChkVerschluesseltNein.Checked = True
        End If
    End Sub


    ''' <summary>
    ''' One handler serves both check boxes, so the create button is enabled while at least one of
    ''' them is checked.
    ''' </summary>
    Private Sub ChkFolderSkip_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFolderSkip.CheckedChanged, ChkFolderKrUmleitung.CheckedChanged
        If ChkFolderSkip.Checked = True Or ChkFolderKrUmleitung.Checked = True Then
            Me.BtnFolderCreate.Enabled = True
        Else
            Me.BtnFolderCreate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Creates the standard folders of the checked boxes in the program's Config folder, where the
    ''' chart-of-accounts redirects (KrUmleitung\Standard) and skip accounts (Skipkonten\Standard)
    ''' are read from.
    ''' </summary>
    Private Sub BtnFolderCreate_Click(sender As Object, e As EventArgs) Handles BtnFolderCreate.Click
        ' CreateDirectory also builds missing parent folders and does nothing if the folder
        ' already exists, so clicking the button again is harmless.
        If ChkFolderSkip.Checked = True Then
            Directory.CreateDirectory(Path.Combine(PathLizenz, "Skipkonten", "Standard"))
        End If
        If ChkFolderKrUmleitung.Checked = True Then
            Directory.CreateDirectory(Path.Combine(PathLizenz, "KrUmleitung", "Standard"))
        End If
    End Sub

    Private Sub TxtMandant_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMandant.KeyPress

        ' Only keystrokes are filtered: digits (48–57) and backspace (8) pass, and every other
        ' character is discarded by setting Handled.
        Select Case Asc(e.KeyChar)
            Case 48 To 57
            Case 8
                ' Backspace 
            Case Else

                e.Handled = True
        End Select

    End Sub

    Private Sub TxtMandant_TextChanged(sender As Object, e As EventArgs) Handles TxtMandant.TextChanged
        ' Only an empty text or exactly "0" is replaced with 1. The text is then selected, so the
        ' next digit typed overwrites it. For example, deleting the last digit leaves "" and the
        ' box shows a selected 1.
        If TxtMandant.Text = "" Or TxtMandant.Text = "0" Then
            TxtMandant.Text = 1
            TxtMandant.SelectAll()
        Else
            If TxtMandant.Text <> "" Then
                TxtMandant.Text = Me.TxtMandant.Text
            End If
        End If
    End Sub

    Private Sub TxtWjVon_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtWjVon.KeyPress, TxtWjBis.KeyPress

        ' Both fiscal-year boxes share this filter, which allows digits, backspace and the dot
        ' (46), so dates can be typed either with or without separators.
        Select Case Asc(e.KeyChar)
            Case 48 To 57
                ' Ziffern zulassen
            Case 8, 46
                ' Backspace, Punkt erlauben
            Case Else
                ' alle anderen Eingaben ignorieren
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Despite its name, this runs on LostFocus. Eight characters without dots get dots after positions 2 and 4,
    ''' so 12345678 becomes 12.34.5678. Other lengths are left as typed.
    ''' </summary>
    Private Sub TxtWjVon_LostFocus(sender As Object, e As EventArgs) Handles TxtWjVon.LostFocus
        Dim laenge As Integer
        laenge = Len(TxtWjVon.Text)

        ' A text containing a dot is never reformatted, so "1.1.2024" keeps its 8 characters and
        ' is then rejected by the length check below.
        If laenge = 8 AndAlso Not TxtWjVon.Text.Contains(".") Then
            Dim tag As String = TxtWjVon.Text.Substring(0, 2)
            Dim monat As String = TxtWjVon.Text.Substring(2, 2)
            Dim jahr As String = TxtWjVon.Text.Substring(4, 4)
            TxtWjVon.Text = tag & "." & monat & "." & jahr
        Else
            TxtWjVon.Text = TxtWjVon.Text
        End If

        ' Any text under 10 characters fails here, including an empty field. For example,
        ' "0101202" has seven characters, is not reformatted, and is cleared, and focus moves back
        ' to the box.
        If Len(TxtWjVon.Text) < 10 Then
            MessageBox.Show("Jahresanfang ungültig", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TxtWjVon.Text = ""
            TxtWjVon.Select()
        End If
    End Sub

    ''' <summary>
    ''' Same rules as the start field: runs on LostFocus, dots are inserted for eight characters without dots,
    ''' and anything under 10 characters is rejected.
    ''' </summary>
    Private Sub TxtWjBis_LostFocus(sender As Object, e As EventArgs) Handles TxtWjBis.LostFocus

        Dim laenge As Integer
        laenge = Len(TxtWjBis.Text)

        ' Here "31122024" is split into "31", "12" and "2024" and becomes "31.12.2024", which is
        ' exactly 10 characters and passes the check below.
        If laenge = 8 AndAlso Not TxtWjBis.Text.Contains(".") Then
            Dim tag As String = TxtWjBis.Text.Substring(0, 2)
            Dim monat As String = TxtWjBis.Text.Substring(2, 2)
            Dim jahr As String = TxtWjBis.Text.Substring(4, 4)
            Me.TxtWjBis.Text = tag & "." & monat & "." & jahr
        Else
            Me.TxtWjBis.Text = Me.TxtWjBis.Text
        End If

        ' Clearing the text and calling Select returns focus to this box. Leaving it empty raises
        ' the message again on the next focus loss.
        If Len(TxtWjBis.Text) < 10 Then
            MessageBox.Show("Jahresende ungültig", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.TxtWjBis.Text = ""
            Me.TxtWjBis.Select()
        End If
    End Sub

    Private Sub CbxAusgabeformat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxAusgabeformat.SelectedIndexChanged
        ' Choosing the entry at index 1 resets the document-storage box to its first entry; other
        ' choices leave that box unchanged.
        If Me.CbxAusgabeformat.SelectedIndex = 1 Then
            Me.CbxDokumentenAblage.SelectedIndex = 0
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Finally makes sure the base form is disposed even when disposing the designer
            ' components throws an exception.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
