' Loads administration settings from several line-based text files into the form's controls and
' grids, and writes a license file from form text boxes. Every reader follows the same path: check
' that the file exists, read all lines into a list, then pass the entries through FromBase64 and
' apply them by position. Each reader wraps decoding in one Try, so a bad entry ends that import
' with a message box and leaves any controls not yet set unchanged. The readers depend on
' form-level state (DtlMandantenAutomatik, PathToolBoxData, PathLizenz, MandantDefault,
' PathExportStandard), which must be set before they run. ExportLizenzTko is the only writer and
' encodes with ToBase64.
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Automatik.ini einlesen und schreiben"

    ''' <summary>
    ''' Restores the automation checkboxes, custom text boxes and fiscal-year options from
    ''' Automatik.ini. The file format is purely positional: indexes 0-28 are 0/1 flags, 29-36 are
    ''' the eight custom texts, 37-46 are the ten option flags, and 47 is optional. Inserting or
    ''' reordering a line shifts every later setting.
    ''' </summary>
    Private Sub AutomatikImport()

        Dim ImportListeAutomatik As New List(Of String)
        ' The folder is resolved against the process's current working directory, not the
        ' executable's folder, so a changed working directory makes the file look missing.
        Dim PathAutomatikConfig As String = Directory.GetCurrentDirectory & "\Config\"
        Dim Line As String
        Dim AutomatikConfig As String = "Automatik.ini"


        ' When the file is absent the method does nothing and the controls keep their designer
        ' defaults.
        If File.Exists(PathAutomatikConfig & AutomatikConfig) = True Then
            Try
                ' Reads with Encoding.Default, so whatever writes this file must use the same
                ' encoding, or non-ASCII custom texts will not round-trip.
                Using ImportReaderAutomatik As StreamReader = My.Computer.FileSystem.OpenTextFileReader(PathAutomatikConfig & AutomatikConfig, Encoding.Default)

                    ' Peek returns -1 only at end of stream, so every line, including blank ones,
                    ' becomes an entry and keeps its index.
                    Do While ImportReaderAutomatik.Peek <> -1

                        Line = ImportReaderAutomatik.ReadLine
                        ImportListeAutomatik.Add(Line)

                    Loop

                    ImportReaderAutomatik.Close()

                End Using

                ' All 47 required entries are converted before any control is touched, so a short
                ' file (ArgumentOutOfRangeException) or a non-numeric flag (InvalidCastException)
                ' jumps to the Catch with every control still unchanged.
                Dim ChkAutoSach As Long = CType(FromBase64(ImportListeAutomatik(0)), Long)
                Dim ChkAutoUnter As Long = CType(FromBase64(ImportListeAutomatik(1)), Long)
                Dim ChkAutoDeb As Long = CType(FromBase64(ImportListeAutomatik(2)), Long)
                Dim ChkAutoKred As Long = CType(FromBase64(ImportListeAutomatik(3)), Long)
                Dim ChkAutoKblattSach As Long = CType(FromBase64(ImportListeAutomatik(4)), Long)
                Dim ChkAutoKblattDeb As Long = CType(FromBase64(ImportListeAutomatik(5)), Long)
                Dim ChkAutoKblattKred As Long = CType(FromBase64(ImportListeAutomatik(6)), Long)
                Dim ChkAutoJournale As Long = CType(FromBase64(ImportListeAutomatik(7)), Long)
                Dim ChkAutoSaldenSach As Long = CType(FromBase64(ImportListeAutomatik(8)), Long)
                Dim ChkAutoSaldenDeb As Long = CType(FromBase64(ImportListeAutomatik(9)), Long)
                Dim ChkAutoSaldenKred As Long = CType(FromBase64(ImportListeAutomatik(10)), Long)
                Dim ChkAutoOpListe As Long = CType(FromBase64(ImportListeAutomatik(11)), Long)
                Dim ChkAutoKost1 As Long = CType(FromBase64(ImportListeAutomatik(12)), Long)
                Dim ChkAutoKost2 As Long = CType(FromBase64(ImportListeAutomatik(13)), Long)
                Dim ChkAutoAwKostart As Long = CType(FromBase64(ImportListeAutomatik(14)), Long)
                Dim ChkAutoAwKostmehr As Long = CType(FromBase64(ImportListeAutomatik(15)), Long)
                Dim ChkAutoPersonal As Long = CType(FromBase64(ImportListeAutomatik(16)), Long)
                Dim ChkAutoLkto As Long = CType(FromBase64(ImportListeAutomatik(17)), Long)
                Dim ChkAutoAnlWg As Long = CType(FromBase64(ImportListeAutomatik(18)), Long)
                Dim ChkAutoAnlSpiegel As Long = CType(FromBase64(ImportListeAutomatik(19)), Long)
                Dim ChkAutoMandant As Long = CType(FromBase64(ImportListeAutomatik(20)), Long)
                Dim ChkAutoIndividuell1 As Long = CType(FromBase64(ImportListeAutomatik(21)), Long)
                Dim ChkAutoIndividuell2 As Long = CType(FromBase64(ImportListeAutomatik(22)), Long)
                Dim ChkAutoIndividuell3 As Long = CType(FromBase64(ImportListeAutomatik(23)), Long)
                Dim ChkAutoIndividuell4 As Long = CType(FromBase64(ImportListeAutomatik(24)), Long)
                Dim ChkAutoIndividuell5 As Long = CType(FromBase64(ImportListeAutomatik(25)), Long)
                Dim ChkAutoIndividuell6 As Long = CType(FromBase64(ImportListeAutomatik(26)), Long)
                Dim ChkAutoIndividuell7 As Long = CType(FromBase64(ImportListeAutomatik(27)), Long)
                Dim ChkAutoIndividuell8 As Long = CType(FromBase64(ImportListeAutomatik(28)), Long)


                ' The custom texts are decoded here but only written to their text boxes further
                ' down when the matching flag is 0 or 1.
                Dim AutoIndivText1 As String = FromBase64(ImportListeAutomatik(29))
                Dim AutoIndivText2 As String = FromBase64(ImportListeAutomatik(30))
                Dim AutoIndivText3 As String = FromBase64(ImportListeAutomatik(31))
                Dim AutoIndivText4 As String = FromBase64(ImportListeAutomatik(32))
                Dim AutoIndivText5 As String = FromBase64(ImportListeAutomatik(33))
                Dim AutoIndivText6 As String = FromBase64(ImportListeAutomatik(34))
                Dim AutoIndivText7 As String = FromBase64(ImportListeAutomatik(35))
                Dim AutoIndivText8 As String = FromBase64(ImportListeAutomatik(36))

                ' These flags stay strings; the comparisons with 0 and 1 below convert them to
                ' numbers implicitly, so "1" matches 1, while non-numeric text throws there, after
                ' the earlier checkboxes have already been set.
                Dim OptWJAktuell0 As String = FromBase64(ImportListeAutomatik(37))
                Dim OptWJAktuell1 As String = FromBase64(ImportListeAutomatik(38))
                Dim OptWJAktuell2 As String = FromBase64(ImportListeAutomatik(39))
                Dim OptWJAktuell3 As String = FromBase64(ImportListeAutomatik(40))
                Dim OptWJAktuell4 As String = FromBase64(ImportListeAutomatik(41))
                Dim OptWJAktuell5 As String = FromBase64(ImportListeAutomatik(42))
                Dim OptWJAktuell6 As String = FromBase64(ImportListeAutomatik(43))
                Dim OptWJAktuell7 As String = FromBase64(ImportListeAutomatik(44))
                Dim OptWJAktuell8 As String = FromBase64(ImportListeAutomatik(45))
                Dim OptWJAktuell9 As String = FromBase64(ImportListeAutomatik(46))

                ' Entry 47 is optional: a file with only 47 lines makes index 47 out of range,
                ' which is caught here and treated as 0, so the box ends up unchecked instead of
                ' aborting the import.
                Dim ChkAusgezifferteOP As Long
                Try
                    ChkAusgezifferteOP = CType(FromBase64(ImportListeAutomatik(47)), Long)
                Catch ex As Exception
                    ' Alte .ini ohne Eintrag
                    ChkAusgezifferteOP = 0
                End Try
                ' Only 0 and 1 are acted on; any other number, e.g. 2, leaves the checkbox in its
                ' current state. The same rule holds for every flag below.
                If ChkAutoSach = 0 Then
                    ChkBoxAutoSachkonten.Checked = False
                ElseIf ChkAutoSach = 1 Then
                    ChkBoxAutoSachkonten.Checked = True
                End If

                If ChkAutoUnter = 0 Then
                    ChkBoxAutoUnterkonten.Checked = False
                ElseIf ChkAutoUnter = 1 Then
                    ChkBoxAutoUnterkonten.Checked = True
                End If

                If ChkAutoDeb = 0 Then
                    ChkBoxAutoDebitoren.Checked = False
                ElseIf ChkAutoDeb = 1 Then
                    ChkBoxAutoDebitoren.Checked = True
                End If

                If ChkAutoKred = 0 Then
                    ChkBoxAutoKreditoren.Checked = False
                ElseIf ChkAutoKred = 1 Then
                    ChkBoxAutoKreditoren.Checked = True
                End If

                If ChkAutoKblattSach = 0 Then
                    ChkBoxAutoKblattSach.Checked = False
                ElseIf ChkAutoKblattSach = 1 Then
                    ChkBoxAutoKblattSach.Checked = True
                End If

                If ChkAutoKblattDeb = 0 Then
                    ChkBoxAutoKblattDeb.Checked = False
                ElseIf ChkAutoKblattDeb = 1 Then
                    ChkBoxAutoKblattDeb.Checked = True
                End If

                If ChkAutoKblattKred = 0 Then
                    ChkBoxAutoKblattKred.Checked = False
                ElseIf ChkAutoKblattKred = 1 Then
                    ChkBoxAutoKblattKred.Checked = True
                End If

                If ChkAutoSaldenSach = 0 Then
                    ChkBoxAutoSusaSach.Checked = False
                ElseIf ChkAutoSaldenSach = 1 Then
                    ChkBoxAutoSusaSach.Checked = True
                End If

                If ChkAutoSaldenDeb = 0 Then
                    ChkBoxAutoSusaDeb.Checked = False
                ElseIf ChkAutoSaldenDeb = 1 Then
                    ChkBoxAutoSusaDeb.Checked = True
                End If

                If ChkAutoSaldenKred = 0 Then
                    ChkBoxAutoSusaKred.Checked = False
                ElseIf ChkAutoSaldenKred = 1 Then
                    ChkBoxAutoSusaKred.Checked = True
                End If

                If ChkAutoOpListe = 0 Then
                    ChkBoxAutoOpListe.Checked = False
                ElseIf ChkAutoOpListe = 1 Then
                    ChkBoxAutoOpListe.Checked = True
                End If

                If ChkAutoKost1 = 0 Then
                    ChkBoxAutoKost1.Checked = False
                ElseIf ChkAutoKost1 = 1 Then
                    ChkBoxAutoKost1.Checked = True
                End If

                If ChkAutoKost2 = 0 Then
                    ChkBoxAutoKost2.Checked = False
                ElseIf ChkAutoKost2 = 1 Then
                    ChkBoxAutoKost2.Checked = True
                End If

                If ChkAutoPersonal = 0 Then
                    ChkBoxAutoPersonal.Checked = False
                ElseIf ChkAutoPersonal = 1 Then
                    ChkBoxAutoPersonal.Checked = True
                End If

                If ChkAutoLkto = 0 Then
                    ChkBoxAutoLkto.Checked = False
                ElseIf ChkAutoLkto = 1 Then
                    ChkBoxAutoLkto.Checked = True
                End If

                If ChkAutoAnlWg = 0 Then
                    ChkBoxAutoAnlWG.Checked = False
                ElseIf ChkAutoAnlWg = 1 Then
                    ChkBoxAutoAnlWG.Checked = True
                End If

                If ChkAutoAnlSpiegel = 0 Then
                    ChkBoxAutoAnlSpiegel.Checked = False
                ElseIf ChkAutoAnlSpiegel = 1 Then
                    ChkBoxAutoAnlSpiegel.Checked = True
                End If

                If ChkAutoMandant = 0 Then
                    ChkBoxAutoMandant.Checked = False
                ElseIf ChkAutoMandant = 1 Then
                    ChkBoxAutoMandant.Checked = True
                End If

                ' The text box is filled inside both branches, so the custom text is applied only
                ' when its flag is a valid 0 or 1; a flag of 2 leaves both the checkbox and the
                ' text untouched.
                If ChkAutoIndividuell1 = 0 Then
                    ChkBoxAutoIndiv1.Checked = False
                    TxtAutoIndiv1.Text = AutoIndivText1
                ElseIf ChkAutoIndividuell1 = 1 Then
                    ChkBoxAutoIndiv1.Checked = True
                    TxtAutoIndiv1.Text = AutoIndivText1
                End If

                If ChkAutoIndividuell2 = 0 Then
                    ChkBoxAutoIndiv2.Checked = False
                    TxtAutoIndiv2.Text = AutoIndivText2
                ElseIf ChkAutoIndividuell2 = 1 Then
                    ChkBoxAutoIndiv2.Checked = True
                    TxtAutoIndiv2.Text = AutoIndivText2
                End If

                If ChkAutoIndividuell3 = 0 Then
                    ChkBoxAutoIndiv3.Checked = False
                    TxtAutoIndiv3.Text = AutoIndivText3
                ElseIf ChkAutoIndividuell3 = 1 Then
                    ChkBoxAutoIndiv3.Checked = True
                    TxtAutoIndiv3.Text = AutoIndivText3
                End If

                If ChkAutoIndividuell4 = 0 Then
                    ChkBoxAutoIndiv4.Checked = False
                    TxtAutoIndiv4.Text = AutoIndivText4
                ElseIf ChkAutoIndividuell4 = 1 Then
                    ChkBoxAutoIndiv4.Checked = True
                    TxtAutoIndiv4.Text = AutoIndivText4
                End If

                If ChkAutoIndividuell5 = 0 Then
                    ChkBoxAutoIndiv5.Checked = False
                    TxtAutoIndiv5.Text = AutoIndivText5
                ElseIf ChkAutoIndividuell5 = 1 Then
                    ChkBoxAutoIndiv5.Checked = True
                    TxtAutoIndiv5.Text = AutoIndivText5
                End If

                If ChkAutoIndividuell6 = 0 Then
                    ChkBoxAutoIndiv6.Checked = False
                    TxtAutoIndiv6.Text = AutoIndivText6
                ElseIf ChkAutoIndividuell6 = 1 Then
                    ChkBoxAutoIndiv6.Checked = True
                    TxtAutoIndiv6.Text = AutoIndivText6
                End If

                If ChkAutoIndividuell7 = 0 Then
                    ChkBoxAutoIndiv7.Checked = False
                    TxtAutoIndiv7.Text = AutoIndivText7
                ElseIf ChkAutoIndividuell7 = 1 Then
                    ChkBoxAutoIndiv7.Checked = True
                    TxtAutoIndiv7.Text = AutoIndivText7
                End If

                If ChkAutoIndividuell8 = 0 Then
                    ChkBoxAutoIndiv8.Checked = False
                    TxtAutoIndiv8.Text = AutoIndivText8
                ElseIf ChkAutoIndividuell8 = 1 Then
                    ChkBoxAutoIndiv8.Checked = True
                    TxtAutoIndiv8.Text = AutoIndivText8
                End If

                ' OptWJAktuell0 is a string, so this compares numerically after conversion: "0"
                ' unchecks, "1" checks, anything else numeric is ignored.
                If OptWJAktuell0 = 0 Then
                    OptAdminWjAktuell0.Checked = False
                ElseIf OptWJAktuell0 = 1 Then
                    OptAdminWjAktuell0.Checked = True
                End If

                If OptWJAktuell1 = 0 Then
                    OptAdminWjAktuell1.Checked = False
                ElseIf OptWJAktuell1 = 1 Then
                    OptAdminWjAktuell1.Checked = True
                End If

                If OptWJAktuell2 = 0 Then
                    OptAdminWjAktuell2.Checked = False
                ElseIf OptWJAktuell2 = 1 Then
                    OptAdminWjAktuell2.Checked = True
                End If

                If OptWJAktuell3 = 0 Then
                    OptAdminWjAktuell3.Checked = False
                ElseIf OptWJAktuell3 = 1 Then
                    OptAdminWjAktuell3.Checked = True
                End If

                If OptWJAktuell4 = 0 Then
                    OptAdminWjAktuell4.Checked = False
                ElseIf OptWJAktuell4 = 1 Then
                    OptAdminWjAktuell4.Checked = True
                End If

                If OptWJAktuell5 = 0 Then
                    OptAdminWjAktuell5.Checked = False
                ElseIf OptWJAktuell5 = 1 Then
                    OptAdminWjAktuell5.Checked = True
                End If

                If OptWJAktuell6 = 0 Then
                    OptAdminWjAktuell6.Checked = False
                ElseIf OptWJAktuell6 = 1 Then
                    OptAdminWjAktuell6.Checked = True
                End If

                If OptWJAktuell7 = 0 Then
                    OptAdminWjAktuell7.Checked = False
                ElseIf OptWJAktuell7 = 1 Then
                    OptAdminWjAktuell7.Checked = True
                End If

                If OptWJAktuell8 = 0 Then
                    OptAdminWjAktuell8.Checked = False
                ElseIf OptWJAktuell8 = 1 Then
                    OptAdminWjAktuell8.Checked = True
                End If

                If OptWJAktuell9 = 0 Then
                    OptAdminWjAktuell9.Checked = False
                ElseIf OptWJAktuell9 = 1 Then
                    OptAdminWjAktuell9.Checked = True
                End If

                ' Because of the default above, an older file without entry 47 always clears this
                ' checkbox.
                If ChkAusgezifferteOP = 0 Then
                    ChkBoxAutoAusgezifferteOP.Checked = False
                ElseIf ChkAusgezifferteOP = 1 Then
                    ChkBoxAutoAusgezifferteOP.Checked = True
                End If

            Catch ex As Exception

                ' Only the stack trace is shown, without the exception message, and the import
                ' stops at the failing entry.
                MessageBox.Show(ex.StackTrace)

            End Try

        End If

    End Sub

