' Writes two kinds of files into the folder PathLizenz from the current state of the form: the
' account chart shown in DgvSkr as semicolon-separated text, and the settings from checkboxes,
' option buttons, combo boxes and text boxes as one value per line. Both routines choose their
' targets from ChkVerschluesseltJa and ChkVerschluesseltNein. The first writes DateiSKR or
' DateiEinstellungen, the second writes ExportdateiSKR_FREI or ExportdateiEinstellungenFREI, and
' with both ticked both files are written. Before writing, each routine asks the user whether to
' go on when DateiSKR or DateiEinstellungen exists and is read-only. ExportEinstellungen first
' copies every control into its setting variable and only then writes, so the file holds the
' form's state at the moment of the call.
Option Strict On
Option Explicit On
Imports System.Security.Permissions
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports System.Security
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "... Export SKR"
    ' Export der SKR
    Private Sub ExportSKR()
        ' Nothing is exported unless the file DateiAdmin exists in PathLizenz; without it the
        ' method returns silently, with no message.
        If System.IO.File.Exists(System.IO.Path.Combine(PathLizenz, DateiAdmin)) Then
            ' The prompt appears only when DateiSKR already exists and is read-only; a missing or
            ' writable file goes straight to the Else branch. Only DateiSKR is checked here, never
            ' ExportdateiSKR_FREI.
            If System.IO.File.Exists(System.IO.Path.Combine(PathLizenz, DateiSKR)) AndAlso My.Computer.FileSystem.GetFileInfo(System.IO.Path.Combine(PathLizenz, DateiSKR)).IsReadOnly Then
                Dim result As DialogResult
                result = MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis skr.ini", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                ' Answering No writes nothing at all, not even ExportdateiSKR_FREI, although that
                ' file was never checked.
                If result = DialogResult.Yes Then
                    ' Setting the attributes to Normal removes the read-only flag, without which
                    ' opening the file for writing would throw.
                    System.IO.File.SetAttributes(System.IO.Path.Combine(PathLizenz, DateiSKR), FileAttributes.Normal)

                    Dim del As String = ";"
                    ' Columns and row.Cells are both taken in index order, so each header text
                    ' lines up with the cell at the same position in every row.
                    Dim header As String() = DgvSkr.Columns.Cast(Of DataGridViewColumn)().Select(Function(column) column.HeaderText).ToArray()
                    Dim rows As IEnumerable(Of String()) = DgvSkr.Rows.Cast(Of DataGridViewRow)() _
                        .Where(Function(row) Not row.IsNewRow) _
                        .Select(Function(row) Array.ConvertAll(Of DataGridViewCell, String)(row.Cells.Cast(Of DataGridViewCell)().ToArray(), Function(c) If(c.Value IsNot Nothing, c.Value.ToString(), "")))

                    ' This file receives the same plain header and rows as the block below; only
                    ' the target name differs. Passing False for append truncates and replaces an
                    ' existing file.
                    If ChkVerschluesseltJa.Checked Then
                        Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, DateiSKR), False, System.Text.Encoding.Default)
                            sw.WriteLine(String.Join(del, header))
                            For Each row As String() In rows
                                sw.WriteLine(String.Join(del, row))
                            Next
                        End Using
                    End If
                    ' This is tested independently of the block above, so with both boxes ticked
                    ' the grid is written to both files.
                    If ChkVerschluesseltNein.Checked Then
                        Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, ExportdateiSKR_FREI), False, System.Text.Encoding.Default)
                            sw.WriteLine(String.Join(del, header))
                            For Each row As String() In rows
                                sw.WriteLine(String.Join(del, row))
                            Next
                        End Using
                    End If
                ElseIf result = DialogResult.No Then
                End If
            Else
                ' Uses the same header and row extraction as the read-only branch; this branch
                ' runs when DateiSKR is missing or writable.
                Dim del As String = ";"
                Dim header As String() = DgvSkr.Columns.Cast(Of DataGridViewColumn)().Select(Function(column) column.HeaderText).ToArray()
                Dim rows As IEnumerable(Of String()) = DgvSkr.Rows.Cast(Of DataGridViewRow)() _
                    .Where(Function(row) Not row.IsNewRow) _
                    .Select(Function(row) Array.ConvertAll(Of DataGridViewCell, String)(row.Cells.Cast(Of DataGridViewCell)().ToArray(), Function(c) If(c.Value IsNot Nothing, c.Value.ToString(), "")))

                ' Any exception from opening or writing is shown to the user as its message and is
                ' not passed on; a failure on the first file also skips the second.
                Try
                    If ChkVerschluesseltJa.Checked Then
                        Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, DateiSKR), False, System.Text.Encoding.Default)
                            sw.WriteLine(String.Join(del, header))
                            For Each row As String() In rows
                                sw.WriteLine(String.Join(del, row))
                            Next
                        End Using
                    End If

                    If ChkVerschluesseltNein.Checked Then
                        ' With an empty grid the file still receives the header line alone.
                        Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, ExportdateiSKR_FREI), False, System.Text.Encoding.Default)
                            sw.WriteLine(String.Join(del, header))
                            For Each row As String() In rows
                                sw.WriteLine(String.Join(del, row))
                            Next
                        End Using

                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try

            End If
        End If

    End Sub
