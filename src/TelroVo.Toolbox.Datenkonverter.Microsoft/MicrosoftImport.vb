' Reads semicolon-separated text exports of customer, supplier and ledger accounts and their
' postings from one folder tree, turns each line into the shared Personenkonto, Sachkonto,
' Unterkonto, Saldo and Buchung records, and hands the collected lists to an exporter.
' FaktorenImportieren sets the settings object first. OrdnerAuslesen then clears the lists and
' sends each matching file to one reader method, which appends to the public lists.
' DateienErstellen finally passes those lists to the exporter that the settings select. All
' readers share the same two-pass line parsing, account conversion through krUmleitungImport, and
' a dialog on a bad line where OK goes on and Cancel stops that file.
Imports System.Threading.Thread
Imports System.IO
Imports System.Windows.Forms

Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe

''' <summary>
''' Instances keep state between calls: the public lists are filled in place or replaced by a newly
''' sorted list, so callers should read them after OrdnerAuslesen has returned rather than keep list
''' references taken earlier.
''' </summary>
Public Class MicrosoftImport
    ''' <summary>
    ''' Every reader sends each raw account number through KonverterKonto together with
    ''' faktoren.KrWechselAktiv before doing anything else with it.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only when faktoren.SkipKonten_Buchungen is set: SkipKontoCheck returns an account
    ''' value, and a result of "0" makes the posting readers drop that line without a message.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Settings for the run: folder, client number, fiscal-year dates, multipliers, period range
    ''' and flags. It starts as a fresh Faktoren and is replaced by FaktorenImportieren, so every
    ''' reader sees the values last imported.
    ''' </summary>
    Dim faktoren As New Faktoren
    ' Stammdaten
    Public ListeStammDebitoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Supplier master records, filled by KreditorenEinlesen and re-sorted by account after each
    ''' supplier file.
    ''' </summary>
    Public ListeStammKreditoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Ledger accounts are kept apart from their subaccounts; a subaccount only comes in when the
    ''' ledger line's account number held exactly one '.'.
    ''' </summary>
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    ''' <summary>
    ''' Postings from all three posting readers land in this one list in file and line order;
    ''' nothing in this class sorts it.
    ''' </summary>
    Public ListeBuchung As New List(Of Buchung)
    ''' <summary>
    ''' Customer balances dated at fiscal-year end; only lines whose debit or credit differs from
    ''' "0" get here.
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    Private ListeOffenePosten As New List(Of OffenerPosten)

    ''' <summary>
    ''' Nothing to set up: all lists and helpers are created by their field initialisers.
    ''' </summary>
    Sub New()


    End Sub

    ''' <summary>
    ''' Takes only the first entry of the list; an empty list makes Item(0) throw
    ''' ArgumentOutOfRangeException, and any later entries are ignored. Must run before
    ''' OrdnerAuslesen, because the folder path, flags and client data all come from this object.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))

        faktoren = ListeFaktoren.Item(0)

    End Sub

    ''' <summary>
    ''' Rebuilds all result lists from the .txt files under faktoren.Path_Import. Data from several
    ''' files of one kind is appended, so a_debitor.txt and b_debitor.txt end up in one customer
    ''' list, which is sorted again after the second file.
    ''' </summary>
    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)

        Dim ConFileinfo As FileInfo

        Dim ListeStringSachkonten As New List(Of String)
        Dim ListeStringDebitoren As New List(Of String)
        Dim ListeStringKreditoren As New List(Of String)
        Dim ListeStringBuchungenSach As New List(Of String)
        Dim ListeStringBuchungenDeb As New List(Of String)
        Dim ListeStringBuchungenKred As New List(Of String)

        Dim filePathSachkonten As String
        Dim filePathDebitoren As String
        Dim filePathKreditoren As String
        Dim filePathBuchungenSach As String
        Dim filePathBuchungenDebitoren As String
        Dim filePathBuchungenKreditoren As String

        ' Clear aller Listen

        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        ' Subfolders are searched too. Each found path is handled on its own, so a file's records
        ' are complete in the lists before the next file is opened.
        For Each foundFiles As String In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
            ConFileinfo = New FileInfo(foundFiles)

            ' Select Case True runs only the first case whose test holds, so the order of the
            ' cases decides which reader gets a name that matches more than one test.
            Select Case True
                ' Matching is on the lowercased name, so "KUNDEN_Debitor.TXT" counts as a customer
                ' file. "debitorenposten.txt" does not contain "debitor.txt", because "enposten"
                ' follows "debitor", so posting files are not caught by this earlier case.
                Case ConFileinfo.Name.ToLower.Contains("debitor.txt")
                    ' Each master kind is read only when its own flag is set; all three posting
                    ' kinds share Chk_Buchungen.
                    If faktoren.Chk_Debitoren = True Then
                        statusBar.SetTsLabel1("Debitoren")
                        ' Processes pending window messages so the new status text is drawn before
                        ' the read blocks.
                        Application.DoEvents()
                        ' FileInfo.ToString returns the path it was created with, here the full
                        ' path from GetFiles.
                        filePathDebitoren = ConFileinfo.ToString
                        Try
                            ' The whole file is read at once as UTF-8, and the reader gets one
                            ' string per line.
                            ListeStringDebitoren = System.IO.File.ReadAllLines(filePathDebitoren, System.Text.Encoding.UTF8).ToList
                            DebitorenEinlesen(ListeDebitoren:=ListeStringDebitoren)
                        Catch ex As Exception
                            ' Reached by any exception from ReadAllLines or from the reader. After
                            ' the hint the loop moves on to the next file, and lines the reader
                            ' had already added stay in the lists.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                ' "kreditorenposten.txt" likewise does not contain "kreditor.txt", so supplier
                ' postings fall through to their own case below.
                Case ConFileinfo.Name.ToLower.Contains("kreditor.txt")
                    If faktoren.Chk_Kreditoren = True Then
                        statusBar.SetTsLabel1("Kreditoren")
                        Application.DoEvents()
                        filePathKreditoren = ConFileinfo.ToString
                        Try
                            ListeStringKreditoren = System.IO.File.ReadAllLines(filePathKreditoren, System.Text.Encoding.UTF8).ToList
                            KreditorenEinlesen(ListeKreditoren:=ListeStringKreditoren)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End Try
                    End If

                ' Checked before the posting cases, so a name holding "sachkonto.txt" goes to the
                ' ledger-account reader even if it also contains "sachposten".
                Case ConFileinfo.Name.ToLower.Contains("sachkonto.txt")
                    If faktoren.Chk_Sachkonten = True Then
                        statusBar.SetTsLabel1("Sachkonten")
                        Application.DoEvents()
                        filePathSachkonten = ConFileinfo.ToString
                        Try
                            ListeStringSachkonten = System.IO.File.ReadAllLines(filePathSachkonten, System.Text.Encoding.UTF8).ToList
                            SachkontenEinlesen(ListeSachkonten:=ListeStringSachkonten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                ' Customer, supplier and ledger postings are all gated by Chk_Buchungen and all
                ' append to the one ListeBuchung.
                Case ConFileinfo.Name.ToLower.Contains("debitorenposten.txt")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen Debitor")
                        Application.DoEvents()
                        filePathBuchungenDebitoren = ConFileinfo.ToString
                        Try
                            ListeStringBuchungenDeb = System.IO.File.ReadAllLines(filePathBuchungenDebitoren, System.Text.Encoding.UTF8).ToList
                            BuchungenDebitorenEinlesen(ListeBuchungenDebitoren:=ListeStringBuchungenDeb)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case ConFileinfo.Name.ToLower.Contains("kreditorenposten.txt")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen Kreditor")
                        Application.DoEvents()
                        filePathBuchungenKreditoren = ConFileinfo.ToString
                        Try
                            ListeStringBuchungenKred = System.IO.File.ReadAllLines(filePathBuchungenKreditoren, System.Text.Encoding.UTF8).ToList
                            BuchungenKreditorenEinlesen(ListeBuchungenKreditoren:=ListeStringBuchungenKred)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End Try
                    End If


                ' Unlike the other tests this one has no ".txt" suffix, so any .txt file whose
                ' name merely contains "sachposten", such as "sachposten_export.txt", is read as
                ' ledger postings.
                Case ConFileinfo.Name.ToLower.Contains("sachposten")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen Sachkonten")
                        Application.DoEvents()
                        filePathBuchungenSach = ConFileinfo.ToString
                        Try
                            ListeStringBuchungenSach = System.IO.File.ReadAllLines(filePathBuchungenSach, System.Text.Encoding.UTF8).ToList
                            BuchungenSachkontenEinlesen(ListeBuchungenSach:=ListeStringBuchungenSach)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End Try
                    End If


                ' Names matching none of the tests are passed over without a message.
                Case Else

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Turns each line of a customer file into one Personenkonto and, when it carries movement, one
    ''' Saldo. No line is skipped as a header. A line needs at least 14 fields, since columns 12 and
    ''' 13 hold the debit and credit sums; a shorter line throws IndexOutOfRangeException and is
    ''' reported in the dialog.
    ''' </summary>
    Private Sub DebitorenEinlesen(ListeDebitoren As List(Of String))

        Dim stringRead As System.IO.StringReader
        Dim csvParser As FileIO.TextFieldParser
        Dim fields As String()

        Dim stammDebitor As New Personenkonto
        Dim saldoDebitor As New Saldo
        Dim kontoZeichnung As String

        For iZeileDebitoren As Integer = 0 To ListeDebitoren.Count - 1

            kontoZeichnung = ""

            ' A new Personenkonto and Saldo are made for every line so each list entry is its own
            ' object; reusing one instance would leave every entry showing the last line's values.
            If stammDebitor IsNot Nothing Then stammDebitor = Nothing
            stammDebitor = New Personenkonto
            If saldoDebitor IsNot Nothing Then saldoDebitor = Nothing
            saldoDebitor = New Saldo
            ' Textfield mit ";" Trennzeichen und " Zeichen verarbeiten

            Try
                ' The first pass honours double-quoted fields, so a;"b;c";d gives the three fields
                ' a, b;c and d. If ReadFields throws, as it does with MalformedLineException on a
                ' stray quote, the Catch parses the same line again with quote handling off.
                ' Quotes then stay in the text, which is why Chr(34) is removed from the account
                ' later.
                stringRead = New System.IO.StringReader(ListeDebitoren.Item(iZeileDebitoren))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = True
                fields = csvParser.ReadFields
                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            Catch ex As Exception
                ' An exception in this second pass is not caught in this method. It ends the
                ' reader and reaches the Catch in OrdnerAuslesen, keeping the lines read so far
                ' and skipping the sorting below.
                stringRead = New System.IO.StringReader(ListeDebitoren.Item(iZeileDebitoren))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = False
                fields = csvParser.ReadFields
                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            End Try


            Try

                ' The master record is dated at the fiscal-year start, while the balance below is
                ' dated at the fiscal-year end.
                stammDebitor.SATZART = "K"
                stammDebitor.MANDANT = faktoren.Mandant_Nummer_Neu
                stammDebitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' Strips quotes the fallback parse may have left, so "10001" in quotes becomes
                ' 10001 before conversion.
                kontoZeichnung = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                ' The converted number is then handed to KontoNummernErweitern with
                ' Multiplikator_Personenkonten. The balance copies KONTO only after that call, so
                ' both records carry the same final account.
                stammDebitor.KONTO = krUmleitungImport.KonverterKonto(kontoZeichnung, faktoren.KrWechselAktiv)

                ' Personen/Kreditorenkonten erweitern auf :..... oder Faktor 100 oder kein

                stammDebitor.KontoNummernErweitern(faktoren.KrWechselAktiv, stammDebitor.KONTO, faktoren.Multiplikator_Personenkonten)

                ' Customer column layout: 1 name, 2 short name, 3 second name, 4 street, 6 town, 7
                ' country, 10 VAT id, 11 postcode. Columns 5, 8 and 9 are not read.
                stammDebitor.BEZEICHNUNG = fields(1)
                stammDebitor.KURZBEZ = fields(2)
                stammDebitor.BEZEICHNUNG2 = fields(3)
                stammDebitor.STRASSE = fields(4)
                stammDebitor.ORT = fields(6)
                stammDebitor.LAND = fields(7)
                stammDebitor.USTID = fields(10)
                stammDebitor.PLZ = fields(11)

                saldoDebitor.MANDANT = faktoren.Mandant_Nummer_Neu
                saldoDebitor.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                saldoDebitor.KONTO = stammDebitor.KONTO
                ' The balance is labelled with the short name, not the full name.
                saldoDebitor.BEZEICHNUNG = stammDebitor.KURZBEZ
                saldoDebitor.BuKr = "0"
                saldoDebitor.JvkzSoll = fields(12)
                saldoDebitor.JvkZHaben = fields(13)
                ' Movement is debit minus credit once both are taken as numbers, rounded to two
                ' places; 1200.456 and 200.1 give 1000.36. A non-numeric column throws here,
                ' before the master record is added, so the whole line is dropped.
                saldoDebitor.JahrBewegung = Math.Round(saldoDebitor.JvkzSoll - saldoDebitor.JvkZHaben, 2)

                ' The master record is added whether or not its balance is kept below.
                ListeStammDebitoren.Add(stammDebitor)

                ' Both sides are compared with "0" using And, so both comparisons always run. A
                ' balance is kept when either side differs; debit 0 with credit 50 is kept.
                If saldoDebitor.JvkzSoll = "0" And saldoDebitor.JvkZHaben = "0" Then
                Else
                    ListeSaldenDebitoren.Add(saldoDebitor)
                End If

            Catch ex As Exception

                ' OK carries on with the next line. Cancel leaves the method, which also skips the
                ' sorting below. When fields is Nothing (a blank line makes ReadFields return
                ' Nothing) or empty, the message names no account.
                Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields IsNot Nothing AndAlso fields.Length > 0, fields(0), "") & Chr(13) & Chr(10) & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If msgResult = DialogResult.OK Then
                ElseIf msgResult = DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try

        Next

        ' Debitoren sortieren

        Try
            ' Each KONTO goes through Convert.ToInt64. If any account is not a whole number in
            ' Int64 range, such as "1000A", the exception is swallowed and the list keeps file
            ' order.
            ListeStammDebitoren = ListeStammDebitoren.OrderBy(Function(StammDebitoren)
                                                                  Return Convert.ToInt64(StammDebitoren.KONTO)
                                                              End Function).ToList
        Catch ex As Exception

        End Try

        ' Salden Debitoren sortieren

        Try
            ' Balances are sorted on their own, so one list can end up sorted while the other
            ' keeps file order.
            ListeSaldenDebitoren = ListeSaldenDebitoren.OrderBy(Function(SaldoDebitoren)
                                                                    Return Convert.ToInt64(SaldoDebitoren.KONTO)
                                                                End Function).ToList
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Supplier counterpart of the customer reader, with the columns after 0 shifted left by one.
    ''' Name and short name both come from column 1, and a line needs at least 13 fields, with debit
    ''' in 11 and credit in 12.
    ''' </summary>
    Private Sub KreditorenEinlesen(ListeKreditoren As List(Of String))

        Dim stringRead As System.IO.StringReader
        Dim csvParser As FileIO.TextFieldParser
        Dim fields As String()

        Dim stammKreditor As New Personenkonto
        Dim saldoKreditor As New Saldo
        Dim kontoZeichnung As String

        For iZeileKreditoren As Integer = 0 To ListeKreditoren.Count - 1

            kontoZeichnung = ""

            If stammKreditor IsNot Nothing Then stammKreditor = Nothing
            stammKreditor = New Personenkonto
            If saldoKreditor IsNot Nothing Then saldoKreditor = Nothing
            saldoKreditor = New Saldo
            ' Textfield mit ";" Trennzeichen und " Zeichen verarbeiten

            Try
                stringRead = New System.IO.StringReader(ListeKreditoren.Item(iZeileKreditoren))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = True
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            Catch ex As Exception
                stringRead = New System.IO.StringReader(ListeKreditoren.Item(iZeileKreditoren))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = False
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            End Try


            Try

                stammKreditor.SATZART = "K"
                stammKreditor.MANDANT = faktoren.Mandant_Nummer_Neu
                stammKreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                kontoZeichnung = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                stammKreditor.KONTO = krUmleitungImport.KonverterKonto(kontoZeichnung, faktoren.KrWechselAktiv)

                ' Personen/Kreditorenkonten erweitern auf :..... oder Faktor 100 oder kein

                stammKreditor.KontoNummernErweitern(faktoren.KrWechselAktiv, stammKreditor.KONTO, faktoren.Multiplikator_Personenkonten)

                ' Supplier column layout: 1 name and short name, 2 second name, 3 street, 5 town,
                ' 6 country, 9 VAT id, 10 postcode.
                stammKreditor.BEZEICHNUNG = fields(1)
                stammKreditor.KURZBEZ = fields(1)
                stammKreditor.BEZEICHNUNG2 = fields(2)
                stammKreditor.STRASSE = fields(3)
                stammKreditor.ORT = fields(5)
                stammKreditor.LAND = fields(6)
                stammKreditor.USTID = fields(9)
                stammKreditor.PLZ = fields(10)

                saldoKreditor.MANDANT = faktoren.Mandant_Nummer_Neu
                saldoKreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                saldoKreditor.KONTO = stammKreditor.KONTO
                saldoKreditor.BEZEICHNUNG = stammKreditor.KURZBEZ
                saldoKreditor.BuKr = "0"
                saldoKreditor.JvkzSoll = fields(11)
                saldoKreditor.JvkZHaben = fields(12)
                ' Debit from column 11 minus credit from column 12, rounded to two places; 80 and
                ' 120.5 give -40.5.
                saldoKreditor.JahrBewegung = Math.Round(saldoKreditor.JvkzSoll - saldoKreditor.JvkZHaben, 2)

                ListeStammKreditoren.Add(stammKreditor)

                ' As for customers, the master record is always kept, and the balance only when
                ' debit or credit differs from "0".
                If saldoKreditor.JvkzSoll = "0" And saldoKreditor.JvkZHaben = "0" Then
                Else
                    ListeSaldenKreditoren.Add(saldoKreditor)
                End If

            Catch ex As Exception

                Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields IsNot Nothing AndAlso fields.Length > 0, fields(0), "") & Chr(13) & Chr(10) & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If msgResult = DialogResult.OK Then
                ElseIf msgResult = DialogResult.Cancel Then
                    ' Cancel leaves before the sorting, so both supplier lists keep file order.
                    Exit Sub
                End If

            End Try

        Next

        ' Kreditoren sortieren

        Try
            ' A non-numeric account leaves the list in file order, and no message is shown.
            ListeStammKreditoren = ListeStammKreditoren.OrderBy(Function(StammKreditoren)
                                                                    Return Convert.ToInt64(StammKreditoren.KONTO)
                                                                End Function).ToList
        Catch ex As Exception

        End Try

        ' Salden Kreditoren sortieren

        Try
            ListeSaldenKreditoren = ListeSaldenKreditoren.OrderBy(Function(SaldoKreditoren)
                                                                      Return Convert.ToInt64(SaldoKreditoren.KONTO)
                                                                  End Function).ToList
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads a ledger-account file into Sachkonto, Unterkonto and Saldo records. The loop starts at
    ''' index 1, so the first line is always skipped as a header. The field count picks one of three
    ''' layouts, 14, 10 or 7 columns, which differ in where the account type and the balance figures
    ''' sit.
    ''' </summary>
    Private Sub SachkontenEinlesen(ListeSachkonten As List(Of String))

        Dim stringRead As System.IO.StringReader
        Dim csvParser As FileIO.TextFieldParser
        Dim fields As String()

        Dim stammSachkonto As New Sachkonto
        Dim stammUnterkonto As New Unterkonto
        Dim saldoSachkonto As New Saldo
        Dim kontoZeichnung As String

        For iZeileSachkonten As Integer = 1 To ListeSachkonten.Count - 1

            kontoZeichnung = ""

            ' All three objects are renewed per line; renewing the Unterkonto keeps a subaccount
            ' filled on an earlier line from being added again.
            If stammSachkonto IsNot Nothing Then stammSachkonto = Nothing
            stammSachkonto = New Sachkonto
            If saldoSachkonto IsNot Nothing Then saldoSachkonto = Nothing
            saldoSachkonto = New Saldo
            If stammUnterkonto IsNot Nothing Then stammUnterkonto = Nothing
            stammUnterkonto = New Unterkonto

            ' Textfield mit ";" Trennzeichen und " Zeichen verarbeiten

            Try
                stringRead = New System.IO.StringReader(ListeSachkonten.Item(iZeileSachkonten))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = True
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            Catch ex As Exception
                stringRead = New System.IO.StringReader(ListeSachkonten.Item(iZeileSachkonten))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = False
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            End Try

            ' Leere Konten filtern und Konten auf "*" sowie "Kontenklasse"

            Try
                ' Continue For inside Try skips the line without a dialog. A row is dropped when
                ' column 1 is empty or holds "*", "Kontenklasse" or "Summe", when column 2 holds
                ' "Total", "Ueberschrift" or "GuV", when column 3 holds "Ueberschrift", or when
                ' column 4 holds "Summe". Contains is case-sensitive, and a line with fewer than
                ' five fields throws here and goes to the dialog.
                If fields(1) = "" Then Continue For
                If fields(1).Contains("*") = True Then Continue For
                If fields(1).Contains("Kontenklasse") = True Then Continue For
                If fields(1).Contains("Summe") = True Then Continue For


                If fields(2).Contains("Total") = True Then Continue For
                If fields(2).Contains("Ueberschrift") = True Then Continue For
                If fields(2).Contains("GuV") = True Then Continue For

                If fields(3).Contains("Ueberschrift") = True Then Continue For

                If fields(4).Contains("Summe") = True Then Continue For

                ' These three values are set before the layout choice, so a row whose field count
                ' is none of 14, 10 or 7 falls through the Select and is still added with only
                ' these values set.
                stammSachkonto.SATZART = "K"
                stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                Select Case True
                    ' 14-column layout: account type from column 2; the balance gets its closing
                    ' balance from column 5 and its year movement from column 6.
                    Case fields.Length = 14
                        kontoZeichnung = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                        Try
                            ' Round-trips a numeric account through Double to normalise its text,
                            ' so "000471" becomes "471". Non-numeric text throws, and the Catch
                            ' leaves it unchanged. Both conversions follow the current culture's
                            ' number format.
                            kontoZeichnung = Convert.ToDouble(kontoZeichnung)
                        Catch ex As Exception
                            kontoZeichnung = kontoZeichnung
                        End Try
                        stammSachkonto.KONTO = krUmleitungImport.KonverterKonto(kontoZeichnung, faktoren.KrWechselAktiv)

                        ' Sachkonten erweitern auf :..... oder Faktor 100 oder kein

                        stammSachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, stammSachkonto.KONTO, faktoren.Multiplikator_Sachkonten)

                        stammSachkonto.KONTO = stammSachkonto.KONTO
                        stammSachkonto.BEZEICHNUNG = fields(1)
                        stammSachkonto.KURZBEZ = fields(1)
                        stammSachkonto.KONTENART = fields(2)

                        ' An account that holds exactly one '.' after conversion has a subaccount:
                        ' "1200.3" splits into "1200" and "3", the Sachkonto keeps "1200", and
                        ' UnterkontoSachkontoErmitteln gets the client, the fiscal-year start,
                        ' "3", the name and "1200". No dot, or more than one, leaves KONTO as it
                        ' is.
                        Dim tmpKonto As String() = Split(Expression:=stammSachkonto.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then

                            stammSachkonto.KONTO = tmpKonto(0)

                            stammUnterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu,
                                                                     faktoren.Wj_Beginn,
                                                                     tmpKonto(1),
                                                                     stammSachkonto.BEZEICHNUNG,
                                                                     tmpKonto(0))

                            ' The name has gone to UnterkontoSachkontoErmitteln and is cleared
                            ' here. The balance copies KURZBEZ afterwards, so its label is blank
                            ' for such accounts as well.
                            stammSachkonto.KURZBEZ = ""
                            stammSachkonto.BEZEICHNUNG = ""


                        End If

                        saldoSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                        saldoSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                        saldoSachkonto.KONTO = stammSachkonto.KONTO
                        saldoSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ
                        saldoSachkonto.BuKr = "0"
                        ' Both values come as text from the file, and they are the two values the
                        ' keep test below compares with "0".
                        saldoSachkonto.EndSaldo = fields(5)
                        saldoSachkonto.JahrBewegung = fields(6)


                    ' 10-column layout: account type from column 4. The balance gets year movement
                    ' from column 6, debit from 7 and credit from 8 but no EndSaldo, so the keep
                    ' test below sees EndSaldo as the new Saldo holds it.
                    Case fields.Length = 10
                        kontoZeichnung = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                        Try
                            kontoZeichnung = Convert.ToDouble(kontoZeichnung)
                        Catch ex As Exception
                            kontoZeichnung = kontoZeichnung
                        End Try
                        stammSachkonto.KONTO = krUmleitungImport.KonverterKonto(kontoZeichnung, faktoren.KrWechselAktiv)

                        ' Sachkonten erweitern auf :..... oder Faktor 100 oder kein

                        stammSachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, stammSachkonto.KONTO, faktoren.Multiplikator_Sachkonten)

                        stammSachkonto.KONTO = stammSachkonto.KONTO
                        stammSachkonto.BEZEICHNUNG = fields(1)
                        stammSachkonto.KURZBEZ = fields(1)
                        stammSachkonto.KONTENART = fields(4)
                        Dim tmpKonto As String() = Split(Expression:=stammSachkonto.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then

                            stammSachkonto.KONTO = tmpKonto(0)

                            stammUnterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu,
                                                                     faktoren.Wj_Beginn,
                                                                     tmpKonto(1),
                                                                     stammSachkonto.BEZEICHNUNG,
                                                                     tmpKonto(0))

                            stammSachkonto.KURZBEZ = ""
                            stammSachkonto.BEZEICHNUNG = ""


                        End If

                        saldoSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                        saldoSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                        saldoSachkonto.KONTO = stammSachkonto.KONTO
                        saldoSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ
                        saldoSachkonto.BuKr = "0"

                        saldoSachkonto.JahrBewegung = fields(6)
                        saldoSachkonto.JvkzSoll = fields(7)
                        saldoSachkonto.JvkZHaben = fields(8)

                    ' 7-column layout: account type from column 2, and only the year movement from
                    ' column 6 for the balance.
                    Case fields.Length = 7

                        kontoZeichnung = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                        Try
                            kontoZeichnung = Convert.ToDouble(kontoZeichnung)
                        Catch ex As Exception
                            kontoZeichnung = kontoZeichnung
                        End Try

                        stammSachkonto.KONTO = krUmleitungImport.KonverterKonto(kontoZeichnung, faktoren.KrWechselAktiv)

                        ' Sachkonten erweitern auf :..... oder Faktor 100 oder kein

                        stammSachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, stammSachkonto.KONTO, faktoren.Multiplikator_Sachkonten)

                        stammSachkonto.KONTO = stammSachkonto.KONTO
                        stammSachkonto.BEZEICHNUNG = fields(1)
                        stammSachkonto.KURZBEZ = fields(1)
                        stammSachkonto.KONTENART = fields(2)
                        Dim tmpKonto As String() = Split(Expression:=stammSachkonto.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then

                            stammSachkonto.KONTO = tmpKonto(0)

                            stammUnterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu,
                                                                     faktoren.Wj_Beginn,
                                                                     tmpKonto(1),
                                                                     stammSachkonto.BEZEICHNUNG,
                                                                     tmpKonto(0))

                            stammSachkonto.KURZBEZ = ""
                            stammSachkonto.BEZEICHNUNG = ""


                        End If

                        saldoSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                        saldoSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                        saldoSachkonto.KONTO = stammSachkonto.KONTO
                        saldoSachkonto.BuKr = "0"
                        saldoSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ
                        saldoSachkonto.JahrBewegung = fields(6)

                End Select

                ' Every row that passed the filters is added, including rows from unrecognised
                ' layouts.
                ListeStammSachkonten.Add(stammSachkonto)

                ' Only an Unterkonto whose SATZARTUKTO reads "UK" is added; rows without a
                ' two-part account leave the fresh object as constructed.
                If stammUnterkonto.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(stammUnterkonto)
                End If

                ' The balance is kept unless both EndSaldo and JahrBewegung equal "0"; EndSaldo 0
                ' with movement 15 is kept.
                If saldoSachkonto.EndSaldo = "0" And saldoSachkonto.JahrBewegung = "0" Then
                Else
                    ListeSaldenSachkonten.Add(saldoSachkonto)
                End If


            Catch ex As Exception

                Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields IsNot Nothing AndAlso fields.Length > 0, fields(0), "") & Chr(13) & Chr(10) & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If msgResult = DialogResult.OK Then
                ElseIf msgResult = DialogResult.Cancel Then
                    ' Cancel leaves before the sorting, so both ledger lists keep file order.
                    Exit Sub
                End If

            End Try

        Next

        ' Sachkonten sortieren

        Try
            ' A KONTO that Convert.ToInt64 cannot read, such as "1.2.3", which the split test left
            ' whole, aborts the sort and shows this information message. The list then keeps file
            ' order.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkontoItem)
                                                                    Return Convert.ToInt64(StammSachkontoItem.KONTO)
                                                                End Function).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try


        Try
            ' Balance sorting fails for the same cause but without a message.
            ListeSaldenSachkonten = ListeSaldenSachkonten.OrderBy(Function(SaldoSachkonten)
                                                                      Return Convert.ToInt64(SaldoSachkonten.KONTO)
                                                                  End Function).ToList
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads customer postings into Buchung records. Only 13-column lines are mapped: account 0,
    ''' posting date 1, document number 2, text 3, amount 5, net due date 6, contra account 8,
    ''' document date 12. A mapped posting is kept only when its fiscal month lies inside the
    ''' configured period.
    ''' </summary>
    Private Sub BuchungenDebitorenEinlesen(ListeBuchungenDebitoren As List(Of String))

        Dim stringRead As System.IO.StringReader
        Dim csvParser As FileIO.TextFieldParser
        Dim fields As String()

        Dim satzBuch As New Buchung

        For iZeileBuchungen As Integer = 0 To ListeBuchungenDebitoren.Count - 1

            ' A new Buchung per line, so each list entry is a distinct object.
            If satzBuch IsNot Nothing Then satzBuch = Nothing
            satzBuch = New Buchung

            ' Textfield mit ";" Trennzeichen und " Zeichen verarbeiten

            Try
                stringRead = New System.IO.StringReader(ListeBuchungenDebitoren.Item(iZeileBuchungen))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = True
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            Catch ex As Exception
                stringRead = New System.IO.StringReader(ListeBuchungenDebitoren.Item(iZeileBuchungen))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = False
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            End Try


            Try

                ' Posting records carry SATZART "B", and the master readers write "K".
                satzBuch.SATZART = "B"
                satzBuch.MANDANT = faktoren.Mandant_Nummer_Neu
                ' For a blank line fields is Nothing, so reading Length throws, and the outer
                ' Catch reports the line.
                Select Case True
                    Case fields.Length = 13
                        satzBuch.AltKonto = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                        Try
                            ' Normalises a numeric account text through Double, as the ledger
                            ' reader does; non-numeric text stays unchanged.
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        ' With skipping on, the result of SkipKontoCheck replaces AltKonto. The
                        ' check runs before KonverterKonto here, so KONTO is built from the
                        ' returned value.
                        If faktoren.SkipKonten_Buchungen = True Then
                            'Skippen von Buchungen bestimmter Konten
                            satzBuch.AltKonto = skipKontenImport.SkipKontoCheck(satzBuch.AltKonto)
                            If satzBuch.AltKonto = "0" Then
                                Continue For
                            End If


                        End If

                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)
                        satzBuch.BUCHUNGSDATUMTAG = fields(1)

                        ' The fiscal month comes from faktoren using the fiscal-year start.
                        ' Calendar month and year come from Date.Parse with the current culture,
                        ' and an unreadable date throws and is reported by the outer Catch.
                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year
                        satzBuch.BELEGNR = fields(2)
                        ' Quotes are removed, trailing spaces trimmed, and the text wrapped in one
                        ' pair of quotes: Rent "May" followed by spaces becomes "Rent May".
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(3), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.BETRAG = fields(5)
                        ' The sign decides the side: 250 goes to BetragSoll, -250 goes to
                        ' BetragHaben and stays negative, and 0 sets neither.
                        Select Case satzBuch.BETRAG
                            Case Is > 0
                                satzBuch.BetragSoll = satzBuch.BETRAG
                            Case Is < 0
                                satzBuch.BetragHaben = satzBuch.BETRAG
                        End Select

                        satzBuch.NETTODATUM = fields(6)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(8), Find:=Chr(34), Replacement:="")
                        ' The raw contra account is kept in BU_FREIESFELD1 as well as in
                        ' AltGegenkonto.
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto

                        satzBuch.BELEGDATUM = fields(12)

                    Case Else
                        ' OK does not skip the line: execution carries on below the Select with a
                        ' Buchung where only SATZART and MANDANT were set. Cancel ends the loop,
                        ' and postings already added stay in ListeBuchung.
                        Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & Chr(13) & Chr(10) & "Datensatzlänge: " & fields.Length.ToString, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If msgResult = DialogResult.OK Then
                        ElseIf msgResult = DialogResult.Cancel Then
                            Exit For
                        End If
                End Select

                ' KontoTyp and KontenblattGegenkonto run for every line that gets this far, before
                ' the period test, with the account ranges and multipliers from faktoren.
                satzBuch.KontoTyp(satzBuch.AltKonto,
                                  faktoren.Multiplikator_Personenkonten,
                                  faktoren.Neu_Skr_Von_Debitoren,
                                  faktoren.Neu_Skr_Bis_Debitoren,
                                  faktoren.Neu_Skr_Von_Kreditoren,
                                  faktoren.Neu_Skr_Bis_Kreditoren,
                                  faktoren.KrWechselAktiv,
                                  faktoren.Multiplikator_Sachkonten)

                satzBuch.KontenblattGegenkonto(satzBuch.AltGegenkonto, satzBuch.BETRAG, faktoren)

                ' Prüfen auf Perioden-Buchung

                Select Case True
                    ' A posting is kept only when PeriodeVon <= fiscal month <= PeriodeBis; with 1
                    ' to 3, a posting in fiscal month 4 is dropped without a message.
                    ' Convert.ToInt32 throws on a month that is not a whole number, which sends
                    ' the line to the Catch.
                    Case Convert.ToInt32(satzBuch.WjMonat) * 1 >= faktoren.PeriodeVon And
                         Convert.ToInt32(satzBuch.WjMonat) * 1 <= faktoren.PeriodeBis
                        ListeBuchung.Add(satzBuch)
                    Case Else
                End Select

            Catch ex As Exception

                Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields IsNot Nothing AndAlso fields.Length > 0, fields(0), "") & Chr(13) & Chr(10) & ex.Message, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If msgResult = DialogResult.OK Then
                ElseIf msgResult = DialogResult.Cancel Then
                    ' Cancel ends this file's loop; OK goes on with the next line.
                    Exit For
                End If

            End Try

        Next


    End Sub

    ''' <summary>
    ''' Reads supplier postings in one of two layouts. With 14 columns: amount 6, net due date 7,
    ''' contra account 9, document date 13. With 15 columns: amount 5, net due date 6, contra 8,
    ''' document date 12. Account, date, document number and text sit in columns 0 to 3 in both.
    ''' </summary>
    Private Sub BuchungenKreditorenEinlesen(ListeBuchungenKreditoren As List(Of String))

        Dim stringRead As System.IO.StringReader
        Dim csvParser As FileIO.TextFieldParser
        Dim fields As String()

        Dim satzBuch As New Buchung

        For iZeileBuchungen As Integer = 0 To ListeBuchungenKreditoren.Count - 1

            If satzBuch IsNot Nothing Then satzBuch = Nothing
            satzBuch = New Buchung

            ' Textfield mit ";" Trennzeichen und " Zeichen verarbeiten

            Try
                stringRead = New System.IO.StringReader(ListeBuchungenKreditoren.Item(iZeileBuchungen))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = True
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            Catch ex As Exception
                stringRead = New System.IO.StringReader(ListeBuchungenKreditoren.Item(iZeileBuchungen))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = False
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            End Try

            Try


                satzBuch.MANDANT = faktoren.Mandant_Nummer_Neu

                Select Case True
                    Case fields.Length = 14

                        satzBuch.AltKonto = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                        Try
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        ' Here KONTO is converted before the skip check, so KONTO keeps the value
                        ' from before SkipKontoCheck while AltKonto takes the returned one.
                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            'Skippen von Buchungen bestimmter Konten
                            satzBuch.AltKonto = skipKontenImport.SkipKontoCheck(satzBuch.AltKonto)
                            If satzBuch.AltKonto = "0" Then
                                Continue For
                            End If


                        End If

                        satzBuch.BUCHUNGSDATUMTAG = fields(1)

                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year
                        satzBuch.BELEGNR = fields(2)
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(3), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.BETRAG = fields(6)
                        ' The sign rule matches the customer reader: positive goes to BetragSoll,
                        ' negative to BetragHaben, and zero to neither.
                        Select Case satzBuch.BETRAG
                            Case Is > 0
                                satzBuch.BetragSoll = satzBuch.BETRAG
                            Case Is < 0
                                satzBuch.BetragHaben = satzBuch.BETRAG
                        End Select

                        satzBuch.NETTODATUM = fields(7)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(9), Find:=Chr(34), Replacement:="")
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto
                        satzBuch.BELEGDATUM = fields(13)

                    Case fields.Length = 15
                        satzBuch.AltKonto = Replace(Expression:=fields(0), Find:=Chr(34), Replacement:="")
                        Try
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            'Skippen von Buchungen bestimmter Konten
                            satzBuch.AltKonto = skipKontenImport.SkipKontoCheck(satzBuch.AltKonto)
                            If satzBuch.AltKonto = "0" Then
                                Continue For
                            End If


                        End If

                        satzBuch.BUCHUNGSDATUMTAG = fields(1)
                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year
                        satzBuch.BELEGNR = fields(2)
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(3), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.BETRAG = fields(5)
                        Select Case satzBuch.BETRAG
                            Case Is > 0
                                satzBuch.BetragSoll = satzBuch.BETRAG
                            Case Is < 0
                                satzBuch.BetragHaben = satzBuch.BETRAG
                        End Select

                        satzBuch.NETTODATUM = fields(6)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(8), Find:=Chr(34), Replacement:="")
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto
                        satzBuch.BELEGDATUM = fields(12)

                    Case Else

                        ' OK carries on with a Buchung where only MANDANT was set; Cancel ends the
                        ' loop.
                        Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & Chr(13) & Chr(10) & "Datensatzlänge: " & fields.Length.ToString, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If msgResult = DialogResult.OK Then
                        ElseIf msgResult = DialogResult.Cancel Then
                            Exit For
                        End If

                End Select

                satzBuch.KontoTyp(satzBuch.AltKonto,
                                  faktoren.Multiplikator_Personenkonten,
                                  faktoren.Neu_Skr_Von_Debitoren,
                                  faktoren.Neu_Skr_Bis_Debitoren,
                                  faktoren.Neu_Skr_Von_Kreditoren,
                                  faktoren.Neu_Skr_Bis_Kreditoren,
                                  faktoren.KrWechselAktiv,
                                  faktoren.Multiplikator_Sachkonten)

                satzBuch.KontenblattGegenkonto(satzBuch.AltGegenkonto, satzBuch.BETRAG, faktoren)

                ' Prüfen auf Perioden-Buchung

                Select Case True
                    ' The period window is the same as in the other posting readers: fiscal month
                    ' from PeriodeVon to PeriodeBis inclusive.
                    Case Convert.ToInt32(satzBuch.WjMonat) * 1 >= faktoren.PeriodeVon And
                         Convert.ToInt32(satzBuch.WjMonat) * 1 <= faktoren.PeriodeBis
                        ListeBuchung.Add(satzBuch)
                    Case Else
                End Select

            Catch ex As Exception

                Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields IsNot Nothing AndAlso fields.Length > 0, fields(0), "") & Chr(13) & Chr(10) & ex.Message, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If msgResult = DialogResult.OK Then
                ElseIf msgResult = DialogResult.Cancel Then
                    Exit For
                End If

            End Try

        Next

    End Sub


    ''' <summary>
    ''' Reads ledger postings in four layouts chosen by field count: 20, 19, 17 or 16. Unlike the
    ''' other posting readers, debit and credit come straight from their own columns instead of from
    ''' the sign of the amount, and a posting number from column 0 is kept. Accounts with one '.'
    ''' are resolved into an account and a subaccount through the Unterkonto helper.
    ''' </summary>
    Private Sub BuchungenSachkontenEinlesen(ListeBuchungenSach As List(Of String))

        Dim stringRead As System.IO.StringReader
        Dim csvParser As FileIO.TextFieldParser
        Dim fields As String()

        Dim satzBuch As New Buchung

        ' A helper used only to resolve dotted accounts; it is renewed on every line.
        Dim stammUnterkonto As New Unterkonto

        For iZeileBuchungen As Integer = 0 To ListeBuchungenSach.Count - 1

            If satzBuch IsNot Nothing Then satzBuch = Nothing
            satzBuch = New Buchung

            If stammUnterkonto IsNot Nothing Then stammUnterkonto = Nothing
            stammUnterkonto = New Unterkonto

            ' Textfield mit ";" Trennzeichen und " Zeichen verarbeiten

            Try
                stringRead = New System.IO.StringReader(ListeBuchungenSach.Item(iZeileBuchungen))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = True
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            Catch ex As Exception
                stringRead = New System.IO.StringReader(ListeBuchungenSach.Item(iZeileBuchungen))
                csvParser = New FileIO.TextFieldParser(stringRead)
                csvParser.Delimiters = New String() {";"}
                csvParser.TextFieldType = FileIO.FieldType.Delimited
                csvParser.HasFieldsEnclosedInQuotes = False
                fields = csvParser.ReadFields

                csvParser.Dispose()
                csvParser = Nothing
                stringRead.Dispose()
                stringRead = Nothing
            End Try

            Try

                satzBuch.SATZART = "B"
                satzBuch.MANDANT = faktoren.Mandant_Nummer_Neu

                Select Case True
                    ' 20-column layout: posting number 0, account 1, date 2, document number 3,
                    ' text 4, contra 6, amount 7, debit 13, credit 14, document date 15, origin
                    ' code 16.
                    Case fields.Length = 20

                        satzBuch.Buchungssatznummer = fields(0)

                        satzBuch.AltKonto = Replace(Expression:=fields(1), Find:=Chr(34), Replacement:="")
                        Try
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)

                        ' An account holding exactly one '.' is split, so "1200.3" gives "1200"
                        ' and "3". After UnterkontoBuchungErmitteln the posting takes both
                        ' UKONTO_KONTO and KONTO from the helper rather than from the split parts.
                        Dim tmpKonto As String() = Split(Expression:=satzBuch.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then
                            stammUnterkonto.UnterkontoBuchungErmitteln(tmpKonto(0),
                                                                       tmpKonto(1))

                            satzBuch.UKONTO_KONTO = stammUnterkonto.UKTO_KONTONR
                            satzBuch.KONTO = stammUnterkonto.KONTO

                        End If

                        satzBuch.BUCHUNGSDATUMTAG = fields(2)

                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year
                        satzBuch.BELEGNR = fields(3)
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(4), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(6), Find:=Chr(34), Replacement:="")
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto
                        satzBuch.BETRAG = fields(7)
                        satzBuch.BetragSoll = fields(13)
                        satzBuch.BetragHaben = fields(14)
                        satzBuch.BELEGDATUM = fields(15)
                        satzBuch.Herkunftskz = fields(16)

                    ' 19-column layout: like the 20-column one, but from the contra account on
                    ' everything sits one column earlier: contra 5, amount 6, debit 12, credit 13,
                    ' document date 14, origin 15.
                    Case fields.Length = 19

                        satzBuch.Buchungssatznummer = fields(0)

                        satzBuch.AltKonto = Replace(Expression:=fields(1), Find:=Chr(34), Replacement:="")
                        Try
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)

                        Dim tmpKonto As String() = Split(Expression:=satzBuch.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then
                            stammUnterkonto.UnterkontoBuchungErmitteln(tmpKonto(0),
                                                                       tmpKonto(1))

                            satzBuch.UKONTO_KONTO = stammUnterkonto.UKTO_KONTONR
                            satzBuch.KONTO = stammUnterkonto.KONTO

                        End If

                        satzBuch.BUCHUNGSDATUMTAG = fields(2)

                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year
                        satzBuch.BELEGNR = fields(3)
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(4), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(5), Find:=Chr(34), Replacement:="")
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto
                        satzBuch.BETRAG = fields(6)
                        satzBuch.BetragSoll = fields(12)
                        satzBuch.BetragHaben = fields(13)
                        satzBuch.BELEGDATUM = fields(14)
                        satzBuch.Herkunftskz = fields(15)

                    ' 17-column layout: account 3, date 1, document date 2, document number 5,
                    ' text 8, debit 9, credit 10, amount 11, contra 13, origin 16.
                    Case fields.Length = 17

                        satzBuch.Buchungssatznummer = fields(0)

                        satzBuch.AltKonto = Replace(Expression:=fields(3), Find:=Chr(34), Replacement:="")
                        Try
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)

                        Dim tmpKonto As String() = Split(Expression:=satzBuch.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then
                            stammUnterkonto.UnterkontoBuchungErmitteln(tmpKonto(0),
                                                                       tmpKonto(1))

                            satzBuch.UKONTO_KONTO = stammUnterkonto.UKTO_KONTONR
                            satzBuch.KONTO = stammUnterkonto.KONTO

                        End If

                        satzBuch.BUCHUNGSDATUMTAG = fields(1)

                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year

                        satzBuch.BELEGDATUM = fields(2)
                        satzBuch.BELEGNR = fields(5)
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(8), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(13), Find:=Chr(34), Replacement:="")
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto
                        satzBuch.BETRAG = fields(11)
                        satzBuch.BetragSoll = fields(9)
                        satzBuch.BetragHaben = fields(10)
                        satzBuch.Herkunftskz = fields(16)

                    ' 16-column layout: as the 17-column one, but text 7, debit 8, credit 9,
                    ' amount 10, contra 12, origin 15.
                    Case fields.Length = 16

                        satzBuch.Buchungssatznummer = fields(0)

                        satzBuch.AltKonto = Replace(Expression:=fields(3), Find:=Chr(34), Replacement:="")
                        Try
                            satzBuch.AltKonto = Convert.ToDouble(satzBuch.AltKonto)
                        Catch ex As Exception
                            satzBuch.AltKonto = satzBuch.AltKonto
                        End Try

                        satzBuch.KONTO = krUmleitungImport.KonverterKonto(satzBuch.AltKonto, faktoren.KrWechselAktiv)

                        Dim tmpKonto As String() = Split(Expression:=satzBuch.KONTO, Delimiter:=".")
                        If tmpKonto.Length = 2 Then
                            stammUnterkonto.UnterkontoBuchungErmitteln(tmpKonto(0),
                                                                       tmpKonto(1))

                            satzBuch.UKONTO_KONTO = stammUnterkonto.UKTO_KONTONR
                            satzBuch.KONTO = stammUnterkonto.KONTO

                        End If

                        satzBuch.BUCHUNGSDATUMTAG = fields(1)
                        satzBuch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn,
                                                                                 satzBuch.BUCHUNGSDATUMTAG)
                        satzBuch.KaldenderJahrMonat = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Month
                        satzBuch.KaldenderJahrJahr = Date.Parse(satzBuch.BUCHUNGSDATUMTAG).Year

                        satzBuch.BELEGDATUM = fields(2)
                        satzBuch.BELEGNR = fields(5)
                        satzBuch.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(Expression:=fields(7), Find:=Chr(34), Replacement:="")) & Chr(34)
                        satzBuch.AltGegenkonto = Replace(Expression:=fields(12), Find:=Chr(34), Replacement:="")
                        satzBuch.BU_FREIESFELD1 = satzBuch.AltGegenkonto
                        satzBuch.BETRAG = fields(10)
                        satzBuch.BetragSoll = fields(8)
                        satzBuch.BetragHaben = fields(9)
                        satzBuch.Herkunftskz = fields(15)

                    Case Else

                        ' OK carries on with a record where only SATZART and MANDANT were set.
                        ' Cancel leaves the method, which has the same effect as ending the loop,
                        ' since nothing follows the loop.
                        Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & Chr(13) & Chr(10) & "Datensatzlänge: " & fields.Length.ToString, "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If msgResult = DialogResult.OK Then
                        ElseIf msgResult = DialogResult.Cancel Then
                            Exit Sub
                        End If

                End Select

                satzBuch.KontoTyp(satzBuch.AltKonto,
                                  faktoren.Multiplikator_Personenkonten,
                                  faktoren.Neu_Skr_Von_Debitoren,
                                  faktoren.Neu_Skr_Bis_Debitoren,
                                  faktoren.Neu_Skr_Von_Kreditoren,
                                  faktoren.Neu_Skr_Bis_Kreditoren,
                                  faktoren.KrWechselAktiv,
                                  faktoren.Multiplikator_Sachkonten)

                satzBuch.KontenblattGegenkonto(satzBuch.AltGegenkonto, satzBuch.BETRAG, faktoren)

                ' Here the skip check runs after KontoTyp and KontenblattGegenkonto, so both got
                ' AltKonto before SkipKontoCheck could change it; a result of "0" still drops the
                ' posting.
                If faktoren.SkipKonten_Buchungen = True Then
                    'Skippen von Buchungen bestimmter Konten
                    satzBuch.AltKonto = skipKontenImport.SkipKontoCheck(satzBuch.AltKonto)
                    If satzBuch.AltKonto = "0" Then
                        Continue For
                    End If


                End If

                Select Case True
                    Case Convert.ToInt32(satzBuch.WjMonat) * 1 >= faktoren.PeriodeVon And
                         Convert.ToInt32(satzBuch.WjMonat) * 1 <= faktoren.PeriodeBis
                        ListeBuchung.Add(satzBuch)
                    Case Else
                End Select


            Catch ex As Exception

                ' Names the posting number from column 0; Cancel ends the loop, and OK goes on
                ' with the next line.
                Dim msgResult As DialogResult = MessageBox.Show("Fehler bei Buchungssatznummer: " & If(fields IsNot Nothing AndAlso fields.Length > 0, fields(0), "") & Chr(13) & Chr(10) & ex.Message, "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If msgResult = DialogResult.OK Then
                ElseIf msgResult = DialogResult.Cancel Then
                    Exit For
                End If

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Picks an exporter by faktoren.ZalvoVo and hands it every collected list as it stands, so
    ''' call it after OrdnerAuslesen. The chart-of-accounts object and the asset, investment and
    ''' client lists are passed new and empty.
    ''' </summary>
    Public Sub DateienErstellen()

        Dim ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)

        ausgabe.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))

    End Sub

End Class
