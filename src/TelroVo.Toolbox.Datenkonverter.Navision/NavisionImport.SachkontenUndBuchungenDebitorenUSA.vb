' Reads semicolon-separated US-format export lines into the import's class-level lists. One method
' turns ledger-account rows into account master records, optional sub-accounts and balances; the
' other turns debtor posting rows into bookings. Both parse each line with a TextFieldParser held
' in shared fields, first with quoted fields and, if that throws, again with quotes read as plain
' text, and both accept only one field count (11 and 28). Account numbers go through
' krUmleitungImport.KonverterKonto and every setting comes from faktoren, which must be filled
' before either method runs. A row error shows an OK/Cancel box where OK goes on and Cancel stops
' reading.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports TelroVo.Toolbox.Common.Parameter
Imports System.Globalization
Imports TelroVo.Toolbox.Common.Ausgabe


Partial Public Class NavisionImport

    ''' <summary>
    ''' Builds one Sachkonto, one Saldo and possibly one Unterkonto per line, appends them to
    ''' ListeStammSachkonten, ListeStammUnterkonten and ListeSaldenSachkonten, then sorts those
    ''' lists by account number; heading, total, zero-valued and out-of-range rows are dropped
    ''' without a message.
    ''' </summary>
    Private Sub SachkontenEinlesenUSA(ByVal ListeSachkonten As List(Of String))
        Dim SachkontoStamm As New Sachkonto
        Dim Unterkonto As New Unterkonto
        Dim SaldoSachkonto As New Saldo
        Dim SachWork() As String
        Dim uWork() As String

        ' CultureUS is used only for amounts that contain an apostrophe; every other amount goes
        ' through CDbl under the current culture.
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")

        For i As Integer = 0 To ListeSachkonten.Count - 1
            Dim Verzweigung As String = ""

            ' New objects are needed for every row because the previous row's instances may
            ' already be in the result lists, and reusing them would overwrite those entries.
            If SachkontoStamm IsNot Nothing Then
                SachkontoStamm = Nothing
            End If
            SachkontoStamm = New Sachkonto

            If SaldoSachkonto IsNot Nothing Then
                SaldoSachkonto = Nothing
            End If
            SaldoSachkonto = New Saldo

            If Unterkonto IsNot Nothing Then
                Unterkonto = Nothing
            End If
            Unterkonto = New Unterkonto
            ' A quoted parse throws on stray double quotes, for example an unbalanced quote inside
            ' a description; the catch then reparses the same line with quotes read as ordinary
            ' text.
            Try
                Stringreader = New StringReader(ListeSachkonten(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                SachWork = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(ListeSachkonten(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                SachWork = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try

            Try
                ' Rows with an empty field 1, an asterisk in field 1, or one of the listed
                ' keywords in field 2 or 3 are skipped; a row too short for these indexes throws
                ' and ends up in the catch below.
                If SachWork(1) = "" Then Continue For
                If SachWork(1).Contains("*") Then Continue For
                If SachWork(2).Contains("Summe") Then Continue For
                If SachWork(2).Contains("Total") Then Continue For
                If SachWork(2).Contains("Ueberschrift") Then Continue For
                If SachWork(2).Contains("GuV") Then Continue For
                If SachWork(3).Contains("Summe") Then Continue For
                If SachWork(3).Contains("Ueberschrift") Then Continue For
                ' Master records take the date faktoren.Wj_Beginn, and balances take
                ' faktoren.Wj_Ende.
                SachkontoStamm.SATZART = "K"
                SachkontoStamm.MANDANT = faktoren.Mandant_Nummer_Neu
                SachkontoStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                SaldoSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                SaldoSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                ' Only rows with exactly 11 fields are converted; any other count is reported in
                ' the dialog.
                Select Case SachWork.Length
                    Case Is = 11
                        ' A first field that is not numeric once quotes are removed marks a
                        ' non-account row, and that row is skipped silently.
                        If Not IsNumeric(Replace(SachWork(0), """", "")) Then Continue For
                        Verzweigung = Replace(SachWork(0), """", "")
                        Try
                            ' Normalises the part before the dot, so "0400" becomes "400" and the
                            ' sub-account keeps all its digits. If conversion fails, the
                            ' quote-stripped text is kept.
                            Dim Kontoteile = Split(Verzweigung, ".")
                            Kontoteile(0) = CStr(Convert.ToDouble(Kontoteile(0)))
                            Verzweigung = Join(Kontoteile, ".")
                        Catch ex As Exception
                            Verzweigung = Verzweigung
                        End Try

                        ' The normalised number is converted before it is split, so the
                        ' sub-account test below looks at the converted form.
                        SachkontoStamm.KONTO = krUmleitungImport.KonverterKonto(Verzweigung, faktoren.KrWechselAktiv)
                        SachkontoStamm.BEZEICHNUNG = LTrim(SachWork(1))
                        SachkontoStamm.KURZBEZ = LTrim(SachWork(1))
                        Dim uText As String = SachWork(2)
                        SachkontoStamm.KONTENART = LTrim(SachWork(3))
                        ' A converted number with one dot, such as 400.01, is split so 400 becomes
                        ' the main account and 01 the sub-account. The names are then cleared, so
                        ' the main record and its balance carry no text. With two or more dots the
                        ' number stays whole, and CULng below throws.
                        uWork = Split(SachkontoStamm.KONTO, ".")
                        If uWork.Length = 2 Then
                            SachkontoStamm.KONTO = uWork(0)
                            Unterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, uWork(1), SachkontoStamm.BEZEICHNUNG, uWork(0))
                            SachkontoStamm.KURZBEZ = ""
                            SachkontoStamm.BEZEICHNUNG = ""
                        End If
                        ' KONTO is passed as a number together with
                        ' faktoren.Multiplikator_Sachkonten, and the range check on the next line
                        ' reads KONTO after this call.
                        SachkontoStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, CULng(SachkontoStamm.KONTO), faktoren.Multiplikator_Sachkonten)
                        ' Account 0 and numbers above faktoren.Neu_Skr_Bis_Sachkonten are dropped;
                        ' with a limit of 99999, an account 140000 is skipped.
                        If CDbl(SachkontoStamm.KONTO) * 1 = CDbl("0") Or CDbl(SachkontoStamm.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten Then Continue For
                        SaldoSachkonto.KONTO = SachkontoStamm.KONTO
                        SaldoSachkonto.BEZEICHNUNG = SachkontoStamm.BEZEICHNUNG
                        SaldoSachkonto.BuKr = "0"
                        ' An apostrophe is a thousands separator here. Field 4 "1'234.50" becomes
                        ' "1234.50", is read with en-US as 1234.5, then goes back through a string
                        ' and CDbl under the current culture. Field 6 is treated the same way.
                        If SachWork(4).Contains("'") Then
                            SaldoSachkonto.EndSaldo = CDbl(Convert.ToString(Convert.ToDouble((Replace(SachWork(4), "'", "")), CultureUS)))
                        Else
                            SaldoSachkonto.EndSaldo = CDbl(SachWork(4))
                        End If

                        If SachWork(6).Contains("'") Then
                            SaldoSachkonto.JahrBewegung = CDbl(Convert.ToString(Convert.ToDouble((Replace(SachWork(6), "'", "")), CultureUS)))
                        Else
                            SaldoSachkonto.JahrBewegung = CDbl(SachWork(6))
                        End If

                        ' An account with neither an end balance nor a yearly movement is left out
                        ' of all three lists.
                        If SaldoSachkonto.EndSaldo = CDbl("0") And SaldoSachkonto.JahrBewegung = CDbl("0") Then
                            Continue For
                        End If
                    Case Else
                        ' OK skips only this row. Cancel leaves the method, so the lists keep what
                        ' was added so far and nothing is sorted.
                        Dim dlgResult As DialogResult = MessageBox.Show(
                            "Fehler bei Konto: " & SachWork(0) & vbNewLine &
                            "Datensatzlänge: " & SachWork.Length,
                            "Hinweis Sachkonten", MessageBoxButtons.OKCancel,
                            MessageBoxIcon.Error)
                        If (dlgResult = DialogResult.OK) Then
                        ElseIf (dlgResult = DialogResult.Cancel) Then
                            Exit Sub
                        End If
                        Continue For
                End Select
                ListeStammSachkonten.Add(SachkontoStamm)
                ' A new Unterkonto is created for every row, so this check decides whether the row
                ' adds one.
                If (Unterkonto.SATZARTUKTO = "UK") Then
                    ListeStammUnterkonten.Add(Unterkonto)
                End If

                ListeSaldenSachkonten.Add(SaldoSachkonto)
            Catch ex As Exception
                ' The dialog shows the first field, the field count and the exception text; Cancel
                ' ends the method before sorting.
                If SachWork Is Nothing Then Continue For
                Dim dlgResult As DialogResult = MessageBox.Show(
                    "Fehler bei Konto: " & SachWork(0) & vbNewLine &
                    SachWork.Length & vbNewLine &
                    ex.Message,
                    "Hinweis Sachkonten", MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Error)
                If (dlgResult = DialogResult.OK) Then
                ElseIf (dlgResult = DialogResult.Cancel) Then
                    Exit Sub
                End If
            End Try
        Next i
        Try
            ' The sort key is KONTO as Int64, and a value that does not convert throws and shows
            ' the information box. If the master sort succeeds and the sub-account sort throws,
            ' only the master list is reordered.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkonto As Sachkonto) Convert.ToInt64(StammSachkonto.KONTO)).ToList
            ListeStammUnterkonten = ListeStammUnterkonten.OrderBy(Function(StammUnterkonto As Unterkonto) Convert.ToInt64(StammUnterkonto.KONTO)).Select(Function(StammUnterkonto As Unterkonto) StammUnterkonto).ToList
        Catch ex As Exception
            MessageBox.Show(
            "Es konnnten nicht alle Unterkonten aufgelöst werden.",
            "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK,
            MessageBoxIcon.Information)
        End Try
        Try
            ' Balances are sorted on their own; a failure is ignored and leaves them in input
            ' order.
            ListeSaldenSachkonten = ListeSaldenSachkonten.OrderBy(Function(SaldoSachkonten As Saldo) Convert.ToInt64(SaldoSachkonten.KONTO)).ToList
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds one Buchung per line with exactly 28 fields, resolves its account and contra account,
    ''' and adds it to ListeBuchung only when its fiscal month lies in the inclusive range
    ''' faktoren.PeriodeVon to PeriodeBis.
    ''' </summary>
    Private Sub BuchungenDebitorenEinlesenUSA(ByVal ListeBuchungenDebitoren As List(Of String))
        Dim BuchungKreditoren() As String
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")
        Dim BuchungDebitoren53 As New Buchung
        Dim UnterkontoBuchung As New Unterkonto

        For i As Integer = 0 To ListeBuchungenDebitoren.Count - 1
            ' New objects for every row keep earlier bookings already in ListeBuchung from being
            ' overwritten.
            If BuchungDebitoren53 IsNot Nothing Then
                BuchungDebitoren53 = Nothing
            End If
            BuchungDebitoren53 = New Buchung
            If UnterkontoBuchung IsNot Nothing Then
                UnterkontoBuchung = Nothing
            End If
            UnterkontoBuchung = New Unterkonto

            ' Same two-step parse as for ledger accounts: quoted first, and plain if the quoted
            ' parse throws.
            Try
                Stringreader = New StringReader(ListeBuchungenDebitoren(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                BuchungKreditoren = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(ListeBuchungenDebitoren(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                BuchungKreditoren = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try

            Try
                BuchungDebitoren53.SATZART = "B"
                BuchungDebitoren53.MANDANT = faktoren.Mandant_Nummer_Neu

                Select Case BuchungKreditoren.Length
                    Case Is = 28
                        ' Field 4 is the account. Quotes and "KT" are removed and leading zeros
                        ' dropped, so "KT01000" becomes "01000" and then "1000"; text that is not
                        ' a number is kept as it is.
                        BuchungDebitoren53.AltKonto = Replace(BuchungKreditoren(4), """", "")
                        If BuchungDebitoren53.AltKonto.Contains("KT") Then
                            BuchungDebitoren53.AltKonto = Replace(BuchungDebitoren53.AltKonto, "KT", "")
                        End If
                        Try
                            BuchungDebitoren53.AltKonto = CStr(Convert.ToDouble(BuchungDebitoren53.AltKonto))
                        Catch ex As Exception
                            BuchungDebitoren53.AltKonto = BuchungDebitoren53.AltKonto
                        End Try

                        ' KONTO is derived here, before the skip check below may replace AltKonto.
                        BuchungDebitoren53.KONTO = krUmleitungImport.KonverterKonto(BuchungDebitoren53.AltKonto, faktoren.KrWechselAktiv)

                        ' Field 2 is the posting date. DateTime.Parse reads it under the current
                        ' culture, and a date it cannot read throws into the catch.
                        BuchungDebitoren53.BUCHUNGSDATUMTAG = BuchungKreditoren(2)
                        BuchungDebitoren53.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, BuchungDebitoren53.BUCHUNGSDATUMTAG)
                        BuchungDebitoren53.KaldenderJahrMonat = CStr(DateTime.Parse(BuchungDebitoren53.BUCHUNGSDATUMTAG).Month)
                        BuchungDebitoren53.KaldenderJahrJahr = CStr(DateTime.Parse(BuchungDebitoren53.BUCHUNGSDATUMTAG).Year)
                        ' When skipping is on, a result of "0" drops the row; any other result
                        ' replaces AltKonto, which KontoTyp reads further down.
                        If faktoren.SkipKonten_Buchungen = True Then
                            BuchungDebitoren53.AltKonto = skipKontenImport.SkipKontoCheck(BuchungDebitoren53.AltKonto)
                            If BuchungDebitoren53.AltKonto = "0" Then Continue For
                        End If
                        BuchungDebitoren53.BELEGDATUM = BuchungKreditoren(3)

                        ' Field 5 is stored both as free field 1 and as the old contra account
                        ' that KontenblattGegenkonto resolves later.
                        BuchungDebitoren53.BU_FREIESFELD1 = Replace(BuchungKreditoren(5), """", "")
                        BuchungDebitoren53.AltGegenkonto = BuchungDebitoren53.BU_FREIESFELD1
                        ' Fields 6, 7, 8, 11 and 12 fill BETRAG, BetragSoll, BetragHaben,
                        ' BetragFWSoll and BetragFWHaben, using the same apostrophe handling as
                        ' the balances.
                        If BuchungKreditoren(6).Contains("'") Then
                            BuchungDebitoren53.BETRAG = CDbl(Convert.ToString(Convert.ToDouble((Replace(BuchungKreditoren(6), "'", "")), CultureUS)))
                        Else
                            BuchungDebitoren53.BETRAG = CDbl(BuchungKreditoren(6))
                        End If

                        If BuchungKreditoren(7).Contains("'") Then
                            BuchungDebitoren53.BetragSoll = CDbl(Convert.ToString(Convert.ToDouble((Replace(BuchungKreditoren(7), "'", "")), CultureUS)))
                        Else
                            BuchungDebitoren53.BetragSoll = CDbl(BuchungKreditoren(7))
                        End If

                        If BuchungKreditoren(8).Contains("'") Then
                            BuchungDebitoren53.BetragHaben = CDbl(Convert.ToString(Convert.ToDouble((Replace(BuchungKreditoren(8), "'", "")), CultureUS)))
                        Else
                            BuchungDebitoren53.BetragHaben = CDbl(BuchungKreditoren(8))
                        End If

                        If BuchungKreditoren(11).Contains("'") Then
                            BuchungDebitoren53.BetragFWSoll = CDbl(Convert.ToString(Convert.ToDouble((Replace(BuchungKreditoren(11), "'", "")), CultureUS)))
                        Else
                            BuchungDebitoren53.BetragFWSoll = CDbl(BuchungKreditoren(11))
                        End If

                        If BuchungKreditoren(12).Contains("'") Then
                            BuchungDebitoren53.BetragFWHaben = CDbl(Convert.ToString(Convert.ToDouble((Replace(BuchungKreditoren(12), "'", "")), CultureUS)))
                        Else
                            BuchungDebitoren53.BetragFWHaben = CDbl(BuchungKreditoren(12))
                        End If
                        BuchungDebitoren53.WAEHRUNGSID = BuchungKreditoren(13)
                        BuchungDebitoren53.Herkunftskz = BuchungKreditoren(16)
                        BuchungDebitoren53.BELEGNR = BuchungKreditoren(26)

                        ' Inner quotes are removed, trailing blanks trimmed and the text wrapped
                        ' in one pair of quotes, so Invoice "A" followed by blanks becomes
                        ' "Invoice A".
                        BuchungDebitoren53.BUCHUNGSTEXT = """" & RTrim(Replace(BuchungKreditoren(27), """", "")) & """"
                    Case Else
                        ' Cancel ends the loop. With OK, control goes on past the Select to the
                        ' steps below for this row.
                        Dim dlgResult As DialogResult = MessageBox.Show(
                        "Fehler bei Konto: " & BuchungKreditoren(0) & vbNewLine &
                        "Datensatzlänge: " & BuchungKreditoren.Length,
                        "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel,
                        MessageBoxIcon.Error)
                        If (dlgResult = DialogResult.OK) Then
                        ElseIf (dlgResult = DialogResult.Cancel) Then
                            Exit For
                        End If
                End Select
                ' CULng throws on an AltKonto that is not numeric, which sends the row to the
                ' catch before anything is added.
                BuchungDebitoren53.KontoTyp(CULng(BuchungDebitoren53.AltKonto), faktoren.Multiplikator_Personenkonten,
                                              faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren,
                                              faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)
                ' Clearingkonten und weitere ARA zur Fa.-Nr. 4 machen
                Try
                    ' A contra account that Convert.ToInt64 cannot read, such as an empty field,
                    ' or any exception from KontenblattGegenkonto, sends the booking to
                    ' faktoren.Neu_Skr_VerrechnungsKonto with BUCHUNGSSL "4".
                    BuchungDebitoren53.KontenblattGegenkonto(Convert.ToInt64(BuchungDebitoren53.AltGegenkonto), BuchungDebitoren53.BETRAG, faktoren)
                Catch exArithm As Exception
                    BuchungDebitoren53.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    BuchungDebitoren53.BUCHUNGSSL = "4"
                End Try

                ' Bookings outside the inclusive period range are dropped silently; with
                ' PeriodeVon 1 and PeriodeBis 6, fiscal month 7 is not added. And does not
                ' short-circuit, so both comparisons are always evaluated.
                Select Case Convert.ToInt32(BuchungDebitoren53.WjMonat) * 1 >= faktoren.PeriodeVon _
                        And Convert.ToInt32(BuchungDebitoren53.WjMonat) * 1 <= faktoren.PeriodeBis
                    Case Is = True
                        ListeBuchung.Add(BuchungDebitoren53)
                End Select
            Catch ex As Exception
                ' The dialog shows field 0, the field count and the exception text; Cancel ends
                ' the loop and with it the method.
                If BuchungKreditoren Is Nothing Then Continue For
                Dim dlgResult As DialogResult = MessageBox.Show(
                "Fehler bei Konto: " & BuchungKreditoren(0) & vbNewLine &
                BuchungKreditoren.Length & vbNewLine &
                ex.Message,
                "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel,
                MessageBoxIcon.Error)
                If (dlgResult = DialogResult.OK) Then
                ElseIf (dlgResult = DialogResult.Cancel) Then
                    Exit For
                End If
            End Try
        Next i
    End Sub

End Class
