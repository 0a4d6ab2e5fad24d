' Reads the form's saved state from files and the registry into its controls. SetUmgebung sets
' PathInstallation from the registry, and ImportPfadangaben builds the Addison data folder from
' it, so the folder only reflects the environment if SetUmgebung runs first. The licence, settings
' and SKR files are read from PathLizenz one line at a time, each line passed through FromBase64;
' skr.ini falls back to plain text. The path file is read from PathToolBoxData as plain text.
' Every importer catches its exceptions and shows only the stack trace, so a failure can leave the
' controls partly set.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Only "Addison" and "Akte" set PathInstallation, and String.Equals compares case-sensitively.
    ''' Any other value leaves the previous path in place.
    ''' </summary>
    Public Sub SetUmgebung(ByVal Env As String)
        ' Umgebung is stored even when neither name matches, so it can name an environment that
        ' PathInstallation was never set for. A Nothing Env makes the Equals call throw
        ' NullReferenceException.
        Umgebung = Env
        If Umgebung.Equals("Addison") Then
            ' The WOW6432Node key is the 32-bit registry view on 64-bit Windows. Registry.GetValue
            ' returns the "" default when the value name is absent and Nothing when the key itself
            ' does not exist; the If turns both into "".
            PathInstallation = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", ""), "")
        ElseIf Umgebung.Equals("Akte") Then
            ' Both environments read the same Destinations key, and only the value name differs
            ' between them.
            PathInstallation = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "WACDATEN", ""), "")

        End If

    End Sub
    ''' <summary>
    ''' Loads the licence holder's five fields from Lizenz.tko, one FromBase64 line each, in fixed
    ''' order.
    ''' </summary>
    Private Sub LizenzTkoImport()
        ' The name is relative, and both the existence check and the read combine it with
        ' PathLizenz.
        Dim sDatei As String = "Lizenz.tko"
        Dim sLine As String
        Dim listLizenzDaten As New List(Of String)
        'Lizenzdatei einlesen
        If System.IO.File.Exists(Path.Combine(PathLizenz, sDatei)) Then
            Try
                ' Using disposes the reader even when FromBase64 throws partway through the file.
                Using TextDatei = FileSystem.OpenTextFileReader(Path.Combine(PathLizenz, sDatei), System.Text.Encoding.Default)

                    ' Peek returns -1 only at the end of the stream, so blank lines are also read
                    ' and decoded. If decoding throws, the Catch runs before any textbox is
                    ' changed.
                    Do While TextDatei.Peek <> -1
                        sLine = TextDatei.ReadLine
                        listLizenzDaten.Add(FromBase64(sLine))
                    Loop
                    TextDatei.Close()
                End Using

                ' Fields are positional. If there are fewer than five lines, the boxes before the
                ' first missing index are filled, later ones keep their values, and only the stack
                ' trace is shown.
                TxtKundenNr.Text = listLizenzDaten(0)
                TxtName1.Text = listLizenzDaten(1)
                TxtName2.Text = listLizenzDaten(2)
                TxtStrasse.Text = listLizenzDaten(3)
                ' Any lines after the fifth are read and decoded but never used.
                TxtPlzOrt.Text = listLizenzDaten(4)
            Catch ex As Exception
                ' Only the stack trace is shown, so the user sees where the load failed but not
                ' the exception message.
                MessageBox.Show(ex.StackTrace)
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Loads the conversion settings, one FromBase64 line per setting, and sets the option controls
    ''' from them.
    ''' </summary>
    Private Sub EinstellungenImport()
        ' This file sits in the PathLizenz folder next to Lizenz.tko and uses the same
        ' line-by-line FromBase64 encoding.
        Dim sDatei As String = "EinstellungenArchivDVDKonverter.ini"
        ' Holds the decoded setting lines, where each list index is the line number counted from
        ' 0.
        Dim listLizenzDaten As New List(Of String)
        Dim sLine As String
        Dim iAusgabeformat As Long
        Dim iAufbereitung As Long
        Dim iVersteuerungsart As Long
        Dim iVersteuerungszeitraum As Long
        Dim iDokumentenablage As Long
        Dim iDokumentenbewegen As Long
        Dim iOpverwaltung As Long
        Dim iSpeichern As Long


        ' Without the settings file, every control keeps its designer state and no message is
        ' shown.
        If System.IO.File.Exists(Path.Combine(PathLizenz, sDatei)) Then
            Try
                Dim strAusgabeHannibal As String
                Dim sKontenblatt As String
                Dim sBuchungssatz As String
                Dim sAusgabeAddison As String
                Dim sAusgabeCSV As String
                Dim sAusgabeTxt As String
                Dim sAusgabeAkte As String
                Dim strMeldungImport As String
                Dim strMeldungExport As String


                ' Decoding happens while reading, so a line that FromBase64 rejects stops the load
                ' before any control is touched.
                Using TextDatei = FileSystem.OpenTextFileReader(Path.Combine(PathLizenz, sDatei), System.Text.Encoding.Default)

                    Do While TextDatei.Peek <> -1
                        sLine = TextDatei.ReadLine
                        listLizenzDaten.Add(FromBase64(sLine))
                    Loop
                    TextDatei.Close()
                End Using


                ' Indexes 0 to 36 are read without guards. A file with fewer than 37 lines throws
                ' ArgumentOutOfRangeException here, and the outer Catch runs before any control
                ' changes.
                sAusgabeAddison = listLizenzDaten(0)
                sAusgabeAkte = listLizenzDaten(1)

                strAusgabeHannibal = listLizenzDaten(2)
                sAusgabeCSV = listLizenzDaten(3)
                sAusgabeTxt = listLizenzDaten(4)

                Dim sDokDocuware As String = listLizenzDaten(5)
                Dim sDokFilesystem As String = listLizenzDaten(6)
                Dim sDokSBA As String = listLizenzDaten(7)
                Dim sMergenTiff As String = listLizenzDaten(8)

                Dim sAutoSpecJa As String = listLizenzDaten(9)
                Dim sAutoSpecNein As String = listLizenzDaten(10)

                Dim sBuchenAuto As String = listLizenzDaten(11)
                Dim sBuchenManuell As String = listLizenzDaten(12)
                Dim sVerschluesseltJa As String = listLizenzDaten(13)
                Dim sVerschluesseltNein As String = listLizenzDaten(14)
                ' Converted to Long on assignment. Non-numeric text throws here, and no control is
                ' loaded.
                Dim iFormatEncoding As Long = listLizenzDaten(15)

                Dim strMandant As String = listLizenzDaten(16)
                Dim strWjVon As String = listLizenzDaten(17)
                Dim strWjBis As String = listLizenzDaten(18)
                Dim sSkipDebitoren As String = listLizenzDaten(19)
                Dim sSkipKreditoren As String = listLizenzDaten(20)
                Dim sSkipSachkonten As String = listLizenzDaten(21)
                Dim sSkipBuchungen As String = listLizenzDaten(22)
                Dim sSkipSusaSach As String = listLizenzDaten(23)
                Dim sSkipSusaDeb As String = listLizenzDaten(24)
                Dim sSkipSusaKred As String = listLizenzDaten(25)
                Dim sSkipOpSach As String = listLizenzDaten(26)
                Dim sSkipOpDeb As String = listLizenzDaten(27)
                Dim sSkipOpKred As String = listLizenzDaten(28)

                Dim sOpJa As String = listLizenzDaten(29)
                Dim sOpNein As String = listLizenzDaten(30)

                Dim sSteuerZeitraumSoll As String = listLizenzDaten(31)
                Dim sSteuerZeitraumIst As String = listLizenzDaten(32)
                Dim sSteuerFrei As String = listLizenzDaten(33)
                Dim sVersteuerungsMonatlich As String = listLizenzDaten(34)
                Dim sVersteuerungsQuartal As String = listLizenzDaten(35)
                Dim sVersteuerungsJaehrlich As String = listLizenzDaten(36)

                Try
                    sBuchungssatz = listLizenzDaten(37)
                Catch ex As Exception
                    sBuchungssatz = "0"
                End Try
                Try
                    sKontenblatt = listLizenzDaten(38)
                Catch ex As Exception
                    sKontenblatt = "1"
                End Try
                ' This must run after sBuchungssatz and sKontenblatt have been set above, because
                ' the fallback reads them.
                Try
                    ' The string converts to Long on assignment. Non-numeric text throws
                    ' InvalidCastException, which is also caught here, so a garbled index falls
                    ' back to the derived value just as a missing line does.
                    iAufbereitung = listLizenzDaten(40)
                Catch ex As Exception
                    ' Comparing a String with 1 converts the string to a number. A non-numeric
                    ' flag throws inside this Catch and ends the whole load in the outer Catch. If
                    ' neither flag is "1", iAufbereitung stays 0.
                    If sBuchungssatz = 1 Then
                        iAufbereitung = 1
                    ElseIf sKontenblatt = 1 Then
                        iAufbereitung = 0
                    End If

                End Try
                Try
                    ' The fallback maps Soll to 0, Ist to 1 and Frei to 2. For example, with only
                    ' the Ist flag set to "1", the index becomes 1.
                    iVersteuerungsart = listLizenzDaten(41)
                Catch ex As Exception
                    If sSteuerZeitraumSoll = 1 Then
                        iVersteuerungsart = 0
                    ElseIf sSteuerZeitraumIst = 1 Then
                        iVersteuerungsart = 1
                    ElseIf sSteuerFrei = 1 Then
                        iVersteuerungsart = 2
                    End If

                End Try

                Try
                    ' Same pattern for the period: Monatlich gives 0, Quartal 1, Jaehrlich 2, and
                    ' 0 when none is set.
                    iVersteuerungszeitraum = listLizenzDaten(42)
                Catch ex As Exception
                    If sVersteuerungsMonatlich = 1 Then
                        iVersteuerungszeitraum = 0
                    ElseIf sVersteuerungsQuartal = 1 Then
                        iVersteuerungszeitraum = 1
                    ElseIf sVersteuerungsJaehrlich = 1 Then
                        iVersteuerungszeitraum = 2
                    End If


                End Try
                Try
                    iDokumentenablage = listLizenzDaten(43)
                Catch ex As Exception
                    ' Only Filesystem (0) and SBA (1) are mapped here. With only the Docuware flag
                    ' set, the index stays 0.
                    If sDokFilesystem = 1 Then
                        iDokumentenablage = 0
                    ElseIf sDokSBA = 1 Then
                        iDokumentenablage = 1
                    End If


                End Try
                Try
                    ' Index 1 means Ja here, so OpJa "1" gives 1 and OpNein "1" gives 0.
                    iOpverwaltung = listLizenzDaten(44)
                Catch ex As Exception
                    If sOpJa = 1 Then
                        iOpverwaltung = 1
                    ElseIf sOpNein = 1 Then
                        iOpverwaltung = 0
                    End If

                End Try
                Try
                    ' Auto-save follows the same rule: the Ja flag gives 1 and the Nein flag gives
                    ' 0.
                    iSpeichern = listLizenzDaten(45)
                Catch ex As Exception
                    If sAutoSpecJa = 1 Then
                        iSpeichern = 1
                    ElseIf sAutoSpecNein = 1 Then
                        iSpeichern = 0
                    End If

                End Try
                Try
                    strMeldungImport = listLizenzDaten(46)
                Catch ex As Exception
                    strMeldungImport = "1"
                End Try
                Try
                    strMeldungExport = listLizenzDaten(47)
                Catch ex As Exception
                    strMeldungExport = "1"
                End Try
                Try
                    iDokumentenbewegen = listLizenzDaten(48)
                Catch ex As Exception
                    iDokumentenbewegen = 0

                End Try

                ' Each flag maps "0" to unchecked and "1" to checked. Any other number leaves the
                ' control as it was, and non-numeric text throws and stops the rest of the load.
                If sAutoSpecJa = 0 Then
                    ' The flags are applied in a different order from their lines in the file. The
                    ' first non-numeric flag in this order decides which controls have already
                    ' been set when the load stops.
                    OptAutoSpeichernJa.Checked = False
                ElseIf sAutoSpecJa = 1 Then
                    OptAutoSpeichernJa.Checked = True
                End If
                If sAutoSpecNein = 0 Then
                    OptAutoSpeichernNein.Checked = False
                ElseIf sAutoSpecNein = 1 Then
                    OptAutoSpeichernNein.Checked = True
                End If

                If sAusgabeAddison = 0 Then
                    ChkAusgabeAddison.Checked = False
                ElseIf sAusgabeAddison = 1 Then
                    ChkAusgabeAddison.Checked = True
                End If
                If sAusgabeCSV = 0 Then
                    ChkAusgabeCsv.Checked = False
                ElseIf sAusgabeCSV = 1 Then
                    ChkAusgabeCsv.Checked = True
                End If
                If sAusgabeTxt = 0 Then
                    ChkAusgabeTxt.Checked = False
                ElseIf sAusgabeTxt = 1 Then
                    ChkAusgabeTxt.Checked = True
                End If
                If sAusgabeAkte = 0 Then
                    ChkAusgabeAkte.Checked = False
                ElseIf sAusgabeAkte = 1 Then
                    ChkAusgabeAkte.Checked = True
                End If
                If strAusgabeHannibal = 0 Then
                    ChkAusgabeHannibal.Checked = False
                ElseIf strAusgabeHannibal = 1 Then
                    ChkAusgabeHannibal.Checked = True
                End If

                ' Each of the three storage flags is applied on its own. Whichever ones are "1"
                ' get checked, and the stored combo index chosen earlier is set separately below.
                If sDokDocuware = 0 Then
                    OptDokDocuware.Checked = False
                ElseIf sDokDocuware = 1 Then
                    OptDokDocuware.Checked = True
                End If
                If sDokFilesystem = 0 Then
                    OptDokFilesystem.Checked = False
                ElseIf sDokFilesystem = 1 Then
                    OptDokFilesystem.Checked = True
                End If
                If sDokSBA = 0 Then
                    OptDokSBA.Checked = False
                ElseIf sDokSBA = 1 Then
                    OptDokSBA.Checked = True
                End If

                If sMergenTiff = 0 Then
                    ChkMergenTiff.Checked = False
                ElseIf sMergenTiff = 1 Then
                    ChkMergenTiff.Checked = True
                End If

                If sBuchenAuto = 0 Then
                    OptBuchenAuto.Checked = False
                ElseIf sBuchenAuto = 1 Then
                    OptBuchenAuto.Checked = True
                End If
                If sBuchenManuell = 0 Then
                    OptBuchenManuell.Checked = False
                ElseIf sBuchenManuell = 1 Then
                    OptBuchenManuell.Checked = True
                End If

                ' The Ja and Nein checkboxes are independent, so a file can leave both checked or
                ' both unchecked.
                If sVerschluesseltJa = 0 Then
                    ChkVerschluesseltJa.Checked = False
                ElseIf sVerschluesseltJa = 1 Then
                    ChkVerschluesseltJa.Checked = True

                End If
                If sVerschluesseltNein = 0 Then
                    ChkVerschluesseltNein.Checked = False
                ElseIf sVerschluesseltNein = 1 Then
                    ChkVerschluesseltNein.Checked = True
                End If

                ' SelectedIndex throws when the stored number is outside the item range. That
                ' aborts everything from here on, so the message checkboxes, Mandant, Wj fields,
                ' skip options and tax options stay unset.
                CbxAusgabeformat.SelectedIndex = iAusgabeformat
                ' The derived indexes are 0 to 2, and a stored line may hold any number. A value
                ' of -1 clears the selection without throwing.
                CbxAufbereitung.SelectedIndex = iAufbereitung
                CbxVersteuerungsArt.SelectedIndex = iVersteuerungsart
                CbxVersteuerungsZeitraum.SelectedIndex = iVersteuerungszeitraum
                CbxDokumentenAblage.SelectedIndex = iDokumentenablage
                cbxDokumenteBewegen.SelectedIndex = iDokumentenbewegen
                CbxOpverwaltung.SelectedIndex = iOpverwaltung
                CbxSpeichern.SelectedIndex = iSpeichern


                If strMeldungImport = 1 Then
                    ChkMeldungBeiImport.Checked = True
                ElseIf strMeldungImport = 0 Then
                    ChkMeldungBeiImport.Checked = False
                End If
                If strMeldungExport = 1 Then
                    ChkMeldungBeiExport.Checked = True
                ElseIf strMeldungExport = 0 Then
                    ChkMeldungBeiExport.Checked = False
                End If

                ' The encoding index is set after the message checkboxes. If this index is out of
                ' range, those boxes are already set but Mandant and everything after it are not.
                CbxFormatEncoding.SelectedIndex = iFormatEncoding

                ' An empty line leaves the textbox empty, because no conversion or check is
                ' applied.
                TxtMandant.Text = strMandant
                TxtWjVon.Text = strWjVon
                TxtWjBis.Text = strWjBis
                If sSkipDebitoren = 0 Then
                    ChkBoxSkipDebitoren.Checked = False
                ElseIf sSkipDebitoren = 1 Then
                    ChkBoxSkipDebitoren.Checked = True
                End If
                If sSkipKreditoren = 0 Then
                    ChkBoxSkipKreditoren.Checked = False
                ElseIf sSkipKreditoren = 1 Then
                    ChkBoxSkipKreditoren.Checked = True
                End If
                If sSkipSachkonten = 0 Then
                    ChkBoxSkipSachkonten.Checked = False
                ElseIf sSkipSachkonten = 1 Then
                    ChkBoxSkipSachkonten.Checked = True
                End If
                If sSkipBuchungen = 0 Then
                    ChkSkipBuchungen.Checked = False
                ElseIf sSkipBuchungen = 1 Then
                    ChkSkipBuchungen.Checked = True
                End If
                If sSkipSusaSach = 0 Then
                    ChkSkipSusaSach.Checked = False
                ElseIf sSkipSusaSach = 1 Then
                    ChkSkipSusaSach.Checked = True
                End If
                If sSkipSusaDeb = 0 Then
                    ChkBoxSkipSusaDeb.Checked = False
                ElseIf sSkipSusaDeb = 1 Then
                    ChkBoxSkipSusaDeb.Checked = True
                End If
                If sSkipSusaKred = 0 Then
                    ChkBoxSkipSusaKred.Checked = False
                ElseIf sSkipSusaKred = 1 Then
                    ChkBoxSkipSusaKred.Checked = True
                End If
                If sSkipOpSach = 0 Then
                    ChkBoxSkipOpSach.Checked = False
                ElseIf sSkipOpSach = 1 Then
                    ChkBoxSkipOpSach.Checked = True
                End If
                If sSkipOpDeb = 0 Then
                    ChkBoxSkipOpDeb.Checked = False
                ElseIf sSkipOpDeb = 1 Then
                    ChkBoxSkipOpDeb.Checked = True
                End If
                If sSkipOpKred = 0 Then
                    ChkBoxSkipOpKred.Checked = False
                ElseIf sSkipOpKred = 1 Then
                    ChkBoxSkipOpKred.Checked = True
                End If
                ' The Op, tax and Buchungssatz/Kontenblatt options are applied last, so any
                ' earlier throw leaves them as they were.
                If sOpJa = 0 Then
                    OptOpJa.Checked = False
                ElseIf sOpJa = 1 Then
                    OptOpJa.Checked = True
                End If
                If sOpNein = 0 Then
                    OptOpNein.Checked = False
                ElseIf sOpNein = 1 Then
                    OptOpNein.Checked = True
                End If
                If sSteuerZeitraumSoll = 0 Then
                    OptSteuerSoll.Checked = False
                ElseIf sSteuerZeitraumSoll = 1 Then
                    OptSteuerSoll.Checked = True
                End If
                If sSteuerZeitraumIst = 0 Then
                    OptSteuerIst.Checked = False
                ElseIf sSteuerZeitraumIst = 1 Then
                    OptSteuerIst.Checked = True
                End If
                If sSteuerFrei = 0 Then
                    OptSteuerFrei.Checked = False
                ElseIf sSteuerFrei = 1 Then
                    OptSteuerFrei.Checked = True
                End If
                If sVersteuerungsMonatlich = 0 Then
                    OptSteuerMonatlich.Checked = False
                ElseIf sVersteuerungsMonatlich = 1 Then
                    OptSteuerMonatlich.Checked = True
                End If
                If sVersteuerungsQuartal = 0 Then
                    OptSteuerQuartal.Checked = False
                ElseIf sVersteuerungsQuartal = 1 Then
                    OptSteuerQuartal.Checked = True
                End If
                If sVersteuerungsJaehrlich = 0 Then
                    OptSteuerJaehrlich.Checked = False
                ElseIf sVersteuerungsJaehrlich = 1 Then
                    OptSteuerJaehrlich.Checked = True
                End If
                If sBuchungssatz = 0 Then
                    OptBuchungssatz.Checked = False
                ElseIf sBuchungssatz = 1 Then
                    OptBuchungssatz.Checked = True
                End If
                If sKontenblatt = 0 Then
                    OptKontenblatt.Checked = False
                ElseIf sKontenblatt = 1 Then
                    OptKontenblatt.Checked = True
                End If


            Catch ex As Exception
                ' Controls set before the failing line keep their new values, so the form can show
                ' a mix of loaded and designer values.
                MessageBox.Show(ex.StackTrace)
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Builds the mapping table with 32 columns and fills it from skr.ini. The file may be
    ''' FromBase64-encoded or plain text.
    ''' </summary>
    Private Sub SkrImport()
        ' A new table is created on every call, so the columns are always added and the grid is
        ' rebound to a fresh table below.
        Dim tblSKR As New DataTable
        Dim zBsKSkr As New BindingSource
        Dim sDatei As String = "skr.ini"
        ' iCount is the list index of the line being turned into a row.
        Dim iCount As Long
        Dim listLizenzDaten As New List(Of String)
        Dim SplitArray() As String
        Dim strSkr As String
        Dim strFordLL As String
        Dim strVerbLL As String
        Dim strSvSach As String
        Dim strSvDeb As String
        Dim strSvKred As String
        Dim strVerrechkto As String
        Dim strDiffSachkto As String
        Dim strDiffDebkto As String
        Dim strDiffKredkto As String
        Dim strAltSvSach1 As String
        Dim strAltSvDeb1 As String
        Dim strAltSvKred1 As String
        Dim strSachktoVon As String
        Dim strSackktoBis As String
        Dim strDebitorVon As String
        Dim strDebitorBis As String
        Dim strKreditorVon As String
        Dim strKreditorBis As String
        Dim strOpDebitoren As String
        Dim strOpKreditoren As String
        Dim strOpSachkonten As String
        Dim strAltSvSach2 As String
        Dim strAltSvDeb2 As String
        Dim strAltSvKred2 As String
        Dim strFrei1 As String
        Dim strFrei2 As String
        Dim strFrei3 As String
        Dim strFrei4 As String
        Dim strFrei5 As String
        Dim strFrei6 As String
        Dim strFrei7 As String

        ' The table is new and has no rows yet, so this Clear leaves it unchanged.
        tblSKR.Rows.Clear()

        If Not tblSKR.Columns.Contains("Skr") Then
            With tblSKR
                ' Column order defines the field positions. Skr, the six Von/Bis columns and the
                ' last seven columns hold strings, and every other column holds Double.
                .Columns.Add("Skr", Type.GetType("System.String"))
                .Columns.Add("FordLL", GetType(Double))
                .Columns.Add("VerbLL", GetType(Double))
                .Columns.Add("SvSach", GetType(Double))
                .Columns.Add("SvDeb", GetType(Double))
                .Columns.Add("SvKred", GetType(Double))
                .Columns.Add("Verrechkto", GetType(Double))
                .Columns.Add("DiffSachkto", GetType(Double))
                .Columns.Add("DiffDebkto", GetType(Double))
                .Columns.Add("DiffKredkto", GetType(Double))
                .Columns.Add("AltSvSach1", GetType(Double))
                .Columns.Add("AltSvDeb1", GetType(Double))
                .Columns.Add("AltSvKred1", GetType(Double))
                .Columns.Add("SachktoVon", Type.GetType("System.String"))
                .Columns.Add("SachktoBis", Type.GetType("System.String"))
                .Columns.Add("DebitorVon", Type.GetType("System.String"))
                .Columns.Add("DebitorBis", Type.GetType("System.String"))
                .Columns.Add("KreditorVon", Type.GetType("System.String"))
                .Columns.Add("KreditorBis", Type.GetType("System.String"))
                .Columns.Add("OpDebitoren", GetType(Double))
                .Columns.Add("OpKreditoren", GetType(Double))
                .Columns.Add("OpSachkonten", GetType(Double))
                .Columns.Add("AltSvSach2", GetType(Double))
                .Columns.Add("AltSvDeb2", GetType(Double))
                .Columns.Add("AltSvKred2", GetType(Double))

                ' These seven string columns receive fields 25 to 31 of each line.
                .Columns.Add("Sachkto 4", Type.GetType("System.String"))
                .Columns.Add("Sachkto 5", Type.GetType("System.String"))
                .Columns.Add("Sachkto 6", Type.GetType("System.String"))
                .Columns.Add("Sachkto 7", Type.GetType("System.String"))
                .Columns.Add("Sachkto 8", Type.GetType("System.String"))
                .Columns.Add("Sachkto 9", Type.GetType("System.String"))
                .Columns.Add("Sachkto 10", Type.GetType("System.String"))
            End With
        End If
        If System.IO.File.Exists(Path.Combine(PathLizenz, sDatei)) Then
            Try
                Dim sLine As String

                Try
                    ' Decoding during the read means that a single line that cannot be decoded
                    ' sends the whole file into the plain-text retry below.
                    Using TextDatei = FileSystem.OpenTextFileReader(Path.Combine(PathLizenz, sDatei), System.Text.Encoding.Default)

                        Do While TextDatei.Peek <> -1
                            sLine = TextDatei.ReadLine
                            listLizenzDaten.Add(FromBase64(sLine))
                        Loop
                        TextDatei.Close()
                    End Using
                Catch ex As Exception
                    ' Runs when reading or decoding throws. The file is then read again as plain
                    ' lines without FromBase64.
                    listLizenzDaten.Clear()
                    Using TextDatei = FileSystem.OpenTextFileReader(Path.Combine(PathLizenz, sDatei), System.Text.Encoding.Default)

                        Do While TextDatei.Peek <> -1
                            sLine = TextDatei.ReadLine
                            listLizenzDaten.Add(sLine)
                        Loop
                        TextDatei.Close()
                    End Using
                End Try

                For iCount = 1 To listLizenzDaten.Count - 1 Step 1

                    ' Each row needs at least 32 semicolon-separated fields. A shorter row throws
                    ' and the loop stops there. Rows already added stay, and the grid is still
                    ' bound below.
                    SplitArray = Split(listLizenzDaten.Item(iCount - 0), ";")
                    ' Split keeps any fields after the 32nd in the array, but they are not copied,
                    ' so a line with 35 fields still gives one row.
                    strSkr = SplitArray(0)
                    strFordLL = SplitArray(1)
                    strVerbLL = SplitArray(2)
                    strSvSach = SplitArray(3)
                    strSvDeb = SplitArray(4)
                    strSvKred = SplitArray(5)
                    strVerrechkto = SplitArray(6)
                    strDiffSachkto = SplitArray(7)
                    strDiffDebkto = SplitArray(8)
                    strDiffKredkto = SplitArray(9)
                    strAltSvSach1 = SplitArray(10)
                    strAltSvDeb1 = SplitArray(11)
                    strAltSvKred1 = SplitArray(12)
                    strSachktoVon = SplitArray(13)
                    strSackktoBis = SplitArray(14)
                    strDebitorVon = SplitArray(15)
                    strDebitorBis = SplitArray(16)
                    strKreditorVon = SplitArray(17)
                    strKreditorBis = SplitArray(18)
                    strOpDebitoren = SplitArray(19)
                    strOpKreditoren = SplitArray(20)
                    strOpSachkonten = SplitArray(21)
                    strAltSvSach2 = SplitArray(22)
                    strAltSvDeb2 = SplitArray(23)
                    strAltSvKred2 = SplitArray(24)
                    strFrei1 = SplitArray(25)
                    strFrei2 = SplitArray(26)
                    strFrei3 = SplitArray(27)
                    strFrei4 = SplitArray(28)
                    strFrei5 = SplitArray(29)
                    strFrei6 = SplitArray(30)
                    strFrei7 = SplitArray(31)
                    ' Values are added by position and must match the 32 columns declared above.
                    ' Fields for Double columns are converted by the DataTable, so an empty or
                    ' non-numeric field throws and ends the import at that row.
                    tblSKR.Rows.Add(strSkr, strFordLL, strVerbLL, strSvSach, strSvDeb, strSvKred, strVerrechkto, strDiffSachkto, strDiffDebkto, strDiffKredkto, strAltSvSach1, strAltSvDeb1, strAltSvKred1, strSachktoVon, strSackktoBis, strDebitorVon, strDebitorBis, strKreditorVon, strKreditorBis, strOpDebitoren, strOpKreditoren, strOpSachkonten, strAltSvSach2, strAltSvDeb2, strAltSvKred2, strFrei1, strFrei2, strFrei3, strFrei4, strFrei5, strFrei6, strFrei7)

                Next

            Catch ex As Exception
                ' This Catch also handles a failure of the plain-text retry, which would otherwise
                ' escape the inner Catch.
                MessageBox.Show(ex.StackTrace)
            End Try
        End If
        ' Bound outside the If, so the grid shows its columns even when skr.ini is missing or
        ' failed to load.
        DgvSkr.DataSource = tblSKR
        ' Columns are only available once the DataSource is set, so these settings must come after
        ' the binding.
        With Me.DgvSkr
            .Columns(0).Width = 40
            ' Freezing column 0 keeps the Skr value in view while scrolling through the other 31
            ' columns.
            .Columns(0).Frozen = True
            .BorderStyle = BorderStyle.None
        End With
        For Each col As DataGridViewColumn In DgvSkr.Columns
            ' Without sorting, rows keep their file order.
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
    End Sub
    ''' <summary>
    ''' Loads the import and export folders and sets the Addison data folder from PathInstallation.
    ''' </summary>
    Private Sub ImportPfadangaben()
        ' Unlike the other imports, this file is plain text, one path per line.
        Dim sDatei As String = "PfadangabenArchivDVDKonverter.ini"
        Dim listLizenzDaten As New List(Of String)
        Dim sLine As String


        ' Read from PathToolBoxData, not PathLizenz, and as plain lines without FromBase64.
        If System.IO.File.Exists(Path.Combine(PathToolBoxData, sDatei)) Then
            ' Only the first two lines are used, and any further lines are read and ignored.
            Try
                Dim strPathImport As String
                Dim strPathExport As String


                ' Encoding.Default is the machine's ANSI code page, so non-ASCII characters in the
                ' stored paths only come back intact if the file was written with that code page.
                Using TextDatei = FileSystem.OpenTextFileReader(Path.Combine(PathToolBoxData, sDatei), System.Text.Encoding.Default)

                    Do While TextDatei.Peek <> -1
                        sLine = TextDatei.ReadLine
                        listLizenzDaten.Add(sLine)
                    Loop
                    TextDatei.Close()
                End Using

                ' Needs two lines. With only one, this throws before any textbox is set, so the
                ' Addison data path below is not filled either.
                strPathImport = listLizenzDaten(0)
                strPathExport = listLizenzDaten(1)


                ' The export box is set again just below, so its final value comes from the If and
                ' not from this line.
                TxtPathImport.Text = strPathImport
                TxtPathExport.Text = strPathExport
                ' An empty export line falls back to PathExportStandard, the same default used
                ' when the file is missing.
                If strPathExport = "" Then
                    TxtPathExport.Text = PathExportStandard
                Else
                    TxtPathExport.Text = strPathExport
                End If
                ' For example, an installation path of C:\Prog gives C:\Prog\Daten.
                TxtPPathAddisonDaten.Text = Path.Combine(PathInstallation, "Daten")
                ' The Akte and Hannibal boxes are cleared whatever Umgebung is, so only the
                ' Addison data path is ever filled here.
                TxtPPathAkteDaten.Text = ""
                TxtPathHannibalIDaten.Text = ""
            Catch ex As Exception
                MessageBox.Show(ex.StackTrace)
            End Try
        Else
            ' Without the file, the import path starts empty and the export path uses the
            ' standard.
            TxtPathImport.Text = ""
            TxtPathExport.Text = PathExportStandard
            ' This matches the branch above, so the Addison data path is set whether or not the
            ' path file exists.
            TxtPPathAddisonDaten.Text = Path.Combine(PathInstallation, "Daten")
            TxtPPathAkteDaten.Text = ""
            TxtPathHannibalIDaten.Text = ""
        End If


    End Sub


End Class
