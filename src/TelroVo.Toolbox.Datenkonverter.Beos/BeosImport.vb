' Converts a set of pipe-delimited text exports into in-memory master, posting, balance and
' open-item records, then hands them to an output writer. FaktorenImportieren supplies the
' settings object that every other method reads, so it has to run first. OrdnerAuslesen then
' clears the public lists, finds the export files by name and calls one private reader per file
' type. DateienErstellen finally passes the filled lists to the writer chosen by the settings.
' Each reader parses one line at a time, maps fixed field positions onto a record, and reports a
' failing line in a dialog that lets the user continue or stop; most readers sort their list by
' numeric account at the end.
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' An instance keeps its settings and result lists between calls. Callers read the public lists
''' directly, and DateienErstellen exports them.
''' </summary>
Public Class BeosImport

#Region "Deklarationen"

    ''' <summary>
    ''' Account-number mapping used by every reader. KonverterKonto receives the raw account and
    ''' faktoren.KrWechselAktiv, and its return value becomes the record's KONTO before any number
    ''' extension.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport()
    ''' <summary>
    ''' Used only by BuchungenEinlesen, and only when faktoren.SkipKonten_Buchungen is set. A return
    ''' value of "0" from SkipKontoCheck drops the posting line.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport()
    ''' <summary>
    ''' Settings read by every method: paths, checkbox flags, client number, fiscal-year dates,
    ''' multipliers and period bounds. Until FaktorenImportieren replaces it, this is a
    ''' default-constructed instance.
    ''' </summary>
    Private faktoren As New Faktoren

    ''' <summary>
    ''' Result lists. OrdnerAuslesen clears them at the start of each run and the readers append to
    ''' them. Several readers replace the list object with a sorted copy at the end, so a caller
    ''' must read these fields after the run instead of keeping an earlier reference.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto)
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    Public ListeBuchung As New List(Of Buchung)
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    ''' <summary>
    ''' Each open-item reader adds the same record instance both to its own list here and to
    ''' ListeOffenePosten.
    ''' </summary>
    Public ListeAddOpDebitoren As New List(Of OffenerPosten)
    Public ListeAddOpKreditoren As New List(Of OffenerPosten)
    Public ListeAddOpSachkonten As New List(Of OffenerPosten)

    ''' <summary>
    ''' Combined open items of both person-account types, in file order. This list, not the separate
    ''' ListeAddOp lists, is what DateienErstellen exports.
    ''' </summary>
    Public ListeOffenePosten As New List(Of OffenerPosten)

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Takes the first settings entry only. An empty list throws ArgumentOutOfRangeException and
    ''' leaves the previous settings in place. Call this before OrdnerAuslesen or DateienErstellen.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        faktoren = ListeFaktoren(0)
    End Sub

    ''' <summary>
    ''' Reads every export file found below faktoren.Path_Import whose checkbox flag in faktoren
    ''' is set, filling the public lists and the open-item list.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)

        Dim Datei As IO.FileInfo
        Dim pathDatei As String
        ' Buffers for the raw lines of one file. Each is overwritten by the next matching file,
        ' and ListeOriginalBuchungen is reused for all three posting files.
        Dim ListeDebitoren As New List(Of String)
        Dim ListeKreditoren As New List(Of String)
        Dim ListeSachKonten As New List(Of String)
        Dim ListeOriginalBuchungen As New List(Of String)
        Dim ListeOriginalSaldenSachkonten As New List(Of String)
        Dim ListeOriginalSaldenDebitoren As New List(Of String)
        Dim ListeOriginalSaldenKreditoren As New List(Of String)
        Dim ListeOpDebitoren As New List(Of String)
        Dim ListeOpKreditoren As New List(Of String)
        Dim PathImport As String

        PathImport = faktoren.Path_Import

        ' Clearing keeps repeated runs from accumulating records. It happens even for categories
        ' whose checkbox is off, so those lists end up empty.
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

        ' The first pass handles only the three master-data files. A separate pass guarantees that
        ' all master files are read before any posting, balance or open-item file, whatever order
        ' the file system returns. A missing or invalid PathImport throws from GetFiles after the
        ' lists have already been cleared.
        For Each pfad In My.Computer.FileSystem.GetFiles(PathImport, SearchOption.SearchAllSubDirectories, "*.txt")
            Datei = New IO.FileInfo(pfad)

            ' Select Case True runs the first case whose condition is true. Matching is a
            ' lower-cased substring test on the file name, so upper-case names and prefixed names
            ' such as "x_c_ideafsst.txt" also match. Every matching file in any subfolder is
            ' processed and appended.
            Select Case True
                Case Datei.Name.ToLower.Contains("c_ideafsst.txt")
                    If faktoren.Chk_Sachkonten = True Then

                        statusBar.SetTsLabel1("Sachkonten")
                        ' DoEvents lets the form repaint the status label before the long
                        ' synchronous read starts.
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ' The file is read with Encoding.Default, so the result depends on the
                            ' platform's default encoding. Any exception from the read or from the
                            ' reader lands in the catch below, including those that escape the
                            ' reader's own per-line handling. An IOException is shown as a hint
                            ' that the file is open elsewhere, other errors show their own
                            ' message, and the loop continues with the next file.
                            ListeSachKonten = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            SachkontenEinlesen(ListeSachKonten)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try

                    End If
                Case Datei.Name.ToLower.Contains("c_ideafdst.txt")
                    If faktoren.Chk_Debitoren = True Then

                        statusBar.SetTsLabel1("Debitoren")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeDebitoren = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            DebitorenEinlesen(ListeDebitoren)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try

                    End If
                Case Datei.Name.ToLower.Contains("c_ideafkst.txt")
                    If faktoren.Chk_Kreditoren = True Then
                        statusBar.SetTsLabel1("Kreditoren")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeKreditoren = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            KreditorenEinlesen(ListeKreditoren)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next

        ' The second pass handles postings, balance lists and open-item lists. The three posting
        ' files share one case pattern and all append to ListeBuchung.
        For Each pfad In My.Computer.FileSystem.GetFiles(PathImport, SearchOption.SearchAllSubDirectories, "*.txt")
            Datei = New IO.FileInfo(pfad)

            Select Case True
                Case Datei.Name.ToLower.Contains("c_ideafdko.txt")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen Debitoren")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeOriginalBuchungen = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            BuchungenEinlesen(ListeOriginalBuchungen)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try

                    End If
                Case Datei.Name.ToLower.Contains("c_ideafkko.txt")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen Kreditoren")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeOriginalBuchungen = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            BuchungenEinlesen(ListeOriginalBuchungen)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower.Contains("c_ideafsko.txt")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen Sachkonten")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeOriginalBuchungen = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            BuchungenEinlesen(ListeOriginalBuchungen)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                ' The balance-list cases do not update the status bar, so it keeps showing the
                ' last label set before them.
                Case Datei.Name.ToLower.Contains("c_ideafssu.txt")
                    If faktoren.Chk_Saldenlisten = True Then
                        pathDatei = Datei.ToString
                        Try
                            ListeOriginalSaldenSachkonten = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            SaldenlisteSachkontenEinlesen(ListeOriginalSaldenSachkonten)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Saldenliste Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower.Contains("c_ideafdsu.txt")
                    If faktoren.Chk_Saldenlisten = True Then
                        pathDatei = Datei.ToString
                        Try
                            ListeOriginalSaldenDebitoren = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            SaldenlisteDebitorenEinlesen(ListeOriginalSaldenDebitoren)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Saldenliste Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower.Contains("c_ideafksu.txt")
                    If faktoren.Chk_Saldenlisten = True Then
                        pathDatei = Datei.ToString
                        Try
                            ListeOriginalSaldenKreditoren = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            SaldenlisteKreditorenEinlesen(ListeOriginalSaldenKreditoren)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Saldenliste Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower.Contains("c_ideafdop.txt")
                    If faktoren.Chk_OpListen = True Then
                        statusBar.SetTsLabel1("Op Debitoren")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeOpDebitoren = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            OpDebitorenEinlesen(ListeOpDebitoren)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Op-Liste Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case Datei.Name.ToLower.Contains("c_ideafkop.txt")
                    If faktoren.Chk_OpListen = True Then
                        statusBar.SetTsLabel1("Op Kreditoren")
                        Application.DoEvents()

                        pathDatei = Datei.ToString
                        Try
                            ListeOpKreditoren = IO.File.ReadAllLines(pathDatei, System.Text.Encoding.Default).ToList
                            OpKreditorenEinlesen(ListeOpKreditoren)
                        Catch ex As Exception
                            MessageBox.Show(If(TypeOf ex Is IO.IOException, "Datei im Zugriff. Bitte schließen", ex.Message), "Hinweis Op-Liste Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Parses debtor master lines into Personenkonto records and sorts ListeStammDebitoren by
    ''' numeric account. Fields by position: 0 account, 1 name (also the short name), 2 and 3
    ''' further name lines, 4 LAND, 5 PLZ, 6 ORT, 7 POSTFACH, 8 EuLand, 9 the rest of USTID, 10
    ''' STEUERNUMMER. A line with fewer than 11 fields raises an index error in the mapping block
    ''' and goes to the dialog.
    ''' </summary>
    Private Sub DebitorenEinlesen(ByVal ListeDebitoren As List(Of String))

        Dim StammDebitor As New Personenkonto
        Dim sortedList As IOrderedEnumerable(Of Personenkonto)

        For i = 0 To ListeDebitoren.Count - 1
            Dim originalKonto As String = ""
            Dim umlautCode As String = ""

            ' A fresh object per line is needed because the previous one is already stored in the
            ' list. Reusing it would make every list entry the same instance.
            If StammDebitor IsNot Nothing Then StammDebitor = Nothing
            StammDebitor = New Personenkonto

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            ' Each line gets its own parser over a StringReader, so one malformed line cannot
            ' disturb the next. The first attempt honours quoted fields. If that throws, for
            ' example on an unbalanced quote, the catch parses the same line again with quotes
            ' treated as plain text. An exception from this second attempt is not handled here; it
            ' leaves the method, skipping the remaining lines and the sort.
            Try
                reader = New IO.StringReader(ListeDebitoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeDebitoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try


            Try
                ' Mapping block. Any exception from a missing field, a conversion or a called
                ' helper lands in the catch below, and the partly filled record is not added.
                StammDebitor.SATZART = "K"
                StammDebitor.MANDANT = faktoren.Mandant_Nummer_Neu
                ' All spaces are removed, not just the outer ones, so " 10 001" becomes "10001"
                ' before conversion.
                originalKonto = Replace(xlszeile(0), " ", "")
                StammDebitor.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                ' KontoNummernErweitern receives the converted number, the same KrWechselAktiv
                ' flag and the person-account multiplier from faktoren. Whatever KONTO holds after
                ' this call is the value the sort below converts.
                StammDebitor.KontoNummernErweitern(faktoren.KrWechselAktiv, StammDebitor.KONTO, faktoren.Multiplikator_Personenkonten)
                StammDebitor.BEZEICHNUNG = RTrim(xlszeile(1))
                StammDebitor.BEZEICHNUNG2 = RTrim(xlszeile(2))
                StammDebitor.BEZEICHNUNG3 = RTrim(xlszeile(3))
                StammDebitor.KURZBEZ = RTrim(xlszeile(1))
                ' LAND, PLZ, the USTID suffix and STEUERNUMMER lose every space here, whereas the
                ' creditor reader only trims the ends. A postcode "12 34" becomes "1234" for
                ' debtors but stays "12 34" for creditors.
                StammDebitor.LAND = Replace(xlszeile(4), " ", "")
                StammDebitor.PLZ = Replace(xlszeile(5), " ", "")
                StammDebitor.ORT = RTrim(xlszeile(6))
                StammDebitor.POSTFACH = Trim(xlszeile(7))
                StammDebitor.EuLand = Trim(xlszeile(8))

                umlautCode = Replace(xlszeile(9), " ", "")
                ' USTID is field 8 trimmed, followed by field 9 without spaces. For example, "XX"
                ' and " 123 45" give "XX12345".
                StammDebitor.USTID = StammDebitor.EuLand + umlautCode

                StammDebitor.STEUERNUMMER = Replace(xlszeile(10), " ", "")
                ' Master records are dated at the start of the fiscal year from
                ' faktoren.Wj_Beginn, while balances and open items below use Wj_Ende.
                StammDebitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ListeStammDebitoren.Add(StammDebitor)
            Catch ex As Exception
                ' xlszeile is Nothing when the parser returned no fields, for example for a blank
                ' line. The check keeps building the dialog text from failing in that case.
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                ' OK moves on to the next line. Cancel leaves the method at once: the lines read
                ' so far stay in the list, but the sort at the end is skipped.
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' The sort converts each KONTO to Int64. A value with non-digits throws out of the method
        ' to OrdnerAuslesen's handler, leaving the list in file order. Reassigning the field
        ' replaces the list object.
        sortedList = ListeStammDebitoren.OrderBy(Function(StammDebitoren As Personenkonto) Convert.ToInt64(StammDebitoren.KONTO))
        ListeStammDebitoren = sortedList.ToList


    End Sub

    ''' <summary>
    ''' Same flow and field positions as DebitorenEinlesen, filling ListeStammKreditoren. Fields 4,
    ''' 5, 9 and 10 are trimmed at both ends instead of losing all spaces, and field 6 is trimmed on
    ''' both sides instead of only the right. The dialogs carry a creditor title.
    ''' </summary>
    Private Sub KreditorenEinlesen(ByVal ListeKreditoren As List(Of String))

        Dim StammKreditor As New Personenkonto
        Dim sortedList As IOrderedEnumerable(Of Personenkonto)

        For i = 0 To ListeKreditoren.Count - 1
            Dim originalKonto As String = ""
            Dim umlautCode As String = ""

            If StammKreditor IsNot Nothing Then StammKreditor = Nothing
            StammKreditor = New Personenkonto

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeKreditoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeKreditoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try

                StammKreditor.SATZART = "K"
                StammKreditor.MANDANT = faktoren.Mandant_Nummer_Neu
                originalKonto = Replace(xlszeile(0), " ", "")
                StammKreditor.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                StammKreditor.KontoNummernErweitern(faktoren.KrWechselAktiv, StammKreditor.KONTO, faktoren.Multiplikator_Personenkonten)
                StammKreditor.BEZEICHNUNG = RTrim(xlszeile(1))
                StammKreditor.BEZEICHNUNG2 = RTrim(xlszeile(2))
                StammKreditor.BEZEICHNUNG3 = RTrim(xlszeile(3))
                StammKreditor.KURZBEZ = RTrim(xlszeile(1))
                StammKreditor.LAND = Trim(xlszeile(4))
                StammKreditor.PLZ = Trim(xlszeile(5))
                StammKreditor.ORT = Trim(xlszeile(6))
                StammKreditor.POSTFACH = Trim(xlszeile(7))
                StammKreditor.EuLand = Trim(xlszeile(8))

                umlautCode = Trim(xlszeile(9))
                StammKreditor.USTID = StammKreditor.EuLand + umlautCode

                StammKreditor.STEUERNUMMER = Trim(xlszeile(10))
                StammKreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ListeStammKreditoren.Add(StammKreditor)
            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' Same Int64 sort as for debtors, with the same effect when an account is not numeric.
        sortedList = ListeStammKreditoren.OrderBy(Function(StammKreditoren As Personenkonto) Convert.ToInt64(StammKreditoren.KONTO))
        ListeStammKreditoren = sortedList.ToList


    End Sub

    ''' <summary>
    ''' Reads general-ledger master lines into Sachkonto records and, for account numbers containing
    ''' one dot, an extra Unterkonto record. Only fields 0 (account) and 1 (description, used for
    ''' both KURZBEZ and BEZEICHNUNG) are read. The number extension uses the Sachkonten multiplier,
    ''' not the person-account one.
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeSachKonten As List(Of String))

        Dim StammSachkonten As New Sachkonto
        Dim StammUnterkonten As New Unterkonto

        For i = 0 To ListeSachKonten.Count - 1
            Dim originalKonto As String = ""

            If StammSachkonten IsNot Nothing Then StammSachkonten = Nothing
            StammSachkonten = New Sachkonto

            ' A new Unterkonto per line matters because the add below depends on this object's
            ' SATZARTUKTO. A reused object could carry "UK" over from an earlier line.
            If StammUnterkonten IsNot Nothing Then StammUnterkonten = Nothing
            StammUnterkonten = New Unterkonto


            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeSachKonten(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeSachKonten(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                StammSachkonten.SATZART = "K"
                StammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu
                originalKonto = Replace(xlszeile(0), " ", "")
                StammSachkonten.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                StammSachkonten.KontoNummernErweitern(faktoren.KrWechselAktiv, StammSachkonten.KONTO, faktoren.Multiplikator_Sachkonten)
                StammSachkonten.KONTO = StammSachkonten.KONTO
                StammSachkonten.KURZBEZ = Trim(xlszeile(1))
                StammSachkonten.BEZEICHNUNG = Trim(xlszeile(1))
                StammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' Splitting on "." decides whether the extended number names a sub-account.
                ' "1200.5" gives two parts: the main account keeps "1200", and the sub-account is
                ' derived from "5", the description and "1200". A number without a dot, or with
                ' two or more dots, stays unchanged.
                Dim StrArr As String() = Split(StammSachkonten.KONTO, ".")

                If StrArr.Length = 2 Then
                    StammSachkonten.KONTO = StrArr(0)
                    StammUnterkonten.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, StrArr(1), StammSachkonten.BEZEICHNUNG, StrArr(0))
                    ' The main record's texts are cleared once the description has been handed to
                    ' the sub-account, so the text appears on the Unterkonto only.
                    StammSachkonten.KURZBEZ = ""
                    StammSachkonten.BEZEICHNUNG = ""

                End If

                ' The main account is added for every successfully mapped line, dotted or not.
                ' Several lines with the same main number therefore produce several main-account
                ' records.
                ListeStammSachkonten.Add(StammSachkonten)

                ' An Unterkonto is kept only if its SATZARTUKTO reads "UK" after the call above.
                ' For lines without a dot, the freshly constructed object is what gets checked.
                If StammUnterkonten.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(StammUnterkonten)
                End If
            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' Unlike the person-account readers, this sort is guarded. If any KONTO cannot become
        ' Int64, for example because it kept more than one dot, the user sees a notice and the
        ' list stays in file order.
        Try
            Dim sortedList = ListeStammSachkonten.OrderBy(Function(StammSachkonto As Sachkonto) Convert.ToInt64(StammSachkonto.KONTO))
            ListeStammSachkonten = sortedList.ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Parses posting lines from any of the three posting files into Buchung records and appends
    ''' those inside the configured period to ListeBuchung; it never sorts. Fields used: 0 account,
    ''' 5 fiscal month, 6 document date, 7 and 8 document numbers, 10 and 11 free fields, 12 KOST1,
    ''' 14 text, 16 debit, 17 credit, 18 counter account.
    ''' </summary>
    Private Sub BuchungenEinlesen(ByVal ListeOriginalBuchungen As List(Of String))

        Dim Buchung As New Buchung
        Dim StammUnterkonten As New Unterkonto

        For i As Integer = 0 To ListeOriginalBuchungen.Count - 1
            Dim BelegdatumYear As String = ""
            Dim BelegdatumMonth As String = ""
            Dim BelegdatumDay As String = ""

            If Buchung IsNot Nothing Then Buchung = Nothing
            Buchung = New Buchung

            If StammUnterkonten IsNot Nothing Then StammUnterkonten = Nothing
            StammUnterkonten = New Unterkonto

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeOriginalBuchungen(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeOriginalBuchungen(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                Buchung.SATZART = "B"
                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu
                ' Unlike in the master readers, the account is taken as it stands, without
                ' removing spaces. AltKonto keeps this value for KontoTyp further down.
                Buchung.AltKonto = xlszeile(0)

                ' When skipping is enabled, SkipKontoCheck may replace the account. A result of
                ' "0" drops the line through Continue For, which bypasses the rest of the mapping
                ' and the period check.
                If faktoren.SkipKonten_Buchungen = True Then
                    Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                    If Buchung.AltKonto = "0" Then
                        Continue For
                    End If
                End If

                Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                ' A converted number with exactly one dot is split into main account and
                ' sub-account part. UnterkontoBuchungErmitteln then supplies both UKONTO_KONTO and
                ' the posting's KONTO, so for such numbers the dotted form is replaced.
                Dim StrArr As String() = Split(Buchung.KONTO, ".")

                If StrArr.Length = 2 Then
                    StammUnterkonten.UnterkontoBuchungErmitteln(StrArr(0), StrArr(1))
                    Buchung.UKONTO_KONTO = StammUnterkonten.UKTO_KONTONR
                    Buchung.KONTO = StammUnterkonten.KONTO
                End If

                Buchung.WjMonat = xlszeile(5)
                ' The booking date comes from faktoren.BuchungsMonat for the fiscal month in field
                ' 5. Date.Parse then reads that text with the current culture to fill calendar
                ' month and year, so a result that is not a date sends the line to the dialog.
                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Buchung.WjMonat)
                Buchung.KaldenderJahrMonat = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                Buchung.KaldenderJahrJahr = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                ' Field 6 must hold at least eight characters. The pieces are reordered, not
                ' reformatted: characters 0-3, 4-5 and 6-7 of "ABCDEFGH" become "GH.EF.ABCD" in
                ' BELEGDATUM.
                BelegdatumDay = xlszeile(6).Substring(0, 4)
                BelegdatumMonth = xlszeile(6).Substring(4, 2)
                BelegdatumYear = xlszeile(6).Substring(6, 2)

                Buchung.BELEGDATUM = BelegdatumYear + "." + BelegdatumMonth + "." + BelegdatumDay
                Buchung.BELEGNR = xlszeile(7)
                Buchung.BELEGNR2 = xlszeile(8)
                Buchung.BU_FREIESFELD2 = xlszeile(10)
                Buchung.BU_FREIESFELD3 = xlszeile(11)

                Buchung.KOST1 = xlszeile(12)
                ' KOST1 is compared numerically with zero, so "0" or "000" becomes empty text,
                ' while any other number is kept as read.
                If Buchung.KOST1 = 0 Then Buchung.KOST1 = ""
                ' Double quotes inside the text are removed before the whole text is wrapped in
                ' one pair, so an inner quote cannot cut the quoted value short.
                Buchung.BUCHUNGSTEXT = Chr(34) & Replace(Trim(xlszeile(14)), Chr(34), "") & Chr(34)

                Buchung.BetragSoll = xlszeile(16)
                Buchung.BetragHaben = xlszeile(17)
                ' Sign rule: a nonzero debit wins and is taken as is; otherwise the credit is
                ' negated. Debit 0 and credit 50 give BETRAG -50; debit 30 and credit 50 give 30,
                ' and the credit is ignored.
                If Buchung.BetragSoll <> 0 Then
                    Buchung.BETRAG = Buchung.BetragSoll
                Else
                    Buchung.BETRAG = (Buchung.BetragHaben * -1)
                End If

                Buchung.AltGegenkonto = xlszeile(18)
                ' BU_FREIESFELD1 carries the unconverted counter-account number into the record
                ' alongside AltGegenkonto.
                Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto

                ' KontoTyp gets the unconverted account together with the debtor and creditor
                ' ranges and both multipliers. KontenblattGegenkonto needs BETRAG, so the sign
                ' rule above has to run before it.
                Buchung.KontoTyp(Buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)
                Buchung.KontenblattGegenkonto(Buchung.AltGegenkonto, Buchung.BETRAG, faktoren)

                ' Period filter, inclusive at both ends: with PeriodeVon 1 and PeriodeBis 6, month
                ' "06" is kept and "07" is dropped without any message. The filter runs last, so a
                ' line outside the period still goes through every conversion and can still raise
                ' the dialog.
                If Convert.ToInt32(Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchung.WjMonat) * 1 <= faktoren.PeriodeBis Then
                    ListeBuchung.Add(Buchung)
                End If

            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                ' Cancel uses Exit For here. Postings already added stay in ListeBuchung, and
                ' OrdnerAuslesen moves on to the next file.
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit For
                    End If
                End If
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Reads debtor open-item lines into OffenerPosten records dated at fiscal-year end; each is
    ''' added to both ListeOffenePosten and ListeAddOpDebitoren. Fields used: 0 account, 1 short
    ''' text, 2 document date, 3 and 4 document numbers, 5 value date, 6 discount date, 7 net due
    ''' date, 8 OPSTEUERSL, 9 text, 11 and 12 debit and credit, 13 SKONTIERBETRAG, 14 WAEHRUNGSID,
    ''' 15 WKURS, 17 and 18 foreign-currency debit and credit. Fields 10 and 16 are not read.
    ''' </summary>
    Private Sub OpDebitorenEinlesen(ByVal ListeOpDebitoren As List(Of String))

        Dim AddOp As OffenerPosten

        For i As Integer = 0 To ListeOpDebitoren.Count - 1
            Dim originalKonto As String = ""
            Dim BelegDatumDay As String = ""
            Dim BelegDatumMonth As String = ""
            Dim BelegDatumYear As String = ""
            Dim ValutaDatumDay As String = ""
            Dim ValutaDatumMonth As String = ""
            Dim ValutaDatumYear As String = ""
            Dim SkontoDatumDay As String = ""
            Dim SkontoDatumMonth As String = ""
            Dim SkontoDatumYear As String = ""
            Dim NettoDatumDay As String = ""
            Dim NettoDatumMonth As String = ""
            Dim NettoDatumYear As String = ""

            ' A new instance per line is required because the previous one is already held by two
            ' lists.
            If AddOp IsNot Nothing Then AddOp = Nothing
            AddOp = New OffenerPosten

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeOpDebitoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeOpDebitoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                AddOp.SATZART = "B"
                AddOp.MANDANT = faktoren.Mandant_Nummer_Neu
                AddOp.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                originalKonto = Trim(xlszeile(0))
                AddOp.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                ' Open-item variant of the number extension, called with the person-account
                ' multiplier.
                AddOp.KontoNummernErweiternOpPersKto(faktoren.KrWechselAktiv, AddOp.KONTO, faktoren.Multiplikator_Personenkonten)

                AddOp.KURZBEZ = Trim(xlszeile(1))

                ' Dates are reordered like posting dates once all spaces are removed: "ABCD EFGH"
                ' becomes "ABCDEFGH" and then "GH.EF.ABCD". This field and the value date have no
                ' special case for "0", so a short value makes Substring throw and the line goes
                ' to the dialog.
                BelegDatumDay = Replace(xlszeile(2), " ", "").Substring(0, 4)
                BelegDatumMonth = Replace(xlszeile(2), " ", "").Substring(4, 2)
                BelegDatumYear = Replace(xlszeile(2), " ", "").Substring(6, 2)
                AddOp.BELEGDATUM = BelegDatumYear + "." + BelegDatumMonth + "." + BelegDatumDay

                AddOp.BELEGNR = Replace(xlszeile(3), " ", "")
                AddOp.BELEGNR2 = Replace(xlszeile(4), " ", "")

                ValutaDatumDay = Replace(xlszeile(5), " ", "").Substring(0, 4)
                ValutaDatumMonth = Replace(xlszeile(5), " ", "").Substring(4, 2)
                ValutaDatumYear = Replace(xlszeile(5), " ", "").Substring(6, 2)
                AddOp.VALUTADATUM = ValutaDatumYear + "." + ValutaDatumMonth + "." + ValutaDatumDay

                ' Discount and net dates accept "0" as no date and store empty text. Any other
                ' value must have at least eight characters after removing spaces.
                AddOp.SKONTODATUM = Replace(xlszeile(6), " ", "")
                If AddOp.SKONTODATUM <> "0" Then

                    SkontoDatumDay = Replace(xlszeile(6), " ", "").Substring(0, 4)
                    SkontoDatumMonth = Replace(xlszeile(6), " ", "").Substring(4, 2)
                    SkontoDatumYear = Replace(xlszeile(6), " ", "").Substring(6, 2)
                    AddOp.SKONTODATUM = SkontoDatumYear + "." + SkontoDatumMonth + "." + SkontoDatumDay

                ElseIf AddOp.SKONTODATUM = "0" Then
                    AddOp.SKONTODATUM = ""
                End If

                AddOp.NETTODATUM = Replace(xlszeile(7), " ", "")
                If AddOp.NETTODATUM <> "0" Then
                    NettoDatumDay = Replace(xlszeile(7), " ", "").Substring(0, 4)
                    NettoDatumMonth = Replace(xlszeile(7), " ", "").Substring(4, 2)
                    NettoDatumYear = Replace(xlszeile(7), " ", "").Substring(6, 2)
                    AddOp.NETTODATUM = NettoDatumYear + "." + NettoDatumMonth + "." + NettoDatumDay

                ElseIf AddOp.NETTODATUM = "0" Then
                    AddOp.NETTODATUM = ""
                End If

                AddOp.OPSTEUERSL = Replace(xlszeile(8), " ", "")
                ' All spaces are removed from the text, so "A B" is stored as "AB".
                AddOp.BUCHUNGSTEXT = Replace(xlszeile(9), " ", "")
                AddOp.BetragSoll = Replace(xlszeile(11), " ", "")
                AddOp.BetragHaben = Replace(xlszeile(12), " ", "")
                ' The open amount is debit minus credit, rounded to two places: debit 150 and
                ' credit 40.5 give 109.5; debit 0 and credit 20 give -20. Math.Round on a Double
                ' rounds exact midpoints to the even digit.
                AddOp.BETRAG = Math.Round(AddOp.BetragSoll - AddOp.BetragHaben, 2)
                AddOp.SKONTIERBETRAG = Replace(xlszeile(13), " ", "")

                AddOp.WAEHRUNGSID = Replace(xlszeile(14), " ", "")
                AddOp.WKURS = Replace(xlszeile(15), " ", "")
                AddOp.BetragFWSoll = Replace(xlszeile(17), " ", "")
                AddOp.BetragFWHaben = Replace(xlszeile(18), " ", "")

                ' Unlike postings, the counter account is not taken from the file: each item is
                ' booked against the single account configured in faktoren, with a fixed
                ' BUCHUNGSSL.
                AddOp.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren
                AddOp.BUCHUNGSSL = "90"

                ' The same instance goes into both lists, so a later change through one list is
                ' visible in the other.
                ListeOffenePosten.Add(AddOp)
                ListeAddOpDebitoren.Add(AddOp)

            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis offene Posten Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                ' Cancel stops this file with Exit For; items already added remain in both lists.
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit For
                    End If
                End If
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Same field layout and steps as OpDebitorenEinlesen, but records go to ListeAddOpKreditoren
    ''' and use faktoren.Neu_Skr_Verrechnung_Op_Kreditoren as counter account. Both readers add to
    ''' the shared ListeOffenePosten, so it holds debtor and creditor items in the order the files
    ''' were found.
    ''' </summary>
    Private Sub OpKreditorenEinlesen(ByVal ListeOpKreditoren As List(Of String))

        Dim AddOp As OffenerPosten

        For i As Integer = 0 To ListeOpKreditoren.Count - 1
            Dim originalKonto As String = ""
            Dim BelegDatumDay As String = ""
            Dim BelegDatumMonth As String = ""
            Dim BelegDatumYear As String = ""
            Dim ValutaDatumDay As String = ""
            Dim ValutaDatumMonth As String = ""
            Dim ValutaDatumYear As String = ""
            Dim SkontoDatumDay As String = ""
            Dim SkontoDatumMonth As String = ""
            Dim SkontoDatumYear As String = ""
            Dim NettoDatumDay As String = ""
            Dim NettoDatumMonth As String = ""
            Dim NettoDatumYear As String = ""

            If AddOp IsNot Nothing Then AddOp = Nothing
            AddOp = New OffenerPosten

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeOpKreditoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeOpKreditoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                AddOp.SATZART = "B"
                AddOp.MANDANT = faktoren.Mandant_Nummer_Neu
                AddOp.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                originalKonto = Trim(xlszeile(0))
                AddOp.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                AddOp.KontoNummernErweiternOpPersKto(faktoren.KrWechselAktiv, AddOp.KONTO, faktoren.Multiplikator_Personenkonten)

                AddOp.KURZBEZ = Trim(xlszeile(1))

                BelegDatumDay = Replace(xlszeile(2), " ", "").Substring(0, 4)
                BelegDatumMonth = Replace(xlszeile(2), " ", "").Substring(4, 2)
                BelegDatumYear = Replace(xlszeile(2), " ", "").Substring(6, 2)
                AddOp.BELEGDATUM = BelegDatumYear + "." + BelegDatumMonth + "." + BelegDatumDay

                AddOp.BELEGNR = Replace(xlszeile(3), " ", "")
                AddOp.BELEGNR2 = Replace(xlszeile(4), " ", "")

                ValutaDatumDay = Replace(xlszeile(5), " ", "").Substring(0, 4)
                ValutaDatumMonth = Replace(xlszeile(5), " ", "").Substring(4, 2)
                ValutaDatumYear = Replace(xlszeile(5), " ", "").Substring(6, 2)
                AddOp.VALUTADATUM = ValutaDatumYear + "." + ValutaDatumMonth + "." + ValutaDatumDay

                AddOp.SKONTODATUM = Replace(xlszeile(6), " ", "")
                If AddOp.SKONTODATUM <> "0" Then

                    SkontoDatumDay = Replace(xlszeile(6), " ", "").Substring(0, 4)
                    SkontoDatumMonth = Replace(xlszeile(6), " ", "").Substring(4, 2)
                    SkontoDatumYear = Replace(xlszeile(6), " ", "").Substring(6, 2)
                    AddOp.SKONTODATUM = SkontoDatumYear + "." + SkontoDatumMonth + "." + SkontoDatumDay

                ElseIf AddOp.SKONTODATUM = "0" Then
                    AddOp.SKONTODATUM = ""
                End If

                AddOp.NETTODATUM = Replace(xlszeile(7), " ", "")
                If AddOp.NETTODATUM <> "0" Then
                    NettoDatumDay = Replace(xlszeile(7), " ", "").Substring(0, 4)
                    NettoDatumMonth = Replace(xlszeile(7), " ", "").Substring(4, 2)
                    NettoDatumYear = Replace(xlszeile(7), " ", "").Substring(6, 2)
                    AddOp.NETTODATUM = NettoDatumYear + "." + NettoDatumMonth + "." + NettoDatumDay

                ElseIf AddOp.NETTODATUM = "0" Then
                    AddOp.NETTODATUM = ""
                End If

                AddOp.OPSTEUERSL = Replace(xlszeile(8), " ", "")
                AddOp.BUCHUNGSTEXT = Replace(xlszeile(9), " ", "")
                AddOp.BetragSoll = Replace(xlszeile(11), " ", "")
                AddOp.BetragHaben = Replace(xlszeile(12), " ", "")
                ' Same rounding as for debtors, and no sign change is applied for creditors, so an
                ' item with only a credit amount comes out negative.
                AddOp.BETRAG = Math.Round(AddOp.BetragSoll - AddOp.BetragHaben, 2)
                AddOp.SKONTIERBETRAG = Replace(xlszeile(13), " ", "")

                AddOp.WAEHRUNGSID = Replace(xlszeile(14), " ", "")
                AddOp.WKURS = Replace(xlszeile(15), " ", "")
                AddOp.BetragFWSoll = Replace(xlszeile(17), " ", "")
                AddOp.BetragFWHaben = Replace(xlszeile(18), " ", "")

                AddOp.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren
                AddOp.BUCHUNGSSL = "90"

                ListeOffenePosten.Add(AddOp)
                ListeAddOpKreditoren.Add(AddOp)

            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis offene Posten Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit For
                    End If
                End If
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reads the general-ledger balance list into Saldo records dated at year end and sorts them by
    ''' numeric account. Fields: 0 account, 1 description, 2 opening balance with its side flag in
    ''' 3, 4 and 5 annual debit and credit movement, 6 closing balance with its side flag in 7. A
    ''' flag of exactly "H" negates the amount; any other flag, including "S", " H" or empty, leaves
    ''' it as read.
    ''' </summary>
    Private Sub SaldenlisteSachkontenEinlesen(ByVal ListeOriginalSaldenSachkonten As List(Of String))

        Dim Saldo As Saldo
        Dim sortedList As IOrderedEnumerable(Of Saldo)

        For i As Integer = 0 To ListeOriginalSaldenSachkonten.Count - 1
            Dim originalKonto As String = ""
            Dim originalEbSaldo As String = ""
            Dim originalSaldo As String = ""
            If Saldo IsNot Nothing Then Saldo = Nothing
            Saldo = New Saldo

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeOriginalSaldenSachkonten(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeOriginalSaldenSachkonten(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                Saldo.SATZART = "B"
                Saldo.MANDANT = faktoren.Mandant_Nummer_Neu
                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                ' The account is used as read, without trimming or quote removal, unlike in the
                ' person-account balance readers.
                originalKonto = xlszeile(0)
                Saldo.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                ' Balance-list variant of the extension, called with the Sachkonten multiplier.
                Saldo.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, Saldo.KONTO, faktoren.Multiplikator_Sachkonten)
                Saldo.KONTO = Saldo.KONTO

                Saldo.BEZEICHNUNG = xlszeile(1)

                originalEbSaldo = xlszeile(2)
                ' Only one of EbSoll and EbHaben is set per line; the other keeps the Saldo
                ' default. Field 2 "250" with flag "H" gives EbHaben -250 and EbSaldo "-250"; with
                ' flag "S" it gives EbSoll 250 and EbSaldo "250".
                If xlszeile(3) = "H" Then
                    ' The signed Double is stored back into a string variable, so EbSaldo receives
                    ' its text form as formatted by the current culture.
                    originalEbSaldo = CType(originalEbSaldo, Double) * -1
                    Saldo.EbHaben = CType(originalEbSaldo, Double)
                Else
                    originalEbSaldo = originalEbSaldo
                    Saldo.EbSoll = CType(originalEbSaldo, Double)
                End If
                Saldo.JvkzSoll = CType(xlszeile(4), Double)
                ' The credit movement is always negated, without looking at any flag. Debit 300
                ' and credit 120 give JvkZHaben -120 and, below, JahrBewegung 180.
                Saldo.JvkZHaben = CType(xlszeile(5), Double) * -1

                originalSaldo = xlszeile(6)
                ' The closing balance follows the same "H" rule but is kept only as text in
                ' Saldo.EndSaldo.
                If xlszeile(7) = "H" Then
                    originalSaldo = CType(originalSaldo, Double) * -1
                Else
                    originalSaldo = originalSaldo
                End If
                Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll + Saldo.JvkZHaben, 2)
                Saldo.BuKr = "0"

                Saldo.EbSaldo = originalEbSaldo
                Saldo.EndSaldo = originalSaldo

                ListeSaldenSachkonten.Add(Saldo)
            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Saldenliste Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        ' Cancel leaves the method and skips the sort; balances read so far stay
                        ' in the list.
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' Sortieren
        sortedList = ListeSaldenSachkonten.OrderBy(Function(SaldoSachkonten As Saldo) Convert.ToInt64(SaldoSachkonten.KONTO))
        ' The Int64 conversion is not guarded. A non-numeric account throws to OrdnerAuslesen's
        ' handler before the reassignment, so the list keeps file order.
        ListeSaldenSachkonten = sortedList.ToList

    End Sub

    ''' <summary>
    ''' Debtor counterpart of the general-ledger balance reader, with the same field layout and sign
    ''' rules. It strips double quotes from the account and uses the person-account extension with
    ''' the person-account multiplier. Results go to ListeSaldenDebitoren.
    ''' </summary>
    Private Sub SaldenlisteDebitorenEinlesen(ByVal ListeOriginalSaldenDebitoren As List(Of String))

        Dim Saldo As Saldo
        Dim sortedList As IOrderedEnumerable(Of Saldo)

        For i As Integer = 0 To ListeOriginalSaldenDebitoren.Count - 1
            Dim originalKonto As String = ""
            Dim originalEbSaldo As String = ""
            Dim originalSaldo As String = ""

            If Saldo IsNot Nothing Then Saldo = Nothing
            Saldo = New Saldo

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Dim xlszeile As String()
            Try
                reader = New IO.StringReader(ListeOriginalSaldenDebitoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeOriginalSaldenDebitoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                Saldo.SATZART = "B"
                Saldo.MANDANT = faktoren.Mandant_Nummer_Neu
                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                ' Removing quotes matters when the line was parsed in fallback mode, where quote
                ' characters stay in the field text.
                originalKonto = Replace(xlszeile(0), """", "")
                Saldo.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                Saldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, Saldo.KONTO, faktoren.Multiplikator_Personenkonten)
                Saldo.KONTO = Saldo.KONTO

                Saldo.BEZEICHNUNG = xlszeile(1)

                originalEbSaldo = xlszeile(2)
                If xlszeile(3) = "H" Then
                    originalEbSaldo = CType(originalEbSaldo, Double) * -1
                    Saldo.EbHaben = CType(originalEbSaldo, Double)
                Else
                    originalEbSaldo = originalEbSaldo
                    Saldo.EbSoll = CType(originalEbSaldo, Double)
                End If
                Saldo.JvkzSoll = CType(xlszeile(4), Double)
                Saldo.JvkZHaben = CType(xlszeile(5), Double) * -1

                originalSaldo = xlszeile(6)
                If xlszeile(7) = "H" Then
                    originalSaldo = CType(originalSaldo, Double) * -1
                Else
                    originalSaldo = originalSaldo
                End If
                Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll + Saldo.JvkZHaben, 2)
                Saldo.BuKr = "0"

                Saldo.EbSaldo = originalEbSaldo
                Saldo.EndSaldo = originalSaldo

                ListeSaldenDebitoren.Add(Saldo)
            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Saldenliste Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' Sortieren
        sortedList = ListeSaldenDebitoren.OrderBy(Function(SaldoDebitoren As Saldo) Convert.ToInt64(SaldoDebitoren.KONTO))
        ListeSaldenDebitoren = sortedList.ToList

    End Sub

    ''' <summary>
    ''' Creditor counterpart of SaldenlisteDebitorenEinlesen with identical steps; only the target
    ''' list and the dialog titles differ.
    ''' </summary>
    Private Sub SaldenlisteKreditorenEinlesen(ByVal ListeOriginalSaldenKreditoren As List(Of String))

        Dim Saldo As Saldo
        Dim sortedList As IOrderedEnumerable(Of Saldo)

        For i As Integer = 0 To ListeOriginalSaldenKreditoren.Count - 1
            Dim xlszeile As String()
            Dim originalKonto As String = ""
            Dim originalEbSaldo As String = ""
            Dim originalSaldo As String = ""

            If Saldo IsNot Nothing Then Saldo = Nothing
            Saldo = New Saldo

            Dim reader As IO.StringReader
            Dim xlsParser As TextFieldParser
            Try
                reader = New IO.StringReader(ListeOriginalSaldenKreditoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = True
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            Catch ex As Exception
                reader = New IO.StringReader(ListeOriginalSaldenKreditoren(i))
                xlsParser = New TextFieldParser(reader)
                xlsParser.Delimiters = New String() {"|"}
                xlsParser.TextFieldType = FieldType.Delimited
                xlsParser.HasFieldsEnclosedInQuotes = False
                xlszeile = xlsParser.ReadFields()

                xlsParser.Dispose()
                xlsParser = Nothing
                reader.Dispose()
                reader = Nothing
            End Try

            Try
                Saldo.SATZART = "B"
                Saldo.MANDANT = faktoren.Mandant_Nummer_Neu
                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                originalKonto = Replace(xlszeile(0), """", "")
                Saldo.KONTO = krUmleitungImport.KonverterKonto(originalKonto, faktoren.KrWechselAktiv)
                Saldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, Saldo.KONTO, faktoren.Multiplikator_Personenkonten)
                Saldo.KONTO = Saldo.KONTO

                Saldo.BEZEICHNUNG = xlszeile(1)

                originalEbSaldo = xlszeile(2)
                If xlszeile(3) = "H" Then
                    originalEbSaldo = CType(originalEbSaldo, Double) * -1
                    Saldo.EbHaben = CType(originalEbSaldo, Double)
                Else
                    originalEbSaldo = originalEbSaldo
                    Saldo.EbSoll = CType(originalEbSaldo, Double)
                End If
                Saldo.JvkzSoll = CType(xlszeile(4), Double)
                Saldo.JvkZHaben = CType(xlszeile(5), Double) * -1

                originalSaldo = xlszeile(6)
                If xlszeile(7) = "H" Then
                    originalSaldo = CType(originalSaldo, Double) * -1
                Else
                    originalSaldo = originalSaldo
                End If
                Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll + Saldo.JvkZHaben, 2)
                Saldo.BuKr = "0"

                Saldo.EbSaldo = originalEbSaldo
                Saldo.EndSaldo = originalSaldo

                ListeSaldenKreditoren.Add(Saldo)
            Catch ex As Exception
                Dim result As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(xlszeile IsNot Nothing, xlszeile(0), "") & vbNewLine & ex.Message, "Hinweis Saldenliste Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If (result = DialogResult.Cancel) Then
                        ' As in the other balance readers, Cancel skips the sort.
                        Exit Sub
                    End If
                End If
            End Try

        Next

        ' Sortieren
        sortedList = ListeSaldenKreditoren.OrderBy(Function(SaldoKreditoren As Saldo) Convert.ToInt64(SaldoKreditoren.KONTO))
        ListeSaldenKreditoren = sortedList.ToList

    End Sub

    ''' <summary>
    ''' Must run after OrdnerAuslesen, because it reads the list fields as they are at that point,
    ''' including the sorted copies. Factory.GetAusgabe chooses the writer from faktoren.ZalvoVo.
    ''' DoExport gets a new Kontenrahmen and fresh empty lists for every category this importer does
    ''' not read, and open items only as the combined ListeOffenePosten.
    ''' </summary>
    Public Sub DateienErstellen()
        Dim Ausgabe As IAusgabe = Factory.GetAusgabe(faktoren.ZalvoVo)
        Ausgabe.DoExport(faktoren, New Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of Wirtschaftsgut), New List(Of Inventarentwicklung), New List(Of InventarBewegung), New List(Of Investitionsabzugsbetrag), New List(Of InvestitionsabzugsbetragInvZuordnung), New List(Of InvAhkAbzInv), New List(Of Mandantenstamm))
    End Sub

#End Region

End Class
