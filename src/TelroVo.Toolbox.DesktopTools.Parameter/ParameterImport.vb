' Loads the desktop toolbox configuration from text files into public fields and DataTables that
' the rest of the program reads. Most files hold one Base64 value per line at a fixed position,
' which FromBase64 decodes and the assignment converts implicitly to the field's type. A few files
' hold semicolon-separated lines that become table rows instead. ImportKonfigurationen runs the
' whole load in a fixed order, and its FolderCreate step must have run before any Skip...Einlesen
' call, because those readers fall back to placeholder files that FolderCreate creates in folder
' "0". The Skip readers also need Mandant set first, and they refill their tables on every call.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Security

''' <summary>
''' All results live in instance members, so a caller loads through one instance and then reads that
''' instance's members; FromBase64 is the only method that returns a value.
''' </summary>
Public Class ParameterImport

#Region "Properties"

    Public Property LizenzArt As Integer
    Public Property User As String
    Public Property Password As String
    ''' <summary>
    ''' Scratch value of ImportMandantenAutomatik; after a load it holds the number from the file's
    ''' last line.
    ''' </summary>
    Public Property MandantenNrAutomatik As Long
    ''' <summary>
    ''' Scratch values of ImportPfadangaben; after a load they hold the parts of the last
    ''' non-default line of the path file.
    ''' </summary>
    Public Property MandantNrPfad As String
    Public Property Pfadangabe As String
    ''' <summary>
    ''' Picks the subfolder under Config\Exporttoolbox that the Skip readers use; set it before
    ''' calling them.
    ''' </summary>
    Public Property Mandant As Long


    ''' <summary>
    ''' Columns Mandant (Double) and Pfad; ImportPfadangaben fills it, with the default row for
    ''' Mandant 0 first.
    ''' </summary>
    Public DtlPfade As New DataTable
    ''' <summary>
    ''' One Long column Mandant, filled from the first field of each line of
    ''' Automatik_Mandanten.ini.
    ''' </summary>
    Public DtlMandantenAutomatik As New DataTable
    Public DtlUser As New DataTable
    ''' <summary>
    ''' Each of the three Skip tables has a single String column Konto, filled by its matching
    ''' Skip...Einlesen method.
    ''' </summary>
    Public DtlSkipSachKonten As New DataTable
    Public DtlSkipDebitoren As New DataTable
    Public DtlSkipKreditoren As New DataTable

#End Region

