' Loads the administration form for the data converter, fills its option lists, and restores the
' licence details and saved settings from two files in the licence folder. Each of those files
' holds one Base64 line per entry, and each line is decoded with the system default encoding.
' Form1_Load creates the needed folders, fills the combo boxes, and only then runs the import
' routines, since those routines select combo entries by index. The presence of the admin file in
' the licence folder decides whether protected controls and the auxiliary tab are available. The
' settings values are kept in members shared with the rest of the partial class, and this code
' both sets them and mirrors them onto the controls.
Imports System.Text
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once when the form opens. The order matters: folders first, then the combo items, then
    ''' the file imports, then the fixed enable and visibility states, and last the admin-file
    ''' check, which can override some of those states.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Administration Datenkonverter"
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        ' Fills the version and build-date fields before anything else, so they show even when a
        ' later import fails and shows its error box.
        Call Versionsnummern()
        ' Creates the licence and toolbox data folders if they are missing, so later reads and
        ' writes have a folder to use. A missing file inside them is handled by each import's own
        ' Catch.
        If Not Directory.Exists(PathLizenz) Then
            Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(PathLizenz)
        End If
        If Not Directory.Exists(PathToolBoxData) Then
            Directory.CreateDirectory(PathToolBoxData)
        End If

        'Combobox für FormatEncoding
        With CbxFormatEncoding
            ' The position of each entry is the value stored in the settings file.
            ' EinstellungenImport sets SelectedIndex = EncodingFormat, so index 0 is the first
            ' entry and index 7 the last. Reordering or inserting entries would change the meaning
            ' of values already saved.
            .Items.Add("ANSI")
            .Items.Add("ASCII")
            .Items.Add("Default")
            .Items.Add("Mac")
            .Items.Add("Unicode")
            .Items.Add("UTF7")
            .Items.Add("UTF8")
            .Items.Add("UTF32")
        End With

        'Combobox für Ausgabeformat
        With CbxAusgabeformat
            ' Only two entries exist, so Ausgabeformat must be 0 or 1 when EinstellungenImport
            ' selects it. Any other value makes the SelectedIndex setter throw, and the settings
            ' import then ends in its error message.
            .Items.Add("ADDISON")
            .Items.Add("AKTE - DALTETEC")
        End With

        'Combobox für Aufbereitung
        CbxAufbereitung.Items.Add("Buchungssatz")
        CbxAufbereitung.Items.Add("Verrechnungskonto")

        'Combobox für Versteuerungsart und Zeitraum
        With CbxVersteuerungsArt
            ' Indexes 0, 1 and 2 match the fallback in EinstellungenImport, where the old
            ' SteuerSoll, SteuerIst and SteuerFrei flags map to Versteuerungsart 0, 1 and 2.
            .Items.Add("Soll")
            .Items.Add("Ist")
            .Items.Add("Frei")
        End With

        With CbxVersteuerungsZeitraum
            ' Indexes 0 to 2 match the Versteuerungszeitraum fallback built from the old monthly,
            ' quarterly and yearly flags.
            .Items.Add("Monatlich")
            .Items.Add("Quartal")
            .Items.Add("Jährlich")
        End With

        'Combobox für Dokumentenablage, Opverwaltung, Speichern, Dokumente Verschieben oder Kopieren
        With CbxDokumentenAblage
            ' Index 0 matches the DokFilesystem flag and index 1 matches the DokSBA flag in the
            ' Dokumentenablage fallback.
            .Items.Add("Filesystem")
            .Items.Add("SBA")
        End With

        With CbxOpverwaltung
            ' Index 0 is "Ja" because the fallback maps OpJa = 1 to OpVerwaltung 0 and OpNein = 1
            ' to 1.
            .Items.Add("Ja")
            .Items.Add("Nein")
        End With

        With CbxSpeichern
            ' AutoSpeichernJa = 1 maps to Speichern 0 and AutoSpeichernNein = 1 maps to 1, which
            ' matches this item order.
            .Items.Add("Automatisch")
            .Items.Add("Manuell")
        End With

        With cbxDokumenteBewegen
            ' DokumenteBewegen defaults to 0 when its settings line is absent, so the first entry
            ' is the default.
            .Items.Add("Kopieren")
            .Items.Add("Verschieben")
        End With

        ' The imports must run after every combo box has its items, because EinstellungenImport
        ' assigns SelectedIndex values. An empty combo box would make each of those assignments
        ' throw.
        Call LizenzTkoImport()
        Call ImportPfadangaben()
        Call EinstellungenImport()
        Call SkrImport()

        'Felder deaktivieren bzw. verstecken
        NeuToolStripButton.Enabled = False
        ÖffnenToolStripButton.Enabled = False
        ' These states are applied after the imports, so a control that was checked from the
        ' settings file still ends up disabled or hidden here, whatever the file said.
        GrbGrundBuchen.Visible = False
        OptDokDocuware.Enabled = False
        OptBuchenAuto.Enabled = False
        TxtPPathAddisonDaten.Enabled = False
        BtnPfadAddison.Visible = False
        TxtPPathAkteDaten.Text = ""
        TxtPPathAkteDaten.Enabled = False
        BtnPfadAkte.Visible = False
        ChkAusgabeHannibal.Visible = False
        TxtPathHannibalIDaten.Text = ""
        TxtPathHannibalIDaten.Visible = False
        BtnPfadHannibal.Visible = False
        LblHannibalDaten.Visible = False
        BtnPfadImport.Visible = False
        TxtPathImport.Enabled = False
        BtnPfadExport.Visible = False
        TxtPathExport.Enabled = False
        BtnFolderCreate.Enabled = False
        GrpMandantWJ.Enabled = False

        ' The skip checkboxes keep the Checked state loaded from the settings but cannot be
        ' changed by the user.
        ChkSkipBuchungen.Enabled = False
        ChkBoxSkipDebitoren.Enabled = False
        ChkBoxSkipKreditoren.Enabled = False
        ChkBoxSkipOpDeb.Enabled = False
        ChkBoxSkipOpKred.Enabled = False
        ChkBoxSkipOpSach.Enabled = False
        ChkBoxSkipSachkonten.Enabled = False


        ' The admin file in the licence folder unlocks administrative editing: the licence group,
        ' the encryption choice, the import and export path fields, and row editing in the SKR
        ' grid. This block runs last, so it overrides the import and export path states set above.
        If File.Exists(Path.Combine(PathLizenz, DateiAdmin)) Then
            GroupBoxLizenz.Enabled = True
            LblUebVerschluesselt.Visible = True
            ChkVerschluesseltJa.Visible = True
            ChkVerschluesseltNein.Visible = True
            BtnPfadImport.Visible = True
            TxtPathImport.Enabled = True
            BtnPfadExport.Visible = True
            TxtPathExport.Enabled = True
            With DgvSkr
                .ReadOnly = False
                .AllowUserToAddRows = True
            End With
        Else
            GroupBoxLizenz.Enabled = False
            LblUebVerschluesselt.Visible = False
            ChkVerschluesseltJa.Visible = False
            ChkVerschluesseltNein.Visible = False
            BtnPfadImport.Visible = False
            TxtPathImport.Enabled = False
            BtnPfadExport.Visible = False
            TxtPathExport.Enabled = False
            ' Without the admin file, the auxiliary tab page is taken out of the tab control
            ' completely, not just disabled.
            TabControl1.TabPages.Remove(TabPageHilfs)
            With DgvSkr
                .ReadOnly = True
                .AllowUserToAddRows = False
            End With
        End If

    End Sub

    ''' <summary>
    ''' Encodes text as Base64 over its system-default-encoding bytes. For example, "AB" gives the
    ''' bytes 65 and 66, which encode to "QUI=". Characters the default code page cannot represent
    ''' do not survive a later decode unchanged.
    ''' </summary>
    Private Function ToBase64(sText As String) As String
        Dim textBytes() As Byte = System.Text.Encoding.Default.GetBytes(sText)
        Return Convert.ToBase64String(textBytes)
    End Function

    ''' <summary>
    ''' This is the inverse of ToBase64 and is used for every line of the licence and settings
    ''' files. Input that is not valid Base64 throws a FormatException, which the callers' Catch
    ''' blocks turn into the invalid-file message.
    ''' </summary>
    Private Function FromBase64(sText As String) As String
        Dim binaryData() As Byte = System.Convert.FromBase64String(sText)
        Return System.Text.Encoding.Default.GetString(binaryData)
    End Function

