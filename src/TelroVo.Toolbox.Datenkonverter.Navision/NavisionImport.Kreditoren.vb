' Reads creditor lines in semicolon format and turns each into a Personenkonto master record and a
' Saldo balance record, added to the shared lists ListeStammKreditoren and ListeSaldenKreditoren.
' Each line is split by a TextFieldParser, first with quote handling and, if that throws, again
' without it. The number of fields picks the column layout, and every layout sends the account
' number through krUmleitungImport.KonverterKonto and then KontoNummernErweitern, driven by the
' faktoren settings. Errors are reported per line in a message box, where OK moves on to the next
' line and Cancel ends the whole import before both lists are sorted by numeric account number.
Imports TelroVo.Toolbox.Common.Faktoren
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.Common
Imports Microsoft.VisualBasic.FileIO
Imports System.Globalization
Imports TelroVo.Toolbox.Common

Partial Public Class NavisionImport
    ''' <summary>
    ''' Expects faktoren, krUmleitungImport and both result lists to be set before the call; each
    ''' element of ListeKreditoren is one line of text, and lines are handled strictly in list
    ''' order.
    ''' </summary>
    Private Sub KreditorenEinlesen(ListeKreditoren As List(Of String))
        Dim KreditorenKonto As New Personenkonto
        Dim KreditorenSaldo As New Saldo
        ' Used only for amounts that contain an apostrophe, so they are parsed with "." as the
        ' decimal separator whatever the current culture is.
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")

        For i As Integer = 0 To ListeKreditoren.Count - 1
            Dim KundenArray() As String
            Dim KontoNummer As String = ""
            ' Fresh objects are needed for every line because the previous ones were added to the
            ' result lists by reference; reusing them would overwrite records already stored.
            If Not KreditorenKonto Is Nothing Then KreditorenKonto = Nothing
            KreditorenKonto = New Personenkonto
            If Not KreditorenSaldo Is Nothing Then KreditorenSaldo = Nothing
            KreditorenSaldo = New Saldo
            ' Stringreader and fieldParser are class-level fields, so they are disposed and set to
            ' Nothing here to leave no parser open between lines.
            Try
                Stringreader = New System.IO.StringReader(ListeKreditoren(i))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                ' If the line yields no fields, KundenArray is Nothing and the Length check below
                ' throws, which lands in the outer Catch that then shows the raw line instead of a
                ' field.
                KundenArray = fieldParser.ReadFields()
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New System.IO.StringReader(ListeKreditoren(i))
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                KundenArray = fieldParser.ReadFields()
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try


            ' These values are the same for every layout; the account record is dated at the start
            ' of the financial year and the balance at its end.
            Try
                KreditorenKonto.SATZART = "K"
                KreditorenKonto.MANDANT = faktoren.Mandant_Nummer_Neu
                KreditorenKonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                KreditorenSaldo.MANDANT = faktoren.Mandant_Nummer_Neu
                KreditorenSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                ' The field count decides the column layout; the same meaning sits at different
                ' indexes per case, so any new layout needs its own Case with its own index
                ' mapping.
                Select Case KundenArray.Length
                    Case 22
                        ' Lines whose first field, without quotes, is not numeric are skipped
                        ' entirely, so neither a master nor a balance record is created for them.
                        If Not IsNumeric(Replace(KundenArray(0), Chr(34), "")) Then Continue For

                        KontoNummer = Replace(KundenArray(0), Chr(34), "")
                        ' Account numbers shorter than five characters are left-padded to five
                        ' with a leading 7, e.g. "123" becomes "70123" and "5" becomes "70005";
                        ' longer numbers and an empty value are left as they are.
                        If KontoNummer.Length < 5 Then
                            If KontoNummer.Length = 4 Then
                                KontoNummer = "7" & KontoNummer
                            ElseIf KontoNummer.Length = 3 Then
                                KontoNummer = "70" & KontoNummer
                            ElseIf KontoNummer.Length = 2 Then
                                KontoNummer = "700" & KontoNummer
                            ElseIf KontoNummer.Length = 1 Then
                                KontoNummer = "7000" & KontoNummer
                            End If
                        End If


                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try

                        ' KonverterKonto gets the normalised number and the KrWechselAktiv flag;
                        ' its result is then passed to KontoNummernErweitern with the same flag
                        ' and the multiplier from faktoren. KONTO after these calls is what the
                        ' empty check and the final sort use.
                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        ' The name column fills both the long and the short name; quotes are
                        ' removed and trailing blanks trimmed.
                        KreditorenKonto.BEZEICHNUNG = RTrim(Replace(KundenArray(1), Chr(34), ""))
                        KreditorenKonto.KURZBEZ = RTrim(Replace(KundenArray(1), Chr(34), ""))
                        KreditorenKonto.BEZEICHNUNG2 = RTrim(Replace(KundenArray(2), Chr(34), ""))
                        KreditorenKonto.STRASSE = RTrim(Replace(KundenArray(3), Chr(34), ""))
                        KreditorenKonto.ORT = RTrim(Replace(KundenArray(5), Chr(34), ""))
                        KreditorenKonto.PLZ = LTrim(KundenArray(6))
                        KreditorenKonto.STEUERNUMMER = KundenArray(7)
                        KreditorenKonto.USTID = LTrim(KundenArray(8))
                        ' A value containing "/" is taken as a tax number rather than a VAT ID:
                        ' USTID is cleared and STEUERNUMMER is overwritten with the quote-free
                        ' value from the same column.
                        If KreditorenKonto.USTID.Contains("/") Then
                            KreditorenKonto.USTID = ""
                            KreditorenKonto.STEUERNUMMER = Replace(LTrim(KundenArray(8)), Chr(34), "")
                        End If
                        KreditorenKonto.LAND = LTrim(KundenArray(9))
                        If Not String.IsNullOrEmpty(KreditorenKonto.LAND) Then
                            ' Replace changes every "DE" in the value, so "DE" becomes "D".
                            ' LandIsoCode is taken from the raw column only when it is exactly two
                            ' characters without quotes, so it keeps "DE" while LAND holds "D".
                            KreditorenKonto.LAND = KreditorenKonto.LAND.Replace("DE", "D")
                            If Replace(KundenArray(9), Chr(34), "").Length = 2 Then
                                KreditorenKonto.LandIsoCode = Replace(KundenArray(9), Chr(34), "")
                            End If
                        End If
                        KreditorenSaldo.KONTO = KreditorenKonto.KONTO
                        KreditorenSaldo.BEZEICHNUNG = KreditorenKonto.BEZEICHNUNG
                        KreditorenSaldo.BuKr = "0"
                        ' Amounts containing an apostrophe have it removed and are parsed as
                        ' en-US, e.g. "1'250.50" gives 1250.5; the result is then written back as
                        ' text with the current culture. Amounts without an apostrophe are copied
                        ' unchanged.
                        If KundenArray(12).Contains("'") Then
                            KreditorenSaldo.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(KundenArray(12), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JahrBewegung = KundenArray(12)
                        End If
                        If KundenArray(13).Contains("'") Then
                            KreditorenSaldo.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(KundenArray(13), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkzSoll = KundenArray(13)
                        End If
                        If KundenArray(14).Contains("'") Then
                            KreditorenSaldo.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(KundenArray(14), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkZHaben = KundenArray(14)
                        End If

                    ' Unlike the 22-field layout, there is no numeric check on the first field, so
                    ' a non-numeric value goes on to conversion. An extra name column shifts the
                    ' address columns by one compared with the 22 and 20 layouts.
                    Case 21
                        KontoNummer = Replace(KundenArray(0), Chr(34), "")
                        If KontoNummer.Length < 5 Then
                            If KontoNummer.Length = 4 Then
                                KontoNummer = "7" & KontoNummer
                            ElseIf KontoNummer.Length = 3 Then
                                KontoNummer = "70" & KontoNummer
                            ElseIf KontoNummer.Length = 2 Then
                                KontoNummer = "700" & KontoNummer
                            ElseIf KontoNummer.Length = 1 Then
                                KontoNummer = "7000" & KontoNummer
                            End If
                        End If

                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try

                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        KreditorenKonto.BEZEICHNUNG = RTrim(Replace(KundenArray(1), Chr(34), ""))
                        KreditorenKonto.KURZBEZ = RTrim(Replace(KundenArray(1), Chr(34), ""))
                        KreditorenKonto.BEZEICHNUNG2 = RTrim(Replace(KundenArray(2), Chr(34), ""))
                        KreditorenKonto.BEZEICHNUNG3 = RTrim(Replace(KundenArray(3), Chr(34), ""))
                        KreditorenKonto.STRASSE = RTrim(Replace(KundenArray(4), Chr(34), ""))
                        KreditorenKonto.ORT = RTrim(Replace(KundenArray(6), Chr(34), ""))
                        KreditorenKonto.PLZ = RTrim(Replace(KundenArray(7), Chr(34), ""))
                        ' In this layout the VAT ID sits in column 14 and the country in column
                        ' 10, and the amounts are read from columns 13, 17 and 18.
                        KreditorenKonto.USTID = RTrim(Replace(KundenArray(14), Chr(34), ""))
                        If KreditorenKonto.USTID.Contains("/") Then
                            KreditorenKonto.USTID = ""
                            KreditorenKonto.STEUERNUMMER = Replace(LTrim(KundenArray(14)), Chr(34), "")
                        End If
                        KreditorenKonto.LAND = LTrim(KundenArray(10))

                        If Not String.IsNullOrEmpty(KreditorenKonto.LAND) Then
                            KreditorenKonto.LAND = KreditorenKonto.LAND.Replace("DE", "D")
                            If Replace(KundenArray(10), Chr(34), "").Length = 2 Then
                                KreditorenKonto.LandIsoCode = Replace(KundenArray(10), Chr(34), "")
                            End If
                        End If
                        KreditorenSaldo.KONTO = KreditorenKonto.KONTO
                        KreditorenSaldo.BEZEICHNUNG = KreditorenKonto.BEZEICHNUNG
                        KreditorenSaldo.BuKr = "0"
                        If KundenArray(13).Contains("'") Then
                            KreditorenSaldo.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(KundenArray(13), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JahrBewegung = KundenArray(13)
                        End If
                        If KundenArray(17).Contains("'") Then
                            KreditorenSaldo.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(KundenArray(17), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkzSoll = KundenArray(17)
                        End If
                        If KundenArray(18).Contains("'") Then
                            KreditorenSaldo.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(KundenArray(18), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkZHaben = KundenArray(18)
                        End If


                    ' Same column order as the 22-field layout up to the postcode, but with no
                    ' numeric check; VAT ID is column 13, and amounts are columns 12, 16 and 17.
                    Case 20
                        KontoNummer = Replace(KundenArray(0), Chr(34), "")
                        If KontoNummer.Length < 5 Then
                            If KontoNummer.Length = 4 Then
                                KontoNummer = "7" & KontoNummer
                            ElseIf KontoNummer.Length = 3 Then
                                KontoNummer = "70" & KontoNummer
                            ElseIf KontoNummer.Length = 2 Then
                                KontoNummer = "700" & KontoNummer
                            ElseIf KontoNummer.Length = 1 Then
                                KontoNummer = "7000" & KontoNummer
                            End If
                        End If

                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try

                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        KreditorenKonto.BEZEICHNUNG = RTrim(Replace(KundenArray(1), Chr(34), ""))
                        KreditorenKonto.KURZBEZ = RTrim(Replace(KundenArray(1), Chr(34), ""))
                        KreditorenKonto.BEZEICHNUNG2 = RTrim(Replace(KundenArray(2), Chr(34), ""))
                        KreditorenKonto.STRASSE = RTrim(Replace(KundenArray(3), Chr(34), ""))
                        KreditorenKonto.ORT = RTrim(Replace(KundenArray(5), Chr(34), ""))
                        KreditorenKonto.PLZ = RTrim(Replace(KundenArray(6), Chr(34), ""))
                        KreditorenKonto.USTID = RTrim(Replace(KundenArray(13), Chr(34), ""))
                        If KreditorenKonto.USTID.Contains("/") Then
                            KreditorenKonto.USTID = ""
                            KreditorenKonto.STEUERNUMMER = Replace(LTrim(KundenArray(13)), Chr(34), "")
                        End If
                        KreditorenKonto.LAND = LTrim(KundenArray(9))

                        If Not String.IsNullOrEmpty(KreditorenKonto.LAND) Then
                            KreditorenKonto.LAND = KreditorenKonto.LAND.Replace("DE", "D")
                            If Replace(KundenArray(9), Chr(34), "").Length = 2 Then
                                KreditorenKonto.LandIsoCode = Replace(KundenArray(9), Chr(34), "")
                            End If
                        End If
                        KreditorenSaldo.KONTO = KreditorenKonto.KONTO
                        KreditorenSaldo.BEZEICHNUNG = KreditorenKonto.BEZEICHNUNG
                        KreditorenSaldo.BuKr = "0"
                        If KundenArray(12).Contains("'") Then
                            KreditorenSaldo.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(KundenArray(12), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JahrBewegung = KundenArray(12)
                        End If
                        If KundenArray(16).Contains("'") Then
                            KreditorenSaldo.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(KundenArray(16), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkzSoll = KundenArray(16)
                        End If
                        If KundenArray(17).Contains("'") Then
                            KreditorenSaldo.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(KundenArray(17), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkZHaben = KundenArray(17)
                        End If

                    ' This layout has no padding of short account numbers, and text fields are
                    ' only left-trimmed, so quotes are not removed from them.
                    Case 15
                        KontoNummer = Replace(KundenArray(0), Chr(34), "")
                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try
                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        ' KONTO is normalised through Double a second time after
                        ' KontoNummernErweitern; a non-numeric result is kept as text.
                        Try
                            KreditorenKonto.KONTO = Convert.ToDouble(KreditorenKonto.KONTO) * 1
                        Catch ex As Exception
                            KreditorenKonto.KONTO = KreditorenKonto.KONTO
                        End Try
                        KreditorenKonto.BEZEICHNUNG = LTrim(KundenArray(1))
                        KreditorenKonto.KURZBEZ = LTrim(KundenArray(1))
                        KreditorenKonto.BEZEICHNUNG2 = LTrim(KundenArray(2))
                        KreditorenKonto.STRASSE = LTrim(KundenArray(3))
                        KreditorenKonto.ORT = LTrim(KundenArray(5))
                        KreditorenKonto.LAND = LTrim(KundenArray(6))
                        If Not String.IsNullOrEmpty(KreditorenKonto.LAND) Then
                            KreditorenKonto.LAND = KreditorenKonto.LAND.Replace("DE", "D")
                            If Replace(KundenArray(6), Chr(34), "").Length = 2 Then
                                KreditorenKonto.LandIsoCode = Replace(KundenArray(6), Chr(34), "")
                            End If
                        End If
                        KreditorenKonto.USTID = LTrim(KundenArray(9))
                        If KreditorenKonto.USTID.Contains("/") Then
                            KreditorenKonto.USTID = ""
                            KreditorenKonto.STEUERNUMMER = Replace(LTrim(KundenArray(9)), Chr(34), "")
                        End If
                        KreditorenKonto.PLZ = LTrim(KundenArray(10))
                        KreditorenSaldo.KONTO = KreditorenKonto.KONTO
                        KreditorenSaldo.BEZEICHNUNG = KreditorenKonto.BEZEICHNUNG
                        KreditorenSaldo.BuKr = "0"
                        If KundenArray(11).Contains("'") Then
                            KreditorenSaldo.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(KundenArray(11), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkzSoll = KundenArray(11)
                        End If
                        If KundenArray(12).Contains("'") Then
                            ' The credit amount is stored negated, e.g. "1'250.00" gives -1250;
                            ' this applies to the 15, 14 and 13 field layouts.
                            KreditorenSaldo.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(KundenArray(12), "'", ""), CultureUS)) * -1
                        Else
                            ' Without an apostrophe the text is converted by VB's implicit
                            ' conversion, which uses the current culture rather than CultureUS.
                            KreditorenSaldo.JvkZHaben = KundenArray(12) * -1
                        End If
                        ' In this layout the year movement is not read from a column; it is
                        ' derived from the debit and negated credit just set and rounded to two
                        ' decimals.
                        KreditorenSaldo.JahrBewegung = Math.Round(KreditorenSaldo.JvkzSoll + KreditorenSaldo.JvkZHaben, 2)

                    ' Same positions as the 15-field layout, but lines with a non-numeric first
                    ' field are skipped and no field is trimmed or stripped of quotes.
                    Case 14
                        If Not IsNumeric(Replace(KundenArray(0), Chr(34), "")) Then Continue For
                        KontoNummer = Replace(KundenArray(0), Chr(34), "")
                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try
                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        Try
                            KreditorenKonto.KONTO = Convert.ToDouble(KreditorenKonto.KONTO) * 1
                        Catch ex As Exception
                            KreditorenKonto.KONTO = KreditorenKonto.KONTO
                        End Try
                        KreditorenKonto.BEZEICHNUNG = KundenArray(1)
                        KreditorenKonto.KURZBEZ = KundenArray(1)
                        KreditorenKonto.BEZEICHNUNG2 = KundenArray(2)
                        KreditorenKonto.STRASSE = KundenArray(3)
                        KreditorenKonto.ORT = KundenArray(5)
                        KreditorenKonto.LAND = KundenArray(6)
                        If Not String.IsNullOrEmpty(KreditorenKonto.LAND) Then
                            KreditorenKonto.LAND = KreditorenKonto.LAND.Replace("DE", "D")
                            If Replace(KundenArray(6), Chr(34), "").Length = 2 Then
                                KreditorenKonto.LandIsoCode = Replace(KundenArray(6), Chr(34), "")
                            End If
                        End If
                        KreditorenKonto.USTID = KundenArray(9)
                        If KreditorenKonto.USTID.Contains("/") Then
                            KreditorenKonto.USTID = ""
                            KreditorenKonto.STEUERNUMMER = Replace(LTrim(KundenArray(9)), Chr(34), "")
                        End If
                        KreditorenKonto.PLZ = KundenArray(10)
                        KreditorenSaldo.KONTO = KreditorenKonto.KONTO
                        KreditorenSaldo.BEZEICHNUNG = KreditorenKonto.BEZEICHNUNG
                        KreditorenSaldo.BuKr = "0"
                        If KundenArray(11).Contains("'") Then
                            KreditorenSaldo.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(KundenArray(11), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkzSoll = KundenArray(11)
                        End If
                        If KundenArray(12).Contains("'") Then
                            KreditorenSaldo.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(KundenArray(12), "'", ""), CultureUS)) * -1
                        Else
                            KreditorenSaldo.JvkZHaben = KundenArray(12) * -1
                        End If
                        KreditorenSaldo.JahrBewegung = Math.Round(KreditorenSaldo.JvkzSoll + KreditorenSaldo.JvkZHaben, 2)

                    ' One column shorter than the 14-field layout: town, country, VAT ID and
                    ' postcode move up by one, and the amounts come from columns 10 and 11.
                    Case 13
                        If Not IsNumeric(Replace(KundenArray(0), Chr(34), "")) Then Continue For
                        KontoNummer = Replace(KundenArray(0), Chr(34), "")
                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try
                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        Try
                            KreditorenKonto.KONTO = Convert.ToDouble(KreditorenKonto.KONTO) * 1
                        Catch ex As Exception
                            KreditorenKonto.KONTO = KreditorenKonto.KONTO
                        End Try
                        KreditorenKonto.BEZEICHNUNG = KundenArray(1)
                        KreditorenKonto.KURZBEZ = KundenArray(1)
                        KreditorenKonto.BEZEICHNUNG2 = KundenArray(2)
                        KreditorenKonto.STRASSE = KundenArray(3)
                        KreditorenKonto.ORT = KundenArray(4)
                        KreditorenKonto.LAND = KundenArray(5)

                        If Not String.IsNullOrEmpty(KreditorenKonto.LAND) Then
                            KreditorenKonto.LAND = KreditorenKonto.LAND.Replace("DE", "D")
                            If Replace(KundenArray(5), Chr(34), "").Length = 2 Then
                                KreditorenKonto.LandIsoCode = Replace(KundenArray(5), Chr(34), "")
                            End If
                        End If
                        KreditorenKonto.USTID = KundenArray(8)
                        If KreditorenKonto.USTID.Contains("/") Then
                            KreditorenKonto.USTID = ""
                            KreditorenKonto.STEUERNUMMER = Replace(LTrim(KundenArray(8)), Chr(34), "")
                        End If
                        KreditorenKonto.PLZ = KundenArray(9)
                        KreditorenSaldo.KONTO = KreditorenKonto.KONTO
                        KreditorenSaldo.BEZEICHNUNG = KreditorenKonto.BEZEICHNUNG
                        KreditorenSaldo.BuKr = "0"
                        If KundenArray(10).Contains("'") Then
                            KreditorenSaldo.JvkzSoll = Convert.ToString(Convert.ToDouble(Replace(KundenArray(10), "'", ""), CultureUS))
                        Else
                            KreditorenSaldo.JvkzSoll = KundenArray(10)
                        End If
                        If KundenArray(11).Contains("'") Then
                            KreditorenSaldo.JvkZHaben = Convert.ToString(Convert.ToDouble(Replace(KundenArray(11), "'", ""), CultureUS)) * -1
                        Else
                            KreditorenSaldo.JvkZHaben = KundenArray(11) * -1
                        End If


                        KreditorenSaldo.JahrBewegung = Math.Round(KreditorenSaldo.JvkzSoll + KreditorenSaldo.JvkZHaben, 2)
                    ' Two-field lines carry only an account and a year movement; every "K0" in the
                    ' account is replaced by "7", e.g. "K01234" becomes "71234". Name, address and
                    ' debit/credit are not set for these records.
                    Case 2
                        KontoNummer = Replace(KundenArray(0), Chr(34), "").Replace("K0", "7")

                        Try
                            KontoNummer = Convert.ToDouble(KontoNummer)
                        Catch ex As Exception
                            KontoNummer = KontoNummer
                        End Try

                        KreditorenKonto.KONTO = krUmleitungImport.KonverterKonto(KontoNummer, faktoren.KrWechselAktiv)
                        KreditorenKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, KreditorenKonto.KONTO, faktoren.Multiplikator_Personenkonten)
                        KreditorenSaldo.JahrBewegung = Replace(KundenArray(1), Chr(34), "")
                    Case Else
                        ' OK lets the line continue to the checks below with only the fixed fields
                        ' filled; Cancel leaves the method at once, so the sorting at the end
                        ' never runs.
                        Dim Ergebnis As DialogResult
                        Ergebnis = MessageBox.Show("Fehler bei Konto: " & KundenArray(0) & vbNewLine & "Datensatzlänge: " & KundenArray.Length, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If Ergebnis = Windows.Forms.DialogResult.OK Then
                        ElseIf Ergebnis = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If

                End Select


                ' Records without an account number are dropped, both master and balance.
                If KreditorenKonto.KONTO = "" Then Continue For

                ' The master record is always kept once it has an account number; the balance is
                ' skipped only when debit and credit are both exactly the text "0", so a value
                ' such as "0.00" still counts as non-zero.
                ListeStammKreditoren.Add(KreditorenKonto)
                If KreditorenSaldo.JvkzSoll = "0" And KreditorenSaldo.JvkZHaben = "0" Then Continue For
                ListeSaldenKreditoren.Add(KreditorenSaldo)

            Catch ex As Exception
                ' Any failure in the mapping above, such as a missing column or an amount that
                ' cannot be converted, lands here; a record is only stored if the failure came
                ' after the Add calls.
                Dim Ergebnis As DialogResult
                Ergebnis = MessageBox.Show("Fehler bei Konto: " & If(KundenArray Is Nothing, ListeKreditoren(i), KundenArray(0)) & vbNewLine & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Ergebnis = Windows.Forms.DialogResult.OK Then
                ElseIf Ergebnis = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try
        Next

        Try
            ' Sorting is numeric, so "70123" comes before "700001", which a text sort would
            ' reverse. If any KONTO is not a whole number, the exception is raised by ToList
            ' before the assignment and the list keeps its input order.
            ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren
                                Order By Convert.ToInt64(StammKreditoren.KONTO)).ToList
        Catch ex As Exception
        End Try

        ' Same numeric sort for the balances, with the same fallback to input order when an
        ' account number cannot be converted.
        Try
            ListeSaldenKreditoren = (From SaldoKreditoren In ListeSaldenKreditoren
                       Order By Convert.ToInt64(SaldoKreditoren.KONTO)).ToList

        Catch ex As Exception
        End Try
    End Sub

End Class
