' Reads semicolon CSV exports from an import folder into in-memory lists of general-ledger
' accounts, sub-accounts, debtor and creditor accounts and postings, then hands them to an export
' writer. Callers pass the settings to FaktorenImportieren, fill the lists with OrdnerAuslesen and
' write them with DateienErstellen; all three share the settings object and the public lists.
' OrdnerAuslesen clears the lists, scans the folder once per record kind, and gives each matching
' file's lines to one reader method. Each reader parses a line into fields, maps columns by fixed
' index, converts the account number through krUmleitungImport and appends one new object per
' line. Errors show in message boxes, per file in OrdnerAuslesen and per line in the readers.
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter

Public Class GsdImport

    ''' <summary>
    ''' Converts old account numbers to new ones; every reader passes its account number through
    ''' KonverterKonto together with the KrWechselAktiv setting.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only by the posting reader, and only when SkipKonten_Buchungen is set; a returned "0"
    ''' drops the line.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport

    ''' <summary>
    ''' Settings for the whole run, read by every reader. Until FaktorenImportieren runs it is a
    ''' fresh Faktoren, so OrdnerAuslesen then works from that object's default values.
    ''' </summary>
    Dim importFaktoren As New Faktoren

    ''' <summary>
    ''' The stock and posting lists are public so callers can read them after OrdnerAuslesen. Each
    ''' is cleared at the start of every OrdnerAuslesen call, so results never carry over between
    ''' runs.
    ''' </summary>
    Public ListeStammDebitoren As List(Of Personenkonto) = New List(Of Personenkonto)
    Public ListeStammKreditoren As List(Of Personenkonto) = New List(Of Personenkonto)
    Public ListeStammSachkonten As List(Of Sachkonto) = New List(Of Sachkonto)
    Public ListeStammUnterkonten As List(Of Unterkonto) = New List(Of Unterkonto)

    Public ListeBuchung As List(Of Buchung) = New List(Of Buchung)

    ''' <summary>
    ''' The three balance lists are only cleared in this class and never filled, so DateienErstellen
    ''' passes them on empty.
    ''' </summary>
    Public ListeSaldenDebitoren As List(Of Saldo) = New List(Of Saldo)
    Public ListeSaldenKreditoren As List(Of Saldo) = New List(Of Saldo)
    Public ListeSaldenSachkonten As List(Of Saldo) = New List(Of Saldo)

    ''' <summary>
    ''' Like the balance lists, only cleared here; it reaches the export empty.
    ''' </summary>
    Private ListeOffenePosten As List(Of OffenerPosten) = New List(Of OffenerPosten)

    ''' <summary>
    ''' Keeps only the first element of the list. An empty list throws ArgumentOutOfRangeException,
    ''' and any further elements are ignored.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))
        importFaktoren = ListeFaktoren(0)
    End Sub

    ''' <summary>
    ''' Must run after FaktorenImportieren. The four scans run in a fixed order: general-ledger
    ''' accounts, debtors, creditors, then postings. Several matching files of one kind all append
    ''' to the same list.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)
        ' Ok is never changed, so each "If Ok = ..." test below is true exactly when the name test
        ' is true.
        Dim Ok As Boolean = True
        Dim FileInfoImport As IO.FileInfo

        Dim ListeOriginalSachkonten As New List(Of String)
        Dim ListeOriginalDebitoren As New List(Of String)
        Dim ListeOriginalKreditoren As New List(Of String)
        Dim ListeOriginalBuchungen As New List(Of String)

        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()

        ListeBuchung.Clear()

        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()

        ListeOffenePosten.Clear()

        Dim StrOriginalSachkonten As String
        Dim StrOriginalDebitoren As String
        Dim StrOriginalKreditoren As String
        Dim StrOriginalBuchungen As String

        ' Only the value 1 reads anything. With 0, or any other value, the lists stay empty after
        ' the Clear calls above.
        Select Case importFaktoren.Aufbereitung_Buchungssatz
            Case 1
                '-----------Startet Sachkonen Abarbeitung-----------
                For Each FoundFile As String In FileIO.FileSystem.GetFiles(
                                importFaktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
                    ' The folder and all subfolders are searched for .csv files, and the kind is
                    ' chosen by a lowercase substring of the file name. A name holding two
                    ' keywords, such as both "sachkontenstamm" and "debitorenstamm", is read by
                    ' both scans.
                    FileInfoImport = New IO.FileInfo(FoundFile)
                    '------------------------------------------------------------------------------
                    'Sachkonten
                    '------------------------------------------------------------------------------
                    If Ok = FileInfoImport.Name.ToLower.Contains("sachkontenstamm") Then
                        ' A file is read only when its kind is switched on in the settings;
                        ' otherwise it is found but skipped.
                        If importFaktoren.Chk_Sachkonten = True Then
                            statusBar.SetTsLabel1("Sachkonten")
                            ' DoEvents lets the status label repaint before the UI thread is
                            ' blocked by reading and parsing the file.
                            Application.DoEvents()
                            ' FileInfo.ToString returns the path as it was given, here the full
                            ' path from GetFiles.
                            StrOriginalSachkonten = FileInfoImport.ToString
                            Try
                                ' Encoding.Default is the system ANSI code page on .NET Framework.
                                ' Any exception escaping the reader method lands in these Catches;
                                ' only an IOException is shown as a locked file, any other, such as a
                                ' line that fails both parse attempts or a failed sort, with its own
                                ' message. The rest of that file is then not read.
                                ListeOriginalSachkonten = IO.File.ReadAllLines(StrOriginalSachkonten, System.Text.Encoding.Default).ToList
                                SachkontenEinlesen(ListeOriginalSachkonten)
                            Catch ex As IO.IOException
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Catch ex As Exception
                                MessageBox.Show("Fehler beim Import: " & ex.Message, "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next

                '------------------------------------------------------------------------------
                '------------------------------------------------------------------------------
                'Debitoren
                '------------------------------------------------------------------------------
                '------------------------------------------------------------------------------
                For Each FoundFile As String In FileIO.FileSystem.GetFiles(
                                importFaktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
                    FileInfoImport = New IO.FileInfo(FoundFile)
                    If Ok = FileInfoImport.Name.ToLower.Contains("debitorenstamm") Then
                        If importFaktoren.Chk_Debitoren = True Then
                            statusBar.SetTsLabel1("Debitoren")
                            Application.DoEvents()
                            ' Read and handled the same way as the general-ledger file above, with
                            ' the Debitoren settings switch and reader.
                            StrOriginalDebitoren = FileInfoImport.ToString
                            Try
                                ListeOriginalDebitoren = IO.File.ReadAllLines(StrOriginalDebitoren, System.Text.Encoding.Default).ToList
                                DebitorenEinlesen(ListeOriginalDebitoren)
                            Catch ex As IO.IOException
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Catch ex As Exception
                                MessageBox.Show("Fehler beim Import: " & ex.Message, "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next

                '------------------------------------------------------------------------------
                '------------------------------------------------------------------------------
                'Kreditoren
                '------------------------------------------------------------------------------
                '------------------------------------------------------------------------------
                For Each FoundFile As String In FileIO.FileSystem.GetFiles(
                                importFaktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
                    FileInfoImport = New IO.FileInfo(FoundFile)
                    If Ok = FileInfoImport.Name.ToLower.Contains("kreditorenstamm") Then
                        If importFaktoren.Chk_Kreditoren = True Then
                            statusBar.SetTsLabel1("Kreditoren")
                            Application.DoEvents()
                            ' Same pattern as the two scans above, feeding KreditorenEinlesen.
                            StrOriginalKreditoren = FileInfoImport.ToString
                            Try
                                ListeOriginalKreditoren = IO.File.ReadAllLines(StrOriginalKreditoren, System.Text.Encoding.Default).ToList
                                KreditorenEinlesen(ListeOriginalKreditoren)
                            Catch ex As IO.IOException
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Catch ex As Exception
                                MessageBox.Show("Fehler beim Import: " & ex.Message, "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next

                '------------------------------------------------------------------------------
                '------------------------------------------------------------------------------
                'Buchungen
                '------------------------------------------------------------------------------
                '------------------------------------------------------------------------------
                For Each FoundFile As String In FileIO.FileSystem.GetFiles(
                                importFaktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "2*.csv")
                    ' Posting files are the .csv files whose names begin with "2". The search
                    ' pattern already narrows to them, and the StartsWith test applies the same
                    ' rule to the file name.
                    FileInfoImport = New IO.FileInfo(FoundFile)
                    '------------------------------------------------------------------------------
                    'Buchungen
                    '------------------------------------------------------------------------------
                    If Ok = FileInfoImport.Name.ToLower.StartsWith("2") Then
                        If importFaktoren.Chk_Buchungen = True Then
                            statusBar.SetTsLabel1("Buchungen")
                            Application.DoEvents()
                            StrOriginalBuchungen = FileInfoImport.ToString
                            Try
                                ListeOriginalBuchungen = IO.File.ReadAllLines(StrOriginalBuchungen, System.Text.Encoding.Default).ToList
                                BuchungenKonvertieren(ListeOriginalBuchungen)
                            Catch ex As IO.IOException
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Catch ex As Exception
                                MessageBox.Show("Fehler beim Import: " & ex.Message, "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next
            Case 0

        End Select

    End Sub

    ''' <summary>
    ''' Turns each line into a Sachkonto and, for numbers with a sub-account part, an Unterkonto,
    ''' then sorts the accounts numerically. Lines need at least two fields: number and name.
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeOriginalSachkonten As List(Of String))
        Dim StringReader As IO.StringReader
        Dim TextFieldParser As FileIO.TextFieldParser

        ' These start-up instances are replaced at the top of every loop pass.
        Dim StammSachkonto As New Sachkonto
        Dim UnterkontoSachkonto As New Unterkonto

        Dim Kontonummer As String

        For I = 0 To ListeOriginalSachkonten.Count - 1
            Kontonummer = ""

            If StammSachkonto IsNot Nothing Then
                StammSachkonto = Nothing
            End If

            ' A fresh object is needed on every line because the previous one may already be in
            ' ListeStammSachkonten; changing it again would change that list entry too.
            StammSachkonto = New Sachkonto

            If UnterkontoSachkonto IsNot Nothing Then
                UnterkontoSachkonto = Nothing
            End If

            UnterkontoSachkonto = New Unterkonto

            Dim Fields As String()
            ' First try reads quoted fields. If a line's quotes are malformed, ReadFields throws
            ' and the Catch reads the line again with quote handling off. Stray quotes then stay
            ' in the text, which is why every field below has Chr(34) removed. If the second
            ' attempt also throws, the exception leaves this method.
            Try
                StringReader = New IO.StringReader(ListeOriginalSachkonten(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = True
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            Catch ex As Exception
                StringReader = New IO.StringReader(ListeOriginalSachkonten(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = False
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            End Try
            ' ReadFields returns Nothing when there is no data to read, as for a blank line, so
            ' such lines are skipped.
            If Fields Is Nothing Then
                Continue For
            End If
            Try
                ' Each account gets record type "K", the fiscal-year start as its date, and the
                ' new client number from the settings.
                StammSachkonto.SATZART = "K"
                StammSachkonto.BUCHUNGSDATUMTAG = importFaktoren.Wj_Beginn
                StammSachkonto.MANDANT = importFaktoren.Mandant_Nummer_Neu
                Kontonummer = Replace(Fields(0), Chr(34), "")
                ' The raw number, without quotes, is converted first. KontoNummernErweitern then
                ' gets the converted number together with the general-ledger multiplier.
                StammSachkonto.KONTO = krUmleitungImport.KonverterKonto(Kontonummer, importFaktoren.KrWechselAktiv)
                StammSachkonto.KontoNummernErweitern(importFaktoren.KrWechselAktiv, StammSachkonto.KONTO, importFaktoren.Multiplikator_Sachkonten)
                StammSachkonto.KONTO = StammSachkonto.KONTO
                StammSachkonto.BEZEICHNUNG = Replace(Fields(1), Chr(34), "")
                StammSachkonto.KURZBEZ = Replace(Fields(1), Chr(34), "")

                Dim pos1() As String
                ' A converted number with exactly one dot is split. For example, "1200.5" gives
                ' main account "1200" and sub-account "5". The account name goes to the
                ' sub-account, and the main account's name fields are emptied. With two or more
                ' dots KONTO keeps its dots.
                pos1 = Split(StammSachkonto.KONTO, ".")
                If pos1.Length = 2 Then
                    StammSachkonto.KONTO = pos1(0)
                    UnterkontoSachkonto.UnterkontoSachkontoErmitteln(importFaktoren.Mandant_Nummer_Neu, importFaktoren.Wj_Beginn, pos1(1), StammSachkonto.BEZEICHNUNG, pos1(0))

                    StammSachkonto.KURZBEZ = ""
                    StammSachkonto.BEZEICHNUNG = ""
                End If

                ListeStammSachkonten.Add(StammSachkonto)

                ' Only a sub-account whose record type ends up as "UK" is kept; for lines without
                ' a dot the fresh Unterkonto is tested as it is.
                If UnterkontoSachkonto.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(UnterkontoSachkonto)
                End If

            Catch ex As Exception
                ' OK skips this line and goes on. Cancel leaves at once, so the accounts added so
                ' far stay in the list unsorted.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & Fields(0) & vbCrLf & ex.Message, "Hinweis Sachkontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then

                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next
        Try
            ' Sorts by the account number read as Int64. A KONTO that does not convert, such as
            ' one still holding dots, throws. The assignment is then skipped, the list keeps file
            ' order, and an information box is shown.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(Konto) Convert.ToInt64(Konto.KONTO)).ToList()
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.",
                            "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Maps each debtor line to a Personenkonto by fixed column positions. The highest index read
    ''' is 102, so a line with fewer than 103 fields throws IndexOutOfRangeException and goes to the
    ''' per-line dialog.
    ''' </summary>
    Private Sub DebitorenEinlesen(ByVal ListeOriginalDebitoren As List(Of String))
        Dim StringReader As IO.StringReader
        Dim TextFieldParser As FileIO.TextFieldParser

        Dim StammDebitoren As New Personenkonto

        Dim Kontonummer As String

        For I = 0 To ListeOriginalDebitoren.Count - 1
            Kontonummer = ""

            If StammDebitoren IsNot Nothing Then
                StammDebitoren = Nothing
            End If

            StammDebitoren = New Personenkonto

            Dim Fields As String()
            ' Same two-step parse as in SachkontenEinlesen: quoted first, then unquoted if the
            ' line's quotes are malformed.
            Try
                StringReader = New IO.StringReader(ListeOriginalDebitoren(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = True
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            Catch ex As Exception
                StringReader = New IO.StringReader(ListeOriginalDebitoren(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = False
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            End Try
            If Fields Is Nothing Then
                Continue For
            End If
            Try
                ' Identity fields are set as for general-ledger accounts, but
                ' KontoNummernErweitern gets the personal-account multiplier instead of the
                ' general-ledger one.
                StammDebitoren.SATZART = "K"
                StammDebitoren.BUCHUNGSDATUMTAG = importFaktoren.Wj_Beginn
                StammDebitoren.MANDANT = importFaktoren.Mandant_Nummer_Neu
                Kontonummer = Replace(Fields(0), Chr(34), "")
                StammDebitoren.KONTO = krUmleitungImport.KonverterKonto(Kontonummer, importFaktoren.KrWechselAktiv)
                StammDebitoren.KontoNummernErweitern(importFaktoren.KrWechselAktiv, StammDebitoren.KONTO, importFaktoren.Multiplikator_Personenkonten)
                StammDebitoren.KONTO = StammDebitoren.KONTO
                ' These column indexes belong to the debtor export and differ from the creditor
                ' ones. For example, the street is column 100 here and 92 for creditors, so the
                ' two mappings cannot be swapped.
                StammDebitoren.USTID = Replace(Fields(2), Chr(34), "")
                StammDebitoren.BEZEICHNUNG = Replace(Fields(1), Chr(34), "")
                StammDebitoren.BEZEICHNUNG2 = Replace(Fields(73), Chr(34), "")
                StammDebitoren.BEZEICHNUNG3 = Replace(Fields(74), Chr(34), "")
                StammDebitoren.KURZBEZ = Replace(Fields(70), Chr(34), "")
                StammDebitoren.ANREDE = Replace(Fields(7), Chr(34), "")
                StammDebitoren.STRASSE = Replace(Fields(100), Chr(34), "")
                StammDebitoren.PLZ = Replace(Fields(77), Chr(34), "")
                StammDebitoren.ORT = Replace(Fields(76), Chr(34), "")
                StammDebitoren.LAND = Replace(Fields(53), Chr(34), "")
                StammDebitoren.PLZPOSTFACH = Replace(Fields(79), Chr(34), "")
                StammDebitoren.POSTFACH = Replace(Fields(80), Chr(34), "")
                StammDebitoren.VERDICHTKONTO = Replace(Fields(96), Chr(34), "")
                StammDebitoren.STEUERNUMMER = Replace(Fields(99), Chr(34), "")
                StammDebitoren.BANKKONTO1 = Replace(Fields(14), Chr(34), "")
                StammDebitoren.BANKNAME1 = Replace(Fields(13), Chr(34), "")
                StammDebitoren.BLZ1 = Replace(Fields(15), Chr(34), "")
                StammDebitoren.SWIFT1 = Replace(Fields(19), Chr(34), "")
                StammDebitoren.IBAN1 = Replace(Fields(40), Chr(34), "")
                StammDebitoren.EMAIL = Replace(Fields(27), Chr(34), "")
                StammDebitoren.TELEFAX = Replace(Fields(32), Chr(34), "")
                StammDebitoren.WEBADRESSE = Replace(Fields(42), Chr(34), "")
                StammDebitoren.MOBIL = Replace(Fields(71), Chr(34), "")
                StammDebitoren.TELEFON1 = Replace(Fields(101), Chr(34), "")
                StammDebitoren.TELEFON2 = Replace(Fields(102), Chr(34), "")

                ListeStammDebitoren.Add(StammDebitoren)

            Catch ex As Exception
                ' OK goes on with the next line. Cancel leaves before the sort, so debtors added
                ' so far stay unsorted.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & Fields(0) & vbCrLf & ex.Message, "Hinweis Debitorenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then

                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next
        ' This sort has no Catch here. A non-numeric KONTO throws out to OrdnerAuslesen and is
        ' shown there with its own message.
        ListeStammDebitoren = ListeStammDebitoren.OrderBy(Function(Konto) Convert.ToInt64(Konto.KONTO)).ToList()
    End Sub

    ''' <summary>
    ''' Creditor version of the debtor reader, with its own column layout. The highest index read is
    ''' 93, so each line needs at least 94 fields.
    ''' </summary>
    Private Sub KreditorenEinlesen(ByVal ListeOriginalKreditoren As List(Of String))
        Dim StringReader As IO.StringReader
        Dim TextFieldParser As FileIO.TextFieldParser

        Dim StammKreditoren As New Personenkonto

        Dim Kontonummer As String

        For I = 0 To ListeOriginalKreditoren.Count - 1
            Kontonummer = ""

            If StammKreditoren IsNot Nothing Then
                StammKreditoren = Nothing
            End If

            StammKreditoren = New Personenkonto

            Dim Fields As String()
            ' Same quoted-then-unquoted parse as in the other readers.
            Try
                StringReader = New IO.StringReader(ListeOriginalKreditoren(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = True
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            Catch ex As Exception
                StringReader = New IO.StringReader(ListeOriginalKreditoren(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = False
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            End Try
            If Fields Is Nothing Then
                Continue For
            End If
            Try
                ' Same identity fields and personal-account multiplier as for debtors.
                StammKreditoren.SATZART = "K"
                StammKreditoren.BUCHUNGSDATUMTAG = importFaktoren.Wj_Beginn
                StammKreditoren.MANDANT = importFaktoren.Mandant_Nummer_Neu
                Kontonummer = Replace(Fields(0), Chr(34), "")
                StammKreditoren.KONTO = krUmleitungImport.KonverterKonto(Kontonummer, importFaktoren.KrWechselAktiv)
                StammKreditoren.KontoNummernErweitern(importFaktoren.KrWechselAktiv, StammKreditoren.KONTO, importFaktoren.Multiplikator_Personenkonten)
                StammKreditoren.KONTO = StammKreditoren.KONTO

                ' Column positions for the creditor export. For example, the short name is column
                ' 64 here and 70 for debtors.
                StammKreditoren.BEZEICHNUNG = Replace(Fields(1), Chr(34), "")
                StammKreditoren.USTID = Replace(Fields(2), Chr(34), "")
                StammKreditoren.BEZEICHNUNG2 = Replace(Fields(69), Chr(34), "")
                StammKreditoren.BEZEICHNUNG3 = Replace(Fields(70), Chr(34), "")

                StammKreditoren.KURZBEZ = Replace(Fields(64), Chr(34), "")
                StammKreditoren.ANREDE = Replace(Fields(6), Chr(34), "")
                StammKreditoren.STRASSE = Replace(Fields(92), Chr(34), "")
                StammKreditoren.PLZ = Replace(Fields(73), Chr(34), "")
                StammKreditoren.ORT = Replace(Fields(71), Chr(34), "")
                StammKreditoren.LAND = Replace(Fields(49), Chr(34), "")
                StammKreditoren.PLZPOSTFACH = Replace(Fields(74), Chr(34), "")
                StammKreditoren.POSTFACH = Replace(Fields(75), Chr(34), "")
                StammKreditoren.VERDICHTKONTO = Replace(Fields(87), Chr(34), "")
                StammKreditoren.STEUERNUMMER = Replace(Fields(90), Chr(34), "")
                StammKreditoren.BANKKONTO1 = Replace(Fields(11), Chr(34), "")
                StammKreditoren.BANKNAME1 = Replace(Fields(10), Chr(34), "")
                StammKreditoren.BLZ1 = Replace(Fields(12), Chr(34), "")
                StammKreditoren.SWIFT1 = Replace(Fields(17), Chr(34), "")
                StammKreditoren.IBAN1 = Replace(Fields(36), Chr(34), "")
                StammKreditoren.EMAIL = Replace(Fields(24), Chr(34), "")
                StammKreditoren.TELEFAX = Replace(Fields(27), Chr(34), "")
                StammKreditoren.WEBADRESSE = Replace(Fields(38), Chr(34), "")
                StammKreditoren.MOBIL = Replace(Fields(67), Chr(34), "")
                StammKreditoren.TELEFON1 = Replace(Fields(93), Chr(34), "")
                StammKreditoren.TELEFON2 = Replace(Fields(84), Chr(34), "")

                ListeStammKreditoren.Add(StammKreditoren)

            Catch ex As Exception
                ' Cancel exits before the sort below, leaving the creditors read so far in file
                ' order.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & Fields(0) & vbCrLf & ex.Message, "Hinweis Kreditorenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then

                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next
        ' Unlike the general-ledger sort, this one has no Catch here. A number that does not
        ' convert to Int64 throws out to OrdnerAuslesen, and the whole creditor list then stays in
        ' file order.
        ListeStammKreditoren = ListeStammKreditoren.OrderBy(Function(Konto) Convert.ToInt64(Konto.KONTO)).ToList()
    End Sub

    ''' <summary>
    ''' Turns each posting line into a Buchung. Lines may be skipped by the skip-account check or by
    ''' the period filter. The highest index read is 26, so a line needs at least 27 fields.
    ''' </summary>
    Private Sub BuchungenKonvertieren(ByVal ListeOriginalBuchungen As List(Of String))
        Dim StringReader As IO.StringReader
        Dim TextFieldParser As FileIO.TextFieldParser

        Dim StammBuchungen As New Buchung
        Dim UnterkontoBuchung As New Unterkonto

        For I = 0 To ListeOriginalBuchungen.Count - 1

            ' Holds the converted account number before any sub-account split; KontoTyp below is
            ' given this value, not the split KONTO.
            Dim KontoVorher As String = ""

            If StammBuchungen IsNot Nothing Then
                StammBuchungen = Nothing
            End If
            ' A new Buchung on each pass, because the previous one may already be in ListeBuchung.
            StammBuchungen = New Buchung

            If UnterkontoBuchung IsNot Nothing Then
                UnterkontoBuchung = Nothing
            End If
            UnterkontoBuchung = New Unterkonto

            Dim Fields As String()
            ' Same quoted-then-unquoted parse as in the stock readers.
            Try
                StringReader = New IO.StringReader(ListeOriginalBuchungen(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = True
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            Catch ex As Exception
                StringReader = New IO.StringReader(ListeOriginalBuchungen(I))
                TextFieldParser = New FileIO.TextFieldParser(StringReader)
                TextFieldParser.Delimiters = New String() {";"}
                TextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                TextFieldParser.HasFieldsEnclosedInQuotes = False
                Fields = TextFieldParser.ReadFields
                TextFieldParser.Dispose()
                TextFieldParser = Nothing
                StringReader.Dispose()
                StringReader = Nothing
            End Try
            If Fields Is Nothing Then
                Continue For
            End If
            Try
                ' Record type "B" marks a posting; column 11 becomes the posting-record number.
                StammBuchungen.SATZART = "B"
                StammBuchungen.MANDANT = importFaktoren.Mandant_Nummer_Neu
                StammBuchungen.Buchungssatznummer = Replace(Fields(11), Chr(34), "")

                StammBuchungen.AltKonto = Replace(Fields(0), Chr(34), "")
                ' With skipping on, the old account goes through SkipKontoCheck. A result of "0"
                ' drops the whole line, before conversion and before the period filter.
                If importFaktoren.SkipKonten_Buchungen = True Then
                    StammBuchungen.AltKonto = skipKontenImport.SkipKontoCheck(StammBuchungen.AltKonto)
                    If StammBuchungen.AltKonto = "0" Then
                        Continue For
                    End If
                End If

                StammBuchungen.KONTO = krUmleitungImport.KonverterKonto(StammBuchungen.AltKonto, importFaktoren.KrWechselAktiv)
                KontoVorher = StammBuchungen.KONTO

                Dim pos1() As String
                pos1 = Split(StammBuchungen.KONTO, ".")
                ' For a converted number with one dot, such as "1200.5", both parts go to
                ' UnterkontoBuchungErmitteln. KONTO and UKONTO_KONTO are then taken from the
                ' Unterkonto it fills.
                If pos1.Length = 2 Then
                    UnterkontoBuchung.UnterkontoBuchungErmitteln(pos1(0), pos1(1))
                    StammBuchungen.UKONTO_KONTO = UnterkontoBuchung.UKTO_KONTONR
                    StammBuchungen.KONTO = UnterkontoBuchung.KONTO
                End If

                Dim pos2() As String

                pos2 = Split(Fields(2), ".")
                ' Column 2 is the posting date. It gives the fiscal-year month, counted from
                ' Wj_Beginn, and the calendar month and year. DateTime.Parse uses the current
                ' culture, and a date it cannot read throws to the per-line dialog.
                StammBuchungen.BUCHUNGSDATUMTAG = Replace(Fields(2), Chr(34), "")
                StammBuchungen.WjMonat = importFaktoren.ErmittelnWirtschaftJahresMonat(importFaktoren.Wj_Beginn, StammBuchungen.BUCHUNGSDATUMTAG)
                StammBuchungen.KaldenderJahrMonat = DateTime.Parse(StammBuchungen.BUCHUNGSDATUMTAG).Month
                StammBuchungen.KaldenderJahrJahr = DateTime.Parse(StammBuchungen.BUCHUNGSDATUMTAG).Year

                StammBuchungen.BELEGDATUM = Replace(Fields(3), Chr(34), "")
                StammBuchungen.BU_FREIESFELD2 = Replace(Fields(4), Chr(34), "")
                ' The old contra account is kept both as AltGegenkonto and in free field 1.
                StammBuchungen.AltGegenkonto = Replace(Fields(5), Chr(34), "")
                StammBuchungen.BU_FREIESFELD1 = StammBuchungen.AltGegenkonto

                ' Text columns 7 and 22 are joined with no separator, so "Miete" and " Mai" give
                ' "Miete Mai".
                StammBuchungen.BUCHUNGSTEXT = Replace(Replace(Fields(7), Chr(34), "") & Replace(Fields(22), Chr(34), ""), Chr(34), "")

                StammBuchungen.BU_FREIESFELD3 = Replace(Fields(8), Chr(34), "")
                StammBuchungen.BELEGNR = Replace(Fields(9), Chr(34), "")
                ' CDbl reads the amount with the current culture's number format. A non-numeric
                ' amount throws and is reported for this line.
                StammBuchungen.BETRAG = CDbl(Replace(Fields(10), Chr(34), ""))
                StammBuchungen.KennungEB = Replace(Fields(24), Chr(34), "")
                StammBuchungen.BUCH_USTID = Replace(Fields(26), Chr(34), "")

                ' Receives the pre-split account number, the debtor and creditor ranges, both
                ' multipliers and KrWechselAktiv.
                StammBuchungen.KontoTyp(KontoVorher, importFaktoren.Multiplikator_Personenkonten, importFaktoren.Neu_Skr_Von_Debitoren, importFaktoren.Neu_Skr_Bis_Debitoren,
                                        importFaktoren.Neu_Skr_Von_Kreditoren, importFaktoren.Neu_Skr_Bis_Kreditoren, importFaktoren.KrWechselAktiv, importFaktoren.Multiplikator_Sachkonten)

                ' Lines marked "EB" get their contra account from KontenblattGegenkonto. Any other
                ' line is matched as a string against the two configured old values: a match gets
                ' the configured new account with key 7, and anything else gets the clearing
                ' account with key 4.
                Select Case StammBuchungen.KennungEB
                    Case "EB"
                        StammBuchungen.KontenblattGegenkonto(StammBuchungen.AltGegenkonto, StammBuchungen.BETRAG, importFaktoren)
                    Case Else
                        If StammBuchungen.AltGegenkonto = importFaktoren.Alt_Skr_Sv_Sach Or StammBuchungen.AltGegenkonto = importFaktoren.Alt_Skr_Sv_Sach2 Then
                            StammBuchungen.GEGENKONTO = importFaktoren.Neu_Skr_Sv_Sach
                            StammBuchungen.BUCHUNGSSL = 7
                        Else
                            StammBuchungen.GEGENKONTO = importFaktoren.Neu_Skr_VerrechnungsKonto
                            StammBuchungen.BUCHUNGSSL = 4
                        End If
                End Select
                'Hier wird über den Buchungs-Umfang gefiltert
                If (Convert.ToInt32(StammBuchungen.WjMonat) * 1 >= importFaktoren.PeriodeVon And Convert.ToInt32(StammBuchungen.WjMonat) * 1 <= importFaktoren.PeriodeBis) Then
                    ListeBuchung.Add(StammBuchungen)
                End If

            Catch ex As Exception
                ' The message shows field 0. OK goes on with the next line; Cancel ends the loop,
                ' and postings added before it stay in the list.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Buchungssatznummer: " & Fields(0) & vbCrLf & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                Else
                    If result = DialogResult.Cancel Then
                        Exit For
                    End If
                End If
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Must run after OrdnerAuslesen. The output writer is chosen by the factory from the ZalvoVo
    ''' setting. It gets the settings, a new Kontenrahmen, every list held here (the balance and
    ''' open-item lists are still empty), and new empty lists for the fixed-asset and client-master
    ''' data.
    ''' </summary>
    Public Sub DateienErstellen()

        Dim ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(importFaktoren.ZalvoVo)
        ausgabe.DoExport(importFaktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))

    End Sub

End Class
