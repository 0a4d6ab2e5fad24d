' Reads semicolon-separated CSV exports found under a configured folder, turns their rows into
' account master records, balances, postings and open items, and hands the collected lists to an
' exporter. FaktorenImportieren must run first, because every reader takes the folder, feature
' switches, client number, fiscal dates, number lengths and multipliers from the stored settings.
' OrdnerAuslesen then drives the readers in a fixed order. Bank rows and address rows go into two
' private DataTables that serve as lookup tables, and the chart-of-accounts reader copies those
' details onto debtor and creditor records through KonverterAdressen. DateienErstellen finally
' passes the lists, plus empty asset lists, to the exporter chosen by the settings.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter

''' <summary>
''' Holds all import results as public list fields, so the caller and DateienErstellen can read them
''' after OrdnerAuslesen. The instance keeps its two lookup tables and its lists between calls. Row
''' errors are reported through modal message boxes that pause the import until the user answers. OK
''' usually skips the faulty line, and Cancel usually stops the current reader.
''' </summary>
Public Class Sage50Import
    ''' <summary>
    ''' Public so the caller can configure it before the import. The readers pass the source account
    ''' numbers they store on records through its KonverterKonto, together with
    ''' faktoren.KrWechselAktiv, before extending them with the multipliers.
    ''' </summary>
    Public krUmleitungImport As New Common.Parameter.KrUmleitungImport
    ''' <summary>
    ''' Consulted only by BuchungenEinlesen, and only when faktoren.SkipKonten_Buchungen is set. The
    ''' result of its SkipKontoCheck replaces the posting's source account, and a result of "0"
    ''' drops the whole posting line.
    ''' </summary>
    Public skipKontenImport As New Parameter.SkipKontenImport
    ''' <summary>
    ''' Settings for the whole run. It starts as a fresh default instance and is replaced by
    ''' FaktorenImportieren. If OrdnerAuslesen ran first, it would read the folder and switches of
    ''' that default instance.
    ''' </summary>
    Dim faktoren As New Common.Parameter.Faktoren
    ''' <summary>
    ''' Lookup table of address rows, keyed by the normalized source account number in its Konto
    ''' column. AdressenEinlesen fills it and KonverterAdressen searches it. Its columns are created
    ''' on the first fill and reused afterwards.
    ''' </summary>
    Dim DtlAdressen As New DataTable
    ''' <summary>
    ''' Lookup table of bank rows keyed by AdressID. BankenEinlesen fills it, and KonverterBanken
    ''' searches it while addresses are read, so it must be filled before AdressenEinlesen runs.
    ''' </summary>
    Dim DtlAdressenBank As New DataTable

    ''' <summary>
    ''' Master records per account type. KontenEinlesen replaces these field references with newly
    ''' sorted list objects at its end. A caller that kept a reference to an earlier list therefore
    ''' does not see the sorted result.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Common.Parameter.Personenkonto)
    Public ListeStammKreditoren As New List(Of Common.Parameter.Personenkonto)
    Public ListeStammSachkonten As New List(Of Common.Parameter.Sachkonto)
    Public ListeStammUnterkonten As New List(Of Common.Parameter.Unterkonto)

    ''' <summary>
    ''' Balance records per account type. KontenEinlesen adds a record only when the account has
    ''' year movement or an opening balance, and it re-sorts each list by numeric KONTO into a new
    ''' list object.
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Common.Parameter.Saldo)
    Public ListeSaldenKreditoren As New List(Of Common.Parameter.Saldo)
    Public ListeSaldenSachkonten As New List(Of Common.Parameter.Saldo)

    ''' <summary>
    ''' Postings from BuchungenEinlesen. Each accepted line adds its main posting. Lines for which a
    ''' tax key was derived add a second posting built from the tax fields directly after it.
    ''' </summary>
    Public ListeBuchung As New List(Of Common.Parameter.Buchung)

    ''' <summary>
    ''' Open items split by account type. Each item added here is the same object that is also added
    ''' to ListeOffenePosten, so a change made through one list is visible through the other.
    ''' </summary>
    Public ListeAddOpDebitoren As New List(Of Common.Parameter.OffenerPosten)
    Public ListeAddOpKreditoren As New List(Of Common.Parameter.OffenerPosten)
    Public ListeAddOpSachkonten As New List(Of Common.Parameter.OffenerPosten)
    ''' <summary>
    ''' All open items regardless of type. This is the list DateienErstellen passes to the exporter,
    ''' while the three typed lists are only exposed as fields.
    ''' </summary>
    Dim ListeOffenePosten As New List(Of Common.Parameter.OffenerPosten)


#Region "Faktoren importieren"
    ''' <summary>
    ''' Stores the first settings record of the list as the settings for the run. Later entries are
    ''' ignored, and an empty list throws. Call this before OrdnerAuslesen and DateienErstellen,
    ''' because both read faktoren.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Common.Parameter.Faktoren))

        Me.faktoren = ListeFaktoren(0)
    End Sub
#End Region

