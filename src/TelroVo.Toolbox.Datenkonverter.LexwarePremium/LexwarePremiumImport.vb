' Converts a folder of tab-separated accounting export files into in-memory lists of accounts, sub
' accounts, bookings, balances and fixed assets, then hands those lists to an Ausgabe object that
' writes the output. FaktorenImportieren must run first, because every other method except
' MandantenEinlesen reads its paths, flags, number ranges, multipliers and period bounds from
' mFaktoren. OrdnerAuslesen clears the result lists and scans the import folder recursively. It
' sends each file, chosen by a fragment of its name, to one converter, and mFaktoren.Aufbereitung
' selects the account-sheet route (1) or the journal route (0). DateienErstellen must come
' afterwards, since it only writes what the converters collected.
Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Holds every result as a field, so one instance carries state from OrdnerAuslesen to
''' DateienErstellen, and callers read the public lists directly. The converters start at index 1 of
''' each file and treat the first line as a header. Each account converter passes every account
''' number through krUmleitungImport and tests the result against the ranges in mFaktoren. A result
''' with exactly one dot, such as 1200.5, is handled as main account 1200 with sub account 5.
''' </summary>
Public Class LexwarePremiumImport
    ''' <summary>
    ''' KonverterKonto is called with each raw account number and mFaktoren.KrWechselAktiv, and its
    ''' result becomes KONTO, GEGENKONTO or the Saldo number. The range tests in KontenEinlesen and
    ''' SaldenKonvertieren use this result, while JournalKonvertieren tests the unmapped number
    ''' instead.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' SkipKontoCheck is consulted only when SkipGrundBuchungen or SkipGrundSusaSachkonten equals
    ''' 1. A returned "0" makes the caller drop the row, and in the booking converters any other
    ''' return replaces AltKonto.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Holds a default Faktoren until FaktorenImportieren replaces it. The converters and
    ''' DateienErstellen read it at call time, so it has to be set before OrdnerAuslesen.
    ''' </summary>
    Private mFaktoren As New Faktoren
    ''' <summary>
    ''' Only DateienErstellen uses this instance, and only to call BelegeKopieren; no booking
    ''' collected here is stored in it.
    ''' </summary>
    Private mBuchung As New Buchung
#Region "Listendefinition PersonenOperationen"
    ''' <summary>
    ''' Its sixteen columns are added by MandantenEinlesen the first time it runs, and later calls
    ''' only clear the rows. The column order must therefore keep matching the Rows.Add call there.
    ''' </summary>
    Public DtlMandant As New DataTable
    ''' <summary>
    ''' KontenEinlesen fills the master lists and then normally replaces each field with a new
    ''' sorted List. A reference taken before that still points at the unsorted list, so read the
    ''' fields again after OrdnerAuslesen.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto)
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    ''' <summary>
    ''' KontenEinlesen adds an entry here only for account rows whose Unterkonto came back marked
    ''' "UK"; this list is never sorted.
    ''' </summary>
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    ''' <summary>
    ''' Receives every booking from KontenblattKonvertieren or JournalKonvertieren in file order.
    ''' That includes the extra bookings the journal builds from columns 11 and 13, and nothing here
    ''' sorts or de-duplicates it.
    ''' </summary>
    Public ListeBuchung As New List(Of Buchung)
    Private ListeJournalInformationen As New List(Of Buchung)
    ''' <summary>
    ''' SaldenKonvertieren fills the three balance lists and, like the master lists, replaces them
    ''' with sorted copies at its end.
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    Private ListeOffenePosten As New List(Of OffenerPosten)
    ''' <summary>
    ''' Holds the semicolon rows built by MandantenEinlesen. Neither that method nor OrdnerAuslesen
    ''' clears it, so each call appends to the rows of earlier calls.
    ''' </summary>
    Private ListeMandantendaten As New List(Of String)
    Private ListeMandantendatenImport As New List(Of String)
    ''' <summary>
    ''' Holds the full paths of the files directly inside the voucher folder next to a journal file.
    ''' Only the journal route fills it, and DateienErstellen passes it to BelegeKopieren.
    ''' </summary>
    Private ListeOriginalBelege As New List(Of String)
    ''' <summary>
    ''' Holds one delimited line per fixed asset, built by AnlagKonverter and written unchanged to
    ''' InventarStamm.csv by DateienErstellen.
    ''' </summary>
    Private ListeWirtschaftsstamm As New List(Of String)
