' Reads semicolon-separated text exports from an import folder and turns them into account master
' records, opening and yearly balances and bookings, then passes everything to an exporter.
' Callers use FaktorenImportieren first, because every path, range, multiplier and period read
' later comes from _faktoren. OrdnerAuslesen then empties the lists and walks the folder. It sends
' "saldenliste" files to KontenEinlesen and "kontoblatt" files to BuchungenEinlesen, which append
' to the shared public lists. DateienErstellen finally hands those lists, as they stand, to the
' exporter chosen by the settings.
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter

Public Class MesonicImport
    ''' <summary>
    ''' Maps an original account number to its target number via KonverterKonto, depending on
    ''' KrWechselAktiv; both readers use it.
    ''' </summary>
    Public krUmleitungImport As KrUmleitungImport = New KrUmleitungImport()
    ''' <summary>
    ''' Used only when SkipKonten_Buchungen is set; its SkipKontoCheck returns "0" for accounts
    ''' whose bookings are dropped.
    ''' </summary>
    Public skipKontenImport As SkipKontenImport = New SkipKontenImport()
    ''' <summary>
    ''' Settings for the whole run; until FaktorenImportieren replaces it, this is a
    ''' default-constructed Faktoren.
    ''' </summary>
    Private _faktoren As Faktoren = New Faktoren()
    ''' <summary>
    ''' These lists are filled by the two readers and read by DateienErstellen; the sorts in
    ''' KontenEinlesen replace them with new List instances, so an outside reference taken earlier
    ''' keeps the old unsorted list.
    ''' </summary>
    Public ListeStammDebitoren As List(Of Personenkonto) = New List(Of Personenkonto)
    Public ListeStammKreditoren As List(Of Personenkonto) = New List(Of Personenkonto)
    Public ListeStammSachkonten As List(Of Sachkonto) = New List(Of Sachkonto)
    Public ListeStammUnterkonten As List(Of Unterkonto) = New List(Of Unterkonto)
    Public ListeBuchung As List(Of Buchung) = New List(Of Buchung)
    Public ListeSaldenDebitoren As List(Of Saldo) = New List(Of Saldo)
    Public ListeSaldenKreditoren As List(Of Saldo) = New List(Of Saldo)
    Public ListeSaldenSachkonten As List(Of Saldo) = New List(Of Saldo)
    ''' <summary>
    ''' Cleared in OrdnerAuslesen but never filled by this class, so DateienErstellen always passes
    ''' it on empty.
    ''' </summary>
    Private ListeOffenePosten As List(Of OffenerPosten) = New List(Of OffenerPosten)

    ''' <summary>
    ''' Only the first entry is used; an empty list throws here.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))
        _faktoren = ListeFaktoren(0)

    End Sub

    ''' <summary>
    ''' Lists are cleared first, so each call starts from scratch. Files are matched by name under
    ''' Path_Import and all subfolders. Several matching files append to the same lists.
    ''' </summary>
    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)

        Dim ListeKonten As List(Of String) = New List(Of String)
        Dim ListeOriginalBuchungen As List(Of String) = New List(Of String)

        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        Dim Bezeichnung As String

        For Each foundFile As String In FileIO.FileSystem.GetFiles(
        _faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")

            Dim fileinfo As IO.FileInfo = New IO.FileInfo(foundFile)

            ' Select Case True takes the first matching branch, so a file whose name contains both
            ' words is read only as a balance list; names are compared in lower case.
            Select Case True
                Case fileinfo.Name.ToLower.Contains("saldenliste")
                    If (_faktoren.Chk_Sachkonten = True) Then
                        statusBar.SetTsLabel1("Sachkonten")
                        ' DoEvents lets the status label repaint before the long read blocks the
                        ' UI thread.
                        Application.DoEvents()

                        Bezeichnung = fileinfo.ToString()
                        ' Any exception escaping KontenEinlesen, including a parse failure of the
                        ' unquoted retry, lands here and shows this file-in-use message; the loop
                        ' then goes on with the next file.
                        Try
                            ListeKonten = System.IO.File.ReadAllLines(Bezeichnung, System.Text.Encoding.Default).ToList()
                            KontenEinlesen(ListeKonten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Konten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case fileinfo.Name.ToLower.Contains("kontoblatt")
                    If (_faktoren.Chk_Buchungen = True) Then
                        statusBar.SetTsLabel1("Buchungen")
                        Application.DoEvents()

                        Bezeichnung = fileinfo.ToString()
                        ' As with the balance list, any exception escaping BuchungenEinlesen is
                        ' reported with the file-in-use message and the next file follows.
                        Try
                            ListeOriginalBuchungen = System.IO.File.ReadAllLines(Bezeichnung, System.Text.Encoding.Default).ToList()
                            BuchungenEinlesen(ListeOriginalBuchungen)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Each data line yields one Saldo and, depending on its number range, one Sachkonto or
    ''' Personenkonto, plus an Unterkonto when the number carries a dot suffix. Field 0 is the
    ''' account, 1 the name, 3 to 8 the amounts.
    ''' </summary>
    Private Sub KontenEinlesen(ListeKonten As List(Of String))

        Dim Konto As Sachkonto = New Sachkonto()
        Dim Unterkonto As Unterkonto = New Unterkonto()
        Dim Saldo As Saldo = New Saldo()
        Dim Personenkonto As Personenkonto = New Personenkonto()
        Dim Buchung As Buchung = New Buchung

        Dim Sreader As IO.StringReader
        Dim Reader As FileIO.TextFieldParser
        Dim Sachkontenfelder() As String
        Dim CultureSalden As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")
        ' Starts at 1, so the first line of the file is treated as a header and skipped.
        For Posten As Integer = 1 To ListeKonten.Count - 1
            Dim kontoZeichen As String = ""
            Dim KontoArt As String = ""

            ' Fresh instances each line are needed because the objects are added to lists by
            ' reference; reusing one would make every list entry the same object.
            If Konto IsNot Nothing Then
                Konto = Nothing
            End If
            Konto = New Sachkonto()

            If Unterkonto IsNot Nothing Then
                Unterkonto = Nothing
            End If
            Unterkonto = New Unterkonto()

            If Saldo IsNot Nothing Then
                Saldo = Nothing
            End If
            Saldo = New Saldo()

            If Buchung IsNot Nothing Then
                Buchung = Nothing
            End If
            Buchung = New Buchung()

            If Personenkonto IsNot Nothing Then
                Personenkonto = Nothing
            End If
            Personenkonto = New Personenkonto()

            ' The line is first parsed with quote handling; if the parser throws, for instance on
            ' an unbalanced quote, it is parsed again with quotes taken literally. An exception
            ' from this retry is not caught in this method.
            Try
                Sreader = New IO.StringReader(ListeKonten.Item(Posten))
                Reader = New FileIO.TextFieldParser(Sreader)

                Reader.Delimiters = New String() {";"}
                Reader.TextFieldType = FileIO.FieldType.Delimited
                Reader.HasFieldsEnclosedInQuotes = True
                Sachkontenfelder = Reader.ReadFields
                Reader.Dispose()
                Reader = Nothing
                Sreader.Dispose()
                Sreader = Nothing


            Catch ex As Exception
                Sreader = New IO.StringReader(ListeKonten.Item(Posten))
                Reader = New FileIO.TextFieldParser(Sreader)

                Reader.Delimiters = New String() {";"}
                Reader.TextFieldType = FileIO.FieldType.Delimited
                Reader.HasFieldsEnclosedInQuotes = False
                Sachkontenfelder = Reader.ReadFields
                Reader.Dispose()
                Reader = Nothing
                Sreader.Dispose()
                Sreader = Nothing
            End Try
            Try
                Konto.SATZART = "K"
                Konto.MANDANT = _faktoren.Mandant_Nummer_Neu
                Konto.BUCHUNGSDATUMTAG = _faktoren.Wj_Beginn
                kontoZeichen = Sachkontenfelder(0)

                ' Buchung is never stored here; it only carries the converted account number into
                ' KontoNummernErweitern.
                Buchung.KONTO = krUmleitungImport.KonverterKonto(kontoZeichen, _faktoren.KrWechselAktiv)

                ' The string is multiplied as a number, so with a multiplier of 10, "12345" is
                ' compared as 123450 against the debtor and creditor ranges; anything outside both
                ' counts as a general ledger account.
                If (kontoZeichen * _faktoren.Multiplikator_Personenkonten >= _faktoren.Neu_Skr_Von_Debitoren And kontoZeichen * _faktoren.Multiplikator_Personenkonten <= _faktoren.Neu_Skr_Bis_Debitoren) Then
                    KontoArt = "D"
                ElseIf (kontoZeichen * _faktoren.Multiplikator_Personenkonten >= _faktoren.Neu_Skr_Von_Kreditoren And kontoZeichen * _faktoren.Multiplikator_Personenkonten <= _faktoren.Neu_Skr_Bis_Kreditoren) Then
                    KontoArt = "K"
                Else
                    KontoArt = "S"
                End If

                If (KontoArt = "S") Then
                    Konto.KontoNummernErweitern(_faktoren.KrWechselAktiv, Buchung.KONTO, _faktoren.Multiplikator_Sachkonten)
                    Konto.KONTO = Konto.KONTO


                ElseIf KontoArt = "D" Or KontoArt = "K" Then
                    Personenkonto.KontoNummernErweitern(_faktoren.KrWechselAktiv, Buchung.KONTO, _faktoren.Multiplikator_Personenkonten)

                    Konto.KONTO = Personenkonto.KONTO
                End If
                Konto.BEZEICHNUNG = Sachkontenfelder(1)
                Konto.KURZBEZ = Sachkontenfelder(1)

                ' A converted number with one dot, such as "4400.01", is treated as a sub-account:
                ' the main account keeps "4400", the Unterkonto is built from "01" and the name,
                ' and the main account's names are cleared.
                Dim UKonto() As String = Split(Konto.KONTO, ".")

                If UKonto.Length = 2 Then
                    Konto.KONTO = UKonto(0)
                    Unterkonto.UnterkontoSachkontoErmitteln(_faktoren.Mandant_Nummer_Neu, _faktoren.Wj_Beginn, UKonto(1), Konto.BEZEICHNUNG, UKonto(0))
                    Konto.KURZBEZ = ""
                    Konto.BEZEICHNUNG = ""
                End If

                Saldo.SATZART = "B"
                Saldo.MANDANT = _faktoren.Mandant_Nummer_Neu
                Saldo.BUCHUNGSDATUMTAG = _faktoren.Wj_Ende
                Saldo.KONTO = Konto.KONTO
                ' After a sub-account split KURZBEZ is already empty, so the balance then carries
                ' no name.
                Saldo.BEZEICHNUNG = Konto.KURZBEZ
                ' The dot is swapped for a comma and the value is read with German rules, so
                ' the comma is the decimal separator independent of the system culture.
                ' "1234.56" becomes 1234.56. A value with thousands separators would not
                ' convert this way.
                Saldo.EbSoll = Convert.ToDouble(Replace(Sachkontenfelder(3), ".", ","), CultureSalden)
                Saldo.EbHaben = Convert.ToDouble(Replace(Sachkontenfelder(4), ".", ","), CultureSalden)
                ' Worked example: opening debit 100 and credit 30 give EbSaldo 70; yearly debit
                ' 500 and credit 200 give EndSaldo 300, so JahrBewegung is 230. The Jvkz fields
                ' are stored but take no part in these sums.
                Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2)
                Saldo.JvkzSoll = Convert.ToDouble(Replace(Sachkontenfelder(5), ".", ","), CultureSalden)
                Saldo.JvkZHaben = Convert.ToDouble(Replace(Sachkontenfelder(6), ".", ","), CultureSalden)
                Saldo.SaldoJahrSoll = Convert.ToDouble(Replace(Sachkontenfelder(7), ".", ","), CultureSalden)
                Saldo.SaldoJahrHaben = Convert.ToDouble(Replace(Sachkontenfelder(8), ".", ","), CultureSalden)
                Saldo.BuKr = "0"
                Saldo.EndSaldo = Math.Round(Saldo.SaldoJahrSoll - Saldo.SaldoJahrHaben, 2)
                Saldo.JahrBewegung = Math.Round(Saldo.EndSaldo - Saldo.EbSaldo, 2)

                ' Placement uses the final number without multiplier: below the debtor start it is
                ' a general ledger account. Above the ledger end and below the creditor start it
                ' is a debtor, and above the debtor end it is a creditor. Each Personenkonto
                ' copies number and names from Konto.
                If (CDbl(Konto.KONTO) < _faktoren.Neu_Skr_Von_Debitoren) Then
                    ListeStammSachkonten.Add(Konto)
                    ListeSaldenSachkonten.Add(Saldo)
                ElseIf (CDbl(Konto.KONTO) > _faktoren.Neu_Skr_Bis_Sachkonten And CDbl(Konto.KONTO) < _faktoren.Neu_Skr_Von_Kreditoren) Then
                    Personenkonto.SATZART = "K"
                    Personenkonto.MANDANT = _faktoren.Mandant_Nummer_Neu
                    Personenkonto.BUCHUNGSDATUMTAG = _faktoren.Wj_Beginn
                    Personenkonto.KONTO = Konto.KONTO
                    Personenkonto.KURZBEZ = Konto.KURZBEZ
                    Personenkonto.BEZEICHNUNG = Konto.BEZEICHNUNG
                    ListeStammDebitoren.Add(Personenkonto)
                    ListeSaldenDebitoren.Add(Saldo)
                ElseIf (CDbl(Konto.KONTO) > _faktoren.Neu_Skr_Bis_Debitoren) Then
                    Personenkonto.SATZART = "K"
                    Personenkonto.MANDANT = _faktoren.Mandant_Nummer_Neu
                    Personenkonto.BUCHUNGSDATUMTAG = _faktoren.Wj_Beginn
                    Personenkonto.KONTO = Konto.KONTO
                    Personenkonto.KURZBEZ = Konto.KURZBEZ
                    Personenkonto.BEZEICHNUNG = Konto.BEZEICHNUNG
                    ListeStammKreditoren.Add(Personenkonto)
                    ListeSaldenKreditoren.Add(Saldo)
                End If


                ' An Unterkonto is stored only when its SATZARTUKTO has become "UK"; on lines
                ' without a dot suffix it keeps its fresh state and is dropped.
                If (Unterkonto.SATZARTUKTO = "UK") Then
                    ListeStammUnterkonten.Add(Unterkonto)
                End If


            Catch ex As Exception
                ' OK continues with the next line. Cancel leaves the method at once, so the
                ' sorting below does not run and the lists stay in file order.
                Dim ErgebnisAbfrage As DialogResult
                ErgebnisAbfrage = MessageBox.Show("Fehler bei Konto: " & If(Sachkontenfelder IsNot Nothing, Sachkontenfelder(0), "") & Chr(13) & Chr(10) & ex.Message,
                                                  "Hinweis Kontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If (ErgebnisAbfrage = System.Windows.Forms.DialogResult.OK) Then
                ElseIf (ErgebnisAbfrage = System.Windows.Forms.DialogResult.Cancel) Then
                    Exit Sub
                End If

            End Try

        Next

        ' Convert.ToInt64 throws when a number still contains a dot or other non-digits. Only this
        ' sort is guarded; the list then stays unsorted, while a failure in the later sorts
        ' propagates to the caller.
        Try
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten
                                    Order By Convert.ToInt64(StammSachkonto.KONTO)
                                    Select StammSachkonto).ToList

        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

        ' All six lists are sorted numerically, so "900" comes before "1000", which a text sort
        ' would reverse.
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren
                               Order By Convert.ToInt64(StammDebitoren.KONTO)
                               Select StammDebitoren).ToList

        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren
                                Order By Convert.ToInt64(StammKreditoren.KONTO)
                                Select StammKreditoren).ToList

        ListeSaldenSachkonten = (From SaldoSachkonten In ListeSaldenSachkonten
                                 Order By Convert.ToInt64(SaldoSachkonten.KONTO)
                                 Select SaldoSachkonten).ToList

        ListeSaldenDebitoren = (From SaldoDebitoren In ListeSaldenDebitoren
                                Order By Convert.ToInt64(SaldoDebitoren.KONTO)
                                Select SaldoDebitoren).ToList

        ListeSaldenKreditoren = (From SaldoKreditoren In ListeSaldenKreditoren
                                 Order By Convert.ToInt64(SaldoKreditoren.KONTO)
                                 Select SaldoKreditoren).ToList


    End Sub

    ''' <summary>
    ''' Each data line becomes one Buchung. Field 0 is the account, 2 the date, 3 the document
    ''' number, 4 the text, 5 the counter account, 6 and 7 debit and credit, 8 to 10 free fields and
    ''' 12 the entry number.
    ''' </summary>
    Private Sub BuchungenEinlesen(ListeOriginalBuchungen As List(Of String))
        Dim Sreader As IO.StringReader
        Dim Reader As FileIO.TextFieldParser
        Dim Buchungsfelder() As String
        ' Amounts in these files use a dot as decimal separator, so they are parsed with en-US
        ' rules regardless of the system culture.
        Dim CultureMESONIC As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        Dim Buchung As Buchung = New Buchung()


        Dim Unterkonto As Unterkonto = New Unterkonto()

        ' Skips the header line; records are rebuilt each pass for the same by-reference reason as
        ' in KontenEinlesen.
        For Buchungssatz As Integer = 1 To ListeOriginalBuchungen.Count - 1

            If Buchung IsNot Nothing Then
                Buchung = Nothing
            End If
            Buchung = New Buchung()

            If Unterkonto IsNot Nothing Then
                Unterkonto = Nothing
            End If
            Unterkonto = New Unterkonto()

            ' Same two-step parse as for the balance list: quoted first, literal quotes on
            ' failure.
            Try
                Sreader = New IO.StringReader(ListeOriginalBuchungen.Item(Buchungssatz))
                Reader = New FileIO.TextFieldParser(Sreader)

                Reader.Delimiters = New String() {";"}
                Reader.TextFieldType = FileIO.FieldType.Delimited
                Reader.HasFieldsEnclosedInQuotes = True
                Buchungsfelder = Reader.ReadFields
                Reader.Dispose()
                Reader = Nothing
                Sreader.Dispose()
                Sreader = Nothing


            Catch ex As Exception
                Sreader = New IO.StringReader(ListeOriginalBuchungen.Item(Buchungssatz))
                Reader = New FileIO.TextFieldParser(Sreader)

                Reader.Delimiters = New String() {";"}
                Reader.TextFieldType = FileIO.FieldType.Delimited
                Reader.HasFieldsEnclosedInQuotes = False
                Buchungsfelder = Reader.ReadFields
                Reader.Dispose()
                Reader = Nothing
                Sreader.Dispose()
                Sreader = Nothing
            End Try

            Try
                Buchung.SATZART = "B"
                Buchung.MANDANT = _faktoren.Mandant_Nummer_Neu

                ' Dashes in the date become dots, and DateTime.Parse then reads the result with
                ' the current culture.
                Buchung.BUCHUNGSDATUMTAG = Replace(Buchungsfelder(2), "-", ".")

                Buchung.WjMonat = _faktoren.ErmittelnWirtschaftJahresMonat(_faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)
                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year

                Buchung.AltKonto = Buchungsfelder(0)

                'Falls ausgewählt wurde, Buchung zu löschen, dann die Konten rausfiltern
                If (_faktoren.SkipKonten_Buchungen = True) Then
                    Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                    ' Continue For inside the Try skips this line without adding it and without
                    ' any message.
                    If (Buchung.AltKonto = "0") Then
                        Continue For
                    End If
                End If

                Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, _faktoren.KrWechselAktiv)

                Dim UKonto() As String = Split(Buchung.KONTO, ".")

                ' A redirected number like "4400.01" is resolved through Unterkonto; the booking
                ' then takes both the sub-account number and the main account from it.
                If UKonto.Length = 2 Then
                    Unterkonto.UnterkontoBuchungErmitteln(UKonto(0), UKonto(1))
                    Buchung.UKONTO_KONTO = Unterkonto.UKTO_KONTONR
                    Buchung.KONTO = Unterkonto.KONTO
                End If

                Buchung.BELEGDATUM = Replace(Buchungsfelder(2), "-", ".")
                Buchung.BELEGNR = RTrim(Buchungsfelder(3))
                ' Embedded quotes are removed and the text is wrapped in one pair, so Ab"c becomes
                ' "Abc".
                Buchung.BUCHUNGSTEXT = Chr(34) & Replace(Buchungsfelder(4), Chr(34), "") & Chr(34)
                Buchung.AltGegenkonto = Buchungsfelder(5)
                Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto
                ' The raw text is stored first so the error message below can show it when
                ' conversion fails; on success it is replaced by the parsed value, e.g. "1234.5"
                ' becomes 1234.5.
                Buchung.BetragSoll = Buchungsfelder(6)
                Try
                    Buchung.BetragSoll = Convert.ToString(Convert.ToDouble(Buchungsfelder(6), CultureMESONIC) * 1)
                Catch ex As Exception
                    MessageBox.Show("Fehler Betrag Soll" + CStr(Buchung.BetragSoll), "Kristischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End Try

                Buchung.BetragHaben = Buchungsfelder(7)

                Try
                    Buchung.BetragHaben = Convert.ToString(Convert.ToDouble(Buchungsfelder(7), CultureMESONIC) * 1)
                Catch ex As Exception
                    MessageBox.Show("Fehler Betrag Haben" + CStr(Buchung.BetragHaben), "Kristischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End Try

                ' Debit minus credit, rounded to two places: debit 0 and credit 40.25 give -40.25.
                Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2)

                Buchung.BU_FREIESFELD2 = Buchungsfelder(8)
                Buchung.BU_FREIESFELD3 = Buchungsfelder(9)
                Buchung.BU_FREIESFELD4 = Buchungsfelder(10)

                Buchung.Buchungssatznummer = Buchungsfelder(12)

                ' The account type is derived from the original number, before any redirect, using
                ' the same range settings as the balance import.
                Buchung.KontoTyp(Buchung.AltKonto, _faktoren.Multiplikator_Personenkonten,
                                 _faktoren.Neu_Skr_Von_Debitoren, _faktoren.Neu_Skr_Bis_Debitoren, _faktoren.Neu_Skr_Von_Kreditoren,
                                 _faktoren.Neu_Skr_Bis_Kreditoren, _faktoren.KrWechselAktiv, _faktoren.Multiplikator_Sachkonten)

                Buchung.KontenblattGegenkonto(Buchung.AltGegenkonto, Buchung.BETRAG, _faktoren)

                ' Only bookings whose fiscal month lies within PeriodeVon to PeriodeBis, both
                ' inclusive, are kept; with a range of 1 to 3, month 4 is read but dropped.
                If (Convert.ToInt32(Buchung.WjMonat) * 1 >= _faktoren.PeriodeVon And Convert.ToInt32(Buchung.WjMonat) * 1 <= _faktoren.PeriodeBis) Then
                    ListeBuchung.Add(Buchung)
                End If
            Catch ex As Exception
                ' OK goes on with the next line; Cancel ends only this file, and OrdnerAuslesen
                ' still reads the remaining files.
                Dim ErgebnisAbfrage As DialogResult
                ErgebnisAbfrage = MessageBox.Show("Fehler bei Konto: " & If(Buchungsfelder IsNot Nothing, Buchungsfelder(0), "") & Chr(13) & Chr(10) & ex.Message,
                                                  "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If (ErgebnisAbfrage = System.Windows.Forms.DialogResult.OK) Then
                ElseIf (ErgebnisAbfrage = System.Windows.Forms.DialogResult.Cancel) Then
                    Exit For
                End If
            End Try
        Next
    End Sub


    ''' <summary>
    ''' The exporter is chosen by ZalvoVo. Besides the collected lists it receives a new
    ''' Kontenrahmen and empty lists for the asset and client data, which this import does not
    ''' produce.
    ''' </summary>
    Public Sub DateienErstellen()
        Dim AusgabeDateien As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(_faktoren.ZalvoVo)

        AusgabeDateien.DoExport(_faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))


    End Sub

End Class
