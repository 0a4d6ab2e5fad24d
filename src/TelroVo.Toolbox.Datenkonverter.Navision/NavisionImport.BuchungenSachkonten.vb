' Turns a list of semicolon-separated general-ledger entry lines into Buchung objects and appends
' those that fall into the selected period to ListeBuchung. Each line is split with a
' TextFieldParser, and the number of fields alone decides which column layout applies: 25, 24, 23,
' 20, 19, 17, 16 or 13 fields, with the 23- and 17-field layouts each having two variants. In
' every layout the account goes through the same chain. Quotes are stripped, leading zeros are
' dropped by numeric conversion, the account is mapped with krUmleitungImport, optionally filtered
' with skipKontenImport, and a dotted account is resolved through Unterkonto. After the layout
' step, Buchung.KontoTyp and Buchung.KontenblattGegenkonto run with the settings in faktoren, and
' the fiscal month taken from the posting date decides whether the booking is kept. Problems are
' reported in a message box, where OK carries on with the next line and Cancel stops the import.
Imports System
Imports System.IO
Imports System.Security.AccessControl
Imports TelroVo.Toolbox.Common

Imports TelroVo.Toolbox.Common.Parameter
Imports System.Text.RegularExpressions
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.FileIO


Partial Public Class NavisionImport

#Region "Buchungen Sachkonten einlesen"