#End Region

#Region "Login.ini einlesen und schreiben"
    ''' <summary>
    ''' Fills the user and password text boxes from the first line of Login.ini, which is expected
    ''' as two FromBase64-encoded parts separated by ";". Lines after the first are ignored.
    ''' </summary>
    Private Sub UserImport()

        Dim UserImportName As String
        Dim UserImportPW As String

        Dim ImportListeLogin As New List(Of String)
        Dim PathLoginConfig As String = Directory.GetCurrentDirectory & "\Config\"
        Dim Line As String
        Dim LoginConfig As String = "Login.ini"

        ' A missing Login.ini leaves both text boxes untouched without any message.
        If File.Exists(PathLoginConfig & LoginConfig) = True Then

            Try

                Using ImportReaderLogin As StreamReader = My.Computer.FileSystem.OpenTextFileReader(PathLoginConfig & LoginConfig, Encoding.Default)

                    Do While ImportReaderLogin.Peek <> -1

                        Line = ImportReaderLogin.ReadLine
                        ImportListeLogin.Add(Line)

                    Loop

                    ImportReaderLogin.Close()

                End Using

                Dim Temp As Long = 0
                ' Temp starts at 0 and becomes 1 at the end of the first pass, so this loop body
                ' runs exactly once and reads only ImportListeLogin(0).
                Do Until Temp <> 0

                    ' An empty file fails at index 0 and a line without ";" fails at Msg(1); both
                    ' end in the Catch below with the text boxes unchanged. Parts after the second
                    ' ";" are ignored.
                    Dim Msg As String() = Split(ImportListeLogin(Temp), ";")
                    UserImportName = Msg(0)
                    UserImportName = FromBase64(UserImportName)
                    UserImportPW = Msg(1)
                    UserImportPW = FromBase64(UserImportPW)

                    Temp = Temp + 1
                Loop

                ' Both values are assigned only after both parts decoded, so the text boxes are
                ' never left half-filled.
                TxtUser.Text = UserImportName
                TxtPasswort.Text = UserImportPW

            Catch ex As Exception

                MessageBox.Show("Keine gültige Login.ini vorhanden", "Kritischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try

        End If

    End Sub
#End Region

#Region "MandantenAutomatik.ini"
    ''' <summary>
    ''' Appends one client number per line of Automatik_Mandanten.ini to the form-level table
    ''' DtlMandantenAutomatik and binds it to DgvMandantenExport.
    ''' </summary>
    Private Sub MandantenAutomatikImport()

        Dim ImportListeMandanten As New List(Of String)
        Dim PathMandantenConfig As String = Directory.GetCurrentDirectory & "\Config\"
        Dim Line As String
        Dim MandantenConfig As String = "Automatik_Mandanten.ini"
        Dim MandantenImport As Long

        ' The table outlives this call, so the column is added only on first use; a second Add
        ' with the same name would throw.
        If DtlMandantenAutomatik.Columns.Contains("Mandant") = False Then
            DtlMandantenAutomatik.Columns.Add("Mandant", GetType(System.Int64))
        End If

        ' Rows are appended without clearing the table first, so each call adds the file's entries
        ' again after whatever rows it already holds.
        If File.Exists(PathMandantenConfig & MandantenConfig) = True Then

            Try

                Using ImportReaderMandanten As StreamReader = My.Computer.FileSystem.OpenTextFileReader(PathMandantenConfig & MandantenConfig, Encoding.Default)

                    Do While ImportReaderMandanten.Peek <> -1

                        Line = ImportReaderMandanten.ReadLine
                        ImportListeMandanten.Add(Line)

                    Loop

                    ImportReaderMandanten.Close()

                End Using

                ' The file name is shown before the lines are parsed, so it stays displayed even
                ' if parsing later fails.
                TxtMandantLoadFile.Text = MandantenConfig

                ' Each line contributes only its first ";"-separated field; a line without ";"
                ' still works because Split then returns the whole line. Example: lines "A", "B",
                ' "C" where B does not convert to a number add one row for A, then show the
                ' message and skip C.
                For Temp As Long = 0 To ImportListeMandanten.Count - 1

                    Dim Msg As String() = Split(ImportListeMandanten(Temp), ";")
                    MandantenImport = CType(FromBase64(Msg(0)), Long)
                    DtlMandantenAutomatik.Rows.Add(MandantenImport)

                Next

            Catch ex As Exception

                MessageBox.Show("Keine gültige Mandanten.ini vorhanden", "Kritischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try

        End If

        ' Binding happens outside the If, so the grid is bound even when the file is missing and
        ' then shows just the Mandant column.
        DgvMandantenExport.DataSource = DtlMandantenAutomatik
        DgvMandantenExport.BorderStyle = BorderStyle.None

    End Sub
#End Region

#Region "PfadangabenDesktopTools.ini"
    ''' <summary>
    ''' Builds a fresh table of client number and export path from PfadangabenDesktoptools.ini in
    ''' PathToolBoxData and binds it to DgvPfadeExport, replacing the previous data source on each
    ''' call.
    ''' </summary>
    Private Sub PfadangabenImport()

        Dim PfadDateiDesktooptool As String = "PfadangabenDesktoptools.ini"
        Dim ImportListePfade As New List(Of String)

        ' The table is local and new on every call, so the column check below always finds no
        ' columns and adds both.
        Dim TblPfade As New DataTable
        TblPfade.Rows.Clear()

        If TblPfade.Columns.Contains("Mandant") = False Then

            With TblPfade

                ' The Mandant column is Double while values are parsed as Int64; Rows.Add converts
                ' them on insertion.
                .Columns.Add("Mandant", GetType(System.Double))
                .Columns.Add("Pfad", Type.GetType("System.String"))

            End With

        End If

        ' Unlike the other readers, this file lives under PathToolBoxData, not the Config folder
        ' of the working directory.
        If File.Exists(Path.Combine(PathToolBoxData, PfadDateiDesktooptool)) = True Then

            Try

                Using ImportReaderPfade As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(Path.Combine(PathToolBoxData, PfadDateiDesktooptool), Encoding.Default)

                    Dim LineImport As String

                    Do While ImportReaderPfade.Peek <> -1

                        LineImport = ImportReaderPfade.ReadLine

                        ' Each line may be encoded or plain: if FromBase64 throws, the raw line is
                        ' kept, so files written either way load.
                        Try

                            ImportListePfade.Add(FromBase64(LineImport))

                        Catch ex As Exception

                            ImportListePfade.Add(LineImport)

                        End Try

                    Loop

                    ImportReaderPfade.Close()

                End Using

                Dim MandantImport As Long
                Dim PfadImport As String

                ' The default row from MandantDefault and PathExportStandard is added first, and
                ' only when the file exists; with no file the grid shows an empty two-column
                ' table.
                TblPfade.Rows.Add(MandantDefault, PathExportStandard)
                For Temp As Long = 0 To ImportListePfade.Count - 1

                    Dim Msg As String() = Split(ImportListePfade.Item(Temp), ";")
                    ' Example: "12345;C:\Export" yields client 12345 and path "C:\Export".
                    ' Non-numeric client text throws into the Catch, leaving the rows already
                    ' added in the table.
                    MandantImport = CType(Msg(0), System.Int64)

                    ' Lines with client 0 are skipped, so only nonzero clients follow the default
                    ' row; a nonzero line without ";" throws at Msg(1).
                    If MandantImport <> 0 Then

                        PfadImport = Msg(1)

                        TblPfade.Rows.Add(MandantImport, PfadImport)

                    End If

                Next

            Catch ex As Exception

                MessageBox.Show("Keine gültige Pfadangaben.ini vorhanden", "Kritischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try

        End If

        ' Binding and sizing run outside the Try, so the grid is shown even after a parse error,
        ' with the rows read up to that point.
        DgvPfadeExport.DataSource = TblPfade
        With DgvPfadeExport

            ' Index 0 is Mandant and 1 is Pfad, following the column order defined at creation;
            ' both always exist because the table gets its columns above.
            .Columns(0).Width = 60
            .Columns(1).Width = 420
            .BorderStyle = BorderStyle.None

        End With

    End Sub
#End Region

#Region "Lizenz.tko"
    ''' <summary>
    ''' Writes the five customer fields from the form, each passed through ToBase64, one per line to
    ''' Lizenz.tko in PathLizenz, in the fixed order KundenNr, Name1, Name2, Strasse, PlzOrt.
    ''' </summary>
    Private Sub ExportLizenzTko()

        Dim TkoName As String = "Lizenz.tko"

        Dim KundenNr As String = TxtKundenNr.Text
        Dim Name1 As String = TxtName1.Text
        Dim Name2 As String = TxtName2.Text
        Dim Strasse As String = TxtStrasse.Text
        Dim PlzOrt As String = TxtPlzOrt.Text

        ' Values are encoded before any check, so an empty text box still produces its own line
        ' and keeps the five-line order intact.
        KundenNr = ToBase64(KundenNr)
        Name1 = ToBase64(Name1)
        Name2 = ToBase64(Name2)
        Strasse = ToBase64(Strasse)
        PlzOrt = ToBase64(PlzOrt)

        ' The folder is created even when the file below is not written, because that depends on a
        ' separate check.
        If Directory.Exists(PathLizenz) = False Then

            My.Computer.FileSystem.CreateDirectory(PathLizenz)

        End If

        ' Lizenz.tko is written only if Administration.ini already exists in the license folder;
        ' otherwise the method returns silently.
        If File.Exists(Path.Combine(PathLizenz, "Administration.ini")) = True Then

            Try

                ' Passing False for append truncates an existing Lizenz.tko, so each export
                ' replaces the whole file rather than adding lines.
                Using TkoFile As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathLizenz, TkoName), False, Encoding.Default)

                    TkoFile.WriteLine(KundenNr)
                    TkoFile.WriteLine(Name1)
                    TkoFile.WriteLine(Name2)
                    TkoFile.WriteLine(Strasse)
                    TkoFile.WriteLine(PlzOrt)

                    TkoFile.Close()

                End Using

            Catch ex As Exception

                ' An I/O error shows only the exception message; a file interrupted mid-write may
                ' hold fewer than five lines.
                MessageBox.Show(ex.Message)

            End Try

        End If

    End Sub
#End Region

End Class
