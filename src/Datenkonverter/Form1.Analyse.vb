' Takes the client master records from a third-party provider import and uses them to fill the
' form's client, fiscal-year, chart-of-accounts and tax fields before conversion. Two entry
' routines follow the same course. They lock the import controls, load the records into the grid
' and fields, and show a notice if the export folder for this client and fiscal year already
' exists. If the shared list thirdPartyProvidersImport.ListeStammMandanten holds more than one
' fiscal year, the user can convert them all in one run. That run reloads the fields for each year
' and calls Aufbereiten once per year. Record 0 drives the single-year display, and the properties
' declared here carry per-year state to the conversion step.
Imports System.Environment
Imports System.IO

Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Deklarationen"
    ''' <summary>
    ''' Set to 1 for each year of a multi-year run that has another year after it, and to 0 for a
    ''' single analysis or for the final year of the run.
    ''' </summary>
    Private Property MehrJahresUebernahme As Integer
    ''' <summary>
    ''' Identifier of the fiscal year currently loaded, copied from the master record. If the
    ''' record's value is empty, the identifier from the previous analysis stays in place.
    ''' </summary>
    Private Property WjId() As String
    ''' <summary>
    ''' Copied from record 0 only when that record has a non-empty value; otherwise the earlier
    ''' value is kept.
    ''' </summary>
    Private Property GdpduVersion As String
    ''' <summary>
    ''' Gate for AnalysePraefix: when False, that routine leaves GrpPraefixPerskto in whatever state
    ''' it already has.
    ''' </summary>
    Private Property PraefixStandard As Boolean

#End Region

