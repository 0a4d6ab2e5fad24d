' Loads, resets, imports and saves for the converter form. Form1_Load creates the shared objects
' (parameterImport, faktoren, kontenrahmen, thirdPartyProvidersImport), fills every combo box,
' restores stored selections and ends in the start state from SteuerelementeLoad. A provider
' chosen by hand or by AutoFinder is applied through SetControlsProviders.
' AufbereitenThirdPartyProvider then copies the form's settings into faktoren and hands faktoren
' and kontenrahmen to Ordnerauslesen. The redirect and skip-account loaders fill kontenrahmen's
' dictionaries, which the grids, the save dialogs and the import read. NeuerImport swaps in new
' provider and factor objects and returns to the start state; Beenden stores the paths on exit.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Eigenschaften"
    ''' <summary>
    ''' Set by Program from -Env: before the form is shown; Form1_Load passes it to parameterImport.
    ''' </summary>
    Public Property Umgebung() As String
        Get
            Return Me._Umgebung
        End Get
        Set(ByVal value As String)
            Me._Umgebung = value
        End Set
    End Property

    ''' <summary>
    ''' True when the provider aborted reading the export (faktoren.Abbruch).
    ''' </summary>
    Private Property Abbruchwert() As Boolean
        Get
            Return Me._Abbruchwert
        End Get
        Set(ByVal value As Boolean)
            Me._Abbruchwert = value
        End Set
    End Property

    ''' <summary>
    ''' The client number the converted data is written under (the new number where one is given).
    ''' </summary>
    Private Property MandantenNummerDorrinex() As Long
        Get
            Return Me._MandantenNummerDorrinex
        End Get
        Set(ByVal value As Long)
            Me._MandantenNummerDorrinex = value
        End Set
    End Property

    ''' <summary>
    ''' Set from the chosen provider: its skip accounts come from the standard table.
    ''' </summary>
    Private Property SkipKontenStandard() As Boolean
        Get
            Return Me._SkipKontenStandard
        End Get
        Set(ByVal value As Boolean)
            Me._SkipKontenStandard = value
        End Set
    End Property
#End Region

