' Imports semicolon-separated CSV exports from the folder in faktoren.Path_Import: ledger account,
' debtor, creditor, posting and balance-list files, plus company records. The results go into
' public lists of account, posting and balance records. OrdnerAuslesen empties those lists, then
' scans the folder twice. The first pass reads the three master-data files and the second reads
' postings and the two balance lists, with each enabled by its own flag in faktoren. Every reader
' splits a line with TextFieldParser, maps fixed field positions, converts account numbers through
' krUmleitungImport and asks per bad row whether to go on. FaktorenImportieren must run before
' reading, and DateienErstellen hands the filled lists to an output chosen from faktoren.
Imports Microsoft.VisualBasic.FileIO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.Math
Imports System.IO
Imports System.Text

Public Class BrzImport
    ''' <summary>
    ''' Converts every account number read from a file, with faktoren.KrWechselAktiv as its switch.
    ''' A result with exactly one dot is treated as main account and sub-account by the readers
    ''' below.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Consulted only by BuchungenEinlesen, and only when faktoren.SkipKonten_Buchungen is set. A
    ''' returned "0" drops the posting.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Settings shared by every reader: import path, file flags, new company number, fiscal-year
    ''' bounds, period range and account multipliers. It starts as a fresh Faktoren until
    ''' FaktorenImportieren replaces it, so that call has to come before any read.
    ''' </summary>
    Dim faktoren As New Faktoren
    ''' <summary>
    ''' Filled only by MandantenstammEinlesen, which appends. OrdnerAuslesen never clears it, and
    ''' DateienErstellen does not pass it on.
    ''' </summary>
    Public ListMandantenstamm As New List(Of Mandantenstamm)  'ok
    ''' <summary>
    ''' Debtor master records from debitoren.csv, sorted by numeric account number after reading.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto) 'ok
    Public ListeStammKreditoren As New List(Of Personenkonto) 'ok

    ''' <summary>
    ''' Ledger accounts from sachkonten.csv, with a main.sub number reduced to its main part.
    ''' </summary>
    Public ListeStammSachkonten As New List(Of Sachkonto)  'ok
    ''' <summary>
    ''' Sub-accounts split off sachkonten.csv account numbers that contain a dot.
    ''' </summary>
    Public ListeStammUnterkonten As New List(Of Unterkonto)  'ok
    ''' <summary>
    ''' Postings from buchungen.csv whose fiscal-year month lies in the configured period.
    ''' </summary>
    Public ListeBuchung As New List(Of Buchung) 'ok

    ''' <summary>
    ''' Personal-account balances whose type field is "D". The creditor list below takes those with
    ''' "K".
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Saldo) 'ok
    Public ListeSaldenKreditoren As New List(Of Saldo) 'ok
    Public ListeSaldenSachkonten As New List(Of Saldo)  'ok
    ''' <summary>
    ''' Nothing in this class adds to this list. It is cleared on each folder read and handed to the
    ''' export as it stands.
    ''' </summary>
    Private ListeOffenePosten As New List(Of OffenerPosten) 'ok

    ''' <summary>
    ''' Company number of the balance row being read, with leading zeros removed by the numeric
    ''' round trip.
    ''' </summary>
    Private MandantBRZ As String
    ''' <summary>
    ''' Company number from the postings file, written for every posting row past the header. The
    ''' balance readers keep only rows of this company, so buchungen.csv must be read before the
    ''' balance files in the same pass.
    ''' </summary>
    Private MandantSusaBRZ As String
    ''' <summary>
    ''' Raw period field of the balance row being read, holding a year before the first "-".
    ''' </summary>
    Private WjSusaBRZ As String

    Private KontoTemp As String
    ''' <summary>
    ''' Takes the first element only. An empty list throws, and the previous settings stay in place.
    ''' </summary>
    Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        faktoren = ListeFaktoren.Item(0)

    End Sub

    ''' <summary>
    ''' Reads every enabled export file below the import folder into the lists of this class. The
    ''' method replaces earlier results, except for the company list.
    ''' </summary>
    Sub OrdnerAuslesen(statusBar As StatusBarValues)
        Dim Datei As FileInfo
        Dim Ordner As String = faktoren.Path_Import
        Dim OrdnerExBu As String
        Dim ListeOriginal As New List(Of String)
        Dim OrdnerExBuPaste As String
        Dim ListeOriginalBuchungen As New List(Of String)
        Dim ListeOriginalSaldenSachkonten As New List(Of String)
        Dim ListeOriginalSaldenPersonen As New List(Of String)

        ' Clearing first makes a repeated call start from empty lists rather than append to the
        ' previous import.
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        ' Searches subfolders as well, so each same-named file found anywhere below the path is
        ' read and appended. Names are matched lowercased, so "Debitoren.CSV" counts too.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(Ordner, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            Datei = New FileInfo(foundFile)
            ' Select Case True runs the first Case whose condition holds. Files with any other
            ' name are ignored in this pass.
            Select Case True
                Case Datei.Name.ToLower = "sachkonten.csv"
                    If faktoren.Chk_Sachkonten = True Then
                        statusBar.SetTsLabel1("Sachkonten")
                        ' Lets the status label repaint before the blocking file read starts.
                        Application.DoEvents()
                        OrdnerExBu = Datei.ToString
                        'ImportDatei *****************************************************************
                        Try
                            ' Reads the whole file with the platform's default encoding, one list
                            ' entry per line, header included.
                            ListeOriginal = File.ReadAllLines(OrdnerExBu, Encoding.Default).ToList
                            SachkontenEinlesen(ListeOriginal)
                        Catch ex As Exception
                            ' Any exception that escapes the read or the reader call lands here,
                            ' such as an unguarded final sort. It shows the same file-in-use
                            ' message and then continues with the next file.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower = "debitoren.csv"
                    If faktoren.Chk_Debitoren = True Then
                        statusBar.SetTsLabel1("Debitoren")
                        Application.DoEvents()
                        OrdnerExBu = Datei.ToString
                        'ImportDatei *****************************************************************
                        Try
                            ListeOriginal = File.ReadAllLines(OrdnerExBu, Encoding.Default).ToList
                            DebitorenEinlesen(ListeOriginal)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower = "kreditoren.csv"
                    If faktoren.Chk_Kreditoren = True Then
                        statusBar.SetTsLabel1("Kreditoren")
                        Application.DoEvents()
                        OrdnerExBu = Datei.ToString
                        'ImportDatei *****************************************************************
                        Try
                            ListeOriginal = File.ReadAllLines(OrdnerExBu, Encoding.Default).ToList
                            KreditorenEinlesen(ListeOriginal)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next

        ' Second pass over the same folder, so that all master files have been read before any
        ' posting or balance file.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            Datei = New FileInfo(foundFile)
            Select Case True
                Case Datei.Name.ToLower = "buchungen.csv"
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen")
                        Application.DoEvents()
                        OrdnerExBuPaste = Datei.ToString
                        Try
                            ListeOriginalBuchungen = File.ReadAllLines(OrdnerExBuPaste, Encoding.Default).ToList
                            BuchungenEinlesen(ListeOriginalBuchungen)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                ' Both balance files share the Chk_Saldenlisten flag. They compare against
                ' MandantSusaBRZ, which only BuchungenEinlesen sets.
                Case Datei.Name.ToLower = "sachkontenjahresverkehrszahlen.csv"
                    If faktoren.Chk_Saldenlisten = True Then
                        statusBar.SetTsLabel1("Salden")
                        Application.DoEvents()
                        OrdnerExBuPaste = Datei.ToString
                        Try
                            ListeOriginalSaldenSachkonten = File.ReadAllLines(OrdnerExBuPaste, Encoding.Default).ToList
                            SaldenlistenSachEinlesen(ListeOriginalSaldenSachkonten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                ' Personal-account balances are split into the debtor and creditor balance lists
                ' by a type field inside the file.
                Case Datei.Name.ToLower = "personenkontenverkehrszahlen.csv"
                    If faktoren.Chk_Saldenlisten = True Then
                        statusBar.SetTsLabel1("Salden")
                        Application.DoEvents()
                        OrdnerExBuPaste = Datei.ToString
                        Try
                            ListeOriginalSaldenPersonen = File.ReadAllLines(OrdnerExBuPaste, Encoding.Default).ToList
                            SaldenlistenPersonenEinlesen(ListeOriginalSaldenPersonen)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Personen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Reads the first line of every firmen.csv below PathImportMandant, searching subfolders, into
    ''' one company record per file. The parameter has no declared type, so it is passed to GetFiles
    ''' as an Object.
    ''' </summary>
    Public Sub MandantenstammEinlesen(PathImportMandant)

        Dim ListeMandantenstammOriginal As New List(Of String)
        Dim ListeMandantenstamm As New List(Of String)

        Dim Mandantenstamm As New Mandantenstamm

        Try
            ' Each match is a full file path. No match gives an empty list and the loop does
            ' nothing.
            ListeMandantenstammOriginal = FileIO.FileSystem.GetFiles(PathImportMandant, FileIO.SearchOption.SearchAllSubDirectories, "firmen.csv".ToLower).ToList()
            For i = 0 To ListeMandantenstammOriginal.Count - 1
                Mandantenstamm = New Mandantenstamm
                ListeMandantenstamm = File.ReadAllLines(ListeMandantenstammOriginal(i), Encoding.Default).ToList
                Dim Writer As StringReader
                Dim reader As TextFieldParser
                Dim CurrentRow As String()
                ' The line is first parsed with quote handling. If that throws, it is parsed again
                ' with quotes kept as plain characters, so a stray quote does not lose the line.
                Try
                    Writer = New StringReader(ListeMandantenstamm(0))
                    reader = New TextFieldParser(Writer)
                    reader.Delimiters = New String() {";"}
                    reader.TextFieldType = FieldType.Delimited
                    reader.HasFieldsEnclosedInQuotes = True
                    CurrentRow = reader.ReadFields
                    reader.Dispose
                    reader = Nothing
                    Writer.Dispose()
                    Writer = Nothing
                Catch ex As Exception
                    Writer = New StringReader(ListeMandantenstamm(0))
                    reader = New TextFieldParser(Writer)
                    reader.Delimiters = New String() {";"}
                    reader.TextFieldType = FieldType.Delimited
                    reader.HasFieldsEnclosedInQuotes = False
                    CurrentRow = reader.ReadFields
                    reader.Dispose
                    reader = Nothing
                    Writer.Dispose()
                    Writer = Nothing
                    Exit Try
                End Try

                Try
                    ' Field 0 becomes a number, so "00123" is stored as 123. A non-numeric field
                    ' throws, shows the field-assignment message and skips this file's record.
                    ' Field 1 serves as both name and short name, and field 3 is the town.
                    Mandantenstamm.Mandantennummer = Convert.ToInt64(CurrentRow(0)) * 1
                    Mandantenstamm.Name1 = CurrentRow(1)
                    Mandantenstamm.Kurzbezeichnung = CurrentRow(1)
                    Mandantenstamm.Ort = CurrentRow(3)
                    ListMandantenstamm.Add(Mandantenstamm)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Hinweis Feldzuweisung Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next
        Catch ex As Exception
            ' Also shows the searched path, since this Catch also takes failures of GetFiles, such
            ' as a missing folder.
            MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine & PathImportMandant, "Hinweis Windows-Systemmeldung Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one ledger account per line. Where the converted number has a sub-account part, it
    ''' also builds one sub-account, and then it sorts the accounts numerically.
    ''' </summary>
    Private Sub SachkontenEinlesen(ListeSachkonten As List(Of String))
        Dim Sachkonto As New Sachkonto
        Dim Unterkonto As New Unterkonto

        ' There is no header check, so a header line is processed like data and, if it fails, goes
        ' through the OK/Cancel dialog.
        For i = 0 To ListeSachkonten.Count - 1
            If Sachkonto IsNot Nothing Then
                Sachkonto = Nothing
            End If
            Sachkonto = New Sachkonto
            If Unterkonto IsNot Nothing Then
                Unterkonto = Nothing
            End If
            Unterkonto = New Unterkonto

            'Zeile aufteilen in Felder vorbereiten
            Dim ImportLine As String = ListeSachkonten.Item(i)
            Dim Writer As StringReader
            Dim reader As TextFieldParser
            Dim CurrentRow As String()
            ' Same two-step parse as in MandantenstammEinlesen. On a blank line ReadFields returns
            ' Nothing, and the first field access below then throws into the row's error dialog.
            Try
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = True
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
            Catch ex As Exception
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = False
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
                Exit Try
            End Try

            Try
                Sachkonto.SATZART = "K"
                Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                ' Field 1 is the old account number. Quotes are removed because the fallback parse
                ' keeps them in the text.
                Sachkonto.AltKonto = Replace(CurrentRow(1), """", "")
                Sachkonto.KONTO = krUmleitungImport.KonverterKonto(Sachkonto.AltKonto, faktoren.KrWechselAktiv)

                Dim Kontoteile As String()
                ' Example: a converted "4400.01" splits into "4400" and "01". The account keeps
                ' "4400" and the sub-account is built from "01". A number with no dot or with two
                ' dots gives a length other than 2 and is left whole.
                Kontoteile = Split(Sachkonto.KONTO, ".")
                'if unterkonto
                If Kontoteile.Length = 2 Then
                    Sachkonto.KONTO = Kontoteile(0)
                    ' The sub-account is looked up from the new company number, fiscal-year start,
                    ' sub part, the account's current description and the main part.
                    Unterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, Kontoteile(1), Sachkonto.BEZEICHNUNG, Kontoteile(0))
                    Sachkonto.KURZBEZ = ""
                    Sachkonto.BEZEICHNUNG = ""
                End If
                ' Extends the account number using the Sachkonten multiplier and the conversion
                ' switch. This runs after the sub-account split, so it works on the main part.
                Sachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, Sachkonto.KONTO, faktoren.Multiplikator_Sachkonten)
                Sachkonto.KONTO = Sachkonto.KONTO
                Sachkonto.KURZBEZ = CurrentRow(2)
                Sachkonto.BEZEICHNUNG = CurrentRow(2)

                ' A fresh Unterkonto is created for each row, and it is kept only when its
                ' SATZARTUKTO reads "UK". The account itself is always added.
                If Unterkonto.SATZARTUKTO = "UK" Then ListeStammUnterkonten.Add(Unterkonto)
                ListeStammSachkonten.Add(Sachkonto)
            Catch ex As Exception
                ' The message shows field 1 only when the row has at least two fields, so a
                ' Nothing or short row cannot throw inside the handler.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " + If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 1, CurrentRow(1), "") + vbNewLine + ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                ' OK moves on to the next line. Cancel leaves the method at once, which also skips
                ' the sort below.
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End Try
        Next

        Try
            ' Convert.ToInt64 throws on any KONTO that is not a plain integer, for example one
            ' still holding a dot. The assignment then never happens, so the list stays in read
            ' order.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkonto) Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one debtor per line. Field 1 is the account number and field 6 the name, and the
    ''' result is sorted by account number.
    ''' </summary>
    Private Sub DebitorenEinlesen(ListeDebitoren As List(Of String))

        Dim Debitor As New Personenkonto
        For i = 0 To ListeDebitoren.Count - 1
            Dim KontomitKurznummer As String = ""
            If Debitor IsNot Nothing Then
                Debitor = Nothing
            End If
            Debitor = New Personenkonto

            'Zeile aufteilen in Felder vorbereiten
            Dim ImportLine As String = ListeDebitoren.Item(i)
            Dim Writer As StringReader
            Dim reader As TextFieldParser
            Dim CurrentRow As String()
            Try
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = True
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
            Catch ex As Exception
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = False
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
                Exit Try
            End Try

            Try
                Debitor.SATZART = "K"
                Debitor.MANDANT = faktoren.Mandant_Nummer_Neu
                ' The number as read is kept only in this local. Unlike SachkontenEinlesen, no old
                ' account is stored on the record.
                KontomitKurznummer = Replace(CurrentRow(1), """", "")
                Debitor.KONTO = krUmleitungImport.KonverterKonto(KontomitKurznummer, faktoren.KrWechselAktiv)
                Debitor.KontoNummernErweitern(faktoren.KrWechselAktiv, Debitor.KONTO, faktoren.Multiplikator_Personenkonten)
                ' Field 6 fills short name, name and second name alike.
                Debitor.KURZBEZ = CurrentRow(6)
                Debitor.BEZEICHNUNG = CurrentRow(6)
                Debitor.BEZEICHNUNG2 = CurrentRow(6)

                Debitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' Each debtor gets the fiscal-year start as its date.
                ListeStammDebitoren.Add(Debitor)
            Catch ex As Exception
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " + If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 1, CurrentRow(1), "") + vbNewLine + ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End Try
        Next
        ' This sort is not guarded. A non-numeric KONTO throws out of the method into
        ' OrdnerAuslesen's file-in-use message, and the list keeps its read order.
        ListeStammDebitoren = ListeStammDebitoren.OrderBy(Function(StammDebitoren) Convert.ToInt64(StammDebitoren.KONTO)).ToList

    End Sub

    ''' <summary>
    ''' Same flow as DebitorenEinlesen, except that the name comes from field 8.
    ''' </summary>
    Private Sub KreditorenEinlesen(ListeKreditoren As List(Of String))

        Dim Kreditor As New Personenkonto
        For i = 0 To ListeKreditoren.Count - 1
            Dim KontomitKurznummer As String = ""
            If Kreditor IsNot Nothing Then
                Kreditor = Nothing
            End If
            Kreditor = New Personenkonto

            'Zeile aufteilen in Felder vorbereiten
            Dim ImportLine As String = ListeKreditoren.Item(i)
            Dim Writer As StringReader
            Dim reader As TextFieldParser
            Dim CurrentRow As String()
            Try
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = True
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
            Catch ex As Exception
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = False
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
                Exit Try
            End Try

            Try
                Kreditor.SATZART = "K"
                Kreditor.MANDANT = faktoren.Mandant_Nummer_Neu
                KontomitKurznummer = Replace(CurrentRow(1), """", "")
                Kreditor.KONTO = krUmleitungImport.KonverterKonto(KontomitKurznummer, faktoren.KrWechselAktiv)
                Kreditor.KontoNummernErweitern(faktoren.KrWechselAktiv, Kreditor.KONTO, faktoren.Multiplikator_Personenkonten)
                ' Field 8 fills short name, name and second name alike.
                Kreditor.KURZBEZ = CurrentRow(8)
                Kreditor.BEZEICHNUNG = CurrentRow(8)
                Kreditor.BEZEICHNUNG2 = CurrentRow(8)

                Kreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ListeStammKreditoren.Add(Kreditor)
            Catch ex As Exception
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " + If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 1, CurrentRow(1), "") + vbNewLine + ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End Try
        Next
        ' Unguarded like the debtor sort, so a non-numeric KONTO ends up in OrdnerAuslesen's
        ' file-in-use message.
        ListeStammKreditoren = ListeStammKreditoren.OrderBy(Function(StammKreditoren) Convert.ToInt64(StammKreditoren.KONTO)).ToList

    End Sub

    ''' <summary>
    ''' Turns each posting line into a Buchung. It resolves sub-accounts, swaps the date to
    ''' day-first, signs the amount by its debit/credit marker and keeps only postings inside
    ''' faktoren.PeriodeVon..PeriodeBis. On the way it stores the postings' company number for the
    ''' balance readers.
    ''' </summary>
    Private Sub BuchungenEinlesen(ListeOriginalBuchungen As List(Of String))
        Dim Buchung As New Buchung
        Dim Unterkonto As New Unterkonto

        For i = 0 To ListeOriginalBuchungen.Count - 1
            Dim Bezeichnungtmp As String = ""
            Dim BuchDatum As String()
            Dim BuchungsartTYP As String = ""
            If Buchung IsNot Nothing Then
                Buchung = Nothing
            End If
            Buchung = New Buchung
            If Unterkonto IsNot Nothing Then
                Unterkonto = Nothing
            End If
            Unterkonto = New Unterkonto

            'Zeile aufteilen in Felder vorbereiten
            Dim ImportLine As String = ListeOriginalBuchungen.Item(i)
            Dim Writer As StringReader
            Dim reader As TextFieldParser
            Dim CurrentRow As String()
            Try
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = True
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
            Catch ex As Exception
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = False
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
                Exit Try
            End Try
            Try
                ' The header line is recognised by its first field reading "Gesellschaft". It is
                ' skipped before MandantSusaBRZ is touched.
                If CurrentRow(0) = "Gesellschaft" Then Continue For
                Buchung.SATZART = "B"
                ' Overwritten on every data row, so after the loop it holds the company of the
                ' last row that got this far.
                MandantSusaBRZ = Replace(CurrentRow(0), """", "")

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu
                Buchung.BELEGLINK = CurrentRow(1)
                Buchung.AltKonto = Replace(CurrentRow(2), """", "")
                ' When enabled, the skip list can change the old account number or return "0", and
                ' a "0" drops the row before any conversion.
                If faktoren.SkipKonten_Buchungen = True Then
                    Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                    If Buchung.AltKonto = "0" Then Continue For
                End If
                Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                'Unterkonto auflösen
                Dim Kontoteile As String()
                ' Unlike SachkontenEinlesen, the posting takes both its main account and its
                ' sub-account number from the Unterkonto lookup rather than from the split text.
                Kontoteile = Split(Buchung.KONTO, ".")
                If Kontoteile.Length = 2 Then
                    Unterkonto.UnterkontoBuchungErmitteln(Kontoteile(0), Kontoteile(1))
                    Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                    Buchung.KONTO = Unterkonto.KONTO
                End If


                ' Field 3 is the debit/credit marker "S" or "H" and field 6 the booking circle.
                Buchung.BetragVorzeichen = CurrentRow(3)
                Buchung.BUCHUNGSKREIS = CurrentRow(6)
                ' Field 7 is expected as year-month-day. For example, "2023-04-15" splits into
                ' {"2023","04","15"} and becomes "15.04.2023". Fewer than three parts throw into
                ' the row dialog.
                BuchDatum = CurrentRow(7).Split("-"c)
                Buchung.BUCHUNGSDATUMTAG = BuchDatum(2) + "." + BuchDatum(1) + "." + BuchDatum(0)
                Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                ' DateTime.Parse uses the current culture, so the day-first text is read as
                ' day.month.year only under a culture with that order.
                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                Buchung.BELEGDATUM = BuchDatum(2) + "." + BuchDatum(1) + "." + BuchDatum(0)
                ' The old counter-account is kept both as AltGegenkonto and in free field 1.
                Buchung.AltGegenkonto = CurrentRow(8)

                Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto

                ' Field 9 is the unsigned amount, and the marker decides its sign.
                Buchung.BETRAG = CurrentRow(9)
                ' Example: 250.00 with "S" gives BetragSoll 250.00 and BETRAG 250.00. With "H" it
                ' gives BetragHaben 250.00 and BETRAG -250.00. Any other marker leaves BETRAG
                ' unsigned and sets neither side.
                If Buchung.BetragVorzeichen = "S" Then
                    Buchung.BetragSoll = Buchung.BETRAG
                    Buchung.BETRAG = Buchung.BETRAG
                Else
                    If Buchung.BetragVorzeichen = "H" Then
                        Buchung.BetragHaben = Buchung.BETRAG
                        Buchung.BETRAG = Buchung.BETRAG * -1
                    End If
                End If
                ' Field 10 is cost centre 1, field 11 goes to free field 2, field 12 is the text
                ' with quotes removed and field 13 the cost quantity.
                Buchung.KOST1 = CurrentRow(10)
                Buchung.BU_FREIESFELD2 = CurrentRow(11)
                Buchung.BUCHUNGSTEXT = Replace(CurrentRow(12), """", "")
                Buchung.KOSTMENGE = CurrentRow(13)
                Bezeichnungtmp = CurrentRow(15)

                ' Field 15, held in Bezeichnungtmp, is used only for the 1400/1600 handling below.
                ' Field 16 is the document number and field 22 the currency.
                Buchung.BELEGNR = CurrentRow(16)
                Buchung.WAEHRUNGSID = CurrentRow(22)
                'hinzugefügt weil 1400er Privatsaldo
                If Buchung.KONTO = 1400.0 And Bezeichnungtmp = "" Then Continue For
                If Buchung.KONTO = 1600.0 And Bezeichnungtmp = "" Then Continue For

                ' Rows on 1400 or 1600 with an empty field 15 were dropped just above. The
                ' remaining ones take field 15 as their account in place of the collective number.
                If Buchung.KONTO = 1400.0 Then Buchung.KONTO = Bezeichnungtmp Else Buchung.KONTO = Buchung.KONTO
                If Buchung.KONTO = 1600.0 Then Buchung.KONTO = Bezeichnungtmp Else Buchung.KONTO = Buchung.KONTO

                ' Classifies the posting from its old account number, the multipliers and the
                ' configured debtor and creditor number ranges.
                Buchung.KontoTyp(Buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)
                ' Gets the already signed amount, so the sign step above must run before this
                ' call.
                Buchung.KontenblattGegenkonto(Buchung.AltGegenkonto, Buchung.BETRAG, faktoren)
                ' Example: with PeriodeVon 1 and PeriodeBis 3, a posting in fiscal month 4 is read
                ' in full but not added.
                If Convert.ToInt32(Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchung.WjMonat) * 1 <= faktoren.PeriodeBis Then ListeBuchung.Add(Buchung)

            Catch ex As Exception
                ' The message names the account from field 2 when the row is long enough. OK
                ' continues and Cancel leaves the method.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Buchung: " + If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 2, CurrentRow(2), "") + vbNewLine + ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End Try
        Next
        MandantSusaBRZ = MandantSusaBRZ
    End Sub

    ''' <summary>
    ''' Reads the ledger account balance list for the fiscal year ending at faktoren.Wj_Ende,
    ''' restricted to the company of the postings.
    ''' </summary>
    Private Sub SaldenlistenSachEinlesen(ListeOriginalSaldenSachkonten As List(Of String))
        ' One Saldo is built per accepted line. The local Unterkonto receives sub-account numbers
        ' but is not added to any list.
        Dim Saldo As New Saldo
        Dim Unterkonto As New Unterkonto
        Dim WjEnde As String
        Dim BuchungsartTYP As String
        ' Takes the year from a date in dd.MM.yyyy form. faktoren.Wj_Ende must be at least ten
        ' characters in that layout, or this throws before any row is read.
        WjEnde = faktoren.Wj_Ende.Substring(6, 4)

        ' No header check is needed, since a header's field 0 either fails the numeric conversion
        ' or does not match the company number.
        For i = 0 To ListeOriginalSaldenSachkonten.Count - 1
            If Saldo IsNot Nothing Then
                Saldo = Nothing
            End If
            Saldo = New Saldo

            'Zeile aufteilen in Felder vorbereiten
            Dim ImportLine As String = ListeOriginalSaldenSachkonten.Item(i)
            Dim Writer As StringReader
            Dim reader As TextFieldParser
            Dim CurrentRow As String()
            Try
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = True
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
            Catch ex As Exception
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = False
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
                Exit Try
            End Try

            Try
                Saldo.SATZART = "B"
                Saldo.MANDANT = faktoren.Mandant_Nummer_Neu

                ' Multiplying by 1 turns the text into a number and back, so "0042" is stored as
                ' "42" and compares equal to a postings company of "42". Non-numeric text throws
                ' into the row dialog.
                MandantBRZ = Replace(CurrentRow(0), """", "") * 1

                MandantSusaBRZ = MandantSusaBRZ * 1

                ' Rows of any other company are skipped without a message.
                If MandantBRZ <> MandantSusaBRZ * 1 Then Continue For

                'wegen Vortrag haben sie am 01.01. um 00.00 Uhr gebucht
                'zum importieren der Saldenliste muss in der Fehlerliste was mit dem WJEnde und dem Vortrag am öffnen der Buchhaltung des neuen Jahres passieren
                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                WjSusaBRZ = CurrentRow(1)
                ' Example: with Wj_Ende "31.12.2023", WjEnde is "2023", so a field 1 of "2023-12"
                ' is kept and "2022-12" is skipped.
                If Replace(WjSusaBRZ, """", "").Split("-"c)(0) <> WjEnde Then Continue For
                ' Ledger balances end up dated at the fiscal-year start, while personal balances
                ' below keep Wj_Ende.
                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                WjSusaBRZ = CurrentRow(1)
                BuchungsartTYP = Replace(CurrentRow(2), """", "")
                ' Field 2 holds the account number. It is converted and then extended with the
                ' Sachkonten multiplier.
                Saldo.KONTO = krUmleitungImport.KonverterKonto(BuchungsartTYP, faktoren.KrWechselAktiv)
                Saldo.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, Saldo.KONTO, faktoren.Multiplikator_Sachkonten)
                Saldo.KONTO = Saldo.KONTO
                Dim Kontoteile As String()
                ' Only the part before a single dot stays on the balance. The part after it goes
                ' into the local Unterkonto.
                Kontoteile = Split(Saldo.KONTO, ".")
                'if unterkonto
                If Kontoteile.Length = 2 Then
                    Unterkonto.SATZARTUKTO = "UK"
                    Unterkonto.UKTO_KONTONR = Kontoteile(1)
                    Saldo.KONTO = Kontoteile(0)
                End If
                Saldo.BEZEICHNUNG = ""
                Saldo.BuKr = "0"
                ' In this file, field 4 holds the debit movement, field 3 the credit movement
                ' (negated here) and field 5 the opening balance. The text-to-number conversion
                ' follows the current culture.
                Saldo.JvkzSoll = Replace(CurrentRow(4), """", "")
                Saldo.JvkZHaben = Replace(CurrentRow(3), """", "") * -1
                Saldo.EbSaldo = Replace(CurrentRow(5), """", "")
                ' Example: opening 1000, debit 250.50 and credit field 100 give JvkZHaben -100,
                ' EndSaldo 1150.50 and JahrBewegung 150.50.
                Saldo.EndSaldo = Round(Saldo.EbSaldo + Saldo.JvkzSoll + Saldo.JvkZHaben, 2)
                Saldo.JahrBewegung = Round(Saldo.JvkzSoll + Saldo.JvkZHaben, 2)
                ListeSaldenSachkonten.Add(Saldo)
            Catch ex As Exception
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " + If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 2, CurrentRow(2), "") + vbNewLine + ex.Message, "Hinweis Saldenliste Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End Try
        Next
        ' Unguarded numeric sort. A failure surfaces through OrdnerAuslesen's file-in-use message.
        ListeSaldenSachkonten = ListeSaldenSachkonten.OrderBy(Function(SaldoSachkonten) Convert.ToInt64(SaldoSachkonten.KONTO)).ToList

    End Sub

    ''' <summary>
    ''' Reads personal-account balances with the same company and year filters as the ledger
    ''' balances. The type field then sends each row to the debtor or creditor list.
    ''' </summary>
    Private Sub SaldenlistenPersonenEinlesen(ListeOriginalSaldenPersonen As List(Of String))
        Dim Saldo As New Saldo
        Dim Unterkonto As New Unterkonto
        Dim WjEnde As String
        Dim BuchungsartTYP As String
        ' The year of faktoren.Wj_Ende is extracted the same way as for ledger balances, to be
        ' compared with the year prefix of field 1.
        WjEnde = faktoren.Wj_Ende.Substring(6, 4)

        For i = 0 To ListeOriginalSaldenPersonen.Count - 1
            Dim KontomitKurznummer As String = ""
            Dim BuchungsartBType As String = ""
            If Saldo IsNot Nothing Then
                Saldo = Nothing
            End If
            Saldo = New Saldo

            'Zeile aufteilen in Felder vorbereiten
            Dim ImportLine As String = ListeOriginalSaldenPersonen.Item(i)
            Dim Writer As StringReader
            Dim reader As TextFieldParser
            Dim CurrentRow As String()
            Try
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = True
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
            Catch ex As Exception
                Writer = New StringReader(ImportLine)
                reader = New TextFieldParser(Writer)
                reader.Delimiters = New String() {";"}
                reader.TextFieldType = FieldType.Delimited
                reader.HasFieldsEnclosedInQuotes = False
                CurrentRow = reader.ReadFields
                reader.Dispose
                reader = Nothing
                Writer.Dispose()
                Writer = Nothing
                Exit Try
            End Try

            Try
                Saldo.SATZART = "B"
                Saldo.MANDANT = faktoren.Mandant_Nummer_Neu
                ' Company number normalised through a numeric round trip, as in
                ' SaldenlistenSachEinlesen.
                MandantBRZ = Replace(CurrentRow(0), """", "") * 1

                MandantSusaBRZ = MandantSusaBRZ * 1

                ' Only rows whose company matches the company of the postings file are kept.
                If MandantBRZ <> MandantSusaBRZ Then Continue For
                'wegen Vortrag haben sie am 01.01. um 00.00 Uhr gebucht
                'zum importieren der Saldenliste muss in der Fehlerliste was mit dem WJEnde und dem Vortrag am öffnen der Buchhaltung des neuen Jahres passieren

                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                WjSusaBRZ = Replace(CurrentRow(1), """", "")
                ' Keeps only rows whose field 1 starts with the fiscal-year end's year. These
                ' balances stay dated at Wj_Ende.
                If WjSusaBRZ.Split("-"c)(0) <> WjEnde Then Continue For
                WjSusaBRZ = CurrentRow(1)

                ' Field 2 is the account number, converted and then extended with the
                ' Personenkonten multiplier. There is no sub-account split here.
                BuchungsartTYP = Replace(CurrentRow(2), """", "")
                Saldo.KONTO = krUmleitungImport.KonverterKonto(BuchungsartTYP, faktoren.KrWechselAktiv)
                Saldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, Saldo.KONTO, faktoren.Multiplikator_Personenkonten)
                Saldo.KONTO = Saldo.KONTO
                Saldo.BEZEICHNUNG = ""
                ' Field 3 goes to BuKr.
                Saldo.BuKr = Replace(CurrentRow(3), """", "")
                KontomitKurznummer = Replace(CurrentRow(3), """", "")
                ' Field 4 is the type that decides the target list further down.
                BuchungsartBType = Replace(CurrentRow(4), """", "")
                ' Here the columns differ from the ledger file: field 5 is debit, field 6 is
                ' credit (negated) and field 7 is the opening balance.
                Saldo.JvkzSoll = Replace(CurrentRow(5), """", "")
                Saldo.JvkZHaben = Replace(CurrentRow(6), """", "") * -1
                Saldo.EbSaldo = Replace(CurrentRow(7), """", "")
                ' Example: opening -200, debit 50 and credit field 30 give EndSaldo -180 and
                ' JahrBewegung 20.
                Saldo.EndSaldo = Round(Saldo.EbSaldo + Saldo.JvkzSoll + Saldo.JvkZHaben, 2)
                Saldo.JahrBewegung = Round(Saldo.JvkzSoll + Saldo.JvkZHaben, 2)

                ' "D" goes to debtors and "K" to creditors. Any other type drops the row without a
                ' message.
                If BuchungsartBType = "D" Then
                    ListeSaldenDebitoren.Add(Saldo)
                Else
                    If BuchungsartBType = "K" Then
                        ListeSaldenKreditoren.Add(Saldo)
                    End If
                End If

            Catch ex As Exception
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " + If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 2, CurrentRow(2), "") + vbNewLine + ex.Message, "Hinweis Saldenliste Personenkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' Both sorts are unguarded, and a failure in the first leaves the creditor list unsorted
        ' as well.
        ListeSaldenDebitoren = ListeSaldenDebitoren.OrderBy(Function(SaldoDebitoren) Convert.ToInt64(SaldoDebitoren.KONTO)).ToList
        ListeSaldenKreditoren = ListeSaldenKreditoren.OrderBy(Function(SaldoKreditoren) Convert.ToInt64(SaldoKreditoren.KONTO)).ToList

    End Sub

    ''' <summary>
    ''' Exports everything read so far. It needs FaktorenImportieren and the reads to have run
    ''' first.
    ''' </summary>
    Public Sub DateienErstellen()
        ' The output implementation is picked by the factory from faktoren.ZalvoVo.
        Dim ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)
        ' Passes a new Kontenrahmen, new empty lists for assets, inventory, investment deductions
        ' and companies, and the filled lists of this class, in the order DoExport expects.
        ausgabe.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))
    End Sub
End Class
