' Writes each checked export category for the current client as a text file into a folder chosen
' per client and per fiscal year, and keeps the form's checkboxes and group boxes in step with
' which main areas are selected. Exportsteuerung first resolves the target folder from the path
' table in parameterImport. For each checked box it then builds a file name from the client
' number, a fixed label, the optional shared timestamp Zeit and FileExtension, and writes the
' matching line list from adExportAuslesen with encoding Enc. The two settled open-item exports go
' through helpers that put the opkopf header row first and reuse PathExport, Zeit and
' MandantenNummerExport, which Exportsteuerung sets before calling them. The CheckedChanged
' handlers lock or unlock controls depending on Abrufart and preset sub-checkboxes from the Lizenz
' flags in parameterImport.
Imports System.IO
Imports System.Environment
Imports DesktopTools.WinFormHelper
Imports TelroVo.Toolbox.DesktopTools.AdExport
Imports TelroVo.Toolbox.DesktopTools.Parameter

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Runs one export pass on the UI thread: it sets the shared fields the file names depend on,
    ''' picks PathExport, then writes one file per checked category in a fixed order and reports any
    ''' failure in a message box.
    ''' </summary>
    Private Sub Exportsteuerung()
        TsLabel3.Text = ("Speichern")
        ' DoEvents lets the status label repaint before the synchronous file writes block the
        ' message loop.
        Application.DoEvents()

        ' Computed once per pass so every file of one run carries the same stamp; the pattern has
        ' no colons or spaces, so it can go straight into a Windows file name.
        Zeit = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") 'sonst Unterstriche "_"

        ' The client number comes from the label text; every file name starts with it, and it is
        ' the key compared against column 0 of the path table.
        MandantenNummerExport = LblMandantNr.Text
        Dim sFile As String

        Dim dt = parameterImport.DtlPfade
        ' With no configured paths, the folder is the standard export path plus the fiscal-year
        ' label text as a subfolder.
        If parameterImport.DtlPfade.Rows.Count = 0 Then
            PathExport = Path.Combine(PathExportStandard, LblWj.Text)
        Else
            ' Each non-matching row resets PathExport to the first row's folder, so the first row
            ' acts as the fallback; a match takes column 1 of that row and stops. Example: rows
            ' ("100", A) and ("200", B) with client "200" give A and then B, then exit; client
            ' "300" ends with A.
            For i As Integer = 0 To dt.Rows.Count - 1
                If MandantenNummerExport = dt.Rows(i)(0) Then
                    PathExport = Path.Combine(CStr(dt.Rows(i)(1)), LblWj.Text)
                    Exit For
                Else
                    PathExport = Path.Combine(CStr(dt.Rows(0)(1)), LblWj.Text)
                End If
            Next
        End If
        ' One Try covers directory creation and all writes: the first failure skips every later
        ' category, files already written stay on disk, and the status label is still cleared
        ' afterwards.
        Try
            'Directory anlegen falls nicht vorhanden
            If Not Directory.Exists(PathExport) Then
                ' CreateDirectory also creates any missing parent folders, so a new fiscal-year
                ' subfolder needs no extra step.
                Directory.CreateDirectory(PathExport)
            End If

            If ChkBoxMandantenStammDaten.Checked = True Then
                ' Turns each client master entry into its output line via AusgebenMandant,
                ' collects the lines in ListeMandantenstamm2 and writes that list.
                For Each item In adExportAuslesen.ListeMandantenstamm
                    ListeMandantenstamm2.Add(item.AusgebenMandant)
                Next
                ' A TimeStampSpeichern value of "1" appends "_" and Zeit, so each run gets new
                ' files; any other value gives a fixed name such as client "12345" →
                ' "12345_Stamm_Mandant" & FileExtension, which the next run overwrites.
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Mandant_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Mandant" & FileExtension
                End If
                ' WriteAllLines creates or replaces the file and writes each array element as one
                ' line in encoding Enc.
                File.WriteAllLines(Path.Combine(PathExport, sFile), ListeMandantenstamm2.ToArray, Enc)
            End If

            If ChkBoxSachkonten.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Sachkonten_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Sachkonten" & FileExtension
                End If
                ' Unlike the client master, this list and the later ones already hold finished
                ' text lines and are written as they are.
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeSachkonten.ToArray, Enc)
            End If

            If ChkBoxUnterkonten.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Unterkonten_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Unterkonten" & FileExtension
                End If
                ' Same naming rule as above; only the label part of the name differs per category.
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeUnterkonten.ToArray, Enc)
            End If

            If ChkBoxDebitoren.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Debitoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Debitoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeDebitoren.ToArray, Enc)
            End If

            If ChkBoxKreditoren.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Kreditoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Kreditoren" & FileExtension
                End If
                ' Master-data categories share the "_Stamm_" label prefix, and the account-sheet
                ' categories that follow use "_Kontenblaetter_".
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeKreditoren.ToArray, Enc)
            End If

            If ChkBoxKontenblaetterSach.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Kontenblaetter_Sachkonten_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Kontenblaetter_Sachkonten" & FileExtension
                End If
                ' Account sheets per account group are written to separate files, each from its
                ' own list in adExportAuslesen.
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeKontenblattSachkonten.ToArray, Enc)
            End If

            If ChkBoxKontenblaetterDebitoren.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Kontenblaetter_Debitoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Kontenblaetter_Debitoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeKontenblattDebitoren.ToArray, Enc)
            End If

            If ChkBoxKontenblaetterKreditoren.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Kontenblaetter_Kreditoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Kontenblaetter_Kreditoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeKontenblattKreditoren.ToArray, Enc)
            End If

            'Belege manuell View -> nur Einzeln Abrufbar
            'Belege manuell BewegungView_ -> nur Einzeln Abrufbar

            If ChkBoxSaldenlistenSach.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Saldenliste_Sachkonten_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Saldenliste_Sachkonten" & FileExtension
                End If
                ' Balance lists follow the same pattern under the "_Saldenliste_" label, one file
                ' per account group.
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeSaldenSachkonten.ToArray, Enc)
            End If

            If ChkBoxSaldenlistenDeb.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Saldenliste_Debitoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Saldenliste_Debitoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeSaldenDebitoren.ToArray, Enc)
            End If

            If ChkBoxSaldenlistenKred.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Saldenliste_Kreditoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Saldenliste_Kreditoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeSaldenKreditoren.ToArray, Enc)
            End If


            ' A single checkbox drives two files, one for debtor open items and one for creditor
            ' open items, both with the "_Op_" label.
            If ChkBoxOP.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Op_Debitoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Op_Debitoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeOpDebitoren.ToArray, Enc)

                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Op_Kreditoren_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Op_Kreditoren" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeOpKreditoren.ToArray, Enc)
            End If

            If ChkBoxAusgezifferteOp.Checked = True Then
                ' Settled items are not stored as finished lines; each helper builds its list with
                ' a header row first, and any write error it raises lands in the Catch below.
                ExportausgeglichenDebitorenOP()
                ExportausgeglichenKreditorenOP()
            End If


            If ChkBoxPersStamm.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Personal_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Personal" & FileExtension
                End If
                ' Personnel, cost-centre and cost-unit master data follow the same naming and
                ' write pattern as the other master files.
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListePersonalstamm.ToArray, Enc)
            End If

            If ChkBoxKost1Stamm.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Kostenstellen_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Kostenstellen" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeKostenstellen.ToArray, Enc)
            End If

            If ChkBoxKost2Stamm.Checked = True Then
                If parameterImport.TimeStampSpeichern = "1" Then
                    sFile = MandantenNummerExport & "_Stamm_Kostentraeger_" & Zeit & FileExtension
                Else
                    sFile = MandantenNummerExport & "_Stamm_Kostentraeger" & FileExtension
                End If
                File.WriteAllLines(Path.Combine(PathExport, sFile), adExportAuslesen.ListeKostentraeger.ToArray, Enc)
            End If

        Catch ex As Exception
            ' The message shows the folder that was tried and the exception text, so a path-table
            ' or permission problem can be told apart from other failures.
            MessageBox.Show("Speichern im ausgewählten Verzeichnis nicht möglich" & NewLine & NewLine & PathExport & NewLine & NewLine & ex.Message, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Clears the status text whether the pass finished or stopped in the Catch.
        TsLabel3.Text = ("")
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Builds the settled debtor open-item file: header line, then one line per entry of
    ''' ListeAusgleichOpDebitoren, written to PathExport under the current naming rule.
    ''' </summary>
    Private Sub ExportausgeglichenDebitorenOP()
        Dim sFile As String
        Dim ExporteingabeausgeglichenDebitorenOP As New List(Of String)
        ' auszugebenderString
        Dim opkopfstring As String = ""
        ' The header goes in first so it becomes the first line of the file, ahead of all data
        ' rows.
        opkopfstring = opkopf()
        ExporteingabeausgeglichenDebitorenOP.Add(opkopfstring)
        For Each ItemOp In adExportAuslesen.ListeAusgleichOpDebitoren
            'Call Funktion Abrufstring von Klasse Buchungen mit Übergabe Delimiter&"-"&Breite&Zeichnen
            ExporteingabeausgeglichenDebitorenOP.Add(ItemOp.abrufstring(Delimiter, parameterImport))
        Next
        ' The status text is only updated after the whole list has been built, just before the
        ' write.
        TsLabel3.Text = ("Speichern ausgez. OP")
        Application.DoEvents()
        If parameterImport.TimeStampSpeichern = "1" Then
            sFile = MandantenNummerExport & "_Op_Debitoren_Ausgeglichene_" & Zeit & FileExtension
        Else
            sFile = MandantenNummerExport & "_Op_Debitoren_Ausgeglichene" & FileExtension
        End If
        ' No Try here: a failed write propagates to the caller.
        File.WriteAllLines(Path.Combine(PathExport, sFile), ExporteingabeausgeglichenDebitorenOP.ToArray, Enc)
        TsLabel3.Text = ("")
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Returns the header row for both settled open-item files: 42 column names, each followed by
    ''' Delimiter, so the line ends with a trailing delimiter. The names are fixed text; the data
    ''' rows come separately from abrufstring.
    ''' </summary>
    Private Function opkopf() As String
        Dim kopf As String
        kopf = "Mandantennummer" & Delimiter _
                    & "Konto" & Delimiter _
                    & "Kurzbezeichnung" & Delimiter _
                    & "Belegdatum" & Delimiter _
                    & "Belegnummer 1" & Delimiter _
                    & "Belegnummer 2" & Delimiter _
                    & "Nettofälligkeitsdatum" & Delimiter _
                    & "Gegenkonto" & Delimiter _
                    & "Betrag" & Delimiter _
                    & "Buchungstext" & Delimiter _
                    & "Kost1" & Delimiter _
                    & "Kost2" & Delimiter _
                    & "höchste Mahnstufe" & Delimiter _
                    & "Mahndatum Stufe 1" & Delimiter _
                    & "Mahndatum Stufe 2" & Delimiter _
                    & "Mahndatum Stufe 3" & Delimiter _
                    & "Mahnstatus" & Delimiter _
                    & "Mahnsperre" & Delimiter _
                    & "Steuerart" & Delimiter _
                    & "Steuerprozent" & Delimiter _
                    & "Währungs-ID" & Delimiter _
                    & "Währungskurs" & Delimiter _
                    & "Zahlstatus" & Delimiter _
                    & "Zahlungsart" & Delimiter _
                    & "OP-Vermerk" & Delimiter _
                    & "BUCH-ID" & Delimiter _
                    & "FF 01" & Delimiter _
                    & "FF 02" & Delimiter _
                    & "FF 03" & Delimiter _
                    & "FF 04" & Delimiter _
                    & "FF 05" & Delimiter _
                    & "FF 06" & Delimiter _
                    & "FF 07" & Delimiter _
                    & "FF 08" & Delimiter _
                    & "FF 09" & Delimiter _
                    & "FF 10" & Delimiter _
                    & "FF 11" & Delimiter _
                    & "FF 12" & Delimiter _
                    & "FF 13" & Delimiter _
                    & "FF 14" & Delimiter _
                    & "FF 15" & Delimiter _
                    & "Ausgleichdatum" & Delimiter
        ' The same string serves the debtor and the creditor file, so both files share one column
        ' layout.
        Return kopf
    End Function

    ''' <summary>
    ''' Mirrors the debtor helper for ListeAusgleichOpKreditoren, with the same header and
    ''' "_Op_Kreditoren_Ausgeglichene" in the file name.
    ''' </summary>
    Private Sub ExportausgeglichenKreditorenOP()
        Dim sFile As String
        Dim ExporteingabeausgeglichenKreditorenOP As New List(Of String)
        ' auszugebenderString
        Dim opkopfstring As String = ""
        opkopfstring = opkopf()
        ExporteingabeausgeglichenKreditorenOP.Add(opkopfstring)
        For Each ItemOp In adExportAuslesen.ListeAusgleichOpKreditoren
            'Call Funktion Abrufstring von Klasse Buchungen mit Übergabe Delimiter&"-"&Breite&Zeichnen
            ExporteingabeausgeglichenKreditorenOP.Add(ItemOp.abrufstring(Delimiter, parameterImport))
        Next
        TsLabel3.Text = ("Speichern ausgez. OP")
        Application.DoEvents()
        If parameterImport.TimeStampSpeichern = "1" Then
            sFile = MandantenNummerExport & "_Op_Kreditoren_Ausgeglichene_" & Zeit & FileExtension
        Else
            sFile = MandantenNummerExport & "_Op_Kreditoren_Ausgeglichene" & FileExtension
        End If
        ' Like the debtor variant, write errors are not caught here and surface in the caller's
        ' Catch.
        File.WriteAllLines(Path.Combine(PathExport, sFile), ExporteingabeausgeglichenKreditorenOP.ToArray, Enc)
        TsLabel3.Text = ("")
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Reacts to the financial-accounting main box: it first updates the controls shared by all
    ''' main areas, then enables or clears the financial-accounting sub-options.
    ''' </summary>
    Private Sub ChkBoxFibu_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxFibu.CheckedChanged
        ' If any of the six main boxes is checked, the client selection is locked. Abrufart 0
        ' enables actions, formats and programs; 1 disables them; any other value leaves them
        ' unchanged.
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

        ' In Abrufart 1 the sub-groups stay disabled even though their boxes are still preset
        ' below, so the user sees the selection but cannot change it.
        If ChkBoxFibu.Checked = True Then
            If Abrufart = 0 Then
                GroupBoxFinanzbuchhaltung.Enabled = True
                GroupBoxVerdichtungExpand.Enabled = True
                GroupBoxSemikolon.Enabled = True
                GroupBoxSkipkonten.Enabled = True
            ElseIf Abrufart = 1 Then
                GroupBoxFinanzbuchhaltung.Enabled = False
                GroupBoxVerdichtungExpand.Enabled = False
                GroupBoxSemikolon.Enabled = False
                GroupBoxSkipkonten.Enabled = False
            End If
            ' Each license flag presets one box: 0 unchecks it, 1 checks it, and any other value
            ' leaves the box as it was. Setting Checked raises that box's own CheckedChanged
            ' event.
            If parameterImport.LizenzSachkontenstamm = 0 Then
                ChkBoxSachkonten.Checked = False
            ElseIf parameterImport.LizenzSachkontenstamm = 1 Then
                ChkBoxSachkonten.Checked = True
            End If
            If parameterImport.LizenzUnterkontenstamm = 0 Then
                ChkBoxUnterkonten.Checked = False
            ElseIf parameterImport.LizenzUnterkontenstamm = 1 Then
                ChkBoxUnterkonten.Checked = True
            End If
            If parameterImport.LizenzDebitorenstamm = 0 Then
                ChkBoxDebitoren.Checked = False
            ElseIf parameterImport.LizenzDebitorenstamm = 1 Then
                ChkBoxDebitoren.Checked = True
            End If
            If parameterImport.LizenzKreditorenstamm = 0 Then
                ChkBoxKreditoren.Checked = False
            ElseIf parameterImport.LizenzKreditorenstamm = 1 Then
                ChkBoxKreditoren.Checked = True
            End If
            If parameterImport.LizenzKontenSachkonten = 0 Then
                ChkBoxKontenblaetterSach.Checked = False
            ElseIf parameterImport.LizenzKontenSachkonten = 1 Then
                ChkBoxKontenblaetterSach.Checked = True
            End If
            If parameterImport.LizenzKontenDebitoren = 0 Then
                ChkBoxKontenblaetterDebitoren.Checked = False
            ElseIf parameterImport.LizenzKontenDebitoren = 1 Then
                ChkBoxKontenblaetterDebitoren.Checked = True
            End If
            If parameterImport.LizenzKontenKreditoren = 0 Then
                ChkBoxKontenblaetterKreditoren.Checked = False
            ElseIf parameterImport.LizenzKontenKreditoren = 1 Then
                ChkBoxKontenblaetterKreditoren.Checked = True
            End If
            If parameterImport.LizenzBelegeManuell = 0 Then
                ChkBelegeSBA.Checked = False
            ElseIf parameterImport.LizenzBelegeManuell = 1 Then
                ChkBelegeSBA.Checked = True
            End If
            If parameterImport.LizenzSaldenlisteSachkonten = 0 Then
                ChkBoxSaldenlistenSach.Checked = False
            ElseIf parameterImport.LizenzSaldenlisteSachkonten = 1 Then
                ChkBoxSaldenlistenSach.Checked = True
            End If
            If parameterImport.LizenzSaldenlisteDebitoren = 0 Then
                ChkBoxSaldenlistenDeb.Checked = False
            ElseIf parameterImport.LizenzSaldenlisteDebitoren = 1 Then
                ChkBoxSaldenlistenDeb.Checked = True
            End If
            If parameterImport.LizenzSaldenlisteKreditoren = 0 Then
                ChkBoxSaldenlistenKred.Checked = False
            ElseIf parameterImport.LizenzSaldenlisteKreditoren = 1 Then
                ChkBoxSaldenlistenKred.Checked = True
            End If
            If parameterImport.LizenzOffenePosten = 0 Then
                ChkBoxOP.Checked = False
            ElseIf parameterImport.LizenzOffenePosten = 1 Then
                ChkBoxOP.Checked = True
            End If
            If parameterImport.LizenzAusgeziffertePosten = 0 Then
                ChkBoxAusgezifferteOp.Checked = False
            ElseIf parameterImport.LizenzAusgeziffertePosten = 1 Then
                ChkBoxAusgezifferteOp.Checked = False
            End If



            If parameterImport.LizenzBelegeManuell = 0 Then
                ChkBelegeSBA.Checked = False
            ElseIf parameterImport.LizenzBelegeManuell = 1 Then
                ChkBelegeSBA.Checked = True
            End If


            ' Abrufart 0 always picks the first fiscal-year entry. Abrufart 1 picks index N for
            ' the first AutomatikWjN flag equal to 1, tested from 0 to 9; if none is 1, the
            ' selection is left unchanged. Both modes set period "14".
            If Abrufart = 0 Then
                CmbWj.SelectedIndex = 0
                CbxPeriode.Text = "14"
            ElseIf Abrufart = 1 Then
                ' From here to the end of the handler, errors are skipped. An index beyond CmbWj's
                ' item count therefore does not stop the period from being set.
                On Error Resume Next
                If parameterImport.AutomatikWj0 = 1 Then
                    CmbWj.SelectedIndex = 0
                ElseIf parameterImport.AutomatikWj1 = 1 Then
                    CmbWj.SelectedIndex = 1
                ElseIf parameterImport.AutomatikWj2 = 1 Then
                    CmbWj.SelectedIndex = 2
                ElseIf parameterImport.AutomatikWj3 = 1 Then
                    CmbWj.SelectedIndex = 3
                ElseIf parameterImport.AutomatikWj4 = 1 Then
                    CmbWj.SelectedIndex = 4
                ElseIf parameterImport.AutomatikWj5 = 1 Then
                    CmbWj.SelectedIndex = 5
                ElseIf parameterImport.AutomatikWj6 = 1 Then
                    CmbWj.SelectedIndex = 6
                ElseIf parameterImport.AutomatikWj7 = 1 Then
                    CmbWj.SelectedIndex = 7
                ElseIf parameterImport.AutomatikWj8 = 1 Then
                    CmbWj.SelectedIndex = 8
                ElseIf parameterImport.AutomatikWj9 = 1 Then
                    CmbWj.SelectedIndex = 9
                End If

                CbxPeriode.Text = "14"
            End If
        ElseIf ChkBoxFibu.Checked = False Then
            GroupBoxFinanzbuchhaltung.Enabled = False
            GroupBoxVerdichtungExpand.Enabled = False
            GroupBoxSemikolon.Enabled = False
            GroupBoxSkipkonten.Enabled = False
            ChkBoxSachkonten.Checked = False
            ChkBoxUnterkonten.Checked = False
            ChkBoxDebitoren.Checked = False
            ChkBoxKreditoren.Checked = False
            ChkBoxKontenblaetterSach.Checked = False
            ChkBoxKontenblaetterDebitoren.Checked = False
            ChkBoxKontenblaetterKreditoren.Checked = False
            ChkBelegeSBA.Checked = False
            ChkBoxBuchungen.Checked = False
            ChkBoxSaldenlistenSach.Checked = False
            ChkBoxOP.Checked = False
            ChkBoxAusgezifferteOp.Checked = False
            ChkBoxSaldenlistenSach.Checked = False
            ChkBoxSaldenlistenDeb.Checked = False
            ChkBoxSaldenlistenKred.Checked = False
            ChkBoxOP.Checked = False
            CmbWj.Text = Nothing
            CbxPeriode.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The shared block at the top is the same as in the other main-box handlers, so the overall
    ''' lock state always reflects all six boxes, whichever one changed.
    ''' </summary>
    Private Sub ChkBoxKost_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxKost.CheckedChanged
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

        ' GroupBoxKost is editable only in Abrufart 0; in Abrufart 1 the boxes are preset but
        ' locked.
        If ChkBoxKost.Checked = True Then
            If Abrufart = 0 Then
                GroupBoxKost.Enabled = True
            ElseIf Abrufart = 1 Then
                GroupBoxKost.Enabled = False
            End If

            ' The four cost-accounting boxes follow the license flags with the same 0 or 1 rule;
            ' other flag values keep the current state.
            If parameterImport.LizenzKost1Stamm = 0 Then
                ChkBoxKost1Stamm.Checked = False
            ElseIf parameterImport.LizenzKost1Stamm = 1 Then
                ChkBoxKost1Stamm.Checked = True
            End If
            If parameterImport.LizenzKost2Stamm = 0 Then
                ChkBoxKost2Stamm.Checked = False
            ElseIf parameterImport.LizenzKost2Stamm = 1 Then
                ChkBoxKost2Stamm.Checked = True
            End If
            If parameterImport.LizenzKost1Bewegungen = 0 Then
                ChkBoxKost1Bewegungen.Checked = False
            ElseIf parameterImport.LizenzKost1Bewegungen = 1 Then
                ChkBoxKost1Bewegungen.Checked = True
            End If
            If parameterImport.LizenzKost2Bewegungen = 0 Then
                ChkBoxKost2Bewegungen.Checked = False
            ElseIf parameterImport.LizenzKost2Bewegungen = 1 Then
                ChkBoxKost2Bewegungen.Checked = True
            End If



        ElseIf ChkBoxKost.Checked = False Then
            ' Unchecking the cost main box disables its group and clears all four sub-boxes, so
            ' none of them can still drive an export.
            GroupBoxKost.Enabled = False
            ChkBoxKost1Stamm.Checked = False
            ChkBoxKost2Stamm.Checked = False
            ChkBoxKost1Bewegungen.Checked = False
            ChkBoxKost2Bewegungen.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Same shared-control block as the other main-box handlers, followed by the payroll group.
    ''' </summary>
    Private Sub ChkBoxLohn_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxLohn.CheckedChanged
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

        If ChkBoxLohn.Checked = True Then
            If Abrufart = 0 Then
                ' In Abrufart 1 the payroll group stays disabled while its boxes are preset from
                ' the licenses.
                GroupBoxLohn.Enabled = True
            ElseIf Abrufart = 1 Then
                GroupBoxLohn.Enabled = False
            End If

            ' Personnel master and payroll accounts are preset from their license flags: 0
            ' unchecks, 1 checks, anything else leaves the box unchanged.
            If parameterImport.LizenzPersonalstamm = 0 Then
                ChkBoxPersStamm.Checked = False
            ElseIf parameterImport.LizenzPersonalstamm = 1 Then
                ChkBoxPersStamm.Checked = True
            End If
            If parameterImport.LizenzLohnkonten = 0 Then
                ChkBoxLohnKonten.Checked = False
            ElseIf parameterImport.LizenzLohnkonten = 1 Then
                ChkBoxLohnKonten.Checked = True
            End If

        ElseIf ChkBoxLohn.Checked = False Then
            ' Unchecking payroll disables its group and clears both sub-boxes, so the personnel
            ' master file is no longer written by Exportsteuerung.
            GroupBoxLohn.Enabled = False
            ChkBoxPersStamm.Checked = False
            ChkBoxLohnKonten.Checked = False
        End If
    End Sub
End Class