#Region "Daten Importieren"
    ''' <summary>
    ''' Reads all exports under faktoren.Path_Import and its subfolders into the public lists. The
    ''' order is fixed. Bank details come first because AdressenEinlesen attaches them through
    ''' KonverterBanken. Addresses come next because KontenEinlesen attaches them through
    ''' KonverterAdressen. Then the chart of accounts is read, and finally postings and open items,
    ''' which use neither lookup table. All result lists are cleared first, so a second call
    ''' replaces the previous result instead of extending it. A read error in one file is shown, and
    ''' the remaining files are still processed.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)
        ' This variable stays True throughout the method, so the name comparison in the
        ' chart-of-accounts loop reduces to a plain equality test on the file name.
        Dim KontenAuslesen As Boolean = True

        Dim ImportDatei As String
        Dim ListeOriginalKonten As New List(Of String)

        Dim AdressenDatei As String
        Dim BankenDatei As String
        Dim BuchungenDatei As String
        Dim OpenPostenDatei As String
        Dim ListeOriginalAdresse As New List(Of String)
        Dim ListeOriginalAdressenBank As New List(Of String)
        Dim ListeOriginalBuchung As New List(Of String)
        Dim ListeorginalUnterkonten As New List(Of String)
        Dim ListeOriginalOpenPosten As New List(Of String)



        ' Only the result lists are emptied here. The two lookup tables are emptied by their own
        ' readers, and those run only when the debtor or creditor switch is set. With both
        ' switches off, the tables keep the rows of a previous run, and the debtor and creditor
        ' lines of the chart of accounts are looked up in those rows.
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

        ' GetFiles searches the whole tree under Path_Import, using the exact file name as the
        ' wildcard, so every matching file in any subfolder is read. Lowercasing changes only the
        ' pattern text; the file system's own name matching decides which files are found.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "sg_adr_bankverb.csv".ToLower)


            Dim m_File As New System.IO.FileInfo(foundFile)

            ' Bank data reaches only debtor and creditor records, through the address rows, so the
            ' file is skipped when both of those switches are off.
            If faktoren.Chk_Debitoren = True Or faktoren.Chk_Kreditoren = True Then
                statusBar.SetTsLabel1("Banken")
                ' DoEvents lets the form repaint the new status text before the synchronous file
                ' read blocks the thread.
                Application.DoEvents()
                BankenDatei = m_File.ToString
                Try


                    ' The whole file is loaded into memory before parsing. Encoding.Default
                    ' decodes the bytes with the runtime's default encoding, so the export's code
                    ' page must match it for umlauts to survive.
                    ListeOriginalAdressenBank = System.IO.File.ReadAllLines(BankenDatei, System.Text.Encoding.Default).ToList
                    ' BankenEinlesen empties DtlAdressenBank before filling it. If several
                    ' matching files exist, only the rows of the last one processed remain for the
                    ' address lookup.
                    BankenEinlesen(ListeOriginalAdressenBank)
                Catch ex As Exception
                    ' Any exception from reading or parsing lands here, not only a locked file.
                    ' The loop then moves on to the next file.
                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Bankenstamm Sage 100", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End Try

            End If
        Next
        ' Addresses are read after the bank rows because each address row pulls its bank details
        ' from DtlAdressenBank as the row is added.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "sg_adressen.csv".ToLower)


            Dim m_File As New System.IO.FileInfo(foundFile)

            If faktoren.Chk_Debitoren = True Or faktoren.Chk_Kreditoren = True Then
                statusBar.SetTsLabel1("Adressen")
                Application.DoEvents()
                AdressenDatei = m_File.ToString
                Try

                    ListeOriginalAdresse = System.IO.File.ReadAllLines(AdressenDatei, System.Text.Encoding.Default).ToList
                    ' Like the bank reader, AdressenEinlesen empties DtlAdressen first. Only the
                    ' addresses of the last matching file remain for the chart-of-accounts lookup.
                    AdressenEinlesen(ListeOriginalAdresse)
                Catch ex As Exception
                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Adressen", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End Try
            End If
        Next

        ' Unlike the bank and address files, several matching chart-of-accounts files append to
        ' the same master and balance lists. Each run of KontenEinlesen re-sorts everything it has
        ' collected so far.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "sg_fib_konten.csv")
            Dim m_File As New System.IO.FileInfo(foundFile)
            ' With KontenAuslesen fixed at True, this holds exactly when the lowercased file name
            ' equals the pattern.
            If KontenAuslesen = m_File.Name.ToLower.Equals("sg_fib_konten.csv") Then
                ' Accounts are read when any of the three master-data switches is set. The
                ' general-ledger, debtor and creditor lines of the file are all processed,
                ' whichever switch triggered the read.
                If faktoren.Chk_Sachkonten = True Or faktoren.Chk_Debitoren = True Or faktoren.Chk_Kreditoren = True Then
                    statusBar.SetTsLabel1("Konten")
                    Application.DoEvents()
                    ImportDatei = m_File.ToString

                    Try

                        ListeOriginalKonten = System.IO.File.ReadAllLines(ImportDatei, System.Text.Encoding.Default).ToList
                        ' An exception that leaves KontenEinlesen is caught here and reported with
                        ' the file-access message. One example is a failure in the debtor or
                        ' creditor sort at its end.
                        KontenEinlesen(ListeOriginalKonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Konten", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    End Try
                End If
            End If
        Next
        ' Postings and open items come last because neither reader uses the lookup tables. Every
        ' CSV file in the tree is enumerated and dispatched by its lowercased name, and CSV files
        ' with other names are passed over.
        For Each foundfile As String In My.Computer.FileSystem.GetFiles(faktoren.Path_Import, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.csv")
            Dim m_file As New System.IO.FileInfo(foundfile)
            ' Select Case True runs the first Case whose expression is True, which here is the
            ' branch whose file name matches.
            Select Case True
                Case m_file.Name.ToLower.Equals("sg_fib_buch.csv")
                    If faktoren.Chk_Buchungen = True Then
                        statusBar.SetTsLabel1("Buchungen")
                        Application.DoEvents()
                        BuchungenDatei = m_file.ToString
                        Try
                            ListeOriginalBuchung = File.ReadAllLines(BuchungenDatei, Encoding.Default).ToList
                            ' BuchungenEinlesen appends to ListeBuchung, so several posting files
                            ' in the tree add up in one list.
                            BuchungenEinlesen(ListeOriginalBuchung)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End Try

                    End If
                Case m_file.Name.ToLower.Equals("sg_fib_opos.csv")
                    If faktoren.Chk_OpListen = True Then
                        statusBar.SetTsLabel1("Offene Posten")
                        Application.DoEvents()
                        OpenPostenDatei = m_file.ToString
                        Try
                            ListeOriginalOpenPosten = File.ReadAllLines(OpenPostenDatei, Encoding.Default).ToList
                            ' OffenPostenEinlesen appends to the four open-item lists. Lines
                            ' marked as paid are not kept.
                            OffenPostenEinlesen(ListeOriginalOpenPosten)
                        Catch ex As Exception
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End Try

                    End If
            End Select
        Next


    End Sub

#End Region

#Region "Banken importieren"
    ''' <summary>
    ''' Turns each data line of the bank-details export into one row of DtlAdressenBank. A line
    ''' carries one bank connection and a slot flag in field 9. Flag 1 fills the first bank slot and
    ''' blanks the second with single spaces. Flag 0 fills the second slot and leaves the first
    ''' empty. An address with two connections therefore yields two rows, and KonverterBanken copies
    ''' from the first of them only.
    ''' </summary>
    Private Sub BankenEinlesen(ListeOriginalAdressenBank As List(Of String))
        Dim lineAdress As String
        Dim txtFileNameAdress As String

        Dim sReaderAdresse As StringReader
        Dim TxtParAdresse As FileIO.TextFieldParser
        Dim Message As String
        Dim Title As String

        Dim StammKonto As New Personenkonto
        ' Old rows are dropped so that a second import does not mix with the previous one. The
        ' column set is kept.
        DtlAdressenBank.Rows.Clear()

        ' Columns are added only on the first call. Adding the same column names again would make
        ' the DataTable throw, and the check on AdressID prevents that on a repeated import.
        If DtlAdressenBank.Columns.Contains("AdressID") = False Then

            With DtlAdressenBank
                .Columns.Add("AdressID", Type.GetType("System.String"))
                .Columns.Add("BANKNAME1", Type.GetType("System.String"))
                .Columns.Add("BANKKONTO1", Type.GetType("System.String"))
                .Columns.Add("BLZ1", Type.GetType("System.String"))
                .Columns.Add("IBAN1", Type.GetType("System.String"))
                .Columns.Add("SWIFT1", Type.GetType("System.String"))
                .Columns.Add("BANKNAME2", Type.GetType("System.String"))
                .Columns.Add("BANKKONTO2", Type.GetType("System.String"))
                .Columns.Add("BLZ2", Type.GetType("System.String"))
                .Columns.Add("IBAN2", Type.GetType("System.String"))
                .Columns.Add("SWIFT2", Type.GetType("System.String"))
            End With


        End If


        ' The loop starts at 1 to skip the header line of the export.
        For i As Integer = 1 To ListeOriginalAdressenBank.Count - 1
            Dim AdressID As String = ""
            ' A new Personenkonto per line keeps the values of the previous line out of the row
            ' being built.
            If Not StammKonto Is Nothing Then
                StammKonto = Nothing
            End If
            StammKonto = New Personenkonto
            Dim sfields_Adress() As String
            ' Quoted parsing is tried first. If the line is malformed under quote rules, the catch
            ' parses it again with quote handling switched off, which leaves literal quote
            ' characters in the fields. This is why the field values below are passed through
            ' Replace to remove quotes.
            Try
                lineAdress = ListeOriginalAdressenBank.Item(i)
                sReaderAdresse = New StringReader(lineAdress)

                TxtParAdresse = New FileIO.TextFieldParser(sReaderAdresse)
                TxtParAdresse.Delimiters = New String() {";"}
                TxtParAdresse.TextFieldType = FileIO.FieldType.Delimited
                TxtParAdresse.HasFieldsEnclosedInQuotes = True
                sfields_Adress = TxtParAdresse.ReadFields

                ' The parser and its reader are disposed on every line, because a new pair is
                ' created for every line.
                TxtParAdresse.Dispose()
                TxtParAdresse = Nothing
                sReaderAdresse.Dispose()
                sReaderAdresse = Nothing

            Catch ex As Exception
                lineAdress = ListeOriginalAdressenBank.Item(i)
                sReaderAdresse = New StringReader(lineAdress)

                TxtParAdresse = New FileIO.TextFieldParser(sReaderAdresse)
                TxtParAdresse.Delimiters = New String() {";"}
                TxtParAdresse.TextFieldType = FileIO.FieldType.Delimited
                TxtParAdresse.HasFieldsEnclosedInQuotes = False
                sfields_Adress = TxtParAdresse.ReadFields

                TxtParAdresse.Dispose()
                TxtParAdresse = Nothing
                sReaderAdresse.Dispose()
                sReaderAdresse = Nothing
            End Try
            Try
                Dim Adresse As String

                ' Field 1 holds the address key. Lines whose key is not numeric are skipped
                ' without a message.
                AdressID = Replace(sfields_Adress(1), """", "")

                If IsNumeric(AdressID) = False Then
                    Continue For
                Else

                    ' Field 9 decides which bank slot the line fills. The text is compared with
                    ' the numeric Case values, so "1" matches Case 1. A flag matching neither Case
                    ' still adds a row, with all bank fields empty.
                    Adresse = Replace(sfields_Adress(9), """", "")

                    Select Case Adresse
                        Case 1
                            ' Each bank field is first taken raw and then stripped of quotes when
                            ' it is not empty. The mapping is field 4 to name, 5 to account, 6 to
                            ' bank code, 11 to IBAN and 12 to SWIFT, and the same positions serve
                            ' slot 2.
                            StammKonto.BANKNAME1 = sfields_Adress(4)
                            If StammKonto.BANKNAME1 <> "" Then
                                StammKonto.BANKNAME1 = Replace(sfields_Adress(4), """", "")
                            Else
                            End If
                            StammKonto.BANKKONTO1 = sfields_Adress(5)
                            If StammKonto.BANKKONTO1 <> "" Then

                                StammKonto.BANKKONTO1 = Replace(sfields_Adress(5), """", "")
                            Else
                            End If
                            StammKonto.BLZ1 = sfields_Adress(6)
                            If StammKonto.BLZ1 <> "" Then
                                StammKonto.BLZ1 = Replace(sfields_Adress(6), """", "")
                            Else
                            End If
                            StammKonto.IBAN1 = sfields_Adress(11)
                            If StammKonto.IBAN1 <> "" Then

                                StammKonto.IBAN1 = Replace(sfields_Adress(11), """", "")
                            Else
                            End If
                            StammKonto.SWIFT1 = sfields_Adress(12)
                            If StammKonto.SWIFT1 <> "" Then

                                StammKonto.SWIFT1 = Replace(sfields_Adress(12), """", "")
                            Else
                            End If
                            ' The second slot is set to a single space instead of being left
                            ' empty. The row therefore holds a non-null value in those columns,
                            ' and KonverterBanken copies the space over the account's second-slot
                            ' fields.
                            StammKonto.BANKNAME2 = " "
                            StammKonto.BANKKONTO2 = " "
                            StammKonto.BLZ2 = " "
                            StammKonto.IBAN2 = " "
                            StammKonto.SWIFT2 = " "
                        ' A slot-2 line leaves the first-slot fields at their Personenkonto
                        ' defaults, so the row stored for it carries only second-slot data.
                        Case 0
                            StammKonto.BANKNAME2 = sfields_Adress(4)
                            If StammKonto.BANKNAME2 <> "" Then

                                StammKonto.BANKNAME2 = Replace(sfields_Adress(4), """", "")
                            Else
                            End If
                            StammKonto.BANKKONTO2 = sfields_Adress(5)
                            If StammKonto.BANKKONTO2 <> "" Then

                                StammKonto.BANKKONTO2 = Replace(sfields_Adress(5), """", "")
                            Else
                            End If
                            StammKonto.BLZ2 = sfields_Adress(6)
                            If StammKonto.BLZ2 <> "" Then

                                StammKonto.BLZ2 = Replace(sfields_Adress(6), """", "")
                            Else
                            End If
                            StammKonto.IBAN2 = sfields_Adress(11)
                            If StammKonto.IBAN2 <> "" Then

                                StammKonto.IBAN2 = Replace(sfields_Adress(11), """", "")
                            Else
                            End If
                            StammKonto.SWIFT2 = sfields_Adress(12)
                            If StammKonto.SWIFT2 <> "" Then
                                StammKonto.SWIFT2 = Replace(sfields_Adress(12), """", "")
                            Else
                            End If

                    End Select
                    ' Values are added in the column order created above: AdressID, then five
                    ' first-slot fields, then five second-slot fields. KonverterBanken reads them
                    ' back by these positions, 0 to 10.
                    DtlAdressenBank.Rows.Add(AdressID,
                                      StammKonto.BANKNAME1,
                                      StammKonto.BANKKONTO1, StammKonto.BLZ1, StammKonto.IBAN1, StammKonto.SWIFT1,
                                      StammKonto.BANKNAME2, StammKonto.BANKKONTO2, StammKonto.BLZ2, StammKonto.IBAN2,
                                      StammKonto.SWIFT2)
                End If
            Catch ex As Exception
                ' OK skips the faulty line and continues with the next one. Cancel ends the bank
                ' import and keeps the rows added so far.
                Message = "Fehler bei Bank: " & AdressID & vbNewLine & ex.Message
                Title = "Hinweis Bankenstamm"
                Dim dialresult As DialogResult
                dialresult = MessageBox.Show(Message, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dialresult = DialogResult.OK Then
                Else
                    If dialresult = DialogResult.Cancel Then
                        Exit For
                    End If
                End If

            End Try

        Next
    End Sub

#End Region

#Region "Adressen importieren"
    ''' <summary>
    ''' Turns each address line into one row of DtlAdressen, keyed by a source account number
    ''' derived from the debtor or creditor number of the address. Two export layouts are handled.
    ''' In a line with 137 fields, the name, number and contact block sits eight columns further
    ''' right than in any other layout. Fields 0 to 10 sit at the same positions in both layouts.
    ''' Bank details from DtlAdressenBank are merged into each row through KonverterBanken.
    ''' </summary>
    Private Sub AdressenEinlesen(ListeOriginalAdressen As List(Of String))
        Dim lineAdress As String
        Dim txtFileNameAdress As String

        Dim sReaderAdresse As StringReader
        Dim TxtParAdresse As FileIO.TextFieldParser
        Dim Message As String
        Dim Title As String

        Dim StammKonto As New Personenkonto
        ' Old rows are dropped, but the columns stay, so they are created only once per instance.
        DtlAdressen.Rows.Clear()

        If DtlAdressen.Columns.Contains("AdressID") = False Then

            With DtlAdressen
                .Columns.Add("AdressID", Type.GetType("System.String"))
                .Columns.Add("Konto", Type.GetType("System.String"))
                .Columns.Add("Kurzbezeichnung", Type.GetType("System.String"))
                .Columns.Add("Strasse", Type.GetType("System.String"))
                .Columns.Add("Land", Type.GetType("System.String"))
                .Columns.Add("Plz", Type.GetType("System.String"))
                .Columns.Add("Ort", Type.GetType("System.String"))
                .Columns.Add("PlzPostfach", Type.GetType("System.String"))
                .Columns.Add("Postfach", Type.GetType("System.String"))
                .Columns.Add("Anrede", Type.GetType("System.String"))
                .Columns.Add("Nachname", Type.GetType("System.String"))
                .Columns.Add("Vorname", Type.GetType("System.String"))
                .Columns.Add("DebNrOrg", Type.GetType("System.String"))
                .Columns.Add("KredNrOrg", Type.GetType("System.String"))
                .Columns.Add("Tel1", Type.GetType("System.String"))
                .Columns.Add("Tel2", Type.GetType("System.String"))
                .Columns.Add("Fax", Type.GetType("System.String"))
                .Columns.Add("Mobil", Type.GetType("System.String"))
                .Columns.Add("Email", Type.GetType("System.String"))

                .Columns.Add("BANKNAME1", Type.GetType("System.String"))
                .Columns.Add("BANKKONTO1", Type.GetType("System.String"))
                .Columns.Add("BLZ1", Type.GetType("System.String"))
                .Columns.Add("IBAN1", Type.GetType("System.String"))
                .Columns.Add("SWIFT1", Type.GetType("System.String"))
                .Columns.Add("BANKNAME2", Type.GetType("System.String"))
                .Columns.Add("BANKKONTO2", Type.GetType("System.String"))
                .Columns.Add("BLZ2", Type.GetType("System.String"))
                .Columns.Add("IBAN2", Type.GetType("System.String"))
                .Columns.Add("SWIFT2", Type.GetType("System.String"))
            End With


        End If

        ' Index 0 is the header line and is skipped.
        For i As Integer = 1 To ListeOriginalAdressen.Count - 1
            Dim AdressID As String = ""
            Dim DebNr As String = ""
            Dim KredNr As String = ""
            Dim OrgNr As String = ""
            If Not StammKonto Is Nothing Then
                StammKonto = Nothing
            End If
            StammKonto = New Personenkonto


            Dim sfields_Adress() As String
            Try
                lineAdress = ListeOriginalAdressen.Item(i)
                sReaderAdresse = New StringReader(lineAdress)

                TxtParAdresse = New FileIO.TextFieldParser(sReaderAdresse)
                TxtParAdresse.Delimiters = New String() {";"}
                TxtParAdresse.TextFieldType = FileIO.FieldType.Delimited
                TxtParAdresse.HasFieldsEnclosedInQuotes = True
                sfields_Adress = TxtParAdresse.ReadFields

                TxtParAdresse.Dispose()
                TxtParAdresse = Nothing
                sReaderAdresse.Dispose()
                sReaderAdresse = Nothing

            Catch ex As Exception
                lineAdress = ListeOriginalAdressen.Item(i)
                sReaderAdresse = New StringReader(lineAdress)

                TxtParAdresse = New FileIO.TextFieldParser(sReaderAdresse)
                TxtParAdresse.Delimiters = New String() {";"}
                TxtParAdresse.TextFieldType = FileIO.FieldType.Delimited
                TxtParAdresse.HasFieldsEnclosedInQuotes = False
                sfields_Adress = TxtParAdresse.ReadFields

                TxtParAdresse.Dispose()
                TxtParAdresse = Nothing
                sReaderAdresse.Dispose()
                sReaderAdresse = Nothing
            End Try
            Try
                ' The field count selects the layout. For example, the debtor number sits in field
                ' 56 when the line has 137 fields and in field 48 otherwise.
                Dim AdressenLaenge = sfields_Adress.Length
                Select Case AdressenLaenge
                    Case 137

                        Dim Konto As String = ""
                        Dim Konto2 As String = ""
                        ' Field 0 is the address key in this layout. Lines whose key is not
                        ' numeric are skipped.
                        AdressID = Replace(sfields_Adress(0), """", "")

                        If IsNumeric(AdressID) = False Then
                            Continue For
                        Else

                            ' The debtor number takes precedence, and an address that is only a
                            ' creditor falls back to the creditor number. If both are empty, CDbl
                            ' below throws and the line goes to the error dialog.
                            DebNr = Replace(sfields_Adress(56), """", "")
                            KredNr = Replace(sfields_Adress(58), """", "")
                            If DebNr <> "" = True Then
                                OrgNr = DebNr
                            Else
                                OrgNr = KredNr
                            End If

                            OrgNr = OrgNr
                            ' Normalizes the source number: every S is removed, D0 becomes 1 and
                            ' K0 becomes 7. For example, D012345 becomes 112345 and K00815 becomes
                            ' 70815.
                            OrgNr = Replace(OrgNr, "S", "")
                            OrgNr = Replace(OrgNr, "D0", "1")
                            OrgNr = Replace(OrgNr, "K0", "7")
                            ' Passing the text through a Double drops leading zeros, so 00815
                            ' becomes 815. The result is stored back as text.
                            OrgNr = CDbl(OrgNr) * 1

                            ' Numbers longer than five digits are cut to
                            ' Alt_Skr_Laenge_Personenkonten characters from the left. With that
                            ' setting at 5, 112345 becomes 11234. A setting larger than the
                            ' current length makes Substring throw and sends the line to the error
                            ' dialog.
                            If OrgNr.Length > 5 Then
                                OrgNr = OrgNr.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                            Else
                                OrgNr = OrgNr
                            End If
                            ' StammKonto.KONTO gets the converted number, but the table row stores
                            ' the unconverted OrgNr. KonverterAdressen looks addresses up by the
                            ' source number, so the table must keep that form.
                            StammKonto.KONTO = krUmleitungImport.KonverterKonto(OrgNr, faktoren.KrWechselAktiv)
                            StammKonto.KURZBEZ = Replace(sfields_Adress(3), """", "")
                            StammKonto.STRASSE = Replace(sfields_Adress(4), """", "")
                            StammKonto.LAND = Replace(sfields_Adress(5), """", "")
                            StammKonto.PLZ = Replace(sfields_Adress(6), """", "")
                            StammKonto.ORT = Replace(sfields_Adress(7), """", "")
                            StammKonto.PLZPOSTFACH = Replace(sfields_Adress(8), """", "")
                            StammKonto.POSTFACH = Replace(sfields_Adress(9), """", "")
                            StammKonto.ANREDE = Replace(sfields_Adress(10), """", "")
                            StammKonto.Nachname = Replace(sfields_Adress(37), """", "")
                            StammKonto.Vorname = Replace(sfields_Adress(38), """", "")
                            StammKonto.TELEFON1 = Replace(sfields_Adress(89), """", "")
                            StammKonto.TELEFON2 = Replace(sfields_Adress(90), """", "")
                            StammKonto.TELEFAX = Replace(sfields_Adress(91), """", "")
                            StammKonto.MOBIL = Replace(sfields_Adress(94), """", "")
                            StammKonto.EMAIL = Replace(sfields_Adress(97), """", "")

                            ' Bank details are copied onto StammKonto before the row is written,
                            ' so the bank columns of the address row come from DtlAdressenBank.
                            KonverterBanken(AdressID, StammKonto)
                            ' The values are added by position, following the column order of
                            ' DtlAdressen, and KonverterAdressen reads them back by position too.
                            ' A new column must therefore be inserted at the same index in both
                            ' places.
                            DtlAdressen.Rows.Add(AdressID, OrgNr, StammKonto.KURZBEZ, StammKonto.STRASSE, StammKonto.LAND, StammKonto.PLZ, StammKonto.ORT,
                                          StammKonto.PLZPOSTFACH, StammKonto.POSTFACH, StammKonto.ANREDE, StammKonto.Nachname, StammKonto.Vorname,
                                          DebNr, KredNr, StammKonto.TELEFON1, StammKonto.TELEFON2, StammKonto.TELEFAX, StammKonto.MOBIL, StammKonto.EMAIL,
                                          StammKonto.BANKNAME1, StammKonto.BANKKONTO1, StammKonto.BLZ1, StammKonto.IBAN1,
                                          StammKonto.SWIFT1, StammKonto.BANKNAME2, StammKonto.BANKKONTO2, StammKonto.BLZ2, StammKonto.IBAN2,
                                          StammKonto.SWIFT2)

                        End If

                    ' Any other field count uses the shorter layout. A line with fewer fields than
                    ' the highest index read in this branch, 89, throws and reaches the error
                    ' dialog.
                    Case Else
                        AdressID = Replace(sfields_Adress(0), """", "")

                        If IsNumeric(AdressID) = False Then
                            Continue For
                        Else
                            Dim Konto As String = ""
                            Dim Konto2 As String = ""
                            ' In this layout the debtor number is in field 48 and the creditor
                            ' number in field 50, eight columns to the left of their places in the
                            ' 137-field layout.
                            DebNr = Replace(sfields_Adress(48), """", "")
                            KredNr = Replace(sfields_Adress(50), """", "")
                            Konto = DebNr
                            Konto2 = KredNr
                            If DebNr <> "" = True Then
                                OrgNr = DebNr
                            Else
                                OrgNr = KredNr
                            End If

                            OrgNr = OrgNr
                            OrgNr = Replace(OrgNr, "S", "")
                            OrgNr = Replace(OrgNr, "D0", "1")
                            OrgNr = Replace(OrgNr, "K0", "7")
                            OrgNr = CDbl(OrgNr) * 1
                            If OrgNr.Length > 5 Then

                                OrgNr = OrgNr.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                            Else
                                OrgNr = OrgNr
                            End If
                            StammKonto.KONTO = krUmleitungImport.KonverterKonto(OrgNr, faktoren.KrWechselAktiv)
                            StammKonto.KURZBEZ = Replace(sfields_Adress(3), """", "")
                            StammKonto.STRASSE = Replace(sfields_Adress(4), """", "")
                            StammKonto.LAND = Replace(sfields_Adress(5), """", "")
                            StammKonto.PLZ = Replace(sfields_Adress(6), """", "")
                            StammKonto.ORT = Replace(sfields_Adress(7), """", "")
                            StammKonto.PLZPOSTFACH = Replace(sfields_Adress(8), """", "")
                            StammKonto.POSTFACH = Replace(sfields_Adress(9), """", "")
                            StammKonto.ANREDE = Replace(sfields_Adress(10), """", "")
                            ' Name and contact fields are likewise eight columns earlier: 29 and
                            ' 30 for the names, and 81 to 89 for phone, fax, mobile and e-mail.
                            StammKonto.Nachname = Replace(sfields_Adress(29), """", "")
                            StammKonto.Vorname = Replace(sfields_Adress(30), """", "")
                            StammKonto.TELEFON1 = Replace(sfields_Adress(81), """", "")
                            StammKonto.TELEFON2 = Replace(sfields_Adress(82), """", "")
                            StammKonto.TELEFAX = Replace(sfields_Adress(83), """", "")
                            StammKonto.MOBIL = Replace(sfields_Adress(86), """", "")
                            StammKonto.EMAIL = Replace(sfields_Adress(89), """", "")

                            KonverterBanken(AdressID, StammKonto)
                            DtlAdressen.Rows.Add(AdressID, OrgNr, StammKonto.KURZBEZ, StammKonto.STRASSE, StammKonto.LAND, StammKonto.PLZ, StammKonto.ORT,
                                          StammKonto.PLZPOSTFACH, StammKonto.POSTFACH, StammKonto.ANREDE, StammKonto.Nachname, StammKonto.Vorname,
                                          DebNr, KredNr, StammKonto.TELEFON1, StammKonto.TELEFON2, StammKonto.TELEFAX, StammKonto.MOBIL, StammKonto.EMAIL,
                                          StammKonto.BANKNAME1, StammKonto.BANKKONTO1, StammKonto.BLZ1, StammKonto.IBAN1,
                                          StammKonto.SWIFT1, StammKonto.BANKNAME2, StammKonto.BANKKONTO2, StammKonto.BLZ2, StammKonto.IBAN2,
                                          StammKonto.SWIFT2)

                        End If
                End Select

            Catch ex As Exception
                ' OK continues with the next line. Cancel stops the address import and keeps the
                ' rows already added.
                Message = "Fehler bei AdressID: " & AdressID & vbNewLine & ex.Message
                Title = "Hinweis Adressaufbereitung"
                Dim dialresult As DialogResult
                dialresult = MessageBox.Show(Message, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dialresult = DialogResult.OK Then
                Else
                    If dialresult = DialogResult.Cancel Then
                        Exit For
                    End If
                End If

            End Try

        Next
    End Sub

#End Region

#Region "Konten importieren"
    ''' <summary>
    ''' Reads the chart-of-accounts export. Field 3 gives the type of each line: S lines become
    ''' general-ledger accounts, D lines debtors and K lines creditors. Each of them also yields a
    ''' balance record built from the same line. Debtor and creditor records receive address and
    ''' bank data through KonverterAdressen, so DtlAdressen should be filled first. Lines with any
    ''' other type flag add nothing to the lists. At the end, the master and balance lists are
    ''' sorted by numeric account number.
    ''' </summary>
    Private Sub KontenEinlesen(ByVal ListeKonten As List(Of String))

        Dim lineKonto As String
        Dim txtFileNameKonten As String

        Dim sReaderKonto As StringReader
        Dim TxtParKonto As FileIO.TextFieldParser
        Dim Message As String
        Dim Title As String

        Dim StammDebitor As New Personenkonto
        Dim SmplSachkonto As New Sachkonto
        Dim StammUnterkonto As New Unterkonto
        Dim Saldo As New Saldo
        Dim smplBuchung As New Common.Parameter.Buchung


        ' The loop starts at 1 to skip the header line.
        For i As Integer = 1 To ListeKonten.Count - 1
            Dim Konto As String = ""
            Dim Herkunftskz As String = ""

            ' Fresh objects are created for every line. The previous line's objects may already
            ' sit in the result lists, and reusing them would overwrite those entries.
            If Not SmplSachkonto Is Nothing Then
                SmplSachkonto = Nothing
            End If
            SmplSachkonto = New Sachkonto

            If Not StammDebitor Is Nothing Then
                StammDebitor = Nothing
            End If
            StammDebitor = New Personenkonto

            If Not StammUnterkonto Is Nothing Then
                StammUnterkonto = Nothing
            End If
            StammUnterkonto = New Unterkonto

            If Not Saldo Is Nothing Then
                Saldo = Nothing
            End If
            Saldo = New Saldo

            If Not smplBuchung Is Nothing Then
                smplBuchung = Nothing
            End If
            smplBuchung = New Common.Parameter.Buchung


            Dim sfields_Konten() As String
            Try
                lineKonto = ListeKonten.Item(i)
                sReaderKonto = New StringReader(lineKonto)

                TxtParKonto = New FileIO.TextFieldParser(sReaderKonto)
                TxtParKonto.Delimiters = New String() {";"}
                TxtParKonto.TextFieldType = FileIO.FieldType.Delimited
                TxtParKonto.HasFieldsEnclosedInQuotes = True
                sfields_Konten = TxtParKonto.ReadFields

                TxtParKonto.Dispose()
                TxtParKonto = Nothing
                sReaderKonto.Dispose()
                sReaderKonto = Nothing
            Catch ex As Exception
                lineKonto = ListeKonten.Item(i)
                sReaderKonto = New StringReader(lineKonto)

                TxtParKonto = New FileIO.TextFieldParser(sReaderKonto)
                TxtParKonto.Delimiters = New String() {";"}
                TxtParKonto.TextFieldType = FileIO.FieldType.Delimited
                TxtParKonto.HasFieldsEnclosedInQuotes = False
                sfields_Konten = TxtParKonto.ReadFields

                TxtParKonto.Dispose()
                TxtParKonto = Nothing
                sReaderKonto.Dispose()
                sReaderKonto = Nothing
            End Try

            Try
                ' Master records are dated to faktoren.Wj_Beginn and balances to faktoren.Wj_Ende.
                SmplSachkonto.SATZART = "K"
                SmplSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu
                SmplSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn
                StammDebitor.SATZART = "K"
                StammDebitor.MANDANT = faktoren.Mandant_Nummer_Neu
                StammDebitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                Saldo.MANDANT = faktoren.Mandant_Nummer_Neu
                Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende


                ' Field 1 is the source account number. It is normalized with the same
                ' replacements as the address numbers, so D012345 becomes 112345.
                Konto = Replace(sfields_Konten(1), """", "")
                Konto = Replace(Konto, "S", "")
                Konto = Replace(Konto, "D0", "1")
                Konto = Replace(Konto, "K0", "7")
                Herkunftskz = Replace(sfields_Konten(3), """", "")
                ' Truncation depends on the type. General-ledger numbers longer than four
                ' characters are cut to Alt_Skr_Laenge_Sachkonten, and debtor and creditor numbers
                ' longer than five are cut to Alt_Skr_Laenge_Personenkonten. Here the cut happens
                ' before leading zeros are dropped, so the length test counts any leading zeros.
                Select Case Herkunftskz
                    Case "S"
                        If Konto.Length > 4 Then

                            Konto = Konto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                        Else
                            Konto = Konto
                        End If
                    Case "D"
                        If Konto.Length > 5 Then

                            Konto = Konto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            Konto = Konto
                        End If
                    Case "K"
                        If Konto.Length > 5 Then

                            Konto = Konto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            Konto = Konto
                        End If
                    Case Else
                        Konto = Konto
                End Select
                ' Multiplying by 1 turns the text into a number and back, dropping leading zeros.
                ' A non-numeric remainder throws and sends the line to the error dialog.
                Konto = Konto * 1

                ' smplBuchung serves here only as a holder for the converted number; this method
                ' never adds it to a list.
                smplBuchung.KONTO = krUmleitungImport.KonverterKonto(Konto, faktoren.KrWechselAktiv)

                Select Case Herkunftskz

                    Case "S"
                        ' The extension call works on SmplSachkonto, and the KONTO read in the
                        ' following lines is what this call leaves there.
                        SmplSachkonto.KontoNummernErweitern(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Sachkonten)
                        SmplSachkonto.KONTO = SmplSachkonto.KONTO
                        SmplSachkonto.KURZBEZ = Replace(sfields_Konten(2), """", "")
                        SmplSachkonto.BEZEICHNUNG = Replace(sfields_Konten(2), """", "")
                        ' A KONTO of the form main.sub marks a sub-account. The part before the
                        ' dot becomes the account number, and UnterkontoSachkontoErmitteln builds
                        ' the sub-account record from the part after the dot and the description.
                        ' The description fields of the main record are then emptied. KONTO values
                        ' without exactly one dot are kept whole.
                        Dim Unterkonto As String() = Split(SmplSachkonto.KONTO, ".")
                        If Unterkonto.Length = 2 Then
                            SmplSachkonto.KONTO = Unterkonto(0)
                            StammUnterkonto.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, Unterkonto(1), SmplSachkonto.BEZEICHNUNG, Unterkonto(0))
                            SmplSachkonto.KURZBEZ = ""
                            SmplSachkonto.BEZEICHNUNG = ""
                        End If
                        ' The TorderelKonto value in field 34 is converted to a number. An empty or
                        ' non-numeric field throws and sends the row to the error dialog.
                        SmplSachkonto.TorderelKonto = Replace(sfields_Konten(34), """", "") * 1
                        ListeStammSachkonten.Add(SmplSachkonto)
                        ' Only a sub-account record whose SATZARTUKTO is UK is kept, which depends
                        ' on what UnterkontoSachkontoErmitteln has set on it.
                        If StammUnterkonto.SATZARTUKTO = "UK" Then
                            ListeStammUnterkonten.Add(StammUnterkonto)
                        End If
                        ' The balance copies the account number after the split and the
                        ' description that may have been emptied, so a sub-account's balance is
                        ' filed under the main number.
                        Saldo.KONTO = SmplSachkonto.KONTO
                        Saldo.BEZEICHNUNG = SmplSachkonto.BEZEICHNUNG
                        Saldo.TorderelKonto = SmplSachkonto.TorderelKonto
                        Saldo.BuKr = "0"
                        Saldo.EbSoll = Convert.ToDouble(sfields_Konten(53))
                        Saldo.EbHaben = Convert.ToDouble(sfields_Konten(54))
                        Saldo.EbSaldo = Convert.ToDouble(sfields_Konten(55))
                        ' Year movement is the sum of two columns per side: debit from fields 56
                        ' and 87, credit from 57 and 88. The same pairing runs through the end
                        ' balance, fields 58 and 89, and through the periods below.
                        Saldo.JvkzSoll = Convert.ToDouble(sfields_Konten(56)) + Convert.ToDouble(sfields_Konten(87))
                        Saldo.JvkZHaben = Convert.ToDouble(sfields_Konten(57)) + Convert.ToDouble(sfields_Konten(88))
                        ' Rounding to two places removes binary fractions. For example, debit
                        ' 1000.10 and credit 250.05 give 750.05 and not a value such as
                        ' 750.0499999.
                        Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2)
                        Saldo.EndSaldo = Convert.ToDouble(sfields_Konten(58)) + Convert.ToDouble(sfields_Konten(89))
                        ' Period n takes its debit from fields 57+2n and 88+2n, and its credit
                        ' from the next field of each pair. For period 1 that is 59+90 and 60+91,
                        ' and for period 14 it is 85+116 and 86+117.
                        Saldo.Soll01 = Convert.ToDouble(sfields_Konten(59)) + Convert.ToDouble(sfields_Konten(90))
                        Saldo.Haben01 = Convert.ToDouble(sfields_Konten(60)) + Convert.ToDouble(sfields_Konten(91))
                        Saldo.Soll02 = Convert.ToDouble(sfields_Konten(61)) + Convert.ToDouble(sfields_Konten(92))
                        Saldo.Haben02 = Convert.ToDouble(sfields_Konten(62)) + Convert.ToDouble(sfields_Konten(93))
                        Saldo.Soll03 = Convert.ToDouble(sfields_Konten(63)) + Convert.ToDouble(sfields_Konten(94))
                        Saldo.Haben03 = Convert.ToDouble(sfields_Konten(64)) + Convert.ToDouble(sfields_Konten(95))
                        Saldo.Soll04 = Convert.ToDouble(sfields_Konten(65)) + Convert.ToDouble(sfields_Konten(96))
                        Saldo.Haben04 = Convert.ToDouble(sfields_Konten(66)) + Convert.ToDouble(sfields_Konten(97))
                        Saldo.Soll05 = Convert.ToDouble(sfields_Konten(67)) + Convert.ToDouble(sfields_Konten(98))
                        Saldo.Haben05 = Convert.ToDouble(sfields_Konten(68)) + Convert.ToDouble(sfields_Konten(99))
                        Saldo.Soll06 = Convert.ToDouble(sfields_Konten(69)) + Convert.ToDouble(sfields_Konten(100))
                        Saldo.Haben06 = Convert.ToDouble(sfields_Konten(70)) + Convert.ToDouble(sfields_Konten(101))
                        Saldo.Soll07 = Convert.ToDouble(sfields_Konten(71)) + Convert.ToDouble(sfields_Konten(102))
                        Saldo.Haben07 = Convert.ToDouble(sfields_Konten(72)) + Convert.ToDouble(sfields_Konten(103))
                        Saldo.Soll08 = Convert.ToDouble(sfields_Konten(73)) + Convert.ToDouble(sfields_Konten(104))
                        Saldo.Haben08 = Convert.ToDouble(sfields_Konten(74)) + Convert.ToDouble(sfields_Konten(105))
                        Saldo.Soll09 = Convert.ToDouble(sfields_Konten(75)) + Convert.ToDouble(sfields_Konten(106))
                        Saldo.Haben09 = Convert.ToDouble(sfields_Konten(76)) + Convert.ToDouble(sfields_Konten(107))
                        Saldo.Soll10 = Convert.ToDouble(sfields_Konten(77)) + Convert.ToDouble(sfields_Konten(108))
                        Saldo.Haben10 = Convert.ToDouble(sfields_Konten(78)) + Convert.ToDouble(sfields_Konten(109))
                        Saldo.Soll11 = Convert.ToDouble(sfields_Konten(79)) + Convert.ToDouble(sfields_Konten(110))
                        Saldo.Haben11 = Convert.ToDouble(sfields_Konten(80)) + Convert.ToDouble(sfields_Konten(111))
                        Saldo.Soll12 = Convert.ToDouble(sfields_Konten(81)) + Convert.ToDouble(sfields_Konten(112))
                        Saldo.Haben12 = Convert.ToDouble(sfields_Konten(82)) + Convert.ToDouble(sfields_Konten(113))
                        Saldo.Soll13 = Convert.ToDouble(sfields_Konten(83)) + Convert.ToDouble(sfields_Konten(114))
                        Saldo.Haben13 = Convert.ToDouble(sfields_Konten(84)) + Convert.ToDouble(sfields_Konten(115))
                        Saldo.Soll14 = Convert.ToDouble(sfields_Konten(85)) + Convert.ToDouble(sfields_Konten(116))
                        Saldo.Haben14 = Convert.ToDouble(sfields_Konten(86)) + Convert.ToDouble(sfields_Konten(117))

                        ' Accounts whose year debit, year credit and opening balance are all zero
                        ' get no balance record, although their master record is still kept.
                        If Saldo.JvkzSoll <> 0 Or Saldo.JvkZHaben <> 0 Or Saldo.EbSaldo <> 0 Then
                            ListeSaldenSachkonten.Add(Saldo)
                        End If
                    Case "D"
                        ' Debtor lines use the multiplier for person accounts, and the extended
                        ' number comes back on StammDebitor.KONTO.
                        StammDebitor.KontoNummernErweitern(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Personenkonten)
                        StammDebitor.KONTO = StammDebitor.KONTO
                        StammDebitor.KURZBEZ = Replace(sfields_Konten(2), """", "")
                        StammDebitor.BEZEICHNUNG = Replace(sfields_Konten(2), """", "")
                        StammDebitor.TorderelKonto = Replace(sfields_Konten(34), """", "") * 1
                        ' The lookup uses the normalized source number Konto, not the converted
                        ' KONTO, to match the Konto column of DtlAdressen. A debtor without a
                        ' matching address row keeps its chart-of-accounts fields without address
                        ' or bank data.
                        KonverterAdressen(Konto, StammDebitor)
                        ListeStammDebitoren.Add(StammDebitor)
                        Saldo.KONTO = StammDebitor.KONTO
                        Saldo.TorderelKonto = StammDebitor.TorderelKonto
                        Saldo.BEZEICHNUNG = StammDebitor.BEZEICHNUNG
                        Saldo.BuKr = "0"
                        Saldo.EbSoll = Convert.ToDouble(sfields_Konten(53))
                        Saldo.EbHaben = Convert.ToDouble(sfields_Konten(54))
                        Saldo.EbSaldo = Convert.ToDouble(sfields_Konten(55))
                        Saldo.JvkzSoll = Convert.ToDouble(sfields_Konten(56)) + Convert.ToDouble(sfields_Konten(87))
                        Saldo.JvkZHaben = Convert.ToDouble(sfields_Konten(57)) + Convert.ToDouble(sfields_Konten(88))
                        Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2)
                        Saldo.EndSaldo = Convert.ToDouble(sfields_Konten(58)) + Convert.ToDouble(sfields_Konten(89))
                        Saldo.Soll01 = Convert.ToDouble(sfields_Konten(59)) + Convert.ToDouble(sfields_Konten(90))
                        Saldo.Haben01 = Convert.ToDouble(sfields_Konten(60)) + Convert.ToDouble(sfields_Konten(91))
                        Saldo.Soll02 = Convert.ToDouble(sfields_Konten(61)) + Convert.ToDouble(sfields_Konten(92))
                        Saldo.Haben02 = Convert.ToDouble(sfields_Konten(62)) + Convert.ToDouble(sfields_Konten(93))
                        Saldo.Soll03 = Convert.ToDouble(sfields_Konten(63)) + Convert.ToDouble(sfields_Konten(94))
                        Saldo.Haben03 = Convert.ToDouble(sfields_Konten(64)) + Convert.ToDouble(sfields_Konten(95))
                        Saldo.Soll04 = Convert.ToDouble(sfields_Konten(65)) + Convert.ToDouble(sfields_Konten(96))
                        Saldo.Haben04 = Convert.ToDouble(sfields_Konten(66)) + Convert.ToDouble(sfields_Konten(97))
                        Saldo.Soll05 = Convert.ToDouble(sfields_Konten(67)) + Convert.ToDouble(sfields_Konten(98))
                        Saldo.Haben05 = Convert.ToDouble(sfields_Konten(68)) + Convert.ToDouble(sfields_Konten(99))
                        Saldo.Soll06 = Convert.ToDouble(sfields_Konten(69)) + Convert.ToDouble(sfields_Konten(100))
                        Saldo.Haben06 = Convert.ToDouble(sfields_Konten(70)) + Convert.ToDouble(sfields_Konten(101))
                        Saldo.Soll07 = Convert.ToDouble(sfields_Konten(71)) + Convert.ToDouble(sfields_Konten(102))
                        Saldo.Haben07 = Convert.ToDouble(sfields_Konten(72)) + Convert.ToDouble(sfields_Konten(103))
                        Saldo.Soll08 = Convert.ToDouble(sfields_Konten(73)) + Convert.ToDouble(sfields_Konten(104))
                        Saldo.Haben08 = Convert.ToDouble(sfields_Konten(74)) + Convert.ToDouble(sfields_Konten(105))
                        Saldo.Soll09 = Convert.ToDouble(sfields_Konten(75)) + Convert.ToDouble(sfields_Konten(106))
                        Saldo.Haben09 = Convert.ToDouble(sfields_Konten(76)) + Convert.ToDouble(sfields_Konten(107))
                        Saldo.Soll10 = Convert.ToDouble(sfields_Konten(77)) + Convert.ToDouble(sfields_Konten(108))
                        Saldo.Haben10 = Convert.ToDouble(sfields_Konten(78)) + Convert.ToDouble(sfields_Konten(109))
                        Saldo.Soll11 = Convert.ToDouble(sfields_Konten(79)) + Convert.ToDouble(sfields_Konten(110))
                        Saldo.Haben11 = Convert.ToDouble(sfields_Konten(80)) + Convert.ToDouble(sfields_Konten(111))
                        Saldo.Soll12 = Convert.ToDouble(sfields_Konten(81)) + Convert.ToDouble(sfields_Konten(112))
                        Saldo.Haben12 = Convert.ToDouble(sfields_Konten(82)) + Convert.ToDouble(sfields_Konten(113))
                        Saldo.Soll13 = Convert.ToDouble(sfields_Konten(83)) + Convert.ToDouble(sfields_Konten(114))
                        Saldo.Haben13 = Convert.ToDouble(sfields_Konten(84)) + Convert.ToDouble(sfields_Konten(115))
                        Saldo.Soll14 = Convert.ToDouble(sfields_Konten(85)) + Convert.ToDouble(sfields_Konten(116))
                        Saldo.Haben14 = Convert.ToDouble(sfields_Konten(86)) + Convert.ToDouble(sfields_Konten(117))

                        If Saldo.JvkzSoll <> 0 Or Saldo.JvkZHaben <> 0 Or Saldo.EbSaldo <> 0 Then
                            ListeSaldenDebitoren.Add(Saldo)
                        End If
                    ' Creditor lines are handled like debtor lines, reusing the StammDebitor
                    ' object and the same field positions, but they go into the creditor lists.
                    Case "K"
                        StammDebitor.KontoNummernErweitern(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Personenkonten)
                        StammDebitor.KONTO = StammDebitor.KONTO
                        StammDebitor.KURZBEZ = Replace(sfields_Konten(2), """", "")
                        StammDebitor.BEZEICHNUNG = Replace(sfields_Konten(2), """", "")
                        StammDebitor.TorderelKonto = Replace(sfields_Konten(34), """", "") * 1
                        KonverterAdressen(Konto, StammDebitor)
                        ListeStammKreditoren.Add(StammDebitor)
                        Saldo.KONTO = StammDebitor.KONTO
                        Saldo.TorderelKonto = StammDebitor.TorderelKonto
                        Saldo.BEZEICHNUNG = StammDebitor.BEZEICHNUNG
                        Saldo.BuKr = "0"
                        Saldo.EbSoll = Convert.ToDouble(sfields_Konten(53))
                        Saldo.EbHaben = Convert.ToDouble(sfields_Konten(54))
                        Saldo.EbSaldo = Convert.ToDouble(sfields_Konten(55))
                        Saldo.JvkzSoll = Convert.ToDouble(sfields_Konten(56)) + Convert.ToDouble(sfields_Konten(87))
                        Saldo.JvkZHaben = Convert.ToDouble(sfields_Konten(57)) + Convert.ToDouble(sfields_Konten(88))
                        Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2)
                        Saldo.EndSaldo = Convert.ToDouble(sfields_Konten(58)) + Convert.ToDouble(sfields_Konten(89))
                        Saldo.Soll01 = Convert.ToDouble(sfields_Konten(59)) + Convert.ToDouble(sfields_Konten(90))
                        Saldo.Haben01 = Convert.ToDouble(sfields_Konten(60)) + Convert.ToDouble(sfields_Konten(91))
                        Saldo.Soll02 = Convert.ToDouble(sfields_Konten(61)) + Convert.ToDouble(sfields_Konten(92))
                        Saldo.Haben02 = Convert.ToDouble(sfields_Konten(62)) + Convert.ToDouble(sfields_Konten(93))
                        Saldo.Soll03 = Convert.ToDouble(sfields_Konten(63)) + Convert.ToDouble(sfields_Konten(94))
                        Saldo.Haben03 = Convert.ToDouble(sfields_Konten(64)) + Convert.ToDouble(sfields_Konten(95))
                        Saldo.Soll04 = Convert.ToDouble(sfields_Konten(65)) + Convert.ToDouble(sfields_Konten(96))
                        Saldo.Haben04 = Convert.ToDouble(sfields_Konten(66)) + Convert.ToDouble(sfields_Konten(97))
                        Saldo.Soll05 = Convert.ToDouble(sfields_Konten(67)) + Convert.ToDouble(sfields_Konten(98))
                        Saldo.Haben05 = Convert.ToDouble(sfields_Konten(68)) + Convert.ToDouble(sfields_Konten(99))
                        Saldo.Soll06 = Convert.ToDouble(sfields_Konten(69)) + Convert.ToDouble(sfields_Konten(100))
                        Saldo.Haben06 = Convert.ToDouble(sfields_Konten(70)) + Convert.ToDouble(sfields_Konten(101))
                        Saldo.Soll07 = Convert.ToDouble(sfields_Konten(71)) + Convert.ToDouble(sfields_Konten(102))
                        Saldo.Haben07 = Convert.ToDouble(sfields_Konten(72)) + Convert.ToDouble(sfields_Konten(103))
                        Saldo.Soll08 = Convert.ToDouble(sfields_Konten(73)) + Convert.ToDouble(sfields_Konten(104))
                        Saldo.Haben08 = Convert.ToDouble(sfields_Konten(74)) + Convert.ToDouble(sfields_Konten(105))
                        Saldo.Soll09 = Convert.ToDouble(sfields_Konten(75)) + Convert.ToDouble(sfields_Konten(106))
                        Saldo.Haben09 = Convert.ToDouble(sfields_Konten(76)) + Convert.ToDouble(sfields_Konten(107))
                        Saldo.Soll10 = Convert.ToDouble(sfields_Konten(77)) + Convert.ToDouble(sfields_Konten(108))
                        Saldo.Haben10 = Convert.ToDouble(sfields_Konten(78)) + Convert.ToDouble(sfields_Konten(109))
                        Saldo.Soll11 = Convert.ToDouble(sfields_Konten(79)) + Convert.ToDouble(sfields_Konten(110))
                        Saldo.Haben11 = Convert.ToDouble(sfields_Konten(80)) + Convert.ToDouble(sfields_Konten(111))
                        Saldo.Soll12 = Convert.ToDouble(sfields_Konten(81)) + Convert.ToDouble(sfields_Konten(112))
                        Saldo.Haben12 = Convert.ToDouble(sfields_Konten(82)) + Convert.ToDouble(sfields_Konten(113))
                        Saldo.Soll13 = Convert.ToDouble(sfields_Konten(83)) + Convert.ToDouble(sfields_Konten(114))
                        Saldo.Haben13 = Convert.ToDouble(sfields_Konten(84)) + Convert.ToDouble(sfields_Konten(115))
                        Saldo.Soll14 = Convert.ToDouble(sfields_Konten(85)) + Convert.ToDouble(sfields_Konten(116))
                        Saldo.Haben14 = Convert.ToDouble(sfields_Konten(86)) + Convert.ToDouble(sfields_Konten(117))

                        If Saldo.JvkzSoll <> 0 Or Saldo.JvkZHaben <> 0 Or Saldo.EbSaldo <> 0 Then
                            ListeSaldenKreditoren.Add(Saldo)
                        End If
                End Select


            Catch ex As Exception
                ' The message shows field 1 as read. OK moves on to the next line.
                Message = "Fehler bei Konto: " & sfields_Konten(1) & vbNewLine & ex.Message
                Title = "Hinweis Sachkonten"
                Dim dialresult As DialogResult
                dialresult = MessageBox.Show(Message, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dialresult = DialogResult.OK Then
                Else
                    If dialresult = DialogResult.Cancel Then
                        ' Cancel leaves the whole method. The sorting below is then skipped, and
                        ' the lists stay in file order.
                        Exit Sub
                    End If
                End If

            End Try

        Next
        Try
            ' Sorting converts each KONTO to Int64. A general-ledger number that still contains a
            ' dot or another non-digit makes the conversion throw, the message about unresolved
            ' sub-accounts appears, and ListeStammSachkonten stays unsorted.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten Order By Convert.ToInt64(StammSachkonto.KONTO) Select StammSachkonto).ToList

        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

        ' An exception here leaves KontenEinlesen and is reported by the catch in OrdnerAuslesen
        ' with its file-access message. Each query builds a new list that replaces the field.
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO) Select StammDebitoren).ToList
        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO) Select StammKreditoren).ToList

        ' Balances are sorted the same way. These sorts run only when the master sorts above have
        ' succeeded.
        ListeSaldenSachkonten = (From SaldoSachkonten In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO) Select SaldoSachkonten).ToList
        ListeSaldenDebitoren = (From SaldoDebitoren In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO) Select SaldoDebitoren).ToList
        ListeSaldenKreditoren = (From SaldoKreditoren In ListeSaldenKreditoren Order By Convert.ToInt64(SaldoKreditoren.KONTO) Select SaldoKreditoren).ToList

    End Sub
#End Region

#Region "Buchungen importieren"
    ''' <summary>
    ''' Reads the postings export. Each line becomes a main posting. Its account and contra account
    ''' are normalized, truncated, converted and extended according to their type flags in fields 9
    ''' and 11. A tax key is derived from the tax code in field 17 and the chart set in
    ''' faktoren.Skr_Alt. Lines outside the configured period range are dropped. When a tax key
    ''' results, a second posting is built from the tax account and tax amount fields.
    ''' </summary>
    Private Sub BuchungenEinlesen(ByVal ListeOriginalBuchung As List(Of String))
        Dim lineBuchung As String
        Dim txtFileNameBuchungen As String

        Dim sReaderBuchungen As StringReader
        Dim TxtParBuchungen As FileIO.TextFieldParser
        Dim Message As String
        Dim Title As String
        Dim smplBuchung As New Common.Parameter.Buchung
        Dim SmplUnterkonto As New Unterkonto

        For i As Integer = 1 To ListeOriginalBuchung.Count - 1
            Dim Konto As String = ""
            Dim Gegenkonto As String = ""
            Dim Herkunftskz As String = ""
            Dim Herkunftskz2 As String = ""
            Dim Kennung As String = ""
            Dim Kennung2 As String = ""

            ' New objects are created for every line, because the previous line's posting is
            ' already stored in ListeBuchung.
            If Not SmplUnterkonto Is Nothing Then
                SmplUnterkonto = Nothing
            End If
            SmplUnterkonto = New Unterkonto

            If Not smplBuchung Is Nothing Then
                smplBuchung = Nothing
            End If
            smplBuchung = New Common.Parameter.Buchung


            Dim sfields_Buchungen() As String
            Try
                lineBuchung = ListeOriginalBuchung.Item(i)
                sReaderBuchungen = New StringReader(lineBuchung)

                TxtParBuchungen = New FileIO.TextFieldParser(sReaderBuchungen)
                TxtParBuchungen.Delimiters = New String() {";"}
                TxtParBuchungen.TextFieldType = FileIO.FieldType.Delimited
                TxtParBuchungen.HasFieldsEnclosedInQuotes = True
                sfields_Buchungen = TxtParBuchungen.ReadFields

                TxtParBuchungen.Dispose()
                TxtParBuchungen = Nothing
                sReaderBuchungen.Dispose()
                sReaderBuchungen = Nothing
            Catch ex As Exception
                lineBuchung = ListeOriginalBuchung.Item(i)
                sReaderBuchungen = New StringReader(lineBuchung)

                TxtParBuchungen = New FileIO.TextFieldParser(sReaderBuchungen)
                TxtParBuchungen.Delimiters = New String() {";"}
                TxtParBuchungen.TextFieldType = FileIO.FieldType.Delimited
                TxtParBuchungen.HasFieldsEnclosedInQuotes = False
                sfields_Buchungen = TxtParBuchungen.ReadFields

                TxtParBuchungen.Dispose()
                TxtParBuchungen = Nothing
                sReaderBuchungen.Dispose()
                sReaderBuchungen = Nothing
            End Try

            Try

                smplBuchung.SATZART = "B"
                smplBuchung.MANDANT = faktoren.Mandant_Nummer_Neu
                ' Field 5 is the posting record number. Multiplying by 1 turns it into a number,
                ' so a non-numeric value throws.
                smplBuchung.Buchungssatznummer = Replace(sfields_Buchungen(5), """", "") * 1
                smplBuchung.WjMonat = sfields_Buchungen(6)
                ' The posting date comes from the fiscal month in field 6 through
                ' faktoren.BuchungsMonat. The calendar month and year are then parsed from that
                ' text with Date.Parse, so BuchungsMonat must return a date string the current
                ' culture can read.
                smplBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(smplBuchung.WjMonat)
                smplBuchung.KaldenderJahrMonat = Date.Parse(smplBuchung.BUCHUNGSDATUMTAG).Month
                smplBuchung.KaldenderJahrJahr = Date.Parse(smplBuchung.BUCHUNGSDATUMTAG).Year
                ' Field 8 is the source account. It is normalized with the same replacements as in
                ' the chart-of-accounts reader.
                smplBuchung.AltKonto = Replace(sfields_Buchungen(8), """", "")
                smplBuchung.AltKonto = Replace(smplBuchung.AltKonto, "S", "")
                smplBuchung.AltKonto = Replace(smplBuchung.AltKonto, "D0", "1")
                smplBuchung.AltKonto = Replace(smplBuchung.AltKonto, "K0", "7")
                ' A posting without an account is skipped without a message.
                If smplBuchung.AltKonto = "" Then
                    Continue For
                End If

                ' Field 9 is the type flag of the account. The truncation rules match those of
                ' KontenEinlesen.
                Herkunftskz = Replace(sfields_Buchungen(9), """", "")

                Select Case Herkunftskz
                    Case "S"
                        If smplBuchung.AltKonto.Length > 4 Then

                            smplBuchung.AltKonto = smplBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                        Else
                            smplBuchung.AltKonto = smplBuchung.AltKonto
                        End If
                    Case "D"
                        If smplBuchung.AltKonto.Length > 5 Then

                            smplBuchung.AltKonto = smplBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            smplBuchung.AltKonto = smplBuchung.AltKonto
                        End If
                    Case "K"
                        If smplBuchung.AltKonto.Length > 5 Then

                            smplBuchung.AltKonto = smplBuchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            smplBuchung.AltKonto = smplBuchung.AltKonto
                        End If
                    ' Lines whose account type flag is not S, D or K are skipped without a
                    ' message.
                    Case Else
                        Continue For
                End Select
                ' Leading zeros are dropped after truncation, as in KontenEinlesen, so the same
                ' source account yields the same number in both readers.
                smplBuchung.AltKonto = smplBuchung.AltKonto * 1
                ' With the skip list active, SkipKontoCheck may replace the number. A result of
                ' "0" drops the whole posting, including its contra account and tax line.
                If faktoren.SkipKonten_Buchungen = True Then
                    smplBuchung.AltKonto = skipKontenImport.SkipKontoCheck(smplBuchung.AltKonto)
                    If smplBuchung.AltKonto = "0" Then
                        Continue For
                    End If

                End If

                ' The converted number is then extended with the multiplier that belongs to its
                ' type.
                smplBuchung.KONTO = krUmleitungImport.KonverterKonto(smplBuchung.AltKonto, faktoren.KrWechselAktiv)

                Select Case Herkunftskz

                    Case "S"
                        smplBuchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Sachkonten)
                    Case "D"
                        smplBuchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Personenkonten)
                    Case "K"
                        smplBuchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Personenkonten)
                    Case Else
                        smplBuchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Sachkonten)

                End Select
                ' Gegenkonto keeps the main account after extension but before any sub-account
                ' split. It becomes the contra account of a tax posting built from field 25.
                Gegenkonto = smplBuchung.KONTO

                ' A converted number of the form main.sub is resolved through
                ' UnterkontoBuchungErmitteln, which supplies the main account and the sub-account
                ' number. For the account, the split comes after the extension step; for the
                ' contra account below, it comes before it.
                Dim Unterkonto As String() = Split(smplBuchung.KONTO, ".")
                If Unterkonto.Length = 2 Then
                    SmplUnterkonto.UnterkontoBuchungErmitteln(Unterkonto(0), Unterkonto(1))
                    smplBuchung.UKONTO_KONTO = SmplUnterkonto.UKTO_KONTONR
                    smplBuchung.KONTO = SmplUnterkonto.KONTO

                End If

                ' Field 10 is the source contra account and field 11 its type flag. The same
                ' normalization and truncation apply, and an unknown flag skips the posting.
                smplBuchung.AltGegenkonto = Replace(sfields_Buchungen(10), """", "")
                smplBuchung.AltGegenkonto = Replace(smplBuchung.AltGegenkonto, "S", "")
                smplBuchung.AltGegenkonto = Replace(smplBuchung.AltGegenkonto, "D0", "1")
                smplBuchung.AltGegenkonto = Replace(smplBuchung.AltGegenkonto, "K0", "7")
                Herkunftskz2 = Replace(sfields_Buchungen(11), """", "")
                Select Case Herkunftskz2
                    Case "S"
                        If smplBuchung.AltGegenkonto.Length > 4 Then

                            smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                        Else
                            smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto
                        End If
                    Case "D"
                        If smplBuchung.AltGegenkonto.Length > 5 Then

                            smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto
                        End If
                    Case "K"
                        If smplBuchung.AltGegenkonto.Length > 5 Then

                            smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto
                        End If
                    Case Else
                        Continue For
                End Select
                smplBuchung.AltGegenkonto = smplBuchung.AltGegenkonto * 1
                smplBuchung.GEGENKONTO = krUmleitungImport.KonverterKonto(smplBuchung.AltGegenkonto, faktoren.KrWechselAktiv)
                Unterkonto = Split(smplBuchung.GEGENKONTO, ".")
                If Unterkonto.Length = 2 Then
                    SmplUnterkonto.UnterkontoBuchungErmitteln(Unterkonto(0), Unterkonto(1))
                    smplBuchung.UKONTO_GKONTO = SmplUnterkonto.UKTO_KONTONR
                    smplBuchung.GEGENKONTO = SmplUnterkonto.KONTO
                End If

                Select Case Herkunftskz2

                    Case "S"
                        smplBuchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, smplBuchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)

                    Case "D"
                        smplBuchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, smplBuchung.GEGENKONTO, faktoren.Multiplikator_Personenkonten)

                    Case "K"
                        smplBuchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, smplBuchung.GEGENKONTO, faktoren.Multiplikator_Personenkonten)
                    Case Else
                        smplBuchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, smplBuchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)

                End Select
                ' Kennung keeps the final contra account after split and extension. It becomes the
                ' account of a tax posting built from field 28.
                Kennung = smplBuchung.GEGENKONTO

                Select Case smplBuchung.GEGENKONTO

                    Case 1564 * faktoren.Multiplikator_Sachkonten
                        smplBuchung.BUCHUNGSSL = 4
                    Case 1570 * faktoren.Multiplikator_Sachkonten
                        smplBuchung.BUCHUNGSSL = 4
                    Case 1571 * faktoren.Multiplikator_Sachkonten
                        smplBuchung.BUCHUNGSSL = 4
                    Case 1574 * faktoren.Multiplikator_Sachkonten
                        smplBuchung.BUCHUNGSSL = 4
                    Case 1575 * faktoren.Multiplikator_Sachkonten
                        smplBuchung.BUCHUNGSSL = 4
                    Case 1576 * faktoren.Multiplikator_Sachkonten
                        smplBuchung.BUCHUNGSSL = 4
                End Select
                ' The three amount fields are taken as text. Only BETRAG is parsed, from field 16,
                ' using the current culture.
                smplBuchung.BetragSoll = sfields_Buchungen(14)
                smplBuchung.BetragHaben = sfields_Buchungen(15)
                smplBuchung.BetragEingegeben = sfields_Buchungen(16)
                smplBuchung.BETRAG = Convert.ToDouble(Replace(sfields_Buchungen(16), """", ""))

                ' Embedded quotes are removed and the text is wrapped in one pair of quotes. For
                ' example, Miete "Mai" becomes "Miete Mai" with outer quotes only.
                smplBuchung.BUCHUNGSTEXT = """" & Replace(sfields_Buchungen(18), """", "") & """"
                smplBuchung.BELEGNR = sfields_Buchungen(19)
                smplBuchung.BELEGDATUM = sfields_Buchungen(24)
                ' Field 17 is the tax code that selects the tax key below. It is stored as a
                ' number, so 01 becomes 1.
                smplBuchung.BU_FREIESFELD10 = Replace(sfields_Buchungen(17), """", "") * 1
                ' Field 25 is the tax account on the account side. S is removed, numbers longer
                ' than four digits are cut to Alt_Skr_Laenge_Sachkonten, and the result is
                ' multiplied by Multiplikator_Sachkonten. With a multiplier of 10, S1576 becomes
                ' 15760.
                smplBuchung.BU_FREIESFELD11 = Replace(sfields_Buchungen(25), """", "")
                If smplBuchung.BU_FREIESFELD11 <> "" Then
                    If smplBuchung.BU_FREIESFELD11.Contains("S") = True Then
                        smplBuchung.BU_FREIESFELD11 = smplBuchung.BU_FREIESFELD11.Replace("S", "")
                    End If
                    If smplBuchung.BU_FREIESFELD11.Length > 4 Then
                        smplBuchung.BU_FREIESFELD11 = CDbl(smplBuchung.BU_FREIESFELD11.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                    Else
                        smplBuchung.BU_FREIESFELD11 = CDbl(smplBuchung.BU_FREIESFELD11) * faktoren.Multiplikator_Sachkonten
                    End If
                End If

                ' Field 26 is the tax amount that belongs to field 25. Field 28 is the tax account
                ' on the contra side and is treated like field 25, and field 29 is its amount.
                smplBuchung.BU_FREIESFELD12 = Convert.ToDouble(Replace(sfields_Buchungen(26), """", ""))
                smplBuchung.BU_FREIESFELD13 = Replace(sfields_Buchungen(28), """", "")
                If smplBuchung.BU_FREIESFELD13 <> "" Then
                    If smplBuchung.BU_FREIESFELD13.Contains("S") = True Then
                        smplBuchung.BU_FREIESFELD13 = smplBuchung.BU_FREIESFELD13.Replace("S", "")
                    End If
                    If smplBuchung.BU_FREIESFELD13.Length > 4 Then
                        smplBuchung.BU_FREIESFELD13 = CDbl(smplBuchung.BU_FREIESFELD13.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                    Else
                        smplBuchung.BU_FREIESFELD13 = CDbl(smplBuchung.BU_FREIESFELD13) * faktoren.Multiplikator_Sachkonten
                    End If
                End If

                ' Fields 31 and 32 end up in BU_FREIESFELD3 below, paired with the amount from
                ' field 26 or field 29.
                smplBuchung.BU_FREIESFELD14 = Convert.ToDouble(Replace(sfields_Buchungen(29), """", ""))
                smplBuchung.BU_FREIESFELD15 = Convert.ToDouble(Replace(sfields_Buchungen(31), """", ""))
                smplBuchung.BU_FREIESFELD16 = Convert.ToDouble(Replace(sfields_Buchungen(32), """", ""))

                ' Fields 50 and 51 are carried over unchanged apart from quote removal.
                smplBuchung.BU_FREIESFELD17 = Replace(sfields_Buchungen(50), """", "")
                smplBuchung.BU_FREIESFELD18 = Replace(sfields_Buchungen(51), """", "")

                ' BU_FREIESFELD1 gets the account-side tax account if it is non-zero, otherwise
                ' the contra-side one. BU_FREIESFELD2 and 3 take the matching amount and the value
                ' from field 31 or 32. If both sides are zero, these three fields keep their
                ' defaults.
                If smplBuchung.BU_FREIESFELD11 <> 0 Then
                    smplBuchung.BU_FREIESFELD1 = smplBuchung.BU_FREIESFELD11
                ElseIf smplBuchung.BU_FREIESFELD13 <> 0 Then
                    smplBuchung.BU_FREIESFELD1 = smplBuchung.BU_FREIESFELD13
                End If
                If smplBuchung.BU_FREIESFELD12 <> 0 Then
                    smplBuchung.BU_FREIESFELD2 = smplBuchung.BU_FREIESFELD12
                    smplBuchung.BU_FREIESFELD3 = smplBuchung.BU_FREIESFELD15
                ElseIf smplBuchung.BU_FREIESFELD14 <> 0 Then
                    smplBuchung.BU_FREIESFELD2 = smplBuchung.BU_FREIESFELD14
                    smplBuchung.BU_FREIESFELD3 = smplBuchung.BU_FREIESFELD16

                End If

                ' The tax key depends on the chart set. Sets 3 and 51 split at 1700, and sets 4
                ' and 520 split at 1500. Within each set, codes 1, 37 and 26 give key 9 or 3, and
                ' codes 2 and 38 give key 8 or 2. Code 0, an empty code or any other code gives no
                ' key.
                Select Case faktoren.Skr_Alt


                    Case 3

                        Select Case smplBuchung.BU_FREIESFELD10

                            Case ""
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 0
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 1

                                ' Any tax account on the account side gives key 9. Otherwise the
                                ' contra-side tax account, already multiplied, is compared with
                                ' the threshold. With multiplier 1, a contra tax account of 1571
                                ' gives key 9 and one of 1776 gives key 3.
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 9

                                ElseIf smplBuchung.BU_FREIESFELD13 > 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If

                            ' Codes 2 and 38 map to key 8 below the threshold and to key 2 from
                            ' the threshold upward, because the upper branch uses >= and so
                            ' includes 1700 itself.
                            Case 2
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case 37
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 26
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 38
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case Else
                                smplBuchung.BUCHSTEUERSL = ""
                        End Select

                    ' The same decision table applies with threshold 1500. With multiplier 1 and
                    ' code 1, a contra tax account of 1406 gives key 9 and one of 1776 gives key
                    ' 3.
                    Case 4
                        Select Case smplBuchung.BU_FREIESFELD10

                            Case ""
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 0
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 1

                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 9

                                ElseIf smplBuchung.BU_FREIESFELD13 > 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If

                            Case 2
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case 37
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 26
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 38
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case Else
                                smplBuchung.BUCHSTEUERSL = ""
                        End Select
                    ' The decision table uses the 1700 threshold, as for set 3.
                    Case 51
                        Select Case smplBuchung.BU_FREIESFELD10

                            Case ""
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 0
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 1

                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 9

                                ElseIf smplBuchung.BU_FREIESFELD13 > 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If

                            Case 2
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case 37
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 26
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 38
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1700 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case Else
                                smplBuchung.BUCHSTEUERSL = ""
                        End Select
                    ' The decision table uses the 1500 threshold, as for set 4.
                    Case 520
                        Select Case smplBuchung.BU_FREIESFELD10

                            Case ""
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 0
                                smplBuchung.BUCHSTEUERSL = ""
                            Case 1

                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 9

                                ElseIf smplBuchung.BU_FREIESFELD13 > 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If

                            Case 2
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case 37
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 26
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 9
                                ElseIf smplBuchung.BU_FREIESFELD13 > 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 3
                                End If
                            Case 38
                                If smplBuchung.BU_FREIESFELD11 <> "" Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 < 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 8
                                ElseIf smplBuchung.BU_FREIESFELD13 >= 1500 Then
                                    smplBuchung.BUCHSTEUERSL = 2
                                End If
                            Case Else
                                smplBuchung.BUCHSTEUERSL = ""
                        End Select
                    ' For an unsupported chart set, this dialog appears once for every posting
                    ' line. OK keeps the posting without a tax key. Cancel stops reading postings,
                    ' and the current line is not added.
                    Case Else
                        Dim dialresult As DialogResult
                        dialresult = MessageBox.Show("Dieser Kontenrahmen wird noch nicht bei Sage50 unterstützt" & vbNewLine &
                                    "Bitte wenden Sie sich an Ihren Telrovo-Support.", "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If dialresult = DialogResult.OK Then
                        Else
                            If dialresult = DialogResult.Cancel Then
                                Exit For
                            End If
                        End If

                End Select

                ' Fields 33, 36, 38 and 55 are taken as parsed, without quote removal.
                smplBuchung.KennungEB = sfields_Buchungen(33)

                smplBuchung.Buchungstyp = sfields_Buchungen(36)
                smplBuchung.Herkunftskz = sfields_Buchungen(38)
                ' Cost centres: every T is removed from field 52 and every R from field 53, so
                ' T100 becomes 100.
                smplBuchung.KOST1 = Replace(sfields_Buchungen(52), """", "")
                smplBuchung.KOST1 = Replace(smplBuchung.KOST1, "T", "")
                smplBuchung.KOST2 = Replace(sfields_Buchungen(53), """", "")
                smplBuchung.KOST2 = Replace(smplBuchung.KOST2, "R", "")
                smplBuchung.BUCH_USTID = sfields_Buchungen(55)
                ' Field 73 goes through CDbl, which reads the number with the current culture and
                ' throws on an empty field.
                smplBuchung.SKONTIERBETRAG = CDbl(sfields_Buchungen(73))


                ' Key 7 is set when the account or the contra account equals any of the three
                ' configured Neu_Skr_Sv numbers, compared as text. Otherwise the key is 4.
                If smplBuchung.KONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Deb) Or smplBuchung.KONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Kred) Or smplBuchung.KONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Sach) Or smplBuchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Deb) Or smplBuchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Kred) Or smplBuchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Sach) Then
                    smplBuchung.BUCHUNGSSL = 7
                Else
                    smplBuchung.BUCHUNGSSL = 4
                End If

                ' Only postings whose fiscal month in field 6 lies between PeriodeVon and
                ' PeriodeBis, both inclusive, are kept. With a range of 1 to 12, month 13 is
                ' dropped together with its tax line, because Continue For skips the tax block
                ' below.
                If Convert.ToInt32(smplBuchung.WjMonat) * 1 >= faktoren.PeriodeVon And
                    Convert.ToInt32(smplBuchung.WjMonat) * 1 <= faktoren.PeriodeBis = True Then
                    ListeBuchung.Add(smplBuchung)
                Else
                    Continue For
                End If


                ' A second posting is built only when a tax key was derived above. The main
                ' posting is already in ListeBuchung, so the variable is pointed at a fresh
                ' Buchung instead of editing the stored one.
                If smplBuchung.BUCHSTEUERSL <> "" Then
                    If Not SmplUnterkonto Is Nothing Then
                        SmplUnterkonto = Nothing
                    End If
                    SmplUnterkonto = New Unterkonto

                    If Not smplBuchung Is Nothing Then
                        smplBuchung = Nothing
                    End If
                    smplBuchung = New Common.Parameter.Buchung


                    smplBuchung.SATZART = "B"
                    smplBuchung.MANDANT = faktoren.Mandant_Nummer_Neu
                    smplBuchung.WjMonat = sfields_Buchungen(6)
                    ' Field 25 is read again, here as the plain account number for the tax
                    ' posting. S is removed and leading zeros are dropped, then the number is cut
                    ' to Alt_Skr_Laenge_Sachkonten if it is longer than four digits. The
                    ' multiplier used for BU_FREIESFELD11 is not applied here.
                    Dim SteuerKeyFeld As String = Replace(sfields_Buchungen(25), """", "")
                    If Not IsNothing(SteuerKeyFeld) Then
                        If SteuerKeyFeld.Contains("S") = True Then
                            SteuerKeyFeld = Replace(SteuerKeyFeld, "S", "")
                        End If
                        SteuerKeyFeld = SteuerKeyFeld * 1

                        If SteuerKeyFeld.Length > 4 Then
                            SteuerKeyFeld = SteuerKeyFeld.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                        Else
                            SteuerKeyFeld = SteuerKeyFeld
                        End If
                    End If
                    ' Field 28 gets the same treatment for the contra-side tax account.
                    Dim SteuerGegenkontoFeld As String = Replace(sfields_Buchungen(28), """", "")
                    If Not IsNothing(SteuerGegenkontoFeld) Then
                        If SteuerGegenkontoFeld.Contains("S") = True Then
                            SteuerGegenkontoFeld = Replace(SteuerGegenkontoFeld, "S", "")
                        End If
                        SteuerGegenkontoFeld = SteuerGegenkontoFeld * 1

                        If SteuerGegenkontoFeld.Length > 4 Then
                            SteuerGegenkontoFeld = SteuerGegenkontoFeld.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                        Else
                            SteuerGegenkontoFeld = SteuerGegenkontoFeld
                        End If
                    End If

                    ' The account-side tax account takes precedence. If it is non-zero, the tax
                    ' posting books the amount from field 26 from that tax account against the
                    ' main posting's account held in Gegenkonto.
                    If CDbl(SteuerKeyFeld) <> 0 Then

                        smplBuchung.KONTO = krUmleitungImport.KonverterKonto(SteuerKeyFeld, faktoren.KrWechselAktiv)
                        ' The tax account is extended as a general-ledger account, whatever the
                        ' type of the main account.
                        smplBuchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Sachkonten)

                        smplBuchung.BETRAG = Convert.ToDouble(Replace(sfields_Buchungen(26), """", ""))
                        smplBuchung.GEGENKONTO = Gegenkonto
                        smplBuchung.BUCHUNGSTEXT = """" & Replace(sfields_Buchungen(18), """", "") & """"
                        smplBuchung.BELEGNR = sfields_Buchungen(19)
                        smplBuchung.BELEGDATUM = sfields_Buchungen(24)
                        smplBuchung.KennungEB = sfields_Buchungen(33)

                        smplBuchung.Buchungstyp = sfields_Buchungen(36)
                        smplBuchung.Herkunftskz = sfields_Buchungen(38)
                        smplBuchung.KOST1 = Replace(sfields_Buchungen(52), """", "")
                        smplBuchung.KOST1 = Replace(smplBuchung.KOST1, "T", "")
                        smplBuchung.KOST2 = Replace(sfields_Buchungen(53), """", "")
                        smplBuchung.KOST2 = Replace(smplBuchung.KOST2, "R", "")
                        smplBuchung.BUCH_USTID = sfields_Buchungen(55)
                        smplBuchung.SKONTIERBETRAG = CDbl(sfields_Buchungen(73))
                        smplBuchung.BU_FREIESFELD19 = Replace(sfields_Buchungen(79), """", "") ' Skontotage

                        smplBuchung.BU_FREIESFELD10 = Replace(sfields_Buchungen(17), """", "") * 1
                        smplBuchung.BU_FREIESFELD11 = Replace(sfields_Buchungen(25), """", "")
                        If smplBuchung.BU_FREIESFELD11 <> "" Then
                            If smplBuchung.BU_FREIESFELD11.Contains("S") = True Then
                                smplBuchung.BU_FREIESFELD11 = smplBuchung.BU_FREIESFELD11.Replace("S", "")
                            End If
                            If smplBuchung.BU_FREIESFELD11.Length > 4 Then
                                smplBuchung.BU_FREIESFELD11 = CDbl(smplBuchung.BU_FREIESFELD11.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                            Else
                                smplBuchung.BU_FREIESFELD11 = CDbl(smplBuchung.BU_FREIESFELD11) * faktoren.Multiplikator_Sachkonten
                            End If
                        End If

                        smplBuchung.BU_FREIESFELD12 = Convert.ToDouble(Replace(sfields_Buchungen(26), """", ""))
                        smplBuchung.BU_FREIESFELD13 = Replace(sfields_Buchungen(28), """", "")
                        If smplBuchung.BU_FREIESFELD13 <> "" Then
                            If smplBuchung.BU_FREIESFELD13.Contains("S") = True Then
                                smplBuchung.BU_FREIESFELD13 = smplBuchung.BU_FREIESFELD13.Replace("S", "")
                            End If
                            If smplBuchung.BU_FREIESFELD13.Length > 4 Then
                                smplBuchung.BU_FREIESFELD13 = CDbl(smplBuchung.BU_FREIESFELD13.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                            Else
                                smplBuchung.BU_FREIESFELD13 = CDbl(smplBuchung.BU_FREIESFELD13) * faktoren.Multiplikator_Sachkonten
                            End If
                        End If

                        smplBuchung.BU_FREIESFELD14 = Convert.ToDouble(Replace(sfields_Buchungen(29), """", ""))
                        smplBuchung.BU_FREIESFELD15 = Convert.ToDouble(Replace(sfields_Buchungen(31), """", ""))
                        smplBuchung.BU_FREIESFELD16 = Convert.ToDouble(Replace(sfields_Buchungen(32), """", ""))

                        smplBuchung.BU_FREIESFELD17 = Replace(sfields_Buchungen(50), """", "")
                        smplBuchung.BU_FREIESFELD18 = Replace(sfields_Buchungen(51), """", "")

                        If smplBuchung.BU_FREIESFELD11 <> 0 Then
                            smplBuchung.BU_FREIESFELD1 = smplBuchung.BU_FREIESFELD11
                        ElseIf smplBuchung.BU_FREIESFELD13 <> 0 Then
                            smplBuchung.BU_FREIESFELD1 = smplBuchung.BU_FREIESFELD13
                        End If
                        If smplBuchung.BU_FREIESFELD12 <> 0 Then
                            smplBuchung.BU_FREIESFELD2 = smplBuchung.BU_FREIESFELD12
                            smplBuchung.BU_FREIESFELD3 = smplBuchung.BU_FREIESFELD15
                        ElseIf smplBuchung.BU_FREIESFELD14 <> 0 Then
                            smplBuchung.BU_FREIESFELD2 = smplBuchung.BU_FREIESFELD14
                            smplBuchung.BU_FREIESFELD3 = smplBuchung.BU_FREIESFELD16

                        End If

                        ' The date fields are recomputed from field 6 in the same way as for the
                        ' main posting.
                        smplBuchung.WjMonat = sfields_Buchungen(6)
                        smplBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(smplBuchung.WjMonat)
                        smplBuchung.KaldenderJahrMonat = Date.Parse(smplBuchung.BUCHUNGSDATUMTAG).Month
                        smplBuchung.KaldenderJahrJahr = Date.Parse(smplBuchung.BUCHUNGSDATUMTAG).Year
                        ' The tax posting gets key 4, independent of the Neu_Skr_Sv test applied
                        ' to the main posting.
                        smplBuchung.BUCHUNGSSL = 4

                    ElseIf CDbl(SteuerGegenkontoFeld) <> 0 Then

                        ' Otherwise the contra-side tax account from field 28 is used. The posting
                        ' books the amount from field 29 from the main posting's contra account,
                        ' held in Kennung, against that tax account.
                        smplBuchung.KONTO = Kennung
                        smplBuchung.BETRAG = Convert.ToDouble(Replace(sfields_Buchungen(29), """", ""))
                        smplBuchung.GEGENKONTO = krUmleitungImport.KonverterKonto(SteuerGegenkontoFeld, faktoren.KrWechselAktiv)
                        smplBuchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, smplBuchung.GEGENKONTO, faktoren.Multiplikator_Sachkonten)
                        smplBuchung.BUCHUNGSTEXT = """" & Replace(sfields_Buchungen(18), """", "") & """"
                        smplBuchung.BELEGNR = sfields_Buchungen(19)
                        smplBuchung.BELEGDATUM = sfields_Buchungen(24)
                        smplBuchung.KennungEB = sfields_Buchungen(33)

                        smplBuchung.Buchungstyp = sfields_Buchungen(36)
                        smplBuchung.Herkunftskz = sfields_Buchungen(38)
                        smplBuchung.KOST1 = Replace(sfields_Buchungen(52), """", "")
                        smplBuchung.KOST1 = Replace(smplBuchung.KOST1, "T", "")
                        smplBuchung.KOST2 = Replace(sfields_Buchungen(53), """", "")
                        smplBuchung.KOST2 = Replace(smplBuchung.KOST2, "R", "")
                        smplBuchung.BUCH_USTID = sfields_Buchungen(55)
                        smplBuchung.SKONTIERBETRAG = CDbl(sfields_Buchungen(73))

                        smplBuchung.BU_FREIESFELD19 = Replace(sfields_Buchungen(79), """", "") ' Skontotage

                        smplBuchung.BU_FREIESFELD10 = Replace(sfields_Buchungen(17), """", "") * 1
                        smplBuchung.BU_FREIESFELD11 = Replace(sfields_Buchungen(25), """", "")
                        If smplBuchung.BU_FREIESFELD11 <> "" Then
                            If smplBuchung.BU_FREIESFELD11.Contains("S") = True Then
                                smplBuchung.BU_FREIESFELD11 = smplBuchung.BU_FREIESFELD11.Replace("S", "")
                            End If
                            If smplBuchung.BU_FREIESFELD11.Length > 4 Then
                                smplBuchung.BU_FREIESFELD11 = CDbl(smplBuchung.BU_FREIESFELD11.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                            Else
                                smplBuchung.BU_FREIESFELD11 = CDbl(smplBuchung.BU_FREIESFELD11) * faktoren.Multiplikator_Sachkonten
                            End If
                        End If

                        smplBuchung.BU_FREIESFELD12 = Convert.ToDouble(Replace(sfields_Buchungen(26), """", ""))
                        smplBuchung.BU_FREIESFELD13 = Replace(sfields_Buchungen(28), """", "")
                        If smplBuchung.BU_FREIESFELD13 <> "" Then
                            If smplBuchung.BU_FREIESFELD13.Contains("S") = True Then
                                smplBuchung.BU_FREIESFELD13 = smplBuchung.BU_FREIESFELD13.Replace("S", "")
                            End If
                            If smplBuchung.BU_FREIESFELD13.Length > 4 Then
                                smplBuchung.BU_FREIESFELD13 = CDbl(smplBuchung.BU_FREIESFELD13.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)) * faktoren.Multiplikator_Sachkonten
                            Else
                                smplBuchung.BU_FREIESFELD13 = CDbl(smplBuchung.BU_FREIESFELD13) * faktoren.Multiplikator_Sachkonten
                            End If
                        End If

                        smplBuchung.BU_FREIESFELD14 = Convert.ToDouble(Replace(sfields_Buchungen(29), """", ""))
                        smplBuchung.BU_FREIESFELD15 = Convert.ToDouble(Replace(sfields_Buchungen(31), """", ""))
                        smplBuchung.BU_FREIESFELD16 = Convert.ToDouble(Replace(sfields_Buchungen(32), """", ""))

                        smplBuchung.BU_FREIESFELD17 = Replace(sfields_Buchungen(50), """", "")
                        smplBuchung.BU_FREIESFELD18 = Replace(sfields_Buchungen(51), """", "")

                        If smplBuchung.BU_FREIESFELD11 <> 0 Then
                            smplBuchung.BU_FREIESFELD1 = smplBuchung.BU_FREIESFELD11
                        ElseIf smplBuchung.BU_FREIESFELD13 <> 0 Then
                            smplBuchung.BU_FREIESFELD1 = smplBuchung.BU_FREIESFELD13
                        End If
                        If smplBuchung.BU_FREIESFELD12 <> 0 Then
                            smplBuchung.BU_FREIESFELD2 = smplBuchung.BU_FREIESFELD12
                            smplBuchung.BU_FREIESFELD3 = smplBuchung.BU_FREIESFELD15
                        ElseIf smplBuchung.BU_FREIESFELD14 <> 0 Then
                            smplBuchung.BU_FREIESFELD2 = smplBuchung.BU_FREIESFELD14
                            smplBuchung.BU_FREIESFELD3 = smplBuchung.BU_FREIESFELD16

                        End If
                        smplBuchung.WjMonat = sfields_Buchungen(6)
                        smplBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(smplBuchung.WjMonat)
                        smplBuchung.KaldenderJahrMonat = Date.Parse(smplBuchung.BUCHUNGSDATUMTAG).Month
                        smplBuchung.KaldenderJahrJahr = Date.Parse(smplBuchung.BUCHUNGSDATUMTAG).Year
                        smplBuchung.BUCHUNGSSL = 4

                    End If

                    ' The tax posting follows its main posting directly, so each pair stays
                    ' adjacent in ListeBuchung.
                    ListeBuchung.Add(smplBuchung)

                End If

            Catch ex As Exception
                ' The message shows field 5 as read. OK skips the line, and Cancel ends the
                ' posting import with the lines added so far.
                Message = "Unvollständiger Datensatz bei Buchungsnummer: " & sfields_Buchungen(5) & vbNewLine & ex.Message
                Title = "Hinweis Buchungen"
                Dim dialresult As DialogResult
                dialresult = MessageBox.Show(Message, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dialresult = DialogResult.OK Then
                Else
                    If dialresult = DialogResult.Cancel Then
                        Exit For
                    End If
                End If

            End Try

        Next

    End Sub
#End Region

#Region "OP-Listen importieren"
    ''' <summary>
    ''' Reads the open-item export. Lines whose payment state in field 47 is bezahlt, in any letter
    ''' case, are skipped. The rest become OffenerPosten records, with the account from field 48 and
    ''' the type from field 2: 0 means debtor, 1 creditor, and anything else general ledger. Each
    ''' item is booked against the clearing account configured for its type. It is stored both in
    ''' its typed list and in ListeOffenePosten.
    ''' </summary>
    Private Sub OffenPostenEinlesen(ListeOriginalOffenePosten As List(Of String))
        Dim lineOffenePosten As String
        Dim txtFileNameOffenePosten As String

        Dim sReaderOffenePosten As StringReader
        Dim TxtParOffenePosten As FileIO.TextFieldParser
        Dim Message As String
        Dim Title As String
        Dim smplOffenePosten As OffenerPosten

        Dim StammDebitor As New Personenkonto
        Dim StammSachkonto As New Sachkonto
        Dim StammUnterkonto As New Unterkonto
        Dim smplBuchung As New Common.Parameter.Buchung

        ' The loop starts at 1 to skip the header line.
        For i As Integer = 1 To ListeOriginalOffenePosten.Count - 1
            Dim Konto As String = ""
            Dim Herkunftskz As String = ""

            If Not StammSachkonto Is Nothing Then
                StammSachkonto = Nothing
            End If
            StammSachkonto = New Sachkonto

            If Not StammDebitor Is Nothing Then
                StammDebitor = Nothing
            End If
            StammDebitor = New Personenkonto

            If Not StammUnterkonto Is Nothing Then
                StammUnterkonto = Nothing
            End If
            StammUnterkonto = New Unterkonto

            If Not smplBuchung Is Nothing Then
                smplBuchung = Nothing
            End If
            smplBuchung = New Common.Parameter.Buchung

            ' smplOffenePosten is declared without New, and the Is Nothing test also covers the
            ' first pass. A new object is created for every line because earlier ones are already
            ' in the lists.
            If Not smplOffenePosten Is Nothing Then
                smplOffenePosten = Nothing
            End If
            smplOffenePosten = New OffenerPosten


            Dim sfields_OffenePosten() As String
            Try
                lineOffenePosten = ListeOriginalOffenePosten.Item(i)
                sReaderOffenePosten = New StringReader(lineOffenePosten)

                TxtParOffenePosten = New FileIO.TextFieldParser(sReaderOffenePosten)
                TxtParOffenePosten.Delimiters = New String() {";"}
                TxtParOffenePosten.TextFieldType = FileIO.FieldType.Delimited
                TxtParOffenePosten.HasFieldsEnclosedInQuotes = True
                sfields_OffenePosten = TxtParOffenePosten.ReadFields

                TxtParOffenePosten.Dispose()
                TxtParOffenePosten = Nothing
                sReaderOffenePosten.Dispose()
                sReaderOffenePosten = Nothing
            Catch ex As Exception
                lineOffenePosten = ListeOriginalOffenePosten.Item(i)
                sReaderOffenePosten = New StringReader(lineOffenePosten)

                TxtParOffenePosten = New FileIO.TextFieldParser(sReaderOffenePosten)
                TxtParOffenePosten.Delimiters = New String() {";"}
                TxtParOffenePosten.TextFieldType = FileIO.FieldType.Delimited
                TxtParOffenePosten.HasFieldsEnclosedInQuotes = False
                sfields_OffenePosten = TxtParOffenePosten.ReadFields

                TxtParOffenePosten.Dispose()
                TxtParOffenePosten = Nothing
                sReaderOffenePosten.Dispose()
                sReaderOffenePosten = Nothing
            End Try
            Try
                Dim Konto2 As String = ""
                Dim Typ As String = ""
                smplOffenePosten.SATZART = "B"
                smplOffenePosten.MANDANT = faktoren.Mandant_Nummer_Neu

                ' Open items are dated with the day of the import run, not with a date from the
                ' file.
                smplOffenePosten.BUCHUNGSDATUMTAG = Today
                ' Lowercasing makes the paid test in the Select below case-insensitive.
                smplOffenePosten.Zahlkennzeichen = Replace(sfields_OffenePosten(47), """", "").ToLower

                Select Case smplOffenePosten.Zahlkennzeichen

                    Case "bezahlt"
                        Continue For
                    Case Else

                        ' Field 0 is kept as the running number.
                        smplOffenePosten.LfdNummer = sfields_OffenePosten(0)

                        Konto = Replace(sfields_OffenePosten(48), """", "")
                        Konto2 = Replace(sfields_OffenePosten(2), """", "")

                        ' The account is normalized as in the other readers. Here, however,
                        ' leading zeros are dropped before the truncation test, whereas
                        ' KontenEinlesen truncates first.
                        Konto = Replace(Konto, "S", "")
                        Konto = Replace(Konto, "D0", "1")
                        Konto = Replace(Konto, "K0", "7")
                        Konto = Konto * 1
                        ' Field 2 selects the type. It is compared with the numeric Case values,
                        ' so "0" means debtor and "1" means creditor.
                        Select Case Konto2


                            Case 0
                                If Konto.Length > 5 Then

                                    Konto = Konto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                                Else
                                    Konto = Konto
                                End If
                                Typ = "D"
                            Case 1
                                If Konto.Length > 5 Then

                                    Konto = Konto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                                Else
                                    Konto = Konto
                                End If
                                Typ = "K"
                            ' Any other value counts as general ledger, with the four-digit
                            ' truncation rule.
                            Case Else
                                If Konto.Length > 4 Then
                                    Konto = Konto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten)
                                Else
                                    Konto = Konto
                                End If
                                Typ = "S"
                        End Select


                        ' smplBuchung only carries the converted number into the extension call.
                        ' The call works on smplOffenePosten, and its KONTO is what gets stored.
                        smplBuchung.KONTO = krUmleitungImport.KonverterKonto(Konto, faktoren.KrWechselAktiv)

                        Select Case Typ
                            Case "D", "K"
                                smplOffenePosten.KontoNummernErweiternOpPersKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Personenkonten)
                                smplOffenePosten.KONTO = smplOffenePosten.KONTO
                            Case Else
                                smplOffenePosten.KontoNummernErweiternOpSachKto(faktoren.KrWechselAktiv, smplBuchung.KONTO, faktoren.Multiplikator_Sachkonten)
                                smplOffenePosten.KONTO = smplOffenePosten.KONTO

                        End Select


                        ' These values are assigned as read, so any conversion to numbers or dates
                        ' is left to the properties of OffenerPosten. Quote characters remain only
                        ' when the line fell back to unquoted parsing.
                        smplOffenePosten.BetragRechnung = sfields_OffenePosten(6)
                        smplOffenePosten.BELEGNR = sfields_OffenePosten(4)
                        smplOffenePosten.BUCHUNGSTEXT = sfields_OffenePosten(5)
                        smplOffenePosten.BetragZahlung = sfields_OffenePosten(37)
                        smplOffenePosten.BETRAG = sfields_OffenePosten(38)

                        smplOffenePosten.BELEGDATUM = sfields_OffenePosten(39)
                        smplOffenePosten.FaelligkeitsDatum = sfields_OffenePosten(40)
                        smplOffenePosten.Nettotage = sfields_OffenePosten(41)
                        smplOffenePosten.SkontoProzent1 = sfields_OffenePosten(42)
                        smplOffenePosten.Skontotage1 = sfields_OffenePosten(43)
                        smplOffenePosten.SkontoProzent2 = sfields_OffenePosten(44)
                        smplOffenePosten.Skontotage2 = sfields_OffenePosten(45)
                        smplOffenePosten.Mahnstufe = sfields_OffenePosten(53)
                        smplOffenePosten.OpNummer = sfields_OffenePosten(73)

                        ' Every open item gets booking key 90.
                        smplOffenePosten.BUCHUNGSSL = 90
                        ' The contra account is the clearing account configured for the type, and
                        ' the item goes into the matching typed list.
                        Select Case Typ
                            Case "D"
                                smplOffenePosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren
                                ListeAddOpDebitoren.Add(smplOffenePosten)
                            Case "K"
                                smplOffenePosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren
                                ListeAddOpKreditoren.Add(smplOffenePosten)
                            Case Else
                                smplOffenePosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten
                                ListeAddOpSachkonten.Add(smplOffenePosten)
                        End Select
                        ' The same object also goes into the combined list that DateienErstellen
                        ' exports.
                        ListeOffenePosten.Add(smplOffenePosten)

                End Select

            Catch ex As Exception
                ' OK skips the line, and Cancel stops the open-item import.
                Message = "Fehler bei Konto: " & sfields_OffenePosten(48) & vbNewLine & ex.Message
                Title = "Hinweis Offene Posten"
                Dim dialresult As DialogResult
                dialresult = MessageBox.Show(Message, Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dialresult = DialogResult.OK Then
                Else
                    If dialresult = DialogResult.Cancel Then
                        Exit For
                    End If
                End If

            End Try
        Next
    End Sub
#End Region

#Region "Konverter"

    ''' <summary>
    ''' Copies bank data from the first DtlAdressenBank row whose AdressID equals the given key onto
    ''' StammKonto. Cells holding DBNull leave the corresponding property unchanged. A linear scan
    ''' runs for each address, so the cost grows with the number of addresses times the number of
    ''' bank rows.
    ''' </summary>
    Private Function KonverterBanken(AdressID As String, StammKonto As Personenkonto)
        Dim DT = DtlAdressenBank
        For i As Integer = 0 To DT.Rows.Count - 1
            ' The key is compared with column 0 as text. When the table has no rows, nothing is
            ' copied.
            If AdressID = DT.Rows(i)(0) = True Then
                If IsDBNull(DT.Rows(i)(1)) = False Then
                    StammKonto.BANKNAME1 = DT.Rows(i)(1)
                End If
                If IsDBNull(DT.Rows(i)(2)) = False Then
                    StammKonto.BANKKONTO1 = DT.Rows(i)(2)
                End If
                If IsDBNull(DT.Rows(i)(3)) = False Then
                    StammKonto.BLZ1 = DT.Rows(i)(3)
                End If
                If IsDBNull(DT.Rows(i)(4)) = False Then
                    StammKonto.IBAN1 = DT.Rows(i)(4)
                End If
                If IsDBNull(DT.Rows(i)(5)) = False Then
                    StammKonto.SWIFT1 = DT.Rows(i)(5)
                End If
                If IsDBNull(DT.Rows(i)(6)) = False Then
                    StammKonto.BANKNAME2 = DT.Rows(i)(6)
                End If
                If IsDBNull(DT.Rows(i)(7)) = False Then
                    StammKonto.BANKKONTO2 = DT.Rows(i)(7)
                End If
                If IsDBNull(DT.Rows(i)(8)) = False Then
                    StammKonto.BLZ2 = DT.Rows(i)(8)
                End If
                If IsDBNull(DT.Rows(i)(9)) = False Then
                    StammKonto.IBAN2 = DT.Rows(i)(9)
                End If
                If IsDBNull(DT.Rows(i)(10)) = False Then
                    StammKonto.SWIFT2 = DT.Rows(i)(10)
                End If
                ' Stopping at the first match means that a second bank row for the same address is
                ' not merged in.
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Copies address, contact and bank data from the first DtlAdressen row whose Konto column
    ''' equals KontoAlt onto StammKonto, reading the columns by their positions in DtlAdressen. The
    ''' short name in column 2 and the debtor and creditor numbers in columns 12 and 13 are not
    ''' copied, so the account keeps the name taken from the chart of accounts.
    ''' </summary>
    Private Function KonverterAdressen(KontoAlt As String, StammKonto As Personenkonto)
        Dim DT = DtlAdressen
        For i As Integer = 0 To DT.Rows.Count - 1
            ' KontoAlt must be the normalized source number, the same form that AdressenEinlesen
            ' stored in column 1.
            If KontoAlt = DT.Rows(i)(1) = True Then
                If IsDBNull(DT.Rows(i)(3)) = False Then
                    StammKonto.STRASSE = DT.Rows(i)(3)
                End If
                If IsDBNull(DT.Rows(i)(4)) = False Then
                    StammKonto.LAND = DT.Rows(i)(4)
                End If
                If IsDBNull(DT.Rows(i)(5)) = False Then
                    StammKonto.PLZ = DT.Rows(i)(5)
                End If
                If IsDBNull(DT.Rows(i)(6)) = False Then
                    StammKonto.ORT = DT.Rows(i)(6)
                End If
                If IsDBNull(DT.Rows(i)(7)) = False Then
                    StammKonto.PLZPOSTFACH = DT.Rows(i)(7)
                End If
                If IsDBNull(DT.Rows(i)(8)) = False Then
                    StammKonto.POSTFACH = DT.Rows(i)(8)
                End If
                If IsDBNull(DT.Rows(i)(9)) = False Then
                    StammKonto.ANREDE = DT.Rows(i)(9)
                End If
                ' Surname and first name also fill BEZEICHNUNG2 and BEZEICHNUNG3.
                If IsDBNull(DT.Rows(i)(10)) = False Then
                    StammKonto.BEZEICHNUNG2 = DT.Rows(i)(10)

                    StammKonto.Nachname = DT.Rows(i)(10)
                End If
                If IsDBNull(DT.Rows(i)(11)) = False Then
                    StammKonto.BEZEICHNUNG3 = DT.Rows(i)(11)
                    StammKonto.Vorname = DT.Rows(i)(11)
                End If
                If IsDBNull(DT.Rows(i)(14)) = False Then
                    StammKonto.TELEFON1 = DT.Rows(i)(14)
                End If
                If IsDBNull(DT.Rows(i)(15)) = False Then
                    StammKonto.TELEFON2 = DT.Rows(i)(15)
                End If
                If IsDBNull(DT.Rows(i)(16)) = False Then
                    StammKonto.TELEFAX = DT.Rows(i)(16)
                End If
                If IsDBNull(DT.Rows(i)(17)) = False Then
                    StammKonto.MOBIL = DT.Rows(i)(17)
                End If
                If IsDBNull(DT.Rows(i)(18)) = False Then
                    StammKonto.EMAIL = DT.Rows(i)(18)
                End If
                If IsDBNull(DT.Rows(i)(19)) = False Then
                    StammKonto.BANKNAME1 = DT.Rows(i)(19)
                End If
                If IsDBNull(DT.Rows(i)(20)) = False Then
                    StammKonto.BANKKONTO1 = DT.Rows(i)(20)
                End If
                If IsDBNull(DT.Rows(i)(21)) = False Then
                    StammKonto.BLZ1 = DT.Rows(i)(21)
                End If
                If IsDBNull(DT.Rows(i)(22)) = False Then
                    StammKonto.IBAN1 = DT.Rows(i)(22)
                End If
                If IsDBNull(DT.Rows(i)(23)) = False Then
                    StammKonto.SWIFT1 = DT.Rows(i)(23)
                End If
                If IsDBNull(DT.Rows(i)(24)) = False Then
                    StammKonto.BANKNAME2 = DT.Rows(i)(24)
                End If
                If IsDBNull(DT.Rows(i)(25)) = False Then
                    StammKonto.BANKKONTO2 = DT.Rows(i)(25)
                End If
                If IsDBNull(DT.Rows(i)(26)) = False Then
                    StammKonto.BLZ2 = DT.Rows(i)(26)
                End If
                If IsDBNull(DT.Rows(i)(27)) = False Then
                    StammKonto.IBAN2 = DT.Rows(i)(27)
                End If
                If IsDBNull(DT.Rows(i)(28)) = False Then
                    StammKonto.SWIFT2 = DT.Rows(i)(28)
                End If
                ' Only the first matching address row is used.
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Exports the collected lists through the exporter chosen by faktoren.ZalvoVo. No reader in
    ''' this class fills asset, investment-deduction or client master data, so those lists are
    ''' passed empty, and the chart-of-accounts argument is a new default Kontenrahmen. Call this
    ''' after OrdnerAuslesen. The open items are passed as the combined ListeOffenePosten.
    ''' </summary>
    Public Sub DateienErstellen()

        ' GetAusgabe picks the IAusgabe implementation for the configured target. Its DoExport
        ' receives the settings and all lists in the order shown.
        Dim ausgabeDateien As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)
        ausgabeDateien.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))

    End Sub

#End Region


End Class
