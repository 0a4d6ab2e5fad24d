' Reads creditor booking records, each given as one semicolon-separated text line, and turns every
' line into a Buchung that is appended to ListeBuchung when its fiscal-year month lies in the
' selected period. Each line is split by TextFieldParser, first with quoted-field handling and, if
' that throws, again without it; the resulting field count (28, 19, 15, 14 or 13) selects the
' column layout. The old account passes through krUmleitungImport and optionally skipKontenImport,
' then KontoTyp and KontenblattGegenkonto settle account type and contra account. The method
' relies on shared class state (faktoren, CultureUS, Stringreader, fieldParser, ListeBuchung) and
' reports problems in message boxes whose Cancel button stops the whole run.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

Partial Public Class NavisionImport

#Region "Buchungen Kreditoren einlesen"
    Private Sub BuchungenKreditorenEinlesen(ByVal ListeBuchungenKreditoren As List(Of String))
        ' CultureUS is used only by the 19-field layout to read amounts with a dot as decimal
        ' separator.
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")

        Dim buchung As New Buchung
        Dim unterkonto As New Unterkonto

        Dim datenliste() As String
        For i As Integer = 0 To ListeBuchungenKreditoren.Count - 1
            ' Each line needs a new Buchung because the previous object may already sit in
            ' ListeBuchung; reusing it would overwrite that stored entry.
            If Not buchung Is Nothing Then buchung = Nothing
            buchung = New Buchung
            If Not unterkonto Is Nothing Then unterkonto = Nothing
            unterkonto = New Unterkonto

            Try
                ' ReadFields is called once, so only the first record of each list entry is read;
                ' one entry is expected to hold exactly one booking.
                Stringreader = New StringReader(ListeBuchungenKreditoren(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                ' With quote handling on, a badly quoted field makes ReadFields throw, which leads
                ' to the plain re-parse in the Catch block.
                fieldParser.HasFieldsEnclosedInQuotes = True
                datenliste = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                ' The second pass ignores quotes, so quote characters stay inside the fields; the
                ' Replace(…, Chr(34), "") calls below strip them. An exception in this block is
                ' not caught inside the loop and leaves the method.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(ListeBuchungenKreditoren(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                datenliste = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try


            Try
                buchung.MANDANT = faktoren.Mandant_Nummer_Neu
                buchung.SATZART = "B"
                ' The number of fields is the only clue to the export layout; each Case maps its
                ' own column positions.
                Select Case datenliste.Length
                    Case 28
                        buchung.AltKonto = Replace(datenliste(4), Chr(34), "")
                        Try
                            ' Passing the account through Double and back into the text property
                            ' drops leading zeros, e.g. "007001" becomes "7001"; non-numeric text
                            ' raises an exception and is left unchanged.
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try
                        ' KONTO is derived from the cleaned old account, so any normalisation of
                        ' AltKonto must happen before this call.
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            ' The skip check signals an excluded account by returning "0"; the
                            ' line is then dropped silently, without a message and without
                            ' reaching ListeBuchung.
                            If buchung.AltKonto = "0" Then Continue For
                        End If

                        buchung.BUCHUNGSDATUMTAG = datenliste(2)
                        ' WjMonat is the month within the fiscal year starting at Wj_Beginn and is
                        ' what the period filter at the end of the loop compares.
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        ' Date.Parse uses the current culture, so the date text must match it; a
                        ' parse failure is reported by the outer Catch.
                        buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year
                        buchung.BELEGDATUM = datenliste(3)
                        buchung.BU_FREIESFELD1 = (Replace(datenliste(5), Chr(34), ""))
                        ' The contra account is kept both as free field and as AltGegenkonto; the
                        ' latter must be numeric for the Int64 conversion after the Select.
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1

                        ' In this layout the amounts, foreign-currency amounts and currency id are
                        ' copied as raw text without conversion.
                        buchung.BETRAG = datenliste(6)
                        buchung.BetragSoll = datenliste(7)
                        buchung.BetragHaben = datenliste(8)

                        buchung.BetragFWSoll = datenliste(11)
                        buchung.BetragFWHaben = datenliste(12)
                        buchung.WAEHRUNGSID = datenliste(13)

                        buchung.Herkunftskz = datenliste(16)
                        buchung.BELEGNR = datenliste(26)
                        ' Inner quotes and trailing blanks are removed and the text is wrapped in
                        ' one pair of quotes, e.g. Miete "Mai" followed by spaces becomes "Miete
                        ' Mai".
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(datenliste(27), Chr(34), "")) & Chr(34)

                    Case 19
                        buchung.AltKonto = Replace(datenliste(1), Chr(34), "")
                        ' Account numbers shorter than five characters are padded to five with a
                        ' leading 7 and zeros: "12" becomes "70012", "4711" becomes "74711"; five
                        ' or more characters stay as they are.
                        If buchung.AltKonto.Length < 5 Then
                            If buchung.AltKonto.Length = 4 Then
                                buchung.AltKonto = "7" & buchung.AltKonto
                            ElseIf buchung.AltKonto.Length = 3 Then
                                buchung.AltKonto = "70" & buchung.AltKonto
                            ElseIf buchung.AltKonto.Length = 2 Then
                                buchung.AltKonto = "700" & buchung.AltKonto
                            ElseIf buchung.AltKonto.Length = 1 Then
                                buchung.AltKonto = "7000" & buchung.AltKonto
                            End If
                        End If
                        Try
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then Continue For
                        End If

                        buchung.BUCHUNGSDATUMTAG = datenliste(2)
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year

                        buchung.BELEGNR = RTrim((datenliste(4)))
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(datenliste(5), Chr(34), "")) & Chr(34)

                        ' Amounts with an apostrophe as thousands separator are normalised:
                        ' "1'234.50" becomes "1234.50", is read as 1234.5 with en-US rules, then
                        ' written back as text in the current culture.
                        If datenliste(7).Contains("'") = True Then
                            buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(datenliste(7), "'", ""), CultureUS))
                        Else
                            buchung.BETRAG = datenliste(7)
                        End If

                        buchung.BU_FREIESFELD1 = Replace(datenliste(14), Chr(34), "")
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1

                        If datenliste(16).Contains("'") = True Then
                            buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(datenliste(16), "'", ""), CultureUS))
                        Else
                            buchung.BetragSoll = datenliste(16)
                        End If

                        If datenliste(17).Contains("'") = True Then
                            buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(datenliste(17), "'", ""), CultureUS))
                        Else
                            buchung.BetragHaben = datenliste(17)
                        End If
                        buchung.BELEGDATUM = datenliste(18)

                    ' The 15-field layout carries one signed amount only; Soll and Haben are
                    ' derived from its sign below.
                    Case 15
                        buchung.AltKonto = Replace(datenliste(0), Chr(34), "")
                        Try
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then Continue For
                        End If

                        buchung.BUCHUNGSDATUMTAG = datenliste(1)
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year

                        buchung.BELEGNR = datenliste(2)
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(datenliste(3), Chr(34), "")) & Chr(34)

                        buchung.BETRAG = datenliste(6)
                        ' The text amount is compared with 0 as a number: "250" goes to
                        ' BetragSoll, "-50" goes to BetragHaben with its minus sign, and zero
                        ' leaves both unset.
                        Select Case buchung.BETRAG
                            Case Is > 0
                                buchung.BetragSoll = buchung.BETRAG
                            Case Is < 0
                                buchung.BetragHaben = buchung.BETRAG
                        End Select
                        ' NETTODATUM exists only in the 15, 14 and 13 field layouts.
                        buchung.NETTODATUM = datenliste(7)
                        buchung.AltGegenkonto = (Replace(datenliste(9), Chr(34), ""))
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto
                        buchung.BELEGDATUM = datenliste(13)

                    ' Compared with the 15-field layout, the document number moves to column 3 and
                    ' the amount no longer sets Soll or Haben.
                    Case 14
                        buchung.AltKonto = Replace(datenliste(0), Chr(34), "")
                        Try
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then Continue For
                        End If

                        buchung.BUCHUNGSDATUMTAG = datenliste(1)
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year

                        buchung.BELEGNR = RTrim((datenliste(3)))
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(datenliste(4), Chr(34), "")) & Chr(34)

                        buchung.BETRAG = datenliste(6)
                        buchung.NETTODATUM = datenliste(7)
                        buchung.BU_FREIESFELD1 = Replace(datenliste(9), Chr(34), "")
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1
                        buchung.BELEGDATUM = datenliste(13)

                    ' This layout matches the 14-field one with every column from index 2 onward
                    ' shifted down by one.
                    Case 13
                        buchung.AltKonto = Replace(datenliste(0), Chr(34), "")
                        Try
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then Continue For
                        End If


                        buchung.BUCHUNGSDATUMTAG = datenliste(1)
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year

                        buchung.BELEGNR = RTrim((datenliste(2)))
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(datenliste(3), Chr(34), "")) & Chr(34)
                        buchung.BETRAG = datenliste(5)
                        buchung.NETTODATUM = datenliste(6)
                        buchung.BU_FREIESFELD1 = Replace(datenliste(8), Chr(34), "")
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1
                        buchung.BELEGDATUM = datenliste(12)

                    Case Else
                        ' OK goes on with the next line, Cancel ends the whole import.
                        ' Bookings already added stay in ListeBuchung.
                        Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & datenliste(0) & vbCrLf &
                        "Datensatzlänge: " & datenliste.Length, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If result = DialogResult.Cancel Then
                            Exit Sub
                        End If
                        Continue For

                End Select

                ' Runs for every line that was mapped and not skipped, classifying the account
                ' with the number ranges and multipliers from faktoren.
                buchung.KontoTyp(buchung.AltKonto, faktoren.Multiplikator_Personenkonten,
                faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren,
                faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren,
                faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

                Try
                    ' An empty or non-numeric contra account makes Convert.ToInt64 throw, as does
                    ' any failure inside KontenblattGegenkonto; in both cases the booking falls
                    ' back to the clearing account with BUCHUNGSSL "4".
                    buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren)
                Catch ex As Exception
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    buchung.BUCHUNGSSL = "4"
                End Try

                ' Periodenwahl anwenden
                Dim scPeriode As Int32 = 0
                ' Both bounds are inclusive: with PeriodeVon 1 and PeriodeBis 6, a booking in
                ' fiscal month 6 is kept and one in month 7 is dropped.
                If (Convert.ToInt32(buchung.WjMonat) * 1) >= faktoren.PeriodeVon And (Convert.ToInt32(buchung.WjMonat) * 1) <= faktoren.PeriodeBis Then
                    scPeriode = 1
                End If

                ' This is the only place a booking is stored; lines outside the period are
                ' discarded without notice.
                If scPeriode = 1 Then ListeBuchung.Add(buchung)

            Catch ex As Exception
                ' Any other failure in the mapping, such as a missing column or an unparsable
                ' date, lands here; OK moves on to the next line and Cancel stops the import.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(datenliste IsNot Nothing AndAlso datenliste.Length > 0, datenliste(0), "") & vbCrLf &
                ex.Message, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next

    End Sub
#End Region

End Class