#End Region

#Region "... Export Einstellungen"
    ' Export der Einstellungen-Datei
    Private Sub ExportEinstellungen()
        ' Unlike ExportSKR there is no DateiAdmin check here. The only early exit is the user
        ' answering No while DateiEinstellungen is read-only; ExportdateiEinstellungenFREI is not
        ' checked.
        If System.IO.File.Exists(System.IO.Path.Combine(PathLizenz, DateiEinstellungen)) AndAlso My.Computer.FileSystem.GetFileInfo(System.IO.Path.Combine(PathLizenz, DateiEinstellungen)).IsReadOnly Then
            Dim result As DialogResult
            result = MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiEinstellungen", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            ' Yes clears the read-only flag so the writer further down can replace the file.
            If result = DialogResult.Yes Then
                System.IO.File.SetAttributes(System.IO.Path.Combine(PathLizenz, DateiEinstellungen), FileAttributes.Normal)
            ElseIf result = DialogResult.No Then
                Exit Sub
            End If
        End If

        ' Each control state becomes the string "1" when checked or "0" when not, the form used by
        ' both file variants. For example, a ticked ChkVerschluesseltJa gives VerschluesseltJa =
        ' "1". The ElseIf covers the only other case, so every variable is always assigned.
        If ChkVerschluesseltJa.Checked = True Then
            VerschluesseltJa = CStr(1)
        ElseIf ChkVerschluesseltJa.Checked = False Then
            VerschluesseltJa = CStr(0)
        End If
        If ChkVerschluesseltNein.Checked = True Then
            VerschluesseltNein = CStr(1)
        ElseIf ChkVerschluesseltNein.Checked = False Then
            VerschluesseltNein = CStr(0)
        End If
        ' Both buttons of a pair are stored, each as its own flag. With OptAutoSpeichernJa
        ' selected, for example, the file gets "1" for AutoSpeichernJa and, if
        ' OptAutoSpeichernNein is clear, "0" for AutoSpeichernNein.
        If OptAutoSpeichernJa.Checked = True Then
            AutoSpeichernJa = CStr(1)
        ElseIf OptAutoSpeichernJa.Checked = False Then
            AutoSpeichernJa = CStr(0)
        End If
        If OptAutoSpeichernNein.Checked = True Then
            AutoSpeichernNein = CStr(1)
        ElseIf OptAutoSpeichernNein.Checked = False Then
            AutoSpeichernNein = CStr(0)
        End If

        If ChkAusgabeAddison.Checked = True Then
            ExportFormatAddison = CStr(1)
        ElseIf ChkAusgabeAddison.Checked = False Then
            ExportFormatAddison = CStr(0)
        End If
        If ChkAusgabeAkte.Checked = True Then
            ExportFormatAkte = CStr(1)
        ElseIf ChkAusgabeAkte.Checked = False Then
            ExportFormatAkte = CStr(0)
        End If
        If ChkAusgabeCsv.Checked = True Then
            ExportFormatCsv = CStr(1)
        ElseIf ChkAusgabeCsv.Checked = False Then
            ExportFormatCsv = CStr(0)
        End If
        If ChkAusgabeTxt.Checked = True Then
            ExportFormatTxt = CStr(1)
        ElseIf ChkAusgabeTxt.Checked = False Then
            ExportFormatTxt = CStr(0)
        End If
        If ChkAusgabeHannibal.Checked = True Then
            ExportFormatHannibal = CStr(1)
        ElseIf ChkAusgabeHannibal.Checked = False Then
            ExportFormatHannibal = CStr(0)
        End If

        ' The three document storage options give three separate flags, each "1" only when its own
        ' button is checked.
        If OptDokDocuware.Checked = True Then
            DokDocuware = CStr(1)
        ElseIf OptDokDocuware.Checked = False Then
            DokDocuware = CStr(0)
        End If
        If OptDokFilesystem.Checked = True Then
            DokFilesystem = CStr(1)
        ElseIf OptDokFilesystem.Checked = False Then
            DokFilesystem = CStr(0)
        End If
        If OptDokSBA.Checked = True Then
            DokSBA = CStr(1)
        ElseIf OptDokSBA.Checked = False Then
            DokSBA = CStr(0)
        End If

        ' Automatic and manual booking are likewise kept as two flags rather than one value.
        If OptBuchenAuto.Checked = True Then
            BuchenAutomatisch = CStr(1)
        ElseIf OptBuchenAuto.Checked = False Then
            BuchenAutomatisch = CStr(0)
        End If
        If OptBuchenManuell.Checked = True Then
            BuchenManuell = CStr(1)
        ElseIf OptBuchenManuell.Checked = False Then
            BuchenManuell = CStr(0)
        End If

        If ChkMergenTiff.Checked = True Then
            MergenTiff = CStr(1)
        ElseIf ChkMergenTiff.Checked = False Then
            MergenTiff = CStr(0)
        End If

        'Encoding
        EncodingFormat = CbxFormatEncoding.SelectedIndex

        'ComboBox
        '... Ausgabeformat
        Ausgabeformat = CbxAusgabeformat.SelectedIndex
        '... Aufbereitung
        Aufbereitung = CbxAufbereitung.SelectedIndex
        '... Versteuerungsart
        Versteuerungsart = CbxVersteuerungsArt.SelectedIndex
        '... Versteuerungszeitraum
        Versteuerungszeitraum = CbxVersteuerungsZeitraum.SelectedIndex
        '... Dokumentenablage
        Dokumentenablage = CbxDokumentenAblage.SelectedIndex
        '... Dokumente bewegen
        DokumenteBewegen = cbxDokumenteBewegen.SelectedIndex
        '... OP-Verwaltung
        OpVerwaltung = CbxOpverwaltung.SelectedIndex
        '... Speichern
        Speichern = CbxSpeichern.SelectedIndex

        '... Meldung beim Import
        If ChkMeldungBeiImport.Checked = True Then
            ' The import and export prompt settings follow the same "1"/"0" pattern. The text
            ' boxes that follow are copied as typed, with no check of format or range.
            PruefMandantImport = CStr(1)
        ElseIf ChkMeldungBeiImport.Checked = False Then
            PruefMandantImport = CStr(0)
        End If
        '... Meldung beim Export
        If ChkMeldungBeiExport.Checked = True Then
            PruefMandantExport = CStr(1)
        ElseIf ChkMeldungBeiExport.Checked = False Then
            PruefMandantExport = CStr(0)
        End If
        '... Mandant Standard
        MandantDefault = TxtMandant.Text
        '... Wirtschaftsjahr von
        WjVon = TxtWjVon.Text
        '... Wirtschaftsjahr bis
        WjBis = TxtWjBis.Text

        'Arbeiten mit OP
        If OptOpJa.Checked = False Then
            ' The test is written with False first here, but the mapping is the same: unchecked
            ' gives "0" and checked gives "1".
            OpJa = CStr(0)
        ElseIf OptOpJa.Checked = True Then
            OpJa = CStr(1)
        End If
        If OptOpNein.Checked = False Then
            OpNein = CStr(0)
        ElseIf OptOpNein.Checked = True Then
            OpNein = CStr(1)
        End If

        '... Steuer nach Soll
        If OptSteuerSoll.Checked = False Then
            SteuerSoll = CStr(0)
        ElseIf OptSteuerSoll.Checked = True Then
            SteuerSoll = CStr(1)
        End If
        '... Steuer nach Ist
        If OptSteuerIst.Checked = False Then
            SteuerIst = CStr(0)
        ElseIf OptSteuerIst.Checked = True Then
            SteuerIst = CStr(1)
        End If
        '... Steuer nicht versteuert
        If OptSteuerFrei.Checked = False Then
            SteuerFrei = CStr(0)
        ElseIf OptSteuerFrei.Checked = True Then
            SteuerFrei = CStr(1)
        End If
        '... Steuer monatlich
        If OptSteuerMonatlich.Checked = False Then
            SteuerMonatlich = CStr(0)
        ElseIf OptSteuerMonatlich.Checked = True Then
            SteuerMonatlich = CStr(1)
        End If
        '... Steuer quartalsweise
        If OptSteuerQuartal.Checked = False Then
            SteuerQuartal = CStr(0)
        ElseIf OptSteuerQuartal.Checked = True Then
            SteuerQuartal = CStr(1)
        End If
        '... Steuer jährlich
        If OptSteuerJaehrlich.Checked = False Then
            SteuerJaehrlich = CStr(0)
        ElseIf OptSteuerJaehrlich.Checked = True Then
            SteuerJaehrlich = CStr(1)
        End If

        'Checkbox
        '... Skip Debitoren
        If ChkBoxSkipDebitoren.Checked = False Then
            SkipDebitoren = CStr(0)
        ElseIf ChkBoxSkipDebitoren.Checked = True Then
            SkipDebitoren = CStr(1)
        End If
        '... Skip Kreditoren
        If ChkBoxSkipKreditoren.Checked = False Then
            SkipKreditoren = CStr(0)
        ElseIf ChkBoxSkipKreditoren.Checked = True Then
            SkipKreditoren = CStr(1)
        End If
        '... Skip Sachkonten
        If ChkBoxSkipSachkonten.Checked = False Then
            SkipSachkonten = CStr(0)
        ElseIf ChkBoxSkipSachkonten.Checked = True Then
            SkipSachkonten = CStr(1)
        End If
        '... Skip Buchungen
        If ChkSkipBuchungen.Checked = False Then
            SkipBuchungen = CStr(0)
        ElseIf ChkSkipBuchungen.Checked = True Then
            SkipBuchungen = CStr(1)
        End If

        'Summen- und Saldenliste
        '... Summen- und Saldenliste Sachkonten
        If ChkSkipSusaSach.Checked = False Then
            SkipSusaSach = CStr(0)
        ElseIf ChkSkipSusaSach.Checked = True Then
            SkipSusaSach = CStr(1)
        End If
        '... Summen- und Saldenliste Debitoren
        If ChkBoxSkipSusaDeb.Checked = False Then
            SkipSusaDeb = CStr(0)
        ElseIf ChkBoxSkipSusaDeb.Checked = True Then
            SkipSusaDeb = CStr(1)
        End If
        '... Summen- und Saldenliste Kreditoren
        If ChkBoxSkipSusaKred.Checked = False Then
            SkipSusaKred = CStr(0)
        ElseIf ChkBoxSkipSusaKred.Checked = True Then
            SkipSusaKred = CStr(1)
        End If
        'Offene Posten Saldenliste
        '... Offene Posten Saldenliste Sachkonten
        If ChkBoxSkipOpSach.Checked = False Then
            SkipOpSach = CStr(0)
        ElseIf ChkBoxSkipOpSach.Checked = True Then
            SkipOpSach = CStr(1)
        End If
        '... Offene Posten Saldenliste Debitoren
        If ChkBoxSkipOpDeb.Checked = False Then
            SkipOpDeb = CStr(0)
        ElseIf ChkBoxSkipOpDeb.Checked = True Then
            SkipOpDeb = CStr(1)
        End If
        'Offene Posten Saldenliste Kreditoren
        If ChkBoxSkipOpKred.Checked = False Then
            SkipOpKred = CStr(0)
        ElseIf ChkBoxSkipOpKred.Checked = True Then
            SkipOpKred = CStr(1)
        End If

        'Buchungssatz oder Kontenblatt
        If OptBuchungssatz.Checked = False Then
            ' Buchungssatz and Kontenblatt are stored as two flags, like the other option pairs.
            AufbereitungBuchungssatz = CStr(0)
        ElseIf OptBuchungssatz.Checked = True Then
            AufbereitungBuchungssatz = CStr(1)
        End If
        If OptKontenblatt.Checked = False Then
            AufbereitungKontenblatt = CStr(0)
        ElseIf OptKontenblatt.Checked = True Then
            AufbereitungKontenblatt = CStr(1)
        End If

        'INI-Struktur

        'Datei erzeugen
        Try
            ' The first branch passes every value through ToBase64, and the second writes the
            ' values unchanged. Both emit the same 49 lines in the same order. The file has no
            ' keys, so a line's position is its only meaning, and any code reading it must follow
            ' this exact sequence.
            If ChkVerschluesseltJa.Checked = True Then
                'Verschlüsselt
                Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, DateiEinstellungen), False, System.Text.Encoding.Default)

                    ' The write order differs from the order of the assignments above; for
                    ' example, ExportFormatHannibal is written before ExportFormatCsv.
                    sw.WriteLine(ToBase64(ExportFormatAddison))
                    sw.WriteLine(ToBase64(ExportFormatAkte))
                    sw.WriteLine(ToBase64(ExportFormatHannibal))
                    sw.WriteLine(ToBase64(ExportFormatCsv))
                    sw.WriteLine(ToBase64(ExportFormatTxt))
                    sw.WriteLine(ToBase64(DokDocuware))
                    sw.WriteLine(ToBase64(DokFilesystem))
                    sw.WriteLine(ToBase64(DokSBA))
                    sw.WriteLine(ToBase64(MergenTiff))
                    sw.WriteLine(ToBase64(AutoSpeichernJa))
                    sw.WriteLine(ToBase64(AutoSpeichernNein))
                    sw.WriteLine(ToBase64(BuchenAutomatisch))
                    sw.WriteLine(ToBase64(BuchenManuell))
                    sw.WriteLine(ToBase64(VerschluesseltJa))
                    sw.WriteLine(ToBase64(VerschluesseltNein))
                    ' EncodingFormat and the combo box values are integers from SelectedIndex, so
                    ' they need CStr before encoding. A combo box with no selection gives -1,
                    ' written as the text -1.
                    sw.WriteLine(ToBase64(CStr(EncodingFormat)))
                    sw.WriteLine(ToBase64(MandantDefault))
                    sw.WriteLine(ToBase64(WjVon))
                    sw.WriteLine(ToBase64(WjBis))
                    sw.WriteLine(ToBase64(SkipDebitoren))
                    sw.WriteLine(ToBase64(SkipKreditoren))
                    sw.WriteLine(ToBase64(SkipSachkonten))
                    sw.WriteLine(ToBase64(SkipBuchungen))
                    sw.WriteLine(ToBase64(SkipSusaSach))
                    sw.WriteLine(ToBase64(SkipSusaDeb))
                    sw.WriteLine(ToBase64(SkipSusaKred))
                    sw.WriteLine(ToBase64(SkipOpSach))
                    sw.WriteLine(ToBase64(SkipOpDeb))
                    sw.WriteLine(ToBase64(SkipOpKred))
                    sw.WriteLine(ToBase64(OpJa))
                    sw.WriteLine(ToBase64(OpNein))

                    sw.WriteLine(ToBase64(SteuerSoll))
                    sw.WriteLine(ToBase64(SteuerIst))
                    sw.WriteLine(ToBase64(SteuerFrei))
                    sw.WriteLine(ToBase64(SteuerMonatlich))
                    sw.WriteLine(ToBase64(SteuerQuartal))
                    sw.WriteLine(ToBase64(SteuerJaehrlich))
                    sw.WriteLine(ToBase64(AufbereitungBuchungssatz))
                    sw.WriteLine(ToBase64(AufbereitungKontenblatt))

                    ' The seven combo box indexes follow the option flags; their line positions
                    ' depend on the number of entries written before them.
                    sw.WriteLine(ToBase64(CStr(Ausgabeformat)))
                    sw.WriteLine(ToBase64(CStr(Aufbereitung)))
                    sw.WriteLine(ToBase64(CStr(Versteuerungsart)))
                    sw.WriteLine(ToBase64(CStr(Versteuerungszeitraum)))
                    sw.WriteLine(ToBase64(CStr(Dokumentenablage)))
                    sw.WriteLine(ToBase64(CStr(OpVerwaltung)))
                    sw.WriteLine(ToBase64(CStr(Speichern)))

                    sw.WriteLine(ToBase64(PruefMandantImport))
                    sw.WriteLine(ToBase64(PruefMandantExport))

                    ' DokumenteBewegen comes last, after the two prompt flags, although it is set
                    ' among the other combo box values. Inserting a setting anywhere earlier in
                    ' this list shifts every later line.
                    sw.WriteLine(ToBase64(CStr(DokumenteBewegen)))

                    sw.Close()
                End Using


            End If

            ' This is tested independently of the block above, so both settings files can be
            ' produced in one call.
            If ChkVerschluesseltNein.Checked = True Then
                'Freie Datei
                Using sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, ExportdateiEinstellungenFREI), False, System.Text.Encoding.Default)

                    sw.WriteLine(ExportFormatAddison)
                    sw.WriteLine(ExportFormatAkte)
                    sw.WriteLine(ExportFormatHannibal)
                    sw.WriteLine(ExportFormatCsv)
                    sw.WriteLine(ExportFormatTxt)
                    sw.WriteLine(DokDocuware)
                    sw.WriteLine(DokFilesystem)
                    sw.WriteLine(DokSBA)
                    sw.WriteLine(MergenTiff)
                    sw.WriteLine(AutoSpeichernJa)
                    sw.WriteLine(AutoSpeichernNein)
                    sw.WriteLine(BuchenAutomatisch)
                    sw.WriteLine(BuchenManuell)
                    sw.WriteLine(VerschluesseltJa)
                    sw.WriteLine(VerschluesseltNein)
                    ' The integer is written as its decimal text without the CStr step, giving the
                    ' same text as in the encoded branch.
                    sw.WriteLine(EncodingFormat)
                    sw.WriteLine(MandantDefault)
                    sw.WriteLine(WjVon)
                    sw.WriteLine(WjBis)
                    sw.WriteLine(SkipDebitoren)
                    sw.WriteLine(SkipKreditoren)
                    sw.WriteLine(SkipSachkonten)
                    sw.WriteLine(SkipBuchungen)
                    sw.WriteLine(SkipSusaSach)

                    sw.WriteLine(SkipSusaDeb)
                    sw.WriteLine(SkipSusaKred)
                    sw.WriteLine(SkipOpSach)
                    sw.WriteLine(SkipOpDeb)

                    sw.WriteLine(SkipOpKred)
                    sw.WriteLine(OpJa)
                    sw.WriteLine(OpNein)

                    sw.WriteLine(SteuerSoll)
                    sw.WriteLine(SteuerIst)
                    sw.WriteLine(SteuerFrei)
                    sw.WriteLine(SteuerMonatlich)
                    sw.WriteLine(SteuerQuartal)
                    sw.WriteLine(SteuerJaehrlich)
                    sw.WriteLine(AufbereitungBuchungssatz)
                    sw.WriteLine(AufbereitungKontenblatt)

                    sw.WriteLine(Ausgabeformat)
                    sw.WriteLine(Aufbereitung)
                    sw.WriteLine(Versteuerungsart)
                    sw.WriteLine(Versteuerungszeitraum)
                    sw.WriteLine(Dokumentenablage)
                    sw.WriteLine(OpVerwaltung)
                    sw.WriteLine(Speichern)

                    sw.WriteLine(PruefMandantImport)
                    sw.WriteLine(PruefMandantExport)

                    ' It stays last here too, so the plain and encoded files match position for
                    ' position.
                    sw.WriteLine(DokumenteBewegen)

                    sw.Close()
                End Using

            End If

        Catch ex As Exception
            ' A failure on the encoded file skips the plain one. A failure part-way through leaves
            ' the already truncated file holding only the lines written so far.
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try
    End Sub


#End Region


End Class
