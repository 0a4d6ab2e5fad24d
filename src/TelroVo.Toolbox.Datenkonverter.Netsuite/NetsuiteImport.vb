' Turns a folder of tab-separated accounting exports into in-memory master, ledger and balance
' records, and then hands them to an exporter. FaktorenImportieren has to run first, because every
' reader takes its account conversion, multipliers, fiscal-year dates and period filter from the
' shared faktoren object. OrdnerAuslesen empties the lists and finds the files by name. It passes
' each file's lines to the matching reader, which appends records to a shared list and then
' re-sorts that list. DateienErstellen is meant to run last. MandantenEinlesen works on its own:
' it reads company rows from a given path into DtlMandant.
Imports TelroVo.Toolbox.Common.Parameter
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Ausgabe

''' <summary>
''' Reads the tab-separated exports under faktoren.Path_Import into the public lists and hands them
''' to Ausgabe in DateienErstellen. Every reader skips the first line as a header row and uses fixed
''' 0-based column positions, so a column added or removed in an export shifts every field after it.
''' </summary>
Public Class NetsuiteImport

    'Allgemeine Dateneuinlese
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only when SkipKonten_Buchungen is set. A ledger line whose account comes back from
    ''' SkipKontoCheck as "0" is dropped.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Starts as a default instance and is replaced in FaktorenImportieren. All readers and
    ''' DateienErstellen read their settings from whichever instance is held here when they run.
    ''' </summary>
    Private faktoren As New Faktoren

    'Import Mandantenstamm
    Public DtlMandant As New DataTable

    'Variable deklarieren
    Public ListeStammDebitoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Filled only by KreditorenEinlesen. At the end of each file it is reassigned to a new sorted
    ''' list, so other code should re-read the field rather than keep an old reference.
    ''' </summary>
    Public ListeStammKreditoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Holds main accounts, including the main part of a split subaccount number. Subaccounts
    ''' themselves go into ListeStammUnterkonten.
    ''' </summary>
    Public ListeStammSachkonten As New List(Of Sachkonto)
    ''' <summary>
    ''' Filled only when a chart line's converted number splits into exactly two parts on "." and
    ''' the Unterkonto comes back marked "UK".
    ''' </summary>
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    ''' <summary>
    ''' Shared by all three ledger readers. Each one re-sorts the whole list by KONTO after
    ''' appending, so the final order spans G/L, receivable and payable lines together.
    ''' </summary>
    Public ListeBuchung As New List(Of Buchung)
    ''' <summary>
    ''' The three balance lists are filled by SaldenKonvertieren according to account number ranges.
    ''' Only the Sachkonten list is re-sorted afterwards.
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    ''' <summary>
    ''' Cleared in OrdnerAuslesen and passed to the exporter in DateienErstellen.
    ''' </summary>
    Private ListeOffenePosten As New List(Of OffenerPosten)
    ''' <summary>
    ''' Keeps only the first entry of the list. An empty list throws ArgumentOutOfRangeException,
    ''' and faktoren then keeps its previous value.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        faktoren = ListeFaktoren(0)
    End Sub

    ''' <summary>
    ''' The status bar label is set before each file is read. Application.DoEvents then lets the
    ''' form repaint during long reads, since the whole import runs on the calling (UI) thread.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)
        ' Used by the first three loops as Select Case bb = Name.Contains(...). The comparison
        ' gives True when the lower-cased file name contains the prefix, and only the Case True
        ' branch does any work.
        Dim bb As Boolean = True

        Dim ReadDateiInfo As FileInfo

        'Variable deklarieren
        Dim pathSachkonten As String
        Dim pathDebitoren As String
        Dim pathKreditoren As String
        Dim pathBuchung As String
        Dim pathSaldo As String

        ' Each reader list is replaced by the lines of the file currently being processed. Nothing
        ' carries over between files.
        Dim ListeOriginalSachKonten As New List(Of String)
        Dim ListeOriginalDebitoren As New List(Of String)
        Dim ListeOriginalKreditoren As New List(Of String)
        Dim ListeOriginalKontenblattDebitoren As New List(Of String)
        Dim ListeOriginalKontenblattKreditoren As New List(Of String)
        Dim ListeOriginalKontenblattSachkonten As New List(Of String)
        Dim ListeOriginalSalden As New List(Of String)

        'Markierung löschen, um das update richtig auszulesen
        ListeStammDebitoren.Clear()
        ' The readers only ever add. Without this clearing, a second import run would append to
        ' the records of the first run.
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()


        ' Only the value 1 reads anything. With 0, or any other value, the Select ends without a
        ' match, and every list stays empty after the clearing above.
        Select Case faktoren.Aufbereitung_Buchungssatz

            Case 1 ' Eine Datei

                'Ordner auslesen SACHKONTEN
                For Each pfad In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "accountslist*.txt")

                    ' GetFiles searches all subdirectories. Several matching files are each read
                    ' and appended in turn, and the Sachkonten list is re-sorted after each one.
                    ReadDateiInfo = New FileInfo(pfad)
                    Select Case bb = ReadDateiInfo.Name.ToLower.Contains("accountslist")

                        Case True

                            ' When the flag is off the file is still found but never opened, so
                            ' the list stays empty.
                            If faktoren.Chk_Sachkonten Then

                                statusBar.SetTsLabel1("Sachkonten")
                                Application.DoEvents()

                                ' FileInfo.ToString returns the path it was built from, which here
                                ' is the full path from GetFiles.
                                pathSachkonten = ReadDateiInfo.ToString

                                ' Any exception from reading the file or from SachkontenEinlesen
                                ' ends up in this catch with the same message. The loop then
                                ' continues with the next matching file.
                                Try

                                    'Datei einlesen
                                    ListeOriginalSachKonten = File.ReadAllLines(pathSachkonten, System.Text.Encoding.UTF8).ToList

                                    ' Row-level errors are handled inside the reader with their
                                    ' own OK/Cancel dialog. Only errors outside that row loop
                                    ' reach the catch below.
                                    SachkontenEinlesen(ListeOriginalSachKonten)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try

                            End If

                    End Select
                Next

                'Ordner auslesen DEBITOREN
                For Each pfad In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "receivable_master_data*.txt")

                    ReadDateiInfo = New FileInfo(pfad)
                    ' Same pattern as the chart loop. Customer master files are matched by
                    ' "receivable_master_data" and read only when Chk_Debitoren is set.
                    Select Case bb = ReadDateiInfo.Name.ToLower.Contains("receivable_master_data")

                        Case True

                            ' A disabled flag leaves ListeStammDebitoren empty for the export.
                            If faktoren.Chk_Debitoren Then

                                statusBar.SetTsLabel1("Debitoren")
                                Application.DoEvents()

                                pathDebitoren = ReadDateiInfo.ToString

                                Try

                                    'Datei einlesen
                                    ListeOriginalDebitoren = File.ReadAllLines(pathDebitoren, System.Text.Encoding.UTF8).ToList

                                    ' Rows that fail are reported inside the reader. The final
                                    ' sort there has no Try, so an account that is not an integer
                                    ' throws out to the catch below.
                                    DebitorenEinlesen(ListeOriginalDebitoren)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try

                            End If

                    End Select
                Next

                'Ordner auslesen KREDITOREN
                For Each pfad In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "payable_master_data*.txt")

                    ReadDateiInfo = New FileInfo(pfad)
                    ' Vendor master files are matched by "payable_master_data" and read only when
                    ' Chk_Kreditoren is set.
                    Select Case bb = ReadDateiInfo.Name.ToLower.Contains("payable_master_data")

                        Case True

                            If faktoren.Chk_Kreditoren Then

                                statusBar.SetTsLabel1("Kreditoren")
                                Application.DoEvents()

                                pathKreditoren = ReadDateiInfo.ToString

                                Try

                                    'Datei einlesen
                                    ListeOriginalKreditoren = File.ReadAllLines(pathKreditoren, System.Text.Encoding.UTF8).ToList

                                    ' As with the customers, a failure in the closing sort of
                                    ' KreditorenEinlesen surfaces here under the "Datei im
                                    ' Zugriff" message.
                                    KreditorenEinlesen(ListeOriginalKreditoren)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try

                            End If

                    End Select
                Next


                'Ordner auslesen BUCHUNGEN und SALDEN
                For Each pfad In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")

                    ' Every .txt file in the tree is checked against the cases in order, and the
                    ' first Case whose substring the name contains wins.
                    ' "receivable_master_data_1.txt" contains neither "receivables" nor
                    ' "payables", so master files pass through here untouched. A name holding both
                    ' "genledger" and "payables" would be read only as G/L.
                    ReadDateiInfo = New FileInfo(pfad)
                    Select Case True

                        ' General ledger lines go through KontenblattSachkontenKonvertieren into
                        ' ListeBuchung. They are controlled by the same Chk_Buchungen flag as the
                        ' receivable and payable ledgers.
                        Case ReadDateiInfo.Name.ToLower.Contains("genledger")

                            If faktoren.Chk_Buchungen Then

                                statusBar.SetTsLabel1("Buchungen Sachkonten")
                                Application.DoEvents()

                                pathBuchung = ReadDateiInfo.ToString

                                Try

                                    'Datei einlesen
                                    ListeOriginalKontenblattSachkonten = File.ReadAllLines(pathBuchung, System.Text.Encoding.UTF8).ToList

                                    ' Appends to the shared ListeBuchung and re-sorts it. Lines
                                    ' from files read later are added after this sort and then
                                    ' sorted again.
                                    KontenblattSachkontenKonvertieren(ListeOriginalKontenblattSachkonten)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try

                            End If


                        ' Customer ledger files use a different column layout from G/L files: the
                        ' account is in column 3, not column 0.
                        Case ReadDateiInfo.Name.ToLower.Contains("receivables")

                            If faktoren.Chk_Buchungen Then

                                statusBar.SetTsLabel1("Buchungen Debitoren")
                                Application.DoEvents()

                                pathBuchung = ReadDateiInfo.ToString

                                Try

                                    'Datei einlesen
                                    ListeOriginalKontenblattDebitoren = File.ReadAllLines(pathBuchung, System.Text.Encoding.UTF8).ToList

                                    ' Appends customer ledger lines to the same ListeBuchung as
                                    ' the G/L lines.
                                    KontenblattDebitoren(ListeOriginalKontenblattDebitoren)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try

                            End If


                        ' Vendor ledger files share the customer ledger column layout.
                        Case ReadDateiInfo.Name.ToLower.Contains("payables")

                            If faktoren.Chk_Buchungen Then

                                statusBar.SetTsLabel1("Buchungen Kreditoren")
                                Application.DoEvents()

                                pathBuchung = ReadDateiInfo.ToString

                                Try

                                    'Datei einlesen
                                    ListeOriginalKontenblattKreditoren = File.ReadAllLines(pathBuchung, System.Text.Encoding.UTF8).ToList

                                    ' Appends vendor ledger lines to ListeBuchung as well. Lines
                                    ' from the three kinds of ledger file end up mixed in one
                                    ' list.
                                    KontenblattKreditoren(ListeOriginalKontenblattKreditoren)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try
                            End If


                        ' Balance files are read only when Chk_Saldenlisten is set. The reader
                        ' splits their rows across the three Salden lists by account number range.
                        Case ReadDateiInfo.Name.ToLower.Contains("account_balances")

                            If faktoren.Chk_Saldenlisten Then

                                statusBar.SetTsLabel1("Salden")
                                Application.DoEvents()

                                pathSaldo = ReadDateiInfo.ToString

                                Try

                                    'Datei einlesen
                                    ListeOriginalSalden = File.ReadAllLines(pathSaldo, System.Text.Encoding.UTF8).ToList

                                    ' Rows that fall outside the fiscal years set in faktoren are
                                    ' skipped inside the reader without any message.
                                    SaldenKonvertieren(ListeOriginalSalden)

                                Catch ex As Exception

                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)

                                End Try

                            End If

                    End Select
                Next


            ' Nothing is read in this branch.
            Case 0 ' mehrere Dateien

        End Select

    End Sub


    ''' <summary>
    ''' Does not use faktoren. The folder is passed in, and each data row of each "company" file
    ''' becomes one row of DtlMandant.
    ''' </summary>
    Public Sub MandantenEinlesen(ByVal PathImportMandant As String)


        'Variable deklarieren
        Dim ReadDateiInfo As FileInfo
        Dim splitZeile As String()

        Dim ListeOriginalMandant As New List(Of String)

        Dim MandantStamm As New Mandantenstamm

        ' Only rows are cleared. The columns stay, so the table schema survives repeated calls.
        DtlMandant.Rows.Clear()

        ' The columns are created on the first call only. The presence of "Mandant" stands for the
        ' whole set of eleven columns, in the same order as the Rows.Add call below.
        If DtlMandant.Columns.Contains("Mandant") = False Then

            With DtlMandant
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Jahr", Type.GetType("System.String"))
                .Columns.Add("Kurzbez.", Type.GetType("System.String"))
                .Columns.Add("Strasse", Type.GetType("System.String"))
                .Columns.Add("Plz", Type.GetType("System.String"))
                .Columns.Add("Ort", Type.GetType("System.String"))
                .Columns.Add("Telefon", Type.GetType("System.String"))
                .Columns.Add("Fax", Type.GetType("System.String"))
                .Columns.Add("Hauswaehrung", Type.GetType("System.String"))
                .Columns.Add("WjBeginn", Type.GetType("System.String"))
                .Columns.Add("WjEnde", Type.GetType("System.String"))
            End With

        End If

        'Ordner auslesen Mandant
        For Each pfad In FileIO.FileSystem.GetFiles(PathImportMandant, FileIO.SearchOption.SearchAllSubDirectories, "company*.txt".ToLower())

            ' A file that matches the pattern is read in full before its rows are parsed.
            ReadDateiInfo = FileIO.FileSystem.GetFileInfo(pfad)

            If FileIO.FileSystem.GetName(pfad).ToLower.Contains("company") Then


                'Datei einlesen
                Dim einrow As String() = {ReadDateiInfo.ToString()}

                ' Path.Combine with a single element returns that path unchanged. The file is read
                ' with Encoding.Default, not the UTF8 used by the other readers.
                ListeOriginalMandant = File.ReadAllLines(Path.Combine(einrow), System.Text.Encoding.Default).ToList

            End If

            ' Starts at 1 to skip the header row. The loop runs for every file found, using the
            ' lines read for that file.
            For i = 1 To ListeOriginalMandant.Count - 1

                'Stammobjekte leeren
                If Not MandantStamm Is Nothing Then

                    MandantStamm = Nothing

                End If

                ' A fresh object for each row, so the values of one row never leak into the next.
                MandantStamm = New Mandantenstamm()


                'Daten einlesen
                Try

                    ' The separator literal is a tab character, the same one vbTab gives in the
                    ' other readers.
                    splitZeile = Split(ListeOriginalMandant(i), "	")

                    ' Rows with an empty first column, such as trailing blank lines, are skipped
                    ' without a message.
                    If String.IsNullOrEmpty(splitZeile(0)) Then

                        'nichts machen - weiterlesen

                    Else

                        'Daten auslesen
                        MandantStamm.Mandantennummer = splitZeile(0)
                        ' Column 7 with "FY" removed and leading spaces trimmed becomes the year.
                        ' For example, "FY 2023" gives "2023". The same column is also stored as
                        ' Url further down.
                        MandantStamm.Jahr = LTrim(Replace(splitZeile(7), "FY", ""))
                        MandantStamm.Kurzbezeichnung = splitZeile(2)
                        MandantStamm.Strasse = splitZeile(3)
                        MandantStamm.Plz = splitZeile(4)
                        MandantStamm.Ort = splitZeile(5)
                        ' Columns 9 and 10 are the highest indices read. A row with fewer than
                        ' eleven tab-separated fields throws IndexOutOfRange and goes to the
                        ' catch.
                        MandantStamm.Telefon1 = splitZeile(9)
                        MandantStamm.Fax = splitZeile(10)
                        MandantStamm.Email = splitZeile(6)
                        MandantStamm.Url = splitZeile(7)
                        ' Removes every capital "O" from the currency field. For example, "EURO"
                        ' becomes "EUR", and "EUR" stays as it is.
                        MandantStamm.Hauswaehrung = Replace(splitZeile(8), "O", "") 'O beseitigen, dass muss ein Fehler vorher sein
                        ' The fiscal year is always taken as the calendar year of Jahr. Jahr
                        ' "2023" gives WjBeginn "01.01.2023" and WjEnde "31.12.2023".
                        MandantStamm.WjBeginnTag = "01"
                        MandantStamm.WjBeginnMonat = "01"
                        MandantStamm.WjBeginnJahr = MandantStamm.Jahr
                        MandantStamm.WjBeginn = MandantStamm.WjBeginnTag & "." & MandantStamm.WjBeginnMonat & "." & MandantStamm.WjBeginnJahr
                        MandantStamm.WjEndeTag = "31"
                        MandantStamm.WjEndeMonat = "12"
                        MandantStamm.WjEndeJahr = MandantStamm.Jahr
                        MandantStamm.WjEnde = MandantStamm.WjEndeTag & "." & MandantStamm.WjEndeMonat & "." & MandantStamm.WjEndeJahr

                        'Daten in die DataTabelle schreiben
                        DtlMandant.Rows.Add(MandantStamm.Mandantennummer, MandantStamm.Jahr, MandantStamm.Kurzbezeichnung, MandantStamm.Strasse, MandantStamm.Plz, MandantStamm.Ort,
                                            MandantStamm.Telefon1, MandantStamm.Fax, MandantStamm.Hauswaehrung, MandantStamm.WjBeginn, MandantStamm.WjEnde)


                    End If


                Catch ex As Exception
                    ' Shows the first column of the faulty row. Only OK is offered, so parsing
                    ' always continues with the next row.
                    MessageBox.Show("Fehlerhafter Satzaufbau in Netsuitedatei: " + splitZeile(0), "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End Try

            Next

        Next

    End Sub

    ''' <summary>
    ''' The parameter has no type, so it is Object. Count and Item are bound at run time, and
    ''' anything that supports them works as input.
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeOriginalSachKonten)

        Dim splitZeile As String()
        Dim SachKontoStamm As New Sachkonto
        Dim UnterKontoStamm As New Unterkonto

        ' Index 0 is the header row, so data starts at 1. A file with only a header adds nothing.
        For i = 1 To ListeOriginalSachKonten.Count - 1

            Dim konto As String = ""

            'Stammobjekte leeren
            If Not SachKontoStamm Is Nothing Then

                SachKontoStamm = Nothing

            End If

            SachKontoStamm = New Sachkonto
            ' Both objects are recreated for every row. The list keeps references, so reusing one
            ' object would make all entries the same record.
            If Not UnterKontoStamm Is Nothing Then

                UnterKontoStamm = Nothing

            End If

            UnterKontoStamm = New Unterkonto

            Try

                'Daten einlesen

                splitZeile = Split(ListeOriginalSachKonten.Item(i), vbTab)

                ' Rows whose first column is not numeric, such as headings or blank lines, are
                ' skipped without a message.
                If IsNumeric(splitZeile(0)) Then


                    ' Multiplying the text by 1 forces a numeric conversion. Zero and negative
                    ' numbers are skipped, and Exit Try moves straight on to the next row.
                    If CDbl(splitZeile(0) * 1) < 1 Then
                        Exit Try
                    Else
                        'Daten auslesen
                        SachKontoStamm.SATZART = "K"
                        SachKontoStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                        SachKontoStamm.MANDANT = faktoren.Mandant_Nummer_Neu
                        ' The round trip through Double removes leading zeros. For example,
                        ' "004400" becomes "4400".
                        konto = CStr(CDbl(splitZeile(0) * 1))
                        ' The normalized number and the KrWechselAktiv flag go to KonverterKonto,
                        ' and its result becomes KONTO.
                        SachKontoStamm.KONTO = krUmleitungImport.KonverterKonto(konto, faktoren.KrWechselAktiv)
                        ' Passes the converted KONTO and Multiplikator_Sachkonten to the record's
                        ' own widening method, which runs before the subaccount split below.
                        SachKontoStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, SachKontoStamm.KONTO, faktoren.Multiplikator_Sachkonten)

                        'Sondenationen am Konto bzw. Kontoumleitung
                        SachKontoStamm.KONTO = SachKontoStamm.KONTO
                        ' Column 1 fills both the long name and the short name. Column 2 onward is
                        ' not read.
                        SachKontoStamm.BEZEICHNUNG = splitZeile(1)
                        SachKontoStamm.KURZBEZ = splitZeile(1)

                        ' Only a number with exactly one "." is treated as main account plus
                        ' subaccount. For example, "1200.5" gives KONTO "1200" and passes "5",
                        ' with the name, to UnterkontoSachkontoErmitteln. The main record's names
                        ' are then cleared, so the description stays with the subaccount.
                        Dim UnterKontoSplit() As String = Split(SachKontoStamm.KONTO, ".")
                        If UnterKontoSplit.Length = 2 Then

                            SachKontoStamm.KONTO = UnterKontoSplit(0)
                            UnterKontoStamm.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, UnterKontoSplit(1), SachKontoStamm.BEZEICHNUNG, UnterKontoSplit(0))

                            SachKontoStamm.KURZBEZ = ""
                            SachKontoStamm.BEZEICHNUNG = ""

                        End If

                        ' The main account is added whether or not the number was split.
                        ListeStammSachkonten.Add(SachKontoStamm)

                        ' An Unterkonto that the split did not fill in with SATZARTUKTO "UK" is
                        ' discarded, so unsplit rows add nothing here.
                        If UnterKontoStamm.SATZARTUKTO = "UK" Then

                            ListeStammUnterkonten.Add(UnterKontoStamm)

                        End If

                    End If

                Else


                End If

            Catch ex As Exception

                ' OK goes on with the next row. Cancel leaves the method at once, so the sort
                ' below is skipped and the list keeps its file order.
                Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(0) & vbNewLine & ex.Message, "Hinweis Kontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If erg = DialogResult.OK Then

                    'weiter 

                ElseIf erg = DialogResult.Cancel Then

                    'abbruch
                    Exit Sub

                End If

            End Try

        Next

        'Nach Kontonummer sortieren

        Try

            ' Convert.ToInt64 throws on any KONTO that is not pure integer text, such as one still
            ' holding a ".". The catch then reports unresolved subaccounts, and the list stays
            ' unsorted.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten Order By Convert.ToInt64(StammSachkonto.KONTO) Select StammSachkonto).ToList

        Catch ex As Exception

            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End Try



    End Sub

    ''' <summary>
    ''' Builds customer records from columns 0 and 2–8; column 1 is not read. The closing sort has
    ''' no Try, so a KONTO that is not an integer throws out to OrdnerAuslesen after all rows have
    ''' been added.
    ''' </summary>
    Private Sub DebitorenEinlesen(ByVal ListeOriginalDebitoren)


        Dim splitZeile As String()
        Dim DebitorenStamm As New Personenkonto

        ' Skips the header row at index 0.
        For i = 1 To ListeOriginalDebitoren.Count - 1

            Dim konto As String = ""

            'Stammobjekte leeren
            If Not DebitorenStamm Is Nothing Then

                DebitorenStamm = Nothing

            End If

            ' A new Personenkonto for each row, so each list entry is a separate record.
            DebitorenStamm = New Personenkonto


            Try

                'Daten einlesen

                splitZeile = Split(ListeOriginalDebitoren.Item(i), vbTab)

                ' Non-numeric account columns mark rows that are silently skipped.
                If IsNumeric(splitZeile(0)) Then


                    ' Account numbers below 1 are skipped, just as in the chart reader.
                    If CDbl(splitZeile(0) * 1) < 1 Then
                        Exit Try
                    Else

                        'Daten auslesen
                        DebitorenStamm.SATZART = "K"
                        DebitorenStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                        DebitorenStamm.MANDANT = faktoren.Mandant_Nummer_Neu
                        ' Leading zeros are removed by the Double round trip before the account
                        ' redirection is applied.
                        konto = CStr(CDbl(splitZeile(0) * 1))
                        DebitorenStamm.KONTO = krUmleitungImport.KonverterKonto(konto, faktoren.KrWechselAktiv)
                        ' Uses Multiplikator_Personenkonten, not the Sachkonten multiplier.
                        DebitorenStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, DebitorenStamm.KONTO, faktoren.Multiplikator_Personenkonten)

                        'Sondenationen am Konto bzw. Kontoumleitung
                        DebitorenStamm.KONTO = DebitorenStamm.KONTO
                        ' Column 2 is used for both the short name and the long name, and column 3
                        ' becomes the second name line.
                        DebitorenStamm.KURZBEZ = splitZeile(2)
                        DebitorenStamm.BEZEICHNUNG = splitZeile(2)
                        DebitorenStamm.BEZEICHNUNG2 = splitZeile(3)
                        DebitorenStamm.PLZ = splitZeile(4)
                        DebitorenStamm.ORT = splitZeile(5)
                        DebitorenStamm.Landname = splitZeile(6)
                        DebitorenStamm.USTID = splitZeile(7)
                        ' Column 8 is the highest index read. Rows with fewer than nine fields
                        ' throw and are reported through the OK/Cancel dialog.
                        DebitorenStamm.STEUERNUMMER = splitZeile(8)

                        ' Only rows with a numeric account number of at least 1 reach the list.
                        ListeStammDebitoren.Add(DebitorenStamm)

                    End If

                Else


                End If

            Catch ex As Exception

                ' Cancel leaves before the closing sort, so the records read so far stay in file
                ' order.
                Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(0) & vbNewLine & ex.Message, "Hinweis Kontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If erg = DialogResult.OK Then

                    'weiter 

                ElseIf erg = DialogResult.Cancel Then

                    'abbruch
                    Exit Sub

                End If

            End Try

        Next

        'Nach Kontonummer sortieren
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO) Select StammDebitoren).ToList

    End Sub

    ''' <summary>
    ''' Vendor master import with the same column layout and conversions as DebitorenEinlesen,
    ''' writing into ListeStammKreditoren. Any change to the column mapping has to be made in both
    ''' methods.
    ''' </summary>
    Private Sub KreditorenEinlesen(ByVal ListeOriginalKreditoren)

        Dim splitZeile As String()
        Dim KreditorenStamm As New Personenkonto

        ' Index 0 is the header and is skipped.
        For i = 1 To ListeOriginalKreditoren.Count - 1

            Dim konto As String = ""

            'Stammobjekte leeren
            If Not KreditorenStamm Is Nothing Then

                KreditorenStamm = Nothing

            End If

            KreditorenStamm = New Personenkonto

            Try

                'Daten einlesen

                splitZeile = Split(ListeOriginalKreditoren.Item(i), vbTab)

                If IsNumeric(splitZeile(0)) Then

                    ' Zero and negative account numbers are skipped via Exit Try.
                    If CDbl(splitZeile(0) * 1) < 1 Then
                        Exit Try
                    Else

                        'Daten auslesen
                        KreditorenStamm.SATZART = "K"
                        KreditorenStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                        KreditorenStamm.MANDANT = faktoren.Mandant_Nummer_Neu
                        ' Leading zeros are removed before KonverterKonto applies any redirection.
                        konto = CStr(CDbl(splitZeile(0) * 1))
                        KreditorenStamm.KONTO = krUmleitungImport.KonverterKonto(konto, faktoren.KrWechselAktiv)
                        ' The person-account multiplier applies here, as it does for customers.
                        KreditorenStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenStamm.KONTO, faktoren.Multiplikator_Personenkonten)

                        'Sondenationen am Konto bzw. Kontoumleitung
                        KreditorenStamm.KONTO = KreditorenStamm.KONTO
                        KreditorenStamm.KURZBEZ = splitZeile(2)
                        KreditorenStamm.BEZEICHNUNG = splitZeile(2)
                        KreditorenStamm.BEZEICHNUNG2 = splitZeile(3)
                        KreditorenStamm.PLZ = splitZeile(4)
                        KreditorenStamm.ORT = splitZeile(5)
                        KreditorenStamm.Landname = splitZeile(6)
                        KreditorenStamm.USTID = splitZeile(7)
                        ' Column 8 is the last field read, so rows need at least nine
                        ' tab-separated fields.
                        KreditorenStamm.STEUERNUMMER = splitZeile(8)


                        'Daten in die Liste hauen
                        ListeStammKreditoren.Add(KreditorenStamm)

                    End If

                Else

                End If


            Catch ex As Exception

                ' Cancel skips the remaining rows and the closing sort of ListeStammKreditoren.
                Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(0) & vbNewLine & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If erg = DialogResult.OK Then

                    'weiter 

                ElseIf erg = DialogResult.Cancel Then

                    'abbruch
                    Exit Sub

                End If

            End Try

        Next

        'Nach Kontonummer sortieren
        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO) Select StammKreditoren).ToList

    End Sub

    ''' <summary>
    ''' G/L lines use column 0 for the account, 3 for the date, 4 for the document number, 5 for the
    ''' text, 6 for the debit and 7 for the credit. The closing sort orders all of ListeBuchung by
    ''' Convert.ToInt64(KONTO), including lines added by the other ledger readers. It has no Try, so
    ''' a KONTO that is not an integer throws out to OrdnerAuslesen.
    ''' </summary>
    Private Sub KontenblattSachkontenKonvertieren(ByVal ListeOriginalKontenblattSachkonten)

        'Satzarten einlesen
        Dim splitZeile As String()
        Dim Buchungsstamm As New Buchung
        ' Recreated for every row. Only its UKTO_KONTONR and KONTO are copied into the booking,
        ' and only for split account numbers.
        Dim Unterkontostamm As New Unterkonto

        'Für jede Zeile
        For i = 1 To ListeOriginalKontenblattSachkonten.Count - 1

            'Stammobjekte leeren
            If Not Buchungsstamm Is Nothing Then

                Buchungsstamm = Nothing

            End If

            ' A new Buchung for each row, because ListeBuchung stores references.
            Buchungsstamm = New Buchung

            If Not Unterkontostamm Is Nothing Then

                Unterkontostamm = Nothing

            End If

            Unterkontostamm = New Unterkonto

            Try
                'Daten einlesen

                splitZeile = Split(ListeOriginalKontenblattSachkonten.Item(i), vbTab)

                ' Only rows whose first column is numeric become bookings. Other rows are skipped,
                ' and the same test in the catch keeps the dialog away for them.
                If IsNumeric(splitZeile(0)) Then

                    Buchungsstamm.SATZART = "B"
                    Buchungsstamm.MANDANT = faktoren.Mandant_Nummer_Neu
                    ' The raw account text is kept as AltKonto. Unlike the master readers, there
                    ' is no removal of leading zeros and no check for values below 1.
                    Buchungsstamm.AltKonto = splitZeile(0)


                    'Bevor etwas anderes erfolgt, checken, ob Altkonto übernommen werden soll
                    If faktoren.SkipKonten_Buchungen = True Then

                        ' SkipKontoCheck may replace AltKonto. A result of "0" drops the line
                        ' without a message.
                        Buchungsstamm.AltKonto = skipKontenImport.SkipKontoCheck(Buchungsstamm.AltKonto)

                        If Buchungsstamm.AltKonto = "0" Then

                            'nichts machen

                        Else

                            'Konto konvertieren
                            Buchungsstamm.KONTO = krUmleitungImport.KonverterKonto(Buchungsstamm.AltKonto, faktoren.KrWechselAktiv)
                            ' Uses the Sachkonto variant of the widening method with
                            ' Multiplikator_Sachkonten.
                            Buchungsstamm.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchungsstamm.KONTO, faktoren.Multiplikator_Sachkonten)

                            'Sondenationen am Konto bzw. Kontoumleitung
                            Buchungsstamm.KONTO = Buchungsstamm.KONTO

                            'Gegenbuchungen, wenn vorhanden
                            'Konto in Haupt- und UnterKonto splitten

                            Dim UnterKontoSplit() As String = Split(Buchungsstamm.KONTO, ".")

                            ' A converted number with exactly one "." is resolved through
                            ' UnterkontoBuchungErmitteln. The booking takes its main KONTO and its
                            ' subaccount number from that lookup, not from the split parts.
                            If UnterKontoSplit.Length = 2 Then

                                Unterkontostamm.UnterkontoBuchungErmitteln(UnterKontoSplit(0), UnterKontoSplit(1))

                                Buchungsstamm.UKONTO_KONTO = Unterkontostamm.UKTO_KONTONR
                                Buchungsstamm.KONTO = Unterkontostamm.KONTO

                            Else

                            End If

                            ' The date text is stored unchanged. The Date.Parse calls below use
                            ' the current culture, so a date the culture cannot read throws and
                            ' goes to the catch.
                            Buchungsstamm.BELEGDATUM = splitZeile(3)
                            Buchungsstamm.BUCHUNGSDATUMTAG = splitZeile(3)
                            ' The fiscal-year month comes from Wj_Beginn and the posting date. The
                            ' period filter at the end depends on it.
                            Buchungsstamm.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsstamm.BUCHUNGSDATUMTAG)
                            Buchungsstamm.KaldenderJahrMonat = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Month
                            Buchungsstamm.KaldenderJahrJahr = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Year
                            Buchungsstamm.BELEGNR = splitZeile(4)
                            ' All double quotes are removed from the text, and the result is
                            ' wrapped in one pair. For example, Rent "May" becomes "Rent May".
                            Buchungsstamm.BUCHUNGSTEXT = """" & Replace(splitZeile(5), """", "") & """"

                            'Debit Credit
                            If IsNumeric(splitZeile(6)) Then

                                Buchungsstamm.BetragSoll = CDbl(splitZeile(6))

                            Else

                                ' An empty or non-numeric debit field counts as 0. The same goes
                                ' for the credit field below.
                                Buchungsstamm.BetragSoll = 0.00

                            End If

                            If IsNumeric(splitZeile(7)) Then

                                Buchungsstamm.BetragHaben = CDbl(splitZeile(7))

                            Else

                                Buchungsstamm.BetragHaben = 0.00

                            End If

                            ' Debit minus credit, rounded to two places. For example, debit 0 and
                            ' credit 150.5 give −150.5, and debit 100.004 with credit 0 gives 100.
                            Buchungsstamm.BETRAG = Math.Round(Buchungsstamm.BetragSoll - Buchungsstamm.BetragHaben, 2)
                            ' Every line gets the configured clearing account as its counter
                            ' account and posting key 4.
                            Buchungsstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                            Buchungsstamm.BUCHUNGSSL = 4

                            ' Keeps only lines whose fiscal month lies within
                            ' PeriodeVon..PeriodeBis, inclusive. With a range of 1 to 3, month 3
                            ' is kept and month 4 is dropped. And evaluates both sides.
                            If Convert.ToInt32(Buchungsstamm.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchungsstamm.WjMonat) * 1 <= faktoren.PeriodeBis Then

                                ListeBuchung.Add(Buchungsstamm)

                            End If

                        End If

                    Else

                        'Konto konvertieren
                        Buchungsstamm.KONTO = krUmleitungImport.KonverterKonto(Buchungsstamm.AltKonto, faktoren.KrWechselAktiv)
                        ' Without the skip list, the same steps run on the raw AltKonto. Any
                        ' change to the skip branch above has to be repeated in this copy.
                        Buchungsstamm.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchungsstamm.KONTO, faktoren.Multiplikator_Sachkonten)

                        'Sondenationen am Konto bzw. Kontoumleitung
                        Buchungsstamm.KONTO = Buchungsstamm.KONTO

                        'Gegenbuchungen, wenn vorhanden
                        'Konto in Haupt- und UnterKonto splitten

                        Dim UnterKontoSplit() As String = Split(Buchungsstamm.KONTO, ".")

                        ' Same subaccount lookup as in the skip branch.
                        If UnterKontoSplit.Length = 2 Then

                            Unterkontostamm.UnterkontoBuchungErmitteln(UnterKontoSplit(0), UnterKontoSplit(1))

                            Buchungsstamm.UKONTO_KONTO = Unterkontostamm.UKTO_KONTONR
                            Buchungsstamm.KONTO = Unterkontostamm.KONTO

                        Else

                        End If

                        Buchungsstamm.BELEGDATUM = splitZeile(3)
                        Buchungsstamm.BUCHUNGSDATUMTAG = splitZeile(3)
                        Buchungsstamm.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsstamm.BUCHUNGSDATUMTAG)
                        Buchungsstamm.KaldenderJahrMonat = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Month
                        Buchungsstamm.KaldenderJahrJahr = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Year
                        Buchungsstamm.BELEGNR = splitZeile(4)
                        ' Removes the quotes and wraps the text, as in the skip branch.
                        Buchungsstamm.BUCHUNGSTEXT = """" & Replace(splitZeile(5), """", "") & """"

                        'Debit Credit
                        If IsNumeric(splitZeile(6)) Then

                            Buchungsstamm.BetragSoll = CDbl(splitZeile(6))

                        Else

                            Buchungsstamm.BetragSoll = 0.00

                        End If

                        If IsNumeric(splitZeile(7)) Then

                            Buchungsstamm.BetragHaben = CDbl(splitZeile(7))

                        Else

                            Buchungsstamm.BetragHaben = 0.00

                        End If

                        ' Same signed amount, debit minus credit, rounded to two places.
                        Buchungsstamm.BETRAG = Math.Round(Buchungsstamm.BetragSoll - Buchungsstamm.BetragHaben, 2)
                        Buchungsstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                        Buchungsstamm.BUCHUNGSSL = 4

                        ' Same inclusive fiscal-period filter as in the skip branch.
                        If Convert.ToInt32(Buchungsstamm.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchungsstamm.WjMonat) * 1 <= faktoren.PeriodeBis Then

                            ListeBuchung.Add(Buchungsstamm)

                        End If

                    End If

                Else

                    'nichts machen

                End If

            Catch ex As Exception

                ' Rows with an empty first column are skipped without a message, and so are
                ' failing rows whose first column is not numeric. Only numeric accounts get the
                ' dialog.
                If String.IsNullOrEmpty(splitZeile(0)) Then

                    'nichts machen - weiterlesen
                    Continue For

                Else

                    If IsNumeric(splitZeile(0)) Then

                        ' OK moves on to the next row. Cancel leaves the method before the closing
                        ' sort of ListeBuchung.
                        Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(0) & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                        If erg = DialogResult.OK Then

                            'weiter 

                        ElseIf erg = DialogResult.Cancel Then

                            'abbruch
                            Exit Sub

                        End If

                    Else

                        'nichts machen

                    End If


                End If


            End Try

        Next

        'Nach Kontonummer sortieren
        ListeBuchung = (From KontoBuchung In ListeBuchung Order By Convert.ToInt64(KontoBuchung.KONTO) Select KontoBuchung).ToList

    End Sub

    ''' <summary>
    ''' Customer ledger lines use column 3 for the account, 5 for the date, 6 for the document
    ''' number, 7 for the text, 8 for the debit and 9 for the credit. No subaccount split is done
    ''' here. The results go into the shared ListeBuchung, which is re-sorted at the end exactly as
    ''' in the G/L reader.
    ''' </summary>
    Private Sub KontenblattDebitoren(ByVal ListeOriginalKontenblattDebitoren)

        'Satzarten einlesen
        Dim splitZeile As String()


        'Für jede Zeile
        For i = 1 To ListeOriginalKontenblattDebitoren.Count - 1

            ' A new Buchung is created for each row and stored by reference in ListeBuchung.
            Dim Buchungsstamm As Buchung = New Buchung

            'Stammobjekte leeren
            If Not Buchungsstamm Is Nothing Then

                Buchungsstamm = Nothing

            End If

            Buchungsstamm = New Buchung

            Try
                'Daten einlesen

                splitZeile = Split(ListeOriginalKontenblattDebitoren.Item(i), vbTab)

                ' The numeric test is on column 3. A row with fewer than four fields throws here
                ' and is skipped by the length guard in the catch.
                If IsNumeric(splitZeile(3)) Then

                    Buchungsstamm.SATZART = "B"
                    Buchungsstamm.MANDANT = faktoren.Mandant_Nummer_Neu

                    ' The raw text in column 3 becomes AltKonto, before any skip check or
                    ' conversion.
                    Buchungsstamm.AltKonto = splitZeile(3)

                    'Bevor etwas anderes erfolgt, checken, ob Altkonto übernommen werden soll
                    If faktoren.SkipKonten_Buchungen = True Then

                        ' A result of "0" from SkipKontoCheck drops the line without a message.
                        Buchungsstamm.AltKonto = skipKontenImport.SkipKontoCheck(Buchungsstamm.AltKonto)

                        If Buchungsstamm.AltKonto = "0" Then

                            'nichts machen

                        Else

                            'Konto konvertieren
                            Buchungsstamm.KONTO = krUmleitungImport.KonverterKonto(Buchungsstamm.AltKonto, faktoren.KrWechselAktiv)
                            ' Uses the person-account widening method with
                            ' Multiplikator_Personenkonten.
                            Buchungsstamm.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchungsstamm.KONTO, faktoren.Multiplikator_Personenkonten)


                            Buchungsstamm.BELEGDATUM = splitZeile(5)
                            Buchungsstamm.BUCHUNGSDATUMTAG = splitZeile(5)
                            ' The fiscal month comes from Wj_Beginn and the date in column 5.
                            ' Date.Parse uses the current culture.
                            Buchungsstamm.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsstamm.BUCHUNGSDATUMTAG)
                            Buchungsstamm.KaldenderJahrMonat = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Month
                            Buchungsstamm.KaldenderJahrJahr = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Year
                            Buchungsstamm.BELEGNR = splitZeile(6)
                            ' Removes the quotes and wraps the text, as the G/L reader does.
                            Buchungsstamm.BUCHUNGSTEXT = """" & Replace(splitZeile(7), """", "") & """"

                            'Debit Credit
                            If IsNumeric(splitZeile(8)) Then

                                Buchungsstamm.BetragSoll = CDbl(splitZeile(8))

                            Else

                                ' A missing or non-numeric debit or credit counts as 0.
                                Buchungsstamm.BetragSoll = 0.00

                            End If

                            If IsNumeric(splitZeile(9)) Then

                                Buchungsstamm.BetragHaben = CDbl(splitZeile(9))

                            Else

                                Buchungsstamm.BetragHaben = 0.00

                            End If

                            ' Signed amount: debit minus credit, rounded to two places.
                            Buchungsstamm.BETRAG = Math.Round(Buchungsstamm.BetragSoll - Buchungsstamm.BetragHaben, 2)
                            ' Counter account and posting key are the same fixed values used for
                            ' G/L lines.
                            Buchungsstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                            Buchungsstamm.BUCHUNGSSL = 4


                            ' Inclusive filter on the fiscal month against PeriodeVon..PeriodeBis.
                            If Convert.ToInt32(Buchungsstamm.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchungsstamm.WjMonat) * 1 <= faktoren.PeriodeBis Then

                                ListeBuchung.Add(Buchungsstamm)

                            End If

                        End If

                    Else

                        'Konto konvertieren
                        Buchungsstamm.KONTO = krUmleitungImport.KonverterKonto(Buchungsstamm.AltKonto, faktoren.KrWechselAktiv)
                        ' Without the skip list, the same conversion and field mapping run as in
                        ' the branch above. The two copies have to be kept in step.
                        Buchungsstamm.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchungsstamm.KONTO, faktoren.Multiplikator_Personenkonten)


                        Buchungsstamm.BELEGDATUM = splitZeile(5)
                        Buchungsstamm.BUCHUNGSDATUMTAG = splitZeile(5)
                        Buchungsstamm.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsstamm.BUCHUNGSDATUMTAG)
                        Buchungsstamm.KaldenderJahrMonat = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Month
                        Buchungsstamm.KaldenderJahrJahr = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Year
                        Buchungsstamm.BELEGNR = splitZeile(6)
                        Buchungsstamm.BUCHUNGSTEXT = """" & Replace(splitZeile(7), """", "") & """"

                        'Debit Credit
                        If IsNumeric(splitZeile(8)) Then

                            Buchungsstamm.BetragSoll = CDbl(splitZeile(8))

                        Else

                            Buchungsstamm.BetragSoll = 0.00

                        End If

                        If IsNumeric(splitZeile(9)) Then

                            Buchungsstamm.BetragHaben = CDbl(splitZeile(9))

                        Else

                            Buchungsstamm.BetragHaben = 0.00

                        End If

                        ' Same debit-minus-credit amount, rounded to two places.
                        Buchungsstamm.BETRAG = Math.Round(Buchungsstamm.BetragSoll - Buchungsstamm.BetragHaben, 2)
                        Buchungsstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                        Buchungsstamm.BUCHUNGSSL = 4


                        ' Same inclusive period filter as in the skip branch.
                        If Convert.ToInt32(Buchungsstamm.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchungsstamm.WjMonat) * 1 <= faktoren.PeriodeBis Then

                            ListeBuchung.Add(Buchungsstamm)

                        End If

                    End If


                Else

                    'nichts machen

                End If

            Catch ex As Exception

                ' OrElse checks the length first, so a two-field row is skipped without indexing
                ' past the end of the array. An empty account column is skipped the same way.
                If splitZeile.Length < 4 OrElse String.IsNullOrEmpty(splitZeile(3)) Then

                    'nichts machen - weiterlesen
                    Continue For

                Else

                    If IsNumeric(splitZeile(3)) Then

                        ' Only failing rows with a numeric account show the dialog. Cancel leaves
                        ' before the closing sort.
                        Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(3) & vbNewLine & ex.Message, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                        If erg = DialogResult.OK Then

                            'weiter 

                        ElseIf erg = DialogResult.Cancel Then

                            'abbruch
                            Exit Sub

                        End If

                    Else

                        'nichts machen

                    End If


                End If

            End Try

        Next

        'Nach Kontonummer sortieren
        ListeBuchung = (From KontoBuchung In ListeBuchung Order By Convert.ToInt64(KontoBuchung.KONTO) Select KontoBuchung).ToList

    End Sub

    ''' <summary>
    ''' Vendor ledger lines have the same column layout and conversions as KontenblattDebitoren and
    ''' go into the same ListeBuchung. The closing sort again covers every booking collected so far.
    ''' </summary>
    Private Sub KontenblattKreditoren(ByVal ListeOriginalKontenblattKreditoren)

        'Satzarten einlesen
        Dim splitZeile As String()


        'Für jede Zeile
        For i = 1 To ListeOriginalKontenblattKreditoren.Count - 1

            ' A new Buchung is created for each row and stored by reference.
            Dim Buchungsstamm As Buchung = New Buchung

            'Stammobjekte leeren
            If Not Buchungsstamm Is Nothing Then

                Buchungsstamm = Nothing

            End If

            Buchungsstamm = New Buchung

            Try
                'Daten einlesen

                splitZeile = Split(ListeOriginalKontenblattKreditoren.Item(i), vbTab)

                ' Column 3 has to be numeric. Short rows throw and are filtered out by the length
                ' guard in the catch.
                If IsNumeric(splitZeile(3)) Then

                    Buchungsstamm.SATZART = "B"
                    Buchungsstamm.MANDANT = faktoren.Mandant_Nummer_Neu
                    Buchungsstamm.AltKonto = splitZeile(3)

                    'Bevor etwas anderes erfolgt, checken, ob Altkonto übernommen werden soll
                    If faktoren.SkipKonten_Buchungen = True Then

                        ' SkipKontoCheck returning "0" drops the line.
                        Buchungsstamm.AltKonto = skipKontenImport.SkipKontoCheck(Buchungsstamm.AltKonto)

                        If Buchungsstamm.AltKonto = "0" Then

                            'nichts machen

                        Else

                            'Konto konvertieren
                            Buchungsstamm.KONTO = krUmleitungImport.KonverterKonto(Buchungsstamm.AltKonto, faktoren.KrWechselAktiv)
                            ' Person-account widening with Multiplikator_Personenkonten, as for
                            ' customers.
                            Buchungsstamm.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchungsstamm.KONTO, faktoren.Multiplikator_Personenkonten)


                            Buchungsstamm.BELEGDATUM = splitZeile(5)
                            Buchungsstamm.BUCHUNGSDATUMTAG = splitZeile(5)
                            ' The fiscal month comes from Wj_Beginn and the date in column 5.
                            Buchungsstamm.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsstamm.BUCHUNGSDATUMTAG)
                            Buchungsstamm.KaldenderJahrMonat = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Month
                            Buchungsstamm.KaldenderJahrJahr = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Year
                            Buchungsstamm.BELEGNR = splitZeile(6)
                            Buchungsstamm.BUCHUNGSTEXT = """" & Replace(splitZeile(7), """", "") & """"

                            'Debit Credit
                            If IsNumeric(splitZeile(8)) Then

                                Buchungsstamm.BetragSoll = CDbl(splitZeile(8))

                            Else

                                Buchungsstamm.BetragSoll = 0.00

                            End If

                            If IsNumeric(splitZeile(9)) Then

                                Buchungsstamm.BetragHaben = CDbl(splitZeile(9))

                            Else

                                Buchungsstamm.BetragHaben = 0.00

                            End If

                            ' Debit minus credit, rounded to two places.
                            Buchungsstamm.BETRAG = Math.Round(Buchungsstamm.BetragSoll - Buchungsstamm.BetragHaben, 2)
                            Buchungsstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                            Buchungsstamm.BUCHUNGSSL = 4


                            ' Inclusive fiscal-period filter.
                            If Convert.ToInt32(Buchungsstamm.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchungsstamm.WjMonat) * 1 <= faktoren.PeriodeBis Then

                                ListeBuchung.Add(Buchungsstamm)

                            End If

                        End If

                    Else

                        'Konto konvertieren
                        Buchungsstamm.KONTO = krUmleitungImport.KonverterKonto(Buchungsstamm.AltKonto, faktoren.KrWechselAktiv)
                        ' Copy of the skip branch without the skip check, so both copies need the
                        ' same edits.
                        Buchungsstamm.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchungsstamm.KONTO, faktoren.Multiplikator_Personenkonten)


                        Buchungsstamm.BELEGDATUM = splitZeile(5)
                        Buchungsstamm.BUCHUNGSDATUMTAG = splitZeile(5)
                        Buchungsstamm.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsstamm.BUCHUNGSDATUMTAG)
                        Buchungsstamm.KaldenderJahrMonat = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Month
                        Buchungsstamm.KaldenderJahrJahr = Date.Parse(Buchungsstamm.BUCHUNGSDATUMTAG).Year
                        Buchungsstamm.BELEGNR = splitZeile(6)
                        Buchungsstamm.BUCHUNGSTEXT = """" & Replace(splitZeile(7), """", "") & """"

                        'Debit Credit
                        If IsNumeric(splitZeile(8)) Then

                            Buchungsstamm.BetragSoll = CDbl(splitZeile(8))

                        Else

                            Buchungsstamm.BetragSoll = 0.00

                        End If

                        If IsNumeric(splitZeile(9)) Then

                            Buchungsstamm.BetragHaben = CDbl(splitZeile(9))

                        Else

                            Buchungsstamm.BetragHaben = 0.00

                        End If

                        ' Same signed, rounded amount as above.
                        Buchungsstamm.BETRAG = Math.Round(Buchungsstamm.BetragSoll - Buchungsstamm.BetragHaben, 2)
                        Buchungsstamm.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                        Buchungsstamm.BUCHUNGSSL = 4


                        ' Same inclusive period filter.
                        If Convert.ToInt32(Buchungsstamm.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchungsstamm.WjMonat) * 1 <= faktoren.PeriodeBis Then

                            ListeBuchung.Add(Buchungsstamm)

                        End If

                    End If


                Else

                    'nichts machen

                End If
            Catch ex As Exception
                ' Rows shorter than four fields, or with an empty account column, are skipped
                ' without a message.
                If splitZeile.Length < 4 OrElse String.IsNullOrEmpty(splitZeile(3)) Then

                    'nichts machen - weiterlesen
                    Continue For

                Else

                    If IsNumeric(splitZeile(3)) Then

                        ' Cancel leaves before the closing sort of ListeBuchung.
                        Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(3) & vbNewLine & ex.Message, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                        If erg = DialogResult.OK Then

                            'weiter 

                        ElseIf erg = DialogResult.Cancel Then

                            'abbruch
                            Exit Sub

                        End If

                    Else

                        'nichts machen

                    End If


                End If


            End Try

        Next

        'Nach Kontonummer sortieren
        ListeBuchung = (From KontoBuchung In ListeBuchung Order By Convert.ToInt64(KontoBuchung.KONTO) Select KontoBuchung).ToList

    End Sub

    ''' <summary>
    ''' Balance rows use column 0 for the account, 1 for the name, 2 for the last posting date, 5/6
    ''' for the JvkzSoll/JvkZHaben amounts and 7/8 for the year debit and credit. There is no
    ''' numeric pre-check, so any header or faulty row after index 0 goes through the OK/Cancel
    ''' dialog. Only the Sachkonten list is sorted at the end.
    ''' </summary>
    Private Sub SaldenKonvertieren(ByVal ListeOriginalSalden)

        'Satzarten einlesen
        Dim splitZeile As String()


        'Für jede Zeile
        For i = 1 To ListeOriginalSalden.Count - 1

            ' Reset for every row, so no values carry over from the previous line.
            Dim konto As String = ""
            Dim wjEnde As String = ""
            Dim wjBeginn As String = ""

            Dim SaldoStamm As New Saldo

            'Stammobjekte leeren
            If Not SaldoStamm Is Nothing Then

                SaldoStamm = Nothing

            End If

            ' The Saldo is created again after the split below. Either way, every row gets its own
            ' object.
            SaldoStamm = New Saldo

            Try
                'Daten einlesen

                splitZeile = Split(ListeOriginalSalden.Item(i), vbTab)

                SaldoStamm = New Saldo

                SaldoStamm.SATZART = "B"
                ' Every balance is dated at the fiscal year end set in faktoren.
                SaldoStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                SaldoStamm.MANDANT = faktoren.Mandant_Nummer_Neu
                konto = splitZeile(0)
                ' The account text goes to KonverterKonto as it is, without removing leading
                ' zeros.
                SaldoStamm.KONTO = krUmleitungImport.KonverterKonto(konto, faktoren.KrWechselAktiv)
                ' Uses the Susa variant of the widening method with Multiplikator_Sachkonten.
                SaldoStamm.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, SaldoStamm.KONTO, faktoren.Multiplikator_Sachkonten)

                'Sondenationen am Konto bzw. Kontoumleitung
                SaldoStamm.KONTO = SaldoStamm.KONTO

                SaldoStamm.BEZEICHNUNG = splitZeile(1)
                ' BuKr is always "0" for imported balances.
                SaldoStamm.BuKr = "0"
                SaldoStamm.DatumGebuchtHoechst = splitZeile(2)

                ' Only the years of Wj_Beginn and Wj_Ende are compared. The strings are converted
                ' to numbers in the comparisons below.
                wjEnde = Date.Parse(faktoren.Wj_Ende).Year.ToString
                wjBeginn = Date.Parse(faktoren.Wj_Beginn).Year.ToString

                ' Rows last posted before the fiscal start year are skipped. For example, a date
                ' of 15.03.2022 against Wj_Beginn 01.01.2023 gives 2022 < 2023.
                If Date.Parse(SaldoStamm.DatumGebuchtHoechst).Year < wjBeginn Then

                    Continue For

                Else

                    'nichts machen - nur WICHTIG
                End If


                ' Rows last posted after the fiscal end year are skipped as well, so only dates
                ' between the two years, inclusive, remain.
                If Date.Parse(SaldoStamm.DatumGebuchtHoechst).Year > wjEnde Then

                    Continue For

                Else

                    'nichts machen - nur WICHTIG
                End If

                ' Credit columns are negated so that the sums can simply be added. A credit of
                ' "250" is stored as −250.
                SaldoStamm.JvkzSoll = CDbl(splitZeile(5))
                SaldoStamm.JvkZHaben = CDbl(splitZeile(6)) * -1

                ' The year debit and credit are stored the same way, with the credit negated.
                SaldoStamm.SaldoJahrSoll = CDbl(splitZeile(7))
                SaldoStamm.SaldoJahrHaben = CDbl(splitZeile(8)) * -1

                'jahresbewegung ermitteln
                SaldoStamm.JahrBewegung = Math.Round(SaldoStamm.JvkzSoll + SaldoStamm.JvkZHaben, 2)


                'Aufteilung der Salden nach Konten
                If CDbl(SaldoStamm.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten Then

                    ' Accounts at or below Neu_Skr_Bis_Sachkonten are general-ledger balances. For
                    ' example, with bounds 9999, 69999 and 70000, account 1200 goes here, 10000
                    ' goes to customers and 70000 goes to vendors. An account that lies between
                    ' Neu_Skr_Von_Kreditoren and Neu_Skr_Bis_Debitoren inclusive matches none of
                    ' the branches and is dropped.
                    ListeSaldenSachkonten.Add(SaldoStamm)

                ElseIf CDbl(SaldoStamm.KONTO) < faktoren.Neu_Skr_Von_Kreditoren And CDbl(SaldoStamm.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten Then

                    ' Customers are the accounts strictly between Neu_Skr_Bis_Sachkonten and
                    ' Neu_Skr_Von_Kreditoren.
                    ListeSaldenDebitoren.Add(SaldoStamm)

                ElseIf CDbl(SaldoStamm.KONTO) > faktoren.Neu_Skr_Bis_Debitoren Then

                    ' Vendors are the accounts strictly above Neu_Skr_Bis_Debitoren. This list is
                    ' not re-sorted afterwards.
                    ListeSaldenKreditoren.Add(SaldoStamm)

                End If

            Catch ex As Exception

                ' OK moves on to the next row. Cancel leaves before the Sachkonten balances are
                ' sorted.
                Dim erg As DialogResult = MessageBox.Show("Fehler bei Konto: " & splitZeile(0) & vbNewLine & ex.Message, "Hinweis Saldenliste", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If erg = DialogResult.OK Then

                    'weiter 

                ElseIf erg = DialogResult.Cancel Then

                    'abbruch
                    Exit Sub

                End If

            End Try

        Next

        'Nach Kontonummer sortieren
        ListeSaldenSachkonten = (From SaldoSachkonten In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO) Select SaldoSachkonten).ToList


    End Sub

    ''' <summary>
    ''' Sends every collected list to the exporter that matches faktoren.ZalvoVo. It should run
    ''' after OrdnerAuslesen, because it only passes the current contents of the fields.
    ''' </summary>
    Public Sub DateienErstellen()

        ' The Factory picks the IAusgabe implementation from the ZalvoVo setting of the currently
        ' loaded faktoren.
        Dim Ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)
        ' A new Kontenrahmen, new empty lists for the asset-related parameters and an empty
        ' Mandantenstamm list are passed, so this importer supplies no data for them.
        ' ListeOffenePosten is passed as it stands.
        Ausgabe.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))

    End Sub

    'ENDE FUNKTIONEN########################################################################################################'

End Class
