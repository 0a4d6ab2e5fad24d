' Fills the client (Mandant) master data and chart-of-accounts (SKR) controls of the form, either
' from a third-party provider import or from a client-info file read through Analyse. It keeps the
' old and new chart settings in step. Most values are set by assigning SelectedIndex on combo
' boxes, which raises the SelectedIndexChanged handlers here; these call GetSkrAlt and
' GetNeuerSkr, which load chart data from Kontenrahmen using parameterImport and write ranges,
' multipliers and SV values into text boxes. Order matters: old-chart data is loaded before the
' new chart, because the new-chart calculations compare new and old length indexes. Values read
' from a file are therefore written after the combo assignments, so the handlers do not overwrite
' them.
Imports System.ComponentModel
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Parameter.Provider
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Loads the client master data for the selected provider and import path (with faktoren),
    ''' binds the whole list to the grid and copies fields from the first entry only. Three labels
    ''' start light yellow and return to the default colour only when their value was found, so
    ''' yellow marks settings the user still has to check. An empty list changes only the grid, the
    ''' label colours and the grid settings.
    ''' </summary>
    Private Sub AnalyseMandantenstammThirdPartyProvider(ArtAnalyse As String)
        thirdPartyProvidersImport.MandantenDaten(CbxThirdPartyProvider.SelectedItem, tsTxtImportPath.Text, faktoren)
        DgvMandant.DataSource = thirdPartyProvidersImport.ListeStammMandanten
        LblVersteuerungsArt.BackColor = Color.LightYellow
        LblVersteuerungsZeitraum.BackColor = Color.LightYellow
        LblAltLaengeKonten.BackColor = Color.LightYellow
        If thirdPartyProvidersImport.ListeStammMandanten.Count > 0 Then
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).Mandantennummer) Then
                'Mandantennummer
                TxtMandantNummer.Text = Convert.ToInt64(thirdPartyProvidersImport.ListeStammMandanten.Item(0).Mandantennummer)
                TxtMandantNummer.Refresh()
            End If
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).Name1) Then
                'Mandantenbezeichnung
                LblMandantBezeichnung.Text = thirdPartyProvidersImport.ListeStammMandanten.Item(0).Name1
            End If
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).Ort) Then
                ' The postcode is shown only together with a non-empty city; an empty postcode
                ' leaves a leading space.
                LblOrt.Text = thirdPartyProvidersImport.ListeStammMandanten.Item(0).Plz & " " & thirdPartyProvidersImport.ListeStammMandanten.Item(0).Ort
            End If
            ' WjId and GdpduVersion go into form-level fields and are not used further in this
            ' method.
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).WjId) Then
                WjId = thirdPartyProvidersImport.ListeStammMandanten.Item(0).WjId
            End If
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).GdpduVersion) Then
                GdpduVersion = thirdPartyProvidersImport.ListeStammMandanten.Item(0).GdpduVersion
            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).WjBeginn) Then
                ' The date strings are converted implicitly on assignment. If WjBeginn or WjEnde
                ' cannot be converted or the picker rejects it, the error is shown in a message
                ' box and the label is not updated; dtpWjVon keeps its new value if only the end
                ' date fails. WjEnde is read only when WjBeginn is present.
                Try
                    'WjVon
                    dtpWjVon.Value = (thirdPartyProvidersImport.ListeStammMandanten.Item(0).WjBeginn)

                    'WjBis
                    dtpWjBis.Value = (thirdPartyProvidersImport.ListeStammMandanten.Item(0).WjEnde)

                    ' Both dates use the current culture's short date pattern, joined by a hyphen.
                    LblWjGdpdu.Text = dtpWjVon.Value.ToShortDateString & "-" & dtpWjBis.Value.ToShortDateString
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "dtpWjVon - dtpWjBis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).SKR) Then
                'Kontenrahmen alt
                AnalyseKontenrahmen(CType(thirdPartyProvidersImport.ListeStammMandanten.Item(0).SKR * 1, Integer))
            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).LaengeSachkonten) Then
                'Länge Konten alt
                AnalyseLaengeSachkonten(CType(thirdPartyProvidersImport.ListeStammMandanten.Item(0).LaengeSachkonten, Integer))
                ' Only the Sachkonten length clears the yellow marker; the Personenkonten length
                ' below does not touch the label.
                LblAltLaengeKonten.BackColor = DefaultBackColor
            End If

            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).LaengePersonenkonten) Then
                'Länge Konten alt
                AnalyseLaengePersonenkonten(CType(thirdPartyProvidersImport.ListeStammMandanten.Item(0).LaengePersonenkonten, Integer))
            End If
            ' Either a numeric code or a lowercase word is accepted: "0"/"soll" gives index 0,
            ' "1"/"ist" gives 1, and "2"/"frei" gives 2. Any other value shows an error and leaves
            ' the combo unchanged, but the label still returns to the default colour.
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt) Then
                'Versteuerungsart
                If thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "0" Or thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "soll" Then
                    CbxVersteuerungsArt.SelectedIndex = 0
                ElseIf thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "1" Or thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "ist" Then
                    CbxVersteuerungsArt.SelectedIndex = 1
                ElseIf thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "2" Or thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "frei" Then
                    CbxVersteuerungsArt.SelectedIndex = 2
                ElseIf thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsArt = "" Then
                    CbxVersteuerungsArt.SelectedIndex = 2
                Else
                    MessageBox.Show("Versteuerungsart nicht definiert", "Versteuerungsart", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                LblVersteuerungsArt.BackColor = DefaultBackColor
            End If
            If Not String.IsNullOrEmpty(thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum) Then

                ' Same scheme as above: "0"/"monatlich" gives index 0, "1"/"quartal" gives 1, and
                ' "2"/"jahr" gives 2.
                If thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "0" Or thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "monatlich" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 0
                ElseIf thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "1" Or thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "quartal" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 1
                ElseIf thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "2" Or thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "jahr" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 2
                ElseIf thirdPartyProvidersImport.ListeStammMandanten.Item(0).VersteuerungsZeitraum = "" Then
                    CbxVersteuerungsZeitraum.SelectedIndex = 2
                Else
                    MessageBox.Show("Versteuerungsszeitraum nicht definiert", "Versteuerungsszeitraum", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                LblVersteuerungsZeitraum.BackColor = DefaultBackColor
            End If
        End If
        ' The grid is for display only; the user cannot edit rows or add them.
        DgvMandant.BorderStyle = BorderStyle.None
        DgvMandant.ReadOnly = True
        DgvMandant.AllowUserToAddRows = False

    End Sub

    ''' <summary>
    ''' Analyse maps the chart number to a combo index, and both combos get the same index. A
    ''' changed index raises the old-chart handler, which itself rewrites CbxSkrNeu; the second
    ''' assignment leaves the new chart equal to the old one afterwards.
    ''' </summary>
    Private Sub AnalyseKontenrahmen(Kontenrahmen As Integer)
        CbxSkrAlt.SelectedIndex = (New Analyse).AnalyseKontenrahmen(Kontenrahmen)
        CbxSkrNeu.SelectedIndex = (New Analyse).AnalyseKontenrahmen(Kontenrahmen)
    End Sub
    ''' <summary>
    ''' Analyse maps an account length to a combo index. Changing these indexes triggers the length
    ''' handlers, and through them GetSkrAlt or GetNeuerSkr.
    ''' </summary>
    Private Sub AnalyseLaengeSachkonten(LaengeSachkonten As Integer)
        CbxSkrAltLaengeSachkonten.SelectedIndex = (New Analyse).AnalyseLaengeSachkonten(LaengeSachkonten)
        CbxSkrNeuLaengeSachkonten.SelectedIndex = (New Analyse).AnalyseLaengeSachkonten(LaengeSachkonten)
    End Sub
    Private Sub AnalyseLaengePersonenkonten(LaengePersonenkonten As Integer)
        CbxSkrAltLaengePersonenkonten.SelectedIndex = (New Analyse).AnalyseLaengePersonenkonten(LaengePersonenkonten)
        ' The new Personenkonten length copies the old combo's index instead of calling Analyse a
        ' second time.
        CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrAltLaengePersonenkonten.SelectedIndex
    End Sub

    ''' <summary>
    ''' Reads the client info from the import path and applies it only when at least one entry
    ''' exists. Any exception inside the block is reported as an outdated client template. Controls
    ''' set before the failure keep their new values.
    ''' </summary>
    Private Sub MandantenInfosEinlesen()
        Dim mandantenAnalyse As New Analyse

        mandantenAnalyse.MandanteninfosEinlesen(tsTxtImportPath.Text)
        If mandantenAnalyse.ListeMandantenInfos.Count > 0 Then
            Try
                ChkMandantNeuNr.Checked = False
                'Mandantennummer
                TxtMandantNummer.Text = mandantenAnalyse.Mandantennummer

                'WjVon
                dtpWjVon.Value = mandantenAnalyse.WjBeginn

                'WjBis
                dtpWjBis.Value = mandantenAnalyse.WjEnde

                'Wirtschaftsjahr
                LblWjMandanteninfoCsv.Text = mandantenAnalyse.WirtschaftsJahr

                'Kontenrahmen alt
                AnalyseKontenrahmen(mandantenAnalyse.SkrAlt)

                'Länge Konten alt Sachkonten
                CbxSkrAltLaengeSachkonten.SelectedIndex = mandantenAnalyse.IndexAltLaengeSachkonten
                LblAltLaengeKonten.BackColor = DefaultBackColor

                'Länge Konten alt Personenkonten
                CbxSkrAltLaengePersonenkonten.SelectedIndex = mandantenAnalyse.IndexAltLaengePersonenkonten

                ' SV
                TxtAltSvSach1.Text = mandantenAnalyse.AltSvSach1.ToString()
                TxtAltSvSach2.Text = mandantenAnalyse.AltSvSach2.ToString()
                TxtAltSvDebitor1.Text = mandantenAnalyse.AltSvDebitor1.ToString()
                TxtAltSvDebitor2.Text = mandantenAnalyse.AltSvDebitor2.ToString()
                TxtAltSvKreditor1.Text = mandantenAnalyse.AltSvKreditor1.ToString()
                TxtAltSvKreditor2.Text = mandantenAnalyse.AltSvKreditor2.ToString()

                'Versteuerungsart
                If String.IsNullOrEmpty(mandantenAnalyse.VersteuerungsArt) Then
                    LblVersteuerungsArt.BackColor = Color.LightYellow
                Else
                    LblVersteuerungsArt.BackColor = DefaultBackColor
                    ' CInt turns the stored text into an index, so "1" selects entry 1. A
                    ' non-numeric value throws and ends in the Catch.
                    CbxVersteuerungsArt.SelectedIndex = CInt(mandantenAnalyse.VersteuerungsArt)
                End If

                'Versteuerungszeitraum
                If String.IsNullOrEmpty(mandantenAnalyse.VersteuerungsZeitraum) Then
                    LblVersteuerungsZeitraum.BackColor = Color.LightYellow
                Else
                    LblVersteuerungsZeitraum.BackColor = DefaultBackColor
                    CbxVersteuerungsZeitraum.SelectedIndex = CInt(mandantenAnalyse.VersteuerungsZeitraum)
                End If

                ' New-chart values are applied only when the file names a new chart. The ranges
                ' are written last, because each combo assignment before them runs GetNeuerSkr,
                ' which rewrites these text boxes.
                If Not String.IsNullOrEmpty(mandantenAnalyse.SkrNeu) Then
                    'Kontenrahmen neu
                    CbxSkrNeu.SelectedIndex = mandantenAnalyse.AnalyseKontenrahmen(CInt(mandantenAnalyse.SkrNeu))

                    ' The Sachkonten handler sets the Personenkonten length equal to the
                    ' Sachkonten length, so the file's Personenkonten index must be assigned after
                    ' it.
                    CbxSkrNeuLaengeSachkonten.SelectedIndex = mandantenAnalyse.IndexNeuLaengeSachkonten
                    CbxSkrNeuLaengePersonenkonten.SelectedIndex = mandantenAnalyse.IndexNeuLaengePersonenkonten

                    TxtVonSach.Text = mandantenAnalyse.NeuSachkontoVon
                    TxtBisSach.Text = mandantenAnalyse.NeuSachkontoBis
                    TxtDiffSach.Text = mandantenAnalyse.NeuSachkontoDifferenz
                    TxtVonDebitor.Text = mandantenAnalyse.NeuDebitorVon
                    TxtBisDebitor.Text = mandantenAnalyse.NeuDebitorBis
                    TxtDiffDebitoren.Text = mandantenAnalyse.NeuDebitorDifferenz
                    TxtVonKreditor.Text = mandantenAnalyse.NeuKreditorVon
                    TxtBisKreditor.Text = mandantenAnalyse.NeuKreditorBis
                    TxtDiffKreditoren.Text = mandantenAnalyse.NeuKreditorDifferenz
                End If
            Catch ex As Exception
                MessageBox.Show("Die Mandantenvorlage ist veraltet. Bitte die alte Vorlage löschen und eine Neue erstellen.", "Hinweis Mandantenvorlage", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Replaces the form-level kontenrahmen with a fresh instance and looks up the selected old
    ''' chart. It loads that chart for the current length indexes, then shows the two SV values for
    ''' each account type. The wait cursor is shown for the whole process.
    ''' </summary>
    Private Sub GetSkrAlt()
        Me.Cursor = Cursors.WaitCursor
        kontenrahmen = New Kontenrahmen

        Dim gefunden As Integer
        ' gefunden starts at 0 and goes into SearchSkr; the result feeds the load call. Val takes
        ' the leading numeric part of the item text and yields 0 when there is none.
        gefunden = kontenrahmen.SearchSkr(gefunden, CStr(CbxSkrAlt.SelectedItem))
        kontenrahmen.Get_Skr_Alt(parameterImport, gefunden, Val(CStr(CbxSkrAlt.SelectedItem)), kontenrahmen, CbxSkrAltLaengeSachkonten.SelectedIndex, CbxSkrAltLaengePersonenkonten.SelectedIndex)
        TxtAltSvSach1.Text = kontenrahmen.AltSvSachkonten1
        TxtAltSvDebitor1.Text = kontenrahmen.AltSvDebitoren
        TxtAltSvKreditor1.Text = kontenrahmen.AltSvKreditoren
        TxtAltSvSach2.Text = kontenrahmen.AltSvSachkonten2
        TxtAltSvDebitor2.Text = kontenrahmen.AltSvDebitoren2
        TxtAltSvKreditor2.Text = kontenrahmen.AltSvKreditoren2

        ' Index 0 counts as "no length chosen", so the chart's default index is used instead. That
        ' assignment re-enters the length handler, which calls GetSkrAlt once more; the index is
        ' then non-zero, so the recursion stops. A default of 0 changes nothing and raises no
        ' event.
        If CbxSkrAltLaengeSachkonten.SelectedIndex = 0 Then
            CbxSkrAltLaengeSachkonten.SelectedIndex = kontenrahmen.SiWertLaengeSachkonten
        End If
        ' The new lengths mirror the old ones. A changed index runs the new-length handlers and so
        ' GetNeuerSkr.
        CbxSkrNeuLaengeSachkonten.SelectedIndex = CbxSkrAltLaengeSachkonten.SelectedIndex
        CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrAltLaengePersonenkonten.SelectedIndex
        ' Reloads dtb_umleitung.csv from the import path and then the skip accounts, so both match
        ' the chart just loaded.
        KrUmleitungEinlesen(tsTxtImportPath.Text, "dtb_umleitung.csv", True)
        SkipkontenEinlesen(False, String.Empty)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' For any chart other than "Frei", this shows the chart tabs, resets the old lengths, mirrors
    ''' the old chart into the new one and loads both. "Frei" hides all chart-dependent controls and
    ''' disables preparation. CbxSkrNeu is first set to 0 and then to the old index, so its handler
    ''' runs even when the new chart already equalled the old one.
    ''' </summary>
    Private Sub CbxSkrAlt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSkrAlt.SelectedIndexChanged
        If CbxSkrAlt.SelectedItem <> "Frei" Then
            CbxSkrNeu.SelectedIndex = 0
            TabControlSKR.Visible = True
            ' The Contains checks keep a tab page from being added twice. The Skipkonten page is
            ' added only when SkipKontenStandard is set.
            If Not TabControlSKR.TabPages.Contains(TabPageSkrDetails) Then
                TabControlSKR.TabPages.Add(TabPageSkrDetails)
            End If
            If Not TabControlSKR.TabPages.Contains(TabPageSkrKrWechsel) Then
                TabControlSKR.TabPages.Add(TabPageSkrKrWechsel)
            End If
            If Not TabControlSKR.TabPages.Contains(TabPageSkrSkipkonten) And SkipKontenStandard Then
                TabControlSKR.TabPages.Add(TabPageSkrSkipkonten)
            End If
            LblAltLaengeKonten.Visible = True
            CbxSkrAltLaengeSachkonten.SelectedIndex = 0
            CbxSkrAltLaengeSachkonten.SelectedIndex = 0
            CbxSkrAltLaengeSachkonten.Visible = True
            CbxSkrAltLaengePersonenkonten.Visible = True
            GrpSkrNeu.Visible = True
            CbxSkrNeu.SelectedIndex = CbxSkrAlt.SelectedIndex
            ' GetSkrAlt must come first, because GetNeuerSkr reads the old length indexes for its
            ' multipliers and for the length check at its end.
            GetSkrAlt()
            GetNeuerSkr()

            ' Aufbereitung index 0 locks the old-chart detail group.
            If CbxAufbereitung.SelectedIndex = 0 Then
                GrpSkrDetailAlt.Enabled = False
            Else
                GrpSkrDetailAlt.Enabled = True
            End If
        ElseIf CbxSkrAlt.SelectedItem = "Frei" Then
            BtnAufbereiten.Enabled = False
            TabControlSKR.TabPages.Remove(TabPageSkrDetails)
            TabControlSKR.TabPages.Remove(TabPageSkrSkipkonten)
            TabControlSKR.TabPages.Remove(TabPageSkrKrWechsel)
            LblAltLaengeKonten.Visible = False
            CbxSkrAltLaengeSachkonten.Visible = False
            CbxSkrAltLaengePersonenkonten.Visible = False
            GrpSkrNeu.Visible = False
            GrpPraefixPerskto.Visible = False
            GrpSkrSkipBereiche.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' When the old chart is at index 0, nothing is recalculated. Otherwise the old chart is
    ''' reloaded and the Personenkonten length is forced to equal the Sachkonten length. Skip
    ''' accounts are re-read unless the provider selection is empty.
    ''' </summary>
    Private Sub CbxSkrAltLaengeSachkonten_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSkrAltLaengeSachkonten.SelectedIndexChanged
        If CbxSkrAlt.SelectedIndex = 0 Then
        Else
            GetSkrAlt()
            CbxSkrAltLaengePersonenkonten.SelectedIndex = CbxSkrAltLaengeSachkonten.SelectedIndex
        End If
        If Not (CbxThirdPartyProvider.SelectedItem = "") Then
            SkipkontenEinlesen(False, String.Empty)
        End If
    End Sub

    Private Sub CbxSkrAltLaengePersonenkonten_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSkrAltLaengePersonenkonten.SelectedIndexChanged
        If CbxSkrAlt.SelectedIndex = 0 Then
        Else
            GetSkrAlt()
        End If
    End Sub


    ''' <summary>
    ''' Loads the new chart into a local Kontenrahmen; the shared kontenrahmen field is left
    ''' untouched. It then computes the Addison value and the multipliers that widen account numbers
    ''' from the old to the new length, and writes ranges, SV and OP accounts.
    ''' </summary>
    Private Sub GetNeuerSkr()
        Me.Cursor = Cursors.WaitCursor
        Dim neuerSkr As New Kontenrahmen

        Dim gefunden As Integer
        gefunden = neuerSkr.SearchSkr(gefunden, CStr(CbxSkrNeu.SelectedItem))
        neuerSkr.Get_Skr_Neu(parameterImport, gefunden, Val(CStr(CbxSkrNeu.SelectedItem)), neuerSkr, CbxSkrNeuLaengeSachkonten.SelectedIndex, CbxSkrNeuLaengePersonenkonten.SelectedIndex)
        ' Get_Addison_SKR is called on the type, not on the neuerSkr instance.
        TxtSkrNeuAddison.Text = Kontenrahmen.Get_Addison_SKR(parameterImport, gefunden, Val(CStr(CbxSkrNeu.SelectedItem)), CbxSkrNeuLaengeSachkonten.SelectedIndex)
        Dim multiplikatorNeuerSkrSachkonten As Long
        multiplikatorNeuerSkrSachkonten = neuerSkr.Get_Multiplikator_Erweiterung_SachKonten(parameterImport, gefunden, Val(CStr(CbxSkrNeu.SelectedItem)), CbxSkrNeuLaengeSachkonten.SelectedIndex, CbxSkrAltLaengeSachkonten.SelectedIndex)

        Dim multiplikatorNeuerSkrPersonenkonten As Long
        multiplikatorNeuerSkrPersonenkonten = neuerSkr.Get_Multiplikator_Erweiterung_PersonenKonten(parameterImport, gefunden, Val(CStr(CbxSkrNeu.SelectedItem)), CbxSkrNeuLaengePersonenkonten.SelectedIndex, CbxSkrAltLaengePersonenkonten.SelectedIndex)

        ' The prefix multiplier replaces the normal Personenkonten multiplier only under three
        ' conditions: the prefix box is checked, its caption is "Ziffer voranstellen", and the new
        ' Personenkonten and Sachkonten length indexes differ.
        If ChkPraefixJN.Checked = True And (CbxSkrNeuLaengePersonenkonten.SelectedIndex - CbxSkrNeuLaengeSachkonten.SelectedIndex) <> 0 And ChkPraefixJN.Text = "Ziffer voranstellen" Then
            multiplikatorNeuerSkrPersonenkonten = neuerSkr.GetMultiplikatorErweiterungPersonenKontenPraefix(parameterImport, gefunden, Val(CStr(CbxSkrNeu.SelectedItem)), CbxSkrNeuLaengePersonenkonten.SelectedIndex, CbxSkrAltLaengePersonenkonten.SelectedIndex)
        End If
        txtMultiplikatorSachkonten.Text = CStr(multiplikatorNeuerSkrSachkonten)
        txtMultiplikatorPersonen.Text = CStr(multiplikatorNeuerSkrPersonenkonten)
        ' Verrechnung
        TxtVerrechnung.Text = neuerSkr.Verrechnungskonto
        'Sachkonten
        TxtVonSach.Text = neuerSkr.SachktoVon
        TxtBisSach.Text = neuerSkr.SachktoBis
        TxtDiffSach.Text = neuerSkr.DifferenzenSachkonto

        'Debitoren
        TxtVonDebitor.Text = neuerSkr.DebitorVon
        TxtBisDebitor.Text = neuerSkr.DebitorBis
        TxtDiffDebitoren.Text = neuerSkr.DifferenzenDebitorenkonto

        'Kreditoren
        TxtVonKreditor.Text = neuerSkr.KreditorVon
        TxtBisKreditor.Text = neuerSkr.KreditorBis
        TxtDiffKreditoren.Text = neuerSkr.DifferenzenKreditorenkonto

        'SV-Konten
        TxtSvSach.Text = neuerSkr.SvSachkonten
        TxtSvDebitor.Text = neuerSkr.SvDebitoren
        TxtSvKreditor.Text = neuerSkr.SvKreditoren
        TxtVerrechnungOpSachkonten.Text = neuerSkr.OpSachkonten
        TxtVerrechnungOpDebitoren.Text = neuerSkr.OpDebitoren
        TxtVerrechnungOpKreditoren.Text = neuerSkr.OpKreditoren

        ' With a Verrechnung account present (non-empty and not "0"), a new Sachkonten length
        ' below the old is raised back. For example, old index 2 and new index 1 give a message,
        ' and the index becomes 2. That assignment runs the new-length handler, which calls
        ' GetNeuerSkr again with the corrected value.
        If Not (String.IsNullOrEmpty(TxtVerrechnung.Text)) And TxtVerrechnung.Text <> "0" Then
            If CbxSkrNeuLaengeSachkonten.SelectedIndex < CbxSkrAltLaengeSachkonten.SelectedIndex Then
                MessageBox.Show("Die Sachkonten dürfen nicht kleiner sein als beim abgebenden SKR.", "Sachkonten neuer SKR", MessageBoxButtons.OK, MessageBoxIcon.Information)
                CbxSkrNeuLaengeSachkonten.SelectedIndex = CbxSkrAltLaengeSachkonten.SelectedIndex
            End If
        End If

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' A new chart different from the old one reloads the redirections without an import path.
    ''' Choosing the same chart resets the group caption and colour and shows ChkMandantNeuNr. After
    ''' that, index 0 hides every new-chart control and disables the actions; any other index shows
    ''' them and copies the old lengths.
    ''' </summary>
    Private Sub CbxSkrNeu_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSkrNeu.SelectedIndexChanged
        If CbxSkrNeu.SelectedIndex > 0 Then
            If CbxSkrNeu.SelectedItem <> CbxSkrAlt.SelectedItem Then
                If CbxSkrNeu.SelectedIndex = 0 Then
                Else
                    KrUmleitungEinlesen(String.Empty, "dtb_umleitung.csv", False)
                End If
            ElseIf CbxSkrNeu.SelectedItem = CbxSkrAlt.SelectedItem Then
                GrpSkrNeu.Text = "Neuer SKR"
                GrpSkrNeu.ForeColor = DefaultForeColor
                ChkMandantNeuNr.Visible = True
            End If
        End If

        Select Case CbxSkrNeu.SelectedIndex
            Case 0
                BtnAufbereiten.Enabled = False
                LblNeuLaengeKonten.Visible = False
                LblMultiplizierenPersonen.Visible = False
                LblMultiplizierenSachkonten.Visible = False
                LblVerrechnung.Visible = False
                LblSkrNeuAddison.Visible = False
                LblOpVerwaltung.Visible = False
                LblVersteuerungsArt.Visible = False
                LblVersteuerungsZeitraum.Visible = False
                LblFreieFelderJN.Visible = False
                TxtSkrNeuAddison.Visible = False
                txtMultiplikatorPersonen.Visible = False
                txtMultiplikatorSachkonten.Visible = False
                TxtVerrechnung.Visible = False
                CbxSkrNeuLaengeSachkonten.Visible = False
                CbxSkrNeuLaengePersonenkonten.Visible = False
                CbxOpVerwaltung.Visible = False
                CbxVersteuerungsArt.Visible = False
                CbxVersteuerungsZeitraum.Visible = False
                CbxFreieFelderJN.Visible = False
                GrpSkrSkipBereiche.Visible = False
                GrpPraefixPerskto.Visible = False
                GrpAktionen.Enabled = False
                GetNeuerSkr()
            Case Else
                BtnAufbereiten.Enabled = True
                LblNeuLaengeKonten.Visible = True
                LblMultiplizierenPersonen.Visible = True
                LblMultiplizierenSachkonten.Visible = True
                LblVerrechnung.Visible = True
                LblSkrNeuAddison.Visible = True
                LblOpVerwaltung.Visible = True
                LblVersteuerungsArt.Visible = True
                LblVersteuerungsZeitraum.Visible = True
                LblFreieFelderJN.Visible = True
                TxtSkrNeuAddison.Visible = True
                TxtVerrechnung.Visible = True
                txtMultiplikatorPersonen.Visible = True
                txtMultiplikatorSachkonten.Visible = True
                CbxSkrNeuLaengeSachkonten.Visible = True
                CbxSkrNeuLaengePersonenkonten.Visible = True
                CbxOpVerwaltung.Visible = True
                CbxVersteuerungsArt.Visible = True
                CbxVersteuerungsZeitraum.Visible = True
                CbxFreieFelderJN.Visible = True
                GrpSkrSkipBereiche.Visible = True
                GrpPraefixPerskto.Visible = True
                ' The prefix group is always shown here but can be edited only when
                ' PraefixStandard is set.
                If PraefixStandard Then
                    GrpPraefixPerskto.Enabled = True
                Else
                    GrpPraefixPerskto.Enabled = False
                End If

                ' Changed indexes already run GetNeuerSkr through their handlers. The explicit
                ' call below also covers the case where both indexes were unchanged and no event
                ' fired.
                CbxSkrNeuLaengeSachkonten.SelectedIndex = CbxSkrAltLaengeSachkonten.SelectedIndex
                CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrAltLaengePersonenkonten.SelectedIndex
                GrpAktionen.Enabled = True

                GetNeuerSkr()
        End Select
    End Sub

    ''' <summary>
    ''' Recalculates for the new Sachkonten length. The Personenkonten length is then set equal to
    ''' it, but never below the old Personenkonten length: new Sachkonten index 1 with old
    ''' Personenkonten index 2 ends at 2. Every index change here raises the Personenkonten handler
    ''' and another GetNeuerSkr.
    ''' </summary>
    Private Sub CbxSkrNeuLaengeSachkonten_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSkrNeuLaengeSachkonten.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        GetNeuerSkr()

        ' Because of the AndAlso clause, the redirections are reloaded only when the new chart
        ' index differs from the old one.
        If ((CbxSkrNeuLaengePersonenkonten.SelectedIndex - CbxSkrNeuLaengeSachkonten.SelectedIndex) <> 0 Or Not (CbxSkrNeu.SelectedIndex = CbxSkrAlt.SelectedIndex)) AndAlso CbxSkrNeu.SelectedIndex <> CbxSkrAlt.SelectedIndex Then
            KrUmleitungEinlesen(String.Empty, "dtb_umleitung.csv", False)
        End If
        CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrNeuLaengeSachkonten.SelectedIndex

        If CbxSkrNeuLaengePersonenkonten.SelectedIndex < CbxSkrAltLaengePersonenkonten.SelectedIndex Then
            CbxSkrNeuLaengePersonenkonten.SelectedIndex = CbxSkrAltLaengePersonenkonten.SelectedIndex
        End If
        'Praefix neue Länge Personenkonten
        AnalysePraefix()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Only recalculates the new chart for the changed Personenkonten length; no other control is
    ''' adjusted.
    ''' </summary>
    Private Sub CbxSkrNeuLaengePersonenkonten_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxSkrNeuLaengePersonenkonten.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        GetNeuerSkr()
        Me.Cursor = Cursors.Default
    End Sub

End Class
