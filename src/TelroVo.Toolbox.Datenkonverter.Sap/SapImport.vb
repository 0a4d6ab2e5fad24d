' Reads tab-separated SAP export files for customers, vendors and general ledger accounts from an
' import folder and turns them into account master lists for an output writer. A caller first
' supplies the settings through FaktorenImportieren; OrdnerAuslesen then clears all lists, walks
' the folder and routes each matching file to one of three row parsers; DateienErstellen finally
' hands the filled lists to the exporter chosen by the settings. The three parsers follow one
' pattern: skip a fixed header block, split each line on tabs, skip rows whose second field is not
' numeric, and copy fixed column positions onto new account objects. Row errors are shown in a
' message box whose Cancel button stops reading the rest of that file.
Imports System.IO
Imports System.Text
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.Windows.Forms

''' <summary>
''' Holds the settings and all result lists as instance state, so one instance carries one import
''' run from reading through export.
''' </summary>
Public Class SapImport
    Public krUmleitungImport As New KrUmleitungImport
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Settings for the run, read by every parser for the import path, file switches, target client
    ''' number, fiscal year start, account-number switch and multipliers. It stays a default
    ''' instance until FaktorenImportieren replaces it.
    ''' </summary>
    Private faktoren As New Faktoren
    Public ListeStammDebitoren As New List(Of Personenkonto)
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    Public ListeBuchung As New List(Of Buchung)
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    Private ListeOffenePosten As New List(Of OffenerPosten)

    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))
        ' Only the first entry is used; an empty list throws on this index access, and any further
        ' entries are ignored.
        faktoren = ListeFaktoren(0)
    End Sub


    ''' <summary>
    ''' Fills the master lists from every file under the import folder, passing each file's lines to
    ''' the parser that matches its name; the status bar label shows which kind is being read.
    ''' </summary>
    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)

        Dim StrDatei As String = ""
        Dim ListeSachkonten As New List(Of String)
        Dim ListeDebitoren As New List(Of String)
        Dim ListeKreditoren As New List(Of String)
        ' Clearing first makes each run start from empty lists; without it a second run would
        ' append the same accounts again.
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        ' Subfolders are searched too, so matching files at any depth are imported, each in the
        ' order the file system returns them.
        For Each object1 As String In My.Computer.FileSystem.GetFiles(
            faktoren.Path_Import,
            Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.*")
            Dim fi As New System.IO.FileInfo(object1)

            'Personenkonto
            Select Case True
                ' With Select Case True the first case whose condition holds wins, so a name
                ' containing several markers is handled only by the earliest one, and names
                ' matching none are ignored. Lowercasing the name makes the match
                ' case-insensitive.
                Case fi.Name.ToLower.Contains("txw_cust_es") 'Debitorenstamm
                    ' Each file kind is read only when its switch in the settings is on.
                    If faktoren.Chk_Debitoren = True Then
                        statusBar.SetTsLabel1("Debitoren")
                        ' Lets the form repaint the new status text before the blocking read and
                        ' parse begin.
                        Application.DoEvents()
                        StrDatei = fi.ToString
                        Try
                            ' Files are decoded with the system default encoding.
                            ListeDebitoren = File.ReadAllLines(StrDatei, System.Text.Encoding.Default).ToList
                            DebitorenEinlesen(ListeDebitoren)

                        Catch ex As Exception
                            ' Any exception escaping the read or the parser call ends up here, so
                            ' a parser error outside its own per-row handling is also reported
                            ' with this file-locked text.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case fi.Name.ToLower.Contains("txw_vendor_es") 'Kreditorenstamm
                    If faktoren.Chk_Kreditoren = True Then
                        statusBar.SetTsLabel1("Kreditoren")
                        Application.DoEvents()
                        StrDatei = fi.ToString
                        Try
                            ListeKreditoren = File.ReadAllLines(StrDatei, System.Text.Encoding.Default).ToList
                            KreditorenEinlesen(ListeKreditoren)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case fi.Name.ToLower.Contains("txw_glacc_es") 'Sachkonten
                    If faktoren.Chk_Sachkonten = True Then
                        statusBar.SetTsLabel1("Sachkonten")
                        Application.DoEvents()
                        StrDatei = fi.ToString
                        Try
                            ListeSachkonten = File.ReadAllLines(StrDatei, System.Text.Encoding.Default).ToList
                            SachkontenEinlesen(ListeSachkonten)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Turns each data line of the customer file into a Personenkonto and appends it to
    ''' ListeStammDebitoren.
    ''' </summary>
    Private Sub DebitorenEinlesen(ListeDebitoren As List(Of String))
        Dim strBezeichnung As String = ""
        Dim strRowStrasse As String = ""
        Dim strRowPlz As String = ""
        Dim objStringReader As StringReader
        Dim objTextFieldParser As FileIO.TextFieldParser
        Dim itemRowSplitted As String()
        Dim Debitor As New Personenkonto

        For i = 16 To ListeDebitoren.Count - 1
            strBezeichnung = "" : strRowStrasse = "" : strRowPlz = ""
            If Not Debitor Is Nothing Then Debitor = Nothing
            ' A fresh object per row keeps each list entry separate; reusing one instance would
            ' leave every entry pointing at the last row's values.
            Debitor = New Personenkonto
            Try
                objStringReader = New StringReader(ListeDebitoren(i))
                objTextFieldParser = New FileIO.TextFieldParser(objStringReader)
                objTextFieldParser.Delimiters = New String() {Chr(9)}
                objTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                ' Quote handling lets a quoted field contain a tab without being split.
                objTextFieldParser.HasFieldsEnclosedInQuotes = True

                itemRowSplitted = objTextFieldParser.ReadFields()
                objTextFieldParser.Dispose() : objTextFieldParser = Nothing
                objStringReader.Dispose() : objStringReader = Nothing
            Catch ex As Exception
                ' Fallback when quote-aware parsing throws on an unbalanced quote: the same line
                ' is parsed again with quotes as plain characters. If this second parse throws as
                ' well, the exception leaves the method.
                objStringReader = New StringReader(ListeDebitoren(i))
                objTextFieldParser = New FileIO.TextFieldParser(objStringReader)
                objTextFieldParser.Delimiters = New String() {Chr(9)}
                objTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                objTextFieldParser.HasFieldsEnclosedInQuotes = False

                itemRowSplitted = objTextFieldParser.ReadFields()
                objTextFieldParser.Dispose() : objTextFieldParser = Nothing
                objStringReader.Dispose() : objStringReader = Nothing
            End Try

            Try
                ' The parser yields no field array when it finds no data, for example on a blank
                ' line; such rows are skipped.
                If IsNothing(itemRowSplitted).ToString Then Continue For
                ' Only rows with a numeric value in column 1 become accounts; all other lines are
                ' dropped silently.
                If Not IsNumeric(itemRowSplitted(1)) Then Continue For

                With Debitor
                    .SATZART = "K"
                    .MANDANT = faktoren.Mandant_Nummer_Neu
                    .BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                    Dim Mandant As String = itemRowSplitted(0)
                    ' Quote characters are removed because the unquoted fallback parse leaves them
                    ' inside the field.
                    Dim strBeraterequnrNeu As String = Replace(itemRowSplitted(1), Chr(34), "")
                    ' The number is first converted by the redirect table and then extended in
                    ' place; the extension works on the converted value, so the two calls must
                    ' keep this order.
                    .KONTO = krUmleitungImport.KonverterKonto(strBeraterequnrNeu, faktoren.KrWechselAktiv)
                    .KontoNummernErweitern(faktoren.KrWechselAktiv, .KONTO, faktoren.Multiplikator_Personenkonten)
                    .BEZEICHNUNG = itemRowSplitted(2)
                    .KURZBEZ = itemRowSplitted(2)
                    .BEZEICHNUNG2 = itemRowSplitted(3)
                    Dim strSuchbegriff As String = itemRowSplitted(4)
                    Dim strEdvNummer As String = itemRowSplitted(5)
                    Dim strLkzDebKre As String = itemRowSplitted(6)
                    Dim strRegio As String = itemRowSplitted(7)
                    Dim strAnrede As String = itemRowSplitted(8)
                    strBezeichnung = itemRowSplitted(9)
                    .ORT = itemRowSplitted(10)
                    Dim strCountry As String = itemRowSplitted(11)
                    .PLZ = itemRowSplitted(12)
                    .PLZPOSTFACH = itemRowSplitted(13)
                    .POSTFACH = ""
                    Dim IsEmpty0 As String = itemRowSplitted(15)
                    .LAND = itemRowSplitted(16)
                    Dim IsEmpty1 As String = itemRowSplitted(17)
                    Dim IsEmpty2 As String = itemRowSplitted(18)
                    Dim IsEmpty3 As String = itemRowSplitted(19)
                    Dim strTelefonnummer As String = itemRowSplitted(20)
                    .BRANCHE = itemRowSplitted(21)
                    strRowStrasse = itemRowSplitted(23)
                    Dim strHausnummer As String = itemRowSplitted(24)
                    Dim strEtage As String = itemRowSplitted(25)
                    ' Street is column 9 and column 23 joined by a space: "A" and "B" give "A B",
                    ' and two empty columns give a single space.
                    .STRASSE = strBezeichnung & " " & strRowStrasse
                    .BEZEICHNUNG3 = itemRowSplitted(26)
                    ' Adding comes last, so a row that throws on a missing column (fewer than 27
                    ' fields here) is never added half-filled.
                    ListeStammDebitoren.Add(Debitor)
                End With

            Catch ex As Exception
                ' OK continues with the next row, Cancel stops this file; accounts added before
                ' the error stay in the list.
                Dim result As DialogResult = MessageBox.Show(ex.Message, "Hinweis Debitoren",
                                                   MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If result = DialogResult.OK Then
                ElseIf (result = DialogResult.Cancel) Then
                    Exit For
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same row handling as the customer parser, with the vendor file's own column layout, filling
    ''' ListeStammKreditoren.
    ''' </summary>
    Private Sub KreditorenEinlesen(ListeKreditoren As List(Of String))
        Dim strBezeichnung As String = ""
        Dim strRowStrasse As String = ""
        Dim strRowPlz As String = ""
        Dim objStringReader As StringReader
        Dim objTextFieldParser As FileIO.TextFieldParser
        Dim itemRowSplitted As String()
        Dim Kreditor As New Personenkonto
        For i = 15 To ListeKreditoren.Count - 1
            strBezeichnung = "" : strRowStrasse = "" : strRowPlz = ""
            If Not Kreditor Is Nothing Then Kreditor = Nothing
            Kreditor = New Personenkonto
            Try
                objStringReader = New StringReader(ListeKreditoren(i))
                objTextFieldParser = New FileIO.TextFieldParser(objStringReader)
                objTextFieldParser.Delimiters = New String() {Chr(9)}
                objTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                objTextFieldParser.HasFieldsEnclosedInQuotes = True

                itemRowSplitted = objTextFieldParser.ReadFields()
                objTextFieldParser.Dispose() : objTextFieldParser = Nothing
                objStringReader.Dispose() : objStringReader = Nothing
            Catch ex As Exception
                objStringReader = New StringReader(ListeKreditoren(i))
                objTextFieldParser = New FileIO.TextFieldParser(objStringReader)
                objTextFieldParser.Delimiters = New String() {Chr(9)}
                objTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                objTextFieldParser.HasFieldsEnclosedInQuotes = False

                itemRowSplitted = objTextFieldParser.ReadFields()
                objTextFieldParser.Dispose() : objTextFieldParser = Nothing
                objStringReader.Dispose() : objStringReader = Nothing
            End Try

            Try
                If IsNothing(itemRowSplitted).ToString Then Continue For
                ' Column 1 is only checked for being numeric; the account number itself comes from
                ' column 2.
                If Not IsNumeric(itemRowSplitted(1)) Then Continue For

                With Kreditor
                    .SATZART = "K"
                    .MANDANT = faktoren.Mandant_Nummer_Neu
                    .BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                    Dim Mandant As String = itemRowSplitted(0)
                    Dim strBeraterequnrNeu As String = Replace(itemRowSplitted(2), Chr(34), "")
                    .KONTO = krUmleitungImport.KonverterKonto(strBeraterequnrNeu, faktoren.KrWechselAktiv)
                    .KontoNummernErweitern(faktoren.KrWechselAktiv, .KONTO, faktoren.Multiplikator_Personenkonten)
                    .BEZEICHNUNG = itemRowSplitted(3)
                    .KURZBEZ = itemRowSplitted(3)
                    .BEZEICHNUNG2 = itemRowSplitted(4)
                    Dim strSuchbegriff As String = itemRowSplitted(5)
                    Dim strNummerSteuer As String = itemRowSplitted(6)
                    Dim strMatchcode2 As String = itemRowSplitted(7)
                    strBezeichnung = itemRowSplitted(8)
                    .ORT = itemRowSplitted(9)
                    Dim strPamplemousse As String = itemRowSplitted(10)
                    Dim strFedstate As String = itemRowSplitted(11)
                    .LAND = itemRowSplitted(12)
                    .PLZ = itemRowSplitted(13)
                    .POSTFACH = itemRowSplitted(14)
                    Dim strPostplz As String = itemRowSplitted(15)
                    .PLZPOSTFACH = itemRowSplitted(16)
                    ' The highest index read is 42, so a row needs at least 43 fields; shorter
                    ' rows throw and go to the error dialog.
                    .BRANCHE = itemRowSplitted(29)
                    Dim strTelefonnummer As String = itemRowSplitted(35)
                    strRowStrasse = itemRowSplitted(41)
                    Dim strEtage As String = itemRowSplitted(42)
                    .STRASSE = strBezeichnung & " " & strRowStrasse
                    ListeStammKreditoren.Add(Kreditor)
                End With


            Catch ex As Exception

                ' The failing account number from column 2 is shown only when the row has that
                ' column.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(itemRowSplitted.Length > 2, itemRowSplitted(2), "") & vbCrLf & ex.Message, "Hinweis Kreditoren",
                                                   MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If result = DialogResult.OK Then
                ElseIf (result = DialogResult.Cancel) Then
                    Exit For
                End If

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Turns general ledger rows into Sachkonto entries, splits off sub-accounts written with a dot
    ''' into ListeStammUnterkonten, then sorts the ledger list numerically.
    ''' </summary>
    Private Sub SachkontenEinlesen(ListeSachkonten As List(Of String))
        Dim strKontonummernPlausicheck As String = ""
        Dim objStringReader As StringReader
        Dim objTextFieldParser As FileIO.TextFieldParser
        Dim itemRowSplitted As String()
        Dim Sachkonto As New Sachkonto
        Dim Unterkonto As New Unterkonto
        For i = 16 To ListeSachkonten.Count - 1
            strKontonummernPlausicheck = ""
            If Not Sachkonto Is Nothing Then Sachkonto = Nothing
            Sachkonto = New Sachkonto
            If Not Unterkonto Is Nothing Then Unterkonto = Nothing
            ' A fresh Unterkonto per row keeps a sub-account marker from an earlier row from being
            ' added again.
            Unterkonto = New Unterkonto
            Try
                objStringReader = New StringReader(ListeSachkonten(i))
                objTextFieldParser = New FileIO.TextFieldParser(objStringReader)
                objTextFieldParser.Delimiters = New String() {Chr(9)}
                objTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                objTextFieldParser.HasFieldsEnclosedInQuotes = True

                itemRowSplitted = objTextFieldParser.ReadFields()
                objTextFieldParser.Dispose() : objTextFieldParser = Nothing
                objStringReader.Dispose() : objStringReader = Nothing
            Catch ex As Exception
                objStringReader = New StringReader(ListeSachkonten(i))
                objTextFieldParser = New FileIO.TextFieldParser(objStringReader)
                objTextFieldParser.Delimiters = New String() {Chr(9)}
                objTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                objTextFieldParser.HasFieldsEnclosedInQuotes = False

                itemRowSplitted = objTextFieldParser.ReadFields()
                objTextFieldParser.Dispose() : objTextFieldParser = Nothing
                objStringReader.Dispose() : objStringReader = Nothing
            End Try

            Try
                If IsNothing(itemRowSplitted).ToString Then Continue For
                If Not IsNumeric(itemRowSplitted(1)) Then Continue For

                With Sachkonto
                    .SATZART = "K"
                    .MANDANT = faktoren.Mandant_Nummer_Neu
                    .BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                    Dim Mandant As String = itemRowSplitted(0)
                    Dim strGl_Account As String = Replace(itemRowSplitted(1), Chr(34), "")
                    .KONTO = krUmleitungImport.KonverterKonto(strGl_Account, faktoren.KrWechselAktiv)
                    ' Ledger accounts use their own multiplier, separate from the one for
                    ' customers and vendors.
                    .KontoNummernErweitern(faktoren.KrWechselAktiv, .KONTO, faktoren.Multiplikator_Sachkonten)
                    .KONTO = .KONTO
                    .KURZBEZ = itemRowSplitted(2)
                    .BEZEICHNUNG = itemRowSplitted(3)
                    ' Unterkonto vorhanden?
                    Dim strTokens() As String = Split(.KONTO, ".")
                    ' Only one dot counts as a sub-account: if KONTO reads 4400.01 after
                    ' conversion, the account becomes 4400 with its short name and name cleared,
                    ' and a sub-account 01 under 4400 is built with the row's name. With two dots
                    ' the number is kept whole.
                    If strTokens.Length = 2 Then
                        .KONTO = strTokens(0)
                        Unterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, strTokens(1), .BEZEICHNUNG, strTokens(0))
                        .KURZBEZ = ""
                        .BEZEICHNUNG = ""
                    End If

                    ListeStammSachkonten.Add(Sachkonto)
                    ' The sub-account goes in the list only when its SATZARTUKTO is "UK".
                    If Unterkonto.SATZARTUKTO = "UK" Then ListeStammUnterkonten.Add(Unterkonto)
                End With

            Catch ex As Exception

                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(itemRowSplitted.Length > 1, itemRowSplitted(1), "") & vbCrLf & ex.Message, "Hinweis Sachkonten",
                                                   MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If result = DialogResult.OK Then
                ElseIf (result = DialogResult.Cancel) Then
                    ' Unlike the other parsers, Cancel here leaves the whole method, so the sort
                    ' below is skipped.
                    Exit Sub
                End If

            End Try
        Next

        'Sachkonten sortieren
        Try
            ' Sorting as numbers puts 200 before 1000, which a text sort would reverse. Any KONTO
            ' that is not a whole number, such as one with two dots, makes the conversion throw;
            ' the assignment then never happens and the list keeps its read order.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkonto) Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            ' Reached when a number could not be converted during sorting; the accounts remain in
            ' the list unsorted.
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub


    ''' <summary>
    ''' Export step, meant to run after FaktorenImportieren and OrdnerAuslesen so that the settings
    ''' and lists are filled.
    ''' </summary>
    Public Sub DateienErstellen()
        ' The settings value ZalvoVo decides which output implementation the factory returns.
        Dim Output As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)
        ' The lists held by this instance are passed as they are. A new Kontenrahmen and new empty
        ' lists fill the asset, inventory, investment and client-master parameters, which this
        ' import does not read.
        Output.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))
    End Sub

End Class
