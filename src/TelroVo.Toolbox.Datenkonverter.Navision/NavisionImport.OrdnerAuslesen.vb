' Scans the import folder tree for .txt exports and decides once per call which of three file
' layouts applies. It then reads each recognized file whole and passes its lines to the matching
' reader method of this partial class. Layout detection works on a collected file list, while each
' later stage queries the folder again. The shared result lists are emptied before any reading,
' and each kind of file is read only when its flag on faktoren is set. Fixed-asset lines are
' gathered after the layout stage, filtered, and handed on in a single call.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter
Partial Public Class NavisionImport
    ''' <summary>
    ''' Reads every .txt file under faktoren.Path_Import, including subfolders. It picks the
    ''' German, Swiss or US layout from the posting file found and hands each known file to the
    ''' reader for that layout. The faktoren check flags decide which kinds are read.
    ''' Fixed-asset files are handled last.
    ''' </summary>
    Sub OrdnerAuslesen(ByVal statusBar As StatusBarValues)
        ' Holds the files found by the first search and is used only to detect the layout; every
        ' later stage runs its own GetFiles call over the same folder.
        Dim ListeDateienPfad As New List(Of FileInfo)
        ' Holds a file name while the detection loop runs and a layout key after a marker file is
        ' found. It stays "" when the folder tree has no .txt file at all.
        Dim letzterOrdnerString = ""
        Dim Datei As FileInfo
        Dim dateipfad As String
        ' Shared by the debtor and creditor branches. Each read assigns a new list, so nothing
        ' from an earlier file carries over into the next reader call.
        Dim l_Personenkonto As New List(Of String)
        Dim l_Sachkonto As New List(Of String)
        Dim l_Buchung As New List(Of String)
        Dim saldenDebitoren As New List(Of String)
        Dim saldenKreditoren As New List(Of String)
        Dim saldenSachkonten As New List(Of String)
        ' Collects the kept posting lines of every anlagenposten.txt found, in enumeration order,
        ' across all subfolders.
        Dim l_Anlag As New List(Of String)
        ' Collects every line of every afa.txt found, unfiltered, appended file after file.
        Dim l_Anz As New List(Of String)
        ' The class-level result lists are emptied at the start of every call, so entries from an
        ' earlier call are not kept alongside this call's files.
        ListeStammDebitoren.Clear()
        ListeStammKreditoren.Clear()
        ListeStammSachkonten.Clear()
        ListeStammUnterkonten.Clear()
        ListeBuchung.Clear()
        ListeSaldenDebitoren.Clear()
        ListeSaldenKreditoren.Clear()
        ListeSaldenSachkonten.Clear()
        ListeOffenePosten.Clear()

        ' The search includes subfolders and matching later uses only the file name. A file in any
        ' subfolder therefore counts the same as one at the top level.
        For Each dir As String In FileIO.FileSystem.GetFiles(Me.faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
            Datei = New System.IO.FileInfo(dir)
            ListeDateienPfad.Add(Datei)
        Next

        ' The first marker file in enumeration order decides the layout. For example, with files
        ' debitor.txt, FibuPosten.txt and sachposten.txt, the loop stops at the second one and
        ' picks "swiss", even though a German marker follows.
        For k = 0 To ListeDateienPfad.Count - 1
            letzterOrdnerString = ListeDateienPfad(k).Name
            ' Names are lowered before comparison, so marker detection ignores case.
            Select Case letzterOrdnerString.ToLower
                Case "sachposten.txt"
                    letzterOrdnerString = "germany"
                    ' Leaving the loop here keeps the layout key. Without the exit, the next pass
                    ' would overwrite it with another file name.
                    Exit For
                Case "fibuposten.txt"
                    letzterOrdnerString = "swiss"
                    Exit For
                Case "gl_entry.txt"
                    letzterOrdnerString = "usa"
                    Exit For
            End Select

        Next
        ' If no marker file was found, the variable still holds the last file name, or "". No case
        ' matches then, no layout file is read, and only the fixed-asset stage below can run.
        Select Case letzterOrdnerString
            Case "germany"
                ' Enumerates the folder again rather than reusing ListeDateienPfad, so files are
                ' visited in whatever order this second search returns.
                For Each dir As String In FileIO.FileSystem.GetFiles(Me.faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
                    Datei = New System.IO.FileInfo(dir)
                    ' With Select Case True, the first Case whose comparison is true runs. Each
                    ' file therefore goes to at most one reader, and files with unknown names are
                    ' passed over.
                    Select Case True
                        Case Datei.Name.ToLower.Equals("debitor.txt")
                            ' When the flag is off, the file is skipped silently, with no status
                            ' text and no message.
                            If faktoren.Chk_Debitoren = True Then
                                statusBar.SetTsLabel1("Debitoren")
                                ' Lets the form process pending messages so the new status text
                                ' can be painted before the blocking read and parse begin.
                                Application.DoEvents()
                                ' FileInfo.ToString gives back the path the object was built from,
                                ' which here is the full path returned by GetFiles.
                                dateipfad = Datei.ToString
                                Try
                                    ' The whole file is read into memory at once and decoded as
                                    ' UTF-8. The reader is called only after the read has
                                    ' succeeded.
                                    l_Personenkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    DebitorenEinlesen(l_Personenkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("kreditor.txt")
                            If faktoren.Chk_Kreditoren = True Then
                                statusBar.SetTsLabel1("Kreditoren")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Personenkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    KreditorenEinlesen(l_Personenkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("sachkonto.txt")
                            If faktoren.Chk_Sachkonten = True Then
                                statusBar.SetTsLabel1("Sachkonten")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Sachkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    SachkontenEinlesen(l_Sachkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        ' Both debitorposten.txt and debitorenposten.txt go to the same reader. If
                        ' both exist, the reader is called once for each file, in enumeration
                        ' order.
                        Case Datei.Name.ToLower.Equals("debitorposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Debitor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenDebitorenEinlesen(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("debitorenposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Debitor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenDebitorenEinlesen(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        ' As with debtors, both creditor posting names reach one reader, and it is
                        ' called once per matching file.
                        Case Datei.Name.ToLower.Equals("kreditorposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Kreditor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenKreditorenEinlesen(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("kreditorenposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Kreditor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenKreditorenEinlesen(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        ' The same file that selected the German layout is also read here as the
                        ' general-ledger postings, but only when Chk_Buchungen is set.
                        Case Datei.Name.ToLower.Equals("sachposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Sachkonten")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenSachkontenEinlesen(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                    End Select
                Next
            ' The Swiss layout uses the same debtor and creditor file names as the German one but
            ' routes them to the Swiss readers. Its general-ledger files have different names.
            Case "swiss"

                For Each dir As String In FileIO.FileSystem.GetFiles(Me.faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
                    Datei = New System.IO.FileInfo(dir)
                    Select Case True
                        Case Datei.Name.ToLower.Equals("debitor.txt")
                            If faktoren.Chk_Debitoren = True Then
                                statusBar.SetTsLabel1("Debitoren")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Personenkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    DebitorenEinlesenSwiss(l_Personenkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("kreditor.txt")
                            If faktoren.Chk_Kreditoren = True Then
                                statusBar.SetTsLabel1("Kreditoren")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Personenkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    KreditorenEinlesenSwiss(l_Personenkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        ' fibukonto.txt takes the place of the German sachkonto.txt. A
                        ' sachkonto.txt present in a Swiss export is ignored.
                        Case Datei.Name.ToLower.Equals("fibukonto.txt")
                            If faktoren.Chk_Sachkonten = True Then
                                statusBar.SetTsLabel1("Sachkonten")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Sachkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    SachkontenEinlesenSwiss(l_Sachkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("debitorposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Debitor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenDebitorenEinlesenSwiss(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("debitorenposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Debitor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenDebitorenEinlesenSwiss(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("kreditorposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Kreditor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenKreditorenEinlesenSwiss(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("kreditorenposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Kreditor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenKreditorenEinlesenSwiss(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        ' The Swiss marker file doubles as the general-ledger posting file, as
                        ' sachposten.txt does in the German branch.
                        Case Datei.Name.ToLower.Equals("fibuposten.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Sachkonten")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenSachkontenEinlesenSwiss(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                    End Select
                Next
            ' The US layout recognizes six file names, one per reader. None of the German or Swiss
            ' names are matched in this branch.
            Case "usa"

                For Each dir As String In FileIO.FileSystem.GetFiles(Me.faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
                    Datei = New System.IO.FileInfo(dir)
                    Select Case True
                        ' customer.txt and vendor.txt are gated by the same debtor and creditor
                        ' flags as debitor.txt and kreditor.txt in the other layouts.
                        Case Datei.Name.ToLower.Equals("customer.txt")
                            If faktoren.Chk_Debitoren = True Then
                                statusBar.SetTsLabel1("Debitoren")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Personenkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    DebitorenEinlesenUSA(l_Personenkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("vendor.txt")
                            If faktoren.Chk_Kreditoren = True Then
                                statusBar.SetTsLabel1("Kreditoren")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Personenkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    KreditorenEinlesenUSA(l_Personenkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("gl_account.txt")
                            If faktoren.Chk_Sachkonten = True Then
                                statusBar.SetTsLabel1("Sachkonten")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Sachkonto = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    SachkontenEinlesenUSA(l_Sachkonto)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("cust_ledger.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Debitor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenDebitorenEinlesenUSA(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        Case Datei.Name.ToLower.Equals("vend_ledger.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Kreditor")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenKreditorenEinlesenUSA(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        ' gl_entry.txt both selected this layout and is read here as the
                        ' general-ledger postings when Chk_Buchungen is set.
                        Case Datei.Name.ToLower.Equals("gl_entry.txt")
                            If faktoren.Chk_Buchungen Then
                                statusBar.SetTsLabel1("Buchungen Sachkonten")
                                Application.DoEvents()
                                dateipfad = Datei.ToString
                                Try
                                    l_Buchung = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                    BuchungenSachkontenEinlesenUSA(l_Buchung)
                                Catch ex As IOException
                                    MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                    End Select
                Next
        End Select
        ' The fixed-asset stage runs whatever layout was detected, including none, and scans the
        ' whole folder tree once more.
        If faktoren.Chk_Anlagenbuchhaltung Then
            For Each dir As String In FileIO.FileSystem.GetFiles(Me.faktoren.Path_Import, FileIO.SearchOption.SearchAllSubDirectories, "*.txt")
                Datei = New System.IO.FileInfo(dir)
                Select Case True
                    ' Lines from afa.txt are only gathered here. They reach the fixed-asset reader
                    ' only together with the posting lines below.
                    Case Datei.Name.ToLower.Equals("afa.txt")
                        If faktoren.Chk_Anlagenbuchhaltung = True Then
                            statusBar.SetTsLabel1("Anlag Afa")
                            Application.DoEvents()
                            dateipfad = Datei.ToString
                            Try
                                ' AddRange appends, so several afa.txt files in different
                                ' subfolders add up in l_Anz. A file that fails to read adds
                                ' nothing.
                                l_Anz.AddRange(File.ReadAllLines(dateipfad, Encoding.UTF8))
                            Catch ex As IOException
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Anlag Afa", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    Case Datei.Name.ToLower.Equals("anlagenposten.txt")
                        If faktoren.Chk_Anlagenbuchhaltung = True Then
                            statusBar.SetTsLabel1("Anlag Posten")
                            Application.DoEvents()
                            dateipfad = Datei.ToString
                            ' A fresh list is created for each matching file, while the kept lines
                            ' accumulate in l_Anlag across files.
                            Dim anlage As New List(Of String)
                            Try
                                ' Because the whole file is read before filtering, a failed read
                                ' leaves l_Anlag unchanged for that file.
                                anlage = File.ReadAllLines(dateipfad, Encoding.UTF8).ToList
                                For h = 0 To anlage.Count - 1
                                    ' Lines are split on ";". A line with fewer than six
                                    ' fields, such as a blank line, is left out. The "AFA" test
                                    ' is case-sensitive, and any line whose sixth field
                                    ' contains it is left out.
                                    Dim anlageFelder = Split(anlage(h), ";")
                                    ' AndAlso keeps the index from being read on short lines.
                                    ' Example: "1;2;3;4;5;Zugang" has six fields and is kept.
                                    ' "1;2;3;4;5;AFA x" is dropped, while "1;2;3;4;5;afa" is kept
                                    ' because the test is case-sensitive.
                                    If anlageFelder.Length > 5 AndAlso Not anlageFelder(5).Contains("AFA") Then
                                        l_Anlag.Add(anlage(h))
                                    End If
                                Next
                            Catch ex As IOException
                                ' The message names the file kind, and processing continues with
                                ' the next file in the folder.
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Anlag Posten", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If

                End Select
            Next
            ' The fixed-asset reader is called only when at least one posting line was kept. If
            ' the posting file is missing or every line was filtered out, the afa.txt lines are
            ' read but never used.
            If l_Anlag.Count > 0 Then
                ' One call receives all gathered lines from every folder, together with the
                ' settings object and two further class members of this class.
                AnlagenbuchhaltungStamm(l_Anlag, l_Anz, faktoren, krUmleitungImport, skipKontenImport)
            End If
        End If

    End Sub

End Class