#Region "Umgebung"
    ''' <summary>
    ''' Stores the environment name and, for the two recognised names, reads the installation path
    ''' from the 32-bit registry view under the local machine hive. It also sets Ausgabeformat to 0
    ''' or 1. For any other name, PathInstallation and Ausgabeformat keep their previous values. If
    ''' the key is missing, GetValue returns Nothing; if the key exists but the value does not, it
    ''' returns the empty-string default.
    ''' </summary>
    Sub SetUmgebung(Env As String)
        Umgebung = Env

        If Umgebung.Equals("Addison") Then
            PathInstallation = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "")
            Ausgabeformat = 0
        ElseIf Umgebung.Equals("Akte") Then
            ' Same registry key as the first branch, but a different value name. This branch
            ' selects output format 1.
            PathInstallation = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "WACDATEN", "")
            Ausgabeformat = 1
        End If
    End Sub
#End Region

#Region "Versionsnummern"
    'Anzeige Versionsnummer und Stand
    Private Sub Versionsnummern()
        ' Reads the version from the assembly info and the build date from the last-write time of
        ' the executable file in the application folder. GetFileInfo does not require the file to
        ' exist, so for a missing file the reported date comes from the FileInfo default.
        Dim lf As FileInfo
        ' The path is built from the executable's folder, so the working directory does not
        ' affect which file's date is read.
        lf = FileIO.FileSystem.GetFileInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Datenkonverter.exe"))
        TxtVersion.Text = My.Application.Info.Version.ToString
        ' The short date follows the current culture's format.
        TxtStand.Text = lf.LastWriteTime.ToShortDateString
    End Sub
#End Region

#Region "Lizenz-Datei einlesen"
    ''' <summary>
    ''' Reads the licence file line by line, decoding each line, and copies the first five entries
    ''' into the customer fields. Any failure, such as a missing file, a bad Base64 line or too few
    ''' lines, is caught and reported in one message box, and the form keeps loading.
    ''' </summary>
    Private Sub LizenzTkoImport()
        Dim listString As New List(Of String)
        Dim line As String

        Try
            Using objFilereader = FileIO.FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, DateiLizenz), Encoding.Default)
                ' Peek returns -1 at end of file, so every line, including empty ones, is decoded
                ' and added in file order.
                While objFilereader.Peek() <> -1
                    line = objFilereader.ReadLine()
                    listString.Add(FromBase64(line))
                End While
                objFilereader.Close()
            End Using

            ' With fewer than five lines, the first missing index throws. Fields already assigned
            ' keep their new text, and the rest stay unchanged.
            TxtKundenNr.Text = listString(0)
            TxtName1.Text = listString(1)
            TxtName2.Text = listString(2)
            TxtStrasse.Text = listString(3)
            TxtPlzOrt.Text = listString(4)
        Catch ex As Exception
            MessageBox.Show("Ungültige Datei " & vbCrLf & vbCrLf & DateiLizenz & vbCrLf & vbCrLf & "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "Einstellungen einlesen"
    ''' <summary>
    ''' Decodes the settings file into a list whose positions are fixed. It then assigns the shared
    ''' setting members and reflects them on checkboxes, option buttons and combo boxes. An error
    ''' anywhere stops the rest of the method and shows the invalid-file message.
    ''' </summary>
    Private Sub EinstellungenImport()
        Dim listString As New List(Of String)
        Dim line As String
        Try
            Using objFilereader = FileIO.FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, DateiEinstellungen), Encoding.Default)
                While objFilereader.Peek() <> -1
                    line = objFilereader.ReadLine()
                    listString.Add(FromBase64(line))
                End While
                objFilereader.Close()
            End Using

            ' Positions 0 to 36 are required. A file with fewer lines fails here and goes straight
            ' to the outer Catch. Positions 16 to 18 and 39 are not assigned by this method.
            ExportFormatAddison = listString(0)
            ExportFormatAkte = listString(1)
            ExportFormatHannibal = listString(2)
            ExportFormatCsv = listString(3)
            ExportFormatTxt = listString(4)
            DokDocuware = listString(5)
            DokFilesystem = listString(6)
            DokSBA = listString(7)
            MergenTiff = listString(8)
            AutoSpeichernJa = listString(9)
            AutoSpeichernNein = listString(10)
            BuchenAutomatisch = listString(11)
            BuchenManuell = listString(12)
            VerschluesseltJa = listString(13)
            VerschluesseltNein = listString(14)
            EncodingFormat = listString(15)
            SkipDebitoren = listString(19)
            SkipKreditoren = listString(20)
            SkipSachkonten = listString(21)
            SkipBuchungen = listString(22)
            SkipSusaSach = listString(23)
            SkipSusaDeb = listString(24)
            SkipSusaKred = listString(25)
            SkipOpSach = listString(26)
            SkipOpDeb = listString(27)
            SkipOpKred = listString(28)
            OpJa = listString(29)
            OpNein = listString(30)
            SteuerSoll = listString(31)
            SteuerIst = listString(32)
            SteuerFrei = listString(33)
            SteuerMonatlich = listString(34)
            SteuerQuartal = listString(35)
            SteuerJaehrlich = listString(36)

            ' Positions from 37 on are optional. A missing line makes the index throw, and the
            ' inner Catch applies a default or derives the value from older flags. This keeps
            ' shorter settings files readable.
            Try
                AufbereitungBuchungssatz = listString(37)
            Catch ex As Exception
                AufbereitungBuchungssatz = 0
            End Try

            Try
                AufbereitungKontenblatt = listString(38)
            Catch ex As Exception
                AufbereitungKontenblatt = 1
            End Try

            ' Example: a file with only 38 lines has no position 40. If AufbereitungBuchungssatz
            ' is 1, Aufbereitung becomes 0. If neither flag is 1, Aufbereitung keeps its previous
            ' value.
            Try
                Aufbereitung = listString(40)
            Catch ex As Exception
                If AufbereitungBuchungssatz = 1 Then
                    Aufbereitung = 0
                ElseIf AufbereitungKontenblatt = 1 Then
                    Aufbereitung = 1
                End If
            End Try

            ' Derives the tax type from the three older option flags and checks them in the order
            ' Soll, Ist, Frei, so the first flag equal to 1 wins.
            Try
                Versteuerungsart = listString(41)
            Catch ex As Exception
                If SteuerSoll = 1 Then
                    Versteuerungsart = 0
                ElseIf SteuerIst = 1 Then
                    Versteuerungsart = 1
                ElseIf SteuerFrei = 1 Then
                    Versteuerungsart = 2
                End If
            End Try

            Try
                Versteuerungszeitraum = listString(42)
            Catch ex As Exception
                If SteuerMonatlich = 1 Then
                    Versteuerungszeitraum = 0
                ElseIf SteuerQuartal = 1 Then
                    Versteuerungszeitraum = 1
                ElseIf SteuerJaehrlich = 1 Then
                    Versteuerungszeitraum = 2
                End If
            End Try

            ' The DokDocuware flag is not part of this fallback. Only the file-system and second
            ' storage flags map to an index.
            Try
                Dokumentenablage = listString(43)
            Catch ex As Exception
                If DokFilesystem = 1 Then
                    Dokumentenablage = 0
                ElseIf DokSBA = 1 Then
                    Dokumentenablage = 1
                End If
            End Try

            Try
                OpVerwaltung = listString(44)
            Catch ex As Exception
                If OpJa = 1 Then
                    OpVerwaltung = 0
                ElseIf OpNein = 1 Then
                    OpVerwaltung = 1
                End If
            End Try

            Try
                Speichern = listString(45)
            Catch ex As Exception
                If AutoSpeichernJa = 1 Then
                    Speichern = 0
                ElseIf AutoSpeichernNein = 1 Then
                    Speichern = 1
                End If
            End Try

            ' Both mandant checks default to 1, which means the warning checkbox is on when the
            ' file predates these positions.
            Try
                PruefMandantImport = listString(46)
            Catch ex As Exception
                PruefMandantImport = 1
            End Try

            Try
                PruefMandantExport = listString(47)
            Catch ex As Exception
                PruefMandantExport = 1
            End Try

            Try
                DokumenteBewegen = listString(48)
            Catch ex As Exception
                DokumenteBewegen = 0
            End Try

            ' Each flag pair maps 0 to unchecked and 1 to checked. Any other value leaves the
            ' control as it was.
            If AutoSpeichernJa = 0 Then
                OptAutoSpeichernJa.Checked = False
            ElseIf AutoSpeichernJa = 1 Then
                OptAutoSpeichernJa.Checked = True
            End If

            If AutoSpeichernNein = 0 Then
                OptAutoSpeichernNein.Checked = False
            ElseIf AutoSpeichernNein = 1 Then
                OptAutoSpeichernNein.Checked = True
            End If

            If ExportFormatAddison = 0 Then
                ChkAusgabeAddison.Checked = False
            ElseIf ExportFormatAddison = 1 Then
                ChkAusgabeAddison.Checked = True
            End If

            If ExportFormatCsv = 0 Then
                ChkAusgabeCsv.Checked = False
            ElseIf ExportFormatCsv = 1 Then
                ChkAusgabeCsv.Checked = True
            End If

            If ExportFormatTxt = 0 Then
                ChkAusgabeTxt.Checked = False
            ElseIf ExportFormatTxt = 1 Then
                ChkAusgabeTxt.Checked = True
            End If

            If ExportFormatAkte = 0 Then
                ChkAusgabeAkte.Checked = False
            ElseIf ExportFormatAkte = 1 Then
                ChkAusgabeAkte.Checked = True
            End If

            If ExportFormatHannibal = 0 Then
                ChkAusgabeHannibal.Checked = False
            ElseIf ExportFormatHannibal = 1 Then
                ChkAusgabeHannibal.Checked = True
            End If

            If DokDocuware = 0 Then
                OptDokDocuware.Checked = False
            ElseIf DokDocuware = 1 Then
                OptDokDocuware.Checked = True
            End If

            If DokFilesystem = 0 Then
                OptDokFilesystem.Checked = False
            ElseIf DokFilesystem = 1 Then
                OptDokFilesystem.Checked = True
            End If

            If DokSBA = 0 Then
                OptDokSBA.Checked = False
            ElseIf DokSBA = 1 Then
                OptDokSBA.Checked = True
            End If

            If MergenTiff = 0 Then
                ChkMergenTiff.Checked = False
            ElseIf MergenTiff = 1 Then
                ChkMergenTiff.Checked = True
            End If

            If BuchenAutomatisch = 0 Then
                OptBuchenAuto.Checked = False
            ElseIf BuchenAutomatisch = 1 Then
                OptBuchenAuto.Checked = True
            End If

            If BuchenManuell = 0 Then
                OptBuchenManuell.Checked = False
            ElseIf BuchenManuell = 1 Then
                OptBuchenManuell.Checked = True
            End If

            If VerschluesseltJa = 0 Then
                ChkVerschluesseltJa.Checked = False
            ElseIf VerschluesseltJa = 1 Then
                ChkVerschluesseltJa.Checked = True
            End If

            If VerschluesseltNein = 0 Then
                ChkVerschluesseltNein.Checked = False
            ElseIf VerschluesseltNein = 1 Then
                ChkVerschluesseltNein.Checked = True
            End If

            ' Each SelectedIndex must be within the items added in Form1_Load or -1. A value
            ' outside that range throws, and every assignment after it in this method is skipped.
            CbxAusgabeformat.SelectedIndex = Ausgabeformat
            CbxAufbereitung.SelectedIndex = Aufbereitung
            CbxVersteuerungsArt.SelectedIndex = Versteuerungsart
            CbxVersteuerungsZeitraum.SelectedIndex = Versteuerungszeitraum
            CbxDokumentenAblage.SelectedIndex = Dokumentenablage
            cbxDokumenteBewegen.SelectedIndex = DokumenteBewegen
            CbxOpverwaltung.SelectedIndex = OpVerwaltung
            CbxSpeichern.SelectedIndex = Speichern

            If PruefMandantImport = 1 Then
                ChkMeldungBeiImport.Checked = True
            ElseIf PruefMandantImport = 0 Then
                ChkMeldungBeiImport.Checked = False
            End If

            If PruefMandantExport = 1 Then
                ChkMeldungBeiExport.Checked = True
            ElseIf PruefMandantExport = 0 Then
                ChkMeldungBeiExport.Checked = False
            End If

            ' EncodingFormat selects one of the eight encoding names by position.
            CbxFormatEncoding.SelectedIndex = EncodingFormat

            ' The mandant number and fiscal year are always set to these fixed defaults and are
            ' not read from the settings file.
            TxtMandant.Text = "99999"
            Dim Jahr As Long
            ' The fiscal year defaults to the previous calendar year. In year N, the fields show
            ' 01.01.(N-1) and 31.12.(N-1).
            Jahr = Today.Year - 1

            TxtWjVon.Text = ("01.01." & Jahr)
            TxtWjBis.Text = ("31.12." & Jahr)

            ' The skip flags also set their checkboxes, which Form1_Load has already disabled, so
            ' these values are shown but cannot be edited.
            If SkipDebitoren = 0 Then
                ChkBoxSkipDebitoren.Checked = False
            ElseIf SkipDebitoren = 1 Then
                ChkBoxSkipDebitoren.Checked = True
            End If

            If SkipKreditoren = 0 Then
                ChkBoxSkipKreditoren.Checked = False
            ElseIf SkipKreditoren = 1 Then
                ChkBoxSkipKreditoren.Checked = True
            End If

            If SkipSachkonten = 0 Then
                ChkBoxSkipSachkonten.Checked = False
            ElseIf SkipSachkonten = 1 Then
                ChkBoxSkipSachkonten.Checked = True
            End If

            If SkipBuchungen = 0 Then
                ChkSkipBuchungen.Checked = False
            ElseIf SkipBuchungen = 1 Then
                ChkSkipBuchungen.Checked = True
            End If

            If SkipSusaSach = 0 Then
                ChkSkipSusaSach.Checked = False
            ElseIf SkipSusaSach = 1 Then
                ChkSkipSusaSach.Checked = True
            End If

            If SkipSusaDeb = 0 Then
                ChkBoxSkipSusaDeb.Checked = False
            ElseIf SkipSusaDeb = 1 Then
                ChkBoxSkipSusaDeb.Checked = True
            End If

            If SkipSusaKred = 0 Then
                ChkBoxSkipSusaKred.Checked = False
            ElseIf SkipSusaKred = 1 Then
                ChkBoxSkipSusaKred.Checked = True
            End If

            If SkipOpSach = 0 Then
                ChkBoxSkipOpSach.Checked = False
            ElseIf SkipOpSach = 1 Then
                ChkBoxSkipOpSach.Checked = True
            End If

            If SkipOpDeb = 0 Then
                ChkBoxSkipOpDeb.Checked = False
            ElseIf SkipOpDeb = 1 Then
                ChkBoxSkipOpDeb.Checked = True
            End If

            If SkipOpKred = 0 Then
                ChkBoxSkipOpKred.Checked = False
            ElseIf SkipOpKred = 1 Then
                ChkBoxSkipOpKred.Checked = True
            End If

            If OpJa = 0 Then
                OptOpJa.Checked = False
            ElseIf OpJa = 1 Then
                OptOpJa.Checked = True
            End If

            If OpNein = 0 Then
                OptOpNein.Checked = False
            ElseIf OpNein = 1 Then
                OptOpNein.Checked = True
            End If

            If SteuerSoll = 0 Then
                OptSteuerSoll.Checked = False
            ElseIf SteuerSoll = 1 Then
                OptSteuerSoll.Checked = True
            End If

            If SteuerIst = 0 Then
                OptSteuerIst.Checked = False
            ElseIf SteuerIst = 1 Then
                OptSteuerIst.Checked = True
            End If

            If SteuerFrei = 0 Then
                OptSteuerFrei.Checked = False
            ElseIf SteuerFrei = 1 Then
                OptSteuerFrei.Checked = True
            End If

            If SteuerMonatlich = 0 Then
                OptSteuerMonatlich.Checked = False
            ElseIf SteuerMonatlich = 1 Then
                OptSteuerMonatlich.Checked = True
            End If

            If SteuerQuartal = 0 Then
                OptSteuerQuartal.Checked = False
            ElseIf SteuerQuartal = 1 Then
                OptSteuerQuartal.Checked = True
            End If

            If SteuerJaehrlich = 0 Then
                OptSteuerJaehrlich.Checked = False
            ElseIf SteuerJaehrlich = 1 Then
                OptSteuerJaehrlich.Checked = True
            End If

            ' AufbereitungBuchungssatz and AufbereitungKontenblatt keep the defaults 0 and 1 from
            ' their inner Catch blocks when their lines are missing. In that case the
            ' account-sheet option ends up checked.
            If AufbereitungBuchungssatz = 0 Then
                OptBuchungssatz.Checked = False
            ElseIf AufbereitungBuchungssatz = 1 Then
                OptBuchungssatz.Checked = True
            End If

            If AufbereitungKontenblatt = 0 Then
                OptKontenblatt.Checked = False
            ElseIf AufbereitungKontenblatt = 1 Then
                OptKontenblatt.Checked = True
            End If

        Catch ex As Exception
            MessageBox.Show("Ungültige Datei " & vbCrLf & vbCrLf & DateiEinstellungen & vbCrLf & vbCrLf & "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