#Region "Fibu Autofinder"
    ''' <summary>
    ''' Entry routine for provider analysis that takes the provider object itself. Any exception in
    ''' the first block resets the import through NeuerImport and skips the tab and multi-year
    ''' handling that come after it.
    ''' </summary>
    Private Sub Analyse_ThirdPartyProviderAutoFinder(provider As IThirdPartyProvider)
        Dim MehrereJahre As Boolean = True
        ' Reset first, so a single-year analysis is never taken as part of an unfinished
        ' multi-year run.
        MehrJahresUebernahme = 0
        ' Controls are locked before loading, so the import source cannot be changed while the
        ' records are read.
        AnalyseSteuerelemente()

        Try
            ' Binds the grid and copies record 0 into the client, fiscal-year, chart and tax
            ' fields; see the routine below.
            AnalyseMandantenstammThirdPartyProviderAutofinder(provider)

            ' Indexes record 0 directly. An empty list therefore raises an exception here, and the
            ' Catch below turns it into a reset.
            If thirdPartyProvidersImport.ListeStammMandanten(0).Result = True Then
                MandantenInfosEinlesen()
            End If

            ' Runs after loading, so it reads CbxSkrAlt in the state the master data left it.
            AnalysePraefix()

            ' The existing-folder check only shows a notice. The analysis continues whether or not
            ' the folder exists.
            If parameterImport.PruefMandantImport = True Then
                If CbxThirdPartyProvider.SelectedItem = "Torderel" Then
                    Dim bnr As String = thirdPartyProvidersImport.ListeStammMandanten(0).Beraternummer
                    ' The short date has its dots removed for the folder name. With a dd.MM.yyyy
                    ' short date format this leaves eight digits: day, month and year run
                    ' together. Under a culture with other separators, those separators stay in
                    ' the name.
                    Dim WjBeginnOhnePunkte As String = Replace(dtpWjVon.Value.ToShortDateString, ".", "")

                    ' For Torderel the advisor number adds a folder level:
                    ' export\Beraternummer\Mandant\Fibu\WjBeginn. Other providers skip that level
                    ' (see the Else branch).
                    Dim verzeichnisName As String = Path.Combine(tsTxtExportPath.Text, bnr, TxtMandantNummer.Text, "Fibu", WjBeginnOhnePunkte)
                    ' Directory.Exists returns False rather than throwing when the path is empty
                    ' or malformed, so a blank export path simply shows no notice.
                    If Directory.Exists(verzeichnisName) Then
                        MessageBox.Show("Unter dieser Mandantennummer ist das Wirtschaftsjahr im Ordner" &
                                        NewLine & NewLine &
                                        verzeichnisName &
                                        NewLine & NewLine &
                                        "schon vorhanden." &
                                        NewLine & NewLine &
                                        "Mandant: " & TxtMandantNummer.Text & NewLine & NewLine &
                                        "Wirtschaftsjahr: " & dtpWjVon.Value.ToShortDateString & " - " &
                                        dtpWjBis.Value.ToShortDateString,
                                        "Hinweis",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If
                Else
                    ' Same folder-name rule as the Torderel branch, without the advisor-number level.
                    Dim WjBeginnOhnePunkte As String = Replace(dtpWjVon.Value.ToShortDateString, ".", "")
                    ' Same target path as above without the advisor-number level, so it collides
                    ' only with folders made by the same client number and fiscal-year start.
                    Dim verzeichnisName As String = Path.Combine(tsTxtExportPath.Text, TxtMandantNummer.Text, "Fibu", WjBeginnOhnePunkte)
                    If Directory.Exists(verzeichnisName) Then
                        MessageBox.Show("Unter dieser Mandantennummer ist das Wirtschaftsjahr im Ordner" &
                                        NewLine & NewLine &
                                        verzeichnisName &
                                        NewLine & NewLine &
                                        "schon vorhanden." &
                                        NewLine & NewLine &
                                        "Mandant: " & TxtMandantNummer.Text & NewLine & NewLine &
                                        "Wirtschaftsjahr: " & dtpWjVon.Value.ToShortDateString & " - " &
                                        dtpWjBis.Value.ToShortDateString,
                                        "Hinweis",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If
                End If
            End If

            ' Both labels empty means neither the master data nor the CSV client info supplied a
            ' fiscal year. This also happens when the date parse in the loader failed.
            If LblWjGdpdu.Text = "" And LblWjMandanteninfoCsv.Text = "" Then
                ' Result can be Nothing, and then neither message nor reset happens. True asks the
                ' user to enter the year by hand. False abandons the import.
                If IsNothing(thirdPartyProvidersImport.ListeStammMandanten(0).Result) = False Then
                    If thirdPartyProvidersImport.ListeStammMandanten(0).Result = True Then
                        MessageBox.Show("Es konnte kein Wirtschaftsjahr ermittelt werden." &
                                        NewLine & NewLine &
                                        "Bitte tragen sie das korrekte Wirtschaftsjahr ein.",
                                        "Wirtschaftsjahr Hinweis",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    Else
                        NeuerImport()
                    End If
                End If

            End If

        Catch ex As Exception
            ' This handler shows the stack trace rather than the message. It resets the form and
            ' leaves before the tab or multi-year steps run.
            MessageBox.Show("Fehler Analyse Mandantenstamm " & NewLine & NewLine &
                ex.StackTrace, "Analyse_ThirdPartyProvider", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Call NeuerImport()
            Exit Sub
        End Try


        ' The client tab is shown only while ChkMandant is ticked and is otherwise removed.
        If ChkMandant.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageMandant)
        ElseIf ChkMandant.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageMandant)
        End If

        'mehrere Jahre vorhanden, nachfragen, ob alle auf einmal oder einzeln
        If thirdPartyProvidersImport.ListeStammMandanten.Count > 1 Then
            Dim result As DialogResult
            result = MessageBox.Show("Es wurden " & thirdPartyProvidersImport.ListeStammMandanten.Count & " Jahre ermittelt." &
                                     NewLine & NewLine & " Wollen Sie alle Jahre auf einmal konvertieren?",
                                     CbxThirdPartyProvider.SelectedItem, MessageBoxButtons.YesNo, MessageBoxIcon.Information)

            ' Yes converts every year in a single pass. No resets the whole import through
            ' NeuerImport, so none of the found years is kept.
            Select Case result
                Case DialogResult.Yes
                    ' The loop and the final grid binding work on this separate list. Replacing or
                    ' changing ListeStammMandanten during the loop therefore does not change which
                    ' years are processed.
                    Dim MandantJahre As New List(Of Mandantenstamm)
                    For Each ListMandantJahre As Mandantenstamm In thirdPartyProvidersImport.ListeStammMandanten
                        MandantJahre.Add(ListMandantJahre)
                    Next

                    For jahreScount As Integer = 0 To MandantJahre.Count - 1

                        ' The result pages are taken off before each year, so one year's output
                        ' tabs are not left showing while the next year is prepared.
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

                        ' Points the import path at this year's original bookkeeping files before
                        ' Aufbereiten reads them.
                        tsTxtImportPath.Text = MandantJahre(jahreScount).PathOriginalFibu

                        Try
                            AnalyseSteuerelemente()

                            ' Example with three years: indexes 0 and 1 set the flag to 1, and
                            ' index 2, the last, sets it to 0.
                            If jahreScount = MandantJahre.Count - 1 Then
                                MehrJahresUebernahme = 0
                            Else
                                MehrJahresUebernahme = 1
                            End If

                            LblMandantBezeichnung.Text = MandantJahre(jahreScount).Name1
                            LblOrt.Text = MandantJahre(jahreScount).Ort
                            ' The client number string is converted to an unsigned number, which
                            ' drops leading zeros: "00123" becomes "123". A non-numeric or
                            ' negative value throws and ends the run in the Catch below.
                            TxtMandantNummer.Text = Convert.ToUInt64(MandantJahre(jahreScount).Mandantennummer)
                            ' CDate parses with the current culture, so a date string in another
                            ' format throws here.
                            dtpWjVon.Value = CDate(MandantJahre(jahreScount).WjBeginn)
                            dtpWjBis.Value = CDate(MandantJahre(jahreScount).WjEnde)
                            LblWjGdpdu.Text = dtpWjVon.Value.ToShortDateString & "-" & dtpWjBis.Value.ToShortDateString
                            ' Each year's own identifier replaces the previous one before
                            ' Aufbereiten runs for that year.
                            WjId = MandantJahre(jahreScount).WjId
                            AnalyseKontenrahmen(MandantJahre(jahreScount).SKR)
                            AnalyseLaengeSachkonten(MandantJahre(jahreScount).LaengeSachkonten)
                            CbxVersteuerungsArt.BackColor = Color.White
                        Catch ex As Exception

                            ' The caption is the last dot-separated part of the provider's class
                            ' name; for example "Ns.Sub.Name" becomes "Name".
                            Call MessageBox.Show(ex.Message, provider.NameDerKlasse.Split(CType(".", Char())).Last(),
                                                 MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' The first failing year ends the whole run. Years already handled by
                            ' Aufbereiten in earlier passes stay processed.
                            Call NeuerImport()
                            Exit Sub
                        End Try

                        TsLabel2.Visible = True
                        TsLabel3.Visible = True

                        TsLabel2.Text = MandantJahre(jahreScount).Name1
                        TsLabel3.Text = MandantJahre(jahreScount).WjBeginn
                        ' Lets the status labels repaint before Aufbereiten occupies the UI
                        ' thread.
                        Application.DoEvents()

                        Me.Cursor = Cursors.WaitCursor
                        Aufbereiten()
                        Me.Cursor = Cursors.Default
                    Next

                    ' After all years, the grid shows the complete list of years that were
                    ' converted.
                    DgvMandant.DataSource = MandantJahre
                    With DgvMandant
                        .BorderStyle = BorderStyle.None
                        .ReadOnly = True
                        .AllowUserToAddRows = False
                    End With

                ' The user refused the batch, so the import is discarded completely rather than
                ' keeping record 0.
                Case DialogResult.No
                    Call NeuerImport()

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Binds the grid to the provider's master records and copies record 0 into the form fields.
    ''' Each field is changed only when the record has a non-empty value, so empty values leave the
    ''' earlier field contents. Conversion errors other than dates are not caught here, so they
    ''' reach the caller's Catch.
    ''' </summary>
    Private Sub AnalyseMandantenstammThirdPartyProviderAutofinder(provider As IThirdPartyProvider)

        'Wenn MandantenImport erfolgreich, dann zeige Mandanteninformationen
        If IsNothing(thirdPartyProvidersImport.ListeStammMandanten) = False Then

            ' The grid is bound to the shared list itself, not a copy.
            DgvMandant.DataSource = thirdPartyProvidersImport.ListeStammMandanten
        Else
            MsgBox("Fehler bei " & provider.NameDerKlasse, MsgBoxStyle.OkOnly, "AnalyseMandantenstammThirdPartyProviderAutofinder")
        End If

        ' Yellow marks tax type, tax period and account length as not yet supplied. Each one goes
        ' back to the default color once a value for it is found below.
        LblVersteuerungsArt.BackColor = Color.LightYellow
        LblVersteuerungsZeitraum.BackColor = Color.LightYellow
        LblAltLaengeKonten.BackColor = Color.LightYellow

        ' Only record 0 fills the fields. Further years are handled by the multi-year loop in the
        ' callers.
        If thirdPartyProvidersImport.ListeStammMandanten.Count > 0 Then

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).Mandantennummer) Then

                ' This is a signed conversion that drops leading zeros, so "0042" shows as "42". A
                ' non-numeric string throws and reaches the caller's Catch.
                TxtMandantNummer.Text = Convert.ToInt64(thirdPartyProvidersImport.ListeStammMandanten(0).Mandantennummer)
                ' Forces an immediate repaint so the number is visible while the rest of the
                ' analysis runs.
                TxtMandantNummer.Refresh()

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).Name1) Then

                LblMandantBezeichnung.Text = thirdPartyProvidersImport.ListeStammMandanten(0).Name1

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).Ort) Then

                ' Postal code and town are shown together, but only when the town is present. An
                ' empty postal code leaves a leading space.
                LblOrt.Text = _
                    thirdPartyProvidersImport.ListeStammMandanten(0).Plz & " " &
                    thirdPartyProvidersImport.ListeStammMandanten(0).Ort

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).WjId) Then

                WjId = thirdPartyProvidersImport.ListeStammMandanten(0).WjId

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).GdpduVersion) Then

                GdpduVersion = thirdPartyProvidersImport.ListeStammMandanten(0).GdpduVersion

            End If

            ' A start date gates both dates, so the end date is parsed too. A failure here is
            ' caught locally: the label keeps its previous text and the analysis goes on.
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).WjBeginn) Then

                Try
                    dtpWjVon.Value = CDate(thirdPartyProvidersImport.ListeStammMandanten(0).WjBeginn)
                    dtpWjBis.Value = CDate(thirdPartyProvidersImport.ListeStammMandanten(0).WjEnde)
                    LblWjGdpdu.Text = dtpWjVon.Value.ToShortDateString & "-" & dtpWjBis.Value.ToShortDateString
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "dtpWjVon - dtpWjBis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).SKR) Then

                ' Multiplying by 1 turns the SKR string into a number under late binding. A
                ' non-numeric value therefore throws and reaches the caller.
                AnalyseKontenrahmen(thirdPartyProvidersImport.ListeStammMandanten(0).SKR * 1)

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).LaengeSachkonten) Then

                'Sachkontenlänge holen
                AnalyseLaengeSachkonten(thirdPartyProvidersImport.ListeStammMandanten(0).LaengeSachkonten)
                ' Only the general-ledger account length clears this marker; the personal-account
                ' length below does not touch it.
                LblAltLaengeKonten.BackColor = Control.DefaultBackColor

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).LaengePersonenkonten) Then

                AnalyseLaengePersonenkonten(thirdPartyProvidersImport.ListeStammMandanten(0).LaengePersonenkonten)

            End If

            'Versteuerungsart
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt) Then

                ' 0, 1 and 2 (or the providers' words soll, ist, frei) map straight to the combo
                ' index. Any other value, such as "unbekannt", shows the notice below.
                If thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "0" Or thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "soll" Then
                    ' "0" and "soll" both select index 0.
                    CbxVersteuerungsArt.SelectedIndex = 0
                ElseIf thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "1" Or thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "ist" Then
                    CbxVersteuerungsArt.SelectedIndex = 1
                ElseIf thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "2" Or thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "frei" Then
                    CbxVersteuerungsArt.SelectedIndex = 2
                ElseIf thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsArt = "" Then
                    CbxVersteuerungsArt.SelectedIndex = 2
                Else
                    ' An unrecognised value leaves the combo selection unchanged. The marker below
                    ' is still cleared.
                    MessageBox.Show("Versteuerungsart nicht definiert",
                                    "Versteuerungsart", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                ' A value was supplied, so the yellow marker for the tax type is removed.
                LblVersteuerungsArt.BackColor = Control.DefaultBackColor

            End If


            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum) Then

                ' Same mapping as VersteuerungsArt: 0, 1 and 2 (monatlich, quartal, jahr) select the
                ' matching combo index.
                If thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "0" Or thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "monatlich" Then
                    ' "0" and "monatlich" select index 0, "1" and "quartal" select index 1, and
                    ' "2" and "jahr" select index 2.
                    CbxVersteuerungsZeitraum.SelectedIndex = 0
                ElseIf thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "1" Or thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "quartal" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 1
                ElseIf thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "2" Or thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "jahr" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 2
                ElseIf thirdPartyProvidersImport.ListeStammMandanten(0).VersteuerungsZeitraum = "" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 2
                Else
                    ' As with the tax type, an unknown value only shows this error and keeps the
                    ' current selection.
                    MessageBox.Show("Versteuerungsszeitraum nicht definiert",
                                    "Versteuerungsszeitraum", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                ' A value was supplied, so the yellow marker for the tax period is removed.
                LblVersteuerungsZeitraum.BackColor = Control.DefaultBackColor

            End If

        End If

        ' The grid is made read-only in every case, including an empty list.
        DgvMandant.BorderStyle = BorderStyle.None
        DgvMandant.ReadOnly = True
        DgvMandant.AllowUserToAddRows = False

    End Sub
#End Region

#Region "Third Party Provider"
    ''' <summary>
    ''' Analyse_ThirdPartyProvider
    ''' </summary>
    Private Sub Analyse_ThirdPartyProvider(ArtAnalyse As String)
        ' Entry routine selected by the ArtAnalyse text, which is handed on to
        ' AnalyseMandantenstammThirdPartyProvider to load the records. Apart from that loader, the
        ' course matches the routine above.
        Dim MehrereJahre As Boolean = True
        MehrJahresUebernahme = 0
        AnalyseSteuerelemente()

        Try
            AnalyseMandantenstammThirdPartyProvider(ArtAnalyse)

            'Wenn MandantenImport erfolgreich, dann zeige Mandanteninformationen
            If thirdPartyProvidersImport.ListeStammMandanten(0).Result = True Then
                ' Copies further client details into the form once the provider reports a
                ' successful import.
                MandantenInfosEinlesen()
            End If

            ' Evaluated after loading, so the prefix group follows the chart the master data
            ' selected.
            AnalysePraefix()

            If parameterImport.PruefMandantImport = True Then
                If CbxThirdPartyProvider.SelectedItem = "Torderel" Then
                    Dim bnr As String = thirdPartyProvidersImport.ListeStammMandanten(0).Beraternummer
                    Dim WjBeginnOhnePunkte As String = Replace(dtpWjVon.Value.ToShortDateString, ".", "")

                    ' Advisor number, client number, "Fibu" and the dotless start date make up the
                    ' target folder in that order.
                    Dim verzeichnisName As String = Path.Combine(tsTxtExportPath.Text, bnr, TxtMandantNummer.Text, "Fibu", WjBeginnOhnePunkte)
                    If Directory.Exists(verzeichnisName) Then
                        MessageBox.Show("Unter dieser Mandantennummer ist das Wirtschaftsjahr im Ordner" &
                                        NewLine & NewLine &
                                        verzeichnisName &
                                        NewLine & NewLine &
                                        "schon vorhanden." &
                                        NewLine & NewLine &
                                        "Mandant: " & TxtMandantNummer.Text & NewLine & NewLine &
                                        "Wirtschaftsjahr: " & dtpWjVon.Value.ToShortDateString & " - " &
                                        dtpWjBis.Value.ToShortDateString,
                                        "Hinweis",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If
                Else
                    Dim WjBeginnOhnePunkte As String = Replace(dtpWjVon.Value.ToShortDateString, ".", "")
                    ' Target folder without the advisor-number level, built the same way as for
                    ' other providers in the first routine.
                    Dim verzeichnisName As String = Path.Combine(tsTxtExportPath.Text, TxtMandantNummer.Text, "Fibu", WjBeginnOhnePunkte)
                    If Directory.Exists(verzeichnisName) Then
                        MessageBox.Show("Unter dieser Mandantennummer ist das Wirtschaftsjahr im Ordner" &
                                        NewLine & NewLine &
                                        verzeichnisName &
                                        NewLine & NewLine &
                                        "schon vorhanden." &
                                        NewLine & NewLine &
                                        "Mandant: " & TxtMandantNummer.Text & NewLine & NewLine &
                                        "Wirtschaftsjahr: " & dtpWjVon.Value.ToShortDateString & " - " &
                                        dtpWjBis.Value.ToShortDateString,
                                        "Hinweis",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    End If
                End If
            End If

            ' A fiscal year missing from both sources means either a manual entry or a reset,
            ' depending on Result.
            If LblWjGdpdu.Text = "" And LblWjMandanteninfoCsv.Text = "" Then
                If IsNothing(thirdPartyProvidersImport.ListeStammMandanten(0).Result) = False Then
                    If thirdPartyProvidersImport.ListeStammMandanten(0).Result = True Then
                        MessageBox.Show("Es konnte kein Wirtschaftsjahr ermittelt werden." &
                                        NewLine & NewLine &
                                        "Bitte tragen sie das korrekte Wirtschaftsjahr ein.",
                                        "Wirtschaftsjahr Hinweis",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    Else
                        NeuerImport()
                    End If
                End If

            End If

        Catch ex As Exception
            ' This handler shows only the exception message before resetting.
            MessageBox.Show("Fehler Analyse Mandantenstamm " & NewLine & NewLine &
                ex.Message, "Analyse_ThirdPartyProvider", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Call NeuerImport()
            Exit Sub
        End Try

        ' Shows or hides the client tab depending on ChkMandant.
        If ChkMandant.Checked = True Then
            TabControlHauptseite.TabPages.Add(TabPageMandant)
        ElseIf ChkMandant.Checked = False Then
            TabControlHauptseite.TabPages.Remove(TabPageMandant)
        End If

        'mehrere Jahre vorhanden, nachfragen, ob alle auf einmal oder einzeln
        If thirdPartyProvidersImport.ListeStammMandanten.Count > 1 Then
            Dim result As DialogResult
            result = MessageBox.Show("Es wurden " & thirdPartyProvidersImport.ListeStammMandanten.Count & " Jahre ermittelt." &
                                     NewLine & NewLine & " Wollen Sie alle Jahre auf einmal konvertieren?",
                                     CbxThirdPartyProvider.SelectedItem, MessageBoxButtons.YesNo, MessageBoxIcon.Information)

            Select Case result
                Case DialogResult.Yes
                    ' This loop reads the shared list by index on every pass instead of working on
                    ' a copy.
                    For jahreScount As Integer = 0 To thirdPartyProvidersImport.ListeStammMandanten.Count - 1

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

                        ' Switches the import path to this year's source files.
                        tsTxtImportPath.Text =
                            thirdPartyProvidersImport.ListeStammMandanten(jahreScount).PathOriginalFibu

                        Try
                            AnalyseSteuerelemente()

                            ' Count is read again on each pass. The last index sets the flag to 0
                            ' and every earlier index sets it to 1.
                            If jahreScount = thirdPartyProvidersImport.ListeStammMandanten.Count - 1 Then
                                MehrJahresUebernahme = 0
                            Else
                                MehrJahresUebernahme = 1
                            End If

                            LblMandantBezeichnung.Text = thirdPartyProvidersImport.ListeStammMandanten(jahreScount).Name1
                            ' Only the town is shown here, without the postal code that the
                            ' single-year loader adds.
                            LblOrt.Text = thirdPartyProvidersImport.ListeStammMandanten(jahreScount).Ort
                            ' Unsigned conversion: leading zeros vanish, and a non-numeric or
                            ' negative value throws into the Catch below.
                            TxtMandantNummer.Text =
                                Convert.ToUInt64(
                                    thirdPartyProvidersImport.ListeStammMandanten(jahreScount).Mandantennummer)
                            dtpWjVon.Value = CDate(thirdPartyProvidersImport.ListeStammMandanten(jahreScount).WjBeginn)
                            dtpWjBis.Value = CDate(thirdPartyProvidersImport.ListeStammMandanten(jahreScount).WjEnde)
                            LblWjGdpdu.Text = dtpWjVon.Value.ToShortDateString & "-" &
                                              dtpWjBis.Value.ToShortDateString
                            ' Each year's identifier replaces the previous one before that year is
                            ' converted.
                            WjId = thirdPartyProvidersImport.ListeStammMandanten(jahreScount).WjId
                            AnalyseKontenrahmen(thirdPartyProvidersImport.ListeStammMandanten(jahreScount).SKR)
                            AnalyseLaengeSachkonten(thirdPartyProvidersImport.ListeStammMandanten(jahreScount) _
                                                        .LaengeSachkonten)
                            CbxVersteuerungsArt.BackColor = Color.White
                        Catch ex As Exception
                            ' The caption is the selected provider name from the combo box.
                            MessageBox.Show(ex.Message, CbxThirdPartyProvider.SelectedItem,
                                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' One failing year stops all remaining years and resets the import.
                            Call NeuerImport()
                            Exit Sub
                        End Try

                        TsLabel2.Visible = True
                        TsLabel3.Visible = True

                        TsLabel2.Text = thirdPartyProvidersImport.ListeStammMandanten(jahreScount).Name1
                        TsLabel3.Text = thirdPartyProvidersImport.ListeStammMandanten(jahreScount).WjBeginn
                        ' Repaints the status labels that name the client and year start before
                        ' the blocking conversion begins.
                        Application.DoEvents()

                        Me.Cursor = Cursors.WaitCursor
                        ' Converts the year just loaded, using the fields and MehrJahresUebernahme
                        ' set above.
                        Aufbereiten()
                        Me.Cursor = Cursors.Default
                    Next

                    ' The grid is bound to the shared list after every year has run.
                    DgvMandant.DataSource = thirdPartyProvidersImport.ListeStammMandanten
                    With DgvMandant
                        .BorderStyle = BorderStyle.None
                        .ReadOnly = True
                        .AllowUserToAddRows = False
                    End With

                Case DialogResult.No
                    ' Refusing the batch discards the import.
                    Call NeuerImport()

            End Select

        End If

    End Sub
#End Region

#Region "Fibu analyse"
    ''' <summary>
    ''' Locks every control that picks the import source, so the source cannot change during
    ''' analysis, and shows the analysis and action groups. It is called at the start and again
    ''' before each year of a batch.
    ''' </summary>
    Private Sub AnalyseSteuerelemente()
        TabControlGDPdU.Visible = True
        tsTxtImportPath.Enabled = False
        tsBtnOpenImport.Enabled = False
        tsBtnQuickImport.Enabled = False
        ÖffnenToolStripMenuItem.Enabled = False
        CbxThirdPartyProvider.Enabled = False
        GrpMandantNeu.Enabled = True
        GrpMandantAlt.Visible = True
        GrpWirtschaftsJahr.Visible = True
        GrpAktionen.Visible = True
        TabControlSKR.Visible = True
        BtnAufbereiten.Visible = True
    End Sub

    ''' <summary>
    ''' The personal-account prefix group is enabled only when PraefixStandard is True and a chart
    ''' other than index 0 is chosen in CbxSkrAlt. Index 0 disables it, and False leaves it as it
    ''' was.
    ''' </summary>
    Private Sub AnalysePraefix()
        If PraefixStandard = True Then
            If CbxSkrAlt.SelectedIndex <> 0 Then
                GrpPraefixPerskto.Enabled = True
            Else
                GrpPraefixPerskto.Enabled = False
            End If
        End If
    End Sub

#End Region

End Class
