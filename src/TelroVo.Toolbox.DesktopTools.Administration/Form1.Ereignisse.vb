' Keeps a manually typed value in each of fields 2 to 8 mirrored into its matching auto text box,
' and enables that field's checkbox only while the value is non-empty. Makes the six export-format
' checkboxes act as a single choice: checking one clears the other five. Forwards the load, save
' and replace buttons to their routines, and releases the designer component container when the
' form is disposed.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base class dispose its own resources even if releasing the
        ' component container throws.
        Try
            ' Components are released only on an explicit dispose, and only when a container was
            ' created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    Private Sub TxtManIndiv2_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv2.TextChanged
        ' The copy runs on every keystroke, so the auto box always holds the full current manual
        ' text, including an empty string after clearing.
        TxtAutoIndiv2.Text = TxtManIndiv2.Text

        ' The two branches are exact complements, so exactly one runs on every change.
        If TxtManIndiv2.Text <> "" Then
            ChkBoxAutoIndiv2.Enabled = True
        ElseIf TxtManIndiv2.Text = "" Then
            ' Disabling alone would leave an earlier tick in place, so the box is also unchecked;
            ' an empty field can never stay selected.
            ChkBoxAutoIndiv2.Enabled = False
            ChkBoxAutoIndiv2.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Fields 3 to 8 repeat the field 2 pattern, each wired only to its own TxtAuto and ChkBoxAuto
    ''' pair, so a change to the pattern must be made in all seven handlers.
    ''' </summary>
    Private Sub TxtManIndiv3_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv3.TextChanged
        TxtAutoIndiv3.Text = TxtManIndiv3.Text

        If TxtManIndiv3.Text <> "" Then
            ChkBoxAutoIndiv3.Enabled = True
        ElseIf TxtManIndiv3.Text = "" Then
            ChkBoxAutoIndiv3.Enabled = False
            ChkBoxAutoIndiv3.Checked = False
        End If
    End Sub

    Private Sub TxtManIndiv4_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv4.TextChanged
        TxtAutoIndiv4.Text = TxtManIndiv4.Text

        If TxtManIndiv4.Text <> "" Then
            ChkBoxAutoIndiv4.Enabled = True
        ElseIf TxtManIndiv4.Text = "" Then
            ChkBoxAutoIndiv4.Enabled = False
            ChkBoxAutoIndiv4.Checked = False
        End If
    End Sub

    Private Sub TxtManIndiv5_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv5.TextChanged
        TxtAutoIndiv5.Text = TxtManIndiv5.Text

        If TxtManIndiv5.Text <> "" Then
            ChkBoxAutoIndiv5.Enabled = True
        ElseIf TxtManIndiv5.Text = "" Then
            ChkBoxAutoIndiv5.Enabled = False
            ChkBoxAutoIndiv5.Checked = False
        End If

    End Sub

    Private Sub TxtManIndiv6_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv6.TextChanged
        TxtAutoIndiv6.Text = TxtManIndiv6.Text

        If TxtManIndiv6.Text <> "" Then
            ChkBoxAutoIndiv6.Enabled = True
        ElseIf TxtManIndiv6.Text = "" Then
            ChkBoxAutoIndiv6.Enabled = False
            ChkBoxAutoIndiv6.Checked = False
        End If
    End Sub

    Private Sub TxtManIndiv7_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv7.TextChanged
        TxtAutoIndiv7.Text = TxtManIndiv7.Text

        If TxtManIndiv7.Text <> "" Then
            ChkBoxAutoIndiv7.Enabled = True
        ElseIf TxtManIndiv7.Text = "" Then
            ChkBoxAutoIndiv7.Enabled = False
            ChkBoxAutoIndiv7.Checked = False
        End If
    End Sub

    Private Sub TxtManIndiv8_TextChanged(sender As Object, e As EventArgs) Handles TxtManIndiv8.TextChanged
        TxtAutoIndiv8.Text = TxtManIndiv8.Text

        If TxtManIndiv8.Text <> "" Then
            ChkBoxAutoIndiv8.Enabled = True
        ElseIf TxtManIndiv8.Text = "" Then
            ChkBoxAutoIndiv8.Enabled = False
            ChkBoxAutoIndiv8.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' The button handlers only delegate, so the behaviour of loading, saving and replacing is
    ''' changed in the called routines, not here.
    ''' </summary>
    Private Sub BtnMandantLoadFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMandantLoadFile.Click
        MandantenEinlesen()
    End Sub

    Private Sub BtnMandantSaveFile_Click(sender As Object, e As EventArgs) Handles BtnMandantSaveFile.Click
        MandantenSpeichern()
    End Sub

    Private Sub BtnReplace_Click(sender As Object, e As EventArgs) Handles BtnReplace.Click
        ReplacePfade()
    End Sub

    Private Sub ChkBoxExportCsv_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportCsv.CheckedChanged
        ' Only a change to checked acts; when the user unchecks the selected format, nothing
        ' happens and no format stays selected.
        If ChkExportCsv.Checked = True Then
            ' Assigning the same value raises no further CheckedChanged, because CheckBox raises
            ' the event only when the value actually changes.
            ChkExportCsv.Checked = True
            ' Each False assignment that changes a box raises that box's handler, which sees an
            ' unchecked state and does nothing, so there is no recursion. For example, with Csv
            ' checked and the user checking Json, the Json handler clears Csv, and the Csv handler
            ' then returns at once.
            ChkExportTxt.Checked = False
            ChkExportJson.Checked = False
            ChkExportSap.Checked = False
            ChkExportSql.Checked = False
            ChkExportXml.Checked = False
        End If
    End Sub
    Private Sub ChkBoxExportTxt_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportTxt.CheckedChanged
        If ChkExportTxt.Checked = True Then
            ChkExportCsv.Checked = False
            ChkExportTxt.Checked = True
            ChkExportJson.Checked = False
            ChkExportSap.Checked = False
            ChkExportSql.Checked = False
            ChkExportXml.Checked = False
        End If
    End Sub


    Private Sub ChkBoxExportJson_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportJson.CheckedChanged
        If ChkExportJson.Checked = True Then
            ChkExportCsv.Checked = False
            ChkExportTxt.Checked = False
            ChkExportJson.Checked = True
            ChkExportSap.Checked = False
            ChkExportSql.Checked = False
            ChkExportXml.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Adding a seventh format means adding a False line for it to all six handlers and giving it
    ''' its own handler; otherwise two formats could be checked together.
    ''' </summary>
    Private Sub ChkExportSap_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportSap.CheckedChanged
        If ChkExportSap.Checked = True Then
            ChkExportCsv.Checked = False
            ChkExportTxt.Checked = False
            ChkExportJson.Checked = False
            ChkExportSap.Checked = True
            ChkExportSql.Checked = False
            ChkExportXml.Checked = False
        End If
    End Sub

    Private Sub ChkExportSql_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportSql.CheckedChanged
        If ChkExportSql.Checked = True Then
            ChkExportCsv.Checked = False
            ChkExportTxt.Checked = False
            ChkExportJson.Checked = False
            ChkExportSap.Checked = False
            ChkExportSql.Checked = True
            ChkExportXml.Checked = False
        End If
    End Sub

    Private Sub ChkExportXml_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportXml.CheckedChanged
        If ChkExportXml.Checked = True Then
            ChkExportCsv.Checked = False
            ChkExportTxt.Checked = False
            ChkExportJson.Checked = False
            ChkExportSap.Checked = False
            ChkExportSql.Checked = False
            ' Every handler assigns True to its own sender in its list, which keeps the six blocks
            ' identical in shape and has no effect.
            ChkExportXml.Checked = True
        End If
    End Sub

End Class
