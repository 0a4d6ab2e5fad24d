' Runs one retrieval cycle against the accounting object model held in Mybom. Anmelden connects
' and fills the client and period choices, WirtschaftsjahreHolen fills the fiscal-year choices for
' the client number shown in LblMandantNr, and DatenabrufeAddison copies the form's options into
' adExportAuslesen, runs each checked retrieval step and then calls Exportsteuerung. Statistik
' shows the record counts of the lists in adExportAuslesen, NeuerMandant clears those lists and
' the controls for another client while staying connected, and Abmelden closes the connection and
' resets the form. Shared state lives in form fields: Mybom, parameterImport, adExportAuslesen,
' Liste_wirtschaftsjahre, Delimiter and FileExtension, and ToAdexport must run before the
' delimiter is handed to adExportAuslesen.
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports TelroVo.Toolbox.DesktopTools.AdExport

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Verwendete Sub_Programme"

#Region "Mandant/Auswahl"

    'Lesen Wirtschaftsjahre
    Private Sub WirtschaftsjahreHolen(ByVal LblMandantNr As Object)
        ' The label text is parsed as a Double and then narrowed to Long, so non-numeric text
        ' throws here before any control is reset; zero or a negative number skips the lookup and
        ' shows the message in the Else branch.
        Dim intMandant As Long = 1
        intMandant = Convert.ToDouble(LblMandantNr.Text)

        ' Both fiscal-year selectors and their dependent period selections are emptied first, so a
        ' previous client's years never stay visible when the new client has no Fibu project or no
        ' years.
        CmbWj.Items.Clear()
        CmbWj.Text = Nothing
        CmbWj.SelectedItem = Nothing
        LblWj.Text = ""
        CbxPeriode.SelectedItem = Nothing
        LblPeriode.Text = ""

        CbxIndWj.Items.Clear()
        CbxIndWj.Text = Nothing
        CbxIndWj.SelectedItem = Nothing
        LblIndWj.Text = ""
        CbxIndPeriodeVon.SelectedItem = Nothing
        CbxIndPeriodeBis.SelectedItem = Nothing
        LblIndPeriodeVon.Text = ""
        LblIndPeriodeBis.Text = ""

        Dim BomMandant As addisonbasics.AddMandant
        Dim BomFibuProject As afibu.AddFibuProjectImp

        If (intMandant > 0) Then
            ' The number is converted again from the label text; CInt below narrows it to Integer
            ' for AttachMandantenNr, so a number above Integer.MaxValue raises an
            ' OverflowException there.
            intMandant = CType(LblMandantNr.Text, Long)
            BomMandant = Mybom.GetMandant(intMandant)

            ' When the client is not found or has no Fibu project, the method ends silently with
            ' the selectors left empty.
            If Not IsNothing(BomMandant) AndAlso Not IsNothing(BomMandant.GetFibuProject) Then

                BomFibuProject = New afibu.AddFibuProjectImp
                BomFibuProject.AttachMandantenNr(CInt(intMandant))
                Liste_wirtschaftsjahre_auslesen(BomMandant, BomFibuProject)
                ' Both combos receive the entries in the same order as Liste_wirtschaftsjahre, so
                ' index i in either combo refers to Liste_wirtschaftsjahre(i); a year beginning
                ' 2020 and ending 2021 would appear as text such as "2020 - 2021", depending on
                ' how CStr renders m_Beginn and m_Ende.
                If Liste_wirtschaftsjahre.Count > 0 Then
                    For Each wirtschaftsjahr As afibu.RwFibuWJ In Liste_wirtschaftsjahre
                        CmbWj.Items.Add(CStr(wirtschaftsjahr.m_Beginn) + " - " + CStr(wirtschaftsjahr.m_Ende))
                        CbxIndWj.Items.Add(CStr(wirtschaftsjahr.m_Beginn) + " - " + CStr(wirtschaftsjahr.m_Ende))
                    Next
                End If
            End If
        Else
            MessageBox.Show("Kein Mandant ausgewählt")
        End If
    End Sub

    ''' <summary>
    ''' Two passes: the first probes WirtschaftsJahr(0), (1), … until it returns Nothing, which
    ''' gives the count; the second walks back from the last valid index to 0, so the list holds the
    ''' years in reverse index order.
    ''' </summary>
    Private Sub Liste_wirtschaftsjahre_auslesen(ADDISON_Mandant As addisonbasics.AddMandant, fibuprojekt As afibu.AddFibuProjectImp)
        Dim ii As Integer = 0
        Dim wirtschaftsjahr As afibu.RwFibuWJ
        wirtschaftsjahr = fibuprojekt.WirtschaftsJahr(ii)

        ' The list is replaced on every call, so years of a previously chosen client are dropped
        ' even if the probing below finds none.
        Liste_wirtschaftsjahre = New List(Of afibu.RwFibuWJ)

        ' Example: indexes 0, 1 and 2 return years and 3 returns Nothing, so this loop ends with
        ' ii = 3; after the decrement the second loop adds 2, 1, 0. If index 0 already returns
        ' Nothing, ii becomes -1 and the list stays empty.
        Do Until IsNothing(wirtschaftsjahr)
            ii = ii + 1
            wirtschaftsjahr = fibuprojekt.WirtschaftsJahr(ii)
        Loop


        ii = ii - 1
        Do While ii >= 0
            wirtschaftsjahr = fibuprojekt.WirtschaftsJahr(ii)
            Liste_wirtschaftsjahre.Add(wirtschaftsjahr)
            ii = ii - 1
        Loop

    End Sub

    ''' <summary>
    ''' Skipkonten aus Parameterdatei lesen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SkipkontenHolen()
        ' The trimmed client number is assigned before the three reads for general ledger
        ' accounts, debtors and creditors are called.
        parameterImport.Mandant = Trim(LblMandantNr.Text)
        parameterImport.SkipSachKontenEinlesen()
        parameterImport.SkipDebitorenEinlesen()
        parameterImport.SkipKreditorenEinlesen()
    End Sub

    ''' <summary>
    ''' Csv wins when both check boxes are ticked; when neither is ticked, Delimiter and
    ''' FileExtension keep whatever values they had before.
    ''' </summary>
    Private Sub ToAdexport()
        Dim semikolon As String = ";"
        Dim tabulator As String = vbTab

        If ChkExportCsv.Checked Then
            Delimiter = semikolon
            FileExtension = ".csv"
        ElseIf ChkExportTxt.Checked Then
            Delimiter = tabulator
            FileExtension = ".txt"
        End If
    End Sub

#End Region

#Region "Datenabruf"


    Private Sub DatenabrufeAddison()
        ' The same wrapper around the three status labels is passed to every retrieval call below.
        Dim statusleiste As New StatusBarValues(TsLabel1, TsLabel2, TsLabel3)

        ' Must run before .Dlm = Delimiter further down, otherwise the export would receive the
        ' delimiter of the previous choice.
        ToAdexport()
        With TsProgressBar1
            .Visible = True
            .Minimum = 0
            ' Each checked section advances the bar by one step before its retrieval call;
            ' PerformStep does not move past Maximum.
            .Maximum = 19
            .Step = 1
        End With
        TsLabel2.Visible = True
        TsLabel2.Text = ""
        TsLabel3.Visible = True
        TsLabel3.Text = ""
        ' Every setting is copied into adExportAuslesen before the first retrieval method is
        ' called.
        With adExportAuslesen
            .MandantenNummer = CLng(LblMandantNr.Text)
            .WirtschaftsJahr = LblWj.Text
            .Periode = LblPeriode.Text
            ' Periode and PeriodeWJ are both taken from the same label.
            .PeriodeWJ = LblPeriode.Text
            .SemikolonKurzbez = ChkBoxSemikolonKurzBez.Checked
            .ReplaceCharKurzBez = parameterImport.ReplaceCharKurzBezeichnungen
            .SemikolonBuchungstext = ChkBoxSemikolonBuchungstext.Checked
            .ReplaceCharBuText = parameterImport.ReplaceCharBuchungstext
            ' ExpandVerdichtung is True when the "Nein" option is checked; NeuerMandant checks
            ' that option when parameterImport.Expandieren is 0, so Expandieren = 0 leads to
            ' ExpandVerdichtung = True.
            .ExpandVerdichtung = OptVerdNein.Checked
            .SkipStammdaten = ChkBoxSkipStammdaten.Checked
            .SkipKontenblaetter = ChkBoxSkipKblatt.Checked
            .SkipSaldenlisten = ChkBoxSkipSaldenlisten.Checked
            .SkipOpListen = ChkBoxSkipOpListen.Checked
            .ParameterUsed = parameterImport
            .Dlm = Delimiter
            ' The account range is parsed with CLng; NeuerMandant presets 10000 and 99999, and
            ' empty or non-numeric text throws here, before any retrieval step has run.
            .AusgeziffertVon = CLng(TxtAusgeziffertKontoVon.Text)
            .AusgeziffertBis = CLng(TxtAusgeziffertKontoBis.Text)

            If ChkBoxMandantenStammDaten.Checked Then
                TsProgressBar1.PerformStep()
                ' DoEvents lets the form repaint the progress bar and labels before the
                ' long-running call; it also lets other queued UI events be handled during the
                ' run.
                Application.DoEvents()
                .StammdatenMandant(statusleiste)
                ' The grid is bound to the list only after StammdatenMandant has run.
                DgvMandant.DataSource = .ListeMandantenstamm
            End If

            ' Called on every run whatever is checked, after the client master data step and
            ' before the account steps.
            SkipkontenHolen()


            ' Master data for general ledger accounts, sub-accounts, debtors and creditors, each
            ' behind its own check box.
            If ChkBoxSachkonten.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenSachkonten(statusleiste)
            End If
            If ChkBoxUnterkonten.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenUnterkonten(statusleiste)
            End If

            If ChkBoxDebitoren.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenDebitoren(statusleiste)
            End If
            If ChkBoxKreditoren.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenKreditoren(statusleiste)
            End If


            ' Account sheets for general ledger accounts, debtors and creditors, one progress step
            ' each.
            If ChkBoxKontenblaetterSach.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .KontenblaetterSachkonten(statusleiste)
            End If
            If ChkBoxKontenblaetterDebitoren.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .KontenblaetterDebitoren(statusleiste)
            End If
            If ChkBoxKontenblaetterKreditoren.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .KontenblaetterKreditoren(statusleiste)
            End If


            ' Balance lists for general ledger accounts, debtors and creditors, one progress step
            ' each.
            If ChkBoxSaldenlistenSach.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .SaldenlistenSachkonten(statusleiste)
            End If
            If ChkBoxSaldenlistenDeb.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .SaldenlistenDebitoren(statusleiste)
            End If
            If ChkBoxSaldenlistenKred.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .SaldenlistenKreditoren(statusleiste)
            End If


            ' One check box and one progress step cover both the debtor and the creditor open
            ' items.
            If ChkBoxOP.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .OpDebitoren(statusleiste)
                .OpKreditoren(statusleiste)
            End If

            If ChkBoxAusgezifferteOp.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                ' The date text boxes are parsed with CDate under the current culture for each of
                ' the two calls; text that is not a valid date throws here.
                .AusgeglicheneOpDebitoren(statusleiste, CDate(TxtAusgeziffertDatumVon.Text), CDate(TxtAusgeziffertDatumBis.Text))
                .AusgeglicheneOpKreditoren(statusleiste, CDate(TxtAusgeziffertDatumVon.Text), CDate(TxtAusgeziffertDatumBis.Text))
            End If

            If ChkBoxKost1Stamm.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenKostenstellen(statusleiste)
            End If
            If ChkBoxKost2Stamm.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenKostentraeger(statusleiste)
            End If

            If ChkBoxPersStamm.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
                .StammdatenPersonal(statusleiste)
            End If

            If ChkBoxAnl.Checked Then
            End If


            If ChkBoxIndAusw1.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            If ChkBoxIndAusw2.Checked Then
                TsProgressBar1.PerformStep()
            End If
            If ChkBoxIndAusw3.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            If ChkBoxIndAusw4.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            If ChkBoxIndAusw5.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            If ChkBoxIndAusw6.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            If ChkBoxIndAusw7.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            If ChkBoxIndAusw8.Checked Then
                TsProgressBar1.PerformStep()
                Application.DoEvents()
            End If
            ' Exportsteuerung runs once after all checked steps; afterwards the bar is reset to 0
            ' and the third status label cleared.
            Exportsteuerung()
            TsProgressBar1.Value = 0
            TsLabel3.Text = ""
            Application.DoEvents()
        End With
    End Sub

#End Region

#Region "Neuer Mandant"
    ''' <summary>
    ''' Prepares the form for choosing another client while the connection stays open: statistics
    ''' are hidden, option boxes are unticked, only the client group stays enabled and the lists in
    ''' adExportAuslesen are emptied.
    ''' </summary>
    Private Sub NeuerMandant()

        Dim Anz_Mand As Long
        Anz_Mand = Mybom.GetMandanten.Count
        TsLabel1.Text = CStr(Today)
        TsLabel2.Text = "Angemeldet"
        TsLabel3.Text = "Mandanten: " + CStr(Anz_Mand)
        TsProgressBar1.Visible = False
        BtnAutomatik.Enabled = True
        GroupBoxStatistiken.Visible = False
        GroupBoxAktionen.Enabled = True
        LblCountDebitorenStamm.Text = ""
        LblCountKontenblattSachkonten.Text = ""
        LblCountKontenblattDebitoren.Text = ""
        LblCountKontenblattKreditoren.Text = ""
        LblCountkreditorenStamm.Text = ""
        LblCountOpDebitoren.Text = ""
        LblCountOpKreditoren.Text = ""
        LblCountSachkontenStamm.Text = ""
        LblCountSusaDebitoren.Text = ""
        LblCountSusaKreditoren.Text = ""
        LblCountSusaSachkonten.Text = ""
        LblCountUnterkontenStamm.Text = ""
        LblCountKostenstellen.Text = ""
        LblCountKostentraeger.Text = ""
        LblCountPersonalstamm.Text = ""

        'Zurücksetzen Vorbelegungen
        ChkBoxMandantenStammDaten.Checked = False
        ChkBoxFibu.Checked = False
        ChkBoxKost.Checked = False
        ChkBoxLohn.Checked = False
        ChkBoxAnl.Checked = False
        ChkBoxIndividual.Checked = False

        ' The parameter flags are mapped 0 to unchecked and 1 to checked; any other value leaves
        ' the control as it was.
        If parameterImport.Expandieren = 0 Then
            OptVerdNein.Checked = True
        ElseIf parameterImport.Expandieren = 1 Then
            OptVerdJa.Checked = True
        End If

        If parameterImport.SemikolonBuchungstext = 0 Then
            ChkBoxSemikolonBuchungstext.Checked = False
        ElseIf parameterImport.SemikolonBuchungstext = 1 Then
            ChkBoxSemikolonBuchungstext.Checked = True
        End If

        If parameterImport.SemikolonKurzbezeichnungen = 0 Then
            ChkBoxSemikolonKurzBez.Checked = False
        ElseIf parameterImport.SemikolonKurzbezeichnungen = 1 Then
            ChkBoxSemikolonKurzBez.Checked = True
        End If

        ' The skip options follow the same 0/1 mapping, so the parameter file decides their preset
        ' for each new client.
        If parameterImport.SkipStammdaten = 0 Then
            ChkBoxSkipStammdaten.Checked = False
        ElseIf parameterImport.SkipStammdaten = 1 Then
            ChkBoxSkipStammdaten.Checked = True
        End If
        If parameterImport.SkipKontenblaetter = 0 Then
            ChkBoxSkipKblatt.Checked = False
        ElseIf parameterImport.SkipKontenblaetter = 1 Then
            ChkBoxSkipKblatt.Checked = True
        End If
        If parameterImport.SkipSaldenlisten = 0 Then
            ChkBoxSkipSaldenlisten.Checked = False
        ElseIf parameterImport.SkipSaldenlisten = 1 Then
            ChkBoxSkipSaldenlisten.Checked = True
        End If
        If parameterImport.SkipOpListen = 0 Then
            ChkBoxSkipOpListen.Checked = False
        ElseIf parameterImport.SkipOpListen = 1 Then
            ChkBoxSkipOpListen.Checked = True
        End If

        'Abhaken on: nicht mehr standardmässig vorbelegen
        GroupBoxMandant.Enabled = True
        GroupBoxProgramme.Enabled = False
        GroupBoxFinanzbuchhaltung.Enabled = False
        GroupBoxVerdichtungExpand.Enabled = False
        GroupBoxSemikolon.Enabled = False
        GroupBoxSkipkonten.Enabled = False
        GroupBoxKost.Enabled = False
        GroupBoxLohn.Enabled = False
        GroupBoxAnlag.Enabled = False
        GroupBoxFormate.Enabled = False
        GrpAusgeziffertKontoVonBis.Enabled = True
        GrpAusgeziffertDatum.Enabled = True
        ' Default account range used by the CLng conversion in DatenabrufeAddison.
        TxtAusgeziffertKontoVon.Text = "10000"
        TxtAusgeziffertKontoBis.Text = "99999"
        BtnAktionen.Enabled = False

        ChkBoxDebitoren.Checked = False
        ChkBoxKreditoren.Checked = False
        ChkBoxSachkonten.Checked = False
        ChkBoxKontenblaetterSach.Checked = False
        ChkBoxKontenblaetterDebitoren.Checked = False
        ChkBoxKontenblaetterKreditoren.Checked = False
        ChkBoxOP.Checked = False
        ChkBoxBuchungen.Checked = False
        ChkBoxSaldenlistenSach.Checked = False
        ChkBoxSaldenlistenDeb.Checked = False
        ChkBoxSaldenlistenKred.Checked = False
        ChkBoxKost1Stamm.Checked = False
        ChkBoxKost2Stamm.Checked = False
        ChkBoxKost1Bewegungen.Checked = False
        ChkBoxKost2Bewegungen.Checked = False
        ChkBoxPersStamm.Checked = False
        ChkBoxLohnKonten.Checked = False
        ChkBoxAnlWg.Checked = False
        ChkBoxAnlSpiegel.Checked = False
        ChkBoxIndAusw1.Checked = False
        ChkBoxIndAusw2.Checked = False
        ChkBoxIndAusw3.Checked = False
        ChkBoxIndAusw4.Checked = False
        ChkBoxIndAusw5.Checked = False
        ChkBoxIndAusw6.Checked = False
        ChkBoxIndAusw7.Checked = False
        ChkBoxIndAusw8.Checked = False

        CmbWj.Items.Clear()
        CmbWj.Text = Nothing
        CbxPeriode.Text = Nothing
        ' Clearing the text and setting SelectedIndex to -1 removes the selection but keeps the
        ' client entries filled by Anmelden.
        CbxMandantNr.Text = ""
        CbxMandantNr.SelectedIndex = -1
        CbxIndWj.Items.Clear()
        CbxIndWj.Text = Nothing
        CbxIndPeriodeVon.Text = Nothing
        ' Clearing the lists means Statistik would show 0 for each count until a new retrieval
        ' fills them.
        ListeMandantenstamm2.Clear()
        adExportAuslesen.ListeMandantenstamm.Clear()

        adExportAuslesen.ListeSachkonten.Clear()
        adExportAuslesen.ListeUnterkonten.Clear()
        adExportAuslesen.ListeDebitoren.Clear()
        adExportAuslesen.ListeKreditoren.Clear()
        adExportAuslesen.ListeKontenblattSachkonten.Clear()
        adExportAuslesen.ListeKontenblattDebitoren.Clear()
        adExportAuslesen.ListeKontenblattKreditoren.Clear()
        adExportAuslesen.ListeSaldenSachkonten.Clear()
        adExportAuslesen.ListeSaldenDebitoren.Clear()
        adExportAuslesen.ListeSaldenKreditoren.Clear()
        adExportAuslesen.ListeOpDebitoren.Clear()
        adExportAuslesen.ListeOpKreditoren.Clear()
        adExportAuslesen.ListeKostenstellen.Clear()
        adExportAuslesen.ListeKostentraeger.Clear()
        adExportAuslesen.ListePersonalstamm.Clear()
        ' Grids 1–3 and 5–7 are cleared only when Abrufart is 0, while grids 4 and 8 are cleared
        ' whenever they have rows.
        If DgvInd1.RowCount > 0 Then If Abrufart = 0 Then DgvInd1.DataSource = Nothing
        If DgvInd2.RowCount > 0 Then If Abrufart = 0 Then DgvInd2.DataSource = Nothing
        If DgvInd3.RowCount > 0 Then If Abrufart = 0 Then DgvInd3.DataSource = Nothing
        If DgvInd4.RowCount > 0 Then DgvInd4.DataSource = Nothing
        If DgvInd5.RowCount > 0 Then If Abrufart = 0 Then DgvInd5.DataSource = Nothing
        If DgvInd6.RowCount > 0 Then If Abrufart = 0 Then DgvInd6.DataSource = Nothing
        If DgvInd7.RowCount > 0 Then If Abrufart = 0 Then DgvInd7.DataSource = Nothing
        If DgvInd8.RowCount > 0 Then DgvInd8.DataSource = Nothing
        DgvMandant.DataSource = Nothing
        TabControl1.SelectedTab = TabPageMain
        NeuToolStripButton.Enabled = False

    End Sub
