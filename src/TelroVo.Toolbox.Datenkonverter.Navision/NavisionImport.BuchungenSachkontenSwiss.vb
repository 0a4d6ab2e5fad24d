' Reads Navision general-ledger booking lines, each given as a semicolon-separated string, and
' maps each one onto a fresh Buchung. Each line is parsed with a TextFieldParser, first with quote
' handling and, if that throws, again without it. The column count (25, 24 or 23) then decides
' which column positions feed the account, dates, text and amounts. The account is converted
' through krUmleitungImport, can be checked through skipKontenImport, and is then split into
' account and sub-account through Unterkonto. Settings come from the shared faktoren object, and
' the parser, the reader and CultureUS are class-level fields reused line by line.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter

Partial Public Class NavisionImport

    ''' <summary>
    ''' Each list entry is handled on its own, in list order. A line is passed over when it yields
    ''' no fields, when the skip check returns "0", or when the user presses OK in an error dialog.
    ''' Cancel in either dialog returns at once, so no later line is read.
    ''' </summary>
    Private Sub BuchungenSachkontenEinlesenSwiss(ByVal ListeBuchungenSach As List(Of String))
        ' Amounts are parsed with this en-US culture, so a dot is the decimal separator whatever
        ' the machine culture is. The Swiss apostrophe thousands separator is removed by hand
        ' before parsing.
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")
        Dim buchung As New Buchung
        Dim unterkonto As New Unterkonto
        For buchung_index As Integer = 0 To ListeBuchungenSach.Count - 1    ' buchung_index ist durchlauf, die Buchung die gerade gelesen wird
            ' Each line gets a new Buchung and a new Unterkonto, so no value from the previous
            ' line, such as a sub-account or counter account, carries over into this one.
            If buchung IsNot Nothing Then buchung = Nothing
            buchung = New Buchung
            If unterkonto IsNot Nothing Then unterkonto = Nothing
            unterkonto = New Unterkonto
            Dim fields As String()
            Try
                ' The first attempt treats quoted fields as quoted, so a semicolon inside quotes
                ' stays within one field. The parser and the reader are class fields and are
                ' disposed and cleared right after the single ReadFields call.
                Stringreader = New IO.StringReader(ListeBuchungenSach.Item(buchung_index))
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
                ' If quote-aware parsing throws, for instance on a stray quote inside a field, the
                ' same line is parsed again with quote handling off. Quote characters then stay in
                ' the values, which is why later steps strip Chr(34) from text columns. An
                ' exception thrown here is not caught and leaves the method.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New IO.StringReader(ListeBuchungenSach.Item(buchung_index))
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

            ' ReadFields returns Nothing when the entry holds no data, for example an empty
            ' string. Such entries are skipped without a message.
            If fields Is Nothing Then Continue For
            Try
                ' Every booking gets the new client number and record type "B" before the layout
                ' is known. They are set even for lines that later end in the Case Else dialog.
                buchung.MANDANT = faktoren.Mandant_Nummer_Neu
                buchung.SATZART = "B"
                ' The column count picks the layout. Columns 0 to 4 are the same in all three. In
                ' the 24-column layout every column from the booking text onward sits one position
                ' lower than in the 25-column layout. In the 23-column layout they sit two
                ' positions lower, and the text comes from one column instead of two.
                Select Case fields.Length
                    Case 25
                        buchung.Buchungssatznummer = fields(0)
                        buchung.Herkunftskz = Replace(fields(21), Chr(34), "")
                        buchung.AltKonto = Replace(fields(1), Chr(34), "")
                        ' The origin code has to be read before the account is cleaned. For
                        ' "Vendor" lines the text KT becomes 7, and for any other origin it is
                        ' dropped. For example, KT1234 gives 71234 for a vendor and 1234 for
                        ' anything else.
                        Select Case buchung.Herkunftskz
                            Case "Vendor"
                                If buchung.AltKonto.Contains("KT") = True Then
                                    buchung.AltKonto = Replace(buchung.AltKonto, "KT", "7")
                                End If
                            Case Else
                                If buchung.AltKonto.Contains("KT") = True Then
                                    buchung.AltKonto = Replace(buchung.AltKonto, "KT", "")
                                End If
                        End Select
                        Try
                            ' A numeric account is parsed with the current culture, which drops
                            ' leading zeros, so 0450 becomes 450. Text that is not a number makes
                            ' Convert throw, and the cleaned text is kept as it is.
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try

                        'Konteninhalt in buchung.KONTO übertragen und abprüfen, ob Konvertierungsmöglichkeit vorhanden ist..
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        'Übergang in den Kontokorrentdatei => Abprüfen, ob Buchung übernommen werden soll.
                        If faktoren.SkipKonten_Buchungen = True Then
                            ' SkipKontoCheck gets the cleaned old account, and its result replaces
                            ' AltKonto. A result of "0" jumps to Ueberlespreis, so no account type
                            ' or counter account is worked out for this line. KONTO has already
                            ' been converted at that point.
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then GoTo Ueberlespreis
                        End If
                        'Splitten der Kontonummer in Konto und Unterkonto
                        Dim unterkontoarray As String() = Split(buchung.KONTO, ".")
                        ' A converted account with exactly one dot is split into account and
                        ' sub-account, e.g. 1020.05 into 1020 and 05, and Unterkonto supplies both
                        ' values. An account with no dot, or with more than one, keeps KONTO as
                        ' the converter returned it.
                        If unterkontoarray.Length = 2 Then
                            unterkonto.UnterkontoBuchungErmitteln(unterkontoarray(0), unterkontoarray(1))
                            buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR
                            buchung.KONTO = unterkonto.KONTO    'nur das Konto, ohne Unterkonto
                        End If



                        buchung.BUCHUNGSDATUMTAG = fields(2)
                        ' The fiscal-year month comes from faktoren, using the configured
                        ' fiscal-year start and the raw date text. Calendar month and year come
                        ' from DateTime.Parse with the current culture. A date it cannot read
                        ' throws into the outer handler, which reports the line.
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year

                        buchung.BELEGNR = fields(4)
                        ' The text is built from two columns with quotes removed and trailing
                        ' blanks trimmed. The parts are joined without a separator and wrapped in
                        ' quotes again, e.g. "Miete " and "Mai" give "MieteMai" in quotes.
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(fields(6), Chr(34), "")) & RTrim(Replace(fields(7), Chr(34), "")) & Chr(34)

                        ' This column is cleaned with the same KT rule as the account and then
                        ' copied to AltGegenkonto, which feeds the counter-account lookup after
                        ' the Select.
                        buchung.BU_FREIESFELD1 = Replace(fields(8), Chr(34), "")
                        Select Case buchung.Herkunftskz
                            Case "Vendor"
                                If buchung.BU_FREIESFELD1.Contains("KT") = True Then
                                    buchung.BU_FREIESFELD1 = Replace(buchung.BU_FREIESFELD1, "KT", "7")
                                End If
                            Case Else
                                If buchung.BU_FREIESFELD1.Contains("KT") = True Then
                                    buchung.BU_FREIESFELD1 = Replace(buchung.BU_FREIESFELD1, "KT", "")
                                End If
                        End Select


                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1
                        ' An amount may carry the Swiss apostrophe as thousands separator, which
                        ' is removed before parsing, e.g. 1'234.50 becomes 1234.5. Both branches
                        ' parse with CultureUS, so a comma counts as a thousands separator and
                        ' 12,50 would give 1250.
                        If fields(9).Contains("'") Then
                            buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(fields(9), "'", ""), CultureUS))
                        Else
                            buchung.BETRAG = Convert.ToDouble(fields(9), CultureUS)
                        End If
                        ' Column 14 goes to BU_FREIESFELD2, and columns 17 and 18 go to the debit
                        ' and credit amounts, each with the same apostrophe handling. A value that
                        ' is not a number throws into the outer handler.
                        If fields(14).Contains("'") Then
                            buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(fields(14), "'", ""), CultureUS))
                        Else
                            buchung.BU_FREIESFELD2 = Convert.ToDouble(fields(14), CultureUS)
                        End If
                        If fields(17).Contains("'") Then
                            buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(fields(17), "'", ""), CultureUS))
                        Else
                            buchung.BetragSoll = Convert.ToDouble(fields(17), CultureUS)
                        End If

                        If fields(18).Contains("'") Then
                            buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(fields(18), "'", ""), CultureUS))
                        Else
                            buchung.BetragHaben = Convert.ToDouble(fields(18), CultureUS)
                        End If
                        ' Document date and second document number are copied as text, without
                        ' parsing.
                        buchung.BELEGDATUM = fields(19)
                        buchung.BELEGNR2 = fields(20)


                    ' 24-column layout: the same steps as the 25-column layout, with every column
                    ' from the booking text onward one position lower.
                    Case 24
                        buchung.Buchungssatznummer = fields(0)
                        buchung.Herkunftskz = Replace(fields(20), Chr(34), "")
                        buchung.AltKonto = Replace(fields(1), Chr(34), "")
                        Select Case buchung.Herkunftskz
                            Case "Vendor"
                                If buchung.AltKonto.Contains("KT") = True Then
                                    buchung.AltKonto = Replace(buchung.AltKonto, "KT", "7")
                                End If
                            Case Else
                                If buchung.AltKonto.Contains("KT") = True Then
                                    buchung.AltKonto = Replace(buchung.AltKonto, "KT", "")
                                End If
                        End Select

                        If buchung.AltKonto.Contains("KT") = True Then
                            buchung.AltKonto = Replace(buchung.AltKonto, "KT", "")
                        End If
                        Try
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try

                        'Konteninhalt in buchung.KONTO übertragen und abprüfen, ob Konvertierungsmöglichkeit vorhanden ist..
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        'Übergang in den Kontokorrentdatei => Abprüfen, ob Buchung übernommen werden soll.
                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then GoTo Ueberlespreis
                        End If
                        'Splitten der Kontonummer in Konto und Unterkonto
                        Dim unterkontoarray As String() = Split(buchung.KONTO, ".")
                        If unterkontoarray.Length = 2 Then
                            unterkonto.UnterkontoBuchungErmitteln(unterkontoarray(0), unterkontoarray(1))
                            buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR
                            buchung.KONTO = unterkonto.KONTO    'nur das Konto, ohne Unterkonto
                        End If


                        buchung.BUCHUNGSDATUMTAG = fields(2)
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year
                        buchung.BELEGNR = fields(4)
                        ' Here the booking text comes from columns 5 and 6.
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(fields(5), Chr(34), "")) & RTrim(Replace(fields(6), Chr(34), "")) & Chr(34)

                        buchung.BU_FREIESFELD1 = Replace(fields(7), Chr(34), "")
                        Select Case buchung.Herkunftskz
                            Case "Vendor"
                                If buchung.BU_FREIESFELD1.Contains("KT") = True Then
                                    buchung.BU_FREIESFELD1 = Replace(buchung.BU_FREIESFELD1, "KT", "7")
                                End If
                            Case Else
                                If buchung.BU_FREIESFELD1.Contains("KT") = True Then
                                    buchung.BU_FREIESFELD1 = Replace(buchung.BU_FREIESFELD1, "KT", "")
                                End If
                        End Select
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1
                        ' Amount, free field 2, debit and credit come from columns 8, 13, 16 and
                        ' 17.
                        If fields(8).Contains("'") Then
                            buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(fields(8), "'", ""), CultureUS))
                        Else
                            buchung.BETRAG = Convert.ToDouble(fields(8), CultureUS)
                        End If
                        If fields(13).Contains("'") Then
                            buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(fields(13), "'", ""), CultureUS))
                        Else
                            buchung.BU_FREIESFELD2 = Convert.ToDouble(fields(13), CultureUS)
                        End If
                        If fields(16).Contains("'") Then
                            buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(fields(16), "'", ""), CultureUS))
                        Else
                            buchung.BetragSoll = Convert.ToDouble(fields(16), CultureUS)
                        End If

                        If fields(17).Contains("'") Then
                            buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(fields(17), "'", ""), CultureUS))
                        Else
                            buchung.BetragHaben = Convert.ToDouble(fields(17), CultureUS)
                        End If
                        buchung.BELEGDATUM = fields(18)
                        buchung.BELEGNR2 = fields(19)
                        buchung.Herkunftskz = Replace(fields(20), Chr(34), "")

                    ' 23-column layout: the booking text comes from column 5 alone, and every
                    ' later column sits two positions lower than in the 25-column layout.
                    Case 23
                        buchung.Buchungssatznummer = fields(0)
                        buchung.Herkunftskz = Replace(fields(19), Chr(34), "")
                        buchung.AltKonto = Replace(fields(1), Chr(34), "")
                        Select Case buchung.Herkunftskz
                            Case "Vendor"
                                If buchung.AltKonto.Contains("KT") = True Then
                                    buchung.AltKonto = Replace(buchung.AltKonto, "KT", "7")
                                End If
                            Case Else
                                If buchung.AltKonto.Contains("KT") = True Then
                                    buchung.AltKonto = Replace(buchung.AltKonto, "KT", "")
                                End If
                        End Select

                        If buchung.AltKonto.Contains("KT") = True Then
                            buchung.AltKonto = Replace(buchung.AltKonto, "KT", "")
                        End If
                        Try
                            buchung.AltKonto = Convert.ToDouble(buchung.AltKonto)
                        Catch ex As Exception
                            buchung.AltKonto = buchung.AltKonto
                        End Try

                        'Konteninhalt in buchung.KONTO übertragen und abprüfen, ob Konvertierungsmöglichkeit vorhanden ist..
                        buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                        'Übergang in den Kontokorrentdatei => Abprüfen, ob Buchung übernommen werden soll.
                        If faktoren.SkipKonten_Buchungen = True Then
                            buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)
                            If buchung.AltKonto = "0" Then GoTo Ueberlespreis
                        End If
                        'Splitten der Kontonummer in Konto und Unterkonto
                        Dim unterkontoarray As String() = Split(buchung.KONTO, ".")
                        If unterkontoarray.Length = 2 Then
                            unterkonto.UnterkontoBuchungErmitteln(unterkontoarray(0), unterkontoarray(1))
                            buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR
                            buchung.KONTO = unterkonto.KONTO    'nur das Konto, ohne Unterkonto
                        End If


                        buchung.BUCHUNGSDATUMTAG = fields(2)
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG)
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year
                        buchung.BELEGNR = fields(4)
                        ' With only one text column, the text is that column with quotes stripped
                        ' and trailing blanks trimmed, wrapped in quotes.
                        buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(fields(5), Chr(34), "")) & Chr(34)

                        buchung.BU_FREIESFELD1 = Replace(fields(6), Chr(34), "")
                        Select Case buchung.Herkunftskz
                            Case "Vendor"
                                If buchung.BU_FREIESFELD1.Contains("KT") = True Then
                                    buchung.BU_FREIESFELD1 = Replace(buchung.BU_FREIESFELD1, "KT", "7")
                                End If
                            Case Else
                                If buchung.BU_FREIESFELD1.Contains("KT") = True Then
                                    buchung.BU_FREIESFELD1 = Replace(buchung.BU_FREIESFELD1, "KT", "")
                                End If
                        End Select
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1
                        ' Amount, free field 2, debit and credit come from columns 7, 12, 15 and
                        ' 16, with the same apostrophe handling as above.
                        If fields(7).Contains("'") Then
                            buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(fields(7), "'", ""), CultureUS))
                        Else
                            buchung.BETRAG = Convert.ToDouble(fields(7), CultureUS)
                        End If
                        If fields(12).Contains("'") Then
                            buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(fields(12), "'", ""), CultureUS))
                        Else
                            buchung.BU_FREIESFELD2 = Convert.ToDouble(fields(12), CultureUS)
                        End If
                        If fields(15).Contains("'") Then
                            buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(fields(15), "'", ""), CultureUS))
                        Else
                            buchung.BetragSoll = Convert.ToDouble(fields(15), CultureUS)
                        End If

                        If fields(16).Contains("'") Then
                            buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(fields(16), "'", ""), CultureUS))
                        Else
                            buchung.BetragHaben = Convert.ToDouble(fields(16), CultureUS)
                        End If
                        buchung.BELEGDATUM = fields(17)
                        buchung.BELEGNR2 = fields(18)
                        buchung.Herkunftskz = Replace(fields(19), Chr(34), "")

                    Case Else
                        ' A line with an unknown column count is shown to the user. OK goes on
                        ' with the next line. Cancel ends the whole import at this line.
                        Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & vbCrLf & "Datensatzlänge: " & fields.Length, "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If result = DialogResult.OK Then
                            Continue For
                        ElseIf result = DialogResult.Cancel Then
                            Exit Sub
                        End If

                End Select

                'Kontoart ermitteln
                buchung.KontoTyp(buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

                'Abprüfen, ob es eine Gegenbuchung gibt
                Try
                    ' The counter-account lookup gets the old counter account as a 64-bit integer,
                    ' the amount and the settings. Any error in this first attempt is ignored.
                    buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren)
                Catch ex As Exception

                End Try
                Try
                    ' This attempt decides the fallback. If the counter account is not an integer,
                    ' e.g. empty or containing letters, Convert.ToInt64 throws. The same happens
                    ' if the lookup itself fails. Either way, the booking gets the configured
                    ' clearing account as counter account and BUCHUNGSSL "4".
                    buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren)

                Catch ex As Exception
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    buchung.BUCHUNGSSL = "4"

                End Try
' Target of the skip jump. It lies inside the outer Try, so a skipped line goes on to the next
' entry without a dialog.
Ueberlespreis:
            Catch ex As Exception
                ' Any exception while mapping a line lands here, such as an unreadable date or
                ' amount, and its message is shown. OK goes on with the next line, and Cancel
                ' leaves the method. fields is never Nothing here, because lines without fields
                ' were skipped earlier.
                Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & fields(0) & vbCrLf & "Datensatzlänge: " & fields.Length & vbCrLf & ex.Message, "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If result = DialogResult.OK Then
                    'nix
                ElseIf result = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try
        Next
    End Sub


End Class
