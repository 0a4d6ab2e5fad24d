' Imports ledger master data and balance lists from semicolon-separated CSV files and turns them
' into DataTables and delimited export lines. FaktorenImportieren must run first, because every
' later step reads paths, check-box flags, the Mandant number, the fiscal-year dates and the
' delimiter from aktFaktoren. OrdnerAuslesen clears all collected state, walks the import folder
' and hands the lines of each recognised file to one of six private parsers. Those parsers append
' to the public Stamm lists and Saldenliste tables and to three private line lists.
' DateienErstellen then writes the three line lists as CSV files into a Mandant-specific Fibu
' folder.
Imports System.Text
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter

Public Class NavisionExcelImport

    ' Liste alle Konten die nicht gefunden werden können
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Consulted only when SkipKonten_SusaSachkonten is True. SkipKontoCheck receives the raw
    ''' account and its result replaces it; a result of "0" drops the row. It is called in the 19-
    ''' and 12-field ledger layouts and in every debtor and creditor balance layout.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Holds the settings of the current run. Until FaktorenImportieren replaces it, it is a fresh
    ''' Faktoren, so calling OrdnerAuslesen first reads whatever defaults that type carries.
    ''' </summary>
    Private aktFaktoren As New Faktoren

    ' Datatables
    Public DtlSaldenlisteSach As New DataTable
    ''' <summary>
    ''' The debtor and creditor tables share one 16-column layout with Konto as text. The ledger
    ''' table adds a UK column and types Konto as Double.
    ''' </summary>
    Public DtlSaldenlisteDebitoren As New DataTable
    Public DtlSaldenlisteKreditoren As New DataTable

    ' Datatables Saldenlisten
    Public DtlSaldenlisteAlle As New DataTable

    ' Liste Stammdaten
    Public ListeStammDebitoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Each list holds one separate object per accepted master-data row, in the order the rows were
    ''' read. The parsers create a new instance for every row.
    ''' </summary>
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    ''' <summary>
    ''' Receives an Unterkonto only when it reads SATZARTUKTO "UK" after its row is parsed.
    ''' UnterkontoSachkontoErmitteln is called only for account numbers with exactly one dot.
    ''' </summary>
    Public ListeStammUnterkonten As New List(Of Unterkonto)

    ' Listen für Export
    Private ListeAddison As New List(Of String)
    ''' <summary>
    ''' ListeAddison, declared above, collects master-data lines for debtors, creditors, ledger
    ''' accounts and sub-accounts. This list holds one line per accepted ledger balance row, with 16
    ''' fields joined by aktFaktoren.Dlm in this order: record type, Mandant, date, converted
    ''' account, UKTO_KONTONR, KURZBEZ, six amounts, GEGENKONTO, svKonto, BELEGNR and BUCHUNGSTEXT.
    ''' </summary>
    Private ListeSusaSachkonten As New List(Of String)
    ''' <summary>
    ''' Shared by debtor and creditor balances. Only their 12-field rows reach it, each as 15
    ''' fields: the ledger line's layout without UKTO_KONTONR.
    ''' </summary>
    Private ListeSusaPersonen As New List(Of String)

    ''' <summary>
    ''' Keeps only the first entry and ignores any further ones. An empty list throws
    ''' ArgumentOutOfRangeException before aktFaktoren changes. Must be called before OrdnerAuslesen
    ''' and DateienErstellen.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))

        aktFaktoren = ListeFaktoren.Item(0)

    End Sub

    ''' <summary>
    ''' Runs one full import. It empties every table and list, then finds all *.csv files below
    ''' Path_Import, including subfolders, and routes each one by its lower-cased file name. Select
    ''' Case True takes the first Case whose fragment occurs in the name, so a name holding two
    ''' fragments is read only as the earlier type, and a file matching none is ignored. Several
    ''' files of one type are appended to the same collections.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)

        ' Hauptordner auslesen
        Dim dateiInfo As IO.FileInfo
        Dim pathFile As String

        ' These locals only carry the lines of the file in hand. Each is replaced by the next
        ' ReadAllLines of its type.
        Dim ListeSachkonten As New List(Of String)
        Dim ListeDebitoren As New List(Of String)
        Dim ListeKrediotoren As New List(Of String)
        Dim ListeSaldenSachkonten As New List(Of String)
        Dim ListeSaldenDebitoren As New List(Of String)
        Dim ListeSaldenKreditoren As New List(Of String)

        ' Tabellen löschen
        DtlSaldenlisteSach.Rows.Clear()
        DtlSaldenlisteDebitoren.Rows.Clear()
        DtlSaldenlisteKreditoren.Rows.Clear()
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeAddison.Clear()
        ListeSusaSachkonten.Clear()
        ListeSusaPersonen.Clear()

        ' GetFiles with SearchAllSubDirectories returns the full paths of matching files at every
        ' depth below Path_Import.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(
           aktFaktoren.Path_Import, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.csv")

            ' Only FileInfo.Name, the file name without its folder, is matched, so folder names
            ' never take part in choosing the type.
            dateiInfo = New IO.FileInfo(foundFile)

            ' Typ Stammdaten
            Select Case True
                ' ToLower makes the match independent of case. Contains also accepts longer words,
                ' so a name containing "stammdatenliste debitoren" lands here too.
                Case dateiInfo.Name.ToLower.Contains("stammdatenliste debitor")
                    ' Each branch reads its file only if its check-box flag in aktFaktoren is
                    ' True; otherwise the file is passed over without a message.
                    If aktFaktoren.Chk_Debitoren = True Then
                        statusBar.SetTsLabel1("Debitoren")
                        ' DoEvents lets the status label repaint before the file is read. It also
                        ' lets other queued UI events run during the import.
                        Application.DoEvents()

                        ' FileInfo.ToString returns the path the object was built from, here the
                        ' full path from GetFiles.
                        pathFile = dateiInfo.ToString

                        ' Import der Stammdaten Debitoren
                        Try
                            ' Lines are decoded with Encoding.Default, while DateienErstellen
                            ' writes its output as code page 1252.
                            ListeDebitoren = IO.File.ReadAllLines(
                                                                pathFile, System.Text.Encoding.Default).ToList()

                            ' Stammdaten erzeugen
                            DebitorenEinlesen(ListeDebitoren)

                        Catch ex As Exception
                            ' Any exception from reading or parsing ends here with the same
                            ' message, whatever its cause. The loop then moves on to the next
                            ' file.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                ' Same flow as the debtor branch, with KreditorenEinlesen and its own column
                ' layout.
                Case dateiInfo.Name.ToLower.Contains("stammdatenliste kreditor")
                    If aktFaktoren.Chk_Kreditoren = True Then
                        statusBar.SetTsLabel1("Kreditoren")
                        Application.DoEvents()

                        pathFile = dateiInfo.ToString

                        ' Import der Stammdaten Kreditoren
                        Try
                            ListeKrediotoren = IO.File.ReadAllLines(
                                                                pathFile, System.Text.Encoding.Default).ToList()

                            ' Stammdaten erzeugen
                            KreditorenEinlesen(ListeKrediotoren)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                ' Same flow for ledger master data; the fragment "stammdatenliste sachkonten" must
                ' occur in the file name.
                Case dateiInfo.Name.ToLower.Contains("stammdatenliste sachkonten")
                    If aktFaktoren.Chk_Sachkonten = True Then
                        statusBar.SetTsLabel1("Sachkonten")
                        Application.DoEvents()

                        pathFile = dateiInfo.ToString

                        ' Import der Stammdaten Sachkonten
                        Try
                            ListeSachkonten = IO.File.ReadAllLines(
                                                                pathFile, System.Text.Encoding.Default).ToList()

                            ' Stammdaten erzeugen
                            SachkontenEinlesen(ListeSachkonten)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                    ' Typ Saldenlisten
                Case dateiInfo.Name.ToLower.Contains("sach-sal")
                    ' All three balance file types share the Chk_Saldenlisten flag, so they are
                    ' imported or skipped together.
                    If aktFaktoren.Chk_Saldenlisten = True Then
                        statusBar.SetTsLabel1("Salden")
                        Application.DoEvents()

                        pathFile = dateiInfo.ToString

                        ' Import der Salden Sachkonten
                        Try
                            ListeSaldenSachkonten = IO.File.ReadAllLines(
                                                                pathFile, System.Text.Encoding.Default).ToList()

                            ' Salden Sachkonten erzeugen
                            SaldenlisteSachkontenEinlesen(ListeSaldenSachkonten)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Sachkonten",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                ' Matches "deb-sal" anywhere in the lower-cased name; the "sach-sal" case is
                ' tested first.
                Case dateiInfo.Name.ToLower.Contains("deb-sal")
                    If aktFaktoren.Chk_Saldenlisten = True Then
                        statusBar.SetTsLabel1("Salden")
                        Application.DoEvents()

                        pathFile = dateiInfo.ToString

                        ' Import der Salden Debitoren
                        Try
                            ListeSaldenDebitoren = IO.File.ReadAllLines(
                                                                pathFile, System.Text.Encoding.Default).ToList()

                            ' Salden Debitoren erzeugen
                            SaldenlisteDebitorenEinlesen(ListeSaldenDebitoren)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Debitoren",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                ' Tested after "deb-sal", so a name holding both fragments is read as debtor
                ' balances.
                Case dateiInfo.Name.ToLower.Contains("kred-sal")
                    If aktFaktoren.Chk_Saldenlisten = True Then
                        statusBar.SetTsLabel1("Salden")
                        Application.DoEvents()

                        pathFile = dateiInfo.ToString

                        ' Import der Salden Kreditoren
                        Try
                            ListeSaldenKreditoren = IO.File.ReadAllLines(
                                                                pathFile, System.Text.Encoding.Default).ToList()

                            ' Salden Kreditoren erzeugen
                            SaldenlisteKreditorenEinlesen(ListeSaldenKreditoren)

                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Kreditoren",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Builds a Personenkonto for each debtor master row and adds it to ListeStammDebitoren, along
    ''' with a 14-field line to ListeAddison. The parameter is untyped, so Count and Item bind at
    ''' run time on the List(Of String) passed in. Index 0 is skipped as the header line. An empty
    ''' list gives Count - 1 = -1, and the loop never runs. Fields used: 1 account, 2 name, 3
    ''' street, 4 postcode, 5 place, 6 phone, 8 USTID, 9 KURZBEZ.
    ''' </summary>
    Private Sub DebitorenEinlesen(ByVal ListeDebitoren)

        ' Personenkonto inmitialisieren
        Dim persKonto As New Personenkonto

        ' For a file of three lines, a header plus two records, index takes the values 1 and 2.
        For index As Long = 1 To ListeDebitoren.Count - 1

            ' Array inmitialisieren
            If persKonto IsNot Nothing Then
                persKonto = Nothing
            End If
            persKonto = New Personenkonto

            Dim SplitArray() As String
            ' Split breaks on every semicolon, quoted or not, so a semicolon inside a name shifts
            ' all later fields. A row with fewer than 10 fields throws at a missing index, lands
            ' in the catch and is added to neither list.
            Try
                ' text in ARRAY umwandeln
                SplitArray = Split(ListeDebitoren.Item(index), ";", ,
                            CompareMethod.Binary)

                ' Every master record, whether debtor, creditor or ledger, gets record type "K",
                ' the new Mandant number and Wj_Beginn as its date.
                persKonto.SATZART = "K"
                persKonto.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                persKonto.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Beginn

                Replace(SplitArray(0), Chr(34), "")
                ' Double quotes are stripped from the account only; the other debtor fields keep
                ' any quotes they carry.
                persKonto.KONTO = Replace(SplitArray(1), Chr(34), "")
                persKonto.BEZEICHNUNG = SplitArray(2)
                persKonto.KURZBEZ = SplitArray(9)
                ' Fields the debtor file does not supply are set to empty text, so the export line
                ' keeps its fixed field count.
                persKonto.BEZEICHNUNG2 = ""
                persKonto.STRASSE = SplitArray(3)
                persKonto.PLZ = SplitArray(4)
                persKonto.ORT = SplitArray(5)
                persKonto.LAND = ""
                persKonto.TELEFON1 = SplitArray(6)
                persKonto.STEUERNUMMER = ""
                ' The export line built next orders its fields as record type, Mandant, date,
                ' account, KURZBEZ, BEZEICHNUNG, BEZEICHNUNG2, street, postcode, place, LAND,
                ' phone, STEUERNUMMER, USTID. This differs from the order of the source columns.
                persKonto.USTID = SplitArray(8)

                ' Stammdaten für CSV Export erzeugen
                ListeStammDebitoren.Add(persKonto)
                ' Liste Export erzeugen
                ListeAddison.Add(persKonto.SATZART & aktFaktoren.Dlm & persKonto.MANDANT & aktFaktoren.Dlm &
                                 persKonto.BUCHUNGSDATUMTAG & aktFaktoren.Dlm & persKonto.KONTO & aktFaktoren.Dlm &
                                 persKonto.KURZBEZ & aktFaktoren.Dlm & persKonto.BEZEICHNUNG & aktFaktoren.Dlm &
                                 persKonto.BEZEICHNUNG2 & aktFaktoren.Dlm & persKonto.STRASSE & aktFaktoren.Dlm &
                                 persKonto.PLZ & aktFaktoren.Dlm & persKonto.ORT & aktFaktoren.Dlm &
                                 persKonto.LAND & aktFaktoren.Dlm & persKonto.TELEFON1 & aktFaktoren.Dlm &
                                 persKonto.STEUERNUMMER & aktFaktoren.Dlm & persKonto.USTID)

            Catch ex As Exception
                ' persKonto.KONTO holds whatever was set before the failure, so an error in a
                ' later field still names the account. The row is skipped and the next one is
                ' read.
                MessageBox.Show("Fehlerhafter Datensatz bei Konto " & persKonto.KONTO, "Hinweis Debitoren",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Same flow as DebitorenEinlesen with the creditor column layout: 1 account, 2 name, 3 street,
    ''' 4 postcode, 5 place, 6 LAND, 8 STEUERNUMMER, 9 USTID, 12 phone, 13 KURZBEZ. Rows need at
    ''' least 14 fields; shorter ones go to the catch and are left out. Quotes are stripped from
    ''' both the account and the name.
    ''' </summary>
    Private Sub KreditorenEinlesen(ByVal ListeKreditoren)

        ' Personenkonto inmitialisieren
        Dim persKonto As New Personenkonto

        For index As Long = 1 To ListeKreditoren.Count - 1

            ' Array inmitialisieren
            If persKonto IsNot Nothing Then
                persKonto = Nothing
            End If
            persKonto = New Personenkonto

            Dim SplitArray() As String

            Try
                ' text in ARRAY umwandeln
                SplitArray = Split(ListeKreditoren.Item(index), ";", ,
                            CompareMethod.Binary)

                persKonto.SATZART = "K"
                persKonto.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                persKonto.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Beginn

                Replace(SplitArray(0), Chr(34), "")
                persKonto.KONTO = Replace(SplitArray(1), Chr(34), "")
                persKonto.BEZEICHNUNG = Replace(SplitArray(2), Chr(34), "")
                persKonto.KURZBEZ = SplitArray(13)
                ' BEZEICHNUNG2 stays empty; every other export field is filled from the creditor
                ' file.
                persKonto.BEZEICHNUNG2 = ""
                persKonto.STRASSE = SplitArray(3)
                persKonto.PLZ = SplitArray(4)
                persKonto.ORT = SplitArray(5)
                persKonto.LAND = SplitArray(6)
                persKonto.STEUERNUMMER = SplitArray(8)
                persKonto.USTID = SplitArray(9)
                persKonto.TELEFON1 = SplitArray(12)

                ' Stammdaten für CSV Export erzeugen
                ListeStammKreditoren.Add(persKonto)
                ' Liste Export erzeugen
                ListeAddison.Add(persKonto.SATZART & aktFaktoren.Dlm & persKonto.MANDANT & aktFaktoren.Dlm &
                                 persKonto.BUCHUNGSDATUMTAG & aktFaktoren.Dlm & persKonto.KONTO & aktFaktoren.Dlm &
                                 persKonto.KURZBEZ & aktFaktoren.Dlm & persKonto.BEZEICHNUNG & aktFaktoren.Dlm &
                                 persKonto.BEZEICHNUNG2 & aktFaktoren.Dlm & persKonto.STRASSE & aktFaktoren.Dlm &
                                 persKonto.PLZ & aktFaktoren.Dlm & persKonto.ORT & aktFaktoren.Dlm &
                                 persKonto.LAND & aktFaktoren.Dlm & persKonto.TELEFON1 & aktFaktoren.Dlm &
                                 persKonto.STEUERNUMMER & aktFaktoren.Dlm & persKonto.USTID)

            Catch ex As Exception
                MessageBox.Show("Fehlerhafter Datensatz bei Konto " & persKonto.KONTO, "Hinweis Kreditoren",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reads ledger master rows into ListeStammSachkonten and ListeAddison, splitting account
    ''' numbers with a single dot into a main account and a sub-account. Fields used: 1 account, 2
    ''' name, 4 KONTENART. Rows whose KONTENART contains "Summe", or whose main account is "0",
    ''' produce nothing. A ledger line has six fields: record type, Mandant, date, account, KURZBEZ,
    ''' BEZEICHNUNG. A sub-account adds a second six-field line right after its main account's line.
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeSachkonten)

        ' Stammdaten Sachkonten
        Dim sachKto As New Sachkonto
        Dim unterKto As New Unterkonto
        Dim index As Long

        For index = 1 To ListeSachkonten.Count - 1

            ' Array inmitialisieren
            If sachKto IsNot Nothing Then
                sachKto = Nothing
            End If
            sachKto = New Sachkonto

            ' Array inmitialisieren
            If unterKto IsNot Nothing Then
                unterKto = Nothing
            End If
            unterKto = New Unterkonto

            Dim SplitArray() As String
            Try

                ' text in ARRAY umwandeln
                SplitArray = Split(ListeSachkonten.Item(index), ";", ,
                            CompareMethod.Binary)

                sachKto.SATZART = "K"
                sachKto.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                sachKto.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Beginn

                Replace(SplitArray(0), Chr(34), "")
                sachKto.KONTO = Replace(SplitArray(1), Chr(34), "")
                sachKto.BEZEICHNUNG = SplitArray(2)
                ' The single name column fills both KURZBEZ and BEZEICHNUNG. Both are emptied
                ' again when the account turns out to contain a sub-account.
                sachKto.KURZBEZ = SplitArray(2)
                Dim bu = SplitArray(3)
                sachKto.KONTENART = SplitArray(4)
                ' Contains is case-sensitive, so only this exact spelling triggers the skip.
                If sachKto.KONTENART.Contains("Summe") Then
                    Continue For
                End If

                ' Unterkonto Konto splitten
                Dim aufsplitten As String()
                ' Example: "1200.01" splits into "1200" and "01". The ledger line then carries
                ' 1200 with empty KURZBEZ and BEZEICHNUNG, and UnterkontoSachkontoErmitteln gets
                ' "01", the name and "1200". "1200" gives one part and "1.2.3" gives three, so
                ' both stay as they are.
                aufsplitten = Split(sachKto.KONTO, ".", ,
                            CompareMethod.Binary)
                If aufsplitten.Length = 2 Then
                    sachKto.KONTO = aufsplitten(0)
                    unterKto.UnterkontoSachkontoErmitteln(aktFaktoren.Mandant_Nummer_Neu, aktFaktoren.Wj_Beginn, aufsplitten(1),
                                                            sachKto.BEZEICHNUNG, aufsplitten(0))
                    sachKto.KURZBEZ = ""
                    sachKto.BEZEICHNUNG = ""
                End If

                ' Checked after the split, so "0.5" is dropped as well, though
                ' UnterkontoSachkontoErmitteln has already run for it.
                If sachKto.KONTO = "0" Then
                    Continue For
                End If

                ' Stammdaten für CSV Export erzeugen
                ListeStammSachkonten.Add(sachKto)
                ' Liste Export erzeugen
                ListeAddison.Add(sachKto.SATZART & aktFaktoren.Dlm & sachKto.MANDANT & aktFaktoren.Dlm &
                                 sachKto.BUCHUNGSDATUMTAG & aktFaktoren.Dlm & sachKto.KONTO & aktFaktoren.Dlm &
                                 sachKto.KURZBEZ & aktFaktoren.Dlm & sachKto.BEZEICHNUNG)

                ' Stammdaten für CSV Export erzeugen
                If unterKto.SATZARTUKTO = "UK" Then
                    ' Added right after its main account's line, so in ListeAddison the main
                    ' account always precedes its sub-account.
                    ListeStammUnterkonten.Add(unterKto)
                    ' Liste Export erzeugen
                    ListeAddison.Add(unterKto.SATZARTUKTO & aktFaktoren.Dlm & unterKto.MANDANT & aktFaktoren.Dlm &
                                     unterKto.BUCHUNGSDATUMTAG & aktFaktoren.Dlm & unterKto.KONTO & aktFaktoren.Dlm &
                                     unterKto.UKTO_KONTONR & aktFaktoren.Dlm & unterKto.UKTO_KONTOBEZEICHNUNG)
                End If

            Catch ex As Exception
                MessageBox.Show("Fehlerhafter Datensatz bei Konto " & SplitArray(0), "Hinweis Sachkonten",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reads a ledger balance file into DtlSaldenlisteSach and ListeSusaSachkonten. Each data row
    ''' is matched to one of three layouts by its field count. Header rows, rows with a blank name,
    ''' rows containing "Summe" and rows whose key amounts are all zero are skipped. An accepted row
    ''' adds one 17-column table row, with the raw account in Konto and the converted main account
    ''' in Addisonkonto, plus one 16-field line. Amounts that fail to convert become 0 instead of
    ''' rejecting the row.
    ''' </summary>
    Private Sub SaldenlisteSachkontenEinlesen(ByVal ListeSaldenSachkonten)

        ' Salden-Stammdaten
        Dim sachKto As New Sachkonto
        Dim unterKto As New Unterkonto
        ' buchSatz collects the fields of one balance record. In this method sachKto carries only
        ' KURZBEZ, and unterKto carries only the sub-account number.
        Dim buchSatz As New Buchung

        ' These are declared at procedure level, so a value not reassigned in a row would carry
        ' over from the previous one. Each layout branch assigns all of them before they are used.
        Dim saldo1Wert As Double
        Dim konto As String
        Dim soll As Double
        Dim haben As Double
        Dim svKonto As Long
        Dim sollSaldo As Double
        Dim habenSaldo As Double
        Dim saldo As Double

        ' Definition der Datatable 
        If Not DtlSaldenlisteSach.Columns.Contains("Typ") Then
            With DtlSaldenlisteSach
                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Periode", Type.GetType("System.String"))
                ' Konto and Addisonkonto are Double columns, so the account strings passed to
                ' Rows.Add are converted; "1200" is stored as 1200.
                .Columns.Add("Konto", GetType(Double))
                .Columns.Add("Addisonkonto", GetType(Double))
                .Columns.Add("UK", Type.GetType("System.String"))
                .Columns.Add("Kurzbezeichnung", Type.GetType("System.String"))
                .Columns.Add("EB", GetType(Double))
                .Columns.Add("Soll-Monat", GetType(Double))
                .Columns.Add("Haben-Monat", GetType(Double))
                .Columns.Add("Jahr-Soll", GetType(Double))
                .Columns.Add("Jahr-Haben", GetType(Double))
                .Columns.Add("Saldo", GetType(Double))
                .Columns.Add("VerrechKto", GetType(Double))
                .Columns.Add("SvKonto", GetType(Long))
                .Columns.Add("Beleg1", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
            End With
        End If

        ' Stammdaten Sachkonten Einlesen
        For index As Long = 1 To ListeSaldenSachkonten.Count - 1

            ' Array inmitialisieren
            If buchSatz IsNot Nothing Then
                buchSatz = Nothing
            End If
            buchSatz = New Buchung

            ' Array inmitialisieren
            If unterKto IsNot Nothing Then
                unterKto = Nothing
            End If
            unterKto = New Unterkonto

            ' Array inmitialisieren
            If sachKto IsNot Nothing Then
                sachKto = Nothing
            End If
            sachKto = New Sachkonto

            Dim SplitArray() As String
            Dim soll_haben As String
            Dim soll_haben_saldo As String

            Try
                ' text in ARRAY umwandeln
                SplitArray = Split(ListeSaldenSachkonten.Item(index), ";", ,
                            CompareMethod.Binary)

                ' Any other field count drops the row silently; a blank line, for example, splits
                ' into a single field.
                If SplitArray.Length <> 20 AndAlso SplitArray.Length <> 19 AndAlso SplitArray.Length <> 12 Then
                    Continue For
                End If

                ' The three ledger balance layouts are told apart only by their field count (20,
                ' 19 or 12). A semicolon inside a quoted text field raises the count, and the row
                ' is then read with the wrong column positions.
                ' 20-field layout: opening balance in column 3 with its flag in 5, month debit 6,
                ' month credit 7, year debit 10, year credit 11, balance 13 with its flag in 17.
                If SplitArray.Length = 20 Then

                    ' A String compared with = Nothing is also True for "", so an empty name field
                    ' ends the row here.
                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    ' Skips a header line whose name column reads "Name".
                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(1).Contains("Summe") Then
                        Continue For
                    End If


                    If SplitArray(0) = Nothing Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    ' Balance rows are dated Wj_Ende, while master records use Wj_Beginn.
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    ' konto keeps the quote-free source account for the Konto column.
                    ' buchSatz.KONTO gets the converted value that the export uses.
                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    sachKto.KURZBEZ = Trim(SplitArray(1))

                    ' Unterkonto Konto splitten
                    Dim aufsplitten As String()
                    ' The dot split runs on the converted account. For example, "4400.10" gives
                    ' the main account "4400" for export and UKTO_KONTONR "10".
                    aufsplitten = Split(buchSatz.KONTO, ".", ,
                                CompareMethod.Binary)
                    If aufsplitten.Length = 2 Then
                        unterKto.SATZARTUKTO = "UK"
                        unterKto.UKTO_KONTONR = aufsplitten(1)
                        buchSatz.KONTO = aufsplitten(0)
                    End If

                    ' Strings convert to Double using the current culture, so under German
                    ' settings "1.234,56" becomes 1234.56. An "H" flag negates the opening
                    ' balance: "500,00" with "H" gives -500. A blank or non-numeric field fails to
                    ' convert and falls back to 0.
                    soll_haben = SplitArray(5)
                    Try
                        If soll_haben = "H" Then
                            soll = (SplitArray(3) * -1)
                        Else
                            soll = SplitArray(3)
                        End If
                    Catch ex As Exception
                        soll = 0.00
                    End Try

                    ' Soll-Monat
                    Try
                        ' Month debit, month credit, year debit and year credit follow the same
                        ' rule: a failed conversion gives 0, and no flag changes their sign.
                        saldo1Wert = SplitArray(6)
                    Catch ex As Exception
                        saldo1Wert = 0.00
                    End Try

                    ' Haben-Monat
                    Try
                        haben = SplitArray(7)
                    Catch ex As Exception
                        haben = 0.00
                    End Try

                    ' Jahr-Soll
                    Try
                        sollSaldo = SplitArray(10)
                    Catch ex As Exception
                        sollSaldo = 0.00
                    End Try

                    ' Jahr-Haben
                    Try
                        habenSaldo = SplitArray(11)
                    Catch ex As Exception
                        habenSaldo = 0.00
                    End Try

                    If SplitArray.Length = 20 Then

                        soll_haben_saldo = SplitArray(17)
                        Try
                            If soll_haben_saldo = "H" Then
                                saldo = SplitArray(13) * -1
                            Else
                                saldo = SplitArray(13)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try

                    ElseIf SplitArray.Length = 19 Then

                        soll_haben_saldo = SplitArray(16)
                        Try
                            If soll_haben_saldo = "H" Then
                                saldo = SplitArray(12) * -1
                            Else
                                saldo = SplitArray(12)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try
                    End If

                    ' Only the opening balance, year debit, year credit and balance decide. A row
                    ' with nothing but month amounts is still dropped.
                    If soll = 0.00 And sollSaldo = 0.00 And habenSaldo = 0.00 And saldo = 0.00 Then
                        Continue For
                    End If

                    ' Counter account, BELEGNR and BUCHUNGSTEXT are the same for every balance
                    ' row. svKonto comes from Neu_Skr_Sv_Sach here, Neu_Skr_Sv_Deb for debtors and
                    ' Neu_Skr_Sv_Kred for creditors.
                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Sach
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    buchSatz.KONTO = buchSatz.KONTO

                    ' A main account of "0", after conversion and the dot split, drops the row.
                    If buchSatz.KONTO = "0" Then
                        Continue For
                    End If

                End If

                ' 19-field layout: same positions as the 20-field one up to the year credit in
                ' column 11. The balance is in column 12, with its flag in 16. Unlike the 20-field
                ' layout, it also passes through the skip check.
                If SplitArray.Length = 19 Then

                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(1).Contains("Summe") Then
                        Continue For
                    End If

                    If SplitArray(0) = Nothing Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    sachKto.KURZBEZ = Trim(SplitArray(1))

                    ' Unterkonto Konto splitten
                    Dim aufsplitten As String()
                    aufsplitten = Split(buchSatz.KONTO, ".", ,
                                CompareMethod.Binary)
                    If aufsplitten.Length = 2 Then
                        unterKto.SATZARTUKTO = "UK"
                        unterKto.UKTO_KONTONR = aufsplitten(1)
                        buchSatz.KONTO = aufsplitten(0)
                    End If

                    soll_haben = SplitArray(5)
                    Try
                        If soll_haben = "H" Then
                            soll = (SplitArray(3) * -1)
                        Else
                            soll = SplitArray(3)
                        End If
                    Catch ex As Exception
                        soll = 0.00
                    End Try

                    ' Soll-Monat
                    Try
                        saldo1Wert = SplitArray(6)
                    Catch ex As Exception
                        saldo1Wert = 0.00
                    End Try

                    ' Haben-Monat
                    Try
                        haben = SplitArray(7)
                    Catch ex As Exception
                        haben = 0.00
                    End Try

                    ' Jahr-Soll
                    Try
                        sollSaldo = SplitArray(10)
                    Catch ex As Exception
                        sollSaldo = 0.00
                    End Try

                    ' Jahr-Haben
                    Try
                        habenSaldo = SplitArray(11)
                    Catch ex As Exception
                        habenSaldo = 0.00
                    End Try

                    If SplitArray.Length = 20 Then

                        soll_haben_saldo = SplitArray(17)
                        Try
                            If soll_haben_saldo = "H" Then
                                saldo = SplitArray(13) * -1
                            Else
                                saldo = SplitArray(13)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try

                    ElseIf SplitArray.Length = 19 Then

                        soll_haben_saldo = SplitArray(16)
                        Try
                            If soll_haben_saldo = "H" Then
                                saldo = SplitArray(12) * -1
                            Else
                                saldo = SplitArray(12)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try
                    End If

                    ' SkipKontoCheck gets the raw account, not the converted one, and its result
                    ' becomes the Konto value in the table row.
                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        konto = skipKontenImport.SkipKontoCheck(konto)
                        ' Unterkonten verwerfen überprüfen
                        If konto = "0" Then
                            Continue For
                        End If
                    End If

                    If soll = 0.00 And sollSaldo = 0.00 And habenSaldo = 0.00 And saldo = 0.00 Then
                        Continue For
                    End If

                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Sach
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    buchSatz.KONTO = buchSatz.KONTO

                    If buchSatz.KONTO = "0" Then
                        Continue For
                    End If

                End If

                ' 12-field layout: opening balance in column 2 with its flag in 3, Soll in 4,
                ' Haben in 5, Soll Saldo in 8, Haben Saldo in 9 and the balance in 10. A blank
                ' account is tested before the name checks.
                If SplitArray.Length = 12 Then

                    If SplitArray(0) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(1).Contains("Summe") Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    sachKto.KURZBEZ = Trim(SplitArray(1))

                    ' Unterkonto Konto splitten
                    Dim aufsplitten As String()
                    aufsplitten = Split(buchSatz.KONTO, ".", ,
                                CompareMethod.Binary)
                    If aufsplitten.Length = 2 Then
                        unterKto.SATZARTUKTO = "UK"
                        unterKto.UKTO_KONTONR = aufsplitten(1)
                        buchSatz.KONTO = aufsplitten(0)
                    End If

                    soll_haben = SplitArray(3)
                    Try
                        If soll_haben = "H" Then
                            soll = (SplitArray(2) * -1)
                        Else
                            soll = SplitArray(2)
                        End If
                    Catch ex As Exception
                        soll = 0.00
                    End Try

                    ' Soll 
                    Try
                        saldo1Wert = SplitArray(4)
                    Catch ex As Exception
                        saldo1Wert = 0.00
                    End Try

                    ' Haben 
                    Try
                        haben = SplitArray(5)
                    Catch ex As Exception
                        haben = 0.00
                    End Try

                    ' Soll Saldo
                    Try
                        sollSaldo = SplitArray(8)
                    Catch ex As Exception
                        sollSaldo = 0.00
                    End Try

                    ' Haben Saldo
                    Try
                        habenSaldo = SplitArray(9)
                    Catch ex As Exception
                        habenSaldo = 0.00
                    End Try

                    If SplitArray.Length = 12 Then

                        soll_haben_saldo = SplitArray(11)
                        Try
                            If soll_haben_saldo = "Haben" Then
                                saldo = SplitArray(10)
                            Else
                                saldo = SplitArray(10)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try

                    End If

                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        konto = skipKontenImport.SkipKontoCheck(konto)
                        ' Unterkonten verwerfen überprüfen
                        If konto = "0" Then
                            Continue For
                        End If
                    End If

                    If soll = 0.00 And sollSaldo = 0.00 And habenSaldo = 0.00 And saldo = 0.00 Then
                        Continue For
                    End If

                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Sach
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    buchSatz.KONTO = buchSatz.KONTO

                End If

                ' Salden Sachkonten Export erzeugen
                DtlSaldenlisteSach.Rows.Add(buchSatz.SATZART, buchSatz.MANDANT, buchSatz.BUCHUNGSDATUMTAG,
                                            konto, buchSatz.KONTO, unterKto.UKTO_KONTONR, sachKto.KURZBEZ,
                    soll, saldo1Wert, haben, sollSaldo, habenSaldo, saldo, buchSatz.GEGENKONTO,
                    svKonto, buchSatz.BELEGNR, buchSatz.BUCHUNGSTEXT)

                ' Salden Sachkonten Export erzeugen
                ListeSusaSachkonten.Add(buchSatz.SATZART & aktFaktoren.Dlm & buchSatz.MANDANT & aktFaktoren.Dlm &
                                        buchSatz.BUCHUNGSDATUMTAG &
                                        aktFaktoren.Dlm & buchSatz.KONTO & aktFaktoren.Dlm &
                                        unterKto.UKTO_KONTONR & aktFaktoren.Dlm & sachKto.KURZBEZ & aktFaktoren.Dlm &
                                        soll & aktFaktoren.Dlm & saldo1Wert & aktFaktoren.Dlm & haben & aktFaktoren.Dlm &
                                        sollSaldo & aktFaktoren.Dlm & habenSaldo & aktFaktoren.Dlm & saldo &
                                        aktFaktoren.Dlm & buchSatz.GEGENKONTO & aktFaktoren.Dlm & svKonto & aktFaktoren.Dlm &
                                        buchSatz.BELEGNR &
                                        aktFaktoren.Dlm & buchSatz.BUCHUNGSTEXT)

            Catch ex As Exception
                ' A row that throws outside the inner amount Try blocks, for example on a failed
                ' Rows.Add, is reported by its first field and skipped. The file carries on with
                ' the next row.
                MessageBox.Show("Fehlerhafter Datensatz bei Konto " & SplitArray(0), "Saldenliste Sachkonten",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reads a debtor balance file into DtlSaldenlisteDebitoren; 12-field rows also go into
    ''' ListeSusaPersonen. 13-field rows use fixed positions: account 0, name 1, amounts 5, 7, 10
    ''' and 11, converted without fallback. These rows go to the table only and skip the zero test.
    ''' 12-field rows follow the ledger's 12-field positions, split sub-accounts and are dropped
    ''' when their key amounts are all zero. Any other field count is ignored.
    ''' </summary>
    Private Sub SaldenlisteDebitorenEinlesen(ByVal ListeSaldenDebitoren)

        ' Salden-Stammdaten Debitoren
        Dim sachKto As New Sachkonto
        Dim unterKto As New Unterkonto
        Dim buchSatz As New Buchung

        ' Definition der Datatable
        If Not DtlSaldenlisteDebitoren.Columns.Contains("Typ") Then
            With DtlSaldenlisteDebitoren
                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Periode", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Addisonkonto", GetType(Double))
                .Columns.Add("Kurzbezeichnung", Type.GetType("System.String"))
                .Columns.Add("EB", GetType(Double))
                .Columns.Add("Soll-Monat", GetType(Double))
                .Columns.Add("Haben-Monat", GetType(Double))
                .Columns.Add("Jahr-Soll", GetType(Double))
                .Columns.Add("Jahr-Haben", GetType(Double))
                .Columns.Add("Saldo", GetType(Double))
                .Columns.Add("VerrechKto", GetType(Double))
                .Columns.Add("SvKonto", GetType(Long))
                .Columns.Add("Beleg1", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
            End With
        End If

        ' Stammdaten Debitoren Einlesen
        For index As Long = 1 To ListeSaldenDebitoren.Count - 1

            ' Array inmitialisieren
            If buchSatz IsNot Nothing Then
                buchSatz = Nothing
            End If
            buchSatz = New Buchung

            ' Array inmitialisieren
            If unterKto IsNot Nothing Then
                unterKto = Nothing
            End If
            unterKto = New Unterkonto

            ' Array inmitialisieren
            If sachKto IsNot Nothing Then
                sachKto = Nothing
            End If
            sachKto = New Sachkonto

            Dim SplitArray() As String
            Dim konto As String
            Dim soll_haben As String
            Dim soll As Double
            Dim saldo1Wert As Double
            Dim haben As Double
            Dim sollSaldo As Double
            Dim habenSaldo As Double
            Dim svKonto As Long
            Dim saldo As Double

            Try
                ' text in ARRAY umwandeln
                SplitArray = Split(ListeSaldenDebitoren.Item(index), ";", ,
                            CompareMethod.Binary)

                If SplitArray.Length = 13 Then

                    ' In the 13-field layout the name is in column 1. A blank name, "Name", or a
                    ' name containing "Summe" ends the row.
                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(0) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(1).Contains("Summe") Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    sachKto.KURZBEZ = SplitArray(1)

                    ' These are implicit string-to-Double conversions using the current culture.
                    ' There is no Try here, so a blank or non-numeric amount throws, and the outer
                    ' catch reports the row.
                    soll = SplitArray(5)
                    sollSaldo = SplitArray(7)
                    habenSaldo = SplitArray(10)
                    saldo = SplitArray(11)

                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Deb
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        konto = skipKontenImport.SkipKontoCheck(konto)
                        ' Unterkonten verwerfen überprüfen
                        If konto = "0" Then
                            Continue For
                        End If
                    End If

                    ' Checked on the converted account, which this layout does not split at a dot.
                    If buchSatz.KONTO = "0" Then
                        Continue For
                    End If

                    ' Salden Debitoren Export erzeugen
                    DtlSaldenlisteDebitoren.Rows.Add(buchSatz.SATZART, buchSatz.MANDANT, buchSatz.BUCHUNGSDATUMTAG, konto,
                        buchSatz.KONTO, sachKto.KURZBEZ, soll, saldo1Wert, haben, sollSaldo, habenSaldo,
                        saldo, buchSatz.GEGENKONTO, svKonto, buchSatz.BELEGNR, buchSatz.BUCHUNGSTEXT)

                End If

                ' 12-field debtor rows use the ledger's 12-field positions: opening 2, Soll 4,
                ' Haben 5, Soll Saldo 8, Haben Saldo 9, balance 10.
                If SplitArray.Length = 12 Then

                    If SplitArray(0) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(1).Contains("Summe") Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    ' Names are trimmed in this layout; in the 13-field layout they are kept as
                    ' read.
                    sachKto.KURZBEZ = Trim(SplitArray(1))

                    ' Unterkonto Konto splitten
                    Dim aufsplitten As String()
                    ' As in the ledger parser, "10000.1" becomes main account "10000" with
                    ' UKTO_KONTONR "1". The personal export line carries only the main account.
                    aufsplitten = Split(buchSatz.KONTO, ".", ,
                                CompareMethod.Binary)
                    If aufsplitten.Length = 2 Then
                        unterKto.SATZARTUKTO = "UK"
                        unterKto.UKTO_KONTONR = aufsplitten(1)
                        buchSatz.KONTO = aufsplitten(0)
                    End If

                    soll_haben = SplitArray(3)
                    Try
                        If soll_haben = "Haben" Then
                            soll = SplitArray(2)
                        Else
                            soll = SplitArray(2)
                        End If
                    Catch ex As Exception
                        soll = 0.00
                    End Try

                    ' Soll 
                    Try
                        saldo1Wert = SplitArray(4)
                    Catch ex As Exception
                        saldo1Wert = 0.00
                    End Try

                    ' Haben 
                    Try
                        haben = SplitArray(5)
                    Catch ex As Exception
                        haben = 0.00
                    End Try

                    ' Soll Saldo
                    Try
                        sollSaldo = SplitArray(8)
                    Catch ex As Exception
                        sollSaldo = 0.00
                    End Try

                    ' Haben Saldo
                    Try
                        habenSaldo = SplitArray(9)
                    Catch ex As Exception
                        habenSaldo = 0.00
                    End Try

                    If SplitArray.Length = 12 Then

                        soll_haben = SplitArray(11)
                        Try
                            If soll_haben = "Haben" Then
                                saldo = SplitArray(10)
                            Else
                                saldo = SplitArray(10)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try

                    End If

                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        konto = skipKontenImport.SkipKontoCheck(konto)
                        ' Unterkonten verwerfen überprüfen
                        If konto = "0" Then
                            Continue For
                        End If
                    End If

                    ' Same zero test as for ledger balances: month amounts alone do not keep a
                    ' row.
                    If soll = 0.00 And sollSaldo = 0.00 And habenSaldo = 0.00 And saldo = 0.00 Then
                        Continue For
                    End If

                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Deb
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    ' Salden Debitoren Export erzeugen
                    DtlSaldenlisteDebitoren.Rows.Add(buchSatz.SATZART, buchSatz.MANDANT, buchSatz.BUCHUNGSDATUMTAG, konto,
                        buchSatz.KONTO, sachKto.KURZBEZ, soll, saldo1Wert, haben,
                        sollSaldo, habenSaldo, saldo, buchSatz.GEGENKONTO,
                        svKonto, buchSatz.BELEGNR, buchSatz.BUCHUNGSTEXT)

                    ' Salden Debitoren Export erzeugen
                    ListeSusaPersonen.Add(buchSatz.SATZART & aktFaktoren.Dlm & buchSatz.MANDANT & aktFaktoren.Dlm &
                                          buchSatz.BUCHUNGSDATUMTAG & aktFaktoren.Dlm & buchSatz.KONTO & aktFaktoren.Dlm &
                        sachKto.KURZBEZ & aktFaktoren.Dlm & soll & aktFaktoren.Dlm & saldo1Wert & aktFaktoren.Dlm &
                        haben & aktFaktoren.Dlm & sollSaldo & aktFaktoren.Dlm & habenSaldo & aktFaktoren.Dlm &
                        saldo & aktFaktoren.Dlm & buchSatz.GEGENKONTO & aktFaktoren.Dlm & svKonto & aktFaktoren.Dlm &
                        buchSatz.BELEGNR & aktFaktoren.Dlm & buchSatz.BUCHUNGSTEXT)

                End If

            Catch ex As Exception
                MessageBox.Show("Fehlerhafter Datensatz bei Konto " & SplitArray(0), "Saldenliste Debitoren",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Reads a creditor balance file into DtlSaldenlisteKreditoren; 12-field rows also go into
    ''' ListeSusaPersonen. 14-field rows take the name from column 2 and the amounts from columns 8,
    ''' 9, 11 and 12, converted without fallback, and go to the table only. 12-field rows use the
    ''' ledger's 12-field positions and the zero test, but no dot split.
    ''' </summary>
    Private Sub SaldenlisteKreditorenEinlesen(ByVal ListeSaldenKreditoren)

        ' Salden-Stammdaten Kreditoren
        Dim sachKto As New Sachkonto
        Dim unterKto As New Unterkonto
        ' One instance of each object serves every row. Rows.Add and the string concatenation copy
        ' the values out, and each branch sets the fields it exports before using them.
        Dim buchSatz As New Buchung

        ' Definition der Datatable
        If Not DtlSaldenlisteKreditoren.Columns.Contains("Typ") Then
            With DtlSaldenlisteKreditoren
                .Columns.Add("Typ", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Periode", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Addisonkonto", GetType(Double))
                .Columns.Add("Kurzbezeichnung", Type.GetType("System.String"))
                .Columns.Add("EB", GetType(Double))
                .Columns.Add("Soll-Monat", GetType(Double))
                .Columns.Add("Haben-Monat", GetType(Double))
                .Columns.Add("Jahr-Soll", GetType(Double))
                .Columns.Add("Jahr-Haben", GetType(Double))
                .Columns.Add("Saldo", GetType(Double))
                .Columns.Add("VerrechKto", GetType(Double))
                .Columns.Add("SvKonto", GetType(Long))
                .Columns.Add("Beleg1", Type.GetType("System.String"))
                .Columns.Add("Buchungstext", Type.GetType("System.String"))
            End With
        End If

        ' Stammdaten Kreditoren Einlesen
        For index As Long = 1 To ListeSaldenKreditoren.Count - 1

            ' The split runs before the Try here, so SplitArray(0) in the catch always refers to
            ' the current row.
            Dim SplitArray() As String

            ' text in ARRAY umwandeln
            SplitArray = Split(ListeSaldenKreditoren.Item(index), ";", ,
                               CompareMethod.Binary)

            Dim konto As String
            Dim soll_haben As String
            Dim soll As Double
            Dim saldo1Wert As Double
            Dim haben As Double
            Dim sollSaldo As Double
            Dim habenSaldo As Double
            Dim svKonto As Long
            Dim saldo As Double

            Try
                ' 14-field layout: account in column 0, name in column 2; a blank name or "Name"
                ' skips the row.
                If SplitArray.Length = 14 Then

                    If SplitArray(2) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(2) = "Name" Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    sachKto.KURZBEZ = SplitArray(2)

                    ' No fallback applies: a non-numeric amount throws, and the catch reports the
                    ' row.
                    soll = SplitArray(8)
                    sollSaldo = SplitArray(9)
                    habenSaldo = SplitArray(11)
                    saldo = SplitArray(12)

                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Kred
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    buchSatz.KONTO = buchSatz.KONTO

                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        konto = skipKontenImport.SkipKontoCheck(konto)
                        ' Unterkonten verwerfen überprüfen
                        If konto = "0" Then
                            Continue For
                        End If
                    End If

                    If buchSatz.KONTO = "0" Then
                        Continue For
                    End If

                    ' Salden Kreditoren Export erzeugen
                    DtlSaldenlisteKreditoren.Rows.Add(buchSatz.SATZART, buchSatz.MANDANT, buchSatz.BUCHUNGSDATUMTAG, konto,
                        buchSatz.KONTO, sachKto.KURZBEZ, soll, saldo1Wert, haben, sollSaldo, habenSaldo,
                        saldo, buchSatz.GEGENKONTO, svKonto, buchSatz.BELEGNR, buchSatz.BUCHUNGSTEXT)

                End If

                ' Same checks and column positions as the 12-field ledger layout. The converted
                ' account is kept whole here, without a dot split.
                If SplitArray.Length = 12 Then

                    If SplitArray(0) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = Nothing Then
                        Continue For
                    End If

                    If SplitArray(1) = "Name" Then
                        Continue For
                    End If

                    If SplitArray(1).Contains("Summe") Then
                        Continue For
                    End If

                    buchSatz.SATZART = "B"
                    buchSatz.MANDANT = aktFaktoren.Mandant_Nummer_Neu
                    buchSatz.BUCHUNGSDATUMTAG = aktFaktoren.Wj_Ende

                    konto = Replace(SplitArray(0), Chr(34), "")
                    buchSatz.KONTO = krUmleitungImport.KonverterKonto(konto, aktFaktoren.KrWechselAktiv)
                    sachKto.KURZBEZ = Trim(SplitArray(1))

                    soll_haben = SplitArray(3)
                    Try
                        If soll_haben = "Haben" Then
                            soll = (SplitArray(2))
                        Else
                            soll = SplitArray(2)
                        End If
                    Catch ex As Exception
                        soll = 0.00
                    End Try

                    ' Soll 
                    Try
                        saldo1Wert = SplitArray(4)
                    Catch ex As Exception
                        saldo1Wert = 0.00
                    End Try

                    ' Haben 
                    Try
                        haben = SplitArray(5)
                    Catch ex As Exception
                        haben = 0.00
                    End Try

                    ' Soll Saldo
                    Try
                        sollSaldo = SplitArray(8)
                    Catch ex As Exception
                        sollSaldo = 0.00
                    End Try

                    ' Haben Saldo
                    Try
                        habenSaldo = SplitArray(9)
                    Catch ex As Exception
                        habenSaldo = 0.00
                    End Try

                    If SplitArray.Length = 12 Then

                        soll_haben = SplitArray(11)
                        Try
                            If soll_haben = "Haben" Then
                                saldo = SplitArray(10)
                            Else
                                saldo = SplitArray(10)
                            End If
                        Catch ex As Exception
                            saldo = 0.00
                        End Try

                    End If

                    If aktFaktoren.SkipKonten_SusaSachkonten = True Then
                        konto = skipKontenImport.SkipKontoCheck(konto)
                        ' Unterkonten verwerfen überprüfen
                        If konto = "0" Then
                            Continue For
                        End If
                    End If

                    If soll = 0.00 And sollSaldo = 0.00 And habenSaldo = 0.00 And saldo = 0.00 Then
                        Continue For
                    End If

                    buchSatz.GEGENKONTO = aktFaktoren.Neu_Skr_VerrechnungsKonto
                    svKonto = aktFaktoren.Neu_Skr_Sv_Kred
                    buchSatz.BELEGNR = "SV"
                    buchSatz.BUCHUNGSTEXT = "Saldovortrag"

                    ' Salden Kreditoren Export erzeugen
                    DtlSaldenlisteKreditoren.Rows.Add(buchSatz.SATZART, buchSatz.MANDANT, buchSatz.BUCHUNGSDATUMTAG, konto,
                        buchSatz.KONTO, sachKto.KURZBEZ, soll, saldo1Wert, haben,
                        sollSaldo, habenSaldo, saldo, buchSatz.GEGENKONTO,
                        svKonto, buchSatz.BELEGNR, buchSatz.BUCHUNGSTEXT)

                    ' Creditor lines join the debtor lines in ListeSusaPersonen in the same
                    ' 15-field layout.
                    ListeSusaPersonen.Add(buchSatz.SATZART & aktFaktoren.Dlm & buchSatz.MANDANT & aktFaktoren.Dlm &
                                          buchSatz.BUCHUNGSDATUMTAG & aktFaktoren.Dlm & buchSatz.KONTO & aktFaktoren.Dlm &
                                          sachKto.KURZBEZ & aktFaktoren.Dlm & soll & aktFaktoren.Dlm & saldo1Wert & aktFaktoren.Dlm &
                                          haben & aktFaktoren.Dlm & sollSaldo & aktFaktoren.Dlm & habenSaldo & aktFaktoren.Dlm &
                                          saldo & aktFaktoren.Dlm & buchSatz.GEGENKONTO & aktFaktoren.Dlm &
                                          svKonto & aktFaktoren.Dlm &
                                          buchSatz.BELEGNR & aktFaktoren.Dlm & buchSatz.BUCHUNGSTEXT)

                End If


            Catch ex As Exception
                MessageBox.Show("Fehlerhafter Datensatz bei Konto " & SplitArray(0), "Saldenliste Kreditoren",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Writes the three line lists into Path_Export_Konvertierung, then a Mandant_Nummer_Neu
    ''' folder, then Fibu, creating the folder if needed. For example, an export path of C:\Export
    ''' with Mandant 123 gives C:\Export\123\Fibu. Files are written as code page 1252, and an
    ''' existing file of the same name is overwritten. Call it after OrdnerAuslesen. The
    ''' confirmation appears even when no list had any lines.
    ''' </summary>
    Public Sub DateienErstellen()

        Dim zielPfad As String
        Dim dataName_Addisonimport As String = "Addisonimport.csv"
        Dim dataName_SusaSachkonten As String = "SusaSachkonten.csv"
        Dim dataName_SusaPersonen As String = "SusaPersonen.csv"

        zielPfad = aktFaktoren.Path_Export_Konvertierung
        IO.Path.Combine(zielPfad, aktFaktoren.Mandant_Nummer_Neu)
        zielPfad = IO.Path.Combine(zielPfad, aktFaktoren.Mandant_Nummer_Neu, "Fibu")

        Encoding.GetEncoding(1252)
        If Not IO.Directory.Exists(zielPfad) Then
            ' FileSystem.CreateDirectory also creates any missing parent folders, so
            ' Path_Export_Konvertierung itself need not exist yet.
            Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(zielPfad)
        End If

        ' A list is written only when it holds at least one line. An empty list
        ' gives no file, and a file of that name from an earlier run is then left untouched.
        If ListeAddison.Count > 0 Then
            ' The file names are fixed, so each run replaces the previous run's files in the same
            ' Mandant folder.
            IO.File.WriteAllLines(IO.Path.Combine(zielPfad, dataName_Addisonimport), ListeAddison.ToArray(), Encoding.GetEncoding(1252))
        End If

        If ListeSusaSachkonten.Count > 0 Then
            IO.File.WriteAllLines(IO.Path.Combine(zielPfad, dataName_SusaSachkonten), ListeSusaSachkonten.ToArray(), Encoding.GetEncoding(1252))
        End If

        If ListeSusaPersonen.Count > 0 Then
            IO.File.WriteAllLines(IO.Path.Combine(zielPfad, dataName_SusaPersonen), ListeSusaPersonen.ToArray(), Encoding.GetEncoding(1252))
        End If

        ' Shown after the writes. An IO exception from WriteAllLines is not caught in this method
        ' and propagates to the caller.
        MessageBox.Show("Dateien gespeichert unter " & zielPfad, "Hinweis", MessageBoxButtons.OK,
                        MessageBoxIcon.Information)

    End Sub

End Class