#End Region
    ''' <summary>
    ''' Points at the voucher folder beside the last matching import file: "Belege" next to a
    ''' kto_bp_sach file in route 1, or "BELEGE" next to a journal file in route 0. A later match
    ''' overwrites an earlier one. It is not reset between calls, so it keeps an older value when no
    ''' such file is found, and it is Nothing if none was ever found, which Directory.Exists reports
    ''' as False.
    ''' </summary>
    Public PathBelegeOriginal As String
#Region "Methoden"
    ''' <summary>
    ''' Only the first element is taken and the rest are ignored. An empty list throws
    ''' ArgumentOutOfRangeException before mFaktoren changes.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))
        mFaktoren = ListeFaktoren(0)
    End Sub
    ''' <summary>
    ''' Reads the import folder under the current settings. Each file is loaded whole with
    ''' Encoding.Default and then handed to its converter. The status label names the current phase,
    ''' and Application.DoEvents lets the form repaint before the blocking read. Any exception
    ''' escaping a read or a converter is reported as a locked file and the loop moves on to the
    ''' next file, so one bad file does not stop the others.
    ''' </summary>
    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)
        ' Starts as True and is compared with each Contains result, so a branch is taken exactly
        ' when the lowercased file name contains the fragment. Nothing sets it to anything but
        ' True.
        Dim bloDatei As Boolean = True
        Dim fiDatei As FileInfo
        Dim PathImport As String
        Dim ListeOriginalKonten As New List(Of String)
        Dim ListeOriginalKontenblatt As New List(Of String)
        Dim ListeOriginalJournal As New List(Of String)
        Dim ListeOriginalSalden As New List(Of String)
        Dim ListeAnlagImport As New List(Of String)
        ' Each list that DateienErstellen reads is emptied here, so a second call does not mix its
        ' rows with the first. ListeMandantendaten and DtlMandant are left alone.
        ListeOriginalBelege.Clear()
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()
        ListeWirtschaftsstamm.Clear()
        Dim PathOriginalKonten As String
        Dim PathOriginalKontenblatt As String
        Dim PathOriginalSalden As String
        Dim PathOriginalJournal As String
        Dim PathOriginalAnlag As String
        ' Value 1 takes the account-sheet route and 0 the journal route. Both also read the chart
        ' of accounts, the balance lists and, with ChkAnlag, the asset files. Any other value
        ' reads nothing, leaving every cleared list empty.
        Select Case mFaktoren.Aufbereitung
            Case 1
                '##############################################
                'Beginn Aufbereitung Summen und Salden
                '##############################################
                For Each FileStammdaten As String In FileIO.FileSystem.GetFiles(mFaktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "ktpl*.txt")
                    ' The search pattern limits matches to ktpl*.txt in every subfolder, and each
                    ' match is converted and appended separately. Two charts of accounts in
                    ' different subfolders can therefore produce duplicate master entries.
                    fiDatei = New FileInfo(FileStammdaten)
                    If bloDatei = fiDatei.Name.ToLower.Contains("ktpl") Then
                        ' The chart is read when any one of the three flags is set. KontenEinlesen
                        ' then fills all three master lists, whichever flag caused the read.
                        If mFaktoren.ChkSachkonten Or mFaktoren.ChkDebitoren Or mFaktoren.ChkKreditoren Then
                            statusBar.SetTsLabel1("Konten")
                            Application.DoEvents()
                            PathOriginalKonten = fiDatei.ToString
                            Try
                                ' ReadAllLines loads the whole file at once, so the file handle is
                                ' already closed when KontenEinlesen runs. Row errors are handled
                                ' inside KontenEinlesen; only what escapes it reaches this catch,
                                ' which always shows the locked-file message.
                                ListeOriginalKonten = File.ReadAllLines(PathOriginalKonten, Encoding.Default).ToList
                                KontenEinlesen(ListeOriginalKonten)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kontenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next
                ' This is a second pass over every .txt file below the import folder. The
                ' If/ElseIf order decides names that contain more than one fragment: kto_bp_pers
                ' wins over kto_bp_sach, which wins over sald_bp.
                For Each FileKontenblatt As String In FileIO.FileSystem.GetFiles(mFaktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
                    fiDatei = New FileInfo(FileKontenblatt)
                    bloDatei = True
                    If bloDatei = fiDatei.Name.ToLower.Contains("kto_bp_pers") Then
                        If mFaktoren.ChkBuchungen Then
                            statusBar.SetTsLabel1("Buchungen Personen")
                            ' The list is cleared and then replaced by the new file's lines, so
                            ' each sheet is converted on its own and its bookings are appended
                            ' after those of earlier sheets.
                            ListeOriginalKontenblatt.Clear()
                            Application.DoEvents()
                            PathOriginalKontenblatt = fiDatei.ToString
                            PathImport = fiDatei.DirectoryName
                            Try
                                ListeOriginalKontenblatt = File.ReadAllLines(PathOriginalKontenblatt, Encoding.Default).ToList
                                ' Person-account sheets and general-ledger sheets go through the
                                ' same converter. Their bookings end up together in ListeBuchung,
                                ' with no marker of the sheet they came from.
                                KontenblattKonvertieren(ListeOriginalKontenblatt)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Personen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try

                        End If
                    ElseIf bloDatei = fiDatei.Name.ToLower.Contains("kto_bp_sach") Then
                        If mFaktoren.ChkBuchungen Then
                            statusBar.SetTsLabel1("Buchungen Sachkonten")
                            ListeOriginalKontenblatt.Clear()
                            Application.DoEvents()
                            PathOriginalKontenblatt = fiDatei.ToString
                            PathImport = fiDatei.DirectoryName
                            ' In this route only the kto_bp_sach branch sets the voucher folder,
                            ' and DateienErstellen copies no vouchers for Aufbereitung 1.
                            PathBelegeOriginal = Path.Combine(PathImport, "Belege")
                            Try
                                ListeOriginalKontenblatt = File.ReadAllLines(PathOriginalKontenblatt, Encoding.Default).ToList
                                KontenblattKonvertieren(ListeOriginalKontenblatt)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try

                        End If
                    ElseIf bloDatei = fiDatei.Name.ToLower.Contains("sald_bp") Then
                        ' Balance files are read only when ChkSaldenlisten is set. Each matching
                        ' file appends to the three balance lists, and SaldenKonvertieren sorts
                        ' those lists again after every file.
                        If mFaktoren.ChkSaldenlisten Then
                            statusBar.SetTsLabel1("Salden")
                            Application.DoEvents()
                            PathOriginalSalden = fiDatei.ToString
                            Try
                                ListeOriginalSalden = File.ReadAllLines(PathOriginalSalden, Encoding.Default).ToList
                                SaldenKonvertieren(ListeOriginalSalden)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next

                '#########################################################################################
                'Beginn Aufbereitung Anlagesystem
                '#########################################################################################
                If mFaktoren.ChkAnlag = True Then
                    ' Runs after the booking pass. bloDatei is still True here, so the test again
                    ' means that the lowercased name contains anlagenspiegel. Each matching file
                    ' appends its rows to ListeWirtschaftsstamm.
                    For Each FileAnlagenspiegel As String In FileIO.FileSystem.GetFiles(mFaktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "anlagenspiegel*.txt".ToLower)
                        fiDatei = New FileInfo(FileAnlagenspiegel)
                        If bloDatei = fiDatei.Name.ToLower.Contains("anlagenspiegel") Then
                            statusBar.SetTsLabel1("Anlagenbuchhaltung")
                            Application.DoEvents()
                            PathOriginalAnlag = fiDatei.ToString
                            Try
                                ListeAnlagImport = File.ReadAllLines(PathOriginalAnlag, Encoding.Default).ToList
                                ' AnlagKonverter catches nothing itself, so a short row ends it
                                ' with an exception and this catch shows the locked-file message.
                                ' Rows converted before that one stay in ListeWirtschaftsstamm.
                                AnlagKonverter(ListeAnlagImport)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Anlagenbuchhaltung", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    Next
                End If
                '############################################
                'Ende Aufbereitung Anlagesystem
                '############################################

            Case 0
                '##############################################
                'Beginn Aufbereitung Journal
                '##############################################
                For Each FileStammdaten As String In FileIO.FileSystem.GetFiles(mFaktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "ktpl*.txt")
                    ' This is the same chart-of-accounts pass as in route 1. JournalKonvertieren
                    ' below does not read the master lists it fills.
                    fiDatei = New FileInfo(FileStammdaten)
                    If bloDatei = fiDatei.Name.ToLower.Contains("ktpl") Then
                        If mFaktoren.ChkSachkonten Or mFaktoren.ChkDebitoren Or mFaktoren.ChkKreditoren Then
                            statusBar.SetTsLabel1("Konten")
                            Application.DoEvents()
                            PathOriginalKonten = fiDatei.ToString
                            Try
                                ListeOriginalKonten = File.ReadAllLines(PathOriginalKonten, Encoding.Default).ToList
                                KontenEinlesen(ListeOriginalKonten)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kontenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next
                For Each FileKontenblatt As String In FileIO.FileSystem.GetFiles(mFaktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
                    fiDatei = New FileInfo(FileKontenblatt)
                    bloDatei = True
                    ' Any .txt name containing jour is taken as a booking journal. The journal
                    ' test comes before sald_bp, so a name containing both fragments is treated as
                    ' a journal.
                    If bloDatei = fiDatei.Name.ToLower.Contains("jour") Then
                        If mFaktoren.ChkBuchungen Then
                            statusBar.SetTsLabel1("Buchungsjournal")
                            Application.DoEvents()
                            PathOriginalJournal = fiDatei.ToString
                            PathImport = fiDatei.DirectoryName
                            ' The voucher folder is looked for next to the journal.
                            ' FileSystem.GetFiles with only a directory lists its top level, so
                            ' vouchers in its subfolders are not collected. Without the folder the
                            ' list keeps what it had, which is empty after the Clear above unless
                            ' an earlier journal filled it.
                            PathBelegeOriginal = Path.Combine(PathImport, "BELEGE")
                            If Directory.Exists(PathBelegeOriginal) Then
                                ListeOriginalBelege = FileIO.FileSystem.GetFiles(PathBelegeOriginal).ToList
                            End If
                            Try
                                ListeOriginalJournal = File.ReadAllLines(PathOriginalJournal, Encoding.Default).ToList
                                ' Each journal file appends its bookings to ListeBuchung,
                                ' including the extra bookings built from columns 11 and 13.
                                JournalKonvertieren(ListeOriginalJournal)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try

                        End If
                    ElseIf bloDatei = fiDatei.Name.ToLower.Contains("sald_bp") Then
                        If mFaktoren.ChkSaldenlisten Then
                            statusBar.SetTsLabel1("Salden")
                            Application.DoEvents()
                            PathOriginalSalden = fiDatei.ToString
                            Try
                                ListeOriginalSalden = File.ReadAllLines(PathOriginalSalden, Encoding.Default).ToList
                                SaldenKonvertieren(ListeOriginalSalden)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    End If
                Next

                '#########################################################################################
                'Beginn Aufbereitung Anlagesystem
                '########################################################################################
                If mFaktoren.ChkAnlag = True Then
                    For Each FileAnlagenspiegel As String In FileIO.FileSystem.GetFiles(mFaktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "anlagenspiegel*.txt".ToLower)
                        fiDatei = New FileInfo(FileAnlagenspiegel)
                        If bloDatei = fiDatei.Name.ToLower.Contains("anlagenspiegel") Then
                            statusBar.SetTsLabel1("Anlagenbuchhaltung")
                            Application.DoEvents()
                            PathOriginalAnlag = fiDatei.ToString
                            Try
                                ListeAnlagImport = File.ReadAllLines(PathOriginalAnlag, Encoding.Default).ToList
                                AnlagKonverter(ListeAnlagImport)
                            Catch ex As Exception
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Anlagenbuchhaltung", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    Next
                End If
                '############################################
                'Ende Aufbereitung Anlagesystem
                '############################################
        End Select
    End Sub
    ''' <summary>
    ''' Fills DtlMandant and ListeMandantendaten from every file under PathImportMandant whose name
    ''' contains firma; it neither reads nor changes mFaktoren. Each data row is split at tabs, and
    ''' column 11 supplies the fiscal-year range. The year taken from the file name is replaced in
    ''' every row by the two-digit start year.
    ''' </summary>
    Public Sub MandantenEinlesen(PathImportMandant As String)
        Dim objMandantenstamm As New Mandantenstamm
        Dim fileStammdaten As String = ""
        Dim KurzbezeichnungFile() As String
        Dim RechtsformFile() As String
        Dim JahrFile As String = ""
        Dim MandantStrasse As String
        Dim MandantDaten() As String
        Dim PathImport As String = ""
        Dim Delimiter As String = ";"
        ' Rows are cleared on every call, but the columns are created only once, guarded by the
        ' Mandant column. A DataTable that already has a Mandant column must therefore also have
        ' the other fifteen columns in this order.
        DtlMandant.Rows.Clear()
        If Not DtlMandant.Columns.Contains("Mandant") Then
            With DtlMandant
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Jahr", Type.GetType("System.String"))
                .Columns.Add("Kurzbez.", Type.GetType("System.String"))
                .Columns.Add("Strasse", Type.GetType("System.String"))
                .Columns.Add("Plz", Type.GetType("System.String"))
                .Columns.Add("Ort", Type.GetType("System.String"))
                .Columns.Add("Telefon", Type.GetType("System.String"))
                .Columns.Add("Fax", Type.GetType("System.String"))
                .Columns.Add("Email", Type.GetType("System.String"))
                .Columns.Add("Url", Type.GetType("System.String"))
                .Columns.Add("Hauswaehrung", Type.GetType("System.String"))
                .Columns.Add("BesteuerArt", Type.GetType("System.String"))
                .Columns.Add("SKR", Type.GetType("System.String"))
                .Columns.Add("Anmeldezeitraum", Type.GetType("System.String"))
                .Columns.Add("WjBeginn", Type.GetType("System.String"))
                .Columns.Add("WjEnde", Type.GetType("System.String"))
            End With
        End If
        ' GetName keeps only the file name, which the firma test and the year extraction use.
        ' fInfo.DirectoryName supplies the folder, and the read path is rebuilt from the two.
        For Each fileStammdaten In FileIO.FileSystem.GetFiles(PathImportMandant, FileIO.SearchOption.SearchAllSubDirectories, "f*.txt".ToLower)
            Dim fInfo As System.IO.FileInfo = _
                FileIO.FileSystem.GetFileInfo(fileStammdaten)
            fileStammdaten = FileIO.FileSystem.GetName(fileStammdaten)
            PathImport = fInfo.DirectoryName

            ' The Continue For is needed: without it, a non-firma file would rerun the inner loop
            ' over the previous firma file's lines, which are still held in
            ' ListeMandantendatenImport.
            If fileStammdaten.ToLower.Contains("firma") Then
                ListeMandantendatenImport = File.ReadAllLines(Path.Combine(PathImport, fileStammdaten), Encoding.Default).ToList
                ' Replace is case-sensitive here, so only a lowercase firma_bp prefix is removed.
                ' firma_bp23.txt gives 23, while Firma_BP23.txt gives Firma_BP23; in both cases
                ' Jahr is overwritten per row below.
                JahrFile = Replace(fileStammdaten, "firma_bp", "").Replace(".txt", "")
            Else
                Continue For
            End If
            ' Index 0 is the header line, so a file with only a header adds no rows.
            For ListenZaehler As Int64 = 1 To ListeMandantendatenImport.Count - 1
                ' A fresh Mandantenstamm for each row means no field set for one row carries over
                ' to the next.
                objMandantenstamm = Nothing
                objMandantenstamm = New Mandantenstamm
                Try
                    ' This is a plain Split at tabs, without the quote handling the other
                    ' converters get from TextFieldParser, so quotes stay part of the values. A
                    ' row needs at least twelve fields, up to index 11; otherwise the catch below
                    ' reports it.
                    MandantDaten = Split(ListeMandantendatenImport(ListenZaehler), vbTab)

                    '###########################################
                    'Bereich Mandantenstamm
                    '##########################################
                    If String.IsNullOrEmpty(MandantDaten(0)) Then
                        ' Rows with an empty first field, blank lines included, are skipped
                        ' without a message, because Split of an empty line gives one empty field.
                        Continue For
                    End If
                    objMandantenstamm.Jahr = JahrFile 'Das Mandantenjahr wird aktueliiert auf WjBeginnJahr
                    objMandantenstamm.Kurzbezeichnung = MandantDaten(0)
                    MandantStrasse = MandantDaten(1)
                    objMandantenstamm.Strasse = MandantStrasse
                    objMandantenstamm.Plz = MandantDaten(2)
                    objMandantenstamm.Ort = MandantDaten(3)
                    objMandantenstamm.Telefon1 = MandantDaten(4)
                    objMandantenstamm.Fax = MandantDaten(5)
                    objMandantenstamm.Email = MandantDaten(6)
                    objMandantenstamm.Url = MandantDaten(7)
                    ' Every € in the currency text becomes EUR, so "€" gives "EUR"; any other
                    ' currency text passes through unchanged.
                    objMandantenstamm.Hauswaehrung = Replace(MandantDaten(8), "€", "EUR")
                    objMandantenstamm.Besteuerungsart = MandantDaten(9)
                    ' This is an exact string match. Only the first text maps to "0"; the second
                    ' and every other value, including an empty one, map to "1".
                    If objMandantenstamm.Besteuerungsart = "Einnahmen-Überschussrechnung" Then
                        objMandantenstamm.Besteuerungsart = "0"
                    ElseIf objMandantenstamm.Besteuerungsart = "Betriebsvermögensvergleich" Then
                        objMandantenstamm.Besteuerungsart = "1"
                    Else
                        objMandantenstamm.Besteuerungsart = "1"
                    End If
                    objMandantenstamm.Voranmeldezeitraum = "0"
                    ' Takes the two characters starting at index 4, so "abcd03x" gives "03". A
                    ' value shorter than six characters throws, and the row is reported.
                    objMandantenstamm.SKR = MandantDaten(10).Substring(4, 2)
                    ' Column 11 is split at the hyphen and each half at its dots. For "01.01.23 -
                    ' 31.12.23", the start half "01.01.23 " loses all its spaces and gives
                    ' WjBeginn 01.01.2023. The end half " 31.12.23" has its parts left-trimmed and
                    ' gives WjEnde 31.12.2023. Both years are built as "20" followed by the
                    ' two-digit value.
                    KurzbezeichnungFile = Split(MandantDaten(11), "-")
                    RechtsformFile = Split(KurzbezeichnungFile(0), ".")
                    objMandantenstamm.WjBeginnTag = LTrim(Replace(RechtsformFile(0), " ", ""))
                    objMandantenstamm.WjBeginnMonat = LTrim(Replace(RechtsformFile(1), " ", ""))
                    objMandantenstamm.WjBeginnJahr = LTrim(Replace(RechtsformFile(2), " ", ""))
                    objMandantenstamm.WjBeginn = objMandantenstamm.WjBeginnTag & "." & objMandantenstamm.WjBeginnMonat & ".20" & objMandantenstamm.WjBeginnJahr
                    RechtsformFile = Split(KurzbezeichnungFile(1), ".")
                    objMandantenstamm.WjEndeTag = LTrim(RechtsformFile(0))
                    objMandantenstamm.WjEndeMonat = LTrim(RechtsformFile(1))
                    objMandantenstamm.WjEndeJahr = LTrim(RechtsformFile(2))
                    ' Jahr ends as the two-digit start year, such as "23", replacing the year
                    ' taken from the file name.
                    objMandantenstamm.Jahr = objMandantenstamm.WjBeginnJahr
                    objMandantenstamm.WjEnde = objMandantenstamm.WjEndeTag & "." & objMandantenstamm.WjEndeMonat & ".20" & objMandantenstamm.WjEndeJahr
                    ' The values must follow the sixteen-column order created above.
                    ' Mandantennummer is not assigned in this method.
                    DtlMandant.Rows.Add(objMandantenstamm.Mandantennummer, objMandantenstamm.Jahr, objMandantenstamm.Kurzbezeichnung,
                            objMandantenstamm.Strasse, objMandantenstamm.Plz, objMandantenstamm.Ort, objMandantenstamm.Telefon1,
                            objMandantenstamm.Fax, objMandantenstamm.Email, objMandantenstamm.Url, objMandantenstamm.Hauswaehrung,
                            objMandantenstamm.Besteuerungsart, objMandantenstamm.SKR, objMandantenstamm.Voranmeldezeitraum, objMandantenstamm.WjBeginn, objMandantenstamm.WjEnde)
                    ' Builds 54 semicolon-separated fields joined by 53 delimiters. Name, street,
                    ' postcode and city fill fields 0 to 3, SKR field 7, LaengeSachkonten field 9
                    ' and the currency field 10. The fiscal-year start day, month and year fill
                    ' fields 11 to 13, and the end fills 14 to 16. Every other field stays empty,
                    ' and readers of this line rely on these positions.
                    ListeMandantendaten.Add([String].Concat( _
                            objMandantenstamm.Kurzbezeichnung + Delimiter + _
                            objMandantenstamm.Strasse + Delimiter + _
                            objMandantenstamm.Plz + Delimiter + _
                            objMandantenstamm.Ort + Delimiter + Delimiter + Delimiter + Delimiter + _
                            objMandantenstamm.SKR + Delimiter + Delimiter + _
                            objMandantenstamm.LaengeSachkonten + Delimiter + _
                            objMandantenstamm.Hauswaehrung + Delimiter + _
                            objMandantenstamm.WjBeginnTag + Delimiter + _
                            objMandantenstamm.WjBeginnMonat + Delimiter + _
                            objMandantenstamm.WjBeginnJahr + Delimiter + _
                            objMandantenstamm.WjEndeTag + Delimiter + _
                            objMandantenstamm.WjEndeMonat + Delimiter + _
                            objMandantenstamm.WjEndeJahr + Delimiter + _
                            Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + _
                            Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + _
                            Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + _
                            Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + _
                            Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + _
                            Delimiter + Delimiter + Delimiter + Delimiter + Delimiter + Delimiter))
                Catch ex As Exception
                    ' Any failure in a row, such as fewer than twelve fields or a short SKR or
                    ' date value, shows the row's first field and continues with the next row.
                    MessageBox.Show("Fehlerhafter Satzaufbau in Lexwaredatei: " & MandantDaten(0), "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next
        Next

    End Sub
    ''' <summary>
    ''' Turns each chart-of-accounts line into a Sachkonto or Personenkonto and, for a dotted
    ''' number, also an Unterkonto. Column 0 holds the account number and column 1 its name. Every
    ''' master entry gets SATZART K, mFaktoren.WjBeginn as its date and MandantNeu as its client,
    ''' and the three lists are sorted by number at the end.
    ''' </summary>
    Private Sub KontenEinlesen(ListeOriginalKonten As List(Of String))
        Dim zeilenReader As IO.StringReader
        Dim parser As FileIO.TextFieldParser
        Dim objPersonenkonto As New Personenkonto
        Dim objSachkonto As New Sachkonto
        Dim objBuchung As New Buchung
        Dim objUnterkonto As New Unterkonto
        For ListenZaehler As Integer = 1 To ListeOriginalKonten.Count - 1
            Dim MandantDaten() As String
            Dim PersonenkontoAktuell As String = ""
            Dim PersonenkontoArt As String = ""
            ' Fresh objects for each row mean no field set for one account carries over to the
            ' next.
            objSachkonto = Nothing
            objSachkonto = New Sachkonto

            objUnterkonto = Nothing
            objUnterkonto = New Unterkonto

            objPersonenkonto = Nothing
            objPersonenkonto = New Personenkonto

            objBuchung = Nothing
            objBuchung = New Buchung

            Try
                ' The first parse honours quotes. A line with an unbalanced quote makes ReadFields
                ' throw, and the catch parses the same line again with quotes taken literally.
                ' TextFieldParser skips blank lines, so ReadFields returns Nothing for them and
                ' MandantDaten stays Nothing.
                zeilenReader = New StringReader(ListeOriginalKonten(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            Catch ex As Exception
                ' An exception in this second attempt is not caught in this method. It ends the
                ' method with the master lists unsorted, and OrdnerAuslesen then shows its
                ' locked-file message.
                zeilenReader = New StringReader(ListeOriginalKonten(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            End Try
            Try
                objSachkonto.SATZART = "K"
                objSachkonto.BUCHUNGSDATUMTAG = mFaktoren.WjBeginn
                objSachkonto.MANDANT = mFaktoren.MandantNeu
                objPersonenkonto.SATZART = "K"
                objPersonenkonto.BUCHUNGSDATUMTAG = mFaktoren.WjBeginn
                objPersonenkonto.MANDANT = mFaktoren.MandantNeu
                ' Multiplying by 1 turns the text into a number and back, which drops leading
                ' zeros, so "01200" becomes "1200". Non-numeric text throws, and the row goes to
                ' the error dialog below.
                PersonenkontoAktuell = MandantDaten(0) * 1
                ' objBuchung only carries the mapped number here; it is never added to a list.
                objBuchung.KONTO = krUmleitungImport.KonverterKonto(PersonenkontoAktuell, mFaktoren.KrWechselAktiv)
                objSachkonto.KONTO = objBuchung.KONTO
                objSachkonto.BEZEICHNUNG = MandantDaten(1)
                objSachkonto.KURZBEZ = MandantDaten(1)
                ' A mapped number with one dot, such as "1200.5", keeps 1200 as the master account
                ' and passes sub account 5 with the row's name to UnterkontoSachkontoErmitteln.
                ' The master entry then carries empty names, so the name goes only to the
                ' Unterkonto. A number with two or more dots stays whole and fails the numeric
                ' tests below.
                Dim KtoEbenen() As String = Split(objSachkonto.KONTO, ".")
                If KtoEbenen.Length = 2 Then
                    objSachkonto.KONTO = KtoEbenen(0)
                    objUnterkonto.UnterkontoSachkontoErmitteln(mFaktoren.MandantNeu, mFaktoren.WjBeginn, KtoEbenen(1), objSachkonto.BEZEICHNUNG, KtoEbenen(0))
                    objSachkonto.KURZBEZ = ""
                    objSachkonto.BEZEICHNUNG = ""
                End If
                PersonenkontoArt = MandantDaten(2)
                ' The number is multiplied by MultiplikatorPersonenkonten and tested first against
                ' the debtor range, then against the creditor range; anything else is a
                ' general-ledger account. With a multiplier of 10 and a debtor range of 100000 to
                ' 699999, account 12000 gives 120000 and counts as D. The extension step then uses
                ' the multiplier that belongs to that type.
                If objSachkonto.KONTO * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objSachkonto.KONTO * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                    PersonenkontoArt = "D"
                ElseIf objSachkonto.KONTO * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objSachkonto.KONTO * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                    PersonenkontoArt = "K"
                Else
                    PersonenkontoArt = "S"
                End If
                If PersonenkontoArt = "S" Then
                    objSachkonto.KontoNummernErweitern(mFaktoren.KrWechselAktiv, objSachkonto.KONTO, mFaktoren.MultiplikatorSachkonten)
                    objSachkonto.KONTO = objSachkonto.KONTO
                ElseIf PersonenkontoArt = "D" Or PersonenkontoArt = "K" Then
                    objPersonenkonto.KontoNummernErweitern(mFaktoren.KrWechselAktiv, objSachkonto.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                    objSachkonto.KONTO = objPersonenkonto.KONTO
                End If
                ' Routing into the lists uses the extended number and fixed boundaries, not the
                ' D/K/S type. Numbers up to NeuBisSachkonten go to the general-ledger accounts,
                ' numbers above that and below NeuVonKreditoren go to the debtors, and all others
                ' go to the creditors. Debtor and creditor entries copy their number and names
                ' from objSachkonto, because only that object holds the names.
                If objSachkonto.KONTO <= mFaktoren.NeuBisSachkonten Then
                    ListeStammSachkonten.Add(objSachkonto)
                ElseIf objSachkonto.KONTO < mFaktoren.NeuVonKreditoren And objSachkonto.KONTO > mFaktoren.NeuBisSachkonten Then
                    objPersonenkonto.KONTO = objSachkonto.KONTO
                    objPersonenkonto.KURZBEZ = objSachkonto.KURZBEZ
                    objPersonenkonto.BEZEICHNUNG = objSachkonto.BEZEICHNUNG
                    ListeStammDebitoren.Add(objPersonenkonto)
                Else
                    objPersonenkonto.KONTO = objSachkonto.KONTO
                    objPersonenkonto.KURZBEZ = objSachkonto.KURZBEZ
                    objPersonenkonto.BEZEICHNUNG = objSachkonto.BEZEICHNUNG
                    ListeStammKreditoren.Add(objPersonenkonto)
                End If
                ' Only a row whose Unterkonto was marked "UK" by UnterkontoSachkontoErmitteln adds
                ' a sub account. The master account from the same row has already been added above
                ' in every case.
                If objUnterkonto.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(objUnterkonto)
                End If
            Catch ex As Exception
                ' Blank lines leave MandantDaten as Nothing and are skipped silently. For other
                ' rows, OK continues with the next row, while Cancel leaves the method at once and
                ' skips the sorting below. The master lists then stay in file order and keep the
                ' rows added so far.
                If MandantDaten Is Nothing Then Continue For
                Dim dlgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & MandantDaten(0) & vbNewLine & ex.Message, "Hinweis Kontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dlgResult = System.Windows.Forms.DialogResult.OK Then

                ElseIf dlgResult = System.Windows.Forms.DialogResult.Cancel Then

                    Exit Sub
                End If
            End Try
        Next

        Try
            ' Sorts by the number as Int64. The LINQ sort is stable, so equal numbers keep their
            ' file order. If any number is not an integer, ToList throws, the list stays unsorted
            ' and the user is told that sub accounts were not resolved.
            ListeStammSachkonten = (From StammSachkonto As Sachkonto In ListeStammSachkonten Select StammSachkonto Order By Convert.ToInt64(StammSachkonto.KONTO)).ToList()
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

        ' The debtor sort has no catch, so a non-integer debtor number throws out of the method to
        ' OrdnerAuslesen, which reports it as a locked file. The creditor sort below swallows the
        ' same failure and leaves its list unsorted.
        ListeStammDebitoren = (From StammDebitoren As Personenkonto In ListeStammDebitoren Select StammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO)).ToList()
        Try
            ListeStammKreditoren = (From StammKreditoren As Personenkonto In ListeStammKreditoren Select StammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO)).ToList()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Converts account-sheet lines, one booking per line. The columns read are: 0 booking number,
    ''' 1 account, 3 date as dd.mm.yy, 4 voucher number, 5 text, 6 contra account, 7 debit, 8
    ''' credit, 9 and 10 BU_FREIESFELD2 and 3, and 12 BUCH_USTID. Only bookings in the fiscal months
    ''' from PeriodeVon to PeriodeBis are appended to ListeBuchung.
    ''' </summary>
    Private Sub KontenblattKonvertieren(ListeOriginalKontenblatt As List(Of String))
        Dim zeilenReader As IO.StringReader
        Dim parser As FileIO.TextFieldParser
        Dim objBuchungsstapel As New Buchung
        Dim objUnterkonto As New Unterkonto
        For ListenZaehler As Integer = 1 To ListeOriginalKontenblatt.Count - 1
            Dim MandantDaten() As String
            objBuchungsstapel = Nothing
            objBuchungsstapel = New Buchung
            objUnterkonto = Nothing
            objUnterkonto = New Unterkonto

            Try
                zeilenReader = New StringReader(ListeOriginalKontenblatt(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            Catch ex As Exception
                zeilenReader = New StringReader(ListeOriginalKontenblatt(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            End Try
            Try
                objBuchungsstapel.SATZART = "B"
                objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                objBuchungsstapel.Buchungssatznummer = MandantDaten(0)
                ' The account is normalised as in the chart of accounts, so "01200" times 1 gives
                ' 1200. The skip check runs on this old number before any mapping, and a "0" drops
                ' the line.
                objBuchungsstapel.AltKonto = MandantDaten(1) * 1
                If mFaktoren.SkipGrundBuchungen = 1 Then
                    objBuchungsstapel.AltKonto = skipKontenImport.SkipKontoCheck(objBuchungsstapel.AltKonto)
                    If objBuchungsstapel.AltKonto = "0" Then
                        Continue For
                    End If
                End If
                ' Mapping happens after the skip check. A dotted result such as "1200.5" is
                ' resolved by UnterkontoBuchungErmitteln, which supplies both the main KONTO and
                ' UKONTO_KONTO.
                objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                Dim KtoEbenen() As String = Split(objBuchungsstapel.KONTO, ".")
                If KtoEbenen.Length = 2 Then
                    objUnterkonto.UnterkontoBuchungErmitteln(KtoEbenen(0), KtoEbenen(1))
                    objBuchungsstapel.UKONTO_KONTO = objUnterkonto.UKTO_KONTONR
                    objBuchungsstapel.KONTO = objUnterkonto.KONTO
                End If
                '###########################################
                'Bereich Basis-Buchungsstapel
                '##########################################
                Dim DatumJahrTagMonat() As String
                ' Column 3 must have three dot-separated parts: day, month and a two-digit year.
                ' "15.03.23" gives month 03, year 2023 and BELEGDATUM 15.03.2023, which also
                ' becomes the booking date. Fewer parts throw, and the line goes to the catch.
                DatumJahrTagMonat = Split(MandantDaten(3), ".")
                objBuchungsstapel.KaldenderJahrMonat = DatumJahrTagMonat(1)
                objBuchungsstapel.KaldenderJahrJahr = "20" & DatumJahrTagMonat(2)
                objBuchungsstapel.BELEGDATUM = DatumJahrTagMonat(0) & "." & objBuchungsstapel.KaldenderJahrMonat & "." & objBuchungsstapel.KaldenderJahrJahr
                objBuchungsstapel.BUCHUNGSDATUMTAG = objBuchungsstapel.BELEGDATUM
                ' WjMonat is computed by mFaktoren from WjBeginn and the booking date. It is the
                ' value checked against PeriodeVon and PeriodeBis at the end.
                objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                objBuchungsstapel.BELEGNR = MandantDaten(4)
                ' Inner quotes are removed and the text is wrapped in a single pair, so Rent "May"
                ' becomes "Rent May" with quotes only around the whole text.
                objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")
                ' A numeric contra account is normalised, so "08400" becomes "8400". Otherwise
                ' every "div." is replaced by "0": a bare "div." becomes "0" and any other text is
                ' kept. This value is later copied to AltGegenkonto.
                If IsNumeric(MandantDaten(6)) Then
                    objBuchungsstapel.BU_FREIESFELD1 = MandantDaten(6) * 1 '#Bereich GKONTO   objBuchungsstapel.AltGegenkonto
                Else
                    objBuchungsstapel.BU_FREIESFELD1 = Replace(MandantDaten(6), "div.", "0") '#Bereich GKONTO   objBuchungsstapel.AltGegenkonto
                End If

                ' Non-numeric amounts, including an empty column, count as 0, so a line with only
                ' a credit amount still yields a BETRAG.
                If IsNumeric(MandantDaten(7)) Then
                    objBuchungsstapel.BetragSoll = MandantDaten(7) '#Bereich "Saldo  Soll          objBuchungsstapel.BetragSoll
                Else
                    objBuchungsstapel.BetragSoll = 0
                End If

                If IsNumeric(MandantDaten(8)) Then
                    objBuchungsstapel.BetragHaben = MandantDaten(8) '#Bereich "Saldo  Haben    objBuchungsstapel.BetragHaben
                Else
                    objBuchungsstapel.BetragHaben = 0
                End If

                objBuchungsstapel.AltGegenkonto = objBuchungsstapel.BU_FREIESFELD1 '#Bereich GKONTO   objBuchungsstapel.AltGegenkonto
                ' BETRAG is debit minus credit, rounded to two places, so debit 0 and credit
                ' 119.00 give -119. Math.Round rounds midpoint values to the even neighbour.
                objBuchungsstapel.BETRAG = Math.Round(objBuchungsstapel.BetragSoll - objBuchungsstapel.BetragHaben, 2) '#Bereich Betrag   objBuchungsstapel.BETRAG 
                objBuchungsstapel.BU_FREIESFELD2 = MandantDaten(9) '#Bereich Fälligkeit   objBuchungsstapel.BU_FREIESFELD2
                objBuchungsstapel.BU_FREIESFELD3 = MandantDaten(10) '#Bereich Kostenrechungsnummer   objBuchungsstapel.BU_FREIESFELD3 
                objBuchungsstapel.BELEGLINK = ""
                ' The BUCH_USTID column is read only when a line has exactly 13 fields; column 11
                ' is not read.
                If MandantDaten.Length = 13 Then
                    objBuchungsstapel.BUCH_USTID = MandantDaten(12)
                Else
                    objBuchungsstapel.BUCH_USTID = ""
                End If
                '####################################################
                'Personenkonten konvertieren
                '####################################################
                objBuchungsstapel.KontoTyp(objBuchungsstapel.AltKonto, mFaktoren.MultiplikatorPersonenkonten, mFaktoren.NeuVonDebitoren, mFaktoren.NeuBisDebitoren, mFaktoren.NeuVonKreditoren, mFaktoren.NeuBisKreditoren, mFaktoren.KrWechselAktiv, mFaktoren.MultiplikatorSachkonten)
                ' KontoTyp above and KontenblattGegenkonto receive the raw AltKonto and
                ' AltGegenkonto together with the range, multiplier, AltSkrSv and NeuSkrSv
                ' settings and NeuSkrVerrechnungsKonto. They run after BETRAG is set because the
                ' contra method takes BETRAG as an argument.
                objBuchungsstapel.KontenblattGegenkonto(objBuchungsstapel.AltGegenkonto, objBuchungsstapel.BETRAG, mFaktoren.AltSkrSvSach, mFaktoren.AltSkrSvSach2, mFaktoren.AltSkrSvDeb, mFaktoren.AltSkrSvDeb2, mFaktoren.AltSkrSvKred, mFaktoren.AltSkrSvKred2, mFaktoren.NeuSkrSvSach, mFaktoren.NeuSkrSvDeb, mFaktoren.NeuSkrSvKred, mFaktoren.NeuSkrVerrechnungsKonto)
                ' WjMonat must convert to Int32. With PeriodeVon 1 and PeriodeBis 3, a line in
                ' fiscal month 4 is dropped without a message, and a non-numeric WjMonat throws
                ' into the catch.
                If (Convert.ToInt32(objBuchungsstapel.WjMonat) * 1 >= mFaktoren.PeriodeVon And Convert.ToInt32(objBuchungsstapel.WjMonat) * 1 <= mFaktoren.PeriodeBis) = True Then
                    ListeBuchung.Add(objBuchungsstapel)
                End If
            Catch ex As Exception
                ' Lines with a missing or empty first field are skipped silently, as are
                ' non-numeric first fields such as a repeated header. A numeric booking number
                ' gets a dialog. Cancel ends the loop, so the rest of this file is ignored while
                ' OrdnerAuslesen goes on with the next file.
                If MandantDaten Is Nothing OrElse String.IsNullOrEmpty(MandantDaten(0)) Then
                    Continue For
                ElseIf IsNumeric(MandantDaten(0)) Then
                    Dim dlgResult As DialogResult = MessageBox.Show("Fehler bei Buchungssatznummer: " & MandantDaten(0) & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    If dlgResult = System.Windows.Forms.DialogResult.OK Then

                    ElseIf dlgResult = System.Windows.Forms.DialogResult.Cancel Then

                        Exit For
                    End If
                Else
                    Continue For
                End If
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Converts journal lines, and the field count selects the layout: 19 fields carry a period in
    ''' column 18, while 18 fields derive the period from the date. Column 7 is the debit account
    ''' and column 9 the contra account, with amounts in columns 6, 8 and 10. Columns 11/12 and
    ''' 13/14 each describe an account and an amount for one additional booking. One line can
    ''' therefore add up to three bookings, all sharing the booking number from column 0.
    ''' </summary>
    Private Sub JournalKonvertieren(ListeOriginalJournal As List(Of String))
        Dim zeilenReader As IO.StringReader
        Dim parser As FileIO.TextFieldParser
        Dim objBuchungsstapel As New Buchung
        Dim objUnterkonto As New Unterkonto
        For ListenZaehler As Integer = 1 To ListeOriginalJournal.Count - 1
            Dim MandantDaten() As String
            Dim KtoEbenen() As String
            Dim PersonenkontoAktuell As String = ""
            objBuchungsstapel = Nothing
            objBuchungsstapel = New Buchung
            objUnterkonto = Nothing
            objUnterkonto = New Unterkonto

            Try
                zeilenReader = New StringReader(ListeOriginalJournal(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            Catch ex As Exception
                zeilenReader = New StringReader(ListeOriginalJournal(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            End Try
            Try
                ' A blank line leaves MandantDaten as Nothing, so Length throws and the catch
                ' skips the line silently.
                Select Case MandantDaten.Length
                    Case 19
                        objBuchungsstapel.SATZART = "B"
                        objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                        objBuchungsstapel.Buchungssatznummer = MandantDaten(0)
                        Dim DatumJahrTagMonat() As String
                        DatumJahrTagMonat = Split(MandantDaten(3), ".")
                        '###########################################
                        'Bereich Basis-Buchungsstapel
                        '##########################################

                        Try
                            ' With a period column, the booking date comes from
                            ' mFaktoren.BuchungsMonat for that period. The voucher date takes
                            ' its day, month and two-digit year from column 3, for example
                            ' "15.03.2023", whatever the booking month. If any step throws,
                            ' the catch rebuilds everything from column 3 alone.
                            objBuchungsstapel.WjMonat = MandantDaten(18)
                            objBuchungsstapel.BUCHUNGSDATUMTAG = mFaktoren.BuchungsMonat(objBuchungsstapel.WjMonat)
                            objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                            objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                            objBuchungsstapel.BELEGDATUM = DatumJahrTagMonat(0) & "." & DatumJahrTagMonat(1) & "." & "20" & DatumJahrTagMonat(2)
                        Catch ex As Exception
                            ' This fallback runs when the period path fails. The raw column 3
                            ' date, such as "15.03.23", is stored, WjMonat is derived from it, and
                            ' Date.Parse reads it with the current culture. The booking date is
                            ' then rewritten as 15.03.2023. A date that Date.Parse cannot read
                            ' throws again, into the outer catch.
                            objBuchungsstapel.BUCHUNGSDATUMTAG = MandantDaten(3)
                            objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                            objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                            objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                            objBuchungsstapel.BELEGDATUM = DatumJahrTagMonat(0) & "." & DatumJahrTagMonat(1) & "." & "20" & DatumJahrTagMonat(2)
                            objBuchungsstapel.BUCHUNGSDATUMTAG = DatumJahrTagMonat(0) & "." & DatumJahrTagMonat(1) & "." & "20" & DatumJahrTagMonat(2)

                        End Try

                        objBuchungsstapel.BELEGNR = MandantDaten(4)
                        objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")
                        ' The amount is taken as text, with no debit-minus-credit arithmetic as in
                        ' the account-sheet converter. The debit and credit amounts go separately
                        ' to BetragSoll and BetragHaben.
                        objBuchungsstapel.BETRAG = MandantDaten(6) '#Bereich "Betrag  objBuchungsstapel.BETRAG
                        '###################################################
                        '############ Konvertieren Sollkonto################
                        '###################################################
                        If String.IsNullOrEmpty(MandantDaten(7)) Then
                            ' An empty debit account is replaced by NeuSkrVerrechnungsKonto. That
                            ' value then goes through the same normalising, mapping and range
                            ' tests as a value from the file.
                            MandantDaten(7) = CStr(mFaktoren.NeuSkrVerrechnungsKonto) '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                        End If
                        objBuchungsstapel.AltKonto = MandantDaten(7) * 1 '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                        objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                        ' Unlike KontenEinlesen, the type is tested on the unmapped AltKonto
                        ' rather than on the KonverterKonto result. The extension method for the
                        ' chosen type is then applied to KONTO.
                        If objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                            PersonenkontoAktuell = "D"
                        ElseIf objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                            PersonenkontoAktuell = "K"
                        Else
                            PersonenkontoAktuell = "S"
                        End If

                        If PersonenkontoAktuell = "S" Then
                            objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                        ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                            objBuchungsstapel.KontoNummernErweiternKontoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                        Else
                            objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                        End If
                        ' The sub-account split runs after the extension, so a dotted mapping
                        ' result such as "1200.5" is resolved by UnterkontoBuchungErmitteln into
                        ' KONTO and UKONTO_KONTO.
                        KtoEbenen = Split(objBuchungsstapel.KONTO, ".")
                        If KtoEbenen.Length = 2 Then
                            objUnterkonto.UnterkontoBuchungErmitteln(KtoEbenen(0), KtoEbenen(1))
                            objBuchungsstapel.UKONTO_KONTO = objUnterkonto.UKTO_KONTONR
                            objBuchungsstapel.KONTO = objUnterkonto.KONTO
                        End If
                        If IsNumeric(MandantDaten(8)) Then
                            objBuchungsstapel.BetragSoll = MandantDaten(8) '#Bereich "Betrag  objBuchungsstapel.BetragSoll
                        Else
                            objBuchungsstapel.BetragSoll = 0
                        End If
                        '###########################################
                        '############ Konvertieren Personenkonto gegen Personenkonto
                        '############ und Personenkonto gegen Sachkonto
                        '############ und Sachkonto gegen Sachkonto
                        '############### Gegenkonto #################
                        If String.IsNullOrEmpty(MandantDaten(9)) Then
                            ' The contra account gets the same treatment as the debit side. An
                            ' empty value becomes NeuSkrVerrechnungsKonto, and then come
                            ' normalising, mapping, the range test on the raw number, the
                            ' extension and the sub-account split into GEGENKONTO and
                            ' UKONTO_GKONTO.
                            MandantDaten(9) = CStr(mFaktoren.NeuSkrVerrechnungsKonto) '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                        End If
                        objBuchungsstapel.AltGegenkonto = MandantDaten(9) * 1 '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                        objBuchungsstapel.GEGENKONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltGegenkonto, mFaktoren.KrWechselAktiv)
                        If objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                            PersonenkontoAktuell = "D"
                        ElseIf objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                            PersonenkontoAktuell = "K"
                        Else
                            PersonenkontoAktuell = "S"
                        End If
                        If PersonenkontoAktuell = "S" Then
                            objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                        ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                            objBuchungsstapel.KontoNummernErweiternGgktoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorPersonenkonten)
                        Else
                            objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                        End If
                        ' ##################################################################
                        KtoEbenen = Split(objBuchungsstapel.GEGENKONTO, ".")
                        If KtoEbenen.Length = 2 Then
                            objUnterkonto.UnterkontoBuchungErmitteln(KtoEbenen(0), KtoEbenen(1))
                            objBuchungsstapel.UKONTO_GKONTO = objUnterkonto.UKTO_KONTONR
                            objBuchungsstapel.GEGENKONTO = objUnterkonto.KONTO
                        End If
                        If IsNumeric(MandantDaten(10)) Then
                            objBuchungsstapel.BetragHaben = MandantDaten(10) '#Bereich "Betrag  objBuchungsstapel.BetragHaben
                        Else
                            objBuchungsstapel.BetragHaben = 0
                        End If
                        ' A non-empty column 11 is multiplied by MultiplikatorSachkonten and
                        ' stored in BU_FREIESFELD1, so "1576" with a multiplier of 10 gives 15760.
                        ' A non-empty BU_FREIESFELD1 later triggers the extra booking for column
                        ' 11. An empty column leaves the field as a new Buchung initialises it.
                        If MandantDaten(11) <> "" Then
                            objBuchungsstapel.BU_FREIESFELD1 = MandantDaten(11) * mFaktoren.MultiplikatorSachkonten '#Bereich GKONTO   objBuchungsstapel.AltGegenkonto
                        End If
                        objBuchungsstapel.BU_FREIESFELD2 = MandantDaten(12) '#Bereich Fälligkeit   objBuchungsstapel.BU_FREIESFELD2
                        If MandantDaten(13) <> "" Then
                            objBuchungsstapel.BU_FREIESFELD3 = MandantDaten(13) * mFaktoren.MultiplikatorSachkonten '#Bereich Kostenrechungsnummer   objBuchungsstapel.BU_FREIESFELD3 
                        End If
                        objBuchungsstapel.BU_FREIESFELD4 = MandantDaten(14) '#Bereich Kostenrechungskreis   objBuchungsstapel.BU_FREIESFELD4
                        ' Each non-overlapping "000" in a numeric KOST1 becomes "999", so "2000"
                        ' gives "2999" and "100000" gives "199900". A non-numeric value leaves
                        ' KOST1 unset, and the same holds for KOST2.
                        If IsNumeric(MandantDaten(15)) Then
                            objBuchungsstapel.KOST1 = Replace(MandantDaten(15), "000", "999")
                        End If
                        If IsNumeric(MandantDaten(16)) Then
                            objBuchungsstapel.KOST2 = MandantDaten(16)
                        End If
                        ' BELEGLINK depends on the document flags, which are checked in order. The
                        ' file-system flag is combined with one of two output formats, and the two
                        ' later flags take column 17 unchanged. With the file-system flag and the
                        ' first format, a file URI is built from the configured base path,
                        ' MandantNeu, \Belege\ and column 17. The base path is joined without a
                        ' separator, so it needs a trailing one, and any other format value leaves
                        ' BELEGLINK unset.
                        objBuchungsstapel.SuchstringBelegLink = MandantDaten(17)
                        If objBuchungsstapel.SuchstringBelegLink <> "" Then
                            If mFaktoren.DokumenteFilesystem = 1 Then
                                Select Case mFaktoren.AusgabeFormat.ToLower
                                    Case "addison"
                                        objBuchungsstapel.BELEGLINK = "file://" & mFaktoren.PathAddisonDaten & mFaktoren.MandantNeu & "\Belege\" & MandantDaten(17)
                                    Case "akte"
                                        objBuchungsstapel.BELEGLINK = CStr(MandantDaten(17))
                                End Select
                            ElseIf mFaktoren.DokumenteSBA = 1 Then
                                objBuchungsstapel.BELEGLINK = CStr(MandantDaten(17))
                            ElseIf mFaktoren.DokumenteDocuware = 1 Then
                                objBuchungsstapel.BELEGLINK = CStr(MandantDaten(17))
                            End If
                        End If
                        ' A booking whose old account or old contra account equals one of the six
                        ' AltSkrSv settings, compared as text, gets BUCHUNGSSL 7: BETRAG moves to
                        ' BetragSaldovortrag and both sides are set to zero. The three branches
                        ' set identical values, and every other booking gets BUCHUNGSSL 4. Because
                        ' AltKonto was normalised, "09000" in the file matches a setting of 9000.
                        If objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvSach) Or objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvSach2) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvSach) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvSach2) Then
                            objBuchungsstapel.BetragSaldovortrag = objBuchungsstapel.BETRAG
                            objBuchungsstapel.BetragSoll = 0
                            objBuchungsstapel.BetragHaben = 0
                            objBuchungsstapel.BUCHUNGSSL = 7
                        ElseIf objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvDeb) Or objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvDeb2) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvDeb) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvDeb2) Then
                            objBuchungsstapel.BetragSaldovortrag = objBuchungsstapel.BETRAG
                            objBuchungsstapel.BetragSoll = 0
                            objBuchungsstapel.BetragHaben = 0
                            objBuchungsstapel.BUCHUNGSSL = 7
                        ElseIf objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvKred) Or objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvKred2) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvKred) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvKred2) Then
                            objBuchungsstapel.BetragSaldovortrag = objBuchungsstapel.BETRAG
                            objBuchungsstapel.BetragSoll = 0
                            objBuchungsstapel.BetragHaben = 0
                            objBuchungsstapel.BUCHUNGSSL = 7
                        Else
                            objBuchungsstapel.BUCHUNGSSL = 4
                        End If
                        ' The skip check runs on the finished main booking. A "0" result drops the
                        ' whole line before anything is added, so neither extra booking is built
                        ' either.
                        If mFaktoren.SkipGrundBuchungen = 1 Then
                            objBuchungsstapel.AltKonto = skipKontenImport.SkipKontoCheck(objBuchungsstapel.AltKonto)
                            If objBuchungsstapel.AltKonto = "0" Then
                                Continue For
                            End If
                        End If
                        ' An out-of-period line reaches Continue For before the extra bookings, so
                        ' those bookings are added only together with an in-period main booking.
                        If (Convert.ToInt32(objBuchungsstapel.WjMonat) * 1 >= mFaktoren.PeriodeVon And Convert.ToInt32(objBuchungsstapel.WjMonat) * 1 <= mFaktoren.PeriodeBis) = True Then
                            ListeBuchung.Add(objBuchungsstapel)
                        Else
                            Continue For
                        End If
                        ' This is the extra booking for column 11: column 11 is the account, the
                        ' debit account from column 7 is the contra account, and column 12 is the
                        ' amount. Its voucher number gets the prefix "Steuer_" and the line index.
                        ' It is added without the skip, carry-forward, sub-account or period
                        ' checks that apply to the main booking.
                        If objBuchungsstapel.BU_FREIESFELD1 <> "" Then
                            objBuchungsstapel = Nothing
                            objBuchungsstapel = New Buchung
                            objUnterkonto = Nothing
                            objUnterkonto = New Unterkonto
                            objBuchungsstapel.SATZART = "B"
                            objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                            objBuchungsstapel.Buchungssatznummer = MandantDaten(0)

                            objBuchungsstapel.AltKonto = MandantDaten(11) * 1 '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                            objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If

                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternKontoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            End If

                            objBuchungsstapel.AltGegenkonto = MandantDaten(7) * 1 '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                            objBuchungsstapel.GEGENKONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltGegenkonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If
                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternGgktoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            End If
                            objBuchungsstapel.BETRAG = MandantDaten(12)

                            Dim BuchungsDatum() As String
                            BuchungsDatum = Split(MandantDaten(3), ".")

                            Try
                                objBuchungsstapel.WjMonat = MandantDaten(18)
                                objBuchungsstapel.BUCHUNGSDATUMTAG = mFaktoren.BuchungsMonat(objBuchungsstapel.WjMonat)
                                objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                                objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                                objBuchungsstapel.BELEGDATUM = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            Catch ex As Exception
                                objBuchungsstapel.BUCHUNGSDATUMTAG = MandantDaten(3)
                                objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                                objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                                objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year

                                objBuchungsstapel.BELEGDATUM = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                                objBuchungsstapel.BUCHUNGSDATUMTAG = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            End Try
                            ' For line index 5 and voucher R100 this gives Steuer_5_R100. The
                            ' index counts from the header at 0, so the value differs between
                            ' lines of one file, while both extra bookings of the same line share
                            ' it.
                            objBuchungsstapel.BELEGNR = [String].Concat("Steuer_", ListenZaehler, "_", MandantDaten(4))
                            objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")
                            ' WjMonat ends as column 18 whichever path set the dates above, which
                            ' overrides the value derived in the fallback.
                            objBuchungsstapel.WjMonat = MandantDaten(18)
                            objBuchungsstapel.BUCHUNGSSL = 4
                            ListeBuchung.Add(objBuchungsstapel)
                        End If

                        ' This is the extra booking for column 13: column 13 is the account, the
                        ' contra account from column 9 is the contra account, and column 14
                        ' negated is the amount, so "19" gives -19. It does not depend on the
                        ' column 11 booking, so one line can add both.
                        If MandantDaten(13) <> "" Then
                            objBuchungsstapel = Nothing
                            objBuchungsstapel = New Buchung
                            objUnterkonto = Nothing
                            objUnterkonto = New Unterkonto
                            objBuchungsstapel.SATZART = "B"
                            objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                            objBuchungsstapel.Buchungssatznummer = MandantDaten(0)

                            objBuchungsstapel.AltKonto = MandantDaten(13) * 1 '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                            objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If

                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternKontoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            End If


                            objBuchungsstapel.AltGegenkonto = MandantDaten(9) * 1 '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                            objBuchungsstapel.GEGENKONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltGegenkonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If
                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternGgktoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            End If
                            objBuchungsstapel.BETRAG = MandantDaten(14) * -1

                            Dim BuchungsDatum() As String
                            BuchungsDatum = Split(MandantDaten(3), ".")
                            Try
                                objBuchungsstapel.WjMonat = MandantDaten(18)
                                objBuchungsstapel.BUCHUNGSDATUMTAG = mFaktoren.BuchungsMonat(objBuchungsstapel.WjMonat)
                                objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                                objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                                objBuchungsstapel.BELEGDATUM = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            Catch ex As Exception
                                objBuchungsstapel.BUCHUNGSDATUMTAG = MandantDaten(3)
                                objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                                objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                                objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                                objBuchungsstapel.BELEGDATUM = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                                objBuchungsstapel.BUCHUNGSDATUMTAG = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            End Try
                            objBuchungsstapel.BELEGNR = [String].Concat("Steuer_", ListenZaehler, "_", MandantDaten(4))
                            objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")
                            objBuchungsstapel.WjMonat = MandantDaten(18)
                            objBuchungsstapel.BUCHUNGSSL = 4
                            ListeBuchung.Add(objBuchungsstapel)
                        End If

                    ' This layout works like the 19-field layout but has no period column. The
                    ' fiscal month always comes from the date in column 3, with no fallback, so a
                    ' date Date.Parse cannot read goes to the outer catch.
                    Case 18
                        objBuchungsstapel.SATZART = "B"
                        objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                        objBuchungsstapel.Buchungssatznummer = MandantDaten(0)
                        Dim DatumJahrTagMonat() As String
                        DatumJahrTagMonat = Split(MandantDaten(3), ".")

                        '###########################################
                        'Bereich Basis-Buchungsstapel
                        '##########################################

                        objBuchungsstapel.BUCHUNGSDATUMTAG = MandantDaten(3)
                        objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                        ' Date.Parse reads a value such as "15.03.23" with the current culture to
                        ' get the calendar month and year. The stored booking date is then
                        ' rewritten as 15.03.2023.
                        objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                        objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                        objBuchungsstapel.BELEGDATUM = DatumJahrTagMonat(0) & "." & DatumJahrTagMonat(1) & "." & "20" & DatumJahrTagMonat(2)
                        objBuchungsstapel.BUCHUNGSDATUMTAG = DatumJahrTagMonat(0) & "." & DatumJahrTagMonat(1) & "." & "20" & DatumJahrTagMonat(2)
                        objBuchungsstapel.BELEGNR = MandantDaten(4)
                        objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")
                        objBuchungsstapel.BETRAG = MandantDaten(6) '#Bereich "Betrag  objBuchungsstapel.BETRAG
                        '###################################################
                        '############ Konvertieren Sollkonto################
                        '###################################################
                        If String.IsNullOrEmpty(MandantDaten(7)) Then
                            MandantDaten(7) = CStr(mFaktoren.NeuSkrVerrechnungsKonto) '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                        End If
                        objBuchungsstapel.AltKonto = MandantDaten(7) * 1 '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                        objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                        If objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                            PersonenkontoAktuell = "D"
                        ElseIf objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                            PersonenkontoAktuell = "K"
                        Else
                            PersonenkontoAktuell = "S"
                        End If

                        If PersonenkontoAktuell = "S" Then
                            objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                        ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                            objBuchungsstapel.KontoNummernErweiternKontoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                        Else
                            objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                        End If
                        KtoEbenen = Split(objBuchungsstapel.KONTO, ".")
                        If KtoEbenen.Length = 2 Then
                            objUnterkonto.UnterkontoBuchungErmitteln(KtoEbenen(0), KtoEbenen(1))
                            objBuchungsstapel.UKONTO_KONTO = objUnterkonto.UKTO_KONTONR
                            objBuchungsstapel.KONTO = objUnterkonto.KONTO
                        End If
                        If IsNumeric(MandantDaten(8)) Then
                            objBuchungsstapel.BetragSoll = MandantDaten(8) '#Bereich "Betrag  objBuchungsstapel.BetragSoll
                        Else
                            objBuchungsstapel.BetragSoll = 0
                        End If

                        '###########################################
                        '############ Konvertieren Personenkonto gegen Personenkonto
                        '############ und Personenkonto gegen Sachkonto
                        '############ und Sachkonto gegen Sachkonto
                        '############### Gegenkonto #################
                        If String.IsNullOrEmpty(MandantDaten(9)) Then
                            MandantDaten(9) = CStr(mFaktoren.NeuSkrVerrechnungsKonto) '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                        End If
                        objBuchungsstapel.AltGegenkonto = MandantDaten(9) * 1 '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                        objBuchungsstapel.GEGENKONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltGegenkonto, mFaktoren.KrWechselAktiv)
                        If objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                            PersonenkontoAktuell = "D"
                        ElseIf objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                            PersonenkontoAktuell = "K"
                        Else
                            PersonenkontoAktuell = "S"
                        End If
                        If PersonenkontoAktuell = "S" Then
                            objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                        ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                            objBuchungsstapel.KontoNummernErweiternGgktoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorPersonenkonten)
                        Else
                            objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                        End If
                        ' ##################################################################
                        KtoEbenen = Split(objBuchungsstapel.GEGENKONTO, ".")
                        If KtoEbenen.Length = 2 Then
                            objUnterkonto.UnterkontoBuchungErmitteln(KtoEbenen(0), KtoEbenen(1))
                            objBuchungsstapel.UKONTO_GKONTO = objUnterkonto.UKTO_KONTONR
                            objBuchungsstapel.GEGENKONTO = objUnterkonto.KONTO
                        End If
                        If IsNumeric(MandantDaten(10)) Then
                            objBuchungsstapel.BetragHaben = MandantDaten(10) '#Bereich "Betrag  objBuchungsstapel.BetragHaben
                        Else
                            objBuchungsstapel.BetragHaben = 0
                        End If
                        If MandantDaten(11) <> "" Then
                            objBuchungsstapel.BU_FREIESFELD1 = MandantDaten(11) * mFaktoren.MultiplikatorSachkonten '#Bereich GKONTO   objBuchungsstapel.AltGegenkonto
                        End If

                        objBuchungsstapel.BU_FREIESFELD2 = MandantDaten(12) '#Bereich Fälligkeit   objBuchungsstapel.BU_FREIESFELD2
                        If MandantDaten(13) <> "" Then
                            objBuchungsstapel.BU_FREIESFELD3 = MandantDaten(13) * mFaktoren.MultiplikatorSachkonten '#Bereich Kostenrechungsnummer   objBuchungsstapel.BU_FREIESFELD3 
                        End If
                        objBuchungsstapel.BU_FREIESFELD4 = MandantDaten(14) '#Bereich Kostenrechungskreis   objBuchungsstapel.BU_FREIESFELD4
                        If IsNumeric(MandantDaten(15)) Then
                            objBuchungsstapel.KOST1 = Replace(MandantDaten(15), "000", "999")
                        End If
                        If IsNumeric(MandantDaten(16)) Then
                            objBuchungsstapel.KOST2 = MandantDaten(16)
                        End If
                        objBuchungsstapel.SuchstringBelegLink = MandantDaten(17)

                        If objBuchungsstapel.SuchstringBelegLink <> "" Then
                            If mFaktoren.DokumenteFilesystem = 1 Then
                                Select Case mFaktoren.AusgabeFormat.ToLower
                                    Case "addison"
                                        objBuchungsstapel.BELEGLINK = "file://" & mFaktoren.PathAddisonDaten & mFaktoren.MandantNeu & "\Belege\" & MandantDaten(17)
                                    Case "akte"
                                        objBuchungsstapel.BELEGLINK = CStr(MandantDaten(17))
                                End Select
                            ElseIf mFaktoren.DokumenteSBA = 1 Then
                                objBuchungsstapel.BELEGLINK = CStr(MandantDaten(17))
                            ElseIf mFaktoren.DokumenteDocuware = 1 Then
                                objBuchungsstapel.BELEGLINK = CStr(MandantDaten(17))
                            End If
                        End If

                        If objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvSach) Or objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvSach2) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvSach) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvSach2) Then
                            objBuchungsstapel.BetragSaldovortrag = objBuchungsstapel.BETRAG
                            objBuchungsstapel.BetragSoll = 0
                            objBuchungsstapel.BetragHaben = 0
                            objBuchungsstapel.BUCHUNGSSL = 7
                        ElseIf objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvDeb) Or objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvDeb2) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvDeb) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvDeb2) Then
                            objBuchungsstapel.BetragSaldovortrag = objBuchungsstapel.BETRAG
                            objBuchungsstapel.BetragSoll = 0
                            objBuchungsstapel.BetragHaben = 0
                            objBuchungsstapel.BUCHUNGSSL = 7
                        ElseIf objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvKred) Or objBuchungsstapel.AltKonto = Convert.ToString(mFaktoren.AltSkrSvKred2) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvKred) Or objBuchungsstapel.AltGegenkonto = Convert.ToString(mFaktoren.AltSkrSvKred2) Then
                            objBuchungsstapel.BetragSaldovortrag = objBuchungsstapel.BETRAG
                            objBuchungsstapel.BetragSoll = 0
                            objBuchungsstapel.BetragHaben = 0
                            objBuchungsstapel.BUCHUNGSSL = 7
                        Else
                            objBuchungsstapel.BUCHUNGSSL = 4
                        End If
                        If mFaktoren.SkipGrundBuchungen = 1 Then
                            objBuchungsstapel.AltKonto = skipKontenImport.SkipKontoCheck(objBuchungsstapel.AltKonto)
                            If objBuchungsstapel.AltKonto = "0" Then
                                Continue For
                            End If
                        End If
                        If (Convert.ToInt32(objBuchungsstapel.WjMonat) * 1 >= mFaktoren.PeriodeVon And Convert.ToInt32(objBuchungsstapel.WjMonat) * 1 <= mFaktoren.PeriodeBis) = True Then
                            ListeBuchung.Add(objBuchungsstapel)
                        Else
                            Continue For
                        End If
                        ' This extra booking for column 11 works as in the 19-field layout, but
                        ' its dates and WjMonat come only from column 3.
                        If objBuchungsstapel.BU_FREIESFELD1 <> "" Then

                            objBuchungsstapel = Nothing
                            objBuchungsstapel = New Buchung
                            objUnterkonto = Nothing
                            objUnterkonto = New Unterkonto
                            ' '##################################################################
                            objBuchungsstapel.SATZART = "B"
                            objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                            objBuchungsstapel.Buchungssatznummer = MandantDaten(0)
                            objBuchungsstapel.AltKonto = MandantDaten(11) * 1 '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                            objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If

                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternKontoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            End If

                            objBuchungsstapel.AltGegenkonto = MandantDaten(7) * 1 '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                            objBuchungsstapel.GEGENKONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltGegenkonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If
                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternGgktoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            End If
                            objBuchungsstapel.BETRAG = MandantDaten(12)

                            Dim BuchungsDatum() As String
                            BuchungsDatum = Split(MandantDaten(3), ".")
                            objBuchungsstapel.BUCHUNGSDATUMTAG = MandantDaten(3)
                            objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                            objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                            objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                            objBuchungsstapel.BELEGDATUM = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            objBuchungsstapel.BUCHUNGSDATUMTAG = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            objBuchungsstapel.BELEGNR = [String].Concat("Steuer_", ListenZaehler, "_", MandantDaten(4))
                            objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")
                            objBuchungsstapel.BUCHUNGSSL = 4
                            ListeBuchung.Add(objBuchungsstapel)

                        End If

                        ' This extra booking for column 13 works as in the 19-field layout, dated
                        ' only from column 3.
                        If MandantDaten(13) <> "" Then
                            objBuchungsstapel = Nothing
                            objBuchungsstapel = New Buchung
                            objUnterkonto = Nothing
                            objUnterkonto = New Unterkonto
                            'Beginn Vorsteuersaetze konvertieren
                            'Beginn Vorsteuersaetze konvertieren
                            objBuchungsstapel.SATZART = "B"
                            objBuchungsstapel.MANDANT = mFaktoren.MandantNeu
                            objBuchungsstapel.Buchungssatznummer = MandantDaten(0)

                            objBuchungsstapel.AltKonto = MandantDaten(13) * 1 '#Bereich Soll-Konto   objBuchungsstapel.AltKonto
                            objBuchungsstapel.KONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltKonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltKonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If

                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternKontoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.KONTO, mFaktoren.MultiplikatorSachkonten)
                            End If
                            objBuchungsstapel.AltGegenkonto = MandantDaten(9) * 1 '#Bereich Gegen-Konto   objBuchungsstapel.AltGegenkonto
                            objBuchungsstapel.GEGENKONTO = krUmleitungImport.KonverterKonto(objBuchungsstapel.AltGegenkonto, mFaktoren.KrWechselAktiv)
                            If objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                                PersonenkontoAktuell = "D"
                            ElseIf objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objBuchungsstapel.AltGegenkonto * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                                PersonenkontoAktuell = "K"
                            Else
                                PersonenkontoAktuell = "S"
                            End If
                            If PersonenkontoAktuell = "S" Then
                                objBuchungsstapel.KontoNummernErweiternGgKtoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            ElseIf PersonenkontoAktuell = "D" Or PersonenkontoAktuell = "K" Then
                                objBuchungsstapel.KontoNummernErweiternGgktoPersKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorPersonenkonten)
                            Else
                                objBuchungsstapel.KontoNummernErweiternKontoSachKto(mFaktoren.KrWechselAktiv, objBuchungsstapel.GEGENKONTO, mFaktoren.MultiplikatorSachkonten)
                            End If
                            objBuchungsstapel.BETRAG = MandantDaten(14) * -1

                            Dim BuchungsDatum() As String
                            BuchungsDatum = Split(MandantDaten(3), ".")

                            objBuchungsstapel.BUCHUNGSDATUMTAG = MandantDaten(3)
                            objBuchungsstapel.WjMonat = mFaktoren.ErmittelnWirtschaftJahresMonat(mFaktoren.WjBeginn, objBuchungsstapel.BUCHUNGSDATUMTAG)
                            objBuchungsstapel.KaldenderJahrMonat = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Month
                            objBuchungsstapel.KaldenderJahrJahr = Date.Parse(objBuchungsstapel.BUCHUNGSDATUMTAG).Year
                            '    '##################################################################
                            objBuchungsstapel.BELEGDATUM = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            objBuchungsstapel.BUCHUNGSDATUMTAG = BuchungsDatum(0) & "." & BuchungsDatum(1) & "." & "20" & BuchungsDatum(2)
                            objBuchungsstapel.BELEGNR = [String].Concat("Steuer_", ListenZaehler, "_", MandantDaten(4))
                            objBuchungsstapel.BUCHUNGSTEXT = [String].Concat("""", Replace(MandantDaten(5), """", ""), """")

                            objBuchungsstapel.BUCHUNGSSL = 4
                            ListeBuchung.Add(objBuchungsstapel)

                        End If

                    ' Any other field count, for example a line with a stray tab or a missing
                    ' column, ends up here. OK skips the line, and Cancel stops reading the rest
                    ' of this file.
                    Case Else
                        Dim dlgResult As DialogResult = MessageBox.Show("Datensatzlänge nicht definiert", "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                        If dlgResult = System.Windows.Forms.DialogResult.OK Then

                        ElseIf dlgResult = System.Windows.Forms.DialogResult.Cancel Then

                            Exit For
                        End If
                End Select
            Catch ex As Exception
                ' Handled as in KontenblattKonvertieren: missing, blank or non-numeric first
                ' fields are skipped silently, a numeric one gets a dialog, and Cancel stops this
                ' file.
                If MandantDaten Is Nothing OrElse String.IsNullOrEmpty(MandantDaten(0)) Then
                    Continue For
                ElseIf IsNumeric(MandantDaten(0)) Then
                    Dim dlgResult As DialogResult = MessageBox.Show("Fehler bei Buchungssatznummer: " & MandantDaten(0) & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                    If dlgResult = System.Windows.Forms.DialogResult.OK Then

                    ElseIf dlgResult = System.Windows.Forms.DialogResult.Cancel Then

                        Exit For
                    End If
                Else
                    Continue For
                End If
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Groups the given bookings by BELEGNR, keeping the order of first appearance. A voucher with
    ''' a single booking is appended to ListeBuchung as it is. For two or more bookings, a copy of
    ''' the first one carries the summed BETRAG with GEGENKONTO 0, followed by every original with
    ''' BETRAG negated and KONTO and GEGENKONTO swapped. For voucher R1 with 100 on 4400 against
    ''' 1200 and 19 on 1776 against 1200, this gives 119 on 4400 against 0, then -100 on 1200
    ''' against 4400 and -19 on 1200 against 1776.
    ''' </summary>
    Private Sub AddisonDateiCreate(ListeJournalInformationen As List(Of Buchung))
        Dim objBuchungsstapel As New Buchung
        Dim objUnterkonto As New Unterkonto
        objBuchungsstapel = Nothing
        objBuchungsstapel = New Buchung
        Dim objUnterkontoVk As New Unterkonto
        Dim StrSteuer As String = ""
        Dim ListeBuchungsstapel As New List(Of Buchung)
        Dim ListeBuchungsstapelSplit = From Position In ListeJournalInformationen Group By BELEGNR = Position.BELEGNR Into Group
        Dim BetragSumme As Double

        For Each ItemBelegnummer In ListeBuchungsstapelSplit
            Dim BuchungsAnzahl As Int32 = ItemBelegnummer.Group.Count
            If BuchungsAnzahl = 1 Then
                For Each ItemBuchung In ItemBelegnummer.Group
                    ListeBuchung.Add(ItemBuchung)
                Next
            Else
                BetragSumme = 0
                For Each ItemBuchung In ItemBelegnummer.Group
                    BetragSumme = BetragSumme + ItemBuchung.BETRAG
                Next
                objBuchungsstapel = New Buchung
                ' Buchungkopieren builds a new Buchung, so setting the sum and GEGENKONTO 0 here
                ' leaves the first group member unchanged; that member still follows in reversed
                ' form.
                objBuchungsstapel = Buchungkopieren(ItemBelegnummer.Group.First)
                objBuchungsstapel.BETRAG = BetragSumme
                objBuchungsstapel.GEGENKONTO = 0
                ListeBuchung.Add(objBuchungsstapel)
                For Each ItemBuchung In ItemBelegnummer.Group
                    objBuchungsstapel = New Buchung
                    objBuchungsstapel = ItemBuchung
                    objBuchungsstapel.BETRAG = objBuchungsstapel.BETRAG * -1
                    StrSteuer = objBuchungsstapel.KONTO
                    objBuchungsstapel.KONTO = objBuchungsstapel.GEGENKONTO
                    objBuchungsstapel.GEGENKONTO = StrSteuer
                    objBuchungsstapel.BUCHSTEUERSL = objBuchungsstapel.BUCHSTEUERSL
                    ListeBuchung.Add(objBuchungsstapel)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Copies the listed fields into a new Buchung. Every other field, such as WjMonat, BUCHUNGSSL,
    ''' AltKonto or the sub-account fields, keeps the default of a new instance.
    ''' </summary>
    Private Function Buchungkopieren(ByVal first As Buchung) As Buchung
        Return New Buchung With {.MANDANT = first.MANDANT, .SATZART = first.SATZART, .KONTO = first.KONTO, .GEGENKONTO = first.GEGENKONTO, .BELEGNR = first.BELEGNR, .BELEGNR2 = first.BELEGNR2, .BUCHSTEUERSL = first.BUCHSTEUERSL, .BELEGDATUM = first.BELEGDATUM, .BUCHUNGSDATUMTAG = first.BUCHUNGSDATUMTAG, .BUCHUNGSTEXT = first.BUCHUNGSTEXT, .LEISTUNGSDATUM = first.LEISTUNGSDATUM, .VORANMELDUNGSZEITRAUM = first.VORANMELDUNGSZEITRAUM, .BETRAG = first.BETRAG, .BUCH_USTID = first.BUCH_USTID}
    End Function
    ''' <summary>
    ''' Turns balance-list lines into Saldo entries. The columns read are: 0 account, 1 name, 2
    ''' DatumGebuchtHoechst, 3 and 4 EbSoll and EbHaben, 5 and 6 JvkzSoll and JvkZHaben, and 9 and
    ''' 10 SaldoJahrSoll and SaldoJahrHaben; columns 7 and 8 are not read. Entries are routed by
    ''' number into three lists, which are sorted at the end.
    ''' </summary>
    Private Sub SaldenKonvertieren(ListeOriginalSalden As List(Of String))
        Dim zeilenReader As IO.StringReader
        Dim parser As FileIO.TextFieldParser
        Dim objSaldo As New Saldo
        Dim objUnterkonto As New Unterkonto
        For ListenZaehler As Integer = 1 To ListeOriginalSalden.Count - 1
            Dim MandantDaten() As String
            Dim PersonenkontoAktuell As String = ""
            Dim PersonenkontoArt As String = ""

            objSaldo = Nothing
            objSaldo = New Saldo

            Try
                zeilenReader = New StringReader(ListeOriginalSalden(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            Catch ex As Exception
                zeilenReader = New StringReader(ListeOriginalSalden(ListenZaehler))
                parser = New FileIO.TextFieldParser(zeilenReader)
                parser.Delimiters = New String() {vbTab}
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                MandantDaten = parser.ReadFields
                parser.Dispose()
                parser = Nothing
                zeilenReader.Dispose()
                zeilenReader = Nothing
            End Try

            Try

                objSaldo = New Saldo
                objSaldo.SATZART = "B"
                ' Every balance is dated at the fiscal-year end from mFaktoren.WjEnde, whatever
                ' date column 2 shows.
                objSaldo.BUCHUNGSDATUMTAG = mFaktoren.WjEnde
                objSaldo.MANDANT = mFaktoren.MandantNeu

                ' Unlike the other converters, the number is not multiplied by 1, so it reaches
                ' KonverterKonto exactly as written in the file, leading zeros included.
                PersonenkontoAktuell = MandantDaten(0)
                objSaldo.KONTO = krUmleitungImport.KonverterKonto(PersonenkontoAktuell, mFaktoren.KrWechselAktiv)

                Dim KtoEbenen() As String = Split(objSaldo.KONTO, ".")
                ' For a dotted result such as "1200.5", the Saldo keeps only main account 1200;
                ' the sub-account number goes into objUnterkonto.
                If KtoEbenen.Length = 2 Then
                    objUnterkonto.SATZARTUKTO = "UK"
                    objUnterkonto.MANDANT = mFaktoren.MandantNeu
                    objUnterkonto.BUCHUNGSDATUMTAG = mFaktoren.WjBeginn
                    objUnterkonto.UKTO_KONTONR = KtoEbenen(1)
                    objUnterkonto.UKTO_KONTOBEZEICHNUNG = MandantDaten(3)
                    objSaldo.BEZEICHNUNG = Nothing
                    objUnterkonto.KONTO = KtoEbenen(0)
                    objSaldo.KONTO = KtoEbenen(0)
                End If
                ' This is the same D/K/S test as in KontenEinlesen, on the mapped number times
                ' MultiplikatorPersonenkonten. The chosen type decides which extension method is
                ' applied to KONTO.
                If objSaldo.KONTO * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonDebitoren And objSaldo.KONTO * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisDebitoren Then
                    PersonenkontoArt = "D"
                ElseIf objSaldo.KONTO * mFaktoren.MultiplikatorPersonenkonten >= mFaktoren.NeuVonKreditoren And objSaldo.KONTO * mFaktoren.MultiplikatorPersonenkonten <= mFaktoren.NeuBisKreditoren Then
                    PersonenkontoArt = "K"
                Else
                    PersonenkontoArt = "S"
                End If
                If PersonenkontoArt = "D" Or PersonenkontoArt = "K" Then
                    objSaldo.KontoNummernErweiternSusaPersKto(mFaktoren.KrWechselAktiv, objSaldo.KONTO, mFaktoren.MultiplikatorPersonenkonten)
                    objSaldo.KONTO = objSaldo.KONTO
                ElseIf PersonenkontoArt = "S" Then
                    objSaldo.KontoNummernErweiternSusaSachKto(mFaktoren.KrWechselAktiv, objSaldo.KONTO, mFaktoren.MultiplikatorSachkonten)
                    objSaldo.KONTO = objSaldo.KONTO
                End If
                objSaldo.BEZEICHNUNG = MandantDaten(1)
                objSaldo.BuKr = "0"
                objSaldo.DatumGebuchtHoechst = MandantDaten(2)
                objSaldo.EbSoll = MandantDaten(3)
                objSaldo.EbHaben = MandantDaten(4)
                ' Each pair of columns gives a signed balance, debit minus credit, rounded to two
                ' places, so EbSoll 1500 and EbHaben 250 give EbSaldo 1250. JahrBewegung and Saldo
                ' follow the same rule, and a non-numeric field throws into the row catch.
                objSaldo.EbSaldo = Math.Round(objSaldo.EbSoll - (objSaldo.EbHaben), 2)
                objSaldo.JvkzSoll = MandantDaten(5)
                objSaldo.JvkZHaben = MandantDaten(6)
                objSaldo.JahrBewegung = Math.Round(objSaldo.JvkzSoll - (objSaldo.JvkZHaben), 2)
                objSaldo.SaldoJahrSoll = MandantDaten(9)
                objSaldo.SaldoJahrHaben = MandantDaten(10)
                objSaldo.Saldo = Math.Round(objSaldo.SaldoJahrSoll - (objSaldo.SaldoJahrHaben), 2)

                ' Routing uses the extended number. Numbers up to NeuBisSachkonten go to the
                ' general-ledger balances, numbers above that and below NeuVonKreditoren to the
                ' debtors, and numbers above NeuBisDebitoren to the creditors; a number matching
                ' none of these is not added. Only general-ledger balances pass through the skip
                ' check, which runs on the raw number from the file.
                If objSaldo.KONTO <= mFaktoren.NeuBisSachkonten Then
                    If mFaktoren.SkipGrundSusaSachkonten = 1 Then
                        PersonenkontoAktuell = skipKontenImport.SkipKontoCheck(PersonenkontoAktuell)
                        If PersonenkontoAktuell = "0" Then
                            Continue For
                        End If
                    End If
                    ListeSaldenSachkonten.Add(objSaldo)
                ElseIf objSaldo.KONTO < mFaktoren.NeuVonKreditoren And objSaldo.KONTO > mFaktoren.NeuBisSachkonten Then
                    ListeSaldenDebitoren.Add(objSaldo)
                ElseIf objSaldo.KONTO > mFaktoren.NeuBisDebitoren Then
                    ListeSaldenKreditoren.Add(objSaldo)
                End If
            Catch ex As Exception
                ' As in KontenEinlesen, blank lines are skipped silently, and Cancel leaves the
                ' method at once and skips the sorting below.
                If MandantDaten Is Nothing Then Continue For
                Dim dlgResult As DialogResult = MessageBox.Show("Fehler bei Konto: " & MandantDaten(0) & vbNewLine & ex.Message, "Hinweis Saldenliste", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If dlgResult = System.Windows.Forms.DialogResult.OK Then

                ElseIf dlgResult = System.Windows.Forms.DialogResult.Cancel Then

                    Exit Sub
                End If
            End Try
        Next
        ' Each list is sorted by its number as Int64. Only the creditor sort is guarded, so a
        ' non-integer number in either of the other two lists throws out to OrdnerAuslesen.
        ListeSaldenSachkonten = (From SaldoSachkonten As Saldo In ListeSaldenSachkonten Select SaldoSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO)).ToList()
        ListeSaldenDebitoren = (From SaldoDebitoren As Saldo In ListeSaldenDebitoren Select SaldoDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO)).ToList()
        Try
            ListeSaldenKreditoren = (From SaldoKreditoren As Saldo In ListeSaldenKreditoren Select SaldoKreditoren Order By Convert.ToInt64(SaldoKreditoren.KONTO)).ToList()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Splits each asset line at tabs, starting with the second line, and fills a Wirtschaftsgut
    ''' from columns 0 to 10. Only the number and the name reach the output: "A17" and "PC" with
    ''' mFaktoren.Dlm ";" give "A17;PC;PC". There is no quote handling and no catch here, so a line
    ''' with fewer than eleven fields, a blank one included, ends the method with an exception.
    ''' </summary>
    Private Sub AnlagKonverter(ListeAnlagImport As List(Of String))
        Dim objAnlaggut As New Wirtschaftsgut
        Dim Zaehlerliste As Int64 = 1
        While Zaehlerliste <= ListeAnlagImport.Count - 1
            objAnlaggut = Nothing
            objAnlaggut = New Wirtschaftsgut
            Dim Anlagendaten() As String = Split(ListeAnlagImport(Zaehlerliste), vbTab)
            objAnlaggut.AnlagenNummer = Anlagendaten(0)
            objAnlaggut.Bezeichnung = Anlagendaten(1)
            objAnlaggut.KurzBezeichnung = Anlagendaten(1)
            objAnlaggut.AnschaffungsDatum = Anlagendaten(2)
            objAnlaggut.NutzungsdauerMonate = Anlagendaten(3)
            objAnlaggut.AKHK = Anlagendaten(4)
            objAnlaggut.AkhkZugaenge = Anlagendaten(5)
            objAnlaggut.MyAkhkAbgang = Anlagendaten(6)
            objAnlaggut.MyAfaLfdJahr = Anlagendaten(7)
            objAnlaggut.BwBeginnWJ = Anlagendaten(8)
            objAnlaggut.MyAfaKummuliert = Anlagendaten(9)
            objAnlaggut.BwEndeWJ = Anlagendaten(10)
            ListeWirtschaftsstamm.Add(objAnlaggut.AnlagenNummer + mFaktoren.Dlm + objAnlaggut.Bezeichnung + mFaktoren.Dlm + objAnlaggut.KurzBezeichnung)
            Zaehlerliste = Zaehlerliste + 1
        End While
    End Sub
    ''' <summary>
    ''' Writes out what OrdnerAuslesen collected, so it has to run afterwards. With ChkAnlag it
    ''' first writes the fixed-asset files, then copies vouchers in the journal route. Finally it
    ''' passes mFaktoren and every result list to Ausgabe.DateienErstellen.
    ''' </summary>
    Public Sub DateienErstellen()
        Dim objAusgabe As New Ausgabe
        If mFaktoren.ChkAnlag = True Then
            ' The dots are removed from WjBeginn to form the folder name, so 01.01.2023 gives
            ' 01012023, placed under PathExportKonvertierung\MandantNeu\ANL.
            Dim WjBeginnDatum As String = Replace(mFaktoren.WjBeginn, ".", "")
            Dim PathAnlagenbuchhaltungneu As String = Path.Combine(mFaktoren.PathExportKonvertierung, mFaktoren.MandantNeu, "ANL", WjBeginnDatum)
            If Not Directory.Exists(PathAnlagenbuchhaltungneu) Then
                ' CreateDirectory also creates any missing parent folders.
                Directory.CreateDirectory(PathAnlagenbuchhaltungneu)
            End If
            ' Each of the four fixed files is opened with append set to False, so a rerun
            ' overwrites it with the same single line. Using closes the writer even if WriteLine
            ' throws.
            Using swTextFile As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathAnlagenbuchhaltungneu, "AhkAbzugsart.csv"), False, Encoding.Default)
                swTextFile.WriteLine("32501;Bew.Res.§7a;")
            End Using
            Using swTextFile As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathAnlagenbuchhaltungneu, "bereichsuebersicht.csv"), False, Encoding.Default)
                swTextFile.WriteLine("0;0;Für alle Rechnungslegungszwecke gültig")
            End Using
            Using swTextFile As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathAnlagenbuchhaltungneu, "InventarBewegung.csv"), False, Encoding.Default)
                swTextFile.WriteLine(";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;")
            End Using

            Using swTextFile As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathAnlagenbuchhaltungneu, "Inventarentwicklung.csv"), False, Encoding.Default)
                swTextFile.WriteLine(";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;")
            End Using

            ' Writes one line per asset row collected by AnlagKonverter, overwriting any earlier
            ' file. The file is empty when no asset file was found.
            System.IO.File.WriteAllLines(Path.Combine(PathAnlagenbuchhaltungneu, "InventarStamm.csv"), ListeWirtschaftsstamm.ToArray(), Encoding.Default)
        End If
        Select Case mFaktoren.Aufbereitung
            Case 0
                ' Vouchers are copied only when the folder recorded during reading exists.
                If Directory.Exists(PathBelegeOriginal) Then
                    mBuchung.BelegeKopieren(mFaktoren, ListeOriginalBelege)

                End If
            ' The account-sheet route copies no vouchers, even when PathBelegeOriginal was set
            ' from a kto_bp_sach file.
            Case 1
        End Select
        'Ausgabe als Datei
        objAusgabe.DateienErstellen(mFaktoren, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten)
    End Sub

#End Region


End Class
