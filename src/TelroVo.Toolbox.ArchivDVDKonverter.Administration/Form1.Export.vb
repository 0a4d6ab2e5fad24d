' Writes the form's current settings back to disk as files with one value per line, shows the
' assembly version and the executable's build date, and copies configuration files into a
' timestamped backup folder. The Save toolbar handler runs four exports in a fixed order: license
' data, settings, the DgvSkr grid and the import/export paths. Each export reads the controls
' directly, asks before clearing a read-only flag on its target and then rewrites the file from
' scratch. The checkboxes ChkVerschluesseltJa and ChkVerschluesseltNein choose between two file
' names for the license, settings and grid exports; if both are checked, both files are written,
' and if neither is checked, none is. For the license and settings data, the ChkVerschluesseltJa
' branch passes each value through ToBase64, while the other branch writes it unchanged.
Imports System.IO
Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Whatever TxtVersion and TxtStand hold at save time is exactly what ExportLizenzTko writes as
    ''' its last two lines, so the values stored depend on this having filled the boxes first.
    ''' </summary>
    Private Sub Versionsnummern()
        Dim Datei1 As IO.FileInfo
        ' The exe is looked up in the application folder, independent of the current working
        ' directory.
        Datei1 = FileIO.FileSystem.GetFileInfo(Path.Combine(My.Application.Info.DirectoryPath, "ArchivDVDKonverter.exe"))

        ' Version.ToString yields all four parts of the assembly version, for example 2.1.0.5.
        TxtVersion.Text = My.Application.Info.Version.ToString
        ' Only the date part of the file's LastWriteTime is shown, formatted for the current
        ' culture.
        TxtStand.Text = Datei1.LastWriteTime.ToShortDateString

    End Sub

    ''' <summary>
    ''' Backs up every top-level .ini, .tko, .csv and .cfg file in PathLizenz into Config\Safe. Each
    ''' copy is prefixed with one shared timestamp, so one run's copies group and sort together.
    ''' Subfolders of PathLizenz are not searched, and files with other extensions are not copied.
    ''' </summary>
    Private Sub Sicherung()
        ' Unlike Versionsnummern, this location depends on the working directory at call time, not
        ' on the application folder.
        Dim SafeFolder As String = Path.Combine(Directory.GetCurrentDirectory(), "Config", "Safe")
        Dim SafeFilename As String
        ' Date.Now is local time, so the prefix reflects the machine's clock and time zone.
        Dim SafeDate As Date = Date.Now
        ' The timestamp is computed once, before the loops, so every copy in this run gets the
        ' same prefix. The zero-padded fields run from year down to second, so the names sort
        ' chronologically as plain text, and the format avoids characters that are invalid in file
        ' names.
        Dim NewSafeDate As String = SafeDate.ToString("yyyy-MM-dd_HH-mm-ss")

        'Untersuchen, ob das Verzeichnis Safe existiert, falls nicht, wird es angelegt
        If Not System.IO.Directory.Exists(SafeFolder) Then
            ' CreateDirectory also creates a missing Config parent in the same call.
            IO.Directory.CreateDirectory(SafeFolder)
        End If

        ' GetFiles returns full paths, so each one is reduced to its bare name and then recombined
        ' with PathLizenz and SafeFolder below.
        For Each suchdatei In FileIO.FileSystem.GetFiles(PathLizenz, FileIO.SearchOption.SearchTopLevelOnly, "*.ini")
            suchdatei = FileIO.FileSystem.GetName(suchdatei)
            ' For example, a file named skr.ini becomes <timestamp>_Akonv_skr.ini inside
            ' SafeFolder.
            SafeFilename = NewSafeDate & "_Akonv_" & suchdatei.ToString
            ' Overwrite is True, so a second backup within the same second replaces the earlier
            ' copy instead of throwing.
            FileIO.FileSystem.CopyFile(IO.Path.Combine(PathLizenz, suchdatei), IO.Path.Combine(SafeFolder, SafeFilename), True)
        Next

        ' The four loops are identical except for the search pattern; a file is copied once per
        ' pattern it matches.
        For Each suchdatei In FileIO.FileSystem.GetFiles(PathLizenz, FileIO.SearchOption.SearchTopLevelOnly, "*.tko")
            suchdatei = FileIO.FileSystem.GetName(suchdatei)
            SafeFilename = NewSafeDate & "_Akonv_" & suchdatei.ToString
            FileIO.FileSystem.CopyFile(IO.Path.Combine(PathLizenz, suchdatei), IO.Path.Combine(SafeFolder, SafeFilename), True)
        Next

        For Each suchdatei In FileIO.FileSystem.GetFiles(PathLizenz, FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
            suchdatei = FileIO.FileSystem.GetName(suchdatei)
            SafeFilename = NewSafeDate & "_Akonv_" & suchdatei.ToString
            FileIO.FileSystem.CopyFile(IO.Path.Combine(PathLizenz, suchdatei), IO.Path.Combine(SafeFolder, SafeFilename), True)
        Next

        For Each suchdatei In FileIO.FileSystem.GetFiles(PathLizenz, FileIO.SearchOption.SearchTopLevelOnly, "*.cfg")
            suchdatei = FileIO.FileSystem.GetName(suchdatei)
            SafeFilename = NewSafeDate & "_Akonv_" & suchdatei.ToString
            FileIO.FileSystem.CopyFile(IO.Path.Combine(PathLizenz, suchdatei), IO.Path.Combine(SafeFolder, SafeFilename), True)
        Next

    End Sub

    ''' <summary>
    ''' Writes seven lines in a fixed order: customer number, two name lines, street, postal code
    ''' and city, version, and build date. No keys are stored, so a value's position alone
    ''' identifies it. With ChkVerschluesseltJa, each line goes through ToBase64 into Lizenz.tko;
    ''' with ChkVerschluesseltNein, the raw text goes to Lizenz.txt.
    ''' </summary>
    Private Sub ExportLizenzTko()
        Dim FileNameTko As String = "Lizenz.tko"
        Dim FileNameTxt As String = "Lizenz.txt"
        Dim Datei As String

        ' The text is captured into locals once, so both branches write the same values even when
        ' both checkboxes are set.
        Dim IstKdNr As String = TxtKundenNr.Text
        Dim IstName1 As String = TxtName1.Text
        Dim IstName2 As String = TxtName2.Text
        Dim IstStrasse As String = TxtStrasse.Text
        Dim IstPlzOrt As String = TxtPlzOrt.Text
        Dim IstVersion As String = TxtVersion.Text
        Dim IstStand As String = TxtStand.Text

        'Wenn die Datei schreibgeschützt ist, dann Abfrage auf Überschreiben starten
        If File.Exists(Path.Combine(PathLizenz, FileNameTko)) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathLizenz, FileNameTko)).IsReadOnly Then
            ' Yes clears the attributes so the writer below can open the file. No leaves the
            ' method before either branch runs, so Lizenz.txt is not written either.
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiLizenz", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                Case Windows.Forms.DialogResult.Yes
                    Datei = Path.Combine(PathLizenz, FileNameTko)
                    ' FileAttributes.Normal replaces every attribute, so flags such as Hidden or
                    ' Archive are dropped along with ReadOnly.
                    File.SetAttributes(Datei, FileAttributes.Normal)
                    Exit Select
                Case Windows.Forms.DialogResult.No
                    Exit Sub
            End Select

        End If

        'Da die Pfade in den Inidateien Verschlüsselt werden, müssen Sie in diesem Format gesichert werden
        If ChkVerschluesseltJa.Checked Then
            ' Append is False, so an existing Lizenz.tko is truncated and afterwards holds exactly
            ' these seven lines.
            Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, FileNameTko), False, System.Text.Encoding.Default)
                'ini in tko ablegen
                Export.WriteLine(ToBase64(IstKdNr))
                Export.WriteLine(ToBase64(IstName1))
                Export.WriteLine(ToBase64(IstName2))
                Export.WriteLine(ToBase64(IstStrasse))
                Export.WriteLine(ToBase64(IstPlzOrt))
                Export.WriteLine(ToBase64(IstVersion))
                Export.WriteLine(ToBase64(IstStand))
                Export.Close()
            End Using
        End If

        'Da die Pfade in den Inidateien nicht Verschlüsselt werden, müssen Sie in diesem Format gesichert werden
        If ChkVerschluesseltNein.Checked Then
            ' Lizenz.txt is opened directly; the read-only prompt above concerns only Lizenz.tko.
            Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, FileNameTxt), False, System.Text.Encoding.Default)
                Export.WriteLine(IstKdNr)
                Export.WriteLine(IstName1)
                Export.WriteLine(IstName2)
                Export.WriteLine(IstStrasse)
                Export.WriteLine(IstPlzOrt)
                Export.WriteLine(IstVersion)
                Export.WriteLine(IstStand)
                Export.Close()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Converts the form's options into 49 lines. Checkbox and option states become "1" or "0",
    ''' combo boxes contribute their SelectedIndex, and TxtMandant, TxtWjVon and TxtWjBis contribute
    ''' their raw text. All 49 are written in one fixed order, either through ToBase64 to the first
    ''' file name below or unchanged to the second, depending on the two encoding checkboxes.
    ''' </summary>
    Private Sub ExportEinstellungen()
        Dim Einstellungen As String

        ' Despite the variable names, both targets are .ini files; the name containing FREI
        ' receives the unencoded form.
        Dim FileNameTko As String = "EinstellungenArchivDVDKonverter.ini"
        Dim FileNameTxt As String = "EinstellungenArchivDVDKonverterFREI.ini"
        Dim Datei As String

        Dim IstAusgabeAddisonCS30 As String
        Dim IstAusgabeAkte As String
        Dim IstAusgabeCsv As String
        Dim IstAusgabeTxt As String
        Dim IstAusgabeHannibal217 As String
        Dim IstDokDocuware As String
        Dim IstDokFilesystem As String
        Dim IstDokSba As String
        Dim Istverschluesselt2 As String
        Dim IstAutoSpeichern As String
        Dim IstManuellSpeichern As String
        Dim IstBuchenAuto As String
        Dim IstBuchenManuell As String
        Dim IstMergenTiff As String

        ' These are Long because they hold SelectedIndex values, which are -1 when a combo box has
        ' no selection, so a written line can read -1.
        Dim Ausgabeformat As Long
        Dim Aufbereitung As Long
        Dim Versteuerungsart As Long
        Dim Versteuerungszeitraum As Long
        Dim DokAblage As Long
        Dim IstSpeichernInterneAblage As Long
        Dim IstFormatEncoding As Long
        Dim IstBewegenDokumente As Long

        Dim SSAusgabeGestartet As String
        Dim SSAusgabeBeendet As String

        Dim MandantNummer As String
        Dim IstWjVon As String
        Dim IstWjBis As String

        Dim IstSkipDebitoren As String
        Dim IstSkipKreditoren As String
        Dim IstSkipSachkonten As String
        Dim IstSkipBuchungen As String
        Dim IstSkipSusaSach As String
        Dim IstSkipSusaDebi As String
        Dim IstSkipSusaKred As String
        Dim IstSkipOpSach As String
        Dim IstSkipOpDebi As String
        Dim IstSkipOpKred As String

        Dim IstBuchungssatz As String
        Dim IstKontenblatt As String

        Dim Onlineverwaltung As Long

        Dim SteuerOPJa As String
        Dim SteuerOPNein As String
        Dim SteuerIst As String
        Dim SteuerSoll As String
        Dim SteuerFrei As String
        Dim SteuerMonatlich As String
        Dim SteuerQuartal As String
        Dim SteuerJaehrlich As String

        ' Every If/ElseIf pair in this method covers both states of its control, so each flag is
        ' always assigned exactly "1" or "0" before it is written.
        If ChkVerschluesseltJa.Checked Then
            Einstellungen = "1"
        ElseIf Not ChkVerschluesseltJa.Checked Then
            Einstellungen = "0"
        End If

        ' Einstellungen and Istverschluesselt2 record the two encoding checkboxes themselves, so
        ' the file states which form or forms were written.
        If ChkVerschluesseltNein.Checked Then
            Istverschluesselt2 = "1"
        ElseIf Not ChkVerschluesseltNein.Checked Then
            Istverschluesselt2 = "0"
        End If

        ' The Ja and Nein controls are stored as two separate flags rather than as one value.
        If OptAutoSpeichernJa.Checked Then
            IstAutoSpeichern = "1"
        ElseIf Not OptAutoSpeichernJa.Checked Then
            IstAutoSpeichern = "0"
        End If

        If OptAutoSpeichernNein.Checked Then
            IstManuellSpeichern = "1"
        ElseIf Not OptAutoSpeichernNein.Checked Then
            IstManuellSpeichern = "0"
        End If

        If ChkAusgabeAddison.Checked Then
            IstAusgabeAddisonCS30 = "1"
        ElseIf Not ChkAusgabeAddison.Checked Then
            IstAusgabeAddisonCS30 = "0"
        End If

        If ChkAusgabeAkte.Checked Then
            IstAusgabeAkte = "1"
        ElseIf Not ChkAusgabeAkte.Checked Then
            IstAusgabeAkte = "0"
        End If

        If ChkAusgabeCsv.Checked Then
            IstAusgabeCsv = "1"
        ElseIf Not ChkAusgabeCsv.Checked Then
            IstAusgabeCsv = "0"
        End If

        If ChkAusgabeTxt.Checked Then
            IstAusgabeTxt = "1"
        ElseIf Not ChkAusgabeTxt.Checked Then
            IstAusgabeTxt = "0"
        End If

        If ChkAusgabeHannibal.Checked Then
            IstAusgabeHannibal217 = "1"
        ElseIf Not ChkAusgabeHannibal.Checked Then
            IstAusgabeHannibal217 = "0"
        End If

        If OptDokDocuware.Checked Then
            IstDokDocuware = "1"
        ElseIf Not OptDokDocuware.Checked Then
            IstDokDocuware = "0"
        End If

        If OptDokFilesystem.Checked Then
            IstDokFilesystem = "1"
        ElseIf Not OptDokFilesystem.Checked Then
            IstDokFilesystem = "0"
        End If

        If OptDokSBA.Checked Then
            IstDokSba = "1"
        ElseIf Not OptDokSBA.Checked Then
            IstDokSba = "0"
        End If

        If OptBuchenAuto.Checked Then
            IstBuchenAuto = "1"
        ElseIf Not OptBuchenAuto.Checked Then
            IstBuchenAuto = "0"
        End If

        If OptBuchenManuell.Checked Then
            IstBuchenManuell = "1"
        ElseIf Not OptBuchenManuell.Checked Then
            IstBuchenManuell = "0"
        End If

        If ChkMergenTiff.Checked Then
            IstMergenTiff = "1"
        ElseIf Not ChkMergenTiff.Checked Then
            IstMergenTiff = "0"
        End If

        ' SelectedIndex is an Integer and widens to Long without loss.
        IstFormatEncoding = CbxFormatEncoding.SelectedIndex
        Ausgabeformat = CbxAusgabeformat.SelectedIndex
        Aufbereitung = CbxAufbereitung.SelectedIndex
        Versteuerungsart = CbxVersteuerungsArt.SelectedIndex
        Versteuerungszeitraum = CbxVersteuerungsZeitraum.SelectedIndex
        DokAblage = CbxDokumentenAblage.SelectedIndex
        IstBewegenDokumente = cbxDokumenteBewegen.SelectedIndex
        Onlineverwaltung = CbxOpverwaltung.SelectedIndex
        IstSpeichernInterneAblage = CbxSpeichern.SelectedIndex

        ' The two message options are gathered here but are written near the end, just before
        ' IstBewegenDokumente.
        If ChkMeldungBeiImport.Checked Then
            SSAusgabeGestartet = "1"
        ElseIf Not ChkMeldungBeiImport.Checked Then
            SSAusgabeGestartet = "0"
        End If

        If ChkMeldungBeiExport.Checked Then
            SSAusgabeBeendet = "1"
        ElseIf Not ChkMeldungBeiExport.Checked Then
            SSAusgabeBeendet = "0"
        End If

        ' Free text is copied verbatim. A value containing a line break would push every following
        ' value down one line in the written file.
        MandantNummer = TxtMandant.Text
        IstWjVon = TxtWjVon.Text
        IstWjBis = TxtWjBis.Text

        ' From here on, the tests are written in reverse order, but they give the same mapping:
        ' checked becomes "1", unchecked becomes "0".
        If Not OptOpJa.Checked Then
            SteuerOPJa = "0"
        ElseIf OptOpJa.Checked Then
            SteuerOPJa = "1"
        End If

        If Not OptOpNein.Checked Then
            SteuerOPNein = "0"
        ElseIf OptOpNein.Checked Then
            SteuerOPNein = "1"
        End If

        If Not OptSteuerSoll.Checked Then
            SteuerSoll = "0"
        ElseIf OptSteuerSoll.Checked Then
            SteuerSoll = "1"
        End If

        If Not OptSteuerIst.Checked Then
            SteuerIst = "0"
        ElseIf OptSteuerIst.Checked Then
            SteuerIst = "1"
        End If

        If Not OptSteuerFrei.Checked Then
            SteuerFrei = "0"
        ElseIf OptSteuerFrei.Checked Then
            SteuerFrei = "1"
        End If

        If Not OptSteuerMonatlich.Checked Then
            SteuerMonatlich = "0"
        ElseIf OptSteuerMonatlich.Checked Then
            SteuerMonatlich = "1"
        End If

        If Not OptSteuerQuartal.Checked Then
            SteuerQuartal = "0"
        ElseIf OptSteuerQuartal.Checked Then
            SteuerQuartal = "1"
        End If

        If Not OptSteuerJaehrlich.Checked Then
            SteuerJaehrlich = "0"
        ElseIf OptSteuerJaehrlich.Checked Then
            SteuerJaehrlich = "1"
        End If

        If Not ChkBoxSkipDebitoren.Checked Then
            IstSkipDebitoren = "0"
        ElseIf ChkBoxSkipDebitoren.Checked Then
            IstSkipDebitoren = "1"
        End If

        If Not ChkBoxSkipKreditoren.Checked Then
            IstSkipKreditoren = "0"
        ElseIf ChkBoxSkipKreditoren.Checked Then
            IstSkipKreditoren = "1"
        End If

        If Not ChkBoxSkipSachkonten.Checked Then
            IstSkipSachkonten = "0"
        ElseIf ChkBoxSkipSachkonten.Checked Then
            IstSkipSachkonten = "1"
        End If

        If Not ChkSkipBuchungen.Checked Then
            IstSkipBuchungen = "0"
        ElseIf ChkSkipBuchungen.Checked Then
            IstSkipBuchungen = "1"
        End If

        If Not ChkSkipSusaSach.Checked Then
            IstSkipSusaSach = "0"
        ElseIf ChkSkipSusaSach.Checked Then
            IstSkipSusaSach = "1"
        End If

        If Not ChkBoxSkipSusaDeb.Checked Then
            IstSkipSusaDebi = "0"
        ElseIf ChkBoxSkipSusaDeb.Checked Then
            IstSkipSusaDebi = "1"
        End If

        If Not ChkBoxSkipSusaKred.Checked Then
            IstSkipSusaKred = "0"
        ElseIf ChkBoxSkipSusaKred.Checked Then
            IstSkipSusaKred = "1"
        End If

        If Not ChkBoxSkipOpSach.Checked Then
            IstSkipOpSach = "0"
        ElseIf ChkBoxSkipOpSach.Checked Then
            IstSkipOpSach = "1"
        End If

        If Not ChkBoxSkipOpDeb.Checked Then
            IstSkipOpDebi = "0"
        ElseIf ChkBoxSkipOpDeb.Checked Then
            IstSkipOpDebi = "1"
        End If

        If Not ChkBoxSkipOpKred.Checked Then
            IstSkipOpKred = "0"
        ElseIf ChkBoxSkipOpKred.Checked Then
            IstSkipOpKred = "1"
        End If

        If Not OptBuchungssatz.Checked Then
            IstBuchungssatz = "0"
        ElseIf OptBuchungssatz.Checked Then
            IstBuchungssatz = "1"
        End If

        If Not OptKontenblatt.Checked Then
            IstKontenblatt = "0"
        ElseIf OptKontenblatt.Checked Then
            IstKontenblatt = "1"
        End If

        'Wenn die Datei schreibgeschützt ist, dann Abfrage auf Überschreiben starten
        If File.Exists(Path.Combine(PathLizenz, FileNameTko)) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathLizenz, FileNameTko)).IsReadOnly Then
            ' Only the .ini target is checked. Yes clears its attributes, and No aborts the whole
            ' method, so neither settings file is written.
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiEinstellungen", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                Case Windows.Forms.DialogResult.Yes
                    Datei = Path.Combine(PathLizenz, FileNameTko)
                    File.SetAttributes(Datei, FileAttributes.Normal)
                    Exit Select
                Case Windows.Forms.DialogResult.No
                    Exit Sub
            End Select

        End If

        'Da die Pfade in den Inidateien Verschlüsselt werden, müssen Sie in diesem Format gesichert werden
        If ChkVerschluesseltJa.Checked Then
            ' The write order is the file format, and it differs from the order in which the
            ' values were gathered above; for example, IstAusgabeHannibal217 is third here. Moving
            ' any line changes the position of every value after it.
            Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, FileNameTko), False, System.Text.Encoding.Default)
                'ini in tko ablegen
                Export.WriteLine(ToBase64(IstAusgabeAddisonCS30))
                Export.WriteLine(ToBase64(IstAusgabeAkte))
                Export.WriteLine(ToBase64(IstAusgabeHannibal217))
                Export.WriteLine(ToBase64(IstAusgabeCsv))
                Export.WriteLine(ToBase64(IstAusgabeTxt))
                Export.WriteLine(ToBase64(IstDokDocuware))
                Export.WriteLine(ToBase64(IstDokFilesystem))
                Export.WriteLine(ToBase64(IstDokSba))
                Export.WriteLine(ToBase64(IstMergenTiff))
                Export.WriteLine(ToBase64(IstAutoSpeichern))
                Export.WriteLine(ToBase64(IstManuellSpeichern))
                Export.WriteLine(ToBase64(IstBuchenAuto))
                Export.WriteLine(ToBase64(IstBuchenManuell))
                Export.WriteLine(ToBase64(Einstellungen))
                Export.WriteLine(ToBase64(Istverschluesselt2))
                Export.WriteLine(ToBase64(IstFormatEncoding))
                Export.WriteLine(ToBase64(MandantNummer))
                Export.WriteLine(ToBase64(IstWjVon))
                Export.WriteLine(ToBase64(IstWjBis))
                Export.WriteLine(ToBase64(IstSkipDebitoren))
                Export.WriteLine(ToBase64(IstSkipKreditoren))
                Export.WriteLine(ToBase64(IstSkipSachkonten))
                Export.WriteLine(ToBase64(IstSkipBuchungen))
                Export.WriteLine(ToBase64(IstSkipSusaSach))
                Export.WriteLine(ToBase64(IstSkipSusaDebi))
                Export.WriteLine(ToBase64(IstSkipSusaKred))
                Export.WriteLine(ToBase64(IstSkipOpSach))
                Export.WriteLine(ToBase64(IstSkipOpDebi))
                Export.WriteLine(ToBase64(IstSkipOpKred))
                Export.WriteLine(ToBase64(SteuerOPJa))
                Export.WriteLine(ToBase64(SteuerOPNein))
                Export.WriteLine(ToBase64(SteuerSoll))
                Export.WriteLine(ToBase64(SteuerIst))
                Export.WriteLine(ToBase64(SteuerFrei))
                Export.WriteLine(ToBase64(SteuerMonatlich))
                Export.WriteLine(ToBase64(SteuerQuartal))
                Export.WriteLine(ToBase64(SteuerJaehrlich))
                Export.WriteLine(ToBase64(IstBuchungssatz))
                Export.WriteLine(ToBase64(IstKontenblatt))
                ' The combo indices occupy most of the tail; IstBewegenDokumente is the 49th and
                ' last line.
                Export.WriteLine(ToBase64(Ausgabeformat))
                Export.WriteLine(ToBase64(Aufbereitung))
                Export.WriteLine(ToBase64(Versteuerungsart))
                Export.WriteLine(ToBase64(Versteuerungszeitraum))
                Export.WriteLine(ToBase64(DokAblage))
                Export.WriteLine(ToBase64(Onlineverwaltung))
                Export.WriteLine(ToBase64(IstSpeichernInterneAblage))
                Export.WriteLine(ToBase64(SSAusgabeGestartet))
                Export.WriteLine(ToBase64(SSAusgabeBeendet))
                Export.WriteLine(ToBase64(IstBewegenDokumente))
                Export.Close()
            End Using
        End If

        'Da die Pfade in den Inidateien nicht Verschlüsselt werden, müssen Sie in diesem Format gesichert werden
        If ChkVerschluesseltNein.Checked Then
            ' These are the same 49 values in the same order as the encoded branch, only without
            ' ToBase64, so line positions match between the two files.
            Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, FileNameTxt), False, System.Text.Encoding.Default)
                Export.WriteLine(IstAusgabeAddisonCS30)
                Export.WriteLine(IstAusgabeAkte)
                Export.WriteLine(IstAusgabeHannibal217)
                Export.WriteLine(IstAusgabeCsv)
                Export.WriteLine(IstAusgabeTxt)
                Export.WriteLine(IstDokDocuware)
                Export.WriteLine(IstDokFilesystem)
                Export.WriteLine(IstDokSba)
                Export.WriteLine(IstMergenTiff)
                Export.WriteLine(IstAutoSpeichern)
                Export.WriteLine(IstManuellSpeichern)
                Export.WriteLine(IstBuchenAuto)
                Export.WriteLine(IstBuchenManuell)
                Export.WriteLine(Einstellungen)
                Export.WriteLine(Istverschluesselt2)
                Export.WriteLine(IstFormatEncoding)
                Export.WriteLine(MandantNummer)
                Export.WriteLine(IstWjVon)
                Export.WriteLine(IstWjBis)
                Export.WriteLine(IstSkipDebitoren)
                Export.WriteLine(IstSkipKreditoren)
                Export.WriteLine(IstSkipSachkonten)
                Export.WriteLine(IstSkipBuchungen)
                Export.WriteLine(IstSkipSusaSach)
                Export.WriteLine(IstSkipSusaDebi)
                Export.WriteLine(IstSkipSusaKred)
                Export.WriteLine(IstSkipOpSach)
                Export.WriteLine(IstSkipOpDebi)
                Export.WriteLine(IstSkipOpKred)
                Export.WriteLine(SteuerOPJa)
                Export.WriteLine(SteuerOPNein)
                Export.WriteLine(SteuerSoll)
                Export.WriteLine(SteuerIst)
                Export.WriteLine(SteuerFrei)
                Export.WriteLine(SteuerMonatlich)
                Export.WriteLine(SteuerQuartal)
                Export.WriteLine(SteuerJaehrlich)
                Export.WriteLine(IstBuchungssatz)
                Export.WriteLine(IstKontenblatt)
                ' Long values use WriteLine's numeric overload; for example, an unselected combo
                ' appears as -1 and the third entry as 2.
                Export.WriteLine(Ausgabeformat)
                Export.WriteLine(Aufbereitung)
                Export.WriteLine(Versteuerungsart)
                Export.WriteLine(Versteuerungszeitraum)
                Export.WriteLine(DokAblage)
                Export.WriteLine(Onlineverwaltung)
                Export.WriteLine(IstSpeichernInterneAblage)
                Export.WriteLine(SSAusgabeGestartet)
                Export.WriteLine(SSAusgabeBeendet)
                Export.WriteLine(IstBewegenDokumente)
                Export.Close()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Saves the DgvSkr grid as semicolon-separated text: first a header line built from the column
    ''' captions, then one line per data row. It does nothing unless Administration.ini exists in
    ''' PathLizenz. Unlike the license and settings exports, both branches write identical plain
    ''' text and differ only in the target name, skr.ini or skr.csv.
    ''' </summary>
    Private Sub ExportSKR()
        Dim FileNameTko As String = "skr.ini"
        Dim FileNameTxt As String = "skr.csv"
        Dim trennzeichen As String = ";"
        Dim Datei As String

        Dim IniExists As String = "Administration.ini"

        ' Prüfen, ob die Datei existiert
        If Not File.Exists(Path.Combine(PathLizenz, IniExists)) Then
            ' A missing Administration.ini ends the method silently, before any prompt or grid
            ' read.
            Exit Sub
        End If

        'Wenn die Datei schreibgeschützt ist, dann Abfrage auf Überschreiben starten
        If File.Exists(Path.Combine(PathLizenz, FileNameTko)) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathLizenz, FileNameTko)).IsReadOnly Then
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis skr.ini", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                Case Windows.Forms.DialogResult.Yes
                    Datei = Path.Combine(PathLizenz, FileNameTko)
                    File.SetAttributes(Datei, FileAttributes.Normal)
                    Exit Select
                ' Case Else is used here instead of No; with a YesNo box the effect is the same,
                ' and the method ends without writing either file.
                Case Else
                    Exit Sub
            End Select

        End If

        'Daten aus DataGridView lesen
        Dim daten = From row As DataGridViewRow In DgvSkr.Rows
                    Where Not row.IsNewRow
                    Select Array.ConvertAll(Of DataGridViewCell, String)(
        row.Cells.Cast(Of DataGridViewCell).ToArray,
        Function(c)
            ' Empty cells, whose Value is Nothing, become empty strings. Every row therefore
            ' yields one field per column, and the separators stay aligned; for example, three
            ' columns with an empty middle cell give a;;c.
            Return If(c.Value IsNot Nothing, c.Value.ToString(), "")
        End Function)

        'Header aus den Spaltenüberschriften lesen
        Dim Kopfzeile As String() = DgvSkr.Columns.Cast(Of DataGridViewColumn)().Select(Function(header) header.HeaderText).ToArray()

        'Daten in neue Inidateien verschlüsselt übertragen
        If ChkVerschluesseltJa.Checked Then
            ' No ToBase64 is applied here; skr.ini receives the same plain semicolon-separated
            ' text as skr.csv.
            Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, FileNameTko), False, System.Text.Encoding.Default)
                'Header ablegen
                Export.WriteLine(String.Join(trennzeichen, Kopfzeile))

                ' daten is a deferred query, so each loop enumerates the grid rows again at this
                ' point. Where Not row.IsNewRow drops the blank entry row at the bottom of the
                ' grid.
                For Each zeile As String() In daten
                    ' Fields are joined as they are, without quoting or escaping.
                    Export.WriteLine(String.Join(trennzeichen, zeile))
                Next

            End Using
        End If

        'Daten in neue Inidateien unverschlüsselt übertragen
        If ChkVerschluesseltNein.Checked Then
            ' The content is identical to the skr.ini branch: header first, then one line per row.
            Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, FileNameTxt), False, System.Text.Encoding.Default)
                Export.WriteLine(String.Join(trennzeichen, Kopfzeile))

                For Each zeile As String() In daten
                    Export.WriteLine(String.Join(trennzeichen, zeile))
                Next

            End Using
        End If

    End Sub

    ''' <summary>
    ''' Writes the import and export paths as two plain lines to PathToolBoxData rather than
    ''' PathLizenz. Unlike the other exports, it ignores both encoding checkboxes.
    ''' </summary>
    Private Sub ExportPfadangaben()
        Dim FileNameTko As String = "PfadangabenArchivDVDKonverter.ini"
        Dim Datei As String

        Dim IstPathImport As String = TxtPathImport.Text
        Dim IstPathExport As String = TxtPathExport.Text

        'Wenn die Datei schreibgeschützt ist, dann Abfrage auf Überschreiben starten
        If File.Exists(Path.Combine(PathToolBoxData, FileNameTko)) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathToolBoxData, FileNameTko)).IsReadOnly Then
            ' Yes clears the attributes before writing; No ends the method and leaves the old
            ' paths file as it was.
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. Wollen Sie die Datei dennoch überschreiben?", "Hinweis DateiPfadangaben", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                Case Windows.Forms.DialogResult.Yes
                    Datei = Path.Combine(PathToolBoxData, FileNameTko)
                    File.SetAttributes(Datei, FileAttributes.Normal)
                    Exit Select
                Case Windows.Forms.DialogResult.No
                    Exit Sub
            End Select

        End If

        ' Line one holds the import path and line two the export path; Append False truncates the
        ' previous content.
        Using Export As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathToolBoxData, FileNameTko), False, System.Text.Encoding.Default)
            Export.WriteLine(IstPathImport)
            Export.WriteLine(IstPathExport)
            Export.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Each export decides on its own, so declining the overwrite prompt in one skips only that
    ''' export's files. An exception thrown by any export stops the remaining exports and the
    ''' closing message.
    ''' </summary>
    Private Sub SpeichernToolStripButton_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripButton.Click
        ExportLizenzTko()

        ExportEinstellungen()

        ExportSKR()

        ExportPfadangaben()

        ' This message appears after every save, including when a prompt was declined or nothing
        ' was written.
        MessageBox.Show("Die Änderungen werden erst nach einem Neustart wirksam.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

End Class
