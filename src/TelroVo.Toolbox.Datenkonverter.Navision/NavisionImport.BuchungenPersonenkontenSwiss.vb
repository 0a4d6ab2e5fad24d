' Converts semicolon-separated Swiss booking lines for debitor and creditor accounts into Buchung
' objects, and appends those inside the selected fiscal period to ListeBuchung. Both methods
' follow the same path for each line. They parse it into fields, choose the column layout by field
' count (19 or 20), and normalize the account, date and amounts. They then classify the account
' with KontoTyp, derive the offset account with KontenblattGegenkonto and apply the period filter.
' They share the class fields Stringreader, fieldParser and CultureUS, read settings from
' faktoren, and differ in how a "KT" marker in the account is treated.
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter
Imports System.IO
Partial Public Class NavisionImport

#Region "Swiss"

  ''' <summary>
  ''' Reads debitor booking lines one at a time. An unusable line is reported in a dialog. Blank
  ''' lines, skipped accounts and bookings outside the period are dropped without a message.
  ''' </summary>
  Private Sub BuchungenDebitorenEinlesenSwiss(ByVal ListeBuchungenDebitoren As List(Of String))
    ' Amounts are parsed with en-US so that a period is always the decimal separator, whatever the
    ' machine's culture is. The field is shared and is set again by the creditor method.
    CultureUS = Globalization.CultureInfo.CreateSpecificCulture("en-US")
    Dim _Buchung As New Buchung
    Dim _Unterkonto As New Unterkonto
    For i As Integer = 0 To ListeBuchungenDebitoren.Count - 1

      If _Buchung IsNot Nothing Then
        _Buchung = Nothing
      End If
      ' A new Buchung is needed for each line because accepted bookings are added to ListeBuchung
      ' by reference. Reusing one object would make every entry show the last line's values.
      _Buchung = New Buchung

      If _Unterkonto IsNot Nothing Then
        _Unterkonto = Nothing
      End If
      _Unterkonto = New Unterkonto

      Dim ListeFelder() As String
      Try
        ' The first attempt honors quoted fields, so a semicolon inside quotes stays part of the
        ' value.
        Stringreader = New StringReader(ListeBuchungenDebitoren(i))
        fieldParser = New FileIO.TextFieldParser(Stringreader)
        fieldParser.Delimiters = New String() {";"}
        fieldParser.TextFieldType = FileIO.FieldType.Delimited
        fieldParser.HasFieldsEnclosedInQuotes = True
        ListeFelder = fieldParser.ReadFields
        fieldParser.Dispose()
        fieldParser = Nothing
        Stringreader.Dispose()
        Stringreader = Nothing
      Catch ex As Exception
        ' Reached when quoted parsing throws, for example on an unbalanced quote mark. The same
        ' line is parsed again with quotes treated as ordinary characters. If this attempt also
        ' throws, nothing here catches it and the method ends.
        If fieldParser IsNot Nothing Then fieldParser.Dispose()
        If Stringreader IsNot Nothing Then Stringreader.Dispose()
        Stringreader = New StringReader(ListeBuchungenDebitoren(i))
        fieldParser = New FileIO.TextFieldParser(Stringreader)
        fieldParser.Delimiters = New String() {";"}
        fieldParser.TextFieldType = FileIO.FieldType.Delimited
        fieldParser.HasFieldsEnclosedInQuotes = False
        ListeFelder = fieldParser.ReadFields
        fieldParser.Dispose()
        fieldParser = Nothing
        Stringreader.Dispose()
        Stringreader = Nothing
      End Try
      ' ReadFields returns Nothing when the reader holds no data, so an empty line is skipped.
      If ListeFelder Is Nothing Then Continue For
      Try
        _Buchung.SATZART = "B"
        _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu
        ' The field count selects the layout. With 20 fields the booking text spans columns 5 and
        ' 6, and every later column moves one place to the right: amount column 7 of a 19-field
        ' line is column 8 of a 20-field line.
        Select Case ListeFelder.Length
          Case 19
            ' Quotes are stripped and the "KT" marker removed, so "KT1000" becomes "1000".
            _Buchung.AltKonto = Replace(ListeFelder(1), Chr(34), "")
            If _Buchung.AltKonto.Contains("KT") Then
              _Buchung.AltKonto = Replace(_Buchung.AltKonto, "KT", "")
            End If
            Try
              _Buchung.AltKonto = Convert.ToDouble(_Buchung.AltKonto)
            Catch ex As Exception
              _Buchung.AltKonto = _Buchung.AltKonto
            End Try
            ' KONTO is derived from the account before the skip check can replace it.
            _Buchung.KONTO = krUmleitungImport.KonverterKonto(_Buchung.AltKonto, faktoren.KrWechselAktiv)
            If faktoren.SkipKonten_Buchungen = True Then
              ' SkipKontoCheck may return a replacement account that later feeds KontoTyp. A
              ' result of "0" drops the line without adding a booking.
              _Buchung.AltKonto = skipKontenImport.SkipKontoCheck(_Buchung.AltKonto)
              If _Buchung.AltKonto = "0" Then
                Continue For
              End If
            End If
            _Buchung.BUCHUNGSDATUMTAG = ListeFelder(2)
            ' The fiscal-year month is computed from the booking date and Wj_Beginn, and it alone
            ' decides the period filter further down.
            _Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, _Buchung.BUCHUNGSDATUMTAG)
            ' Date.Parse uses the current culture. A date it cannot read throws and ends in the
            ' error dialog below.
            _Buchung.KaldenderJahrMonat = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Month
            _Buchung.KaldenderJahrJahr = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Year

            _Buchung.BELEGNR = RTrim(ListeFelder(4))
            ' Inner quotes are removed and the whole text is wrapped in exactly one pair of
            ' quotes.
            _Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ListeFelder(5), Chr(34), "")) & Chr(34)
            ' The Swiss apostrophe thousands separator is removed before parsing: "1'234.50"
            ' becomes "1234.50", which parses to 1234.5 under en-US.
            If ListeFelder(6).Contains("'") Then
              _Buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(6), "'", ""), CultureUS))
            Else
              _Buchung.BU_FREIESFELD2 = Convert.ToDouble(ListeFelder(6), CultureUS)
            End If
            If ListeFelder(7).Contains("'") Then
              _Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(7), "'", ""), CultureUS))
            Else
              _Buchung.BETRAG = Convert.ToDouble(ListeFelder(7), CultureUS)
            End If
            _Buchung.BU_FREIESFELD1 = Replace(ListeFelder(14), Chr(34), "")
            ' Column 14 is kept both as a free field and as the old offset account that
            ' KontenblattGegenkonto receives below.
            _Buchung.AltGegenkonto = _Buchung.BU_FREIESFELD1
            If ListeFelder(16).Contains("'") Then
              _Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(16), "'", ""), CultureUS))
            Else
              _Buchung.BetragSoll = Convert.ToDouble(ListeFelder(16), CultureUS)
            End If
            If ListeFelder(17).Contains("'") Then
              _Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(17), "'", ""), CultureUS))
            Else
              _Buchung.BetragHaben = Convert.ToDouble(ListeFelder(17), CultureUS)
            End If
            ' The document date is stored as read, without parsing.
            _Buchung.BELEGDATUM = ListeFelder(18)
          Case 20
            _Buchung.AltKonto = Replace(ListeFelder(1), Chr(34), "")
            If _Buchung.AltKonto.Contains("KT") Then
              _Buchung.AltKonto = Replace(_Buchung.AltKonto, "KT", "")
            End If
            Try
              _Buchung.AltKonto = Convert.ToDouble(_Buchung.AltKonto)
            Catch ex As Exception
              _Buchung.AltKonto = _Buchung.AltKonto
            End Try
            _Buchung.KONTO = krUmleitungImport.KonverterKonto(_Buchung.AltKonto, faktoren.KrWechselAktiv)
            If faktoren.SkipKonten_Buchungen = True Then
              _Buchung.AltKonto = skipKontenImport.SkipKontoCheck(_Buchung.AltKonto)
              If _Buchung.AltKonto = "0" Then
                Continue For
              End If
            End If
            _Buchung.BUCHUNGSDATUMTAG = ListeFelder(2)
            _Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, _Buchung.BUCHUNGSDATUMTAG)
            _Buchung.KaldenderJahrMonat = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Month
            _Buchung.KaldenderJahrJahr = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Year

            _Buchung.BELEGNR = RTrim(ListeFelder(4))
            ' Columns 5 and 6 are joined with no separator after trimming trailing spaces, so
            ' "Rechnung " and "4711" give "Rechnung4711".
            _Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ListeFelder(5), Chr(34), "")) & RTrim(Replace(ListeFelder(6), Chr(34), "")) & Chr(34)
            If ListeFelder(7).Contains("'") Then
              _Buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(7), "'", ""), CultureUS))
            Else
              _Buchung.BU_FREIESFELD2 = Convert.ToDouble(ListeFelder(7), CultureUS)
            End If
            If ListeFelder(8).Contains("'") Then
              _Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(8), "'", ""), CultureUS))
            Else
              _Buchung.BETRAG = Convert.ToDouble(ListeFelder(8), CultureUS)
            End If
            ' In the 20-field layout the offset account comes from column 15 instead of 14.
            _Buchung.BU_FREIESFELD1 = Replace(ListeFelder(15), Chr(34), "")
            _Buchung.AltGegenkonto = _Buchung.BU_FREIESFELD1
            If ListeFelder(17).Contains("'") Then
              _Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(17), "'", ""), CultureUS))
            Else
              _Buchung.BetragSoll = Convert.ToDouble(ListeFelder(17), CultureUS)
            End If
            If ListeFelder(18).Contains("'") Then
              _Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(18), "'", ""), CultureUS))
            Else
              _Buchung.BetragHaben = Convert.ToDouble(ListeFelder(18), CultureUS)
            End If
            ' The document date is read from the last column, 19.
            _Buchung.BELEGDATUM = ListeFelder(19)
          Case Else
            ' OK goes on with the next line. Cancel ends the whole loop and keeps the bookings
            ' already added.
            Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & ListeFelder(0) & vbNewLine & "Datensatzlänge: " & ListeFelder.Length, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
            If result = DialogResult.OK Then
              Continue For

            ElseIf result = DialogResult.Cancel Then
              Exit For

            End If

        End Select

        'Sachkonten und Personenkonten auswählen 
        _Buchung.KontoTyp(_Buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

        ' AT: Gegenkonto bei Offen-Posten- Buchungen ermitteln
        Try
          ' The old offset account must convert to Int64. An empty or non-numeric value, or any
          ' exception inside KontenblattGegenkonto, falls back to Neu_Skr_VerrechnungsKonto as the
          ' offset account with BUCHUNGSSL "4".
          _Buchung.KontenblattGegenkonto(Convert.ToInt64(_Buchung.AltGegenkonto), _Buchung.BETRAG, faktoren)
        Catch ex As Exception
          _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
          _Buchung.BUCHUNGSSL = "4"
        End Try

        ' Only bookings whose fiscal month lies in PeriodeVon to PeriodeBis inclusive are kept.
        ' With a period of 1 to 3, a booking in fiscal month 4 is dropped.
        If Convert.ToInt32(_Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(_Buchung.WjMonat) * 1 <= faktoren.PeriodeBis Then
          ListeBuchung.Add(_Buchung)
        End If
      Catch ex As Exception
        ' Any error while mapping ends up here, such as an unreadable date or amount or a missing
        ' column. OK leaves this booking out and continues with the next line. Cancel ends the
        ' loop and keeps the bookings already added.
        Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & ListeFelder(0) & vbNewLine & "Datensatzlänge: " & ListeFelder.Length & vbNewLine & ex.Message, "Hinweis Buchungen Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
        If result = DialogResult.OK Then

        ElseIf result = DialogResult.Cancel Then
          Exit For

        End If
      End Try

    Next
  End Sub

  ''' <summary>
  ''' Reads creditor booking lines exactly as the debitor method does, except that a "KT" marker in
  ''' the account becomes the digit 7 instead of being removed.
  ''' </summary>
  Private Sub BuchungenKreditorenEinlesenSwiss(ByVal ListeBuchungenKreditoren As List(Of String))
    CultureUS = Globalization.CultureInfo.CreateSpecificCulture("en-US")
    Dim _Buchung As New Buchung
    Dim _Unterkonto As New Unterkonto
    For i As Integer = 0 To ListeBuchungenKreditoren.Count - 1

      If _Buchung IsNot Nothing Then
        _Buchung = Nothing
      End If
      ' A new Buchung per line, so the entries added to ListeBuchung stay distinct objects.
      _Buchung = New Buchung

      If _Unterkonto IsNot Nothing Then
        _Unterkonto = Nothing
      End If
      _Unterkonto = New Unterkonto

      Dim ListeFelder() As String
      Try
        ' Quoted parsing first, so semicolons inside quotes stay within their field.
        Stringreader = New StringReader(ListeBuchungenKreditoren(i))
        fieldParser = New FileIO.TextFieldParser(Stringreader)
        fieldParser.Delimiters = New String() {";"}
        fieldParser.TextFieldType = FileIO.FieldType.Delimited
        fieldParser.HasFieldsEnclosedInQuotes = True
        ListeFelder = fieldParser.ReadFields
        fieldParser.Dispose()
        fieldParser = Nothing
        Stringreader.Dispose()
        Stringreader = Nothing
      Catch ex As Exception
        ' The fallback parses without quote handling, as in the debitor method.
        If fieldParser IsNot Nothing Then fieldParser.Dispose()
        If Stringreader IsNot Nothing Then Stringreader.Dispose()
        Stringreader = New StringReader(ListeBuchungenKreditoren(i))
        fieldParser = New FileIO.TextFieldParser(Stringreader)
        fieldParser.Delimiters = New String() {";"}
        fieldParser.TextFieldType = FileIO.FieldType.Delimited
        fieldParser.HasFieldsEnclosedInQuotes = False
        ListeFelder = fieldParser.ReadFields
        fieldParser.Dispose()
        fieldParser = Nothing
        Stringreader.Dispose()
        Stringreader = Nothing
      End Try
      ' An empty line produces no fields and is skipped.
      If ListeFelder Is Nothing Then Continue For

      Try
        _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu
        _Buchung.SATZART = "B"
        ' As with debitors, 20 fields mean a two-column booking text, and every later column
        ' shifts one to the right.
        Select Case ListeFelder.Length
          Case 19
            _Buchung.AltKonto = Replace(ListeFelder(1), Chr(34), "")
            If _Buchung.AltKonto.Contains("KT") Then
              ' "KT" is replaced by "7", so "KT1000" becomes "71000" and then the number 71000.
              _Buchung.AltKonto = Replace(_Buchung.AltKonto, "KT", "7")
            End If
            Try
              _Buchung.AltKonto = Convert.ToDouble(_Buchung.AltKonto)
            Catch ex As Exception
              _Buchung.AltKonto = _Buchung.AltKonto
            End Try
            _Buchung.KONTO = krUmleitungImport.KonverterKonto(_Buchung.AltKonto, faktoren.KrWechselAktiv)
            If faktoren.SkipKonten_Buchungen = True Then
              _Buchung.AltKonto = skipKontenImport.SkipKontoCheck(_Buchung.AltKonto)
              ' A skipped account yields "0", and the line is dropped.
              If _Buchung.AltKonto = "0" Then
                Continue For
              End If
            End If
            _Buchung.BUCHUNGSDATUMTAG = ListeFelder(2)
            ' The fiscal month computed here is what the period filter checks.
            _Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, _Buchung.BUCHUNGSDATUMTAG)
            _Buchung.KaldenderJahrMonat = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Month
            _Buchung.KaldenderJahrJahr = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Year
            _Buchung.BELEGNR = RTrim(ListeFelder(4))
            _Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ListeFelder(5), Chr(34), "")) & Chr(34)
            ' Apostrophe separators are removed and en-US parsing applied, so "2'500.00" gives
            ' 2500.
            If ListeFelder(6).Contains("'") Then
              _Buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(6), "'", ""), CultureUS))
            Else
              _Buchung.BU_FREIESFELD2 = Convert.ToDouble(ListeFelder(6), CultureUS)
            End If
            If ListeFelder(7).Contains("'") Then
              _Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(7), "'", ""), CultureUS))
            Else
              _Buchung.BETRAG = Convert.ToDouble(ListeFelder(7), CultureUS)
            End If
            _Buchung.BU_FREIESFELD1 = Replace(ListeFelder(14), Chr(34), "")
            ' Column 14 doubles as the old offset account used for KontenblattGegenkonto.
            _Buchung.AltGegenkonto = _Buchung.BU_FREIESFELD1
            If ListeFelder(16).Contains("'") Then
              _Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(16), "'", ""), CultureUS))
            Else
              _Buchung.BetragSoll = Convert.ToDouble(ListeFelder(16), CultureUS)
            End If
            If ListeFelder(17).Contains("'") Then
              _Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(17), "'", ""), CultureUS))
            Else
              _Buchung.BetragHaben = Convert.ToDouble(ListeFelder(17), CultureUS)
            End If
            _Buchung.BELEGDATUM = ListeFelder(18)
          Case 20
            _Buchung.AltKonto = Replace(ListeFelder(1), Chr(34), "")
            If _Buchung.AltKonto.Contains("KT") Then
              _Buchung.AltKonto = Replace(_Buchung.AltKonto, "KT", "7")
            End If
            Try
              _Buchung.AltKonto = Convert.ToDouble(_Buchung.AltKonto)
            Catch ex As Exception
              _Buchung.AltKonto = _Buchung.AltKonto
            End Try
            _Buchung.KONTO = krUmleitungImport.KonverterKonto(_Buchung.AltKonto, faktoren.KrWechselAktiv)
            If faktoren.SkipKonten_Buchungen = True Then
              _Buchung.AltKonto = skipKontenImport.SkipKontoCheck(_Buchung.AltKonto)
              If _Buchung.AltKonto = "0" Then
                Continue For
              End If
            End If
            _Buchung.BUCHUNGSDATUMTAG = ListeFelder(2)
            _Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, _Buchung.BUCHUNGSDATUMTAG)
            _Buchung.KaldenderJahrMonat = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Month
            _Buchung.KaldenderJahrJahr = Date.Parse(_Buchung.BUCHUNGSDATUMTAG).Year

            _Buchung.BELEGNR = RTrim(ListeFelder(4))
            ' Text columns 5 and 6 are concatenated with no separator, as in the debitor layout.
            _Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ListeFelder(5), Chr(34), "")) & RTrim(Replace(ListeFelder(6), Chr(34), "")) & Chr(34)
            If ListeFelder(7).Contains("'") Then
              _Buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(7), "'", ""), CultureUS))
            Else
              _Buchung.BU_FREIESFELD2 = Convert.ToDouble(ListeFelder(7), CultureUS)
            End If
            If ListeFelder(8).Contains("'") Then
              _Buchung.BETRAG = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(8), "'", ""), CultureUS))
            Else
              _Buchung.BETRAG = Convert.ToDouble(ListeFelder(8), CultureUS)
            End If
            ' The 20-field layout takes the offset account from column 15.
            _Buchung.BU_FREIESFELD1 = Replace(ListeFelder(15), Chr(34), "")
            _Buchung.AltGegenkonto = _Buchung.BU_FREIESFELD1
            If ListeFelder(17).Contains("'") Then
              _Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(17), "'", ""), CultureUS))
            Else
              _Buchung.BetragSoll = Convert.ToDouble(ListeFelder(17), CultureUS)
            End If
            If ListeFelder(18).Contains("'") Then
              _Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Replace(ListeFelder(18), "'", ""), CultureUS))
            Else
              _Buchung.BetragHaben = Convert.ToDouble(ListeFelder(18), CultureUS)
            End If
            _Buchung.BELEGDATUM = ListeFelder(19)
          Case Else
            ' For a field count other than 19 or 20, OK skips this line and Cancel stops the
            ' import while keeping the bookings already added.
            Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & ListeFelder(0) & vbNewLine & "Datensatzlänge: " & ListeFelder.Length, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
            If result = DialogResult.OK Then
              Continue For

            ElseIf result = DialogResult.Cancel Then
              Exit For

            End If
        End Select

        'Sachkonten und Personenkonten auswählen 
        _Buchung.KontoTyp(_Buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

        ' AT: Gegenkonto bei Offen-Posten- Buchungen ermitteln
        Try
          ' A non-numeric or empty offset account, or a failure in KontenblattGegenkonto, falls
          ' back to the clearing account with BUCHUNGSSL "4".
          _Buchung.KontenblattGegenkonto(Convert.ToInt64(_Buchung.AltGegenkonto), _Buchung.BETRAG, faktoren)
        Catch ex As Exception
          _Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
          _Buchung.BUCHUNGSSL = "4"
        End Try

        ' Inclusive period filter on the fiscal month: with PeriodeVon 4 and PeriodeBis 6, months
        ' 4, 5 and 6 are kept.
        If Convert.ToInt32(_Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(_Buchung.WjMonat) * 1 <= faktoren.PeriodeBis Then
          ListeBuchung.Add(_Buchung)
        End If
      Catch ex As Exception
        ' Mapping errors land here. OK drops only this booking, and Cancel ends the loop with
        ' earlier bookings kept.
        Dim result As DialogResult = MessageBox.Show("Fehler bei Konto: " & ListeFelder(0) & vbNewLine & "Datensatzlänge: " & ListeFelder.Length & vbNewLine & ex.Message, "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
        If result = DialogResult.OK Then

        ElseIf result = DialogResult.Cancel Then
          Exit For

        End If
      End Try

    Next
  End Sub

#End Region


End Class
