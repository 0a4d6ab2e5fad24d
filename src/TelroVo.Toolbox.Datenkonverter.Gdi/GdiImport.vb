' Reads a folder tree of semicolon-separated CSV exports and turns their rows into account master
' data, postings, balance lists and open items, which it keeps in the instance's lists for a later
' export. FaktorenImportieren has to run first, because every reader takes the import path,
' client, fiscal-year dates, account ranges and multipliers from faktoren. OrdnerAuslesen then
' clears all lists and table rows and scans every *.csv file twice. The first pass handles the
' master-data file names, and the second pass handles the posting, balance and open-item names;
' each recognised file name goes to one reader method. The readers parse one line at a time, map
' fixed column positions and append to the shared lists. When a row fails, an OK/Cancel dialog
' appears: OK skips that row, and Cancel drops the rest of that file. DateienErstellen finally
' passes faktoren and the lists on to Ausgabe.DateienErstellen.
Imports System.Text
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.IO

''' <summary>
''' Every reader writes into the fields below, so one instance holds the result of the latest
''' OrdnerAuslesen run until the next run clears it. The calls have to come in the order
''' FaktorenImportieren, OrdnerAuslesen, DateienErstellen.
''' </summary>
Public Class GdiImport

    ''' <summary>
    ''' Its DtlKrUmleitung table and its KonverterKonto method are the only account remapping used
    ''' here. Each reader and the three Konverter functions send their account numbers through this
    ''' instance, so the table must be filled before OrdnerAuslesen runs.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' This is consulted only when faktoren.SkipGrundBuchungen is 1. A return value of "0" from
    ''' SkipKontoCheck makes both posting readers drop the line.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport

    ''' <summary>
    ''' Klasse Faktoren
    ''' </summary>
    Private faktoren As New Faktoren


    ''' <summary>
    ''' Datentabelle Buchungen
    ''' </summary>
    Private DtlBuchungen As New DataTable
    ''' <summary>
    ''' The three side tables share the 26-column schema of DtlBuchungen. BuchungenEinlesen creates
    ''' the columns on first use. OrdnerAuslesen only clears the rows, so the columns stay in place
    ''' for later runs.
    ''' </summary>
    Private DtlBuchungenSteuer1 As New DataTable
    Private DtlBuchungenSteuer2 As New DataTable
    Private DtlBuchungenSkonto As New DataTable


    ''' <summary>
    ''' Listen
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto)
    ''' <summary>
    ''' These public lists are emptied at the start of OrdnerAuslesen and refilled by the readers.
    ''' The Stamm and Salden lists that get sorted are replaced by new sorted List instances, so a
    ''' caller holding a reference taken before the run may see the old list.
    ''' </summary>
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    Public ListeBuchung As New List(Of Buchung)
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    Public ListeAddOpDebitoren As New List(Of OffenerPosten)
    Public ListeAddOpKreditoren As New List(Of OffenerPosten)
    Public ListeAddOpSachkonten As New List(Of OffenerPosten)
    ''' <summary>
    ''' Unlike the three ListeAddOp lists, this one receives every open item with a nonzero BETRAG,
    ''' including items whose account lies outside all three ranges. It is the only open-item list
    ''' that DateienErstellen passes on.
    ''' </summary>
    Private ListeOffenePosten As New List(Of OffenerPosten)


    ''' <summary>
    ''' Faktoren übernehmen
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        ' Only the first element is used. An empty list throws ArgumentOutOfRangeException, and in
        ' that case faktoren keeps the New Faktoren created when the field was initialized.
        Me.faktoren = ListeFaktoren.Item(0)
    End Sub


    ''' <summary>
    ''' Ordnerauslesen
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)

        Dim Subdir As FileInfo

        Dim sListeOriginalSachkonten As New List(Of String)
        Dim sListeOriginalDebitoren As New List(Of String)
        Dim sListeOriginalKreditoren As New List(Of String)
        Dim sListeOriginalBuchungenGDPdU As New List(Of String)
        Dim sListeOriginalOffenePosten As New List(Of String)
        Dim sListeOriginalSaldenSach As New List(Of String)

        ' Pfad zu den Dateien
        Dim PathImport As String = faktoren.PathImport

        ' Ausdünnen
        ListeStammDebitoren.Clear()
        ' Every run starts from empty lists, so nothing carries over from an earlier import.
        ' ListeSaldenDebitoren and ListeSaldenKreditoren are cleared here, but no reader in this
        ' class adds to them.
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeAddOpDebitoren.Clear()
        ListeAddOpKreditoren.Clear()
        ListeAddOpSachkonten.Clear()
        ListeOffenePosten.Clear()

        ' Only the rows are removed. The columns stay, so the Contains("Typ") checks in
        ' BuchungenEinlesen skip creating the schema on every run after the first.
        DtlBuchungen.Rows.Clear()
        DtlBuchungenSteuer1.Rows.Clear()
        DtlBuchungenSteuer2.Rows.Clear()
        DtlBuchungenSkonto.Rows.Clear()


        ' The first pass covers master data only: chart of accounts, customers and suppliers. For
        ' Each evaluates GetFiles once, so reassigning PathImport inside the loop does not change
        ' which files are visited. File names are compared in lower case, so "Kunden.CSV" also
        ' matches. When the same name appears in several subfolders, each copy is read and
        ' appended to the same list.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(PathImport, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")

            Subdir = New FileInfo(foundFile)

            ' Select Case True runs the first Case whose condition is True. Every file name
            ' matches at most one case, and files with any other name are ignored.
            Select Case True


                ' Both konto.csv and sachkonten.csv feed SachkontenEinlesen. If both exist, their
                ' rows are appended to the same lists, and the list is sorted again after each
                ' file.
                Case Subdir.Name.ToLower() = "konto.csv"
                    If faktoren.ChkSachkonten = True Then


                        statusBar.SetTsLabel1("Sachkonten")
                        ' DoEvents lets the status label repaint before the file is read and
                        ' parsed synchronously on the UI thread.
                        System.Windows.Forms.Application.DoEvents()

                        ' PathImport is reused here to hold the full path of the current file. The
                        ' file enumeration was fixed when the loop started.
                        PathImport = Subdir.ToString

                        ' The Try covers both the read and the reader call. Any exception that
                        ' escapes SachkontenEinlesen therefore shows the same file-in-use message,
                        ' and the scan continues with the next file.
                        Try
                            sListeOriginalSachkonten = IO.File.ReadAllLines(PathImport, Encoding.Default).ToList
                            SachkontenEinlesen(sListeOriginalSachkonten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If

                Case Subdir.Name.ToLower() = "sachkonten.csv"
                    If faktoren.ChkSachkonten = True Then


                        statusBar.SetTsLabel1("Sachkonten")
                        System.Windows.Forms.Application.DoEvents()

                        PathImport = Subdir.ToString

                        Try
                            sListeOriginalSachkonten = IO.File.ReadAllLines(PathImport, Encoding.Default).ToList
                            SachkontenEinlesen(sListeOriginalSachkonten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If

                ' Failures in the sort at the end of DebitorenEinlesen, or a second parse failure
                ' on one line, leave that method and arrive at this catch. They show the
                ' file-in-use message.
                Case Subdir.Name.ToLower() = "kunden.csv"
                    If faktoren.ChkDebitoren = True Then


                        statusBar.SetTsLabel1("Debitoren")
                        System.Windows.Forms.Application.DoEvents()

                        PathImport = Subdir.ToString

                        Try
                            sListeOriginalDebitoren = IO.File.ReadAllLines(PathImport, Encoding.Default).ToList
                            DebitorenEinlesen(sListeOriginalDebitoren)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If
                ' The names liefer.csv and lieferanten.csv are handled the same way, and both feed
                ' KreditorenEinlesen.
                Case Subdir.Name.ToLower() = "liefer.csv"
                    If faktoren.ChkKreditoren = True Then


                        statusBar.SetTsLabel1("Kreditoren")
                        System.Windows.Forms.Application.DoEvents()

                        PathImport = Subdir.ToString

                        Try
                            sListeOriginalKreditoren = IO.File.ReadAllLines(PathImport, Encoding.Default).ToList
                            KreditorenEinlesen(sListeOriginalKreditoren)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If

                Case Subdir.Name.ToLower() = "lieferanten.csv"
                    If faktoren.ChkKreditoren = True Then


                        statusBar.SetTsLabel1("Kreditoren")
                        System.Windows.Forms.Application.DoEvents()

                        PathImport = Subdir.ToString

                        Try
                            sListeOriginalKreditoren = IO.File.ReadAllLines(PathImport, Encoding.Default).ToList
                            KreditorenEinlesen(sListeOriginalKreditoren)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If

            End Select

        Next

        ' The second pass runs only after all master-data files are done. It rescans
        ' faktoren.PathImport from the start and picks out the posting, balance and open-item
        ' files.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")

            Subdir = New FileInfo(foundFile)

            Select Case True


                ' This call has no Try around it. BuchungenEinlesen opens the file outside its
                ' per-line Try, so a failure to open the file leaves OrdnerAuslesen with the
                ' exception and no dialog.
                Case Subdir.Name.ToLower.Equals("buchungen.csv")
                    If faktoren.ChkBuchungen = True Then


                        statusBar.SetTsLabel1("Buchungen")
                        System.Windows.Forms.Application.DoEvents()

                        Dim PathImportBuchungen As String
                        PathImportBuchungen = Subdir.ToString

                        BuchungenEinlesen(PathImportBuchungen)
                    End If

                ' This name has its own reader, BuchungGDPdU. The whole file is loaded first and
                ' then parsed line by line, like the master-data files.
                Case Subdir.Name.ToLower.Equals("buchung.csv") 'GDPdU
                    If faktoren.ChkBuchungen = True Then


                        statusBar.SetTsLabel1("Buchungen")
                        System.Windows.Forms.Application.DoEvents()

                        Dim PathImportBuchungenGDPdU As String
                        PathImportBuchungenGDPdU = Subdir.ToString
                        Try
                            sListeOriginalBuchungenGDPdU = IO.File.ReadAllLines(PathImportBuchungenGDPdU, Encoding.Default).ToList
                            BuchungGDPdU(sListeOriginalBuchungenGDPdU)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If

                ' The file name must match this full lower-cased name exactly, including the inner
                ' dots.
                Case Subdir.Name.ToLower = "fi_saldenliste.sachkonten.periode.csv"
                    If faktoren.ChkSaldenlisten = True Then


                        statusBar.SetTsLabel1("Salden")
                        System.Windows.Forms.Application.DoEvents()

                        Dim PathImportSaldenSach As String
                        PathImportSaldenSach = Subdir.ToString
                        Try
                            sListeOriginalSaldenSach = IO.File.ReadAllLines(PathImportSaldenSach, Encoding.Default).ToList
                            SaldenlisteEinlesen(sListeOriginalSaldenSach)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If

                ' Open items are read only when ChkOpListen is set. Because this check sits in the
                ' second pass, open items are read after the master data.
                Case Subdir.Name.ToLower = "gdifibuop.csv"
                    If faktoren.ChkOpListen = True Then

                        statusBar.SetTsLabel1("Op")
                        System.Windows.Forms.Application.DoEvents()


                        Dim PathOriginaldateiOp As String = Subdir.ToString
                        Try
                            sListeOriginalOffenePosten = IO.File.ReadAllLines(PathOriginaldateiOp, Encoding.Default).ToList
                            OpEinlesen(sListeOriginalOffenePosten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Op-Liste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End Try
                    End If


            End Select

        Next
    End Sub

    ''' <summary>
    ''' Debitoren
    ''' </summary>
    Private Sub DebitorenEinlesen(ByVal ListeOriginalDebitoren As List(Of String))

        Dim sReader As StringReader
        Dim sParser As FileIO.TextFieldParser

        Dim StammDebitoren As New Personenkonto
        For i As Integer = 1 To ListeOriginalDebitoren.Count - 1
            If Not StammDebitoren Is Nothing Then StammDebitoren = Nothing
            StammDebitoren = New Personenkonto

            Dim myFields As String()
            ' Each line is parsed on its own with quote handling. When that throws, for example on
            ' an unbalanced quote, the line is parsed again splitting only on ";" with any quotes
            ' left in the fields. The Replace(Chr(34)) calls below strip those quotes. A failure
            ' in the second parse is not caught in this method.
            Try
                sReader = New StringReader(ListeOriginalDebitoren(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = True
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            Catch ex As Exception
                sReader = New StringReader(ListeOriginalDebitoren(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = False
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            End Try

            Try
                StammDebitoren.SATZART = "K"
                StammDebitoren.MANDANT = faktoren.MandantNeu
                ' Only leading spaces are removed here, while the supplier and account readers
                ' trim both ends. KONTO then comes from KonverterKonto and KontoNummernErweitern.
                StammDebitoren.AltKonto = Replace(myFields(0), Chr(34), "")
                StammDebitoren.AltKonto = LTrim(StammDebitoren.AltKonto)
                StammDebitoren.KONTO = krUmleitungImport.KonverterKonto(StammDebitoren.AltKonto, faktoren.KrWechselAktiv)
                ' The extra parentheses pass each argument as an expression, so even ByRef
                ' parameters cannot write back into faktoren or KONTO through this call.
                StammDebitoren.KontoNummernErweitern((faktoren.KrWechselAktiv), (StammDebitoren.KONTO), (faktoren.MultiplikatorPersonenkonten))
                StammDebitoren.KONTO = StammDebitoren.KONTO
                StammDebitoren.BUCHUNGSDATUMTAG = faktoren.WjBeginn
                ' More than 80 fields selects the wide layout with fixed positions; anything else
                ' is read as the short layout. For example, a row with 85 fields takes the wide
                ' path, and a row with 9 fields takes the short one.
                If myFields.Length > 80 Then
                    StammDebitoren.KURZBEZ = myFields(2)
                    StammDebitoren.BEZEICHNUNG = myFields(3)
                    StammDebitoren.BEZEICHNUNG2 = myFields(4)
                    StammDebitoren.BEZEICHNUNG3 = myFields(5)
                    StammDebitoren.STRASSE = myFields(7)
                    StammDebitoren.LAND = Replace(myFields(8), (" "), "")
                    StammDebitoren.PLZ = Replace(myFields(9), (" "), "")
                    StammDebitoren.ORT = myFields(10)
                    StammDebitoren.PLZPOSTFACH = myFields(11)
                    StammDebitoren.POSTFACH = Replace(myFields(12), (" "), "")
                    StammDebitoren.TELEFAX = myFields(13)
                    StammDebitoren.TELEFON1 = myFields(14)
                    StammDebitoren.EMAIL = myFields(15)
                    StammDebitoren.MOBIL = myFields(16)
                    StammDebitoren.WEBADRESSE = myFields(17)
                    StammDebitoren.USTID = Replace(myFields(18), (" "), "")
                    StammDebitoren.STEUERNUMMER = Replace(myFields(19), (" "), "")
                    StammDebitoren.BANKNAME1 = myFields(22)
                    StammDebitoren.BLZ1 = myFields(23)
                    StammDebitoren.BANKKONTO1 = myFields(24)
                    ' Replace removes every "0" character, not just leading ones. For example, "0"
                    ' becomes "" and "105" becomes "15".
                    StammDebitoren.SPRACHSCHLUESSEL = Replace(myFields(26), "0", "")
                    StammDebitoren.BRANCHE = Replace(myFields(28), "0", "")
                    StammDebitoren.KREDITLIMIT = myFields(29)
                    StammDebitoren.SWIFT1 = myFields(64)
                    ' The IBAN is read only when index 88 exists, which needs at least 89 fields.
                    ' A wide row with 85 fields gets no IBAN.
                    If myFields.Count > 88 Then StammDebitoren.IBAN1 = myFields(88)

                Else
                    ' In the short layout, field 1 fills both KURZBEZ and BEZEICHNUNG, and quotes
                    ' are stripped from every field. At least 8 fields are needed; otherwise
                    ' indexing throws and the row goes to the dialog.
                    StammDebitoren.KURZBEZ = Replace(myFields(1), Chr(34), "")
                    StammDebitoren.BEZEICHNUNG = Replace(myFields(1), Chr(34), "")
                    StammDebitoren.BEZEICHNUNG2 = Replace(myFields(2), Chr(34), "")
                    StammDebitoren.STRASSE = Replace(myFields(3), Chr(34), "")
                    StammDebitoren.LAND = Replace(myFields(4), Chr(34), "")
                    StammDebitoren.PLZ = Replace(myFields(5), Chr(34), "")
                    StammDebitoren.ORT = Replace(myFields(6), Chr(34), "")
                    StammDebitoren.USTID = Replace(myFields(7), Chr(34), "")
                End If

                ListeStammDebitoren.Add(StammDebitoren)
            Catch ex As Exception
                ' The If keeps building the message from failing when no field array was produced.
                ' OK goes on with the next row. Cancel leaves the method at once, so the sort
                ' below is skipped and the list keeps its read order.
                Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(myFields IsNot Nothing, myFields(0), "") & vbNewLine & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                Select Case dlg
                    Case Windows.Forms.DialogResult.OK

                    Case Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select

            End Try
        Next i

        ' The sort is numeric, so "10002" comes before "100010", the reverse of plain string
        ' order. A KONTO that Convert.ToInt64 cannot parse throws here, and that exception is not
        ' caught in this method.
        ListeStammDebitoren = ListeStammDebitoren.OrderBy(Function(Debitor As Personenkonto) Convert.ToInt64(Debitor.KONTO)).ToList

    End Sub


    ''' <summary>
    ''' Kreditoren
    ''' </summary>
    Private Sub KreditorenEinlesen(ByVal ListeOriginalKreditoren As List(Of String))

        ' Works the same way as DebitorenEinlesen but fills ListeStammKreditoren, and its wide
        ' layout is shifted by one column.
        Dim sReader As StringReader
        Dim sParser As FileIO.TextFieldParser

        Dim StammKreditoren As New Personenkonto
        For i As Integer = 1 To ListeOriginalKreditoren.Count - 1
            If Not StammKreditoren Is Nothing Then StammKreditoren = Nothing
            StammKreditoren = New Personenkonto

            Dim myFields As String()
            Try
                sReader = New StringReader(ListeOriginalKreditoren(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = True
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            Catch ex As Exception
                sReader = New StringReader(ListeOriginalKreditoren(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = False
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            End Try

            Try
                StammKreditoren.SATZART = "K"
                StammKreditoren.MANDANT = faktoren.MandantNeu
                StammKreditoren.AltKonto = Replace(myFields(0), Chr(34), "")
                ' Both ends are trimmed here, whereas DebitorenEinlesen removes only leading
                ' blanks.
                StammKreditoren.AltKonto = Trim(StammKreditoren.AltKonto)
                StammKreditoren.KONTO = krUmleitungImport.KonverterKonto(StammKreditoren.AltKonto, faktoren.KrWechselAktiv)
                StammKreditoren.KontoNummernErweitern((faktoren.KrWechselAktiv), (StammKreditoren.KONTO), (faktoren.MultiplikatorPersonenkonten))
                StammKreditoren.BUCHUNGSDATUMTAG = faktoren.WjBeginn

                StammKreditoren.KONTO = StammKreditoren.KONTO

                ' Compared with the customer layout, BRANCHE sits in field 2 and the address block
                ' starts one field later. Fields 43 and 46 add KUNDENNUMMER and WID_KONTO, and
                ' SPRACHSCHLUESSEL is always set to "".
                If myFields.Length > 80 Then
                    StammKreditoren.BRANCHE = Replace(myFields(2), "0", "")
                    StammKreditoren.KURZBEZ = myFields(3)
                    StammKreditoren.BEZEICHNUNG = myFields(4)
                    StammKreditoren.BEZEICHNUNG2 = myFields(5)
                    StammKreditoren.BEZEICHNUNG3 = myFields(6)
                    StammKreditoren.STRASSE = myFields(8)
                    StammKreditoren.LAND = Replace(myFields(9), (" "), "")
                    StammKreditoren.PLZ = Replace(myFields(10), (" "), "")
                    StammKreditoren.ORT = myFields(11)
                    StammKreditoren.PLZPOSTFACH = myFields(12)
                    StammKreditoren.POSTFACH = Replace(myFields(13), (" "), "")
                    StammKreditoren.TELEFAX = myFields(14)
                    StammKreditoren.TELEFON1 = myFields(15)
                    StammKreditoren.EMAIL = myFields(16)
                    StammKreditoren.MOBIL = myFields(17)
                    StammKreditoren.WEBADRESSE = myFields(18)
                    StammKreditoren.USTID = Replace(myFields(19), (" "), "")
                    StammKreditoren.STEUERNUMMER = Replace(myFields(20), (" "), "")
                    StammKreditoren.BANKNAME1 = myFields(23)
                    StammKreditoren.BLZ1 = myFields(24)
                    StammKreditoren.BANKKONTO1 = myFields(25)
                    StammKreditoren.SPRACHSCHLUESSEL = ""
                    StammKreditoren.KREDITLIMIT = myFields(28)
                    StammKreditoren.KUNDENNUMMER = myFields(43)
                    ' As with BRANCHE, every "0" character is removed. For example, "1050" becomes
                    ' "15".
                    StammKreditoren.WID_KONTO = Replace(myFields(46), "0", "")
                    StammKreditoren.SWIFT1 = myFields(59)
                    ' The IBAN needs at least 94 fields.
                    If myFields.Count > 93 Then StammKreditoren.IBAN1 = myFields(93)
                Else
                    StammKreditoren.KURZBEZ = Replace(myFields(1), Chr(34), "")
                    StammKreditoren.BEZEICHNUNG = Replace(myFields(1), Chr(34), "")
                    StammKreditoren.BEZEICHNUNG2 = Replace(myFields(2), Chr(34), "")
                    StammKreditoren.STRASSE = Replace(myFields(3), Chr(34), "")
                    StammKreditoren.LAND = Replace(myFields(4), Chr(34), "")
                    StammKreditoren.PLZ = Replace(myFields(5), Chr(34), "")
                    StammKreditoren.ORT = Replace(myFields(6), Chr(34), "")
                    StammKreditoren.USTID = Replace(myFields(7), Chr(34), "")
                End If

                ListeStammKreditoren.Add(StammKreditoren)
            Catch ex As Exception
                Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(myFields IsNot Nothing, myFields(0), "") & vbNewLine & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)


                Select Case dlg
                    Case Windows.Forms.DialogResult.OK

                    Case Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try

        Next i

        ' This is the same numeric sort as for customers, and it also has no catch of its own.
        ListeStammKreditoren = ListeStammKreditoren.OrderBy(Function(Kreditor As Personenkonto) Convert.ToInt64(Kreditor.KONTO)).ToList

    End Sub
    ''' <summary>
    ''' Sachkontenstammdaten
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeOriginalSachkonten As List(Of String))

        ' Splits account rows into ordinary accounts in ListeStammSachkonten and sub-accounts in
        ' ListeStammUnterkonten. An account text with exactly one comma is treated as main account
        ' plus sub-account.
        Dim sReader As StringReader
        Dim sParser As FileIO.TextFieldParser

        Dim StammSachkonten As New Sachkonto
        Dim StammUnterkonten As New Unterkonto
        Dim ukTrennZeichen() As String

        For i As Integer = 1 To ListeOriginalSachkonten.Count - 1
            If Not StammSachkonten Is Nothing Then StammSachkonten = Nothing
            StammSachkonten = New Sachkonto
            If Not StammUnterkonten Is Nothing Then StammUnterkonten = Nothing
            StammUnterkonten = New Unterkonto

            Dim myFields As String()
            Try
                sReader = New StringReader(ListeOriginalSachkonten.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = True
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            Catch ex As Exception
                sReader = New StringReader(ListeOriginalSachkonten.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = False
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            End Try

            Try
                StammSachkonten.SATZART = "K"
                StammSachkonten.MANDANT = faktoren.MandantNeu
                StammSachkonten.BUCHUNGSDATUMTAG = faktoren.WjBeginn
                ' More than 60 fields selects the wide layout: account in field 1 and name in
                ' field 3. Otherwise the account is in field 0 and the name in field 1.
                If myFields.Length > 60 Then
                    StammSachkonten.AltKonto = Replace(myFields(1), Chr(34), "")
                    StammSachkonten.AltKonto = Trim(StammSachkonten.AltKonto)
                    StammSachkonten.KONTO = krUmleitungImport.KonverterKonto(StammSachkonten.AltKonto, faktoren.KrWechselAktiv)
                    StammSachkonten.KontoNummernErweitern((faktoren.KrWechselAktiv), (StammSachkonten.KONTO), (faktoren.MultiplikatorSachkonten))
                    StammSachkonten.KURZBEZ = myFields(3)
                    StammSachkonten.BEZEICHNUNG = myFields(3)
                    ' Take "4400,1" as an example. It splits into "4400" and "1". KONTO becomes
                    ' the raw "4400", which replaces whatever the conversion calls above left in
                    ' it. Text with no comma or with two commas is kept as an ordinary account.
                    ukTrennZeichen = Strings.Split(myFields(1), ",")
                    If ukTrennZeichen.Length = 2 Then
                        StammSachkonten.KONTO = ukTrennZeichen(0)
                        ' StammSachkonten.BEZEICHNUNG is passed before the next two lines clear
                        ' it. Swapping the order would give the sub-account an empty name.
                        StammUnterkonten.UnterkontoSachkontoErmitteln((faktoren.MandantNeu), (faktoren.WjBeginn), (ukTrennZeichen(1)), (StammSachkonten.BEZEICHNUNG), (ukTrennZeichen(0)))
                        StammSachkonten.KURZBEZ = ""
                        StammSachkonten.BEZEICHNUNG = ""
                    End If
                Else
                    ' In the short layout, the sub-account's name is taken from field 3 (see the
                    ' call below), while the main account's name is taken from field 1.
                    StammSachkonten.AltKonto = Replace(myFields(0), Chr(34), "")
                    StammSachkonten.AltKonto = Trim(StammSachkonten.AltKonto)
                    StammSachkonten.KONTO = krUmleitungImport.KonverterKonto(StammSachkonten.AltKonto, faktoren.KrWechselAktiv)
                    StammSachkonten.KontoNummernErweitern((faktoren.KrWechselAktiv), (StammSachkonten.KONTO), (faktoren.MultiplikatorSachkonten))
                    StammSachkonten.KURZBEZ = Replace(myFields(1), Chr(34), "")
                    StammSachkonten.BEZEICHNUNG = Replace(myFields(1), Chr(34), "")
                    ukTrennZeichen = Strings.Split(myFields(0), ",")
                    If ukTrennZeichen.Length = 2 Then
                        StammSachkonten.KONTO = ukTrennZeichen(0)
                        StammSachkonten.KURZBEZ = ""
                        StammSachkonten.BEZEICHNUNG = ""
                        StammUnterkonten.UnterkontoSachkontoErmitteln((faktoren.MandantNeu), (faktoren.WjBeginn), (ukTrennZeichen(1)), (myFields(3)), (ukTrennZeichen(0)))
                    End If
                End If

                ' A row whose name ends up empty is never added, whether it was a sub-account row
                ' (names cleared above) or an ordinary account with an empty name field.
                If StammSachkonten.KURZBEZ <> "" Then
                    ListeStammSachkonten.Add(StammSachkonten)
                End If
                ' The sub-account object is added only if UnterkontoSachkontoErmitteln set
                ' SATZARTUKTO to "UK". Rows that are not sub-accounts leave their fresh Unterkonto
                ' out.
                If StammUnterkonten.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(StammUnterkonten)
                End If
            Catch ex As Exception
                ' In the wide layout the account number is in field 1. The length check keeps the
                ' message from failing on rows with fewer than two fields.
                Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(myFields IsNot Nothing AndAlso myFields.Length > 1, myFields(1), "") & vbNewLine & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)


                Select Case dlg
                    Case Windows.Forms.DialogResult.OK

                    Case Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try
        Next i
        Try
            ' When a KONTO is not a whole number, the sort throws. The information message is
            ' shown and ListeStammSachkonten keeps its read order.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkonto As Sachkonto) Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try


    End Sub

    ''' <summary>
    ''' Buchungen
    ''' </summary>
    Private Sub BuchungenEinlesen(ByVal PathImportBuchungen As String)


        ' Reads the semicolon file directly with one TextFieldParser. For each numeric line it
        ' adds one main row to DtlBuchungen and, when the amounts are nonzero, extra rows to the
        ' two tax tables and the skonto table. Lines within the period go to ListeBuchung.
        Dim BuKonto() As String
        Dim StammUnterkonten As New Unterkonto
        Dim Buchungen As New Buchung
        Dim StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2 As Double
        Dim PosNr As String = ""
        Dim Kzvme As String = ""
        Dim AltUKKontoUK As String = ""
        Dim AddisonUKKonto As String = ""
        Dim BuMengeneinheit As String = ""
        Dim BuBetrag As String = ""
        Dim Skonto As String = ""
        Dim Steuerschluessel As String = ""
        Dim StBetrag As Double
        Dim JournalNr As String = ""
        Dim BelArt As String = ""

        ' All four tables get the same 26 columns in the same order. Every Rows.Add below passes
        ' its values by position, so any column added or moved here has to be matched in all eight
        ' Rows.Add calls.
        If Not DtlBuchungen.Columns.Contains("Typ") Then

            With DtlBuchungen
                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("BuchungsdatumTag", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Uk", Type.GetType("System.String"))
                .Columns.Add("AddisonKonto", Type.GetType("System.String"))
                .Columns.Add("Ukto", Type.GetType("System.String"))
                .Columns.Add("BelArt", Type.GetType("System.String"))
                .Columns.Add("BelegNr1", Type.GetType("System.String"))
                .Columns.Add("BelDat", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
                .Columns.Add("BETRAG", GetType(Double))
                .Columns.Add("Kost1", Type.GetType("System.String"))
                .Columns.Add("GgktoGDI", Type.GetType("System.String"))
                .Columns.Add("SkontoGDI", GetType(Double))
                .Columns.Add("SSL", Type.GetType("System.String"))
                .Columns.Add("StBetrag", GetType(Double))
                .Columns.Add("KZVME", Type.GetType("System.String"))
                .Columns.Add("StBetrag1", GetType(Double))
                .Columns.Add("StBetrag2", GetType(Double))
                .Columns.Add("StKonto1", GetType(Double))
                .Columns.Add("StKonto2", GetType(Double))
                .Columns.Add("SktoKonto", GetType(Double))
                .Columns.Add("JournalNr", Type.GetType("System.String"))
                .Columns.Add("PosNr", Type.GetType("System.String"))
                .Columns.Add("VerrechKto", Type.GetType("System.String"))
            End With
        End If
        If Not DtlBuchungenSteuer1.Columns.Contains("Typ") Then

            With DtlBuchungenSteuer1

                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("BuchungsdatumTag", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Uk", Type.GetType("System.String"))
                .Columns.Add("AddisonKonto", Type.GetType("System.String"))
                .Columns.Add("Ukto", Type.GetType("System.String"))
                .Columns.Add("BelArt", Type.GetType("System.String"))
                .Columns.Add("BelegNr1", Type.GetType("System.String"))
                .Columns.Add("BelDat", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
                .Columns.Add("BETRAG", GetType(Double))
                .Columns.Add("Kost1", Type.GetType("System.String"))
                .Columns.Add("GgktoGDI", Type.GetType("System.String"))
                .Columns.Add("SkontoGDI", GetType(Double))
                .Columns.Add("SSL", Type.GetType("System.String"))
                .Columns.Add("StBetrag", GetType(Double))
                .Columns.Add("KZVME", Type.GetType("System.String"))
                .Columns.Add("StBetrag1", GetType(Double))
                .Columns.Add("StBetrag2", GetType(Double))
                .Columns.Add("StKonto1", GetType(Double))
                .Columns.Add("StKonto2", GetType(Double))
                .Columns.Add("SktoKonto", GetType(Double))
                .Columns.Add("JournalNr", Type.GetType("System.String"))
                .Columns.Add("PosNr", Type.GetType("System.String"))
                .Columns.Add("VerrechKto", Type.GetType("System.String"))
            End With

        End If

        If Not DtlBuchungenSteuer2.Columns.Contains("Typ") Then

            With DtlBuchungenSteuer2

                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("BuchungsdatumTag", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Uk", Type.GetType("System.String"))
                .Columns.Add("AddisonKonto", Type.GetType("System.String"))
                .Columns.Add("Ukto", Type.GetType("System.String"))
                .Columns.Add("BelArt", Type.GetType("System.String"))
                .Columns.Add("BelegNr1", Type.GetType("System.String"))
                .Columns.Add("BelDat", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
                .Columns.Add("BETRAG", GetType(Double))
                .Columns.Add("Kost1", Type.GetType("System.String"))
                .Columns.Add("GgktoGDI", Type.GetType("System.String"))
                .Columns.Add("SkontoGDI", GetType(Double))
                .Columns.Add("SSL", Type.GetType("System.String"))
                .Columns.Add("StBetrag", GetType(Double))
                .Columns.Add("KZVME", Type.GetType("System.String"))
                .Columns.Add("StBetrag1", GetType(Double))
                .Columns.Add("StBetrag2", GetType(Double))
                .Columns.Add("StKonto1", GetType(Double))
                .Columns.Add("StKonto2", GetType(Double))
                .Columns.Add("SktoKonto", GetType(Double))
                .Columns.Add("JournalNr", Type.GetType("System.String"))
                .Columns.Add("PosNr", Type.GetType("System.String"))
                .Columns.Add("VerrechKto", Type.GetType("System.String"))
            End With
        End If

        If Not DtlBuchungenSkonto.Columns.Contains("Typ") Then


            With DtlBuchungenSkonto
                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("BuchungsdatumTag", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Uk", Type.GetType("System.String"))
                .Columns.Add("AddisonKonto", Type.GetType("System.String"))
                .Columns.Add("Ukto", Type.GetType("System.String"))
                .Columns.Add("BelArt", Type.GetType("System.String"))
                .Columns.Add("BelegNr1", Type.GetType("System.String"))
                .Columns.Add("BelDat", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
                .Columns.Add("BETRAG", GetType(Double))
                .Columns.Add("Kost1", Type.GetType("System.String"))
                .Columns.Add("GgktoGDI", Type.GetType("System.String"))
                .Columns.Add("SkontoGDI", GetType(Double))
                .Columns.Add("SSL", Type.GetType("System.String"))
                .Columns.Add("StBetrag", GetType(Double))
                .Columns.Add("KZVME", Type.GetType("System.String"))
                .Columns.Add("StBetrag1", GetType(Double))
                .Columns.Add("StBetrag2", GetType(Double))
                .Columns.Add("StKonto1", GetType(Double))
                .Columns.Add("StKonto2", GetType(Double))
                .Columns.Add("SktoKonto", GetType(Double))
                .Columns.Add("JournalNr", Type.GetType("System.String"))
                .Columns.Add("PosNr", Type.GetType("System.String"))
                .Columns.Add("VerrechKto", Type.GetType("System.String"))
            End With

        End If


        ' The file is opened outside any Try, so a failure to open it propagates to the caller.
        ' Unlike the other readers, there is no header skip by index; the IsNumeric check below
        ' does that job.
        Using FileBuchungen As New Microsoft.VisualBasic.FileIO.TextFieldParser(PathImportBuchungen, System.Text.Encoding.Default)
            With FileBuchungen
                .TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                .Delimiters = New String() {";"}
                .CommentTokens = New String() {""}
                .HasFieldsEnclosedInQuotes = True
            End With
            ' The Buchung and Unterkonto objects are created fresh for every line. The
            ' ListeBuchung entries therefore never share an instance.
            Do While Not FileBuchungen.EndOfData
                Dim BuKontoSplit() As String
                Dim Konto As String = ""
                If Not Buchungen Is Nothing Then Buchungen = Nothing
                Buchungen = New Buchung
                If Not StammUnterkonten Is Nothing Then StammUnterkonten = Nothing
                StammUnterkonten = New Unterkonto
                BelArt = Nothing
                BuKonto = Nothing
                Dim AddisonKonto As Double
                Try
                    BuKonto = FileBuchungen.ReadFields
                    ' Lines whose first field is not numeric, such as a header, are skipped
                    ' without any message. IsNumeric follows the current culture, so with a comma
                    ' as decimal separator "4400,1" passes as numeric.
                    If IsNumeric(BuKonto(0)) = True Then
                        ' Satzart,Kontonummer
                        Buchungen.SATZART = "B"
                        Buchungen.MANDANT = faktoren.MandantNeu
                        Konto = Replace(BuKonto(0), Chr(34), "")
                        ' With exactly one comma, for example "4400,1", UnterkontoBuchungErmitteln
                        ' gets "4400" and "1", and its KONTO and UKTO_KONTONR are copied into the
                        ' posting. The next statement then converts that KONTO instead of the raw
                        ' text.
                        BuKontoSplit = Split(BuKonto(0), ",")

                        If BuKontoSplit.Length = 2 Then
                            StammUnterkonten.UnterkontoBuchungErmitteln((BuKontoSplit(0)), (BuKontoSplit(1)))

                            Buchungen.UKONTO_KONTO = StammUnterkonten.UKTO_KONTONR
                            Buchungen.KONTO = StammUnterkonten.KONTO

                        End If
                        'FiBu KontoNummerModifizieren:
                        Buchungen.KONTO = krUmleitungImport.KonverterKonto(If(BuKontoSplit.Length = 2, CStr(Buchungen.KONTO), Konto), faktoren.KrWechselAktiv)


                        ' The raw Konto text is multiplied by the person-account multiplier and
                        ' tested against the customer range, then the supplier range; anything
                        ' else counts as "S". For example, with multiplier 10 and a customer range
                        ' of 100000 to 699999, the account "10005" gives 100050 and counts as "D".
                        If (Konto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And Konto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren) Then
                            BelArt = "D"
                        ElseIf (Konto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And Konto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren) Then
                            BelArt = "K"
                        Else
                            BelArt = "S"
                        End If


                        ' Person and general accounts are extended with different multipliers,
                        ' chosen by the class that was just worked out.
                        Select Case BelArt
                            Case "D", "K"
                                Buchungen.KontoNummernErweiternKontoPersKto((faktoren.KrWechselAktiv), (Buchungen.KONTO), (faktoren.MultiplikatorPersonenkonten))
                            Case "S"
                                Buchungen.KontoNummernErweiternKontoSachKto((faktoren.KrWechselAktiv), (Buchungen.KONTO), (faktoren.MultiplikatorSachkonten))
                            Case Else
                                Buchungen.KontoNummernErweiternKontoSachKto((faktoren.KrWechselAktiv), (Buchungen.KONTO), (faktoren.MultiplikatorSachkonten))
                        End Select
                        ' Beleganreden
                        BuMengeneinheit = Replace(BuKonto(1), Chr(34), "")
                        Buchungen.BELEGNR = Replace(BuKonto(2), Chr(34), "")
                        Buchungen.BELEGDATUM = Replace(BuKonto(3), Chr(34), "")
                        ' Quotes are stripped and then the text is wrapped in a single pair of
                        ' quotes. The export therefore gets a quoted text even if the input field
                        ' was unquoted.
                        Buchungen.BUCHUNGSTEXT = Chr(34) & Replace(BuKonto(4), Chr(34), "") & Chr(34)
                        Dim BuchungsArt As String = Replace(BuKonto(5), (Chr(34)), "")
                        BuBetrag = Replace(BuKonto(6), (Chr(34)), "")
                        ' Field 5 sets the sign. For example, "H" with 250 stores -250, and any
                        ' other value keeps +250.
                        If BuchungsArt = "H" Then
                            Buchungen.BETRAG = BuBetrag * -1
                        Else
                            Buchungen.BETRAG = BuBetrag
                        End If


                        Buchungen.KOST1 = Replace(BuKonto(7), (Chr(34)), "")

                        ' With Option Strict off, comparing a string to Nothing is also True for
                        ' "", so both empty and non-numeric counter-account fields fall back to
                        ' NeuSkrDiffSachkonten.
                        If BuKonto(8) = Nothing Then
                            AddisonKonto = faktoren.NeuSkrDiffSachkonten
                        ElseIf Not IsNumeric(BuKonto(8)) Then
                            AddisonKonto = faktoren.NeuSkrDiffSachkonten
                        Else
                            AddisonKonto = Replace(BuKonto(8), (Chr(34)), "")
                        End If

                        Skonto = Replace(BuKonto(9), (Chr(34)), "")


                        Steuerschluessel = Replace(BuKonto(10), (Chr(34)), "")
                        StBetrag = Replace(BuKonto(11), (Chr(34)), "")
                        Kzvme = Replace(BuKonto(12), (Chr(34)), "")
                        ' These numeric fields are converted implicitly using the current culture.
                        ' A field that cannot be converted throws, and the whole line goes to the
                        ' dialog.
                        StkontoSatzBeitrag1 = Replace(BuKonto(13), (Chr(34)), "")
                        StkontoSatzBeitrag2 = Replace(BuKonto(14), (Chr(34)), "")

                        ' The three side accounts go through the KrWechselAktiv lookup before
                        ' scaling. The main row below stores these unscaled values, because the
                        ' scaling happens only later in the tax and skonto blocks.
                        Stkonto1 = Replace(BuKonto(15), (Chr(34)), "")
                        Stkonto1 = KonverterGdiSteuer1Konto(Stkonto1)

                        StkontoVerrechKto1 = Replace(BuKonto(16), (Chr(34)), "")
                        StkontoVerrechKto1 = KonverterGdiSteuer2Konto(StkontoVerrechKto1)

                        Stkonto2 = Replace(BuKonto(17), (Chr(34)), "")
                        Stkonto2 = KonverterGdiSkontoKonto(Stkonto2)

                        JournalNr = Replace(BuKonto(18), (Chr(34)), "")
                        PosNr = Replace(BuKonto(19), (Chr(34)), "")
                        ' The booking date is the document date from field 3. Date.Parse reads it
                        ' in the current culture, and a date it cannot parse sends the line to the
                        ' dialog.
                        Buchungen.BUCHUNGSDATUMTAG = Replace(BuKonto(3), Chr(34), "")


                        Buchungen.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.WjBeginn, Buchungen.BUCHUNGSDATUMTAG)
                        Buchungen.KaldenderJahrMonat = Date.Parse(Buchungen.BUCHUNGSDATUMTAG).Month
                        Buchungen.KaldenderJahrJahr = Date.Parse(Buchungen.BUCHUNGSDATUMTAG).Year


                        ' A counter account that matches one of the two old values for the
                        ' general, customer or supplier group is mapped to that group's new
                        ' account. Every other value, including the NeuSkrDiffSachkonten fallback
                        ' unless it happens to match, gets NeuSkrVerrechnungsKonto.
                        If AddisonKonto = faktoren.AltSkrSvSach Or AddisonKonto = faktoren.AltSkrSvSach2 Then

                            Buchungen.GEGENKONTO = faktoren.NeuSkrSvSach

                        ElseIf AddisonKonto = faktoren.AltSkrSvDeb Or AddisonKonto = faktoren.AltSkrSvDeb2 Then

                            Buchungen.GEGENKONTO = faktoren.NeuSkrSvDeb

                        ElseIf AddisonKonto = faktoren.AltSkrSvKred Or AddisonKonto = faktoren.AltSkrSvKred2 Then

                            Buchungen.GEGENKONTO = faktoren.NeuSkrSvKred
                        Else
                            Buchungen.GEGENKONTO = faktoren.NeuSkrVerrechnungsKonto
                        End If


                        ' The skip check comes after all parsing, so a line that fails to parse is
                        ' still reported even if its account would have been skipped. Exit Try
                        ' drops the line from every table and from ListeBuchung. The value
                        ' returned by the check is what ends up in the Konto column.
                        If faktoren.SkipGrundBuchungen = 1 Then
                            Konto = skipKontenImport.SkipKontoCheck(Konto)
                            If Konto = "0" Then Exit Try
                        End If

                        If Len(Konto) = 5 And Convert.ToDouble(Skonto) <> 0 Then
                            Select Case StBetrag
                                Case Is > 0
                                    Buchungen.BETRAG = Buchungen.BETRAG + CDbl(Skonto) * (-1)
                                    ' Positional mapping: Konto holds the raw or skip-checked
                                    ' text, and AddisonKonto holds the converted KONTO. The BelArt
                                    ' column receives the field-1 value, and VerrechKto receives
                                    ' GEGENKONTO. The StBetrag1/2 columns get the two tax amounts.
                                    ' StKonto2 gets the second tax account, and SktoKonto gets the
                                    ' skonto account.
                                    DtlBuchungen.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Konto, StammUnterkonten.UKTO_KONTONR, Buchungen.KONTO, StammUnterkonten.UKTO_KONTONR, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, Buchungen.BETRAG, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)
                                Case Is < 0
                                    Buchungen.BETRAG = Buchungen.BETRAG + CDbl(Skonto)
                                    DtlBuchungen.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Konto, StammUnterkonten.UKTO_KONTONR, Buchungen.KONTO, StammUnterkonten.UKTO_KONTONR, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, Buchungen.BETRAG, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)
                                Case Else
                                    Buchungen.BETRAG = Buchungen.BETRAG + CDbl(Skonto)
                                    DtlBuchungen.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Konto, StammUnterkonten.UKTO_KONTONR, Buchungen.KONTO, StammUnterkonten.UKTO_KONTONR, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, Buchungen.BETRAG, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)

                            End Select
                        Else
                            DtlBuchungen.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Konto, StammUnterkonten.UKTO_KONTONR, Buchungen.KONTO, StammUnterkonten.UKTO_KONTONR, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, Buchungen.BETRAG, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)

                        End If

                        ' The first tax account is classified by the same range test as the main
                        ' account. Stkonto1 is overwritten by the scaled value, so the Steuer2 and
                        ' skonto rows added later carry the scaled number in their StKonto1
                        ' column.
                        If StkontoSatzBeitrag1 <> 0 Then
                            Stkonto1 = Stkonto1
                            If Stkonto1 * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And Stkonto1 * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                                BelArt = "D"
                            ElseIf Stkonto1 * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And Stkonto1 * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                                BelArt = "K"
                            Else
                                BelArt = "S"
                            End If

                            ' With KrWechselAktiv 0, both person and general accounts are
                            ' multiplied. With 1, only person accounts are multiplied. With 2 or
                            ' any other value, nothing changes. For example, 1576 as a general
                            ' account with MultiplikatorSachkonten 10 and KrWechselAktiv 0 becomes
                            ' 15760.
                            Select Case faktoren.KrWechselAktiv
                                Case 0
                                    Select Case True
                                        Case BelArt = "D", BelArt = "K"
                                            Stkonto1 = Stkonto1 * faktoren.MultiplikatorPersonenkonten
                                        Case BelArt = "S"
                                            Stkonto1 = Stkonto1 * faktoren.MultiplikatorSachkonten
                                    End Select
                                Case 1
                                    Select Case True
                                        Case BelArt = "D", BelArt = "K"
                                            Stkonto1 = Stkonto1 * faktoren.MultiplikatorPersonenkonten
                                        Case BelArt = "S"
                                            Stkonto1 = Stkonto1
                                    End Select

                                Case 2

                            End Select

                            ' The scaled account fills both the Konto and the AddisonKonto
                            ' columns, and the row amount is the first tax amount. AltUKKontoUK
                            ' and AddisonUKKonto are never assigned in this method, so both stay
                            ' "".
                            DtlBuchungenSteuer1.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Stkonto1, AltUKKontoUK, Stkonto1, AddisonUKKonto, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, StkontoSatzBeitrag1, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)
                        End If

                        ' The second tax row uses the account from field 16 and the amount from
                        ' field 14, with the same classification and scaling rules as the first.
                        If StkontoSatzBeitrag2 <> 0 Then
                            StkontoVerrechKto1 = StkontoVerrechKto1


                            If StkontoVerrechKto1 * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And StkontoVerrechKto1 * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                                BelArt = "D"
                            ElseIf StkontoVerrechKto1 * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And StkontoVerrechKto1 * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                                BelArt = "K"
                            Else
                                BelArt = "S"
                            End If


                            Select Case faktoren.KrWechselAktiv
                                Case 0
                                    Select Case True
                                        Case BelArt = "D", BelArt = "K"
                                            StkontoVerrechKto1 = StkontoVerrechKto1 * faktoren.MultiplikatorPersonenkonten
                                        Case BelArt = "S"
                                            StkontoVerrechKto1 = StkontoVerrechKto1 * faktoren.MultiplikatorSachkonten
                                    End Select
                                Case 1
                                    Select Case True
                                        Case BelArt = "D", BelArt = "K"
                                            StkontoVerrechKto1 = StkontoVerrechKto1 * faktoren.MultiplikatorPersonenkonten
                                        Case BelArt = "S"
                                            StkontoVerrechKto1 = StkontoVerrechKto1
                                    End Select

                                Case 2
                            End Select

                            DtlBuchungenSteuer2.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, StkontoVerrechKto1, AltUKKontoUK, StkontoVerrechKto1, AddisonUKKonto, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, StkontoSatzBeitrag2, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)
                        End If

                        ' Unlike the main row's adjustment, the skonto row is written whenever
                        ' Skonto is nonzero, whatever the length of Konto.
                        If CDbl(Skonto) <> 0 Then
                            Stkonto2 = Stkonto2
                            If Stkonto2 * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And Stkonto2 * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                                BelArt = "D"

                            ElseIf Stkonto2 * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And Stkonto2 * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                                BelArt = "K"

                            Else
                                BelArt = "S"

                            End If


                            Select Case faktoren.KrWechselAktiv
                                Case 0
                                    Select Case True
                                        Case BelArt = "D", BelArt = "K"
                                            Stkonto2 = Stkonto2 * faktoren.MultiplikatorPersonenkonten
                                        Case BelArt = "S"
                                            Stkonto2 = Stkonto2 * faktoren.MultiplikatorSachkonten
                                    End Select
                                Case 1
                                    Select Case True
                                        Case BelArt = "D", BelArt = "K"
                                            Stkonto2 = Stkonto2 * faktoren.MultiplikatorPersonenkonten
                                        Case BelArt = "S"
                                            Stkonto2 = Stkonto2
                                    End Select

                                Case 2

                            End Select


                            ' The row amount is the skonto net of tax. For example, with Skonto 3
                            ' and StBetrag 0.48 the amount is 2.52. With StBetrag -0.48 it is -3 +
                            ' 0.48 = -2.52. With StBetrag 0 it is 3.
                            If StBetrag < 0 Then

                                DtlBuchungenSkonto.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Stkonto2, AltUKKontoUK, Stkonto2, AddisonUKKonto, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, CDbl(Skonto) * (-1) - StBetrag, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)

                            ElseIf StBetrag > 0 Then

                                DtlBuchungenSkonto.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Stkonto2, AltUKKontoUK, Stkonto2, AddisonUKKonto, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, CDbl(Skonto) - StBetrag, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)

                            ElseIf StBetrag = 0 Then

                                DtlBuchungenSkonto.Rows.Add(Buchungen.SATZART, Buchungen.MANDANT, Buchungen.BUCHUNGSDATUMTAG, Stkonto2, AltUKKontoUK, Stkonto2, AddisonUKKonto, BuMengeneinheit, Buchungen.BELEGNR, Buchungen.BELEGDATUM, Buchungen.BUCHUNGSTEXT, CDbl(Skonto) - StBetrag, Buchungen.KOST1, AddisonKonto, Skonto, Steuerschluessel, StBetrag, Kzvme, StkontoSatzBeitrag1, StkontoSatzBeitrag2, Stkonto1, StkontoVerrechKto1, Stkonto2, JournalNr, PosNr, Buchungen.GEGENKONTO)

                            End If

                        End If

                        ' Only ListeBuchung is filtered by period; the table rows above are
                        ' already added for every line. For example, with PeriodeVon 1 and
                        ' PeriodeBis 6, a line in fiscal month 7 is in the tables but not in the
                        ' list.
                        If faktoren.PeriodeVon * 1 <= Convert.ToInt32(Buchungen.WjMonat) * 1 And faktoren.PeriodeBis * 1 >= Convert.ToInt32(Buchungen.WjMonat) * 1 Then
                            ListeBuchung.Add(Buchungen)
                        End If

                    End If

                Catch ex As Exception
                    ' When ReadFields itself throws, BuKonto is still Nothing, and ErrorLine gives
                    ' the raw line text for the message. OK goes on with the next line, and Cancel
                    ' stops reading the file.
                    Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(BuKonto Is Nothing, FileBuchungen.ErrorLine, BuKonto(0)) & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)


                    Select Case dlg
                        Case Windows.Forms.DialogResult.OK

                        Case Windows.Forms.DialogResult.Cancel
                            Exit Sub
                    End Select
                End Try
                ' These resets run after every line, including skipped and failed ones. The values
                ' not reset here are all assigned again on each numeric line before they are used.
                Konto = Nothing
                AddisonKonto = 0
                Stkonto1 = 0
                StkontoVerrechKto1 = 0
                Stkonto2 = 0
                JournalNr = Nothing
                Kzvme = Nothing
                Steuerschluessel = Nothing
                StBetrag = 0
                BuMengeneinheit = Nothing
            Loop
        End Using

    End Sub

    ''' <summary>
    ''' Buchungen GDPdU
    ''' </summary>
    Private Sub BuchungGDPdU(ByVal ListeOriginalBuchungenGDPdU As List(Of String))

        Dim sReader As StringReader
        Dim sParser As FileIO.TextFieldParser

        Dim StammUnterkonten As New Unterkonto
        Dim Buchungen As New Buchung
        For i As Integer = 1 To ListeOriginalBuchungenGDPdU.Count - 1
            If Not Buchungen Is Nothing Then Buchungen = Nothing
            Buchungen = New Buchung
            If Not StammUnterkonten Is Nothing Then StammUnterkonten = Nothing
            StammUnterkonten = New Unterkonto

            Dim myFields As String()
            Try
                sReader = New StringReader(ListeOriginalBuchungenGDPdU.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = True
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            Catch ex As Exception
                sReader = New StringReader(ListeOriginalBuchungenGDPdU.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = False
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            End Try

            Try

                ' Field 0 is the posting number, field 2 the account, field 9 the counter account
                ' and field 11 the fiscal period.
                Buchungen.Buchungssatznummer = Replace(myFields(0), (Chr(34)), "")
                Buchungen.SATZART = "B"
                Buchungen.MANDANT = faktoren.MandantNeu
                'Fibukonto
                Buchungen.AltKonto = Replace(myFields(2), (Chr(34)), "")

                ' The skip check runs before any conversion. A "0" result drops the line without
                ' touching any list.
                If faktoren.SkipGrundBuchungen = 1 Then
                    Buchungen.AltKonto = skipKontenImport.SkipKontoCheck(Buchungen.AltKonto)
                    If Buchungen.AltKonto = "0" Then Exit Try
                End If
                ' Konto erweitern, Op kennzeichen hochstellen
                Buchungen.KONTO = krUmleitungImport.KonverterKonto(Buchungen.AltKonto, faktoren.KrWechselAktiv)

                ' In this file the main account and the sub-account are separated by ".", not by
                ' "," as in the other posting file. Exactly one dot gives a sub-account lookup.
                Dim ukTrennZeichen = Strings.Split(Buchungen.KONTO, ".")
                If ukTrennZeichen.Length = 2 Then
                    StammUnterkonten.UnterkontoBuchungErmitteln((ukTrennZeichen(0)), (ukTrennZeichen(1)))
                    Buchungen.UKONTO_KONTO = StammUnterkonten.UKTO_KONTONR
                    Buchungen.KONTO = StammUnterkonten.KONTO
                End If

                ' Belegnummer
                Buchungen.BELEGNR = Replace(myFields(4), (Chr(34)), "")
                ' Belegdatum
                Buchungen.BELEGDATUM = Replace(myFields(5), (Chr(34)), "")
                ' Buchungstext
                Buchungen.BUCHUNGSTEXT = Replace(myFields(6), (Chr(34)), "")
                ' Beträge soll und haben 
                Buchungen.BetragSoll = Replace(myFields(7), (Chr(34)), "")
                ' The Haben field is negated. An empty field cannot be converted to a number, so
                ' the line goes to the dialog.
                Buchungen.BetragHaben = Replace(myFields(8), (Chr(34)), "") * (-1)
                ' The Soll amount wins when it is nonzero. For example, Soll 0 and Haben 150 give
                ' BETRAG -150; Soll 80 and Haben 0 give 80.
                If Buchungen.BetragSoll <> 0 Then
                    Buchungen.BETRAG = Buchungen.BetragSoll
                Else
                    Buchungen.BETRAG = Buchungen.BetragHaben
                End If
                ' Alt Gegenkonto

                Buchungen.AltGegenkonto = Replace(myFields(9), (Chr(34)), "")

                ' The old counter account is kept unchanged in the first free field, while
                ' KontenblattGegenkonto below works from AltGegenkonto.
                Buchungen.BU_FREIESFELD1 = Buchungen.AltGegenkonto
                Buchungen.BU_FREIESFELD2 = Replace(myFields(13), (Chr(34)), "")
                Buchungen.BU_FREIESFELD3 = Replace(myFields(15), (Chr(34)), "")
                Buchungen.BU_FREIESFELD4 = Replace(myFields(16), (Chr(34)), "")
                Buchungen.BELEGNR2 = Replace(myFields(18), (Chr(34)), "")
                Buchungen.BUCH_USTID = Replace(myFields(19), (Chr(34)), "")

                ' Period 0 is filed as period 1.
                Buchungen.WjMonat = Replace(myFields(11), Chr(34), "")
                If Buchungen.WjMonat = "0" Then Buchungen.WjMonat = "1"


                ' Buchungsdatumtag
                Buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Buchungen.WjMonat)

                ' The booking date is built from the period by faktoren.BuchungsMonat, not read
                ' from the file. Only the calendar month is set here, not the year.
                Buchungen.KaldenderJahrMonat = Date.Parse(Buchungen.BUCHUNGSDATUMTAG).Month
                ' The posting's type is derived from the unconverted AltKonto together with the
                ' configured ranges and multipliers.
                Buchungen.KontoTyp((Buchungen.AltKonto), (faktoren.MultiplikatorPersonenkonten), (faktoren.NeuVonDebitoren), (faktoren.NeuBisDebitoren), (faktoren.NeuVonKreditoren), (faktoren.NeuBisKreditoren), (faktoren.KrWechselAktiv), (faktoren.MultiplikatorSachkonten))

                ' The counter account is resolved from the old counter account, the signed amount
                ' and the same old-to-new group accounts that BuchungenEinlesen compares against.
                Buchungen.KontenblattGegenkonto((Buchungen.AltGegenkonto), (Buchungen.BETRAG), (faktoren.AltSkrSvSach), (faktoren.AltSkrSvSach2), (faktoren.AltSkrSvDeb), (faktoren.AltSkrSvDeb2), (faktoren.AltSkrSvKred), (faktoren.AltSkrSvKred2), (faktoren.NeuSkrSvSach), (faktoren.NeuSkrSvDeb), (faktoren.NeuSkrSvKred), (faktoren.NeuSkrVerrechnungsKonto))


                ' This uses the same inclusive period filter as in BuchungenEinlesen, so periods
                ' outside PeriodeVon to PeriodeBis are dropped.
                If faktoren.PeriodeVon * 1 <= Convert.ToInt32(Buchungen.WjMonat) * 1 And faktoren.PeriodeBis * 1 >= Convert.ToInt32(Buchungen.WjMonat) * 1 Then
                    ListeBuchung.Add(Buchungen)
                End If

            Catch ex As Exception
                Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Buchung: " & If(myFields IsNot Nothing, myFields(0), "") & vbNewLine & ex.Message, "Hinweis Buchungen GDPdU", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)


                Select Case dlg
                    Case Windows.Forms.DialogResult.OK

                    Case Windows.Forms.DialogResult.Cancel
                        ' Exit For ends the loop. Nothing follows it, so this has the same effect
                        ' as Exit Sub.
                        Exit For
                End Select
            End Try
        Next i
    End Sub


    ''' <summary>
    ''' Salden Sachkonten
    ''' </summary>
    Private Sub SaldenlisteEinlesen(ByVal ListeOriginalSaldenSach As List(Of String))

        Dim sReader As StringReader
        Dim sParser As FileIO.TextFieldParser

        Dim StammUnterkonten As New Unterkonto
        Dim Buchungen As New Buchung
        Dim Salden As New Saldo

        'Saldenlisteneinlesen

        For i As Integer = 1 To ListeOriginalSaldenSach.Count - 1
            Dim ukTrennZeichen() As String
            Dim Konto As String = ""
            If Not Salden Is Nothing Then Salden = Nothing
            Salden = New Saldo
            If Not StammUnterkonten Is Nothing Then StammUnterkonten = Nothing
            StammUnterkonten = New Unterkonto
            If Not Buchungen Is Nothing Then Buchungen = Nothing
            Buchungen = New Buchung

            Dim myFields As String()
            Try
                sReader = New StringReader(ListeOriginalSaldenSach.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = True
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            Catch ex As Exception
                sReader = New StringReader(ListeOriginalSaldenSach.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = False
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            End Try
            Try
                ' Rows whose first field is not numeric, such as subtotals or headings, are
                ' skipped here without a dialog.
                If IsNumeric(myFields(0)) = False Then Continue For
                ' The three layouts differ only in their column positions. With 25 fields the name
                ' is in 2, the opening balance in 6, Soll in 14, Haben in 18 and Saldo in 21. With
                ' 24 fields every position after the name moves down by one, and with 23 fields
                ' the name is also in 1.
                If myFields.Length = 25 Then

                    Salden.SATZART = "B"
                    Salden.MANDANT = faktoren.MandantNeu
                    Salden.BUCHUNGSDATUMTAG = faktoren.WjEnde
                    ' Kontonummer aufbereiten

                    Konto = Replace(myFields(0), Chr(34), "")
                    ' Every "." becomes ",", and the value then goes through CDbl and back to a
                    ' string. With a comma as decimal separator, "4400.10" becomes 4400.1 and then
                    ' "4400,1", so trailing zeros of the sub-account are lost.
                    Konto = Replace(Konto, ".", ",", 1, -1)
                    Konto = CDbl(Konto)

                    ' KonverterKonto and the extension receive the full number, including any
                    ' decimal part. Konto is cut down to the main part only afterwards.
                    Salden.KONTO = krUmleitungImport.KonverterKonto(Konto, faktoren.KrWechselAktiv)
                    Salden.KontoNummernErweiternSusaSachKto((faktoren.KrWechselAktiv), (Salden.KONTO), (faktoren.MultiplikatorSachkonten))


                    Salden.BEZEICHNUNG = myFields(2)

                    ukTrennZeichen = Strings.Split(Konto, ",")
                    If ukTrennZeichen.Length = 2 Then
                        StammUnterkonten.SATZARTUKTO = "UK"


                        StammUnterkonten.UKTO_KONTONR = ukTrennZeichen(1)
                        ' A one-digit sub-account is multiplied by 10, which makes up for the
                        ' trailing zero that CDbl dropped. For example, "4400.10" and "4400.1"
                        ' both end up as sub-account 10, while "4400.15" stays 15.
                        If StammUnterkonten.UKTO_KONTONR.Length = 1 Then
                            StammUnterkonten.UKTO_KONTONR = StammUnterkonten.UKTO_KONTONR * 10
                        ElseIf StammUnterkonten.UKTO_KONTONR.Length = 2 Then
                            StammUnterkonten.UKTO_KONTONR = StammUnterkonten.UKTO_KONTONR * 1
                        End If

                        StammUnterkonten.UKTO_KONTOBEZEICHNUNG = myFields(2)

                        ' For a sub-account row the balance loses its name, and the name goes to
                        ' the Unterkonto instead.
                        Salden.BEZEICHNUNG = Nothing


                        Konto = ukTrennZeichen(0)
                    End If
                    'EbSaldoDeb
                    Salden.EbSaldo = myFields(6)
                    If Salden.EbSaldo = 0 Then
                        Salden.EbSaldo = 0

                    Else
                        Salden.EbSaldo = Salden.EbSaldo
                    End If

                    ' A zero or negative opening balance goes to EbHaben and a positive one to
                    ' EbSoll. For example, -500 gives EbHaben -500 and 0 gives EbHaben 0.
                    If Salden.EbSaldo <= 0 Then
                        Salden.EbHaben = Salden.EbSaldo
                    Else
                        Salden.EbSoll = Salden.EbSaldo


                    End If

                    'Soll
                    Salden.JvkzSoll = myFields(14)
                    If Salden.JvkzSoll = 0 Then
                        Salden.JvkzSoll = 0
                    Else
                        Salden.JvkzSoll = Salden.JvkzSoll
                    End If
                    'Haben
                    Salden.JvkZHaben = myFields(18)
                    ' Haben is stored negated, so the annual movement is the sum of Soll and
                    ' negated Haben rounded to cents. For example, Soll 1200.50 and Haben 800.25
                    ' give 400.25.
                    If Salden.JvkZHaben = 0 Then
                        Salden.JvkZHaben = 0
                    Else
                        Salden.JvkZHaben = Salden.JvkZHaben * -1
                    End If
                    'Saldo
                    Salden.Saldo = myFields(21)
                    If Salden.Saldo = 0 Then
                        Salden.Saldo = 0
                    Else
                        Salden.Saldo = Salden.Saldo
                    End If
                    'JahresBEwegung
                    Salden.JahrBewegung = Math.Round((Salden.JvkzSoll + Salden.JvkZHaben), 2)

                ElseIf myFields.Length = 24 Then
                    ' This branch is the same as the 25-field branch, with every amount column one
                    ' position lower.
                    Salden.SATZART = "B"
                    Salden.MANDANT = faktoren.MandantNeu
                    Salden.BUCHUNGSDATUMTAG = faktoren.WjEnde
                    ' Kontonummer aufbereiten

                    Konto = Replace(myFields(0), Chr(34), "")
                    Konto = Replace(Konto, ".", ",", 1, -1)
                    Konto = CDbl(Konto)

                    Salden.KONTO = krUmleitungImport.KonverterKonto(Konto, faktoren.KrWechselAktiv)
                    Salden.KontoNummernErweiternSusaSachKto((faktoren.KrWechselAktiv), (Salden.KONTO), (faktoren.MultiplikatorSachkonten))


                    Salden.BEZEICHNUNG = myFields(2)

                    ukTrennZeichen = Strings.Split(Konto, ",")
                    If ukTrennZeichen.Length = 2 Then
                        StammUnterkonten.SATZARTUKTO = "UK"


                        StammUnterkonten.UKTO_KONTONR = ukTrennZeichen(1)
                        If StammUnterkonten.UKTO_KONTONR.Length = 1 Then
                            StammUnterkonten.UKTO_KONTONR = StammUnterkonten.UKTO_KONTONR * 10
                        ElseIf StammUnterkonten.UKTO_KONTONR.Length = 2 Then
                            StammUnterkonten.UKTO_KONTONR = StammUnterkonten.UKTO_KONTONR * 1
                        End If

                        StammUnterkonten.UKTO_KONTOBEZEICHNUNG = myFields(2)

                        Salden.BEZEICHNUNG = Nothing


                        Konto = ukTrennZeichen(0)
                    End If
                    'EbSaldoDeb
                    Salden.EbSaldo = myFields(5)
                    If Salden.EbSaldo = 0 Then
                        Salden.EbSaldo = 0

                    Else
                        Salden.EbSaldo = Salden.EbSaldo
                    End If

                    If Salden.EbSaldo <= 0 Then
                        Salden.EbHaben = Salden.EbSaldo
                    Else
                        Salden.EbSoll = Salden.EbSaldo


                    End If

                    'Soll
                    Salden.JvkzSoll = myFields(13)
                    If Salden.JvkzSoll = 0 Then
                        Salden.JvkzSoll = 0
                    Else
                        Salden.JvkzSoll = Salden.JvkzSoll
                    End If
                    'Haben
                    Salden.JvkZHaben = myFields(17)
                    If Salden.JvkZHaben = 0 Then
                        Salden.JvkZHaben = 0
                    Else
                        Salden.JvkZHaben = Salden.JvkZHaben * -1
                    End If
                    'Saldo
                    Salden.Saldo = myFields(20)
                    If Salden.Saldo = 0 Then
                        Salden.Saldo = 0
                    Else
                        Salden.Saldo = Salden.Saldo
                    End If
                    'JahresBEwegung
                    Salden.JahrBewegung = Math.Round((Salden.JvkzSoll + Salden.JvkZHaben), 2)
                ElseIf myFields.Length = 23 Then

                    ' In this narrowest layout both the balance name and the sub-account name come
                    ' from field 1.
                    Salden.SATZART = "B"
                    Salden.MANDANT = faktoren.MandantNeu
                    Salden.BUCHUNGSDATUMTAG = faktoren.WjEnde
                    ' Kontonummer aufbereiten

                    Konto = Replace(myFields(0), Chr(34), "")
                    Konto = Replace(Konto, ".", ",", 1, -1)
                    Konto = CDbl(Konto)

                    Salden.KONTO = krUmleitungImport.KonverterKonto(Konto, faktoren.KrWechselAktiv)
                    Salden.KontoNummernErweiternSusaSachKto((faktoren.KrWechselAktiv), (Salden.KONTO), (faktoren.MultiplikatorSachkonten))


                    Salden.BEZEICHNUNG = myFields(1)

                    ukTrennZeichen = Strings.Split(Konto, ",")
                    If ukTrennZeichen.Length = 2 Then
                        StammUnterkonten.SATZARTUKTO = "UK"


                        StammUnterkonten.UKTO_KONTONR = ukTrennZeichen(1)
                        If StammUnterkonten.UKTO_KONTONR.Length = 1 Then
                            StammUnterkonten.UKTO_KONTONR = StammUnterkonten.UKTO_KONTONR * 10
                        ElseIf StammUnterkonten.UKTO_KONTONR.Length = 2 Then
                            StammUnterkonten.UKTO_KONTONR = StammUnterkonten.UKTO_KONTONR * 1
                        End If

                        StammUnterkonten.UKTO_KONTOBEZEICHNUNG = myFields(1)

                        Salden.BEZEICHNUNG = Nothing


                        Konto = ukTrennZeichen(0)
                    End If
                    'EbSaldoDeb
                    Salden.EbSaldo = myFields(4)
                    If Salden.EbSaldo = 0 Then
                        Salden.EbSaldo = 0

                    Else
                        Salden.EbSaldo = Salden.EbSaldo
                    End If

                    If Salden.EbSaldo <= 0 Then
                        Salden.EbHaben = Salden.EbSaldo
                    Else
                        Salden.EbSoll = Salden.EbSaldo


                    End If

                    'Soll
                    Salden.JvkzSoll = myFields(12)
                    If Salden.JvkzSoll = 0 Then
                        Salden.JvkzSoll = 0
                    Else
                        Salden.JvkzSoll = Salden.JvkzSoll
                    End If
                    'Haben
                    Salden.JvkZHaben = myFields(16)
                    If Salden.JvkZHaben = 0 Then
                        Salden.JvkZHaben = 0
                    Else
                        Salden.JvkZHaben = Salden.JvkZHaben * -1
                    End If
                    'Saldo
                    Salden.Saldo = myFields(19)
                    If Salden.Saldo = 0 Then
                        Salden.Saldo = 0
                    Else
                        Salden.Saldo = Salden.Saldo
                    End If
                    'JahresBEwegung
                    Salden.JahrBewegung = Math.Round((Salden.JvkzSoll + Salden.JvkZHaben), 2)

                End If


                ' A numeric row with any other field count takes none of the branches above, yet
                ' it is still added here with only BuKr set.
                Salden.BuKr = "0"


                ListeSaldenSachkonten.Add(Salden)
            Catch ex As Exception
                Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(myFields IsNot Nothing, myFields(0), "") & vbNewLine & ex.Message, "Hinweis Saldenlisten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)


                Select Case dlg
                    Case Windows.Forms.DialogResult.OK

                    Case Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try
        Next i
        Try
            ' A KONTO that Convert.ToInt64 cannot parse makes the sort throw. The exception is
            ' ignored, and the list keeps its read order.
            ListeSaldenSachkonten = ListeSaldenSachkonten.OrderBy(Function(SaldoSachkonten As Saldo) Convert.ToInt64(SaldoSachkonten.KONTO)).ToList
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Offene Posten
    ''' </summary>
    Private Sub OpEinlesen(ByVal ListeOriginalOffenePosten As List(Of String))

        Dim sReader As StringReader
        Dim sParser As FileIO.TextFieldParser
        Dim AddOp As OffenerPosten

        For i As Integer = 1 To ListeOriginalOffenePosten.Count - 1
            Dim Konto As String = ""

            If Not AddOp Is Nothing Then AddOp = Nothing
            AddOp = New OffenerPosten

            Dim myFields As String()
            Try
                sReader = New StringReader(ListeOriginalOffenePosten.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = True
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            Catch ex As Exception
                sReader = New StringReader(ListeOriginalOffenePosten.Item(i))
                sParser = New FileIO.TextFieldParser(sReader)
                sParser.Delimiters = New String() {";"}
                sParser.TextFieldType = FileIO.FieldType.Delimited
                sParser.HasFieldsEnclosedInQuotes = False
                myFields = sParser.ReadFields
                sParser.Dispose()
                sParser = Nothing
                sReader.Dispose()
                sReader = Nothing
            End Try
            Try
                AddOp.SATZART = "B"
                AddOp.MANDANT = faktoren.MandantNeu
                AddOp.BUCHUNGSDATUMTAG = faktoren.WjBeginn
                ' Kontonummer aufbereiten
                Konto = Replace(myFields(0), Chr(34), "")
                ' Blanks are trimmed before the account is converted and extended as a person
                ' account, whatever range it later turns out to be in.
                Konto = Trim(Konto)

                AddOp.KONTO = krUmleitungImport.KonverterKonto(Konto, faktoren.KrWechselAktiv)

                AddOp.KontoNummernErweiternOpPersKto((faktoren.KrWechselAktiv), (AddOp.KONTO), (faktoren.MultiplikatorPersonenkonten))

                'BuchungsArt
                AddOp.BelegArt = myFields(1)
                'Belegnummer
                AddOp.BELEGNR = myFields(2)
                'Betrag_OP
                AddOp.BetragRechnung = Replace(myFields(3), ".", ",")
                'Bet_Bezahl1_OP
                AddOp.TrOp = Replace(myFields(4), ".", ",")

                'Bet_Bezahl2_OP
                AddOp.TrZahlung = Replace(myFields(5), ".", ",")
                'Dispobetrag
                AddOp.DispBtr = myFields(6)
                'Waehrungsschluessel
                AddOp.WaehrungsSchluessel = myFields(7)
                'Hauswährungsbetrag
                AddOp.BETRAG = Replace(myFields(8), ".", ",")
                'Waehrungs ID
                AddOp.WAEHRUNGSID = myFields(9)
                'Belegdatum
                AddOp.BELEGDATUM = myFields(10)
                'Buchungsdatum
                AddOp.BuchungsDatum = myFields(11)
                ' Letztes Zahlungsdatum
                AddOp.LetzteZahlungDatum = myFields(12)
                ' Mahnstufe
                AddOp.Mahnstufe = myFields(13)

                AddOp.MahnDatum = myFields(14)
                ' For the amount fields, "." is changed to "," before the implicit conversion.
                ' With a comma as decimal separator, "123.45" is then read as 123.45 rather than
                ' failing or losing the decimal point.
                AddOp.TrSkonto = Replace(myFields(15), ".", ",")
                AddOp.SKONTIERBETRAG = Replace(myFields(16), ".", ",")
                AddOp.FaelligkeitsDatum = myFields(17)

                AddOp.BUCHUNGSSL = "90"
                ' An item whose home-currency amount is zero is skipped before classification, so
                ' it reaches none of the four lists.
                If AddOp.BETRAG = 0 Then Continue For

                ' The converted KONTO is compared directly against the new ranges, with no
                ' multiplier. If ranges overlap, the first match wins. An item in none of the
                ' ranges gets no GEGENKONTO but is still added to ListeOffenePosten below.
                If AddOp.KONTO >= faktoren.NeuVonDebitoren And AddOp.KONTO <= faktoren.NeuBisDebitoren Then

                    AddOp.GEGENKONTO = faktoren.NeuSkrVerrechnungOpDebitoren

                    ListeAddOpDebitoren.Add(AddOp)

                ElseIf AddOp.KONTO >= faktoren.NeuVonKreditoren And AddOp.KONTO <= faktoren.NeuBisKreditoren Then

                    AddOp.GEGENKONTO = faktoren.NeuSkrVerrechnungOpKreditoren

                    ListeAddOpKreditoren.Add(AddOp)



                ElseIf AddOp.KONTO >= faktoren.NeuVonSachkonten And AddOp.KONTO <= faktoren.NeuBisSachkonten Then

                    AddOp.GEGENKONTO = faktoren.NeuSkrVerrechnungOpSachkonten

                    ListeAddOpSachkonten.Add(AddOp)

                End If

                ' This add runs for every nonzero item, so an item in a range is held both here
                ' and in its range list.
                ListeOffenePosten.Add(AddOp)


            Catch ex As Exception
                Dim dlg As Windows.Forms.DialogResult = MessageBox.Show("Fehler bei Konto: " & If(myFields IsNot Nothing, myFields(0), "") & vbNewLine & ex.Message, "Hinweis Offene Posten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)


                Select Case dlg
                    Case Windows.Forms.DialogResult.OK

                    Case Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try


        Next i


    End Sub


    ''' <summary>
    ''' Buchung Gdi Unterkonto Steuer1
    ''' </summary>
    Private Function KonverterGdiSteuer1Konto(ByVal Stkonto1 As String)

        ' Only when KrWechselAktiv is 1 is the value looked up in DtlKrUmleitung. The scan goes
        ' row by row, and the first row whose column 0 equals the value returns its column 1. With
        ' no match, or any other KrWechselAktiv, the value comes back unchanged. For example, a
        ' row ("1576","3806") turns 1576 into 3806.
        Select Case faktoren.KrWechselAktiv
            Case 1
                Dim DtlKrUmleitung As DataTable = krUmleitungImport.DtlKrUmleitung
                For i As Integer = 0 To DtlKrUmleitung.Rows.Count - 1
                    ' The caller passes a Double, which becomes a string when passed in. The
                    ' comparison with the cell is late-bound under Option Strict off, and the
                    ' declared return type is Object, which the caller converts back to Double.
                    If Stkonto1 = DtlKrUmleitung.Rows(i).Item(0) Then
                        Stkonto1 = DtlKrUmleitung.Rows(i).Item(1)
                        Exit For
                    Else
                        Stkonto1 = Stkonto1
                    End If
                Next i
            Case 0
                Stkonto1 = Stkonto1
        End Select
        Return Stkonto1
    End Function

    ''' <summary>
    ''' Buchung Gdi Unterkonto Steuer 2
    ''' </summary>
    Private Function KonverterGdiSteuer2Konto(ByVal Stkonto2 As String)

        ' This is the same lookup as KonverterGdiSteuer1Konto, used here for the second tax
        ' account taken from field 16.
        Select Case faktoren.KrWechselAktiv
            Case 1
                Dim DtlKrUmleitung As DataTable = krUmleitungImport.DtlKrUmleitung
                For i As Integer = 0 To DtlKrUmleitung.Rows.Count - 1
                    If Stkonto2 = DtlKrUmleitung.Rows(i).Item(0) Then
                        Stkonto2 = DtlKrUmleitung.Rows(i).Item(1)
                        Exit For
                    Else
                        Stkonto2 = Stkonto2
                    End If
                Next i
            Case 0
                Stkonto2 = Stkonto2
        End Select
        Return Stkonto2
    End Function


    ''' <summary>
    ''' Buchung Gdi Skontokonto
    ''' </summary>
    Private Function KonverterGdiSkontoKonto(ByVal SktoKonto As String)

        ' This is the same lookup again, used for the skonto account taken from field 17.
        Select Case faktoren.KrWechselAktiv
            Case 1
                Dim DtlKrUmleitung As DataTable = krUmleitungImport.DtlKrUmleitung
                For i As Integer = 0 To DtlKrUmleitung.Rows.Count - 1
                    If SktoKonto = DtlKrUmleitung.Rows(i).Item(0) Then
                        SktoKonto = DtlKrUmleitung.Rows(i).Item(1)
                        Exit For
                    Else
                        SktoKonto = SktoKonto
                    End If
                Next i
            Case 0
                SktoKonto = SktoKonto
        End Select
        Return SktoKonto
    End Function
    ''' <summary>
    ''' Call this only after OrdnerAuslesen, because it passes the lists as they stand and does not
    ''' check whether anything was read.
    ''' </summary>
    Public Sub DateienErstellen()

        Dim Export As New TelroVo.Toolbox.Common.Ausgabe.Ausgabe

        ' The open items are passed as the full ListeOffenePosten; the per-range ListeAddOp lists
        ' are not passed. The customer and supplier balance lists go out with whatever a caller
        ' has put in them.
        Export.DateienErstellen(faktoren, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten)

    End Sub
End Class
