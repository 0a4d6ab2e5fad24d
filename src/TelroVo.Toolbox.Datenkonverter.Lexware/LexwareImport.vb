' Turns the text exports found below an import folder into in-memory account, booking, balance and
' fixed-asset lists, and then passes these lists to a shared output writer. FaktorenImportieren
' has to run first, because every converter reads its account ranges, multipliers, period bounds
' and paths from the faktoren settings object. OrdnerAuslesen clears the lists and finds files by
' name pattern. It hands each file's lines to KontenEinlesen, KontenblattKonvertieren,
' JournalKonvertieren, SaldenKonvertieren or AnlagKonverter, and these append to the shared public
' lists. DateienErstellen then writes the fixed-asset CSV files, copies the collected document
' files in mode 0 and calls Ausgabe.DateienErstellen with every list. MandantenEinlesen runs apart
' from this path and fills DtlMandant from company files.
Imports Microsoft.VisualBasic
Imports TelroVo.Toolbox.Common.Parameter
Imports System.Runtime.CompilerServices
Public Class LexwareImport

    ''' <summary>
    ''' Public so that callers can reach it. Its KonverterKonto maps every account and
    ''' counter-account number the converters read, with faktoren.KrWechselAktiv as its second
    ''' argument.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Its SkipKontoCheck is called only when the matching skip setting is 1. A returned "0" makes
    ''' the converter drop the row.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport
    ''' <summary>
    ''' Settings shared by every method. It is a fresh default instance until FaktorenImportieren
    ''' replaces it, so that call must come before OrdnerAuslesen and DateienErstellen.
    ''' </summary>
    Private faktoren As New Faktoren
    ''' <summary>
    ''' Only DateienErstellen uses this field, to call BelegeKopieren. The converters declare a
    ''' local Buchung with the same name, which hides this field inside them.
    ''' </summary>
    Private buchung As New Buchung
    ''' <summary>
    ''' Filled only by MandantenEinlesen. Its columns are created on the first call and kept on
    ''' later calls.
    ''' </summary>
    Public DtlMandant As New DataTable
    ''' <summary>
    ''' The public master-data and balance lists are cleared at the start of OrdnerAuslesen and
    ''' appended to by the converters. They are re-sorted by account number at the end of every
    ''' KontenEinlesen or SaldenKonvertieren call and finally handed to the output writer.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto)
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    ''' <summary>
    ''' Receives main rows and generated tax rows from all matching booking files, in file order and
    ''' then line order. This class never sorts it.
    ''' </summary>
    Public ListeBuchung As New List(Of Buchung)
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)
    Private ListeOffenePosten As New List(Of OffenerPosten)

    ''' <summary>
    ''' Full paths of the .pdf and .tif files found below a journal file's folder in mode 0.
    ''' DateienErstellen passes them to BelegeKopieren.
    ''' </summary>
    Private ListeOriginalBelege As New List(Of String)
    ''' <summary>
    ''' Overwritten by each matching journal file or Sachkonten booking file, so after
    ''' OrdnerAuslesen it holds the folder of the last such file. DateienErstellen checks it before
    ''' copying documents.
    ''' </summary>
    Private PathBelegeOriginal As String

    Private ListeMandantenPfadAnlagen As New List(Of String)
    ''' <summary>
    ''' One line per fixed asset, written by AnlagKonverter: number, name and short name joined by
    ''' faktoren.Dlm. DateienErstellen writes these lines as InventarStamm.csv.
    ''' </summary>
    Private ListeAnlagBuchhaltung As New List(Of String)


    ''' <summary>
    ''' Only the first element is kept. An empty list raises ArgumentOutOfRangeException, and the
    ''' previous settings stay in place.
    ''' </summary>
    Public Sub FaktorenImportieren(ListeFaktoren As List(Of Faktoren))

        faktoren = ListeFaktoren(0)

    End Sub


    ''' <summary>
    ''' Reads every export file below faktoren.PathImport for the mode in faktoren.Aufbereitung.
    ''' Values other than 0 and 1 clear the lists and read nothing.
    ''' </summary>
    Public Sub OrdnerAuslesen(statusBar As StatusBarValues)

        Dim fi As IO.FileInfo
        Dim DirName As String
        Dim readAllLinesString As New List(Of String)
        Dim readAllLinesJournal As New List(Of String)
        Dim readAllLinesBuchungsjournal As New List(Of String)
        Dim readAllLinesSalden As New List(Of String)
        Dim readAllLinesAnlagen As New List(Of String)

        ' Stays True the whole time, so each test of the form importJahr = Contains(...) comes
        ' down to a plain file-name check.
        Dim importJahr As Boolean = True

        ' All converter lists are emptied so that a second run does not add to the first.
        ' DtlMandant and ListeMandantenPfadAnlagen are left as they are.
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
        ListeAnlagBuchhaltung.Clear()

        Dim Dateiname As String
        Dim DateinamePersonenkontenjournal As String
        Dim DateinameJournal As String
        Dim DateinameSaldenliste As String
        Dim DateinameAnlagen As String

        ' Mode 1 reads per-account booking sheets (kto_bp_pers, kto_bp_sach), and mode 0 reads
        ' journal files whose name contains jour. Both modes read account lists, balance lists
        ' and, when enabled, fixed-asset files in the same way.
        Select Case faktoren.Aufbereitung
            Case 1
                'Quartalsdateien
                'Kontenliste
                For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "ktpl*.txt")

                    ' GetFiles searches all subfolders, so account lists in nested folders are
                    ' read too, and each one adds to the same master lists.
                    fi = New IO.FileInfo(datei)


                    If importJahr = fi.Name.ToLower.Contains("ktpl") Then

                        ' The account list is read if any one of the three master-data options is
                        ' on. KontenEinlesen does not check which option was chosen, so
                        ' Sachkonten, debtors and creditors are all filled.
                        If faktoren.ChkSachkonten = True Or faktoren.ChkDebitoren = True Or faktoren.ChkKreditoren = True Then

                            statusBar.SetTsLabel1("Konten")
                            ' DoEvents lets the status bar repaint during the single-threaded
                            ' import. It also lets other UI events run in the middle of it.
                            Application.DoEvents()

                            ' FileInfo.ToString returns the path as it was given to the
                            ' constructor, which here is the full path from GetFiles.
                            Dateiname = fi.ToString

                            Try
                                ' Every export in this method is read with the system default
                                ' encoding, and the whole file is loaded into memory before
                                ' conversion starts.
                                readAllLinesString = IO.File.ReadAllLines(Dateiname, System.Text.Encoding.Default).ToList
                                KontenEinlesen(readAllLinesString)

                            Catch ex As Exception

                                ' Any exception from reading the file or from the converter ends
                                ' up here, not only a locked file. The message is shown, and the
                                ' loop goes on with the next file; rows already added stay in the
                                ' lists.
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kontenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try

                        End If

                    End If

                Next

                'Buchungsdateien

                For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")

                    ' Every .txt file below PathImport is checked, account lists included. The
                    ' first name pattern in the If chain that matches decides which converter gets
                    ' the file.
                    fi = New IO.FileInfo(datei)

                    importJahr = True

                    ' Contains runs on the lower-cased name, so names in upper or mixed case match
                    ' too.
                    If importJahr = fi.Name.ToLower.Contains("kto_bp_pers") Then
                        If faktoren.ChkBuchungen = True Then

                            statusBar.SetTsLabel1("Buchungen Personen")

                            readAllLinesJournal.Clear()

                            Application.DoEvents()
                            DateinamePersonenkontenjournal = fi.ToString

                            DirName = fi.DirectoryName

                            Try
                                readAllLinesJournal = IO.File.ReadAllLines(DateinamePersonenkontenjournal, System.Text.Encoding.Default).ToList
                                KontenblattKonvertieren(readAllLinesJournal)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Personen", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try
                        End If

                    ElseIf importJahr = fi.Name.ToLower.Contains("kto_bp_sach") Then

                        If faktoren.ChkBuchungen = True Then

                            statusBar.SetTsLabel1("Buchungen Sachkonten")
                            readAllLinesJournal.Clear()

                            Application.DoEvents()

                            DateinamePersonenkontenjournal = fi.ToString
                            DirName = fi.DirectoryName
                            ' Only Sachkonten sheets set the document folder, to a Belege
                            ' subfolder next to the file. Mode 1 collects no document paths, and
                            ' DateienErstellen copies documents only in mode 0.
                            PathBelegeOriginal = IO.Path.Combine(DirName, "Belege")
                            Try
                                readAllLinesJournal = IO.File.ReadAllLines(DateinamePersonenkontenjournal, System.Text.Encoding.Default).ToList
                                KontenblattKonvertieren(readAllLinesJournal)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try
                        End If

                        'Salden
                    ElseIf importJahr = fi.Name.ToLower.Contains("sald_bp") Then
                        ' Balance lists are read with the same converter in both modes. Each file
                        ' appends to the three balance lists, which SaldenKonvertieren re-sorts
                        ' after every file.
                        If faktoren.ChkSaldenlisten = True Then

                            statusBar.SetTsLabel1("Salden")

                            Application.DoEvents()
                            DateinameSaldenliste = fi.ToString

                            Try
                                readAllLinesSalden = IO.File.ReadAllLines(DateinameSaldenliste, System.Text.Encoding.Default).ToList
                                SaldenKonvertieren(readAllLinesSalden)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try
                        End If
                    End If
                Next

                ' Fixed-asset files are read only when ChkAnlag is on. The same flag makes
                ' DateienErstellen write the asset CSV files.
                If faktoren.ChkAnlag = True Then
                    'Anlagenbuchhaltung
                    For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "anlagenspiegel*.txt".ToLower)

                        fi = New IO.FileInfo(datei)

                        If importJahr = fi.Name.ToLower.Contains("anlagenspiegel") Then

                            statusBar.SetTsLabel1("Anlagenbuchhaltung")

                            Application.DoEvents()

                            DateinameAnlagen = fi.ToString

                            Try
                                readAllLinesAnlagen = IO.File.ReadAllLines(DateinameAnlagen, System.Text.Encoding.Default).ToList
                                ' A line with too few fields raises an exception inside
                                ' AnlagKonverter that lands in the Catch below. The rest of that
                                ' file is skipped, and earlier lines stay in
                                ' ListeAnlagBuchhaltung.
                                AnlagKonverter(readAllLinesAnlagen)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Anlagenbuchhaltung", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try

                        End If

                    Next
                End If

            ' Journal mode reads master data, balances and fixed assets as in mode 1, and bookings
            ' from files whose name contains jour.
            Case 0

                For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "ktpl*.txt")

                    fi = New IO.FileInfo(datei)

                    If importJahr = fi.Name.ToLower.Contains("ktpl") Then

                        If faktoren.ChkSachkonten = True Or faktoren.ChkDebitoren = True Or faktoren.ChkKreditoren = True Then

                            statusBar.SetTsLabel1("Konten")
                            Application.DoEvents()

                            Dateiname = fi.ToString

                            Try
                                readAllLinesString = IO.File.ReadAllLines(Dateiname, System.Text.Encoding.Default).ToList
                                KontenEinlesen(readAllLinesString)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kontenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try
                        End If

                    End If

                Next

                'Buchungsdateien

                For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")

                    fi = New IO.FileInfo(datei)

                    importJahr = True

                    ' Checked before sald_bp, so a name that contains both patterns goes to the
                    ' journal converter.
                    If importJahr = fi.Name.ToLower.Contains("jour") Then
                        If faktoren.ChkBuchungen = True Then

                            statusBar.SetTsLabel1("Buchungsjournal")

                            Application.DoEvents()

                            DateinameJournal = fi.ToString

                            DirName = fi.DirectoryName
                            ' Combine with a single element returns that element unchanged, so the
                            ' document folder is the journal file's own folder. The Exists test
                            ' below is therefore true whenever the file was found.
                            PathBelegeOriginal = IO.Path.Combine(New String() {DirName})

                            If IO.Directory.Exists(PathBelegeOriginal) Then

                                Dim ListePdf As New List(Of String)

                                ListePdf.Clear()

                                ' Lists the files of the folder and all its subfolders.
                                ' ListeOriginalBelege is cleared only once per run, so each
                                ' journal file adds the files of its folder, and two journal files
                                ' in one folder add the same paths twice.
                                ListePdf = FileIO.FileSystem.GetFiles(PathBelegeOriginal, FileIO.SearchOption.SearchAllSubDirectories).ToList

                                'Pdf files selektieren
                                For i = 0 To ListePdf.Count - 1
                                    ' The comparison ignores case: names ending in "pdf" or
                                    ' "tif" in any letter case are collected.
                                    If ListePdf(i).ToLower.EndsWith("pdf") Or ListePdf(i).ToLower.EndsWith("tif") Then
                                        ListeOriginalBelege.Add(ListePdf(i))
                                    End If
                                Next

                            End If

                            Try
                                readAllLinesBuchungsjournal = IO.File.ReadAllLines(DateinameJournal, System.Text.Encoding.Default).ToList
                                ' JournalKonvertieren fills ListeBuchung, separate tax rows
                                ' included. It does not read the document paths collected above.
                                JournalKonvertieren(readAllLinesBuchungsjournal)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try
                        End If

                        'Salden
                    ElseIf importJahr = fi.Name.ToLower.Contains("sald_bp") Then
                        If faktoren.ChkSaldenlisten = True Then

                            statusBar.SetTsLabel1("Salden")

                            Application.DoEvents()

                            DateinameSaldenliste = fi.ToString

                            Try
                                readAllLinesSalden = IO.File.ReadAllLines(DateinameSaldenliste, System.Text.Encoding.Default).ToList
                                SaldenKonvertieren(readAllLinesSalden)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try
                        End If
                    End If

                Next

                ' Same fixed-asset import as in mode 1.
                If faktoren.ChkAnlag = True Then
                    'Anlagenbuchhaltung
                    For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(faktoren.PathImport, FileIO.SearchOption.SearchAllSubDirectories, "anlagenspiegel*.txt".ToLower)

                        fi = New IO.FileInfo(datei)

                        If importJahr = fi.Name.ToLower.Contains("anlagenspiegel") Then

                            statusBar.SetTsLabel1("Anlagenbuchhaltung")

                            Application.DoEvents()

                            DateinameAnlagen = fi.ToString

                            Try
                                readAllLinesAnlagen = IO.File.ReadAllLines(DateinameAnlagen, System.Text.Encoding.Default).ToList
                                AnlagKonverter(readAllLinesAnlagen)

                            Catch ex As Exception

                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Anlagenbuchhaltung", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try

                        End If

                    Next
                End If

        End Select
    End Sub


    ''' <summary>
    ''' Fills DtlMandant with one row per non-empty data line of every company file below
    ''' PathImportMandant. It does not read faktoren, so it can run before FaktorenImportieren.
    ''' </summary>
    Public Sub MandantenEinlesen(PathImportMandant As String)

        Dim MandantenRawList As New List(Of String)
        Dim buchungMandant As New Mandantenstamm

        Dim DateinameMandant As String
        Dim DirName As String

        Dim splitMandantenLine() As String

        Dim str_Splitted() As String

        Dim Wirtschaftjahr As String = ""

        ' Rows are cleared on every call, so the table holds only the latest read.
        DtlMandant.Rows.Clear()

        ' The columns are created only once. Checking for the first column keeps repeated calls
        ' from adding the same names again, which a DataTable rejects with an exception.
        If DtlMandant.Columns.Contains("Mandant") = False Then


            With DtlMandant

                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Jahr", Type.GetType("System.String"))
                .Columns.Add("Kurzbez.", Type.GetType("System.String"))
                .Columns.Add("Strasse", Type.GetType("System.String"))
                .Columns.Add("Plz", Type.GetType("System.String"))
                .Columns.Add("Ort", Type.GetType("System.String"))
                .Columns.Add("Telefon", Type.GetType("System.String"))
                .Columns.Add("Fax", Type.GetType("System.String"))
                .Columns.Add("Hauswaehrung", Type.GetType("System.String"))
                .Columns.Add("BesteuerArt", Type.GetType("System.String"))
                .Columns.Add("SKR", Type.GetType("System.String"))
                .Columns.Add("Anmeldezeitraum", Type.GetType("System.String"))
                .Columns.Add("WjBeginn", Type.GetType("System.String"))
                .Columns.Add("WjEnde", Type.GetType("System.String"))

            End With
        End If


        ' The pattern f*.txt matches more than company files; the firma check below decides which
        ' files are read. For any other file MandantenRawList stays empty, and the row loop does
        ' nothing.
        For Each datei As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathImportMandant, FileIO.SearchOption.SearchAllSubDirectories, "f*.txt".ToLower)

            DateinameMandant = datei

            Dim fi As IO.FileInfo = Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(DateinameMandant)
            DateinameMandant = Microsoft.VisualBasic.FileIO.FileSystem.GetName(DateinameMandant)
            DirName = fi.DirectoryName

            ' Cleared for every file, so a skipped file never reuses the previous file's lines.
            MandantenRawList.Clear()
            If DateinameMandant.ToLower.Contains("firma") Then
                MandantenRawList = IO.File.ReadAllLines(IO.Path.Combine(DirName, DateinameMandant), System.Text.Encoding.Default).ToList()
                ' The year is whatever remains of the file name after removing firma_bp and .txt.
                ' For example, firma_bp2023.txt gives 2023, which becomes the year of both
                ' fiscal-year dates.
                Wirtschaftjahr = Replace(DateinameMandant, "firma_bp", "").Replace(".txt", "")
            End If

            ' Starts at 1 so that the header line is skipped.
            For i As Long = 1 To MandantenRawList.Count - 1
                If buchungMandant IsNot Nothing Then
                    buchungMandant = Nothing
                End If
                buchungMandant = New Mandantenstamm

                Try
                    splitMandantenLine = Split(MandantenRawList(i), vbTab)

                    ' Lines whose first field is empty are skipped without a message.
                    If String.IsNullOrEmpty(splitMandantenLine(0)) = True Then
                        Continue For
                    Else

                        buchungMandant.Jahr = Wirtschaftjahr
                        buchungMandant.Kurzbezeichnung = splitMandantenLine(0)
                        buchungMandant.Strasse = splitMandantenLine(1)
                        buchungMandant.Plz = splitMandantenLine(2)
                        buchungMandant.Ort = splitMandantenLine(3)
                        buchungMandant.Telefon1 = splitMandantenLine(5)
                        buchungMandant.Fax = splitMandantenLine(6)
                        ' The € sign is replaced by the code EUR; any other currency text passes
                        ' through unchanged.
                        buchungMandant.Hauswaehrung = Replace(splitMandantenLine(7), "€", "EUR")


                        buchungMandant.Besteuerungsart = splitMandantenLine(8)
                        ' Only the exact text Einnahmen-Überschussrechnung maps to 0.
                        ' Betriebsvermögensvergleich and any other or empty value map to 1.
                        If buchungMandant.Besteuerungsart = "Einnahmen-Überschussrechnung" Then
                            buchungMandant.Besteuerungsart = "0"
                        ElseIf buchungMandant.Besteuerungsart = "Betriebsvermögensvergleich" Then
                            buchungMandant.Besteuerungsart = 1
                        Else
                            buchungMandant.Besteuerungsart = 1
                        End If

                        buchungMandant.Voranmeldezeitraum = 0
                        ' Takes the two characters at positions 4 and 5, so a value such as SKR 03
                        ' gives 03. A shorter field throws, and the Catch below then ends the
                        ' whole read.
                        buchungMandant.SKR = splitMandantenLine(9).Substring(4, 2)

                        ' Field 10 holds the start and end of the fiscal year, separated by a
                        ' hyphen. Spaces are removed, then characters 0-1 are the day and
                        ' characters 3-4 the month. For 01.07. - 30.06., the start is day 01,
                        ' month 07 and the end is day 30, month 06.
                        str_Splitted = Split(splitMandantenLine(10), "-")
                        buchungMandant.WjBeginnTag = Replace(str_Splitted(0), " ", "").Substring(0, 2)
                        buchungMandant.WjBeginnMonat = Replace(str_Splitted(0), " ", "").Substring(3, 2)
                        buchungMandant.WjBeginnJahr = Wirtschaftjahr

                        ' Both dates take the year from the file name. With 2023, the example
                        ' above gives 01.07.2023 and 30.06.2023.
                        buchungMandant.WjBeginn = buchungMandant.WjBeginnTag & "." & buchungMandant.WjBeginnMonat & "." & buchungMandant.WjBeginnJahr

                        buchungMandant.WjEndeTag = Replace(str_Splitted(1), " ", "").Substring(0, 2)
                        buchungMandant.WjEndeMonat = Replace(str_Splitted(1), " ", "").Substring(3, 2)
                        buchungMandant.WjEndeJahr = Wirtschaftjahr

                        buchungMandant.Jahr = buchungMandant.WjBeginnJahr
                        buchungMandant.WjEnde = buchungMandant.WjEndeTag & "." & buchungMandant.WjEndeMonat & "." & buchungMandant.WjEndeJahr

                        ' Values are added in column order. This method never sets
                        ' Mandantennummer, so the Mandant column gets whatever the new
                        ' Mandantenstamm holds.
                        DtlMandant.Rows.Add(buchungMandant.Mandantennummer, buchungMandant.Jahr,
                                                buchungMandant.Kurzbezeichnung, buchungMandant.Strasse,
                                                buchungMandant.Plz, buchungMandant.Ort,
                                                buchungMandant.Telefon1, buchungMandant.Fax,
                                                buchungMandant.Hauswaehrung, buchungMandant.Besteuerungsart,
                                                buchungMandant.SKR, buchungMandant.Voranmeldezeitraum,
                                                buchungMandant.WjBeginn, buchungMandant.WjEnde)


                    End If

                Catch ex As Exception

                    ' The first malformed line ends the whole method through Exit Sub, so later
                    ' lines and later files are not read. Rows already added stay in DtlMandant.
                    MessageBox.Show("Fehlerhafter Satzaufbau in Lexwaredatei: " + vbCrLf + ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub

                End Try

            Next

        Next

    End Sub


    ''' <summary>
    ''' Turns each line of an account list into a Sachkonto, a debtor or a creditor. For mapped
    ''' numbers of the form main.sub it also registers a sub-account. Afterwards the three master
    ''' lists are sorted by account number, and the first line is treated as a header.
    ''' </summary>
    Private Sub KontenEinlesen(ListeOriginalKonten As List(Of String))

        Dim r As IO.StringReader
        Dim parser2 As Microsoft.VisualBasic.FileIO.TextFieldParser

        Dim KontenblattStamm As New Personenkonto
        Dim SachkontenStamm As New Sachkonto
        Dim UnterkontenStamm As New Unterkonto
        Dim buchung As New Buchung

        For i As Integer = 1 To ListeOriginalKonten.Count - 1

            Dim splittedUnterkonto() As String
            Dim splitStammLine() As String
            Dim KontoDiffStammBuch As String = ""
            Dim SollHabenKennzeichen As String = ""

            ' Each line needs fresh objects because the lists store references. Reusing one object
            ' would make every list entry show the last line's values.
            If SachkontenStamm IsNot Nothing Then
                SachkontenStamm = Nothing
            End If
            SachkontenStamm = New Sachkonto

            If UnterkontenStamm IsNot Nothing Then
                UnterkontenStamm = Nothing
            End If
            UnterkontenStamm = New Unterkonto

            If KontenblattStamm IsNot Nothing Then
                KontenblattStamm = Nothing
            End If
            KontenblattStamm = New Personenkonto


            If buchung IsNot Nothing Then
                buchung = Nothing
            End If
            buchung = New Buchung

            ' The line is parsed with quote handling first. If TextFieldParser throws, for example
            ' on a quote that is not closed, the line is parsed again with quotes treated as plain
            ' text. An error in this second parse leaves the method and reaches the Catch in
            ' OrdnerAuslesen.
            Try

                r = New System.IO.StringReader(ListeOriginalKonten(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = True

                ' ReadFields returns Nothing for a blank line. The Catch further down then skips
                ' that line silently.
                splitStammLine = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            Catch ex As Exception
                r = New System.IO.StringReader(ListeOriginalKonten(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = False

                splitStammLine = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            End Try

            Try


                SachkontenStamm.SATZART = "K"
                SachkontenStamm.BUCHUNGSDATUMTAG = faktoren.WjBeginn
                SachkontenStamm.MANDANT = faktoren.MandantNeu

                KontenblattStamm.SATZART = "K"
                KontenblattStamm.BUCHUNGSDATUMTAG = faktoren.WjBeginn
                KontenblattStamm.MANDANT = faktoren.MandantNeu

                KontoDiffStammBuch = splitStammLine(0)
                ' The number goes through the account redirection first. The classification below
                ' still uses the original number, while the lists receive the mapped one.
                buchung.KONTO = krUmleitungImport.KonverterKonto(KontoDiffStammBuch, faktoren.KrWechselAktiv)

                SachkontenStamm.KONTO = buchung.KONTO
                SachkontenStamm.BEZEICHNUNG = splitStammLine(1)
                SachkontenStamm.KURZBEZ = splitStammLine(1)

                ' A mapped number such as 1200.01 splits into main account 1200 and sub-account
                ' 01. The sub-account is registered and the main account's names are cleared, but
                ' the main account is still added below.
                splittedUnterkonto = Split(SachkontenStamm.KONTO, ".")

                If splittedUnterkonto.Length = 2 Then
                    SachkontenStamm.KONTO = splittedUnterkonto(0)

                    UnterkontenStamm.UnterkontoSachkontoErmitteln(faktoren.MandantNeu,
                                                                   faktoren.WjBeginn,
                                                                   splittedUnterkonto(1),
                                                                   SachkontenStamm.BEZEICHNUNG,
                                                                   splittedUnterkonto(0))
                    SachkontenStamm.KURZBEZ = ""
                    SachkontenStamm.BEZEICHNUNG = ""

                End If

                ' Classifies the account by its original number times MultiplikatorPersonenkonten,
                ' checked against the new debtor and creditor ranges. With multiplier 10 and a
                ' debtor range of 100000 to 699999, the original 10000 gives 100000 and is D. A
                ' number in neither range is S.
                If KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                    SollHabenKennzeichen = "D"
                ElseIf KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                    SollHabenKennzeichen = "K"
                Else
                    SollHabenKennzeichen = "S"
                End If

                ' S numbers are widened with MultiplikatorSachkonten, and D and K numbers with
                ' MultiplikatorPersonenkonten. For D and K, the widened number is read from
                ' KontenblattStamm.KONTO and copied over, so the list choice below always works on
                ' SachkontenStamm.KONTO.
                If SollHabenKennzeichen = "S" Then
                    SachkontenStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, SachkontenStamm.KONTO, faktoren.MultiplikatorSachkonten)
                    SachkontenStamm.KONTO = SachkontenStamm.KONTO
                ElseIf SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                    KontenblattStamm.KontoNummernErweitern(faktoren.KrWechselAktiv, SachkontenStamm.KONTO, faktoren.MultiplikatorPersonenkonten)
                    SachkontenStamm.KONTO = KontenblattStamm.KONTO
                End If


                ' The list is chosen by the widened number, not by the flag above. Up to
                ' NeuBisSachkonten is a Sachkonto; above that and below NeuVonKreditoren is a
                ' debtor. Everything else is a creditor, including numbers above NeuBisKreditoren.
                If SachkontenStamm.KONTO <= faktoren.NeuBisSachkonten Then
                    ListeStammSachkonten.Add(SachkontenStamm)
                ElseIf SachkontenStamm.KONTO < faktoren.NeuVonKreditoren And SachkontenStamm.KONTO > faktoren.NeuBisSachkonten Then
                    KontenblattStamm.KONTO = SachkontenStamm.KONTO
                    KontenblattStamm.KURZBEZ = SachkontenStamm.KURZBEZ
                    KontenblattStamm.BEZEICHNUNG = SachkontenStamm.BEZEICHNUNG
                    ListeStammDebitoren.Add(KontenblattStamm)
                Else
                    KontenblattStamm.KONTO = SachkontenStamm.KONTO
                    KontenblattStamm.KURZBEZ = SachkontenStamm.KURZBEZ
                    KontenblattStamm.BEZEICHNUNG = SachkontenStamm.BEZEICHNUNG
                    ListeStammKreditoren.Add(KontenblattStamm)
                End If


                ' The sub-account object is added only when it reports record type UK. For lines
                ' without a dot it received no data here.
                If UnterkontenStamm.SATZARTUKTO = "UK" Then

                    'Liste Sachkonten für übergeordnetes Konto einlesen

                    ListeStammUnterkonten.Add(UnterkontenStamm)


                End If


            Catch ex As Exception

                ' Blank lines give no fields and are skipped silently. Other errors ask the user:
                ' OK goes on with the next line, and Cancel leaves at once, which also skips the
                ' sorting at the end.
                If splitStammLine Is Nothing Then Continue For
                Dim result = MessageBox.Show("Fehler bei Konto: " + splitStammLine(0) + vbCrLf + ex.Message, "Hinweis Kontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If (result = DialogResult.OK) Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit Sub
                    End If
                End If

            End Try

        Next

        Try
            ' Sorting converts KONTO to Int64. A number that still contains a dot or other
            ' non-digits throws; this is reported as unresolved sub-accounts, and the Sachkonten
            ' stay unsorted.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten
                                     Order By Convert.ToInt64(StammSachkonto.KONTO)).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
        ' These two sorts have no handler of their own, so a failed conversion leaves the method
        ' and OrdnerAuslesen shows it as a file-access message. The whole lists are sorted after
        ' every file, so several account lists still end up in one numeric order.
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren
                                 Order By Convert.ToInt64(StammDebitoren.KONTO)).ToList

        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren
                                 Order By Convert.ToInt64(StammKreditoren.KONTO)).ToList

    End Sub


    ''' <summary>
    ''' Converts a per-account booking sheet into Buchung rows, one per line. The amount is debit
    ''' minus credit, the counter account comes from field 6, and rows outside the configured period
    ''' are filtered out. In mode 1 it is used for both person and Sachkonten sheets.
    ''' </summary>
    Private Sub KontenblattKonvertieren(ListeOriginalKontenblatt As List(Of String))

        Dim r As IO.StringReader
        Dim parser2 As Microsoft.VisualBasic.FileIO.TextFieldParser

        Dim splittedHeader() As String

        Dim splitStammUnterkonto() As String
        Dim splitBuchungKonto() As String

        Dim UnterkontenStamm As New Unterkonto
        Dim buchung As New Buchung


        For i As Integer = 1 To ListeOriginalKontenblatt.Count - 1

            If buchung IsNot Nothing Then
                buchung = Nothing
            End If
            buchung = New Buchung

            If UnterkontenStamm IsNot Nothing Then
                UnterkontenStamm = Nothing
            End If
            UnterkontenStamm = New Unterkonto


            Try

                r = New System.IO.StringReader(ListeOriginalKontenblatt(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = True

                splittedHeader = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            Catch ex As Exception

                r = New System.IO.StringReader(ListeOriginalKontenblatt(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = False

                splittedHeader = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            End Try

            Try

                buchung.SATZART = "B"
                buchung.MANDANT = faktoren.MandantNeu


                ' Field layout: 0 record number, 1 account, 3 date dd.mm.yy, 4 document number, 5
                ' text, 6 counter account, 7 debit, 8 credit, 9 and 10 free fields, and 12 the VAT
                ' ID when the line has exactly 13 fields.
                buchung.Buchungssatznummer = splittedHeader(0)

                ' Multiplying by 1 forces a numeric conversion. A non-numeric account therefore
                ' throws, and the line goes to the Catch.
                buchung.AltKonto = splittedHeader(1) * 1

                ' Here the skip list is applied to the original account before redirection; a
                ' result of 0 drops the line.
                If faktoren.SkipGrundBuchungen = 1 Then
                    buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)

                    If buchung.AltKonto = "0" Then
                        Continue For
                    End If

                End If

                buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)

                ' A redirected number with one dot is split into main account and sub-account.
                ' UnterkontoBuchungErmitteln supplies the sub-account number and the main account
                ' for the row.
                splitBuchungKonto = Split(buchung.KONTO, ".")
                If splitBuchungKonto.Length = 2 Then
                    UnterkontenStamm.UnterkontoBuchungErmitteln(splitBuchungKonto(0), splitBuchungKonto(1))

                    buchung.UKONTO_KONTO = UnterkontenStamm.UKTO_KONTONR
                    buchung.KONTO = UnterkontenStamm.KONTO
                End If

                ' The date is split at the dots and the two-digit year gets the prefix 20, so
                ' 15.03.24 becomes 15.03.2024. Document date and booking date are the same here,
                ' and the fiscal month is derived from that date together with faktoren.WjBeginn.
                splitStammUnterkonto = Split(splittedHeader(3), ".")

                buchung.KaldenderJahrMonat = splitStammUnterkonto(1)
                buchung.KaldenderJahrJahr = "20" & splitStammUnterkonto(2)
                buchung.BELEGDATUM = splitStammUnterkonto(0) & "." & buchung.KaldenderJahrMonat & "." & buchung.KaldenderJahrJahr
                buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM

                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.WjBeginn, buchung.BUCHUNGSDATUMTAG)
                buchung.BELEGNR = splittedHeader(4)
                ' Quotes inside the text are removed and the whole text is wrapped in one pair of
                ' quotes, so Miete "Mai" becomes Miete Mai inside surrounding quotes.
                buchung.BUCHUNGSTEXT = Chr(34) & Replace(splittedHeader(5), Chr(34), "") & Chr(34)

                ' A numeric counter account is converted to a number. Otherwise the text div. is
                ' replaced by 0, so a split booking gets counter account 0, and any other text
                ' passes through as it is.
                If IsNumeric(splittedHeader(6)) = True Then
                    buchung.BU_FREIESFELD1 = splittedHeader(6) * 1
                Else
                    buchung.BU_FREIESFELD1 = Replace(splittedHeader(6), "div.", 0)
                End If

                'Sollbetrag erstellen
                If IsNumeric(splittedHeader(7)) = True Then
                    ' A non-numeric debit or credit counts as 0.
                    buchung.BetragSoll = splittedHeader(7)
                Else
                    buchung.BetragSoll = 0
                End If

                'Habenbetrag erstellen
                If IsNumeric(splittedHeader(8)) = True Then
                    buchung.BetragHaben = splittedHeader(8)
                Else
                    buchung.BetragHaben = 0
                End If
                buchung.AltGegenkonto = buchung.BU_FREIESFELD1

                ' Signed amount rounded to cents: debit 0 and credit 119.00 give -119.
                buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2)

                buchung.BU_FREIESFELD2 = splittedHeader(9)
                buchung.BU_FREIESFELD3 = splittedHeader(10)
                buchung.BELEGLINK = ""

                ' Only a line with exactly 13 fields supplies a VAT ID; any other length gets an
                ' empty one.
                If splittedHeader.Length = 13 Then
                    buchung.BUCH_USTID = splittedHeader(12)
                Else
                    buchung.BUCH_USTID = ""
                End If

                ' KontoTyp receives the original account as a Long together with the ranges and
                ' multipliers. KontenblattGegenkonto receives the counter account, the signed
                ' amount and the old and new opening-balance accounts.
                buchung.KontoTyp(CLng(buchung.AltKonto), faktoren.MultiplikatorPersonenkonten, faktoren.NeuVonDebitoren, faktoren.NeuBisDebitoren, faktoren.NeuVonKreditoren, faktoren.NeuBisKreditoren, faktoren.KrWechselAktiv, faktoren.MultiplikatorSachkonten)

                buchung.KontenblattGegenkonto(buchung.AltGegenkonto, buchung.BETRAG, faktoren.AltSkrSvSach, faktoren.AltSkrSvSach2, faktoren.AltSkrSvDeb, faktoren.AltSkrSvDeb2, faktoren.AltSkrSvKred, faktoren.AltSkrSvKred2, faktoren.NeuSkrSvSach, faktoren.NeuSkrSvDeb, faktoren.NeuSkrSvKred, faktoren.NeuSkrVerrechnungsKonto)

                ' Filters by fiscal month. The trailing comparison with CBool(1) only compares the
                ' upper-bound test with True, so a row is kept when PeriodeVon <= month <=
                ' PeriodeBis. With a period of 1 to 3, month 4 is dropped.
                If Convert.ToInt32(buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(buchung.WjMonat) * 1 <= faktoren.PeriodeBis = CBool(1) Then
                    ListeBuchung.Add(buchung)
                End If


            Catch ex As Exception

                ' Header, total and blank lines have an empty or non-numeric first field and are
                ' skipped without a message; only real booking lines ask the user. Cancel stops
                ' this file only, and rows added so far stay in the list.
                If splittedHeader Is Nothing OrElse String.IsNullOrEmpty(splittedHeader(0)) = True Then
                    Continue For
                Else
                    If IsNumeric(splittedHeader(0)) = False Then
                        Continue For
                    End If
                End If

                Dim result = MessageBox.Show("Fehler bei Buchungssatznummer: " + splittedHeader(0) + vbCrLf + ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If (result = DialogResult.OK) Then
                    Continue For
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit For
                    End If
                End If

            End Try

        Next

    End Sub


    ''' <summary>
    ''' Converts journal lines, each with an account and a counter account, into Buchung rows. For
    ''' lines that carry further accounts it adds up to two tax rows after the main row.
    ''' Opening-balance bookings are kept but flagged, and a line outside the period is dropped
    ''' together with its tax rows.
    ''' </summary>
    Private Sub JournalKonvertieren(ListeOriginalJournal As List(Of String))

        Dim r As IO.StringReader
        Dim parser2 As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim SollHabenKennzeichen As String
        Dim buchung As New Buchung
        Dim splittBelegdatum() As String
        Dim splittedHeader() As String
        Dim splitBuchungKonto() As String
        Dim UnterkontenStamm As New Unterkonto


        'list_strOriginalKontenblatt wird erst in der Schlife gefüllt, deshalb ab 1
        For i As Integer = 1 To ListeOriginalJournal.Count - 1

            If buchung IsNot Nothing Then
                buchung = Nothing
            End If
            buchung = New Buchung
            If UnterkontenStamm IsNot Nothing Then
                UnterkontenStamm = Nothing
            End If
            UnterkontenStamm = New Unterkonto

            ' Same two-step parsing as in the other converters: with quote handling first, and
            ' without it if that fails.
            Try

                r = New System.IO.StringReader(ListeOriginalJournal(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = True

                splittedHeader = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            Catch ex As Exception
                r = New System.IO.StringReader(ListeOriginalJournal(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = False

                splittedHeader = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            End Try

            Try


                buchung.SATZART = "B"
                buchung.MANDANT = faktoren.MandantNeu
                buchung.Buchungssatznummer = splittedHeader(0)


                ' Field layout: 0 number, 3 document date, 4 document number, 5 text, 6 amount, 7
                ' account, 8 debit, 9 counter account, 10 credit, 11 and 13 further accounts with
                ' their amounts in 12 and 14, 15 and 16 cost centres, 17 document search string,
                ' and 18 fiscal month.
                splittBelegdatum = Split(splittedHeader(3), ".")


                ' The booking date does not come from the line but from faktoren.BuchungsMonat for
                ' the fiscal month in field 18. Calendar month and year are read back from that
                ' date, so Date.Parse must accept its format.
                buchung.WjMonat = splittedHeader(18)

                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(CInt(buchung.WjMonat))
                buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year

                ' Day, month and two-digit year come from the document date in field 3, so
                ' "31.01.24" booked in February stays "31.01.2024". The prefix "20" turns yy
                ' into 20yy.
                buchung.BELEGDATUM = splittBelegdatum(0) & "." & splittBelegdatum(1) & "." & "20" & splittBelegdatum(2)

                buchung.BELEGNR = splittedHeader(4)
                buchung.BUCHUNGSTEXT = splittedHeader(5).ToString.Replace(Chr(34), "")
                ' The amount is taken from field 6 as it stands, whereas KontenblattKonvertieren
                ' computes it from debit and credit.
                buchung.BETRAG = CDbl(splittedHeader(6))

                ' An empty account is replaced in the array itself by the clearing account from
                ' the settings. The tax row below reads field 7 again and therefore gets the same
                ' fallback.
                If String.IsNullOrEmpty(splittedHeader(7)) = True Then
                    splittedHeader(7) = faktoren.NeuSkrVerrechnungsKonto
                End If

                'Altkonto 
                buchung.AltKonto = splittedHeader(7) * 1
                buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)
                ' Same D/K/S classification as in KontenEinlesen, on the original number times
                ' MultiplikatorPersonenkonten. D and K are widened with the person multiplier, S
                ' with the Sachkonten multiplier.
                If buchung.AltKonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And buchung.AltKonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                    SollHabenKennzeichen = "D"
                ElseIf buchung.AltKonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And buchung.AltKonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                    SollHabenKennzeichen = "K"
                Else
                    SollHabenKennzeichen = "S"
                End If

                If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                    buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorPersonenkonten)
                ElseIf SollHabenKennzeichen = "S" Then
                    buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorSachkonten)
                Else
                    buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorSachkonten)
                End If

                ' The sub-account split works on the widened, redirected number.
                splitBuchungKonto = Split(buchung.KONTO, ".")

                If splitBuchungKonto.Length = 2 Then
                    UnterkontenStamm.UnterkontoBuchungErmitteln(splitBuchungKonto(0), splitBuchungKonto(1))
                    buchung.UKONTO_KONTO = UnterkontenStamm.UKTO_KONTONR
                    buchung.KONTO = UnterkontenStamm.KONTO
                End If

                If IsNumeric(splittedHeader(8)) = True Then
                    buchung.BetragSoll = CDbl(splittedHeader(8))
                Else
                    buchung.BetragSoll = 0
                End If

                ' Same fallback as for the account: an empty counter account becomes the clearing
                ' account, which the third-row block also uses because it reads field 9.
                If String.IsNullOrEmpty(splittedHeader(9)) = True Then
                    splittedHeader(9) = faktoren.NeuSkrVerrechnungsKonto
                End If

                buchung.AltGegenkonto = splittedHeader(9) * 1
                buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(buchung.AltGegenkonto, faktoren.KrWechselAktiv)

                If buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                    SollHabenKennzeichen = "D"
                ElseIf buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                    SollHabenKennzeichen = "K"
                Else
                    SollHabenKennzeichen = "S"
                End If

                If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                    buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten)
                ElseIf SollHabenKennzeichen = "S" Then
                    buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten)
                Else
                    buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten)
                End If

                splitBuchungKonto = Split(buchung.GEGENKONTO, ".")

                If splitBuchungKonto.Length = 2 Then
                    UnterkontenStamm.UnterkontoBuchungErmitteln(splitBuchungKonto(0), splitBuchungKonto(1))
                    buchung.UKONTO_GKONTO = UnterkontenStamm.UKTO_KONTONR
                    buchung.GEGENKONTO = UnterkontenStamm.KONTO
                End If

                If IsNumeric(splittedHeader(10)) = True Then
                    buchung.BetragHaben = CDbl(splittedHeader(10))
                Else
                    buchung.BetragHaben = 0
                End If

                ' Field 11 is stored widened by MultiplikatorSachkonten. It is assigned only when
                ' the field is not empty, and the second row below depends on it being non-empty.
                If splittedHeader(11) <> "" Then
                    buchung.BU_FREIESFELD1 = CDbl(splittedHeader(11)) * faktoren.MultiplikatorSachkonten
                End If

                buchung.BU_FREIESFELD2 = splittedHeader(12)
                If splittedHeader(13) <> "" Then
                    buchung.BU_FREIESFELD3 = CDbl(splittedHeader(13)) * faktoren.MultiplikatorSachkonten
                End If
                buchung.BU_FREIESFELD4 = splittedHeader(14)

                If IsNumeric(splittedHeader(15)) = True Then
                    buchung.KOST1 = splittedHeader(15)
                End If
                If IsNumeric(splittedHeader(16)) = True Then
                    buchung.KOST2 = splittedHeader(16)
                End If


                ' The search string becomes a link through the first document option set to 1,
                ' checked in the order DokumenteFilesystem, DokumenteSBA, DokumenteDocuware.
                buchung.SuchstringBelegLink = splittedHeader(17)

                If buchung.SuchstringBelegLink <> "" Then
                    If faktoren.DokumenteFilesystem = 1 Then

                        Select Case faktoren.AusgabeFormat.ToLower
                            Case "addison"
                                ' The path parts are joined without separators, so
                                ' PathAddisonDaten must end with a backslash. Output formats other
                                ' than addison and akte leave BELEGLINK unset.
                                buchung.BELEGLINK = "file://" & faktoren.PathAddisonDaten & faktoren.MandantNeu & "\Belege\" & splittedHeader(17)
                            Case "akte"
                                buchung.BELEGLINK = splittedHeader(17)
                        End Select

                    ElseIf faktoren.DokumenteSBA = 1 Then
                        buchung.BELEGLINK = splittedHeader(17)
                    ElseIf faktoren.DokumenteDocuware = 1 Then
                        buchung.BELEGLINK = splittedHeader(17)
                    End If
                End If


                'Salden von der Saldovortragskonten 8000 nicht buchen in der Buchungsdatei
                If buchung.AltKonto = Convert.ToString(faktoren.AltSkrSvSach) Or buchung.AltKonto = Convert.ToString(faktoren.AltSkrSvSach2) Or buchung.AltGegenkonto = Convert.ToString(faktoren.AltSkrSvSach) Or buchung.AltGegenkonto = Convert.ToString(faktoren.AltSkrSvSach2) Then
                    ' When the account or counter account is one of the old opening-balance
                    ' accounts, the amount moves to BetragSaldovortrag, debit and credit become 0
                    ' and BUCHUNGSSL becomes 7. All other rows get 4. The row is still added to
                    ' ListeBuchung.
                    buchung.BetragSaldovortrag = buchung.BETRAG
                    buchung.BetragSoll = 0
                    buchung.BetragHaben = 0
                    buchung.BUCHUNGSSL = 7

                ElseIf buchung.AltKonto = Convert.ToString(faktoren.AltSkrSvDeb) Or buchung.AltKonto = Convert.ToString(faktoren.AltSkrSvDeb2) Or buchung.AltGegenkonto = Convert.ToString(faktoren.AltSkrSvDeb) Or buchung.AltGegenkonto = Convert.ToString(faktoren.AltSkrSvDeb2) Then
                    buchung.BetragSaldovortrag = buchung.BETRAG
                    buchung.BetragSoll = 0
                    buchung.BetragHaben = 0
                    buchung.BUCHUNGSSL = 7

                ElseIf buchung.AltKonto = Convert.ToString(faktoren.AltSkrSvKred) Or buchung.AltKonto = Convert.ToString(faktoren.AltSkrSvKred2) Or buchung.AltGegenkonto = Convert.ToString(faktoren.AltSkrSvKred) Or buchung.AltGegenkonto = Convert.ToString(faktoren.AltSkrSvKred2) Then
                    buchung.BetragSaldovortrag = buchung.BETRAG
                    buchung.BetragSoll = 0
                    buchung.BetragHaben = 0
                    buchung.BUCHUNGSSL = 7

                Else
                    buchung.BUCHUNGSSL = 4
                End If

                'Wenn nur einzelne Konten oder Kontenbereiche übernommen werden sollen, geht es von hier nach unten
                'In der Regel kommt eine GGF oder andere Konten, welche selektiert werden sollen. 
                'Deshalb muss die Selektion vor allem anderen geschehen.
                If faktoren.SkipGrundBuchungen = 1 Then
                    ' Unlike in KontenblattKonvertieren, the skip list is applied after
                    ' redirection and widening, though still to the original account. A dropped
                    ' line creates no tax rows either.
                    buchung.AltKonto = skipKontenImport.SkipKontoCheck(buchung.AltKonto)

                    If buchung.AltKonto = "0" Then
                        Continue For
                    End If

                End If

                ' Same period test as in KontenblattKonvertieren. Continue For here also prevents
                ' the tax rows of a line outside the period.
                If Convert.ToInt32(buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(buchung.WjMonat) * 1 <= faktoren.PeriodeBis = CBool(1) Then
                    ListeBuchung.Add(buchung)
                Else
                    Continue For
                End If

                'Buchung Steuer2 eintragen
                If buchung.BU_FREIESFELD1 <> "" Then

                    ' From here on buchung refers to a new object, so the main row already in
                    ' ListeBuchung is not changed.
                    If buchung IsNot Nothing Then
                        buchung = Nothing
                    End If
                    buchung = New Buchung

                    If UnterkontenStamm IsNot Nothing Then
                        UnterkontenStamm = Nothing
                    End If
                    UnterkontenStamm = New Unterkonto


                    buchung.SATZART = "B"
                    buchung.MANDANT = faktoren.MandantNeu
                    buchung.Buchungssatznummer = splittedHeader(0)

                    'Altkonto 
                    buchung.AltKonto = splittedHeader(11) * 1
                    ' The second row books the field 11 account against the main row's field 7
                    ' account, and both are redirected, classified and widened anew.
                    buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)
                    If buchung.AltKonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And buchung.AltKonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                        SollHabenKennzeichen = "D"
                    ElseIf buchung.AltKonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And buchung.AltKonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                        SollHabenKennzeichen = "K"
                    Else
                        SollHabenKennzeichen = "S"
                    End If

                    If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                        buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorPersonenkonten)
                    ElseIf SollHabenKennzeichen = "S" Then
                        buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorSachkonten)
                    Else
                        buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorSachkonten)
                    End If

                    buchung.AltGegenkonto = splittedHeader(7) * 1
                    buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(buchung.AltGegenkonto, faktoren.KrWechselAktiv)

                    If buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                        SollHabenKennzeichen = "D"
                    ElseIf buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                        SollHabenKennzeichen = "K"
                    Else
                        SollHabenKennzeichen = "S"
                    End If

                    If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                        buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten)
                    ElseIf SollHabenKennzeichen = "S" Then
                        buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten)
                    Else
                        buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten)
                    End If

                    ' The amount is taken from field 12 with its sign unchanged.
                    buchung.BETRAG = CDbl(splittedHeader(12))

                    splittBelegdatum = Split(splittedHeader(3), ".")
                    buchung.WjMonat = splittedHeader(18)
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(CInt(buchung.WjMonat))
                    buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                    buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year
                    buchung.BELEGDATUM = splittBelegdatum(0) & "." & splittBelegdatum(1) & "." & "20" & splittBelegdatum(2)
                    buchung.BELEGNR = "Steuer_" & i & "_" & splittedHeader(4)
                    buchung.BUCHUNGSTEXT = Chr(34) & Replace(splittedHeader(5), Chr(34), "") & Chr(34)
                    ' Tax rows always get 4. They skip the opening-balance check, the skip list
                    ' and the sub-account split, and they are added without a second period test
                    ' because the main row already passed it.
                    buchung.BUCHUNGSSL = 4

                    ListeBuchung.Add(buchung)

                End If

                'Buchung Steuer3 eintragen

                If splittedHeader(13) <> "" Then

                    ' The third row books the field 13 account against the counter account from
                    ' field 9.
                    If buchung IsNot Nothing Then
                        buchung = Nothing
                    End If
                    buchung = New Buchung

                    If UnterkontenStamm IsNot Nothing Then
                        UnterkontenStamm = Nothing
                    End If
                    UnterkontenStamm = New Unterkonto

                    buchung.SATZART = "B"
                    buchung.MANDANT = faktoren.MandantNeu
                    buchung.Buchungssatznummer = splittedHeader(0)

                    buchung.AltKonto = splittedHeader(13) * 1
                    buchung.KONTO = krUmleitungImport.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv)
                    If buchung.AltKonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And buchung.AltKonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                        SollHabenKennzeichen = "D"
                    ElseIf buchung.AltKonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And buchung.AltKonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                        SollHabenKennzeichen = "K"
                    Else
                        SollHabenKennzeichen = "S"
                    End If

                    If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                        buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorPersonenkonten)
                    ElseIf SollHabenKennzeichen = "S" Then
                        buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorSachkonten)
                    Else
                        buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.KONTO, faktoren.MultiplikatorSachkonten)
                    End If

                    buchung.AltGegenkonto = splittedHeader(9) * 1
                    buchung.GEGENKONTO = krUmleitungImport.KonverterKonto(buchung.AltGegenkonto, faktoren.KrWechselAktiv)

                    If buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                        SollHabenKennzeichen = "D"
                    ElseIf buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And buchung.AltGegenkonto * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                        SollHabenKennzeichen = "K"
                    Else
                        SollHabenKennzeichen = "S"
                    End If

                    If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                        buchung.KontoNummernErweiternGgktoPersKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorPersonenkonten)
                    ElseIf SollHabenKennzeichen = "S" Then
                        buchung.KontoNummernErweiternGgKtoSachKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten)
                    Else
                        buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, buchung.GEGENKONTO, faktoren.MultiplikatorSachkonten)
                    End If

                    ' The sign is flipped, so 19.00 in field 14 becomes -19.00.
                    buchung.BETRAG = (CDbl(splittedHeader(14))) * -1

                    splittBelegdatum = Split(splittedHeader(3), ".")
                    buchung.WjMonat = splittedHeader(18)
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(CInt(buchung.WjMonat))
                    buchung.KaldenderJahrMonat = Date.Parse(buchung.BUCHUNGSDATUMTAG).Month
                    buchung.KaldenderJahrJahr = Date.Parse(buchung.BUCHUNGSDATUMTAG).Year
                    buchung.BELEGDATUM = splittBelegdatum(0) & "." & splittBelegdatum(1) & "." & "20" & splittBelegdatum(2)
                    buchung.BELEGNR = "Steuer_" & i & "_" & splittedHeader(4)
                    buchung.BUCHUNGSTEXT = Chr(34) & Replace(splittedHeader(5), Chr(34), "") & Chr(34)
                    buchung.BUCHUNGSSL = 4

                    ListeBuchung.Add(buchung)

                End If


            Catch ex As Exception

                ' Handled as in KontenblattKonvertieren. An exception after the main row was added
                ' leaves that row in the list without the tax rows that would have followed.
                If splittedHeader Is Nothing OrElse String.IsNullOrEmpty(splittedHeader(0)) = True Then
                    Continue For
                Else
                    If IsNumeric(splittedHeader(0)) = False Then
                        Continue For
                    End If
                End If

                Dim result = MessageBox.Show("Fehler bei Buchungssatznummer: " + splittedHeader(0) + vbCrLf + ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If (result = DialogResult.OK) Then
                    Continue For
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit For
                    End If
                End If

            End Try

        Next


    End Sub


    Private Sub AddisonDateiCreate(ListeJournalInformationen As List(Of Buchung))

        Dim UnterkontenStamm As New Unterkonto
        Dim buchung As New Buchung

        'Belege und Buchungszeilen zusammenfassen
        If buchung IsNot Nothing Then
            buchung = Nothing
        End If
        buchung = New Buchung

        Dim UnterkontenStammKopie As New Unterkonto
        Dim buchungHelp As String = ""

        Dim ListeBelege = (From position In ListeJournalInformationen
                           Group By BELEGNR = position.BELEGNR
                           Into Group)
        Dim BelegeGruppeMultiplePositions As Integer
        Dim Summe As Double
        For Each Position In ListeBelege

            BelegeGruppeMultiplePositions = Position.Group.Count

            If BelegeGruppeMultiplePositions = 1 Then

                'Buchung akzeptieren
                For Each einzelBuchung As Buchung In Position.Group
                    ListeBuchung.Add(einzelBuchung)
                Next

            Else
                'Buchung zusammenfassen
                Summe = 0

                For Each positionSub As Buchung In Position.Group

                    Summe = Summe + positionSub.BETRAG

                Next

                buchung = New Buchung

                buchung = Buchungkopieren(Position.Group.First)
                buchung.BETRAG = Summe
                buchung.GEGENKONTO = 0


                ListeBuchung.Add(buchung)

                For Each Buchungszeile As Buchung In Position.Group
                    buchung = New Buchung

                    buchung = Buchungszeile

                    buchung.BETRAG = buchung.BETRAG * -1
                    buchungHelp = buchung.KONTO

                    buchung.KONTO = buchung.GEGENKONTO
                    buchung.GEGENKONTO = buchungHelp


                    'nur Kontoart vertauschen (1-3)
                    buchung.BUCHSTEUERSL = buchung.BUCHSTEUERSL
                    ListeBuchung.Add(buchung)

                Next

            End If

        Next


    End Sub


    Private Function Buchungkopieren(first As Buchung) As Buchung

        Return New Buchung With {.MANDANT = first.MANDANT,
                                 .SATZART = first.SATZART,
                                 .KONTO = first.KONTO,
                                 .GEGENKONTO = first.GEGENKONTO,
                                 .BELEGNR = first.BELEGNR,
                                 .BELEGNR2 = first.BELEGNR2,
                                 .BUCHSTEUERSL = first.BUCHSTEUERSL,
                                 .BELEGDATUM = first.BELEGDATUM,
                                 .BUCHUNGSDATUMTAG = first.BUCHUNGSDATUMTAG,
                                 .BUCHUNGSTEXT = first.BUCHUNGSTEXT,
                                 .LEISTUNGSDATUM = first.LEISTUNGSDATUM,
                                 .VORANMELDUNGSZEITRAUM = first.VORANMELDUNGSZEITRAUM,
                                 .BETRAG = first.BETRAG,
                                 .BUCH_USTID = first.BUCH_USTID
                                }

    End Function

    ''' <summary>
    ''' Turns each balance-list line into a Saldo with opening, movement and closing balances. It
    ''' files the Saldo under Sachkonten, debtors or creditors by its widened number and sorts the
    ''' three balance lists afterwards.
    ''' </summary>
    Private Sub SaldenKonvertieren(ListeOriginalSalden As List(Of String))


        Dim SaldoKonto As New Saldo

        Dim SollHabenKennzeichen As String = ""
        Dim KontoDiffStammBuch As String = ""
        Dim r As IO.StringReader
        Dim parser2 As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim splittedHeaderSaldo() As String

        For i As Integer = 1 To ListeOriginalSalden.Count - 1


            If SaldoKonto IsNot Nothing Then
                SaldoKonto = Nothing
            End If
            SaldoKonto = New Saldo

            Try

                r = New System.IO.StringReader(ListeOriginalSalden(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = True

                splittedHeaderSaldo = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            Catch ex As Exception
                r = New System.IO.StringReader(ListeOriginalSalden(i))
                parser2 = New Microsoft.VisualBasic.FileIO.TextFieldParser(r)

                parser2.Delimiters = New String() {vbTab}
                parser2.TextFieldType = FileIO.FieldType.Delimited
                parser2.HasFieldsEnclosedInQuotes = False

                splittedHeaderSaldo = parser2.ReadFields
                parser2.Dispose()
                parser2 = Nothing
                r.Dispose()
                r = Nothing

            End Try

            Try


                ' Balances are dated at faktoren.WjEnde.
                SaldoKonto = New Saldo
                SaldoKonto.SATZART = "B"
                SaldoKonto.BUCHUNGSDATUMTAG = faktoren.WjEnde
                SaldoKonto.MANDANT = faktoren.MandantNeu

                KontoDiffStammBuch = splittedHeaderSaldo(0)
                ' The redirected number is widened with the person or the Sachkonten multiplier,
                ' according to the D/K/S class of the original number, as in the other converters.
                SaldoKonto.KONTO = krUmleitungImport.KonverterKonto(KontoDiffStammBuch, faktoren.KrWechselAktiv)


                If KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonDebitoren And KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisDebitoren Then
                    SollHabenKennzeichen = "D"
                ElseIf KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten >= faktoren.NeuVonKreditoren And KontoDiffStammBuch * faktoren.MultiplikatorPersonenkonten <= faktoren.NeuBisKreditoren Then
                    SollHabenKennzeichen = "K"
                Else
                    SollHabenKennzeichen = "S"
                End If

                If SollHabenKennzeichen = "D" Or SollHabenKennzeichen = "K" Then
                    SaldoKonto.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, SaldoKonto.KONTO, faktoren.MultiplikatorPersonenkonten)
                    SaldoKonto.KONTO = SaldoKonto.KONTO
                ElseIf SollHabenKennzeichen = "S" Then
                    SaldoKonto.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, SaldoKonto.KONTO, faktoren.MultiplikatorSachkonten)
                    SaldoKonto.KONTO = SaldoKonto.KONTO
                End If


                SaldoKonto.BEZEICHNUNG = splittedHeaderSaldo(1)
                SaldoKonto.BuKr = "0"
                ' Each debit and credit pair becomes a signed value rounded to cents: fields 3 and
                ' 4 give the opening balance, 5 and 6 the movement, 9 and 10 the closing balance.
                ' For 1500 and 200 the closing balance is 1300. An empty or non-numeric amount
                ' makes CDbl throw and sends the line to the Catch.
                SaldoKonto.EbSoll = CDbl(splittedHeaderSaldo(3))
                SaldoKonto.EbHaben = CDbl(splittedHeaderSaldo(4))
                SaldoKonto.EbSaldo = Math.Round(SaldoKonto.EbSoll - SaldoKonto.EbHaben, 2)

                SaldoKonto.JvkzSoll = CDbl(splittedHeaderSaldo(5))
                SaldoKonto.JvkZHaben = CDbl(splittedHeaderSaldo(6))
                SaldoKonto.JahrBewegung = Math.Round(SaldoKonto.JvkzSoll - SaldoKonto.JvkZHaben, 2)

                SaldoKonto.SaldoJahrSoll = CDbl(splittedHeaderSaldo(9))
                SaldoKonto.SaldoJahrHaben = CDbl(splittedHeaderSaldo(10))
                SaldoKonto.Saldo = Math.Round(SaldoKonto.SaldoJahrSoll - SaldoKonto.SaldoJahrHaben, 2)

                ' Only Sachkonten go through the skip list, checked on the original number;
                ' debtors and creditors are always kept.
                If SaldoKonto.KONTO <= faktoren.NeuBisSachkonten Then
                    If faktoren.SkipGrundSusaSachkonten = 1 Then

                        KontoDiffStammBuch = skipKontenImport.SkipKontoCheck(KontoDiffStammBuch)

                        If KontoDiffStammBuch = "0" Then
                            Continue For
                        End If

                    End If

                    ListeSaldenSachkonten.Add(SaldoKonto)
                ElseIf SaldoKonto.KONTO < faktoren.NeuVonKreditoren And SaldoKonto.KONTO > faktoren.NeuBisSachkonten Then

                    ListeSaldenDebitoren.Add(SaldoKonto)
                ElseIf SaldoKonto.KONTO > faktoren.NeuBisDebitoren Then

                    ' A number above NeuBisSachkonten that is neither below NeuVonKreditoren nor
                    ' above NeuBisDebitoren fits no branch and is not added.
                    ListeSaldenKreditoren.Add(SaldoKonto)
                End If


            Catch ex As Exception

                ' Handled as in KontenEinlesen: Cancel leaves at once and skips the sorting below.
                If splittedHeaderSaldo Is Nothing Then Continue For
                Dim result = MessageBox.Show("Fehler bei Konto: " + splittedHeaderSaldo(0) + vbCrLf + ex.Message, "Hinweis Saldenliste", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)

                If (result = DialogResult.OK) Then
                Else
                    If (result = DialogResult.Cancel) Then
                        Exit Sub
                    End If
                End If

            End Try
        Next


        ' Sorting converts KONTO to Int64 without a handler, so a non-numeric number leaves the
        ' method and reaches the Catch in OrdnerAuslesen.
        ListeSaldenSachkonten = (From SaldoSachkonten As Saldo In ListeSaldenSachkonten
                                     Order By Convert.ToInt64(SaldoSachkonten.KONTO)).ToList
        ListeSaldenDebitoren = (From SaldoDebitoren As Saldo In ListeSaldenDebitoren
                                      Order By Convert.ToInt64(SaldoDebitoren.KONTO)).ToList

        ListeSaldenKreditoren = (From SaldoKreditoren As Saldo In ListeSaldenKreditoren
                                       Order By Convert.ToInt64(SaldoKreditoren.KONTO)).ToList

    End Sub


    Private Sub BeleglinkFileSystemErmitteln(BELEGLINK, Suchstring)

        Dim BeleglinkDateiname As String

        If IO.Directory.Exists(IO.Path.Combine(faktoren.PathAddisonDaten, faktoren.MandantNeu, "Belege")) = False Then
            IO.Directory.CreateDirectory(IO.Path.Combine(faktoren.PathAddisonDaten, faktoren.MandantNeu, "Belege"))
        End If

        If IO.Directory.Exists(PathBelegeOriginal) = True Then

            Dim ListeFiles As List(Of String)

            ListeFiles = FileIO.FileSystem.GetFiles(PathBelegeOriginal, FileIO.SearchOption.SearchTopLevelOnly, CStr(BELEGLINK)).ToList

            For Each BelegDatei In ListeFiles

                PathBelegeOriginal = IO.Path.GetDirectoryName(BelegDatei)
                BeleglinkDateiname = IO.Path.GetFileName(BelegDatei)

                If ListeFiles.Count > 0 Then

                    Try
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(IO.Path.Combine(PathBelegeOriginal, BeleglinkDateiname), IO.Path.Combine(faktoren.PathAddisonDaten, faktoren.MandantNeu, "Belege", BeleglinkDateiname))
                    Catch ex As Exception
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(IO.Path.Combine(PathBelegeOriginal, BeleglinkDateiname), IO.Path.Combine(faktoren.PathAddisonDaten, faktoren.MandantNeu, "Belege", BeleglinkDateiname))
                    End Try

                    Continue For
                Else
                    Continue For
                End If

            Next
        End If


    End Sub

    Private Sub BeleglinkSbaErmitteln(BELEGLINK, Suchstring)
        Dim newBuchung As New Buchung

        Dim newJahr As String = Replace(faktoren.WjBeginn, ".", "")

        Dim PathBelege As String = faktoren.PathExportKonvertierung
        Dim PathSba As String = IO.Path.Combine(PathBelege, faktoren.MandantNeu, "Fibu", newJahr)

        If IO.Directory.Exists(PathSba) = False Then
            IO.Directory.CreateDirectory(PathSba)
        End If

        If IO.Directory.Exists(PathBelegeOriginal) = True Then

            Dim ListeFiles As List(Of String)

            ListeFiles = FileIO.FileSystem.GetFiles(PathBelegeOriginal, FileIO.SearchOption.SearchTopLevelOnly, newBuchung.BELEGLINK & "*.*").ToList

            If ListeFiles.Count > 0 Then

                For Each BelegDatei In ListeFiles

                    PathBelegeOriginal = IO.Path.GetDirectoryName(BelegDatei)
                    Dim BeleglinkDateiname = IO.Path.GetFileName(BelegDatei)


                Next
            End If
        End If


    End Sub

    Private Sub BeleglinkDocuwareErmitteln()

    End Sub

    ''' <summary>
    ''' Splits each line after the first at tabs into a Wirtschaftsgut. It keeps number, name and
    ''' short name as one delimited line for InventarStamm.csv; the remaining fields are read but
    ''' not written here.
    ''' </summary>
    Private Sub AnlagKonverter(ListeAnlagImport As List(Of String))

        Dim wirtschaftsgut As New Wirtschaftsgut

        Dim lineIn() As String

        For i As Long = 1 To ListeAnlagImport.Count - 1

            If wirtschaftsgut IsNot Nothing Then
                wirtschaftsgut = Nothing
            End If
            wirtschaftsgut = New Wirtschaftsgut

            ' Plain Split ignores quotes, unlike the parsers in the other converters. A line with
            ' fewer than 11 fields throws here, and there is no local handler.
            lineIn = Split(ListeAnlagImport(i), vbTab)
            wirtschaftsgut.AnlagenNummer = lineIn(0)
            wirtschaftsgut.Bezeichnung = lineIn(1)
            wirtschaftsgut.KurzBezeichnung = lineIn(1)
            wirtschaftsgut.AnschaffungsDatum = lineIn(2)
            wirtschaftsgut.NutzungsdauerMonate = lineIn(3)
            wirtschaftsgut.AKHK = lineIn(4)
            wirtschaftsgut.AkhkZugaenge = lineIn(5)
            wirtschaftsgut.MyAkhkAbgang = lineIn(6)
            wirtschaftsgut.MyAfaLfdJahr = lineIn(7)
            wirtschaftsgut.BwBeginnWJ = lineIn(8)
            wirtschaftsgut.MyAfaKummuliert = lineIn(9)
            wirtschaftsgut.BwEndeWJ = lineIn(10)

            ListeAnlagBuchhaltung.Add(wirtschaftsgut.AnlagenNummer & faktoren.Dlm &
                                          wirtschaftsgut.Bezeichnung & faktoren.Dlm &
                                          wirtschaftsgut.KurzBezeichnung)

        Next


    End Sub


    ''' <summary>
    ''' Writes the results: the fixed-asset CSV files when ChkAnlag is on, the document copy in mode
    ''' 0, then all lists through Ausgabe.DateienErstellen. It uses the state left by OrdnerAuslesen
    ''' and so must run after it.
    ''' </summary>
    Public Sub DateienErstellen()

        If faktoren.ChkAnlag = True Then

            ' The target folder is PathExportKonvertierung\MandantNeu\ANL\ followed by WjBeginn
            ' without dots; for example, 01.01.2024 gives 01012024. The folder is created when it
            ' is missing.
            Dim exportpfadAnlagNeu As String = IO.Path.Combine(faktoren.PathExportKonvertierung, faktoren.MandantNeu, "ANL",
                                                                   Replace(faktoren.WjBeginn, ".", ""))

            Dim filename As String = "mandantendaten.csv"

            If IO.Directory.Exists(exportpfadAnlagNeu) = False Then
                IO.Directory.CreateDirectory(exportpfadAnlagNeu)
            End If

            'Exportdatei schreiben Anlagenstammdaten
            IO.File.WriteAllLines(IO.Path.Combine(exportpfadAnlagNeu, filename), ListeMandantenPfadAnlagen.ToArray, System.Text.Encoding.Default)

            ' Each of the next four files gets a single fixed line. OpenTextFileWriter with append
            ' set to False overwrites any existing file, just as WriteAllLines does.
            filename = "AhkAbzugsart.csv"

            Using EmpfangSw As IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(IO.Path.Combine(exportpfadAnlagNeu, filename), False, System.Text.Encoding.Default)
                EmpfangSw.WriteLine("32501;Bew.Res.§7a;")
            End Using

            filename = "bereichsuebersicht.csv"
            Using EmpfangSw As IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(IO.Path.Combine(exportpfadAnlagNeu, filename), False, System.Text.Encoding.Default)
                EmpfangSw.WriteLine("0;0;Für alle Rechnungslegungszwecke gültig")
            End Using

            filename = "InventarBewegung.csv"
            Using EmpfangSw As IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(IO.Path.Combine(exportpfadAnlagNeu, filename), False, System.Text.Encoding.Default)
                EmpfangSw.WriteLine(";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;")
            End Using

            filename = "Inventarentwicklung.csv"
            Using EmpfangSw As IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(IO.Path.Combine(exportpfadAnlagNeu, filename), False, System.Text.Encoding.Default)
                EmpfangSw.WriteLine(";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;")
            End Using

            filename = "InventarStamm.csv"
            ' Inventory master data comes from ListeAnlagBuchhaltung, which AnlagKonverter fills.
            IO.File.WriteAllLines(IO.Path.Combine(exportpfadAnlagNeu, filename), ListeAnlagBuchhaltung.ToArray, System.Text.Encoding.Default)

        End If

        Select Case faktoren.Aufbereitung

            ' Documents are copied only in mode 0, through the class-level buchung field, using
            ' the paths collected next to the journal. PathBelegeOriginal is Nothing if no journal
            ' was read; Directory.Exists then returns False, and nothing is copied.
            Case 0

                'Belege kopieren und umbenennen
                If IO.Directory.Exists(PathBelegeOriginal) = True Then
                    buchung.BelegeKopieren(faktoren, ListeOriginalBelege)
                End If
            Case 1

            Case Else

        End Select

        ' A new output writer receives the settings and every list, with ListeBuchung in the order
        ' its rows were added.
        With New TelroVo.Toolbox.Common.Ausgabe.Ausgabe

            .DateienErstellen(faktoren, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten)

        End With


    End Sub


End Class
