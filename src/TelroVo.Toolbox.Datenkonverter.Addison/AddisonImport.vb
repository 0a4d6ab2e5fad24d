' Reads accounting exports from CSV files below a configured import folder and turns them into
' account master records, bookings, balance-list rows and open items for a later export. A caller
' first passes the settings with FaktorenImportieren. It then calls OrdnerAuslesen, which clears
' every result list, parses konto.csv, buchung.csv, op.csv and svliste.csv line by line and fills
' the public lists. Finally it calls DateienErstellen, which copies attached documents and hands
' every list to an output object. Bookings take one of two routes chosen by a setting: one record
' per line, or lines grouped by booking number. The settings object, the current-booking field and
' the document folder path are shared across these calls.
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe


Public Class AddisonImport
    ' *** 01 Variablenzuweisung 
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Both booking routes use this instance. SkipKontoCheck returns a replacement for the old
    ''' account, and a result of "0" makes the caller drop the booking. The balance-list reader
    ''' builds its own instance instead.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Holds the current booking and is replaced by a fresh object for each line in the account and
    ''' booking readers. This class never leaves it Nothing. After an import it still holds the last
    ''' object, and DateienErstellen calls BelegeKopieren on it.
    ''' </summary>
    Private aktBuchung As New Buchung
    ''' <summary>
    ''' Settings read by every method: paths, client number, multipliers, account ranges, period
    ''' bounds and feature flags. Until FaktorenImportieren runs it is a default-constructed object,
    ''' so an import started earlier runs against default values.
    ''' </summary>
    Private aktFaktoren As New Faktoren

    ''' <summary>
    ''' Full paths of the files found directly inside the Dokumente folder beside the last processed
    ''' buchung.csv. OrdnerAuslesen clears it at its start, and DateienErstellen later passes it to
    ''' BelegeKopieren.
    ''' </summary>
    Dim ListeOriginalBelege As New List(Of String)
    ''' <summary>
    ''' The Dokumente folder beside buchung.csv. It is set only when a booking file is processed and
    ''' is never reset, so it can still hold the path from an earlier run. While it is Nothing,
    ''' Directory.Exists returns False and DateienErstellen copies no documents.
    ''' </summary>
    Private PathBelegeOriginal As String

    ''' <summary>
    ''' Account master data from konto.csv, split by the kind letter in field 1. KontenEinlesen
    ''' replaces each list with a copy sorted by numeric account once the file has been read.
    ''' </summary>
    Public ListeStammDebitoren As List(Of Personenkonto)
    Public ListeStammKreditoren As List(Of Personenkonto)
    Public ListeStammSachkonten As List(Of Sachkonto)
    Public ListeStammUnterkonten As List(Of Unterkonto)

    ''' <summary>
    ''' Final bookings handed to the export. The direct route appends to it line by line. The
    ''' grouped route adds to it only after the whole file has been read.
    ''' </summary>
    Public ListeBuchung As List(Of Buchung)

    ''' <summary>
    ''' Balance rows from svliste.csv, one list per account type. Each list is replaced by a copy
    ''' sorted numerically by KONTO after the file is read.
    ''' </summary>
    Public ListeSaldenDebitoren As List(Of Saldo)
    Public ListeSaldenKreditoren As List(Of Saldo)
    Public ListeSaldenSachkonten As List(Of Saldo)

    ''' <summary>
    ''' Open items split by the range their extended account falls into. Each item is also given the
    ''' clearing contra account of that range. Only ListeOffenePosten is passed on to the export.
    ''' </summary>
    Public ListeAddOpDebitoren As List(Of OffenerPosten)
    Public ListeAddOpKreditoren As List(Of OffenerPosten)
    Public ListeAddOpSachkonten As List(Of OffenerPosten)
    ''' <summary>
    ''' Every open item that got through parsing and classification, including items whose account
    ''' lies outside all three ranges.
    ''' </summary>
    Private ListeOffenePosten As List(Of OffenerPosten)

    ''' <summary>
    ''' Creating all result lists empty lets callers read them before any import and lets the Clear
    ''' calls in OrdnerAuslesen work on the first run.
    ''' </summary>
    Public Sub New()
        ' *** 02 Variablendeklaration
        ListeStammDebitoren = New List(Of Personenkonto)
        ListeStammKreditoren = New List(Of Personenkonto)
        ListeStammSachkonten = New List(Of Sachkonto)
        ListeStammUnterkonten = New List(Of Unterkonto)

        ListeBuchung = New List(Of Buchung)

        ListeSaldenDebitoren = New List(Of Saldo)
        ListeSaldenKreditoren = New List(Of Saldo)
        ListeSaldenSachkonten = New List(Of Saldo)


        ListeAddOpDebitoren = New List(Of OffenerPosten)
        ListeAddOpKreditoren = New List(Of OffenerPosten)
        ListeAddOpSachkonten = New List(Of OffenerPosten)
        ListeOffenePosten = New List(Of OffenerPosten)
    End Sub

    ''' <summary>
    ''' Takes only the first element of the list. An empty list makes List.Item raise
    ''' ArgumentOutOfRangeException. This must run before OrdnerAuslesen and DateienErstellen, which
    ''' read every setting from this object.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        ' *** 04 objekt "Faktor" wird vom Parent übergeben in eine lokale Variable
        aktFaktoren = ListeFaktoren.Item(0)
    End Sub

    ''' <summary>
    ''' Makes two passes over the import folder and all of its subfolders. The first pass handles
    ''' only the account master file. The second dispatches every other CSV by its lower-cased file
    ''' name. The status bar label names the current file type, and DoEvents lets the window repaint
    ''' while the import runs on the UI thread.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)
        ' Liest alle Dateien aus dem Importverzeichnis aus
        ' und befüllt die entsprechenden Variablen

        Dim fiMain As IO.FileInfo
        Dim StrKonto As String, StrBuchung As String, StrSaldo As String, StrOp As String


        Dim ListeOriginalBuchungen As New List(Of String)
        Dim ListeOriginalKonten As New List(Of String)
        Dim ListeOriginalSalden As New List(Of String)
        Dim ListeOriginalOffenePosten As New List(Of String)

        ' Listen leeren
        ListeOriginalBelege.Clear()

        ' Emptying every result list makes a repeated run start from nothing. PathBelegeOriginal
        ' is not reset here.
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()

        ListeBuchung.Clear()

        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()

        ListeAddOpDebitoren.Clear()
        ListeAddOpKreditoren.Clear()
        ListeAddOpSachkonten.Clear()

        ListeOffenePosten.Clear()

        ' *** 5  Import der Kontenstammdaten
        For Each foundFile As String In FileIO.FileSystem.GetFiles(aktFaktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "konto.csv".ToLower)

            ' If konto.csv turns up in several subfolders, the first copy that reads without an
            ' exception ends the loop through Exit For, and later copies are not read.
            fiMain = New IO.FileInfo(foundFile)
            ' The file is read only if at least one of the three account kinds is enabled.
            ' KontenEinlesen then loads all three kinds, whichever flags are set.
            If aktFaktoren.Chk_Sachkonten Or aktFaktoren.Chk_Debitoren Or aktFaktoren.Chk_Kreditoren Then
                statusBar.SetTsLabel1("Konten")

                System.Windows.Forms.Application.DoEvents()
                StrKonto = fiMain.ToString()
                Try
                    ' ReadAllLines with Encoding.Default reads the whole file at once. Any
                    ' exception here, or one that escapes KontenEinlesen such as from its final
                    ' unguarded sorts, shows the file-in-use message. The loop then tries the next
                    ' match, whose rows are added to whatever was already stored.
                    ListeOriginalKonten = IO.File.ReadAllLines(StrKonto, System.Text.Encoding.Default).ToList()
                    KontenEinlesen(ListeOriginalKonten)
                    Exit For
                Catch ex As Exception
                    Windows.Forms.MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Konten",
                    Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                End Try

            End If
        Next


REM *** 06 Import der Daten und
REM Aufruf Verrechnungskonto/Buchungssatz oder Liste offener Posten lesen* OP *

        For Each foundFile As String In FileIO.FileSystem.GetFiles(aktFaktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            fiMain = New IO.FileInfo(foundFile)

            ' Select Case True runs the first Case whose comparison is True. konto.csv also
            ' matches the *.csv pattern but falls through every Case and is ignored here. Every
            ' matching file in every subfolder is processed, so several buchung.csv files add to
            ' the same lists.
            Select Case True
                Case fiMain.Name.ToLower.Equals("buchung.csv")
                    If aktFaktoren.Chk_Buchungen Then
                        statusBar.SetTsLabel1("Buchungen")
                        System.Windows.Forms.Application.DoEvents()
                        StrBuchung = fiMain.ToString()

                        ' The document folder is looked for beside this booking file, and only its
                        ' top-level files are listed. A later buchung.csv in another folder
                        ' replaces both the path and the file list.
                        PathBelegeOriginal = IO.Path.Combine(IO.Path.GetDirectoryName(foundFile), "Dokumente")
                        If IO.Directory.Exists(PathBelegeOriginal) Then
                            ListeOriginalBelege = FileIO.FileSystem.GetFiles(PathBelegeOriginal, FileIO.SearchOption.SearchTopLevelOnly).ToList
                        End If

                        ' This read has no Try, so a locked or missing booking file raises an
                        ' exception out of OrdnerAuslesen to its caller.
                        ListeOriginalBuchungen = IO.File.ReadAllLines(StrBuchung, System.Text.Encoding.Default).ToList()
                        ' A value of 1 writes one booking per line straight into ListeBuchung. A
                        ' value of 0 collects the lines and groups them by booking number. Any
                        ' other value reads the file but stores nothing from it.
                        If aktFaktoren.Aufbereitung_Buchungssatz = 1 Then
                            Verrechnungskonto(ListeOriginalBuchungen, ListeOriginalBelege)
                        ElseIf aktFaktoren.Aufbereitung_Buchungssatz = 0 Then
                            Buchungssatz(ListeOriginalBuchungen, ListeOriginalBelege)
                        End If
                    End If

                Case fiMain.Name.ToLower.Equals("op.csv")
                    If aktFaktoren.Chk_OpListen Then
                        statusBar.SetTsLabel1("OP")
                        System.Windows.Forms.Application.DoEvents()
                        StrOp = fiMain.ToString()
                        Try
                            ' Failures here, and any exception that escapes OpEinlesen, are caught
                            ' and reported as a locked file, and the dispatch goes on with the
                            ' next CSV.
                            ListeOriginalOffenePosten = IO.File.ReadAllLines(StrOp, System.Text.Encoding.Default).ToList()
                            OpEinlesen(ListeOriginalOffenePosten)
                        Catch ex As Exception
                            Windows.Forms.MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import OP-Liste",
                            Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                        End Try
                    End If
                Case fiMain.Name.ToLower.Equals("svliste.csv")
                    If aktFaktoren.Chk_Saldenlisten Then
                        statusBar.SetTsLabel1("Salden")
                        System.Windows.Forms.Application.DoEvents()
                        StrSaldo = fiMain.ToString()
                        Try
                            ' Handled the same way as the open-item file. An exception from the
                            ' unguarded sorts at the end of SaldenlisteEinlesen also lands in this
                            ' Catch.
                            ListeOriginalSalden = IO.File.ReadAllLines(StrSaldo, System.Text.Encoding.Default).ToList()
                            SaldenlisteEinlesen(ListeOriginalSalden)
                        Catch ex As Exception
                            Windows.Forms.MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenlisten",
                            Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                        End Try
                    End If
            End Select

        Next

    End Sub
    ''' <summary>
    ''' Turns each line of konto.csv into a Sachkonto, a debtor or creditor Personenkonto, and an
    ''' Unterkonto where the number has a dotted suffix. The objects are created anew for each line
    ''' because each one is stored in a list by reference. Reusing one object would make every list
    ''' entry the same instance.
    ''' </summary>
    Private Sub KontenEinlesen(ByVal ListeKonten As List(Of String))
        ' *** 09 KontenEinlesen - Befüllung der Variablen aus dem Source in die Zielumgebung: Personen- und Sachkonten 
        '                - Sortierung nach Kontonumer, 
        '                - Entfernung von Anführungsstrichen
        '                - Prüfung des Multiplikators 

        Dim persKonto As New Personenkonto
        Dim sachKto As New Sachkonto
        Dim uKonto As New Unterkonto

        Dim strAltKonto As String

        ' Every line is visited, including a header line if the file has one. Such a line carries
        ' no valid kind letter and ends in the Case Else message or the error dialog.
        For Index As Integer = 0 To ListeKonten.Count - 1
            strAltKonto = ""

            If sachKto IsNot Nothing Then sachKto = Nothing
            sachKto = New Sachkonto

            If persKonto IsNot Nothing Then persKonto = Nothing
            persKonto = New Personenkonto

            If uKonto IsNot Nothing Then uKonto = Nothing
            uKonto = New Unterkonto

            ' aktBuchung is renewed here as well, but only its KONTO property is used, as a holder
            ' for the converted account number of the current line.
            If aktBuchung IsNot Nothing Then aktBuchung = Nothing
            aktBuchung = New Buchung

            Dim csvRow As String()
            ' The first parse treats double quotes as field enclosures. A line with unbalanced
            ' quotes makes ReadFields throw, and the Catch parses the same line again with quotes
            ' taken as plain text. An exception in that second parse is not caught and leaves the
            ' method. An empty line makes ReadFields return Nothing, which then fails at csvRow(0)
            ' and is reported with an empty account.
            Try
                Dim rowReader As New IO.StringReader(ListeKonten.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = True

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            Catch ex As Exception
                Dim rowReader As New IO.StringReader(ListeKonten.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = False

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            End Try

            Try
                ' Field 0 holds the old account number. It is kept unchanged as AltKonto on the
                ' stored record, while the converted number is used for numbering.
                strAltKonto = csvRow(0)
                strAltKonto = krUmleitungImport.KonverterKonto(strAltKonto, aktFaktoren.KrWechselAktiv)
                aktBuchung.KONTO = strAltKonto

                ' Field 1 decides the kind. S gives a Sachkonto, K gives a debtor stored with
                ' TypKonto D, and L gives a creditor stored with TypKonto K. Any other letter only
                ' shows a message, and nothing is stored for that line.
                sachKto.KONTENART = csvRow(1)
                Select Case sachKto.KONTENART
                    Case "S" 'Sachkonto
                        sachKto.SATZART = "K"
                        sachKto.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        sachKto.BUCHUNGSDATUMTAG = csvRow(5)

                        ' KontoNummernErweitern receives the converted number and the Sachkonten
                        ' multiplier. KONTO is read from the object afterwards, so the dot split
                        ' and the final sort work on that result.
                        sachKto.KontoNummernErweitern(aktFaktoren.KrWechselAktiv, aktBuchung.KONTO, aktFaktoren.Multiplikator_Sachkonten)

                        sachKto.KONTO = sachKto.KONTO

                        ' Replace with count -1 removes every double quote still in the names,
                        ' including quotes inside the text.
                        sachKto.KURZBEZ = Replace(csvRow(2), """", "", 1, -1)
                        sachKto.BEZEICHNUNG = Replace(csvRow(3), """", "", 1, -1)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        ' A number with exactly one dot, such as 1200.01, is split: the main
                        ' record keeps 1200, and UnterkontoSachkontoErmitteln receives the sub
                        ' part 01, the name and the main part. The names are then cleared on the
                        ' main record. With two or more dots nothing is split, and the dotted
                        ' number later makes the numeric sort throw.
                        Kontoteile = Split(sachKto.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            sachKto.KONTO = Kontoteile(0)
                            uKonto.UnterkontoSachkontoErmitteln(aktFaktoren.Mandant_Nummer_Neu, aktFaktoren.Wj_Beginn, Kontoteile(1), sachKto.BEZEICHNUNG, Kontoteile(0))

                            sachKto.KURZBEZ = ""
                            sachKto.BEZEICHNUNG = ""
                        End If

                        sachKto.AltKonto = strAltKonto
                        sachKto.TypKonto = "S"

                        ListeStammSachkonten.Add(sachKto)

                        ' The Unterkonto is stored only when UnterkontoSachkontoErmitteln has
                        ' marked it with SATZARTUKTO UK. Lines without a dot leave the fresh
                        ' object untouched.
                        If uKonto.SATZARTUKTO = "UK" Then
                            ListeStammUnterkonten.Add(uKonto)
                        End If
                    ' Debtor and creditor lines share the same field positions: 2 short name, 17
                    ' and 18 names, 19 street, 20 postcode, 4 town, 8 and 9 country code and name,
                    ' 10 collective account, and 12 VAT id. A line with fewer than 21 fields
                    ' throws at these indexes and ends in the error dialog.
                    Case "K" 'Debitor
                        persKonto.SATZART = "K"
                        persKonto.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        persKonto.BUCHUNGSDATUMTAG = csvRow(5)

                        persKonto.KontoNummernErweitern(aktFaktoren.KrWechselAktiv, aktBuchung.KONTO, aktFaktoren.Multiplikator_Personenkonten)

                        persKonto.KONTO = persKonto.KONTO

                        persKonto.KURZBEZ = csvRow(2)
                        persKonto.BEZEICHNUNG = csvRow(17)
                        persKonto.BEZEICHNUNG2 = csvRow(18)
                        persKonto.STRASSE = csvRow(19)
                        persKonto.PLZ = csvRow(20)
                        persKonto.ORT = csvRow(4)
                        persKonto.LAND = csvRow(8)
                        persKonto.Landname = csvRow(9)
                        ' The collective account goes through the same conversion as the account
                        ' itself. VerdichtungskontoErweitern then adjusts it using the full
                        ' settings object.
                        persKonto.VERDICHTKONTO = krUmleitungImport.KonverterKonto(csvRow(10), aktFaktoren.KrWechselAktiv)

                        persKonto.VerdichtungskontoErweitern(persKonto.VERDICHTKONTO, aktFaktoren)

                        persKonto.VERDICHTKONTO = persKonto.VERDICHTKONTO

                        persKonto.USTID = csvRow(12)
                        persKonto.AltKonto = strAltKonto
                        persKonto.TypKonto = "D"

                        ListeStammDebitoren.Add(persKonto)
                    Case "L" 'Kreditor
                        persKonto.SATZART = "K"
                        persKonto.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        persKonto.BUCHUNGSDATUMTAG = csvRow(5)

                        persKonto.KontoNummernErweitern(aktFaktoren.KrWechselAktiv, aktBuchung.KONTO, aktFaktoren.Multiplikator_Personenkonten)

                        persKonto.KONTO = persKonto.KONTO

                        persKonto.KURZBEZ = csvRow(2)
                        persKonto.BEZEICHNUNG = csvRow(17)
                        persKonto.BEZEICHNUNG2 = csvRow(18)
                        persKonto.STRASSE = csvRow(19)
                        persKonto.PLZ = csvRow(20)
                        persKonto.ORT = csvRow(4)
                        persKonto.LAND = csvRow(8)
                        persKonto.Landname = csvRow(9)
                        persKonto.VERDICHTKONTO = krUmleitungImport.KonverterKonto(csvRow(10), aktFaktoren.KrWechselAktiv)

                        persKonto.VerdichtungskontoErweitern(persKonto.VERDICHTKONTO, aktFaktoren)

                        persKonto.VERDICHTKONTO = persKonto.VERDICHTKONTO

                        persKonto.USTID = csvRow(12)
                        persKonto.AltKonto = strAltKonto
                        persKonto.TypKonto = "K"

                        ListeStammKreditoren.Add(persKonto)
                    Case Else
                        ' This only informs the user. The loop goes on, and nothing is stored for
                        ' this line.
                        Windows.Forms.MessageBox.Show("Fehlende Kontenart bei Konto: " & csvRow(0), "Hinweis Kontenstamm", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                End Select
            Catch ex As Exception
                ' Any error while mapping a line, such as a missing field, asks the user what to
                ' do. OK continues with the next line. Cancel leaves the method at once, which
                ' also skips the sorting below, so the lists keep file order.
                Dim dr As System.Windows.Forms.DialogResult = Windows.Forms.MessageBox.Show("Fehler bei Konto: " & If(csvRow IsNot Nothing, csvRow(0), "") & vbCrLf & ex.Message, "Hinweis Kontenstamm", Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Error)
                Select Case dr
                    Case System.Windows.Forms.DialogResult.OK
                        ' Continue
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try
        Next

        ' Sachkontenliste sortieren
        ' Liste Sachkonten erstmals nach dem Feld Konto sortieren. 

        Try
            ' The sort converts KONTO with Convert.ToInt64, so any non-numeric number, such as one
            ' with two dots, throws. The Catch then keeps the Sachkonten list in file order and
            ' shows a message.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten Order By Convert.ToInt64(StammSachkonto.KONTO) Select StammSachkonto).ToList
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)

        End Try

        ' These two sorts have no Try. A non-numeric debtor or creditor number raises an exception
        ' out of this method into the Catch in OrdnerAuslesen.
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO) Select StammDebitoren).ToList
        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO) Select StammKreditoren).ToList

    End Sub

    ''' <summary>
    ''' Direct booking route. Each line becomes one Buchung, which is checked against the skip list,
    ''' typed, passed with its contra data to KontenblattGegenkonto, filtered by period and appended
    ''' to ListeBuchung. The field count selects the column layout. The layouts differ only in which
    ''' optional columns are present, so a value moves to a lower index as columns drop out.
    ''' </summary>
    Private Sub Verrechnungskonto(ByVal ListeOriginalBuchungen As List(Of String),
                              ByVal ListeOriginalBelege As List(Of String))

        ' *** 10 Verrechnungskonto

        Dim uKonto As New Unterkonto

        ' Each line is handled on its own. A header line, if present, fails at Date.Parse or at
        ' the layout check and is reported through the dialogs.
        For Index As Integer = 0 To ListeOriginalBuchungen.Count - 1

            If aktBuchung IsNot Nothing Then aktBuchung = Nothing
            aktBuchung = New Buchung

            If uKonto IsNot Nothing Then uKonto = Nothing
            uKonto = New Unterkonto

REM *** *** 11 Erzeugung einer Liste Buchungssätze
            Dim csvRow As String()
            Try
                Dim rowReader As New IO.StringReader(ListeOriginalBuchungen.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = True

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            Catch ex As Exception
                Dim rowReader As New IO.StringReader(ListeOriginalBuchungen.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = False

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            End Try

            Try
                ' Layouts by field count: 41 or more is the full layout with KOST1, KOST2 and the
                ' origin code. 40 lacks KOST2, so later fields move down by one. 39 lacks both
                ' cost fields and moves down by two. 33 and 32 are short layouts. Any other count
                ' shows a message, and Exit For ends the whole file while keeping the lines
                ' already added.
                Select Case csvRow.Length
                    Case Is >= 41 '42

                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        ' The same field 0 serves as the group key on the grouped route.
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        ' ErmittelnWirtschaftJahresMonat gives the fiscal month that the period
                        ' filter compares later. Date.Parse reads the posting date under the
                        ' current culture to get the calendar month and year. A value that does
                        ' not parse throws and goes to the error dialog.
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        ' Every occurrence of DIV in the account field becomes 0, so a field
                        ' reading DIV yields account 0 instead of text that CLng could not convert
                        ' further down.
                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        ' The dot rule is the same as in the account master. For 4400.2,
                        ' UnterkontoBuchungErmitteln resolves the main and sub parts, and the
                        ' booking takes KONTO and UKONTO_KONTO from it. AltKonto keeps the unsplit
                        ' text.
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BELEGNR2 = csvRow(5)
                        aktBuchung.BETRAG = csvRow(6)
                        aktBuchung.WAEHRUNGSID = csvRow(7)
                        aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                        ' All quotes are stripped and the text is wrapped in one pair. A text
                        ' reading Rent "May" therefore becomes "Rent May", including the outer
                        ' quotes.
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                        ' The old contra account is also kept in free field 1. GEGENKONTO is not
                        ' set here; the contra value goes to KontenblattGegenkonto after the
                        ' layout switch.
                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(10)
                        aktBuchung.BU_FREIESFELD3 = csvRow(11)
                        aktBuchung.BU_FREIESFELD4 = csvRow(12)
                        aktBuchung.BU_FREIESFELD5 = csvRow(13)
                        aktBuchung.KOST1 = csvRow(15)
                        aktBuchung.KOST2 = csvRow(16)
                        aktBuchung.KOSTMENGE = csvRow(17)
                        aktBuchung.KennungEB = csvRow(18)
                        aktBuchung.BUCH_USTID = csvRow(19)
                        aktBuchung.GeneralumkehrGU = csvRow(21)
                        aktBuchung.Land = csvRow(22)
                        aktBuchung.Landname = csvRow(23)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(24)
                        aktBuchung.BUCHUNGSKREIS = csvRow(27)
                        aktBuchung.BU_FREIESFELD6 = csvRow(30)
                        aktBuchung.BesteuerArtABW = csvRow(32)
                        aktBuchung.BELEGLINK = csvRow(39)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(39), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If
                        ' Only a line with exactly 42 fields carries the origin code at index 41.
                        ' A line with 41 fields leaves Herkunftskz unset.
                        If csvRow.Length = 42 Then aktBuchung.Herkunftskz = csvRow(41)

                    ' Same mapping as the full layout but without KOST2. The cost quantity and
                    ' every later field sit one index lower, for example the document link at 38
                    ' instead of 39.
                    Case 40 '41
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BELEGNR2 = csvRow(5)
                        aktBuchung.BETRAG = csvRow(6)
                        aktBuchung.WAEHRUNGSID = csvRow(7)
                        aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(10)
                        aktBuchung.BU_FREIESFELD3 = csvRow(11)
                        aktBuchung.BU_FREIESFELD4 = csvRow(12)
                        aktBuchung.BU_FREIESFELD5 = csvRow(13)
                        aktBuchung.KOST1 = csvRow(15)
                        aktBuchung.KOSTMENGE = csvRow(16)
                        aktBuchung.KennungEB = csvRow(17)
                        aktBuchung.BUCH_USTID = csvRow(18)
                        aktBuchung.GeneralumkehrGU = csvRow(20)
                        aktBuchung.Land = csvRow(21)
                        aktBuchung.Landname = csvRow(22)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(23)
                        aktBuchung.BUCHUNGSKREIS = csvRow(26)
                        aktBuchung.BU_FREIESFELD6 = csvRow(29)
                        aktBuchung.BesteuerArtABW = csvRow(31)

                        aktBuchung.BELEGLINK = csvRow(38)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(38), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If

                    ' Both cost-centre fields are absent. Every field from 15 onward sits two
                    ' indexes lower than in the full layout, with the document link at 37.
                    Case 39 '40
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BELEGNR2 = csvRow(5)
                        aktBuchung.BETRAG = csvRow(6)
                        aktBuchung.WAEHRUNGSID = csvRow(7)
                        aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(10)
                        aktBuchung.BU_FREIESFELD3 = csvRow(11)
                        aktBuchung.BU_FREIESFELD4 = csvRow(12)
                        aktBuchung.BU_FREIESFELD5 = csvRow(13)
                        aktBuchung.KOSTMENGE = csvRow(15)
                        aktBuchung.KennungEB = csvRow(16)
                        aktBuchung.BUCH_USTID = csvRow(17)
                        aktBuchung.GeneralumkehrGU = csvRow(19)
                        aktBuchung.Land = csvRow(20)
                        aktBuchung.Landname = csvRow(21)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(22)
                        aktBuchung.BUCHUNGSKREIS = csvRow(25)
                        aktBuchung.BU_FREIESFELD6 = csvRow(28)
                        aktBuchung.BesteuerArtABW = csvRow(30)

                        aktBuchung.BELEGLINK = csvRow(37)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(37), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If

                    ' In the 33-field layout, field 6 shows whether a second document number is
                    ' present. If it reads EUR, field 5 is the amount and there is no second
                    ' number. Otherwise field 5 is the second document number, and the amount,
                    ' currency, contra account and text each start one index later.
                    Case 33
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        Select Case csvRow(6)
                            Case "EUR"
                                aktBuchung.BETRAG = csvRow(5)
                                aktBuchung.WAEHRUNGSID = csvRow(6)
                                aktBuchung.AltGegenkonto = (Replace(csvRow(7), "DIV", "0", 1, -1))
                                aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(8), """", "", 1, -1) & """"

                                aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                                aktBuchung.BU_FREIESFELD2 = csvRow(9)
                                aktBuchung.BU_FREIESFELD3 = csvRow(10)
                                aktBuchung.BU_FREIESFELD4 = csvRow(11)
                                aktBuchung.KennungEB = csvRow(12)
                                aktBuchung.BUCH_USTID = csvRow(13)
                                aktBuchung.GeneralumkehrGU = csvRow(15)
                                aktBuchung.DatumZuordSteuerperiode = csvRow(16)
                                aktBuchung.BUCHUNGSKREIS = csvRow(19)
                                aktBuchung.BU_FREIESFELD6 = csvRow(22)
                                aktBuchung.BesteuerArtABW = csvRow(24)

                                aktBuchung.BELEGLINK = csvRow(31)
                                aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                                If aktBuchung.SuchstringBelegLink <> "" Then

                                    aktBuchung.BELEGLINK = Trim(Replace(csvRow(31), ".\Dokumente\", "", 1, -1))
                                    If aktFaktoren.Dokumente_Filesystem = 1 Then
                                        If aktFaktoren.ZalvoVo = "Addison" Then
                                            aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                        ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                            aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                        End If

                                    ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                                    ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                                    End If

                                End If

                            Case Else
                                aktBuchung.BELEGNR2 = csvRow(5)
                                aktBuchung.BETRAG = csvRow(6)
                                aktBuchung.WAEHRUNGSID = csvRow(7)
                                aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                                aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                                aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                                aktBuchung.BU_FREIESFELD2 = csvRow(10)
                                aktBuchung.BU_FREIESFELD3 = csvRow(11)
                                aktBuchung.BU_FREIESFELD4 = csvRow(12)
                                aktBuchung.KennungEB = csvRow(13)
                                aktBuchung.BUCH_USTID = csvRow(14)
                                aktBuchung.GeneralumkehrGU = csvRow(16)
                                aktBuchung.DatumZuordSteuerperiode = csvRow(17)
                                aktBuchung.BUCHUNGSKREIS = csvRow(20)
                                aktBuchung.BU_FREIESFELD6 = csvRow(22)
                                aktBuchung.BesteuerArtABW = csvRow(24)

                                aktBuchung.BELEGLINK = csvRow(31)
                                aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                                If aktBuchung.SuchstringBelegLink <> "" Then

                                    aktBuchung.BELEGLINK = Trim(Replace(csvRow(31), ".\Dokumente\", "", 1, -1))
                                    If aktFaktoren.Dokumente_Filesystem = 1 Then
                                        If aktFaktoren.ZalvoVo = "Addison" Then
                                            aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                        ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                            aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                        End If

                                    ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                                    ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                                    End If

                                End If

                        End Select

                    ' The 32-field short layout has no second document number and no cost-centre
                    ' or country fields. The document link is at index 30.
                    Case 32
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BETRAG = csvRow(5)
                        aktBuchung.WAEHRUNGSID = csvRow(6)
                        aktBuchung.AltGegenkonto = Replace(csvRow(7), "DIV", "0", 1, -1)
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(8), """", "", 1, -1) & """"

                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(9)
                        aktBuchung.BU_FREIESFELD3 = csvRow(10)
                        aktBuchung.BU_FREIESFELD4 = csvRow(11)
                        aktBuchung.KennungEB = csvRow(12)
                        aktBuchung.BUCH_USTID = csvRow(13)
                        aktBuchung.GeneralumkehrGU = csvRow(15)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(16)
                        aktBuchung.BU_FREIESFELD6 = csvRow(21)
                        aktBuchung.BesteuerArtABW = csvRow(23)

                        aktBuchung.BELEGLINK = csvRow(30)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(30), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If
                    ' Exit For stops reading the rest of this file. Lines already appended stay in
                    ' ListeBuchung.
                    Case Else
                        Windows.Forms.MessageBox.Show("Die GDPdU-Ausgabe entspricht weder der Ausgabeoption Standard oder Pflicht",
                        "Hinweis Buchungen", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

                        Exit For
                End Select

REM *** *** 15 Multiplikatoren: Konten, Steuerkonten

                If aktFaktoren.SkipKonten_Buchungen = True Then
                    ' With the skip option on, AltKonto is overwritten by the SkipKontoCheck
                    ' result. A result of 0 marks an account to leave out, and Continue For drops
                    ' the booking before typing, the period check and storage.
                    aktBuchung.AltKonto = skipKontenImport.SkipKontoCheck(aktBuchung.AltKonto)
                    If aktBuchung.AltKonto = "0" Then
                        Continue For
                    End If
                End If

                ' KontoTyp works from the numeric old account, the personal-account multiplier,
                ' the new debtor and creditor ranges and the Sachkonten multiplier. An AltKonto
                ' that CLng cannot convert raises an exception handled by the error dialog.
                aktBuchung.KontoTyp(CLng(aktBuchung.AltKonto), aktFaktoren.Multiplikator_Personenkonten,
                                         aktFaktoren.Neu_Skr_Von_Debitoren, aktFaktoren.Neu_Skr_Bis_Debitoren,
                                         aktFaktoren.Neu_Skr_Von_Kreditoren, aktFaktoren.Neu_Skr_Bis_Kreditoren,
                                         aktFaktoren.KrWechselAktiv, aktFaktoren.Multiplikator_Sachkonten)
                ' KontenblattGegenkonto receives the old contra account, the amount and the
                ' settings. Only the direct route makes this call.
                aktBuchung.KontenblattGegenkonto(aktBuchung.AltGegenkonto, aktBuchung.BETRAG, aktFaktoren)

                ' Prüfung ob WJ-Periode in Export enthalten ist. Wenn ja, dann Übergabe
                If (Convert.ToInt32(aktBuchung.WjMonat) * 1) >= aktFaktoren.PeriodeVon And (Convert.ToInt32(aktBuchung.WjMonat) * 1) <= aktFaktoren.PeriodeBis Then
                    ' Only bookings whose fiscal month lies inclusively between PeriodeVon and
                    ' PeriodeBis are kept. With bounds 1 and 3, a booking in month 4 is dropped
                    ' silently, while months 1 to 3 are added.
                    ListeBuchung.Add(aktBuchung)
                End If


            Catch ex As Exception
                ' OK moves on to the next line. Cancel ends the loop, and since nothing follows
                ' it, the method returns with the bookings added so far.
                Dim dr As System.Windows.Forms.DialogResult = Windows.Forms.MessageBox.Show("Fehler bei Buchung: " & If(csvRow IsNot Nothing, csvRow(0), "") & vbCrLf & ex.Message, "Hinweis Buchungen", Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Error)
                Select Case dr
                    Case System.Windows.Forms.DialogResult.OK
                        ' Continue
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try

        Next
    End Sub


    ''' <summary>
    ''' Grouped booking route. Lines are mapped with the same layouts as the direct route but
    ''' collected in a local list, which goes to the grouping step only after every line has been
    ''' read. In the 39-field layout, this route also converts and splits the contra account and
    ''' reads field 10 as the tax key BUCHSTEUERSL. KontenblattGegenkonto is not called on this
    ''' route.
    ''' </summary>
    Private Sub Buchungssatz(ByVal ListeOriginalBuchungen As List(Of String),
                              ByVal ListeOriginalBelege As List(Of String))
        ' *** 11 Erzeugung einer Liste Buchungssätze

        Dim listeBuchungssaetze As New List(Of Buchung)
        Dim uKonto As New Unterkonto

