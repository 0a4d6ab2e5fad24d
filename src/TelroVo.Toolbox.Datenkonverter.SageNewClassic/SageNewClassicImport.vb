' Reads the exports of the old bookkeeping into account masters, bank details, postings, period
' balances and open items, converting every old account number on the way. OrdnerAuslesen picks
' files by name and passes each file's lines to one reader. Each reader parses a line with
' TextFieldParser, prefixes and cuts the old number, runs it through
' krUmleitungImport.KonverterKonto and a widening method, and appends the result. Bank lines go
' into the private DtlAdressenBank first, and the customer and supplier readers copy matching
' details from it through KonverterBanken. Every setting comes from the one Faktoren object held
' in faktoren.
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Common.Ausgabe
Imports System.Globalization
''' <summary>
''' Reads the CSV exports of the old system from faktoren.Path_Import into the public lists
''' below, which DateienErstellen hands to Ausgabe. The call order is FaktorenImportieren, then
''' OrdnerAuslesen, then DateienErstellen. Every list is filled by appending, and OrdnerAuslesen
''' is the only place that empties them.
''' </summary>
Public Class SageNewClassicImport

    ''' <summary>
    ''' Shared by every reader. Each cut old number, whether it comes from a master, a bank line, a
    ''' posting, a balance or an open item, goes through KonverterKonto on this one instance,
    ''' together with faktoren.KrWechselAktiv. The object is created with the class and never
    ''' replaced here, so all files of one run are converted by the same instance.
    ''' </summary>
    Public krUmleitungImport As New KrUmleitungImport
    ''' <summary>
    ''' Used only by BuchungenEinlesen, and only while faktoren.SkipKonten_Buchungen is set.
    ''' SkipKontoCheck gets the cut old account of a posting line, and an answer of "0" drops that
    ''' line before conversion. Masters, balances and open items of the same account are not
    ''' filtered by it.
    ''' </summary>
    Public skipKontenImport As New SkipKontenImport

    ''' <summary>
    ''' Holds the import path, the Chk flags, lengths, multipliers, target accounts and the period
    ''' range that every method below reads. It starts as a new Faktoren and is replaced by
    ''' FaktorenImportieren, so a method run before that call reads the values of that new object.
    ''' </summary>
    Private faktoren As New Faktoren

    ''' <summary>
    ''' Bank lookup built by BankenEinlesen. Column 0 holds the converted account number, columns 1
    ''' to 5 the first bank slot and columns 6 to 10 the second. KonverterBanken reads the columns
    ''' by position, so the order of the Columns.Add calls and the order of the Rows.Add values must
    ''' stay in step.
    ''' </summary>
    Private DtlAdressenBank As New DataTable

    ''' <summary>
    ''' Customer masters of kunden.csv. After each read the list is sorted by numeric KONTO, and the
    ''' field then points at the new list that ToList builds. A reference to the old list taken
    ''' before OrdnerAuslesen therefore does not see the sorted result.
    ''' </summary>
    Public ListeStammDebitoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Supplier masters of lieferanten.csv, filled and re-sorted the same way as the customer list.
    ''' </summary>
    Public ListeStammKreditoren As New List(Of Personenkonto)
    ''' <summary>
    ''' Ledger masters from all ten vXX_sachkonten.csv files. Every file appends, and the whole list
    ''' is re-sorted after each file when that sort succeeds, so the final order follows KONTO and
    ''' not the file order.
    ''' </summary>
    Public ListeStammSachkonten As New List(Of Sachkonto)
    ''' <summary>
    ''' Sub-account records split off ledger numbers that contain a dot. One record is added per
    ''' such line, in reading order, and this list is never sorted here.
    ''' </summary>
    Public ListeStammUnterkonten As New List(Of Unterkonto)

    ''' <summary>
    ''' Posting lines from all vXX_buchungsjournal.csv files, in the order of files and lines. Lines
    ''' outside PeriodeVon to PeriodeBis never get in. Unlike the master and balance lists, this
    ''' list is not sorted.
    ''' </summary>
    Public ListeBuchung As New List(Of Buchung)


    ''' <summary>
    ''' Period balance rows per customer. Each of these three balance lists is re-sorted by numeric
    ''' KONTO after every file that adds to it.
    ''' </summary>
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)

    ''' <summary>
    ''' Customer open items. Each item added here is the same object that is also added to
    ''' ListeOffenePosten, and that combined list is the one DateienErstellen hands to the export.
    ''' </summary>
    Public ListeAddOpDebitoren As New List(Of OffenerPosten)
    Public ListeAddOpKreditoren As New List(Of OffenerPosten)

    Public ListeAddOpSachkonten As New List(Of OffenerPosten)
    ''' <summary>
    ''' Open items of both sides in reading order, so customer and supplier items follow the order
    ''' of their files. It is the only open-item list passed to DoExport.
    ''' </summary>
    Private ListeOffenePosten As New List(Of OffenerPosten)

    ''' <summary>
    ''' Only the first entry of the list is used and later entries are ignored. An empty list makes
    ''' ListeFaktoren(0) throw before anything is assigned, and faktoren then keeps its previous
    ''' value.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))

        faktoren = ListeFaktoren(0)

    End Sub

    ''' <summary>
    ''' Reads all known export files below faktoren.Path_Import, including subfolders. It runs
    ''' synchronously on the UI thread. Each Try covers one file, so a failing file is reported
    ''' and the next one is still read.
    ''' </summary>
    Public Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)

        ' Reused for every found file. Only two members are read: Name, for matching, and
        ' ToString, which gives the path as GetFiles returned it.
        Dim di As IO.FileInfo
        ' Raw lines of the file being read. Each variable is overwritten by the next file of its
        ' kind and passed whole to a reader, which skips index 0 as the header line.
        Dim ListeOriginalSachkonten As New List(Of String)
        Dim ListeOriginalDebitoren As New List(Of String)
        Dim ListeOriginalKreditoren As New List(Of String)
        Dim ListeOriginalAdressenBank As New List(Of String)
        Dim ListeOriginalBuchung As New List(Of String)

        Dim ListeOriginalSaldenlisteDebitoren As New List(Of String)
        Dim ListeOriginalSaldenlisteKreditoren As New List(Of String)
        Dim ListeOriginalSaldenlisteSachkonten As New List(Of String)

        Dim ListeOriginalOpDebitoren As New List(Of String)
        Dim ListeOriginalOpKreditoren As New List(Of String)

        ' All outputs are emptied first because the readers only append. Without this, a second
        ' call of OrdnerAuslesen would hold every master, posting, balance and open item twice,
        ' and DateienErstellen would export the duplicates.
        DtlAdressenBank.Rows.Clear()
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


        ' Bank files get a pass of their own before all other files, and they are read whatever
        ' the Chk flags say. DtlAdressenBank is therefore complete when the customer and supplier
        ' readers call KonverterBanken, whatever order GetFiles returns. The search covers all
        ' subfolders. BankenEinlesen clears the table on each call, so when several
        ' bankverbindungen.csv files are found, only the last one read stays.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles _
                        (faktoren.Path_Import,
                         FileIO.SearchOption.SearchAllSubDirectories,
                         "bankverbindungen.csv".ToLower)

            di = New IO.FileInfo(foundFile)

            statusBar.SetTsLabel1("Banken")
            ' DoEvents lets the form handle pending messages, so the new status text is painted
            ' during this synchronous work. It also lets other queued UI events run between files.
            Application.DoEvents()

            Dim Dateipfad As String = di.ToString

            ' Open stream.
            Try
                ' ReadAllLines loads the whole file at once with Encoding.Default. The Catch takes
                ' any exception, not only a locked file. An error thrown out of the reader, such
                ' as a failed fallback parse or a failed numeric sort, also ends here with the
                ' same text. The rest of that file is then not processed, while rows already
                ' appended stay in their lists.
                ListeOriginalAdressenBank = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                BankenEinlesen(ListeOriginalAdressenBank)
            Catch ex As Exception
                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Banken", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Next

        ' Second pass over every CSV below the import path. A file is recognised by its
        ' lower-cased name alone, so the folder does not matter and unknown names fall through
        ' every branch unread. Bank files match none of the branches, so they are not read a
        ' second time.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles _
                        (faktoren.Path_Import,
                         FileIO.SearchOption.SearchAllSubDirectories,
                         "*.csv")

            di = New IO.FileInfo(foundFile)

            ' Ledger masters come as v00 to v09. Each file is read only when Chk_Sachkonten is
            ' set, and all ten feed SachkontenEinlesen and so the same two lists.
            If di.Name.ToLower.Equals("v00_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v01_sachkonten.csv") Then
                ' This branch and those for v02 to v09 repeat the v00 branch with the same flag
                ' and the same reader. A change to one branch has to be copied to all ten, and the
                ' same holds for the journal group and the three period-sum groups further down.
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v02_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v03_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v04_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v05_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v06_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v07_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v08_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v09_sachkonten.csv") Then
                If faktoren.Chk_Sachkonten = True Then
                    statusBar.SetTsLabel1("Sachkonten")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        SachkontenEinlesen(ListeOriginalSachkonten)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("kunden.csv") Then
                ' Customer masters are read only when Chk_Debitoren is set. Their bank details are
                ' taken from DtlAdressenBank while they are read, and the bank pass has already
                ' filled that table.
                If faktoren.Chk_Debitoren = True Then
                    statusBar.SetTsLabel1("Debitoren")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString
                    ' Open stream.
                    Try
                        ListeOriginalDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        DebitorenEinlesen(ListeOriginalDebitoren)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                End If
            ElseIf di.Name.ToLower.Equals("lieferanten.csv") Then
                ' Supplier masters are gated by Chk_Kreditoren and read by KreditorenEinlesen,
                ' which uses the supplier column layout.
                If faktoren.Chk_Kreditoren = True Then
                    statusBar.SetTsLabel1("Kreditoren")
                    Application.DoEvents()
                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        KreditorenEinlesen(ListeOriginalKreditoren)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("opdebitoren.csv") Then
                ' Both open-item files share Chk_OpListen. Customer items go to
                ' ListeAddOpDebitoren and to ListeOffenePosten.
                If faktoren.Chk_OpListen = True Then
                    statusBar.SetTsLabel1("OP Debitoren")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalOpDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        OffenePostenDebitorenEinlesen(ListeOriginalOpDebitoren)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Op Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("opkreditoren.csv") Then
                ' Supplier items go to ListeAddOpKreditoren and to ListeOffenePosten. Their place
                ' in ListeOffenePosten, before or after the customer items, follows the order in
                ' which GetFiles returns the two files.
                If faktoren.Chk_OpListen = True Then
                    statusBar.SetTsLabel1("OP Kreditoren")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalOpKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()
                        OffenePostenKreditorenEinlesen(ListeOriginalOpKreditoren)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Op Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v00_buchungsjournal.csv") Then
                ' Journal files v00 to v09 are gated by Chk_Buchungen and all append to
                ' ListeBuchung, so their lines keep the order in which the files are found. The
                ' period filter inside BuchungenEinlesen applies to every file alike.
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)

                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v01_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v02_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v03_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v04_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v05_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v06_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v07_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v08_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v09_buchungsjournal.csv") Then
                If faktoren.Chk_Buchungen = True Then
                    statusBar.SetTsLabel1("Buchungen")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalBuchung = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        BuchungenEinlesen(ListeOriginalBuchung)


                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v00_periodenumsaetzesachkonten.csv") Then
                ' Period sums of ledger accounts, gated by Chk_Saldenlisten like the customer and
                ' supplier period sums below. All ten files feed ListeSaldenSachkonten.
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v01_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v02_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v03_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v04_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v05_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v06_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v07_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v08_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v09_periodenumsaetzesachkonten.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteSachkonten = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteSachkontenEinlesen(ListeOriginalSaldenlisteSachkonten)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v00_periodenumsaetzedebitoren.csv") Then
                ' Customer period sums v00 to v09 go to SaldenlisteDebitorenEinlesen. An account
                ' found in several files gets one row per file, because rows are appended and
                ' never merged.
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v01_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v02_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v03_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v04_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v05_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v06_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v07_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v08_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v09_periodenumsaetzedebitoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteDebitoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteDebitorenEinlesen(ListeOriginalSaldenlisteDebitoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

            ElseIf di.Name.ToLower.Equals("v00_periodenumsaetzekreditoren.csv") Then
                ' Supplier period sums v00 to v09 are read by SaldenlisteKreditorenEinlesen under
                ' the same flag, and they are likewise appended file by file.
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v01_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v02_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v03_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v04_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v05_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v06_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v07_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v08_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            ElseIf di.Name.ToLower.Equals("v09_periodenumsaetzekreditoren.csv") Then
                If faktoren.Chk_Saldenlisten = True Then
                    statusBar.SetTsLabel1("Salden")
                    Application.DoEvents()

                    Dim Dateipfad As String = di.ToString

                    ' Open stream.
                    Try
                        ListeOriginalSaldenlisteKreditoren = IO.File.ReadAllLines(Dateipfad, System.Text.Encoding.Default).ToList()

                        SaldenlisteKreditorenEinlesen(ListeOriginalSaldenlisteKreditoren)
                    Catch ex As Exception
                        MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Salden Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If


            End If

        Next

    End Sub

    ''' <summary>
    ''' Turns each line of bankverbindungen.csv into one row of DtlAdressenBank. In the file, column
    ''' 0 gives the side, column 1 the old number and column 2 the slot, and fixed columns further
    ''' on hold the bank fields.
    ''' </summary>
    Private Sub BankenEinlesen(ByVal ListeOriginalAdressenBank As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        ' Buchung only carries the converted number into KontoNummernErweitern. It is never stored
        ' in any list.
        Dim Buchung As New Buchung
        Dim StammDebitoren As New Personenkonto


        ' Rows are cleared on each call, but columns are created only on the first call. The
        ' Contains check on KONTO keeps a second call from adding the columns again, which would
        ' throw for duplicate column names.
        DtlAdressenBank.Rows.Clear()

        If DtlAdressenBank.Columns.Contains("KONTO") Then
        Else
            With DtlAdressenBank
                .Columns.Add("KONTO", Type.GetType("System.String"))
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
        ' The loop starts at 1 to skip the header line. Every bank line becomes its own row, so an
        ' account with a slot-1 line and a slot-2 line gets two rows, and KonverterBanken stops at
        ' the first of them.
        For I = 1 To ListeOriginalAdressenBank.Count - 1

            Dim KontenTyp As String = ""
            Dim Satzart As String = ""
            Dim kontenNummer As String = ""

            If StammDebitoren Is Nothing Then
            Else
                StammDebitoren = Nothing
            End If
            ' A fresh Personenkonto per line keeps the previous line's number and bank fields out
            ' of this row.
            StammDebitoren = New Personenkonto


            ' The line is first parsed with quoted fields. If TextFieldParser rejects it, it is
            ' parsed again with quotes treated as plain text, which is why the fields below still
            ' have Chr(34) removed. An exception from that second parse is not caught in this
            ' method, and it ends the whole file in OrdnerAuslesen.
            Try
                SR = New IO.StringReader(ListeOriginalAdressenBank.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                ' ReadFields returns the fields of the first record in the string. For a blank
                ' line it returns Nothing, and the first index below then throws into the line's
                ' error dialog.
                CurrentRow = MyReader.ReadFields
                ' Parser and reader are disposed right after the one line they wrap, and a new
                ' pair is built for the next line.
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalAdressenBank.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try
                ' Column 0 decides the side: D takes prefix 1 like the customers, K takes prefix 7
                ' like the suppliers. For any other value no number is set, yet a row is still
                ' added further down.
                Satzart = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)

                Select Case Satzart
                    Case "D"
                        kontenNummer = Replace(CurrentRow(1), Chr(34), "",,, vbBinaryCompare)
                        kontenNummer = "1" & kontenNummer
                        ' Personal account numbers get a one-digit type prefix ("1" for
                        ' customers, "7" for suppliers) and are then cut to a fixed length. A
                        ' setting above 5 applies when the prefixed number is at least as long
                        ' as the setting: with setting 7, "1" & "1234567" gives "1123456". With a
                        ' setting of 5 or less, the result is always the first 6 characters:
                        ' "1" & "12345" gives "112345". A prefixed number shorter than 6
                        ' characters makes Substring throw, and the row goes to the error
                        ' dialog. Every method that reads personal accounts repeats this rule.
                        ' The copies must stay alike, or bank details, masters, postings and
                        ' balances stop landing on the same account.
                        If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And kontenNummer.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                            kontenNummer = kontenNummer.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            kontenNummer = kontenNummer.Substring(0, 6)
                        End If

                        ' The converted and widened number is what KonverterBanken compares
                        ' against later. Bank lines and customer/supplier masters must therefore
                        ' go through the same KonverterKonto and KontoNummernErweitern calls.
                        Buchung.KONTO = krUmleitungImport.KonverterKonto(kontenNummer, faktoren.KrWechselAktiv)

                        StammDebitoren.KontoNummernErweitern(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Personenkonten)


                    Case "K"
                        kontenNummer = Replace(CurrentRow(1), Chr(34), "",,, vbBinaryCompare)
                        kontenNummer = "7" & kontenNummer
                        If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And kontenNummer.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                            kontenNummer = kontenNummer.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            kontenNummer = kontenNummer.Substring(0, 6)
                        End If

                        Buchung.KONTO = krUmleitungImport.KonverterKonto(kontenNummer, faktoren.KrWechselAktiv)

                        StammDebitoren.KontoNummernErweitern(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Personenkonten)
                End Select

                ' Column 2 is the slot number. Quotes are removed and the text is multiplied by 1,
                ' so "01" becomes 1 and counts as slot 1, while a non-numeric value throws into
                ' the dialog.
                KontenTyp = Replace(CurrentRow(2), Chr(34), "",,, vbBinaryCompare) * 1

                Select Case KontenTyp

                    Case 1

                        ' Field positions in a bank line: 3 IBAN, 4 SWIFT, 5 bank name, 19 BLZ, 20
                        ' account number. Each value is first taken as parsed, and its quote
                        ' characters are stripped only when it is not empty.
                        StammDebitoren.BANKNAME1 = CurrentRow(5)
                        If StammDebitoren.BANKNAME1 <> "" Then
                            StammDebitoren.BANKNAME1 = Replace(CurrentRow(5), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.BANKKONTO1 = CurrentRow(20)
                        If StammDebitoren.BANKKONTO1 <> "" Then
                            StammDebitoren.BANKKONTO1 = Replace(CurrentRow(20), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.BLZ1 = CurrentRow(19)
                        If StammDebitoren.BLZ1 <> "" Then
                            StammDebitoren.BLZ1 = Replace(CurrentRow(19), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.IBAN1 = CurrentRow(3)
                        If StammDebitoren.IBAN1 <> "" Then
                            StammDebitoren.IBAN1 = Replace(CurrentRow(3), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.SWIFT1 = CurrentRow(4)
                        If StammDebitoren.SWIFT1 <> "" Then
                            StammDebitoren.SWIFT1 = Replace(CurrentRow(4), Chr(34), "",,, vbBinaryCompare)
                        End If
                        ' Slot 2 is set to single spaces instead of being left empty. These values
                        ' are not DBNull, so KonverterBanken copies the spaces onto the master's
                        ' second bank.
                        StammDebitoren.BANKNAME2 = " "
                        StammDebitoren.BANKKONTO2 = " "
                        StammDebitoren.BLZ2 = " "
                        StammDebitoren.IBAN2 = " "
                        StammDebitoren.SWIFT2 = " "

                    ' A slot-2 line fills only the second bank. The first bank keeps whatever a
                    ' new Personenkonto holds.
                    Case 2
                        StammDebitoren.BANKNAME2 = CurrentRow(5)
                        If StammDebitoren.BANKNAME2 <> "" Then
                            StammDebitoren.BANKNAME2 = Replace(CurrentRow(5), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.BANKKONTO2 = CurrentRow(20)
                        If StammDebitoren.BANKKONTO2 <> "" Then
                            StammDebitoren.BANKKONTO2 = Replace(CurrentRow(20), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.BLZ2 = CurrentRow(19)
                        If StammDebitoren.BLZ2 <> "" Then
                            StammDebitoren.BLZ2 = Replace(CurrentRow(19), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.IBAN2 = CurrentRow(3)
                        If StammDebitoren.IBAN2 <> "" Then
                            StammDebitoren.IBAN2 = Replace(CurrentRow(3), Chr(34), "",,, vbBinaryCompare)
                        End If
                        StammDebitoren.SWIFT2 = CurrentRow(4)
                        If StammDebitoren.SWIFT2 <> "" Then
                            StammDebitoren.SWIFT2 = Replace(CurrentRow(4), Chr(34), "",,, vbBinaryCompare)
                        End If

                    ' Any other slot number leaves all bank fields as they were created, and the
                    ' row below is still added.
                    Case Else

                End Select

                ' The value order must follow the column order created above, because
                ' KonverterBanken reads the row by index.
                DtlAdressenBank.Rows.Add(StammDebitoren.KONTO, StammDebitoren.BANKNAME1, StammDebitoren.BANKKONTO1, StammDebitoren.BLZ1, StammDebitoren.IBAN1, StammDebitoren.SWIFT1, StammDebitoren.BANKNAME2, StammDebitoren.BANKKONTO2, StammDebitoren.BLZ2, StammDebitoren.IBAN2, StammDebitoren.SWIFT2)

            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' The message shows the slot value, which is still empty if the error came before
                ' column 2 was read. OK goes on with the next line, and Cancel leaves the loop.
                ' Rows already added stay in the table.
                Dialogresult = MessageBox.Show("Fehler bei Banknummer: " & KontenTyp & vbNewLine & ex.Message, "Hinweis Bankenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit For
                End If
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Builds one customer master per line of kunden.csv. The number goes through the shared
    ''' prefix, cut, convert and widen steps, and bank details are taken from DtlAdressenBank before
    ''' the master is added.
    ''' </summary>
    Private Sub DebitorenEinlesen(ByVal ListeDebitoren As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        Dim StammDebitor As New Personenkonto

        For I = 1 To ListeDebitoren.Count - 1
            If StammDebitor Is Nothing Then
            Else
                StammDebitor = Nothing
            End If
            StammDebitor = New Personenkonto

            Try
                SR = New IO.StringReader(ListeDebitoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeDebitoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                ' Every master gets the new client number and the fiscal-year start as its date.
                ' None of these three values comes from the file.
                StammDebitor.SATZART = "K"
                StammDebitor.MANDANT = faktoren.Mandant_Nummer_Neu
                StammDebitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' A customer whose number fails the cut or the conversion is reported and left out
                ' of the list. Its postings, balances and open items are read by their own methods
                ' and are not affected.
                StammDebitor.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)
                StammDebitor.AltKonto = "1" & StammDebitor.AltKonto
                If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And StammDebitor.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                    StammDebitor.AltKonto = StammDebitor.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                Else
                    StammDebitor.AltKonto = StammDebitor.AltKonto.Substring(0, 6)
                End If

                StammDebitor.KONTO = krUmleitungImport.KonverterKonto(StammDebitor.AltKonto, faktoren.KrWechselAktiv) 'Kontonummer

                StammDebitor.KontoNummernErweitern(faktoren.KrWechselAktiv, StammDebitor.KONTO, faktoren.Multiplikator_Personenkonten)

                ' Fixed column positions of kunden.csv: 1 to 4 names and address, 10 short name,
                ' 11 currency, 12 SLKONTIERHILFE, 22 and 23 phone and fax, 35 post box, 55 USTID,
                ' 60 postcode, 63 and 64 web and mail. A line with fewer than 65 fields throws at
                ' the first missing index and is reported.
                StammDebitor.BEZEICHNUNG = CurrentRow(1) 'Bezeichnung 1
                StammDebitor.BEZEICHNUNG2 = CurrentRow(2) 'Bezeichnung 2

                StammDebitor.STRASSE = CurrentRow(3) 'Straße
                StammDebitor.ORT = CurrentRow(4) 'Ort

                ' Semicolons in the short name become dashes, so the value holds no semicolon, the
                ' delimiter these files use.
                StammDebitor.KURZBEZ = Replace(CurrentRow(10), ";", "-",,, vbBinaryCompare) 'kurzbezeichnung

                StammDebitor.WID_KONTO = CurrentRow(11) 'Währungsid
                StammDebitor.SLKONTIERHILFE = CurrentRow(12)

                StammDebitor.TELEFON1 = CurrentRow(22) 'Telefon1
                StammDebitor.TELEFAX = CurrentRow(23) 'Telefax

                StammDebitor.POSTFACH = CurrentRow(35) 'Postfach

                StammDebitor.USTID = CurrentRow(55) 'Ustid

                StammDebitor.PLZ = CurrentRow(60) 'Plz
                StammDebitor.WEBADRESSE = CurrentRow(63) 'webadresse
                StammDebitor.EMAIL = CurrentRow(64) 'email


                ' This is called with the converted and widened account number, which must match
                ' column 0 of DtlAdressenBank as written by BankenEinlesen.
                KonverterBanken(StammDebitor.KONTO, StammDebitor)

                ' Reached only when every step above succeeded. A line that threw is not added.
                ListeStammDebitoren.Add(StammDebitor)

            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' The IsNot Nothing guard keeps the message from throwing again when the parse
                ' gave no fields. OK skips this customer. Cancel leaves the method at once, which
                ' also skips the sort, so the list stays in reading order.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try


        Next

        ' Sorts the whole list, including customers from earlier files, by KONTO read as a 64-bit
        ' integer, so "990" comes before "1000" although text order would put it after. A KONTO
        ' that is not a whole number makes Convert.ToInt64 throw out of this method.
        ' OrdnerAuslesen then reports it, and the list keeps its reading order.
        ListeStammDebitoren = (From StammDebitoren In ListeStammDebitoren Order By Convert.ToInt64(StammDebitoren.KONTO) Ascending Select StammDebitoren).ToList

    End Sub

    ''' <summary>
    ''' Supplier counterpart of DebitorenEinlesen for lieferanten.csv. It uses prefix 7 instead of 1
    ''' and its own column positions, with the same sort and error handling.
    ''' </summary>
    Private Sub KreditorenEinlesen(ByVal ListeKreditoren As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        Dim StammKreditor As New Personenkonto

        For I = 1 To ListeKreditoren.Count - 1
            If StammKreditor Is Nothing Then
            Else
                StammKreditor = Nothing
            End If
            StammKreditor = New Personenkonto


            Try
                SR = New IO.StringReader(ListeKreditoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeKreditoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                StammKreditor.SATZART = "K"
                StammKreditor.MANDANT = faktoren.Mandant_Nummer_Neu
                StammKreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' With length setting 7, "7" & "8001234" gives "78001234", which is cut to
                ' "7800123". With a setting of 5 or less the first six characters are kept, so "7"
                ' & "80012" gives "780012".
                StammKreditor.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)
                StammKreditor.AltKonto = "7" & StammKreditor.AltKonto
                If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And StammKreditor.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                    StammKreditor.AltKonto = StammKreditor.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                Else
                    StammKreditor.AltKonto = StammKreditor.AltKonto.Substring(0, 6)
                End If
                StammKreditor.KONTO = krUmleitungImport.KonverterKonto(StammKreditor.AltKonto, faktoren.KrWechselAktiv)
                StammKreditor.KontoNummernErweitern(faktoren.KrWechselAktiv, StammKreditor.KONTO, faktoren.Multiplikator_Personenkonten)

                ' Column positions of lieferanten.csv differ from the customer file: 5 short name,
                ' 6 currency, 7 SLKONTIERHILFE, 17 phone, 26 fax, 31 post box, 43 USTID, 45
                ' postcode, 48 and 49 web and mail.
                StammKreditor.BEZEICHNUNG = CurrentRow(1) 'Bezeichnung
                StammKreditor.BEZEICHNUNG2 = CurrentRow(2) 'Bezeichnung2

                StammKreditor.STRASSE = CurrentRow(3) 'strasse
                StammKreditor.ORT = CurrentRow(4) 'ort

                StammKreditor.KURZBEZ = Replace(CurrentRow(5), ";", "-",,, vbBinaryCompare) 'Kurzbezeichnung

                StammKreditor.WID_KONTO = CurrentRow(6) 'Währungsid
                StammKreditor.SLKONTIERHILFE = CurrentRow(7)

                StammKreditor.TELEFON1 = CurrentRow(17) 'Telefon1
                StammKreditor.TELEFAX = CurrentRow(26) 'Telefax

                StammKreditor.POSTFACH = CurrentRow(31) 'Postfach

                StammKreditor.USTID = CurrentRow(43) 'Ustid

                StammKreditor.PLZ = CurrentRow(45) 'Plz
                StammKreditor.WEBADRESSE = CurrentRow(48) 'webadresse
                StammKreditor.EMAIL = CurrentRow(49) 'email

                ' The matching bank rows are the K lines of bankverbindungen.csv, which
                ' BankenEinlesen numbered with prefix 7 as here.
                KonverterBanken(StammKreditor.KONTO, StammKreditor)

                ListeStammKreditoren.Add(StammKreditor)

            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' As for customers: OK skips this supplier, and Cancel ends the method and leaves
                ' the list unsorted.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try
        Next

        ' Same numeric sort as for customers. A non-numeric KONTO throws out of the method and is
        ' reported by OrdnerAuslesen.
        ListeStammKreditoren = (From StammKreditoren In ListeStammKreditoren Order By Convert.ToInt64(StammKreditoren.KONTO) Ascending Select StammKreditoren).ToList

    End Sub

    ''' <summary>
    ''' Builds ledger masters from one vXX_sachkonten.csv. A converted number with one dot is split
    ''' into a main account, which is added as a master, and a sub-account record.
    ''' </summary>
    Private Sub SachkontenEinlesen(ByVal ListeSachkonten As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String
        Dim KontoTeile() As String

        ' Both records are renewed for every line. A sub-account built for the previous line
        ' therefore cannot be added again through the SATZARTUKTO check below.
        Dim StammSachkonten As New Sachkonto
        Dim StammUnterkonten As New Unterkonto

        For I = 1 To ListeSachkonten.Count - 1
            If StammSachkonten Is Nothing Then
            Else
                StammSachkonten = Nothing
            End If
            StammSachkonten = New Sachkonto
            If StammUnterkonten Is Nothing Then
            Else
                StammUnterkonten = Nothing
            End If
            StammUnterkonten = New Unterkonto

            Try
                SR = New IO.StringReader(ListeSachkonten.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeSachkonten.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                StammSachkonten.SATZART = "K"
                StammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu
                StammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn

                ' Column 0 is cut to Alt_Skr_Laenge_Sachkonten characters and multiplied by 1,
                ' which drops leading zeros. For example, "004800" with length 4 gives "0048" and
                ' then 48. A number shorter than that length, or one that is not numeric, throws
                ' and the line is reported.
                StammSachkonten.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)
                StammSachkonten.AltKonto = StammSachkonten.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten) * 1
                StammSachkonten.KONTO = krUmleitungImport.KonverterKonto(StammSachkonten.AltKonto, faktoren.KrWechselAktiv)

                ' Ledger masters are widened with Multiplikator_Sachkonten, not with the
                ' personal-account multiplier.
                StammSachkonten.KontoNummernErweitern(faktoren.KrWechselAktiv, StammSachkonten.KONTO, faktoren.Multiplikator_Sachkonten)

                ' The file's single text column fills both the name and the short name.
                StammSachkonten.BEZEICHNUNG = CurrentRow(1) 'langtext
                StammSachkonten.KURZBEZ = CurrentRow(1) 'kurzbezeichnung

                ' For a converted "4800.01", the master keeps "4800", and
                ' UnterkontoSachkontoErmitteln gets "01", the text and the main number. The
                ' master's names are then blanked, so the text sits on the sub-account only. A
                ' number with two dots splits into three parts and stays whole, and it later makes
                ' the numeric sort fail.
                KontoTeile = Split(StammSachkonten.KONTO, ".")

                If KontoTeile.Length = 2 Then
                    StammSachkonten.KONTO = KontoTeile(0)
                    StammUnterkonten.UnterkontoSachkontoErmitteln(faktoren.Mandant_Nummer_Neu, faktoren.Wj_Beginn, KontoTeile(1), StammSachkonten.BEZEICHNUNG, KontoTeile(0))

                    StammSachkonten.KURZBEZ = ""
                    StammSachkonten.BEZEICHNUNG = ""
                End If

                ' The master is added in every case. Several sub-accounts of one main number
                ' therefore give several master rows with the same KONTO.
                ListeStammSachkonten.Add(StammSachkonten)

                ' The sub-account is kept only when its SATZARTUKTO reads UK after the call above.
                If StammUnterkonten.SATZARTUKTO = "UK" Then
                    ListeStammUnterkonten.Add(StammUnterkonten)
                End If

            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' OK skips this account, and Cancel ends the method before the sort.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

            End Try


        Next

        Try
            ' Unlike in the other readers, a failing sort is caught here. The list keeps its
            ' reading order, and the message says not all sub-accounts were resolved, which covers
            ' a KONTO that still holds a dot.
            ListeStammSachkonten = (From StammSachkonto In ListeStammSachkonten Order By Convert.ToInt64(StammSachkonto.KONTO) Ascending Select StammSachkonto).ToList
        Catch ex As Exception
            MessageBox.Show("Es konnnten nicht alle Unterkonten aufgelöst werden.", "Hinweis Sachkonten Sortierung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub


    ''' <summary>
    ''' Turns each line of one vXX_buchungsjournal.csv into a Buchung with converted account,
    ''' counter account, posting key and a Soll or Haben amount. A line is dropped without a message
    ''' when column 22 is not 0, when the skip list returns "0", when the currency is DEM, or when
    ''' the fiscal month lies outside the period range.
    ''' </summary>
    Private Sub BuchungenEinlesen(ByVal ListeOriginalBuchung As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String
        Dim UkBuchung() As String

        Dim MyCulture As CultureInfo
        ' File amounts use a decimal point, and parsing with en-US reads "1234.56" as 1234.56 on
        ' any machine. Convert.ToString then writes the values back in the current culture.
        MyCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim Buchung As New Buchung
        Dim UnterKonto As New Unterkonto


        For I As Integer = 1 To ListeOriginalBuchung.Count - 1

            ' These are reset for each line. KontenNummer takes column 4, the code 1, 2 or 3 that
            ' decides how the account is prefixed. KontenSaldo takes column 8, the same code for
            ' the counter account, and AltKontenTyp holds the letter chosen from column 4.
            Dim KontenNummer As String = ""
            Dim KontenSaldo As String = ""
            Dim AltKontenTyp As String = ""
            If UnterKonto Is Nothing Then
            Else
                UnterKonto = Nothing
            End If
            ' New objects for each line keep values of the previous posting or sub-account out of
            ' this one, since both are only partly filled below.
            UnterKonto = New Unterkonto
            If Buchung Is Nothing Then
            Else
                Buchung = Nothing
            End If
            Buchung = New Buchung

            Try
                SR = New IO.StringReader(ListeOriginalBuchung.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalBuchung.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try

            Try

                Buchung.SATZART = "B"
                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu

                ' Column 20 is the fiscal month. faktoren.BuchungsMonat gives the posting date for
                ' it, and the calendar month and year are read back from that date with Date.Parse
                ' in the current culture.
                Buchung.WjMonat = Replace(CurrentRow(20), Chr(20), "",,, vbBinaryCompare)

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Buchung.WjMonat)

                Buchung.KaldenderJahrMonat = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Month
                Buchung.KaldenderJahrJahr = Date.Parse(Buchung.BUCHUNGSDATUMTAG).Year


                ' Only lines whose column 22 is 0 are taken. The comparison is numeric, so an
                ' empty or non-numeric value throws into the dialog, and any other number drops
                ' the line silently.
                If Replace(CurrentRow(22), Chr(34), "",,, vbBinaryCompare) = 0 Then

                    KontenNummer = Replace(CurrentRow(4), Chr(34), "",,, vbBinaryCompare)

                    Buchung.AltKonto = Replace(CurrentRow(5), Chr(34), "",,, vbBinaryCompare)
                    ' A DIV in the account column turns into 0. It then fails the > 0 test, gets
                    ' neither prefix nor cut, leaves AltKontenTyp empty, and is widened as a
                    ' ledger account further down.
                    Buchung.AltKonto = Replace(Buchung.AltKonto, "DIV", "0",,, vbBinaryCompare)

                    ' The > 0 test converts the text to a number, so a non-numeric account throws
                    ' into the dialog. Codes 1 and 2 take the personal prefix and cut, so postings
                    ' land on the customer or supplier masters: with code 2 and setting 7,
                    ' "8001234" gives "7800123". Code 3 is cut to the ledger length and loses
                    ' leading zeros as in SachkontenEinlesen, so "004800" with length 4 gives 48.
                    If Buchung.AltKonto > 0 Then
                        If KontenNummer = 1 Then
                            Buchung.AltKonto = 1 & Buchung.AltKonto
                            AltKontenTyp = "D"
                        ElseIf KontenNummer = 2 Then
                            Buchung.AltKonto = 7 & Buchung.AltKonto
                            AltKontenTyp = "K"
                        ElseIf KontenNummer = 3 Then
                            Buchung.AltKonto = Buchung.AltKonto.ToString.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten) * 1
                            AltKontenTyp = "S"
                        End If

                        If KontenNummer = 1 Or KontenNummer = 2 Then
                            If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And Buchung.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                                Buchung.AltKonto = Buchung.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                            Else
                                Buchung.AltKonto = Buchung.AltKonto.Substring(0, 6)
                            End If
                        Else
                            Buchung.AltKonto = Buchung.AltKonto
                        End If
                    End If

                    ' With the skip list active, SkipKontoCheck may replace the cut old number. A
                    ' result of "0" drops the line before conversion, without a message.
                    If faktoren.SkipKonten_Buchungen = True Then
                        Buchung.AltKonto = skipKontenImport.SkipKontoCheck(Buchung.AltKonto)
                        If Buchung.AltKonto = "0" Then
                            Continue For
                        End If
                    End If

                    Buchung.KONTO = krUmleitungImport.KonverterKonto(Buchung.AltKonto, faktoren.KrWechselAktiv)

                    ' Codes 1 and 2 widen with the personal-account multiplier. Code 3, an empty
                    ' type from a 0 account, and any code outside 1 to 3 all widen as ledger
                    ' accounts.
                    Select Case AltKontenTyp
                        Case "D"
                            Buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Personenkonten)
                        Case "K"
                            Buchung.KontoNummernErweiternKontoPersKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Personenkonten)
                        Case "S"
                            Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Sachkonten)
                        Case Else
                            Buchung.KontoNummernErweiternKontoSachKto(faktoren.KrWechselAktiv, Buchung.KONTO, faktoren.Multiplikator_Sachkonten)
                    End Select

                    ' A converted number with one dot is resolved by UnterkontoBuchungErmitteln.
                    ' Its KONTO and UKTO_KONTONR then replace the posting's account and fill
                    ' UKONTO_KONTO. Without a dot, KONTO stays as converted and UKONTO_KONTO is
                    ' not touched.
                    UkBuchung = Split(Buchung.KONTO, ".")

                    If UkBuchung.Length = 2 Then
                        UnterKonto.UnterkontoBuchungErmitteln(UkBuchung(0), UkBuchung(1))

                        Buchung.UKONTO_KONTO = UnterKonto.UKTO_KONTONR
                        Buchung.KONTO = UnterKonto.KONTO

                    End If

                    Buchung.BELEGNR = CurrentRow(6) 'belegnr
                    Buchung.BELEGDATUM = Replace(CurrentRow(7), Chr(34), "",,, vbBinaryCompare) 'belegdatum

                    ' Column 8 carries the counter account's code and is read like column 4 is for
                    ' the booked account. It decides below which prefix and multiplier the old
                    ' counter account gets.
                    KontenSaldo = Replace(CurrentRow(8), Chr(34), "",,, vbBinaryCompare)

                    Buchung.AltGegenkonto = Replace(CurrentRow(9), Chr(34), "",,, vbBinaryCompare) 'Gegenkonto
                    Buchung.AltGegenkonto = Replace(Buchung.AltGegenkonto, "DIV", "0",,, vbBinaryCompare) 'Gegenkonto

                    If Buchung.AltGegenkonto > 0 Then
                        If KontenSaldo = 1 Then
                            ' * binds tighter than &, so the multiplier applies before the
                            ' prefix. For example, "23456" with length 5 and multiplier 10
                            ' gives 234560, and then "1234560". A ledger counter account
                            ' (type 3) is cut to AltLaengeSachkonten instead, as the booked
                            ' account is. A number shorter than its length makes Substring
                            ' throw, and the row goes to the dialog. A counter account of "0"
                            ' (or "DIV") skips this block and stays "0".
                            Buchung.AltGegenkonto = 1 & Buchung.AltGegenkonto.ToString.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten) * faktoren.Multiplikator_Personenkonten
                        ElseIf KontenSaldo = 2 Then
                            Buchung.AltGegenkonto = 7 & Buchung.AltGegenkonto.ToString.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten) * faktoren.Multiplikator_Personenkonten
                        ElseIf KontenSaldo = 3 Then
                            Buchung.AltGegenkonto = Buchung.AltGegenkonto.ToString.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten) * faktoren.Multiplikator_Sachkonten
                        End If

                    End If

                    Buchung.WAEHRUNGSID = Replace(CurrentRow(10), Chr(34), "",,, vbBinaryCompare) 'Währungsid

                    ' DEM lines are dropped here, after the account steps but before any amount is
                    ' parsed. A bad amount on such a line therefore raises no dialog.
                    If Buchung.WAEHRUNGSID = "DEM" Then
                        Continue For
                    End If

                    Buchung.WKURS = Convert.ToString(Convert.ToDouble(CurrentRow(11), MyCulture) * 1) 'Wkurs
                    Buchung.BETRAG = Convert.ToString(Convert.ToDouble(CurrentRow(12), MyCulture) * 1) 'Betrag
                    Buchung.BetragFW = Convert.ToString(Convert.ToDouble(CurrentRow(13), MyCulture) * 1) 'BetragFW

                    ' The sign of the amount picks the side. For example, -250 goes to BetragHaben
                    ' and BetragFWHaben, 250 goes to BetragSoll and BetragFWSoll, and 0 fills
                    ' neither.
                    Select Case Buchung.BETRAG
                        Case < 0
                            Buchung.BetragHaben = Buchung.BETRAG
                            Buchung.BetragFWHaben = Buchung.BetragFW

                        Case > 0
                            Buchung.BetragSoll = Buchung.BETRAG
                            Buchung.BetragFWSoll = Buchung.BetragFW
                    End Select

                    ' BU_FREIESFELD1 keeps the old counter account in its computed form, with
                    ' prefix and multiplier included. A DIV or 0 counter account is stored as 0.
                    Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto ' Alt GegenKonto

                    Buchung.BU_FREIESFELD2 = Replace(CurrentRow(14), Chr(34), "",,, vbBinaryCompare)

                    ' Columns 15 and 17 are parsed as en-US numbers like the amounts, so an empty
                    ' value throws here too. Columns 14 and 19 are taken as text.
                    Buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(CurrentRow(15), MyCulture) * 1)

                    Buchung.BU_FREIESFELD4 = Convert.ToString(Convert.ToDouble(CurrentRow(17), MyCulture) * 1)

                    Buchung.BU_FREIESFELD5 = Replace(CurrentRow(19), Chr(34), "",,, vbBinaryCompare)

                    Buchung.BUCHUNGSTEXT = Replace(CurrentRow(23), Chr(34), "",,, vbBinaryCompare)

                    ' Columns 25, 34 and 37 fill BELEGNR2, BUCHUNGSKREIS and Buchungssatznummer as
                    ' text with quotes removed. BUCHUNGSKREIS stays text here, whereas the
                    ' open-item readers turn it into a number.
                    Buchung.BELEGNR2 = Replace(CurrentRow(25), Chr(34), "",,, vbBinaryCompare)

                    ' Column 31 is parsed like the amounts, so an empty value sends the line to
                    ' the dialog.
                    Buchung.SKONTIERBETRAG = Convert.ToString(Convert.ToDouble(CurrentRow(31), MyCulture) * 1)

                    Buchung.BUCHUNGSKREIS = Replace(CurrentRow(34), Chr(34), "",,, vbBinaryCompare) ' Buchungskreis

                    Buchung.Buchungssatznummer = Replace(CurrentRow(37), Chr(34), "",,, vbBinaryCompare)

                    Buchung.BU_FREIESFELD10 = Replace(CurrentRow(41), ";", "-",,, vbBinaryCompare) 'Buchungstext3
                    Buchung.BU_FREIESFELD10 = Replace(Buchung.BU_FREIESFELD10, Chr(34), "",,, vbBinaryCompare)


                    ' Column 41 is appended to the posting text with no separator, so "Miete" and
                    ' "Mai" give "MieteMai".
                    Buchung.BUCHUNGSTEXT = Buchung.BUCHUNGSTEXT & Buchung.BU_FREIESFELD10

                    ' Columns 43 and 44 are copied as text with quotes removed.
                    Buchung.MOSSEULAND_ISO = Replace(CurrentRow(43), Chr(34), "",,, vbBinaryCompare)
                    Buchung.BUCH_USTID = Replace(CurrentRow(44), Chr(34), "",,, vbBinaryCompare)

                    'Gegenkonto für Saldenübertrag umsetzen
                    If KontenNummer = 3 And Buchung.AltGegenkonto = Convert.ToString(faktoren.Alt_Skr_Sv_Sach) Or Buchung.AltGegenkonto = Convert.ToString(faktoren.Alt_Skr_Sv_Sach2) Then
                        ' This branch and the two ElseIf branches below are tried in order, ledger
                        ' first. A match sets the configured new counter account and key 7, and
                        ' copies BETRAG into BetragSaldovortrag. The old counter account is
                        ' compared as text after its prefix and multiplier, so the Alt_Skr_Sv
                        ' values must be configured in that form. Every other line is booked
                        ' against Neu_Skr_VerrechnungsKonto with key 4 and leaves
                        ' BetragSaldovortrag unset.
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach
                        Buchung.BUCHUNGSSL = 7
                        Buchung.BetragSaldovortrag = Buchung.BETRAG
                    ElseIf KontenNummer = 1 And Buchung.AltGegenkonto = Convert.ToString(faktoren.Alt_Skr_Sv_Deb) Or Buchung.AltGegenkonto = Convert.ToString(faktoren.Alt_Skr_Sv_Deb2) Then
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb
                        Buchung.BUCHUNGSSL = 7
                        Buchung.BetragSaldovortrag = Buchung.BETRAG
                    ElseIf KontenNummer = 2 And Buchung.AltGegenkonto = Convert.ToString(faktoren.Alt_Skr_Sv_Kred) Or Buchung.AltGegenkonto = Convert.ToString(faktoren.Alt_Skr_Sv_Kred2) Then
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred
                        Buchung.BUCHUNGSSL = 7
                        Buchung.BetragSaldovortrag = Buchung.BETRAG
                    Else
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto 'Gegenkonto
                        Buchung.BUCHUNGSSL = 4
                    End If

                    ' A line is kept only when its fiscal month lies in PeriodeVon to PeriodeBis,
                    ' both ends included. With 1 to 12, month 12 stays and month 13 is dropped
                    ' without a message.
                    If 1 = (If(Convert.ToInt32(Buchung.WjMonat) * 1 >= faktoren.PeriodeVon And Convert.ToInt32(Buchung.WjMonat) * 1 <= faktoren.PeriodeBis, 1, 0)) Then
                        ListeBuchung.Add(Buchung)
                    End If

                End If
            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' The message shows the raw column 5, with the length check guarding the index. OK
                ' goes on with the next line, and Cancel leaves the loop while the postings
                ' already added stay.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing AndAlso CurrentRow.Length > 5, CurrentRow(5), "") & vbNewLine & ex.Message, "Hinweis Buchungen", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit For
                End If

            End Try

        Next
    End Sub


    ''' <summary>
    ''' Builds customer open items from opdebitoren.csv. Each kept item is dated on the day of the
    ''' run, counter-booked against Neu_Skr_Verrechnung_Op_Debitoren with key 90, and added to two
    ''' lists.
    ''' </summary>
    Private Sub OffenePostenDebitorenEinlesen(ByVal ListeOriginalOpDebitoren As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        Dim MyCulture As CultureInfo
        MyCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim addOP As New OffenerPosten

        For I = 1 To ListeOriginalOpDebitoren.Count - 1
            If addOP Is Nothing Then
            Else
                addOP = Nothing
            End If
            addOP = New OffenerPosten
            Try
                SR = New IO.StringReader(ListeOriginalOpDebitoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalOpDebitoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                addOP.SATZART = "B"
                addOP.MANDANT = faktoren.Mandant_Nummer_Neu
                ' The posting date is the date of the run, not a date from the file, so runs on
                ' different days give different values.
                addOP.BUCHUNGSDATUMTAG = Today
                addOP.LfdNummer = Replace(CurrentRow(1), Chr(34), "",,, vbBinaryCompare)

                Replace(CurrentRow(2), Chr(34), "",,, vbBinaryCompare) 'Partner-Id

                ' A "1" in column 13 skips the line without a message. Every other value,
                ' including an empty one, is imported.
                If Replace(CurrentRow(13), Chr(34), "",,, vbBinaryCompare) <> "1" Then

                    ' The number gets prefix 1 and the same cut as the customer master, so with
                    ' setting 6, "1" & "23456" gives "123456".
                    addOP.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)
                    addOP.AltKonto = "1" & addOP.AltKonto
                    If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And addOP.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                        addOP.AltKonto = addOP.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                    Else
                        addOP.AltKonto = addOP.AltKonto.Substring(0, 6)
                    End If
                    addOP.KONTO = krUmleitungImport.KonverterKonto(addOP.AltKonto, faktoren.KrWechselAktiv) 'Kontonummer

                    ' Widened with KontoNummernErweiternOpPersKto, the open-item form of the step,
                    ' using the personal-account multiplier.
                    addOP.KontoNummernErweiternOpPersKto(faktoren.KrWechselAktiv, addOP.KONTO, faktoren.Multiplikator_Personenkonten) 'Kontonummer

                    addOP.KONTO = addOP.KONTO

                    ' Column 3 gives the item number with quotes removed. Columns 6 to 9 give
                    ' document number, date, text and currency.
                    addOP.OpNummer = Replace(CurrentRow(3), Chr(34), "",,, vbBinaryCompare) 'OP-Nummer

                    addOP.BELEGNR = CurrentRow(6) 'Belegnummer
                    addOP.BELEGDATUM = CurrentRow(7) 'Belegdatum
                    addOP.BUCHUNGSTEXT = CurrentRow(8) 'Buchungstext

                    addOP.WAEHRUNGSID = CurrentRow(9) 'Währungsid
                    ' Column 10 is the rate, 23 the invoice amount, 25 the payment amount and 47
                    ' the posting amount, all read as en-US numbers. The customer amount keeps the
                    ' sign it has in the file.
                    addOP.WKURS = Convert.ToString(Convert.ToDouble(CurrentRow(10), MyCulture) * 1)

                    addOP.VALUTADATUM = CurrentRow(20)
                    addOP.BetragRechnung = Convert.ToString(Convert.ToDouble(CurrentRow(23), MyCulture) * 1)
                    addOP.BetragZahlung = Convert.ToString(Convert.ToDouble(CurrentRow(25), MyCulture) * 1)

                    addOP.Mahnkennzeichen = CurrentRow(32) 'Mahnkennzeichen
                    addOP.MahnDatum = CurrentRow(33) 'MahnDatum

                    ' Quotes are removed and the value is multiplied by 1, so "01" is stored as 1.
                    ' An empty column 40 throws into the dialog.
                    addOP.BUCHUNGSKREIS = Replace(CurrentRow(40), Chr(34), "",,, vbBinaryCompare) * 1 'Buchungskreis
                    addOP.BETRAG = Convert.ToString(Convert.ToDouble(CurrentRow(47), MyCulture) * 1) 'Buchungsbetrag
                    addOP.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren
                    addOP.BUCHUNGSSL = "90"

                    ' The same object goes into both lists. OffenerPosten is a reference type, as
                    ' the Is Nothing test shows, so a change made through one list shows in the
                    ' other.
                    ListeAddOpDebitoren.Add(addOP)
                    ListeOffenePosten.Add(addOP)
                End If


            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' OK skips this item, and Cancel leaves the loop. Items added so far stay in both
                ' lists.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Op-Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit For
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same flow as OffenePostenDebitorenEinlesen for opkreditoren.csv, with prefix "7", the
    ''' supplier clearing account as counter-account and the amount sign reversed. Lines whose
    ''' column 0 is not numeric are skipped without a message.
    ''' </summary>
    Private Sub OffenePostenKreditorenEinlesen(ByVal ListeOriginalOpKreditoren As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String
        Dim MyCulture As CultureInfo
        MyCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim addOP As New OffenerPosten

        For I = 1 To ListeOriginalOpKreditoren.Count - 1
            If addOP Is Nothing Then
            Else
                addOP = Nothing
            End If
            addOP = New OffenerPosten
            Try
                SR = New IO.StringReader(ListeOriginalOpKreditoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalOpKreditoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try
                If IsNumeric(Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)) Then


                    addOP.SATZART = "B"
                    addOP.MANDANT = faktoren.Mandant_Nummer_Neu
                    addOP.BUCHUNGSDATUMTAG = Today
                    addOP.LfdNummer = Replace(CurrentRow(1), Chr(34), "",,, vbBinaryCompare)

                    Replace(CurrentRow(2), Chr(34), "",,, vbBinaryCompare) 'Partner-Id

                    If Replace(CurrentRow(13), Chr(34), "",,, vbBinaryCompare) <> "1" Then

                        addOP.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)
                        ' Prefix 7 and the usual cut give the supplier master's number, so with
                        ' setting 6, "7" & "80012" gives "780012".
                        addOP.AltKonto = "7" & addOP.AltKonto
                        If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And addOP.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                            addOP.AltKonto = addOP.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                        Else
                            addOP.AltKonto = addOP.AltKonto.Substring(0, 6)
                        End If
                        addOP.KONTO = krUmleitungImport.KonverterKonto(addOP.AltKonto, faktoren.KrWechselAktiv) 'Kontonummer
                        addOP.KontoNummernErweiternOpPersKto(faktoren.KrWechselAktiv, addOP.KONTO, faktoren.Multiplikator_Personenkonten) 'Kontonummer


                        addOP.OpNummer = Replace(CurrentRow(3), Chr(34), "",,, vbBinaryCompare) 'OP-Nummer

                        addOP.BELEGNR = Replace(CurrentRow(6), Chr(34), "",,, vbBinaryCompare) 'Belegnummer
                        addOP.BELEGDATUM = Replace(CurrentRow(7), Chr(34), "",,, vbBinaryCompare) 'Belegdatum
                        addOP.BUCHUNGSTEXT = Replace(CurrentRow(8), Chr(34), "",,, vbBinaryCompare) 'Buchungstext

                        addOP.WAEHRUNGSID = Replace(CurrentRow(9), Chr(34), "",,, vbBinaryCompare) 'Währungsid
                        addOP.WKURS = Convert.ToString(Convert.ToDouble(CurrentRow(10), MyCulture) * 1)

                        addOP.VALUTADATUM = Replace(CurrentRow(20), Chr(34), "",,, vbBinaryCompare)
                        addOP.BetragRechnung = Convert.ToString(Convert.ToDouble(CurrentRow(23), MyCulture) * 1)
                        addOP.BetragZahlung = Convert.ToString(Convert.ToDouble(CurrentRow(25), MyCulture) * 1)

                        addOP.Mahnkennzeichen = Replace(CurrentRow(32), Chr(34), "",,, vbBinaryCompare) 'Mahnkennzeichen
                        addOP.MahnDatum = Replace(CurrentRow(33), Chr(34), "",,, vbBinaryCompare) 'MahnDatum

                        addOP.BUCHUNGSKREIS = Replace(CurrentRow(40), Chr(34), "",,, vbBinaryCompare) * 1 'Buchungskreis
                        ' For example, 150.00 in the file is stored as -150, and -20 is stored as
                        ' 20.
                        addOP.BETRAG = Convert.ToString(Convert.ToDouble(CurrentRow(47), MyCulture) * -1) 'Buchungsbetrag
                        addOP.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren
                        addOP.BUCHUNGSSL = "90"
                        ListeAddOpKreditoren.Add(addOP)
                        ListeOffenePosten.Add(addOP)
                    End If
                End If


            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' Same handling as for customers: OK skips the item, and Cancel ends the loop.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Op-Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit For
                End If
            End Try

        Next

    End Sub


    ''' <summary>
    ''' Builds one Saldo per ledger line of a vXX_periodenumsaetzesachkonten.csv from 14 Soll
    ''' values, 14 Haben values and EbSaldo, and derives the yearly totals from them.
    ''' </summary>
    Private Sub SaldenlisteSachkontenEinlesen(ByVal ListeOriginalSaldenlisteSachkonten As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        Dim MyCulture As CultureInfo
        MyCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim SaldoSachkonto As New Saldo

        For I = 1 To ListeOriginalSaldenlisteSachkonten.Count - 1
            If SaldoSachkonto Is Nothing Then
            Else
                SaldoSachkonto = Nothing

            End If
            SaldoSachkonto = New Saldo
            Try
                SR = New IO.StringReader(ListeOriginalSaldenlisteSachkonten.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalSaldenlisteSachkonten.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                ' Only lines with a numeric column 0 are used, so lines such as repeated headers
                ' pass silently. The check reads the raw field, so a line that needed the fallback
                ' parse and still has quotes in column 0 is passed over as well.
                If IsNumeric(CurrentRow(0)) Then

                    ' Lines with ID in column 2 or 01 in column 5 are skipped without a message.
                    ' Both are text matches, so a 1 in column 5 does not cause a skip.
                    If CurrentRow(2) = "ID" Then
                        Continue For
                    End If

                    If CurrentRow(5) = "01" Then
                        Continue For
                    End If


                    SaldoSachkonto.SATZART = "B"
                    SaldoSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu


                    SaldoSachkonto.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)
                    ' The number is cut to the ledger length and loses its leading zeros as in
                    ' SachkontenEinlesen, so the balance row's KONTO matches its master: "004800"
                    ' with length 4 gives 48.
                    SaldoSachkonto.AltKonto = SaldoSachkonto.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Sachkonten) * 1
                    SaldoSachkonto.KONTO = krUmleitungImport.KonverterKonto(SaldoSachkonto.AltKonto, faktoren.KrWechselAktiv) 'Kontonummer

                    ' Uses KontoNummernErweiternSusaSachKto with the ledger multiplier.
                    SaldoSachkonto.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, SaldoSachkonto.KONTO, faktoren.Multiplikator_Sachkonten) 'Kontonummer

                    ' BuKr is column 1 as parsed, and the name stays empty here.
                    SaldoSachkonto.BuKr = CurrentRow(1)

                    SaldoSachkonto.BEZEICHNUNG = ""

                    ' Columns 7 to 20 are Soll for periods 1 to 14, columns 21 to 34 are Haben for
                    ' the same periods, and column 35 is EbSaldo. Each must parse as an en-US
                    ' number, so an empty cell throws and the whole line goes to the dialog.
                    SaldoSachkonto.Soll01 = Convert.ToString(Convert.ToDouble(CurrentRow(7), MyCulture))
                    SaldoSachkonto.Soll02 = Convert.ToString(Convert.ToDouble(CurrentRow(8), MyCulture))
                    SaldoSachkonto.Soll03 = Convert.ToString(Convert.ToDouble(CurrentRow(9), MyCulture))
                    SaldoSachkonto.Soll04 = Convert.ToString(Convert.ToDouble(CurrentRow(10), MyCulture))
                    SaldoSachkonto.Soll05 = Convert.ToString(Convert.ToDouble(CurrentRow(11), MyCulture))
                    SaldoSachkonto.Soll06 = Convert.ToString(Convert.ToDouble(CurrentRow(12), MyCulture))
                    SaldoSachkonto.Soll07 = Convert.ToString(Convert.ToDouble(CurrentRow(13), MyCulture))
                    SaldoSachkonto.Soll08 = Convert.ToString(Convert.ToDouble(CurrentRow(14), MyCulture))
                    SaldoSachkonto.Soll09 = Convert.ToString(Convert.ToDouble(CurrentRow(15), MyCulture))
                    SaldoSachkonto.Soll10 = Convert.ToString(Convert.ToDouble(CurrentRow(16), MyCulture))
                    SaldoSachkonto.Soll11 = Convert.ToString(Convert.ToDouble(CurrentRow(17), MyCulture))
                    SaldoSachkonto.Soll12 = Convert.ToString(Convert.ToDouble(CurrentRow(18), MyCulture))
                    SaldoSachkonto.Soll13 = Convert.ToString(Convert.ToDouble(CurrentRow(19), MyCulture))
                    SaldoSachkonto.Soll14 = Convert.ToString(Convert.ToDouble(CurrentRow(20), MyCulture))

                    SaldoSachkonto.Haben01 = Convert.ToString(Convert.ToDouble(CurrentRow(21), MyCulture))
                    SaldoSachkonto.Haben02 = Convert.ToString(Convert.ToDouble(CurrentRow(22), MyCulture))
                    SaldoSachkonto.Haben03 = Convert.ToString(Convert.ToDouble(CurrentRow(23), MyCulture))
                    SaldoSachkonto.Haben04 = Convert.ToString(Convert.ToDouble(CurrentRow(24), MyCulture))
                    SaldoSachkonto.Haben05 = Convert.ToString(Convert.ToDouble(CurrentRow(25), MyCulture))
                    SaldoSachkonto.Haben06 = Convert.ToString(Convert.ToDouble(CurrentRow(26), MyCulture))
                    SaldoSachkonto.Haben07 = Convert.ToString(Convert.ToDouble(CurrentRow(27), MyCulture))
                    SaldoSachkonto.Haben08 = Convert.ToString(Convert.ToDouble(CurrentRow(28), MyCulture))
                    SaldoSachkonto.Haben09 = Convert.ToString(Convert.ToDouble(CurrentRow(29), MyCulture))
                    SaldoSachkonto.Haben10 = Convert.ToString(Convert.ToDouble(CurrentRow(30), MyCulture))
                    SaldoSachkonto.Haben11 = Convert.ToString(Convert.ToDouble(CurrentRow(31), MyCulture))
                    SaldoSachkonto.Haben12 = Convert.ToString(Convert.ToDouble(CurrentRow(32), MyCulture))
                    SaldoSachkonto.Haben13 = Convert.ToString(Convert.ToDouble(CurrentRow(33), MyCulture))
                    SaldoSachkonto.Haben14 = Convert.ToString(Convert.ToDouble(CurrentRow(34), MyCulture))

                    SaldoSachkonto.EbSaldo = Convert.ToString(Convert.ToDouble(CurrentRow(35), MyCulture))

                    ' JvkzSoll and JvkZHaben each add the fourteen values of their side and round
                    ' to two places. JahrBewegung adds both results.
                    SaldoSachkonto.JvkzSoll = Math.Round(SaldoSachkonto.Soll01 + SaldoSachkonto.Soll02 + SaldoSachkonto.Soll03 + SaldoSachkonto.Soll04 + SaldoSachkonto.Soll05 + SaldoSachkonto.Soll06 _
                    + SaldoSachkonto.Soll07 + SaldoSachkonto.Soll08 + SaldoSachkonto.Soll09 + SaldoSachkonto.Soll10 + SaldoSachkonto.Soll11 + SaldoSachkonto.Soll12 + SaldoSachkonto.Soll13 + SaldoSachkonto.Soll14, 2)
                    SaldoSachkonto.JvkZHaben = Math.Round(SaldoSachkonto.Haben01 + SaldoSachkonto.Haben02 + SaldoSachkonto.Haben03 + SaldoSachkonto.Haben04 + SaldoSachkonto.Haben05 + SaldoSachkonto.Haben06 _
                    + SaldoSachkonto.Haben07 + SaldoSachkonto.Haben08 + SaldoSachkonto.Haben09 + SaldoSachkonto.Haben10 + SaldoSachkonto.Haben11 + SaldoSachkonto.Haben12 + SaldoSachkonto.Haben13 + SaldoSachkonto.Haben14, 2)

                    SaldoSachkonto.JahrBewegung = SaldoSachkonto.JvkzSoll + SaldoSachkonto.JvkZHaben

                    ' EndSaldo adds EbSaldo and all 28 period values and rounds to two places. The
                    ' Haben terms are added as they stand rather than subtracted.
                    SaldoSachkonto.EndSaldo = Math.Round(SaldoSachkonto.EbSaldo + SaldoSachkonto.Soll01 + SaldoSachkonto.Soll02 + SaldoSachkonto.Soll03 + SaldoSachkonto.Soll04 + SaldoSachkonto.Soll05 + SaldoSachkonto.Soll06 _
                    + SaldoSachkonto.Soll07 + SaldoSachkonto.Soll08 + SaldoSachkonto.Soll09 + SaldoSachkonto.Soll10 + SaldoSachkonto.Soll11 + SaldoSachkonto.Soll12 + SaldoSachkonto.Soll13 + SaldoSachkonto.Soll14 _
                    + SaldoSachkonto.Haben01 + SaldoSachkonto.Haben02 + SaldoSachkonto.Haben03 + SaldoSachkonto.Haben04 + SaldoSachkonto.Haben05 + SaldoSachkonto.Haben06 _
                    + SaldoSachkonto.Haben07 + SaldoSachkonto.Haben08 + SaldoSachkonto.Haben09 + SaldoSachkonto.Haben10 + SaldoSachkonto.Haben11 + SaldoSachkonto.Haben12 + SaldoSachkonto.Haben13 + SaldoSachkonto.Haben14, 2)

                    ListeSaldenSachkonten.Add(SaldoSachkonto)
                End If


            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' OK skips this account, and Cancel ends the method before the sort.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Saldenliste Sachkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next
        ' Re-sorts all ledger balance rows, including those from earlier files, by numeric KONTO.
        ' A non-numeric KONTO throws out of the method and is reported by OrdnerAuslesen.
        ListeSaldenSachkonten = (From SaldoSachkonten In ListeSaldenSachkonten Order By Convert.ToInt64(SaldoSachkonten.KONTO) Ascending Select SaldoSachkonten).ToList

    End Sub

    ''' <summary>
    ''' Customer counterpart of the ledger balance reader, for vXX_periodenumsaetzedebitoren.csv. It
    ''' has the same skip rules and columns but uses the personal-account numbering.
    ''' </summary>
    Private Sub SaldenlisteDebitorenEinlesen(ByVal ListeOriginalSaldenlisteDebitoren As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        Dim MyCulture As CultureInfo
        MyCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim StammDebitoren As New Saldo

        For I = 1 To ListeOriginalSaldenlisteDebitoren.Count - 1
            If StammDebitoren Is Nothing Then
            Else
                StammDebitoren = Nothing

            End If
            StammDebitoren = New Saldo
            Try
                SR = New IO.StringReader(ListeOriginalSaldenlisteDebitoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalSaldenlisteDebitoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                If IsNumeric(CurrentRow(0)) Then

                    If CurrentRow(2) = "ID" Then
                        Continue For
                    End If

                    If CurrentRow(5) = "01" Then
                        Continue For
                    End If

                    StammDebitoren.SATZART = "B"
                    StammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu

                    StammDebitoren.AltKonto = CurrentRow(0)
                    StammDebitoren.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)

                    ' Prefix 1 and the usual cut give the same number as the customer master: with
                    ' setting 6, "12345" becomes "112345".
                    StammDebitoren.AltKonto = 1 & StammDebitoren.AltKonto

                    If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And StammDebitoren.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                        StammDebitoren.AltKonto = StammDebitoren.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                    Else
                        StammDebitoren.AltKonto = StammDebitoren.AltKonto.Substring(0, 6)
                    End If
                    StammDebitoren.KONTO = krUmleitungImport.KonverterKonto(StammDebitoren.AltKonto, faktoren.KrWechselAktiv) 'Kontonummer

                    ' Widened with KontoNummernErweiternSusaPersKto and the personal-account
                    ' multiplier.
                    StammDebitoren.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, StammDebitoren.KONTO, faktoren.Multiplikator_Personenkonten) 'Kontonummer


                    StammDebitoren.BuKr = CurrentRow(1)

                    StammDebitoren.BEZEICHNUNG = ""

                    ' Same column layout as the ledger balance file: 7 to 20 Soll, 21 to 34 Haben,
                    ' 35 EbSaldo, all as en-US numbers.
                    StammDebitoren.Soll01 = Convert.ToString(Convert.ToDouble(CurrentRow(7), MyCulture))
                    StammDebitoren.Soll02 = Convert.ToString(Convert.ToDouble(CurrentRow(8), MyCulture))
                    StammDebitoren.Soll03 = Convert.ToString(Convert.ToDouble(CurrentRow(9), MyCulture))
                    StammDebitoren.Soll04 = Convert.ToString(Convert.ToDouble(CurrentRow(10), MyCulture))
                    StammDebitoren.Soll05 = Convert.ToString(Convert.ToDouble(CurrentRow(11), MyCulture))
                    StammDebitoren.Soll06 = Convert.ToString(Convert.ToDouble(CurrentRow(12), MyCulture))
                    StammDebitoren.Soll07 = Convert.ToString(Convert.ToDouble(CurrentRow(13), MyCulture))
                    StammDebitoren.Soll08 = Convert.ToString(Convert.ToDouble(CurrentRow(14), MyCulture))
                    StammDebitoren.Soll09 = Convert.ToString(Convert.ToDouble(CurrentRow(15), MyCulture))
                    StammDebitoren.Soll10 = Convert.ToString(Convert.ToDouble(CurrentRow(16), MyCulture))
                    StammDebitoren.Soll11 = Convert.ToString(Convert.ToDouble(CurrentRow(17), MyCulture))
                    StammDebitoren.Soll12 = Convert.ToString(Convert.ToDouble(CurrentRow(18), MyCulture))
                    StammDebitoren.Soll13 = Convert.ToString(Convert.ToDouble(CurrentRow(19), MyCulture))
                    StammDebitoren.Soll14 = Convert.ToString(Convert.ToDouble(CurrentRow(20), MyCulture))

                    StammDebitoren.Haben01 = Convert.ToString(Convert.ToDouble(CurrentRow(21), MyCulture))
                    StammDebitoren.Haben02 = Convert.ToString(Convert.ToDouble(CurrentRow(22), MyCulture))
                    StammDebitoren.Haben03 = Convert.ToString(Convert.ToDouble(CurrentRow(23), MyCulture))
                    StammDebitoren.Haben04 = Convert.ToString(Convert.ToDouble(CurrentRow(24), MyCulture))
                    StammDebitoren.Haben05 = Convert.ToString(Convert.ToDouble(CurrentRow(25), MyCulture))
                    StammDebitoren.Haben06 = Convert.ToString(Convert.ToDouble(CurrentRow(26), MyCulture))
                    StammDebitoren.Haben07 = Convert.ToString(Convert.ToDouble(CurrentRow(27), MyCulture))
                    StammDebitoren.Haben08 = Convert.ToString(Convert.ToDouble(CurrentRow(28), MyCulture))
                    StammDebitoren.Haben09 = Convert.ToString(Convert.ToDouble(CurrentRow(29), MyCulture))
                    StammDebitoren.Haben10 = Convert.ToString(Convert.ToDouble(CurrentRow(30), MyCulture))
                    StammDebitoren.Haben11 = Convert.ToString(Convert.ToDouble(CurrentRow(31), MyCulture))
                    StammDebitoren.Haben12 = Convert.ToString(Convert.ToDouble(CurrentRow(32), MyCulture))
                    StammDebitoren.Haben13 = Convert.ToString(Convert.ToDouble(CurrentRow(33), MyCulture))
                    StammDebitoren.Haben14 = Convert.ToString(Convert.ToDouble(CurrentRow(34), MyCulture))

                    StammDebitoren.EbSaldo = Convert.ToString(Convert.ToDouble(CurrentRow(35), MyCulture))

                    ' The totals are computed as for the ledger balances.
                    StammDebitoren.JvkzSoll = Math.Round(StammDebitoren.Soll01 + StammDebitoren.Soll02 + StammDebitoren.Soll03 + StammDebitoren.Soll04 + StammDebitoren.Soll05 + StammDebitoren.Soll06 _
                    + StammDebitoren.Soll07 + StammDebitoren.Soll08 + StammDebitoren.Soll09 + StammDebitoren.Soll10 + StammDebitoren.Soll11 + StammDebitoren.Soll12 + StammDebitoren.Soll13 + StammDebitoren.Soll14, 2)
                    StammDebitoren.JvkZHaben = Math.Round(StammDebitoren.Haben01 + StammDebitoren.Haben02 + StammDebitoren.Haben03 + StammDebitoren.Haben04 + StammDebitoren.Haben05 + StammDebitoren.Haben06 _
                    + StammDebitoren.Haben07 + StammDebitoren.Haben08 + StammDebitoren.Haben09 + StammDebitoren.Haben10 + StammDebitoren.Haben11 + StammDebitoren.Haben12 + StammDebitoren.Haben13 + StammDebitoren.Haben14, 2)

                    StammDebitoren.JahrBewegung = StammDebitoren.JvkzSoll + StammDebitoren.JvkZHaben

                    StammDebitoren.EndSaldo = Math.Round(StammDebitoren.EbSaldo + StammDebitoren.Soll01 + StammDebitoren.Soll02 + StammDebitoren.Soll03 + StammDebitoren.Soll04 + StammDebitoren.Soll05 + StammDebitoren.Soll06 _
                    + StammDebitoren.Soll07 + StammDebitoren.Soll08 + StammDebitoren.Soll09 + StammDebitoren.Soll10 + StammDebitoren.Soll11 + StammDebitoren.Soll12 + StammDebitoren.Soll13 + StammDebitoren.Soll14 _
                    + StammDebitoren.Haben01 + StammDebitoren.Haben02 + StammDebitoren.Haben03 + StammDebitoren.Haben04 + StammDebitoren.Haben05 + StammDebitoren.Haben06 _
                    + StammDebitoren.Haben07 + StammDebitoren.Haben08 + StammDebitoren.Haben09 + StammDebitoren.Haben10 + StammDebitoren.Haben11 + StammDebitoren.Haben12 + StammDebitoren.Haben13 + StammDebitoren.Haben14, 2)

                    ListeSaldenDebitoren.Add(StammDebitoren)
                End If

            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' OK skips this account, and Cancel ends the method before the sort.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Saldenliste Debitoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next
        ' Same numeric re-sort as for the ledger balances.
        ListeSaldenDebitoren = (From SaldoDebitoren In ListeSaldenDebitoren Order By Convert.ToInt64(SaldoDebitoren.KONTO) Ascending Select SaldoDebitoren).ToList

    End Sub


    ''' <summary>
    ''' Supplier counterpart of the customer balance reader, for vXX_periodenumsaetzekreditoren.csv,
    ''' with prefix 7.
    ''' </summary>
    Private Sub SaldenlisteKreditorenEinlesen(ByVal ListeOriginalSaldenlisteKreditoren As List(Of String))

        Dim SR As IO.StringReader
        Dim MyReader As FileIO.TextFieldParser
        Dim CurrentRow() As String

        Dim MyCulture As CultureInfo
        MyCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim StammKreditoren As New Saldo

        For I = 1 To ListeOriginalSaldenlisteKreditoren.Count - 1

            If StammKreditoren Is Nothing Then
            Else
                StammKreditoren = Nothing
            End If
            StammKreditoren = New Saldo
            Try
                SR = New IO.StringReader(ListeOriginalSaldenlisteKreditoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = True
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            Catch ex As Exception
                SR = New IO.StringReader(ListeOriginalSaldenlisteKreditoren.Item(I))
                MyReader = New FileIO.TextFieldParser(SR)
                MyReader.Delimiters = New String() {";"}
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.HasFieldsEnclosedInQuotes = False
                CurrentRow = MyReader.ReadFields
                MyReader.Dispose()
                MyReader = Nothing
                SR.Dispose()
                SR = Nothing

            End Try


            Try

                If IsNumeric(CurrentRow(0)) Then

                    If CurrentRow(2) = "ID" Then
                        Continue For
                    End If

                    If CurrentRow(5) = "01" Then
                        Continue For
                    End If

                    StammKreditoren.SATZART = "B"
                    StammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu

                    StammKreditoren.AltKonto = CurrentRow(0)
                    StammKreditoren.AltKonto = Replace(CurrentRow(0), Chr(34), "",,, vbBinaryCompare)

                    ' With setting 7, "8001234" becomes "78001234" and is cut to "7800123", the
                    ' same number the supplier master gets.
                    StammKreditoren.AltKonto = 7 & StammKreditoren.AltKonto
                    If faktoren.Alt_Skr_Laenge_Personenkonten > 5 And StammKreditoren.AltKonto.Length >= faktoren.Alt_Skr_Laenge_Personenkonten Then
                        StammKreditoren.AltKonto = StammKreditoren.AltKonto.Substring(0, faktoren.Alt_Skr_Laenge_Personenkonten)
                    Else
                        StammKreditoren.AltKonto = StammKreditoren.AltKonto.Substring(0, 6)
                    End If
                    StammKreditoren.KONTO = krUmleitungImport.KonverterKonto(StammKreditoren.AltKonto, faktoren.KrWechselAktiv) 'Kontonummer

                    StammKreditoren.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, StammKreditoren.KONTO, faktoren.Multiplikator_Personenkonten) 'Kontonummer
                    StammKreditoren.KONTO = StammKreditoren.KONTO

                    StammKreditoren.BuKr = CurrentRow(1)

                    StammKreditoren.BEZEICHNUNG = ""

                    ' Column layout and totals are the same as in the customer balance reader.
                    StammKreditoren.Soll01 = Convert.ToString(Convert.ToDouble(CurrentRow(7), MyCulture))
                    StammKreditoren.Soll02 = Convert.ToString(Convert.ToDouble(CurrentRow(8), MyCulture))
                    StammKreditoren.Soll03 = Convert.ToString(Convert.ToDouble(CurrentRow(9), MyCulture))
                    StammKreditoren.Soll04 = Convert.ToString(Convert.ToDouble(CurrentRow(10), MyCulture))
                    StammKreditoren.Soll05 = Convert.ToString(Convert.ToDouble(CurrentRow(11), MyCulture))
                    StammKreditoren.Soll06 = Convert.ToString(Convert.ToDouble(CurrentRow(12), MyCulture))
                    StammKreditoren.Soll07 = Convert.ToString(Convert.ToDouble(CurrentRow(13), MyCulture))
                    StammKreditoren.Soll08 = Convert.ToString(Convert.ToDouble(CurrentRow(14), MyCulture))
                    StammKreditoren.Soll09 = Convert.ToString(Convert.ToDouble(CurrentRow(15), MyCulture))
                    StammKreditoren.Soll10 = Convert.ToString(Convert.ToDouble(CurrentRow(16), MyCulture))
                    StammKreditoren.Soll11 = Convert.ToString(Convert.ToDouble(CurrentRow(17), MyCulture))
                    StammKreditoren.Soll12 = Convert.ToString(Convert.ToDouble(CurrentRow(18), MyCulture))
                    StammKreditoren.Soll13 = Convert.ToString(Convert.ToDouble(CurrentRow(19), MyCulture))
                    StammKreditoren.Soll14 = Convert.ToString(Convert.ToDouble(CurrentRow(20), MyCulture))

                    StammKreditoren.Haben01 = Convert.ToString(Convert.ToDouble(CurrentRow(21), MyCulture))
                    StammKreditoren.Haben02 = Convert.ToString(Convert.ToDouble(CurrentRow(22), MyCulture))
                    StammKreditoren.Haben03 = Convert.ToString(Convert.ToDouble(CurrentRow(23), MyCulture))
                    StammKreditoren.Haben04 = Convert.ToString(Convert.ToDouble(CurrentRow(24), MyCulture))
                    StammKreditoren.Haben05 = Convert.ToString(Convert.ToDouble(CurrentRow(25), MyCulture))
                    StammKreditoren.Haben06 = Convert.ToString(Convert.ToDouble(CurrentRow(26), MyCulture))
                    StammKreditoren.Haben07 = Convert.ToString(Convert.ToDouble(CurrentRow(27), MyCulture))
                    StammKreditoren.Haben08 = Convert.ToString(Convert.ToDouble(CurrentRow(28), MyCulture))
                    StammKreditoren.Haben09 = Convert.ToString(Convert.ToDouble(CurrentRow(29), MyCulture))
                    StammKreditoren.Haben10 = Convert.ToString(Convert.ToDouble(CurrentRow(30), MyCulture))
                    StammKreditoren.Haben11 = Convert.ToString(Convert.ToDouble(CurrentRow(31), MyCulture))
                    StammKreditoren.Haben12 = Convert.ToString(Convert.ToDouble(CurrentRow(32), MyCulture))
                    StammKreditoren.Haben13 = Convert.ToString(Convert.ToDouble(CurrentRow(33), MyCulture))
                    StammKreditoren.Haben14 = Convert.ToString(Convert.ToDouble(CurrentRow(34), MyCulture))

                    StammKreditoren.EbSaldo = Convert.ToString(Convert.ToDouble(CurrentRow(35), MyCulture))

                    StammKreditoren.JvkzSoll = Math.Round(StammKreditoren.Soll01 + StammKreditoren.Soll02 + StammKreditoren.Soll03 + StammKreditoren.Soll04 + StammKreditoren.Soll05 + StammKreditoren.Soll06 _
                    + StammKreditoren.Soll07 + StammKreditoren.Soll08 + StammKreditoren.Soll09 + StammKreditoren.Soll10 + StammKreditoren.Soll11 + StammKreditoren.Soll12 + StammKreditoren.Soll13 + StammKreditoren.Soll14, 2)
                    StammKreditoren.JvkZHaben = Math.Round(StammKreditoren.Haben01 + StammKreditoren.Haben02 + StammKreditoren.Haben03 + StammKreditoren.Haben04 + StammKreditoren.Haben05 + StammKreditoren.Haben06 _
                    + StammKreditoren.Haben07 + StammKreditoren.Haben08 + StammKreditoren.Haben09 + StammKreditoren.Haben10 + StammKreditoren.Haben11 + StammKreditoren.Haben12 + StammKreditoren.Haben13 + StammKreditoren.Haben14, 2)

                    StammKreditoren.JahrBewegung = StammKreditoren.JvkzSoll + StammKreditoren.JvkZHaben

                    StammKreditoren.EndSaldo = Math.Round(StammKreditoren.EbSaldo + StammKreditoren.Soll01 + StammKreditoren.Soll02 + StammKreditoren.Soll03 + StammKreditoren.Soll04 + StammKreditoren.Soll05 + StammKreditoren.Soll06 _
                    + StammKreditoren.Soll07 + StammKreditoren.Soll08 + StammKreditoren.Soll09 + StammKreditoren.Soll10 + StammKreditoren.Soll11 + StammKreditoren.Soll12 + StammKreditoren.Soll13 + StammKreditoren.Soll14 _
                    + StammKreditoren.Haben01 + StammKreditoren.Haben02 + StammKreditoren.Haben03 + StammKreditoren.Haben04 + StammKreditoren.Haben05 + StammKreditoren.Haben06 _
                    + StammKreditoren.Haben07 + StammKreditoren.Haben08 + StammKreditoren.Haben09 + StammKreditoren.Haben10 + StammKreditoren.Haben11 + StammKreditoren.Haben12 + StammKreditoren.Haben13 + StammKreditoren.Haben14, 2)

                    ListeSaldenKreditoren.Add(StammKreditoren)
                End If
            Catch ex As Exception
                Dim Dialogresult As DialogResult
                ' OK skips this account, and Cancel ends the method before the sort.
                Dialogresult = MessageBox.Show("Fehler bei Konto: " & If(CurrentRow IsNot Nothing, CurrentRow(0), "") & vbNewLine & ex.Message, "Hinweis Saldenliste Kreditoren", MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                If Dialogresult = Windows.Forms.DialogResult.OK Then
                ElseIf Dialogresult = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End Try

        Next

        ' Same numeric re-sort, and a non-numeric KONTO is reported by OrdnerAuslesen.
        ListeSaldenKreditoren = (From SaldoKreditoren In ListeSaldenKreditoren Order By Convert.ToInt64(SaldoKreditoren.KONTO) Ascending Select SaldoKreditoren).ToList
    End Sub

    ''' <summary>
    ''' Looks up the bank details of one converted account in DtlAdressenBank and sets them on
    ''' the given customer or supplier.
    ''' </summary>
    Private Function KonverterBanken(ByVal KONTO As String, ByVal StammDebitoren As Personenkonto) As Object

        Dim DtlBank As DataTable

        ' DtlBank refers to the same DataTable as DtlAdressenBank, and nothing is copied.
        DtlBank = DtlAdressenBank

        ' Linear scan in table order. The first row whose column 0 equals KONTO wins, and Exit For
        ' ends the search, so for an account with a slot-1 line and a slot-2 line only the line
        ' read first is applied. Without a matching row, the master's bank fields stay as they
        ' were.
        For x As Integer = 0 To (DtlBank.Rows.Count() - 1)

            ' A master and its bank lines meet only when both numbers came out of the same
            ' conversion and widening steps.
            If KONTO = DtlBank.Rows(x).Item(0) Then
                ' DBNull cells are skipped, so only values present in the row overwrite the
                ' master's fields. The single spaces that a slot-1 line stores for slot 2 are not
                ' DBNull and are copied.
                If Not IsDBNull(DtlBank.Rows(x).Item(1)) Then
                    StammDebitoren.BANKNAME1 = DtlBank.Rows(x).Item(1)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(2)) Then
                    StammDebitoren.BANKKONTO1 = DtlBank.Rows(x).Item(2)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(3)) Then
                    StammDebitoren.BLZ1 = DtlBank.Rows(x).Item(3)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(4)) Then
                    StammDebitoren.IBAN1 = DtlBank.Rows(x).Item(4)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(5)) Then
                    StammDebitoren.SWIFT1 = DtlBank.Rows(x).Item(5)
                End If

                If Not IsDBNull(DtlBank.Rows(x).Item(6)) Then
                    StammDebitoren.BANKNAME2 = DtlBank.Rows(x).Item(6)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(7)) Then
                    StammDebitoren.BANKKONTO2 = DtlBank.Rows(x).Item(7)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(8)) Then
                    StammDebitoren.BLZ2 = DtlBank.Rows(x).Item(8)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(9)) Then
                    StammDebitoren.IBAN2 = DtlBank.Rows(x).Item(9)
                End If
                If Not IsDBNull(DtlBank.Rows(x).Item(10)) Then
                    StammDebitoren.SWIFT2 = DtlBank.Rows(x).Item(10)
                End If
                Exit For

            End If

        Next

    End Function


    ''' <summary>
    ''' Exports whatever the lists hold at the time of the call. Without a fresh OrdnerAuslesen, the
    ''' lists still carry the previous run's results.
    ''' </summary>
    Public Sub DateienErstellen()

        ' The export object comes from Factory.GetAusgabe for faktoren.ZalvoVo, so the current
        ' Faktoren decides which export receives the data.
        Dim Ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)

        ' Arguments are passed by position. Open items go as the combined ListeOffenePosten, and a
        ' new Kontenrahmen plus new empty lists fill the remaining parameters, for which this
        ' import reads nothing.
        Ausgabe.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, New List(Of TelroVo.Toolbox.Common.Parameter.Wirtschaftsgut), New List(Of TelroVo.Toolbox.Common.Parameter.Inventarentwicklung), New List(Of TelroVo.Toolbox.Common.Parameter.InventarBewegung), New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), New List(Of TelroVo.Toolbox.Common.Parameter.Mandantenstamm))
    End Sub


End Class
