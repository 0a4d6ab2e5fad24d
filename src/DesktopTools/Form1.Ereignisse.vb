' Event handlers for the main form's module checkboxes, combo boxes, toolbar, menu and filter
' fields. The shared field Abrufart is 0 while BtnAktionen runs and 1 only while BtnAutomatik runs
' Automatik(). In the Fibu, Kost, Lohn, Anlagen, client-master and Individual checkbox handlers
' shown here, Abrufart decides whether checking a module enables its controls or leaves them
' disabled. Checking a module presets its sub-checkboxes from the license values in
' parameterImport, and checking a sub-checkbox adds its tab page to TabControl1. Other handlers
' copy combo selections into labels, keep the CSV and TXT export options exclusive, filter key
' input and expand eight-digit dates.
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.

    Private Sub ChkBoxAnl_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxAnl.CheckedChanged
        ' The test covers all six module checkboxes, not only the one that raised the event, so
        ' the controls below reflect the whole selection. While any module is checked, the client
        ' number combo stays locked and a new client can be started through NeuToolStripButton.
        If ChkBoxFibu.Checked = True Or ChkBoxKost.Checked = True Or ChkBoxLohn.Checked = True Or ChkBoxAnl.Checked = True Or ChkBoxMandantenStammDaten.Checked = True Or ChkBoxIndividual.Checked = True Then
            CbxMandantNr.Enabled = False
            NeuToolStripButton.Enabled = True
            ' Abrufart 0 enables the action button and the format and program groups; 1 disables
            ' them. Any other value leaves them as they were.
            If Abrufart = 0 Then
                BtnAktionen.Enabled = True
                GroupBoxFormate.Enabled = True
                GroupBoxProgramme.Enabled = True
            ElseIf Abrufart = 1 Then
                BtnAktionen.Enabled = False
                GroupBoxFormate.Enabled = False
                GroupBoxProgramme.Enabled = False
            End If
        ElseIf ChkBoxFibu.Checked = False And ChkBoxKost.Checked = False And ChkBoxLohn.Checked = False And ChkBoxAnl.Checked = False And ChkBoxMandantenStammDaten.Checked = False And ChkBoxIndividual.Checked = False Then
            CbxMandantNr.Enabled = True
            NeuToolStripButton.Enabled = False
            BtnAktionen.Enabled = False
            GroupBoxFormate.Enabled = False
        End If
        ' The Anlagen group is enabled only for Abrufart 0, but its two sub-checkboxes are preset
        ' from the license in both modes.
        If ChkBoxAnl.Checked = True Then
            If Abrufart = 0 Then
                GroupBoxAnlag.Enabled = True
            ElseIf Abrufart = 1 Then
                GroupBoxAnlag.Enabled = False
            End If
            ' A license value of 0 unchecks and 1 checks; any other value keeps the current state.
            ' Each change raises that checkbox's own CheckedChanged event.
            If parameterImport.LizenzAnlWgStamm = 0 Then
                ChkBoxAnlWg.Checked = False
            ElseIf parameterImport.LizenzAnlWgStamm = 1 Then
                ChkBoxAnlWg.Checked = True
            End If
            If parameterImport.LizenzAnlAuswert1 = 0 Then
                ChkBoxAnlSpiegel.Checked = False
            ElseIf parameterImport.LizenzAnlAuswert1 = 1 Then
                ChkBoxAnlSpiegel.Checked = True
            End If
        ElseIf ChkBoxAnl.Checked = False Then
            ' Unchecking the module also clears both sub-options, so none stays selected behind
            ' the disabled group.
            GroupBoxAnlag.Enabled = False
            ChkBoxAnlWg.Checked = False
            ChkBoxAnlSpiegel.Checked = False
        End If
    End Sub

    Private Sub ChkBoxMandantenStammDaten_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxMandantenStammDaten.CheckedChanged
        ' Same any-module test as in ChkBoxAnl_CheckedChanged, so the enabled state is the same
        ' whichever module checkbox changed last.
        If ChkBoxFibu.Checked = True Or ChkBoxKost.Checked = True Or ChkBoxLohn.Checked = True Or ChkBoxAnl.Checked = True Or ChkBoxMandantenStammDaten.Checked = True Or ChkBoxIndividual.Checked = True Then
            CbxMandantNr.Enabled = False
            NeuToolStripButton.Enabled = True
            If Abrufart = 0 Then
                BtnAktionen.Enabled = True
                GroupBoxFormate.Enabled = True
                GroupBoxProgramme.Enabled = True
            ElseIf Abrufart = 1 Then
                BtnAktionen.Enabled = False
                GroupBoxFormate.Enabled = False
                GroupBoxProgramme.Enabled = False
            End If
        ElseIf ChkBoxFibu.Checked = False And ChkBoxKost.Checked = False And ChkBoxLohn.Checked = False And ChkBoxAnl.Checked = False And ChkBoxMandantenStammDaten.Checked = False And ChkBoxIndividual.Checked = False Then
            CbxMandantNr.Enabled = True
            NeuToolStripButton.Enabled = False
            BtnAktionen.Enabled = False
            GroupBoxFormate.Enabled = False
        End If
        ' TabPages.Add appends at the end, so the tab order follows the order in which pages were
        ' checked. CheckedChanged fires only on a real change, so the page is added once per
        ' check.
        If ChkBoxMandantenStammDaten.Checked = True Then
            TabControl1.TabPages.Add(TabPageMandantStamm)
        ElseIf ChkBoxMandantenStammDaten.Checked = False Then
            TabControl1.TabPages.Remove(TabPageMandantStamm)
        End If
    End Sub

    Private Sub ChkBoxIndividual_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndividual.CheckedChanged
        ' Same any-module test as in the two handlers above.
        If ChkBoxFibu.Checked = True Or ChkBoxKost.Checked = True Or ChkBoxLohn.Checked = True Or ChkBoxAnl.Checked = True Or ChkBoxMandantenStammDaten.Checked = True Or ChkBoxIndividual.Checked = True Then
            CbxMandantNr.Enabled = False
            NeuToolStripButton.Enabled = True
            If Abrufart = 0 Then
                BtnAktionen.Enabled = True
                GroupBoxFormate.Enabled = True
                GroupBoxProgramme.Enabled = True

            ElseIf Abrufart = 1 Then
                BtnAktionen.Enabled = False
                GroupBoxFormate.Enabled = False
                GroupBoxProgramme.Enabled = False
            End If

        ElseIf ChkBoxFibu.Checked = False And ChkBoxKost.Checked = False And ChkBoxLohn.Checked = False And ChkBoxAnl.Checked = False And ChkBoxMandantenStammDaten.Checked = False And ChkBoxIndividual.Checked = False Then
            CbxMandantNr.Enabled = True
            NeuToolStripButton.Enabled = False
            BtnAktionen.Enabled = False
            GroupBoxFormate.Enabled = False
        End If
        ' The Individual group is enabled only for Abrufart 0; the eight report options below are
        ' preset in both modes.
        If ChkBoxIndividual.Checked = True Then
            If Abrufart = 0 Then
                GroupBoxIndividual.Enabled = True
            ElseIf Abrufart = 1 Then
                GroupBoxIndividual.Enabled = False
            End If
            ' Each flag LizenzIndividualN presets ChkBoxIndAusw N, where 0 unchecks and 1 checks.
            ' Checking one raises ChkBoxIndAuswN_CheckedChanged, which adds TabPageIndivN with its
            ' license caption, so this block also decides which tabs appear.
            If parameterImport.LizenzIndividual1 = 0 Then
                ChkBoxIndAusw1.Checked = False
            ElseIf parameterImport.LizenzIndividual1 = 1 Then
                ChkBoxIndAusw1.Checked = True
            End If
            If parameterImport.LizenzIndividual2 = 0 Then
                ChkBoxIndAusw2.Checked = False
            ElseIf parameterImport.LizenzIndividual2 = 1 Then
                ChkBoxIndAusw2.Checked = True
            End If
            If parameterImport.LizenzIndividual3 = 0 Then
                ChkBoxIndAusw3.Checked = False
            ElseIf parameterImport.LizenzIndividual3 = 1 Then
                ChkBoxIndAusw3.Checked = True
            End If
            If parameterImport.LizenzIndividual4 = 0 Then
                ChkBoxIndAusw4.Checked = False
            ElseIf parameterImport.LizenzIndividual4 = 1 Then
                ChkBoxIndAusw4.Checked = True
            End If
            If parameterImport.LizenzIndividual5 = 0 Then
                ChkBoxIndAusw5.Checked = False
            ElseIf parameterImport.LizenzIndividual5 = 1 Then
                ChkBoxIndAusw5.Checked = True
            End If
            If parameterImport.LizenzIndividual6 = 0 Then
                ChkBoxIndAusw6.Checked = False
            ElseIf parameterImport.LizenzIndividual6 = 1 Then
                ChkBoxIndAusw6.Checked = True
            End If
            If parameterImport.LizenzIndividual7 = 0 Then
                ChkBoxIndAusw7.Checked = False
            ElseIf parameterImport.LizenzIndividual7 = 1 Then
                ChkBoxIndAusw7.Checked = True
            End If
            If parameterImport.LizenzIndividual8 = 0 Then
                ChkBoxIndAusw8.Checked = False
            ElseIf parameterImport.LizenzIndividual8 = 1 Then
                ChkBoxIndAusw8.Checked = True
            End If
            ' Abrufart 0 starts from the first fiscal-year entry and the full period range 1 to
            ' 14.
            If Abrufart = 0 Then
                CbxIndWj.SelectedIndex = 0
                CbxIndPeriodeVon.Text = "1"
                CbxIndPeriodeBis.Text = "14"
            ElseIf Abrufart = 1 Then
                ' From here to the end of the Sub, any runtime error is skipped and the next
                ' statement runs. For example, if a SelectedIndex below exceeds the combo's item
                ' count and throws, the period texts are still set.
                On Error Resume Next


                ' The first AutomatikWj flag equal to 1 wins and its digit becomes the index. With
                ' Wj0 = 0, Wj1 = 0, Wj2 = 1 and Wj5 = 1, index 2 is selected. If no flag is 1, the
                ' selection is left unchanged.
                If parameterImport.AutomatikWj0 = 1 Then
                    CbxIndWj.SelectedIndex = 0
                ElseIf parameterImport.AutomatikWj1 = 1 Then
                    CbxIndWj.SelectedIndex = 1
                ElseIf parameterImport.AutomatikWj2 = 1 Then
                    CbxIndWj.SelectedIndex = 2
                ElseIf parameterImport.AutomatikWj3 = 1 Then
                    CbxIndWj.SelectedIndex = 3
                ElseIf parameterImport.AutomatikWj4 = 1 Then
                    CbxIndWj.SelectedIndex = 4
                ElseIf parameterImport.AutomatikWj5 = 1 Then
                    CbxIndWj.SelectedIndex = 5
                ElseIf parameterImport.AutomatikWj6 = 1 Then
                    CbxIndWj.SelectedIndex = 6
                ElseIf parameterImport.AutomatikWj7 = 1 Then
                    CbxIndWj.SelectedIndex = 7
                ElseIf parameterImport.AutomatikWj8 = 1 Then
                    CbxIndWj.SelectedIndex = 8
                ElseIf parameterImport.AutomatikWj9 = 1 Then
                    CbxIndWj.SelectedIndex = 9
                End If
                CbxIndPeriodeVon.Text = "1"
                CbxIndPeriodeBis.Text = "14"
            End If
        ElseIf ChkBoxIndividual.Checked = False Then
            ' Unchecking each report option raises its handler, which removes the matching tab
            ' page. The fiscal year and period fields are then emptied.
            GroupBoxIndividual.Enabled = False
            ChkBoxIndAusw1.Checked = False
            ChkBoxIndAusw2.Checked = False
            ChkBoxIndAusw3.Checked = False
            ChkBoxIndAusw4.Checked = False
            ChkBoxIndAusw5.Checked = False
            ChkBoxIndAusw6.Checked = False
            ChkBoxIndAusw7.Checked = False
            ChkBoxIndAusw8.Checked = False
            CbxIndWj.Text = Nothing
            CbxIndPeriodeVon.Text = ""
            CbxIndPeriodeBis.Text = ""
        End If
    End Sub

    Private Sub CmbWj_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbWj.SelectedIndexChanged
        ' The label mirrors the chosen fiscal-year item. ChkBoxAusgezifferteOp_CheckedChanged
        ' reads its first ten characters as the start date, so the label must then hold at least
        ' ten characters, or Substring throws.
        LblWj.Text = ""
        LblWj.Text = CmbWj.SelectedItem
    End Sub

    Private Sub CmbPeriode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxPeriode.SelectedIndexChanged
        ' Mirrors the selected period item into LblPeriode.
        LblPeriode.Text = ""
        LblPeriode.Text = CbxPeriode.SelectedItem
    End Sub

    Private Sub CbxIndWj_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxIndWj.SelectedIndexChanged
        ' Same label mirroring for the Individual fiscal year, period-from and period-to combos
        ' here and in the next two handlers.
        LblIndWj.Text = ""
        LblIndWj.Text = CbxIndWj.SelectedItem
    End Sub

    Private Sub CbxIndPeriodeVon_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxIndPeriodeVon.SelectedIndexChanged
        LblIndPeriodeVon.Text = ""
        LblIndPeriodeVon.Text = CbxIndPeriodeVon.SelectedItem

    End Sub

    Private Sub CbxIndPeriodeBis_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxIndPeriodeBis.SelectedIndexChanged
        LblIndPeriodeBis.Text = ""
        LblIndPeriodeBis.Text = CbxIndPeriodeBis.SelectedItem
    End Sub


    ''' <summary>
    ''' The parameterless signature is accepted through relaxed delegate conversion. The filter and
    ''' option groups are disabled before DatenabrufeAddison() and then Statistik() run, and this
    ''' handler does not enable them again. Only the new-client button is left usable.
    ''' </summary>
    Private Sub BtnAktionen_Click() Handles BtnAktionen.Click
        Abrufart = 0
        GroupBoxAktionen.Enabled = False
        GroupBoxFinanzbuchhaltung.Enabled = False
        GroupBoxVerdichtungExpand.Enabled = False
        GroupBoxSemikolon.Enabled = False
        GroupBoxSkipkonten.Enabled = False
        GroupBoxKost.Enabled = False
        GroupBoxLohn.Enabled = False
        GroupBoxAnlag.Enabled = False
        GroupBoxMandant.Enabled = False
        GroupBoxIndividual.Enabled = False
        GroupBoxProgramme.Enabled = False
        GroupBoxFormate.Enabled = False
        GrpAusgeziffertKontoVonBis.Enabled = False
        GrpAusgeziffertDatum.Enabled = False
        NeuToolStripButton.Enabled = True
        DatenabrufeAddison()

        Statistik()

        ' Resets the status strip afterwards: today's date with "Fertig", the progress bar set to
        ' zero and hidden, and the current time in the second label.
        TsLabel1.Text = Today & "  Fertig"
        TsProgressBar1.Value = 0
        TsProgressBar1.Visible = False
        TsLabel2.Text = TimeOfDay
        TsLabel3.Text = ""
        ' The confirmation appears only if Abrufart is still 0 after DatenabrufeAddison() and
        ' Statistik().
        If Abrufart = 0 Then
            MessageBox.Show("Daten wurden bereitgestellt.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Processes pending window messages so that the status strip repaints right after the run.
        Application.DoEvents()
    End Sub

    Private Sub BtnAutomatik_Click(sender As Object, e As EventArgs) Handles BtnAutomatik.Click
        ' Automatic export needs at least one row in DtlMandantenAutomatik; otherwise only the
        ' error message is shown.
        If parameterImport.DtlMandantenAutomatik.Rows.Count > 0 Then
            ' While Automatik() runs, every handler in this file that tests Abrufart takes the 1
            ' branch. That branch leaves the groups disabled and picks the Individual fiscal year
            ' from the AutomatikWj flags.
            Abrufart = 1
            Automatik()
            MessageBox.Show("Daten wurden bereitgestellt.", "Hinweis Automatik", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Keine Mandanten für den Automatikexport hinterlegt", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Reset on both paths so that later manual clicks behave as mode 0.
        Abrufart = 0
    End Sub

    ''' <summary>
    ''' The tab caption is the license text LizenzIndividualText1. It is rewritten each time the
    ''' page is added, so the caption tracks the current parameters. Handlers 2 to 8 below follow
    ''' the same pattern.
    ''' </summary>
    Private Sub ChkBoxIndAusw1_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw1.CheckedChanged
        If ChkBoxIndAusw1.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv1)
            TabPageIndiv1.Text = parameterImport.LizenzIndividualText1
        ElseIf ChkBoxIndAusw1.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv1)
        End If
    End Sub

    Private Sub ChkBoxIndAusw2_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw2.CheckedChanged
        If ChkBoxIndAusw2.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv2)
            TabPageIndiv2.Text = parameterImport.LizenzIndividualText2
        ElseIf ChkBoxIndAusw2.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv2)
        End If
    End Sub

    Private Sub ChkBoxIndAusw3_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw3.CheckedChanged
        If ChkBoxIndAusw3.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv3)
            TabPageIndiv3.Text = parameterImport.LizenzIndividualText3
        ElseIf ChkBoxIndAusw3.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv3)
        End If
    End Sub

    Private Sub ChkBoxIndAusw4_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw4.CheckedChanged
        If ChkBoxIndAusw4.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv4)
            TabPageIndiv4.Text = parameterImport.LizenzIndividualText4
        ElseIf ChkBoxIndAusw4.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv4)
        End If
    End Sub

    Private Sub ChkBoxIndAusw5_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw5.CheckedChanged
        If ChkBoxIndAusw5.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv5)
            TabPageIndiv5.Text = parameterImport.LizenzIndividualText5
        ElseIf ChkBoxIndAusw5.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv5)
        End If
    End Sub

    Private Sub ChkBoxIndAusw6_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw6.CheckedChanged
        If ChkBoxIndAusw6.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv6)
            TabPageIndiv6.Text = parameterImport.LizenzIndividualText6
        ElseIf ChkBoxIndAusw6.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv6)
        End If
    End Sub

    Private Sub ChkBoxIndAusw7_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw7.CheckedChanged
        If ChkBoxIndAusw7.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv7)
            TabPageIndiv7.Text = parameterImport.LizenzIndividualText7
        ElseIf ChkBoxIndAusw7.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv7)
        End If
    End Sub

    Private Sub ChkBoxIndAusw8_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxIndAusw8.CheckedChanged
        If ChkBoxIndAusw8.Checked = True Then
            TabControl1.TabPages.Add(TabPageIndiv8)
            TabPageIndiv8.Text = parameterImport.LizenzIndividualText8
        ElseIf ChkBoxIndAusw8.Checked = False Then
            TabControl1.TabPages.Remove(TabPageIndiv8)
        End If
    End Sub

    Private Sub ChkBoxExportCsv_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportCsv.CheckedChanged
        ' Checking CSV unchecks TXT, and the TXT handler does the reverse. Unchecking either one
        ' leaves the other unchanged, so both can end up unchecked. Re-assigning True to an
        ' already checked box raises no event.
        If ChkExportCsv.Checked = True Then
            ChkExportCsv.Checked = True
            ChkExportTxt.Checked = False
        End If
    End Sub

    Private Sub ChkBoxExportTxt_CheckedChanged(sender As Object, e As EventArgs) Handles ChkExportTxt.CheckedChanged
        ' Unchecking CSV here raises the CSV handler, which does nothing for an unchecked box, so
        ' the two handlers do not loop.
        If ChkExportTxt.Checked = True Then
            ChkExportCsv.Checked = False
            ChkExportTxt.Checked = True
        End If
    End Sub

    Private Sub ToolStripAnmelden_Click(sender As Object, e As System.EventArgs)
        Anmelden()
    End Sub

    Private Sub ToolStripAbmelden_Click(sender As Object, e As System.EventArgs)
        Abmelden()
    End Sub

    ''' <summary>
    ''' The toolbar button and the menu item both start NeuerMandant().
    ''' </summary>
    Private Sub NeuToolStripButton_Click(sender As Object, e As System.EventArgs) Handles NeuToolStripButton.Click
        NeuerMandant()
    End Sub

    Private Sub NeuToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles NeuToolStripMenuItem.Click
        NeuerMandant()
    End Sub

    Private Sub BeendenToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles BeendenToolStripMenuItem.Click
        Application.Exit()
    End Sub

    Private Sub InfoToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim aboutDialog = New AboutForm()
        aboutDialog.ShowDialog()
    End Sub

    Private Sub EinstellungenToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles EinstellungenToolStripMenuItem.Click
        Try
            ' The tool is resolved against the current working directory, which need not be the
            ' folder of this program. Any failure to start it, such as a missing file, shows the
            ' installation message.
            System.Diagnostics.Process.Start(Path.Combine(Directory.GetCurrentDirectory, "TelroVo.Toolbox.DesktopTools.Administration.exe"))
        Catch ex As Exception
            MessageBox.Show("Datei nicht vorhanden. Bitte Installation prüfen !")
        End Try

    End Sub

    Private Sub HelpToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Try
            ' The PDF is looked up in PathConfig. Any exception from Process.Start is reported as
            ' missing documentation.
            System.Diagnostics.Process.Start(Path.Combine(PathConfig, "desktoptools_exporttoolbox.pdf"))
        Catch ex As Exception
            MessageBox.Show("Keine Dokumentation gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    Private Sub HilfeToolStripButton_Click(sender As System.Object, e As System.EventArgs) Handles HilfeToolStripButton.Click
        Try
            ' Same documentation lookup as HelpToolStripMenuItem_Click, for the toolbar button.
            System.Diagnostics.Process.Start(Path.Combine(PathConfig, "desktoptools_exporttoolbox.pdf"))
        Catch ex As Exception
            MessageBox.Show("Keine Dokumentation gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    Private Sub FolderExportToolStripButton_Click(sender As Object, e As EventArgs) Handles FolderExportToolStripButton.Click
        Try
            ' Opens Explorer at PathExportStandard. Only exceptions from starting explorer.exe are
            ' caught here.
            System.Diagnostics.Process.Start("explorer.exe", PathExportStandard)
        Catch ex As Exception
            MessageBox.Show("Ordner Exporte nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Both branches refill the date fields: "to" becomes today in the current culture's short
    ''' format, and "from" becomes the first ten characters of LblWj. Only the visibility of the two
    ''' groups depends on the checkbox.
    ''' </summary>
    Private Sub ChkBoxAusgezifferteOp_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxAusgezifferteOp.CheckedChanged
        If ChkBoxAusgezifferteOp.Checked = True Then
            GrpAusgeziffertKontoVonBis.Visible = True
            GrpAusgeziffertDatum.Visible = True
            TxtAusgeziffertDatumBis.Text = Date.Today.ToShortDateString()
            TxtAusgeziffertDatumVon.Text = LblWj.Text.Substring(0, 10)
        Else
            GrpAusgeziffertKontoVonBis.Visible = False
            GrpAusgeziffertDatum.Visible = False
            TxtAusgeziffertDatumBis.Text = Date.Today.ToShortDateString()
            TxtAusgeziffertDatumVon.Text = LblWj.Text.Substring(0, 10)
        End If
    End Sub

    Private Sub TxtAusgeziffertVon_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TxtAusgeziffertKontoBis.KeyPress, TxtAusgeziffertKontoVon.KeyPress
        ' Character codes 48 to 57 are the digits. Setting Handled discards every other typed key,
        ' so account fields accept only digits and backspace.
        Select Case Asc(e.KeyChar)
            Case 48 To 57, 8
                '0 to 9 and backspace are allowed
            Case Else
                e.Handled = True
        End Select
    End Sub

    Private Sub TxtAusgeziffertVon_TextChanged(sender As Object, e As System.EventArgs) Handles TxtAusgeziffertKontoVon.TextChanged
        ' An empty field or "0" falls back to 10000, selected so that the next keystroke replaces
        ' it. The new text no longer matches, so the TextChanged this assignment raises does not
        ' repeat.
        If TxtAusgeziffertKontoVon.Text = "" Or TxtAusgeziffertKontoVon.Text = "0" Then
            TxtAusgeziffertKontoVon.Text = "10000"
            TxtAusgeziffertKontoVon.SelectAll()
        ElseIf TxtAusgeziffertKontoVon.Text = "" Then
        End If
    End Sub

    Private Sub TxtAusgeziffertBis_TextChanged(sender As Object, e As System.EventArgs) Handles TxtAusgeziffertKontoBis.TextChanged
        If TxtAusgeziffertKontoBis.Text = "" Or TxtAusgeziffertKontoBis.Text = "0" Then
            ' An empty field or "0" falls back to 99999 as the upper account bound, with the same
            ' select-all behaviour as the lower bound.
            TxtAusgeziffertKontoBis.Text = "99999"
            TxtAusgeziffertKontoBis.SelectAll()
        ElseIf TxtAusgeziffertKontoBis.Text = "" Then
        End If
    End Sub

    Private Sub TxtAusgeziffertDatumVon_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TxtAusgeziffertDatumBis.KeyPress, TxtAusgeziffertDatumVon.KeyPress
        Select Case Asc(e.KeyChar)
            ' Date fields additionally accept the period, so dates can be typed as 01.04.2024 or
            ' as eight bare digits.
            Case 48 To 57, 8, Asc(".")
                '0 to 9, backspace and the period are allowed
            Case Else
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' This runs on LostFocus, not TextChanged. Eight digits are expanded to the dotted form,
    ''' so 01042024 becomes 01.04.2024. Any other input is kept as typed.
    ''' </summary>
    Private Sub TxtAusgeziffertDatumVon_TextChanged(sender As Object, e As System.EventArgs) Handles TxtAusgeziffertDatumVon.LostFocus
        If Len(TxtAusgeziffertDatumVon.Text) = 8 AndAlso Not TxtAusgeziffertDatumVon.Text.Contains(".") Then
            Dim Tag = TxtAusgeziffertDatumVon.Text.Substring(0, 2)
            Dim Monat = TxtAusgeziffertDatumVon.Text.Substring(2, 2)
            Dim Jahr = TxtAusgeziffertDatumVon.Text.Substring(4, 4)
            TxtAusgeziffertDatumVon.Text = (Tag & "." & Monat & "." & Jahr)
        Else
            TxtAusgeziffertDatumVon.Text = TxtAusgeziffertDatumVon.Text
        End If

        ' Anything still shorter than ten characters is rejected, cleared and refocused. For
        ' example, "1.4.2024" contains dots, so it is kept as typed, but at eight characters it
        ' fails here.
        If Len(TxtAusgeziffertDatumVon.Text) < 10 Then
            MessageBox.Show("Jahresanfang ungültig", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TxtAusgeziffertDatumVon.Text = ""
            TxtAusgeziffertDatumVon.Select()
        End If
    End Sub

    Private Sub TxtAusgeziffertDatumBis_TextChanged(sender As Object, e As System.EventArgs) Handles TxtAusgeziffertDatumBis.LostFocus
        ' Same rule for the end date on leaving the field: 31122024 becomes 31.12.2024, while
        ' input already containing a period is not reformatted.
        If Len(TxtAusgeziffertDatumBis.Text) = 8 AndAlso Not TxtAusgeziffertDatumBis.Text.Contains(".") Then
            Dim Tag = TxtAusgeziffertDatumBis.Text.Substring(0, 2)
            Dim Monat = TxtAusgeziffertDatumBis.Text.Substring(2, 2)
            Dim Jahr = TxtAusgeziffertDatumBis.Text.Substring(4, 4)
            TxtAusgeziffertDatumBis.Text = (Tag & "." & Monat & "." & Jahr)
        Else
            TxtAusgeziffertDatumBis.Text = TxtAusgeziffertDatumBis.Text
        End If

        ' As with the start date, any result shorter than ten characters is cleared and the field
        ' is refocused.
        If Len(TxtAusgeziffertDatumBis.Text) < 10 Then
            MessageBox.Show("Jahresanfang ungültig", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TxtAusgeziffertDatumBis.Text = ""
            TxtAusgeziffertDatumBis.Select()
        End If
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the component container
        ' throws. The container is disposed only on an explicit Dispose, not when called from
        ' finalization.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
