' Reads semicolon-separated export files found under an import folder and turns them into lists of
' client master data, debtor, creditor and ledger account records, sub-accounts, postings and
' monthly balances, then hands every list to an output writer. FaktorenImportieren has to run
' first: it clears the shared result lists and stores the settings object that all readers use for
' the import path, client number, fiscal-year dates, account ranges and multipliers.
' BuchungenEinlesen fills the private DtlBuchungen table, and BuchungenEinlesenGdpDu looks up each
' of its rows in that table, so the two must run in that order. Every account number read from a
' file passes through krUmleitungImport.KonverterKonto, and for postings optionally through
' skipKontenImport.SkipKontoCheck, before it is stored. DateienErstellen finally passes the
' collected lists to the writer chosen by faktoren.ZalvoVo.
Imports System.IO
Imports TelroVo.Toolbox.Common
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter

''' <summary>
''' All state lives in instance fields, so one instance serves one conversion run. The master,
''' posting and balance readers add to their lists without clearing them first, so calling one of
''' them twice without FaktorenImportieren in between yields every record twice.
''' </summary>
Public Class AgendaImport
    ''' <summary>
    ''' Shared by all readers: each account number taken from a file is passed to its KonverterKonto
    ''' together with faktoren.KrWechselAktiv, and the result becomes the record's KONTO while the
    ''' raw value is kept in AltKonto.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only by the two posting readers and only when faktoren.SkipKonten_Buchungen is True; a
    ''' returned account of "0" means the posting is dropped.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport

    ''' <summary>
    ''' Replaced by the first entry handed to FaktorenImportieren. Every reader takes the import
    ''' path, new client number, fiscal-year dates, account ranges and multipliers from here, so the
    ''' readers give meaningful results only after that call.
    ''' </summary>
    Dim faktoren As New Parameter.Faktoren

    ''' <summary>
    ''' One row per line of every AGF_KBU.csv, filled by BuchungenEinlesen. BuchungenEinlesenGdpDu
    ''' reads it by column index (4, 9, 10, 13, 17, 18), so the column order created in
    ''' BuchungenEinlesen and the value order in its Rows.Add call must stay in step.
    ''' </summary>
    Dim DtlBuchungen As New DataTable
    ''' <summary>
    ''' One row per line of every AGF_JVZ.csv, with the split fields stored positionally as Konto,
    ''' Periode, EbSoll, EbHaben, Soll, Haben; all values are kept as text.
    ''' </summary>
    Dim DtlKontenlisteSusa As New DataTable
    ''' <summary>
    ''' The first field of each AGF_JVZ.csv line; duplicates are removed after reading so that each
    ''' account yields one balance record.
    ''' </summary>
    Dim DtlKontoNummern As New DataTable

    ''' <summary>
    ''' Filled only by MandantenstammEinlesen, which does not depend on faktoren and clears this
    ''' list itself; FaktorenImportieren leaves it untouched.
    ''' </summary>
    Public ListMandantenstamm As New List(Of Parameter.Mandantenstamm)

    ''' <summary>
    ''' These result lists are public and are handed unchanged to the writer in DateienErstellen.
    ''' The readers that sort replace the list instance with a new sorted one, so a reference taken
    ''' before sorting still points at the old, unsorted list.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Parameter.Personenkonto)
    Public ListeStammKreditoren As New List(Of Parameter.Personenkonto)
    Public ListeStammSachkonten As New List(Of Parameter.Sachkonto)
    Public ListeStammUnterkonten As New List(Of Parameter.Unterkonto)
    Public ListeBuchung As New List(Of Parameter.Buchung)
    Public ListeSaldenDebitoren As New List(Of Parameter.Saldo)
    Public ListeSaldenKreditoren As New List(Of Parameter.Saldo)
    Public ListeSaldenSachkonten As New List(Of Parameter.Saldo)
    Dim ListeOffenePosten As New List(Of Parameter.OffenerPosten)

    ''' <summary>
    ''' Resets every result list except ListMandantenstamm and takes only the first settings entry;
    ''' any further entries are ignored. The lists are cleared before the index is read, so an empty
    ''' ListeFaktoren raises an exception with the lists already emptied and the previous settings
    ''' still in place.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Parameter.Faktoren))

        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()

        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        faktoren = ListeFaktoren(0)

    End Sub
    ''' <summary>
    ''' Searches the given folder and all subfolders for agc_man.csv and builds one client record
    ''' from the first line of each file found. Errors are reported in message boxes and not passed
    ''' on, so callers must check ListMandantenstamm rather than rely on an exception.
    ''' </summary>
    Public Sub MandantenstammEinlesen(PathImportMandant)

        Dim ValueMandantenstamm As New Parameter.Mandantenstamm

        Dim ListDateisuche As New List(Of String)
        Dim List As New List(Of String)

        ' Cleared before the search, so a failing search leaves the list empty rather than holding
        ' the previous result.
        ListMandantenstamm.Clear()

        Try
            ' A missing or unreadable folder raises an exception here, which the outer Catch
            ' reports together with the path; nothing is added in that case.
            ListDateisuche = My.Computer.FileSystem.
                                        GetFiles(PathImportMandant, FileIO.SearchOption.SearchAllSubDirectories, "agc_man.csv").ToList

            For Each FoundFile As String In ListDateisuche

                ' Files whose full path contains "ANLAG" are skipped; Contains compares
                ' case-sensitively, so a folder spelled in lower case is not excluded.
                If FoundFile.Contains("ANLAG") = False Then

                    ' The whole file is read as UTF-8 but only its first line is parsed. An empty
                    ' file makes List(0) throw in both the Try and the Catch below, and that
                    ' exception reaches the outer Catch, which ends the loop, so later files are
                    ' not read.
                    List = IO.File.ReadAllLines(FoundFile, System.Text.Encoding.UTF8).ToList

                    Dim SplitReader As StringReader
                    Dim ParseData As Microsoft.VisualBasic.FileIO.TextFieldParser
                    Dim DataSplit() As String

                    ' The first attempt honours quoted fields. If the parser rejects the line, for
                    ' example because of an unbalanced quote, the Catch parses the same line again
                    ' with quote handling off, so quote characters then remain inside the field
                    ' values.
                    Try

                        SplitReader = New StringReader(List(0))
                        ParseData = New Microsoft.VisualBasic.FileIO.TextFieldParser(SplitReader)
                        'Set the delimiter of the parse data...
                        ParseData.Delimiters = New String() {";"}
                        ParseData.TextFieldType = FileIO.FieldType.Delimited
                        ParseData.HasFieldsEnclosedInQuotes = True
                        'Read the parse data...
                        DataSplit = ParseData.ReadFields
                        'Close the parse data...
                        ParseData.Dispose()
                        ParseData = Nothing
                        SplitReader.Dispose()
                        SplitReader = Nothing

                    Catch ex As Exception

                        SplitReader = New StringReader(List(0))
                        ParseData = New Microsoft.VisualBasic.FileIO.TextFieldParser(SplitReader)
                        'Set the delimiter of the parse data...
                        ParseData.Delimiters = New String() {";"}
                        ParseData.TextFieldType = FileIO.FieldType.Delimited
                        ParseData.HasFieldsEnclosedInQuotes = False
                        'Read the parse data...
                        DataSplit = ParseData.ReadFields
                        'Close the parse data...
                        ParseData.Dispose()
                        ParseData = Nothing
                        SplitReader.Dispose()
                        SplitReader = Nothing

                    End Try

                    ' A fresh record per file, so every list entry is a separate object.
                    ValueMandantenstamm = New Parameter.Mandantenstamm

                    ' Fields are taken by fixed position up to index 35. A line with fewer fields
                    ' throws on the first missing index, a message is shown and the record is
                    ' skipped, because the Add call comes last.
                    Try
                        ValueMandantenstamm.Mandantennummer = DataSplit(3)

                        ValueMandantenstamm.WjBeginn = DataSplit(6)
                        ValueMandantenstamm.WjEnde = DataSplit(7)
                        ValueMandantenstamm.Jahr = DataSplit(8)
                        ValueMandantenstamm.VersteuerungsArt = DataSplit(9)
                        ValueMandantenstamm.SKR = DataSplit(10)
                        ValueMandantenstamm.Hauswaehrung = DataSplit(13)
                        ValueMandantenstamm.LaengeSachkonten = DataSplit(14)
                        ValueMandantenstamm.Name1 = DataSplit(27)
                        ' Name1 and Kurzbezeichnung both receive field 27.
                        ValueMandantenstamm.Kurzbezeichnung = DataSplit(27)
                        ValueMandantenstamm.Name2 = DataSplit(28)
                        ValueMandantenstamm.Strasse = DataSplit(29)
                        ValueMandantenstamm.Plz = DataSplit(30)
                        ValueMandantenstamm.Ort = DataSplit(31)
                        ValueMandantenstamm.SteuerNummer = DataSplit(34)
                        ValueMandantenstamm.UstID = DataSplit(35)
                        ' The folder of the found file is stored, so each client record remembers
                        ' where its export lies.
                        ValueMandantenstamm.PathOriginalFibu = Path.GetDirectoryName(FoundFile)

                        ListMandantenstamm.Add(ValueMandantenstamm)

                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Hinweis Feldzuweisung Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                End If

            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & Environment.NewLine & PathImportMandant, "Hinweis Windows-Systemmeldung Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Collects the lines of every AGF_DEB.csv under faktoren.Path_Import, turns each line into a
    ''' debtor record and then sorts the list numerically by KONTO. Each line is treated as a
    ''' record; none is skipped as a header.
    ''' </summary>
    Public Sub DebitorenEinlesen(statusBar As StatusBarValues)

        Dim ValueStammDebitoren As New Parameter.Personenkonto
        Dim ListDateisuche As New List(Of String)
        Dim Row As String = ""
        Dim Dateiname As String = ""
        Dim Pfad As String = ""

        statusBar.SetTsLabel1("Debitoren")

        ' Lets the form repaint the status label before the blocking file search and reading
        ' begin.
        Application.DoEvents()

        For Each FoundFile As String In My.Computer.FileSystem.
                                        GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "AGF_DEB.csv")

            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FoundFile)

            Dateiname = My.Computer.FileSystem.GetName(FoundFile)
            Pfad = fi.DirectoryName & "\"

            ' The exact, case-sensitive name check keeps only files named precisely AGF_DEB.csv
            ' among the files the search returns.
            If Dateiname = "AGF_DEB.csv" Then

                Using MyTextFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Pfad & Dateiname, System.Text.Encoding.Default)
                    Do While MyTextFileReader.Peek <> -1

                        Row = MyTextFileReader.ReadLine
                        ' All double quotes are removed before the plain split below; the split
                        ' ignores quoting, so a semicolon inside a quoted text still separates
                        ' fields and shifts every later column.
                        Row = Replace(Row, Chr(34), "")

                        ' Lines of all found files go into one list in search order.
                        ListDateisuche.Add(Row)

                    Loop
                    MyTextFileReader.Close()
                End Using

            End If

        Next

        For CountRows = 0 To ListDateisuche.Count - 1

            ' A new record for each line, so a failed line never leaves fields behind in the next
            ' record.
            If IsNothing(ValueStammDebitoren) = False Then ValueStammDebitoren = Nothing
            ValueStammDebitoren = New Parameter.Personenkonto

            Dim Split() As String

            Try

                ' Field 0 is the account, 2 the contact, 3 the customer number, 4 the name, 6 the
                ' country code and 7 the tax number.
                Split = Strings.Split(ListDateisuche(CountRows), ";")

                'Beratungsabhängige Daten

                ValueStammDebitoren.SATZART = "K"
                ' Client and posting date do not come from the file: every record gets the new
                ' client number and the fiscal-year start from the settings.
                ValueStammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu
                ValueStammDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                'If KrUeb is Active, change Konto with Konverter

                ValueStammDebitoren.AltKonto = Trim(Split(0))
                ' The trimmed raw account is kept in AltKonto and converted into KONTO.
                ' KontoNummernErweitern is then called with the conversion flag, the converted
                ' number and the person-account multiplier; its effect on KONTO is defined by
                ' Personenkonto.
                ValueStammDebitoren.KONTO = krUmleitungImport.KonverterKonto(ValueStammDebitoren.AltKonto, faktoren.KrWechselAktiv)
                ValueStammDebitoren.KontoNummernErweitern(faktoren.KrWechselAktiv, ValueStammDebitoren.KONTO, faktoren.Multiplikator_Personenkonten)

                'Adressdaten
                ValueStammDebitoren.ANSPRECHPARTNER = Split(2)
                ' Debtors take both short name and full name from field 4; creditors use field 5
                ' instead.
                ValueStammDebitoren.KUNDENNUMMER = Split(3)
                ValueStammDebitoren.KURZBEZ = Split(4)
                ValueStammDebitoren.BEZEICHNUNG = Split(4)
                ValueStammDebitoren.EuLand = Trim(Split(6))
                ValueStammDebitoren.USTID = Trim(Split(7))
                ' The country code is put in front of the tax number, e.g. "DE" and "123" give
                ' "DE123"; if both fields are empty the result is empty.
                ValueStammDebitoren.USTID = ValueStammDebitoren.EuLand & ValueStammDebitoren.USTID

                ListeStammDebitoren.Add(ValueStammDebitoren)

            Catch ex As Exception

                Dim result As DialogResult

                ' The message shows the first field of the failing line. OK continues with the
                ' next line; Cancel leaves at once, skipping the sort below, so the list then
                ' keeps file order.
                result = MessageBox.Show("Fehler bei Konto: " & Split(0) & vbNewLine & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If result = DialogResult.OK Then

                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try

        Next

        ' Sorting converts KONTO with Convert.ToInt64, so a KONTO that is not a whole number
        ' raises an exception here that is not caught in this method.
        Dim list As List(Of Parameter.Personenkonto) = ListeStammDebitoren
        Dim sorted As IOrderedEnumerable(Of Parameter.Personenkonto) = _
        list.OrderBy(Function(StammDebitoren As Parameter.Personenkonto) Convert.ToInt64(StammDebitoren.KONTO))
        ListeStammDebitoren = sorted.ToList()

    End Sub
    ''' <summary>
    ''' Same flow as DebitorenEinlesen, applied to every AGF_KRE.csv; the only difference in field
    ''' use is that the names come from field 5.
    ''' </summary>
    Public Sub KreditorenEinlesen(statusBar As StatusBarValues)

        Dim ValueStammKreditoren As New Parameter.Personenkonto
        Dim ListDateisuche As New List(Of String)
        Dim Row As String = ""
        Dim Dateiname As String = ""
        Dim Pfad As String = ""

        ' Shows which master data is being read; the status bar object is owned by the caller.
        statusBar.SetTsLabel1("Kreditoren")

        Application.DoEvents()

        For Each FoundFile As String In My.Computer.FileSystem.
                                        GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "AGF_KRE.csv")

            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FoundFile)

            Dateiname = My.Computer.FileSystem.GetName(FoundFile)
            Pfad = fi.DirectoryName & "\"

            If Dateiname = "AGF_KRE.csv" Then

                Using MyTextFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Pfad & Dateiname, System.Text.Encoding.Default)
                    Do While MyTextFileReader.Peek <> -1

                        Row = MyTextFileReader.ReadLine
                        Row = Replace(Row, Chr(34), "")

                        ListDateisuche.Add(Row)

                    Loop
                    MyTextFileReader.Close()
                End Using

            End If

        Next

        For CountRows = 0 To ListDateisuche.Count - 1

            If IsNothing(ValueStammKreditoren) = False Then ValueStammKreditoren = Nothing
            ValueStammKreditoren = New Parameter.Personenkonto

            Dim Split() As String

            Try

                Split = Strings.Split(ListDateisuche(CountRows), ";")

                'Beratungsabhängige Daten

                ValueStammKreditoren.SATZART = "K"
                ValueStammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu
                ValueStammKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                'If KrUeb is Active, change Konto with Konverter

                ValueStammKreditoren.AltKonto = Trim(Split(0))
                ValueStammKreditoren.KONTO = krUmleitungImport.KonverterKonto(ValueStammKreditoren.AltKonto, faktoren.KrWechselAktiv)
                ValueStammKreditoren.KontoNummernErweitern(faktoren.KrWechselAktiv, ValueStammKreditoren.KONTO, faktoren.Multiplikator_Personenkonten)

                'Adressdaten
                ValueStammKreditoren.ANSPRECHPARTNER = Split(2)
                ValueStammKreditoren.KUNDENNUMMER = Split(3)
                ' Short and full name both receive field 5, not field 4 as for debtors.
                ValueStammKreditoren.KURZBEZ = Split(5)
                ValueStammKreditoren.BEZEICHNUNG = Split(5)
                ValueStammKreditoren.EuLand = Trim(Split(6))
                ValueStammKreditoren.USTID = Trim(Split(7))
                ' Country code and tax number are joined as for debtors, e.g. "AT" and "456" give
                ' "AT456".
                ValueStammKreditoren.USTID = ValueStammKreditoren.EuLand & ValueStammKreditoren.USTID

                ListeStammKreditoren.Add(ValueStammKreditoren)

            Catch ex As Exception

                Dim result As DialogResult

                ' OK keeps going with the next line; Cancel ends the method before the list is
                ' sorted.
                result = MessageBox.Show("Fehler bei Konto: " & Split(0) & vbNewLine & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If result = DialogResult.OK Then

                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try

        Next

        ' Convert.ToInt64 needs a purely numeric KONTO; any other value throws out of this method.
        Dim list As List(Of Parameter.Personenkonto) = ListeStammKreditoren
        Dim sorted As IOrderedEnumerable(Of Parameter.Personenkonto) = _
        list.OrderBy(Function(StammKreditoren As Parameter.Personenkonto) Convert.ToInt64(StammKreditoren.KONTO))
        ListeStammKreditoren = sorted.ToList()

    End Sub
    ''' <summary>
    ''' Reads every AGF_SAK.csv into ledger account records and splits numbers of the form
    ''' "main.sub" into a main account plus a sub-account record. Unlike the person-account readers,
    ''' the final sort is guarded, so a non-numeric KONTO leads to a message and an unsorted list.
    ''' </summary>
    Public Sub SachkontenEinlesen(statusBar As StatusBarValues)

        Dim ValueStammSachkonto As New Parameter.Sachkonto
        Dim ValueStammUnterkonte As New Parameter.Unterkonto

        Dim ListDateisuche As New List(Of String)
        Dim Row As String = ""
        Dim Dateiname As String = ""
        Dim Pfad As String = ""

        statusBar.SetTsLabel1("Sachkonten")

        Application.DoEvents()

        For Each FoundFile As String In My.Computer.FileSystem.
                                        GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "AGF_SAK.csv")

            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FoundFile)

            Dateiname = My.Computer.FileSystem.GetName(FoundFile)
            Pfad = fi.DirectoryName & "\"

            If Dateiname = "AGF_SAK.csv" Then

                Using MyTextFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Pfad & Dateiname, System.Text.Encoding.Default)
                    Do While MyTextFileReader.Peek <> -1

                        Row = MyTextFileReader.ReadLine
                        ' Quotes are stripped before splitting, as in the debtor and creditor
                        ' readers.
                        Row = Replace(Row, Chr(34), "")

                        ListDateisuche.Add(Row)

                    Loop
                    MyTextFileReader.Close()
                End Using

            End If

        Next

        For CountRows = 0 To ListDateisuche.Count - 1

            ' Both records are recreated per line, so a sub-account found on one line cannot be
            ' added again for the next.
            If IsNothing(ValueStammSachkonto) = False Then ValueStammSachkonto = Nothing
            ValueStammSachkonto = New Parameter.Sachkonto

            If IsNothing(ValueStammUnterkonte) = False Then ValueStammUnterkonte = Nothing
            ValueStammUnterkonte = New Parameter.Unterkonto

            Dim Split() As String

            Try

                ' Field 0 is the account, 2 a flag, 3 the short name, 5 the full name and 15 a
                ' one-letter account type.
                Split = Strings.Split(ListDateisuche(CountRows), ";")

                'Beratungsabhängige Daten

                ValueStammSachkonto.SATZART = "K"
                ValueStammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                ValueStammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                'If KrUeb is Active, change Konto with Konverter

                ValueStammSachkonto.AltKonto = Trim(Split(0))
                ValueStammSachkonto.KONTO = krUmleitungImport.KonverterKonto(ValueStammSachkonto.AltKonto, faktoren.KrWechselAktiv)
                ' Uses the ledger multiplier, not the person-account one; the assignment on the
                ' next line leaves KONTO as it is.
                ValueStammSachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, ValueStammSachkonto.KONTO, faktoren.Multiplikator_Sachkonten)
                ValueStammSachkonto.KONTO = ValueStammSachkonto.KONTO
                ' Lines whose field 2 is exactly "0" are skipped before anything is added;
                ' Continue For jumps straight to the next line.
                If Split(2) = "0" Then Continue For
                ValueStammSachkonto.KURZBEZ = Split(3)
                ValueStammSachkonto.BEZEICHNUNG = Split(5)

                'Unterkonto search

                Dim SKonto() As String
                ' A KONTO with exactly one dot is treated as main account and sub-account. For
                ' "1200.5" KONTO becomes "1200" and the sub-account lookup gets "5", the
                ' description and "1200". With no dot or with two or more dots the number stays
                ' whole.
                SKonto = Strings.Split(ValueStammSachkonto.KONTO, ".")

                If SKonto.Length = 2 Then

                    ValueStammSachkonto.KONTO = SKonto(0)
                    ' The description is handed to the sub-account record and then blanked on the
                    ' main account, so a main account created this way carries no name.
                    ValueStammUnterkonte.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, SKonto(1), ValueStammSachkonto.BEZEICHNUNG, SKonto(0))

                    'Uberschriebene Sachkontendaten flushen
                    ValueStammSachkonto.KURZBEZ = ""
                    ValueStammSachkonto.BEZEICHNUNG = ""

                End If

                ' Each letter is expanded in turn with case-sensitive replacements. The order
                ' matters: "S" becomes "Sonstiges Konto", which contains a capital K, so it has to
                ' come after the "K" step or that K would be expanded too. For example "K" yields
                ' "Kostenkonto" and "A" yields "Anlagenkonto".
                ValueStammSachkonto.KONTENART = Replace(Split(15), "A", "Anlagenkonto").
                                        Replace("E", "Erlöskonto").
                                        Replace("F", "Finanzkonto").
                                        Replace("K", "Kostenkonto").
                                        Replace("S", "Sonstiges Konto")

                ' The main account is added for every line, so several "main.sub" lines with the
                ' same main number give several entries with the same KONTO.
                ListeStammSachkonten.Add(ValueStammSachkonto)

                ' The sub-account is added only when its SATZARTUKTO equals "UK".
                If ValueStammUnterkonte.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(ValueStammUnterkonte)
                End If

            Catch ex As Exception

                Dim result As DialogResult

                ' OK continues with the next line; Cancel ends the method without sorting.
                result = MessageBox.Show("Fehler bei Konto: " & Split(0) & vbNewLine & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If result = DialogResult.OK Then

                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try

        Next

        ' A KONTO that is not a whole number, such as one with two dots that was left unsplit,
        ' makes Convert.ToInt64 throw; the message is shown and the list stays in file order.
        Try

            Dim list As List(Of Parameter.Sachkonto) = ListeStammSachkonten
            Dim sorted As IOrderedEnumerable(Of Parameter.Sachkonto) = _
            list.OrderBy(Function(StammSachkonto As Parameter.Sachkonto) Convert.ToInt64(StammSachkonto.KONTO))
            ListeStammSachkonten = sorted.ToList()

        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try


    End Sub
    ''' <summary>
    ''' Parses every AGF_KBU.csv into rows of DtlBuchungen; it adds nothing to ListeBuchung. The
    ''' table serves as a lookup for BuchungenEinlesenGdpDu, which matches on the key stored in
    ''' column KBU_BuKey.
    ''' </summary>
    Public Sub BuchungenEinlesen(statusBar As StatusBarValues)

        Dim ValueBuchungen As New Parameter.Buchung
        Dim valueUnterkonto As New Parameter.Unterkonto

        Dim ListDateisuche As New List(Of String)
        Dim Row As String = ""
        Dim Dateiname As String = ""
        Dim Pfad As String = ""

        statusBar.SetTsLabel1("Buchungen 1")

        Application.DoEvents()


        ' Rows are cleared on every call, but the columns are created only once, guarded by the
        ' check for "Typ".
        DtlBuchungen.Rows.Clear()

        ' Column order defines the indexes BuchungenEinlesenGdpDu reads: 4 is the key, 9 the
        ' second document number, 10 the document date, 13 the text, 17 the tax id and 18 the due
        ' date.
        If DtlBuchungen.Columns.Contains("Typ") = False Then
            With DtlBuchungen
                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("BuchungsdatumTag", Type.GetType("System.String"))
                .Columns.Add("BuKr", Type.GetType("System.String"))
                .Columns.Add("KBU_BuKey", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("AddisonKonto", Type.GetType("System.String"))
                .Columns.Add("UK", Type.GetType("System.String"))
                .Columns.Add("BelegNr1", Type.GetType("System.String"))
                .Columns.Add("BelegNr2", Type.GetType("System.String"))
                .Columns.Add("BelDat", Type.GetType("System.String"))
                ' Gegenkonto and Betrag are typed Double, so the values put there (field 10 and
                ' the amount) must convert to a number or Rows.Add throws, which the row's Catch
                ' reports.
                .Columns.Add("Gegenkonto", GetType(Double))
                .Columns.Add("Betrag", GetType(Double))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
                .Columns.Add("BuSl", Type.GetType("System.String"))
                .Columns.Add("Kost1", Type.GetType("System.String"))
                .Columns.Add("Kost2", Type.GetType("System.String"))
                .Columns.Add("UstID", Type.GetType("System.String"))
                .Columns.Add("Fälligkeit", Type.GetType("System.String"))
                .Columns.Add("VerrechKto", Type.GetType("System.String"))
            End With
        End If

        Dim CntRowTotal As Integer = 0

        ' Unlike the master readers there is no exact name check here; every file the search
        ' returns is parsed.
        For Each FoundFile As String In My.Computer.FileSystem.
                                        GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "AGF_KBU.csv")

            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FoundFile)

            Dateiname = My.Computer.FileSystem.GetName(FoundFile)
            Pfad = fi.DirectoryName & "\"

            Const Semicolon As String = ";"

            'Einlesen der Buchungen
            Using MyReader As New Microsoft.VisualBasic.FileIO.
                TextFieldParser(Pfad & Dateiname, System.Text.Encoding.Default)

                MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                MyReader.Delimiters = New String() {Semicolon}
                MyReader.CommentTokens = New String() {""}
                ' The parser honours quoted fields, so semicolons inside quotes do not split a
                ' field, unlike the plain split in the master readers.
                MyReader.HasFieldsEnclosedInQuotes = True

                'Buchungen

                Dim currentRow As String()

                'Loop through all fields in the file.
                'If any lines are corrupt, print an error message and exit the program.
                Do While Not MyReader.EndOfData
                    ' These locals are recreated per row, so nothing carries over from one posting
                    ' to the next.
                    Dim Ueberschr As String = ""
                    Dim Waehrung As String = ""
                    Dim Buchtext As String = ""
                    Dim BelNr2 As String = ""

                    ' A fresh posting and a fresh sub-account per row; without the new sub-account
                    ' the UK column would repeat the previous row's value when this row has no
                    ' dot.
                    If IsNothing(ValueBuchungen) = False Then ValueBuchungen = Nothing
                    ValueBuchungen = New Parameter.Buchung

                    If IsNothing(valueUnterkonto) = False Then valueUnterkonto = Nothing
                    valueUnterkonto = New Parameter.Unterkonto

                    Try

                        currentRow = MyReader.ReadFields()

                        ValueBuchungen.SATZART = "B"
                        ValueBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu
                        ' Field 0 is the key that BuchungenEinlesenGdpDu uses to find this row
                        ' again.
                        BelNr2 = currentRow(0)
                        ValueBuchungen.BUCHUNGSKREIS = currentRow(1)
                        ValueBuchungen.Buchungssatznummer = currentRow(3)
                        ValueBuchungen.BETRAG = currentRow(5)
                        ValueBuchungen.BU_FREIESFELD1 = currentRow(10)
                        ValueBuchungen.BELEGNR = currentRow(11)
                        ValueBuchungen.BELEGNR2 = currentRow(12)
                        ValueBuchungen.BELEGDATUM = currentRow(13)
                        ' Every occurrence of "DIV" in the account field is replaced by "0", e.g.
                        ' "DIV" becomes "0".
                        ValueBuchungen.AltKonto = Replace(currentRow(14), "DIV", "0")
                        ValueBuchungen.KONTO = krUmleitungImport.KonverterKonto(ValueBuchungen.AltKonto, faktoren.KrWechselAktiv)

                        Dim SKonto() As String
                        ' A converted account with exactly one dot is resolved to the main account
                        ' and sub-account number via UnterkontoBuchungErmitteln.
                        SKonto = Strings.Split(ValueBuchungen.KONTO, ".")

                        If SKonto.Length = 2 Then

                            valueUnterkonto.UnterkontoBuchungErmitteln(SKonto(0), SKonto(1))

                            ValueBuchungen.UKONTO_KONTO = valueUnterkonto.UKTO_KONTONR
                            ValueBuchungen.KONTO = valueUnterkonto.KONTO

                        End If

                        ValueBuchungen.KOST1 = currentRow(15)
                        ValueBuchungen.KOST2 = currentRow(16)
                        ' Inner quotes are removed and the whole text is wrapped in quotes, e.g.
                        ' the field Miete "Mai" becomes "Miete Mai" including the outer quotes.
                        ValueBuchungen.BUCHUNGSTEXT = Chr(34) & Replace(currentRow(20), Chr(34), "") & Chr(34)
                        Ueberschr = currentRow(21)
                        Waehrung = currentRow(22)
                        ' Fields 21 and 22 are joined into the tax id, e.g. "DE" and "123" give
                        ' "DE123".
                        ValueBuchungen.BUCH_USTID = Ueberschr & Waehrung
                        Buchtext = currentRow(30)
                        ValueBuchungen.NETTODATUM = currentRow(31)

                        ' A due date of 0 is replaced by an empty string; any other value is kept
                        ' unchanged.
                        If ValueBuchungen.NETTODATUM = 0 Then
                            ValueBuchungen.NETTODATUM = ""
                        Else
                            ValueBuchungen.NETTODATUM = ValueBuchungen.NETTODATUM
                        End If

                        ' Period "0", also with surrounding spaces, is mapped to "1"; other
                        ' periods are stored as read, untrimmed.
                        ValueBuchungen.WjMonat = If(Trim(currentRow(32)) = "0", "1", currentRow(32))
                        ' The posting date is the document date of the row.
                        ValueBuchungen.BUCHUNGSDATUMTAG = ValueBuchungen.BELEGDATUM

                        'Gegenkonto
                        If ValueBuchungen.BU_FREIESFELD1 = faktoren.Alt_Skr_Sv_Sach Or ValueBuchungen.BU_FREIESFELD1 = faktoren.Alt_Skr_Sv_Sach2 Then
                            ValueBuchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach
                        ElseIf ValueBuchungen.BU_FREIESFELD1 = faktoren.Alt_Skr_Sv_Deb Or ValueBuchungen.BU_FREIESFELD1 = faktoren.Alt_Skr_Sv_Deb2 Then
                            ValueBuchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb
                        ElseIf ValueBuchungen.BU_FREIESFELD1 = faktoren.Alt_Skr_Sv_Kred Or ValueBuchungen.BU_FREIESFELD1 = faktoren.Alt_Skr_Sv_Kred2 Then
                            ValueBuchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred
                        Else
                            ValueBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                        End If

                        ' The skip check runs after conversion here, so KONTO is already derived
                        ' from the unchecked account while the table's Konto column receives the
                        ' checked value.
                        If faktoren.SkipKonten_Buchungen = True Then
                            ValueBuchungen.AltKonto = skipKontenImport.SkipKontoCheck(ValueBuchungen.AltKonto)
                            ' A result of "0" ends the Try without adding a row; the progress
                            ' counter below still advances.
                            If ValueBuchungen.AltKonto = "0" Then
                                Exit Try
                            End If
                        End If

                        ' Values are added by position and must match the twenty columns created
                        ' above; Gegenkonto receives field 10 and the last column the chosen
                        ' offset account.
                        DtlBuchungen.Rows.Add(ValueBuchungen.SATZART,
                                              ValueBuchungen.MANDANT,
                                              ValueBuchungen.BUCHUNGSDATUMTAG,
                                              ValueBuchungen.BUCHUNGSKREIS,
                                              BelNr2,
                                              ValueBuchungen.AltKonto,
                                              ValueBuchungen.KONTO,
                                              valueUnterkonto.UKTO_KONTONR,
                                              ValueBuchungen.BELEGNR,
                                              ValueBuchungen.BELEGNR2,
                                              ValueBuchungen.BELEGDATUM,
                                              ValueBuchungen.BU_FREIESFELD1,
                                              ValueBuchungen.BETRAG,
                                              ValueBuchungen.BUCHUNGSTEXT,
                                              ValueBuchungen.BUCHUNGSSL,
                                              ValueBuchungen.KOST1,
                                              ValueBuchungen.KOST2,
                                              ValueBuchungen.BUCH_USTID,
                                              ValueBuchungen.NETTODATUM,
                                              ValueBuchungen.GEGENKONTO)


                    Catch ex As Exception
                        Dim result As DialogResult

                        ' The posting number shown is empty when the error occurred before field 3
                        ' was read. OK continues with the next row; Cancel leaves the method at
                        ' once.
                        result = MessageBox.Show("Fehler bei Buchung: " & ValueBuchungen.Buchungssatznummer & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                        If result = DialogResult.OK Then

                        ElseIf result = DialogResult.Cancel Then
                            Exit Sub
                        End If
                    End Try

                    ' The total count is not known in advance, so the maximum is kept ten ahead of
                    ' the current value to keep the bar below full.
                    statusBar.SetTsLabel2(CntRowTotal)
                    statusBar.SetProgressValue(CntRowTotal)
                    statusBar.SetProgressMaxValue(CntRowTotal + 10)

                    Application.DoEvents()

                    CntRowTotal = CntRowTotal + 1

                Loop

            End Using

        Next

    End Sub
    ''' <summary>
    ''' Reads every AGF_SDK.csv, completes each posting with document data looked up in
    ''' DtlBuchungen, derives dates and account types, and adds to ListeBuchung only the postings
    ''' whose period lies within faktoren.PeriodeVon to PeriodeBis. BuchungenEinlesen must have
    ''' filled DtlBuchungen first, or the lookup finds nothing.
    ''' </summary>
    Public Sub BuchungenEinlesenGdpDu(statusBar As StatusBarValues)

        Dim ValueBuchungen As New Parameter.Buchung
        Dim valueUnterkonto As New Parameter.Unterkonto

        Dim ListDateisuche As New List(Of String)
        Dim Row As String = ""
        Dim Dateiname As String = ""
        Dim Pfad As String = ""

        statusBar.SetTsLabel1("Buchungen 2")

        Application.DoEvents()

        Dim CntRowTotal As Integer = 0

        For Each FoundFile As String In My.Computer.FileSystem.
                                        GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "AGF_SDK.csv")

            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FoundFile)

            Dateiname = My.Computer.FileSystem.GetName(FoundFile)
            Pfad = fi.DirectoryName & "\"

            Const Semicolon As String = ";"

            'Einlesen der Buchungen
            Using MyReader As New Microsoft.VisualBasic.FileIO.
                TextFieldParser(Pfad & Dateiname, System.Text.Encoding.Default)

                MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                MyReader.Delimiters = New String() {Semicolon}
                MyReader.CommentTokens = New String() {""}
                MyReader.HasFieldsEnclosedInQuotes = True

                'Buchungen

                Dim currentRow As String()

                'Loop through all fields in the file.
                'If any lines are corrupt, print an error message and exit the program.
                Do While Not MyReader.EndOfData

                    Dim Ueberschr As String = ""
                    Dim BelNr2 As String = ""

                    If IsNothing(ValueBuchungen) = False Then ValueBuchungen = Nothing
                    ValueBuchungen = New Parameter.Buchung

                    If IsNothing(valueUnterkonto) = False Then valueUnterkonto = Nothing
                    valueUnterkonto = New Parameter.Unterkonto

                    Try

                        currentRow = MyReader.ReadFields()

                        ' A row whose first field is "ID" is taken as a header and skipped; the
                        ' progress counter still advances.
                        If currentRow(0) = "ID" Then Exit Try

                        ValueBuchungen.SATZART = "B"
                        ValueBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu
                        ' Field 1 is the key matched against column 4 of DtlBuchungen; field 0 is
                        ' kept only in a local.
                        Ueberschr = currentRow(0)
                        BelNr2 = currentRow(1)
                        ValueBuchungen.BUCHUNGSKREIS = currentRow(3)
                        ValueBuchungen.Buchungssatznummer = currentRow(4)
                        ' Here the skip check runs before conversion, so a skipped account is
                        ' never converted and the posting is dropped.
                        ValueBuchungen.AltKonto = Replace(currentRow(7), "DIV", "0")

                        If faktoren.SkipKonten_Buchungen = True Then
                            ValueBuchungen.AltKonto = skipKontenImport.SkipKontoCheck(ValueBuchungen.AltKonto)
                            If ValueBuchungen.AltKonto = "0" Then Exit Try
                        End If

                        ValueBuchungen.KONTO = krUmleitungImport.KonverterKonto(ValueBuchungen.AltKonto, faktoren.KrWechselAktiv)

                        Dim SKonto() As String
                        SKonto = Strings.Split(ValueBuchungen.KONTO, ".")

                        If SKonto.Length = 2 Then

                            valueUnterkonto.UnterkontoBuchungErmitteln(SKonto(0), SKonto(1))

                            ValueBuchungen.UKONTO_KONTO = valueUnterkonto.UKTO_KONTONR
                            ValueBuchungen.KONTO = valueUnterkonto.KONTO

                        End If

                        ' The raw offset account from field 8 is kept both in AltGegenkonto and in
                        ' BU_FREIESFELD1.
                        ValueBuchungen.AltGegenkonto = currentRow(8)
                        ValueBuchungen.BU_FREIESFELD1 = ValueBuchungen.AltGegenkonto
                        ValueBuchungen.BETRAG = currentRow(9)
                        ValueBuchungen.BU_FREIESFELD2 = currentRow(17)
                        ValueBuchungen.BU_FREIESFELD3 = currentRow(18)
                        ValueBuchungen.KOST1 = currentRow(24)
                        ValueBuchungen.KOST2 = currentRow(25)
                        ValueBuchungen.BELEGNR = currentRow(30)

                        ' Linear search over all table rows for each posting; the first row whose
                        ' key equals BelNr2 supplies the document data and ends the search.
                        ' Without a match these fields keep their defaults, and the fallbacks
                        ' below may fill the document date.
                        With DtlBuchungen
                            For AgendaBuchungen = 0 To .Rows.Count - 1

                                If BelNr2 = .Rows(AgendaBuchungen).Item(4) Then

                                    ValueBuchungen.BELEGNR2 = .Rows(AgendaBuchungen).Item(9)
                                    ValueBuchungen.BELEGDATUM = .Rows(AgendaBuchungen).Item(10)
                                    ValueBuchungen.BUCHUNGSTEXT = .Rows(AgendaBuchungen).Item(13)
                                    ValueBuchungen.BUCH_USTID = .Rows(AgendaBuchungen).Item(17)
                                    ValueBuchungen.NETTODATUM = .Rows(AgendaBuchungen).Item(18)

                                    Exit For
                                End If
                            Next
                        End With

                        ' Period "0" becomes "1", as in BuchungenEinlesen.
                        ValueBuchungen.WjMonat = If(Trim(currentRow(6)) = "0", "1", currentRow(6))
                        ' BuchungsMonat turns the period into a date string; DateTime.Parse reads
                        ' it with the current culture, and a value it cannot read throws into the
                        ' row's Catch.
                        ValueBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(ValueBuchungen.WjMonat)
                        ValueBuchungen.KaldenderJahrMonat = DateTime.Parse(ValueBuchungen.BUCHUNGSDATUMTAG).Month
                        ValueBuchungen.KaldenderJahrJahr = DateTime.Parse(ValueBuchungen.BUCHUNGSDATUMTAG).Year

                        If ValueBuchungen.BELEGDATUM = "" Then ValueBuchungen.BELEGDATUM = faktoren.Wj_Beginn
                        If ValueBuchungen.BUCHUNGSDATUMTAG = "" Then ValueBuchungen.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                        ' KontoTyp receives the raw account, both multipliers, the debtor and
                        ' creditor ranges and the conversion flag; the resulting account type is
                        ' set on the posting.
                        ValueBuchungen.KontoTyp(ValueBuchungen.AltKonto, faktoren.Multiplikator_Personenkonten,
                                faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren,
                                faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

                        ' KontenblattGegenkonto works from the raw offset account, the amount and
                        ' the full settings object.
                        ValueBuchungen.KontenblattGegenkonto(ValueBuchungen.AltGegenkonto, ValueBuchungen.BETRAG, faktoren)

                        ' Keeps only postings inside the selected period range, e.g. with
                        ' PeriodeVon 1 and PeriodeBis 12 a posting for period 13 is dropped. A
                        ' period that is not a whole number makes Convert.ToInt32 throw into the
                        ' Catch.
                        If Convert.ToInt32(ValueBuchungen.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(ValueBuchungen.WjMonat) * 1 <= faktoren.PeriodeBis Then
                            ListeBuchung.Add(ValueBuchungen)
                        End If

                    Catch ex As Exception
                        Dim result As DialogResult

                        ' OK continues with the next row; Cancel ends the method, leaving the
                        ' status bar at its last value.
                        result = MessageBox.Show("Fehler bei Buchung: " & ValueBuchungen.Buchungssatznummer & vbNewLine & ex.Message, "Hinweis Buchungen GDPdU", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                        If result = DialogResult.OK Then

                        ElseIf result = DialogResult.Cancel Then
                            Exit Sub
                        End If
                    End Try

                    statusBar.SetTsLabel2(CntRowTotal)
                    statusBar.SetProgressValue(CntRowTotal)
                    statusBar.SetProgressMaxValue(CntRowTotal + 10)

                    Application.DoEvents()

                    CntRowTotal = CntRowTotal + 1

                Loop

            End Using

        Next

        ' The label and bar are reset only when all files have been read.
        statusBar.SetTsLabel2("")
        statusBar.SetProgressValue(0)
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Reads every AGF_JVZ.csv into a table of account and period rows, builds one balance record
    ''' per distinct account with fourteen period debit and credit values, opening balance and
    ''' totals, and sorts each record into the ledger, debtor or creditor list by its final account
    ''' number.
    ''' </summary>
    Public Sub SaldenlisteEinlesen(statusBar As StatusBarValues)

        Dim ValueSaldo As New Parameter.Saldo

        Dim ListDateisuche As New List(Of String)
        Dim Row As String = ""
        Dim Dateiname As String = ""
        Dim Pfad As String = ""

        Dim myValueKontenliste() As String

        statusBar.SetTsLabel1("Saldenlisten")

        Application.DoEvents()

        ' Rows of both tables are cleared on each call; their columns are created only once,
        ' guarded by the Contains checks.
        DtlKontenlisteSusa.Rows.Clear()
        DtlKontoNummern.Rows.Clear()

        If DtlKontenlisteSusa.Columns.Contains("Konto") = False Then
            With DtlKontenlisteSusa
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Periode", Type.GetType("System.String"))
                .Columns.Add("EbSoll", Type.GetType("System.String"))
                .Columns.Add("EbHaben", Type.GetType("System.String"))
                .Columns.Add("Soll", Type.GetType("System.String"))
                .Columns.Add("Haben", Type.GetType("System.String"))
            End With
        End If

        If DtlKontoNummern.Columns.Contains("Konto") = False Then
            DtlKontoNummern.Columns.Add("Konto", Type.GetType("System.String"))
        End If

        For Each FoundFile As String In My.Computer.FileSystem.
                                        GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "AGF_JVZ.csv")

            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FoundFile)

            Dateiname = My.Computer.FileSystem.GetName(FoundFile)
            Pfad = fi.DirectoryName & "\"

            If Dateiname = "AGF_JVZ.csv" Then

                Using MyTextFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Pfad & Dateiname, System.Text.Encoding.Default)
                    Do While MyTextFileReader.Peek <> -1

                        Row = MyTextFileReader.ReadLine
                        Row = Replace(Row, Chr(34), "")

                        ListDateisuche.Add(Row)

                        myValueKontenliste = Strings.Split(Row, ";")

                        ' The split array is added positionally to the six columns; a line with
                        ' more than six fields makes Rows.Add throw, and that exception is not
                        ' caught in this method.
                        DtlKontenlisteSusa.Rows.Add(myValueKontenliste)
                        DtlKontoNummern.Rows.Add(myValueKontenliste(0))

                    Loop
                    MyTextFileReader.Close()
                End Using

            End If

        Next

        ' Must run before the sort so that each account number remains exactly once.
        DoppelteEntfernenKontoNummern()

        ' Both tables are sorted as text, so "1200" comes before "800"; ToTable replaces each
        ' table with a new sorted copy.
        DtlKontoNummern.DefaultView.Sort = "Konto"
        DtlKontoNummern = DtlKontoNummern.DefaultView.ToTable()

        DtlKontenlisteSusa.DefaultView.Sort = "Konto"
        DtlKontenlisteSusa = DtlKontenlisteSusa.DefaultView.ToTable()

        ' For each distinct account every row of DtlKontenlisteSusa is scanned, so the work grows
        ' with accounts times rows.
        For KtoNummern = 0 To DtlKontoNummern.Rows.Count - 1

            If IsNothing(ValueSaldo) = False Then ValueSaldo = Nothing
            ValueSaldo = New Parameter.Saldo

            ValueSaldo.SATZART = "B"
            ValueSaldo.MANDANT = faktoren.Mandant_Nummer_Neu
            ' The balance is dated at the fiscal-year end.
            ValueSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
            ValueSaldo.AltKonto = DtlKontoNummern.Rows(KtoNummern).Item(0)
            ValueSaldo.KONTO = krUmleitungImport.KonverterKonto(ValueSaldo.AltKonto, faktoren.KrWechselAktiv)
            ValueSaldo.BEZEICHNUNG = ""

            For Monate = 0 To DtlKontenlisteSusa.Rows.Count - 1

                ' Only rows of this account count; the period in column 1 chooses which Soll and
                ' Haben pair is filled.
                If ValueSaldo.AltKonto = DtlKontenlisteSusa.Rows(Monate).Item(0) Then

                    ' Periods 1 to 14 are handled; for each, debit comes from column 4 and credit
                    ' from column 5 with its sign reversed, e.g. a credit of "150" becomes -150. A
                    ' second row of the same account and period overwrites the first.
                    If DtlKontenlisteSusa.Rows(Monate).Item(1) = 1 Then
                        ValueSaldo.Soll01 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben01 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        ' The opening debit and credit are taken from any period row where they
                        ' are non-zero; a later row overwrites an earlier one.
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 2 Then
                        ValueSaldo.Soll02 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben02 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 3 Then
                        ValueSaldo.Soll03 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben03 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 4 Then
                        ValueSaldo.Soll04 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben04 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 5 Then
                        ValueSaldo.Soll05 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben05 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 6 Then
                        ValueSaldo.Soll06 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben06 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 7 Then
                        ValueSaldo.Soll07 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben07 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 8 Then
                        ValueSaldo.Soll08 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben08 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 9 Then
                        ValueSaldo.Soll09 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben09 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 10 Then
                        ValueSaldo.Soll10 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben10 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 11 Then
                        ValueSaldo.Soll11 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben11 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 12 Then
                        ValueSaldo.Soll12 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben12 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 13 Then
                        ValueSaldo.Soll13 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben13 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 14 Then
                        ValueSaldo.Soll14 = DtlKontenlisteSusa.Rows(Monate).Item(4)
                        ValueSaldo.Haben14 = DtlKontenlisteSusa.Rows(Monate).Item(5) * -1
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    ElseIf DtlKontenlisteSusa.Rows(Monate).Item(1) = 0 Then
                        If DtlKontenlisteSusa.Rows(Monate).Item(2) <> 0 Then
                            ValueSaldo.EbSoll = DtlKontenlisteSusa.Rows(Monate).Item(2)
                        End If
                        If DtlKontenlisteSusa.Rows(Monate).Item(3) <> 0 Then
                            ValueSaldo.EbHaben = DtlKontenlisteSusa.Rows(Monate).Item(3) * -1
                        End If
                    End If

                End If

            Next

            ' Opening credit is already negative, so the sum is the net opening balance, e.g. 500
            ' debit and -200 credit give 300.
            ValueSaldo.EbSaldo = Math.Round(ValueSaldo.EbSoll + ValueSaldo.EbHaben, 2)

            ValueSaldo.JvkzSoll = Math.Round(ValueSaldo.Soll01 + ValueSaldo.Soll02 + ValueSaldo.Soll03 + ValueSaldo.Soll04 _
                                            + ValueSaldo.Soll05 + ValueSaldo.Soll06 + ValueSaldo.Soll07 + ValueSaldo.Soll08 _
                                            + ValueSaldo.Soll09 + ValueSaldo.Soll10 + ValueSaldo.Soll11 + ValueSaldo.Soll12 _
                                            + ValueSaldo.Soll13 + ValueSaldo.Soll14, 2)

            ' Sum of the fourteen credit values, each already negative.
            ValueSaldo.JvkZHaben = Math.Round(ValueSaldo.Haben01 + ValueSaldo.Haben02 + ValueSaldo.Haben03 + ValueSaldo.Haben04 _
                                             + ValueSaldo.Haben05 + ValueSaldo.Haben06 + ValueSaldo.Haben07 + ValueSaldo.Haben08 _
                                             + ValueSaldo.Haben09 + ValueSaldo.Haben10 + ValueSaldo.Haben11 + ValueSaldo.Haben12 _
                                             + ValueSaldo.Haben13 + ValueSaldo.Haben14, 2)

            ' With the credit total negative, subtracting adds the amounts, e.g. debit 1000 and
            ' credit -400 give 1400.
            ValueSaldo.JahrBewegung = Math.Round(ValueSaldo.JvkzSoll - ValueSaldo.JvkZHaben, 2)

            ' Opening balance plus debit total plus the negative credit total, e.g. 300 + 1000 -
            ' 400 = 900.
            ValueSaldo.EndSaldo = Math.Round(ValueSaldo.EbSaldo + ValueSaldo.JvkzSoll + ValueSaldo.JvkZHaben, 2)

            ValueSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
            ValueSaldo.BuKr = "0"

            'Saldoliten in Datentypen splitten

            Dim ValueKontoTyp As String = ""

            ' The raw account times the person-account multiplier is tested against the new debtor
            ' range, then the creditor range; e.g. with multiplier 10, raw account 10001 gives
            ' 100010, which counts as debtor if it lies in the debtor range. Everything else is
            ' treated as a ledger account.
            If ValueSaldo.AltKonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And ValueSaldo.AltKonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                ValueKontoTyp = "D"
            ElseIf ValueSaldo.AltKonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And ValueSaldo.AltKonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                ValueKontoTyp = "K"
            Else
                ValueKontoTyp = "S"
            End If

            ' The account is then extended with the method and multiplier that match its type.
            If ValueKontoTyp = "D" Or ValueKontoTyp = "K" Then
                ValueSaldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, ValueSaldo.KONTO, faktoren.Multiplikator_Personenkonten)
                ValueSaldo.KONTO = ValueSaldo.KONTO
            ElseIf ValueKontoTyp = "S" Then
                ValueSaldo.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, ValueSaldo.KONTO, faktoren.Multiplikator_Sachkonten)
                ValueSaldo.KONTO = ValueSaldo.KONTO
            End If

            ' The list is chosen from the final KONTO: up to the ledger upper bound, within the
            ' debtor range, or from the creditor lower bound. A KONTO between these ranges fits no
            ' branch and is not added to any list.
            If ValueSaldo.KONTO <= faktoren.Neu_Skr_Bis_Sachkonten Then
                ListeSaldenSachkonten.Add(ValueSaldo)
            ElseIf ValueSaldo.KONTO >= faktoren.Neu_Skr_Von_Debitoren And ValueSaldo.KONTO <= faktoren.Neu_Skr_Bis_Debitoren Then
                ListeSaldenDebitoren.Add(ValueSaldo)
            ElseIf ValueSaldo.KONTO >= faktoren.Neu_Skr_Von_Kreditoren Then
                ListeSaldenKreditoren.Add(ValueSaldo)
            End If

        Next

        'Sortierung Sachkonten
        Dim sachkontosldsorted As IOrderedEnumerable(Of Parameter.Saldo) = _
                    ListeSaldenSachkonten.OrderBy(
                        Function(SaldoSachkonten As Parameter.Saldo) Convert.ToInt64(SaldoSachkonten.KONTO))
        ListeSaldenSachkonten = sachkontosldsorted.ToList()

        'Sortierung Debitoren
        Dim debitorensldsorted As IOrderedEnumerable(Of Parameter.Saldo) = _
                    ListeSaldenDebitoren.OrderBy(
                        Function(SaldoDebitoren As Parameter.Saldo) Convert.ToInt64(SaldoDebitoren.KONTO))
        ListeSaldenDebitoren = debitorensldsorted.ToList()

        'Sortierung Kreditoren
        Dim kreditorensldsorted As IOrderedEnumerable(Of Parameter.Saldo) = _
                    ListeSaldenKreditoren.OrderBy(
                        Function(SaldoKreditoren As Parameter.Saldo) Convert.ToInt64(SaldoKreditoren.KONTO))
        ListeSaldenKreditoren = kreditorensldsorted.ToList()

        ' Clears the counter label and progress bar after the balances are built.
        statusBar.SetTsLabel2("")
        statusBar.SetProgressValue(0)

        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Keeps the first row for each account text in DtlKontoNummern and removes all later
    ''' duplicates. Rows are collected first and removed after the loop, because removing rows while
    ''' enumerating the collection throws. Matching is on the exact text, so "0100" and "100" both
    ''' stay.
    ''' </summary>
    Private Sub DoppelteEntfernenKontoNummern()
        ' Used only as a set of seen account texts; the stored values are Nothing.
        Dim aFound As New Dictionary(Of String, Object)
        Dim aDuplicate As New List(Of DataRow)
        For Each r As DataRow In DtlKontoNummern.Rows
            Dim sDat As String = r.Item("Konto").ToString
            If aFound.ContainsKey(sDat) Then
                aDuplicate.Add(r)
            Else
                aFound.Add(sDat, Nothing)
            End If
        Next
        For Each r As DataRow In aDuplicate
            DtlKontoNummern.Rows.Remove(r)
        Next
    End Sub
    ''' <summary>
    ''' Hands all collected lists to the writer chosen for faktoren.ZalvoVo, so it belongs after
    ''' every reader has run. A new Kontenrahmen and new empty lists are passed for the categories
    ''' this import does not fill.
    ''' </summary>
    Public Sub DateienErstellen()

        ' Factory.GetAusgabe selects the writer from the settings value; the lists are passed as
        ' they are at this moment.
        Dim Ausgabe As IAusgabe = Factory.GetAusgabe(faktoren.ZalvoVo)
        Ausgabe.DoExport(faktoren, New Kontenrahmen,
                                 ListeStammSachkonten,
                                 ListeStammUnterkonten,
                                 ListeStammDebitoren,
                                 ListeStammKreditoren,
                                 ListeBuchung,
                                 ListeSaldenDebitoren,
                                 ListeSaldenKreditoren,
                                 ListeSaldenSachkonten,
                                 ListeOffenePosten, New List(Of Wirtschaftsgut), New List(Of Inventarentwicklung), New List(Of InventarBewegung), New List(Of Investitionsabzugsbetrag), New List(Of InvestitionsabzugsbetragInvZuordnung), New List(Of InvAhkAbzInv), New List(Of Mandantenstamm))

    End Sub

End Class
