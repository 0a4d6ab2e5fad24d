' Saves the converted results, fills the statistics tab and connects the form's buttons, menus,
' toolbar and input boxes to the Form1 workflow methods. Saving goes through SpeichernManuell.
' When the client export check is on, it builds the target fiscal-year folder from the export path
' box, the client number and the start date, asks before overwriting, and then hands the work to
' thirdPartyProvidersImport.Dateien_Erstellen_NEU. Statistik takes counters from the shared
' faktoren object or recounts rows in the result grids, depending on the chosen output format and
' save option. The remaining handlers keep input consistent: digit-only boxes, path boxes that
' fall back to configured defaults, the 99999 placeholder for a new client number, and combo boxes
' that enable or reset dependent controls.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Methoden"


    ''' <summary>
    ''' speichert das Ergbnis manuell
    ''' </summary>
    Private Sub SpeichernManuell()
        ' Branches on the export check setting. With the check off, files are written straight
        ' away with no folder test and no prompt. With the check on, files are written only when
        ' the save combo box is at index 1; any other save option leaves the method without
        ' creating anything.
        Select Case parameterImport.PruefMandantExport
            Case True
                If CbxSpeichern.SelectedIndex = 1 Then

                    ' Only the provider selected as "Torderel" gets an extra folder level. Every
                    ' other provider, including an empty selection, takes the shorter path in the
                    ' Else branch.
                    If CbxThirdPartyProvider.SelectedItem = "Torderel" Then

                        Dim mandant As String
                        Dim wirtschaftsjahr As String
                        Dim ordnerWj As String
                        ' The Torderel path adds the Beraternummer of the first master client, so the
                        ' list must hold at least one entry.
                        mandant = thirdPartyProvidersImport.ListeStammMandanten(0).Beraternummer


                        ' The folder name is the start date's short date string with every dot
                        ' removed, so a dd.MM.yyyy date becomes ddMMyyyy. The format follows the
                        ' current culture, so under a culture that separates with slashes or
                        ' dashes those characters stay in the name.
                        wirtschaftsjahr = Replace(dtpWjVon.Value.ToShortDateString, ".", "")
                        ' Gives exportPath\Beraternummer\MandantenNummerDorrinex\Fibu\<date>. This
                        ' is the folder whose presence and contents decide whether the user is
                        ' asked before overwriting.
                        ordnerWj = Path.Combine(tsTxtExportPath.Text, mandant, MandantenNummerDorrinex, "Fibu", wirtschaftsjahr)


                        If Directory.Exists(ordnerWj) Then
                            Dim dateien As New List(Of String)
                            ' FileIO.FileSystem.GetFiles searches the top level only by default,
                            ' so files in subfolders of the fiscal-year folder do not count toward
                            ' the threshold below.
                            dateien = FileIO.FileSystem.GetFiles(ordnerWj).ToList

                            ' In the Torderel folder the prompt appears only when more than one file
                            ' exists. An empty folder or a folder with a single file is
                            ' overwritten without asking.
                            If dateien.Count > 1 Then
                                Dim antwort As DialogResult
                                antwort = MessageBox.Show("Unter dieser Mandantennummer ist das Wirtschaftsjahr im Ordner schon vorhanden." & Environment.NewLine &
                            Environment.NewLine &
                            ordnerWj & Environment.NewLine &
                            Environment.NewLine &
                            "OK = Daten werden überschrieben" & Environment.NewLine &
                            Environment.NewLine &
                            "Abbrechen = Konvertierung wird nicht durchgeführt" & Environment.NewLine &
                            Environment.NewLine &
                            "Mandant: " & MandantenNummerDorrinex & Environment.NewLine &
                            Environment.NewLine &
                            "Wirtschaftsjahr: " & dtpWjVon.Value.ToShortDateString & " - " & dtpWjBis.Value.ToShortDateString,
                                                         "Hinweis Aufbereiten",
                                                         MessageBoxButtons.OKCancel,
                                                         MessageBoxIcon.Warning)
                                ' Any answer other than OK, including closing the dialog, returns
                                ' before any file is written, so the existing folder stays
                                ' untouched.
                                If antwort <> DialogResult.OK Then
                                    Exit Sub
                                End If
                                ' All three outcomes (confirmed overwrite, at most one existing
                                ' file, no folder) end in the same call, followed by clearing the
                                ' second status label.
                                thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
                                TsLabel2.Text = ""
                            Else
                                thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
                                TsLabel2.Text = ""
                            End If
                        Else
                            thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
                            TsLabel2.Text = ""
                        End If
                    Else

                        Dim wirtschaftsjahr As String
                        Dim ordnerWj As String
                        wirtschaftsjahr = Replace(dtpWjVon.Value.ToShortDateString, ".", "")
                        ' Same path as the Torderel branch without the Beraternummer level:
                        ' exportPath\MandantenNummerDorrinex\Fibu\<date>.
                        ordnerWj = Path.Combine(tsTxtExportPath.Text, MandantenNummerDorrinex, "Fibu", wirtschaftsjahr)


                        ' Unlike the Torderel branch, any existing folder triggers the prompt, even
                        ' an empty one.
                        If Directory.Exists(ordnerWj) Then
                            Dim antwort As DialogResult
                            antwort = MessageBox.Show("Unter dieser Mandantennummer ist das Wirtschaftsjahr im Ordner schon vorhanden." & Environment.NewLine &
                            Environment.NewLine &
                            ordnerWj & Environment.NewLine &
                            Environment.NewLine &
                            "OK = Daten werden überschrieben" & Environment.NewLine &
                            Environment.NewLine &
                            "Abbrechen = Konvertierung wird nicht durchgeführt" & Environment.NewLine &
                            Environment.NewLine &
                            "Mandant: " & MandantenNummerDorrinex & Environment.NewLine &
                            Environment.NewLine &
                            "Wirtschaftsjahr: " & dtpWjVon.Value.ToShortDateString & " - " & dtpWjBis.Value.ToShortDateString,
                                                         "Hinweis Aufbereiten",
                                                         MessageBoxButtons.OKCancel,
                                                         MessageBoxIcon.Warning)
                            If antwort <> DialogResult.OK Then
                                Exit Sub
                            End If
                            thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
                            TsLabel2.Text = ""
                        Else
                            thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
                            TsLabel2.Text = ""
                        End If
                    End If

                End If
            Case False
                ' With the check off, the target folder is never examined, so existing data is
                ' replaced without a prompt.
                thirdPartyProvidersImport.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen)
                TsLabel2.Text = ""
        End Select
    End Sub

    ''' <summary>
    ''' Fills the statistics tab after a run. Counts are shown with the "#,##0" format, which groups
    ''' thousands with the current culture's separator; 1234567 becomes 1.234.567 under German
    ''' settings. The DoEvents call at the end lets the labels repaint before control returns to the
    ''' caller.
    ''' </summary>
    Private Sub Statistik()

        TabControlStatistik.Visible = True

        ' Document counts are shown only when the import folder still exists; otherwise the
        ' document labels keep their previous text.
        If Directory.Exists(tsTxtImportPath.Text) Then
            LblStatistikBelegeOriginal.Text = Format(faktoren.Anzahl_Belege_Alle, "#,##0")
            lblStatOrgAnzahlFormateArchivDvd.Text = Format(faktoren.Anzahl_Belege_Format_ArchivDvd, "#,##0")
            lblStatOrgAnzahlFormateAndere.Text = Format(faktoren.Anzahl_Belege_Format_Andere, "#,##0")
            lblStatOrgAnzahlPdf.Text = Format(faktoren.Anzahl_Belege_Pdf, "#,##0")
            lblStatOrgAnzahlTif.Text = Format(faktoren.Anzahl_Belege_Tif, "#,##0")
            lblStatOrgAnzahlJpg.Text = Format(faktoren.Anzahl_Belege_Jpg, "#,##0")
            lblStatOrgAnzahlAndere.Text = Format(faktoren.Anzahl_Belege_Andere, "#,##0")

            ' The stored multi-page count is shown first. It is replaced below only when an export
            ' document path is set.
            lblStatAufbereitetAnzahlMehrseitig.Text = Format(faktoren.Anzahl_Belege_Aufbereitet_Mehrseitig, "#,##0")

            If Not IsNothing(faktoren.PathExportBelege) Then
                Dim mehrseitig As New List(Of String)
                ' Counts files directly in the export document folder whose names end in _M_0001
                ' with any extension. For example, A_M_0001.pdf and B_M_0001.tif give 2, while
                ' A_M_0002.pdf is not counted. The result is also written back into faktoren, so
                ' later readers see the recounted value.
                mehrseitig = Directory.GetFiles(faktoren.PathExportBelege, "*_M_0001.*", SearchOption.TopDirectoryOnly).ToList


                faktoren.Anzahl_Belege_Aufbereitet_Mehrseitig = mehrseitig.Count
                lblStatAufbereitetAnzahlMehrseitig.Text = Format(faktoren.Anzahl_Belege_Aufbereitet_Mehrseitig, "#,##0")

                mehrseitig.Clear()

            End If

        End If

        'liest die Skipkonten aus und schreibt alle Skipkonten in das DataGridView 
        'wenn ein Kontrahmenwechselimport stattgefunden hat
        If Not TabControlSKR.TabPages.Contains(TabPageSkrSkipkonten) And Not SkipKontenStandard Then
            ' The Contains test above keeps repeated calls from adding the tab page twice. The
            ' page is added only when SkipKontenStandard is false.
            TabControlSKR.TabPages.Add(TabPageSkrSkipkonten)
            ' Binding an array of the dictionary's key/value pairs yields one column for the key
            ' and one for the value. These are the two columns sized below.
            DgvSkipkonten.DataSource = kontenrahmen.dictSkipkonten.ToArray

            ' Column widths and read-only styling are applied only when at least one skip account
            ' exists.
            If kontenrahmen.dictSkipkonten.Count > 0 Then
                With DgvSkipkonten
                    .Columns(0).Width = 120
                    .Columns(1).Width = 40
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .AllowUserToAddRows = False
                    .RowHeadersVisible = False
                End With
                DgvSkipkonten.ClearSelection()
            End If
        End If

        ' Only when both the output format and the save option are at index 0 are the totals taken
        ' from the faktoren counters. Any other combination recounts from the rows currently in
        ' the grids.
        If CbxAusgabeformat.SelectedIndex = 0 And CbxSpeichern.SelectedIndex = 0 Then
            LblStatistikSachkonten.Text = Format(faktoren.Anzahl_Sachkonten, "#,##0")
            LblStatistikUnterkonten.Text = Format(faktoren.Anzahl_Unterkonten, "#,##0")
            LblStatistikDebitoren.Text = Format(faktoren.Anzahl_Debitoren, "#,##0")
            LblStatistikKreditoren.Text = Format(faktoren.Anzahl_Kreditoren, "#,##0")
            LblStatistikBuKr.Text = Format(faktoren.Anzahl_Buchungskreise_Neu, "#,##0")
            LblStatistikBuchungen.Text = Format(faktoren.Anzahl_Buchungen, "#,##0")
            LblStatistikBuchungenBelege.Text = Format(faktoren.Anzahl_Belegkinks, "#,##0")
            LblStatistikSaldenlisteSachkonten.Text = Format(faktoren.Anzahl_SaldenSachkonten, "#,##0")
            LblStatistikSaldenlisteDebitoren.Text = Format(faktoren.Anzahl_SaldenDebitoren, "#,##0")
            LblStatistikSaldenlisteKreditoren.Text = Format(faktoren.Anzahl_SaldenKreditoren, "#,##0")
            LblStatistikBuchungenKost1.Text = Format(faktoren.Anzahl_Kost1, "#,##0")
            LblStatistikBuchungenKost2.Text = Format(faktoren.Anzahl_Kost2, "#,##0")
            LblStatistikBuchungenSV.Text = Format(faktoren.Anzahl_Saldovortraege, "#,##0")
        Else
            Dim zaehlerKost1 As Long = 0
            Dim zaehlerKost2 As Long = 0
            Dim zaehlerSV As Long = 0
            Dim zaelherVrgsBuKr As Long = 0
            Dim listeBuKr As New List(Of Long)

            ' Here the account and booking totals are plain row counts of the corresponding grids.
            LblStatistikSachkonten.Text = Format(DgvSachkonten.Rows.Count, "#,##0")
            LblStatistikUnterkonten.Text = Format(DgvUnterkonten.Rows.Count, "#,##0")
            LblStatistikDebitoren.Text = Format(DgvDebitoren.Rows.Count, "#,##0")
            LblStatistikKreditoren.Text = Format(DgvKreditoren.Rows.Count, "#,##0")

            LblStatistikBuchungen.Text = Format(DgvBuchungen.Rows.Count, "#,##0")


            ' Single pass over all booking rows. It counts non-empty cells 11, 12 and 13, counts
            ' rows whose cell 9 holds "7", and collects cell 0 of every row for the distinct count
            ' below.
            For u = 0 To DgvBuchungen.Rows.Count - 1
                If DgvBuchungen.Rows(u).Cells(11).Value <> "" Then
                    ' The rows counted through cell 11 feed the Belege label at the end of this
                    ' branch, not a Buchungskreis total.
                    zaelherVrgsBuKr += 1
                End If

                If DgvBuchungen.Rows(u).Cells(12).Value <> "" Then
                    zaehlerKost1 += 1
                End If

                If DgvBuchungen.Rows(u).Cells(13).Value <> "" Then
                    zaehlerKost2 += 1
                End If

                If DgvBuchungen.Rows(u).Cells(9).Value = "7" Then
                    ' Rows whose type cell equals "7" are counted as opening balances and shown in
                    ' the SV label.
                    zaehlerSV += 1
                End If


                ' Cell 0 is converted to Long as it is added, because the list is typed as List(Of
                ' Long).
                listeBuKr.Add(DgvBuchungen.Rows(u).Cells(0).Value)
            Next

            ' Removes duplicates so the label shows how many different values cell 0 holds. For
            ' example, rows with 1, 1 and 2 give 2.
            listeBuKr = listeBuKr.Distinct.ToList

            LblStatistikBuKr.Text = Format(listeBuKr.Count, "#,##0")
            LblStatistikBuchungenBelege.Text = Format(zaelherVrgsBuKr, "#,##0")
            LblStatistikSaldenlisteSachkonten.Text = Format(DgvSaldenlisteSach.Rows.Count, "#,##0")
            LblStatistikSaldenlisteDebitoren.Text = Format(DgvSaldenlisteDebitoren.Rows.Count, "#,##0")
            LblStatistikSaldenlisteKreditoren.Text = Format(DgvSaldenlisteKreditoren.Rows.Count, "#,##0")
            LblStatistikBuchungenKost1.Text = Format(zaehlerKost1, "#,##0")
            LblStatistikBuchungenKost2.Text = Format(zaehlerKost2, "#,##0")
            LblStatistikBuchungenSV.Text = Format(zaehlerSV, "#,##0")

        End If


        ' Open-item counts always come from the grids, and the inventory counts below always come
        ' from faktoren, whichever branch ran above.
        LblStatistikOpListeDebitoren.Text = Format(DgvOpDebitoren.RowCount, "#,##0")
        LblStatistikOpListeKreditoren.Text = Format(DgvOpKreditoren.RowCount, "#,##0")
        LblStatistikOpListeSachkonten.Text = Format(DgvOpSachkonten.RowCount, "#,##0")

        lblStatInventarAbgang.Text = Format(faktoren.Anzahl_Inventar_Abgang, "#,##0")
        lblStatInventarStamm.Text = Format(faktoren.Anzahl_Inventar_Stamm, "#,##0")
        lblStatInventarZugang.Text = Format(faktoren.Anzahl_Inventar_Zugang, "#,##0")

        ' Sets the status strip to the finished state and clears the two detail labels that
        ' progress messages use.
        TsLabel1.Text = "Fertig"
        TsLabel2.Text = ""
        TsLabel3.Text = ""

        Application.DoEvents()
    End Sub

#End Region

#Region "BtnAufbereiten"

    Private Sub BtnAufbereiten_Click(sender As Object, e As EventArgs) Handles BtnAufbereiten.Click
        Cursor = Cursors.WaitCursor
        ' An end date equal to the start date is accepted. Only an end date before the start date
        ' blocks Aufbereiten and shows the error.
        If dtpWjBis.Value >= dtpWjVon.Value Then
            Aufbereiten()
        Else
            MessageBox.Show("Fehler bei den Wirtschatftsjahresangaben. Bitte prüfen!", "Hinweis Aufbereitung", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Restores the normal cursor after either outcome. The wait cursor stays visible only
        ' while Aufbereiten or the error dialog runs.
        Cursor = Cursors.Default
    End Sub

#End Region

    Private Sub BtnSkrKrWechselMandant_Click(sender As Object, e As EventArgs) Handles BtnSkrKrWechselMandant.Click
        KrWechselMandantSpeichern()
    End Sub

    Private Sub BtnSkrKrWechselUmleitunImport_Click(sender As Object, e As EventArgs) Handles BtnSkrKrWechselUmleitunImport.Click
        KrUmleitungIndividualDateiEinlesen()
    End Sub

    Private Sub BtnSkrSkipMandantenspezifisch_Click(sender As Object, e As EventArgs) Handles BtnSafeSkipMandanten.Click
        SkipkontenMandantSafe()
    End Sub

    Private Sub BtnSkrSkipDateiImport_Click(sender As Object, e As EventArgs) Handles BtnSkrSkipDateiImport.Click
        SkipkontenIndividualDateiEinlesen()
    End Sub

#Region "Thirdparty"
    Private Sub CbxThirdPartyProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxThirdPartyProvider.SelectedIndexChanged
        ' An empty provider text resets the controls through SteuerelementeLoad and skips the
        ' provider lookup.
        If CbxThirdPartyProvider.Text = "" Then
            SteuerelementeLoad()
            Exit Sub
        End If


        With thirdPartyProvidersImport
            Dim _thirdPartyProvidersImport As IThirdPartyProvider
            ' SetControls receives the selected entry as a string and returns the provider object.
            ' SetControlsProviders then adjusts the form's controls to that provider.
            _thirdPartyProvidersImport = .SetControls(CStr(CbxThirdPartyProvider.SelectedItem))
            SetControlsProviders(_thirdPartyProvidersImport)
        End With
    End Sub

    Private Sub CbxThirdPartyProvider_LostFocus(sender As Object, e As EventArgs) Handles CbxThirdPartyProvider.LostFocus
        ' When the provider box is left empty, the controls are reset, matching the empty case of
        ' the selection handler.
        If CbxThirdPartyProvider.Text = "" Then
            SteuerelementeLoad()
        End If
    End Sub

    Private Sub CbxThirdPartyProvider_KeyPress(sender As Object, e As EventArgs) Handles CbxThirdPartyProvider.KeyPress

        ' The double negation means the controls are reset when the box text equals the selected
        ' item.
        If Not CbxThirdPartyProvider.Text <> CbxThirdPartyProvider.SelectedItem Then
            SteuerelementeLoad()
        End If

    End Sub

#End Region

#Region "ChkMandantNeuNr"

    Private Sub ChkMandantNeuNr_CheckedChanged(sender As Object, e As EventArgs) Handles ChkMandantNeuNr.CheckedChanged

        ' Checking enables the new-number box and fills it with the 99999 placeholder. Focusing
        ' and selecting all lets the next typed digits replace the placeholder.
        If ChkMandantNeuNr.Checked = True Then
            TxtMandantNummerNeu.Enabled = True
            TxtMandantNummerNeu.Text = "99999"

            TxtMandantNummerNeu.Select()
            TxtMandantNummerNeu.SelectAll()
        ElseIf ChkMandantNeuNr.Checked = False Then
            ' Unchecking disables and empties the new-number box.
            TxtMandantNummerNeu.Enabled = False
            TxtMandantNummerNeu.Text = ""
        End If

    End Sub

#End Region

#Region "Txt"

    ''' <summary>
    ''' Löscht Steuerelemente zurück
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TxtMandantNummer_TextChanged(sender As Object, e As EventArgs) Handles TxtMandantNummer.TextChanged
        ' Reacts only while the chart-of-accounts tab control is visible.
        If TabControlSKR.Visible = True Then
            ' Client numbers longer than seven characters force a new client number and lock the
            ' checkbox so it cannot be cleared. For example, "12345678" has 8 characters and
            ' triggers this. Checking the box raises ChkMandantNeuNr_CheckedChanged, which enables
            ' the new-number box and fills in 99999.
            If TxtMandantNummer.Text.Length > 7 Then
                ChkMandantNeuNr.Checked = True
                ChkMandantNeuNr.Enabled = False
            Else
                ChkMandantNeuNr.Enabled = True

            End If
            ' Entering the placeholder 99999 as the client number also forces a new number and
            ' copies 99999 into the new-number box.
            If TxtMandantNummer.Text = "99999" Then
                ChkMandantNeuNr.Checked = True
                TxtMandantNummerNeu.Text = TxtMandantNummer.Text

                TxtMandantNummerNeu.Select()
                TxtMandantNummerNeu.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' <para>Diese Sub akzeptiert nur Zahlen und die Backspace-Taste. Alle anderen Eingaben in der Textbox werden unterdrückt.</para>
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TxtNummer_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtVerrechnungOpDebitoren.KeyPress,
                                                                                    TxtVerrechnungOpKreditoren.KeyPress,
                                                                                    TxtVerrechnungOpSachkonten.KeyPress,
                                                                                    TxtMandantNummer.KeyPress,
                                                                                    TxtMandantNummerNeu.KeyPress, TxtDiffDebitoren.KeyPress, TxtDiffSach.KeyPress,
                                                                                    TxtDiffKreditoren.KeyPress, TxtVonKreditor.KeyPress, TxtBisKreditor.KeyPress, TxtBisDebitor.KeyPress, TxtVonDebitor.KeyPress, TxtBisSach.KeyPress, TxtVonSach.KeyPress,
                                                                                    TxtAltSvSach1.KeyPress, TxtSvSach.KeyPress, TxtSvKreditor.KeyPress, TxtSvDebitor.KeyPress, TxtAltSvDebitor1.KeyPress, TxtAltSvKreditor1.KeyPress, TxtAltSvSach2.KeyPress, TxtAltSvKreditor2.KeyPress, TxtAltSvDebitor2.KeyPress

        Dim zeichen As Integer
        ' Compares character codes: 48 to 57 are the ASCII digits '0' to '9', and 8 is backspace.
        zeichen = Asc(e.KeyChar)
        'nur Zahlen und  Backspace sind erlaubt
        If (zeichen < 48 OrElse zeichen > 57) AndAlso zeichen <> 8 Then
            ' Setting Handled stops the character from reaching the text box.
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' setzt die neue Mandantennummer auf Standard zurück falls eine ungültige Mandantennummer neu eingegeben wurde
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TxtMandantNummerNeu_LostFocus(sender As Object, e As EventArgs) Handles TxtMandantNummerNeu.LostFocus

        If Me.ChkMandantNeuNr.Checked Then
            ' Only an empty box or exactly "0" is reset to 99999. Other values, such as "00", are
            ' kept.
            If TxtMandantNummerNeu.Text = "" Or TxtMandantNummerNeu.Text = "0" Then
                TxtMandantNummerNeu.Text = "99999"

                TxtMandantNummerNeu.SelectAll()
            End If
        End If

    End Sub

#End Region

#Region "toolstrip"

    Private Sub tsBtnNeu_Click(sender As Object, e As EventArgs) Handles tsBtnNeu.Click
        Cursor = Cursors.WaitCursor
        ' Same steps as the Neu menu entry: reset through NeuerImport, then return to the main
        ' tab.
        NeuerImport()
        TabControlHauptseite.SelectedTab = tbPageMain
        Cursor = Cursors.Default
    End Sub

    Private Sub tsBtnSpeichern_Click(sender As Object, e As EventArgs) Handles tsBtnSpeichern.Click
        ' The toolbar button and the Speichern menu entry share SpeichernManuell, so both apply
        ' the same overwrite checks.
        SpeichernManuell()
    End Sub

    Private Sub tsBtnFolderUmleitung_Click(sender As Object, e As EventArgs) Handles tsBtnFolderUmleitung.Click
        Try
            ' The folder is resolved against the process's current working directory, not the
            ' executable's location.
            System.Diagnostics.Process.Start("explorer.exe", Path.Combine(Directory.GetCurrentDirectory, "config", "KrUmleitung"))
        Catch ex As Exception
            MessageBox.Show("Ordner Umleitungen nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub tsBtnOpenImport_Click(sender As Object, e As EventArgs) Handles tsBtnOpenImport.Click
        OeffnenImport()
    End Sub

    Private Sub tsBtnAutoFind_Click(sender As Object, e As EventArgs) Handles tsBtnAutoFind.Click
        AutoFinder()
    End Sub

    Private Sub tsBtnQuickImport_Click(sender As Object, e As EventArgs) Handles tsBtnQuickImport.Click
        ' A valid import folder starts the provider analysis with an empty argument. Otherwise the
        ' user is told and the folder dialog opens through OeffnenImport.
        If Directory.Exists(tsTxtImportPath.Text) Then
            Analyse_ThirdPartyProvider("")
        Else
            MessageBox.Show("Der Ordner " & tsTxtImportPath.Text & Environment.NewLine &
                            Environment.NewLine &
                            " ist nicht vorhanden", "Ordner nicht vorhanden", MessageBoxButtons.OK, MessageBoxIcon.Information)

            OeffnenImport()
        End If
    End Sub

    Private Sub tsBtnOpenExport_Click(sender As Object, e As EventArgs) Handles tsBtnOpenExport.Click

        Using dialog As New FolderBrowserDialog
            ' The dialog opens at the current export path. The path box changes only when the user
            ' confirms with OK, and Using disposes the dialog afterwards.
            dialog.SelectedPath = tsTxtExportPath.Text
            dialog.Description = "Verzeichnis Export auswählen"
            dialog.ShowNewFolderButton = True
            Dim result As DialogResult = dialog.ShowDialog()
            If result = DialogResult.OK Then
                tsTxtExportPath.Text = dialog.SelectedPath
            End If
        End Using

    End Sub

    Private Sub tsBtnHelp_Click(sender As Object, e As EventArgs) Handles tsBtnHelp.Click
        ' The toolbar button opens the same documentation as the Hilfe menu entry.
        HilfeToolStripMenuItem_Click_1(sender, e)

    End Sub

    Private Sub FolderImportToolStripButton_Click(sender As Object, e As EventArgs) Handles tsBtnFolderImport.Click
        Try
            ' Toolbar folder buttons open whatever the path boxes currently hold. The menu entries
            ' further down open the configured paths from parameterImport.
            System.Diagnostics.Process.Start("explorer.exe", tsTxtImportPath.Text)
        Catch ex As Exception
            MessageBox.Show("Ordner Importe nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub FolderExportToolStripButton_Click(sender As Object, e As EventArgs) Handles tsBtnFolderExport.Click
        Try
            System.Diagnostics.Process.Start("explorer.exe", tsTxtExportPath.Text)
        Catch ex As Exception
            MessageBox.Show("Ordner Exporte nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "MenuStrip"
    Private Sub NeuToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NeuToolStripMenuItem.Click
        Cursor = Cursors.WaitCursor
        NeuerImport()
        TabControlHauptseite.SelectedTab = tbPageMain
        Cursor = Cursors.Default
    End Sub

    Private Sub ÖffnenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ÖffnenToolStripMenuItem.Click
        OeffnenImport()

    End Sub

    Private Sub SpeichernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripMenuItem.Click
        SpeichernManuell()
    End Sub

    Private Sub BeendenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeendenToolStripMenuItem.Click
        ' Beenden runs before the form is closed.
        Beenden()
        Me.Close()

    End Sub

    Private Sub EinstellungenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EinstellungenToolStripMenuItem.Click

        Dim admin As New AdministrationForm
        ' Shown modally, so the main form waits until the settings dialog is closed.
        admin.ShowDialog()

    End Sub

    Private Sub HilfeToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Try
            ' The documentation PDF is opened through the shell's file association, with the path
            ' resolved from the current working directory.
            System.Diagnostics.Process.Start(Path.Combine(Directory.GetCurrentDirectory, "Config", "desktoptools_gdpdukonverter.pdf"))
        Catch ex As Exception
            MessageBox.Show("Dokumentation nicht vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Shown modally.
        Dim about As New AboutForm
        about.ShowDialog()
    End Sub

    Private Sub KontenrahmenwechselToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KontenrahmenwechselToolStripMenuItem.Click
        Try
            ' Opens the same redirection folder as tsBtnFolderUmleitung.
            System.Diagnostics.Process.Start("explorer.exe", Path.Combine(Directory.GetCurrentDirectory, "config", "KrUmleitung"))
        Catch ex As Exception
            MessageBox.Show("Ordner Umleitungen nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ImportToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportToolStripMenuItem1.Click
        Try
            ' Uses the configured import path, not the text currently in the toolbar box.
            System.Diagnostics.Process.Start("explorer.exe", parameterImport.GdpduKonverter_PathImport)
        Catch ex As Exception
            MessageBox.Show("Ordner Importe nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ExportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportToolStripMenuItem.Click
        Try
            System.Diagnostics.Process.Start("explorer.exe", parameterImport.GdpduKonverter_PathExport)
        Catch ex As Exception
            MessageBox.Show("Ordner Exporte nicht gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "TsTxt"
    Private Sub TsTxtImportPath_LostFocus(sender As Object, e As EventArgs) Handles tsTxtImportPath.LostFocus
        ' An invalid or empty path is replaced with the configured default. Focus and selection
        ' then return to the box so the user can correct it right away.
        If Not Directory.Exists(tsTxtImportPath.Text) Then
            MessageBox.Show("Pfadangabe unügltig", "Hinweis Importpfad", MessageBoxButtons.OK, MessageBoxIcon.Error)
            tsTxtImportPath.Text = parameterImport.GdpduKonverter_PathImport
            tsTxtImportPath.TextBox.Select()
            tsTxtImportPath.SelectAll()
        End If
    End Sub

    Private Sub TsTxtExportPath_LostFocus(sender As Object, e As EventArgs) Handles tsTxtExportPath.LostFocus
        ' Same fallback as the import path box, using the configured export default.
        If Not Directory.Exists(tsTxtExportPath.Text) Then
            MessageBox.Show("Pfadangabe unügltig", "Hinweis Exportpfad", MessageBoxButtons.OK, MessageBoxIcon.Error)
            tsTxtExportPath.Text = parameterImport.GdpduKonverter_PathExport
            tsTxtExportPath.TextBox.Select()
            tsTxtExportPath.SelectAll()
        End If
    End Sub
    Private Sub TsTxtImportPath_MouseHover(sender As Object, e As EventArgs) Handles tsTxtImportPath.MouseEnter, tsTxtImportPath.MouseHover
        ' Refreshing the tooltip on enter and hover keeps it equal to the full path currently in
        ' the box.
        tsTxtImportPath.ToolTipText = tsTxtImportPath.Text
    End Sub
    Private Sub TsTxtExportPath_MouseHover(sender As Object, e As EventArgs) Handles tsTxtExportPath.MouseEnter, tsTxtExportPath.MouseHover
        tsTxtExportPath.ToolTipText = tsTxtExportPath.Text
    End Sub

#End Region

#Region "Aufbereitung"
    Private Sub CbxAusgabeformat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxAusgabeformat.SelectedIndexChanged
        'wenn IxreVan ausgesucht wurde, wird die Dokumentenablage ausgeblendet

        If CbxAusgabeformat.SelectedIndex = 1 Then
            ' Output format 1 forces storage option 0 and locks the box. Format 0 restores the
            ' configured default and unlocks it, and any other index leaves the box unchanged.
            CbxDokumentenAblage.SelectedIndex = 0
            CbxDokumentenAblage.Enabled = False
        Else
            If CbxAusgabeformat.SelectedIndex = 0 Then
                CbxDokumentenAblage.SelectedIndex = parameterImport.Dokumentenablage
                CbxDokumentenAblage.Enabled = True
            End If
        End If

    End Sub

    Private Sub CbxAufbereitung_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxAufbereitung.SelectedIndexChanged

        ' Modes 0 and 2 disable the old chart-of-accounts detail group and set the free fields
        ' option to index 1. Every other mode enables the group and sets index 0.
        If CbxAufbereitung.SelectedIndex = 0 Or CbxAufbereitung.SelectedIndex = 2 Then
            GrpSkrDetailAlt.Enabled = False
            CbxFreieFelderJN.SelectedIndex = 1
        Else
            GrpSkrDetailAlt.Enabled = True
            CbxFreieFelderJN.SelectedIndex = 0
        End If

    End Sub

    Private Sub CbxPeriodeVon_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxPeriodeVon.SelectedIndexChanged
        ' Compares list positions, not period values. A start period after the end period is reset
        ' to the first entry, index 0.
        If CbxPeriodeVon.SelectedIndex > CbxPeriodeBis.SelectedIndex Then
            MessageBox.Show("Die Periode - Von - darf nicht größer sein als die Periode - Bis -", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CbxPeriodeVon.SelectedIndex = 0
        End If
    End Sub

#End Region

End Class
