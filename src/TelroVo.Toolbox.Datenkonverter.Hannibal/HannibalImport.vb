' Reads CSV exports from a folder tree into account master, subaccount and booking lists, then
' hands all lists to an export writer. FaktorenImportieren must run first, because every later
' step reads the import path, switches, number ranges and multipliers from the stored Faktoren.
' OrdnerAuslesen clears the lists and sends each CSV file, by letters in its name, to
' PersonenEinlesen, SachkontenEinlesen or BuchungenEinlesen. Those readers parse one line at a
' time with a TextFieldParser, map account numbers through krUmleitungImport and append new
' objects to the shared public lists. DateienErstellen runs last and passes the filled lists to
' the IAusgabe chosen by faktoren.ZalvoVo.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports Microsoft.VisualBasic.FileIO


''' <summary>
''' The list fields hold the result of the last OrdnerAuslesen run and are read by DateienErstellen,
''' so one instance serves one read-then-export cycle.
''' </summary>
Public Class HannibalImport
    ''' <summary>
    ''' Account numbers from every file type go through KonverterKonto on this object, together with
    ''' faktoren.KrWechselAktiv, before any further processing.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only in BuchungenEinlesen, and only when faktoren.SkipKonten_Buchungen is set.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Holds a default Faktoren until FaktorenImportieren replaces it, so the import path and all
    ''' ranges come from that default if the call is skipped.
    ''' </summary>
    Dim faktoren As New Faktoren
    ''' <summary>
    ''' Filled by PersonenEinlesen, which splits person accounts between this list and
    ''' ListeStammKreditoren by comparing KONTO with faktoren.Neu_Skr_Von_Kreditoren.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto)
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    Public ListeBuchung As New List(Of Buchung)
    ''' <summary>
    ''' This class only clears the three Salden lists; they reach the export holding whatever other
    ''' code has put into them.
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    ''' <summary>
    ''' Private and only ever cleared here, so DateienErstellen always passes an empty open-items
    ''' list.
    ''' </summary>
    Private ListeOffenePosten As New List(Of OffenerPosten)

    ''' <summary>
    ''' Only the first element is used, and an empty list throws an ArgumentOutOfRangeException
    ''' because nothing checks the count.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))
        faktoren = ListeFaktoren(0)
    End Sub

    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)

        Dim ListeDateien As List(Of String) = New List(Of String)
        Dim ListeSachkonten As List(Of String) = New List(Of String)
        Dim ListePersonen As List(Of String) = New List(Of String)
        Dim ListeBuchungen As List(Of String) = New List(Of String)

        Dim fi As IO.FileInfo

        ' Clearing first keeps a second run from appending to the previous result; within one run,
        ' several matching files still append to the same lists.
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        ' SearchAllSubDirectories makes CSV files in nested folders count the same as files
        ' directly in Path_Import.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(
                         faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")

            fi = New FileInfo(foundFile)
            ' filter Dateien werden über Kürzel unterschieden wie Konten ins Programm importiert werden
            Select Case True
                ' Select Case True runs only the first true case, so the test order k, p, b
                ' decides the reader: e.g. "konten.csv" goes to Sachkonten, "personen.csv" to
                ' Personen, "buchungen.csv" to Buchungen, and any name with a "k" never reaches
                ' the later cases.
                Case fi.Name.ToLower.Contains("k")

                    ' The empty Then branch skips files whose names contain these letter groups;
                    ' because Case "k" has already matched, such a file is not tried as a person
                    ' or booking file either.
                    If fi.Name.ToLower.Contains("ks") Or fi.Name.ToLower.Contains("usk") Or fi.Name.ToLower.Contains("pks") Then
                    ElseIf faktoren.Chk_Sachkonten = True Then
                        statusBar.SetTsLabel1("Sachkonten")
                        ' DoEvents lets the status label repaint, because the whole import runs
                        ' synchronously on the UI thread.
                        Application.DoEvents()
                        Dim Dateipfad As String = fi.ToString
                        Try
                            ' Sachkonten and Buchungen files are decoded with Encoding.Default,
                            ' while person files are read as UTF8, so a file saved in the wrong
                            ' encoding shows garbled umlauts rather than an error.
                            ListeSachkonten = File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                            'sachkonten lesen
                            SachkontenEinlesen(ListeSachkonten)
                        Catch ex As Exception
                            ' The same "file in use" text is shown for any exception that escapes
                            ' the reader, such as a failing fallback parse, not only for a locked
                            ' file.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case fi.Name.ToLower.Contains("p")
                    If fi.Name.ToLower.Contains("pks") Then
                    ElseIf faktoren.Chk_Debitoren = True Or faktoren.Chk_Kreditoren = True Then
                        statusBar.SetTsLabel1("Personen")
                        Application.DoEvents()
                        Dim Dateipfad As String = fi.ToString

                        Try
                            ListePersonen = File.ReadAllLines(Dateipfad, System.Text.Encoding.UTF8).ToList()
                            'personneneinlesen
                            PersonenEinlesen(ListePersonen)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Personen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case fi.Name.ToLower.Contains("b")
                    ' Without Chk_Buchungen the booking file is skipped, but it still counts as
                    ' matched, so no other case handles it.
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen")
                        Application.DoEvents()
                        Dim Dateipfad As String = fi.ToString

                        Try
                            ListeBuchungen = File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                            'buchungeneinlesen
                            BuchungenEinlesen(ListeBuchungen)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If


            End Select
        Next
    End Sub

    ''' <summary>
    ''' Turns each data line of a person file into a Personenkonto, sorts it into debtors or
    ''' creditors and finally orders both lists numerically by KONTO.
    ''' </summary>
    Private Sub PersonenEinlesen(ListePersonen As List(Of String))

        Dim StringPersonen As StringReader
        Dim CSVPersonen As TextFieldParser
        Dim CSVInputPersonen As String()
        Dim KuertzelText As String

        Dim StammPerson As New Personenkonto

        ' Starting at index 1 skips the header line; a file holding only a header adds nothing.
        For i As Integer = 1 To ListePersonen.Count - 1
            KuertzelText = ""
            If StammPerson IsNot Nothing Then StammPerson = Nothing
            ' A fresh object for every line is needed because the lists store references, so
            ' reusing one instance would make every entry show the last line.
            StammPerson = New Personenkonto

            Try
                StringPersonen = New StringReader(ListePersonen(i))
                ' The first attempt honours quoted fields, so a semicolon inside quotes stays
                ' within one field.
                CSVPersonen = New TextFieldParser(StringPersonen) With {.Delimiters = New String() {";"}, .TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = True}
                CSVInputPersonen = CSVPersonen.ReadFields()

                CSVPersonen.Dispose()
                CSVPersonen = Nothing
                StringPersonen.Dispose()
                StringPersonen = Nothing

            Catch ex As Exception
                ' If the quote-aware parse throws, the line is parsed again with quotes treated as
                ' plain text; if this second parse also throws, the exception leaves the method
                ' and OrdnerAuslesen shows its file message.
                StringPersonen = New StringReader(ListePersonen(i))
                CSVPersonen = New TextFieldParser(StringPersonen) With {.Delimiters = New String() {";"}, .TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = False} 'beginnt mit "
                CSVInputPersonen = CSVPersonen.ReadFields()

                CSVPersonen.Dispose()
                CSVPersonen = Nothing
                StringPersonen.Dispose()
                StringPersonen = Nothing
            End Try

            Try

                StammPerson.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                StammPerson.SATZART = "K"
                StammPerson.MANDANT = faktoren.Mandant_Nummer_Neu
                ' Quotes are stripped because the fallback parse leaves them in the field.
                KuertzelText = Replace(CSVInputPersonen(0), """", "")
                StammPerson.KONTO = krUmleitungImport.KonverterKonto(KuertzelText, faktoren.KrWechselAktiv)

                ' Debtors and creditors are compared and sorted below on the KONTO value left
                ' after this call, not on the raw CSV value.
                StammPerson.KontoNummernErweitern(faktoren.KrWechselAktiv, StammPerson.KONTO, faktoren.Multiplikator_Personenkonten)
                ' The short name joins fields 1 and 2 with a space, e.g. "Muster" and "GmbH"
                ' become "Muster GmbH"; a line with fewer than five fields fails on these indexes
                ' and shows the error dialog.
                StammPerson.KURZBEZ = CSVInputPersonen(1) & " " & CSVInputPersonen(2)
                StammPerson.BEZEICHNUNG = CSVInputPersonen(1)
                StammPerson.BEZEICHNUNG2 = CSVInputPersonen(2)
                StammPerson.PLZ = CSVInputPersonen(3)
                StammPerson.ORT = CSVInputPersonen(4)

                ' Personengruppierung ohne KrWechselAktiv
                If StammPerson.KONTO < faktoren.Neu_Skr_Von_Kreditoren Then
                    ' With Neu_Skr_Von_Kreditoren at 70000, for example, KONTO 69999 goes to the
                    ' debtors and 70000 to the creditors.
                    ListeStammDebitoren.Add(StammPerson)
                ElseIf StammPerson.KONTO >= faktoren.Neu_Skr_Von_Kreditoren Then
                    ListeStammKreditoren.Add(StammPerson)
                End If

            Catch ex As Exception
                ' OK moves on to the next line; Cancel leaves at once, so the sorting after the
                ' loop is skipped and both lists stay in file order.
                Dim action As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(CSVInputPersonen IsNot Nothing AndAlso CSVInputPersonen.Length > 0, CSVInputPersonen(0), "") & vbCrLf & ex.Message, "Hinweis Personenkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If action = DialogResult.OK Then
                ElseIf action = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

            'Beginn Sortierung
        Next

        ' Convert.ToInt64 throws on a non-numeric KONTO, and nothing here catches that, so the
        ' exception reaches the Catch in OrdnerAuslesen.
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO)).ToList

        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO)).ToList

    End Sub

    ''' <summary>
    ''' Turns each data line of a ledger account file into a Sachkonto and, for dotted account
    ''' numbers, also an Unterkonto; at the end it sorts the ledger accounts numerically.
    ''' </summary>
    Private Sub SachkontenEinlesen(ListeSachkonten As List(Of String))
        Dim StringSachkonten As StringReader
        Dim CSVSachkonten As TextFieldParser
        Dim CSVInputSachkonten As String()
        Dim SachKuerzel As String
        Dim KontoAkt As String()

        Dim SachkontoStamm As New Sachkonto
        Dim UnterkontoZwischenspeicher As New Unterkonto

        For i As Integer = 1 To ListeSachkonten.Count - 1
            SachKuerzel = ""
            If SachkontoStamm IsNot Nothing Then SachkontoStamm = Nothing
            SachkontoStamm = New Sachkonto

            If UnterkontoZwischenspeicher IsNot Nothing Then UnterkontoZwischenspeicher = Nothing
            ' Fresh objects for every line keep subaccount data from one line out of the next.
            UnterkontoZwischenspeicher = New Unterkonto

            Try
                StringSachkonten = New StringReader(ListeSachkonten(i))
                CSVSachkonten = New TextFieldParser(StringSachkonten) With {.Delimiters = New String() {";"}, .TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = True}
                CSVInputSachkonten = CSVSachkonten.ReadFields()

                CSVSachkonten.Dispose()
                CSVSachkonten = Nothing
                StringSachkonten.Dispose()
                StringSachkonten = Nothing

            Catch ex As Exception
                StringSachkonten = New StringReader(ListeSachkonten(i))
                CSVSachkonten = New TextFieldParser(StringSachkonten) With {.Delimiters = New String() {";"}, .TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = False}
                CSVInputSachkonten = CSVSachkonten.ReadFields()

                CSVSachkonten.Dispose()
                CSVSachkonten = Nothing
                StringSachkonten.Dispose()
                StringSachkonten = Nothing
            End Try
            Try
                SachkontoStamm.SATZART = "K"
                SachkontoStamm.MANDANT = faktoren.Mandant_Nummer_Neu
                SachkontoStamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                ' Stripping quotes matters when the quote-free fallback parse was used.
                SachKuerzel = Replace(CSVInputSachkonten(0), """", "")

                SachkontoStamm.KONTO = krUmleitungImport.KonverterKonto(SachKuerzel, faktoren.KrWechselAktiv)
                SachkontoStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, SachkontoStamm.KONTO, faktoren.Multiplikator_Sachkonten)
                SachkontoStamm.KURZBEZ = CSVInputSachkonten(1)
                SachkontoStamm.BEZEICHNUNG = CSVInputSachkonten(1)

                ' A KONTO with exactly one dot is split into account and subaccount; e.g. "1200.5"
                ' leaves KONTO "1200" and passes "5" and the description to the Unterkonto.
                KontoAkt = Split(SachkontoStamm.KONTO, ".", , CompareMethod.Binary)
                If KontoAkt.Length = 2 Then
                    SachkontoStamm.KONTO = KontoAkt(0)
                    UnterkontoZwischenspeicher.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, KontoAkt(1), SachkontoStamm.BEZEICHNUNG, KontoAkt(0))
                    ' The description now belongs to the subaccount, so the parent ledger account
                    ' keeps empty names.
                    SachkontoStamm.KURZBEZ = ""
                    SachkontoStamm.BEZEICHNUNG = ""
                End If

                Dim altKtoArt As String = CSVInputSachkonten(2)
                Dim altBilPosition As String = CSVInputSachkonten(3)

                ' The account type comes from field 4, so every line needs at least five fields or
                ' it lands in the error dialog.
                SachkontoStamm.KONTENART = CSVInputSachkonten(4)

                ' The ledger account is added even when the line described a subaccount, so the
                ' parent number appears once for each of its subaccounts.
                ListeStammSachkonten.Add(SachkontoStamm)
                ' The subaccount is kept only when UnterkontoSachkontoErmitteln has marked it as
                ' "UK"; untouched, freshly created objects are dropped.
                If UnterkontoZwischenspeicher.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(UnterkontoZwischenspeicher)
                End If

            Catch ex As Exception
                Dim action As DialogResult = MessageBox.Show("Fehler bei Konto: " & If(CSVInputSachkonten IsNot Nothing AndAlso CSVInputSachkonten.Length > 0, CSVInputSachkonten(0), "") & vbCrLf & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If action = DialogResult.OK Then
                ElseIf action = DialogResult.Cancel Then
                    ' Cancel returns before the sort, leaving the ledger accounts in file order.
                    Exit Sub
                End If
            End Try
        Next

        Try
            ' A KONTO that still holds dots, e.g. "1200.5.1" (Split yields three parts, so it was
            ' not split), makes Convert.ToInt64 throw; the message is shown and the list keeps its
            ' unsorted order.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten Order By Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Converts each line of a booking file into a Buchung with sign-adjusted amount, mapped
    ''' account and counter account, then keeps only bookings whose fiscal month lies in the
    ''' configured period.
    ''' </summary>
    Private Sub BuchungenEinlesen(ListeOriginalBuchungen As List(Of String))
        Dim StringOriginalBuchungen As StringReader
        Dim CSVOriginalBuchungen As TextFieldParser
        Dim CSVInputOriginalBuchungen As String()
        Dim RespectKonto As String
        Dim KontoAkt As String()

        Dim SollHaben As String
        Dim Buchung As New Buchung
        Dim UnterkontoZwischenspeicher As New Unterkonto

        ' Index 0 is the header line; header lines repeated later are caught by the "ID" test
        ' below.
        For i As Integer = 1 To ListeOriginalBuchungen.Count - 1

            If Buchung IsNot Nothing Then Buchung = Nothing
            ' New objects for every line, because ListeBuchung stores references and the
            ' Unterkonto must not carry values from the previous line.
            Buchung = New Buchung

            If UnterkontoZwischenspeicher IsNot Nothing Then UnterkontoZwischenspeicher = Nothing
            UnterkontoZwischenspeicher = New Unterkonto

            Try
                StringOriginalBuchungen = New StringReader(ListeOriginalBuchungen(i))
                CSVOriginalBuchungen = New TextFieldParser(StringOriginalBuchungen) With {.Delimiters = New String() {";"}, .TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = True}
                CSVInputOriginalBuchungen = CSVOriginalBuchungen.ReadFields()

                CSVOriginalBuchungen.Dispose()
                CSVOriginalBuchungen = Nothing
                StringOriginalBuchungen.Dispose()
                StringOriginalBuchungen = Nothing

            Catch ex As Exception
                StringOriginalBuchungen = New StringReader(ListeOriginalBuchungen(i))
                CSVOriginalBuchungen = New TextFieldParser(StringOriginalBuchungen) With {.Delimiters = New String() {";"}, .TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = False}
                CSVInputOriginalBuchungen = CSVOriginalBuchungen.ReadFields()

                CSVOriginalBuchungen.Dispose()
                CSVOriginalBuchungen = Nothing
                StringOriginalBuchungen.Dispose()
                StringOriginalBuchungen = Nothing
            End Try

            Try
                ' Field 0 doubles as the sign column, so a repeated header whose field 0 is "ID"
                ' is skipped here before it is read as a sign.
                If CSVInputOriginalBuchungen(0) = "ID" Then
                    GoTo nextRecord
                End If

                Buchung.SATZART = "B"
                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu

                ' This value selects the branch: a non-empty field 0 marks a single booking, an
                ' empty one marks a line read from the opening-balance columns.
                Buchung.BetragVorzeichen = CSVInputOriginalBuchungen(0)

                ' Lines whose field 0 contains "Saldo" are total rows and are skipped.
                If CSVInputOriginalBuchungen(0).Contains("Saldo") Then
                    GoTo nextRecord
                Else

                    'auf Vorzeichen prüfen

                    If Not Buchung.BetragVorzeichen = "" Then
                        'nur Einzelbuchunge
                        'Betrag ermitteln
                        Buchung.BetragVorzeichen = CSVInputOriginalBuchungen(0)
                        ' A single booking without an amount in field 1 or an account in field 4
                        ' is dropped silently, without a dialog.
                        If CSVInputOriginalBuchungen(1) = "" Then
                            GoTo nextRecord
                        ElseIf CSVInputOriginalBuchungen(4) = "" Then
                            GoTo nextRecord
                        Else
                            Buchung.BETRAG = CSVInputOriginalBuchungen(1)
                            'Vorzeichen Hingucken und umwandeln
                            If Buchung.BetragVorzeichen = "H" Then
                                ' Credit ("H") amounts become negative and go to BetragHaben, e.g.
                                ' "H" with 250 gives BETRAG -250; any other sign keeps the amount
                                ' positive in BetragSoll.
                                Buchung.BETRAG = Buchung.BETRAG * -1
                                Buchung.BetragHaben = Buchung.BETRAG
                            Else
                                Buchung.BETRAG = Buchung.BETRAG
                                Buchung.BetragSoll = Buchung.BETRAG
                            End If
                            Buchung.BELEGDATUM = CSVInputOriginalBuchungen(3)
                            Buchung.BUCHUNGSDATUMTAG = CSVInputOriginalBuchungen(3)
                            ' The fiscal-year month is later checked against PeriodeVon and
                            ' PeriodeBis and decides whether the booking is kept.
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)


                            'Datum von Buchung in Monat aufteilen - Kalenderjahr 
                            Buchung.KaldenderJahrMonat = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                            ' Date.Parse uses the current culture, so the date format in field 3
                            ' must match the machine settings or the line goes to the error
                            ' dialog.
                            Buchung.KaldenderJahrJahr = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                            'prüfen ob es sich um Sach- Per oder SOLL- Konto handelt
                            Buchung.AltKonto = CSVInputOriginalBuchungen(4)
                            ' The converted number goes into KONTO, while the type test below uses
                            ' the unconverted AltKonto.
                            Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)


                            ' Type test: e.g. with multiplier 10 and a debtor range of 100000 to
                            ' 699999, AltKonto 10005 gives 100050 and counts as debtor "D";
                            ' numbers outside both person ranges count as ledger "S".
                            If Buchung.AltKonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And Buchung.AltKonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                                RespectKonto = "D"
                            ElseIf Buchung.AltKonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And Buchung.AltKonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                                RespectKonto = "K"
                            Else
                                RespectKonto = "S"
                            End If

                            ' Person and ledger accounts are expanded with their own multiplier,
                            ' matching what the master-data readers did for the same account type.
                            Select Case RespectKonto
                                Case "D", "K"
                                    Buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Personenkonten)
                                Case "S"
                                    Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Sachkonten)
                                Case Else
                                    Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Sachkonten)
                            End Select

                            KontoAkt = Split(Buchung.KONTO, ".", , CompareMethod.Binary)

                            If KontoAkt.Length = 2 Then
                                ' For a dotted KONTO the Unterkonto object supplies both the
                                ' subaccount number and the parent account that replaces KONTO.
                                UnterkontoZwischenspeicher.UnterkontoBuchungErmitteln(KontoAkt(0), KontoAkt(1))
                                Buchung.UKONTO_KONTO = UnterkontoZwischenspeicher.UKTO_KONTONR
                                Buchung.KONTO = UnterkontoZwischenspeicher.KONTO
                            End If

                            ' Every single booking gets the same counter account from
                            ' faktoren.Alt_Skr_Sv_Sach, since the line itself has no counter
                            ' account.
                            Buchung.AltGegenkonto = faktoren.Alt_Skr_Sv_Sach
                            Buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(Buchung.AltGegenkonto, faktoren.KrWechselAktiv)

                            If Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                                RespectKonto = "D"
                            ElseIf Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                                RespectKonto = "K"
                            Else
                                RespectKonto = "S"
                            End If

                            Select Case RespectKonto
                                Case "D", "K"
                                    Buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, Buchung.GEGENKONTO, faktoren.Multiplikator_Personenkonten)
                                Case "S"
                                    Buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, Buchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)
                                Case Else
                                    Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)
                            End Select
                            ' Fields 11 and 14 are read in both branches, so a shorter line fails
                            ' here and shows the dialog with its booking number.
                            Buchung.KOST1 = CSVInputOriginalBuchungen(11)

                            ' Inner quotes are removed and the text is wrapped in one pair of
                            ' quotes, e.g. ab"c becomes "abc".
                            Buchung.BUCHUNGSTEXT = """" & Replace(CSVInputOriginalBuchungen(14), """", "") & """"

                        End If

                    Else  'Zeile mit Anfangssaldo
                        'Betrag ermitteln
                        Buchung.BetragVorzeichen = CSVInputOriginalBuchungen(8)
                        ' In this branch the sign comes from field 8 and the amount from field 9,
                        ' and there is no empty-field check as in the single-booking branch.
                        Buchung.BETRAG = CSVInputOriginalBuchungen(9)
                        'Vorzeichen Hingucken und umwandeln
                        If Buchung.BetragVorzeichen = "H" Then
                            Buchung.BETRAG = Buchung.BETRAG * -1
                            Buchung.BetragHaben = Buchung.BETRAG
                        Else
                            Buchung.BETRAG = Buchung.BETRAG
                            Buchung.BetragSoll = Buchung.BETRAG
                        End If
                        Buchung.BELEGDATUM = CSVInputOriginalBuchungen(3)
                        Buchung.BUCHUNGSDATUMTAG = CSVInputOriginalBuchungen(3)
                        Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG)

                        'Datum von Buchung in Monat aufteilen - Kalenderjahr 
                        Buchung.KaldenderJahrMonat = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                        Buchung.KaldenderJahrJahr = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Year
                        'prüfen ob es sich um Sach- Per oder SOLL- Konto handelt
                        Buchung.AltKonto = CSVInputOriginalBuchungen(4)
                        Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)


                        If Buchung.AltKonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And Buchung.AltKonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                            RespectKonto = "D"
                        ElseIf Buchung.AltKonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And Buchung.AltKonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                            RespectKonto = "K"
                        Else
                            RespectKonto = "S"
                        End If

                        Select Case RespectKonto
                            Case "D", "K"
                                Buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Personenkonten)
                            Case "S"
                                Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Sachkonten)
                            Case Else
                                Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Sachkonten)
                        End Select

                        KontoAkt = Split(Buchung.KONTO, ".", , CompareMethod.Binary)

                        If KontoAkt.Length = 2 Then
                            UnterkontoZwischenspeicher.UnterkontoBuchungErmitteln(KontoAkt(0), KontoAkt(1))
                            Buchung.UKONTO_KONTO = UnterkontoZwischenspeicher.UKTO_KONTONR
                            Buchung.KONTO = UnterkontoZwischenspeicher.KONTO
                        End If

                        ' Unlike single bookings, this branch takes the counter account from field
                        ' 6 of the line.
                        Buchung.AltGegenkonto = CSVInputOriginalBuchungen(6)
                        Buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(Buchung.AltGegenkonto, faktoren.KrWechselAktiv)

                        If Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                            RespectKonto = "D"
                        ElseIf Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And Buchung.AltGegenkonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                            RespectKonto = "K"
                        Else
                            RespectKonto = "S"
                        End If

                        Select Case RespectKonto
                            Case "D", "K"
                                Buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, Buchung.GEGENKONTO, faktoren.Multiplikator_Personenkonten)
                            Case "S"
                                Buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, Buchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)
                            Case Else
                                Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)
                        End Select
                        Buchung.KOST1 = CSVInputOriginalBuchungen(11)
                        Buchung.BUCHUNGSTEXT = """" & Replace(CSVInputOriginalBuchungen(14), """", "") & """"

                    End If

                End If

                ' These fields are read for every kept line, so each booking line needs at least
                ' 25 fields.
                Buchung.Buchungssatznummer = CSVInputOriginalBuchungen(2)
                Buchung.BELEGNR = CSVInputOriginalBuchungen(10)
                Buchung.BU_FREIESFELD2 = CSVInputOriginalBuchungen(12)
                Buchung.BU_FREIESFELD3 = CSVInputOriginalBuchungen(13)

                'steuerschlüssel
                Buchung.BU_FREIESFELD1 = CSVInputOriginalBuchungen(18)

                'USTID
                Buchung.BUCH_USTID = CSVInputOriginalBuchungen(20)
                'leistungsdatum
                Buchung.LEISTUNGSDATUM = CSVInputOriginalBuchungen(24)

                'check Kontengruppieren
                If faktoren.SkipKonten_Buchungen = True Then
                    ' SkipKontoCheck overwrites AltKonto on the booking itself, so the value
                    ' stored there after this line is the returned one, not the one from the CSV.
                    Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)

                    ' A returned "0" drops the booking.
                    If Buchung.AltKonto = "0" Then GoTo nextRecord
                End If


                'Check Periode
                Select Case True
                    ' The period test is inclusive at both ends, e.g. PeriodeVon 1 and PeriodeBis
                    ' 3 keep fiscal months 1, 2 and 3.
                    Case Convert.ToInt32(Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchung.WjMonat) * 1 <= faktoren.PeriodeBis
                        ListeBuchung.Add(Buchung)
                    Case Else
                        GoTo nextRecord
                End Select
' Every GoTo nextRecord lands here at the end of the Try block, so the loop carries on with the
' next line without adding the booking.
nextRecord:
            Catch ex As Exception
                ' The booking number is taken from field 2 only when the line has more than two
                ' fields; OK continues with the next line, Cancel stops reading this file but
                ' keeps the bookings already added.
                Dim action As DialogResult = MessageBox.Show("Fehler bei lfd. Buchungsnummer: " & If(CSVInputOriginalBuchungen IsNot Nothing AndAlso CSVInputOriginalBuchungen.Length > 2, CSVInputOriginalBuchungen(2), "") & vbCrLf & ex.Message,
                    "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If action = DialogResult.OK Then
                ElseIf action = DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next

    End Sub

#Region "ERSTELLUNG IMPORTDATEIEN"

    ''' <summary>
    ''' Needs OrdnerAuslesen to have run first, because it exports the lists exactly as they stand.
    ''' </summary>
    Public Sub DateienErstellen()

        ' The export implementation is chosen from faktoren.ZalvoVo through Factory.GetAusgabe.
        Dim AusgabeExtra As IAusgabe = Factory.GetAusgabe(faktoren.ZalvoVo)

        ' Asset, inventory, investment and client master data are passed as new empty lists
        ' together with a new Kontenrahmen, so the export receives nothing for them from this
        ' import.
        AusgabeExtra.DoExport(faktoren, New Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of Wirtschaftsgut), New List(Of Inventarentwicklung), New List(Of InventarBewegung), New List(Of Investitionsabzugsbetrag), New List(Of InvestitionsabzugsbetragInvZuordnung), New List(Of InvAhkAbzInv), New List(Of Mandantenstamm))

    End Sub

#End Region

End Class