#Region "---- PUBLIC SUBs -----------------------------------------------------"
    ''' <summary>
    ''' Processes the lines in order and produces at most one booking per line. A line can be
    ''' dropped by the skip-account check, by an empty source type (23 fields), by an unknown field
    ''' count, by the period filter, or by an error the user acknowledges. The method returns
    ''' nothing. Its result is the bookings added to the class-level ListeBuchung, which is not
    ''' cleared here, so repeated calls keep adding to it.
    ''' </summary>
    Private Sub BuchungenSachkontenEinlesen(ByVal ListeBuchungenSach As List(Of String))

        ' ...............................................
        ' Deklaration der Variablen.
        ' ...............................................

        Dim Version20 As Boolean = True

        ' Holds the fields of the current line. ReadFields fills it anew for each line, and its
        ' Length selects the layout below.
        Dim ArrBuchung() As String


        CultureUS = Globalization.CultureInfo.CreateSpecificCulture("en-US")

        ' These first instances are replaced at the start of every loop pass.
        Dim Buchung As New Buchung
        Dim Unterkonto As New Unterkonto

        ' ...............................................
        '  Feste Datei 
        '  - BuchungenSach.CSV 
        '  einlesen
        ' ...............................................
#Region "Feste Datei einlesen"

        ' Each list entry is one CSV line, handled independently of the others.
        For i = 0 To ListeBuchungenSach.Count - 1

            ' Objekt Buchung wieder löschen
            If Not Buchung Is Nothing Then
                ' A fresh Buchung and Unterkonto for each line keep values from the previous line
                ' out of the new booking. UKONTO_KONTO is only assigned when the account contains
                ' a dot, and BU_FREIESFELD11 only for Debitor or Kreditor source types, so a
                ' reused object would carry them over. It also means every booking added to
                ' ListeBuchung is a separate object.
                Buchung = Nothing
            End If
            ' Objekt Buchung wieder instanzieren
            Buchung = New Buchung

            ' Objekt Unterkonto wieder löschen
            If Not Unterkonto Is Nothing Then
                Unterkonto = Nothing
            End If
            ' Objekt Unterkonto wieder instanzieren
            Unterkonto = New Unterkonto
            '
            ' ---------------------------------------
            '   - positionieren
            '   - Zeile auslesen 
            ' ---------------------------------------
            '

            Try
                ' Stringreader and fieldParser are fields of the class. They are created for one
                ' line, read once and disposed right away, so only the first record of the string
                ' is read. This first attempt honours quoted fields, so a semicolon inside a
                ' quoted description stays part of that field: 1;"A;B";x gives three fields.
                Stringreader = New System.IO.StringReader(ListeBuchungenSach(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True

                ' ReadFields throws a MalformedLineException when a quoted field cannot be parsed,
                ' for example a description with an unmatched quote. That sends control to the
                ' catch below for a second attempt.
                ArrBuchung = fieldParser.ReadFields()

                ' Disposing and clearing both fields after a successful read means the catch below
                ' only ever meets objects left by a failed attempt.
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing

            Catch ex As Exception
                ' If ReadFields threw, neither object has been disposed yet, so both are closed
                ' here before the retry replaces them.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()

                ' The retry reads the same line without quote handling, so every semicolon splits
                ' and quote characters stay in the field text. This is why the layouts below
                ' remove Chr(34) from the account, balancing-account, source-type and text fields.
                ' If this attempt also throws, the exception leaves the method, because it is
                ' raised outside the per-line Try that shows the message box.
                Stringreader = New System.IO.StringReader(ListeBuchungenSach(i))
                fieldParser = New TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False

                ArrBuchung = fieldParser.ReadFields()

                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing

            End Try
            ' ReadFields returns Nothing when the reader holds no record, for example for an empty
            ' or blank line. Such lines are skipped without a message.
            If ArrBuchung Is Nothing Then Continue For


            ' Everything from here to the end of the pass runs inside one Try. Any exception in a
            ' layout step, in the account checks or in date parsing lands in the catch at the
            ' bottom, which reports the line and lets the user continue or stop.
            Try


                ' The Mandant number comes from faktoren for every booking, whatever the layout.
                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu
                Buchung.SATZART = "B"

                'Version 77.00 oder 77.01 alt.
                '
                '   -------------------------------------------
                '   Satzinhalt - siehe Infodatei im Installationsdatenträger
                '   -------------------------------------------

                '   1	G/L Entry No_	Integer			
                '   2	G/L Account No_	Code20			
                '   3	Posting Date	Date			
                '   4	Document No_	Code20			
                '   5	Document Type	Option				
                '   6	Description	Text50			
                '   7	Bal_ Account No_	Code20			
                '   8	VAT Amount	Decimal		  *
                '   9	VAT Entry No_	Integer	
                '   10	Reversed	Boolean				
                '   11	Source Type	Option			
                '   12	Source No_	Code20			
                '   13	No_ Series	Code20	
                '   14	Tax Area Code	Code20			
                '   15	Tax Liable	Boolean				
                '   16	Tax Group Code	Code10	
                '   17	Use Tax	Boolean					
                '   18	Debit Amount	Decimal			
                '   19	Credit Amount	Decimal		
                '   20	Document Date	Date			
                '   21	External Document No_	Text35	
                '   22	Source Code	Code10			
                '   23	System-Created Entry	Boolean		
                '   24	Prior-Year Entry	Boolean		
                '   25	Job No_	Code20			
                '   26	Quantity	Decimal			
                '   27	Business Unit Code	Text20			
                '   28	VAT Base Amount	Decimal					
                Select Case ArrBuchung.Length

                    ' The 25-field layout reads the account from field 2, the posting date from 3,
                    ' the document number from 5, the text from 6, the balancing account from 7
                    ' and the amount from 8. Source type is field 12, debit and credit are 18 and
                    ' 19, and document date and external number are 20 and 21. Indexes are
                    ' zero-based, so field n is ArrBuchung(n - 1). In every layout the booking
                    ' text has its quotes removed and trailing blanks trimmed, then gets one pair
                    ' of quotes: ab "c" followed by blanks becomes "ab c".
                    Case 25
                        '   Satzinhalt - siehe Infodatei im Installationsdatenträger
                        '   -------------------------------------------
                        '
                        '   1	G/L Entry No_	Integer			
                        '   2	G/L Account No_	Code20			
                        '   3	Posting Date	Date			
                        '   4	Document No_	Code20			
                        '   5	Document Type	Option				
                        '   6	Description	Text50			
                        '   7	Bal_ Account No_	Code20			
                        '   8	VAT Amount	Decimal		  *
                        '   9	VAT Entry No_	Integer	
                        '   10	Reversed	Boolean				
                        '   11	Source Type	Option			
                        '   12	Source No_	Code20			
                        '   13	No_ Series	Code20	
                        '   14	Tax Area Code	Code20			
                        '   15	Tax Liable	Boolean				
                        '   16	Tax Group Code	Code10	
                        '   17	Use Tax	Boolean					
                        '   18	Debit Amount	Decimal			
                        '   19	Credit Amount	Decimal		
                        '   20	Document Date	Date			
                        '   21	External Document No_	Text35	
                        '   22	Source Code	Code10			
                        '   23	System-Created Entry	Boolean		
                        '   24	Prior-Year Entry	Boolean		
                        '   25	Job No_	Code20			
                        '   26	Quantity	Decimal			
                        '   27	Business Unit Code	Text20			
                        '   28	VAT Base Amount	Decimal					
                        '
                        ' --------------------------------------------

                        ' 1 G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)

                        ' 2 G/L Account No_	Code20
                        Buchung.AltKonto = Replace(ArrBuchung(1), Chr(34), "")
                        '
                        '   Werte mit dem Typ Text als Numerik konvertieren
                        '   ------------------------------------------------
                        Try
                            ' Converting the account text to Double and storing it back drops
                            ' leading zeros, so "00201" and "201" both end up as 201. Text that is
                            ' not a number, such as an account containing letters, raises an
                            ' exception, and the catch leaves it as it was.
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch ex As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try


                        ' KONTO is mapped from AltKonto before the skip check. AltKonto itself
                        ' keeps the unmapped number, which KontoTyp receives after the Select,
                        ' once the skip check may have replaced it.
                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        ' With SkipKonten_Buchungen switched on, SkipKontoCheck may replace
                        ' AltKonto. A result of "0" drops the whole line through Continue For, so
                        ' the booking is never added and no message is shown. The 20-, 19-, 17-,
                        ' 16- and 13-field layouts run the same check only after all their fields
                        ' are read.
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If


                        ' A mapped account with exactly one dot is treated as main account plus
                        ' sub-account. "1200.5" calls UnterkontoBuchungErmitteln("1200", "5") and
                        ' then takes UKONTO_KONTO and KONTO from the Unterkonto object. With no
                        ' dot, or with two or more dots, KONTO stays as mapped and UKONTO_KONTO is
                        ' not set.
                        Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                        If KontoUnter.Length = 2 Then
                            Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                            Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                            Buchung.KONTO = Unterkonto.KONTO
                        End If

                        ' 3	Posting Date	Date
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(2)
                        ' The fiscal-year month is derived from the posting-date text and the
                        ' fiscal-year start in faktoren. It is the value checked against
                        ' PeriodeVon and PeriodeBis before the booking is added.
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        ' The posting date is parsed twice, once for the calendar month and once
                        ' for the year. Text that DateTime.Parse cannot read throws, and the line
                        ' goes to the error message in the outer catch.
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        '4	Document No_	Code20	
                        Buchung.BELEGNR = ArrBuchung(4)


                        '   6	Description	Text50			
                        Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(5), Chr(34), "")) & Chr(34)

                        '   7	Bal_ Account No_	Code20			
                        Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(6), Chr(34), "")
                        ' AltGegenkonto and BU_FREIESFELD1 start with the same balancing-account
                        ' text. AltGegenkonto is the one later converted to Int64 for
                        ' KontenblattGegenkonto, so an empty or non-numeric value there leads to
                        ' the fallback after the Select.
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1

                        '8	VAT Amount	Decimal			

                        Buchung.BETRAG = ArrBuchung(7)

                        ' 11	Source Type	Option
                        Buchung.Herkunftskz = Replace(ArrBuchung(11), Chr(34), "")

                        ' BU_FREIESFELD2 gets field 14 as read, without quote removal.
                        Buchung.BU_FREIESFELD2 = ArrBuchung(13)

                        ' 18	Debit Amount	Decimal			
                        Buchung.BetragSoll = ArrBuchung(17)

                        ' 19	Credit Amount	Decimal			
                        Buchung.BetragHaben = ArrBuchung(18)

                        '20	Document Date	Date
                        Buchung.BELEGDATUM = ArrBuchung(19)
                        '21	External Document No_	Text35	
                        Buchung.BELEGNR2 = ArrBuchung(20)

                        ' Buchungssatz 24 Spalten
                    Case 24
                        '      1	G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)

                        '      2	G/L Account No_	Code20
                        Buchung.AltKonto = Replace(ArrBuchung(1), Chr(34), "")

                        '
                        '   Werte mit dem Typ Text als Numerik konvertieren
                        '   ------------------------------------------------
                        Try
                            ' In the 24-field layout, fields 1 to 8 sit where they do in the
                            ' 25-field layout. Debit, credit, document date and external number
                            ' move one column earlier (fields 17 to 20), and the source type is
                            ' field 21. The same leading-zero removal applies here, so "0100"
                            ' becomes 100.
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch ex As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try


                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)
                        '
                        '   Konto auf 0 setzen, wenn es leer oder &nbsp: ist.
                        '   ------------------------------------------------
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If


                        Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                        If KontoUnter.Length = 2 Then
                            Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                            Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                            Buchung.KONTO = Unterkonto.KONTO
                        End If


                        '      3	Posting Date	Date
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(2)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                        '
                        '      5	Document No_	Code20
                        Buchung.BELEGNR = ArrBuchung(4)

                        '      6	Description	Text50
                        Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(5), Chr(34), "")) & Chr(34)

                        '      7	Bal_ Account No_	Code20

                        Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(6), Chr(34), "")
                        ' AltGegenkonto is copied before the source-number override further down.
                        ' It therefore keeps the balancing account of field 7 even when
                        ' BU_FREIESFELD1 is replaced later.
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                        '      8	VAT Amount	Decimal          

                        Buchung.BETRAG = ArrBuchung(7)
                        '     21	Source Type	Option
                        Buchung.Herkunftskz = Replace(ArrBuchung(20), Chr(34), "")

                        ' This field-13 value is overwritten near the end of the layout by field
                        ' 24, so BU_FREIESFELD2 ends up holding field 24.
                        Buchung.BU_FREIESFELD2 = ArrBuchung(12)
                        '      17	Debit Amount	Decimal
                        Buchung.BetragSoll = ArrBuchung(16)
                        '      18	Credit Amount	Decimal
                        Buchung.BetragHaben = ArrBuchung(17)
                        '      19	Document Date	Date
                        Buchung.BELEGDATUM = ArrBuchung(18)

                        '      20	External Document No_	Text35
                        Buchung.BELEGNR2 = ArrBuchung(19)

                        '     21	Source Type	Option
                        Buchung.Herkunftskz = ArrBuchung(20)

                        ' Herkunftskz here holds field 21 as read, without quote removal, because
                        ' it was reassigned just above. For "Debitor" the source number in field
                        ' 22 is prefixed with 1, and for "Kreditor" with 7, so Kreditor with
                        ' source number 00107 gives "700107". Any other value leaves
                        ' BU_FREIESFELD11 as the new Buchung had it.
                        Select Case Buchung.Herkunftskz
                            Case "Debitor"
                                Buchung.BU_FREIESFELD11 = 1 & (ArrBuchung(21))

                            Case "Kreditor"
                                Buchung.BU_FREIESFELD11 = 7 & (ArrBuchung(21))

                        End Select

                        ' The three branches amount to one rule: BU_FREIESFELD1 takes the prefixed
                        ' source number whenever that is non-empty, and otherwise keeps the
                        ' balancing account. Balancing account 1800 with Debitor source 4711 gives
                        ' "14711". Balancing account 1800 with any other source type, where no
                        ' prefix is built, keeps 1800.
                        If (Buchung.BU_FREIESFELD1 = "") Then
                            '22	Source No_	Code20
                            Buchung.BU_FREIESFELD1 = Buchung.BU_FREIESFELD11
                        ElseIf (Buchung.BU_FREIESFELD11 = "") Then

                        Else
                            '22    Source No_	Code20
                            Buchung.BU_FREIESFELD1 = Buchung.BU_FREIESFELD11
                        End If

                        '   24	Prior-Year Entry
                        Buchung.BU_FREIESFELD2 = ArrBuchung(23)

                        ' Buchungssatz 23 Spalten
                    Case 23
                        '    1	G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)

                        ' Version20 is set to True above and never changed, so this test is just
                        ' whether field 9 is numeric. If it is, the account comes from field 5 and
                        ' debit and credit from fields 8 and 9. Otherwise, including when field 9
                        ' is empty, the account comes from field 2 and debit and credit from
                        ' fields 16 and 17. Both variants remove every capital S from the account,
                        ' so "S4400" becomes 4400.
                        If (Version20 = IsNumeric(ArrBuchung(8))) Then

                            '    5  G/L Account No_	Code20
                            Buchung.AltKonto = Replace(ArrBuchung(4), Chr(34), "").Replace("S", "")
                            '
                            '   Werte mit dem Typ Text als Numerik konvertieren
                            '
                            Try
                                Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                            Catch ex As Exception
                                Buchung.AltKonto = Buchung.AltKonto
                            End Try

                            Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)
                            '
                            '   Konto auf 0 setzen, wenn es leer oder &nbsp: ist.
                            '   ------------------------------------------------
                            If (faktoren.SkipKonten_Buchungen = True) Then
                                Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                                If (Buchung.AltKonto = "0") Then
                                    Continue For
                                End If
                            End If
                            Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                            If KontoUnter.Length = 2 Then
                                Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                                Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                                Buchung.KONTO = Unterkonto.KONTO
                            End If

                            Buchung.BUCHUNGSDATUMTAG = ArrBuchung(2)

                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                            ' In this variant the document date is field 4, the balancing account
                            ' field 6 and the amount field 7.
                            Buchung.BELEGDATUM = ArrBuchung(3)
                            '
                            Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(5), Chr(34), "")
                            ' AltGegenkonto is the copy that the counter-account step after the
                            ' Select converts to Int64.
                            Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                            '
                            '    7	Amount	Decimal			
                            Buchung.BETRAG = ArrBuchung(6)

                            '    8	Debit Amount	Decimal			
                            Buchung.BetragSoll = ArrBuchung(7)
                            '    9	Credit Amount	Decimal			
                            Buchung.BetragHaben = ArrBuchung(8)
                            '
                            '    15	Global Dimension 1 Code	Code20			
                            Buchung.BU_FREIESFELD2 = ArrBuchung(14)
                            '    20	Source Type	Option			
                            Buchung.Herkunftskz = Replace(ArrBuchung(19), Chr(34), "")
                            ' A line whose source type (field 20) is empty after quote removal is
                            ' dropped without a message. The other 23-field variant applies the
                            ' same rule to the same field.
                            If (Buchung.Herkunftskz = "") Then
                                Continue For
                            End If
                            '    21	External Document No_	Text35			
                            Buchung.BELEGNR2 = ArrBuchung(20)
                            '
                            '    22	Document No_	Code20	
                            Buchung.BELEGNR = ArrBuchung(21)
                            '    23	Description	Text50			
                            Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(22), Chr(34), "")) & Chr(34)

                        Else

                            '
                            '   2  G/L Account No_	Code20
                            Buchung.AltKonto = Replace(ArrBuchung(1), Chr(34), "").Replace("S", "")
                            '
                            '   Werte mit dem Typ Text als Numerik konvertieren
                            '
                            Try
                                Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                            Catch ex As Exception
                                Buchung.AltKonto = Buchung.AltKonto
                            End Try

                            Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)
                            '
                            '   Konto auf 0 setzen, wenn es leer oder &nbsp: ist.
                            '   ------------------------------------------------
                            If (faktoren.SkipKonten_Buchungen = True) Then
                                Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                                If (Buchung.AltKonto = "0") Then
                                    Continue For
                                End If
                            End If
                            Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                            If KontoUnter.Length = 2 Then
                                Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                                Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                                Buchung.KONTO = Unterkonto.KONTO
                            End If
                            '3	Posting Date	Date
                            Buchung.BUCHUNGSDATUMTAG = ArrBuchung(2)
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                            ' In this variant the document date is field 18, the balancing account
                            ' field 7, the amount field 8, the document number field 5 and the
                            ' external number field 19.
                            Buchung.BELEGDATUM = ArrBuchung(17)
                            Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(6), Chr(34), "")
                            Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                            Buchung.BETRAG = ArrBuchung(7)

                            Buchung.BetragSoll = ArrBuchung(15)
                            Buchung.BetragHaben = ArrBuchung(16)
                            ' Global Dimension 1 Code	Code20			
                            Buchung.BU_FREIESFELD2 = ArrBuchung(12)

                            Buchung.Herkunftskz = Replace(ArrBuchung(19), Chr(34), "")
                            '
                            If (Buchung.Herkunftskz = "") Then
                                Continue For
                            End If
                            ' External Document No_	Text35			
                            Buchung.BELEGNR2 = ArrBuchung(18)
                            '
                            Buchung.BELEGNR = ArrBuchung(4)
                            'Description	Text50			
                            Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(5), Chr(34), "")) & Chr(34)
                        End If

                        ' Buchungssatz 20 Spalten
                    Case 20

                        '   1     1	G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)
                        '   2     6	G/L Account No_	Code20
                        Buchung.AltKonto = Replace(ArrBuchung(1), Chr(34), "")
                        '
                        '   Werte mit dem Typ Text als Numerik konvertieren
                        '
                        Try
                            ' The 20-field layout takes account, posting date, document number and
                            ' text from the first five fields. The balancing account is field 7,
                            ' the amount 8, debit and credit 14 and 15, the document date 16 and
                            ' the source type 17, which is read without quote removal.
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch ex As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                        If KontoUnter.Length = 2 Then
                            Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                            Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                            Buchung.KONTO = Unterkonto.KONTO
                        End If
                        '   4 3	Posting Date	Date
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(2)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        '   3 4	Document No_	Code20	
                        Buchung.BELEGNR = ArrBuchung(3)
                        '   5 6	Description	Text50			
                        Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(4), Chr(34), "")) & Chr(34)
                        '   6 7	Bal_ Account No_	Code20			
                        Buchung.AltGegenkonto = Replace(ArrBuchung(6), Chr(34), "")
                        ' Here AltGegenkonto is filled first and copied into BU_FREIESFELD1, the
                        ' reverse of the wider layouts, with the same result.
                        Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto
                        '   7 8	Amount	Decimal			
                        Buchung.BETRAG = ArrBuchung(7)

                        '   8 14	Debit Amount	Decimal			
                        Buchung.BetragSoll = ArrBuchung(13)
                        '   9 15	Credit Amount	Decimal			
                        Buchung.BetragHaben = ArrBuchung(14)
                        '  14 18	Document Date	Date			
                        Buchung.BELEGDATUM = ArrBuchung(15)

                        '  15 19	Source Type	Option			
                        Buchung.Herkunftskz = ArrBuchung(16)

                        ' The skip check comes last in this layout, so KonverterKonto and
                        ' UnterkontoBuchungErmitteln have already run for a line that is then
                        ' dropped. The booking itself is still discarded.
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If

                        ' Buchungssatz 19 Spalten
                    Case 19
                        '   1     1	G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)
                        '   2     6	G/L Account No_	Code20
                        Buchung.AltKonto = Replace(ArrBuchung(1), Chr(34), "")

                        '
                        '   Werte mit dem Typ Text als Numerik konvertieren
                        '
                        Try
                            ' The 19-field layout takes the account from field 2 and the text from
                            ' field 4, while field 3 serves as both posting date and document
                            ' number. The amount is field 7, the balancing account field 8 and the
                            ' document date field 15. No debit, credit or source type is read, so
                            ' those stay as the new Buchung leaves them.
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch ex As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try


                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                        If KontoUnter.Length = 2 Then
                            Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                            Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                            Buchung.KONTO = Unterkonto.KONTO
                        End If
                        '   4 3	Posting Date	Date
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(2)

                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                        '   3 4	Document No_	Code20	
                        Buchung.BELEGNR = RTrim(ArrBuchung(2))
                        '   5 6	Description	Text50			
                        Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(3), Chr(34), "")) & Chr(34)


                        '   7 8	Amount	Decimal			
                        Buchung.BETRAG = ArrBuchung(6)

                        '   8 11	Original Source No_	Text35			

                        Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(7), Chr(34), "")
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1


                        '  14/14 Document Date	Date		
                        Buchung.BELEGDATUM = ArrBuchung(14)

                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If


                        ' Buchungssatz 17 Spalten
                    Case 17
                        '   1     1	G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)
                        '   Zeilennummer
                        '   2     3	Posting Date	Date			
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(1)
                        ' The 17-field layout reads the posting date from field 2 and the document
                        ' date from field 3 before the account, so both hold in either variant
                        ' below. If field 4 converts to a number, it is the account, and fields 5,
                        ' 6 and 7 are balancing account, text and document number. Any exception
                        ' in that branch, not only from the conversion, moves to the catch. The
                        ' catch reads the account from field 7, the balancing account from 8, the
                        ' text from 15 and the document number from 5.
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year


                        '   3     2	Document Date	Date				

                        Buchung.BELEGDATUM = ArrBuchung(2)

                        '   4 1	G/L Account No_	Code20	

                        Try
                            ' Buchungssatz 17 Spalten Version 4.43  Tausch Buchungstext    im Provision
                            Buchung.AltKonto = Replace(ArrBuchung(3), Chr(34), "")
                            '
                            '   Werte mit dem Typ Text als Numerik konvertieren
                            '
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                            '
                            '   ---------------------------------------------   
                            '
                            Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                            Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                            If KontoUnter.Length = 2 Then
                                Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                                Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                                Buchung.KONTO = Unterkonto.KONTO
                            End If

                            '   5 4	Bal_ Account No_	Code20
                            Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(4), Chr(34), "")
                            Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                            '   6 5	Description	Text50			
                            Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(5), Chr(34), "")) & Chr(34)
                            '   7 6	Document No_	Code20	
                            Buchung.BELEGNR = RTrim(ArrBuchung(6))

                            '   9 8	Debit Amount	Decimal			
                            Buchung.BetragSoll = ArrBuchung(8)
                            '  10 9	Credit Amount	Decimal			
                            Buchung.BetragHaben = ArrBuchung(9)
                            ' The amount is not read from the file. It is computed as debit minus
                            ' credit and rounded to two decimals, so debit 250.50 and credit 0
                            ' give 250.5, and debit 0 and credit 80.25 give -80.25.
                            Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2)

                            '17	Source Type	Option		
                            Buchung.Herkunftskz = ArrBuchung(16)

                        Catch ex As Exception
                            ' This conversion has no fallback, so a non-numeric field 7 throws out
                            ' of this catch to the outer handler, which shows the error message
                            ' for the line. Herkunftskz is not set in this variant.
                            Buchung.AltKonto = Replace(ArrBuchung(6), Chr(34), "")
                            '
                            '    Werte mit dem Typ Text als Numerik konvertieren
                            '    -----------------------------------------------
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                            '
                            '    --------------------------------------------
                            '
                            Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                            Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                            If KontoUnter.Length = 2 Then
                                Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                                Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                                Buchung.KONTO = Unterkonto.KONTO
                            End If

                            'Bal_ Account No_	Code20			
                            Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(7), Chr(34), "")
                            Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                            'Description	Text50			
                            Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(14), Chr(34), "")) & Chr(34)
                            'Document No_	Code20	
                            Buchung.BELEGNR = RTrim(ArrBuchung(4))

                            'Debit Amount	Decimal			
                            Buchung.BetragSoll = ArrBuchung(8)

                            'Credit Amount	Decimal			
                            Buchung.BetragHaben = ArrBuchung(9)

                            Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2)

                        End Try
                        ' The skip check runs after either variant has filled AltKonto, so it sees
                        ' whichever account was finally chosen.
                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If


                        ' Buchungssatz 16 Spalten
                    Case 16

                        '1     1	G/L Entry No_	Integer
                        Buchung.Buchungssatznummer = ArrBuchung(0)
                        '4	G/L Account No_	Code20
                        Buchung.AltKonto = Replace(ArrBuchung(3), Chr(34), "")
                        '
                        '   Werte mit dem Typ Text als Numerik konvertieren
                        '   
                        Try
                            ' The 16-field layout takes the account from field 4, the posting and
                            ' document dates from fields 2 and 3, and the document number from 6.
                            ' The text is field 8, debit and credit are 9 and 10, the amount 11,
                            ' the balancing account 13 and the source type 16.
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch ex As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                        If KontoUnter.Length = 2 Then
                            Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                            Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                            Buchung.KONTO = Unterkonto.KONTO
                        End If
                        '2	Buchung	20.07.04	Posting Date	Date			
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(1)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                        '3	Belegdatum	20.07.04	Document Date	Date				
                        Buchung.BELEGDATUM = ArrBuchung(2)
                        '6	Belegnummer	339	Document No_	Code20	
                        Buchung.BELEGNR = ArrBuchung(5)
                        '8	Buchungstext	Provision	Description	Text50			
                        Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(7), Chr(34), "")) & Chr(34)
                        '13	Gegenkonto	00107	Bal_ Account No_	Code20			
                        Buchung.AltGegenkonto = Replace(ArrBuchung(12), Chr(34), "")
                        Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto
                        'Amount	Decimal			            
                        Buchung.BETRAG = ArrBuchung(10)
                        'Debit Amount	Decimal				
                        Buchung.BetragSoll = ArrBuchung(8)
                        'Credit Amount	Decimal				
                        Buchung.BetragHaben = ArrBuchung(9)
                        'Source Type	Option			
                        Buchung.Herkunftskz = ArrBuchung(15)

                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If


                        ' Buchungssatz 13 Spalten
                    Case 13
                        '   1	Konto-Nr.	00201		G/L Account No_	Code20	
                        Buchung.AltKonto = Replace(ArrBuchung(0), Chr(34), "")

                        '
                        '   Werte mit dem Typ Text als Numerik konvertieren
                        '
                        Try
                            ' The 13-field layout carries no entry number, so Buchungssatznummer
                            ' is not set. The account is the first field, the posting date field
                            ' 2, the document number 4, the text 5, the balancing account 6 and
                            ' the amount 7.
                            Buchung.AltKonto = Convert.ToDouble(Buchung.AltKonto)
                        Catch ex As Exception
                            Buchung.AltKonto = Buchung.AltKonto
                        End Try

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                        Dim KontoUnter() As String = Split(Buchung.KONTO, ".")
                        If KontoUnter.Length = 2 Then
                            Unterkonto.UnterkontoBuchungErmitteln(KontoUnter(0), KontoUnter(1))
                            Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                            Buchung.KONTO = Unterkonto.KONTO
                        End If
                        '   2	Posting Date	Date
                        Buchung.BUCHUNGSDATUMTAG = ArrBuchung(1)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                        '   4	Document No_	Code20	
                        Buchung.BELEGNR = RTrim(ArrBuchung(3))
                        '   5	Description	Text50			
                        Buchung.BUCHUNGSTEXT = Chr(34) & RTrim(Replace(ArrBuchung(4), Chr(34), "")) & Chr(34)
                        '   6	Bal_ Account No_	Code20			
                        Buchung.BU_FREIESFELD1 = Replace(ArrBuchung(5), Chr(34), "")
                        ' This layout reads no separate document date, so the posting date of
                        ' field 2 is used for BELEGDATUM as well.
                        Buchung.AltGegenkonto = Buchung.BU_FREIESFELD1
                        '   7	Amount	Decimal			
                        Buchung.BETRAG = ArrBuchung(6)
                        '   2	Posting Date als Belegdatum
                        Buchung.BELEGDATUM = ArrBuchung(1)

                        If (faktoren.SkipKonten_Buchungen = True) Then
                            Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                            If (Buchung.AltKonto = "0") Then
                                Continue For
                            End If
                        End If

                    ' The field count matches no layout. OK goes on with the next line. Cancel
                    ' ends the whole import, and bookings already added to ListeBuchung stay
                    ' there.
                    Case Else
                        ' The message shows the first field and the field count, such as
                        ' Datensatzlänge: 21, so the unmatched layout can be identified. Exit Sub
                        ' leaves the method directly without reaching the period filter.
                        If (MessageBox.Show("Fehler bei Konto: " & ArrBuchung(0) & vbCrLf & "Datensatzlänge: " & ArrBuchung.Length, "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error) = vbOK) Then
                            Continue For
                        Else
                            Exit Sub
                        End If
                End Select
                ' ...............................................
                ' Bedingung: Kontotyp
                ' In Abhängigkeit zu dieser Prozedur sind 
                ' folgenden Buchungsdaten zuzuweisen.
                ' ...............................................

                Buchung.KontoTyp(Buchung.AltKonto, faktoren.Multiplikator_Personenkonten, faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren, faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren, faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

                ' KontenblattGegenkonto takes the balancing account as Int64, so "00107" becomes
                ' 107. When it is empty or not a number, such as "" or "K100", Convert.ToInt64
                ' throws, and the catch sets GEGENKONTO to faktoren.Neu_Skr_VerrechnungsKonto and
                ' BUCHUNGSSL to 4. The same fallback applies to any exception raised by
                ' KontenblattGegenkonto itself.
                Try
                    Buchung.KontenblattGegenkonto(Convert.ToInt64(Buchung.AltGegenkonto), Buchung.BETRAG, faktoren)

                Catch ex As Exception
                    Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString
                    Buchung.BUCHUNGSSL = "4"
                End Try

                ' Monat wurde berechnet
                ' Gültige Perioden /-Monate kopieren.
                If (Convert.ToInt32(Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchung.WjMonat) * 1 <= faktoren.PeriodeBis) Then
                    ' Only bookings whose fiscal month lies in the inclusive range PeriodeVon to
                    ' PeriodeBis are kept. With PeriodeVon 1 and PeriodeBis 3, month 3 is added
                    ' and month 4 is dropped without a message. A WjMonat that Convert.ToInt32
                    ' cannot read throws into the catch below.
                    ListeBuchung.Add(Buchung)
                End If

            Catch ex As Exception
                ' ...............................................
                '  Ergebnisanzeige - .
                '  Die Anzeige wird nur bei true (wahr) 
                '  ausgegeben. Sonst läuft die Prozedur 
                '  durch.
                ' ...............................................

                If MessageBox.Show("Fehler bei Konto: " & ArrBuchung(0) & System.Environment.NewLine & "in Zeile: " & i & System.Environment.NewLine & "Satzlänge: " & ArrBuchung.Length & System.Environment.NewLine & ex.Message, "Hinweis Buchungen Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error) = vbOK Then
                Else
                    ' OK does nothing, and the loop moves on to the next line. Cancel leaves the
                    ' loop, and bookings already in ListeBuchung remain. The line number in the
                    ' message is the zero-based index i, so the first line is reported as 0.
                    Exit For
                End If
            End Try
        Next
#End Region
    End Sub
#End Region

#End Region

End Class