#Region "Laden"
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' NeuerImport later replaces faktoren and thirdPartyProvidersImport but keeps
        ' parameterImport and kontenrahmen, so these two live for the whole session.
        parameterImport = New ParameterImport
        faktoren = New Faktoren
        kontenrahmen = New Kontenrahmen
        thirdPartyProvidersImport = New ThirdPartyProvidersImport

        'Einstellungen laden
        parameterImport.SetUmgebung(Umgebung)
        parameterImport.Set_Values(New SaveJson)
        ' This check resolves against the working directory, not the executable folder, and only
        ' the bare file name is passed on.
        If File.Exists(Path.Combine(Directory.GetCurrentDirectory, "Config", "EinstellungenDatenKonverter.ini")) Then
            parameterImport.ImportEinstellungen("EinstellungenDatenKonverter.ini")
        End If

        'Kombofelder füllen
        Dim anbieter As New List(Of String)
        ' A provider can carry several display names, and one name may belong to more than one
        ' provider. The Contains check keeps each name once, and the sort gives the combo
        ' alphabetical order whatever the provider order.
        For Each provider As IThirdPartyProvider In thirdPartyProvidersImport.Providers
            For Each name As String In provider.EmbeddedProvider
                If Not anbieter.Contains(name) Then anbieter.Add(name)
            Next
        Next
        anbieter.Sort()
        CbxThirdPartyProvider.Items.AddRange(anbieter.ToArray)

        ' AufbereitenThirdPartyProvider maps index 1 to akte output and any other index, including
        ' no selection, to addison.
        CbxAusgabeformat.Items.Add("ADDISON")
        CbxAusgabeformat.Items.Add("AKTE - DALTETEC")

        ' Index 0 is Buchungssatz and 1 is Verrechnungskonto. The index goes to faktoren and to
        ' SkipkontenEinlesen, so the order must stay.
        CbxAufbereitung.Items.Add("Buchungssatz")
        CbxAufbereitung.Items.Add("Verrechnungskonto")

        ' Only the indexes of these two lists leave the form, as text for faktoren and as numbers
        ' for CreateMandantenvorlage, so reordering changes the meaning of stored settings.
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

        ' Index 0 sets the Filesystem flag and index 1 the SBA flag in
        ' AufbereitenThirdPartyProvider.
        CbxDokumentenAblage.Items.Add("Filesystem")
        CbxDokumentenAblage.Items.Add("SBA")

        CbxOpVerwaltung.Items.Add("Ja")
        CbxOpVerwaltung.Items.Add("Nein")

        CbxSpeichern.Items.Add("Automatisch")
        CbxSpeichern.Items.Add("Manuell")

        ' Index 0 is yes and 1 is no.
        CbxFreieFelderJN.Items.Add("Ja")
        CbxFreieFelderJN.Items.Add("Nein")

        ' Sixteen periods make index 15 period 16, the index used here as the Bis default and as
        ' the fallback in CbxPeriodeBis_SelectedIndexChanged.
        For periode As Integer = 1 To 16
            CbxPeriodeVon.Items.Add(CStr(periode))
            CbxPeriodeBis.Items.Add(CStr(periode))
        Next

        ' The order is the row order of skr.ini (Kontenrahmen.SearchSkr).
        For Each skr As String In {"Frei", "3", "4", "13", "42", "45", "49", "51", "520", "521", "580", "581", "585", "586"}
            ' Both charts share one list, so an index means the same chart old and new.
            ' KrUmleitungEinlesen treats index 0 ("Frei") and -1 as no new chart.
            CbxSkrAlt.Items.Add(skr)
            CbxSkrNeu.Items.Add(skr)
        Next

        ' The length combos list each length at its own index (index 4 = four digits); index 0 is
        ' no length.
        For laenge As Integer = 0 To 16
            Dim eintrag As String = If(laenge = 0, "", CStr(laenge))
            ' Ledger-account combos stop at 15 (16 entries) and person-account combos go to 16 (17
            ' entries). A person length can therefore be one more than the longest ledger length,
            ' which the +1 in ChkPraefixJN_CheckedChanged uses.
            If laenge <= 15 Then
                CbxSkrAltLaengeSachkonten.Items.Add(eintrag)
                CbxSkrNeuLaengeSachkonten.Items.Add(eintrag)
            End If
            CbxSkrAltLaengePersonenkonten.Items.Add(eintrag)
            CbxSkrNeuLaengePersonenkonten.Items.Add(eintrag)
        Next

        'Einstellungen Kombofelder setzen
        CbxAusgabeformat.SelectedIndex = parameterImport.Ausgabeformat
        CbxDokumentenAblage.SelectedIndex = parameterImport.Dokumentenablage
        ' ListeEinstellungen is positional. More than 7 entries guarantees items 1 to 3, 6 and 7,
        ' and items 0, 4 and 5 are not read here. Example: 8 entries take this branch, 7 take the
        ' defaults.
        If parameterImport.ListeEinstellungen.Count > 7 Then
            CbxAufbereitung.SelectedIndex = CInt(parameterImport.ListeEinstellungen.Item(1))
            CbxVersteuerungsArt.SelectedIndex = CInt(parameterImport.ListeEinstellungen.Item(2))
            CbxVersteuerungsZeitraum.SelectedIndex = CInt(parameterImport.ListeEinstellungen.Item(3))
            CbxOpVerwaltung.SelectedIndex = CInt(parameterImport.ListeEinstellungen.Item(6))
            CbxSpeichern.SelectedIndex = CInt(parameterImport.ListeEinstellungen.Item(7))
        Else
            ' In this fallback the two Versteuerung combos are not set and stay at -1, which later
            ' reaches faktoren as "-1".
            CbxAufbereitung.SelectedIndex = 0
            CbxOpVerwaltung.SelectedIndex = 0
            CbxSpeichern.SelectedIndex = parameterImport.GdpduKonverter_Speichern
        End If
        ' At least 12 entries are needed for items 10 and 11. CBool accepts True/False text or
        ' numeric text.
        If parameterImport.ListeEinstellungen.Count > 11 Then
            ChkSkipBuchungen.Checked = CBool(parameterImport.ListeEinstellungen.Item(10))
            ChkSkipSusaSach.Checked = CBool(parameterImport.ListeEinstellungen.Item(11))
        End If
        ' Free fields start at Nein on every launch and are not restored from the settings.
        CbxFreieFelderJN.SelectedIndex = 1
        ' Bis is set before Von. Its change handler therefore compares 15 with Von's -1, finds
        ' nothing wrong and shows no message.
        CbxPeriodeBis.SelectedIndex = 15
        CbxPeriodeVon.SelectedIndex = 0
        CbxSkrAlt.SelectedIndex = 0

        ' Pfadangaben
        tsTxtImportPath.Text = parameterImport.GdpduKonverter_PathImport
        tsTxtExportPath.Text = parameterImport.GdpduKonverter_PathExport

        'Form anpassen
        Me.Text = "GDPdU-Konverter"
        StatusStrip1.SizingGrip = False
        ' Today has no time part, so the implicit conversion shows only the date, in the current
        ' culture's format.
        TsLabel1.Text = Today
        TsLabel2.Text = ""
        TsLabel3.Text = ""

        ' This runs after all index assignments, so its fixed start state is what the user sees
        ' first.
        SteuerelementeLoad()

    End Sub

    ''' <summary>
    ''' The start state of the controls: only the import source, the provider choice and the
    ''' settings are open; analysis, chart and result parts are hidden until a provider is read.
    ''' </summary>
    Private Sub SteuerelementeLoad()
        tsTxtImportPath.Enabled = True
        tsBtnOpenImport.Enabled = True
        tsBtnAutoFind.Enabled = True
        ' Quick import is switched on only by SetControlsProviders, once a provider has been
        ' applied.
        tsBtnQuickImport.Enabled = False
        ÖffnenToolStripMenuItem.Enabled = True
        CbxThirdPartyProvider.Enabled = True
        tsTxtExportPath.Enabled = True
        tsBtnOpenExport.Enabled = True
        tsBtnSpeichern.Enabled = False
        SpeichernToolStripMenuItem.Enabled = False

        GrpThirdPartyProvider.Enabled = True
        GrpEinstellungen.Enabled = True
        GrpBereich.Enabled = False
        GrpMandantNeu.Enabled = False

        TabControlGDPdU.Visible = False
        GrpMandantAlt.Visible = False
        GrpWirtschaftsJahr.Visible = False
        GrpAktionen.Visible = False
        TabControlSKR.Visible = False
        BtnAufbereiten.Visible = False
        TabControlStatistik.Visible = False

        ' The pages are removed from the collections, not disposed. The page fields remain and can
        ' be added back later.
        TabControlHauptseite.TabPages.Remove(TabPageMandant)
        TabControlHauptseite.TabPages.Remove(TabPageDebitoren)
        TabControlHauptseite.TabPages.Remove(TabPageKreditoren)
        TabControlHauptseite.TabPages.Remove(TabPageSachkonten)
        TabControlHauptseite.TabPages.Remove(TabPageBuchungen)
        TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteSachkonten)
        TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteDeb)
        TabControlHauptseite.TabPages.Remove(TabPageSaldenlisteKred)
        TabControlHauptseite.TabPages.Remove(TabPageOpDebitoren)
        TabControlHauptseite.TabPages.Remove(TabPageOpKreditoren)
        TabControlHauptseite.TabPages.Remove(TabPageOpSachkonten)

        TabControlSKR.TabPages.Remove(TabPageSkrDetails)
        TabControlSKR.TabPages.Remove(TabPageSkrKrWechsel)
        TabControlSKR.TabPages.Remove(TabPageSkrSkipkonten)
        TabControlSKR.TabPages.Remove(TabPageSkrFF)
    End Sub

    ''' <summary>
    ''' Applies the chosen provider's flags: which areas it supplies (checked and enabled), the
    ''' Aufbereitung choice, the prefix for person accounts and where its skip accounts come from.
    ''' </summary>
    Private Sub SetControlsProviders(provider As IThirdPartyProvider)
        ' Nothing sends the form back to the start state, so no earlier provider's area or prefix
        ' flags stay active.
        If provider Is Nothing Then
            SteuerelementeLoad()
            Exit Sub
        End If

        GrpBereich.Enabled = True
        tsBtnQuickImport.Enabled = True

        ' The areas first: checking one of them also checks ChkFibu.
        ChkMandant.Enabled = provider.chk_Mandant_Enabled
        ChkMandant.Checked = provider.chk_Mandant_Checked
        ChkDebitoren.Enabled = provider.chk_Debitoren_Enabled
        ChkDebitoren.Checked = provider.chk_Debitoren_Checked
        ChkKreditoren.Enabled = provider.chk_Kreditoren_Enabled
        ChkKreditoren.Checked = provider.chk_Kreditoren_Checked
        ChkSachkonten.Enabled = provider.chk_Sachkonten_Enabled
        ChkSachkonten.Checked = provider.chk_Sachkonten_Checked
        ChkBuchungen.Enabled = provider.chk_Buchungen_Enabled
        ChkBuchungen.Checked = provider.chk_Buchungen_Checked
        ChkSaldenlisten.Enabled = provider.chk_SaldenListen_Enabled
        ChkSaldenlisten.Checked = provider.chk_SaldenListen_Checked
        ChkOpListen.Enabled = provider.chk_OpListen_Enabled
        ChkOpListen.Checked = provider.chk_OpListen_Checked
        ChkAnlag.Enabled = provider.chk_Anlagenbuchhaltung_Enabled
        ChkAnlag.Checked = provider.chk_Anlagenbuchhaltung_Checked
        ChkFibu.Enabled = provider.chk_Finanzbuchhaltung_Enabled
        ' ChkFibu is set last and directly from the provider. Assigning Checked does not raise
        ' ChkFibu_Click, so provider defaults are not applied again, and a False here does not run
        ' that handler's clearing of the sub-boxes.
        ChkFibu.Checked = provider.chk_Finanzbuchhaltung_Checked

        CbxAufbereitung.Enabled = provider.cbx_Aufbereitung_Enabled

        PraefixStandard = provider.Praefix_Freischalten
        ' One checkbox serves both prefix modes. It is enabled or checked when either the prepend
        ' or the replace flag is set, and later its caption decides which mode faktoren receives.
        ChkPraefixJN.Enabled = provider.Praefix_Chk_Voranstellen_Enabled Or provider.Praefix_Chk_Ersetzen_Enabled
        ChkPraefixJN.Checked = provider.Praefix_Chk_Voranstellen_Checked Or provider.Praefix_Chk_Ersetzen_Checked
        ' This comes after Checked, so the provider's values replace any defaults 1 and 7 that
        ' ChkPraefixJN_CheckedChanged wrote. With the box checked, an empty value is refilled by
        ' the TextChanged handlers.
        TxtPraefixDebitoren.Text = CStr(provider.Praefix_Txt_Debitoren_Value)
        TxtPraefixKreditoren.Text = CStr(provider.Praefix_Txt_Kreditoren_Value)

        SkipKontenStandard = provider.skipKonten_Standard
        CbxFreieFelderJN.Enabled = provider.FreieFelder

        ' This is the final recompute once all area boxes hold the provider's values. ChkMandant
        ' and ChkFibu play no part in it.
        Set_BtnAufbereitung()
    End Sub
