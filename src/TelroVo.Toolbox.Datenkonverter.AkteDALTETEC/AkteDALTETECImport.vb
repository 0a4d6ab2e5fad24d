' Imports accounting data exported as semicolon-separated CSV files and turns it into account
' master data, balances, postings and open items for a configured export target.
' FaktorenImportieren must run first, because OrdnerAuslesen and every reader take the import
' folder, client numbers, account ranges and multipliers from faktoren. OrdnerAuslesen scans the
' folder tree twice. The first pass sends balance files to KontenEinlesen; the second sends
' journal files to BuchungenEinlesen and open-item lists to OpEinlesen, each only when its option
' flag is set. While reading postings, BuchungenEinlesen resolves each document link through
' BelegLinkFinden, using the shared fields BuchungssatzID, TempBeleglink and buchung.
' DateienErstellen then copies the collected documents and hands all lists to the exporter chosen
' by faktoren.ZalvoVo.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports TelroVo.Toolbox.Common


Public Class AkteDALTETECImport
    Public krUmleitungImport As New Parameter.KrUmleitungImport
    Public skipKontenImport As New Parameter.SkipKontenImport
    ''' <summary>
    ''' Holds the settings taken from the first entry passed to FaktorenImportieren; until then it
    ''' is a default-constructed instance. OrdnerAuslesen and the link helpers change some of its
    ''' members, Path_Import and Mandant_Nummer_Neu, while running.
    ''' </summary>
    Dim faktoren As New Parameter.Faktoren
    ''' <summary>
    ''' Scratch object shared by BelegLinkFinden and its helpers. They write the resolved link to
    ''' its BELEGLINK, which BuchungenEinlesen copies into each posting. DateienErstellen also calls
    ''' it to copy the documents.
    ''' </summary>
    Dim buchung As New Parameter.Buchung

    ''' <summary>
    ''' Full paths of the document files found beside each journal. OrdnerAuslesen fills it and
    ''' DateienErstellen hands it to the copy step.
    ''' </summary>
    Public ListeOriginalBelege As New List(Of String)

    Public ListeStammDebitoren As New List(Of Parameter.Personenkonto)
    Public ListeStammKreditoren As New List(Of Parameter.Personenkonto)
    Public ListeStammSachkonten As New List(Of Parameter.Sachkonto)
    Public ListeStammUnterkonten As New List(Of Parameter.Unterkonto)
    Public ListeBuchung As New List(Of Parameter.Buchung)
    Public ListeSaldenDebitoren As New List(Of Parameter.Saldo)
    Public ListeSaldenKreditoren As New List(Of Parameter.Saldo)
    Public ListeSaldenSachkonten As New List(Of Parameter.Saldo)
    Public ListeAddOpDebitoren As New List(Of Parameter.OffenerPosten)
    Public ListeAddOpKreditoren As New List(Of Parameter.OffenerPosten)
    Public ListeAddOpSachkonten As New List(Of Parameter.OffenerPosten)
    Public ListeOffenePosten As New List(Of Parameter.OffenerPosten)

    ''' <summary>
    ''' Starts as the import folder. BuchungenEinlesen replaces it with the directory of the
    ''' Kontenliste file it reads, and the Dokumente paths in the link helpers and in
    ''' DateienErstellen are built on that value.
    ''' </summary>
    Dim PathAkteImport As String = ""
    Public PathBelegeOriginal As String = ""

    ''' <summary>
    ''' ID from column 21 of the posting row being read. BelegLinkFinden compares it with column 0
    ''' of each link row.
    ''' </summary>
    Dim BuchungssatzID As String = ""
    Dim TempBeleglink As String = ""

    ''' <summary>
    ''' Only the first element is used; an empty list makes the indexer throw
    ''' ArgumentOutOfRangeException. Must be called before OrdnerAuslesen and DateienErstellen.
    ''' </summary>
    Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Parameter.Faktoren))
        faktoren = ListeFaktoren(0)
    End Sub

    Sub OrdnerAuslesen(ByVal statusBar As Parameter.StatusBarValues)
        Dim FirstRun As Boolean = True
        Dim fiImportListe As FileInfo
        Dim DirectoryName As String
        Dim PathImportListe As String
        Dim ListeKonten As New List(Of String)
        Dim ListeOriginOpMaske As New List(Of String)

        ' Every result list is emptied, so a second run replaces the previous import rather than
        ' appending to it.
        ListeOriginalBelege.Clear()
        ListeStammDebitoren.Clear()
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

        PathAkteImport = faktoren.Path_Import

        ' Balance files are all read in a loop of their own, before any journal or OP list.
        ' FirstRun is True here, so the test only checks whether the lower-cased file name
        ' contains the keyword. Subdirectories are searched too.
        For Each FileName As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            fiImportListe = New FileInfo(FileName)
            If FirstRun = fiImportListe.Name.ToLower.Contains("saldenliste") Then
                ' The file is read if any of the four account or balance options is set.
                ' KontenEinlesen then fills all account and balance lists, whichever option was
                ' chosen.
                If faktoren.Chk_Sachkonten = True Or faktoren.Chk_Debitoren = True Or faktoren.Chk_Kreditoren = True Or faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Konten")
                    Application.DoEvents()
                    PathImportListe = fiImportListe.ToString
                    ' This handler catches any exception from reading the file or from
                    ' KontenEinlesen, including a failed fallback parse or sort there. It reports
                    ' the error as a locked file, and the loop goes on with the next file.
                    Try
                        ListeKonten = File.ReadAllLines(PathImportListe, Encoding.Default).ToList
                        KontenEinlesen(ListeKonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            End If

        Next
        For Each FileName As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            fiImportListe = New FileInfo(FileName)
            FirstRun = True
            ' A name containing the journal keyword is never also treated as an OP list, because
            ' the OP test sits in the Else branch.
            If FirstRun = fiImportListe.Name.ToLower.Contains("buchungsliste") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()
                    ' From here on faktoren.Path_Import holds this journal file's path, not the
                    ' import folder. The file list for this loop was fetched before the loop
                    ' started, so the files visited here don't change. PathAkteImport still
                    ' holds the folder.
                    faktoren.Path_Import = fiImportListe.ToString
                    DirectoryName = fiImportListe.DirectoryName
                    ' Documents are looked for in Dokumente, then a folder named after the old
                    ' client number, beside the journal file.
                    PathBelegeOriginal = Path.Combine(Path.GetDirectoryName(FileName), "Dokumente", faktoren.Mandant_Nummer_Alt)
                    If Directory.Exists(PathBelegeOriginal) Then
                        ' The list is extended, so with several journals every journal's
                        ' document folder is kept for copying after the loop.
                        ListeOriginalBelege.AddRange(FileIO.FileSystem.GetFiles(PathBelegeOriginal, FileIO.SearchOption.SearchTopLevelOnly))
                    End If
                    ' Unlike the other two readers, this call has no Try around it. An exception
                    ' that BuchungenEinlesen does not catch itself therefore leaves
                    ' OrdnerAuslesen.
                    BuchungenEinlesen(faktoren.Path_Import, DirectoryName)
                End If
            Else
                If FirstRun = fiImportListe.Name.ToLower.Contains("opliste") Then
                    If faktoren.Chk_OpListen = True Then
                        statusBar.SetTsLabel1("OP")
                        Application.DoEvents()
                        PathImportListe = fiImportListe.ToString
                        Try
                            ListeOriginOpMaske = File.ReadAllLines(PathImportListe, Encoding.Default).ToList
                            OpEinlesen(ListeOriginOpMaske)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import OP-Liste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub KontenEinlesen(ByVal ListeKonten As List(Of String))
        Dim stammPersonenkonten As New Parameter.Personenkonto
        Dim stammSachkonten As New Parameter.Sachkonto
        Dim stammUnterkonten As New Parameter.Unterkonto
        Dim stammBuchungen As New Parameter.Buchung
        Dim stammSaldo As New Parameter.Saldo

        ' Starts at 1, so the first line, taken as the header, is never parsed. New objects are
        ' made for every line, so nothing from the previous line carries into the lists.
        For a = 1 To ListeKonten.Count - 1
            Dim SachPersonenkonto As String = ""
            Dim sst_Buchungsklasse As String = ""

            If Not stammSachkonten Is Nothing Then stammSachkonten = Nothing
            stammSachkonten = New Parameter.Sachkonto

            If Not stammUnterkonten Is Nothing Then stammUnterkonten = Nothing
            stammUnterkonten = New Parameter.Unterkonto

            If Not stammBuchungen Is Nothing Then stammBuchungen = Nothing
            stammBuchungen = New Parameter.Buchung

            If Not stammPersonenkonten Is Nothing Then stammPersonenkonten = Nothing
            stammPersonenkonten = New Parameter.Personenkonto

            If Not stammSaldo Is Nothing Then stammSaldo = Nothing
            stammSaldo = New Parameter.Saldo

            Dim CsvZeileSplit() As String
            ' Each line is first parsed with quote handling. If TextFieldParser throws, for
            ' example on an unbalanced quote, the line is parsed again with quotes taken as plain
            ' text; an error in this second parse is not caught in this method. A blank line
            ' yields Nothing, so the column access below fails and the Catch at the end of the
            ' loop reports it.
            Try
                Dim csvStrReader As New IO.StringReader(ListeKonten.Item(a))
                Dim csvTextFieldParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvStrReader)
                csvTextFieldParser.Delimiters = {";"}
                csvTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                csvTextFieldParser.HasFieldsEnclosedInQuotes = True
                CsvZeileSplit = csvTextFieldParser.ReadFields()
                csvTextFieldParser.Dispose()
                csvTextFieldParser = Nothing
                csvStrReader.Dispose()
                csvStrReader = Nothing
            Catch ex As Exception
                Dim csvStrReader As New IO.StringReader(ListeKonten.Item(a))
                Dim csvTextFieldParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvStrReader)
                csvTextFieldParser.Delimiters = {";"}
                csvTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                csvTextFieldParser.HasFieldsEnclosedInQuotes = False
                CsvZeileSplit = csvTextFieldParser.ReadFields()
                csvTextFieldParser.Dispose()
                csvTextFieldParser = Nothing
                csvStrReader.Dispose()
                csvStrReader = Nothing
            End Try
            Try
                ' Account master records are dated at the start of the fiscal year; balances
                ' further down are dated at its end.
                stammSachkonten.SATZART = "K"
                stammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu
                stammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                stammPersonenkonten.SATZART = "K"
                stammPersonenkonten.MANDANT = faktoren.Mandant_Nummer_Neu
                stammPersonenkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' Column 5 is the old account number. It is multiplied by
                ' Multiplikator_Personenkonten through implicit numeric conversion and checked
                ' against the debtor range, then the creditor range; anything else counts as
                ' general ledger. Example: with multiplier 10 and a debtor range of 100000 to
                ' 699999, the value 12345 gives 123450 and class D. A non-numeric value throws and
                ' is reported below.
                SachPersonenkonto = CsvZeileSplit(5)
                If SachPersonenkonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And SachPersonenkonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                    sst_Buchungsklasse = "D"
                Else
                    If SachPersonenkonto * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And SachPersonenkonto * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                        sst_Buchungsklasse = "K"
                    Else
                        sst_Buchungsklasse = "S"
                    End If
                End If
                ' KONTO holds the converted number, which may contain a dot separating main and
                ' sub account.
                stammBuchungen.KONTO = krUmleitungImport.KonverterKonto(SachPersonenkonto, faktoren.KrWechselAktiv)

                If sst_Buchungsklasse = "S" Then
                    ' KontoNummernErweitern works on the converted number with the multiplier of
                    ' its class. For D and K the result is copied into stammSachkonten.KONTO, so
                    ' the routing below reads one field for every class.
                    stammSachkonten.KontoNummernErweitern(faktoren.KrWechselAktiv, stammBuchungen.KONTO, faktoren.Multiplikator_Sachkonten)
                    stammSachkonten.KONTO = stammSachkonten.KONTO
                Else
                    If sst_Buchungsklasse = "D" Or sst_Buchungsklasse = "K" Then
                        stammPersonenkonten.KontoNummernErweitern(faktoren.KrWechselAktiv, stammBuchungen.KONTO, faktoren.Multiplikator_Personenkonten)
                        stammSachkonten.KONTO = stammPersonenkonten.KONTO
                    End If
                End If
                ' Column 6 serves as short name, long name and, further down, the balance's name.
                stammSachkonten.KURZBEZ = CsvZeileSplit(6)
                stammSachkonten.BEZEICHNUNG = CsvZeileSplit(6)

                ' Exactly one dot splits the number. The part before it becomes the main account
                ' number, replacing the expanded number, and the part after it is resolved into an
                ' Unterkonto. The name then belongs to the sub account, so the main account's
                ' names are cleared. A number with no dot, or with more than one, is kept as it
                ' is.
                Dim kontoteile() As String = Split(stammBuchungen.KONTO, ".")
                If kontoteile.Length = 2 Then
                    stammSachkonten.KONTO = kontoteile(0)
                    stammUnterkonten.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, kontoteile(1), stammSachkonten.BEZEICHNUNG, kontoteile(0))
                    stammSachkonten.KURZBEZ = ""
                    stammSachkonten.BEZEICHNUNG = ""
                End If

                ' One balance per line, keyed by the final main account number. Columns 7 to 9
                ' give the opening balance and its sides, 11 and 12 the year's debit and credit,
                ' and 13 the closing balance; column 10 is not read.
                stammSaldo.SATZART = "B"
                stammSaldo.MANDANT = faktoren.Mandant_Nummer_Neu
                stammSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende
                stammSaldo.KONTO = stammSachkonten.KONTO
                stammSaldo.BEZEICHNUNG = CsvZeileSplit(6)
                stammSaldo.BuKr = "0"
                stammSaldo.EbSaldo = CsvZeileSplit(7)
                stammSaldo.EbSoll = CsvZeileSplit(8)
                stammSaldo.EbHaben = CsvZeileSplit(9)
                stammSaldo.JvkzSoll = CsvZeileSplit(11)
                stammSaldo.JvkZHaben = CsvZeileSplit(12)
                ' Example: debit 1200.50 and credit 300.25 give a movement of 900.25.
                stammSaldo.JahrBewegung = Math.Round(stammSaldo.JvkzSoll - stammSaldo.JvkZHaben, 2)
                stammSaldo.EndSaldo = CsvZeileSplit(13)

                ' Routing uses the converted number, not sst_Buchungsklasse. Boundaries: a
                ' number equal to NeuBisSachkonten goes to the general ledger, and one equal
                ' to NeuVonKreditoren goes to creditors.
                If CDbl(stammSachkonten.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten Then
                    ListeStammSachkonten.Add(stammSachkonten)
                    ListeSaldenSachkonten.Add(stammSaldo)
                    ' A sub account is kept only when resolving it set SATZARTUKTO to UK.
                    If stammUnterkonten.SATZARTUKTO = "UK" Then
                        ListeStammUnterkonten.Add(stammUnterkonten)
                    End If
                Else
                    ' The lower bound overlaps the branch above only at NeuBisSachkonten, which is
                    ' already taken there. Debtors are therefore the numbers above it and below
                    ' NeuVonKreditoren.
                    If CDbl(stammSachkonten.KONTO) >= faktoren.Neu_Skr_Bis_Sachkonten And CDbl(stammSachkonten.KONTO) < faktoren.Neu_Skr_Von_Kreditoren Then
                        ' Personal accounts take their number and names from stammSachkonten, so
                        ' after a sub account split their names are empty too.
                        stammPersonenkonten.KONTO = stammSachkonten.KONTO
                        stammPersonenkonten.KURZBEZ = stammSachkonten.KURZBEZ
                        stammPersonenkonten.BEZEICHNUNG = stammSachkonten.BEZEICHNUNG
                        ListeStammDebitoren.Add(stammPersonenkonten)
                        ListeSaldenDebitoren.Add(stammSaldo)
                    Else
                        If CDbl(stammSachkonten.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren Then
                            stammPersonenkonten.KONTO = stammSachkonten.KONTO
                            stammPersonenkonten.KURZBEZ = stammSachkonten.KURZBEZ
                            stammPersonenkonten.BEZEICHNUNG = stammSachkonten.BEZEICHNUNG
                            ListeStammKreditoren.Add(stammPersonenkonten)
                            ListeSaldenKreditoren.Add(stammSaldo)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' OK skips this line and continues. Cancel leaves the method at once, so the
                ' sorting below is skipped and the lists stay in file order.
                Dim Meldung As DialogResult
                Meldung = MessageBox.Show("Fehler bei Konto: " & If(CsvZeileSplit IsNot Nothing AndAlso CsvZeileSplit.Length > 5, CsvZeileSplit(5), "") & vbNewLine & ex.Message,
                                          "Hinweis Kontenstamm",
                                          MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Meldung = DialogResult.OK Then
                Else
                    If Meldung = DialogResult.Cancel Then Exit Sub
                End If
            End Try
        Next
        Try
            ' Sorting by Int64 fails if any number is not a whole number, such as one still
            ' holding a dot. The general ledger list then keeps its read order, and only a notice
            ' is shown.
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkonto) Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.",
                            "Hinweis Sachkonten Sortierung",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
        ' These sorts have no handler here, so a non-numeric number throws out to the Catch in
        ' OrdnerAuslesen. Each balance list is sorted by the same key as its account list.
        Dim SortiereStammDebitoren = From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO)
        ListeStammDebitoren = SortiereStammDebitoren.ToList

        Dim SortiereStammKreditoren = From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO)
        ListeStammKreditoren = SortiereStammKreditoren.ToList

        Dim SortiereSaldenSachkonten = From SaldoSachkonten In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO)
        ListeSaldenSachkonten = SortiereSaldenSachkonten.ToList

        Dim SortiereSaldenDebitoren = From SaldoDebitoren In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO)
        ListeSaldenDebitoren = SortiereSaldenDebitoren.ToList

        Dim SortiereSaldenKreditoren = From SaldoKreditoren In ListeSaldenKreditoren Order By Convert.ToInt64(SaldoKreditoren.KONTO)
        ListeSaldenKreditoren = SortiereSaldenKreditoren.ToList
    End Sub

    ''' <summary>
    ''' PathImport is the journal file and is used only to collect document links. The postings
    ''' themselves come from the files ending in Kontenliste.csv in the PathImport2 directory.
    ''' </summary>
    Private Sub BuchungenEinlesen(ByVal PathImport As String, ByVal PathImport2 As String)
        Dim stammBuchungen As New Parameter.Buchung
        Dim stammUnterkonten As New Parameter.Unterkonto
        Dim ListeBeleglinkOhneErsteZeile As New List(Of String)
        Dim CsvZeileSplit() As String
        Dim ZeileOrginal As String = ""

        Using reader As StreamReader = FileIO.FileSystem.OpenTextFileReader(PathImport, Encoding.Default)
            Do While reader.Peek <> -1
                ZeileOrginal = reader.ReadLine
                ' All double quotes are removed before splitting, so a semicolon inside a quoted
                ' field counts as a delimiter. Only rows with 39 or 40 fields and a non-empty last
                ' field are kept; that last field is the link BelegLinkFinden reads.
                ZeileOrginal = Replace(ZeileOrginal, """", "")
                CsvZeileSplit = Split(ZeileOrginal, ";")
                Select Case CsvZeileSplit.Length
                    Case 39
                        If Not CsvZeileSplit(39 - 1) = "" Then
                            ListeBeleglinkOhneErsteZeile.Add(ZeileOrginal)
                        End If
                    Case 40
                        If Not CsvZeileSplit(40 - 1) = "" Then
                            ListeBeleglinkOhneErsteZeile.Add(ZeileOrginal)
                        End If
                End Select
            Loop
            reader.Close()
        End Using

        For Each FileName As String In FileIO.FileSystem.GetFiles(PathImport2, FileIO.SearchOption.SearchTopLevelOnly, "*Kontenliste.csv")
            Dim fiStammFile As FileInfo = FileIO.FileSystem.GetFileInfo(FileName)
            FileName = FileIO.FileSystem.GetName(FileName)

            ' From here on, PathAkteImport is the journal's directory rather than the import
            ' folder, and it keeps that value after this method returns.
            PathAkteImport = fiStammFile.DirectoryName

            Using MyReader As New FileIO.TextFieldParser(Path.Combine(PathAkteImport, FileName), Encoding.Default)
                With MyReader
                    .TextFieldType = FieldType.Delimited
                    .Delimiters = New String() {";"}
                    .CommentTokens = New String() {""}
                    .HasFieldsEnclosedInQuotes = True
                End With

                Do Until MyReader.EndOfData
                    ' Each row gets a fresh posting. Fields set only when their column has a
                    ' value, such as BetragSoll and BetragHaben, therefore carry nothing over from
                    ' the previous row.
                    If Not stammBuchungen Is Nothing Then stammBuchungen = Nothing
                    stammBuchungen = New Parameter.Buchung
                    If Not stammUnterkonten Is Nothing Then stammUnterkonten = Nothing
                    stammUnterkonten = New Parameter.Unterkonto
                    Dim CsvCurrentRow() As String
                    Try
                        CsvCurrentRow = MyReader.ReadFields()

                        ' A header row is recognised by Id in the first column. The check is
                        ' case-sensitive; OpEinlesen looks for ID instead.
                        If CsvCurrentRow(0).Contains("Id") Then Continue Do
                        stammBuchungen.SATZART = "B"
                        stammBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu
                        '-----------------------------------------------------------------------------
                        stammBuchungen.AltKonto = Replace(CsvCurrentRow(7), "DIV", "0")
                        If faktoren.SkipKonten_Buchungen = True Then
                            stammBuchungen.AltKonto = skipKontenImport.SkipKontoCheck(stammBuchungen.AltKonto)
                            If stammBuchungen.AltKonto = "0" Then Continue Do
                        End If

                        stammBuchungen.KONTO = krUmleitungImport.KonverterKonto(stammBuchungen.AltKonto, faktoren.KrWechselAktiv)
                        Dim kontoteile() As String = Split(stammBuchungen.KONTO, ".")
                        ' For a dotted number, the sub account lookup supplies both the sub
                        ' account number and the main account stored in KONTO.
                        If kontoteile.Length = 2 Then
                            stammUnterkonten.UnterkontoBuchungErmitteln(kontoteile(0), kontoteile(1))
                            stammBuchungen.UKONTO_KONTO = stammUnterkonten.UKTO_KONTONR
                            stammBuchungen.KONTO = stammUnterkonten.KONTO
                        End If
                        '--------------------------------------------------------------------------
                        'Belegdatum abfragen 10
                        stammBuchungen.BELEGDATUM = CsvCurrentRow(10)
                        stammBuchungen.AltGegenkonto = Replace(CsvCurrentRow(11), "DIV", "0")
                        stammBuchungen.BU_FREIESFELD1 = stammBuchungen.AltGegenkonto
                        '--------------------------------------------------------------------------
                        stammBuchungen.BELEGNR = CsvCurrentRow(12)
                        stammBuchungen.BELEGNR2 = CsvCurrentRow(13)
                        '--------------------------------------------------------------------------
                        stammBuchungen.BU_FREIESFELD2 = CsvCurrentRow(15)
                        stammBuchungen.BU_FREIESFELD3 = CsvCurrentRow(16)
                        '--------------------------------------------------------------------------
                        stammBuchungen.BUCHUNGSTEXT = Replace(CsvCurrentRow(18), """", "")
                        BuchungssatzID = CsvCurrentRow(21)
                        stammBuchungen.WjMonat = CsvCurrentRow(9)

                        stammBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(stammBuchungen.WjMonat)
                        ' The calendar month and year come from parsing, with the current culture,
                        ' the booking date that BuchungsMonat derives from the fiscal month.
                        stammBuchungen.KaldenderJahrMonat = DateTime.Parse(stammBuchungen.BUCHUNGSDATUMTAG).Month
                        stammBuchungen.KaldenderJahrJahr = DateTime.Parse(stammBuchungen.BUCHUNGSDATUMTAG).Year
                        If CsvCurrentRow(19).Length > 0 Then stammBuchungen.BetragSoll = CsvCurrentRow(19)
                        If CsvCurrentRow(20).Length > 0 Then stammBuchungen.BetragHaben = CsvCurrentRow(20)
                        stammBuchungen.GeneralumkehrGU = CsvCurrentRow(26)
                        stammBuchungen.BETRAG = CsvCurrentRow(27)
                        stammBuchungen.BUCH_USTID = CsvCurrentRow(30)

                        ' This matches on the class field BuchungssatzID, so it must come
                        ' after that field is set from column 21 above. Its result goes to the
                        ' class-level buchung, emptied first so that no link of an earlier
                        ' posting stays, and is taken over by stammBuchungen.
                        buchung.BELEGLINK = ""
                        BelegLinkFinden(ListeBeleglinkOhneErsteZeile)
                        stammBuchungen.BELEGLINK = buchung.BELEGLINK

                        ' The account type is decided from the old account number, not from the
                        ' converted KONTO.
                        stammBuchungen.KontoTyp(stammBuchungen.AltKonto, faktoren.Multiplikator_Personenkonten,
                                                faktoren.Neu_Skr_Von_Debitoren, faktoren.Neu_Skr_Bis_Debitoren,
                                                faktoren.Neu_Skr_Von_Kreditoren, faktoren.Neu_Skr_Bis_Kreditoren,
                                                faktoren.KrWechselAktiv, faktoren.Multiplikator_Sachkonten)

                        stammBuchungen.KontenblattGegenkonto(stammBuchungen.AltGegenkonto, stammBuchungen.BETRAG, faktoren)
                        ' Only postings whose fiscal month lies from PeriodeVon to PeriodeBis,
                        ' both inclusive, are kept; for example, with 1 to 6 the month 07 is
                        ' dropped. The check comes last, so errors in rows outside the period are
                        ' still reported.
                        If Convert.ToInt32(stammBuchungen.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(stammBuchungen.WjMonat) * 1 <= faktoren.PeriodeBis Then
                            ListeBuchung.Add(stammBuchungen)
                        End If

                    Catch ex As Exception
                        Dim Meldung As DialogResult
                        Meldung = MessageBox.Show("Fehler bei BuchungID: " & CsvCurrentRow(0) & vbNewLine & ex.Message,
                                      "Hinweis Buchungen",
                                      MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        ' Cancel leaves the whole method, including any further Kontenliste files.
                        If Meldung = DialogResult.OK Then
                        Else
                            If Meldung = DialogResult.Cancel Then Exit Sub
                        End If
                    End Try
                Loop
            End Using
        Next
    End Sub

    Private Sub OpEinlesen(ByVal ListeOriginalOffenePosten As List(Of String))
        Dim stammOffenerPosten As Parameter.OffenerPosten = Nothing
        ' Starts at 0; the header is skipped by the ID check below instead.
        For a = 0 To ListeOriginalOffenePosten.Count - 1
            Dim rowFieldStringOffenePosten As String
            Dim sst_OpKtoKennzeichen As String
            Dim CsvZeileSplit() As String
            Try
                Dim csvStrReader As New IO.StringReader(ListeOriginalOffenePosten.Item(a))
                Dim csvTextFieldParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvStrReader)
                csvTextFieldParser.Delimiters = {";"}
                csvTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                csvTextFieldParser.HasFieldsEnclosedInQuotes = True
                CsvZeileSplit = csvTextFieldParser.ReadFields()
                csvTextFieldParser.Dispose()
                csvTextFieldParser = Nothing
                csvStrReader.Dispose()
                csvStrReader = Nothing
            Catch ex As Exception
                Dim csvStrReader As New IO.StringReader(ListeOriginalOffenePosten.Item(a))
                Dim csvTextFieldParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvStrReader)
                csvTextFieldParser.Delimiters = {";"}
                csvTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
                csvTextFieldParser.HasFieldsEnclosedInQuotes = False
                CsvZeileSplit = csvTextFieldParser.ReadFields()
                csvTextFieldParser.Dispose()
                csvTextFieldParser = Nothing
                csvStrReader.Dispose()
                csvStrReader = Nothing
            End Try
            If Not stammOffenerPosten Is Nothing Then stammOffenerPosten = Nothing
            stammOffenerPosten = New Parameter.OffenerPosten
            Try
                ' Any row whose first column contains ID is treated as a header and skipped.
                If CsvZeileSplit(0).Contains("ID") Then Continue For
                stammOffenerPosten.SATZART = "B"
                stammOffenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu
                rowFieldStringOffenePosten = CsvZeileSplit(2)
                stammOffenerPosten.KONTO = krUmleitungImport.KonverterKonto(rowFieldStringOffenePosten,
                                                                 faktoren.KrWechselAktiv)

                ' Classification multiplies the old number from column 2 by
                ' Alt_Skr_Laenge_Personenkonten, whereas KontenEinlesen uses
                ' Multiplikator_Personenkonten.
                If rowFieldStringOffenePosten * faktoren.Alt_Skr_Laenge_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren And rowFieldStringOffenePosten * faktoren.Alt_Skr_Laenge_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren Then
                    sst_OpKtoKennzeichen = "D"
                Else
                    If rowFieldStringOffenePosten * faktoren.Alt_Skr_Laenge_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren And rowFieldStringOffenePosten * faktoren.Alt_Skr_Laenge_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren Then
                        sst_OpKtoKennzeichen = "K"
                    Else
                        sst_OpKtoKennzeichen = "S"
                    End If
                End If

                If sst_OpKtoKennzeichen = "S" Then
                    stammOffenerPosten.KontoNummernErweiternOpSachKto(
                                     faktoren.KrWechselAktiv, stammOffenerPosten.KONTO,
                                     faktoren.Multiplikator_Sachkonten)
                    stammOffenerPosten.KONTO = stammOffenerPosten.KONTO
                Else
                    If sst_OpKtoKennzeichen = "D" Or sst_OpKtoKennzeichen = "K" Then
                        stammOffenerPosten.KontoNummernErweiternOpPersKto(
                                        faktoren.KrWechselAktiv, stammOffenerPosten.KONTO,
                                        faktoren.Multiplikator_Personenkonten)
                        stammOffenerPosten.KONTO = stammOffenerPosten.KONTO
                    End If
                End If
                stammOffenerPosten.BELEGDATUM = CsvZeileSplit(5)
                stammOffenerPosten.BELEGNR = CsvZeileSplit(6)
                stammOffenerPosten.BELEGNR2 = CsvZeileSplit(4)
                stammOffenerPosten.BETRAG = CsvZeileSplit(11)
                stammOffenerPosten.WaehrungsSchluessel = CsvZeileSplit(13)
                stammOffenerPosten.MahnDatum = CsvZeileSplit(14)
                stammOffenerPosten.Mahnstufe = CsvZeileSplit(15)
                stammOffenerPosten.BUCHUNGSTEXT = CsvZeileSplit(18)
                ' The booking date is the day of the import run, and every item gets the key 90.
                stammOffenerPosten.BUCHUNGSDATUMTAG = Today
                stammOffenerPosten.FaelligkeitsDatum = CsvZeileSplit(8)
                stammOffenerPosten.BUCHUNGSSL = "90"

                ' An item with a zero amount is dropped before it reaches any list.
                If stammOffenerPosten.BETRAG = 0 Then Continue For
                ' The converted number chooses the range and the clearing account set as
                ' GEGENKONTO. Ranges are tested in the order debtors, creditors, general ledger,
                ' each inclusive at both ends.
                If CDbl(stammOffenerPosten.KONTO) >= faktoren.Neu_Skr_Von_Debitoren And CDbl(stammOffenerPosten.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren Then
                    stammOffenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren
                    ListeAddOpDebitoren.Add(stammOffenerPosten)
                Else
                    If CDbl(stammOffenerPosten.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren And CDbl(stammOffenerPosten.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren Then
                        stammOffenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren
                        ListeAddOpKreditoren.Add(stammOffenerPosten)
                    Else
                        If CDbl(stammOffenerPosten.KONTO) >= faktoren.Neu_Skr_Von_Sachkonten And CDbl(stammOffenerPosten.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten Then
                            stammOffenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten
                            ListeAddOpSachkonten.Add(stammOffenerPosten)
                        End If
                    End If
                End If
                ' Every item that gets this far goes into ListeOffenePosten. That includes an item
                ' outside all three ranges, which gets no GEGENKONTO from this method.
                ListeOffenePosten.Add(stammOffenerPosten)
            Catch ex As Exception
                Dim Meldung As DialogResult
                Meldung = MessageBox.Show("Fehler bei Konto: " & If(CsvZeileSplit IsNot Nothing AndAlso CsvZeileSplit.Length > 2, CsvZeileSplit(2), "") & vbNewLine & ex.Message,
                                          "Hinweis Offene Posten",
                                          MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Meldung = DialogResult.OK Then
                Else
                    ' Cancel ends the loop, and with it the method.
                    If Meldung = DialogResult.Cancel Then Exit For
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Searches the link rows linearly for the row whose first field equals BuchungssatzID. It must
    ''' run after that field is set for the current posting.
    ''' </summary>
    Private Sub BelegLinkFinden(ByVal ListeBelege As List(Of String))
        Dim rowID As String
        Dim Beleglink As String
        Dim CsvZeileSplit() As String
        For a = 0 To ListeBelege.Count - 1
            CsvZeileSplit = Split(ListeBelege.Item(a), ";")
            rowID = CsvZeileSplit(0)
            ' Every row in the list has 39 or 40 fields, so the last field is always read.
            Select Case CsvZeileSplit.Length
                Case 39
                    Beleglink = CsvZeileSplit(39 - 1)
                Case 40
                    Beleglink = CsvZeileSplit(40 - 1)
            End Select
            ' The first matching row decides. The helper for the first document option equal to 1
            ' sets buchung.BELEGLINK and the search stops, so later rows with the same ID are
            ' ignored. A row with a different ID clears buchung.BELEGLINK.
            If BuchungssatzID = rowID Then
                TempBeleglink = Beleglink
                If TempBeleglink = "" Then Exit For
                If faktoren.Dokumente_Filesystem = 1 Then
                    BeleglinkFileSystemErmitteln(TempBeleglink)
                    Exit Sub
                ElseIf faktoren.Dokumente_SBA = 1 Then
                    BeleglinkSbaErmitteln(TempBeleglink)
                    Exit Sub
                ElseIf faktoren.Dokumente_Docuware = 1 Then
                    BeleglinkDocuwareErmitteln(TempBeleglink)
                    Exit Sub
                Else
                    Exit For
                End If
            Else
                buchung.BELEGLINK = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reduces the stored link to its file name and, for Addison, builds a file URL into the
    ''' target's Belege folder. The parameter shadows the class field of the same name.
    ''' </summary>
    Private Sub BeleglinkFileSystemErmitteln(TempBeleglink)
        PathBelegeOriginal = Path.Combine(PathAkteImport, "Dokumente", faktoren.Mandant_Nummer_Alt)
        ' The new client number is trimmed on faktoren itself, so every later use sees the trimmed
        ' value.
        faktoren.Mandant_Nummer_Neu = Trim(faktoren.Mandant_Nummer_Neu)
        buchung.BELEGLINK = TempBeleglink
        ' Every occurrence of the old client number is removed, then Dokumente\ and then all
        ' backslashes. Example: with old number 4711, Dokumente\4711\R1.pdf becomes
        ' Dokumente\\R1.pdf, then \R1.pdf, then R1.pdf. The client number is also cut out of any
        ' file name that contains it.
        buchung.BELEGLINK = Replace(buchung.BELEGLINK, faktoren.Mandant_Nummer_Alt, "").Replace("Dokumente\", "").Replace("\", "")
        If faktoren.ZalvoVo = "Addison" Then
            ' PathAddisonDaten is joined without a separator, so it has to end with a backslash
            ' for the path to be well formed.
            buchung.BELEGLINK = "file://" & faktoren.PathAddisonDaten & faktoren.Mandant_Nummer_Neu & "\Belege\" & buchung.BELEGLINK
        ElseIf faktoren.ZalvoVo = "Akte" Then
            buchung.BELEGLINK = buchung.BELEGLINK
        End If
    End Sub

    ''' <summary>
    ''' Applies the same reduction to a file name for Addison and Akte; for any other target the
    ''' link stays as read.
    ''' </summary>
    Private Sub BeleglinkSbaErmitteln(TempBeleglink)
        PathBelegeOriginal = Path.Combine(PathAkteImport, "Dokumente", faktoren.Mandant_Nummer_Alt)
        faktoren.Mandant_Nummer_Neu = Trim(faktoren.Mandant_Nummer_Neu)
        buchung.BELEGLINK = TempBeleglink
        If faktoren.ZalvoVo = "Addison" Then
            buchung.BELEGLINK = Replace(buchung.BELEGLINK, faktoren.Mandant_Nummer_Alt, "").Replace("Dokumente\", "").Replace("\", "")
        ElseIf faktoren.ZalvoVo = "Akte" Then
            buchung.BELEGLINK = Replace(buchung.BELEGLINK, faktoren.Mandant_Nummer_Alt, "").Replace("Dokumente\", "").Replace("\", "")
        End If
    End Sub

    Private Sub BeleglinkDocuwareErmitteln(TempBeleglink)
    End Sub

    ''' <summary>
    ''' Documents are copied only if the Dokumente folder exists under PathAkteImport. The
    ''' copied files are the lists taken from every journal's folder.
    ''' </summary>
    Sub DateienErstellen()
        ' The exporter is chosen by the target name held in ZalvoVo.
        Dim ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)
        'Dokumente kopieren
        If Directory.Exists(Path.Combine(PathAkteImport, "Dokumente", faktoren.Mandant_Nummer_Alt)) Then
            buchung.BelegeKopieren(faktoren, ListeOriginalBelege)
        End If
        ' The chart of accounts is passed as a new object, and asset, investment and client master
        ' data as new empty lists, so only accounts, balances, postings and open items are
        ' exported. Open items go out through ListeOffenePosten only; the per-class OP lists are
        ' not passed.
        ausgabe.DoExport(faktoren, New Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten,
                                 ListeStammDebitoren, ListeStammKreditoren, ListeBuchung,
                                 ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten,
                                 ListeOffenePosten, New List(Of Parameter.Wirtschaftsgut), New List(Of Parameter.Inventarentwicklung), New List(Of Parameter.InventarBewegung), New List(Of Parameter.Investitionsabzugsbetrag), New List(Of Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of Parameter.InvAhkAbzInv), New List(Of Parameter.Mandantenstamm))
    End Sub
End Class