REM *** *** 11 Erzeugung einer Liste Buchungssätze

        For Index As Integer = 0 To ListeOriginalBuchungen.Count - 1

            If aktBuchung IsNot Nothing Then aktBuchung = Nothing
            aktBuchung = New Buchung

            If uKonto IsNot Nothing Then uKonto = Nothing
            uKonto = New Unterkonto

            Dim csvRow As String()
            Try
                Dim rowReader As New IO.StringReader(ListeOriginalBuchungen.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = True

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            Catch ex As Exception
                Dim rowReader As New IO.StringReader(ListeOriginalBuchungen.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = False

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            End Try

            Try
                ' The layout table matches Verrechnungskonto field for field, except for the
                ' 39-field case.
                Select Case csvRow.Length
                    Case Is >= 41 '42

                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BELEGNR2 = csvRow(5)
                        aktBuchung.BETRAG = csvRow(6)
                        aktBuchung.WAEHRUNGSID = csvRow(7)
                        aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(10)
                        aktBuchung.BU_FREIESFELD3 = csvRow(11)
                        aktBuchung.BU_FREIESFELD4 = csvRow(12)
                        aktBuchung.BU_FREIESFELD5 = csvRow(13)
                        aktBuchung.KOST1 = csvRow(15)
                        aktBuchung.KOST2 = csvRow(16)
                        aktBuchung.KOSTMENGE = csvRow(17)
                        aktBuchung.KennungEB = csvRow(18)
                        aktBuchung.BUCH_USTID = csvRow(19)
                        aktBuchung.GeneralumkehrGU = csvRow(21)
                        aktBuchung.Land = csvRow(22)
                        aktBuchung.Landname = csvRow(23)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(24)
                        aktBuchung.BUCHUNGSKREIS = csvRow(27)
                        aktBuchung.BU_FREIESFELD6 = csvRow(30)
                        aktBuchung.BesteuerArtABW = csvRow(32)

                        aktBuchung.BELEGLINK = csvRow(39)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(39), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If
                        If csvRow.Length = 42 Then aktBuchung.Herkunftskz = csvRow(41)

                    Case 40 '41
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BELEGNR2 = csvRow(5)
                        aktBuchung.BETRAG = csvRow(6)
                        aktBuchung.WAEHRUNGSID = csvRow(7)
                        aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(10)
                        aktBuchung.BU_FREIESFELD3 = csvRow(11)
                        aktBuchung.BU_FREIESFELD4 = csvRow(12)
                        aktBuchung.BU_FREIESFELD5 = csvRow(13)
                        aktBuchung.KOST1 = csvRow(15)
                        aktBuchung.KOSTMENGE = csvRow(16)
                        aktBuchung.KennungEB = csvRow(17)
                        aktBuchung.BUCH_USTID = csvRow(18)
                        aktBuchung.GeneralumkehrGU = csvRow(20)
                        aktBuchung.Land = csvRow(21)
                        aktBuchung.Landname = csvRow(22)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(23)
                        aktBuchung.BUCHUNGSKREIS = csvRow(26)
                        aktBuchung.BU_FREIESFELD6 = csvRow(29)
                        aktBuchung.BesteuerArtABW = csvRow(31)

                        aktBuchung.BELEGLINK = csvRow(38)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(38), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If

                    Case 39 '40
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BELEGNR2 = csvRow(5)
                        aktBuchung.BETRAG = csvRow(6)
                        aktBuchung.WAEHRUNGSID = csvRow(7)
                        ' In this layout the contra account keeps any DIV text and is converted
                        ' like the main account. If it has exactly one dot, its sub-account number
                        ' goes to UKONTO_GKONTO and the resolved main part to GEGENKONTO.
                        aktBuchung.AltGegenkonto = csvRow(8)
                        aktBuchung.GEGENKONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltGegenkonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Gegenkontoteile() As String
                        Gegenkontoteile = Split(aktBuchung.GEGENKONTO, ".", , CompareMethod.Binary)
                        If Gegenkontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Gegenkontoteile(0), Gegenkontoteile(1))
                            aktBuchung.UKONTO_GKONTO = uKonto.UKTO_KONTONR
                            aktBuchung.GEGENKONTO = uKonto.KONTO
                        End If

                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"
                        ' Field 10, which is free field 2 in the other layouts, is read here as
                        ' the booking tax key. The grouping step checks it again later.
                        aktBuchung.BUCHSTEUERSL = csvRow(10)
                        aktBuchung.BU_FREIESFELD3 = csvRow(11)
                        aktBuchung.BU_FREIESFELD4 = csvRow(12)
                        aktBuchung.BU_FREIESFELD5 = csvRow(13)
                        aktBuchung.KOSTMENGE = csvRow(15)
                        aktBuchung.KennungEB = csvRow(16)
                        aktBuchung.BUCH_USTID = csvRow(17)
                        aktBuchung.GeneralumkehrGU = csvRow(19)
                        aktBuchung.Land = csvRow(20)
                        aktBuchung.Landname = csvRow(21)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(22)
                        aktBuchung.BUCHUNGSKREIS = csvRow(25)
                        aktBuchung.BU_FREIESFELD6 = csvRow(28)
                        aktBuchung.BesteuerArtABW = csvRow(30)

                        aktBuchung.BELEGLINK = csvRow(37)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(37), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If

                    Case 33
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        Select Case csvRow(6)
                            Case "EUR"
                                aktBuchung.BETRAG = csvRow(5)
                                aktBuchung.WAEHRUNGSID = csvRow(6)
                                aktBuchung.AltGegenkonto = Replace(csvRow(7), "DIV", "0", 1, -1)
                                aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(8), """", "", 1, -1) & """"

                                aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                                aktBuchung.BU_FREIESFELD2 = csvRow(9)
                                aktBuchung.BU_FREIESFELD3 = csvRow(10)
                                aktBuchung.BU_FREIESFELD4 = csvRow(11)
                                aktBuchung.KennungEB = csvRow(12)
                                aktBuchung.BUCH_USTID = csvRow(13)
                                aktBuchung.GeneralumkehrGU = csvRow(15)
                                aktBuchung.DatumZuordSteuerperiode = csvRow(16)
                                aktBuchung.BUCHUNGSKREIS = csvRow(19)
                                aktBuchung.BU_FREIESFELD6 = csvRow(22)
                                aktBuchung.BesteuerArtABW = csvRow(24)

                                aktBuchung.BELEGLINK = csvRow(31)
                                aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                                If aktBuchung.SuchstringBelegLink <> "" Then

                                    aktBuchung.BELEGLINK = Trim(Replace(csvRow(31), ".\Dokumente\", "", 1, -1))
                                    If aktFaktoren.Dokumente_Filesystem = 1 Then
                                        If aktFaktoren.ZalvoVo = "Addison" Then
                                            aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                        ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                            aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                        End If

                                    ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                                    ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                                    End If

                                End If

                            Case Else
                                aktBuchung.BELEGNR2 = csvRow(5)
                                aktBuchung.BETRAG = csvRow(6)
                                aktBuchung.WAEHRUNGSID = csvRow(7)
                                aktBuchung.AltGegenkonto = Replace(csvRow(8), "DIV", "0", 1, -1)
                                aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(9), """", "", 1, -1) & """"

                                aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                                aktBuchung.BU_FREIESFELD2 = csvRow(10)
                                aktBuchung.BU_FREIESFELD3 = csvRow(11)
                                aktBuchung.BU_FREIESFELD4 = csvRow(12)
                                aktBuchung.KennungEB = csvRow(13)
                                aktBuchung.BUCH_USTID = csvRow(14)
                                aktBuchung.GeneralumkehrGU = csvRow(16)
                                aktBuchung.DatumZuordSteuerperiode = csvRow(17)
                                aktBuchung.BUCHUNGSKREIS = csvRow(20)
                                aktBuchung.BU_FREIESFELD6 = csvRow(22)
                                aktBuchung.BesteuerArtABW = csvRow(24)

                                aktBuchung.BELEGLINK = csvRow(31)
                                aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                                If aktBuchung.SuchstringBelegLink <> "" Then

                                    aktBuchung.BELEGLINK = Trim(Replace(csvRow(31), ".\Dokumente\", "", 1, -1))
                                    If aktFaktoren.Dokumente_Filesystem = 1 Then
                                        If aktFaktoren.ZalvoVo = "Addison" Then
                                            aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                        ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                            aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                        End If

                                    ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                                    ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                                    End If

                                End If

                        End Select

                    Case 32
                        aktBuchung.SATZART = "B"
                        aktBuchung.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        aktBuchung.Buchungssatznummer = csvRow(0)
                        aktBuchung.BUCHUNGSDATUMTAG = csvRow(1)
                        aktBuchung.WjMonat = aktFaktoren.ErmittelnWirtschaftJahresMonat(aktFaktoren.Wj_Beginn, aktBuchung.BUCHUNGSDATUMTAG)
                        aktBuchung.KaldenderJahrMonat = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Month
                        aktBuchung.KaldenderJahrJahr = Date.Parse(aktBuchung.BUCHUNGSDATUMTAG).Year

                        aktBuchung.AltKonto = Replace(csvRow(2), "DIV", "0", 1, -1)
                        aktBuchung.KONTO = krUmleitungImport.KonverterKonto(aktBuchung.AltKonto, aktFaktoren.KrWechselAktiv)

                        'Auf Unterkonto prüfen
                        Dim Kontoteile() As String
                        Kontoteile = Split(aktBuchung.KONTO, ".", , CompareMethod.Binary)
                        If Kontoteile.Length = 2 Then
                            uKonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                            aktBuchung.UKONTO_KONTO = uKonto.UKTO_KONTONR
                            aktBuchung.KONTO = uKonto.KONTO
                        End If

                        aktBuchung.BELEGDATUM = csvRow(3)
                        aktBuchung.BELEGNR = csvRow(4)
                        aktBuchung.BETRAG = csvRow(5)
                        aktBuchung.WAEHRUNGSID = csvRow(6)
                        aktBuchung.AltGegenkonto = Replace(csvRow(7), "DIV", "0", 1, -1)
                        aktBuchung.BUCHUNGSTEXT = """" & Replace(csvRow(8), """", "", 1, -1) & """"

                        aktBuchung.BU_FREIESFELD1 = aktBuchung.AltGegenkonto
                        aktBuchung.BU_FREIESFELD2 = csvRow(9)
                        aktBuchung.BU_FREIESFELD3 = csvRow(10)
                        aktBuchung.BU_FREIESFELD4 = csvRow(11)
                        aktBuchung.KennungEB = csvRow(12)
                        aktBuchung.BUCH_USTID = csvRow(13)
                        aktBuchung.GeneralumkehrGU = csvRow(15)
                        aktBuchung.DatumZuordSteuerperiode = csvRow(16)
                        aktBuchung.BU_FREIESFELD6 = csvRow(21)
                        aktBuchung.BesteuerArtABW = csvRow(23)

                        aktBuchung.BELEGLINK = csvRow(30)
                        aktBuchung.SuchstringBelegLink = aktBuchung.BELEGLINK
                        If aktBuchung.SuchstringBelegLink <> "" Then

                            aktBuchung.BELEGLINK = Trim(Replace(csvRow(30), ".\Dokumente\", "", 1, -1))
                            If aktFaktoren.Dokumente_Filesystem = 1 Then
                                If aktFaktoren.ZalvoVo = "Addison" Then
                                    aktBuchung.BELEGLINK = "file://" & aktFaktoren.PathAddisonDaten & aktFaktoren.Mandant_Nummer_Neu & "\Belege\" & aktBuchung.BELEGLINK
                                ElseIf aktFaktoren.ZalvoVo = "Akte" Then
                                    aktBuchung.BELEGLINK = aktBuchung.BELEGLINK
                                End If

                            ElseIf aktFaktoren.Dokumente_SBA = 1 Then
                            ElseIf aktFaktoren.Dokumente_Docuware = 1 Then
                            End If

                        End If
                    Case Else
                        Windows.Forms.MessageBox.Show("Die GDPdU-Ausgabe entspricht weder der Ausgabeoption Standard oder Pflicht",
                        "Hinweis Buchungen", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

                        ' Exit Sub leaves before the grouping call. For an unknown layout, none of
                        ' this file's bookings reach ListeBuchung, not even those collected before
                        ' the bad line.
                        Exit Sub
                End Select

REM *** *** 15 Multiplikatoren: Konten, Steuerkonten


                If aktFaktoren.SkipKonten_Buchungen = True Then
                    ' The skip rule is the same as on the direct route: a 0 result drops the line
                    ' before typing.
                    aktBuchung.AltKonto = skipKontenImport.SkipKontoCheck(aktBuchung.AltKonto)
                    If aktBuchung.AltKonto = "0" Then
                        Continue For
                    End If
                End If

                ' The account classification runs with the same arguments as on the direct route.
                ' The grouping step later switches on TypKonto.
                aktBuchung.KontoTyp(CLng(aktBuchung.AltKonto), aktFaktoren.Multiplikator_Personenkonten,
                                         aktFaktoren.Neu_Skr_Von_Debitoren, aktFaktoren.Neu_Skr_Bis_Debitoren,
                                         aktFaktoren.Neu_Skr_Von_Kreditoren, aktFaktoren.Neu_Skr_Bis_Kreditoren,
                                         aktFaktoren.KrWechselAktiv, aktFaktoren.Multiplikator_Sachkonten)

                ' Prüfung ob WJ-Periode in Export enthalten ist. Wenn ja, dann Übergabe
                If (Convert.ToInt32(aktBuchung.WjMonat) * 1) >= aktFaktoren.PeriodeVon And (Convert.ToInt32(aktBuchung.WjMonat) * 1) <= aktFaktoren.PeriodeBis Then
                    ' Lines are filtered by fiscal month exactly as on the direct route, so
                    ' out-of-period lines never enter the grouping.
                    listeBuchungssaetze.Add(aktBuchung)
                End If

            Catch ex As Exception
                Dim dr As System.Windows.Forms.DialogResult = Windows.Forms.MessageBox.Show("Fehler bei Buchung: " & If(csvRow IsNot Nothing, csvRow(0), "") & vbCrLf & ex.Message, "Hinweis Buchungen", Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Error)
                Select Case dr
                    Case System.Windows.Forms.DialogResult.OK
                        ' Continue
                    Case System.Windows.Forms.DialogResult.Cancel
                        ' Cancel also leaves before the grouping call, so the collected lines are
                        ' discarded.
                        Exit Sub

                End Select
            End Try

        Next
        ' ************
        ' Buchungssatzerfassung
        AddisonBuchungErstellen(listeBuchungssaetze)

    End Sub

    ''' <summary>
    ''' Groups the collected lines by Buchungssatznummer, with groups in order of first appearance,
    ''' and writes the result to ListeBuchung. A group of one or two lines adds only its first line.
    ''' A group of three or more is sorted by account, highest first. If the leading line is a
    ''' debtor or creditor, its account becomes the contra account of every other line, and their
    ''' OPSTEUERSL is chosen from the tax rate and the range of that account.
    ''' </summary>
    Private Sub AddisonBuchungErstellen(ByVal ListeTorderelBuchungen As List(Of Buchung))
        ' *** 14  Umwandlung in in Buchungssätze list einer liste


        Dim orderedItem = From Position In ListeTorderelBuchungen
                Group By Position.Buchungssatznummer
        Into Group

        Dim neueBuchung As New Buchung

        For Each gruppe In orderedItem
            If neueBuchung IsNot Nothing Then neueBuchung = Nothing
            neueBuchung = New Buchung

            ' The group size decides which handling below applies.
            Dim intAnzahlBuchungen As Integer = gruppe.Group.Count


            Select Case intAnzahlBuchungen
                Case 1
                    ' With one or two lines, the first line is stored as the original object, not
                    ' a copy. For a pair, the second line is not added.
                    neueBuchung = gruppe.Group.First
                    ListeBuchung.Add(neueBuchung)
                Case 2
                    neueBuchung = gruppe.Group.First
                    ListeBuchung.Add(neueBuchung)
                Case Else

                    REM Liste erzeugen absteigend nach Konto sortiert 

                    Dim ListeAlleBuchungssätze As New List(Of Buchung)
                    For Each Buchungsatz In gruppe.Group
                        ListeAlleBuchungssätze.Add(Buchungsatz)
                    Next

                    ' Convert.ToInt64 needs numeric KONTO values. Accounts 70001, 8400 and 1776
                    ' are ordered 70001, 8400, 1776, so the highest-numbered account leads the
                    ' group.
                    ListeAlleBuchungssätze = (From Buchungsatz In ListeAlleBuchungssätze Order By Convert.ToInt64(Buchungsatz.KONTO) Descending Select Buchungsatz).ToList

                    ' The initializer resets intMerkenSteuer to 0 for each group. It becomes 1
                    ' only when the leading line is a debtor or creditor, and lngMerkeGegenkonto
                    ' is read only in that case.
                    Dim intMerkenSteuer As Integer = 0
                    Dim lngMerkeGegenkonto As Long

                    For i As Integer = 0 To ListeAlleBuchungssätze.Count - 1

                        If i = 0 Then

                            ' Each row is copied before it is changed, so edits never alter the
                            ' grouped source objects.
                            neueBuchung = Buchungkopieren(ListeAlleBuchungssätze.Item(0))

                            If neueBuchung.Buchungssatznummer = 286 AndAlso Diagnostics.Debugger.IsAttached Then
                                Diagnostics.Debugger.Break()
                            End If

                            ' For a leading personal account, its contra account and both cost
                            ' centres are cleared. Its number is remembered, through an implicit
                            ' conversion to Long, as the contra account for the rest of the group.
                            Select Case neueBuchung.TypKonto
                                Case "D", "K"
                                    neueBuchung.KONTO = neueBuchung.KONTO
                                    neueBuchung.GEGENKONTO = ""
                                    neueBuchung.BETRAG = neueBuchung.BETRAG
                                    neueBuchung.KOST1 = ""
                                    neueBuchung.KOST2 = ""

                                    intMerkenSteuer = 1
                                    lngMerkeGegenkonto = neueBuchung.KONTO
                                ' Other leading types are stored unchanged. The only side effect
                                ' is a message box when BUCHSTEUERSL is not empty and does not
                                ' convert to Double.
                                Case Else
                                    Try
                                        If Not String.IsNullOrEmpty(neueBuchung.BUCHSTEUERSL) Then
                                            Dim intmerkenSteuer2 As Double = neueBuchung.BUCHSTEUERSL
                                        End If
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                            End Select
                            ListeBuchung.Add(neueBuchung)
                        Else

                            ' Each following line of the group gets the remembered personal
                            ' account as its contra account.
                            neueBuchung = Buchungkopieren(ListeAlleBuchungssätze.Item(i))
                            If intMerkenSteuer = 1 Then
                                neueBuchung.KONTO = neueBuchung.KONTO
                                neueBuchung.GEGENKONTO = lngMerkeGegenkonto

                                neueBuchung.BETRAG = neueBuchung.BETRAG

                                If Convert.ToDouble(neueBuchung.Torderel_Steuersatz) * 1 = 19 Then
                                    If lngMerkeGegenkonto >= aktFaktoren.Neu_Skr_Von_Kreditoren Then
                                        neueBuchung.OPSTEUERSL = 9
                                    ElseIf (lngMerkeGegenkonto) > aktFaktoren.Neu_Skr_Von_Sachkonten And (lngMerkeGegenkonto) <= aktFaktoren.Neu_Skr_Bis_Debitoren Then
                                        neueBuchung.OPSTEUERSL = 3
                                    End If
                                ElseIf Convert.ToDouble(neueBuchung.Torderel_Steuersatz) * 1 = 7 Then
                                    If lngMerkeGegenkonto >= aktFaktoren.Neu_Skr_Von_Kreditoren Then
                                        neueBuchung.OPSTEUERSL = 8
                                    ElseIf lngMerkeGegenkonto > aktFaktoren.Neu_Skr_Von_Sachkonten And lngMerkeGegenkonto <= aktFaktoren.Neu_Skr_Bis_Debitoren Then
                                        neueBuchung.OPSTEUERSL = 2
                                    End If
                                ElseIf Convert.ToDouble(neueBuchung.Torderel_Steuersatz) * 1 = 0 Then
                                    If lngMerkeGegenkonto >= aktFaktoren.Neu_Skr_Von_Kreditoren Then
                                        neueBuchung.OPSTEUERSL = 50
                                    ElseIf lngMerkeGegenkonto > aktFaktoren.Neu_Skr_Von_Sachkonten And lngMerkeGegenkonto <= aktFaktoren.Neu_Skr_Bis_Debitoren Then
                                        neueBuchung.OPSTEUERSL = 1
                                    End If
                                End If
                            Else
                                ' Without a leading personal account, later lines are stored
                                ' unchanged apart from the same conversion check on BUCHSTEUERSL.
                                Try
                                    If Not String.IsNullOrEmpty(neueBuchung.BUCHSTEUERSL) Then
                                        Dim intmerkenSteuer2 As Double = neueBuchung.BUCHSTEUERSL
                                    End If
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            End If

                            ListeBuchung.Add(neueBuchung)
                        End If
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds a new Buchung by copying each listed property one by one. A property added to Buchung
    ''' but not listed here comes out of the grouping step at its default value.
    ''' </summary>
    Private Function Buchungkopieren(ByVal existing As Buchung) As Buchung
        Return New Buchung With
            {
            .MANDANT = existing.MANDANT,
            .SATZART = existing.SATZART,
            .Buchungssatznummer = existing.Buchungssatznummer,
            .BUCHUNGSDATUMTAG = existing.BUCHUNGSDATUMTAG,
            .BUCHUNGSKREIS = existing.BUCHUNGSKREIS,
            .WjMonat = existing.WjMonat,
            .KaldenderJahrMonat = existing.KaldenderJahrMonat,
            .KaldenderJahrJahr = existing.KaldenderJahrJahr,
            .TypKonto = existing.TypKonto,
            .TypGegenkonto = existing.TypGegenkonto,
            .KONTO = existing.KONTO,
            .UKONTO_KONTO = existing.UKONTO_KONTO,
            .GEGENKONTO = existing.GEGENKONTO,
            .UKONTO_GKONTO = existing.UKONTO_GKONTO,
            .AltKonto = existing.AltKonto,
            .AltGegenkonto = existing.AltGegenkonto,
            .BELEGNR = existing.BELEGNR,
            .BELEGNR2 = existing.BELEGNR2,
            .BetragVorzeichen = existing.BetragVorzeichen,
            .BUCHSTEUERSL = existing.BUCHSTEUERSL,
            .OPSTEUERSL = existing.OPSTEUERSL,
            .BUCHUNGSSL = existing.BUCHUNGSSL,
            .BELEGDATUM = existing.BELEGDATUM,
            .KOST1 = existing.KOST1,
            .KOST2 = existing.KOST2,
            .KOSTMENGE = existing.KOSTMENGE,
            .Torderel_Steuersatz = existing.Torderel_Steuersatz,
            .Torderel_Eu_Steuersatz = existing.Torderel_Eu_Steuersatz,
            .BUCHUNGSTEXT = existing.BUCHUNGSTEXT,
            .BELEGLINK = existing.BELEGLINK,
            .BETRAG = existing.BETRAG,
            .BetragSoll = existing.BetragSoll,
            .BetragHaben = existing.BetragHaben,
            .BetragSaldovortrag = existing.BetragSaldovortrag,
            .WAEHRUNGSID = existing.WAEHRUNGSID,
            .WKURS = existing.WKURS,
            .BUCH_USTID = existing.BUCH_USTID,
            .BU_FREIESFELD1 = existing.BU_FREIESFELD1,
            .BU_FREIESFELD2 = existing.BU_FREIESFELD2,
            .BU_FREIESFELD3 = existing.BU_FREIESFELD3,
            .BU_FREIESFELD4 = existing.BU_FREIESFELD4,
            .BU_FREIESFELD5 = existing.BU_FREIESFELD5,
            .BU_FREIESFELD6 = existing.BU_FREIESFELD6,
            .BU_FREIESFELD7 = existing.BU_FREIESFELD7,
            .BU_FREIESFELD8 = existing.BU_FREIESFELD8,
            .BU_FREIESFELD9 = existing.BU_FREIESFELD9,
            .BU_FREIESFELD10 = existing.BU_FREIESFELD10,
            .BU_FREIESFELD11 = existing.BU_FREIESFELD11,
            .BU_FREIESFELD12 = existing.BU_FREIESFELD12,
            .BU_FREIESFELD13 = existing.BU_FREIESFELD13,
            .BU_FREIESFELD14 = existing.BU_FREIESFELD14,
            .BU_FREIESFELD15 = existing.BU_FREIESFELD15,
            .BU_FREIESFELD16 = existing.BU_FREIESFELD16,
            .BU_FREIESFELD17 = existing.BU_FREIESFELD17,
            .BU_FREIESFELD18 = existing.BU_FREIESFELD18,
            .BU_FREIESFELD19 = existing.BU_FREIESFELD19,
            .BU_FREIESFELD20 = existing.BU_FREIESFELD20,
            .Stapelnummer = existing.Stapelnummer,
            .KennungEB = existing.KennungEB,
            .Buchungstyp = existing.Buchungstyp,
            .Bearbeitungsstatus = existing.Bearbeitungsstatus,
            .Belegpruefungsstatus = existing.Belegpruefungsstatus,
            .Kontobewegungstyp = existing.Kontobewegungstyp,
            .RolleKonto = existing.RolleKonto,
            .Folgebuchungssatzzaehler = existing.Folgebuchungssatzzaehler,
            .BesteuerArtABW = existing.BesteuerArtABW,
            .SachverhaltLL = existing.SachverhaltLL,
            .FunktionsergaenzungLL = existing.FunktionsergaenzungLL,
            .HauptfktNrSchl49 = existing.HauptfktNrSchl49,
            .HauptfunktionstypSteuerschluessel49 = existing.HauptfunktionstypSteuerschluessel49,
            .FktErgSchl49 = existing.FktErgSchl49,
            .Stueck = existing.Stueck,
            .Gewicht = existing.Gewicht,
            .Land = existing.Land,
            .Landname = existing.Landname,
            .GeneralumkehrGU = existing.GeneralumkehrGU,
            .Gesellschaftername = existing.Gesellschaftername,
            .Beteiligtennummer = existing.Beteiligtennummer,
            .Herkunftskz = existing.Herkunftskz,
            .Belegidentifikator = existing.Belegidentifikator,
            .Stapelidentifikator = existing.Stapelidentifikator,
            .LEISTUNGSDATUM = existing.LEISTUNGSDATUM,
            .VORANMELDUNGSZEITRAUM = existing.VORANMELDUNGSZEITRAUM
          }
    End Function

    ''' <summary>
    ''' Reads svliste.csv into one Saldo per line: the opening balance with its sign, twelve monthly
    ''' debit and credit figures, the yearly movement and the end balance. Each row is then stored
    ''' by account type, and each list is sorted by number at the end.
    ''' </summary>
    Private Sub SaldenlisteEinlesen(ByVal ListeOriginalSalden As List(Of String))
        ' *** 20 SaldenlisteEinlesen

        Dim SaldoDaten As New Saldo
        Dim uKonto As New Unterkonto
        Dim csvRow As String()

        ' A local skip-list instance, separate from the field that the booking routes use.
        Dim skipKonten As New SkipKontenImport

        For Index As Integer = 0 To ListeOriginalSalden.Count - 1

            If SaldoDaten IsNot Nothing Then SaldoDaten = Nothing
            SaldoDaten = New Saldo

            If uKonto IsNot Nothing Then uKonto = Nothing
            uKonto = New Unterkonto

            Try
                Dim rowReader As New IO.StringReader(ListeOriginalSalden.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = True

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            Catch ex As Exception
                Dim rowReader As New IO.StringReader(ListeOriginalSalden.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = False

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            End Try

            Try

                SaldoDaten.SATZART = "B"
                SaldoDaten.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                ' Every row gets the fiscal-year end as its posting date, whatever months its
                ' figures cover.
                SaldoDaten.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                ' The old number is kept. The converted number is split at a single dot, and only
                ' the main part stays in KONTO.
                SaldoDaten.AltKonto = csvRow(0)
                SaldoDaten.KONTO = krUmleitungImport.KonverterKonto(SaldoDaten.AltKonto, aktFaktoren.KrWechselAktiv)

                SaldoDaten.TypKonto = csvRow(1)
                Dim bu_Satz As String = csvRow(2)
                Dim bu_Text As String = csvRow(3)

                'Auf Unterkonto prüfen
                Dim Kontoteile() As String
                Kontoteile = Split(SaldoDaten.KONTO, ".", , CompareMethod.Binary)
                If Kontoteile.Length = 2 Then
                    uKonto.SATZARTUKTO = "UK"
                    uKonto.UKTO_KONTONR = Kontoteile(1)
                    SaldoDaten.KONTO = Kontoteile(0)
                End If

                SaldoDaten.BEZEICHNUNG = ""
                SaldoDaten.BuKr = "0"

                ' Field 5 gives the side of the opening balance. SOLL keeps field 4 as a positive
                ' debit. Any other value negates it into EbHaben, so 250,00 with HABEN gives
                ' EbSaldo -250. CDbl reads the decimal separator by the current culture.
                SaldoDaten.VorzeichenEB = csvRow(5)
                If SaldoDaten.VorzeichenEB = "SOLL" Then
                    SaldoDaten.EbSaldo = csvRow(4)
                    SaldoDaten.EbSoll = SaldoDaten.EbSaldo
                Else
                    SaldoDaten.EbSaldo = CDbl(csvRow(4)) * -1
                    SaldoDaten.EbHaben = SaldoDaten.EbSaldo
                End If
                ' Fields 6 to 17 hold the monthly debits and fields 18 to 29 the monthly credits.
                ' A row needs at least 30 fields, or the index error reaches the dialog.
                SaldoDaten.Soll01 = csvRow(6)
                SaldoDaten.Soll02 = csvRow(7)
                SaldoDaten.Soll03 = csvRow(8)
                SaldoDaten.Soll04 = csvRow(9)
                SaldoDaten.Soll05 = csvRow(10)
                SaldoDaten.Soll06 = csvRow(11)
                SaldoDaten.Soll07 = csvRow(12)
                SaldoDaten.Soll08 = csvRow(13)
                SaldoDaten.Soll09 = csvRow(14)
                SaldoDaten.Soll10 = csvRow(15)
                SaldoDaten.Soll11 = csvRow(16)
                SaldoDaten.Soll12 = csvRow(17)
                SaldoDaten.Haben01 = csvRow(18)
                SaldoDaten.Haben02 = csvRow(19)
                SaldoDaten.Haben03 = csvRow(20)
                SaldoDaten.Haben04 = csvRow(21)
                SaldoDaten.Haben05 = csvRow(22)
                SaldoDaten.Haben06 = csvRow(23)
                SaldoDaten.Haben07 = csvRow(24)
                SaldoDaten.Haben08 = csvRow(25)
                SaldoDaten.Haben09 = csvRow(26)
                SaldoDaten.Haben10 = csvRow(27)
                SaldoDaten.Haben11 = csvRow(28)
                SaldoDaten.Haben12 = csvRow(29)

                ' JahrBewegung adds all 24 monthly figures. EndSaldo adds the opening balance as
                ' well, and both are rounded to two decimals. Credits are added, not subtracted,
                ' so they take effect with the sign they have in the file. For example, EB 100,
                ' Soll01 50 and Haben01 -30 give a movement of 20 and an end balance of 120.
                SaldoDaten.JahrBewegung = Math.Round(SaldoDaten.Soll01 + SaldoDaten.Soll02 + SaldoDaten.Soll03 + SaldoDaten.Soll04 + SaldoDaten.Soll05 + SaldoDaten.Soll06 + SaldoDaten.Soll07 + SaldoDaten.Soll08 + SaldoDaten.Soll09 + SaldoDaten.Soll10 + SaldoDaten.Soll11 + SaldoDaten.Soll12 + SaldoDaten.Haben01 + SaldoDaten.Haben02 + SaldoDaten.Haben03 + SaldoDaten.Haben04 + SaldoDaten.Haben05 + SaldoDaten.Haben06 + SaldoDaten.Haben07 + SaldoDaten.Haben08 + SaldoDaten.Haben09 + SaldoDaten.Haben10 + SaldoDaten.Haben11 + SaldoDaten.Haben12, 2)
                SaldoDaten.EndSaldo = Math.Round(SaldoDaten.EbSaldo + SaldoDaten.Soll01 + SaldoDaten.Soll02 + SaldoDaten.Soll03 + SaldoDaten.Soll04 + SaldoDaten.Soll05 + SaldoDaten.Soll06 + SaldoDaten.Soll07 + SaldoDaten.Soll08 + SaldoDaten.Soll09 + SaldoDaten.Soll10 + SaldoDaten.Soll11 + SaldoDaten.Soll12 + SaldoDaten.Haben01 + SaldoDaten.Haben02 + SaldoDaten.Haben03 + SaldoDaten.Haben04 + SaldoDaten.Haben05 + SaldoDaten.Haben06 + SaldoDaten.Haben07 + SaldoDaten.Haben08 + SaldoDaten.Haben09 + SaldoDaten.Haben10 + SaldoDaten.Haben11 + SaldoDaten.Haben12, 2)

                ' The order of the two replacements matters. K becomes D first, then L becomes K,
                ' which gives the same D, K and S letters as the account master. In the reverse
                ' order, L would become K and then D.
                SaldoDaten.TypKonto = Replace(SaldoDaten.TypKonto, "K", "D", 1, -1)
                SaldoDaten.TypKonto = Replace(SaldoDaten.TypKonto, "L", "K", 1, -1)

                ' Number extension uses the personal or the Sachkonten multiplier, depending on
                ' type. Rows with any other type letter are neither extended nor stored.
                If SaldoDaten.TypKonto = "D" Or SaldoDaten.TypKonto = "K" Then
                    SaldoDaten.KontoNummernErweiternSusaPersKto(aktFaktoren.KrWechselAktiv, SaldoDaten.KONTO, aktFaktoren.Multiplikator_Personenkonten)
                    SaldoDaten.KONTO = SaldoDaten.KONTO

                ElseIf SaldoDaten.TypKonto = "S" Then
                    SaldoDaten.KontoNummernErweiternSusaSachKto(aktFaktoren.KrWechselAktiv, SaldoDaten.KONTO, aktFaktoren.Multiplikator_Sachkonten)
                    SaldoDaten.KONTO = SaldoDaten.KONTO

                End If

                ' *** 15 Multiplikatoren: Konten, Steuerkonten

                If SaldoDaten.TypKonto = "S" Then

                    ' Only Sachkonten rows consult the skip list here. AltKonto takes the check's
                    ' result, and a 0 drops the row.
                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        SaldoDaten.AltKonto = skipKonten.SkipKontoCheck(SaldoDaten.AltKonto)
                        If SaldoDaten.AltKonto = "0" Then
                            Continue For
                        End If
                    End If

                    ListeSaldenSachkonten.Add(SaldoDaten)
                ElseIf SaldoDaten.TypKonto = "D" Then
                    ListeSaldenDebitoren.Add(SaldoDaten)
                ElseIf SaldoDaten.TypKonto = "K" Then
                    ListeSaldenKreditoren.Add(SaldoDaten)
                End If

            Catch ex As Exception
                Dim dr As System.Windows.Forms.DialogResult = Windows.Forms.MessageBox.Show("Fehler bei Konto: " & If(csvRow IsNot Nothing, csvRow(0), "") & vbCrLf & ex.Message, "Hinweis Saldenlisten", Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Error)
                Select Case dr
                    Case System.Windows.Forms.DialogResult.OK
                        ' Continue
                    Case System.Windows.Forms.DialogResult.Cancel
                        ' Cancel exits before the sorting, so the lists stay in file order.
                        Exit Sub
                End Select
            End Try
        Next

        ' These numeric sorts have no Try. A non-numeric KONTO raises an exception into the Catch
        ' in OrdnerAuslesen.
        ListeSaldenSachkonten = (From SaldoSachkonten In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO) Select SaldoSachkonten).ToList
        ListeSaldenDebitoren = (From SaldoDebitoren In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO) Select SaldoDebitoren).ToList
        ListeSaldenKreditoren = (From SaldoKreditoren In ListeSaldenKreditoren Order By Convert.ToInt64(SaldoKreditoren.KONTO) Select SaldoKreditoren).ToList


    End Sub

    ''' <summary>
    ''' Reads op.csv into OffenerPosten records. The field count picks a layout, and the account
    ''' type comes from the old number scaled by the personal multiplier. The number is then
    ''' extended, and the extended number decides the clearing contra account and the side list.
    ''' Every record that gets this far goes to ListeOffenePosten.
    ''' </summary>
    Private Sub OpEinlesen(ByVal ListeOriginalOffenePosten As List(Of String))
        ' *** 22 OpEinlesen
        Dim OffenesPostenDaten As New OffenerPosten
        Dim csvRow As String()

        For Index As Integer = 0 To ListeOriginalOffenePosten.Count - 1
            If OffenesPostenDaten IsNot Nothing Then OffenesPostenDaten = Nothing
            OffenesPostenDaten = New OffenerPosten

            Try
                Dim rowReader As New IO.StringReader(ListeOriginalOffenePosten.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = True

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            Catch ex As Exception
                Dim rowReader As New IO.StringReader(ListeOriginalOffenePosten.Item(Index))
                Dim csvfile As New FileIO.TextFieldParser(rowReader)

                csvfile.Delimiters = New String() {";"}
                csvfile.TextFieldType = FileIO.FieldType.Delimited
                csvfile.HasFieldsEnclosedInQuotes = False

                csvRow = csvfile.ReadFields()

                csvfile.Dispose()
                csvfile = Nothing
                rowReader.Dispose()
                rowReader = Nothing
            End Try

            Try

                Select Case csvRow.Length
                    ' The 13-field layout includes a second document number at index 3, so the
                    ' posting date, value date and due date sit at 8, 9 and 10.
                    Case 13
                        OffenesPostenDaten.SATZART = "B"
                        OffenesPostenDaten.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        OffenesPostenDaten.BUCHUNGSDATUMTAG = csvRow(8)

                        OffenesPostenDaten.AltKonto = csvRow(0)
                        OffenesPostenDaten.KONTO = krUmleitungImport.KonverterKonto(OffenesPostenDaten.AltKonto, aktFaktoren.KrWechselAktiv)

                        OffenesPostenDaten.BELEGDATUM = csvRow(1)
                        OffenesPostenDaten.BELEGNR = csvRow(2)
                        OffenesPostenDaten.BELEGNR2 = csvRow(3)
                        OffenesPostenDaten.BETRAG = csvRow(4)
                        OffenesPostenDaten.WAEHRUNGSID = csvRow(5)
                        OffenesPostenDaten.AltGegenKonto = csvRow(6)
                        OffenesPostenDaten.BUCHUNGSTEXT = csvRow(7)
                        OffenesPostenDaten.VALUTADATUM = csvRow(9)
                        OffenesPostenDaten.FaelligkeitsDatum = csvRow(10)



                        ' These keep the converted account as it is at this point and the old
                        ' contra account exactly as read, before the type-dependent extension
                        ' below runs.
                        OffenesPostenDaten.TorderelKontoKto = OffenesPostenDaten.KONTO
                        OffenesPostenDaten.TorderelKontoGgkto = OffenesPostenDaten.AltGegenKonto
                        OffenesPostenDaten.BUCHUNGSSL = "90" ' Eigentlich ins Konto

                    ' The 12-field layout has no second document number, so every later field sits
                    ' one index lower than in the 13-field layout.
                    Case 12
                        OffenesPostenDaten.SATZART = "B"
                        OffenesPostenDaten.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        OffenesPostenDaten.BUCHUNGSDATUMTAG = csvRow(7)

                        OffenesPostenDaten.AltKonto = csvRow(0)
                        OffenesPostenDaten.KONTO = krUmleitungImport.KonverterKonto(OffenesPostenDaten.AltKonto, aktFaktoren.KrWechselAktiv)

                        OffenesPostenDaten.BELEGDATUM = csvRow(1)
                        OffenesPostenDaten.BELEGNR = csvRow(2)
                        OffenesPostenDaten.BETRAG = csvRow(3)
                        OffenesPostenDaten.WAEHRUNGSID = csvRow(4)
                        OffenesPostenDaten.AltGegenKonto = csvRow(5)
                        OffenesPostenDaten.BUCHUNGSTEXT = csvRow(6)
                        OffenesPostenDaten.VALUTADATUM = csvRow(8)
                        OffenesPostenDaten.FaelligkeitsDatum = csvRow(9)

                        OffenesPostenDaten.TorderelKontoKto = OffenesPostenDaten.KONTO
                        OffenesPostenDaten.TorderelKontoGgkto = OffenesPostenDaten.AltGegenKonto
                        OffenesPostenDaten.BUCHUNGSSL = "90" ' Eigentlich ins Konto

                    ' The 10-field layout has no value date and no due date.
                    Case 10
                        OffenesPostenDaten.SATZART = "B"
                        OffenesPostenDaten.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                        OffenesPostenDaten.BUCHUNGSDATUMTAG = csvRow(7)

                        OffenesPostenDaten.AltKonto = csvRow(0)
                        OffenesPostenDaten.KONTO = krUmleitungImport.KonverterKonto(OffenesPostenDaten.AltKonto, aktFaktoren.KrWechselAktiv)

                        OffenesPostenDaten.BELEGDATUM = csvRow(1)
                        OffenesPostenDaten.BELEGNR = csvRow(2)
                        OffenesPostenDaten.BETRAG = csvRow(3)
                        OffenesPostenDaten.WAEHRUNGSID = csvRow(4)
                        OffenesPostenDaten.AltGegenKonto = csvRow(5)
                        OffenesPostenDaten.BUCHUNGSTEXT = csvRow(6)

                        OffenesPostenDaten.TorderelKontoKto = OffenesPostenDaten.KONTO
                        OffenesPostenDaten.TorderelKontoGgkto = OffenesPostenDaten.AltGegenKonto
                        OffenesPostenDaten.BUCHUNGSSL = "90" ' Eigentlich ins Konto

                    Case Else
                        Windows.Forms.MessageBox.Show("Die GDPdU-Ausgabe entspricht weder der Ausgabeoption Standard oder Pflicht",
                        "Hinweis Offene Posten", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

                        ' An unexpected count ends the whole file at once. Items from earlier
                        ' lines stay in the lists.
                        Exit Sub

                End Select
                '*** *** 15 Multiplikatoren: Konten, Steuerkonten
                '          .AltKonto - Multiplikator

                If CDbl(OffenesPostenDaten.AltKonto) * aktFaktoren.Multiplikator_Personenkonten >= aktFaktoren.Neu_Skr_Von_Debitoren And CDbl(OffenesPostenDaten.AltKonto) * aktFaktoren.Multiplikator_Personenkonten <= aktFaktoren.Neu_Skr_Bis_Debitoren Then

                    ' The type test compares the old number times Multiplikator_Personenkonten
                    ' against the new debtor and creditor ranges. With multiplier 10 and a debtor
                    ' range of 100000 to 699999, old number 10001 gives 100010 and type D.
                    ' Anything outside both ranges counts as S.
                    OffenesPostenDaten.TypKonto = "D"
                ElseIf CDbl(OffenesPostenDaten.AltKonto) * aktFaktoren.Multiplikator_Personenkonten >= aktFaktoren.Neu_Skr_Von_Kreditoren And CDbl(OffenesPostenDaten.AltKonto) * aktFaktoren.Multiplikator_Personenkonten <= aktFaktoren.Neu_Skr_Bis_Kreditoren Then
                    OffenesPostenDaten.TypKonto = "K"
                Else
                    OffenesPostenDaten.TypKonto = "S"
                End If

                If OffenesPostenDaten.TypKonto = "D" Or OffenesPostenDaten.TypKonto = "K" Then
                    ' The extension depends on the type, so the range test below works on the
                    ' extended KONTO, not the old number.
                    OffenesPostenDaten.KontoNummernErweiternOpPersKto(aktFaktoren.KrWechselAktiv, OffenesPostenDaten.KONTO, aktFaktoren.Multiplikator_Personenkonten)
                ElseIf OffenesPostenDaten.TypKonto = "S" Then
                    OffenesPostenDaten.KontoNummernErweiternOpSachKto(aktFaktoren.KrWechselAktiv, OffenesPostenDaten.KONTO, aktFaktoren.Multiplikator_Sachkonten)
                End If

                ' The extended number picks the clearing account and side list, checking the
                ' debtor, creditor and Sachkonten ranges in that order. A number outside all three
                ' ranges gets no GEGENKONTO and lands only in ListeOffenePosten.
                If CDbl(OffenesPostenDaten.KONTO) >= aktFaktoren.Neu_Skr_Von_Debitoren And CDbl(OffenesPostenDaten.KONTO) <= aktFaktoren.Neu_Skr_Bis_Debitoren Then
                    OffenesPostenDaten.GEGENKONTO = aktFaktoren.Neu_Skr_Verrechnung_Op_Debitoren
                    ListeAddOpDebitoren.Add(OffenesPostenDaten)
                ElseIf CDbl(OffenesPostenDaten.KONTO) >= aktFaktoren.Neu_Skr_Von_Kreditoren And CDbl(OffenesPostenDaten.KONTO) <= aktFaktoren.Neu_Skr_Bis_Kreditoren Then
                    OffenesPostenDaten.GEGENKONTO = aktFaktoren.Neu_Skr_Verrechnung_Op_Kreditoren
                    ListeAddOpKreditoren.Add(OffenesPostenDaten)
                ElseIf CDbl(OffenesPostenDaten.KONTO) >= aktFaktoren.Neu_Skr_Von_Sachkonten And CDbl(OffenesPostenDaten.KONTO) <= aktFaktoren.Neu_Skr_Bis_Sachkonten Then
                    OffenesPostenDaten.GEGENKONTO = aktFaktoren.Neu_Skr_Verrechnung_Op_Sachkonten
                    ListeAddOpSachkonten.Add(OffenesPostenDaten)
                End If

                ListeOffenePosten.Add(OffenesPostenDaten)
            Catch ex As Exception
                ' OK continues with the next line. Cancel ends the loop, and with it the method.
                Dim dr As System.Windows.Forms.DialogResult = Windows.Forms.MessageBox.Show("Fehler bei Konto: " & If(csvRow IsNot Nothing, csvRow(0), "") & vbCrLf & ex.Message, "Hinweis Op-Liste", Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Error)
                Select Case dr
                    Case System.Windows.Forms.DialogResult.OK
                        ' Continue
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try

        Next

    End Sub


    ''' <summary>
    ''' Must run after OrdnerAuslesen. It copies the documents found beside the booking file, then
    ''' passes every list to the output chosen by ZalvoVo.
    ''' </summary>
    Public Sub DateienErstellen()
        ' *** 23 Ausgabe
        Dim dateiAusgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(aktFaktoren.ZalvoVo)

        ' Kopieren Originalbelege
        If IO.Directory.Exists(PathBelegeOriginal) Then
            ' BelegeKopieren is called on the booking object left in aktBuchung by the last
            ' import. It receives the settings and the document paths listed beside buchung.csv.
            aktBuchung.BelegeKopieren(aktFaktoren, ListeOriginalBelege)
        End If

        ' Factory.GetAusgabe picks the output implementation from ZalvoVo. This reader has no
        ' chart of accounts, asset or client-master data, so a new Kontenrahmen and empty lists
        ' fill those parameters. The open items go as the full ListeOffenePosten.
        dateiAusgabe.DoExport(aktFaktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))

    End Sub

End Class
