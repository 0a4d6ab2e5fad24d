' Prepares an import for display and output on the form's tabs. Aufbereiten first checks the two
' account-length choices. It then locks the settings groups and adds or removes result tabs
' according to the chosen data kinds. It runs AufbereitenThirdPartyProvider, binds each grid to a
' list held by thirdPartyProvidersImport, and fills the free-field labels when faktoren asks for
' them. Unless Abbruchwert is set, it formats each non-empty grid, removes the tabs of empty ones,
' optionally writes the output files and calls Statistik; with Abbruchwert set it calls
' NeuerImport instead. Layout steps run under On Error Resume Next, while the provider step, file
' writing and Statistik jump to one error message.
Imports TelroVo.Toolbox.Common.Parameter


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Methoden"
    ''' <summary>
    ''' Runs the whole preparation in one pass, and the order of its steps matters. The grids are
    ''' bound only after AufbereitenThirdPartyProvider has run, and the index-based formatting reads
    ''' the columns present after that binding. Nothing is returned. Its effects are the control
    ''' states, the visible tabs, the grid bindings and, when chosen, the written files.
    ''' </summary>
    Private Sub Aufbereiten()
        ' Both lengths are taken as list positions (SelectedIndex), not as the texts shown. The
        ' check below therefore compares places in the two drop-down lists, and it matches a
        ' comparison of lengths only while both lists hold the same lengths in the same order.
        ' With nothing selected, SelectedIndex is -1.
        Dim Personenkontenlaenge As Integer = CbxSkrNeuLaengePersonenkonten.SelectedIndex
        Dim SachkontenLaenge As Integer = CbxSkrNeuLaengeSachkonten.SelectedIndex

        ' Equal positions pass; only a smaller position for the person accounts is rejected.
        ' Example: person index 2 and ledger index 4 gives 2 < 4, so the message appears and
        ' nothing on the form is changed. A person index of -1 (no selection) against any selected
        ' ledger length also fails, while -1 against -1 passes.
        If Personenkontenlaenge < SachkontenLaenge Then
            ' The message is shown and the method is left before any control is touched, so the
            ' selections stay editable and the user can correct them and start again.
            MessageBox.Show("Die Personenkonten müssen größer als die Sachkonten sein.", "Aufbereiten", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' From here on any runtime error skips only the failing statement and execution continues
        ' with the next one. A column index missing from a grid therefore leaves that grid partly
        ' formatted instead of ending the method. Preparation and file writing use the handler at
        ' the end of this method instead. The check above runs before this line, so its message box and exit
        ' are ordinary control flow.
        On Error Resume Next


        ' Selects TabPageSkrMain in TabControlSKR, whatever page was selected before, so this page
        ' is the one in front while the groups on the chart-of-accounts side are locked below.
        TabControlSKR.SelectedTab = TabPageSkrMain

        ' The export path controls are disabled for the rest of this run, and nothing in this
        ' method enables them again, neither on success nor at Fehler.
        tsBtnOpenExport.Enabled = False
        tsTxtExportPath.Enabled = False

        ' Selection 0 of CbxSpeichern is the case in which this method itself calls
        ' Dateien_Erstellen_NEU near its end, and then the toolbar save button is disabled. Any
        ' other selection leaves file creation out of this method and enables the button instead.
        If CbxSpeichern.SelectedIndex = 0 Then
            tsBtnSpeichern.Enabled = False
        Else
            tsBtnSpeichern.Enabled = True
        End If

        ' Menu state after preparation: Neu and Speichern are enabled and Öffnen is disabled, so
        ' the open command is not available from this menu once the data are prepared, while a new
        ' run stays reachable.
        NeuToolStripMenuItem.Enabled = True
        ÖffnenToolStripMenuItem.Enabled = False
        SpeichernToolStripMenuItem.Enabled = True

        ' The listed settings groups are locked, so choices that the run depends on, such as the
        ' account lengths and the data-kind checkboxes, cannot be changed during the DoEvents pass
        ' below or later in the run. The error path at Fehler does not unlock them again.
        GrpThirdPartyProvider.Enabled = False
        GrpEinstellungen.Enabled = False
        GrpAktionen.Enabled = False
        GrpBereich.Enabled = False
        GrpMandantNeu.Enabled = False
        GrpSkrAlt.Enabled = False
        GrpSkrNeu.Enabled = False
        GrpPraefixPerskto.Enabled = False
        GrpSkrDetailAlt.Enabled = False
        GrpSkrDetailNeu.Enabled = False
        GrpSkrKrUmleitungOptionen.Enabled = False
        GrpSkrSkipBereiche.Enabled = False
        GrpSkrSkipOptionen.Enabled = False

        ' Each checkbox decides whether its result tab is shown; the ElseIf on False behaves as a
        ' plain Else for a Boolean. These tabs are only a first choice: after binding, the tab of
        ' an empty grid is removed again, so a checked kind with no rows ends up hidden. Any error
        ' raised by Add or Remove is passed over under Resume Next.
        If ChkDebitoren.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageDebitoren)
        ElseIf ChkDebitoren.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageDebitoren)
        End If

        If ChkKreditoren.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageKreditoren)
        ElseIf ChkKreditoren.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageKreditoren)
        End If

        If ChkSachkonten.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageSachkonten)
        ElseIf ChkSachkonten.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageSachkonten)
        End If

        If ChkBuchungen.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageBuchungen)
        ElseIf ChkBuchungen.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageBuchungen)
        End If

        ' One checkbox controls three balance-list tabs at once. They are appended in this order,
        ' Sachkonten, Deb, Kred, which fixes their order among the tabs shown.
        If ChkSaldenlisten.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageSaldenlisteSachkonten)
            TabControlHauptseite.TabPages.Add(TabPageSaldenlisteDeb)
            TabControlHauptseite.TabPages.Add(TabPageSaldenlisteKred)
        ElseIf ChkSaldenlisten.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteSachkonten)
            TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteDeb)
            TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteKred)
        End If

        ' Open-item lists likewise add or remove three tabs together. Each of the three can still
        ' be removed on its own further down if its grid turns out empty.
        If ChkOpListen.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageOpDebitoren)
            TabControlHauptseite.TabPages.Add(TabPageOpKreditoren)
            TabControlHauptseite.TabPages.Add(TabPageOpSachkonten)
        ElseIf ChkOpListen.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageOpDebitoren)
            TabControlHauptseite.TabPages.Remove(TabPageOpKreditoren)
            TabControlHauptseite.TabPages.Remove(TabPageOpSachkonten)
        End If

        ' Processes pending window messages so the tab, button and group changes are painted
        ' before the provider preparation, which runs as a direct call in this method. DoEvents
        ' also handles queued input, but the groups and menu items touched above are already
        ' disabled at this point.
        Application.DoEvents()

        ' An error raised inside AufbereitenThirdPartyProvider and not handled there jumps to
        ' Fehler. The message then shows Err.Description and the method ends, so the grids are not
        ' rebound, no files are written and Statistik is not called. Resume Next is restored right
        ' after, for the binding and layout steps.
        On Error GoTo Fehler
        AufbereitenThirdPartyProvider()
        On Error Resume Next

        ' Binds each grid to the matching list held by thirdPartyProvidersImport once the provider
        ' step has finished. The index-based formatting further down assumes the column order
        ' these sources give the grids, so a change in that order shifts which column gets which
        ' width and format.
        DgvDebitoren.DataSource = thirdPartyProvidersImport.ListeStammDebitoren
        DgvKreditoren.DataSource = thirdPartyProvidersImport.ListeStammKreditoren
        DgvSachkonten.DataSource = thirdPartyProvidersImport.ListeStammSachkonten
        DgvUnterkonten.DataSource = thirdPartyProvidersImport.ListeStammUnterkonten
        DgvBuchungen.DataSource = thirdPartyProvidersImport.ListeBuchung
        DgvSaldenlisteSach.DataSource = thirdPartyProvidersImport.ListeSaldenSachkonten
        DgvSaldenlisteDebitoren.DataSource = thirdPartyProvidersImport.ListeSaldenDebitoren
        DgvSaldenlisteKreditoren.DataSource = thirdPartyProvidersImport.ListeSaldenKreditoren
        DgvOpDebitoren.DataSource = thirdPartyProvidersImport.ListeOpDebitoren
        DgvOpKreditoren.DataSource = thirdPartyProvidersImport.ListeOpKreditoren
        DgvOpSachkonten.DataSource = thirdPartyProvidersImport.ListeOpSachkonten

        ' Free fields are handled before the Abbruchwert check, so the free-field tab and labels
        ' are set even in a run that ends with NeuerImport.
        If faktoren.FreieFelderUebernehmen Then
            TabControlSKR.TabPages.Add(TabPageSkrFF)
            ' This loads Ff1 to Ff5 for the current provider, so it must run before the labels
            ' read them. The free-field page is added only when the free fields are taken over.
            faktoren.FreieFelderWerte(faktoren.ProviderName)

            ' The five labels take the values loaded by the call above. When
            ' FreieFelderUebernehmen is False, neither these labels nor TabPageSkrFF are touched,
            ' and they keep whatever they showed before.
            LblFF1.Text = faktoren.Ff1
            LblFF2.Text = faktoren.Ff2
            LblFF3.Text = faktoren.Ff3
            LblFF4.Text = faktoren.Ff4
            LblFF5.Text = faktoren.Ff5
        End If

        ' Abbruchwert decides between finishing the run and starting over. False formats the
        ' grids, may write files and calls Statistik; True skips all of that and calls
        ' NeuerImport. Tabs added above from the checkboxes are not pruned in the True case,
        ' because the removal of empty tabs happens only inside this branch.
        If Abbruchwert = False Then
            ' Pattern used for each grid below: with at least one row, selected columns get fixed
            ' widths by index, the border is removed, and the grid becomes read-only without a
            ' new-row line; with no rows, its tab page is removed instead. Under Resume Next an
            ' index beyond the column count is skipped on its own line, so the later border,
            ' ReadOnly and AllowUserToAddRows lines still run.
            With DgvDebitoren
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    ' Removing the tab here undoes the Add made from the checkbox when that kind
                    ' was chosen but the bound debtor list produced no rows.
                    TabControlHauptseite.TabPages.Remove(TabPageDebitoren)
                End If
            End With

            ' Creditor master data uses the same two widths as the debtors; an empty list removes
            ' only TabPageKreditoren.
            With DgvKreditoren
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageKreditoren)
                End If
            End With
            ' Column 3 also gets a width of 60 here. Columns without a set width keep the width
            ' they had after binding.
            With DgvSachkonten
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .Columns(3).Width = 60
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageSachkonten)
                End If
            End With
            ' Unlike the other grids, an empty sub-account grid has no Else branch, so no tab page
            ' is removed for it and the grid simply stays empty.
            With DgvUnterkonten
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .Columns(3).Width = 60
                    .Columns(5).Width = 120
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                End If
            End With

            ' Postings widen selected columns and give column 6 and columns 18 to 26 the format
            ' #,##0.00 with right alignment. That format groups thousands and shows two decimals
            ' with the current culture's separators, so 1234.5 appears as 1,234.50 under an
            ' English culture and as 1.234,50 under a German one. It applies only to numeric cell
            ' values; text cells are shown unchanged.
            With DgvBuchungen
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 24
                    .Columns(1).Width = 60
                    .Columns(2).Width = 55
                    .Columns(5).Width = 85
                    .Columns(6).Width = 80
                    .Columns(6).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(8).Width = 55
                    .Columns(12).Width = 50
                    .Columns(13).Width = 50
                    .Columns(18).Width = 80
                    .Columns(18).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(18).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(19).Width = 80
                    .Columns(19).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(19).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(20).Width = 100
                    .Columns(20).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(20).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(21).Width = 80
                    .Columns(21).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(21).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(22).Width = 120
                    .Columns(22).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(22).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(23).Width = 100
                    .Columns(23).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(23).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(24).Width = 80
                    .Columns(24).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(24).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(25).Width = 80
                    .Columns(25).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(25).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(26).Width = 90
                    .Columns(26).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(26).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageBuchungen)
                End If
            End With

            ' General-ledger balance list: column 0 is centred, and columns 1 and 2 get widths 60
            ' and 150. Each of columns 3 to 41, thirty-nine columns in all, gets width 80, the
            ' amount format and right alignment. Columns 5 and 9 alone get a light yellow
            ' background.
            With DgvSaldenlisteSach
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Columns(1).Width = 60
                    .Columns(2).Width = 150
                    .Columns(3).Width = 80
                    .Columns(3).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(4).Width = 80
                    .Columns(4).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(5).Width = 80
                    .Columns(5).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(5).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .Columns(6).Width = 80
                    .Columns(6).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(7).Width = 80
                    .Columns(7).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(8).Width = 80
                    .Columns(8).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(9).Width = 80
                    .Columns(9).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(9).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .Columns(10).Width = 80
                    .Columns(10).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(11).Width = 80
                    .Columns(11).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(12).Width = 80
                    .Columns(12).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(13).Width = 80
                    .Columns(13).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(14).Width = 80
                    .Columns(14).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(15).Width = 80
                    .Columns(15).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(16).Width = 80
                    .Columns(16).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(17).Width = 80
                    .Columns(17).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(17).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(18).Width = 80
                    .Columns(18).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(18).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(19).Width = 80
                    .Columns(19).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(19).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(20).Width = 80
                    .Columns(20).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(20).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(21).Width = 80
                    .Columns(21).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(21).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(22).Width = 80
                    .Columns(22).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(22).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(23).Width = 80
                    .Columns(23).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(23).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(24).Width = 80
                    .Columns(24).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(24).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(25).Width = 80
                    .Columns(25).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(25).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(26).Width = 80
                    .Columns(26).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(26).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(27).Width = 80
                    .Columns(27).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(27).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(28).Width = 80
                    .Columns(28).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(28).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(29).Width = 80
                    .Columns(29).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(29).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(30).Width = 80
                    .Columns(30).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(30).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(31).Width = 80
                    .Columns(31).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(31).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(32).Width = 80
                    .Columns(32).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(32).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(33).Width = 80
                    .Columns(33).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(33).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(34).Width = 80
                    .Columns(34).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(34).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(35).Width = 80
                    .Columns(35).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(35).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(36).Width = 80
                    .Columns(36).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(36).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(37).Width = 80
                    .Columns(37).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(37).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(38).Width = 80
                    .Columns(38).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(38).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(39).Width = 80
                    .Columns(39).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(39).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(40).Width = 80
                    .Columns(40).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(40).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(41).Width = 80
                    .Columns(41).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(41).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    ' Freezing column 9 also keeps each column to its left in place, so columns 0
                    ' to 9 stay visible while the user scrolls sideways through columns 10 to 41.
                    ' Their widths add up to 40 + 60 + 150 + 7 × 80 = 810 pixels of fixed space at
                    ' the left edge.
                    .Columns(9).Frozen = True

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteSachkonten)
                End If
            End With

            ' Debtor balances use the same layout as the general-ledger balance list: the same
            ' widths, the same amount format for columns 3 to 41, yellow columns 5 and 9, and the
            ' freeze at column 9. A change to one of the three balance grids has to be repeated in
            ' the others to keep them alike.
            With DgvSaldenlisteDebitoren
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Columns(1).Width = 60
                    .Columns(2).Width = 150
                    .Columns(3).Width = 80
                    .Columns(3).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(4).Width = 80
                    .Columns(4).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(5).Width = 80
                    .Columns(5).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(5).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .Columns(6).Width = 80
                    .Columns(6).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(7).Width = 80
                    .Columns(7).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(8).Width = 80
                    .Columns(8).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(9).Width = 80
                    .Columns(9).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(9).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(10).Width = 80
                    .Columns(10).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(11).Width = 80
                    .Columns(11).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(12).Width = 80
                    .Columns(12).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(13).Width = 80
                    .Columns(13).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(14).Width = 80
                    .Columns(14).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(15).Width = 80
                    .Columns(15).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(16).Width = 80
                    .Columns(16).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(17).Width = 80
                    .Columns(17).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(17).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(18).Width = 80
                    .Columns(18).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(18).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(19).Width = 80
                    .Columns(19).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(19).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(20).Width = 80
                    .Columns(20).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(20).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(21).Width = 80
                    .Columns(21).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(21).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(22).Width = 80
                    .Columns(22).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(22).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(23).Width = 80
                    .Columns(23).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(23).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(24).Width = 80
                    .Columns(24).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(24).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(25).Width = 80
                    .Columns(25).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(25).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(26).Width = 80
                    .Columns(26).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(26).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(27).Width = 80
                    .Columns(27).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(27).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(28).Width = 80
                    .Columns(28).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(28).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(29).Width = 80
                    .Columns(29).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(29).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(30).Width = 80
                    .Columns(30).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(30).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(31).Width = 80
                    .Columns(31).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(31).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(32).Width = 80
                    .Columns(32).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(32).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(33).Width = 80
                    .Columns(33).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(33).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(34).Width = 80
                    .Columns(34).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(34).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(35).Width = 80
                    .Columns(35).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(35).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(36).Width = 80
                    .Columns(36).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(36).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(37).Width = 80
                    .Columns(37).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(37).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(38).Width = 80
                    .Columns(38).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(38).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(39).Width = 80
                    .Columns(39).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(39).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(40).Width = 80
                    .Columns(40).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(40).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(41).Width = 80
                    .Columns(41).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(41).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    .Columns(9).Frozen = True

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteDeb)
                End If
            End With

            ' Creditor balances repeat the same layout once more. An empty list removes
            ' TabPageSaldenlisteKred only and leaves the other two balance tabs as they are.
            With DgvSaldenlisteKreditoren
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Columns(1).Width = 60
                    .Columns(2).Width = 150
                    .Columns(3).Width = 80
                    .Columns(3).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(4).Width = 80
                    .Columns(4).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(5).Width = 80
                    .Columns(5).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(5).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .Columns(6).Width = 80
                    .Columns(6).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(7).Width = 80
                    .Columns(7).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(8).Width = 80
                    .Columns(8).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(9).Width = 80
                    .Columns(9).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(9).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .Columns(10).Width = 80
                    .Columns(10).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(11).Width = 80
                    .Columns(11).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(12).Width = 80
                    .Columns(12).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(13).Width = 80
                    .Columns(13).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(14).Width = 80
                    .Columns(14).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(15).Width = 80
                    .Columns(15).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(16).Width = 80
                    .Columns(16).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(17).Width = 80
                    .Columns(17).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(17).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(18).Width = 80
                    .Columns(18).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(18).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(19).Width = 80
                    .Columns(19).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(19).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(20).Width = 80
                    .Columns(20).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(20).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(21).Width = 80
                    .Columns(21).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(21).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(22).Width = 80
                    .Columns(22).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(22).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(23).Width = 80
                    .Columns(23).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(23).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(24).Width = 80
                    .Columns(24).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(24).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(25).Width = 80
                    .Columns(25).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(25).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(26).Width = 80
                    .Columns(26).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(26).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(27).Width = 80
                    .Columns(27).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(27).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(28).Width = 80
                    .Columns(28).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(28).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(29).Width = 80
                    .Columns(29).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(29).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(30).Width = 80
                    .Columns(30).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(30).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(31).Width = 80
                    .Columns(31).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(31).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(32).Width = 80
                    .Columns(32).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(32).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(33).Width = 80
                    .Columns(33).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(33).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(34).Width = 80
                    .Columns(34).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(34).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(35).Width = 80
                    .Columns(35).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(35).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(36).Width = 80
                    .Columns(36).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(36).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(37).Width = 80
                    .Columns(37).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(37).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(38).Width = 80
                    .Columns(38).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(38).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(39).Width = 80
                    .Columns(39).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(39).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(40).Width = 80
                    .Columns(40).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(40).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    .Columns(41).Width = 80
                    .Columns(41).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(41).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    .Columns(9).Frozen = True

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteKred)
                End If
            End With

            ' Open-item grids share one short layout. Columns 0 and 1 get widths 40 and 70, and
            ' column 8 alone is formatted as an amount, with right alignment and width 80.
            With DgvOpDebitoren
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .Columns(8).Width = 80
                    .Columns(8).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageOpDebitoren)
                End If
            End With

            With DgvOpKreditoren
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .Columns(8).Width = 80
                    .Columns(8).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageOpKreditoren)
                End If
            End With

            With DgvOpSachkonten
                If .Rows.Count > 0 Then
                    .Columns(0).Width = 40
                    .Columns(1).Width = 70
                    .Columns(8).Width = 80
                    .Columns(8).DefaultCellStyle.Format = "#,##0.00"
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                Else
                    TabControlHauptseite.TabPages.Remove(TabPageOpSachkonten)
                End If
            End With

            ' From here on, errors jump to Fehler again, so a failure while writing files or in
            ' Statistik shows its message and ends the method instead of being skipped. All grid
            ' formatting above is finished by this point.
            On Error GoTo Fehler
            If CbxSpeichern.SelectedIndex = 0 Then

                ' Only selection 0 of CbxSpeichern writes the files inside this run, which matches
                ' the save button being disabled for that selection at the start.
                thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
            End If

            ' Statistik runs whenever Abbruchwert is False and no earlier error jumped to Fehler,
            ' whether or not files were written here, and only after the grids are bound and
            ' formatted.
            Statistik()
        Else
            ' An aborted preparation ends with NeuerImport. In this case this method itself does
            ' not unlock the groups or reset the menu items it changed at the start.
            NeuerImport()
        End If
        ' Keeps normal completion from falling through into the Fehler label below.
        Exit Sub

' Reached from the provider step, the file writing or Statistik. Only Err.Description is shown.
' The groups stay disabled, and the tab and menu changes made before the error stay in place,
' because the handler restores nothing before the method ends.
Fehler:
        MessageBox.Show(Err.Description, "Aufbereiten", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

#End Region
End Class
