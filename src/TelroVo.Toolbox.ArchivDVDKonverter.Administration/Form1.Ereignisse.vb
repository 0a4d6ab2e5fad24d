' Event handlers for the settings form. Three folder pickers fill the path text boxes. Five output
' check boxes act as an exclusive group that falls back to the Addison box when nothing is
' checked. The two encryption boxes exclude each other. The client-number and fiscal-year boxes
' filter keystrokes and normalise their text. Setting Checked from inside a CheckedChanged handler
' raises the other boxes' handlers, so the handlers run nested and share only the controls' state.
Option Explicit On
Imports System.Data
Imports System.Data.OleDb


Imports System.Timers
Imports System.ComponentModel

''' <summary>
''' Darstellung in ArchivDVDAdmin
''' </summary>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub BtnPfadImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPfadImport.Click
        ' The dialog opens at the path currently in the text box, and the box changes only when
        ' the user confirms with OK. Using disposes the dialog on every path.
        Using oFbd = New FolderBrowserDialog

            oFbd.Description = "Verzeichnis Import auswählen"
            oFbd.SelectedPath = Me.TxtPathImport.Text
            oFbd.ShowNewFolderButton = True

            If oFbd.ShowDialog = DialogResult.OK Then
                Me.TxtPathImport.Text = oFbd.SelectedPath
            End If
        End Using

    End Sub

    Private Sub BtnPfadExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPfadExport.Click
        Using oFbd = New FolderBrowserDialog

            oFbd.Description = "Verzeichnis Export auswählen"
            oFbd.SelectedPath = Me.TxtPathExport.Text
            oFbd.ShowNewFolderButton = True


            If oFbd.ShowDialog = DialogResult.OK Then
                Me.TxtPathExport.Text = oFbd.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' New folders cannot be created here, so only an existing folder can be chosen.
    ''' </summary>
    Private Sub BtnAddisonPfad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPfadAddison.Click
        Using oFbd = New FolderBrowserDialog

            oFbd.Description = "Verzeichnis Addison auswählen"
            oFbd.SelectedPath = Me.TxtPPathAddisonDaten.Text
            oFbd.ShowNewFolderButton = False

            If oFbd.ShowDialog = DialogResult.OK Then
                ' A trailing backslash is appended, so the stored path ends with a separator.
                Me.TxtPPathAddisonDaten.Text = oFbd.SelectedPath & "\"
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Checking this box clears the other four. Each of those boxes that changes raises its own
    ''' handler, which skips its If block and calls AusgabeCheckAllFalse. Addison is already checked
    ''' by then, so the fallback does nothing. If the user unchecks Addison, the fallback checks it
    ''' again at once.
    ''' </summary>
    Private Sub ChkAusgabeAddison_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAusgabeAddison.CheckedChanged
        If ChkAusgabeAddison.Checked = True Then
            ChkAusgabeAddison.Checked = True
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = False
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeCsv_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAusgabeCsv.CheckedChanged
        If ChkAusgabeCsv.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = True
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = False
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeTxt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAusgabeTxt.CheckedChanged
        If ChkAusgabeTxt.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = True
        End If
        AusgabeCheckAllFalse()
    End Sub


    ''' <summary>
    ''' Checking Akte forces the filesystem document option and disables SBA. When Akte is cleared,
    ''' either by the user or by another output box, the Else branch enables SBA again.
    ''' </summary>
    Private Sub ChkAusgabeAkte_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAusgabeAkte.CheckedChanged
        If ChkAusgabeAkte.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = True
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = False
            ChkAusgabeTxt.Checked = False
            OptDokFilesystem.Checked = True
            OptDokSBA.Enabled = False
        Else
            OptDokSBA.Enabled = True
        End If
        AusgabeCheckAllFalse()
    End Sub

    Private Sub ChkAusgabeHannibal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAusgabeHannibal.CheckedChanged
        If ChkAusgabeHannibal.Checked = True Then
            ChkAusgabeAddison.Checked = False
            ChkAusgabeAkte.Checked = False
            ChkAusgabeCsv.Checked = False
            ChkAusgabeHannibal.Checked = True
            ChkAusgabeTxt.Checked = False
        End If
        AusgabeCheckAllFalse()
    End Sub

    ''' <summary>
    ''' Keeps at least one output box checked. For example, if the user unchecks CSV while it is the
    ''' only checked box, all five are False and Addison is checked. Unchecking any single box
    ''' therefore switches the output to Addison.
    ''' </summary>
    Private Sub AusgabeCheckAllFalse()

        If ChkAusgabeAddison.Checked = False And
            ChkAusgabeAkte.Checked = False And
            ChkAusgabeCsv.Checked = False And
            ChkAusgabeHannibal.Checked = False And
            ChkAusgabeTxt.Checked = False Then
            ChkAusgabeAddison.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' The encryption boxes exclude each other only when one is checked. There is no fallback here,
    ''' so both can end up unchecked.
    ''' </summary>
    Private Sub ChkVerschluesseltJa_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkVerschluesseltJa.CheckedChanged
        If ChkVerschluesseltJa.Checked = True Then
            ChkVerschluesseltJa.Checked = True
            ChkVerschluesseltNein.Checked = False
        End If

    End Sub

    Private Sub ChkVerschluesseltNein_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkVerschluesseltNein.CheckedChanged
        If ChkVerschluesseltNein.Checked = True Then
            ChkVerschluesseltJa.Checked = False
            ChkVerschluesseltNein.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Key code 8 is Backspace and codes 48 to 57 are the digits 0 to 9. Setting Handled to True
    ''' stops any other character from reaching the text box.
    ''' </summary>
    Private Sub TxtMandant_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtMandant.KeyPress
        'Nur Zahlen erlauben
        Dim zahl As Integer = Asc(e.KeyChar)
        If zahl <> 8 Then
            If zahl < 48 Or zahl > 57 Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty box or a lone "0" is replaced with "1" and selected, so the next digit typed
    ''' overwrites it. The new text raises this handler again, but "1" leads to no further change.
    ''' </summary>
    Private Sub TxtMandant_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtMandant.TextChanged
        If Me.TxtMandant.Text = "" Or Me.TxtMandant.Text = "0" Then
            Me.TxtMandant.Text = "1"
            Me.TxtMandant.SelectAll()
        ElseIf Me.TxtMandant.Text <> "" Then
            Me.TxtMandant.Text = Me.TxtMandant.Text
        End If

    End Sub

    ''' <summary>
    ''' Both fiscal-year boxes share this filter. Digits, Backspace (8) and the dot (46) pass, and
    ''' every other key is suppressed.
    ''' </summary>
    Private Sub TxtWjVon_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtWjVon.KeyPress, TxtWjBis.KeyPress
        'Nur Zahlen erlauben
        Dim zahl As Integer = Asc(e.KeyChar)
        If zahl <> 8 Then
            If zahl < 48 Or zahl > 57 Then

                Select Case zahl
                    Case 8
                    Case 46
                    Case Else
                        e.Handled = True
                End Select
            End If
        End If
    End Sub


    Private Sub TxtWjVon_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtWjVon.LostFocus
        ' Eight characters with no dot are read as DDMMYYYY and split 2/2/4. For example,
        ' "31122023" becomes "31.12.2023". Day and month are not range-checked.
        If Len(Me.TxtWjVon.Text) = 8 AndAlso Not Me.TxtWjVon.Text.Contains(".") Then

            Dim strTag As String
            Dim strMonat As String
            Dim strJahr As String

            strTag = Me.TxtWjVon.Text.Substring(0, 2)
            strMonat = Me.TxtWjVon.Text.Substring(2, 2)
            strJahr = Me.TxtWjVon.Text.Substring(4, 4)

            Me.TxtWjVon.Text = strTag & "." & strMonat & "." & strJahr
        Else
            Me.TxtWjVon.Text = Me.TxtWjVon.Text
        End If

        ' After reformatting, any text shorter than 10 characters is rejected, then cleared and
        ' focused again. For example, "1.1.2023" contains dots, so it is not reformatted and fails
        ' with length 8. An empty box also shows the message. Text of 10 or more characters is
        ' accepted unchanged.
        If Len(Me.TxtWjVon.Text) < 10 Then
            MessageBox.Show("Jahresanfang ungültig", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.TxtWjVon.Text = ""
            Me.TxtWjVon.Select()
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the start date above, applied to the year-end box.
    ''' </summary>
    Private Sub TxtWjBis_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtWjBis.LostFocus
        If Len(Me.TxtWjBis.Text) = 8 AndAlso Not Me.TxtWjBis.Text.Contains(".") Then

            Dim strTag As String
            Dim strMonat As String
            Dim strJahr As String


            strTag = Me.TxtWjBis.Text.Substring(0, 2)
            strMonat = Me.TxtWjBis.Text.Substring(2, 2)
            strJahr = Me.TxtWjBis.Text.Substring(4, 4)

            Me.TxtWjBis.Text = strTag & "." & strMonat & "." & strJahr
        Else
            Me.TxtWjBis.Text = Me.TxtWjBis.Text

        End If


        ' Rejects the year-end text by the same length rule: the box is cleared and selected again
        ' after the message.
        If Len(Me.TxtWjBis.Text) < 10 Then
            MessageBox.Show("Jahresende ungültig", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.TxtWjBis.Text = ""
            Me.TxtWjBis.Select()
        End If
    End Sub


    Private Sub CbxAusgabeformat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CbxAusgabeformat.SelectedIndexChanged
        ' Only index 1 forces the document storage list to its first entry. Other indices leave
        ' that list as it is.
        If Me.CbxAusgabeformat.SelectedIndex = 1 Then
            Me.CbxDokumentenAblage.SelectedIndex = 0

        End If
    End Sub

    ''' <summary>
    ''' Components are disposed only on an explicit dispose (disposing True). The base Dispose in
    ''' Finally runs even if that throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
