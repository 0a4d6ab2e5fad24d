' Turns a list of semicolon-separated account lines into master-data records (Personenkonto) and
' balance records (Saldo), appending them to ListeStammDebitoren and ListeSaldenDebitoren. Each
' line is split with TextFieldParser, and the number of fields picks one of five fixed column
' layouts (15, 14, 12, 2 or 21 fields). Account numbers go through
' krUmleitungImport.KonverterKonto and then Stammdaten.KontoNummernErweitern, with settings from
' faktoren. After all lines, both lists are sorted by numeric account. Errors open a message box
' where OK moves on to the next line and Cancel ends the import at once.
Imports System.IO
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.Globalization
Partial Public Class NavisionImport

#Region "Listen"
#End Region
    ''' <summary>
    ''' Reads each entry of ListeDebitoren as one record. Both target lists are only appended to, so
    ''' records from earlier calls stay in place and take part in the final sort.
    ''' </summary>
    Private Sub DebitorenEinlesen(ListeDebitoren As List(Of String))
        ''#.Stammdaten einlesen

        Dim useUstId As Boolean = True

        ' Amounts marked with an apostrophe are parsed with this culture, so "." is the decimal
        ' point and "," the group separator. For example, "'1,234.50" becomes 1234.5 whatever the
        ' machine's culture is.
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")


        Dim Stammdaten As New Personenkonto

        Dim Saldendaten As New Saldo

        ' Each pass handles exactly one string of the list. Continue For and the error dialogs
        ' only skip the current entry, unless Cancel is chosen.
        For dZ As Integer = 0 To ListeDebitoren.Count - 1 Step 1

            Dim delimStrings() As String
            Dim delimStringW As String = ""
            ' New Personenkonto and Saldo objects are created on every pass because the objects
            ' themselves go into the result lists. Reusing one instance would make every list
            ' entry point to the same last record.
            If Stammdaten IsNot Nothing Then
                Stammdaten = Nothing
            End If
            Stammdaten = New Personenkonto

            If Saldendaten IsNot Nothing Then
                Saldendaten = Nothing
            End If
            Saldendaten = New Saldo

            ' First tries to parse with quoted fields, so a semicolon inside quotes stays part of
            ' the field. If ReadFields throws, for example on an unclosed quote, the catch block
            ' parses the same text again with quotes treated as ordinary characters.
            Try
                Stringreader = New StringReader(ListeDebitoren.Item(dZ))

                Me.fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Me.Stringreader)
                Me.fieldParser.Delimiters = New String() {";"}
                Me.fieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                Me.fieldParser.HasFieldsEnclosedInQuotes = True

                delimStrings = Me.fieldParser.ReadFields()
                Me.fieldParser.Dispose()
                Me.fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                ' The parser and reader from the failed attempt are disposed before the retry
                ' builds new ones on the same text.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()

                ' This retry has no try of its own, so an exception here leaves the method. Quote
                ' characters then stay inside the fields, which is why later steps strip Chr(34)
                ' themselves.
                Stringreader = New StringReader(ListeDebitoren.Item(dZ))
                Me.fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                Me.fieldParser.Delimiters = New String() {";"}
                Me.fieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                Me.fieldParser.HasFieldsEnclosedInQuotes = False

                delimStrings = Me.fieldParser.ReadFields()
                Me.fieldParser.Dispose()
                Me.fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing

            End Try

            ' ReadFields returns Nothing when the reader holds no data line, such as an empty
            ' entry, and that entry is skipped without a record.
            If delimStrings Is Nothing Then
                Continue For
            End If
            ' The values set here are the same for every layout: master data is dated at the start
            ' of the business year and the balance at its end, both for the new client number.
            Try
                Stammdaten.SATZART = "K"

                Stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu
                Stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                Saldendaten.MANDANT = faktoren.Mandant_Nummer_Neu
                Saldendaten.BUCHUNGSDATUMTAG = faktoren.Wj_Ende


                ' The field count alone decides how columns map to properties. A line whose text
                ' fields contain stray semicolons lands in another layout or in Case Else.
                Select Case delimStrings.Length
                    Case 15
                        ' The account text loses its quotes and, if it is numeric, its leading
                        ' zeros through the Double round-trip. For example, "010045" becomes
                        ' "10045", while non-numeric text such as "A1-77" stays unchanged.
                        delimStringW = Replace(delimStrings(0), Chr(34), "")
                        '-------------------------------------------------
                        Try
                            delimStringW = CStr(Convert.ToDouble(delimStringW))
                        Catch ex As Exception
                            delimStringW = delimStringW
                        End Try
                        ' KonverterKonto may redirect the number depending on
                        ' faktoren.KrWechselAktiv. KontoNummernErweitern then receives the
                        ' redirected number together with the person-account multiplier.
                        Stammdaten.KONTO = krUmleitungImport.KonverterKonto(delimStringW, faktoren.KrWechselAktiv)
                        Stammdaten.KontoNummernErweitern(faktoren.KrWechselAktiv, Stammdaten.KONTO, faktoren.Multiplikator_Personenkonten)
                        Try
                            ' Normalises a numeric result to its plain number form. If the account
                            ' is not numeric, the conversion throws and the value is kept as it
                            ' is.
                            Stammdaten.KONTO = Convert.ToDouble(Stammdaten.KONTO) * 1
                        Catch ex As Exception
                            Stammdaten.KONTO = Stammdaten.KONTO
                        End Try

                        Stammdaten.BEZEICHNUNG = LTrim(delimStrings(1))
                        Stammdaten.KURZBEZ = LTrim(delimStrings(2))
                        Stammdaten.BEZEICHNUNG2 = LTrim(delimStrings(3))
                        Stammdaten.STRASSE = LTrim(delimStrings(4))
                        Stammdaten.ORT = LTrim(delimStrings(6))

                        ' LAND replaces every "DE" with "D". LandIsoCode is set only when the raw
                        ' field, without quotes but untrimmed, is exactly two characters. So "DE"
                        ' gives LAND "D" and LandIsoCode "DE", while " DE" gives no ISO code.
                        Stammdaten.LAND = LTrim(delimStrings(7))
                        If String.IsNullOrEmpty(Stammdaten.LAND) = False Then
                            Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D")
                            Dim read As String
                            read = Replace(delimStrings(7), Chr(34), "")
                            If read.Length = 2 Then
                                Stammdaten.LandIsoCode = read
                            End If
                        End If
                        ' A value containing "/" is treated as a tax number rather than a VAT ID.
                        ' It is moved to STEUERNUMMER without quotes, and USTID is cleared.
                        Stammdaten.USTID = LTrim(delimStrings(10))
                        If Stammdaten.USTID.Contains("/") = True Then
                            Stammdaten.USTID = ""
                            Stammdaten.STEUERNUMMER = Replace(LTrim(delimStrings(10)), Chr(34), "")
                        End If

                        Stammdaten.PLZ = LTrim(delimStrings(11))

                        Saldendaten.KONTO = Stammdaten.KONTO
                        Saldendaten.BEZEICHNUNG = Stammdaten.BEZEICHNUNG
                        Saldendaten.BuKr = "0"
                        ' Only apostrophe-prefixed amounts are parsed as en-US numbers. Other
                        ' values are copied unchanged, so their format must already suit the Saldo
                        ' properties.
                        If delimStrings(12).Contains("'") Then
                            Saldendaten.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(delimStrings(12), "'", ""), CultureUS))
                        Else
                            Saldendaten.JvkzSoll = delimStrings(12)
                        End If

                        If delimStrings(13).Contains("'") Then
                            ' The credit column is stored negated. For example, "'40.00" parses to
                            ' 40, and after multiplying the string by -1 it becomes -40.
                            Saldendaten.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(delimStrings(13), "'", ""), CultureUS)) * -1
                        Else
                            Saldendaten.JvkZHaben = (delimStrings(13) * -1)
                        End If
                        ' JahrBewegung is Soll plus the already negated Haben, rounded to two
                        ' decimals, so it comes out as debit minus credit.
                        Saldendaten.JahrBewegung = Math.Round(Saldendaten.JvkzSoll + Saldendaten.JvkZHaben, 2)

                    ' Same content as the 15-field layout, shifted one column to the left. KURZBEZ
                    ' repeats the name, and no field is left-trimmed.
                    Case 14 'neuer Saldenansatz in der Zeile nach unten mit "A1" am Anfang

                        delimStringW = Replace(delimStrings(0), Chr(34), "")

                        ' Every minus sign is removed from the account text before the numeric
                        ' round-trip. For example, "12-345" becomes "12345".
                        delimStringW = Replace(delimStringW, "-", "")



                        '-------------------------------------------------
                        Try
                            delimStringW = CStr(Convert.ToDouble(delimStringW))
                        Catch ex As Exception
                            delimStringW = delimStringW
                        End Try
                        Stammdaten.KONTO = krUmleitungImport.KonverterKonto(delimStringW, faktoren.KrWechselAktiv)
                        Stammdaten.KontoNummernErweitern(faktoren.KrWechselAktiv, Stammdaten.KONTO, faktoren.Multiplikator_Personenkonten)


                        Try
                            Stammdaten.KONTO = Convert.ToDouble(Stammdaten.KONTO) * 1
                        Catch ex As Exception
                            Stammdaten.KONTO = Stammdaten.KONTO
                        End Try

                        Stammdaten.BEZEICHNUNG = (delimStrings(1))
                        Stammdaten.KURZBEZ = (delimStrings(1))
                        Stammdaten.BEZEICHNUNG2 = (delimStrings(2))
                        Stammdaten.STRASSE = (delimStrings(3))
                        Stammdaten.ORT = (delimStrings(5))

                        Stammdaten.LAND = (delimStrings(6))

                        If String.IsNullOrEmpty(Stammdaten.LAND) = False Then
                            Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D")
                            Dim read As String
                            read = Replace(delimStrings(6), Chr(34), "")
                            If read.Length = 2 Then
                                Stammdaten.LandIsoCode = read
                            End If
                        End If

                        Stammdaten.USTID = (delimStrings(9))
                        If Stammdaten.USTID.Contains("/") = True Then
                            Stammdaten.USTID = ""
                            Stammdaten.STEUERNUMMER = Replace(LTrim(delimStrings(9)), Chr(34), "")
                        End If
                        Stammdaten.PLZ = delimStrings(10)

                        Saldendaten.KONTO = Stammdaten.KONTO
                        Saldendaten.BEZEICHNUNG = Stammdaten.BEZEICHNUNG
                        Saldendaten.BuKr = "0"
                        If delimStrings(11).Contains("'") Then
                            Saldendaten.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(delimStrings(11), "'", ""), CultureUS))
                        Else
                            Saldendaten.JvkzSoll = delimStrings(11)
                        End If

                        If delimStrings(12).Contains("'") Then
                            Saldendaten.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(delimStrings(12), "'", ""), CultureUS)) * -1
                        Else
                            Saldendaten.JvkZHaben = (delimStrings(12) * -1)
                        End If
                        Saldendaten.JahrBewegung = Math.Round(Saldendaten.JvkzSoll + Saldendaten.JvkZHaben, 2)
                    ' Same content again, with place and country in adjacent columns 4 and 5. VAT
                    ' ID, postcode and the two amounts then follow in columns 8 to 11.
                    Case 12

                        delimStringW = Replace(delimStrings(0), Chr(34), "")
                        '-------------------------------------------------
                        Try
                            delimStringW = CStr(Convert.ToDouble(delimStringW))
                        Catch ex As Exception
                            delimStringW = delimStringW
                        End Try
                        Stammdaten.KONTO = krUmleitungImport.KonverterKonto(delimStringW, faktoren.KrWechselAktiv)

                        Stammdaten.KontoNummernErweitern(faktoren.KrWechselAktiv, Stammdaten.KONTO, faktoren.Multiplikator_Personenkonten)

                        Try
                            Stammdaten.KONTO = Convert.ToDouble(Stammdaten.KONTO) * 1
                        Catch ex As Exception
                            Stammdaten.KONTO = Stammdaten.KONTO
                        End Try

                        Stammdaten.BEZEICHNUNG = (delimStrings(1))
                        Stammdaten.KURZBEZ = (delimStrings(1))

                        Stammdaten.BEZEICHNUNG2 = (delimStrings(2))
                        Stammdaten.STRASSE = (delimStrings(3))

                        Stammdaten.ORT = (delimStrings(4))
                        Stammdaten.LAND = (delimStrings(5))
                        If String.IsNullOrEmpty(Stammdaten.LAND) = False Then
                            Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D")
                            Dim read As String
                            read = Replace(delimStrings(5), Chr(34), "")
                            If read.Length = 2 Then
                                Stammdaten.LandIsoCode = read
                            End If
                        End If
                        Stammdaten.USTID = (delimStrings(8))
                        If Stammdaten.USTID.Contains("/") = True Then
                            Stammdaten.USTID = ""
                            Stammdaten.STEUERNUMMER = Replace(LTrim(delimStrings(8)), Chr(34), "")
                        End If

                        Stammdaten.PLZ = delimStrings(9)

                        Saldendaten.KONTO = Stammdaten.KONTO
                        Saldendaten.BEZEICHNUNG = Stammdaten.BEZEICHNUNG
                        Saldendaten.BuKr = "0"
                        If delimStrings(10).Contains("'") Then
                            Saldendaten.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(delimStrings(10), "'", ""), CultureUS))

                        Else
                            Saldendaten.JvkzSoll = delimStrings(10)
                        End If

                        If delimStrings(11).Contains("'") Then
                            Saldendaten.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(delimStrings(11), "'", ""), CultureUS)) * -1
                        Else
                            Saldendaten.JvkZHaben = (delimStrings(11) * -1)
                        End If
                        Saldendaten.JahrBewegung = Math.Round(Saldendaten.JvkzSoll + Saldendaten.JvkZHaben, 2)

                    ' A two-field line carries only an account and a yearly movement. No name,
                    ' address or Soll/Haben is set, and KONTO skips the Double normalisation used
                    ' by the other layouts.
                    Case 2

                        ' Quotes are removed and every "D0" becomes "1" before the numeric
                        ' round-trip. For example, "D01234" becomes "11234".
                        delimStringW = Replace(delimStrings(0), Chr(34), "").Replace("D0", "1")
                        Try
                            delimStringW = CStr(Convert.ToDouble(delimStringW))
                        Catch ex As Exception
                            delimStringW = delimStringW
                        End Try
                        Stammdaten.KONTO = krUmleitungImport.KonverterKonto(delimStringW, faktoren.KrWechselAktiv)
                        Stammdaten.KontoNummernErweitern(faktoren.KrWechselAktiv, Stammdaten.KONTO, faktoren.Multiplikator_Personenkonten)
                        ' Only JahrBewegung is filled, so the later check compares the untouched
                        ' JvkzSoll and JvkZHaben of the new Saldo.
                        Saldendaten.JahrBewegung = Replace(delimStrings(1), Chr(34), "")

                    Case 21 'Leerzeile

                        delimStringW = Replace(delimStrings(0), Chr(34), "")

                        ' Numbers shorter than five digits are padded to five digits, starting
                        ' with 1 and filled with zeros. For example, "42" becomes "10042" and "7"
                        ' becomes "10007". Five or more digits stay as they are.
                        If delimStringW.Length < 5 Then
                            If delimStringW.Length = 4 Then
                                delimStringW = "1" & delimStringW

                            ElseIf delimStringW.Length = 3 Then
                                delimStringW = "10" & delimStringW

                            ElseIf delimStringW.Length = 2 Then
                                delimStringW = "100" & delimStringW

                            ElseIf delimStringW.Length = 1 Then
                                delimStringW = "1000" & delimStringW
                            End If

                        End If
                        '-------------------------------------------------
                        Try
                            delimStringW = CStr(Convert.ToDouble(delimStringW))
                        Catch ex As Exception
                            delimStringW = delimStringW
                        End Try
                        Stammdaten.KONTO = krUmleitungImport.KonverterKonto(delimStringW, faktoren.KrWechselAktiv)
                        Stammdaten.KontoNummernErweitern(faktoren.KrWechselAktiv, Stammdaten.KONTO, faktoren.Multiplikator_Personenkonten)

                        Try
                            Stammdaten.KONTO = Convert.ToDouble(Stammdaten.KONTO) * 1
                        Catch ex As Exception
                            Stammdaten.KONTO = Stammdaten.KONTO
                        End Try

                        ' Unlike the other layouts, names are right-trimmed and stripped of
                        ' quotes, because this layout may come from the quote-less retry.
                        Stammdaten.BEZEICHNUNG = RTrim(Replace(delimStrings(1), Chr(34), ""))
                        Stammdaten.KURZBEZ = RTrim(Replace(delimStrings(1), Chr(34), ""))
                        Stammdaten.BEZEICHNUNG2 = RTrim(Replace(delimStrings(2), Chr(34), ""))
                        ' A line without either name produces no record at all, not even its
                        ' balance.
                        If Stammdaten.BEZEICHNUNG = "" And Stammdaten.BEZEICHNUNG2 = "" Then
                            Continue For
                        End If

                        Stammdaten.STRASSE = RTrim(Replace(delimStrings(3), Chr(34), ""))
                        Stammdaten.ORT = RTrim(Replace(delimStrings(5), Chr(34), ""))

                        ' When field 12 is a date, the line uses the wide column positions:
                        ' postcode in 15, VAT ID in 14, country in 10, and movement, debit and
                        ' credit in 13, 17 and 18. Otherwise the narrow positions 6, 7, 8 and 11
                        ' to 13 apply.
                        If useUstId = IsDate(delimStrings(12)) Then
                            Stammdaten.PLZ = RTrim(Replace(delimStrings(15), Chr(34), ""))

                            'Aufzupassen wobei UStId durch Steuernummer suschen die durch die Schrägstrich erkennbar sind

                            Stammdaten.USTID = Replace(LTrim(delimStrings(14)), Chr(34), "")

                            If IsNothing(Stammdaten.USTID) = False Then
                                If Stammdaten.USTID.Contains("/") = True Then
                                    Stammdaten.USTID = ""
                                    Stammdaten.STEUERNUMMER = Replace(LTrim(delimStrings(14)), Chr(34), "")
                                End If
                            End If

                            Stammdaten.LAND = LTrim(delimStrings(10))
                            If String.IsNullOrEmpty(Stammdaten.LAND) = False Then
                                Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D")
                                Dim read As String
                                read = Replace(delimStrings(10), Chr(34), "")
                                If read.Length = 2 Then
                                    Stammdaten.LandIsoCode = read
                                End If
                            End If

                            Saldendaten.KONTO = Stammdaten.KONTO
                            Saldendaten.BEZEICHNUNG = Stammdaten.BEZEICHNUNG
                            Saldendaten.BuKr = "0"
                            ' In this layout JahrBewegung is read from its own column rather than
                            ' computed, and the credit value is stored as read, not negated.
                            If delimStrings(13).Contains("'") Then
                                Saldendaten.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(delimStrings(13), "'", ""), CultureUS))
                            Else
                                Saldendaten.JahrBewegung = delimStrings(13)
                            End If

                            If delimStrings(17).Contains("'") Then
                                Saldendaten.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(delimStrings(17), "'", ""), CultureUS))
                            Else
                                Saldendaten.JvkzSoll = delimStrings(17)
                            End If

                            If delimStrings(18).Contains("'") Then
                                Saldendaten.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(delimStrings(18), "'", ""), CultureUS))
                            Else
                                Saldendaten.JvkZHaben = (delimStrings(18))
                            End If
                        Else
                            Stammdaten.PLZ = RTrim(Replace(delimStrings(6), Chr(34), ""))

                            'Aufzupassen wobei UstId durch Steuernummer sausch die durch die Schrägstrich erkennbar sind
                            Stammdaten.USTID = Replace(LTrim(delimStrings(7)), Chr(34), "")

                            If IsNothing(Stammdaten.USTID) = False Then
                                If Stammdaten.USTID.Contains("/") = True Then
                                    Stammdaten.USTID = ""
                                    Stammdaten.STEUERNUMMER = Replace(LTrim(delimStrings(7)), Chr(34), "")
                                End If
                            End If

                            Stammdaten.LAND = LTrim(delimStrings(8))
                            If String.IsNullOrEmpty(Stammdaten.LAND) = False Then
                                Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D")
                                Dim read As String
                                read = Replace(delimStrings(8), Chr(34), "")
                                If read.Length = 2 Then
                                    Stammdaten.LandIsoCode = read
                                End If
                            End If


                            Saldendaten.KONTO = Stammdaten.KONTO
                            Saldendaten.BEZEICHNUNG = Stammdaten.BEZEICHNUNG
                            Saldendaten.BuKr = "0"
                            ' Each plain amount assignment in this branch is wrapped in a try. If
                            ' the value cannot be stored, it becomes 0, so one bad amount does not
                            ' drop the record.
                            If delimStrings(11).Contains("'") Then
                                Saldendaten.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(delimStrings(11), "'", ""), CultureUS))
                            Else
                                Try
                                    Saldendaten.JahrBewegung = delimStrings(11)
                                Catch ex As Exception
                                    Saldendaten.JahrBewegung = 0
                                End Try

                            End If

                            If delimStrings(12).Contains("'") Then
                                Saldendaten.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(delimStrings(12), "'", ""), CultureUS))
                            Else
                                Try
                                    Saldendaten.JvkzSoll = delimStrings(12)
                                Catch ex As Exception
                                    Saldendaten.JvkzSoll = 0
                                End Try
                            End If

                            If delimStrings(13).Contains("'") Then
                                Saldendaten.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(delimStrings(13), "'", ""), CultureUS))
                            Else
                                Try
                                    Saldendaten.JvkZHaben = (delimStrings(13))
                                Catch ex As Exception
                                    Saldendaten.JvkZHaben = 0
                                End Try
                            End If
                        End If


                    ' For an unknown field count the user is shown the account text and the count.
                    ' OK goes on to the check below with the fresh, empty record, and Cancel
                    ' returns at once.
                    Case Else
                        Dim dialog As DialogResult
                        dialog = MessageBox.Show("Fehler bei Konto: " & delimStrings(0) & vbNewLine & "Datensatzlänge: " & delimStrings.Length, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If dialog = System.Windows.Forms.DialogResult.OK Then
                        ElseIf dialog = System.Windows.Forms.DialogResult.Cancel Then
                            ' Returning here also skips the final sort. Records added before this
                            ' line stay in the lists in input order.
                            Return
                        End If

                End Select
                ' Only records with a non-empty account are added. Layouts that never set KONTO
                ' therefore produce nothing.
                If Not Stammdaten.KONTO = "" Then

                    ListeStammDebitoren.Add(Stammdaten)

                    ' The balance is skipped when both debit and credit equal "0". A record with
                    ' only a yearly movement, as in the two-field layout, is kept only if either
                    ' value differs from "0".
                    If Saldendaten.JvkzSoll = "0" And Saldendaten.JvkZHaben = "0" Then

                    Else
                        ListeSaldenDebitoren.Add(Saldendaten)
                    End If


                End If
            Catch ex As Exception
                ' Any exception while mapping a line, such as a missing column or an unparsable
                ' marked amount, is reported here. OK continues with the next line, and Cancel
                ' leaves without sorting.
                Dim dialog As DialogResult
                dialog = MessageBox.Show("Fehler bei Konto: " & delimStrings(0) & vbNewLine & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dialog = System.Windows.Forms.DialogResult.OK Then
                ElseIf dialog = System.Windows.Forms.DialogResult.Cancel Then
                    Return
                End If
            End Try
        Next

        Try
            ' Sorts by the account as a 64-bit integer, assigning a newly built list. If any
            ' account is not an integer, the exception is swallowed and the list keeps its input
            ' order.
            ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO)).ToList
        Catch ex As Exception

        End Try
        Try
            ' Sorted separately with the same rule, so the balance order can stay in input order
            ' while the master data is sorted, or the other way round.
            ListeSaldenDebitoren = (From SaldoDebitoren In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO)).ToList
        Catch ex As Exception

        End Try

    End Sub

End Class