#End Region

#Region "Anmelden/abmelden"

    ''' <summary>
    ''' When ConnectEx with the credentials from parameterImport throws any exception, Connect is
    ''' tried instead; an exception from Connect is not caught here.
    ''' </summary>
    Private Sub Anmelden()
        Try
            Mybom.ConnectEx(parameterImport.User, parameterImport.Password)
        Catch ex As Exception
            Mybom.Connect()
        End Try

        ' Success is judged by IsOpen, so a connection that did not open without throwing ends in
        ' the "Anmeldung abgebrochen" message.
        If Mybom.IsOpen Then
            TabControl1.Visible = True
            NeuToolStripButton.Visible = True
            For Each Mandant In Mybom.GetMandanten
                ' Each entry combines number and short name, e.g. client 5 appears as "5 | "
                ' followed by its short name.
                CbxMandantNr.Items.Add(Mandant.m_MandantenNr & " | " & Mandant.m_Kurzname)
            Next

            GroupBoxMandant.Enabled = True
            CbxMandantNr.Enabled = True
            LblMandatAuswahl.Visible = True
            Dim Anz_Mand As Long
            Anz_Mand = Mybom.GetMandanten.Count
            TsLabel1.Text = CStr(Today)
            TsLabel2.Text = "Angemeldet"
            TsLabel3.Text = "Mandanten: " + CStr(Anz_Mand)
            ' Periods 1 to 14 are added as strings on every successful login; Abmelden clears
            ' these three combos and the client combo, so logging in again after Abmelden does not
            ' duplicate the entries.
            With CbxPeriode
                .Items.Add("1")
                .Items.Add("2")
                .Items.Add("3")
                .Items.Add("4")
                .Items.Add("5")
                .Items.Add("6")
                .Items.Add("7")
                .Items.Add("8")
                .Items.Add("9")
                .Items.Add("10")
                .Items.Add("11")
                .Items.Add("12")
                .Items.Add("13")
                .Items.Add("14")
            End With
            With CbxIndPeriodeVon
                .Items.Add("1")
                .Items.Add("2")
                .Items.Add("3")
                .Items.Add("4")
                .Items.Add("5")
                .Items.Add("6")
                .Items.Add("7")
                .Items.Add("8")
                .Items.Add("9")
                .Items.Add("10")
                .Items.Add("11")
                .Items.Add("12")
                .Items.Add("13")
                .Items.Add("14")
            End With

            With CbxIndPeriodeBis
                .Items.Add("1")
                .Items.Add("2")
                .Items.Add("3")
                .Items.Add("4")
                .Items.Add("5")
                .Items.Add("6")
                .Items.Add("7")
                .Items.Add("8")
                .Items.Add("9")
                .Items.Add("10")
                .Items.Add("11")
                .Items.Add("12")
                .Items.Add("13")
                .Items.Add("14")
            End With

        Else
            MessageBox.Show("Anmeldung abgebrochen")
        End If
    End Sub

    Private Sub Abmelden()
        ' Close is called and Mybom set to Nothing before the controls are reset, so Mybom must be
        ' given a new object before Anmelden can connect again.
        If Mybom.IsOpen Then
            Mybom.Close()
            Mybom = Nothing
            GroupBoxStatistiken.Visible = False
            LblCountDebitorenStamm.Text = ""
            LblCountKontenblattSachkonten.Text = ""
            LblCountKontenblattDebitoren.Text = ""
            LblCountKontenblattKreditoren.Text = ""
            LblCountkreditorenStamm.Text = ""
            LblCountOpDebitoren.Text = ""
            LblCountOpKreditoren.Text = ""
            LblCountSachkontenStamm.Text = ""
            LblCountSusaDebitoren.Text = ""
            LblCountSusaKreditoren.Text = ""
            LblCountSusaSachkonten.Text = ""
            LblCountUnterkontenStamm.Text = ""
            LblCountKostenstellen.Text = ""
            LblCountKostentraeger.Text = ""
            LblCountPersonalstamm.Text = ""
            ' Unlike NeuerMandant, the client entries themselves are removed, since they belong to
            ' the closed connection.
            CbxMandantNr.Items.Clear()
            CbxMandantNr.Text = Nothing
            GroupBoxFinanzbuchhaltung.Enabled = False
            GroupBoxKost.Enabled = False
            GroupBoxLohn.Enabled = False
            GroupBoxAktionen.Enabled = True

            ChkBoxFibu.Checked = False
            ChkBoxKost.Checked = False
            ChkBoxLohn.Checked = False
            ChkBoxAnl.Checked = False
            ChkBoxIndividual.Checked = False
            ChkBoxDebitoren.Checked = False
            ChkBoxKreditoren.Checked = False
            ChkBoxSachkonten.Checked = False
            ChkBoxKontenblaetterSach.Checked = False
            ChkBoxKontenblaetterDebitoren.Checked = False
            ChkBoxKontenblaetterKreditoren.Checked = False
            ChkBoxOP.Checked = False
            ChkBoxSaldenlistenSach.Checked = False
            ChkBoxSaldenlistenDeb.Checked = False
            ChkBoxSaldenlistenKred.Checked = False

            ChkBoxBuchungen.Checked = False
            ChkBoxKost1Stamm.Checked = False
            ChkBoxKost2Stamm.Checked = False
            ChkBoxKost1Bewegungen.Checked = False
            ChkBoxKost2Bewegungen.Checked = False
            ChkBoxPersStamm.Checked = False
            ChkBoxLohnKonten.Checked = False
            ChkBoxAnlWg.Checked = False
            ChkBoxAnlSpiegel.Checked = False
            ChkBoxIndAusw1.Checked = False
            ChkBoxIndAusw2.Checked = False
            ChkBoxIndAusw3.Checked = False
            ChkBoxIndAusw4.Checked = False
            ChkBoxIndAusw5.Checked = False
            ChkBoxIndAusw6.Checked = False
            ChkBoxIndAusw7.Checked = False
            ChkBoxIndAusw8.Checked = False

            CmbWj.Items.Clear()
            CmbWj.Text = Nothing
            CbxPeriode.Text = Nothing
            ' The period items are removed here because Anmelden adds them again on the next
            ' login.
            CbxPeriode.Items.Clear()
            CbxIndWj.Items.Clear()
            CbxIndWj.Text = Nothing
            CbxIndPeriodeVon.Text = Nothing
            CbxIndPeriodeBis.Text = Nothing
            CbxIndPeriodeVon.Items.Clear()
            CbxIndPeriodeBis.Items.Clear()
            TabControl1.SelectedTab = TabPageMain
            NeuToolStripButton.Enabled = False
            TabControl1.Visible = False
            TsLabel1.Text = "Bitte anmelden"
            TsLabel3.Text = ""

            MessageBox.Show("Datenbank getrennt", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Form1_Load is called last, after every control has been reset and the message
            ' confirmed.
            Form1_Load()
        Else
            MessageBox.Show("Keine Verbindung aktiv", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Stat
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Statistik()
        ' Each count is formatted with "#,##0" under the current culture, e.g. 1234 entries show
        ' as "1,234" with an English culture or "1.234" with a German one, and 0 shows as "0".
        GroupBoxStatistiken.Visible = True
        LblCountSachkontenStamm.Text = Format(adExportAuslesen.ListeSachkonten.Count, "#,##0")
        LblCountUnterkontenStamm.Text = Format(adExportAuslesen.ListeUnterkonten.Count, "#,##0")
        LblCountDebitorenStamm.Text = Format(adExportAuslesen.ListeDebitoren.Count, "#,##0")
        LblCountkreditorenStamm.Text = Format(adExportAuslesen.ListeKreditoren.Count, "#,##0")
        LblCountKontenblattSachkonten.Text = Format(adExportAuslesen.ListeKontenblattSachkonten.Count, "#,##0")
        LblCountKontenblattDebitoren.Text = Format(adExportAuslesen.ListeKontenblattDebitoren.Count, "#,##0")
        LblCountKontenblattKreditoren.Text = Format(adExportAuslesen.ListeKontenblattKreditoren.Count, "#,##0")
        LblCountOpDebitoren.Text = Format(adExportAuslesen.ListeOpDebitoren.Count, "#,##0")
        LblCountOpKreditoren.Text = Format(adExportAuslesen.ListeOpKreditoren.Count, "#,##0")
        LblCountSusaDebitoren.Text = Format(adExportAuslesen.ListeSaldenDebitoren.Count, "#,##0")
        LblCountSusaKreditoren.Text = Format(adExportAuslesen.ListeSaldenKreditoren.Count, "#,##0")
        LblCountSusaSachkonten.Text = Format(adExportAuslesen.ListeSaldenSachkonten.Count, "#,##0")
        LblCountKostenstellen.Text = Format(adExportAuslesen.ListeKostenstellen.Count, "#,##0")
        LblCountKostentraeger.Text = Format(adExportAuslesen.ListeKostentraeger.Count, "#,##0")
        LblCountPersonalstamm.Text = Format(adExportAuslesen.ListePersonalstamm.Count, "#,##0")
    End Sub

#End Region

End Class
