' Reads Swiss-format account lists, one semicolon-separated line per string, into the master-data
' and balance lists that the partial class NavisionImport shares with its other parts. Debtors,
' creditors and general ledger accounts each have their own method, and all three follow the same
' path. Each line is parsed with TextFieldParser, first with quote handling and again without it
' if that fails. A record is then built, stamped with the client number and fiscal-year dates from
' faktoren, and its account number is mapped through krUmleitungImport.KonverterKonto. Per-line
' errors show a dialog where OK moves on and Cancel ends the import, and the finished lists are
' sorted numerically by KONTO.
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter
Imports System.IO
Imports System.Globalization

Partial Public Class NavisionImport


#Region "Einlesen der Debitoren"

    ''' <summary>
    ''' Uses only field 0, the account number, from each line. Each accepted line adds one
    ''' Personenkonto to ListeStammDebitoren. A Saldo is added to ListeSaldenDebitoren unless both
    ''' JvkzSoll and JvkZHaben are "0", and this method does not set either of them, so that depends
    ''' on what Saldo holds after construction.
    ''' </summary>
    Private Sub DebitorenEinlesenSwiss(ListeDebitoren As List(Of String))

        Dim Debitorsatz As New Personenkonto
        Dim DebitorSaldo As New Saldo
        Dim FelderDebitoren() As String
        Dim Debconto As String = ""

        ' CultureUS is a shared field, and each of the three methods sets it, so it is ready
        ' whichever method runs first.
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")
        Dim filereader As String

        For i As Integer = 0 To ListeDebitoren.Count - 1

            ' A new record is created on every pass because the lists store references. Reusing
            ' one instance would make every list entry the same object, holding the last line's
            ' values.
            If TypeOf Debitorsatz Is Object Then
                Debitorsatz = Nothing
            End If

            Debitorsatz = New Personenkonto

            If TypeOf DebitorSaldo Is Object Then
                DebitorSaldo = Nothing
            End If

            DebitorSaldo = New Saldo

            Debconto = ""

            filereader = ListeDebitoren.Item(i)
            'geht ja wohl nicht anders

            Try
                ' Stringreader and fieldParser are class fields. ReadFields throws on malformed
                ' quoting, such as a stray quote inside a field, and that sends the line to the
                ' quote-free retry in the Catch.
                Stringreader = New StringReader(filereader)
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                FelderDebitoren = fieldParser.ReadFields
                ' The parser and reader are set to Nothing after disposal so the Catch block only
                ' disposes objects created for the current line.
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing

            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                ' Without quote handling the quote characters stay in the fields, which is why
                ' field 0 is stripped of quotes further down. If this retry also throws, the
                ' exception leaves the method without a dialog, and the remaining lines and the
                ' sort are skipped.
                Stringreader = New StringReader(filereader)
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                FelderDebitoren = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try
            ' ReadFields returns Nothing when the line holds no data, for example an empty string,
            ' so such lines are skipped.
            If FelderDebitoren Is Nothing Then Continue For

            Try
                Debitorsatz.SATZART = "K"
                ' The master record is dated at the fiscal-year start and the balance at the
                ' fiscal-year end.
                Debitorsatz.MANDANT = faktoren.Mandant_Nummer_Neu
                Debitorsatz.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                DebitorSaldo.MANDANT = faktoren.Mandant_Nummer_Neu
                DebitorSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                ' Removes any quotes left by the fallback parse, so a field of "10001" with its
                ' quotes becomes 10001.
                Debconto = Replace(FelderDebitoren(0), """", "")
                Debitorsatz.KONTO = krUmleitungImport.KonverterKonto(Debconto, faktoren.KrWechselAktiv)
                ' The converted number is passed back in together with the person-account
                ' multiplier, and the record's KONTO is checked for emptiness only after this
                ' call.
                Debitorsatz.KontoNummernErweitern(faktoren.KrWechselAktiv, Debitorsatz.KONTO, faktoren.Multiplikator_Personenkonten)


                If Debitorsatz.KONTO = "" Then
                    Continue For
                End If

                ListeStammDebitoren.Add(Debitorsatz)

                If DebitorSaldo.JvkzSoll = "0" And DebitorSaldo.JvkZHaben = "0" Then
                    'Kein Saldo, nix los
                Else
                    ListeSaldenDebitoren.Add(DebitorSaldo)
                End If

            Catch ex As Exception

                ' OK continues with the next line. Cancel returns at once, so the sorting below
                ' does not run and both lists keep their insertion order.
                Dim ausgabe As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & FelderDebitoren(0) & vbNewLine & ex.Message, "Hinweis Debitoren", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Error)

                If ausgabe = Windows.Forms.DialogResult.OK Then
                    'nothing happens
                ElseIf ausgabe = Windows.Forms.DialogResult.Cancel Then
                    Return
                End If
            End Try

        Next
        Try
            ' Sorting goes through Int64, so "900" comes before "10000", which a string sort would
            ' not do. If any KONTO is not a whole number, for example "A100", Convert.ToInt64
            ' throws and the list keeps its earlier order.
            ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO) Ascending Select StammDebitoren).ToList
        Catch Exc As Exception
            'nothing
        End Try
        Try
            ' Sorted separately, so a failure here leaves the master-data order above intact.
            ListeSaldenDebitoren = (From SaldoDebitoren In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO) Ascending Select SaldoDebitoren).ToList
        Catch exc As Exception
            'nothing
        End Try


    End Sub

#End Region

#Region "Einlesen der Kreditoren"

    ''' <summary>
    ''' Same flow as the debtor import, writing to ListeStammKreditoren and ListeSaldenKreditoren.
    ''' The records also get SATZART "K", and only field 0 is read from each line.
    ''' </summary>
    Private Sub KreditorenEinlesenSwiss(ListeKreditoren As List(Of String))

        Dim Kreditorsatz As New Personenkonto
        Dim KreditorSaldo As New Saldo
        Dim FelderKreditoren() As String
        Dim KrKonto As String = ""
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")


        Dim filereader As String

        For i As Integer = 0 To ListeKreditoren.Count - 1

            ' A fresh record per line keeps the list entries distinct objects.
            If TypeOf Kreditorsatz Is Object Then
                Kreditorsatz = Nothing
            End If

            Kreditorsatz = New Personenkonto

            If TypeOf KreditorSaldo Is Object Then
                KreditorSaldo = Nothing
            End If

            KreditorSaldo = New Saldo

            KrKonto = ""

            filereader = ListeKreditoren.Item(i)
            'geht ja wohl nicht anders

            Try
                Stringreader = New StringReader(filereader)
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                FelderKreditoren = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing

            Catch ex As Exception
                ' Quote-free retry. Its fields may still contain quote characters, which are
                ' stripped from field 0 below.
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(filereader)
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                FelderKreditoren = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try
            ' Lines that yield no fields are skipped.
            If FelderKreditoren Is Nothing Then Continue For

            Try

                Kreditorsatz.SATZART = "K"
                Kreditorsatz.MANDANT = faktoren.Mandant_Nummer_Neu
                Kreditorsatz.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                KreditorSaldo.MANDANT = faktoren.Mandant_Nummer_Neu
                KreditorSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

                ' Strips quotes before conversion, as in the debtor import.
                KrKonto = Replace(FelderKreditoren(0), """", "")
                Kreditorsatz.KONTO = krUmleitungImport.KonverterKonto(KrKonto, faktoren.KrWechselAktiv)
                Kreditorsatz.KontoNummernErweitern(faktoren.KrWechselAktiv, Kreditorsatz.KONTO, faktoren.Multiplikator_Personenkonten)

                ' Lines whose converted number comes out empty are dropped before anything is
                ' added.
                If Kreditorsatz.KONTO = "" Then
                    Continue For
                End If

                ListeStammKreditoren.Add(Kreditorsatz)

                If KreditorSaldo.JvkzSoll = "0" And KreditorSaldo.JvkZHaben = "0" Then
                    'Kein Saldo, nix los
                Else
                    ListeSaldenKreditoren.Add(KreditorSaldo)
                End If

            Catch ex As Exception

                ' Unlike the debtor dialog, this one also shows the field count. OK skips the
                ' line, and Cancel ends the method without sorting.
                Dim ausgabe As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & FelderKreditoren(0) & vbNewLine & FelderKreditoren.Length & vbNewLine & ex.Message, "Hinweis Kreditoren", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Error)

                If ausgabe = Windows.Forms.DialogResult.OK Then
                    'nothing happens
                ElseIf ausgabe = Windows.Forms.DialogResult.Cancel Then
                    Return
                End If
            End Try

        Next

        Try
            ' A non-numeric KONTO makes Convert.ToInt64 throw, leaving the list unsorted without
            ' notice.
            ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO) Ascending Select StammKreditoren).ToList
        Catch Exc As Exception
            'nothing
        End Try
        Try
            ListeSaldenKreditoren = (From SaldoKreditoren In ListeSaldenKreditoren Order By Convert.ToInt64(SaldoKreditoren.KONTO) Ascending Select SaldoKreditoren).ToList
        Catch exc As Exception
            'nothing
        End Try

    End Sub


