' Turns a list of semicolon-separated account lines into Sachkonto master records, Saldo balance
' records and, where the converted account number has a part after a dot, Unterkonto records. Each
' line is parsed, screened for non-account rows, then handled by a branch chosen from its field
' count, because several layouts with different column positions are accepted. Account numbers go
' through krUmleitungImport.KonverterKonto and Sachkonto.KontoNummernErweitern using settings from
' Faktoren. Accepted records are appended to ListeStammSachkonten, ListeStammUnterkonten and
' ListeSaldenSachkonten. Those lists are sorted by account number once all lines are read.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe

Partial Public Class NavisionImport

#Region "Subs"
    ''' <summary>
    ''' Each entry of ListeSachkonten is one raw line. Nothing here clears the three target lists,
    ''' so results are appended to whatever they already hold. Problems on a line are shown in a
    ''' dialog where Cancel ends the method early and skips the final sorting.
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeSachkonten As List(Of String))

        ' Kept in a shared field so that the balance conversions below read apostrophe-marked
        ' amounts with "." as decimal separator, whatever the machine's culture is.
        CultureUS = Globalization.CultureInfo.CreateSpecificCulture("en-US")
        Dim StammSachkonto As New Sachkonto
        Dim SaldoSachkonten As New Saldo
        Dim sachkontenspalten As String()
        Dim Kontonr As String = ""
        Dim StammUnterkonto As New Unterkonto
        For i = 0 To ListeSachkonten.Count - 1
            ' New objects are created for every line because the lists store references. Reusing
            ' one instance would make every list entry point to the same, last-written record.
            If Not StammSachkonto Is Nothing Then
                StammSachkonto = Nothing
            End If
            StammSachkonto = New Sachkonto
            If Not SaldoSachkonten Is Nothing Then
                SaldoSachkonten = Nothing
            End If
            SaldoSachkonten = New Saldo
            If Not StammUnterkonto Is Nothing Then
                StammUnterkonto = Nothing
            End If
            StammUnterkonto = New Unterkonto
            Try
                ' The parser is fed a single line, so ReadFields returns only that line's fields,
                ' and an empty line yields Nothing, which is skipped below. Quote handling is
                ' tried first so that a semicolon inside quotes stays within one field.
                Me.Stringreader = New StringReader(ListeSachkonten(i))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                sachkontenspalten = fieldParser.ReadFields
                ' Reader and parser live in class fields and are disposed and cleared after each
                ' line, so the next line starts with new instances.
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                If Me.fieldParser IsNot Nothing Then Me.fieldParser.Dispose()
                If Me.Stringreader IsNot Nothing Then Me.Stringreader.Dispose()
                Me.Stringreader = New StringReader(ListeSachkonten(i))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                sachkontenspalten = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try
            Try
                If sachkontenspalten Is Nothing Then
                    Continue For
                End If
                ' Rows are dropped if the description is empty or contains "*", or if columns 2 to
                ' 4 contain "Summe", "Total", "Ueberschrift" or "GuV". These checks run before the
                ' layout is known. A line with fewer than five fields throws here and is reported
                ' by the outer Catch.
                If sachkontenspalten(1) = "" Then
                    Continue For
                End If
                If sachkontenspalten(1).Contains("*") Then
                    Continue For
                End If
                If sachkontenspalten(2).Contains("Summe") Then
                    Continue For
                End If
                If sachkontenspalten(2).Contains("Total") Then
                    Continue For
                End If
                If sachkontenspalten(2).Contains("Ueberschrift") Then
                    Continue For
                End If
                If sachkontenspalten(2).Contains("GuV") Then
                    Continue For
                End If
                If sachkontenspalten(3).Contains("Summe") Then
                    Continue For
                End If
                If sachkontenspalten(3).Contains("Ueberschrift") Then
                    Continue For
                End If
                If sachkontenspalten(4).Contains("Summe") Then
                    Continue For
                End If
                ' These fields are set for every line that passed the filters. The master record
                ' gets the fiscal year start date and the balance record the fiscal year end date,
                ' both under the new tenant number.
                StammSachkonto.SATZART = "K"
                StammSachkonto.MANDANT = Faktoren.Mandant_Nummer_Neu
                StammSachkonto.BUCHUNGSDATUMTAG = Faktoren.Wj_Beginn
                SaldoSachkonten.MANDANT = Faktoren.Mandant_Nummer_Neu
                SaldoSachkonten.BUCHUNGSDATUMTAG = Faktoren.Wj_Ende

                ' The field count selects the layout. Each Case reads account number, description,
                ' account type and amounts from its own column positions.
                Select Case sachkontenspalten.Length
                    Case 14
                        ' The part before the dot goes through Double so leading zeros drop out: "0480"
                        ' becomes "480". Text that does not parse is kept as it is.
                        Kontonr = Replace(sachkontenspalten(0), Chr(34), "")
                        Try
                            Dim Kontoteile = Split(Kontonr, ".")
                            Kontoteile(0) = CStr(Convert.ToDouble(Kontoteile(0)))
                            Kontonr = Join(Kontoteile, ".")
                        Catch ex As Exception
                            Kontonr = Kontonr
                        End Try
                        ' The cleaned number and Faktoren.KrWechselAktiv go to KonverterKonto, and
                        ' its result is the account number used from here on.
                        StammSachkonto.KONTO = krUmleitungImport.KonverterKonto(Kontonr, Faktoren.KrWechselAktiv)
                        StammSachkonto.BEZEICHNUNG = sachkontenspalten(1)
                        StammSachkonto.KURZBEZ = sachkontenspalten(1)
                        StammSachkonto.KONTENART = sachkontenspalten(2)
                        ' A result with exactly one dot is split: "1200.01" makes "1200" the main
                        ' account, and "01" goes with the description to
                        ' UnterkontoSachkontoErmitteln. The main record's descriptions are then
                        ' blanked, so the text lives on the sub-account. A number with no dot or
                        ' with several dots stays whole.
                        Dim Unterkontosplit = Split(StammSachkonto.KONTO, ".")
                        If Unterkontosplit.Length = 2 Then
                            StammSachkonto.KONTO = Unterkontosplit(0)
                            StammUnterkonto.UnterkontoSachkontoErmitteln(Faktoren.Mandant_Nummer_Neu, Faktoren.Wj_Beginn, Unterkontosplit(1), StammSachkonto.BEZEICHNUNG, Unterkontosplit(0))
                            StammSachkonto.KURZBEZ = ""
                            StammSachkonto.BEZEICHNUNG = ""
                        End If
                        ' The range checks in cases 11, 8 and 7 run after this call.
                        StammSachkonto.KontoNummernErweitern(Faktoren.KrWechselAktiv, StammSachkonto.KONTO, Faktoren.Multiplikator_Sachkonten)
                        StammSachkonto.KONTO = StammSachkonto.KONTO
                        Dim DC = sachkontenspalten(3)
                        SaldoSachkonten.MANDANT = Faktoren.Mandant_Nummer_Neu
                        SaldoSachkonten.BUCHUNGSDATUMTAG = Faktoren.Wj_Ende
                        SaldoSachkonten.KONTO = StammSachkonto.KONTO
                        ' This layout copies the balance from column 5 and the year movement from
                        ' column 6 unchanged, and it has no zero-balance filter. The balance
                        ' description comes from KURZBEZ, which is blank for sub-accounts.
                        SaldoSachkonten.BEZEICHNUNG = StammSachkonto.KURZBEZ
                        SaldoSachkonten.BuKr = "0"
                        SaldoSachkonten.EndSaldo = sachkontenspalten(5)
                        SaldoSachkonten.JahrBewegung = sachkontenspalten(6)
                    Case 11
                        ' Only lines whose first column, with quotes removed, is numeric are
                        ' treated as accounts in this layout. All other lines are skipped.
                        If IsNumeric(Replace(sachkontenspalten(0), Chr(34), "")) Then
                            Kontonr = Replace(sachkontenspalten(0), Chr(34), "")
                            Try
                                Dim Kontoteile = Split(Kontonr, ".")
                                Kontoteile(0) = CStr(Convert.ToDouble(Kontoteile(0)))
                                Kontonr = Join(Kontoteile, ".")
                            Catch ex As Exception
                                Kontonr = Kontonr
                            End Try
                            StammSachkonto.KONTO = krUmleitungImport.KonverterKonto(Kontonr, Faktoren.KrWechselAktiv)

                            ' Leading blanks are trimmed from description and account type. In
                            ' this layout the account type comes from column 3.
                            StammSachkonto.BEZEICHNUNG = LTrim(sachkontenspalten(1))
                            StammSachkonto.KURZBEZ = LTrim(sachkontenspalten(1))
                            Dim DC = sachkontenspalten(2)
                            StammSachkonto.KONTENART = LTrim(sachkontenspalten(3))
                            Dim Unterkontosplit = Split(StammSachkonto.KONTO, ".")
                            If Unterkontosplit.Length = 2 Then
                                StammSachkonto.KONTO = Unterkontosplit(0)
                                StammUnterkonto.UnterkontoSachkontoErmitteln(Faktoren.Mandant_Nummer_Neu, Faktoren.Wj_Beginn, Unterkontosplit(1), StammSachkonto.BEZEICHNUNG, Unterkontosplit(0))
                                StammSachkonto.KURZBEZ = ""
                                StammSachkonto.BEZEICHNUNG = ""
                            End If
                            StammSachkonto.KontoNummernErweitern(Faktoren.KrWechselAktiv, StammSachkonto.KONTO, Faktoren.Multiplikator_Sachkonten)
                            ' Multiplying by 1 makes the zero test numeric, so "0" and "000" both
                            ' match. Accounts above Faktoren.Neu_Skr_Bis_Sachkonten are also
                            ' dropped, and with them any sub-account found for this line.
                            If StammSachkonto.KONTO * 1 = "0" Or StammSachkonto.KONTO > Faktoren.Neu_Skr_Bis_Sachkonten Then
                                Continue For
                            End If
                            DC = sachkontenspalten(4)

                            SaldoSachkonten.KONTO = StammSachkonto.KONTO
                            SaldoSachkonten.BEZEICHNUNG = StammSachkonto.BEZEICHNUNG
                            SaldoSachkonten.BuKr = "0"
                            ' Amounts marked with apostrophes are stripped and parsed with en-US
                            ' rules, then turned back into text using the current culture. For
                            ' example, "'1234.5'" becomes 1234.5 and then "1234.5" or "1234,5".
                            ' Unmarked amounts are copied as they are. A marked value that cannot
                            ' be parsed throws and is reported by the outer Catch.
                            If sachkontenspalten(9).Contains("'") Then
                                SaldoSachkonten.EndSaldo = Convert.ToString(Convert.ToDouble(Replace(sachkontenspalten(9), "'", ""), CultureUS))
                            Else
                                SaldoSachkonten.EndSaldo = sachkontenspalten(9)
                            End If
                            If sachkontenspalten(10).Contains("'") Then
                                SaldoSachkonten.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(sachkontenspalten(10), "'", ""), CultureUS))
                            Else
                                SaldoSachkonten.JahrBewegung = sachkontenspalten(10)
                            End If
                            ' A line whose end balance and year movement both read "0" adds
                            ' neither a master record nor a balance record.
                            If SaldoSachkonten.EndSaldo = "0" And SaldoSachkonten.JahrBewegung = "0" Then
                                Continue For
                            End If
                        Else
                            Continue For
                        End If

                    ' This layout reads no end balance. It fills the year movement from column 6
                    ' and JvkzSoll and JvkZHaben from columns 7 and 8, and it keeps accounts
                    ' without any range or zero test.
                    Case 10
                        Kontonr = Replace(sachkontenspalten(0), Chr(34), "")
                        Try
                            Dim Kontoteile = Split(Kontonr, ".")
                            Kontoteile(0) = CStr(Convert.ToDouble(Kontoteile(0)))
                            Kontonr = Join(Kontoteile, ".")
                        Catch ex As Exception
                            Kontonr = Kontonr
                        End Try
                        StammSachkonto.KONTO = krUmleitungImport.KonverterKonto(Kontonr, Faktoren.KrWechselAktiv)
                        StammSachkonto.BEZEICHNUNG = sachkontenspalten(1)
                        StammSachkonto.KURZBEZ = sachkontenspalten(1)
                        StammSachkonto.KONTENART = sachkontenspalten(4)
                        Dim Unterkontosplit = Split(StammSachkonto.KONTO, ".")
                        If Unterkontosplit.Length = 2 Then
                            StammSachkonto.KONTO = Unterkontosplit(0)
                            StammUnterkonto.UnterkontoSachkontoErmitteln(Faktoren.Mandant_Nummer_Neu, Faktoren.Wj_Beginn, Unterkontosplit(1), StammSachkonto.BEZEICHNUNG, Unterkontosplit(0))
                            StammSachkonto.KURZBEZ = ""
                            StammSachkonto.BEZEICHNUNG = ""
                        End If
                        StammSachkonto.KontoNummernErweitern(Faktoren.KrWechselAktiv, StammSachkonto.KONTO, Faktoren.Multiplikator_Sachkonten)
                        StammSachkonto.KONTO = StammSachkonto.KONTO
                        Dim DC = sachkontenspalten(3)
                        SaldoSachkonten.MANDANT = Faktoren.Mandant_Nummer_Neu
                        SaldoSachkonten.BUCHUNGSDATUMTAG = Faktoren.Wj_Ende
                        SaldoSachkonten.KONTO = StammSachkonto.KONTO
                        SaldoSachkonten.BEZEICHNUNG = StammSachkonto.KURZBEZ
                        SaldoSachkonten.BuKr = "0"
                        SaldoSachkonten.JahrBewegung = sachkontenspalten(6)
                        SaldoSachkonten.JvkzSoll = sachkontenspalten(7)
                        SaldoSachkonten.JvkZHaben = sachkontenspalten(8)

                    Case 8
                        '"";       "";       "";   ;    ; 0 ;31.12.2016 ;"'A'"
                        '"";       "";       "";   ;    ; 0 ;31.12.2016 ;
                        '"";       "";       "";   ;    ; V;31.12.2016 ;"'A'"
                        '"";       "";       "";   ;    ; V;31.12.2016 ;

                        '"";       "";       "";   ;    ; 0;
                        '"";       "";       "";   ;    ; V;
                        '"'V'";   "'";      "'";   ;    ; 0 ;31.12.2016;"'A'"
                        '"S4130";    "Betriebsstoffe";    ; 17,36;    ; 2 ,72;   ;"'S'"
                        If sachkontenspalten(0).Contains("V") Then
                            ' Any first column containing "V" is skipped. This test runs before
                            ' the "S" test, so a value containing both letters is skipped too.
                            Continue For
                        ElseIf sachkontenspalten(0).Contains("S") Then
                            ' "S" and quotes are removed and the rest goes through Double, so
                            ' "S4130" becomes "4130". An empty remainder throws and lands in the
                            ' outer Catch.
                            Kontonr = CStr(Convert.ToDouble(Replace(Replace(sachkontenspalten(0), "S", ""), Chr(34), "")))
                        Else
                            Kontonr = sachkontenspalten(0)
                        End If
                        ' Quotes are removed again because the Else branch copies the column
                        ' unchanged.
                        Kontonr = Replace(Kontonr, Chr(34), "")
                        Try
                            Dim Kontoteile = Split(Kontonr, ".")
                            Kontoteile(0) = CStr(Convert.ToDouble(Kontoteile(0)))
                            Kontonr = Join(Kontoteile, ".")
                        Catch ex As Exception
                            Kontonr = Kontonr
                        End Try
                        StammSachkonto.KONTO = krUmleitungImport.KonverterKonto(Kontonr, Faktoren.KrWechselAktiv)

                        StammSachkonto.BEZEICHNUNG = LTrim(sachkontenspalten(1))
                        StammSachkonto.KURZBEZ = LTrim(sachkontenspalten(1))
                        ' In this layout the account type is column 2, and the amounts are in
                        ' columns 5 and 6.
                        StammSachkonto.KONTENART = LTrim(sachkontenspalten(2))
                        Dim Unterkontosplit = Split(StammSachkonto.KONTO, ".")
                        If Unterkontosplit.Length = 2 Then
                            StammSachkonto.KONTO = Unterkontosplit(0)
                            StammUnterkonto.UnterkontoSachkontoErmitteln(Faktoren.Mandant_Nummer_Neu, Faktoren.Wj_Beginn, Unterkontosplit(1), StammSachkonto.BEZEICHNUNG, Unterkontosplit(0))
                            StammSachkonto.KURZBEZ = ""
                            StammSachkonto.BEZEICHNUNG = ""
                        End If
                        StammSachkonto.KontoNummernErweitern(Faktoren.KrWechselAktiv, StammSachkonto.KONTO, Faktoren.Multiplikator_Sachkonten)
                        If StammSachkonto.KONTO * 1 = "0" Or StammSachkonto.KONTO > Faktoren.Neu_Skr_Bis_Sachkonten Then
                            Continue For
                        End If
                        Dim DC = sachkontenspalten(3)
                        Dim DC2 = sachkontenspalten(4)

                        SaldoSachkonten.KONTO = StammSachkonto.KONTO
                        SaldoSachkonten.BEZEICHNUNG = StammSachkonto.BEZEICHNUNG
                        SaldoSachkonten.BuKr = "0"
                        If sachkontenspalten(5).Contains("'") Then
                            SaldoSachkonten.EndSaldo = Convert.ToString(Convert.ToDouble(Replace(sachkontenspalten(5), "'", ""), CultureUS))
                        Else
                            SaldoSachkonten.EndSaldo = sachkontenspalten(5)
                        End If
                        If sachkontenspalten(6).Contains("'") Then
                            SaldoSachkonten.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(sachkontenspalten(6), "'", ""), CultureUS))
                        Else
                            SaldoSachkonten.JahrBewegung = sachkontenspalten(6)
                        End If
                        If SaldoSachkonten.EndSaldo = "0" And SaldoSachkonten.JahrBewegung = "0" Then
                            Continue For
                        End If
                    Case 7
                        ' Uses the same numeric filter as the 11-field layout. Quotes are stripped
                        ' from the text columns and trailing blanks trimmed. Unlike cases 11 and
                        ' 8, no zero-balance test follows.
                        If IsNumeric(Replace(sachkontenspalten(0), Chr(34), "")) Then
                            Kontonr = Replace(sachkontenspalten(0), Chr(34), "")
                            Try
                                Dim Kontoteile = Split(Kontonr, ".")
                                Kontoteile(0) = CStr(Convert.ToDouble(Kontoteile(0)))
                                Kontonr = Join(Kontoteile, ".")
                            Catch ex As Exception
                                Kontonr = Kontonr
                            End Try
                            StammSachkonto.KONTO = krUmleitungImport.KonverterKonto(Kontonr, Faktoren.KrWechselAktiv)
                            StammSachkonto.BEZEICHNUNG = RTrim(Replace(sachkontenspalten(1), Chr(34), ""))
                            StammSachkonto.KURZBEZ = RTrim(Replace(sachkontenspalten(1), Chr(34), ""))
                            StammSachkonto.KONTENART = RTrim(Replace(sachkontenspalten(2), Chr(34), ""))
                            Dim Unterkontosplit = Split(StammSachkonto.KONTO, ".")
                            If Unterkontosplit.Length = 2 Then
                                StammSachkonto.KONTO = Unterkontosplit(0)
                                StammUnterkonto.UnterkontoSachkontoErmitteln(Faktoren.Mandant_Nummer_Neu, Faktoren.Wj_Beginn, Unterkontosplit(1), StammSachkonto.BEZEICHNUNG, Unterkontosplit(0))
                                StammSachkonto.KURZBEZ = ""
                                StammSachkonto.BEZEICHNUNG = ""
                            End If
                            StammSachkonto.KontoNummernErweitern(Faktoren.KrWechselAktiv, StammSachkonto.KONTO, Faktoren.Multiplikator_Sachkonten)
                            Dim DC = sachkontenspalten(3)
                            Dim DC2 = sachkontenspalten(4)

                            SaldoSachkonten.KONTO = StammSachkonto.KONTO
                            SaldoSachkonten.BEZEICHNUNG = StammSachkonto.BEZEICHNUNG
                            SaldoSachkonten.BuKr = "0"
                            If sachkontenspalten(5).Contains("'") Then
                                SaldoSachkonten.EndSaldo = Convert.ToString(Convert.ToDouble(Replace(sachkontenspalten(5), "'", ""), CultureUS))
                            Else
                                SaldoSachkonten.EndSaldo = sachkontenspalten(5)
                            End If
                            If sachkontenspalten(6).Contains("'") Then
                                SaldoSachkonten.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(sachkontenspalten(6), "'", ""), CultureUS))
                            Else
                                SaldoSachkonten.JahrBewegung = sachkontenspalten(6)
                            End If
                            ' This check comes after the balance fields are filled, but it still
                            ' stops both records from being added, because the Add calls follow
                            ' the Select.
                            If StammSachkonto.KONTO * 1 = "0" Or StammSachkonto.KONTO > Faktoren.Neu_Skr_Bis_Sachkonten Then
                                Continue For
                            End If
                        Else
                            Continue For
                        End If
                    Case Else
                        ' Any other field count is reported with the first column and the count.
                        ' OK skips the line; Cancel ends the method and leaves the lists unsorted.
                        Dim Ergebnis As DialogResult = MessageBox.Show("Fehler bei Konto: " & sachkontenspalten(0) & Chr(13) & Chr(10) & "Datensatzlänge der Sachkonten falsch: " & CStr(sachkontenspalten.Length), "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If Ergebnis = DialogResult.OK Then
                            Continue For
                        Else
                            If Ergebnis = DialogResult.Cancel Then
                                Exit Sub
                            End If
                        End If

                End Select
                ' This is reached only when no Continue For fired. The master and balance records
                ' are added together, so both lists hold the same accounts.
                ListeStammSachkonten.Add(StammSachkonto)
                ' Every line creates an Unterkonto object, but only one whose SATZARTUKTO reads
                ' "UK" is added to the list.
                If StammUnterkonto.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(StammUnterkonto)
                End If

                ListeSaldenSachkonten.Add(SaldoSachkonten)
            Catch ex As Exception
                ' Errors from any step above end up here, such as a missing column or an amount
                ' that cannot be parsed. OK continues with the next line; Cancel ends the method
                ' without the sorting below. Records already appended stay in the lists.
                Dim Ergebnis As DialogResult = MessageBox.Show("Fehler bei Konto: " & sachkontenspalten(0) _
                                                                        & Chr(13) & Chr(10) & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Ergebnis = DialogResult.OK Then
                Else
                    If Ergebnis = DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If

            End Try
        Next
        Try
            ' Sorting converts each account number to Int64, so a number that cannot be converted,
            ' such as one still containing a dot, throws and shows the message. Both sorts share
            ' this Try: a failure in the first leaves the sub-account list unsorted, while a
            ' failure in the second keeps the first result.
            ListeStammSachkonten = (From SachkontoEintrag In ListeStammSachkonten Order By Convert.ToInt64(SachkontoEintrag.KONTO)).ToList
            ListeStammUnterkonten = (From UnterkontoEintrag In ListeStammUnterkonten Order By Convert.ToInt64(UnterkontoEintrag.KONTO) Select UnterkontoEintrag).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

        Try
            ' The balance list is sorted the same way. If a number does not convert, the list
            ' keeps its input order without any message.
            ListeSaldenSachkonten = (From SaldoEintrag In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoEintrag.KONTO)).ToList
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
