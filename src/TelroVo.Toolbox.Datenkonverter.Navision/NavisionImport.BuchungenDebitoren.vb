' Reads debtor booking records, one semicolon-separated text line per entry, into Buchung objects
' and appends to ListeBuchung those whose fiscal-year month lies inside the configured period.
' Each line is split with a TextFieldParser, first with quote handling and, if that throws, again
' with quotes kept as plain text. The number of fields picks one of five column layouts (28, 20,
' 19, 13 or 12 fields). Every layout resolves the old account, passes it through the account
' redirection and the optional skip list, derives fiscal and calendar month and year from the
' booking date, and copies amounts, texts and the counter account. The work relies on class-level
' state: CultureUS, Stringreader, fieldParser, faktoren, krUmleitungImport, skipKontenImport and
' ListeBuchung.
Option Explicit On
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports VB = Microsoft.VisualBasic

#Region "NavisionImport"
Partial Public Class NavisionImport

    ''' <summary>
    ''' Problems are handled per line with a dialog. For an unknown field count, OK skips the line
    ''' and Cancel leaves the sub. For any other exception, OK goes on with the next line and Cancel
    ''' ends the loop. In both cases, bookings already added stay in ListeBuchung.
    ''' </summary>
    Private Sub BuchungenDebitorenEinlesen(ByVal ListeBuchungenDebitoren As List(Of String))
        ' CultureUS is used only to read amounts that contain apostrophes. After the apostrophes
        ' are removed, the text is read with "." as the decimal point. Convert.ToString then
        ' writes the Double back in the current thread culture.
        CultureUS = Globalization.CultureInfo.CreateSpecificCulture("en-US")
        Dim Buchung As New Buchung
        Dim UnterKontoDebitor As New Unterkonto

        ' Buchung and UnterKontoDebitor are created anew for each line. ListeBuchung holds
        ' references, so reusing one object would make every list entry show the values of the
        ' last line.
        For i1 As Integer = 0 To ListeBuchungenDebitoren.Count - 1
            If (Not Buchung Is Nothing) Then Buchung = Nothing
            Buchung = New Buchung
            If (Not UnterKontoDebitor Is Nothing) Then UnterKontoDebitor = Nothing
            UnterKontoDebitor = New Unterkonto
            Dim Spalte() As String
            ' The quoted parse comes first. If it throws, for example on an unbalanced quote, the
            ' catch block parses the same line again with quotes treated as ordinary characters.
            ' Quotes can then remain inside fields, which is why the layouts below strip " from
            ' account, counter account and text. If the retry also throws, the exception is not
            ' handled inside this loop.
            Try
                Stringreader = New IO.StringReader(ListeBuchungenDebitoren.Item(i1))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                Spalte = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch e As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New IO.StringReader(ListeBuchungenDebitoren.Item(i1))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                Spalte = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try

            ' SATZART and MANDANT are set before the layout switch, so they hold the same values
            ' whatever layout a line uses.
            Try
                Buchung.SATZART = "B"
                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu

                ' The field count alone decides which column holds which value. A source line with
                ' an extra or missing separator therefore falls into another layout or into Case
                ' Else.
                Select Case Spalte.Length
                    Case 28
                        ' 28-field layout: the account is in column 4, the booking date in 2, the
                        ' document date in 3 and the counter account in 5. Amount, debit and
                        ' credit are in 6, 7 and 8, foreign-currency debit and credit in 11 and
                        ' 12, and currency, origin code, document number and text in 13, 16, 26
                        ' and 27.
                        Buchung.AltKonto = Replace(Spalte(4), """", "")

                        ' Numeric accounts are passed through Double, so "010100" ends up as
                        ' 10100. Text that is not a number makes Convert throw, and the stripped
                        ' value is then kept unchanged.
                        Try
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch f As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        ' KONTO is computed from the normalized old account before the skip check
                        ' runs, so the skip check has no effect on KONTO.
                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        ' SkipKontoCheck replaces AltKonto with its result. A result of "0" drops
                        ' the line before any date parsing, so it is neither added nor reported.
                        ' Any other result is the value KontoTyp later works with.
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If Buchung.AltKonto = "0" Then Continue For
                        End If
                        ' ErmittelnWirtschaftJahresMonat turns the booking date into a month
                        ' relative to the fiscal-year start, and this value drives the period
                        ' filter at the end. DateTime.Parse reads the date in the current culture,
                        ' and a date it cannot read sends the line to the error dialog.
                        Buchung.BUCHUNGSDATUMTAG = Spalte(2)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                        Buchung.BELEGDATUM = Spalte(3)
                        ' The counter account is stored twice: once as a free field, and once as
                        ' AltGegenkonto, which is later resolved through KontenblattGegenkonto.
                        Buchung.BU_FREIESFELD1 = Replace(Spalte(5), """", "")
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                        ' Only values containing an apostrophe are converted. For example,
                        ' "1'234.50" becomes 1234.5. Values without one are taken over as the raw
                        ' text.
                        If Spalte(6).Contains("'") Then
                            Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(Spalte(6), "'", ""), CultureUS))
                        Else
                            Buchung.BETRAG = Spalte(6)
                        End If
                        If Spalte(7).Contains("'") Then
                            Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(Spalte(7), "'", ""), CultureUS))
                        Else
                            Buchung.BetragSoll = Spalte(7)
                        End If

                        If Spalte(8).Contains("'") Then
                            Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(Spalte(8), "'", ""), CultureUS))
                        Else
                            Buchung.BetragHaben = Spalte(8)
                        End If

                        If Spalte(11).Contains("'") Then
                            Buchung.BetragFWSoll = Convert.ToString(Convert.ToDouble(Replace(Spalte(11), "'", ""), CultureUS))
                        Else
                            Buchung.BetragFWSoll = Spalte(11)
                        End If
                        If Spalte(12).Contains("'") Then
                            Buchung.BetragFWHaben = Convert.ToString(Convert.ToDouble(Replace(Spalte(12), "'", ""), CultureUS))
                        Else
                            Buchung.BetragFWHaben = Spalte(12)
                        End If

                        Buchung.WAEHRUNGSID = Spalte(13)

                        Buchung.Herkunftskz = Spalte(16)

                        Buchung.BELEGNR = Spalte(26)

                        ' Embedded quotes and trailing spaces are removed, and the text is wrapped
                        ' in exactly one pair of quotes. For example, Rg "A" followed by spaces
                        ' becomes "Rg A".
                        Buchung.BUCHUNGSTEXT = """" & RTrim(Replace(Spalte(27), """", "")) & """"


                    ' 20-field layout: the account is in column 1, the booking date in 2, the
                    ' document number in 4, the text in 6, the amount in 8, the counter account in
                    ' 15 and the document date in 18. This layout has no separate debit and credit
                    ' columns.
                    Case 20
                        Buchung.AltKonto = Replace(Spalte(1), """", "")

                        Try
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch f As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)

                            If Buchung.AltKonto = "0" Then Continue For
                        End If
                        Buchung.BUCHUNGSDATUMTAG = Spalte(2)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        Buchung.BELEGNR = RTrim(Spalte(4))
                        Buchung.BUCHUNGSTEXT = """" & RTrim(Replace(Spalte(6), """", "")) & """"
                        If Spalte(8).Contains("'") Then
                            Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(Spalte(8), "'", ""), CultureUS))
                        Else
                            Buchung.BETRAG = Spalte(8)
                        End If
                        Buchung.BU_FREIESFELD1 = Replace(Spalte(15), """", "")
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                        Buchung.BELEGDATUM = Spalte(18)


                    ' 19-field layout: like the 20-field one with every column from the text
                    ' onward moved left by one. It also carries debit and credit in columns 16 and
                    ' 17.
                    Case 19
                        Buchung.AltKonto = Replace(Spalte(1), """", "")

                        ' Account numbers shorter than five characters are padded to five: a
                        ' leading 1, then zeros as needed. For example, "42" becomes "10042" and
                        ' "7" becomes "10007". Empty values and values of five or more characters
                        ' stay unchanged. Padding happens before the Double normalization, so
                        ' "0042" becomes "10042".
                        If Buchung.AltKonto.Length < 5 Then
                            If Buchung.AltKonto.Length = 4 Then
                                Buchung.AltKonto = "1" & Buchung.AltKonto
                            Else
                                If Buchung.AltKonto.Length = 3 Then
                                    Buchung.AltKonto = "10" & Buchung.AltKonto
                                Else
                                    If Buchung.AltKonto.Length = 2 Then
                                        Buchung.AltKonto = "100" & Buchung.AltKonto
                                    Else
                                        If Buchung.AltKonto.Length = 1 Then
                                            Buchung.AltKonto = "1000" & Buchung.AltKonto
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        Try
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch f As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)

                            If Buchung.AltKonto = "0" Then Continue For
                        End If
                        Buchung.BUCHUNGSDATUMTAG = Spalte(2)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        Buchung.BELEGNR = RTrim(Spalte(4))
                        Buchung.BUCHUNGSTEXT = """" & RTrim(Replace(Spalte(5), """", "")) & """"
                        If Spalte(7).Contains("'") Then
                            Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(Spalte(7), "'", ""), CultureUS))
                        Else
                            Buchung.BETRAG = Spalte(7)
                        End If

                        Buchung.BU_FREIESFELD1 = Replace(Spalte(14), """", "")
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1

                        ' Debit and credit are kept as separate fields alongside the amount from
                        ' column 7.
                        If Spalte(16).Contains("'") Then
                            Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(Spalte(16), "'", ""), CultureUS))
                        Else
                            Buchung.BetragSoll = Spalte(16)
                        End If

                        If Spalte(17).Contains("'") Then
                            Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(Spalte(17), "'", ""), CultureUS))
                        Else
                            Buchung.BetragHaben = Spalte(17)
                        End If


                        Buchung.BELEGDATUM = Spalte(18)

                    ' 13-field layout: the account is in column 0, the booking date in 1, the
                    ' document number in 2, the text in 3, the amount in 5, the net date in 6, the
                    ' counter account in 8 and the document date in 12. Only this layout fills
                    ' NETTODATUM.
                    Case 13
                        Buchung.AltKonto = Replace(Spalte(0), """", "")

                        Try
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch f As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)

                            If Buchung.AltKonto = "0" Then Continue For
                        End If
                        Buchung.BUCHUNGSDATUMTAG = Spalte(1)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        Buchung.BELEGNR = RTrim(Spalte(2))
                        Buchung.BUCHUNGSTEXT = """" & RTrim(Replace(Spalte(3), """", "")) & """"
                        If Spalte(5).Contains("'") Then
                            Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(Spalte(5), "'", ""), CultureUS))
                        Else
                            Buchung.BETRAG = Spalte(5)
                        End If
                        Buchung.NETTODATUM = Spalte(6)

                        Buchung.BU_FREIESFELD1 = Replace(Spalte(8), """", "")
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1

                        Buchung.BELEGDATUM = Spalte(12)

                    Case 12

                        'Spalte(1)	= Buchungsdatum
                        'Spalte(3)	= BelegNr
                        'Spalte(4)	= Buchungstext (Klartext)
                        'Spalte(6)	= Wert
                        'Spalte(8)	= Gegenkonto ---> Umlauschlüsseln

                        Buchung.AltKonto = Replace(Spalte(0), """", "")

                        ' 12-field layout: the columns match the 13-field one up to the counter
                        ' account but are shifted one place to the right from the document number
                        ' on. There is no separate document date.
                        Try
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch f As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)

                            If Buchung.AltKonto = "0" Then Continue For
                        End If
                        'Spalte(1)	= Buchungsdatum
                        Buchung.BUCHUNGSDATUMTAG = Spalte(1)
                        ' Fiscal and calendar periods are derived from the booking date in column
                        ' 1, in the same way as in the other layouts.
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        Buchung.BELEGNR = RTrim(Spalte(3))

                        Buchung.BUCHUNGSTEXT = """" & RTrim(Replace(Spalte(4), """", "")) & """"

                        If Spalte(6).Contains("'") Then
                            Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(Spalte(6), "'", ""), CultureUS))
                        Else
                            Buchung.BETRAG = Spalte(6)
                        End If

                        'Hier muß das Gegenkonto besorgt werden
                        Buchung.BU_FREIESFELD1 = Replace(Spalte(8), """", "")
                        ' This layout has no document date column, so BELEGDATUM reuses the
                        ' booking date from column 1.
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                        Buchung.BELEGDATUM = Spalte(1)
                    Case Else
                        ' The message shows the first field and the field count so the user can
                        ' find the unrecognized record. A dialog result other than OK or Cancel
                        ' cannot come from these buttons.
                        Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & Spalte(0) & vbCrLf & "Datensatzlänge: " & Spalte.Length, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If result = DialogResult.OK Then
                            Continue For
                        ElseIf result = DialogResult.Cancel Then
                            Exit Sub
                        End If
                End Select
                ' KontoTyp receives the old account as returned by the skip check, together with
                ' the new debtor and creditor ranges and the multipliers for personal and general
                ' ledger accounts.
                Buchung.KontoTyp(Buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)
                Try
                    ' The counter account must convert to Int64. An empty or non-numeric value, or
                    ' any exception inside KontenblattGegenkonto, falls back to the clearing
                    ' account with BUCHUNGSSL "4" instead of dropping the line.
                    Buchung.KontenblattGegenkonto(Convert.ToInt64(Buchung.AltGegenkonto), Buchung.BETRAG, faktoren)
                Catch e As Exception
                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    Buchung.BUCHUNGSSL = "4"
                End Try

                ' Both period bounds are inclusive. With PeriodeVon 1 and PeriodeBis 3, bookings
                ' in fiscal months 1, 2 and 3 are kept. A WjMonat that cannot be read as Int32
                ' goes to the error dialog instead.
                If ((Convert.ToInt32(Buchung.WjMonat) * 1 >= faktoren.PeriodeVon) And (Convert.ToInt32(Buchung.WjMonat) * 1 <= faktoren.PeriodeBis)) = True Then
                    ListeBuchung.Add(Buchung)
                End If

            Catch e As Exception
                Dim result As DialogResult = MessageBox.Show("Fehler in Zeile: " & i1.ToString & vbCrLf & e.Message, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                ElseIf result = DialogResult.Cancel Then
                    Exit For
                End If
            End Try
        Next
    End Sub

End Class
#End Region
