' Handles the conversion form's menu commands and the selection controls that shape an export. The
' menu handlers pass the form's field values to Analyse to build a client template, open the help
' PDF and the About form, and start the balance-matching tool. The prefix checkbox switches prefix
' defaults and account-length settings depending on the provider name chosen in
' CbxThirdPartyProvider. The area checkboxes form a group under ChkFibu: checking a detail checks
' ChkFibu, and clearing the last one clears it. After every change, Set_BtnAufbereitung enables
' the processing button only while at least one area is selected.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.

    Private Sub CbxPeriodeBis_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CbxPeriodeBis.SelectedIndexChanged
        ' The check compares list positions, not values, so the items in both period lists must be
        ' in the same ascending order. When Bis lies before Von, Bis is reset to index 15, so that
        ' list must hold at least 16 entries.
        If CbxPeriodeBis.SelectedIndex < CbxPeriodeVon.SelectedIndex Then
            Dim message As String
            Dim caption As String
            Dim buttons As MessageBoxButtons
            Dim result As DialogResult
            message = "Die Periode - Bis - darf nicht kleiner sein als die Periode - Von -"
            caption = "Hinweis"
            buttons = MessageBoxButtons.OK
            result = MessageBox.Show(message, caption, buttons, MessageBoxIcon.Information)
            CbxPeriodeBis.SelectedIndex = 15
        End If
    End Sub

    ''' <summary>
    ''' Passes the raw field contents straight through without checking them here. The fiscal-year
    ''' dates go as short-date strings in the current culture, and the two tax settings go as list
    ''' indices rather than item text.
    ''' </summary>
    Private Sub MandantenvorlageErstellenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MandantenvorlageErstellenToolStripMenuItem.Click
        Dim analyse As New Analyse
        analyse.CreateMandantenvorlage(tsTxtImportPath.Text, _
                                       TxtMandantNummer.Text, _
                                       TxtMandantNummerNeu.Text, _
                                       CbxSkrAlt.SelectedItem, _
                                       CbxSkrAltLaengeSachkonten.SelectedItem, _
                                       CbxSkrAltLaengePersonenkonten.SelectedItem, _
                                       dtpWjVon.Value.ToShortDateString, _
                                       dtpWjBis.Value.ToShortDateString, _
                                       TxtAltSvSach1.Text, _
                                       TxtAltSvSach2.Text, _
                                       TxtAltSvDebitor1.Text, _
                                       TxtAltSvDebitor2.Text, _
                                       TxtAltSvKreditor1.Text, _
                                       TxtAltSvKreditor2.Text, _
                                       CbxVersteuerungsArt.SelectedIndex, _
                                       CbxVersteuerungsZeitraum.SelectedIndex, _
                                       TxtVonSach.Text, _
                                       TxtBisSach.Text, _
                                       TxtDiffSach.Text, _
                                       TxtVonDebitor.Text, _
                                       TxtBisDebitor.Text, _
                                       TxtDiffDebitoren.Text, _
                                       TxtVonKreditor.Text, _
                                       TxtBisKreditor.Text, _
                                       TxtDiffKreditoren.Text, _
                                       CbxSkrNeu.SelectedItem, _
                                       CbxSkrNeuLaengeSachkonten.SelectedItem, _
                                       CbxSkrNeuLaengePersonenkonten.SelectedItem)

    End Sub

    ''' <summary>
    ''' Show opens the About form without blocking, so the main form stays usable.
    ''' </summary>
    Private Sub InfoÜberToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InfoÜberToolStripMenuItem.Click
        AboutForm.Show()
    End Sub

    Private Sub HilfeToolStripMenuItem_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles HilfeToolStripMenuItem.Click
        ' Any failure goes to the same catch: a missing file, or no program registered to open
        ' PDFs.
        Try
            ' The path is resolved from the executable's folder, not the current working
            ' directory.
            Dim pdf As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", "desktoptools_gdpdukonverter.pdf")
            Process.Start(pdf)
        Catch ex As Exception
            MessageBox.Show("Dokumentation nicht vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The labels are shown for every provider. A provider not named in either list changes nothing
    ''' else, and the Sage branch ignores whether the box is checked.
    ''' </summary>
    Private Sub ChkPraefixJN_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkPraefixJN.CheckedChanged
        Label15.Visible = True
        Label16.Visible = True
        If CbxThirdPartyProvider.SelectedItem = "Sage50" _
            Or CbxThirdPartyProvider.SelectedItem = "Sage100" _
            Or CbxThirdPartyProvider.SelectedItem = "Sage - Office Line" Then
            ChkPraefixJN.Text = "Buchstaben ersetzen"
            TxtPraefixDebitoren.Text = "1"
            TxtPraefixKreditoren.Text = "7"
            TxtPraefixDebitoren.Enabled = True
            TxtPraefixKreditoren.Enabled = True
            CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrNeuLaengePersonenkonten.SelectedIndex
        ElseIf CbxThirdPartyProvider.SelectedItem = "eGECKO" _
            Or CbxThirdPartyProvider.SelectedItem = "Navision" _
            Or CbxThirdPartyProvider.SelectedItem = "MicrosoftDynamicsDE" _
            Or CbxThirdPartyProvider.SelectedItem = "Microsoft Dynamics" _
            Or CbxThirdPartyProvider.SelectedItem = "pds" _
            Or CbxThirdPartyProvider.SelectedItem = "Sage - Classic Line" _
            Or CbxThirdPartyProvider.SelectedItem = "Sage - New Classic" _
            Or CbxThirdPartyProvider.SelectedItem = "SAP Business One" _
            Or CbxThirdPartyProvider.SelectedItem = "SAP R/3" Then
            ChkPraefixJN.Enabled = True
            If ChkPraefixJN.Checked Then
                ChkPraefixJN.Text = "Ziffer voranstellen"
                TxtPraefixDebitoren.Text = "1"
                TxtPraefixKreditoren.Text = "7"
                TxtPraefixDebitoren.Enabled = True
                TxtPraefixKreditoren.Enabled = True
                ' Each check adds one to the current personal-account length index, up to the
                ' last entry, to make room for the prefix digit. Both SKR groups are locked so the
                ' lengths cannot be changed while the prefix is active.
                CbxSkrNeuLaengePersonenkonten.SelectedIndex = Math.Min(CbxSkrNeuLaengePersonenkonten.SelectedIndex + 1, CbxSkrNeuLaengePersonenkonten.Items.Count - 1)
                GrpSkrAlt.Enabled = False
                GrpSkrNeu.Enabled = False
            ElseIf Not ChkPraefixJN.Checked Then
                ChkPraefixJN.Text = "Keine Ziffer voran"
                ' Clearing the prefixes here does not trigger the refill in the TextChanged
                ' handlers, because those refill only while the box is checked.
                TxtPraefixDebitoren.Text = ""
                TxtPraefixKreditoren.Text = ""
                TxtPraefixDebitoren.Enabled = False
                TxtPraefixKreditoren.Enabled = False
                ' The personal-account length is realigned to the Sachkonten length rather than
                ' decremented, so repeated toggling cannot drift it further than one step.
                CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrNeuLaengeSachkonten.SelectedIndex
                GrpSkrAlt.Enabled = True
                GrpSkrNeu.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' While the prefix is active, an emptied field is refilled with its default and selected, so
    ''' the next keystroke replaces it. Setting Text raises this event again, but the text is no
    ''' longer empty, so it stops there.
    ''' </summary>
    Private Sub TxtPraefixDebitoren_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtPraefixDebitoren.TextChanged
        If ChkPraefixJN.Checked Then
            If TxtPraefixDebitoren.Text = "" Then
                TxtPraefixDebitoren.Text = "1"
                TxtPraefixDebitoren.SelectAll()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Mirrors the debtor handler, with 7 as the creditor default.
    ''' </summary>
    Private Sub TxtPraefixKreditoren_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtPraefixKreditoren.TextChanged
        If ChkPraefixJN.Checked Then
            If TxtPraefixKreditoren.Text = "" Then
                TxtPraefixKreditoren.Text = "7"
                TxtPraefixKreditoren.SelectAll()
            End If
        End If
    End Sub

    Private Sub SaldenabgleichManuellToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaldenabgleichManuellToolStripMenuItem.Click
        ' Unlike the help PDF, the tool is looked up in the current working directory. If it is
        ' not found there, the click does nothing and shows no message.
        Dim saldenabgleich = Path.Combine(Directory.GetCurrentDirectory(), "TelroVo.Toolbox.Saldenabgleich.exe")
        If File.Exists(saldenabgleich) Then
            Process.Start(saldenabgleich)
        End If
    End Sub

#Region "Set checkboxes"

    ''' <summary>
    ''' Runs on the Click event, not CheckedChanged, so setting ChkFibu.Checked in code (as the
    ''' detail handlers do) does not repeat the provider setup. Only a user click, or an explicit
    ''' click call, applies the provider's control settings.
    ''' </summary>
    Private Sub ChkFibu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkFibu.Click
        If ChkFibu.Checked Then
            With thirdPartyProvidersImport
                Dim thirdPartyProvider As IThirdPartyProvider
                thirdPartyProvider = .SetControls(CbxThirdPartyProvider.SelectedItem)
                SetControlsProviders(thirdPartyProvider)
            End With
        Else
            ' Each assignment fires that box's CheckedChanged handler, which rechecks the group
            ' and the button. ChkAnlag is not part of the group and keeps its state.
            ChkDebitoren.Checked = ChkFibu.Checked
            ChkKreditoren.Checked = ChkFibu.Checked
            ChkSachkonten.Checked = ChkFibu.Checked
            ChkBuchungen.Checked = ChkFibu.Checked
            ChkSaldenlisten.Checked = ChkFibu.Checked
            ChkOpListen.Checked = ChkFibu.Checked
        End If
        ' Evaluated after the cascade, so the button reflects the final state. It can stay enabled
        ' when ChkAnlag alone remains checked.
        Set_BtnAufbereitung()
    End Sub

    ''' <summary>
    ''' Checking any detail area implies the financial-accounting group. Unchecking one clears the
    ''' group only when no detail is left; the five handlers below follow the same pattern.
    ''' </summary>
    Private Sub ChkKreditoren_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkKreditoren.CheckedChanged
        If ChkKreditoren.Checked Then
            ChkFibu.Checked = True
        Else
            Set_ChkFibu_Sammel()
        End If
        Set_BtnAufbereitung()
    End Sub

    Private Sub ChkDebitoren_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkDebitoren.CheckedChanged
        If ChkDebitoren.Checked Then
            ChkFibu.Checked = True
        Else
            Set_ChkFibu_Sammel()
        End If
        Set_BtnAufbereitung()
    End Sub

    Private Sub ChkSachkonten_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkSachkonten.CheckedChanged
        If ChkSachkonten.Checked Then
            ChkFibu.Checked = True
        Else
            Set_ChkFibu_Sammel()
        End If
        Set_BtnAufbereitung()
    End Sub

    Private Sub ChkSaldenlisten_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkSaldenlisten.CheckedChanged
        If ChkSaldenlisten.Checked Then
            ChkFibu.Checked = True
        Else
            Set_ChkFibu_Sammel()
        End If
        Set_BtnAufbereitung()
    End Sub

    Private Sub ChkBuchungen_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBuchungen.CheckedChanged
        If ChkBuchungen.Checked Then
            ChkFibu.Checked = True
        Else
            Set_ChkFibu_Sammel()
        End If
        Set_BtnAufbereitung()
    End Sub

    ''' <summary>
    ''' Last of the six detail areas that Set_ChkFibu_Sammel and the ChkFibu cascade cover.
    ''' </summary>
    Private Sub ChkOpListen_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkOpListen.CheckedChanged
        If ChkOpListen.Checked Then
            ChkFibu.Checked = True
        Else
            Set_ChkFibu_Sammel()
        End If
        Set_BtnAufbereitung()
    End Sub

    ''' <summary>
    ''' Fixed-asset export sits outside the ChkFibu group, so it only affects the button.
    ''' </summary>
    Private Sub ChkAnlag_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkAnlag.CheckedChanged
        Set_BtnAufbereitung()
    End Sub

    ''' <summary>
    ''' Only ever clears ChkFibu, never sets it; checking is left to the detail handlers. The six
    ''' boxes listed must match the six that ChkFibu_Click clears.
    ''' </summary>
    Private Sub Set_ChkFibu_Sammel()
        If ChkDebitoren.Checked = False _
            And ChkKreditoren.Checked = False _
            And ChkSachkonten.Checked = False _
            And ChkBuchungen.Checked = False _
            And ChkSaldenlisten.Checked = False _
            And ChkOpListen.Checked = False _
            Then
            ChkFibu.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' ChkFibu itself is not counted, so ChkFibu checked with no detail area selected still leaves
    ''' the button disabled.
    ''' </summary>
    Private Sub Set_BtnAufbereitung()
        If ChkDebitoren.Checked = False _
            And ChkKreditoren.Checked = False _
            And ChkSachkonten.Checked = False _
            And ChkBuchungen.Checked = False _
            And ChkSaldenlisten.Checked = False _
            And ChkOpListen.Checked = False _
            And ChkAnlag.Checked = False _
            Then
            BtnAufbereiten.Enabled = False
        Else
            BtnAufbereiten.Enabled = True
        End If
    End Sub

#End Region

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base form is disposed even if disposing the component
        ' container throws. The container is Nothing when the designer created no components.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
