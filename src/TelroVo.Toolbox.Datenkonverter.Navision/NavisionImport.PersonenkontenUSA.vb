' Reads semicolon-separated customer and supplier lines from a Navision export and turns each line
' into a master account record and, where amounts are present, an opening-balance record. Each
' line is parsed first with quote handling and then, if that throws, again without it. The split
' fields are mapped by position, with the field count deciding the column layout. Results are
' appended to the class-level lists and sorted by account number at the end. Both routines share
' the parser, string reader, US culture, the `faktoren` settings and the account converter held by
' the partial class.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter
Partial Public Class NavisionImport

#Region "Debitoren"

    ''' <summary>
    ''' Runs over every customer line. For each one it builds a fresh Personenkonto and Saldo, fills
    ''' them from the split fields, and appends them to ListeStammDebitoren and
    ''' ListeSaldenDebitoren. The lists are not cleared here, so earlier entries stay in front of
    ''' the new ones.
    ''' </summary>
    Private Sub DebitorenEinlesenUSA(ListeDebitoren As List(Of String))
        Dim StammDebitoren As New Personenkonto
        Dim SaldoDebitoren As New Saldo

        ' The en-US culture is used below for amounts written with an apostrophe as thousands
        ' separator, so that "." is read as the decimal point.
        CultureUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        For p As Integer = 0 To ListeDebitoren.Count - 1
            Dim fields As String()
            Dim DebitorenStammKorrektur As String = ""

            If StammDebitoren IsNot Nothing Then
                StammDebitoren = Nothing
            End If
            ' A new instance is needed on every pass, because the lists keep references to these
            ' objects. Reusing one object would make every list entry show the last line read.
            StammDebitoren = New Personenkonto

            If SaldoDebitoren IsNot Nothing Then
                SaldoDebitoren = Nothing
            End If
            SaldoDebitoren = New Saldo
            Try
                ' Only the first record of the line string is read. A quoted field with a stray
                ' quote makes ReadFields throw, which leads to the unquoted retry below.
                Stringreader = New StringReader(ListeDebitoren.Item(p))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                fields = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                ' The retry treats quotes as ordinary characters, so quote marks can remain inside
                ' fields. This is why later steps strip `"` by hand. An exception from this second
                ' parse is not caught in this method.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(ListeDebitoren.Item(p))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                fields = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try

            Try
                ' The master record is dated at the start of the fiscal year from faktoren and the
                ' balance at its end. Both records carry the new client number.
                StammDebitoren.SATZART = "K"
                StammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu
                StammDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                SaldoDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu
                SaldoDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                ' An empty input line gives no fields, so fields is Nothing and reading Length
                ' throws. The outer Catch then reports it with an empty account.
                Select Case fields.Length
                    ' The 22-field layout has one more column after the second name line than the
                    ' 21-field layout. Because of this, street, city, postcode, tax id, country
                    ' and both amounts sit one index higher here.
                    Case 22
                        ' Quotes and every "KT" are removed from the account field. For example,
                        ' `"KT10001"` becomes 10001 before conversion.
                        DebitorenStammKorrektur = Replace(fields(0), """", "")
                        If DebitorenStammKorrektur.Contains("KT") Then
                            DebitorenStammKorrektur = Replace(DebitorenStammKorrektur, "KT", "")
                        End If
                        ' The account is mapped through the import converter, then widened with
                        ' the personal-account multiplier. Both steps depend on whether the
                        ' KrWechselAktiv switch in faktoren is on.
                        StammDebitoren.KONTO = krUmleitungImport.KonverterKonto(DebitorenStammKorrektur, faktoren.KrWechselAktiv)
                        StammDebitoren.KontoNummernErweitern(faktoren.KrWechselAktiv, StammDebitoren.KONTO, faktoren.Multiplikator_Personenkonten)
                        Try
                            ' Converting to Double and back turns a numeric account such as
                            ' "010001" into 10001. A non-numeric account throws, is caught, and
                            ' keeps its text unchanged.
                            StammDebitoren.KONTO = Convert.ToDouble(StammDebitoren.KONTO) * 1
                        Catch ex As Exception
                            StammDebitoren.KONTO = StammDebitoren.KONTO
                        End Try
                        StammDebitoren.BEZEICHNUNG = LTrim(fields(1))
                        StammDebitoren.BEZEICHNUNG2 = LTrim(fields(2))
                        StammDebitoren.KURZBEZ = LTrim(fields(1))
                        StammDebitoren.STRASSE = LTrim(fields(4))
                        StammDebitoren.ORT = LTrim(fields(6))
                        StammDebitoren.PLZ = LTrim(fields(7))
                        ' A value containing "/" is treated as a tax number rather than a VAT id.
                        ' It is moved to STEUERNUMMER and USTID is left empty.
                        StammDebitoren.USTID = Replace(LTrim(fields(8)), """", "")
                        If StammDebitoren.USTID.Contains("/") Then
                            StammDebitoren.USTID = ""
                            StammDebitoren.STEUERNUMMER = Replace(LTrim(fields(8)), """", "")
                        End If
                        StammDebitoren.LAND = LTrim(fields(9))
                        If Not String.IsNullOrEmpty(StammDebitoren.LAND) Then
                            ' Replace changes every "DE" in the text, not only a whole code. For
                            ' example, "DE" becomes "D".
                            StammDebitoren.LAND = StammDebitoren.LAND.Replace("DE", "D")
                            ' The ISO code is taken from the raw field, not from LAND. So a
                            ' country of "DE" gives LAND "D" but LandIsoCode "DE". Values that are
                            ' not two characters long leave LandIsoCode unset.
                            If Replace(fields(9), """", "").Length = 2 Then
                                StammDebitoren.LandIsoCode = Replace(fields(9), """", "")
                            End If
                        End If

                        SaldoDebitoren.KONTO = StammDebitoren.KONTO
                        SaldoDebitoren.BEZEICHNUNG = StammDebitoren.BEZEICHNUNG
                        SaldoDebitoren.BuKr = "0"

                        If fields(13).Contains("'") Then
                            SaldoDebitoren.JvkzSoll = Convert.ToDouble(Convert.ToString(Convert.ToDouble(Replace(fields(13), "'", ""), CultureUS)))
                        Else
                            SaldoDebitoren.JvkzSoll = fields(13)
                        End If

                        If fields(14).Contains("'") Then
                            ' Credit amounts are stored negated. A credit field of 200 is
                            ' therefore held as -200.
                            SaldoDebitoren.JvkZHaben = Convert.ToDouble(Convert.ToString(Convert.ToDouble(Replace(fields(14), "'", ""), CultureUS))) * -1
                        Else
                            SaldoDebitoren.JvkZHaben = fields(14) * -1
                        End If

                        ' The year movement is the debit plus the already negated credit, rounded
                        ' to two decimals.
                        SaldoDebitoren.JahrBewegung = System.Math.Round(SaldoDebitoren.JvkzSoll + SaldoDebitoren.JvkZHaben, 2)

                    ' The 21-field layout: street at 3, city at 5, postcode at 6, tax id at 7,
                    ' country at 8, and debit and credit at 12 and 13.
                    Case 21
                        DebitorenStammKorrektur = Replace(fields(0), """", "")
                        If DebitorenStammKorrektur.Contains("KT") Then
                            DebitorenStammKorrektur = Replace(DebitorenStammKorrektur, "KT", "")
                        End If
                        StammDebitoren.KONTO = krUmleitungImport.KonverterKonto(DebitorenStammKorrektur, faktoren.KrWechselAktiv)
                        StammDebitoren.KontoNummernErweitern(faktoren.KrWechselAktiv, StammDebitoren.KONTO, faktoren.Multiplikator_Personenkonten)
                        Try
                            StammDebitoren.KONTO = Convert.ToDouble(StammDebitoren.KONTO) * 1
                        Catch ex As Exception
                            StammDebitoren.KONTO = StammDebitoren.KONTO
                        End Try
                        StammDebitoren.BEZEICHNUNG = LTrim(fields(1))
                        StammDebitoren.BEZEICHNUNG2 = LTrim(fields(2))
                        StammDebitoren.KURZBEZ = LTrim(fields(1))
                        StammDebitoren.STRASSE = LTrim(fields(3))
                        StammDebitoren.ORT = LTrim(fields(5))
                        StammDebitoren.PLZ = LTrim(fields(6))

                        StammDebitoren.USTID = Replace(LTrim(fields(7)), """", "")
                        If StammDebitoren.USTID.Contains("/") Then
                            StammDebitoren.USTID = ""
                            StammDebitoren.STEUERNUMMER = Replace(LTrim(fields(7)), """", "")
                        End If

                        StammDebitoren.LAND = LTrim(fields(8))
                        If Not String.IsNullOrEmpty(StammDebitoren.LAND) Then
                            StammDebitoren.LAND = StammDebitoren.LAND.Replace("DE", "D")
                            If Replace(fields(8), """", "").Length = 2 Then
                                StammDebitoren.LandIsoCode = Replace(fields(8), """", "")
                            End If
                        End If

                        SaldoDebitoren.KONTO = StammDebitoren.KONTO
                        SaldoDebitoren.BEZEICHNUNG = StammDebitoren.BEZEICHNUNG
                        SaldoDebitoren.BuKr = "0"

                        If fields(12).Contains("'") Then
                            SaldoDebitoren.JvkzSoll = Convert.ToDouble(Convert.ToString(Convert.ToDouble(Replace(fields(12), "'", ""), CultureUS)))
                        Else
                            SaldoDebitoren.JvkzSoll = fields(12)
                        End If

                        If fields(13).Contains("'") Then
                            SaldoDebitoren.JvkZHaben = Convert.ToDouble(Convert.ToString(Convert.ToDouble(Replace(fields(13), "'", ""), CultureUS))) * -1
                        Else
                            SaldoDebitoren.JvkZHaben = fields(13) * -1
                        End If

                        SaldoDebitoren.JahrBewegung = System.Math.Round(SaldoDebitoren.JvkzSoll + SaldoDebitoren.JvkZHaben, 2)

                    ' Any other field count only raises a dialog. With OK the loop goes on to the
                    ' account check below using this pass's new, unfilled records.
                    Case Else
                        Dim MsgDialog11 As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & vbCrLf & "Datensatzlänge: " & fields.Length, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If MsgDialog11 = Windows.Forms.DialogResult.OK Then
                        ElseIf MsgDialog11 = Windows.Forms.DialogResult.Cancel Then
                            ' Cancel leaves the whole method at once. The sorting at the end is
                            ' skipped, so the lists keep insertion order.
                            Exit Sub
                        End If
                End Select

                ' Records with an empty account are dropped together with their balance.
                If StammDebitoren.KONTO = "" Then
                Else
                    ListeStammDebitoren.Add(StammDebitoren)

                    ' The balance is kept only when at least one of debit and credit is non-zero.
                    ' The master record is added either way.
                    If SaldoDebitoren.JvkzSoll = "0" And SaldoDebitoren.JvkZHaben = "0" Then
                    Else
                        ListeSaldenDebitoren.Add(SaldoDebitoren)
                    End If
                End If

            Catch ex As Exception
                ' Any error while mapping one line is reported with the line's first field and
                ' field count, guarded for lines that gave no fields. OK moves on to the next line
                ' and Cancel ends the import.
                Dim MsgDialog1 As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields Is Nothing, "", fields(0)) & vbCrLf & If(fields Is Nothing, 0, fields.Length) & vbCrLf & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If MsgDialog1 = Windows.Forms.DialogResult.OK Then
                ElseIf MsgDialog1 = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next

        Try
            ' The list is sorted by the account read as a 64-bit integer. If any account cannot be
            ' converted, ToList throws inside the Try, the exception is swallowed, and the list
            ' stays in insertion order.
            ListeStammDebitoren = (From StammDebitor In ListeStammDebitoren Order By Convert.ToInt64(StammDebitor.KONTO)).ToList
        Catch ex As Exception
        End Try

        Try
            ListeSaldenDebitoren = (From SaldoDebitor In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitor.KONTO)).ToList
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Kreditoren"
    ''' <summary>
    ''' Works like the customer routine, but fills ListeStammKreditoren and ListeSaldenKreditoren.
    ''' It also differs in three ways: it accepts only the 22-field layout, it skips lines whose
    ''' account is not numeric, and it reads the tax number from its own column.
    ''' </summary>
    Private Sub KreditorenEinlesenUSA(ListeKreditoren As List(Of String))

        Dim StammKreditoren As New Personenkonto
        Dim SaldoKreditoren As New Saldo

        CultureUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        For p As Integer = 0 To ListeKreditoren.Count - 1
            Dim fields As String()

            Dim KreditorenStammKorrektur As String = ""

            If StammKreditoren IsNot Nothing Then
                StammKreditoren = Nothing
            End If
            StammKreditoren = New Personenkonto

            If SaldoKreditoren IsNot Nothing Then
                SaldoKreditoren = Nothing
            End If
            SaldoKreditoren = New Saldo

            Try
                Stringreader = New StringReader(ListeKreditoren.Item(p))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                fields = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(ListeKreditoren.Item(p))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                fields = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try
            Try
                StammKreditoren.SATZART = "K"
                StammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu
                StammKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                SaldoKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu
                SaldoKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                Select Case fields.Length
                    ' Only 22-field lines are mapped. Unlike the customer routine, 21-field lines
                    ' fall to Case Else and raise the error dialog.
                    Case 22
                        ' The account is tested after removing quotes and "KT". A header line or a
                        ' text account fails the test and is skipped without any message.
                        If IsNumeric(Replace(Replace(fields(0), """", ""), "KT", "")) Then
                            KreditorenStammKorrektur = Replace(fields(0), """", "")
                            If KreditorenStammKorrektur.Contains("KT") Then
                                KreditorenStammKorrektur = Replace(KreditorenStammKorrektur, "KT", "")
                            End If
                            StammKreditoren.KONTO = krUmleitungImport.KonverterKonto(KreditorenStammKorrektur, faktoren.KrWechselAktiv)
                            StammKreditoren.KontoNummernErweitern(faktoren.KrWechselAktiv, StammKreditoren.KONTO, faktoren.Multiplikator_Personenkonten)
                            Try
                                StammKreditoren.KONTO = Convert.ToDouble(StammKreditoren.KONTO) * 1
                            Catch ex As Exception
                                StammKreditoren.KONTO = StammKreditoren.KONTO
                            End Try
                            StammKreditoren.BEZEICHNUNG = LTrim(fields(1))
                            StammKreditoren.KURZBEZ = LTrim(fields(1))
                            StammKreditoren.BEZEICHNUNG2 = LTrim(fields(2))
                            StammKreditoren.STRASSE = LTrim(fields(3))
                            StammKreditoren.ORT = LTrim(fields(5))
                            StammKreditoren.PLZ = LTrim(fields(6))

                            ' The tax number is taken as it stands, without trimming or quote
                            ' removal, from its own column at index 7.
                            StammKreditoren.STEUERNUMMER = fields(7)

                            ' Here the VAT id keeps any quotes. If it contains "/", it replaces
                            ' the tax number from column 7, with quotes stripped.
                            StammKreditoren.USTID = LTrim(fields(8))
                            If StammKreditoren.USTID.Contains("/") Then
                                StammKreditoren.USTID = ""
                                StammKreditoren.STEUERNUMMER = Replace(LTrim(fields(8)), """", "")
                            End If

                            StammKreditoren.LAND = LTrim(fields(9))
                            If Not String.IsNullOrEmpty(StammKreditoren.LAND) Then
                                StammKreditoren.LAND = StammKreditoren.LAND.Replace("DE", "D")
                                If Replace(fields(9), """", "").Length = 2 Then
                                    StammKreditoren.LandIsoCode = Replace(fields(9), """", "")
                                End If
                            End If

                            SaldoKreditoren.KONTO = StammKreditoren.KONTO
                            SaldoKreditoren.BEZEICHNUNG = StammKreditoren.BEZEICHNUNG
                            SaldoKreditoren.BuKr = "0"
                            If fields(13).Contains("'") Then
                                SaldoKreditoren.JvkzSoll = Convert.ToDouble(Convert.ToString(Convert.ToDouble(Replace(fields(13), "'", ""), CultureUS)))
                            Else
                                SaldoKreditoren.JvkzSoll = fields(13)
                            End If

                            If fields(14).Contains("'") Then
                                SaldoKreditoren.JvkZHaben = Convert.ToDouble(Convert.ToString(Convert.ToDouble(Replace(fields(14), "'", ""), CultureUS))) * -1
                            Else
                                SaldoKreditoren.JvkZHaben = fields(14) * -1
                            End If

                            SaldoKreditoren.JahrBewegung = System.Math.Round(SaldoKreditoren.JvkzSoll + SaldoKreditoren.JvkZHaben, 2)
                        Else
                            ' Continue For jumps to the next line from inside the Try. Nothing is
                            ' added for this line and no dialog is shown.
                            Continue For
                        End If
                    ' This branch covers every length except 22, including the 21-field layout. OK
                    ' continues with an unfilled record and Cancel leaves the method without
                    ' sorting.
                    Case Else
                        Dim MsgDialog11 As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & vbCrLf & "Datensatzlänge: " & fields.Length, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If MsgDialog11 = Windows.Forms.DialogResult.OK Then
                        ElseIf MsgDialog11 = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If

                End Select

                ' As for customers, an empty account drops both records. A balance is added only
                ' if debit or credit is non-zero.
                If StammKreditoren.KONTO = "" Then
                Else
                    ListeStammKreditoren.Add(StammKreditoren)

                    If SaldoKreditoren.JvkzSoll = "0" And SaldoKreditoren.JvkZHaben = "0" Then
                    Else
                        ListeSaldenKreditoren.Add(SaldoKreditoren)
                    End If
                End If

            Catch ex As Exception
                ' Reports the failing line's first field, field count and error text. Cancel stops
                ' the import before the final sort.
                Dim MsgDialog1 As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(fields Is Nothing, "", fields(0)) & vbCrLf & If(fields Is Nothing, 0, fields.Length) & vbCrLf & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If MsgDialog1 = Windows.Forms.DialogResult.OK Then
                ElseIf MsgDialog1 = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next
        ' The supplier lists are sorted by numeric account in the same way. If any account cannot
        ' be converted to an integer, the exception is swallowed and insertion order is kept.
        Try
            ListeStammKreditoren = (From StammKreditor In ListeStammKreditoren Order By Convert.ToInt64(StammKreditor.KONTO)).ToList
        Catch ex As Exception
        End Try

        Try
            ListeSaldenKreditoren = (From SaldoKreditor In ListeSaldenKreditoren Order By Convert.ToInt64(SaldoKreditor.KONTO)).ToList
        Catch ex As Exception
        End Try

    End Sub
#End Region

End Class
