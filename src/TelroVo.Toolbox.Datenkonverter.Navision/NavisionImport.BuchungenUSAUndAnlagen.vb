' Reads Navision export lines, one semicolon-separated record per string, and turns them into
' booking and fixed-asset objects for the conversion. The two booking readers fill ListeBuchung
' from creditor records of 28 fields and general-ledger records of 23 fields. Both use the
' class-level Stringreader, fieldParser, CultureUS and faktoren. The two asset readers build
' master, development and movement entries from the AfA list, and the master reader looks up each
' asset's name and date in the postings list. Booking readers let the user skip a bad record or
' cancel. Asset readers show the error and rethrow it, which ends the import.
Imports System.IO
Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO

Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter


Partial Public Class NavisionImport

    ''' <summary>
    ''' Each entry of ListeBuchungenKreditoren is parsed on its own and becomes at most one Buchung
    ''' in ListeBuchung. Bookings already added stay in the list when the user cancels part way.
    ''' </summary>
    Private Sub BuchungenKreditorenEinlesenUSA(ByVal ListeBuchungenKreditoren As List(Of String))

        'diese Methode uebernimmt das Einlesen der kreditorenbuchungen andern datensatzlaenge

        CultureUS = CultureInfo.CreateSpecificCulture("en-US")

        Dim temp_Buchung As New Buchung
        Dim temp_unterkonto As New Unterkonto

        Dim ausgelesenerDatensatz() As String

        ' A new Buchung and Unterkonto are made on every pass, so no value from the previous
        ' record can carry over into the next one.
        For i As Integer = 0 To ListeBuchungenKreditoren.Count - 1

            If temp_Buchung IsNot Nothing Then
                temp_Buchung = Nothing
            End If

            temp_Buchung = New Buchung()

            If temp_unterkonto IsNot Nothing Then
                temp_unterkonto = Nothing
            End If

            temp_unterkonto = New Unterkonto()


            ' The first attempt honours quoted fields. ReadFields throws on a line whose quotes do
            ' not pair up, and the catch then reads the same line again with quote handling
            ' switched off.
            Try    'By using textfieldparser

                Stringreader = New StringReader(ListeBuchungenKreditoren(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                ausgelesenerDatensatz = fieldParser.ReadFields()

                fieldParser.Dispose()
                fieldParser = Nothing

                Stringreader.Dispose()
                Stringreader = Nothing

            Catch ex As Exception
                ' The reader and parser from the failed attempt are disposed first, because the
                ' retry assigns new instances to the same shared fields.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()

                Stringreader = New StringReader(ListeBuchungenKreditoren(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                ausgelesenerDatensatz = fieldParser.ReadFields()

                fieldParser.Dispose()
                fieldParser = Nothing

                Stringreader.Dispose()
                Stringreader = Nothing

            End Try
            ' ReadFields gives Nothing when the string holds no data, for example an empty line.
            ' Such entries are skipped before any field index is touched.
            If ausgelesenerDatensatz Is Nothing Then Continue For

            Try
                temp_Buchung.SATZART = "B"
                temp_Buchung.MANDANT = Me.faktoren.Mandant_Nummer_Neu

                ' The field count alone decides the layout. Only 28 fields is accepted here, and
                ' any other count goes to the dialog in Case Else.
                Select Case ausgelesenerDatensatz.Length

                    Case 28

                        ' Quotes are stripped and a "KT" marker is removed, so "KT1200" becomes
                        ' "1200".
                        temp_Buchung.AltKonto = Replace(ausgelesenerDatensatz(4), Chr(34), "") 'Buchungskonto

                        If temp_Buchung.AltKonto.Contains("KT") Then

                            temp_Buchung.AltKonto = Replace(temp_Buchung.AltKonto, "KT", "")

                        End If

                        Try

                            temp_Buchung.AltKonto = Convert.ToDouble(temp_Buchung.AltKonto)

                        Catch ex As Exception

                            temp_Buchung.AltKonto = temp_Buchung.AltKonto

                        End Try

                        'Umbuchung der Konten bei Beratern
                        temp_Buchung.KONTO = krUmleitungImport.KonverterKonto(temp_Buchung.AltKonto, Me.faktoren.KrWechselAktiv)


                        ' KONTO is already mapped by KonverterKonto before this check, so the skip
                        ' check only decides whether the record survives. A result of "0" drops
                        ' the booking silently, without a dialog.
                        If Me.faktoren.SkipKonten_Buchungen = True Then

                            temp_Buchung.AltKonto = skipKontenImport.SkipKontoCheck(temp_Buchung.AltKonto)

                            If temp_Buchung.AltKonto = "0" Then

                                Continue For

                            End If

                        End If
                        ' DateTime.Parse without a culture argument uses the thread's current
                        ' culture, so the date text must match it. Otherwise the outer catch shows
                        ' the error dialog for this record.
                        temp_Buchung.BUCHUNGSDATUMTAG = ausgelesenerDatensatz(2) 'Buchungsdatum von 3
                        temp_Buchung.WjMonat = Me.faktoren.ErmittelnWirtschaftJahresMonat(Me.faktoren.Wj_Beginn, temp_Buchung.BUCHUNGSDATUMTAG)
                        temp_Buchung.KaldenderJahrMonat = DateTime.Parse(temp_Buchung.BUCHUNGSDATUMTAG).Month
                        temp_Buchung.KaldenderJahrJahr = DateTime.Parse(temp_Buchung.BUCHUNGSDATUMTAG).Year

                        temp_Buchung.BELEGDATUM = ausgelesenerDatensatz(3)

                        ' The raw counter account is kept twice: BU_FREIESFELD1 keeps it as a free
                        ' field, and AltGegenkonto feeds the counter-account lookup further down.
                        temp_Buchung.BU_FREIESFELD1 = Replace(ausgelesenerDatensatz(5), Chr(34), "") 'Gegenkonto

                        temp_Buchung.AltGegenkonto = temp_Buchung.BU_FREIESFELD1

                        ' The amounts are copied as text in local currency (6 to 8) and in
                        ' transaction currency (11 and 12), together with the currency key from
                        ' field 13.
                        temp_Buchung.BETRAG = ausgelesenerDatensatz(6) 'LC-Amount
                        temp_Buchung.BetragSoll = ausgelesenerDatensatz(7) 'LC-Debit-Amount
                        temp_Buchung.BetragHaben = ausgelesenerDatensatz(8) 'LC-Credit-Amount

                        temp_Buchung.BetragFWSoll = ausgelesenerDatensatz(11) 'TC-Debit-Amount
                        temp_Buchung.BetragFWHaben = ausgelesenerDatensatz(12) 'TC-Credit-Amount
                        temp_Buchung.WAEHRUNGSID = ausgelesenerDatensatz(13) 'Waehrungsschlüssel

                        temp_Buchung.Herkunftskz = ausgelesenerDatensatz(16) 'Quellencode
                        temp_Buchung.BELEGNR = ausgelesenerDatensatz(26) 'Belegrechnungsnummer
                        ' Inner quotes are removed and trailing blanks trimmed before the text is
                        ' wrapped in one pair of quotes. For example, a field of Miete "Mai"
                        ' becomes "Miete Mai".
                        temp_Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ausgelesenerDatensatz(27), Chr(34), "")) & Chr(34) 'Beschreibungstext

                    ' With the wrong field count, OK skips only this record. Cancel leaves the
                    ' loop and keeps every booking added so far.
                    Case Else

                        Select Case MessageBox.Show("Fehler bei Konto: " & ausgelesenerDatensatz(0) &
                                                    vbNewLine & "Datensatzlänge: " & ausgelesenerDatensatz.Length,
                                                    "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                            Case DialogResult.OK
                                Continue For
                            Case DialogResult.Cancel
                                Exit For

                        End Select

                End Select


                ' KontoTyp classifies the booking from AltKonto using the debtor and creditor
                ' number ranges and the multipliers in faktoren. It runs after the Select, so only
                ' records that passed the layout check reach it.
                temp_Buchung.KontoTyp(temp_Buchung.AltKonto, Me.faktoren.Multiplikator_Personenkonten,
                                      Me.faktoren.Neu_Skr_Von_Debitoren, Me.faktoren.Neu_Skr_Bis_Debitoren, Me.faktoren.Neu_Skr_Von_Kreditoren, Me.faktoren.Neu_Skr_Bis_Kreditoren,
                                      Me.faktoren.KrWechselAktiv, Me.faktoren.Multiplikator_Sachkonten)

                ' Convert.ToInt64 throws for an empty or alphanumeric counter account. Any such
                ' failure, or one inside KontenblattGegenkonto, sends the booking to the clearing
                ' account with key "4" instead of dropping it.
                Try

                    temp_Buchung.KontenblattGegenkonto(Convert.ToInt64(temp_Buchung.AltGegenkonto), temp_Buchung.BETRAG, Me.faktoren)

                Catch ex As Exception

                    temp_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    temp_Buchung.BUCHUNGSSL = "4"

                End Try


                ' Only bookings whose fiscal-year month lies in PeriodeVon..PeriodeBis, both ends
                ' included, are kept. With 1..6, months 1 and 6 are added and month 7 is silently
                ' left out.
                If (Convert.ToInt32(temp_Buchung.WjMonat) * 1 >= Me.faktoren.PeriodeVon And Convert.ToInt32(temp_Buchung.WjMonat) * 1 <= Me.faktoren.PeriodeBis) = True Then

                    ListeBuchung.Add(temp_Buchung)

                End If

            Catch ex As Exception

                ' Any other error in mapping this record lands here. The message shows the first
                ' field, the field count and the exception text.
                Select Case MessageBox.Show("Fehler bei Konto: " + ausgelesenerDatensatz(0) & vbNewLine &
                                            ausgelesenerDatensatz.Length & vbNewLine &
                                            ex.Message,
                                            "Hinweis Buchungen Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                    ' OK continues with the next record and this booking is not added. Cancel
                    ' stops reading the remaining records.
                    Case DialogResult.OK
                    Case DialogResult.Cancel
                        Exit For

                End Select

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Follows the same steps as the creditor reader for general-ledger records of 23 fields. It
    ''' adds the sub-account split and drops records that have no source code.
    ''' </summary>
    Private Sub BuchungenSachkontenEinlesenUSA(ByVal ListeBuchungenSach As List(Of String))

        'diese Methode uebernimmt das Einlesen der sachkontenbuchungen andern datensatzlaenge

        CultureUS = CultureInfo.CreateSpecificCulture("en-US")

        Dim temp_Buchung As New Buchung
        Dim temp_unterkonto As New Unterkonto

        Dim ausgelesenerDatensatz() As String
        Dim unterkonto() As String

        ' Fresh objects are made each pass for the same reason as in the creditor reader: nothing
        ' from the previous line may leak into this one.
        For i As Integer = 0 To ListeBuchungenSach.Count - 1

            If temp_Buchung IsNot Nothing Then
                temp_Buchung = Nothing
            End If

            temp_Buchung = New Buchung()

            If temp_unterkonto IsNot Nothing Then
                temp_unterkonto = Nothing
            End If

            temp_unterkonto = New Unterkonto()


            ' Same two-stage parse as above: first with quoted fields, then without quotes when
            ' the quoted read throws.
            Try    'By using textfieldparser

                Stringreader = New StringReader(ListeBuchungenSach(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                ausgelesenerDatensatz = fieldParser.ReadFields()

                fieldParser.Dispose()
                fieldParser = Nothing

                Stringreader.Dispose()
                Stringreader = Nothing

            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()

                Stringreader = New StringReader(ListeBuchungenSach(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                ausgelesenerDatensatz = fieldParser.ReadFields()

                fieldParser.Dispose()
                fieldParser = Nothing

                Stringreader.Dispose()
                Stringreader = Nothing

            End Try
            ' Empty entries give Nothing from ReadFields and are skipped before any field is read.
            If ausgelesenerDatensatz Is Nothing Then Continue For

            Try
                temp_Buchung.SATZART = "B"
                temp_Buchung.MANDANT = Me.faktoren.Mandant_Nummer_Neu

                Select Case ausgelesenerDatensatz.Length

                    ' Only the 23-field layout is mapped; every other length goes to the dialog in
                    ' Case Else.
                    Case 23

                        ' Field 0 holds the booking's sequence number. It is also the value shown
                        ' in the error dialogs.
                        temp_Buchung.Buchungssatznummer = ausgelesenerDatensatz(0)


                        temp_Buchung.AltKonto = Replace(ausgelesenerDatensatz(4), Chr(34), "") 'Buchungskonto

                        If temp_Buchung.AltKonto.Contains("KT") Then

                            temp_Buchung.AltKonto = Replace(temp_Buchung.AltKonto, "KT", "")

                        End If

                        Try

                            temp_Buchung.AltKonto = Convert.ToDouble(temp_Buchung.AltKonto)

                        Catch ex As Exception

                            temp_Buchung.AltKonto = temp_Buchung.AltKonto

                        End Try

                        ' KONTO is mapped before the skip check, which only drops a record when
                        ' SkipKontoCheck returns "0".
                        temp_Buchung.KONTO = krUmleitungImport.KonverterKonto(temp_Buchung.AltKonto, Me.faktoren.KrWechselAktiv)

                        If Me.faktoren.SkipKonten_Buchungen = True Then

                            temp_Buchung.AltKonto = skipKontenImport.SkipKontoCheck(temp_Buchung.AltKonto)

                            If temp_Buchung.AltKonto = "0" Then

                                Continue For

                            End If

                        End If

                        ' A mapped account such as "1200.01" splits into main account "1200" and
                        ' sub-account "01". These are resolved through Unterkonto, which then
                        ' supplies both KONTO and UKONTO_KONTO.
                        unterkonto = Split(temp_Buchung.KONTO, ".")

                        ' Exactly one dot is required. Without a dot, or with two or more, KONTO
                        ' stays as KonverterKonto returned it and no sub-account is set.
                        If (unterkonto.Length = 2) Then

                            temp_unterkonto.UnterkontoBuchungErmitteln(unterkonto(0), unterkonto(1))

                            temp_Buchung.UKONTO_KONTO = temp_unterkonto.UKTO_KONTONR
                            temp_Buchung.KONTO = temp_unterkonto.KONTO

                        End If


                        ' The date is read the same way as in the creditor reader: the fiscal
                        ' month comes from Wj_Beginn, and month and year come from DateTime.Parse
                        ' in the current culture.
                        temp_Buchung.BUCHUNGSDATUMTAG = ausgelesenerDatensatz(2) 'Buchungsdatum von 3
                        temp_Buchung.WjMonat = Me.faktoren.ErmittelnWirtschaftJahresMonat(Me.faktoren.Wj_Beginn, temp_Buchung.BUCHUNGSDATUMTAG)
                        temp_Buchung.KaldenderJahrMonat = DateTime.Parse(temp_Buchung.BUCHUNGSDATUMTAG).Month
                        temp_Buchung.KaldenderJahrJahr = DateTime.Parse(temp_Buchung.BUCHUNGSDATUMTAG).Year

                        temp_Buchung.BELEGDATUM = ausgelesenerDatensatz(3)

                        temp_Buchung.BU_FREIESFELD1 = Replace(ausgelesenerDatensatz(5), Chr(34), "") 'Gegenkonto

                        temp_Buchung.AltGegenkonto = temp_Buchung.BU_FREIESFELD1

                        ' Only the local-currency amounts are taken. Foreign-currency fields 9 to
                        ' 12 are not mapped for this layout.
                        temp_Buchung.BETRAG = ausgelesenerDatensatz(6) 'LC-Amount
                        temp_Buchung.BetragSoll = ausgelesenerDatensatz(7) 'LC-Debit-Amount
                        temp_Buchung.BetragHaben = ausgelesenerDatensatz(8) 'LC-Credit-Amount

                        '9 = Currency Code (Fremdwährung)
                        '10 = TC-Amount (FW-Betrag)
                        '11 = TC-Debit-amount (FW-Betrag Soll)
                        '12 = TC-Credit-amount (FW-Betrag Haben)

                        temp_Buchung.BU_FREIESFELD2 = ausgelesenerDatensatz(14)

                        ' Field 19 is the source code, and it doubles as a filter: a record where
                        ' it is empty after quote removal is skipped without a message.
                        temp_Buchung.Herkunftskz = Replace(ausgelesenerDatensatz(19), Chr(34), "")

                        If temp_Buchung.Herkunftskz = "" Then

                            Continue For

                        End If

                        ' Field 20 goes to BELEGNR2 and field 21 to BELEGNR. The text in field 22
                        ' is cleaned and re-quoted as in the creditor reader.
                        temp_Buchung.BELEGNR2 = ausgelesenerDatensatz(20)
                        temp_Buchung.BELEGNR = ausgelesenerDatensatz(21)
                        temp_Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ausgelesenerDatensatz(22), Chr(34), "")) & Chr(34)

                    ' As before, OK skips this record and Cancel ends the loop, keeping all
                    ' bookings added so far.
                    Case Else

                        Select Case MessageBox.Show("Fehler bei Konto: " & ausgelesenerDatensatz(0) &
                                                    vbNewLine & "Datensatzlänge: " & ausgelesenerDatensatz.Length,
                                                    "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                            Case DialogResult.OK
                                Continue For
                            Case DialogResult.Cancel
                                Exit For


                        End Select


                End Select

                ' Classification and the counter-account lookup below run only for records that
                ' passed the layout and source-code checks.
                temp_Buchung.KontoTyp(temp_Buchung.AltKonto, Me.faktoren.Multiplikator_Personenkonten,
                                      Me.faktoren.Neu_Skr_Von_Debitoren, Me.faktoren.Neu_Skr_Bis_Debitoren, Me.faktoren.Neu_Skr_Von_Kreditoren, Me.faktoren.Neu_Skr_Bis_Kreditoren,
                                      Me.faktoren.KrWechselAktiv, Me.faktoren.Multiplikator_Sachkonten)

                ' A counter account that cannot be read as Int64 falls back to the clearing
                ' account with BUCHUNGSSL "4".
                Try

                    temp_Buchung.KontenblattGegenkonto(Convert.ToInt64(temp_Buchung.AltGegenkonto), temp_Buchung.BETRAG, Me.faktoren)

                Catch ex As Exception

                    temp_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    temp_Buchung.BUCHUNGSSL = "4"

                End Try


                ' The same inclusive fiscal-period window as in the creditor reader decides
                ' whether the booking is added.
                If (Convert.ToInt32(temp_Buchung.WjMonat) * 1 >= Me.faktoren.PeriodeVon And Convert.ToInt32(temp_Buchung.WjMonat) * 1 <= Me.faktoren.PeriodeBis) = True Then

                    ListeBuchung.Add(temp_Buchung)

                End If

            Catch ex As Exception

                ' OK goes on to the next record, and Cancel stops the rest of the general-ledger
                ' import.
                Select Case MessageBox.Show("Fehler bei Konto: " + ausgelesenerDatensatz(0) & vbNewLine &
                                            ausgelesenerDatensatz.Length & vbNewLine &
                                            ex.Message,
                                            "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                    Case DialogResult.OK
                    Case DialogResult.Cancel
                        Exit For


                End Select

            End Try


        Next

    End Sub

    ''' <summary>
    ''' Builds one master record and one development record per asset line, plus an opening-balance
    ''' movement when its cost is not zero. The faktoren and import parameters are used here instead
    ''' of the class fields of the same names.
    ''' </summary>
    Private Sub AnlagenbuchhaltungStamm(ListeOriginalAnlagenPosten As List(Of String), ListeOriginalAnlagenAfa As List(Of String), faktoren As Faktoren, krUmleitungImport As KrUmleitungImport, skipKontenImport As SkipKontenImport)

        Dim zeilenReader As StringReader

        ' Amounts in this list are read with German number format, so "1.234,56" gives 1234.56.
        Dim cultureDE As CultureInfo = CultureInfo.CreateSpecificCulture("de-DE")

        ' The loop starts at index 0, so the first line of the AfA list is treated as an asset as
        ' well.
        For Z = 0 To ListeOriginalAnlagenAfa.Count - 1

            Dim ausgelesenerDatensatzNavision() As String

            Dim KontonummerNew As ULong = 0

            Dim temp_Inventarstamm As New Wirtschaftsgut
            Dim temp_Inventarentwicklung As New Inventarentwicklung
            Dim temp_InventarBewegung As New InventarBewegung

            ' This method uses its own local parser and reader rather than the shared fields of
            ' the booking readers.
            Dim fieldParser As TextFieldParser

            ' Same two-stage parse: quoted first, then the same line without quote handling if
            ' that throws.
            Try


                zeilenReader = New StringReader(ListeOriginalAnlagenAfa(Z))
                fieldParser = New TextFieldParser(zeilenReader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                ausgelesenerDatensatzNavision = (fieldParser.ReadFields)
                fieldParser.Dispose()
                zeilenReader.Dispose()
                zeilenReader = Nothing

            Catch ex As Exception

                zeilenReader = New StringReader(ListeOriginalAnlagenAfa(Z))
                fieldParser = New TextFieldParser(zeilenReader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                ausgelesenerDatensatzNavision = (fieldParser.ReadFields)
                fieldParser.Dispose()
                zeilenReader.Dispose()
                zeilenReader = Nothing

            End Try

            Try

                temp_Inventarstamm.Buchungskreis = 0
                ' The cleaned field 0 is both the asset id and the inventory number. It is also
                ' the key used to find the asset in the postings list.
                temp_Inventarstamm.WgId = ausgelesenerDatensatzNavision(0).Replace(Chr(34), "")
                temp_Inventarstamm.Inventarnummer = ausgelesenerDatensatzNavision(0).Replace(Chr(34), "")

                ' The part before the first "-" must be numeric: "0420-0001" gives account 420. A
                ' line whose first part is not numeric, such as a header, is skipped.
                Dim i = Split(temp_Inventarstamm.WgId, "-")

                If IsNumeric(i(0)) Then

                    KontonummerNew = Convert.ToUInt64(i(0))

                Else

                    Continue For

                End If

                ' The mapped account is turned to text and cut at the first dot, so "420.01" gives
                ' 420. A result that cannot be converted throws and ends the import through the
                ' catch.
                temp_Inventarstamm.FibuKonto = Convert.ToUInt64(Convert.ToString(krUmleitungImport.KonverterKonto(Convert.ToString(KontonummerNew), faktoren.KrWechselAktiv)).Split("."c)(0))

                Dim einzelkonten = temp_Inventarstamm.FibuKonto.ToString.Split("."c)

                If einzelkonten.Length > 1 Then

                    temp_Inventarstamm.FibuKonto = Convert.ToUInt64(einzelkonten(0))

                End If

                ' NEU_KontoNummernErweiternKonto receives the resolved account and faktoren. It is
                ' called before the entries are stored, so it can adjust the master record first.
                temp_Inventarstamm.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(temp_Inventarstamm.FibuKonto), faktoren)

                ' Linear search through all postings for each asset; the first line whose field 1
                ' equals the inventory number wins.
                For x As Integer = 0 To ListeOriginalAnlagenPosten.Count - 1

                    ' Split ignores quotes, so these field positions only hold as long as no
                    ' quoted value in the postings line contains a semicolon.
                    If temp_Inventarstamm.Inventarnummer = Split(ListeOriginalAnlagenPosten(x), ";").ElementAt(1).Replace(Chr(34), "") Then

                        ' Name comes from field 5 and the acquisition date from field 3. Both are
                        ' taken as raw text, and the quotes are not stripped.
                        temp_Inventarstamm.InventarBezeichnung = Split(ListeOriginalAnlagenPosten(x), ";").ElementAt(5)
                        temp_Inventarstamm.AKHKDatum = Split(ListeOriginalAnlagenPosten(x), ";").ElementAt(3)

                        Exit For

                    End If

                Next


                'im Fall das keine Bezeichnung gefunden wurde 
                If temp_Inventarstamm.InventarBezeichnung = "" Then

                    ' An asset without a matching posting still gets a master record, under this
                    ' placeholder name.
                    temp_Inventarstamm.InventarBezeichnung = "Keine Bezeichnung gefunden"

                End If

                ' Both the start and end acquisition cost come from field 7. Accumulated
                ' depreciation comes from field 8.
                temp_Inventarstamm.AKHKBeginnWj = Convert.ToDouble(ausgelesenerDatensatzNavision(7).Replace(Chr(34), ""), cultureDE)
                temp_Inventarstamm.AKHKEndeWj = Convert.ToDouble(ausgelesenerDatensatzNavision(7).Replace(Chr(34), ""), cultureDE)
                temp_Inventarstamm.NAfaWjEnd = Convert.ToDouble(ausgelesenerDatensatzNavision(8).Replace(Chr(34), ""), cultureDE)

                'Afa-Art bestimmen

                temp_Inventarstamm.Afa_Art = ausgelesenerDatensatzNavision(1).Replace(Chr(34), "")
                ' Only the words "Linear" and "Manuell" are mapped, to codes "1" and "81"; any
                ' other depreciation type passes through as it is.
                temp_Inventarstamm.Afa_Art = temp_Inventarstamm.Afa_Art.Replace("Linear", "1")
                temp_Inventarstamm.Afa_Art = temp_Inventarstamm.Afa_Art.Replace("Manuell", "81")

                ' Field 4 gives the useful life in months. It is also used below for total and
                ' remaining life.
                temp_Inventarstamm.NutzungsdauerMonate = ausgelesenerDatensatzNavision(4).Replace(Chr(34), "")

                temp_Inventarstamm.Restwert = 1.0

                temp_Inventarstamm.UebDegLin = "1" ' Nach Navision wird immer wieder auf Sinnvoll/Logik umgestellt.
                temp_Inventarstamm.WirkGlAfaBetrag = "1" ' In Navision wird immer der tatsächliche Wert erfasst
                temp_Inventarstamm.Rundung = "1" ' Navision erlaubt nur Euro-Beträge(keine Centbeträge)
                temp_Inventarstamm.UstObjekt = "1" 'In Navision gibt es kein Kennzeichen, dass ausweis, ob steuerrechtliche Brüche vorhanden waren.

                'Infos alle aus Navision Anlagenstamm
                temp_Inventarentwicklung.Buchungskreis = 0
                temp_Inventarentwicklung.Inventarnummer = temp_Inventarstamm.Inventarnummer
                temp_Inventarentwicklung.Bezeichnung = temp_Inventarstamm.InventarBezeichnung
                temp_Inventarentwicklung.FibuKonto = temp_Inventarstamm.FibuKonto
                ' Total and remaining life are both set to the full useful life from field 4.
                temp_Inventarentwicklung.GesNd = ausgelesenerDatensatzNavision(4).Replace(Chr(34), "")
                temp_Inventarentwicklung.GesRestNd = ausgelesenerDatensatzNavision(4).Replace(Chr(34), "")
                temp_Inventarentwicklung.Akhk_Datum = temp_Inventarstamm.AKHKDatum
                temp_Inventarentwicklung.Akhk_BeginnWj = temp_Inventarstamm.AKHKBeginnWj

                temp_Inventarentwicklung.Afa_Art = ausgelesenerDatensatzNavision(1).Replace(Chr(34), "")
                temp_Inventarentwicklung.Afa_Art = temp_Inventarentwicklung.Afa_Art.Replace("Linear", "1")
                temp_Inventarentwicklung.Afa_Art = temp_Inventarentwicklung.Afa_Art.Replace("Manuell", "81")

                ' Depreciation at fiscal-year end reuses field 8, and book value at year end comes
                ' from field 9.
                temp_Inventarentwicklung.Afa_EndeWj = Convert.ToDouble(ausgelesenerDatensatzNavision(8).Replace(Chr(34), ""), cultureDE)
                temp_Inventarentwicklung.Buchwert_EndeWj = Convert.ToDouble(ausgelesenerDatensatzNavision(9).Replace(Chr(34), ""), cultureDE)
                temp_Inventarentwicklung.UstObjekt = "1"


                ' Master and development entries are added for every asset that gets this far,
                ' whatever its cost.
                ListeInventarStamm.Add(temp_Inventarstamm)
                ListeInventarentwicklung.Add(temp_Inventarentwicklung)

                ' Benötigt für die Bilanziellen Bestände

                temp_InventarBewegung.Buchungskreis = 0
                ' The opening movement is keyed by inventory number and dated at the start of the
                ' fiscal year.
                temp_InventarBewegung.WgId = temp_Inventarstamm.Inventarnummer
                ' Movement type 100 "Vortrag" carries the starting cost and accumulated
                ' depreciation forward.
                temp_InventarBewegung.BewegKey = "1"
                temp_InventarBewegung.BewegDatum = faktoren.Wj_Beginn
                temp_InventarBewegung.BewegArtNr = "100"
                temp_InventarBewegung.BewegArtText = Chr(34) & "Vortrag" & Chr(34)
                temp_InventarBewegung.IntNrBeweg = "1"
                temp_InventarBewegung.KzIntExt = "i"
                temp_InventarBewegung.AhkBetrag = temp_Inventarstamm.AKHKBeginnWj
                temp_InventarBewegung.NAfa = Convert.ToDouble(ausgelesenerDatensatzNavision(8).Replace(Chr(34), ""), cultureDE)

                ' An asset with zero cost gets master and development entries but no opening
                ' movement.
                If temp_InventarBewegung.AhkBetrag <> 0 Then

                    ListeInventarBewegung.Add(temp_InventarBewegung)

                End If

            Catch ex As Exception

                ' Errors are shown and then rethrown, so one bad asset stops the whole asset
                ' import. Entries added for earlier assets stay in the lists.
                MessageBox.Show(ex.Message)
                Throw

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reads the AfA list a second time and creates "Teilzugang" movements for lines whose field 6
    ''' is zero. The amounts are read in US number format.
    ''' </summary>
    Private Sub AnlagenbuchhaltungBewegungZugang(ListeOriginalAnlagenPosten As List(Of String), ListeOriginalAnlagenAfa As List(Of String), faktoren As Faktoren, krUmleitungImport As KrUmleitungImport, skipKontenImport As SkipKontenImport)

        Dim zeilenReader As StringReader

        ' Here "1,234.56" gives 1234.56. This differs from the German format the master reader
        ' uses on the same list.
        Dim cultureUSA As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")

        Dim ausgelesenerDatensatzNavision() As String

        ' The loop starts at index 1, so the first line of the list is never turned into a
        ' movement.
        For Z = 1 To ListeOriginalAnlagenAfa.Count - 1

            Dim KontonummerOld As ULong = 0

            Dim temp_InventarBewegung As New InventarBewegung

            Dim fieldParser As TextFieldParser

            ' Same quoted-then-unquoted parse as in the other readers.
            Try

                zeilenReader = New StringReader(ListeOriginalAnlagenAfa(Z))
                fieldParser = New TextFieldParser(zeilenReader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                ausgelesenerDatensatzNavision = (fieldParser.ReadFields)
                fieldParser.Dispose()
                zeilenReader.Dispose()
                zeilenReader = Nothing

            Catch ex As Exception

                zeilenReader = New StringReader(ListeOriginalAnlagenAfa(Z))
                fieldParser = New TextFieldParser(zeilenReader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                ausgelesenerDatensatzNavision = (fieldParser.ReadFields)
                fieldParser.Dispose()
                zeilenReader.Dispose()
                zeilenReader = Nothing

            End Try

            Try

                temp_InventarBewegung.Buchungskreis = 0

                ' The movement is linked to its asset through the cleaned id in field 0.
                temp_InventarBewegung.WgId = ausgelesenerDatensatzNavision(0).Replace(Chr(34), "")

                temp_InventarBewegung.BewegKey = "1"
                temp_InventarBewegung.BewegDatum = faktoren.Wj_Beginn
                ' Movement type 1300 "Teilzugang" is dated at the fiscal-year start. It takes cost
                ' from field 7 and depreciation from field 12, with tax value zero.
                temp_InventarBewegung.BewegArtNr = "1300"
                temp_InventarBewegung.BewegArtText = Chr(34) & "Teilzugang" & Chr(34)
                temp_InventarBewegung.IntNrBeweg = "1"
                temp_InventarBewegung.KzIntExt = "i"
                temp_InventarBewegung.StWert = 0.0
                temp_InventarBewegung.AhkBetrag = Convert.ToDouble(ausgelesenerDatensatzNavision(7).Replace(Chr(34), ""), cultureUSA)
                temp_InventarBewegung.NAfa = Convert.ToDouble(ausgelesenerDatensatzNavision(12).Replace(Chr(34), ""), cultureUSA)

                ' Field 2 must be a plain unsigned number; any other text throws and ends the
                ' import through the catch.
                KontonummerOld = Convert.ToUInt64(ausgelesenerDatensatzNavision(2).Replace(Chr(34), ""))
                ' The account is mapped through KonverterKonto and cut at the first dot, the same
                ' way as in the master reader.
                temp_InventarBewegung.KontoNrNeu = Convert.ToUInt64(Convert.ToString(krUmleitungImport.KonverterKonto(Convert.ToString(KontonummerOld), faktoren.KrWechselAktiv)).Split("."c)(0))


                Dim einzelkonten = temp_InventarBewegung.KontoNrNeu.ToString.Split("."c)

                If einzelkonten.Length > 1 Then

                    temp_InventarBewegung.KontoNrNeu = Convert.ToUInt64(einzelkonten(0))

                End If

                ' KontoNummernErweitern gets the change flag, the account and the multiplier for
                ' general-ledger accounts, before the movement is stored.
                temp_InventarBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToUInt64(temp_InventarBewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten)

                ' Only lines whose field 6 is zero in US format become movements. Other lines are
                ' parsed and mapped, but not added.
                If Convert.ToDouble(ausgelesenerDatensatzNavision(6).Replace(Chr(34), ""), cultureUSA) = 0 Then

                    ListeInventarBewegung.Add(temp_InventarBewegung)

                End If

            Catch ex As Exception

                ' As in the master reader, the error is shown and rethrown, ending the import and
                ' keeping the movements already added.
                MessageBox.Show(ex.Message)
                Throw
            End Try

        Next

    End Sub

End Class
