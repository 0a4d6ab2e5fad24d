' Sets up the administration window when it loads. It creates the Config and DesktopToolbox
' folders and sets default control states. It then restores the controls from files in the current
' directory's Config folder. Each import reads a whole file into a list of lines, decodes each
' line by its fixed position with FromBase64, and maps 0/1 values onto check boxes and option
' buttons. A licence check then enables or disables the main groups. The files must be written one
' Base64 value per line, in the same order and with the same Encoding.Default pair, and the
' encoding combo box must be filled before EinstellungenImport selects an index in it.
Imports System.IO
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports Microsoft.Win32


Partial Public Class Form1
    Inherits Form


#Region "Variablen"

    ''' <summary>
    ''' The reference is ReadOnly, but the table itself can still gain columns and rows. Nothing in
    ''' this file fills it, so it starts empty.
    ''' </summary>
    Public ReadOnly DtlMandantenAutomatik As New DataTable
    Public ReadOnly ParameterUsed As New ParameterImport

    ''' <summary>
    ''' The current directory is read once, at construction. The import methods call
    ''' GetCurrentDirectory again, so they only use the same folder while the working directory
    ''' stays unchanged.
    ''' </summary>
    Public ReadOnly PathLizenz As [String] =
           Path.Combine(Directory.GetCurrentDirectory, "Config")

    ''' <summary>
    ''' The current user's My Documents folder, read once when the form is constructed.
    ''' </summary>
    Public ReadOnly ToolboxData As String =
           Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

    ''' <summary>
    ''' This must stay below ToolboxData. Field initializers run in declaration order, and
    ''' Path.Combine throws ArgumentNullException if ToolboxData is still Nothing.
    ''' </summary>
    Public ReadOnly PathToolBoxData As Object =
           Path.Combine(ToolboxData, "DesktopToolbox")

    ''' <summary>
    ''' The 32-bit registry view is read. If the ZMIS value or its key is missing, "" is used.
    ''' </summary>
    Public ReadOnly PathZmis As Object = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", ""), "")

    ''' <summary>
    ''' This default is shown in TxtExportMandantStandard on load and is also baked into
    ''' PathExportStandard below.
    ''' </summary>
    Public MandantDefault As Long = 0

    ''' <summary>
    ''' Field initializers run in declaration order, so this uses MandantDefault while it is still 0
    ''' and is built once. Changing MandantDefault later does not update it: the path always ends in
    ''' "Exporttoolbox\0".
    ''' </summary>
    Public ReadOnly PathExportStandard As String =
            Path.Combine(CStr(PathZmis), "Daten", "DesktopToolbox", "Exporttoolbox", CStr(MandantDefault))


