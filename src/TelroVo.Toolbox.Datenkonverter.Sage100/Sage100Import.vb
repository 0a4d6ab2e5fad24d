' Reads the CSV export files found under the configured import folder and turns their rows into
' account master data, postings, monthly balances and open items, which it then hands to an
' exporter. FaktorenImportieren has to run first, because every reader takes paths, selection
' flags, account lengths and multipliers from the shared faktoren object. OrdnerAuslesen clears
' all public result lists and passes each matching file to its reader. The bank and address
' readers fill class-level DataTables that KontoKorrentEinlesen later looks up by address ID, so
' the order of the file loops matters. DateienErstellen sends the filled lists to the output that
' faktoren.ZalvoVo selects. When a row fails, a dialog appears: OK skips that row and Cancel ends
' that reader's loop.
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter
Imports System.Globalization

Public Class Sage100Import

#Region "Initialisierungen"

    ''' <summary>
    ''' Converts each old account number to a new one through KonverterKonto. Every reader calls it,
    ''' so personal accounts, ledger accounts, postings, balances and open items all use the same
    ''' mapping. The field is public, so it can be set up before OrdnerAuslesen runs.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only by BuchungenEinlesen, and only when faktoren.SkipKonten_Buchungen is set. If its
    ''' check returns "0" for an account, that posting row is dropped before any further conversion.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport

    ''' <summary>
    ''' Holds the settings that every reader takes its values from. Until FaktorenImportieren
    ''' replaces it, it is a default-constructed Faktoren.
    ''' </summary>
    Dim faktoren As New Faktoren

    ' Hilfs-DataTable wichtige Spalten
    Private DtlAdressen As New DataTable
    ''' <summary>
    ''' The helper tables live as long as the import object. Their columns are created on the first
    ''' read only, and their rows are cleared at the start of each read that fills them.
    ''' DtlAdressenBank is filled by BankenEinlesen and read by KonverterBanken, and column 0 holds
    ''' the address ID that both use as the lookup key.
    ''' </summary>
    Private DtlAdressenBank As New DataTable
    ''' <summary>
    ''' Holds one account number and account type per balance row. DoppelteEntfernenKontenliste
    ''' reduces it to one row per account, and SaldenlistenEinlesen then walks it to build one Saldo
    ''' per account.
    ''' </summary>
    Private DtlKontenListeEinfach As New DataTable


    ' Kontenliste
    Public ListeStammDebitoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Filled by KontoKorrentEinlesen with the rows whose type field is "K", then sorted by the
    ''' numeric value of KONTO.
    ''' </summary>
    Public ListeStammKreditoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Filled by KontenEinlesen. A ledger account that carries a sub-account part keeps only its
    ''' main number here, with empty names.
    ''' </summary>
    Public ListeStammSachkonten As New List(Of Sachkonto)
    ''' <summary>
    ''' Receives an entry only when UnterkontoSachkontoErmitteln has marked the object with
    ''' SATZARTUKTO "UK", which happens for account numbers that split at a dot into exactly two
    ''' parts.
    ''' </summary>
    Public ListeStammUnterkonten As New List(Of Unterkonto)

    ' Saldenliste
    Public ListeSaldenDebitoren As New List(Of Saldo)
    ''' <summary>
    ''' The three balance lists are filled by the second pass of SaldenlistenEinlesen, split by
    ''' account type 1, 2 and 3, and sorted by numeric KONTO.
    ''' </summary>
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)

    ' Buchungsliste
    Public ListeBuchung As New List(Of Buchung)

    ' Offene Posten
    Public ListeAddOpDebitoren As New List(Of Common.Parameter.OffenerPosten)
    ''' <summary>
    ''' Creditor open items. OffenPostenEinlesen negates their BETRAG before adding them.
    ''' </summary>
    Public ListeAddOpKreditoren As New List(Of Common.Parameter.OffenerPosten)
    ''' <summary>
    ''' Open items whose account starts with neither "D" nor "K" are collected here.
    ''' </summary>
    Public ListeAddOpSachkonten As New List(Of Common.Parameter.OffenerPosten)
    ''' <summary>
    ''' Receives every open item that is added to one of the three lists above, as the same object.
    ''' Of all the open-item lists, only this combined one is passed on by DateienErstellen.
    ''' </summary>
    Public ListeOffenePosten As New List(Of Common.Parameter.OffenerPosten)

#End Region

    ''' <summary>
    ''' Only the first element of the list is used, and any further elements are ignored. An empty
    ''' list makes the index access throw ArgumentOutOfRangeException. Call this before
    ''' OrdnerAuslesen, or the readers work with default settings.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        faktoren = ListeFaktoren(0)
    End Sub

    ''' <summary>
    ''' Searches faktoren.Path_Import and all of its subfolders, in a fixed order: bank data,
    ''' addresses, Kontokorrent, ledger accounts, and finally postings, balances and open items.
    ''' Each file type is read only when its selection flag in faktoren is set, and the status bar
    ''' label names the step in progress.
    ''' </summary>
    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)
        Dim dateiSage100AdressenBank As IO.FileInfo
        Dim dateiSage100Adressen As IO.FileInfo
        Dim dateiSage100Kontokorrent As IO.FileInfo
        Dim dateiSage100Sachkonto As IO.FileInfo
        Dim dateiSage100Buchung As IO.FileInfo
        Dim ListeKonten As New List(Of String)
        Dim ListeStammdaten As New List(Of String)
        Dim ListeKonzernumleitung As New List(Of String)
        Dim ListeOriginalOffenePostenHauptsatz As New List(Of String)
        Dim ListeOriginalOffenePostenNebensatz As New List(Of String)
        Dim ListeOriginalBuchung As New List(Of String)
        Dim ListeOriginalAdressenBank As New List(Of String)
        Dim ListeOriginalSaldenliste As New List(Of String)


        ' The result lists are cleared so that a repeated run does not append to the previous one.
        ' The helper DataTables are not reset here; each of them is cleared inside the reader that
        ' fills it.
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

        ' GetFiles uses the file name as its pattern and searches every subfolder, so several
        ' matching files are each passed to BankenEinlesen in turn. Because that method clears
        ' DtlAdressenBank first, only the file read last remains in the table.
        For Each KhkBankverbindungEnd As String In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "khkbankverbindungend.csv".ToLower)
            dateiSage100AdressenBank = New IO.FileInfo(KhkBankverbindungEnd)
            ' Bank data is needed only for personal accounts, so it is loaded only when debtors or
            ' creditors are selected. The loop over the files still runs otherwise, but it does
            ' nothing.
            If faktoren.Chk_Debitoren Or faktoren.Chk_Kreditoren Then
                statusBar.SetTsLabel1("Banken")
                ' DoEvents lets the label repaint before the synchronous read blocks the UI
                ' thread.
                Application.DoEvents()
                Dim pfadSageAdressenBank As String
                pfadSageAdressenBank = dateiSage100AdressenBank.ToString()

                Try
                    ' Each file is read completely into memory with Encoding.Default. The Try
                    ' covers both the read and the reader call, so any exception that escapes
                    ' BankenEinlesen shows the same "file in use" message as a locked file.
                    ListeOriginalAdressenBank = System.IO.File.ReadAllLines(pfadSageAdressenBank, System.Text.Encoding.Default).ToList()
                    BankenEinlesen(ListeOriginalAdressenBank)
                Catch ex As Exception
                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Bankenstamm Sage 100", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Next


        ' Must run after the bank loop, because AdressenEinlesen copies bank fields out of
        ' DtlAdressenBank through KonverterBanken for each address.
        For Each KhkAdressen As String In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "khkadressen.csv".ToLower)
            dateiSage100Adressen = New IO.FileInfo(KhkAdressen)
            If faktoren.Chk_Debitoren Or faktoren.Chk_Kreditoren Then
                statusBar.SetTsLabel1("Adressen")
                Application.DoEvents()
                Dim pfadSageAdressen As String
                pfadSageAdressen = dateiSage100Adressen.ToString()

                Try
                    ListeStammdaten = System.IO.File.ReadAllLines(pfadSageAdressen, System.Text.Encoding.Default).ToList()
                    AdressenEinlesen(ListeStammdaten)
                Catch ex As Exception
                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Adressen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Next

        ' Must run after the address loop, because KontoKorrentEinlesen fills the name and address
        ' of each personal account from DtlAdressen through KonverterAdressen.
        For Each KhkKontokorrent As String In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "khkkontokorrent.csv".ToLower)
            dateiSage100Kontokorrent = New IO.FileInfo(KhkKontokorrent)
            If faktoren.Chk_Debitoren Or faktoren.Chk_Kreditoren Then
                statusBar.SetTsLabel1("Kontokorrent")
                Application.DoEvents()
                Dim pfadSageKontokorrent As String
                pfadSageKontokorrent = dateiSage100Kontokorrent.ToString()

                Try
                    ListeKonzernumleitung = System.IO.File.ReadAllLines(pfadSageKontokorrent, System.Text.Encoding.Default).ToList()
                    KontoKorrentEinlesen(ListeKonzernumleitung)
                Catch ex As Exception
                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kontokorrent", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Next

        ' Ledger accounts depend only on Chk_Sachkonten and need none of the helper tables.
        For Each KhkSachkonten As String In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "khksachkonten.csv".ToLower)
            dateiSage100Sachkonto = New IO.FileInfo(KhkSachkonten)
            If faktoren.Chk_Sachkonten Then
                statusBar.SetTsLabel1("Konten")
                Application.DoEvents()
                Dim pfadSageSachkonto As String
                pfadSageSachkonto = dateiSage100Sachkonto.ToString()

                Try
                    ListeKonten = System.IO.File.ReadAllLines(pfadSageSachkonto, System.Text.Encoding.Default).ToList()
                    KontenEinlesen(ListeKonten)
                Catch ex As Exception
                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Konten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Next

        ' The last three file types are found by scanning every CSV file under the import folder
        ' and comparing the lowercase file name. Select Case True runs the first Case whose
        ' comparison is True, and any other file name matches no Case.
        For Each sDatei As String In FileIO.FileSystem.GetFiles(faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            dateiSage100Buchung = New IO.FileInfo(sDatei)

            Select Case True
                Case dateiSage100Buchung.Name.ToLower.Equals("khkbuchungsjournal.csv")
                    If faktoren.Chk_Buchungen Then
                        statusBar.SetTsLabel1("Buchungen")
                        Application.DoEvents()
                        Dim pfadSageBuchung As String
                        pfadSageBuchung = dateiSage100Buchung.ToString()

                        Try
                            ListeOriginalBuchung = System.IO.File.ReadAllLines(pfadSageBuchung, System.Text.Encoding.Default).ToList()
                            BuchungenEinlesen(ListeOriginalBuchung)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case dateiSage100Buchung.Name.ToLower.Equals("khkkontenumsatz.csv")
                    If faktoren.Chk_Saldenlisten Then
                        statusBar.SetTsLabel1("Saldenlisten")
                        Application.DoEvents()
                        Dim pfadSageSaldenliste As String
                        pfadSageSaldenliste = dateiSage100Buchung.ToString()

                        Try
                            ListeOriginalSaldenliste = System.IO.File.ReadAllLines(pfadSageSaldenliste, System.Text.Encoding.Default).ToList()
                            SaldenlistenEinlesen(ListeOriginalSaldenliste)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If

                Case dateiSage100Buchung.Name.ToLower.Equals("khkophauptsatz.csv")
                    If faktoren.Chk_OpListen Then
                        statusBar.SetTsLabel1("Offene Posten")
                        Application.DoEvents()
                        Dim pfadSageOpHauptsaetze As String
                        pfadSageOpHauptsaetze = dateiSage100Buchung.ToString()
                        Dim pfadSageOpHauptsaetzeNeben As String
                        ' The Nebensatz file is expected in the same folder as the Hauptsatz file.
                        ' If it is missing, ReadAllLines throws and the open items of that folder
                        ' are skipped with the message below.
                        pfadSageOpHauptsaetzeNeben = System.IO.Path.Combine(dateiSage100Buchung.Directory.ToString(), "khkopnebensatz.csv".ToLower)

                        Try
                            ListeOriginalOffenePostenHauptsatz = System.IO.File.ReadAllLines(pfadSageOpHauptsaetze, System.Text.Encoding.Default).ToList()
                            ListeOriginalOffenePostenNebensatz = System.IO.File.ReadAllLines(pfadSageOpHauptsaetzeNeben, System.Text.Encoding.Default).ToList()
                            OffenPostenEinlesen(ListeOriginalOffenePostenHauptsatz, ListeOriginalOffenePostenNebensatz)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Turns each bank connection row into one row of DtlAdressenBank. The connection number in
    ''' field 5 decides whether the data goes into the bank 1 or the bank 2 columns.
    ''' </summary>
    Private Sub BankenEinlesen(ListeOriginalAdressenBank As List(Of String))

        Dim sr As System.IO.StringReader
        Dim parser As Global.Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim stammPerson As New Personenkonto

        ' Rows are cleared on every call, but the columns are added only once, because the
        ' Contains check finds them on later calls.
        DtlAdressenBank.Rows.Clear()

        'Wenn noch keine Spaltenüberschriften angelegt sind -mit Spaltenüberschriften-
        If Not DtlAdressenBank.Columns.Contains("AdressID") Then
            With DtlAdressenBank
                .Columns.Add("AdressID", System.Type.GetType("System.String"))
                ' Bank 1
                .Columns.Add("BANKNAME1", System.Type.GetType("System.String"))
                .Columns.Add("BANKKONTO1", System.Type.GetType("System.String"))
                .Columns.Add("BLZ1", System.Type.GetType("System.String"))
                .Columns.Add("IBAN1", System.Type.GetType("System.String"))
                .Columns.Add("SWIFT1", System.Type.GetType("System.String"))
                ' Bank 2
                .Columns.Add("BANKNAME2", System.Type.GetType("System.String"))
                .Columns.Add("BANKKONTO2", System.Type.GetType("System.String"))
                .Columns.Add("BLZ2", System.Type.GetType("System.String"))
                .Columns.Add("IBAN2", System.Type.GetType("System.String"))
                .Columns.Add("SWIFT2", System.Type.GetType("System.String"))
            End With
        End If


        ' Starts at 1 to skip the header line. For an empty list or a header-only list, the upper
        ' bound is at most 0, so the loop does not run.
        For n = 1 To ListeOriginalAdressenBank.Count - 1

            ' Ohne Überschrift

            Dim cells() As String
            Dim AdressID As String = ""

            ' A new Personenkonto is created for each row, so bank fields of the previous row
            ' cannot leak into this one.
            If stammPerson IsNot Nothing Then stammPerson = Nothing
            stammPerson = New Personenkonto
            ' The first attempt honours quoted fields and strips their quotes. If a line has
            ' malformed quotes, TextFieldParser throws and the Catch parses the line again without
            ' quote handling. In that case quote characters stay inside the fields, which is why
            ' later steps remove Chr(34). A blank line gives Nothing, and the first index into
            ' cells then fails into the row dialog.
            Try
                'Zeilen in Hauptlisten aufsplitten mit String Reader in das StringArray cells
                sr = New System.IO.StringReader(ListeOriginalAdressenBank(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            Catch ex As Exception
                sr = New System.IO.StringReader(ListeOriginalAdressenBank(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            End Try

            Try

                ' Adressdaten abholen
                AdressID = Replace(cells(2), Chr(34), "")

                ' The value is a string compared with Integer cases, so VB converts it to a
                ' number. "1" matches Case 1, a non-numeric value throws into the row dialog, and
                ' any other number sets no bank fields. The row is still added, and its unset
                ' fields become DBNull in the table.
                Dim IndikatorBankverbindung = Replace(cells(5), Chr(34), "")

                Select Case IndikatorBankverbindung
                    Case 1
                        ' The raw field is copied first, and the quotes are removed only when it
                        ' is not empty. An empty field therefore stays "", and a field such as
                        ' "Bank A" with its quotes becomes Bank A.
                        stammPerson.BANKNAME1 = cells(11)
                        If stammPerson.BANKNAME1 <> "" Then
                            stammPerson.BANKNAME1 = Replace(cells(11), Chr(34), "")
                        End If

                        stammPerson.BANKKONTO1 = cells(8)
                        If stammPerson.BANKKONTO1 <> "" Then
                            stammPerson.BANKKONTO1 = Replace(cells(8), Chr(34), "")
                        End If

                        stammPerson.BLZ1 = cells(9)
                        If stammPerson.BLZ1 <> "" Then
                            stammPerson.BLZ1 = Replace(cells(9), Chr(34), "")
                        End If

                        stammPerson.IBAN1 = cells(10)
                        If stammPerson.IBAN1 <> "" Then
                            stammPerson.IBAN1 = Replace(cells(10), Chr(34), "")
                        End If

                        stammPerson.SWIFT1 = cells(13)
                        If stammPerson.SWIFT1 <> "" Then
                            stammPerson.SWIFT1 = Replace(cells(13), Chr(34), "")
                        End If

                        ' A connection 1 row fills bank 2 with single spaces instead of leaving it
                        ' Nothing. Spaces are not DBNull, so KonverterBanken copies them over
                        ' whatever bank 2 data it holds at that point.
                        stammPerson.BANKNAME2 = " "
                        stammPerson.BANKKONTO2 = " "
                        stammPerson.BLZ2 = " "
                        stammPerson.IBAN2 = " "
                        stammPerson.SWIFT2 = " "

                    ' A connection 2 row leaves the bank 1 fields at Nothing. They are stored as
                    ' DBNull, so KonverterBanken keeps the bank 1 values taken from an earlier row
                    ' for the same address.
                    Case 2
                        stammPerson.BANKNAME2 = cells(11)
                        If stammPerson.BANKNAME2 <> "" Then
                            stammPerson.BANKNAME2 = Replace(cells(11), Chr(34), "")
                        End If

                        stammPerson.BANKKONTO2 = cells(8)
                        If stammPerson.BANKKONTO2 <> "" Then
                            stammPerson.BANKKONTO2 = Replace(cells(8), Chr(34), "")
                        End If

                        stammPerson.BLZ2 = cells(9)
                        If stammPerson.BLZ2 <> "" Then
                            stammPerson.BLZ2 = Replace(cells(9), Chr(34), "")
                        End If

                        stammPerson.IBAN2 = cells(10)
                        If stammPerson.IBAN2 <> "" Then
                            stammPerson.IBAN2 = Replace(cells(10), Chr(34), "")
                        End If

                        stammPerson.SWIFT2 = cells(13)
                        If stammPerson.SWIFT2 <> "" Then
                            stammPerson.SWIFT2 = Replace(cells(13), Chr(34), "")
                        End If
                End Select

                ' DataTable befüllen
                Call DtlAdressenBank.Rows.Add _
                (AdressID, stammPerson.BANKNAME1, stammPerson.BANKKONTO1, stammPerson.BLZ1, stammPerson.IBAN1, stammPerson.SWIFT1, stammPerson.BANKNAME2, stammPerson.BANKKONTO2, stammPerson.BLZ2, stammPerson.IBAN2, stammPerson.SWIFT2)

            Catch ex As Exception
                ' OK continues with the next line. Cancel leaves the loop, and the rows added so
                ' far stay in DtlAdressenBank.
                Select Case MessageBox.Show("Fehler bei AdressID: " & AdressID & vbCrLf & ex.Message, "Hinweis Bankenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Builds DtlAdressen with one row per address. It combines the address fields of the file with
    ''' the bank fields already stored in DtlAdressenBank for the same ID.
    ''' </summary>
    Private Sub AdressenEinlesen(ListeOriginalAdressen As List(Of String))

        Dim sr As System.IO.StringReader
        Dim parser As Global.Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim stammPerson As New Personenkonto

        ' As with the bank table, the rows are cleared on each call and the columns are created
        ' only on the first call.
        DtlAdressen.Rows.Clear()

        'Wenn noch keine Spaltenüberschriften angelegt sind -mit Spaltenüberschriften-
        If Not DtlAdressen.Columns.Contains("AdressID") Then
            With DtlAdressen
                .Columns.Add("AdressID", System.Type.GetType("System.String"))
                'Adressdaten
                .Columns.Add("Kurzbezeichnung", System.Type.GetType("System.String"))
                .Columns.Add("Anrede", System.Type.GetType("System.String"))
                .Columns.Add("Bez1", System.Type.GetType("System.String"))
                .Columns.Add("Bez2", System.Type.GetType("System.String"))
                .Columns.Add("Strasse", System.Type.GetType("System.String"))
                .Columns.Add("Land", System.Type.GetType("System.String"))
                .Columns.Add("Plz", System.Type.GetType("System.String"))
                .Columns.Add("Ort", System.Type.GetType("System.String"))
                .Columns.Add("Tel1", System.Type.GetType("System.String"))
                .Columns.Add("Fax", System.Type.GetType("System.String"))
                .Columns.Add("Mobil", System.Type.GetType("System.String"))
                .Columns.Add("Email", System.Type.GetType("System.String"))
                .Columns.Add("Url", System.Type.GetType("System.String"))
                .Columns.Add("Sprache", System.Type.GetType("System.String"))
                ' Bank 1
                .Columns.Add("BANKNAME1", System.Type.GetType("System.String"))
                .Columns.Add("BANKKONTO1", System.Type.GetType("System.String"))
                .Columns.Add("BLZ1", System.Type.GetType("System.String"))
                .Columns.Add("IBAN1", System.Type.GetType("System.String"))
                .Columns.Add("SWIFT1", System.Type.GetType("System.String"))
                ' Bank 2
                .Columns.Add("BANKNAME2", System.Type.GetType("System.String"))
                .Columns.Add("BANKKONTO2", System.Type.GetType("System.String"))
                .Columns.Add("BLZ2", System.Type.GetType("System.String"))
                .Columns.Add("IBAN2", System.Type.GetType("System.String"))
                .Columns.Add("SWIFT2", System.Type.GetType("System.String"))
            End With
        End If


        ' Skips the header line, as every reader of this class does.
        For n = 1 To ListeOriginalAdressen.Count - 1

            Dim cells() As String
            Dim AdressID As String = ""

            If stammPerson IsNot Nothing Then stammPerson = Nothing
            stammPerson = New Personenkonto
            Try
                'Zeilen in Hauptlisten aufsplitten mit String Reader in das StringArray cells
                sr = New System.IO.StringReader(ListeOriginalAdressen(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            Catch ex As Exception
                sr = New System.IO.StringReader(ListeOriginalAdressen(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            End Try

            Try

                ' Adressdaten abholen
                AdressID = Replace(cells(0), Chr(34), "")

                ' Only the address ID is unquoted explicitly. The other fields lose their quotes
                ' only through the quote-aware parse, so after the fallback parse they keep them.
                stammPerson.KURZBEZ = cells(3)
                stammPerson.ANREDE = cells(4)
                stammPerson.BEZEICHNUNG = cells(5)
                stammPerson.BEZEICHNUNG2 = cells(6)
                stammPerson.STRASSE = cells(8)
                stammPerson.LAND = cells(9)
                stammPerson.PLZ = cells(10)
                stammPerson.ORT = cells(11)
                stammPerson.TELEFON1 = cells(18)
                stammPerson.TELEFAX = cells(19)
                stammPerson.MOBIL = cells(20)
                stammPerson.EMAIL = cells(21)
                stammPerson.WEBADRESSE = cells(22)
                ' After the plain fields, KonverterBanken copies bank data for the same ID, which
                ' requires BankenEinlesen to have run before. The row added next therefore carries
                ' both the address and the bank columns.
                stammPerson.SPRACHSCHLUESSEL = cells(24)

                ' Bankdaten abholen KonverterBanken
                KonverterBanken(AdressID, stammPerson)

                ' DataTable befüllen
                Call DtlAdressen.Rows.Add _
                (AdressID, stammPerson.KURZBEZ, stammPerson.ANREDE, stammPerson.BEZEICHNUNG, stammPerson.BEZEICHNUNG2, stammPerson.STRASSE, stammPerson.LAND, stammPerson.PLZ, stammPerson.ORT, stammPerson.TELEFON1, stammPerson.TELEFAX, stammPerson.MOBIL, stammPerson.EMAIL, stammPerson.WEBADRESSE, stammPerson.SPRACHSCHLUESSEL, stammPerson.BANKNAME1, stammPerson.BANKKONTO1, stammPerson.BLZ1, stammPerson.IBAN1, stammPerson.SWIFT1, stammPerson.BANKNAME2, stammPerson.BANKKONTO2, stammPerson.BLZ2, stammPerson.IBAN2, stammPerson.SWIFT2)

            Catch ex As Exception
                ' OK skips the faulty address, and Cancel stops building the table with the rows
                ' read so far.
                Select Case MessageBox.Show("Fehler bei AdressID: " & AdressID & vbCrLf & ex.Message, "Hinweis Adressaufbereitung", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Personenkontenstamm
    ''' </summary>
    ''' <param name="ListeOriginalKontokorrent">Kontokorrent Liste Originals</param>
    Private Sub KontoKorrentEinlesen(ListeOriginalKontokorrent As List(Of String))

        ' Builds the debtor and creditor master records. It normalises and prefixes the old
        ' account number, maps it to the new one, takes payment fields according to the row width,
        ' adds the address from DtlAdressen, and sorts both lists at the end.
        Dim sr As System.IO.StringReader
        Dim parser As Global.Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim stammPerson As New Personenkonto

        For n = 1 To ListeOriginalKontokorrent.Count - 1

            Dim cells() As String
            Dim AdressID As String = ""
            ' Holds the type field of the row. "D" or "K" chooses both the digit prefix for short
            ' numbers and the target list.
            Dim SachPer = ""

            If stammPerson IsNot Nothing Then stammPerson = Nothing
            stammPerson = New Personenkonto
            Try
                'Zeilen in Hauptlisten aufsplitten mit String Reader in das StringArray cells
                sr = New System.IO.StringReader(ListeOriginalKontokorrent(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            Catch ex As Exception
                sr = New System.IO.StringReader(ListeOriginalKontokorrent(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            End Try

            Try

                ' Kontendaten abholen
                AdressID = Replace(cells(5), Chr(34), "")
                ' Rows whose address ID is empty or not numeric are skipped silently, without a
                ' dialog.
                If Not IsNumeric(AdressID) Then Continue For

                stammPerson.SATZART = "K"
                stammPerson.MANDANT = faktoren.Mandant_Nummer_Neu
                stammPerson.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' Quotes and every letter D and K are removed, so an account field "D4711" becomes
                ' "4711" before the numeric conversion.
                stammPerson.AltKonto = Replace(cells(0), Chr(34), "")
                stammPerson.AltKonto = Replace(stammPerson.AltKonto, "D", "")
                stammPerson.AltKonto = Replace(stammPerson.AltKonto, "K", "")
                SachPer = Replace(cells(2), Chr(34), "")

                ' The round trip through Double removes leading zeros before the length check, so
                ' "01234" becomes "1234" and then "11234". A non-numeric value throws into the row
                ' dialog.
                stammPerson.AltKonto = CDbl(stammPerson.AltKonto) * 1

                ' Example with Alt_Skr_Laenge_Personenkonten = 5. "123456" is cut to "12345".
                ' "4711" of type "D" becomes "14711", and of type "K" it becomes "74711". A short
                ' number of any other type stays as it is.
                Dim laengeAltKonto = stammPerson.AltKonto.Length
                If laengeAltKonto > faktoren.Alt_Skr_Laenge_Personenkonten Then
                    stammPerson.AltKonto = stammPerson.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                ElseIf laengeAltKonto < faktoren.Alt_Skr_Laenge_Personenkonten Then
                    If SachPer = "D" Then
                        stammPerson.AltKonto = 1 & stammPerson.AltKonto
                    ElseIf SachPer = "K" Then
                        stammPerson.AltKonto = 7 & stammPerson.AltKonto
                    End If
                Else
                    stammPerson.AltKonto = stammPerson.AltKonto
                End If

                ' The converted account is the base for the extension call below. Both ListeStamm
                ' lists are later sorted by KONTO, which needs a value that Convert.ToInt64 can
                ' parse.
                stammPerson.KONTO = krUmleitungImport.KonverterKonto(stammPerson.AltKonto, faktoren.KrWechselAktiv)

                stammPerson.KontoNummernErweitern(faktoren.KrWechselAktiv, stammPerson.KONTO, faktoren.Multiplikator_Personenkonten)
                stammPerson.KURZBEZ = cells(4)

                stammPerson.EuLand = cells(11)
                stammPerson.USTID = cells(12)
                ' The number of fields tells which layout the row has. With 90, 91 or 92 fields,
                ' the dunning and payment fields sit at different indexes, and with any other
                ' count both default to 1. CInt throws for a non-numeric dunning field, which
                ' sends the row to the dialog.
                Select Case cells.Length
                    Case 90
                        stammPerson.MAHNKONTO = CInt(cells(24))
                        stammPerson.ZAHLUNGSART = cells(25)
                    Case 91
                        stammPerson.MAHNKONTO = CInt(cells(25))
                        stammPerson.ZAHLUNGSART = cells(26)
                    Case 92
                        stammPerson.MAHNKONTO = CInt(cells(27))
                        stammPerson.ZAHLUNGSART = cells(28)
                    Case Else
                        stammPerson.MAHNKONTO = 1
                        stammPerson.ZAHLUNGSART = 1
                End Select

                ' Adressdaten abholen KonverterAdressen
                KonverterAdressen(AdressID, stammPerson)

                ' A row whose type is neither "D" nor "K" goes through every step but is added to
                ' neither list.
                If SachPer = "D" Then
                    ListeStammDebitoren.Add(stammPerson)
                ElseIf SachPer = "K" Then
                    ListeStammKreditoren.Add(stammPerson)
                End If
            Catch ex As Exception
                ' Cancel leaves with Exit Sub. This also skips the sorting below, so the lists
                ' stay in file order.
                Select Case MessageBox.Show("Fehler bei AdressID: " & AdressID & vbCrLf & ex.Message, "Hinweis Kontokorrent", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try
        Next

        ' Liste sortieren
        ListeStammDebitoren = ListeStammDebitoren.OrderBy(Function(StammDebitoren) System.Convert.ToInt64(StammDebitoren.KONTO)).ToList
        ' The sort is outside any Try here. If KONTO is not numeric, the exception reaches the
        ' catch in OrdnerAuslesen and shows its "file in use" message.
        ListeStammKreditoren = ListeStammKreditoren.OrderBy(Function(StammKreditoren) System.Convert.ToInt64(StammKreditoren.KONTO)).ToList
    End Sub

    ''' <summary>
    ''' Builds the ledger account master data. It trims and maps each old account number, splits off
    ''' a sub-account part marked by a dot, and fills ListeStammSachkonten and
    ''' ListeStammUnterkonten.
    ''' </summary>
    Private Sub KontenEinlesen(ListeOriginalKonten As List(Of String))

        Dim sr As System.IO.StringReader
        Dim parser As Global.Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim stammKonto As New Sachkonto
        Dim stammUktos As New Unterkonto


        ' Both records are created again for every line, so a sub-account of one row cannot carry
        ' over to the next.
        For n = 1 To ListeOriginalKonten.Count - 1

            Dim cells() As String

            'Feldinhalte loeschen
            If stammKonto IsNot Nothing Then stammKonto = Nothing
            stammKonto = New Sachkonto
            'Feldinhalte loeschen
            If stammUktos IsNot Nothing Then stammUktos = Nothing
            stammUktos = New Unterkonto
            Try
                'Zeilen in Hauptlisten aufsplitten mit String Reader in das StringArray cells
                sr = New System.IO.StringReader(ListeOriginalKonten(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            Catch ex As Exception
                sr = New System.IO.StringReader(ListeOriginalKonten(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            End Try

            Try

                ' Kontendaten abholen
                stammKonto.SATZART = "K"
                stammKonto.MANDANT = faktoren.Mandant_Nummer_Neu
                stammKonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                'Alt-Konto ermitteln nur als Hilfsmerkmal
                stammKonto.AltKonto = Replace(cells(0), Chr(34), "")
                ' Quotes and the letter S are removed, and a number longer than
                ' Alt_Skr_Laenge_Sachkonten is cut to that length.
                stammKonto.AltKonto = Replace(stammKonto.AltKonto, "S", "")
                ' altes Konto auf AltLaengeSachkonten formatieren

                If stammKonto.AltKonto.Length > faktoren.Alt_Skr_Laenge_Sachkonten Then
                    stammKonto.AltKonto = stammKonto.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                Else
                    stammKonto.AltKonto = stammKonto.AltKonto
                End If

                ' Truncation happens before leading zeros are dropped, so the zeros count toward
                ' the length. With length 4, "012345" is cut to "0123" and then becomes 123. A
                ' value that is not numeric throws into the row dialog.
                stammKonto.AltKonto = Convert.ToInt64(stammKonto.AltKonto) * 1

                ' Neu ermitteln das Konto umsetzen
                stammKonto.KONTO = krUmleitungImport.KonverterKonto(stammKonto.AltKonto, faktoren.KrWechselAktiv)

                'Neue Konto Laenge ermitteln inkl. SK-/PK-Kennung
                stammKonto.KontoNummernErweitern(faktoren.KrWechselAktiv, stammKonto.KONTO, faktoren.Multiplikator_Sachkonten)

                stammKonto.KONTO = stammKonto.KONTO

                ' The name in field 2 is stored as both short name and full name. If the account
                ' turns out to be a sub-account, both are cleared again.
                stammKonto.KURZBEZ = cells(2)
                stammKonto.BEZEICHNUNG = cells(2)

                ' A mapped KONTO such as "1200.5" splits into main account "1200" and sub-account
                ' "5". The name then moves to the Unterkonto, and the Sachkonto keeps only "1200".
                ' A value with no dot, or with more than one, is left whole.
                Dim ktoUkto = Split(stammKonto.KONTO, ".")

                If ktoUkto.Length = 2 Then
                    stammKonto.KONTO = ktoUkto(0)
                    stammUktos.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, ktoUkto(1), stammKonto.BEZEICHNUNG, ktoUkto(0))
                    stammKonto.KURZBEZ = ""
                    stammKonto.BEZEICHNUNG = ""
                End If

                ' cells(18) is overwritten with its unquoted form. An empty TORDEREL account falls
                ' back to the new KONTO, taken after any sub-account split.
                cells(18) = Replace(cells(18), Chr(34), "")
                ' A non-numeric TORDEREL value makes CDbl throw, which sends the row to the
                ' dialog.
                If Not String.IsNullOrEmpty(cells(18)) Then
                    stammKonto.TorderelKonto = CDbl(Replace(cells(18), Chr(34), "")) * 1
                Else
                    stammKonto.TorderelKonto = stammKonto.KONTO
                End If
                ' Listen befüllen
                Call ListeStammSachkonten.Add(stammKonto)
                ' Every Sachkonto is added, but an Unterkonto only when the split above has marked
                ' it with "UK".
                If stammUktos.SATZARTUKTO = "UK" Then
                    Call ListeStammUnterkonten.Add(stammUktos)
                End If

            Catch ex As Exception

                ' The message shows AltKonto in whatever state it had reached when the step
                ' failed, which may still be raw or already trimmed.
                Select Case MessageBox.Show("Fehler bei Konto: " & stammKonto.AltKonto & vbCrLf & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try
        Next

        ' A KONTO that still holds a dot or other non-digits makes Convert.ToInt64 throw. The list
        ' then stays in file order, and only an informational message appears.
        Try
            ' Liste sortieren
            ListeStammSachkonten = ListeStammSachkonten.OrderBy(Function(StammSachkonto) System.Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Turns each journal line into a Buchung. It maps the posting month to a date, maps the
    ''' account and the contra account, derives amount, contra account and posting key from the
    ''' Soll, Haben and carry-forward fields, and keeps only rows within the configured period
    ''' range.
    ''' </summary>
    Private Sub BuchungenEinlesen(ListeOriginalBuchung As List(Of String))

        Dim sr As System.IO.StringReader
        Dim parser As Global.Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim culture = CultureInfo.CreateSpecificCulture("en-US")
        Dim stammBuchung As New Buchung
        Dim stammUktos As New Unterkonto

        ' Skips the header line, like the other readers.
        For n = 1 To ListeOriginalBuchung.Count - 1

            Dim cells() As String
            Dim cellsDatum() As String
            Dim ukonto_konto As String = ""
            Dim SachPer As String = ""
            Dim cellsKonto() As String
            Dim datumMonat As String
            Dim ukonto_gegenkonto As String = ""

            'Feldinhalte loeschen
            If stammUktos IsNot Nothing Then stammUktos = Nothing
            ' Both work objects are created again for each row, so the sub-account data of the
            ' previous row is gone.
            stammUktos = New Unterkonto
            'Feldinhalte loeschen
            If stammBuchung IsNot Nothing Then stammBuchung = Nothing
            stammBuchung = New Buchung
            Try
                'Zeilen in Hauptlisten aufsplitten mit String Reader in das StringArray cells
                sr = New System.IO.StringReader(ListeOriginalBuchung(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            Catch ex As Exception
                sr = New System.IO.StringReader(ListeOriginalBuchung(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            End Try

            Try

                stammBuchung.SATZART = "B"
                stammBuchung.MANDANT = faktoren.Mandant_Nummer_Neu
                ' Field 5 is split at commas, and its third part is the fiscal month. A field with
                ' fewer than three parts throws into the row dialog.
                cellsDatum = Split(cells(5), ",")
                stammBuchung.WjMonat = cellsDatum(2)
                ' BuchungsMonat turns the fiscal month into a date text. DateTime.Parse reads that
                ' text with the current culture to get the calendar month and year.
                datumMonat = CStr(faktoren.BuchungsMonat(stammBuchung.WjMonat))
                stammBuchung.BUCHUNGSDATUMTAG = datumMonat
                stammBuchung.KaldenderJahrMonat = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Month
                stammBuchung.KaldenderJahrJahr = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Year
                stammBuchung.AltKonto = Replace(cells(6), Chr(34), "")
                stammBuchung.AltKonto = Replace(stammBuchung.AltKonto, "D", "")
                stammBuchung.AltKonto = Replace(stammBuchung.AltKonto, "K", "")
                stammBuchung.AltKonto = Replace(stammBuchung.AltKonto, "S", "")
                ' Quotes and the letters D, K and S are removed. CDbl then drops leading zeros, so
                ' "S00480" becomes "480".
                stammBuchung.AltKonto = CDbl(stammBuchung.AltKonto) * 1
                ' Grundbuchungen überspringen
                If faktoren.SkipKonten_Buchungen = True Then
                    ' A result of "0" means the account is skipped. Continue For then drops the
                    ' posting before any further conversion.
                    stammBuchung.AltKonto = skipKontenImport.SkipKontoCheck(stammBuchung.AltKonto)
                    If stammBuchung.AltKonto = "0" Then
                        Continue For
                    End If
                End If

                ' Field 7 is the account kind: "1" debtor, "2" creditor, "3" ledger account. Any
                ' other value is treated like a ledger account.
                ukonto_konto = cells(7)

                ' altes Konto formatieren
                Dim laengeAltKonto = stammBuchung.AltKonto.Length
                ' Example with Alt_Skr_Laenge_Personenkonten = 5. "2345" of kind "2" becomes
                ' "72345", and "123456" is cut to "12345". This first step sets SachPer only for
                ' short numbers.
                If laengeAltKonto > faktoren.Alt_Skr_Laenge_Personenkonten Then
                    stammBuchung.AltKonto = stammBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                ElseIf laengeAltKonto < faktoren.Alt_Skr_Laenge_Personenkonten Then
                    If ukonto_konto = "1" Then
                        stammBuchung.AltKonto = 1 & stammBuchung.AltKonto
                        SachPer = "D"
                    ElseIf ukonto_konto = "2" Then
                        stammBuchung.AltKonto = 7 & stammBuchung.AltKonto
                        SachPer = "K"
                    ElseIf ukonto_konto = "3" Then
                        stammBuchung.AltKonto = stammBuchung.AltKonto
                        SachPer = "S"
                    Else
                        stammBuchung.AltKonto = stammBuchung.AltKonto
                        SachPer = "S"
                    End If
                Else
                    stammBuchung.AltKonto = stammBuchung.AltKonto
                End If
                ' This step sets SachPer for every kind, whatever the length. For kind "3" it also
                ' cuts to the ledger account length, for example "123456" to "1234" when
                ' Alt_Skr_Laenge_Sachkonten is 4.
                Select Case ukonto_konto
                    Case "1"
                        ' ggf. FaktorAltKonto festlegen
                        If stammBuchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten Then
                            stammBuchung.AltKonto = stammBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        End If
                        SachPer = "D"
                    Case "2"
                        ' ggf. FaktorAltKonto festlegen
                        If stammBuchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten Then
                            stammBuchung.AltKonto = stammBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        End If
                        SachPer = "K"
                    Case "3"
                        ' ggf. FaktorAltKonto festlegen
                        If stammBuchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Sachkonten Then
                            stammBuchung.AltKonto = stammBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                        End If
                        SachPer = "S"
                    Case Else
                        stammBuchung.AltKonto = stammBuchung.AltKonto
                        SachPer = "S"
                End Select

                ' Neu ermitteln das Konto umsetzen
                stammBuchung.KONTO = krUmleitungImport.KonverterKonto(stammBuchung.AltKonto, faktoren.KrWechselAktiv)

                'Neue Konto Laenge ermitteln inkl. SK-/PK-Kennung
                Select Case SachPer
                    ' Personenkontonummer faktorisieren
                    Case "D", "K"
                        ' Debtors and creditors are extended with the personal account multiplier.
                        ' Ledger accounts, and any unknown kind, use the ledger account
                        ' multiplier.
                        stammBuchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, stammBuchung.KONTO, faktoren.Multiplikator_Personenkonten)
                    Case "S"
                        ' Sachkontonummer faktorisieren
                        stammBuchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, stammBuchung.KONTO, faktoren.Multiplikator_Sachkonten)
                    Case Else
                        ' Sachkontonummer faktorisieren
                        stammBuchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, stammBuchung.KONTO, faktoren.Multiplikator_Sachkonten)

                End Select

                ' If the extended KONTO splits at a dot into exactly two parts, both the
                ' sub-account number and the main account are taken from the Unterkonto that
                ' UnterkontoBuchungErmitteln fills.
                cellsKonto = Split(stammBuchung.KONTO, ".")
                If cellsKonto.Length = 2 Then
                    stammUktos.UnterkontoBuchungErmitteln(cellsKonto(0), cellsKonto(1))
                    stammBuchung.UKONTO_KONTO = stammUktos.UKTO_KONTONR
                    stammBuchung.KONTO = stammUktos.KONTO
                End If

                ' The contra account goes through the same letter removal, but without removing
                ' quotes. A value that is still not numeric afterwards is kept as text and skips
                ' every CDbl below.
                stammBuchung.AltGegenkonto = cells(8)
                stammBuchung.AltGegenkonto = Replace(stammBuchung.AltGegenkonto, "D", "")
                stammBuchung.AltGegenkonto = Replace(stammBuchung.AltGegenkonto, "K", "")
                stammBuchung.AltGegenkonto = Replace(stammBuchung.AltGegenkonto, "S", "")
                If IsNumeric(stammBuchung.AltGegenkonto) Then
                    stammBuchung.AltGegenkonto = CDbl(stammBuchung.AltGegenkonto) * 1
                Else
                    stammBuchung.AltGegenkonto = stammBuchung.AltGegenkonto
                End If

                ' Field 9 is the kind of the contra account. The prefix and length rules match
                ' those for the account, and they reassign the same SachPer variable.
                ukonto_gegenkonto = cells(9)
                Dim laengeAltGegenkonto = stammBuchung.AltGegenkonto.Length
                If laengeAltGegenkonto > faktoren.Alt_Skr_Laenge_Personenkonten Then
                    stammBuchung.AltGegenkonto = stammBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                ElseIf laengeAltGegenkonto < faktoren.Alt_Skr_Laenge_Personenkonten Then
                    If ukonto_gegenkonto = "1" Then
                        stammBuchung.AltGegenkonto = 1 & stammBuchung.AltGegenkonto
                        SachPer = "D"
                    ElseIf ukonto_gegenkonto = "2" Then
                        stammBuchung.AltGegenkonto = 7 & stammBuchung.AltGegenkonto
                        SachPer = "K"
                    ElseIf ukonto_gegenkonto = "3" Then
                        stammBuchung.AltGegenkonto = stammBuchung.AltGegenkonto
                        SachPer = "S"
                    Else
                        stammBuchung.AltGegenkonto = stammBuchung.AltGegenkonto
                        SachPer = "S"
                    End If
                Else
                    stammBuchung.AltGegenkonto = stammBuchung.AltGegenkonto
                End If
                ' For kinds "1" to "3", the contra account is cut and multiplied only if it is
                ' still longer than the limit. For any other kind, a numeric contra account is
                ' always multiplied by Multiplikator_Sachkonten, so "4400" with a multiplier of 10
                ' becomes 44000.
                Select Case ukonto_gegenkonto
                    Case "1"
                        ' ggf. FaktorAltKonto festlegen
                        If IsNumeric(stammBuchung.AltGegenkonto) Then
                            If stammBuchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten Then
                                stammBuchung.AltGegenkonto = CDbl(stammBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)) * faktoren.Multiplikator_Personenkonten
                                SachPer = "D"
                            End If
                        End If
                    Case "2"
                        ' ggf. FaktorAltKonto festlegen
                        If IsNumeric(stammBuchung.AltGegenkonto) Then
                            If stammBuchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten Then
                                stammBuchung.AltGegenkonto = CDbl(stammBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)) * faktoren.Multiplikator_Personenkonten
                                SachPer = "K"
                            End If
                        End If
                    Case "3"
                        ' ggf. FaktorAltKonto festlegen
                        If IsNumeric(stammBuchung.AltGegenkonto) Then
                            If stammBuchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Sachkonten Then
                                stammBuchung.AltGegenkonto = CDbl(stammBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                                SachPer = "S"
                            End If
                        End If
                    Case Else
                        ' Kein Kennzeichen - Korrigieren für Buchungen
                        If IsNumeric(stammBuchung.AltGegenkonto) Then
                            stammBuchung.AltGegenkonto = CDbl(stammBuchung.AltGegenkonto) * faktoren.Multiplikator_Sachkonten
                        Else
                            stammBuchung.AltGegenkonto = stammBuchung.AltGegenkonto
                        End If
                        SachPer = "S"
                End Select
                ' All quotes inside the text are removed and one pair is put around it. The text
                ' Miete "Mai" is therefore stored as "Miete Mai" in quotes.
                stammBuchung.BUCHUNGSTEXT = Chr(34) & Replace(cells(14), Chr(34), "") & Chr(34)
                stammBuchung.BELEGDATUM = cells(16)
                stammBuchung.BELEGNR = cells(17)
                ' The converted contra account is kept in a free field, because GEGENKONTO is set
                ' to a clearing or carry-forward account below.
                stammBuchung.BU_FREIESFELD1 = stammBuchung.AltGegenkonto
                stammBuchung.BU_FREIESFELD2 = cells(18)
                stammBuchung.BU_FREIESFELD3 = cells(19)
                ' Each amount is parsed with en-US and stored back as text, formatted with the
                ' current culture. An empty or non-numeric amount throws FormatException into the
                ' row dialog.
                stammBuchung.BU_FREIESFELD4 = Convert.ToString(Convert.ToDouble(cells(20), culture) * 1)

                stammBuchung.BetragSoll = Convert.ToString(Convert.ToDouble(cells(22), culture) * 1)
                stammBuchung.BetragFWSoll = Convert.ToString(Convert.ToDouble(cells(23), culture) * 1)
                stammBuchung.BetragHaben = Convert.ToString(Convert.ToDouble(cells(24), culture) * 1)
                stammBuchung.BetragFWHaben = Convert.ToString(Convert.ToDouble(cells(25), culture) * 1)
                stammBuchung.BetragSaldovortrag = Convert.ToString(Convert.ToDouble(cells(26), culture) * 1)
                ' Bestimmen berechneter Buchungsbetrag
                If stammBuchung.BetragSoll <> 0 Then
                    stammBuchung.BETRAG = stammBuchung.BetragSoll
                    stammBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                    stammBuchung.BUCHUNGSSL = "4"
                Else
                    If stammBuchung.BetragHaben <> 0 Then
                        stammBuchung.BETRAG = stammBuchung.BetragHaben * -1
                        stammBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto
                        stammBuchung.BUCHUNGSSL = "4"
                    Else
                        If stammBuchung.BetragSaldovortrag <> 0 Then
                            stammBuchung.BETRAG = stammBuchung.BetragSaldovortrag
                            ' For a carry-forward, the contra account depends on the account kind:
                            ' 1 debtors, 2 creditors, 3 ledger accounts. Any other numeric kind
                            ' leaves GEGENKONTO unset, and an empty kind makes CDbl throw into the
                            ' dialog.
                            If CDbl(ukonto_konto) = 1 Then
                                stammBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb
                            ElseIf CDbl(ukonto_konto) = 2 Then
                                stammBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred
                            ElseIf CDbl(ukonto_konto) = 3 Then
                                stammBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach
                            End If
                            stammBuchung.BUCHUNGSSL = "7"
                        End If
                    End If
                End If

                ' After currency and VAT ID are taken, the row is added only if WjMonat lies
                ' within PeriodeVon to PeriodeBis, both ends included. With a range of 1 to 3,
                ' month 3 is kept and month 4 is dropped.
                stammBuchung.WAEHRUNGSID = cells(28)
                stammBuchung.BUCH_USTID = cells(35)

                ' Prüfen, ob die Periode zu importieren ist
                If (Convert.ToInt32(stammBuchung.WjMonat) * 1) >= faktoren.PeriodeVon And (Convert.ToInt32(stammBuchung.WjMonat) * 1) <= faktoren.PeriodeBis Then
                    ' Liste befüllen
                    ListeBuchung.Add(stammBuchung)
                End If

            Catch ex As Exception
                ' OK drops only this posting. Cancel ends the journal import with the postings
                ' collected so far.
                Select Case MessageBox.Show("Fehler bei Konto: " & stammBuchung.AltKonto & vbCrLf & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Works in two passes. The first pass turns each balance row into a dtSalden row, combining it
    ''' with a partner row of the same account and period, and notes account and type in
    ''' DtlKontenListeEinfach. The second pass builds one Saldo per account with its twelve period
    ''' amounts, totals and opening balance, and sorts the accounts into debtor, creditor and ledger
    ''' lists.
    ''' </summary>
    Private Sub SaldenlistenEinlesen(ListeOriginalSaldenListe As List(Of String))

        ' A new table is created on every call, so balance rows from an earlier run cannot mix in.
        Dim dtSalden As New DataTable                                   ' Die Kontensaldenliste als Hilfstabelle
        Dim cells() As String
        Dim cellsKonto() As String
        Dim kontoNummerSaldo As String = ""
        Dim JahrMonatSaldo As String = ""
        Dim monatSaldo As String = ""
        Dim saldoVortrag As String = ""
        Dim betragSoll As String = ""
        Dim betragHaben As String = ""
        Dim kontoArt As String = ""
        Dim cells2() As String
        Dim cellsKontoSub() As String
        Dim kontoNummerSaldoSub As String = ""
        Dim monatSubsaldo As String = ""
        Dim MonatSaldoSub As String = ""
        Dim betragSollSub As String = ""
        Dim betragHabenSub As String = ""
        Dim DatermVSub As String = ""
        Dim DatermV As String = ""
        Dim index As Integer

        ' The en-US culture applies to the amount fields only. The account and period fields go
        ' through CDbl with the current culture.
        Dim culture = CultureInfo.CreateSpecificCulture("en-US")
        Dim stammSaldo As New Saldo

        'Kontenliste EINFACH
        DtlKontenListeEinfach.Rows.Clear()

        ' Die DataTable wird erzeugt und mit Spaltenüberschriften angelegt.
        If Not DtlKontenListeEinfach.Columns.Contains("Konto") Then

            ' The columns are added only the first time. The rows were cleared just before.
            With DtlKontenListeEinfach
                'Konten-Stammdaten
                .Columns.Add("Konto", System.Type.GetType("System.String"))
                .Columns.Add("Typ", System.Type.GetType("System.String"))
            End With
        End If

        'DataTable Saldenliste leeren
        dtSalden.Rows.Clear()

        ' Die DataTable wird erzeugt und mit Spaltenüberschriften angelegt.
        If Not dtSalden.Columns.Contains("Konto") Then

            ' The second pass reads these columns by index: 0 account, 2 period number, 3 Soll, 4
            ' Haben, 5 carry-forward. The column names play no part in that lookup.
            With dtSalden
                .Columns.Add("Konto", System.Type.GetType("System.String"))
                .Columns.Add("Jahr", System.Type.GetType("System.String"))
                .Columns.Add("Periode", System.Type.GetType("System.String"))
                .Columns.Add("BetragSoll", System.Type.GetType("System.String"))
                .Columns.Add("BetragHaben", System.Type.GetType("System.String"))
                .Columns.Add("BetragSaldovortrag", System.Type.GetType("System.String"))
            End With
        End If


        ' Starts at 1 to skip the header line, and counts through the source rows with a While
        ' loop.
        Dim ll As Long = 1

        While ll <= ListeOriginalSaldenListe.Count - 1
            ' Every work variable is reset, so a value from the previous row cannot be reused when
            ' a field is missing.
            saldoVortrag = Nothing
            kontoNummerSaldo = Nothing
            monatSaldo = Nothing
            JahrMonatSaldo = Nothing
            betragSoll = Nothing
            betragHaben = Nothing
            DatermV = Nothing
            kontoArt = Nothing
            kontoNummerSaldoSub = Nothing
            MonatSaldoSub = Nothing
            betragSollSub = Nothing
            betragHabenSub = Nothing
            DatermVSub = Nothing
            monatSubsaldo = Nothing
            ' A plain Split is used here instead of TextFieldParser. A semicolon inside a quoted
            ' field would therefore shift the field indexes, and quotes are removed field by
            ' field. Errors in this outer part are not caught within this method; they end the
            ' whole read and reach the catch in OrdnerAuslesen.
            cells = Split(ListeOriginalSaldenListe(ll), ";")

            ' "K00815" loses its quotes and letters and becomes "00815". CDbl then gives 815,
            ' which is stored back into the string as "815".
            kontoNummerSaldo = (Replace(cells(0), Chr(34), ""))
            kontoNummerSaldo = kontoNummerSaldo
            kontoNummerSaldo = Replace(kontoNummerSaldo, "D", "")
            kontoNummerSaldo = Replace(kontoNummerSaldo, "K", "")
            kontoNummerSaldo = Replace(kontoNummerSaldo, "S", "")
            kontoNummerSaldo = CDbl(kontoNummerSaldo)

            kontoArt = Replace(cells(5), Chr(34), "")

            ' Prüfung für Personenkontonummer aufbereitet
            Dim altKontoLaenge As Integer
            ' Only one digit is added in front, so the number need not reach the full length. With
            ' length 5, "815" of type 1 becomes "1815". Type 3 keeps its number.
            altKontoLaenge = kontoNummerSaldo.Length
            If altKontoLaenge > faktoren.Alt_Skr_Laenge_Personenkonten Then
                kontoNummerSaldo = kontoNummerSaldo.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
            ElseIf altKontoLaenge < faktoren.Alt_Skr_Laenge_Personenkonten Then
                If kontoArt = "1" Then
                    kontoNummerSaldo = 1 & kontoNummerSaldo
                ElseIf kontoArt = "2" Then
                    kontoNummerSaldo = 7 & kontoNummerSaldo
                ElseIf kontoArt = "3" Then
                    kontoNummerSaldo = kontoNummerSaldo
                End If
            Else
                kontoNummerSaldo = kontoNummerSaldo
            End If


            ' Field 1 is split at commas. The first two parts are joined as text into monatSaldo,
            ' and the third part becomes the period number. For "a,b,3" that gives "ab" and 3.
            cellsKonto = Split(cells(1), ",")
            monatSaldo = cellsKonto(0) + cellsKonto(1)
            JahrMonatSaldo = CDbl(cellsKonto(2))
            ' The unquoted field 2 tells rows of the same account and period apart during the
            ' partner search below.
            saldoVortrag = Replace(cells(2), Chr(34), "")
            kontoArt = Replace(cells(5), Chr(34), "")

            ' Field 9 holds the Soll amount, field 11 the Haben amount and field 13 the
            ' carry-forward. Each is parsed with en-US and stored as text.
            betragSoll = Convert.ToString(Convert.ToDouble(cells(9), culture) * 1)
            betragHaben = Convert.ToString(Convert.ToDouble(cells(11), culture) * 1)
            DatermV = Convert.ToString(Convert.ToDouble(cells(13), culture) * 1)

            ' The whole list is scanned again for every row, so the work grows with the square of
            ' the number of rows. The row itself does not count as its own partner, because its
            ' field 2 equals saldoVortrag.
            Try
                For index = 1 To ListeOriginalSaldenListe.Count - 1
                    cells2 = Split(ListeOriginalSaldenListe(index), ";")

                    kontoNummerSaldoSub = Replace(cells2(0), Chr(34), "")
                    kontoNummerSaldoSub = kontoNummerSaldoSub

                    ' Same normalization as kontoNummerSaldo, so that rows of one account match.
                    kontoNummerSaldoSub = Replace(kontoNummerSaldoSub, "D", "")
                    kontoNummerSaldoSub = Replace(kontoNummerSaldoSub, "K", "")
                    kontoNummerSaldoSub = Replace(kontoNummerSaldoSub, "S", "")
                    kontoNummerSaldoSub = CDbl(kontoNummerSaldoSub)
                    If kontoNummerSaldoSub.Length > faktoren.Alt_Skr_Laenge_Personenkonten Then
                        kontoNummerSaldoSub = kontoNummerSaldoSub.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                    ElseIf kontoNummerSaldoSub.Length < faktoren.Alt_Skr_Laenge_Personenkonten Then
                        If Replace(cells2(5), Chr(34), "") = "1" Then
                            kontoNummerSaldoSub = 1 & kontoNummerSaldoSub
                        ElseIf Replace(cells2(5), Chr(34), "") = "2" Then
                            kontoNummerSaldoSub = 7 & kontoNummerSaldoSub
                        End If
                    End If
                    cellsKontoSub = Split(cells2(1), ",")
                    ' The key of the other row is built with the same normalisation steps as for
                    ' the current row, so that rows of one account give equal strings.
                    monatSubsaldo = cellsKontoSub(0) + cellsKonto(1)
                    MonatSaldoSub = CDbl(cellsKontoSub(2))
                    ' Two rows are merged when they share the account and the period but differ in
                    ' the third field. The account check compares the inner form with
                    ' kontoNummerSaldo as strings. Only the first partner found is added, then the
                    ' search stops. Example: two rows for account 1200, period 3, with Soll 100
                    ' and 50 each end up with Soll 150. The partner's carry-forward is added only
                    ' in period 1, where one row sets the opening balance; periods 2 to 12 add
                    ' every row's own carry-forward to it.
                    If Replace(cells2(2), Chr(34), "") <> saldoVortrag AndAlso kontoNummerSaldoSub = kontoNummerSaldo And JahrMonatSaldo = MonatSaldoSub Then
                        betragSollSub = Convert.ToString(Convert.ToDouble(cells2(9), culture) * 1)
                        betragHabenSub = Convert.ToString(Convert.ToDouble(cells2(11), culture) * 1)
                        DatermVSub = Convert.ToString(Convert.ToDouble(cells2(13), culture) * 1)
                        ' The partner's Soll and Haben are added to this row's own amounts, and
                        ' the sums become text again.
                        betragSoll = Convert.ToDouble(betragSoll) + Convert.ToDouble(betragSollSub)
                        betragHaben = Convert.ToDouble(betragHaben) + Convert.ToDouble(betragHabenSub)
                        If JahrMonatSaldo = 1 Then DatermV = Convert.ToDouble(DatermV) + Convert.ToDouble(DatermVSub)
                        Exit For
                    End If
                Next

            Catch ex As Exception
                ' Cancel leaves the method before the second pass, so no balances from this call
                ' reach the three lists.
                Select Case MessageBox.Show("Fehler Saldenlisten in Zeile: " & vbCrLf & ex.Message, "Hinweis Saldenlisten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit Sub
                End Select
            End Try

            ' Each source row gives one dtSalden row, even when it was merged. When an account and
            ' period have exactly two rows, each of them finds the other, so both dtSalden rows
            ' carry the same sums.
            dtSalden.Rows.Add(kontoNummerSaldo, monatSaldo, JahrMonatSaldo,
                         betragSoll, betragHaben, DatermV)

            ' Account and type are recorded for each row. Duplicates are removed next, and the
            ' first occurrence keeps its type.
            DtlKontenListeEinfach.Rows.Add(kontoNummerSaldo, kontoArt)

            ll = ll + 1
        End While
        ' Doppelte Konten entfernen
        Call DoppelteEntfernenKontenliste()

        ' Kontensaldenliste 
        ' - Bestandsliste Konten mit 12 Monatssalden
        ' - Konten ohne Eröffnungssaldo und ohne Saldo werden nicht übernommen

        ll = 0
        ' This is the second pass: one Saldo is built for each distinct account, dated to the end
        ' of the fiscal year.
        For i = 0 To DtlKontenListeEinfach.Rows.Count - 1

            ' Für jedes Konto gibt es einen neuen Eintrag
            If stammSaldo IsNot Nothing Then stammSaldo = Nothing
            stammSaldo = New Saldo

            ' Kontostammdaten werden mit ermittelten Kontonummernkennzeichen gefüllt
            stammSaldo.SATZART = "B"
            stammSaldo.MANDANT = faktoren.Mandant_Nummer_Neu
            stammSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende

            ' Kontenliste
            Dim kontoKtoSaldo As String = CStr(DtlKontenListeEinfach.Rows(i)(0))
            ' KONTO gets the mapped account number. The search in dtSalden still uses the unmapped
            ' kontoKtoSaldo, because dtSalden stores the old numbers.
            stammSaldo.KONTO = krUmleitungImport.KonverterKonto(kontoKtoSaldo, faktoren.KrWechselAktiv)
            stammSaldo.BEZEICHNUNG = ""

            ' Kontotyp
            Dim kontoArtSaldo = CStr(DtlKontenListeEinfach.Rows(i)(1))
            ' Monatssalden aus dtSalden übernehmen
            For j = 0 To dtSalden.Rows.Count - 1

                ' Object and String are compared as text, and the period cell is converted to a
                ' number for the comparisons with 1 to 12. Periods outside that range are ignored,
                ' so Soll13 to Soll15 and Haben13 to Haben15 keep their defaults here.
                If kontoKtoSaldo = dtSalden.Rows(j)(0) Then
                    If dtSalden.Rows(j)(2) = 1 Then
                        stammSaldo.Soll01 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben01 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            ' Period 1 replaces EbSaldo, and the later periods add their
                            ' carry-forward to it. Because dtSalden keeps file order, a period 1
                            ' row that comes after other periods resets the amount added before
                            ' it.
                            stammSaldo.EbSaldo = dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 2 Then
                        stammSaldo.Soll02 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben02 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 3 Then
                        stammSaldo.Soll03 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben03 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 4 Then
                        stammSaldo.Soll04 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben04 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 5 Then
                        stammSaldo.Soll05 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben05 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 6 Then
                        stammSaldo.Soll06 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben06 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 7 Then
                        stammSaldo.Soll07 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben07 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 8 Then
                        stammSaldo.Soll08 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben08 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 9 Then
                        stammSaldo.Soll09 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben09 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 10 Then
                        stammSaldo.Soll10 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben10 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 11 Then
                        stammSaldo.Soll11 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben11 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If
                    ElseIf dtSalden.Rows(j)(2) = 12 Then
                        stammSaldo.Soll12 = dtSalden.Rows(j)(3)
                        stammSaldo.Haben12 = dtSalden.Rows(j)(4)
                        If dtSalden.Rows(j)(5) <> 0 Then
                            stammSaldo.EbSaldo = stammSaldo.EbSaldo + dtSalden.Rows(j)(5)
                        End If

                    End If
                End If
            Next

            ' Summen bilden
            stammSaldo.BuKr = "0"
            ' Example: Soll totals of 500, Haben totals of 200 and an EbSaldo of 100 give a yearly
            ' movement of 300 and an EndSaldo of 400. Math.Round with two digits uses the default
            ' banker's rounding.
            stammSaldo.JvkzSoll = Math.Round((stammSaldo.Soll01 + stammSaldo.Soll02 + stammSaldo.Soll03 + stammSaldo.Soll04 + stammSaldo.Soll05 + stammSaldo.Soll06 + stammSaldo.Soll07 + stammSaldo.Soll08 + stammSaldo.Soll09 + stammSaldo.Soll10 + stammSaldo.Soll11 + stammSaldo.Soll12 + stammSaldo.Soll13 + stammSaldo.Soll14 + stammSaldo.Soll15), 2)
            stammSaldo.JvkZHaben = Math.Round((stammSaldo.Haben01 + stammSaldo.Haben02 + stammSaldo.Haben03 + stammSaldo.Haben04 + stammSaldo.Haben05 + stammSaldo.Haben06 + stammSaldo.Haben07 + stammSaldo.Haben08 + stammSaldo.Haben09 + stammSaldo.Haben10 + stammSaldo.Haben11 + stammSaldo.Haben12 + stammSaldo.Haben13 + stammSaldo.Haben14 + stammSaldo.Haben15), 2)
            stammSaldo.JahrBewegung = Math.Round(stammSaldo.JvkzSoll - stammSaldo.JvkZHaben, 2)
            ' The account is kept unless both EbSaldo and EndSaldo are zero. An account with
            ' EbSaldo 0, Soll 50 and Haben 50 is therefore dropped, even though it had movement.
            stammSaldo.EndSaldo = Math.Round((stammSaldo.EbSaldo + stammSaldo.JvkzSoll - stammSaldo.JvkZHaben), 2)

            ' Nur Konten mit Eröffnungssaldo oder Saldo übernehmen
            If (stammSaldo.EbSaldo = 0 And stammSaldo.EndSaldo = 0) = False Then
                ' Type 3 goes to the ledger account balances, type 1 to debtors and type 2 to
                ' creditors, each extended with its own multiplier. An account of any other type
                ' is not added to any list.
                If kontoArtSaldo = 3 Then
                    stammSaldo.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, stammSaldo.KONTO, faktoren.Multiplikator_Sachkonten)

                    stammSaldo.KONTO = stammSaldo.KONTO

                    ' In die Liste der Sachkontensalden übergeben
                    Call ListeSaldenSachkonten.Add(stammSaldo)
                ElseIf kontoArtSaldo = 1 Then
                    stammSaldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, stammSaldo.KONTO, faktoren.Multiplikator_Personenkonten)

                    stammSaldo.KONTO = stammSaldo.KONTO

                    ' In die Liste der Debitorensalden übergeben
                    Call ListeSaldenDebitoren.Add(stammSaldo)
                ElseIf kontoArtSaldo = 2 Then
                    stammSaldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, stammSaldo.KONTO, faktoren.Multiplikator_Personenkonten)

                    stammSaldo.KONTO = stammSaldo.KONTO

                    ' In die Liste der Kreditorensalden übergeben
                    Call ListeSaldenKreditoren.Add(stammSaldo)
                End If
            End If


            ll = ll + 1
            kontoKtoSaldo = Nothing
        Next

        ' Sorting is outside any Try. A KONTO that Convert.ToInt64 cannot parse throws and reaches
        ' the catch in OrdnerAuslesen.
        ListeSaldenSachkonten = ListeSaldenSachkonten.OrderBy(Function(SaldoSachkonten) Convert.ToInt64(SaldoSachkonten.KONTO)).ToList
        ListeSaldenDebitoren = ListeSaldenDebitoren.OrderBy(Function(SaldoDebitoren) Convert.ToInt64(SaldoDebitoren.KONTO)).ToList
        ListeSaldenKreditoren = ListeSaldenKreditoren.OrderBy(Function(SaldoKreditoren) Convert.ToInt64(SaldoKreditoren.KONTO)).ToList
    End Sub

    ''' <summary>
    ''' Reads each open item line of the Hauptsatz file, keeps only the lines with status 0, maps
    ''' their accounts, and puts them into the debtor, creditor or ledger list as well as into the
    ''' combined list.
    ''' </summary>
    Private Sub OffenPostenEinlesen(ListeOriginalOffenePostenHauptsatz As List(Of String), ListeOriginalOffenePostenNebensatz As List(Of String))

        Dim sr As System.IO.StringReader
        Dim parser As Global.Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim culture = CultureInfo.CreateSpecificCulture("en-US")
        ' Skips the header line, like every other reader here.
        For n = 1 To ListeOriginalOffenePostenHauptsatz.Count - 1

            Dim cells() As String
            Dim postenAusgleich() As String
            Dim SachPer As String = ""
            Dim AdressID As String = ""
            Dim altKonto As String = ""
            Dim postenAusgleich1 As String = ""
            Dim postenAusgleich2 As String = ""
            Dim postenAusgleich3 As String = ""
            Dim stammOpMitKto As Common.Parameter.OffenerPosten

            'Feldinhalte loeschen
            If stammOpMitKto IsNot Nothing Then stammOpMitKto = Nothing
            ' A new object is created for each line, so a line that is skipped or fails leaves
            ' nothing behind in the lists.
            stammOpMitKto = New Common.Parameter.OffenerPosten

            Try
                'Zeilen in Hauptlisten aufsplitten mit String Reader in das StringArray cells
                sr = New System.IO.StringReader(ListeOriginalOffenePostenHauptsatz(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            Catch ex As Exception
                sr = New System.IO.StringReader(ListeOriginalOffenePostenHauptsatz(n))
                parser = New Global.Microsoft.VisualBasic.FileIO.TextFieldParser(sr)
                parser.Delimiters = New String() {";"}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                cells = parser.ReadFields()

                parser.Dispose()
                parser = Nothing
                sr.Dispose()
                sr = Nothing
            End Try

            Try

                stammOpMitKto.SATZART = "B"
                stammOpMitKto.MANDANT = faktoren.Mandant_Nummer_Neu
                ' The posting date is today's date, as text formatted with the current culture,
                ' not a date from the file.
                stammOpMitKto.BUCHUNGSDATUMTAG = CStr(DateAndTime.Today)
                Dim opStatus As String = cells(37)
                ' The payment amount is parsed before the status check. A bad amount therefore
                ' sends even a line with a status other than 0 to the dialog.
                stammOpMitKto.BetragZahlung = Convert.ToString(Convert.ToDouble(cells(35), culture) * 1)
                ' The status text is compared as a number. Only "0" is processed; "-1" and every
                ' other value leave the line unused.
                Select Case opStatus
                    Case 0
                        ' altes Konto ermitteln umsetzen in neues Konto
                        stammOpMitKto.AltKonto = Replace(cells(0), Chr(34), "")
                        ' The first character of the raw account, taken before the letters are
                        ' removed, decides the kind: "D", "K", or anything else for a ledger
                        ' account. An empty account field makes Substring throw into the dialog.
                        altKonto = stammOpMitKto.AltKonto.Substring(0, 1)
                        stammOpMitKto.AltKonto = Replace(stammOpMitKto.AltKonto, "D", "")
                        stammOpMitKto.AltKonto = Replace(stammOpMitKto.AltKonto, "K", "")
                        stammOpMitKto.AltKonto = Replace(stammOpMitKto.AltKonto, "S", "")
                        stammOpMitKto.AltKonto = CDbl(stammOpMitKto.AltKonto) * 1
                        ' The prefix rule matches KontoKorrentEinlesen, but it is keyed on the
                        ' first character. With length 5, "D815" gives "1815" and "K2345" gives
                        ' "72345".
                        Dim laengeAltKonto = stammOpMitKto.AltKonto.Length
                        ' Prüfung für Personenkontonummer aufbereiten
                        If laengeAltKonto > faktoren.Alt_Skr_Laenge_Personenkonten Then
                            stammOpMitKto.AltKonto = stammOpMitKto.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        ElseIf laengeAltKonto < faktoren.Alt_Skr_Laenge_Personenkonten Then
                            If altKonto = "D" Then
                                stammOpMitKto.AltKonto = 1 & stammOpMitKto.AltKonto
                            ElseIf altKonto = "K" Then
                                stammOpMitKto.AltKonto = 7 & stammOpMitKto.AltKonto
                            End If
                        Else
                            stammOpMitKto.AltKonto = stammOpMitKto.AltKonto
                        End If
                        ' Neu ermitteln das Konto umsetzen
                        stammOpMitKto.KONTO = krUmleitungImport.KonverterKonto(stammOpMitKto.AltKonto, faktoren.KrWechselAktiv)
                        ' The first character also decides whether the personal or the ledger
                        ' account multiplier is used in the extension.
                        If altKonto = "D" OrElse altKonto = "K" Then
                            stammOpMitKto.KontoNummernErweiternOpPersKto(faktoren.KrWechselAktiv, stammOpMitKto.KONTO, faktoren.Multiplikator_Personenkonten)
                        Else
                            stammOpMitKto.KontoNummernErweiternOpSachKto(faktoren.KrWechselAktiv, stammOpMitKto.KONTO, faktoren.Multiplikator_Sachkonten)
                        End If
                        stammOpMitKto.LfdNummer = cells(1)
                        stammOpMitKto.BELEGDATUM = cells(7)
                        stammOpMitKto.BELEGNR = cells(9)
                        stammOpMitKto.FaelligkeitsDatum = cells(11)
                        stammOpMitKto.SKONTODATUM = cells(12)
                        ' Fields 16 to 18 must contain a semicolon inside their quoted value,
                        ' because index 1 of the split is read. Without one, the access is out of
                        ' range and the line goes to the dialog.
                        postenAusgleich1 = cells(16)
                        If postenAusgleich1 <> "" Then
                            postenAusgleich = Split(postenAusgleich1, ";")
                            stammOpMitKto.Nettotage = postenAusgleich(1)
                            postenAusgleich = Nothing
                        End If
                        postenAusgleich2 = cells(17)
                        If postenAusgleich2 <> "" Then
                            postenAusgleich = Split(postenAusgleich2, ";")
                            stammOpMitKto.Skontotage1 = postenAusgleich(1)
                            postenAusgleich = Nothing
                        End If
                        postenAusgleich3 = cells(18)
                        If postenAusgleich3 <> "" Then
                            postenAusgleich = Split(postenAusgleich3, ";")
                            stammOpMitKto.Skontotage2 = postenAusgleich(1)
                            postenAusgleich = Nothing
                        End If
                        stammOpMitKto.SkontoProzent1 = cells(19)
                        stammOpMitKto.SkontoProzent2 = cells(20)
                        ' Every open item gets posting key "90".
                        stammOpMitKto.BUCHUNGSSL = "90"
                        stammOpMitKto.BetragRechnung = Convert.ToString(Convert.ToDouble(cells(34), culture) * 1)
                        stammOpMitKto.BetragZahlung = Convert.ToString(Convert.ToDouble(cells(35), culture) * 1)
                        ' Example: an invoice of 1000.00 with 400.00 paid gives BETRAG 600. For a
                        ' creditor it becomes -600 below.
                        stammOpMitKto.BETRAG = Math.Round(stammOpMitKto.BetragRechnung - stammOpMitKto.BetragZahlung, 2)
                        stammOpMitKto.Mahnstufe = cells(44)
                        ' Removes the date text that the file uses for an empty dunning date.
                        stammOpMitKto.MahnDatum = Replace(cells(45), "30.12.1899", "") ' Leeres Datum entfernen
                        ' The contra account is the clearing account for the kind of the item, and
                        ' only creditor amounts have their sign reversed.
                        If altKonto = "D" Then
                            stammOpMitKto.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren
                            stammOpMitKto.BETRAG = stammOpMitKto.BETRAG
                            ' In die Liste der Debitoren-OP übergeben
                            Call ListeAddOpDebitoren.Add(stammOpMitKto)
                        ElseIf altKonto = "K" Then
                            stammOpMitKto.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren
                            stammOpMitKto.BETRAG = stammOpMitKto.BETRAG * -1
                            ' In die Liste der Kreditoren-OP übergeben
                            Call ListeAddOpKreditoren.Add(stammOpMitKto)
                        Else
                            stammOpMitKto.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten
                            ' In die Liste der Sachkonten-OP übergeben
                            Call ListeAddOpSachkonten.Add(stammOpMitKto)
                        End If
                        ' The same object is stored both in its per-kind list and here, because
                        ' OffenerPosten is a reference type. A change made through one list
                        ' therefore shows in the other.
                        ListeOffenePosten.Add(stammOpMitKto)
                    ' Status -1 is listed but does nothing, just like any other status apart from
                    ' 0.
                    Case -1

                End Select


            Catch ex As Exception

                ' Cancel ends the open item import, and the items added so far stay in the lists.
                Select Case MessageBox.Show("Fehler bei Konto: " & stammOpMitKto.AltKonto & vbCrLf & ex.Message, "Hinweis Offene Posten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    Case System.Windows.Forms.DialogResult.OK
                    Case System.Windows.Forms.DialogResult.Cancel
                        Exit For
                End Select
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Keeps the first row of each account string in DtlKontenListeEinfach and removes the rows
    ''' that follow it.
    ''' </summary>
    Private Sub DoppelteEntfernenKontenliste()

        ' Datensätze nach doppelt vorkommenden Konten überprüfen und bereinigen.
        Dim dtDictionary = New Dictionary(Of String, Object)
        ' Duplicates are collected first and removed after the loop. Removing rows while For Each
        ' walks over Rows would break the enumeration with an InvalidOperationException.
        Dim dRowsDelete As New List(Of DataRow)
        ' The dictionary serves only as a set of account strings already seen, so its values stay
        ' Nothing.
        For Each dRow As DataRow In DtlKontenListeEinfach.Rows
            Dim hashKey As String = dRow.Item("Konto").ToString
            If dtDictionary.ContainsKey(hashKey) Then
                'gefundene Doppelte sammeln
                dRowsDelete.Add(dRow)
            Else
                'einfügen in Suchhash
                dtDictionary.Add(hashKey, Nothing)
            End If
        Next
        '"doppelten" Datensätze löschen 
        For Each dRowDelete As DataRow In dRowsDelete
            ' Each collected row belongs to the table, so Remove deletes it.
            Call DtlKontenListeEinfach.Rows.Remove(dRowDelete)
        Next
    End Sub

    ''' <summary>
    ''' Called for each address by AdressenEinlesen. Declared without a return type, the function
    ''' returns Object, and its result is never assigned; its whole effect is the change to
    ''' stammPerson.
    ''' </summary>
    Private Function KonverterBanken(ByVal AdressID As String, ByVal stammPerson As Personenkonto)
        ' Bankdaten
        Dim dt As DataTable = DtlAdressenBank                                    ' Datentabelle temporär

        ' Every row with this address ID is copied, so the rows of connection 1 and 2 fill bank 1
        ' and bank 2. A column holding DBNull leaves the current value in stammPerson; the spaces a
        ' connection 1 row holds for bank 2 do not, so that row must come first. Personenkonto is a
        ' reference type, so the changes reach the caller.
        For i As Integer = 0 To (dt.Rows.Count - 1)
            ' There is no Exit For, so every bank row for the address is applied in table order.
            If AdressID = dt.Rows(i)(0) Then
                ' Wenn Datenbank-Feld nicht leer, dann übertragen in
                ' Bank 1
                If Not IsDBNull(dt.Rows(i)(1)) Then stammPerson.BANKNAME1 = dt.Rows(i)(1)
                If Not IsDBNull(dt.Rows(i)(2)) Then stammPerson.BANKKONTO1 = dt.Rows(i)(2)
                If Not IsDBNull(dt.Rows(i)(3)) Then stammPerson.BLZ1 = dt.Rows(i)(3)
                If Not IsDBNull(dt.Rows(i)(4)) Then stammPerson.IBAN1 = dt.Rows(i)(4)
                If Not IsDBNull(dt.Rows(i)(5)) Then stammPerson.SWIFT1 = dt.Rows(i)(5)
                ' Bank 2
                If Not IsDBNull(dt.Rows(i)(6)) Then stammPerson.BANKNAME2 = dt.Rows(i)(6)
                If Not IsDBNull(dt.Rows(i)(7)) Then stammPerson.BANKKONTO2 = dt.Rows(i)(7)
                If Not IsDBNull(dt.Rows(i)(8)) Then stammPerson.BLZ2 = dt.Rows(i)(8)
                If Not IsDBNull(dt.Rows(i)(9)) Then stammPerson.IBAN2 = dt.Rows(i)(9)
                If Not IsDBNull(dt.Rows(i)(10)) Then stammPerson.SWIFT2 = dt.Rows(i)(10)
            End If
        Next
    End Function

    ''' <summary>
    ''' Copies the name, address and bank fields of the first DtlAdressen row with the same ID into
    ''' a personal account, then stops. If no row matches, the account keeps only the Kontokorrent
    ''' data.
    ''' </summary>
    Private Function KonverterAdressen(ByVal AdressID As String, ByVal stammPerson As Personenkonto)

        ' Personenkonten
        Dim dt As DataTable = DtlAdressen                                        ' Datentabelle temporär

        ' The text columns come from parsed strings and hold no DBNull, so they are assigned
        ' directly. Only the bank columns can be DBNull, which is why they are checked. Column 1,
        ' the short name, is not copied, so the short name from the Kontokorrent file remains.
        For i As Integer = 0 To (dt.Rows.Count - 1)
            '   Wenn Datensatz mit importierter Adressnummer vorhanden
            If AdressID = dt.Rows(i)(0) Then
                '   Personenkontonamen und -Adressen übertragen
                stammPerson.ANREDE = dt.Rows(i)(2)
                stammPerson.BEZEICHNUNG = dt.Rows(i)(3)
                stammPerson.BEZEICHNUNG2 = dt.Rows(i)(4)
                stammPerson.STRASSE = dt.Rows(i)(5)
                stammPerson.LAND = dt.Rows(i)(6)
                stammPerson.PLZ = dt.Rows(i)(7)
                stammPerson.ORT = dt.Rows(i)(8)
                stammPerson.TELEFON1 = dt.Rows(i)(9)
                stammPerson.TELEFAX = dt.Rows(i)(10)
                stammPerson.MOBIL = dt.Rows(i)(11)
                stammPerson.EMAIL = dt.Rows(i)(12)
                stammPerson.WEBADRESSE = dt.Rows(i)(13)
                stammPerson.SPRACHSCHLUESSEL = dt.Rows(i)(14)

                ' Wenn Datenbank-Feld nicht leer, dann übertragen in
                ' Bank 1
                If Not IsDBNull(dt.Rows(i)(15)) Then stammPerson.BANKNAME1 = dt.Rows(i)(15)
                If Not IsDBNull(dt.Rows(i)(16)) Then stammPerson.BANKKONTO1 = dt.Rows(i)(16)
                If Not IsDBNull(dt.Rows(i)(17)) Then stammPerson.BLZ1 = dt.Rows(i)(17)
                If Not IsDBNull(dt.Rows(i)(18)) Then stammPerson.IBAN1 = dt.Rows(i)(18)
                If Not IsDBNull(dt.Rows(i)(19)) Then stammPerson.SWIFT1 = dt.Rows(i)(19)
                ' Bank 2
                If Not IsDBNull(dt.Rows(i)(20)) Then stammPerson.BANKNAME2 = dt.Rows(i)(20)
                If Not IsDBNull(dt.Rows(i)(21)) Then stammPerson.BANKKONTO2 = dt.Rows(i)(21)
                If Not IsDBNull(dt.Rows(i)(22)) Then stammPerson.BLZ2 = dt.Rows(i)(22)
                If Not IsDBNull(dt.Rows(i)(23)) Then stammPerson.IBAN2 = dt.Rows(i)(23)
                If Not IsDBNull(dt.Rows(i)(24)) Then stammPerson.SWIFT2 = dt.Rows(i)(24)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Call this after OrdnerAuslesen. Factory.GetAusgabe picks the exporter by faktoren.ZalvoVo.
    ''' The chart of accounts, asset, investment and client lists are passed as new empty objects,
    ''' and of the open items only the combined ListeOffenePosten is passed.
    ''' </summary>
    Public Sub DateienErstellen()
        Dim objausgabe As IAusgabe = Factory.GetAusgabe(faktoren.ZalvoVo)
        objausgabe.DoExport(faktoren, New Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of Wirtschaftsgut), New List(Of Inventarentwicklung), New List(Of InventarBewegung), New List(Of Investitionsabzugsbetrag), New List(Of InvestitionsabzugsbetragInvZuordnung), New List(Of InvAhkAbzInv), New List(Of Mandantenstamm))
    End Sub

End Class