#End Region

#Region "Einlesen der Sachkonten"

    ''' <summary>
    ''' Imports general ledger accounts. Heading and total lines are filtered out, and only lines
    ''' with exactly seven fields are accepted. A dotted number such as 1020.01 is split into a main
    ''' account and a sub-account, and accounts whose year movement in field 6 is zero are dropped.
    ''' Each accepted line adds a Sachkonto and a Saldo, plus an Unterkonto when one was produced.
    ''' </summary>
    Private Sub SachkontenEinlesenSwiss(ListeSachkonten As List(Of String))

        Dim Sachkontosatz As New Sachkonto
        Dim Unterkontosatz As New Unterkonto
        Dim SaldoSachkonto As New Saldo
        Dim FelderSachkonto() As String
        Dim SkKonto As String = ""
        Dim AltKontoFelder() As String
        CultureUS = CultureInfo.CreateSpecificCulture("en-US")
        Dim filereader As String


        For i As Integer = 0 To ListeSachkonten.Count - 1


            If TypeOf Sachkontosatz Is Object Then
                Sachkontosatz = Nothing
            End If

            Sachkontosatz = New Sachkonto

            If TypeOf SaldoSachkonto Is Object Then
                SaldoSachkonto = Nothing
            End If

            SaldoSachkonto = New Saldo

            ' A new Unterkonto per line keeps an earlier line's sub-account from being added again
            ' under a later account.
            If TypeOf Unterkontosatz Is Object Then
                Unterkontosatz = Nothing
            End If

            Unterkontosatz = New Unterkonto

            SkKonto = ""

            filereader = ListeSachkonten.Item(i)
            'geht ja wohl nicht anders

            Try
                Stringreader = New StringReader(filereader)
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = True
                FelderSachkonto = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing

            Catch ex As Exception
                If fieldParser IsNot Nothing Then fieldParser.Dispose()
                If Stringreader IsNot Nothing Then Stringreader.Dispose()
                Stringreader = New StringReader(filereader)
                fieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(Stringreader)
                fieldParser.Delimiters = New String() {";"}
                fieldParser.TextFieldType = FileIO.FieldType.Delimited
                fieldParser.HasFieldsEnclosedInQuotes = False
                FelderSachkonto = fieldParser.ReadFields
                fieldParser.Dispose()
                fieldParser = Nothing
                Stringreader.Dispose()
                Stringreader = Nothing
            End Try

            Try

                ' Unlike the person-account imports, these checks sit inside the Try. A line with
                ' fewer than four fields therefore throws on the index access and reaches the
                ' error dialog at the end, not the field-count dialog.
                If FelderSachkonto Is Nothing Then
                    Continue For
                End If

                ' A line needs a description in field 1, and descriptions containing "*" are
                ' skipped.
                If Not FelderSachkonto(1) = "" Then
                    'nothing happens
                Else
                    Continue For
                End If

                If FelderSachkonto(1).Contains("*") Then
                    Continue For
                End If

                ' The texts in fields 2 and 3 mark total, heading and income-statement lines,
                ' which carry no postable account.
                If FelderSachkonto(2).Contains("Summe") Then
                    Continue For
                End If

                If FelderSachkonto(2).Contains("Total") Then
                    Continue For
                End If

                If FelderSachkonto(2).Contains("Ueberschrift") Then
                    Continue For
                End If

                If FelderSachkonto(2).Contains("GuV") Then
                    Continue For
                End If

                If FelderSachkonto(3).Contains("Summe") Then
                    Continue For
                End If

                If FelderSachkonto(3).Contains("Ueberschrift") Then
                    Continue For
                End If


                Sachkontosatz.SATZART = "K"
                Sachkontosatz.MANDANT = faktoren.Mandant_Nummer_Neu
                Sachkontosatz.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                SaldoSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                SaldoSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Ende


                ' Only lines with exactly seven fields are imported, because field 6 holds the
                ' year movement.
                Select Case FelderSachkonto.Length
                    Case 7
                        ' A non-numeric account field makes the line be skipped silently.
                        If Not IsNumeric(Replace(FelderSachkonto(0), """", "")) Then 'eigentlich dürfte die If Bedingung so nicht zutreffen
                            Continue For
                        Else
                            SkKonto = Replace(FelderSachkonto(0), """", "")
                            Try
                                ' Normalises the number through Double, so "0400" becomes "400".
                                ' This uses the current culture. If the conversion throws, the
                                ' quote-stripped text is kept as it is. Dotted numbers are kept
                                ' as they are, so the sub-account keeps all its digits.
                                If Not SkKonto.Contains(".") Then
                                    SkKonto = CStr(Convert.ToDouble(SkKonto))
                                End If
                            Catch exc As Exception
                                SkKonto = SkKonto
                            End Try
                            ' The mapping runs on the normalised number. A dotted value such as
                            ' 1020.01 keeps its dot here.
                            Sachkontosatz.KONTO = krUmleitungImport.KonverterKonto(SkKonto, faktoren.KrWechselAktiv)
                            Sachkontosatz.BEZEICHNUNG = LTrim(FelderSachkonto(1))
                            Sachkontosatz.KURZBEZ = LTrim(FelderSachkonto(1))
                            ' For example, 1020.01 splits into 1020 and 01. The main record keeps
                            ' 1020, and the sub-account 01 is built with the client, fiscal-year
                            ' start, description and main number. The description then moves off
                            ' the main record. Numbers with no dot, or with more than one, stay
                            ' whole.
                            AltKontoFelder = Split(Sachkontosatz.KONTO, ".")
                            If AltKontoFelder.Length = 2 Then
                                Sachkontosatz.KONTO = AltKontoFelder(0)
                                Unterkontosatz.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, AltKontoFelder(1), Sachkontosatz.BEZEICHNUNG, AltKontoFelder(0))
                                Sachkontosatz.KURZBEZ = ""
                                Sachkontosatz.BEZEICHNUNG = ""
                            End If
                            ' KontoNummer hinzufügen, die mit den Zahlen aus L6 aufgefüllt wird.
                            Sachkontosatz.KontoNummernErweitern(faktoren.KrWechselAktiv, Sachkontosatz.KONTO, faktoren.Multiplikator_Sachkonten)

                            ' The multiplication makes the check numeric, so "0000" also counts as
                            ' zero. Numbers above faktoren.Neu_Skr_Bis_Sachkonten are skipped as
                            ' well.
                            If Sachkontosatz.KONTO * 1 = "0" Or Sachkontosatz.KONTO > faktoren.Neu_Skr_Bis_Sachkonten Then
                                ' bei leeren oder falschen Konto den Datensatz nicht importieren
                                Continue For
                            End If
                            ' Field 2 supplies the account type.
                            Sachkontosatz.KONTENART = LTrim(FelderSachkonto(2))

                            ' The balance takes the main number and the description, which is
                            ' empty for accounts split into a sub-account.
                            SaldoSachkonto.KONTO = Sachkontosatz.KONTO
                            SaldoSachkonto.BEZEICHNUNG = Sachkontosatz.BEZEICHNUNG

                            SaldoSachkonto.BuKr = "0"

                            ' Amounts with apostrophe thousands separators, such as "1'234.50",
                            ' are parsed with en-US after removing the apostrophes, giving 1234.5.
                            ' Amounts without an apostrophe are parsed with en-US as they are.
                            If FelderSachkonto(6).Contains("'") Then
                                SaldoSachkonto.JahrBewegung = Convert.ToString(Convert.ToDouble(Replace(FelderSachkonto(6), "'", ""), CultureUS))
                            Else
                                SaldoSachkonto.JahrBewegung = Convert.ToDouble(FelderSachkonto(6), CultureUS)
                            End If

                            ' A zero movement, for example "0.00", skips the whole line. No master
                            ' record, sub-account or balance is added, so master data only covers
                            ' accounts with movement.
                            If SaldoSachkonto.JahrBewegung = "0" Then
                                'keine Saldo, nix los
                                Continue For
                            End If
                        End If

                    ' Any other field count shows the number in field 0 and the count. OK skips
                    ' the line, and Exit Sub ends the import without sorting.
                    Case Else
                        Dim ausgabe As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & FelderSachkonto(0) & vbNewLine & "Datensatzlänge: " & FelderSachkonto.Length, "Hinweis Sachkonten", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Error)

                        If ausgabe = Windows.Forms.DialogResult.OK Then
                            Continue For
                        ElseIf ausgabe = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If
                End Select

                ' All three lists are filled only after every check has passed. Sub-accounts are
                ' added only when SATZARTUKTO is "UK".
                ListeStammSachkonten.Add(Sachkontosatz)
                If Unterkontosatz.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(Unterkontosatz)
                End If

                ListeSaldenSachkonten.Add(SaldoSachkonto)

            Catch ex As Exception
                ' Errors from the checks, conversions or the amount parse land here. OK moves on
                ' to the next line, and Cancel returns without sorting.
                Dim ausgabe As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & FelderSachkonto(0) & vbNewLine & FelderSachkonto.Length & vbNewLine & ex.Message, "Hinweis Sachkonten", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Error)

                If ausgabe = Windows.Forms.DialogResult.OK Then
                    'nothing happens
                ElseIf ausgabe = Windows.Forms.DialogResult.Cancel Then
                    Return
                End If
            End Try

        Next

        Try
            ' Both lists are sorted in one Try. If the master sort throws, the sub-accounts stay
            ' unsorted too, and either failure shows the information message.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten Order By Convert.ToInt64(StammSachkonto.KONTO) Ascending Select StammSachkonto).ToList
            ListeStammUnterkonten = (From StammUnterkonto In ListeStammUnterkonten Order By Convert.ToInt64(StammUnterkonto.KONTO) Ascending Select StammUnterkonto).ToList
        Catch Exc As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End Try
        Try
            ' The balances are sorted on their own, and a failure leaves them in insertion order
            ' without any message.
            ListeSaldenSachkonten = (From SaldoSachkonten In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO) Ascending Select SaldoSachkonten).ToList
        Catch exc As Exception
            'nothing
        End Try

    End Sub

#End Region

End Class