#End Region

    ''' <summary>
    ''' The field initializers above have already run when InitializeComponent creates the designer
    ''' controls, so every path is fixed before Load uses it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Methoden"

#Region "Form Handling"

    ''' <summary>
    ''' The order of the steps is part of the behaviour. Defaults are set first, the imports then
    ''' overwrite them from the files, and the licence block finally decides which groups stay
    ''' editable.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

#Region "Controle Inhalt und Sichtbarkeit"

        'Programme aus Tabontrol entfernen - Abhängig vom Lizenzschlüssel
        TabControl1.TabPages.Remove(TabPageProgramme)

        ' The Config folder must exist before the import calls below. They read from the current
        ' directory's Config folder, and each one silently skips a missing file.
        If Not Directory.Exists(PathLizenz) Then
            Directory.CreateDirectory(PathLizenz)
        End If

        ' PathToolBoxData is declared As Object, so it is converted to String at run time for
        ' these calls. That needs Option Strict Off to compile.
        If Not Directory.Exists(PathToolBoxData) Then
            Directory.CreateDirectory(PathToolBoxData)
        End If

        If Not Directory.Exists(PathLizenz) Then
            Directory.CreateDirectory(PathLizenz)
        End If

        'Defaulteinstellung für Mandanten und Pfade
        TxtMandantLoadFile.Enabled = False
        ' The Long is converted implicitly to text, so the box shows "0".
        TxtExportMandantStandard.Text = MandantDefault
        ' The path is the one built at construction. With a ZMIS value of C:\Zmis this box shows
        ' C:\Zmis\Daten\DesktopToolbox\Exporttoolbox\0.
        TxtPathExportStandard.Text = PathExportStandard

        'Formate befüllen
        With CbxFormatEncoding
            ' The position of each item matters. EinstellungenImport stores an index, not a name,
            ' so ANSI is 0, Default is 2 and UTF32 is 7, and inserting an item here shifts the
            ' meaning of every stored index after it.
            .Items.Add("ANSI")
            .Items.Add("ASCII")
            .Items.Add("Default")
            .Items.Add("Mac")
            .Items.Add("Unicode")
            .Items.Add("UTF7")
            .Items.Add("UTF8")
            .Items.Add("UTF32")
        End With

        'Format Checkboxen ausblenden
        ChkExportJson.Visible = False
        ChkExportSap.Visible = False
        ' The SQL box is shown but disabled. Its tick comes only from the settings file, and the
        ' user cannot change it here.
        ChkExportSql.Visible = True
        ChkExportSql.Enabled = False
        ChkExportXml.Visible = False

        'Manueller Part der Tool 
        ChkManBelege.Enabled = False

        ChkAutoBelege.Enabled = False

        ' Hidden check boxes still receive their Checked value from ManuellImport. Their state is
        ' therefore kept even though the user cannot see it.
        ChkBoxManLkto.Visible = False

        ChkBoxAutoLkto.Visible = False

        GroupBoxManAnlag.Visible = True

        GroupBoxAutoAnlag.Visible = True

        ' The licence block below never touches these two groups, so they stay disabled whether or
        ' not Administration.ini exists.
        GroupBoxManAnlag.Enabled = False

        GroupBoxAutoAnlag.Enabled = False

        'Kostauftteilung
        grpKostAufteilung.Enabled = False
        ' The cost split option is not read from any file here, so it always starts on Kost1.
        optKostauftKost1.Checked = True

#End Region

#Region "Funktionsaufrufe"

        ' These calls run before the licence block below. Controls are therefore filled from the
        ' files even when their groups end up disabled.
        Versionsnummern()

        ' LizenzTkoImport, EinstellungenImport and ManuellImport each catch their own exceptions.
        ' A bad file shows a message box, and Load then goes on with the next call.
        LizenzTkoImport()

        ' This must run after CbxFormatEncoding has been filled above, because it sets
        ' SelectedIndex on that list.
        EinstellungenImport()

        ManuellImport()

        AutomatikImport()

        UserImport()

        MandantenAutomatikImport()

        PfadangabenImport()

#End Region

#Region "Lizenzierung"

        ' Unlocking depends only on whether Administration.ini exists. Its contents are never read
        ' here.
        If File.Exists(Path.Combine(PathLizenz, "Administration.ini")) Then

            ' Setting Text changes the window caption, which shows whether the unlocked mode is
            ' active.
            Text = "Administration Freigeschaltet"
            GrpLizenz.Enabled = True
            GrpIndivManuell.Enabled = True
            GrpIndivAutomatik.Enabled = True
            GrpExportStandard.Enabled = True
            BtnKlartextUser.Visible = True
            ' The button shows the caption "Klartext" only in the unlocked mode. In the other
            ' branch it is hidden and its text is blanked.
            BtnKlartextUser.Text = "Klartext"
            ' The page was removed at the start of Load. Adding it back appends it, so it always
            ' appears as the last tab.
            TabControl1.TabPages.Add(TabPageProgramme)

        Else

            ' In this branch the values loaded by the imports stay visible in the disabled groups,
            ' but they cannot be edited.
            Text = "Administration"
            GrpLizenz.Enabled = False
            GrpIndivManuell.Enabled = False
            GrpIndivAutomatik.Enabled = False
            GrpExportStandard.Enabled = False
            BtnKlartextUser.Visible = False
            BtnKlartextUser.Text = " "
            TabControl1.TabPages.Remove(TabPageProgramme)

        End If

#End Region
    End Sub

    ''' <summary>
    ''' Text becomes bytes in the ANSI code page and then Base64. For example, "AB" gives the bytes
    ''' 65 and 66, which encode to "QUI=".
    ''' </summary>
    Public Function ToBase64(sText As String) As String
        ' Encoding.Default is the machine's ANSI code page. Non-ASCII text only decodes the same
        ' way on a machine with the same code page. The writer of these files must use this same
        ' pair of functions.
        Return System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sText))
    End Function

    ''' <summary>
    ''' This reverses ToBase64. For example, "MQ==" decodes to the single byte 49 and returns "1",
    ''' which the importers then convert to the number 1.
    ''' </summary>
    Public Function FromBase64(sText As String) As String
        ' Convert.FromBase64String throws FormatException on input that is not Base64. Each
        ' caller's Try block then stops at the first bad line.
        Dim toByte As Byte() = System.Convert.FromBase64String(sText)
        ' Bytes that do not exist in the current code page may come back as substitute characters
        ' rather than the original text.
        Return System.Text.Encoding.Default.GetString(toByte)
    End Function

    ''' <summary>
    ''' Lizenz.tko needs at least five Base64 lines: customer number, Name1, Name2, street, and
    ''' postcode with town. With fewer lines the index throws, only a stack trace is shown, and the
    ''' fields filled so far stay filled.
    ''' </summary>
    Public Sub LizenzTkoImport()

        Dim str As String
        Dim strarray As New List(Of String)
        ' The path is built from the working directory at call time, not from PathLizenz, and
        ' "\Config\" already ends in a separator, so the file name is simply appended.
        Dim strDir As String = Directory.GetCurrentDirectory & "\Config\"
        Dim strDatei1 As String = "Lizenz.tko"

        ' If the file is missing, the method returns without any message, and the five text boxes
        ' keep their designer text.
        If File.Exists(strDir + strDatei1) Then

            Try
                ' The lines are Base64 and therefore plain ASCII, so the reader's encoding only
                ' matters once FromBase64 turns the bytes back into text.
                Using sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(strDir + strDatei1, System.Text.Encoding.Default)
                    ' Reads every line up to end of file. Lines past the last index used below are
                    ' ignored.
                    Do While sr.Peek() <> -1
                        ' ReadLine strips the line terminator, so every list entry is exactly one
                        ' Base64 value.
                        str = sr.ReadLine()
                        strarray.Add(str)
                    Loop
                    ' The Using block disposes the reader anyway. Close here only releases the
                    ' file a little earlier.
                    sr.Close()

                End Using

                ' Index 0 is the customer number. Each assignment runs in turn, so a failure at
                ' index 3 leaves the boxes for indexes 0 to 2 already filled.
                TxtKundenNr.Text = FromBase64(strarray(0))
                TxtName1.Text = FromBase64(strarray(1))
                TxtName2.Text = FromBase64(strarray(2))
                TxtStrasse.Text = FromBase64(strarray(3))
                TxtPlzOrt.Text = FromBase64(strarray(4))


            Catch ex As Exception
                ' Only the stack trace is shown, without the exception message.
                MessageBox.Show(ex.StackTrace)
            End Try

        End If


    End Sub

    ''' <summary>
    ''' The settings file needs at least 23 lines (indexes 0 to 22), and a 24th line is optional.
    ''' With fewer than 23 lines the list index throws, and the outer catch shows its message box.
    ''' </summary>
    Private Sub EinstellungenImport()

        Dim StartPath As Integer
        Dim VerdichteJaNein As Integer
        Dim SemiBuchungJaNein As Integer
        Dim SemiBuchungReplace As String
        Dim SemiStammdatenJaNein As Integer
        Dim SemiStammReplace As String
        Dim ProgrammeMandantJaNein As String
        Dim ProgrammKostJaNein As Long
        Dim ProgrammFibuJaNein As Long
        Dim ProgrammLohnJaNein As Long
        Dim ProgrammAnlagJaNein As Long
        Dim ProgrammIndividualJaNein As Long
        Dim ExportCsvJaNein As Long
        Dim ExportTxtJaNein As Long
        Dim ExportSapJaNein As Long
        Dim ExportXmlJaNein As Long
        Dim ExportSqlJaNein As Long
        Dim ExportJsonJaNein As Long
        Dim FormatEncoding As Long
        Dim AdminSkipStamm As Long
        Dim AdminSkipKblatt As Long
        Dim AdminSkipSusa As Long
        Dim AdminSkipOpliste As Long
        Dim TimestampExportXml As Long
        Dim Dateiname As String = "EinstellungenDesktoptools.ini"
        Dim str As String
        Dim strarray As New List(Of String)
        Dim strDir As String = Directory.GetCurrentDirectory & "\Config\"
        Dim strDatei1 As String = Dateiname

        If File.Exists(strDir + strDatei1) Then
            Try
                Using sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(strDir + strDatei1, System.Text.Encoding.Default)
                    Do While sr.Peek() <> -1
                        str = sr.ReadLine()
                        strarray.Add(str)
                    Loop
                    sr.Close()


                End Using

                ' The decoded String is converted implicitly to Integer or Long. "1" becomes 1,
                ' while text that is not numeric throws InvalidCastException, which the outer
                ' catch reports.
                StartPath = FromBase64(strarray(0))
                VerdichteJaNein = FromBase64(strarray(1))
                SemiBuchungJaNein = FromBase64(strarray(2))
                SemiBuchungReplace = FromBase64(strarray(3))
                SemiStammdatenJaNein = FromBase64(strarray(4))
                SemiStammReplace = FromBase64(strarray(5))
                ProgrammeMandantJaNein = FromBase64(strarray(6))
                ' The file order puts Fibu at 7 and Kost at 8, unlike the order of the
                ' declarations above. The file order is what any writer must follow.
                ProgrammFibuJaNein = FromBase64(strarray(7))
                ProgrammKostJaNein = FromBase64(strarray(8))
                ProgrammLohnJaNein = FromBase64(strarray(9))
                ProgrammAnlagJaNein = FromBase64(strarray(10))
                ProgrammIndividualJaNein = FromBase64(strarray(11))
                ExportCsvJaNein = FromBase64(strarray(12))
                ExportTxtJaNein = FromBase64(strarray(13))
                ExportSapJaNein = FromBase64(strarray(14))
                ExportXmlJaNein = FromBase64(strarray(15))
                ExportSqlJaNein = FromBase64(strarray(16))
                ExportJsonJaNein = FromBase64(strarray(17))
                FormatEncoding = FromBase64(strarray(18))
                AdminSkipStamm = FromBase64(strarray(19))
                AdminSkipKblatt = FromBase64(strarray(20))
                AdminSkipSusa = FromBase64(strarray(21))
                AdminSkipOpliste = FromBase64(strarray(22))

                Try
                    TimestampExportXml = FromBase64(strarray(23))


                Catch ex As Exception
                    ' The string "1" is converted to the Long 1, so a missing timestamp line
                    ' selects OptTimestampJa further down.
                    TimestampExportXml = "1"
                End Try


                ' ProgrammeMandantJaNein is a String, so VB converts it to a number for this
                ' comparison. A non-numeric value throws here rather than at the assignment.
                If ProgrammeMandantJaNein = 0 Then
                    ChkBoxProgrammMandant.Checked = False
                ElseIf ProgrammeMandantJaNein = 1 Then
                    ChkBoxProgrammMandant.Checked = True
                End If

                ' These flags are Long, so the comparison is numeric. The value 2 matches neither
                ' branch and leaves the check box unchanged.
                If ProgrammFibuJaNein = 0 Then
                    ChkBoxProgrammFibu.Checked = False
                ElseIf ProgrammFibuJaNein = 1 Then
                    ChkBoxProgrammFibu.Checked = True
                End If

                If ProgrammLohnJaNein = 0 Then
                    ChkBoxProgrammLohn.Checked = False
                ElseIf ProgrammLohnJaNein = 1 Then
                    ChkBoxProgrammLohn.Checked = True
                End If

                If ProgrammKostJaNein = 0 Then
                    ChkBoxProgrammKost.Checked = False
                ElseIf ProgrammKostJaNein = 1 Then
                    ChkBoxProgrammKost.Checked = True
                End If

                If ProgrammAnlagJaNein = 0 Then
                    ChkBoxProgrammAnlag.Checked = False
                ElseIf ProgrammAnlagJaNein = 1 Then
                    ChkBoxProgrammAnlag.Checked = True
                End If

                If ProgrammIndividualJaNein = 0 Then
                    ChkBoxProgrammIndividual.Checked = False
                ElseIf ProgrammIndividualJaNein = 1 Then
                    ChkBoxProgrammIndividual.Checked = True
                End If

                ' For every flag, a value other than 0 or 1 leaves the control in its designer
                ' state. Only the chosen option button is set, because its group clears the
                ' sibling.
                If VerdichteJaNein = 0 Then
                    OptVerdichtNein.Checked = True
                ElseIf VerdichteJaNein = 1 Then
                    OptVerdichtJa.Checked = True
                End If

                ' The replacement text is loaded only when the flag is 1. With 0 the box is
                ' disabled and keeps its designer text.
                If SemiStammdatenJaNein = 0 Then
                    OptSemiStammdatenNein.Checked = True
                    TxtSemiStammReplace.Enabled = False
                ElseIf SemiStammdatenJaNein = 1 Then
                    OptSemiStammdatenJa.Checked = True
                    TxtSemiStammReplace.Enabled = True
                    TxtSemiStammReplace.Text = SemiStammReplace
                End If

                If SemiBuchungJaNein = 0 Then
                    OptSemiBuchungNein.Checked = True
                    TxtSemiBuchungReplace.Enabled = False
                ElseIf SemiBuchungJaNein = 1 Then
                    OptSemiBuchungJa.Checked = True
                    TxtSemiBuchungReplace.Enabled = True
                    TxtSemiBuchungReplace.Text = SemiBuchungReplace
                End If

                ' StartPath is 0 for manual start and 1 for automatic start.
                If StartPath = 0 Then
                    OptStartManuell.Checked = True
                ElseIf StartPath = 1 Then
                    OptStartAutomatik.Checked = True
                End If

                ' The export flags are applied even to check boxes that Load has hidden, such as
                ' SAP, XML and JSON, so their state is still kept.
                If ExportCsvJaNein = 0 Then
                    ChkExportCsv.Checked = False
                ElseIf ExportCsvJaNein = 1 Then
                    ChkExportCsv.Checked = True
                End If

                If ExportTxtJaNein = 0 Then
                    ChkExportTxt.Checked = False
                ElseIf ExportTxtJaNein = 1 Then
                    ChkExportTxt.Checked = True
                End If

                If ExportSapJaNein = 0 Then
                    ChkExportSap.Checked = False
                ElseIf ExportSapJaNein = 1 Then
                    ChkExportSap.Checked = True
                End If

                If ExportXmlJaNein = 0 Then
                    ChkExportXml.Checked = False
                ElseIf ExportXmlJaNein = 1 Then
                    ChkExportXml.Checked = True
                End If

                If ExportSqlJaNein = 0 Then
                    ChkExportSql.Checked = False
                ElseIf ExportSqlJaNein = 1 Then
                    ChkExportSql.Checked = True
                End If

                If ExportJsonJaNein = 0 Then
                    ChkExportJson.Checked = False
                ElseIf ExportJsonJaNein = 1 Then
                    ChkExportJson.Checked = True
                End If

                ' FormatEncoding is a stored index into the eight encoding items above, not an
                ' encoding value. If the value is outside 0 to 7, SelectedIndex throws and the
                ' outer catch shows its error, but every control set before this line keeps its
                ' new state.
                CbxFormatEncoding.SelectedIndex = FormatEncoding

                ' The four skip flags come from indexes 19 to 22. They are applied only if the
                ' SelectedIndex assignment above did not throw.
                If AdminSkipStamm = 0 Then
                    ChkBoxAdminSkipStamm.Checked = False
                ElseIf AdminSkipStamm = 1 Then
                    ChkBoxAdminSkipStamm.Checked = True
                End If

                If AdminSkipKblatt = 0 Then
                    ChkBoxAdminSkipKblatt.Checked = False
                ElseIf AdminSkipKblatt = 1 Then
                    ChkBoxAdminSkipKblatt.Checked = True
                End If

                If AdminSkipSusa = 0 Then
                    ChkBoxAdminSkipSusa.Checked = False
                ElseIf AdminSkipSusa = 1 Then
                    ChkBoxAdminSkipSusa.Checked = True
                End If

                If AdminSkipOpliste = 0 Then
                    ChkBoxAdminSkipOpListe.Checked = False
                ElseIf AdminSkipOpliste = 1 Then
                    ChkBoxAdminSkipOpListe.Checked = True
                End If

                ' Unlike the other flags, any non-zero value here selects Ja, not only 1.
                If TimestampExportXml = 0 Then
                    OptTimestampNein.Checked = True
                Else
                    OptTimestampJa.Checked = True
                End If


            Catch ex As Exception
                ' Any failure in the block shows this same message box, whether a line is missing,
                ' not Base64 or not numeric.
                MessageBox.Show("Keine gültige Skipkonten.ini vorhanden", "Kritischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Manuell.ini needs at least 37 lines (indexes 0 to 36), and index 37 is optional. Every
    ''' numeric position, including 7, 14 and 15, must decode to a number, because each one is
    ''' converted to Long.
    ''' </summary>
    Private Sub ManuellImport()
        Dim ManSach As Long
        Dim ManUnter As Long
        Dim ManDeb As Long
        Dim ManKred As Long
        Dim ManKblattSach As Long
        Dim ManKblattDeb As Long
        Dim ManKblattKred As Long
        Dim ManReserve1 As Long
        Dim ManSusaSach As Long
        Dim ManSusaDeb As Long
        Dim ManSusaKred As Long
        Dim ManOpliste As Long
        Dim ManKost1 As Long
        Dim ManKost2 As Long
        Dim ManReserve2 As Long
        Dim ManReserve3 As Long
        Dim ManPersonal As Long
        Dim ManLkto As Long
        Dim ManAnlWG As Long
        Dim ManAnlSpiegel As Long
        Dim ManMandant As Long
        Dim ManIndiv1 As Long
        Dim ManIndiv2 As Long
        Dim ManIndiv3 As Long
        Dim ManIndiv4 As Long
        Dim ManIndiv5 As Long
        Dim ManIndiv6 As Long
        Dim ManIndiv7 As Long
        Dim ManIndiv8 As Long

        Dim ManIndiv1Name As String
        Dim ManIndiv2Name As String
        Dim ManIndiv3Name As String
        Dim ManIndiv4Name As String
        Dim ManIndiv5Name As String
        Dim ManIndiv6Name As String
        Dim ManIndiv7Name As String
        Dim ManIndiv8Name As String
        Dim ManAusgeziferteOP As Long
        Dim Dateiname As String = "Manuell.ini"


        Dim str As String
        Dim strarray As New List(Of String)
        Dim strDir As String = Directory.GetCurrentDirectory & "\Config\"
        Dim strDatei1 As String = Dateiname

        If File.Exists(strDir + strDatei1) Then
            Try
                Using sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(strDir + strDatei1, System.Text.Encoding.Default)
                    Do While sr.Peek() <> -1
                        str = sr.ReadLine()
                        strarray.Add(str)
                    Loop
                    sr.Close()


                End Using

                ' Positions 0 to 28 are numeric flags. Positions 29 to 36 are free text for the
                ' eight individual entries, in the same order as the flags at 21 to 28.
                ManSach = FromBase64(strarray(0))
                ManUnter = FromBase64(strarray(1))
                ManDeb = FromBase64(strarray(2))
                ManKred = FromBase64(strarray(3))
                ManKblattSach = FromBase64(strarray(4))
                ManKblattDeb = FromBase64(strarray(5))
                ManKblattKred = FromBase64(strarray(6))
                ManReserve1 = FromBase64(strarray(7))
                ManSusaSach = FromBase64(strarray(8))
                ManSusaDeb = FromBase64(strarray(9))
                ManSusaKred = FromBase64(strarray(10))
                ManOpliste = FromBase64(strarray(11))
                ManKost1 = FromBase64(strarray(12))
                ManKost2 = FromBase64(strarray(13))
                ManReserve2 = FromBase64(strarray(14))
                ManReserve3 = FromBase64(strarray(15))
                ManPersonal = FromBase64(strarray(16))
                ManLkto = FromBase64(strarray(17))
                ManAnlWG = FromBase64(strarray(18))
                ManAnlSpiegel = FromBase64(strarray(19))
                ManMandant = FromBase64(strarray(20))
                ManIndiv1 = FromBase64(strarray(21))
                ManIndiv2 = FromBase64(strarray(22))
                ManIndiv3 = FromBase64(strarray(23))
                ManIndiv4 = FromBase64(strarray(24))
                ManIndiv5 = FromBase64(strarray(25))
                ManIndiv6 = FromBase64(strarray(26))
                ManIndiv7 = FromBase64(strarray(27))
                ManIndiv8 = FromBase64(strarray(28))
                ' The name lines are kept as String without conversion, so any text is accepted
                ' here, including text with spaces or umlauts that the ANSI code page can
                ' represent.
                ManIndiv1Name = FromBase64(strarray(29))
                ManIndiv2Name = FromBase64(strarray(30))
                ManIndiv3Name = FromBase64(strarray(31))
                ManIndiv4Name = FromBase64(strarray(32))
                ManIndiv5Name = FromBase64(strarray(33))
                ManIndiv6Name = FromBase64(strarray(34))
                ManIndiv7Name = FromBase64(strarray(35))
                ManIndiv8Name = FromBase64(strarray(36))

                ' As in EinstellungenImport, only the last line has its own catch, so a file of
                ' exactly 37 lines still loads.
                Try
                    ManAusgeziferteOP = FromBase64(strarray(37))

                Catch ex As Exception
                    ' If the line is missing or invalid, the value becomes 1, so
                    ' ChkBoxManAusgezifferteOP ends up checked.
                    ManAusgeziferteOP = 1
                End Try

                ' Each flag follows the same rule: 0 clears the box, 1 ticks it, and any other
                ' number leaves the designer state.
                If ManSach = 0 Then
                    ChkBoxManSachkonten.Checked = False
                ElseIf ManSach = 1 Then
                    ChkBoxManSachkonten.Checked = True
                End If

                If ManUnter = 0 Then
                    ChkBoxManUnterkonten.Checked = False
                ElseIf ManUnter = 1 Then
                    ChkBoxManUnterkonten.Checked = True
                End If

                If ManDeb = 0 Then
                    ChkBoxManDebitoren.Checked = False
                ElseIf ManDeb = 1 Then
                    ChkBoxManDebitoren.Checked = True
                End If

                If ManKred = 0 Then
                    ChkBoxManKreditoren.Checked = False
                ElseIf ManKred = 1 Then
                    ChkBoxManKreditoren.Checked = True
                End If


                If ManKblattSach = 0 Then
                    ChkBoxManKblattSachkonten.Checked = False
                ElseIf ManKblattSach = 1 Then
                    ChkBoxManKblattSachkonten.Checked = True
                End If

                If ManKblattDeb = 0 Then
                    ChkBoxManKblattDebitoren.Checked = False
                ElseIf ManKblattDeb = 1 Then
                    ChkBoxManKblattDebitoren.Checked = True
                End If

                If ManKblattKred = 0 Then
                    ChkBoxManKblattKreditoren.Checked = False
                ElseIf ManKblattKred = 1 Then
                    ChkBoxManKblattKreditoren.Checked = True
                End If

                If ManSusaSach = 0 Then
                    ChkBoxManSusaSach.Checked = False
                ElseIf ManSusaSach = 1 Then
                    ChkBoxManSusaSach.Checked = True
                End If

                If ManSusaDeb = 0 Then
                    ChkBoxManSusaDeb.Checked = False
                ElseIf ManSusaDeb = 1 Then
                    ChkBoxManSusaDeb.Checked = True
                End If

                If ManSusaKred = 0 Then
                    ChkBoxManSusaKred.Checked = False
                ElseIf ManSusaKred = 1 Then
                    ChkBoxManSusaKred.Checked = True
                End If

                If ManOpliste = 0 Then
                    ChkBoxManOpListe.Checked = False
                ElseIf ManOpliste = 1 Then
                    ChkBoxManOpListe.Checked = True
                End If

                If ManKost1 = 0 Then
                    ChkBoxManKost1.Checked = False
                ElseIf ManKost1 = 1 Then
                    ChkBoxManKost1.Checked = True
                End If

                If ManKost2 = 0 Then
                    ChkBoxManKost2.Checked = False
                ElseIf ManKost2 = 1 Then
                    ChkBoxManKost2.Checked = True
                End If

                If ManPersonal = 0 Then
                    ChkBoxManPersonal.Checked = False
                ElseIf ManPersonal = 1 Then
                    ChkBoxManPersonal.Checked = True
                End If

                ' ChkBoxManLkto is hidden at load, but this still sets its state from the file.
                If ManLkto = 0 Then
                    ChkBoxManLkto.Checked = False
                ElseIf ManLkto = 1 Then
                    ChkBoxManLkto.Checked = True
                End If

                If ManAnlWG = 0 Then
                    ChkBoxManAnlWG.Checked = False
                ElseIf ManAnlWG = 1 Then
                    ChkBoxManAnlWG.Checked = True
                End If

                If ManAnlSpiegel = 0 Then
                    ChkBoxManAnlSpiegel.Checked = False
                ElseIf ManAnlSpiegel = 1 Then
                    ChkBoxManAnlSpiegel.Checked = True
                End If

                If ManMandant = 0 Then
                    ChkBoxManMandant.Checked = False
                ElseIf ManMandant = 1 Then
                    ChkBoxManMandant.Checked = True
                End If

                ' The name is loaded only when the flag is 0 or 1. With any other flag value the
                ' text box keeps its designer text.
                If ManIndiv1 = 0 Then
                    ChkBoxManIndiv1.Checked = False
                    TxtManIndiv1.Text = ManIndiv1Name
                ElseIf ManIndiv1 = 1 Then
                    ChkBoxManIndiv1.Checked = True
                    TxtManIndiv1.Text = ManIndiv1Name
                End If

                If ManIndiv2 = 0 Then
                    ChkBoxManIndiv2.Checked = False
                    TxtManIndiv2.Text = ManIndiv2Name
                ElseIf ManIndiv2 = 1 Then
                    ChkBoxManIndiv2.Checked = True
                    TxtManIndiv2.Text = ManIndiv2Name
                End If

                If ManIndiv3 = 0 Then
                    ChkBoxManIndiv3.Checked = False
                    TxtManIndiv3.Text = ManIndiv3Name
                ElseIf ManIndiv3 = 1 Then
                    ChkBoxManIndiv3.Checked = True
                    TxtManIndiv3.Text = ManIndiv3Name
                End If

                If ManIndiv4 = 0 Then
                    ChkBoxManIndiv4.Checked = False
                    TxtManIndiv4.Text = ManIndiv4Name
                ElseIf ManIndiv4 = 1 Then
                    ChkBoxManIndiv4.Checked = True
                    TxtManIndiv4.Text = ManIndiv4Name
                End If

                If ManIndiv5 = 0 Then
                    ChkBoxManIndiv5.Checked = False
                    TxtManIndiv5.Text = ManIndiv5Name
                ElseIf ManIndiv5 = 1 Then
                    ChkBoxManIndiv5.Checked = True
                    TxtManIndiv5.Text = ManIndiv5Name
                End If

                If ManIndiv6 = 0 Then
                    ChkBoxManIndiv6.Checked = False
                    TxtManIndiv6.Text = ManIndiv6Name
                ElseIf ManIndiv6 = 1 Then
                    ChkBoxManIndiv6.Checked = True
                    TxtManIndiv6.Text = ManIndiv6Name
                End If

                If ManIndiv7 = 0 Then
                    ChkBoxManIndiv7.Checked = False
                    TxtManIndiv7.Text = ManIndiv7Name
                ElseIf ManIndiv7 = 1 Then
                    ChkBoxManIndiv7.Checked = True
                    TxtManIndiv7.Text = ManIndiv7Name
                End If

                If ManIndiv8 = 0 Then
                    ChkBoxManIndiv8.Checked = False
                    TxtManIndiv8.Text = ManIndiv8Name
                ElseIf ManIndiv8 = 1 Then
                    ChkBoxManIndiv8.Checked = True
                    TxtManIndiv8.Text = ManIndiv8Name
                End If

                ' This is the last control set in the method. It runs only if every earlier
                ' conversion succeeded.
                If ManAusgeziferteOP = 0 Then
                    ChkBoxManAusgezifferteOP.Checked = False
                ElseIf ManAusgeziferteOP = 1 Then
                    ChkBoxManAusgezifferteOP.Checked = True
                End If

            Catch ex As Exception
                ' Controls set before the failing line keep their new values, because nothing is
                ' rolled back.
                MessageBox.Show(ex.StackTrace)
            End Try
        End If
    End Sub

#End Region

#End Region

End Class
