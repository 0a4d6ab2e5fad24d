' A WinForms front end that converts an archive folder into export files, one client-year entry at
' a time. On load it fills the combo boxes and reads settings (ParameterEinlesen). Choosing or
' quick-importing a folder runs Analyse, which fills the lists in thirdPartyProvidersImport and
' binds them to the two grids. BtnAktion then runs Aufbereiten: for each entry it loads the
' account redirection into kontenrahmen, builds a fresh faktoren from the entry, the grid and the
' form controls, and passes both to the provider calls. NeuerImport resets the form for another
' folder, and closing the form writes the paths back.
Imports System.Drawing.Text
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
Imports TelroVo.Toolbox.Common
Imports System.IO
Imports System.Text
Imports TelroVo.Toolbox.Common.Common

Public Class Form1

    Private _Umgebung As String
    ''' <summary>
    ''' Analyse_Archiv fills two lists here. ListeMandantenAlle drives the loop in Aufbereiten and
    ''' the lookups in FaktorenErmitteln. ListeMandantenAlleBearbeiten is bound to the editable
    ''' grid.
    ''' </summary>
    Private thirdPartyProvidersImport As New ThirdPartyProvidersImport
    ''' <summary>
    ''' Reloaded for every entry by KrUmleitungEinlesen. FaktorenErmitteln reads its
    ''' dictKrUmleitung, and Aufbereiten replaces its dictSkipkonten before each entry.
    ''' </summary>
    Private kontenrahmen As New Kontenrahmen
    ''' <summary>
    ''' Holds the loaded settings. It supplies combo defaults, fallback paths, the chart-of-accounts
    ''' table ListeKontenrahmen and the skip flags.
    ''' </summary>
    Private parameterImport As New ParameterImport
    ''' <summary>
    ''' Replaced with a new instance by each FaktorenErmitteln call, so values never carry over from
    ''' one entry to the next. The provider calls in Aufbereiten read their per-entry settings from
    ''' it.
    ''' </summary>
    Private faktoren As New Faktoren
    Private MandantenNummerAltLast As Long


    ''' <summary>
    ''' Only ParameterEinlesen reads this, and it runs during Load, so a value has to be set before
    ''' the form is first shown to have any effect.
    ''' </summary>
    Public Property Umgebung() As String
        Get
            Return Me._Umgebung
        End Get
        Set(ByVal value As String)
            Me._Umgebung = value
        End Set
    End Property


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Kombofelder Füllen
        CbxAusgabeformat.Items.Add("ADDISON")
        ' Item order is the index that other code tests. Ausgabeformat 0 is Addison and 1 is Akte,
        ' Ablage 0 is Filesystem and 1 is SBA, and Bewegen 0 is copy and 1 is move. The items are
        ' added before ParameterEinlesen so that the stored indexes have entries to select.
        CbxAusgabeformat.Items.Add("AKTE - DALTETEC")

        CbxAufbereitung.Items.Add("Buchungssatz")
        CbxAufbereitung.Items.Add("Kontenblatt")

        CbxDokumentenAblage.Items.Add("Filesystem")
        CbxDokumentenAblage.Items.Add("SBA")


        cbxDokumenteBewegen.Items.Add("Kopieren")
        cbxDokumenteBewegen.Items.Add("Verschieben")

        CbxFreieFelderJN.Items.Add("Ja")
        CbxFreieFelderJN.Items.Add("Nein")
        ' Index 0 is yes and 1 is no. FaktorenErmitteln sets FreieFelderUebernehmen for index 0.
        CbxFreieFelderJN.SelectedIndex = 1


        'Einstellungen laden
        ParameterEinlesen()

        'Form anpassen
        Me.Text = "TORDEREL Archiv-DVD-Konverter"

        Me.MinimizeBox = False
        Me.MaximizeBox = False

        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        StatusStrip1.SizingGrip = False
        TsProgressBar2.Visible = False
        TsLabel1.Text = Today
        TsLabel2.Text = ""
        TsLabel3.Text = ""

        'Tabcontrol und Groupbox für MandantenEmpfang nicht sichbar

        TabControlMain.Visible = False
        GrpNeuMandanten.Visible = False

        'SKripting mit Addison
        ChkFibu.Checked = True
        ChkAnlag.Checked = True

        ' Overrides the Aufbereitung index loaded by ParameterEinlesen and locks the box.
        ' Aufbereitung_Buchungssatz therefore stays 0.
        CbxAufbereitung.SelectedIndex = 0
        CbxAufbereitung.Enabled = False

        'Statistik

        lblUebStatitikAnzahlJahre.Visible = False
        LblStatJahre.Text = ""
        lblUebStatitikAnzahlMandanten.Visible = False
        LblStatMandanten.Text = ""


        'Button deaktivieren 'Starten
        BtnAktion.Enabled = False
        InfoToolStripMenuItem.Visible = False

    End Sub
    Private Sub Form1_Closed(sender As Object, _
        e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' Only user-initiated closes save the paths. The Beenden menu item calls Beenden itself
        ' before Close.
        If e.CloseReason = CloseReason.UserClosing Then
            Beenden()

        End If

    End Sub

#Region "Methoden "


    Private Sub ParameterEinlesen()

        parameterImport.SetUmgebung(Umgebung)
        parameterImport.Set_Values(New SaveJson)
        ' The settings file is looked for under the current working directory, not the
        ' executable's folder. If it is missing, the properties keep whatever SetUmgebung and
        ' Set_Values left in them.
        If File.Exists(Path.Combine(Directory.GetCurrentDirectory, "Config", "EinstellungenArchivDVDKonverter.ini")) Then
            parameterImport.ImportEinstellungen("EinstellungenArchivDVDKonverter.ini")
        End If

        'Einstellungen Kombofelder Setzen
        Me.CbxDokumentenAblage.SelectedIndex = parameterImport.Dokumentenablage
        ' Setting this index raises CbxAusgabeformat_SelectedIndexChanged. Because
        ' Dokumentenablage is assigned first, a stored Akte format can still force the storage
        ' choice back to Filesystem and lock it.
        Me.CbxAusgabeformat.SelectedIndex = parameterImport.Ausgabeformat
        Me.CbxAufbereitung.SelectedIndex = parameterImport.Aufbereitung
        Me.cbxDokumenteBewegen.SelectedIndex = parameterImport.DokumenteBewegen

        ' Pfadangaben einlesen
        TsTxtImportPath.Text = parameterImport.ArchivKonverter_PathImport
        ' An empty stored import path falls back to the user's Documents folder, and an empty
        ' export path falls back to PathExportStandard.
        If TsTxtImportPath.Text = "" Then TsTxtImportPath.Text = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        TsTxtExportPath.Text = parameterImport.ArchivKonverter_PathExport
        If TsTxtExportPath.Text = "" Then TsTxtExportPath.Text = parameterImport.PathExportStandard

    End Sub

    ''' <summary>
    ''' Restores the state from before a folder is analysed. Input is re-enabled, both grids are
    ''' unbound, the start button is disabled, and the tabs and statistics are hidden.
    ''' </summary>
    Private Sub NeuerImport()

        TsTxtImportPath.Enabled = True
        TsOpenImportButton.Enabled = True
        QuickImportToolStripButton.Enabled = True
        GrpAktionen.Enabled = True
        GrpEinstellungen.Enabled = True
        GrpAktionen.Enabled = True
        dgvMandantenListe.DataSource = Nothing
        dgvBearbeiten.DataSource = Nothing
        dgvBearbeiten.Enabled = True
        dgvMandantenListe.Enabled = True
        'Button deaktivieren 'Starten
        BtnAktion.Enabled = False
        ' The edit tab is selected before the control is hidden, so it is the visible page when
        ' the next Analyse shows the tabs again.
        TabControlMain.SelectedTab = TabPageBearbeiten
        TabControlMain.Visible = False
        lblUebStatitikAnzahlJahre.Visible = False
        LblStatJahre.Text = ""
        lblUebStatitikAnzahlMandanten.Visible = False
        LblStatMandanten.Text = ""
        GrpNeuMandanten.Visible = False
        TsLabel1.Text = Today
        TsLabel2.Text = ""
        TsLabel3.Text = ""


    End Sub

    ''' <summary>
    ''' Writes two lines, import path then export path, to an ini file in Documents\DesktopToolbox.
    ''' The file is overwritten each time and encoded in the system ANSI code page. A failed write
    ''' is caught and does not stop closing. The paths also go, with the other Archiv settings, to
    ''' konverter.json there, which ParameterEinlesen reads on the next start.
    ''' </summary>
    Private Sub Beenden()
        Dim pfadToolboxData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DesktopToolbox")
        Dim parameterfilename As String = "PfadangabenArchivDVDKonverter.ini"

        Dim pathImport, pathExport As String


        pathImport = TsTxtImportPath.Text
        pathExport = TsTxtExportPath.Text

        ' The folder is created outside the Try block below.
        If Not System.IO.Directory.Exists(pfadToolboxData) Then                 'Ordner abfragen, gibt es den Ordner bereits? Wenn nein dann anlegen
            System.IO.Directory.CreateDirectory(pfadToolboxData)
        End If


        Try
            Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Path.Combine(pfadToolboxData, parameterfilename), False, Encoding.Default)

                sw.WriteLine(pathImport)
                sw.WriteLine(pathExport)
                sw.Close()

            End Using
            ' Runs only if the ini write succeeded, because an exception there jumps straight to
            ' the empty Catch. The non-path settings are passed on as they are currently held in
            ' parameterImport.
            SaveJson.ArchivKonverter_Einstellungen_Speichern(pathImport, pathExport,
                                                             parameterImport.ArchivKonverter_BelegeAufbereiten,
                                                             parameterImport.ArchivKonverter_BuKrTorderel,
                                                             parameterImport,
                                                             parameterImport.ArchivKonverter_AkteIndivpfad)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Analyses the folder in the import box and binds the results. On any exception it shows the
    ''' message and calls NeuerImport, so the form is never left half-bound.
    ''' </summary>
    Private Sub Analyse()


        TsLabel1.Text = "Mandantenimport"
        ' Lets the status label repaint before the analysis, which may take a while, blocks the UI
        ' thread.
        Application.DoEvents()
        Try

            ' A missing folder only shows a message. The form state stays unchanged and the start
            ' button stays disabled.
            If Directory.Exists(TsTxtImportPath.Text) Then

                'Analyse des Archivpfades

                thirdPartyProvidersImport.Analyse_Archiv(parameterImport, faktoren, TsTxtImportPath.Text)


                'Tab visible und actiev setzen

                GrpNeuMandanten.Visible = True
                ' The column indexes used below assume the column order generated from the list's
                ' element type. Changing that type's properties shifts the widths onto other
                ' columns.
                dgvMandantenListe.DataSource = thirdPartyProvidersImport.ListeMandantenAlle
                TabControlMain.Visible = True

                With dgvMandantenListe
                    .Columns(0).Width = 100
                    .Columns(1).Width = 110
                    .Columns(2).Width = 40
                    .Columns(9).Width = 60
                    .Columns(11).Width = 50
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                    .RowHeadersVisible = False
                    .ClearSelection()
                End With

                'Statistik
                lblUebStatitikAnzahlJahre.Visible = True
                ' Format "#,##0" groups thousands using the current culture's separator, so 1234
                ' entries show as 1,234 or 1.234. The Jahre label counts all entries, and the
                ' Mandanten label counts the rows of the editable list.
                LblStatJahre.Text = Format(thirdPartyProvidersImport.ListeMandantenAlle.Count, "#,##0")
                lblUebStatitikAnzahlMandanten.Visible = True
                LblStatMandanten.Text = Format(thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Count, "#,##0")

                TsLabel1.Text = Today
                TsLabel2.Text = ""
                TsLabel3.Text = ""

                ' After a successful analysis, path selection is locked until NeuerImport, so the
                ' lists cannot be replaced while a conversion is set up.
                TsTxtImportPath.Enabled = False
                TsOpenImportButton.Enabled = False
                QuickImportToolStripButton.Enabled = False

                'Button  aktivieren 'Starten
                BtnAktion.Enabled = True


                'Bearbeiten

                dgvBearbeiten.Rows.Clear()
                ' The columns are cleared so that binding the new list generates fresh columns,
                ' which the block below then formats by index.
                dgvBearbeiten.Columns.Clear()

                dgvBearbeiten.DataSource = thirdPartyProvidersImport.ListeMandantenAlleBearbeiten

                With dgvBearbeiten
                    .ReadOnly = False

                    .Columns(0).Width = 50
                    .Columns(0).ReadOnly = True
                    .Columns(1).Width = 80
                    .Columns(1).ReadOnly = True
                    .Columns(2).Width = 90
                    ' Column 2 takes the new client number, and the yellow background marks it as
                    ' the input field. Path_Umleitung takes the client's redirect file. Under Mono
                    ' every column of a bound list starts read-only.
                    .Columns(2).ReadOnly = False
                    .Columns("Path_Umleitung").ReadOnly = False
                    .Columns(2).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow

                    .Columns(3).Width = 200
                    .Columns(3).ReadOnly = True

                    .Columns(4).Width = 50
                    .Columns(4).ReadOnly = True
                    .Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

                    .Columns(5).Width = 120
                    .Columns(5).ReadOnly = True
                    .Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

                    .Columns(6).Width = 140
                    .Columns(6).ReadOnly = True
                    .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

                    .Columns(7).Width = 50
                    .Columns(7).ReadOnly = True
                    .Columns(7).ToolTipText = "Noch nicht freigegeben"
                    .Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

                    .Columns(8).Width = 130
                    .Columns(8).ReadOnly = True
                    .Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter
                    .Columns(8).ToolTipText = "Noch nicht freigegeben"

                    .Columns(9).Width = 150
                    .Columns(9).ReadOnly = True
                    .Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter
                    .Columns(9).ToolTipText = "Noch nicht freigegeben"
                    .BorderStyle = BorderStyle.None

                    .AllowUserToAddRows = False
                    .RowHeadersVisible = False

                End With
            Else

                ' The message box below reports any exception thrown by the analysis.
                MessageBox.Show("Kein gültiger Importpfad ausgewählt", "Hinweis Importpfad", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Hinweis Mandantenimport", MessageBoxButtons.OK, MessageBoxIcon.Error)
            NeuerImport()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the account redirection of the client-year into kontenrahmen: the file named in its
    ''' row of the editable list (Path_Umleitung, a file name in Config\KrUmleitung or a full path),
    ''' else the standard table of its old and new chart.
    ''' </summary>
    Private Sub KrUmleitungEinlesen(index As Integer)
        Dim archiv As ArchivDVD = thirdPartyProvidersImport.ListeMandantenAlleBearbeiten(index)

        ' With no redirect file the standard table for the old and new chart is loaded, and the
        ' last argument is False. With a file name the flag is True and the file's folder and name
        ' are passed separately.
        If String.IsNullOrEmpty(archiv.Path_Umleitung) Then
            kontenrahmen.Get_KrUmleitung(parameterImport, archiv.Skr_Alt, archiv.Skr_Neu_Basis,
                                         archiv.Laenge_Sachkonten_Alt, archiv.Laenge_Sachkonten_Neu,
                                         "", "", False)
        Else
            Dim datei As String = Path.Combine(Directory.GetCurrentDirectory(), "Config", "KrUmleitung", archiv.Path_Umleitung)
            kontenrahmen.Get_KrUmleitung(parameterImport, archiv.Skr_Alt, archiv.Skr_Neu_Basis,
                                         archiv.Laenge_Sachkonten_Alt, archiv.Laenge_Sachkonten_Neu,
                                         Path.GetDirectoryName(datei), Path.GetFileName(datei), True)
        End If
    End Sub

    ''' <summary>
    ''' Converts every entry in order. The settings groups stay disabled afterwards and are only
    ''' re-enabled by NeuerImport.
    ''' </summary>
    Private Sub Aufbereiten()

        Me.Cursor = Cursors.WaitCursor

        Dim i As Integer
        Dim endeAutomatik As Integer



        GrpEinstellungen.Enabled = False
        GrpAktionen.Enabled = False

        'Daten aus Tabelle holen
        For i = 0 To thirdPartyProvidersImport.ListeMandantenAlle.Count - 1

            ' Marks the last entry. With 3 entries, i = 0 and 1 give 0 and i = 2 gives 1, which
            ' FaktorenErmitteln turns into MehrJahresUebernahme 1, 1, 0.
            If i < thirdPartyProvidersImport.ListeMandantenAlle.Count - 1 Then
                endeAutomatik = 0
            Else
                endeAutomatik = 1
            End If

            TsLabel2.Text = "Mandant: " & thirdPartyProvidersImport.ListeMandantenAlle(i).Mandantennummer
            TsLabel3.Text = "Jahr:" & thirdPartyProvidersImport.ListeMandantenAlle(i).Jahr

            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()

            ' Gives each entry an empty skip dictionary, so account skips collected for one entry
            ' do not affect the next.
            kontenrahmen.dictSkipkonten = New SortedDictionary(Of String, Integer)
            ' Must run before FaktorenErmitteln, which sets KrWechselAktiv from the redirection
            ' loaded here.
            KrUmleitungEinlesen(i)

            'Faktoren ermitteln
            FaktorenErmitteln(i, endeAutomatik)

            'Ordnerstuktur einlesen
            thirdPartyProvidersImport.MandantenDaten(faktoren.ProviderName, faktoren.Path_Import, faktoren)
            ' These three calls must stay in this order. MandantenDaten reads the client data from
            ' Path_Import, then the folder is read, then the files are written, all driven by the
            ' faktoren just built.
            thirdPartyProvidersImport.Ordnerauslesen(faktoren, kontenrahmen, kontenrahmen)
            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()
            thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()


        Next i

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Builds the conversion settings for ListeMandantenAlle(index) from the entry's fields, the
    ''' edit grid, the form controls, parameterImport and the redirection already loaded into
    ''' kontenrahmen. EndeAutomatik is 1 only for the last entry.
    ''' </summary>
    Public Sub FaktorenErmitteln(index As Integer, EndeAutomatik As Integer)

        If Not faktoren Is Nothing Then
            faktoren = Nothing
        End If

        Dim tmpMult As Long
        ' Every field the code below does not assign keeps the default of this new instance, for
        ' example when a code matches no Case.
        faktoren = New Faktoren()


        Dim strVersteurungsArt As String
        Dim strVersteuerungsZeitraum As String


        'aktueller Mandant


        'Versteurungsart TORDEREL zu Kane Istversteuerung = 0 oder Sollversteuerung = 1 CBE bei 2?
        strVersteurungsArt = thirdPartyProvidersImport.ListeMandantenAlle(index).VersteuerungsArt

        ' The source code for VersteuerungsArt (soll, ist, frei) maps with the first two swapped:
        ' soll becomes 1, ist becomes 0, and frei becomes 2. Any other value leaves the default of
        ' the fresh Faktoren.
        Select Case strVersteurungsArt
            Case "soll"
                faktoren.Versteuerung_Art = 1
            Case "ist"
                faktoren.Versteuerung_Art = 0
            Case "frei"
                faktoren.Versteuerung_Art = 2
        End Select

        strVersteuerungsZeitraum = thirdPartyProvidersImport.ListeMandantenAlle(index).VersteuerungsZeitraum

        ' Same idea for the tax period (monatlich, quartal, jahr): monatlich becomes 0, while
        ' quartal and jahr swap places.
        Select Case strVersteuerungsZeitraum
            Case "monatlich"
                faktoren.Versteuerung_Zeitraum = 0
            Case "quartal"
                faktoren.Versteuerung_Zeitraum = 2
            Case "jahr"
                faktoren.Versteuerung_Zeitraum = 1
        End Select

        'Ausgabeformat

        Select Case CbxAusgabeformat.SelectedIndex
            ' With no format selected (index -1), ZalvoVo keeps its default.
            Case 0 'Addison
                faktoren.ZalvoVo = "Addison"
            Case 1 'Akte

                faktoren.ZalvoVo = "Akte"
        End Select

        Select Case CbxDokumentenAblage.SelectedIndex
            Case 0 'Filesystem
                ' Exactly one of the SBA and Filesystem flags is set to 1, and Docuware is 0 in
                ' both cases. An unselected storage box leaves all three flags at their defaults.
                faktoren.Dokumente_SBA = 0
                faktoren.Dokumente_Docuware = 0
                faktoren.Dokumente_Filesystem = 1
            Case 1 'Sba
                faktoren.Dokumente_SBA = 1
                faktoren.Dokumente_Docuware = 0
                faktoren.Dokumente_Filesystem = 0
        End Select
        ' True only when the stored setting equals 1. Any other value, including 0, means the
        ' documents are not prepared.
        faktoren.Dokumente_Aufbereiten = (parameterImport.ArchivKonverter_BelegeAufbereiten = 1)

        ' Redirection counts as active as soon as KrUmleitungEinlesen loaded at least one mapping
        ' for this entry.
        Select Case kontenrahmen.dictKrUmleitung.Count
            Case 0
                faktoren.KrWechselAktiv = False
            Case > 0
                faktoren.KrWechselAktiv = True
        End Select


        'Daten aus Tabelle holen
        faktoren.ProviderName = thirdPartyProvidersImport.ListeMandantenAlle(index).Provider
        faktoren.Beraternummer = thirdPartyProvidersImport.ListeMandantenAlle(index).Beraternummer
        faktoren.Mandant_Nummer_Alt = thirdPartyProvidersImport.ListeMandantenAlle(index).Mandantennummer

        'Neue Mandantennummer aus Tabelle

        For i = 0 To dgvBearbeiten.Rows.Count - 1

            ' Finds the first grid row whose column 1 holds the old client number and takes the
            ' new number from the editable column 2. If no row matches, Mandant_Nummer_Neu keeps
            ' its default.
            If faktoren.Mandant_Nummer_Alt = dgvBearbeiten.Rows(i).Cells(1).Value Then
                faktoren.Mandant_Nummer_Neu = dgvBearbeiten.Rows(i).Cells(2).Value
                Exit For
            End If

        Next i

        faktoren.Wj_Beginn = thirdPartyProvidersImport.ListeMandantenAlle(index).WjBeginn
        faktoren.Wj_Ende = thirdPartyProvidersImport.ListeMandantenAlle(index).WjEnde
        faktoren.Mandant_Name = thirdPartyProvidersImport.ListeMandantenAlle(index).Name1
        faktoren.OpVerwaltung = 0

        'Extras
        'ALT
        faktoren.PeriodeVon = 1
        ' The period range is fixed at 1 to 14 for every entry.
        faktoren.PeriodeBis = 14
        faktoren.Aufbereitung_Buchungssatz = CbxAufbereitung.SelectedIndex
        faktoren.Path_Import = thirdPartyProvidersImport.ListeMandantenAlle(index).PathOriginalFibu
        faktoren.Path_Export_Konvertierung = TsTxtExportPath.Text
        faktoren.PathAddisonDaten = parameterImport.PathAddisonDaten

        ' All entries except the last get 1, and the last gets 0. Any other value would leave the
        ' field at its default.
        If EndeAutomatik = 0 Then
            faktoren.MehrJahresUebernahme = 1
        ElseIf EndeAutomatik = 1 Then
            faktoren.MehrJahresUebernahme = 0
        End If

        'Einstellungen werden ausgelesen

        faktoren.Chk_Mandant = ChkFibu.Checked
        faktoren.Chk_Sachkonten = ChkFibu.Checked
        faktoren.Chk_Debitoren = ChkFibu.Checked
        faktoren.Chk_Kreditoren = ChkFibu.Checked
        faktoren.Chk_Buchungen = ChkFibu.Checked

        ' Fibu selects all parts, Saldenlisten included. Without Fibu, only the balance-list
        ' choice decides. The two checkbox handlers keep exactly one of the boxes checked.
        If ChkFibu.Checked Then
            faktoren.Chk_Saldenlisten = ChkFibu.Checked
        Else
            faktoren.Chk_Saldenlisten = ChkSaldenlisten.Checked
        End If

        faktoren.Chk_OpListen = ChkFibu.Checked


        ' Fixed assets are chosen independently of Fibu. The box is checked on load.
        faktoren.Chk_Anlagenbuchhaltung = ChkAnlag.Checked

        'Feld SKR TAbelle
        faktoren.Skr_Alt = thirdPartyProvidersImport.ListeMandantenAlle(index).SKR * 1
        faktoren.Alt_Skr_Laenge_Sachkonten = thirdPartyProvidersImport.ListeMandantenAlle(index).LaengeSachkonten
        ' Personal accounts are one digit longer than general ledger accounts. A length of 6 gives
        ' 7.
        faktoren.Alt_Skr_Laenge_Personenkonten = faktoren.Alt_Skr_Laenge_Sachkonten + 1

        'Multiplikator bei SV Konten und FIS
        If faktoren.Alt_Skr_Laenge_Sachkonten = 4 Then
            ' The multiplier is 10^(length − 4). A length of 4 gives 1, and a length of 6 gives
            ' 100, so a table value of 1600 becomes 160000. A length outside 4 to 10 leaves
            ' tmpMult at 0, so every product below becomes 0.
            tmpMult = 1
        ElseIf faktoren.Alt_Skr_Laenge_Sachkonten = 5 Then
            tmpMult = 10
        ElseIf faktoren.Alt_Skr_Laenge_Sachkonten = 6 Then
            tmpMult = 100
        ElseIf faktoren.Alt_Skr_Laenge_Sachkonten = 7 Then
            tmpMult = 1000
        ElseIf faktoren.Alt_Skr_Laenge_Sachkonten = 8 Then
            tmpMult = 10000
        ElseIf faktoren.Alt_Skr_Laenge_Sachkonten = 9 Then
            tmpMult = 100000
        ElseIf faktoren.Alt_Skr_Laenge_Sachkonten = 10 Then
            tmpMult = 1000000
        End If


        'Alter SKR
        For i = 0 To parameterImport.ListeKontenrahmen.Count - 1

            ' Uses the first row whose Skr matches. Without a match, the old Sv fields keep their
            ' defaults.
            If faktoren.Skr_Alt = parameterImport.ListeKontenrahmen(i).Skr Then

                ' All values taken from the table are scaled by the same multiplier, which comes
                ' from the old account length.
                faktoren.Alt_Skr_Sv_Sach = parameterImport.ListeKontenrahmen(i).AltSvSachkonten1 * tmpMult
                faktoren.Alt_Skr_Sv_Deb = parameterImport.ListeKontenrahmen(i).AltSvDebitoren * tmpMult
                faktoren.Alt_Skr_Sv_Kred = parameterImport.ListeKontenrahmen(i).AltSvKreditoren * tmpMult
                faktoren.Alt_Skr_Sv_Sach2 = parameterImport.ListeKontenrahmen(i).AltSvSachkonten2 * tmpMult
                faktoren.Alt_Skr_Sv_Deb2 = parameterImport.ListeKontenrahmen(i).AltSvDebitoren2 * tmpMult
                faktoren.Alt_Skr_Sv_Kred2 = parameterImport.ListeKontenrahmen(i).AltSvKreditoren2 * tmpMult

                Exit For
            End If
        Next i


        'Neuer SKR:

        faktoren.Skr_Neu = thirdPartyProvidersImport.ListeMandantenAlle(index).SKR * 1
        ' Defaults to the new chart number. A matching table row replaces it with the variant for
        ' the account length, but only for lengths 5 to 10, so length 4 keeps Skr_Neu.
        faktoren.Skr_TdConv = faktoren.Skr_Neu
        faktoren.Neu_Skr_Laenge_Sachkonten = thirdPartyProvidersImport.ListeMandantenAlle(index).LaengeSachkonten
        faktoren.Neu_Skr_Laenge_Personenkonten = faktoren.Neu_Skr_Laenge_Sachkonten + 1

        'Neu Kontenrahmen Daten aus Kontenrahmentabelle
        For i = 0 To parameterImport.ListeKontenrahmen.Count - 1

            ' The new account ranges, clearing accounts and difference accounts also come from the
            ' first matching row. Without a match, they all keep their defaults.
            If faktoren.Skr_Neu = parameterImport.ListeKontenrahmen(i).Skr Then
                faktoren.Neu_Skr_Sv_Sach = parameterImport.ListeKontenrahmen(i).SvSachkonten * tmpMult
                faktoren.Neu_Skr_Sv_Deb = parameterImport.ListeKontenrahmen(i).SvDebitoren * tmpMult
                faktoren.Neu_Skr_Sv_Kred = parameterImport.ListeKontenrahmen(i).SvKreditoren * tmpMult
                faktoren.Neu_Skr_VerrechnungsKonto = parameterImport.ListeKontenrahmen(i).Verrechnungskonto * tmpMult
                faktoren.Neu_Skr_Von_Sachkonten = parameterImport.ListeKontenrahmen(i).SachktoVon * tmpMult
                faktoren.Neu_Skr_Bis_Sachkonten = parameterImport.ListeKontenrahmen(i).SachktoBis * tmpMult
                faktoren.Neu_Skr_Von_Debitoren = parameterImport.ListeKontenrahmen(i).DebitorVon * tmpMult
                faktoren.Neu_Skr_Bis_Debitoren = parameterImport.ListeKontenrahmen(i).DebitorBis * tmpMult
                faktoren.Neu_Skr_Von_Kreditoren = parameterImport.ListeKontenrahmen(i).KreditorVon * tmpMult
                faktoren.Neu_Skr_Bis_Kreditoren = parameterImport.ListeKontenrahmen(i).KreditorBis * tmpMult

                faktoren.Neu_Skr_Verrechnung_Op_Debitoren = parameterImport.ListeKontenrahmen(i).OpDebitoren * tmpMult
                faktoren.Neu_Skr_Verrechnung_Op_Kreditoren = parameterImport.ListeKontenrahmen(i).OpKreditoren * tmpMult
                faktoren.Neu_Skr_Verrechnung_Op_Sachkonten = parameterImport.ListeKontenrahmen(i).OpSachkonten * tmpMult

                faktoren.Neu_Skr_Differenz_Sachkonten = parameterImport.ListeKontenrahmen(i).DifferenzenSachkonto * tmpMult
                faktoren.Neu_Skr_Differenz_Debitoren = parameterImport.ListeKontenrahmen(i).DifferenzenDebitorenkonto * tmpMult
                faktoren.Neu_Skr_Differenz_Kreditoren = parameterImport.ListeKontenrahmen(i).DifferenzenKreditorenkonto * tmpMult

                If faktoren.Neu_Skr_Laenge_Sachkonten = 5 Then
                    faktoren.Skr_TdConv = parameterImport.ListeKontenrahmen(i).SkrLaenge5
                ElseIf faktoren.Neu_Skr_Laenge_Sachkonten = 6 Then
                    faktoren.Skr_TdConv = parameterImport.ListeKontenrahmen(i).SkrLaenge6
                ElseIf faktoren.Neu_Skr_Laenge_Sachkonten = 7 Then
                    faktoren.Skr_TdConv = parameterImport.ListeKontenrahmen(i).SkrLaenge7
                ElseIf faktoren.Neu_Skr_Laenge_Sachkonten = 8 Then
                    faktoren.Skr_TdConv = parameterImport.ListeKontenrahmen(i).SkrLaenge8
                ElseIf faktoren.Neu_Skr_Laenge_Sachkonten = 9 Then
                    faktoren.Skr_TdConv = parameterImport.ListeKontenrahmen(i).SkrLaenge9
                ElseIf faktoren.Neu_Skr_Laenge_Sachkonten = 10 Then
                    faktoren.Skr_TdConv = parameterImport.ListeKontenrahmen(i).SkrLaenge10
                End If

                Exit For

            End If
        Next i

        ' Both multipliers are fixed at 1, and the pre-prefix multiplier copies the
        ' personal-account value.
        faktoren.Multiplikator_Sachkonten = 1
        faktoren.Multiplikator_Personenkonten = 1
        faktoren.Multiplikator_Personenkonten_VorPraefix = faktoren.Multiplikator_Personenkonten


        faktoren.FreieFelderUebernehmen = (CbxFreieFelderJN.SelectedIndex = 0)
        ' The index is passed on as it is: 0 is copy and 1 is move, following the order of the
        ' items added in Form1_Load.
        faktoren.DokumenteBewegen = cbxDokumenteBewegen.SelectedIndex

        ' The skip flags come from the stored settings, while the standard skip list is always
        ' off.
        faktoren.SkipKonten_Buchungen = parameterImport.SkipBuchungen
        faktoren.SkipKonten_SusaSachkonten = parameterImport.SkipSaldenlisteSachkonten

        faktoren.SkipKonten_Standard = False


    End Sub
#End Region


    Private Sub BtnAktion_Click(sender As Object, e As EventArgs) Handles BtnAktion.Click

        ' Aufbereiten runs on the UI thread, so the lines below execute only after every entry has
        ' been converted.
        GrpAktionen.Enabled = False
        Aufbereiten()
        ' Locks both grids once the run is finished, so the new numbers and redirect files shown
        ' still match what was converted until NeuerImport unlocks them.
        dgvBearbeiten.Enabled = False
        dgvMandantenListe.Enabled = False
        TsLabel1.Text = Today
        TsLabel2.Text = ""
        TsLabel3.Text = ""

    End Sub

#Region "Menüleiste"
    Private Sub NeuToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NeuToolStripMenuItem.Click

        NeuerImport()

    End Sub

    Private Sub BeendenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeendenToolStripMenuItem.Click
        ' Saves the paths, then closes. Close raises FormClosing, where Form1_Closed checks the
        ' reason again.
        Beenden()
        Me.Close()

    End Sub

    Private Sub EinstellungenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EinstellungenToolStripMenuItem.Click

        ' Opens the settings dialog modally. The form's loaded parameters are not re-read when the
        ' dialog closes.
        Dim adm As New AdministrationForm
        adm.ShowDialog()

    End Sub

    Private Sub KontenrahmenwechselToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KontenrahmenwechselToolStripMenuItem.Click

        ' Opens the redirect-file folder under the current directory, the same place
        ' KrUmleitungEinlesen resolves plain file names against. Any failure to start Explorer
        ' shows the error box.
        Dim pfadAdmin As String = Path.Combine(Directory.GetCurrentDirectory(), "config", "KrUmleitung")
        Try
            Process.Start("explorer.exe", pfadAdmin)
        Catch ex As Exception
            MessageBox.Show("Ordner Umleitungen nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub ImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportToolStripMenuItem.Click
        Try
            ' Opens the stored import path, not the text in the import box.
            Process.Start("explorer.exe", parameterImport.ArchivKonverter_PathImport)
        Catch ex As Exception
            MessageBox.Show("Ordner Importe nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    Private Sub ExportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportToolStripMenuItem.Click
        Try
            Process.Start("explorer.exe", parameterImport.ArchivKonverter_PathExport)
        Catch ex As Exception
            MessageBox.Show("Ordner Exporte nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#Region "Toolbar"

#Region "Ordner"
    Private Sub NeuToolStripButton_Click(sender As Object, e As EventArgs) Handles NeuToolStripButton.Click

        NeuerImport()

    End Sub
    Private Sub HilfeToolStripButton_Click(sender As Object, e As EventArgs) Handles HilfeToolStripButton.Click

        Dim pfadAdmin As String = Path.Combine(Directory.GetCurrentDirectory(), "Config")
        Try
            ' Opens the manual through its file association. Any exception, such as a missing
            ' file, shows the error box.
            Process.Start(Path.Combine(pfadAdmin, "desktoptools_torderel_archiv_dvd_konverter.pdf"))
        Catch ex As Exception
            MessageBox.Show("Dokumentation nicht installiert", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub UmleitungsFolderToolStripButton_Click(sender As Object, e As EventArgs) Handles UmleitungsFolderToolStripButton.Click

        Dim pfadAdmin As String = Path.Combine(Directory.GetCurrentDirectory(), "config", "KrUmleitung")
        Try
            Process.Start("explorer.exe", pfadAdmin)
        Catch ex As Exception
            MessageBox.Show("Ordner Umleitungen nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub FolderImportToolStripButton_Click(sender As Object, e As EventArgs) Handles FolderImportToolStripButton.Click
        Try
            ' Like the menu entry, this opens the stored import path rather than the text box
            ' value.
            Process.Start("explorer.exe", parameterImport.ArchivKonverter_PathImport)
        Catch ex As Exception
            MessageBox.Show("Ordner Importe nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub FolderExportToolStripButton_Click(sender As Object, e As EventArgs) Handles FolderExportToolStripButton.Click

        Try
            Process.Start("explorer.exe", parameterImport.ArchivKonverter_PathExport)
        Catch ex As Exception
            MessageBox.Show("Ordner Exporte nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Importpfad"
    Private Sub TsTxtImportPath_LostFocus(sender As Object, e As EventArgs) Handles TsTxtImportPath.LostFocus

        ' An invalid path is replaced with the stored setting, not with the Documents or standard
        ' fallback from ParameterEinlesen. The text is then selected so it can be typed over.
        If Not Directory.Exists(TsTxtImportPath.Text) Then
            MessageBox.Show("Pfadangabe unügltig", "Hinweis Importpfad", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TsTxtImportPath.Text = parameterImport.ArchivKonverter_PathImport
            TsTxtImportPath.TextBox.[Select]()
            TsTxtImportPath.SelectAll()
        End If

    End Sub
    Private Sub TsTxtExportPath_LostFocus(sender As Object, e As EventArgs) Handles TsTxtExportPath.LostFocus

        If Not Directory.Exists(TsTxtExportPath.Text) Then
            MessageBox.Show("Pfadangabe unügltig", "Hinweis Exportpfad", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TsTxtExportPath.Text = parameterImport.ArchivKonverter_PathExport
            TsTxtExportPath.TextBox.[Select]()
            TsTxtExportPath.SelectAll()
        End If

    End Sub
    Private Sub TsTxtImportPath_MouseHover(sender As Object, e As EventArgs) Handles TsTxtImportPath.MouseHover, TsTxtImportPath.MouseEnter

        ' The tooltip follows the current text, so a path longer than the box can still be read in
        ' full.
        TsTxtImportPath.ToolTipText = TsTxtImportPath.Text

    End Sub
    Private Sub TsTxtExportPath_MouseHover(sender As Object, e As EventArgs) Handles TsTxtExportPath.MouseHover, TsTxtExportPath.MouseEnter

        TsTxtExportPath.ToolTipText = TsTxtExportPath.Text

    End Sub

    Private Sub TsOpenImportButton_Click(sender As Object, e As EventArgs) Handles TsOpenImportButton.Click

        Dim fbd As New FolderBrowserDialog()

        ' The dialog starts at the current path and does not allow new folders. Confirming it
        ' starts Analyse at once.
        fbd.SelectedPath = TsTxtImportPath.Text
        fbd.Description = "Verzeichnis GdPDU auswählen"
        fbd.ShowNewFolderButton = False


        If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then

            TsTxtImportPath.Text = fbd.SelectedPath

            Analyse()

        End If


    End Sub

    Private Sub TsOpenExportButton_Click(sender As Object, e As EventArgs) Handles TsOpenExportButton.Click

        Dim fbd As New FolderBrowserDialog()

        fbd.SelectedPath = TsTxtExportPath.Text
        fbd.Description = "Verzeichnis Export auswählen"
        ' Unlike the import dialog, this one allows a new export folder to be created, and it only
        ' sets the path without starting anything.
        fbd.ShowNewFolderButton = True


        If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then

            TsTxtExportPath.Text = fbd.SelectedPath

        End If


    End Sub

#End Region

    Private Sub QuickImportToolStripButton_Click(sender As Object, e As EventArgs) Handles QuickImportToolStripButton.Click

        ' Analyses the path already in the box without a dialog, showing a wait cursor during the
        ' run.
        Me.Cursor = Cursors.WaitCursor
        Analyse()
        Me.Cursor = Cursors.Default

    End Sub


#End Region

#End Region

#Region "Einstellungen"

    Private Sub CbxAusgabeformat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxAusgabeformat.SelectedIndexChanged

        ' The Akte format forces Filesystem storage and locks the box. Switching back to Addison
        ' restores the stored storage index and unlocks it.
        If CbxAusgabeformat.SelectedIndex = 1 Then
            CbxDokumentenAblage.SelectedIndex = 0
            CbxDokumentenAblage.Enabled = False
        ElseIf CbxAusgabeformat.SelectedIndex = 0 Then
            CbxDokumentenAblage.SelectedIndex = parameterImport.Dokumentenablage
            CbxDokumentenAblage.Enabled = True
        End If

    End Sub


    Private Sub ChkSaldenlisten_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSaldenlisten.CheckedChanged

        ' Setting ChkFibu here raises ChkFibu_CheckedChanged. Checking Saldenlisten clears Fibu,
        ' and the other handler then changes nothing because Saldenlisten is checked.
        If ChkSaldenlisten.Checked Then
            ChkFibu.Checked = False
        End If

        If ChkSaldenlisten.Checked = False And ChkFibu.Checked = False Then
            ChkFibu.Checked = True
        End If

    End Sub


    Private Sub ChkFibu_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFibu.CheckedChanged

        ' Together with the Saldenlisten handler, this keeps exactly one box checked. Unchecking
        ' Fibu while Saldenlisten is off checks Fibu again, and unchecking Saldenlisten while Fibu
        ' is off makes that handler check Fibu, which then clears Saldenlisten.
        If ChkFibu.Checked Then
            ChkSaldenlisten.Checked = False
        End If

        If ChkFibu.Checked = False And ChkSaldenlisten.Checked = False Then
            ChkFibu.Checked = True
        End If

    End Sub

#End Region

#Region "Info"
    Private Sub InfoÜberToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InfoÜberToolStripMenuItem.Click

        ' Shows the default instance of AboutForm modelessly, so the main form stays usable.
        AboutForm.Show()

    End Sub

    Private Sub HilfeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HilfeToolStripMenuItem.Click

        Dim pfadAdmin As String = Path.Combine(Directory.GetCurrentDirectory(), "Config")
        Try
            ' Same manual as the toolbar help button, also opened from the current directory's
            ' Config folder.
            Process.Start(Path.Combine(pfadAdmin, "desktoptools_torderel_archiv_dvd_konverter.pdf"))
        Catch ex As Exception
            MessageBox.Show("Dokumentation nicht installiert", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