#Region "Fields"
    Private Property PathImport As String = System.IO.Path.Combine(Directory.GetCurrentDirectory, "Config")
    Private MandantDefault As Long = 0
    ''' <summary>
    ''' Evaluated once when the instance is built, so a later change of the working directory does
    ''' not move it; every file except the path file is read from here.
    ''' </summary>
    Private PathLizenz As String = System.IO.Path.Combine(Directory.GetCurrentDirectory, "Config")
    Private ToolboxData As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    ''' <summary>
    ''' The path file is read from this DesktopToolbox folder under the user's Documents, not from
    ''' Config.
    ''' </summary>
    Private PathToolBoxData = System.IO.Path.Combine(ToolboxData, "DesktopToolbox")
    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is absent and "" when only the value is
    ''' absent; the If coalesces both cases to "".
    ''' </summary>
    Private PathZmis = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", ""), "")
    ''' <summary>
    ''' With PathZmis empty, Combine drops nothing and yields the relative path
    ''' Daten\DesktopToolbox\Exporttoolbox\0, because MandantDefault 0 becomes "0".
    ''' </summary>
    Private PathExportStandard As String = System.IO.Path.Combine(PathZmis, "Daten", "DesktopToolbox", "Exporttoolbox", MandantDefault)
    ''' <summary>
    ''' Resolves to Config\Exporttoolbox\0, the same folder that the Skip readers use as their
    ''' fallback with a literal "0".
    ''' </summary>
    Private PathStandardSkipdateien As String = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", MandantDefault)
    ''' <summary>
    ''' Overwritten by every Skip reader, so after a call it holds the folder that reader last
    ''' tried.
    ''' </summary>
    Private PathSkipImport As String


    'Lizenzen
    Public LizenzProgrammMandant As Long
    Public LizenzProgrammFibu As Long
    Public LizenzProgrammKost As Long
    Public LizenzProgrammLohn As Long
    Public LizenzProgrammAnlag As Long
    Public LizenzProgrammIndividual As Long

    Public Expandieren As Integer
    Public SemikolonBuchungstext As Integer
    Public ReplaceCharBuchungstext As String
    Public SemikolonKurzbezeichnungen As Integer
    Public ReplaceCharKurzBezeichnungen As String

    Public SkipStammdaten As Integer
    Public SkipKontenblaetter As Integer
    Public SkipSaldenlisten As Integer
    Public SkipOpListen As Integer
    Public TimeStampSpeichern As Integer

    Public KundenNummer As String
    Public Name1 As String
    Public Name2 As String
    Public Strasse As String
    Public PlzOrt As String

    ''' <summary>
    ''' Filled by ImportConfigManuell from Manuell.ini; the file positions follow that method, not
    ''' this declaration order.
    ''' </summary>
    Public LizenzDebitorenstamm As Long
    Public LizenzKreditorenstamm As Long
    Public LizenzSachkontenstamm As Long
    Public LizenzUnterkontenstamm As Long
    Public LizenzKontenSachkonten As Long
    Public LizenzKontenDebitoren As Long
    Public LizenzKontenKreditoren As Long
    Public LizenzBelegeManuell As Long
    Public LizenzSaldenlisteSachkonten As Long
    Public LizenzSaldenlisteDebitoren As Long
    Public LizenzSaldenlisteKreditoren As Long
    Public LizenzOffenePosten As Long
    Public LizenzAusgeziffertePosten As Long
    Public LizenzKost1Stamm As Long
    Public LizenzKost2Stamm As Long
    Public LizenzKost1Bewegungen As Long
    Public LizenzKost2Bewegungen As Long
    Public LizenzPersonalstamm As Long
    Public LizenzLohnkonten As Long
    Public LizenzAnlWgStamm As Long
    Public LizenzAnlAuswert1 As Long
    Public LizenzMandantenstamm As Long

    ''' <summary>
    ''' Filled by ImportConfigAutomatik from Automatik.ini at fixed positions.
    ''' </summary>
    Public LizenzDebitorenstammAutomatik As Long
    Public LizenzKreditorenstammAutomatik As Long
    Public LizenzSachkontenstammAutomatik As Long
    Public LizenzKontenSachkontenAutomatik As Long
    Public LizenzKontenUnterkontenAutomatik As Long
    Public LizenzKontenDebitorenAutomatik As Long
    Public LizenzKontenKreditorenAutomatik As Long
    Public LizenzBelegeAutomatik As Long
    Public LizenzSaldenlisteSachkontenAutomatik As Long
    Public LizenzSaldenlisteDebitorenAutomatik As Long
    Public LizenzSaldenlisteKreditorenAutomatik As Long
    Public LizenzOffenePostenAutomatik As Long
    Public LizenzAusgeziffertePostenAutomatik As Long
    Public LizenzKost1StammAutomatik As Long
    Public LizenzKost2StammAutomatik As Long
    Public LizenzKost1BewegungenAutomatik As Long
    Public LizenzKost2BewegungenAutomatik As Long
    Public LizenzPersonalstammAutomatik As Long
    Public LizenzLohnkontenAutomatik As Long
    Public LizenzAnlWgStammAutomatik As Long
    Public LizenzAnlAuswert1Automatik As Long
    Public LizenzMandantenstammAutomatik As Long

    Public ExportCsv As Long
    Public ExportTxt As Long
    Public ExportSap As Long
    Public ExportXml As Long
    Public ExportSql As Long
    Public ExportJson As Long
    Public EncodingFormat As Long

    Public LizenzIndividual1 As Long
    Public LizenzIndividual2 As Long
    Public LizenzIndividual3 As Long
    Public LizenzIndividual4 As Long
    Public LizenzIndividual5 As Long
    Public LizenzIndividual6 As Long
    Public LizenzIndividual7 As Long
    Public LizenzIndividual8 As Long
    Public LizenzIndividualText1 As String
    Public LizenzIndividualText2 As String
    Public LizenzIndividualText3 As String
    Public LizenzIndividualText4 As String
    Public LizenzIndividualText5 As String
    Public LizenzIndividualText6 As String
    Public LizenzIndividualText7 As String
    Public LizenzIndividualText8 As String
    Public LizenzIndividualAutomatik1 As Long
    Public LizenzIndividualAutomatik2 As Long
    Public LizenzIndividualAutomatik3 As Long
    Public LizenzIndividualAutomatik4 As Long
    Public LizenzIndividualAutomatik5 As Long
    Public LizenzIndividualAutomatik6 As Long
    Public LizenzIndividualAutomatik7 As Long
    Public LizenzIndividualAutomatik8 As Long
    Public LizenzIndividualTextAutomatik1 As String
    Public LizenzIndividualTextAutomatik2 As String
    Public LizenzIndividualTextAutomatik3 As String
    Public LizenzIndividualTextAutomatik4 As String
    Public LizenzIndividualTextAutomatik5 As String
    Public LizenzIndividualTextAutomatik6 As String
    Public LizenzIndividualTextAutomatik7 As String
    Public LizenzIndividualTextAutomatik8 As String

    Public AutomatikWj0 As String
    Public AutomatikWj1 As String
    Public AutomatikWj2 As String
    Public AutomatikWj3 As String
    Public AutomatikWj4 As String
    Public AutomatikWj5 As String
    Public AutomatikWj6 As String
    Public AutomatikWj7 As String
    Public AutomatikWj8 As String
    Public AutomatikWj9 As String


#End Region

    ''' <summary>
    ''' Decodes one Base64 line to text; invalid Base64 throws FormatException, which the Try blocks
    ''' in the import methods rely on.
    ''' </summary>
    Private Function FromBase64(sText As String) As String
        Dim encodedDataAsBytes As Byte()

        encodedDataAsBytes = Convert.FromBase64String(sText)
        'nur Encoding.Default erzeugt korrekte Umlaute
        Return System.Text.Encoding.Default.GetString(encodedDataAsBytes)
    End Function


    ''' <summary>
    ''' Fills every field in this order; FolderCreate must come before any Skip reader, and each
    ''' step only reads its own file, so a missing file leaves that step's members unchanged.
    ''' </summary>
    Public Sub ImportKonfigurationen()
        ImportLizenz()
        FolderCreate()
        EinstellungenImport()
        ImportUser()
        ImportConfigManuell()
        ImportConfigAutomatik()
        ImportPfadangaben()
        ImportMandantenAutomatik()
    End Sub

    Public Sub ImportLizenz()
        Dim Zeile As String
        Dim Dateiname As String = "Lizenz.tko"
        Dim Lizenz As New List(Of String)

        ' When the file is missing, the five customer fields keep their previous values, which are
        ' Nothing on a first load.
        If File.Exists(System.IO.Path.Combine(PathLizenz, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, Dateiname), System.Text.Encoding.Default)
                ' Peek returns -1 only at end of stream, so this collects every line, empty ones
                ' included.
                Do While objReader.Peek() <> -1
                    Zeile = objReader.ReadLine()
                    Lizenz.Add(Zeile)
                Loop

                objReader.Close()
            End Using
            ' The file needs at least five lines; with fewer lines the List indexer throws
            ' ArgumentOutOfRangeException and the remaining fields stay unset.
            KundenNummer = FromBase64(Lizenz(0))
            Name1 = FromBase64(Lizenz(1))
            Name2 = FromBase64(Lizenz(2))
            Strasse = FromBase64(Lizenz(3))
            PlzOrt = FromBase64(Lizenz(4))
        End If

    End Sub

    Private Sub EinstellungenImport()
        Dim Dateiname As String = "EinstellungenDesktoptools.ini"
        Dim Zeile As String
        Dim Einstellungen As New List(Of String)

        If File.Exists(System.IO.Path.Combine(PathLizenz, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, Dateiname), System.Text.Encoding.Default)
                Do While objReader.Peek() <> -1
                    Zeile = objReader.ReadLine()
                    Einstellungen.Add(Zeile)
                Loop

                objReader.Close()
            End Using
            ' The decoded strings go into numeric fields by implicit conversion, e.g. a line
            ' decoding to "1" sets LizenzArt to 1, while a non-numeric text throws
            ' InvalidCastException.
            LizenzArt = FromBase64(Einstellungen(0))
            Expandieren = FromBase64(Einstellungen(1))
            SemikolonBuchungstext = FromBase64(Einstellungen(2))
            ReplaceCharBuchungstext = FromBase64(Einstellungen(3))
            SemikolonKurzbezeichnungen = FromBase64(Einstellungen(4))
            ReplaceCharKurzBezeichnungen = FromBase64(Einstellungen(5))

            LizenzProgrammMandant = FromBase64(Einstellungen(6))
            LizenzProgrammFibu = FromBase64(Einstellungen(7))
            LizenzProgrammKost = FromBase64(Einstellungen(8))
            LizenzProgrammLohn = FromBase64(Einstellungen(9))
            LizenzProgrammAnlag = FromBase64(Einstellungen(10))
            LizenzProgrammIndividual = FromBase64(Einstellungen(11))

            ExportCsv = FromBase64(Einstellungen(12))
            ExportTxt = FromBase64(Einstellungen(13))
            ExportSap = FromBase64(Einstellungen(14))
            ExportXml = FromBase64(Einstellungen(15))
            ExportSql = FromBase64(Einstellungen(16))
            ExportJson = FromBase64(Einstellungen(17))
            EncodingFormat = FromBase64(Einstellungen(18))

            SkipStammdaten = FromBase64(Einstellungen(19))
            SkipKontenblaetter = FromBase64(Einstellungen(20))
            SkipSaldenlisten = FromBase64(Einstellungen(21))
            SkipOpListen = FromBase64(Einstellungen(22))
            Try
                TimeStampSpeichern = FromBase64(Einstellungen(23))
            Catch ex As Exception
                TimeStampSpeichern = "1"
            End Try

        End If
    End Sub

    Private Sub ImportPfadangaben()
        Dim Dateiname As String = "PfadangabenDesktoptools.ini"
        Dim _Pfad As String
        Dim Konfiguration As New List(Of String)

        ' Rows are cleared and columns are added only once, so repeated calls rebuild the table
        ' instead of duplicating it.
        DtlPfade.Rows.Clear()
        If Not DtlPfade.Columns.Contains("Mandant") Then
            With DtlPfade
                .Columns.Add("Mandant", GetType(Double))
                .Columns.Add("Pfad", Type.GetType("System.String"))
            End With
        End If

        ' The registry is read a second time in case the value was missing when the instance was
        ' built, and the standard path is recomputed from it.
        If String.IsNullOrEmpty(PathZmis) Then
            PathZmis = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", ""), "")
            PathExportStandard = System.IO.Path.Combine(PathZmis, "Daten", "DesktopToolbox", "Exporttoolbox", MandantDefault)
        End If

        If File.Exists(System.IO.Path.Combine(PathToolBoxData, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathToolBoxData, Dateiname), System.Text.Encoding.Default)
                Do While objReader.Peek() <> -1
                    _Pfad = objReader.ReadLine()
                    ' A line that isn't valid Base64 is kept as plain text, so the file may mix
                    ' encoded and readable lines.
                    Try
                        Konfiguration.Add(FromBase64(_Pfad))
                    Catch ex As Exception
                        Konfiguration.Add(_Pfad)
                    End Try

                Loop
                objReader.Close()
            End Using

            'standardpfad wird nicht über Konfig bearbeitet
            DtlPfade.Rows.Add(MandantDefault, PathExportStandard)
            ' Each entry is Mandant;Pfad, e.g. the decoded line "1001;D:\Export" adds the row
            ' (1001, "D:\Export").
            For i As Long = 0 To Konfiguration.Count - 1
                Dim Konfiguration2 As String() = Split(Konfiguration(i), Delimiter:=";")
                MandantNrPfad = Konfiguration2(0)
                ' The string is compared numerically, so "0" and "00" are both skipped, which
                ' keeps the default row the only one for Mandant 0; a non-numeric first field
                ' throws.
                If Not MandantNrPfad = 0 Then
                    ' A line without a semicolon has no second field and throws
                    ' IndexOutOfRangeException.
                    Pfadangabe = Konfiguration2(1)
                    DtlPfade.Rows.Add(MandantNrPfad, Pfadangabe)
                End If
            Next

        End If
    End Sub

    Private Sub ImportMandantenAutomatik()
        Dim Dateiname As String = "Automatik_Mandanten.ini"

        Dim Konfiguration As New List(Of String)
        Dim Zeile As String

        ' Unlike DtlPfade, this table's rows are not cleared before reading.
        If Not DtlMandantenAutomatik.Columns.Contains("Mandant") Then
            DtlMandantenAutomatik.Columns.Add("Mandant", GetType(Long))
        End If

        If File.Exists(System.IO.Path.Combine(PathLizenz, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, Dateiname), System.Text.Encoding.Default)
                Do While objReader.Peek() <> -1
                    Zeile = objReader.ReadLine()
                    Konfiguration.Add(Zeile)
                Loop
                objReader.Close()
            End Using

            For i As Long = 0 To Konfiguration.Count - 1
                Dim Konfiguration2 As String() = Split(Konfiguration(i), Delimiter:=";")
                ' Only the first semicolon field is Base64-decoded and converted to Long; any
                ' further fields on the line are ignored.
                MandantenNrAutomatik = FromBase64(Konfiguration2(0))
                DtlMandantenAutomatik.Rows.Add(MandantenNrAutomatik)
            Next
        End If
    End Sub

    Private Sub ImportConfigManuell()
        Dim Dateiname As String = "Manuell.ini"
        Dim Zeile As String
        Dim Konfiguration As New List(Of String)


        If File.Exists(System.IO.Path.Combine(PathLizenz, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, Dateiname), System.Text.Encoding.Default)
                Do While objReader.Peek() <> -1
                    Zeile = objReader.ReadLine()
                    Konfiguration.Add(Zeile)
                Loop

                objReader.Close()
            End Using

            LizenzSachkontenstamm = FromBase64(Konfiguration(0))
            LizenzUnterkontenstamm = FromBase64(Konfiguration(1))
            LizenzDebitorenstamm = FromBase64(Konfiguration(2))
            LizenzKreditorenstamm = FromBase64(Konfiguration(3))

            LizenzKontenSachkonten = FromBase64(Konfiguration(4))
            LizenzKontenDebitoren = FromBase64(Konfiguration(5))
            LizenzKontenKreditoren = FromBase64(Konfiguration(6))

            LizenzBelegeManuell = FromBase64(Konfiguration(7))

            LizenzSaldenlisteSachkonten = FromBase64(Konfiguration(8))
            LizenzSaldenlisteDebitoren = FromBase64(Konfiguration(9))
            LizenzSaldenlisteKreditoren = FromBase64(Konfiguration(10))
            LizenzOffenePosten = FromBase64(Konfiguration(11))

            LizenzKost1Stamm = FromBase64(Konfiguration(12))
            LizenzKost2Stamm = FromBase64(Konfiguration(13))
            LizenzKost1Bewegungen = FromBase64(Konfiguration(14))
            LizenzKost2Bewegungen = FromBase64(Konfiguration(15))

            LizenzPersonalstamm = FromBase64(Konfiguration(16))
            LizenzLohnkonten = FromBase64(Konfiguration(17))

            LizenzAnlWgStamm = FromBase64(Konfiguration(18))
            LizenzAnlAuswert1 = FromBase64(Konfiguration(19))

            LizenzMandantenstamm = FromBase64(Konfiguration(20))

            LizenzIndividual1 = FromBase64(Konfiguration(21))
            LizenzIndividual2 = FromBase64(Konfiguration(22))
            LizenzIndividual3 = FromBase64(Konfiguration(23))
            LizenzIndividual4 = FromBase64(Konfiguration(24))
            LizenzIndividual5 = FromBase64(Konfiguration(25))
            LizenzIndividual6 = FromBase64(Konfiguration(26))
            LizenzIndividual7 = FromBase64(Konfiguration(27))
            LizenzIndividual8 = FromBase64(Konfiguration(28))

            LizenzIndividualText1 = FromBase64(Konfiguration(29))
            LizenzIndividualText2 = FromBase64(Konfiguration(30))
            LizenzIndividualText3 = FromBase64(Konfiguration(31))
            LizenzIndividualText4 = FromBase64(Konfiguration(32))
            LizenzIndividualText5 = FromBase64(Konfiguration(33))
            LizenzIndividualText6 = FromBase64(Konfiguration(34))
            LizenzIndividualText7 = FromBase64(Konfiguration(35))
            LizenzIndividualText8 = FromBase64(Konfiguration(36))
            Try
                LizenzAusgeziffertePosten = FromBase64(Konfiguration(37))
            Catch ex As Exception
                LizenzAusgeziffertePosten = 1
            End Try
        End If
    End Sub

    Private Sub ImportConfigAutomatik()
        Dim Dateiname As String = "Automatik.ini"
        Dim Zeile As String
        Dim Konfiguration As New List(Of String)


        If File.Exists(System.IO.Path.Combine(PathLizenz, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, Dateiname), System.Text.Encoding.Default)
                Do While objReader.Peek() <> -1
                    Zeile = objReader.ReadLine()
                    Konfiguration.Add(Zeile)
                Loop

                objReader.Close()
            End Using

            LizenzSachkontenstammAutomatik = FromBase64(Konfiguration(0))
            LizenzKontenUnterkontenAutomatik = FromBase64(Konfiguration(1))
            LizenzDebitorenstammAutomatik = FromBase64(Konfiguration(2))
            LizenzKreditorenstammAutomatik = FromBase64(Konfiguration(3))

            LizenzKontenSachkontenAutomatik = FromBase64(Konfiguration(4))
            LizenzKontenDebitorenAutomatik = FromBase64(Konfiguration(5))
            LizenzKontenKreditorenAutomatik = FromBase64(Konfiguration(6))

            LizenzBelegeAutomatik = FromBase64(Konfiguration(7))

            LizenzSaldenlisteSachkontenAutomatik = FromBase64(Konfiguration(8))
            LizenzSaldenlisteDebitorenAutomatik = FromBase64(Konfiguration(9))
            LizenzSaldenlisteKreditorenAutomatik = FromBase64(Konfiguration(10))
            LizenzOffenePostenAutomatik = FromBase64(Konfiguration(11))

            LizenzKost1StammAutomatik = FromBase64(Konfiguration(12))
            LizenzKost2StammAutomatik = FromBase64(Konfiguration(13))
            LizenzKost1BewegungenAutomatik = FromBase64(Konfiguration(14))
            LizenzKost2BewegungenAutomatik = FromBase64(Konfiguration(15))

            LizenzPersonalstammAutomatik = FromBase64(Konfiguration(16))
            LizenzLohnkontenAutomatik = FromBase64(Konfiguration(17))

            LizenzAnlWgStammAutomatik = FromBase64(Konfiguration(18))
            LizenzAnlAuswert1Automatik = FromBase64(Konfiguration(19))

            LizenzMandantenstammAutomatik = FromBase64(Konfiguration(20))

            LizenzIndividualAutomatik1 = FromBase64(Konfiguration(21))
            LizenzIndividualAutomatik2 = FromBase64(Konfiguration(22))
            LizenzIndividualAutomatik3 = FromBase64(Konfiguration(23))
            LizenzIndividualAutomatik4 = FromBase64(Konfiguration(24))
            LizenzIndividualAutomatik5 = FromBase64(Konfiguration(25))
            LizenzIndividualAutomatik6 = FromBase64(Konfiguration(26))
            LizenzIndividualAutomatik7 = FromBase64(Konfiguration(27))
            LizenzIndividualAutomatik8 = FromBase64(Konfiguration(28))

            LizenzIndividualTextAutomatik1 = FromBase64(Konfiguration(29))
            LizenzIndividualTextAutomatik2 = FromBase64(Konfiguration(30))
            LizenzIndividualTextAutomatik3 = FromBase64(Konfiguration(31))
            LizenzIndividualTextAutomatik4 = FromBase64(Konfiguration(32))
            LizenzIndividualTextAutomatik5 = FromBase64(Konfiguration(33))
            LizenzIndividualTextAutomatik6 = FromBase64(Konfiguration(34))
            LizenzIndividualTextAutomatik7 = FromBase64(Konfiguration(35))
            LizenzIndividualTextAutomatik8 = FromBase64(Konfiguration(36))

            AutomatikWj0 = FromBase64(Konfiguration(37))
            AutomatikWj1 = FromBase64(Konfiguration(38))
            AutomatikWj2 = FromBase64(Konfiguration(39))
            AutomatikWj3 = FromBase64(Konfiguration(40))
            AutomatikWj4 = FromBase64(Konfiguration(41))
            AutomatikWj5 = FromBase64(Konfiguration(42))
            AutomatikWj6 = FromBase64(Konfiguration(43))
            AutomatikWj7 = FromBase64(Konfiguration(44))
            AutomatikWj8 = FromBase64(Konfiguration(45))
            AutomatikWj9 = FromBase64(Konfiguration(46))

            Try
                LizenzAusgeziffertePostenAutomatik = FromBase64(Konfiguration(47))
            Catch ex As Exception
                LizenzAusgeziffertePostenAutomatik = 0
            End Try

        End If
    End Sub

    Private Sub ImportUser()
        Dim Dateiname As String = "Login.ini"
        Dim Zeile As String

        Dim Konfiguration As New List(Of String)
        If File.Exists(System.IO.Path.Combine(PathLizenz, Dateiname)) Then
            Using objReader As StreamReader = FileSystem.OpenTextFileReader(System.IO.Path.Combine(PathLizenz, Dateiname), System.Text.Encoding.Default)
                Do While objReader.Peek() <> -1
                    Zeile = objReader.ReadLine()
                    Konfiguration.Add(Zeile)
                Loop
                objReader.Close()
            End Using
            ' The loop body runs exactly once, so only the first line of Login.ini is used.
            For i As Long = 0 To 0
                ' The line holds User;Password with each field Base64-encoded separately; a line
                ' without a semicolon throws IndexOutOfRangeException.
                Dim Konfiguration2 As String() = Split(Konfiguration(i), Delimiter:=";")
                User = Konfiguration2(0)
                User = FromBase64(User)

                Password = Konfiguration2(1)
                Password = FromBase64(Password)
            Next
        End If
    End Sub
    Private Sub FolderCreate()
        Dim Dateiname As String = "SkipDebitoren.csv"
        Dim Dateiname1 As String = "SkipKreditoren.csv"
        Dim Dateiname2 As String = "SkipSachkonten.csv"


        ' The standard folder is Config\Exporttoolbox\0, which the Skip readers fall back to.
        If Not Directory.Exists(PathStandardSkipdateien) Then
            Try
                Directory.CreateDirectory(PathStandardSkipdateien)
            Catch ex As Exception
                MessageBox.Show("Fehler beim Erstellen des Ordners " & Environment.NewLine & Environment.NewLine & PathStandardSkipdateien & Environment.NewLine & Environment.NewLine & ex.Message, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Application.Exit only asks the message loops to close and then returns, so the
                ' rest of this method and of the import still runs.
                Application.Exit()
            End Try
        End If

        ' Checked again because creation may have failed, in which case no files are written.
        If Directory.Exists(PathStandardSkipdateien) Then
            If Not File.Exists(System.IO.Path.Combine(PathStandardSkipdateien, Dateiname)) Then
                'Create a new file     
                Using sw As StreamWriter = FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathStandardSkipdateien, Dateiname), False, Text.Encoding.Default)
                    ' Existing files are left untouched; a new one gets a single empty line, which
                    ' a Skip reader turns into one row with an empty Konto, since Split on ""
                    ' returns one empty element.
                    sw.WriteLine("")
                End Using
            End If

            If Not File.Exists(System.IO.Path.Combine(PathStandardSkipdateien, Dateiname1)) Then
                'Create a new file     
                Using sw As StreamWriter = FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathStandardSkipdateien, Dateiname1), False, Text.Encoding.Default)
                    sw.WriteLine("")
                End Using
            End If

            If Not File.Exists(System.IO.Path.Combine(PathStandardSkipdateien, Dateiname2)) Then
                'Create a new file     
                Using sw As StreamWriter = FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathStandardSkipdateien, Dateiname2), False, Text.Encoding.Default)
                    sw.WriteLine("")
                End Using
            End If
        End If
    End Sub

    Public Sub SkipSachKontenEinlesen()
        Dim SkipDateiname As String
        Dim Konfiguration As New List(Of String)
        Dim Konfiguration2 As String()
        Dim i As Long

        ' Cleared first so every call replaces the previous Mandant's list.
        DtlSkipSachKonten.Rows.Clear()

        If Not DtlSkipSachKonten.Columns.Contains("Konto") Then
            DtlSkipSachKonten.Columns.Add("Konto", Type.GetType("System.String"))
        End If

        'Daten einlesen - MandantenAbfrage 
        PathSkipImport = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", Mandant)
        SkipDateiname = "SkipSachkonten.csv"
        ' Uses the Mandant's own file when present; otherwise it takes the one from folder "0",
        ' which must exist or ReadAllLines throws FileNotFoundException.
        If File.Exists(System.IO.Path.Combine(PathSkipImport, SkipDateiname)) Then
            Konfiguration = System.IO.File.ReadAllLines(System.IO.Path.Combine(PathSkipImport, SkipDateiname), System.Text.Encoding.Default).ToList()
            For i = 0 To Konfiguration.Count - 1
                Konfiguration2 = Split(Konfiguration(CInt(i)), Delimiter:=";")
                ' The split fields go straight into Rows.Add, so a line with a semicolon gives two
                ' values for the single column and throws ArgumentException.
                DtlSkipSachKonten.Rows.Add(Konfiguration2)
            Next
        Else
            ' Fallback folder "0", the same one that FolderCreate fills with placeholder files.
            PathSkipImport = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", "0")
            SkipDateiname = "SkipSachkonten.csv"
            Konfiguration = System.IO.File.ReadAllLines(System.IO.Path.Combine(PathSkipImport, SkipDateiname), System.Text.Encoding.Default).ToList()
            For i = 0 To Konfiguration.Count - 1
                Konfiguration2 = Split(Konfiguration(CInt(i)), Delimiter:=";")
                DtlSkipSachKonten.Rows.Add(Konfiguration2)
            Next
        End If

    End Sub

    Public Sub SkipDebitorenEinlesen()
        Dim i As Long
        Dim SkipDateiname As String
        Dim Konfiguration As New List(Of String)
        Dim Konfiguration2 As String()

        ' Same steps as SkipSachKontenEinlesen, applied to SkipDebitoren.csv and DtlSkipDebitoren.
        DtlSkipDebitoren.Rows.Clear()
        If Not DtlSkipDebitoren.Columns.Contains("Konto") Then
            DtlSkipDebitoren.Columns.Add("Konto", Type.GetType("System.String"))
        End If

        'Daten einlesen - MandantenAbfrage 
        PathSkipImport = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", Mandant)
        SkipDateiname = "SkipDebitoren.csv"
        ' Mandant folder first; the fallback to folder "0" reuses SkipDateiname, which is already
        ' set.
        If File.Exists(System.IO.Path.Combine(PathSkipImport, SkipDateiname)) Then
            Konfiguration = System.IO.File.ReadAllLines(System.IO.Path.Combine(PathSkipImport, SkipDateiname), System.Text.Encoding.Default).ToList()
            For i = 0 To Konfiguration.Count - 1
                Konfiguration2 = Split(Konfiguration(CInt(i)), Delimiter:=";")
                DtlSkipDebitoren.Rows.Add(Konfiguration2)
            Next
        Else
            ' Throws FileNotFoundException if FolderCreate has not yet created the fallback file.
            PathSkipImport = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", "0")
            Konfiguration = System.IO.File.ReadAllLines(System.IO.Path.Combine(PathSkipImport, SkipDateiname), System.Text.Encoding.Default).ToList()
            For i = 0 To Konfiguration.Count - 1
                Konfiguration2 = Split(Konfiguration(CInt(i)), Delimiter:=";")
                DtlSkipDebitoren.Rows.Add(Konfiguration2)
            Next
        End If

    End Sub

    Public Sub SkipKreditorenEinlesen()
        Dim i As Long
        Dim SkipDateiname As String
        Dim Konfiguration As New List(Of String)
        Dim Konfiguration2 As String()

        ' Same steps as the other Skip readers, applied to SkipKreditoren.csv and
        ' DtlSkipKreditoren.
        DtlSkipKreditoren.Rows.Clear()
        If Not DtlSkipKreditoren.Columns.Contains("Konto") Then
            DtlSkipKreditoren.Columns.Add("Konto", Type.GetType("System.String"))
        End If

        'Daten einlesen - MandantenAbfrage 
        PathSkipImport = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", Mandant)
        SkipDateiname = "SkipKreditoren.csv"
        ' A line such as "70001" adds one row; any line with a semicolon makes Rows.Add throw
        ' ArgumentException.
        If File.Exists(System.IO.Path.Combine(PathSkipImport, SkipDateiname)) Then
            Konfiguration = System.IO.File.ReadAllLines(System.IO.Path.Combine(PathSkipImport, SkipDateiname), System.Text.Encoding.Default).ToList()
            For i = 0 To Konfiguration.Count - 1
                Konfiguration2 = Split(Konfiguration(CInt(i)), Delimiter:=";")
                DtlSkipKreditoren.Rows.Add(Konfiguration2)
            Next
        Else
            ' Fallback folder "0", which must hold SkipKreditoren.csv.
            PathSkipImport = System.IO.Path.Combine(PathLizenz, "Exporttoolbox", "0")
            Konfiguration = System.IO.File.ReadAllLines(System.IO.Path.Combine(PathSkipImport, SkipDateiname), System.Text.Encoding.Default).ToList()
            For i = 0 To Konfiguration.Count - 1
                Konfiguration2 = Split(Konfiguration(CInt(i)), Delimiter:=";")
                DtlSkipKreditoren.Rows.Add(Konfiguration2)
            Next
        End If

    End Sub

End Class