#End Region

#Region "Import"
    ''' <summary>
    ''' Resets the form for the next export: new lists and factors, empty grids and client fields,
    ''' all groups open again and no provider chosen.
    ''' </summary>
    Private Sub NeuerImport()
        ' New objects are created rather than cleared, so nothing the last run stored in them
        ' carries over. kontenrahmen and parameterImport are kept.
        faktoren = New Faktoren
        thirdPartyProvidersImport = New ThirdPartyProvidersImport
        Abbruchwert = False
        MehrJahresUebernahme = 0

        ' Only the grids are unbound. kontenrahmen keeps its redirect and skip dictionaries until
        ' the loaders run again, and AufbereitenThirdPartyProvider reads the redirect count.
        DgvMandant.DataSource = Nothing
        DgvDebitoren.DataSource = Nothing
        DgvKreditoren.DataSource = Nothing
        DgvSachkonten.DataSource = Nothing
        DgvUnterkonten.DataSource = Nothing
        DgvBuchungen.DataSource = Nothing
        DgvSaldenlisteSach.DataSource = Nothing
        DgvSaldenlisteDebitoren.DataSource = Nothing
        DgvSaldenlisteKreditoren.DataSource = Nothing
        DgvOpDebitoren.DataSource = Nothing
        DgvOpKreditoren.DataSource = Nothing
        DgvOpSachkonten.DataSource = Nothing
        DgvSkipkonten.DataSource = Nothing
        DgvKrUmleitung.DataSource = Nothing

        TxtMandantNummer.Text = ""
        ' Unchecked, the next run writes under the old client number again.
        ChkMandantNeuNr.Checked = False
        LblMandantBezeichnung.Text = ""
        LblOrt.Text = ""
        LblWjGdpdu.Text = ""
        LblWjMandanteninfoCsv.Text = ""

        ' Groups locked during the last run are reopened, including both SKR groups that the
        ' prefix checkbox disables.
        GrpAktionen.Enabled = True
        GrpSkrAlt.Enabled = True
        GrpSkrNeu.Enabled = True
        GrpPraefixPerskto.Enabled = True
        GrpSkrDetailAlt.Enabled = True
        GrpSkrDetailNeu.Enabled = True
        GrpSkrKrUmleitungOptionen.Enabled = True
        GrpSkrSkipBereiche.Enabled = True
        GrpSkrSkipOptionen.Enabled = True
        NeuToolStripMenuItem.Enabled = True

        ' "Frei" hides the chart parts; the next analysis sets the chart again.
        CbxSkrAlt.SelectedIndex = 0
        ' Both are reset: the index clears the selection and the empty Text clears anything typed
        ' into the combo.
        CbxThirdPartyProvider.SelectedIndex = -1
        CbxThirdPartyProvider.Text = ""

        TsLabel1.Text = Today
        TsLabel2.Text = ""
        TsLabel3.Text = ""

        ' SteuerelementeLoad runs last, so the start state wins over whatever the resets above
        ' changed.
        SteuerelementeLoad()
    End Sub

    Private Sub OeffnenImport()
        Dim dialog As New FolderBrowserDialog
        ' The dialog opens at the current import path, and the box changes only on OK.
        dialog.SelectedPath = tsTxtImportPath.Text
        dialog.Description = "Verzeichnis GDPdU auswählen"
        dialog.ShowNewFolderButton = False
        Dim result As DialogResult = dialog.ShowDialog()
        If result = DialogResult.OK Then
            tsTxtImportPath.Text = dialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Detects the provider from the files of the import folder (017 FindThirdPartyProvider),
    ''' selects it and analyses its client data.
    ''' </summary>
    Private Sub AutoFinder()
        ' When the folder is missing, the user is sent straight to the folder dialog. Detection
        ' does not rerun after a folder is picked.
        If Not Directory.Exists(tsTxtImportPath.Text) Then
            MessageBox.Show("Der Ordner " & tsTxtImportPath.Text & Environment.NewLine &
                            Environment.NewLine &
                            " ist nicht vorhanden", "Ordner nicht vorhanden", MessageBoxButtons.OK, MessageBoxIcon.Information)
            OeffnenImport()
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        Dim provider As IThirdPartyProvider = thirdPartyProvidersImport.FindThirdPartyProvider(String.Empty, tsTxtImportPath.Text, faktoren)
        Me.Cursor = Cursors.Default

        If provider Is Nothing Then
            MessageBox.Show("Für den Ordner " & tsTxtImportPath.Text & " wurde kein Fremdanbieter erkannt.", "AutoFinder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' A failed detection does not count as an aborted read.
            faktoren.Abbruch = False
            Exit Sub
        End If

        ' Selecting the provider applies its controls through CbxThirdPartyProvider_SelectedIndexChanged.
        CbxThirdPartyProvider.SelectedItem = provider.EmbeddedProvider.FirstOrDefault
        ' The detected provider object is analysed directly. The combo was filled from the same
        ' EmbeddedProvider lists in Form1_Load.
        Analyse_ThirdPartyProviderAutoFinder(provider)
    End Sub

    ''' <summary>
    ''' Hands the form's settings to faktoren and lets the provider read the export
    ''' (ThirdPartyProvidersImport.Ordnerauslesen) with the old chart, its redirects and skip
    ''' accounts.
    ''' </summary>
    Private Sub AufbereitenThirdPartyProvider()
        TsLabel1.Text = "Aufbereitung"
        ' DoEvents lets the status text paint before the long read blocks the UI thread.
        Application.DoEvents()

        With faktoren
            .ProviderName = CStr(CbxThirdPartyProvider.SelectedItem)
            ' Only index 1 gives akte. Index 0 and no selection (-1) both give addison.
            If CbxAusgabeformat.SelectedIndex = 1 Then
                .ZalvoVo = "akte"
            Else
                .ZalvoVo = "addison"
            End If
            .Path_Import = tsTxtImportPath.Text
            .Path_Export_Konvertierung = tsTxtExportPath.Text
            .Automatik = False
            .MehrJahresUebernahme = MehrJahresUebernahme

            'Mandant
            If thirdPartyProvidersImport.ListeStammMandanten.Count > 0 Then
                ' Val reads the leading number and stops at the first non-digit, so "12345 X"
                ' gives 12345 and empty text gives 0. Only the first master client is used; with
                ' none, the Beraternummer is left as it is.
                .Beraternummer = CLng(Val(thirdPartyProvidersImport.ListeStammMandanten(0).Beraternummer))
            End If
            .Mandant_Nummer_Alt = TxtMandantNummer.Text
            ' Example: old number 100 and new number 200 give Mandant_Nummer_Neu 200 when checked
            ' and 100 when unchecked. Mandant_Nummer_Alt stays the raw text.
            If ChkMandantNeuNr.Checked Then
                .Mandant_Nummer_Neu = CLng(Val(TxtMandantNummerNeu.Text))
            Else
                .Mandant_Nummer_Neu = CLng(Val(TxtMandantNummer.Text))
            End If
            MandantenNummerDorrinex = .Mandant_Nummer_Neu
            .Mandant_Name = LblMandantBezeichnung.Text
            ' The fiscal-year dates go over as text in the current culture's short date format,
            ' not as Date values.
            .Wj_Beginn = dtpWjVon.Value.ToShortDateString
            .Wj_Ende = dtpWjBis.Value.ToShortDateString
            .Wj_Id = WjId
            .GdpduVersion = GdpduVersion

            'Bereiche
            .Chk_Mandant = ChkMandant.Checked
            .Chk_Finanzbuchhaltung = ChkFibu.Checked
            .Chk_Debitoren = ChkDebitoren.Checked
            .Chk_Kreditoren = ChkKreditoren.Checked
            .Chk_Sachkonten = ChkSachkonten.Checked
            .Chk_Buchungen = ChkBuchungen.Checked
            .Chk_Saldenlisten = ChkSaldenlisten.Checked
            .Chk_OpListen = ChkOpListen.Checked
            .Chk_Anlagenbuchhaltung = ChkAnlag.Checked
            .Chk_Lohnbuchhaltung = ChkLohnDLS.Checked

            'Einstellungen
            .Aufbereitung_Buchungssatz = CbxAufbereitung.SelectedIndex
            .Aufbereitung_Art = CStr(CbxAufbereitung.SelectedItem)
            ' These three carry the index as text. Example: "Ist" gives "1", and no selection
            ' gives "-1".
            .Versteuerung_Art = CStr(CbxVersteuerungsArt.SelectedIndex)
            .Versteuerung_Zeitraum = CStr(CbxVersteuerungsZeitraum.SelectedIndex)
            .OpVerwaltung = CStr(CbxOpVerwaltung.SelectedIndex)
            ' Only index 0 (Ja) switches free-field transfer on. Nein and no selection both switch
            ' it off.
            .FreieFelderUebernehmen = (CbxFreieFelderJN.SelectedIndex = 0)
            .Dokumente_Aufbereiten = (parameterImport.GdpduKonverter_BelegeAufbereiten = 1)
            ' With no selection neither case matches, so both document flags keep their current
            ' values in faktoren.
            Select Case CbxDokumentenAblage.SelectedIndex
                Case 0 'Filesystem
                    .Dokumente_Filesystem = 1
                    .Dokumente_SBA = 0
                Case 1 'SBA
                    .Dokumente_Filesystem = 0
                    .Dokumente_SBA = 1
            End Select
            .Dokumente_Docuware = 0

            'Kontenrahmen alt
            .Skr_Alt = CStr(CbxSkrAlt.SelectedItem)
            .Alt_Skr_Laenge_Sachkonten = CbxSkrAltLaengeSachkonten.SelectedIndex
            .Alt_Skr_Laenge_Personenkonten = CbxSkrAltLaengePersonenkonten.SelectedIndex
            ' Empty or non-numeric boxes give 0 through Val.
            .Alt_Skr_Sv_Sach = CLng(Val(TxtAltSvSach1.Text))
            .Alt_Skr_Sv_Sach2 = CLng(Val(TxtAltSvSach2.Text))
            .Alt_Skr_Sv_Deb = CLng(Val(TxtAltSvDebitor1.Text))
            .Alt_Skr_Sv_Deb2 = CLng(Val(TxtAltSvDebitor2.Text))
            .Alt_Skr_Sv_Kred = CLng(Val(TxtAltSvKreditor1.Text))
            .Alt_Skr_Sv_Kred2 = CLng(Val(TxtAltSvKreditor2.Text))

            'Kontenrahmen neu
            .Skr_Neu = CStr(CbxSkrNeu.SelectedItem)
            .Skr_TdConv = CInt(Val(TxtSkrNeuAddison.Text))
            .Neu_Skr_Laenge_Sachkonten = CbxSkrNeuLaengeSachkonten.SelectedIndex
            .Neu_Skr_Laenge_Personenkonten = CbxSkrNeuLaengePersonenkonten.SelectedIndex
            .Multiplikator_Sachkonten = CLng(Val(txtMultiplikatorSachkonten.Text))
            .Multiplikator_Personenkonten = CLng(Val(txtMultiplikatorPersonen.Text))
            ' Both multipliers start equal here; this method applies no prefix to either.
            .Multiplikator_Personenkonten_VorPraefix = .Multiplikator_Personenkonten
            .Neu_Skr_VerrechnungsKonto = CLng(Val(TxtVerrechnung.Text))
            .Neu_Skr_Von_Sachkonten = CLng(Val(TxtVonSach.Text))
            .Neu_Skr_Bis_Sachkonten = CLng(Val(TxtBisSach.Text))
            .Neu_Skr_Differenz_Sachkonten = CLng(Val(TxtDiffSach.Text))
            .Neu_Skr_Von_Debitoren = CLng(Val(TxtVonDebitor.Text))
            .Neu_Skr_Bis_Debitoren = CLng(Val(TxtBisDebitor.Text))
            .Neu_Skr_Differenz_Debitoren = CLng(Val(TxtDiffDebitoren.Text))
            .Neu_Skr_Von_Kreditoren = CLng(Val(TxtVonKreditor.Text))
            .Neu_Skr_Bis_Kreditoren = CLng(Val(TxtBisKreditor.Text))
            .Neu_Skr_Differenz_Kreditoren = CLng(Val(TxtDiffKreditoren.Text))
            .Neu_Skr_Sv_Sach = CLng(Val(TxtSvSach.Text))
            .Neu_Skr_Sv_Deb = CLng(Val(TxtSvDebitor.Text))
            .Neu_Skr_Sv_Kred = CLng(Val(TxtSvKreditor.Text))
            .Neu_Skr_Verrechnung_Op_Sachkonten = CLng(Val(TxtVerrechnungOpSachkonten.Text))
            .Neu_Skr_Verrechnung_Op_Debitoren = CLng(Val(TxtVerrechnungOpDebitoren.Text))
            .Neu_Skr_Verrechnung_Op_Kreditoren = CLng(Val(TxtVerrechnungOpKreditoren.Text))

            'Praefix Personenkonten
            .Chk_PraefixPerskto = ChkPraefixJN.Checked
            .Praefix_Debitor = TxtPraefixDebitoren.Text
            .Praefix_Kreditor = TxtPraefixKreditoren.Text
            ' The mode is read from the caption that ChkPraefixJN_CheckedChanged sets, so these
            ' strings must match it exactly. A checked box with any other caption sets neither
            ' flag, though Chk_PraefixPerskto is still True.
            .Praefix_Personen_Ersetzen = ChkPraefixJN.Checked And ChkPraefixJN.Text = "Buchstaben ersetzen"
            .Praefix_Personen_Voranstellen = ChkPraefixJN.Checked And ChkPraefixJN.Text = "Ziffer voranstellen"

            'Kontenrahmenwechsel und Skipkonten
            .KrWechselAktiv = kontenrahmen.dictKrUmleitung.Count > 0
            .KrWechselStandard = (parameterImport.Herkunft_Datei_KrUmleitung = "Standard")
            .SkipKonten_Standard = SkipKontenStandard
            .SkipKonten_Buchungen = ChkSkipBuchungen.Checked
            .SkipKonten_SusaSachkonten = ChkSkipSusaSach.Checked
        End With

        ' The same kontenrahmen instance is passed for both chart parameters. The abort flag is
        ' read only after the read returns.
        thirdPartyProvidersImport.Ordnerauslesen(faktoren, kontenrahmen, kontenrahmen)
        Abbruchwert = faktoren.Abbruch
    End Sub
#End Region

#Region "Kontenrahmenwechsel und Skipkonten"
    ''' <summary>
    ''' Loads the account redirection into kontenrahmen: the standard table of the SKR pair, or
    ''' with Individual the file Umleitungsdatei in PathImport.
    ''' </summary>
    Private Sub KrUmleitungEinlesen(PathImport As String, Umleitungsdatei As String, Individual As Boolean)
        ' A chosen file (Individual) is always loaded. The standard table needs a new chart other
        ' than "Frei" (index 0) or no selection (-1).
        If Not Individual And CbxSkrNeu.SelectedIndex <= 0 Then
            ' No new chart chosen yet: nothing to redirect to.
            kontenrahmen.dictKrUmleitung.Clear()
        Else
            ' The charts go over as numbers: Val turns "4" into 4, and "Frei" or no selection into
            ' 0. The lengths go over as combo indexes.
            kontenrahmen.Get_KrUmleitung(parameterImport,
                                         CInt(Val(CStr(CbxSkrAlt.SelectedItem))),
                                         CInt(Val(CStr(CbxSkrNeu.SelectedItem))),
                                         CbxSkrAltLaengeSachkonten.SelectedIndex,
                                         CbxSkrNeuLaengeSachkonten.SelectedIndex,
                                         PathImport,
                                         Umleitungsdatei,
                                         Individual)
        End If

        ' ToArray copies the pairs, so the grid shows Key and Value columns and does not follow
        ' later changes to the dictionary.
        DgvKrUmleitung.DataSource = kontenrahmen.dictKrUmleitung.ToArray
        ' The source text shows what the load just used, as reported by parameterImport.
        txtSkrUmleitungHerkunft.Text = parameterImport.Herkunft_Datei_KrUmleitung
    End Sub

    ''' <summary>
    ''' Loads the skip accounts into kontenrahmen: the first dtb_skipkonten.csv in the import folder
    ''' (or, with Individual, in the folder of the chosen file Datei), else those of the old chart.
    ''' </summary>
    Private Sub SkipkontenEinlesen(Individual As Boolean, Datei As String)
        ' Only the folder of Datei is passed on and its file name is dropped, which is why the
        ' open dialog filters for dtb_skipkonten.csv.
        Dim pfad As String = tsTxtImportPath.Text
        If Individual Then
            pfad = Path.GetDirectoryName(Datei)
        End If

        ' The Aufbereitung index is passed with the old chart and its ledger length.
        kontenrahmen.Get_Skipkonten(parameterImport,
                                    CInt(Val(CStr(CbxSkrAlt.SelectedItem))),
                                    CbxSkrAltLaengeSachkonten.SelectedIndex,
                                    CbxAufbereitung.SelectedIndex,
                                    pfad)

        DgvSkipkonten.DataSource = kontenrahmen.dictSkipkonten.ToArray
        txtSkipKontenHerkunft.Text = parameterImport.Herkunft_Datei_Skipkonten
    End Sub

    ''' <summary>
    ''' Saves the client's redirection (old;new per line) as the file the next import reads.
    ''' </summary>
    Private Sub KrWechselMandantSpeichern()
        Dim dialog As New SaveFileDialog
        dialog.InitialDirectory = tsTxtImportPath.Text
        dialog.FileName = "dtb_umleitung.csv"
        dialog.Filter = "CSV-Dateien (*.csv)|*.csv"
        If dialog.ShowDialog() = DialogResult.OK Then
            ' The file has no header line. Example: a redirect of 1200 to 1800 is written as the
            ' line "1200;1800", using Encoding.Default.
            File.WriteAllLines(dialog.FileName, kontenrahmen.dictKrUmleitung.Select(Function(k) k.Key & ";" & k.Value), System.Text.Encoding.Default)
        End If
    End Sub

    Private Sub KrUmleitungIndividualDateiEinlesen()
        Dim dialog As New OpenFileDialog
        dialog.InitialDirectory = tsTxtImportPath.Text
        dialog.Filter = "CSV-Dateien (*.csv)|*.csv"
        If dialog.ShowDialog() = DialogResult.OK Then
            ' The chosen path is split into folder and name for KrUmleitungEinlesen, and
            ' Individual True bypasses its new-chart check.
            KrUmleitungEinlesen(Path.GetDirectoryName(dialog.FileName), Path.GetFileName(dialog.FileName), True)
        End If
    End Sub

    ''' <summary>
    ''' Saves the client's skip accounts (one per line) as dtb_skipkonten.csv.
    ''' </summary>
    Private Sub SkipkontenMandantSafe()
        Dim dialog As New SaveFileDialog
        dialog.InitialDirectory = tsTxtImportPath.Text
        dialog.FileName = "dtb_skipkonten.csv"
        dialog.Filter = "dtb_skipkonten.csv|dtb_skipkonten.csv"
        If dialog.ShowDialog() = DialogResult.OK Then
            ' Only the keys are written, one per line. The dictionary values are not saved.
            File.WriteAllLines(dialog.FileName, kontenrahmen.dictSkipkonten.Keys, System.Text.Encoding.Default)
        End If
    End Sub

    Private Sub SkipkontenIndividualDateiEinlesen()
        Dim dialog As New OpenFileDialog
        dialog.InitialDirectory = tsTxtImportPath.Text
        dialog.Filter = "dtb_skipkonten.csv|dtb_skipkonten.csv"
        If dialog.ShowDialog() = DialogResult.OK Then
            SkipkontenEinlesen(True, dialog.FileName)
        End If
    End Sub
#End Region

#Region "Beenden"
    ''' <summary>
    ''' Saves the import and export paths (with the other converter settings) in
    ''' Documents\DesktopToolbox\konverter.json, which Form1_Load reads on the next start.
    ''' </summary>
    Private Sub Beenden()
        ' The folder under MyDocuments is created first if missing, so the save does not fail on a
        ' missing folder.
        Dim pfadToolboxData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DesktopToolbox")
        If Not Directory.Exists(pfadToolboxData) Then
            Directory.CreateDirectory(pfadToolboxData)
        End If

        Try
            ' Only the two path boxes come from the form. The other settings are passed back
            ' unchanged from parameterImport.
            SaveJson.GdpduKonverter_Einstellungen_Speichern(tsTxtImportPath.Text,
                                                            tsTxtExportPath.Text,
                                                            parameterImport.GdpduKonverter_BelegeAufbereiten,
                                                            parameterImport.GdpduKonverter_Pruefen,
                                                            parameterImport.GdpduKonverter_Speichern,
                                                            parameterImport.GdpduKonverter_AkteIndivpfad,
                                                            parameterImport.GdpduKonverter_BuKrTorderel,
                                                            parameterImport)
        Catch ex As Exception
            ' Any exception from the save is shown by its message only. The method then returns
            ' normally, whether or not the save succeeded.
            MessageBox.Show(ex.Message, "Hinweis Beenden", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

End Class
