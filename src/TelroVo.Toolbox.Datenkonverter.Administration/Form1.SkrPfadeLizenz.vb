' Loads the SKR variant table from a text file in the licence folder, reads the saved import and
' export paths into the path text boxes, and writes the customer licence data either line by line
' through ToBase64 or as plain text. SkrImport fills the form-level DtlSkr table and binds it to
' DgvSkr, ImportPfadangaben sets PathImport and PathExport, and ExportLizenzTko reads the customer
' text boxes and the two encoding checkboxes. Each routine catches its own exceptions and shows a
' message box instead of passing them on.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports TelroVo.Toolbox.Common.Parameter.ParameterData

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Rebuilds DtlSkr from the SKR file on each call; rows are cleared first, so calling it again
    ''' replaces the rows instead of adding to them.
    ''' </summary>
    Private Sub SkrImport()

        Dim Zeile As String
        Dim ks_Skr, ks_FordLL, ks_VerbLL, ks_SvSach, ks_SvDeb, ks_SvKred As String
        Dim ks_Verrechkto, ks_DiffSachkto, ks_DiffDebkto, ks_DiffKredkto As String
        Dim ks_AltSvSach1, ks_AltSvDeb1, ks_AltSvKred1, ks_SachktoVon, ks_SachktoBis As String
        Dim ks_DebitorVon, ks_DebitorBis, ks_KreditorVon, ks_KreditorBis As String
        Dim ks_OpDebitoren, ks_OpKreditoren, ks_OpSachkonten As String
        Dim ks_AltSvSach2, ks_AltSvDeb2, ks_AltSvKred2 As String
        Dim ks_Sachkto4, ks_Sachkto5, ks_Sachkto6, ks_Sachkto7, ks_Sachkto8, ks_Sachkto9, ks_Sachkto10 As String

        ' Collects every line of the file first, so that parsing only starts once the whole file
        ' has been read in one of the two ways below.
        Dim Zeilen As New List(Of String)

        'Datentabelle SKR-Varianten laden
        '----------------------------------------------------
        DtlSkr.Rows.Clear()
        ' The schema is added only once, because the column check stops a second call from adding
        ' duplicate columns. The order of the 32 columns must match the field order V(0) to V(31)
        ' used in Rows.Add below.
        If Not DtlSkr.Columns.Contains("Skr") Then
            With DtlSkr
                .Columns.Add("Skr", Type.GetType("System.String"))
                .Columns.Add("FordLL", GetType(Double))
                .Columns.Add("VerbLL", GetType(Double))
                .Columns.Add("SvSach", GetType(Double))
                .Columns.Add("SvDeb", GetType(Double))
                .Columns.Add("SvKred", GetType(Double))
                .Columns.Add("Verrechkto", GetType(Double))
                .Columns.Add("DiffSachkto", GetType(Double))
                .Columns.Add("DiffDebkto", GetType(Double))
                .Columns.Add("DiffKredkto", GetType(Double))
                .Columns.Add("AltSvSach1", GetType(Double))
                .Columns.Add("AltSvDeb1", GetType(Double))
                .Columns.Add("AltSvKred1", GetType(Double))
                .Columns.Add("SachktoVon", Type.GetType("System.String"))
                .Columns.Add("SachktoBis", Type.GetType("System.String"))
                .Columns.Add("DebitorVon", Type.GetType("System.String"))
                .Columns.Add("DebitorBis", Type.GetType("System.String"))
                .Columns.Add("KreditorVon", Type.GetType("System.String"))
                .Columns.Add("KreditorBis", Type.GetType("System.String"))
                .Columns.Add("OpDebitoren", GetType(Double))
                .Columns.Add("OpKreditoren", GetType(Double))
                .Columns.Add("OpSachkonten", GetType(Double))
                .Columns.Add("AltSvSach2", GetType(Double))
                .Columns.Add("AltSvDeb2", GetType(Double))
                .Columns.Add("AltSvKred2", GetType(Double))
                .Columns.Add("Sachkto 4", Type.GetType("System.String"))
                .Columns.Add("Sachkto 5", Type.GetType("System.String"))
                .Columns.Add("Sachkto 6", Type.GetType("System.String"))
                .Columns.Add("Sachkto 7", Type.GetType("System.String"))
                .Columns.Add("Sachkto 8", Type.GetType("System.String"))
                .Columns.Add("Sachkto 9", Type.GetType("System.String"))
                .Columns.Add("Sachkto 10", Type.GetType("System.String"))
            End With
        End If

        Dim col As DataGridViewColumn
        Try
            Try
                ' First attempt passes each line through FromBase64; if that throws for any line,
                ' the Catch reads the file again and takes the lines as they stand.
                Using sr As StreamReader = OpenTextFileReader(Path.Combine(PathLizenz, DateiSKR), Encoding.Default)
                    Do While Not sr.Peek() = -1
                        Zeile = sr.ReadLine
                        Zeilen.Add(FromBase64(Zeile))
                    Loop
                    sr.Close()
                End Using
            Catch ex As Exception
                ' A failure here is not caught by this inner Try and goes to the outer Catch,
                ' which shows the invalid-file message.
                Using sr As StreamReader = OpenTextFileReader(Path.Combine(PathLizenz, DateiSKR), Encoding.Default)
                    Do While Not sr.Peek() = -1
                        Zeile = sr.ReadLine
                        Zeilen.Add(Zeile)
                    Loop
                    sr.Close()
                End Using
            End Try

            ' Starts at index 1, so the first line of the file is never loaded as a row. A file
            ' with only one line gives an empty table.
            For n As Long = 1 To Zeilen.Count - 1
                ' Each line must have at least 32 semicolon-separated fields. With fewer fields,
                ' V(31) or an earlier index throws, the outer Catch shows the message, and the
                ' rows added so far stay in DtlSkr.
                Dim V As String() = Split(Zeilen.Item(n), ";")
                ks_Skr = V(0)
                ks_FordLL = V(1)
                ks_VerbLL = V(2)
                ks_SvSach = V(3)
                ks_SvDeb = V(4)
                ks_SvKred = V(5)
                ks_Verrechkto = V(6)
                ks_DiffSachkto = V(7)
                ks_DiffDebkto = V(8)
                ks_DiffKredkto = V(9)
                ks_AltSvSach1 = V(10)
                ks_AltSvDeb1 = V(11)
                ks_AltSvKred1 = V(12)
                ks_SachktoVon = V(13)
                ks_SachktoBis = V(14)
                ks_DebitorVon = V(15)
                ks_DebitorBis = V(16)
                ks_KreditorVon = V(17)
                ks_KreditorBis = V(18)
                ks_OpDebitoren = V(19)
                ks_OpKreditoren = V(20)
                ks_OpSachkonten = V(21)
                ks_AltSvSach2 = V(22)
                ks_AltSvDeb2 = V(23)
                ks_AltSvKred2 = V(24)
                ks_Sachkto4 = V(25)
                ks_Sachkto5 = V(26)
                ks_Sachkto6 = V(27)
                ks_Sachkto7 = V(28)
                ks_Sachkto8 = V(29)
                ks_Sachkto9 = V(30)
                ks_Sachkto10 = V(31)

                ' The values are passed as strings. The DataTable converts them into the Double
                ' columns, for example "1400" for FordLL becomes 1400.0, while a non-numeric value
                ' such as "" throws and ends the import through the outer Catch.
                DtlSkr.Rows.Add(ks_Skr, ks_FordLL, ks_VerbLL, ks_SvSach, ks_SvDeb, ks_SvKred, ks_Verrechkto, _
                                ks_DiffSachkto, ks_DiffDebkto, ks_DiffKredkto, ks_AltSvSach1, ks_AltSvDeb1, _
                                ks_AltSvKred1, ks_SachktoVon, ks_SachktoBis, ks_DebitorVon, ks_DebitorBis, _
                                ks_KreditorVon, ks_KreditorBis, ks_OpDebitoren, ks_OpKreditoren, ks_OpSachkonten, _
                                ks_AltSvSach2, ks_AltSvDeb2, ks_AltSvKred2, ks_Sachkto4, ks_Sachkto5, ks_Sachkto6, _
                                ks_Sachkto7, ks_Sachkto8, ks_Sachkto9, ks_Sachkto10)
            Next

            DgvSkr.DataSource = DtlSkr

            ' Column 0 is the Skr key. It is kept narrow and frozen so it stays visible while the
            ' other 31 columns scroll horizontally.
            With DgvSkr
                .Columns(0).Width = 40
                .Columns(0).Frozen = True
                .BorderStyle = BorderStyle.None
            End With

            ' Sorting is switched off on every grid column, so the grid keeps the order of the
            ' file.
            For Each col In DgvSkr.Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        Catch ex As Exception
            MessageBox.Show("Ungültige Datei " & vbNewLine & vbNewLine & DateiSKR & vbNewLine & _
                            vbNewLine & "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Reads the path file from PathToolBoxData. When the file is missing, the text boxes fall back
    ''' to the defaults in the Else branch and PathImport and PathExport are left unchanged.
    ''' </summary>
    Private Sub ImportPfadangaben()

        Dim Zeile As String
        Dim Zeilen As New List(Of String)

        'Datei PfadAustausch einlesen ab Begin
        '------------------------------------------------------------------------
        If File.Exists(Path.Combine(PathToolBoxData, DateiPfadangaben)) Then
            Try
                Using sr As StreamReader = OpenTextFileReader(Path.Combine(PathToolBoxData, DateiPfadangaben), Encoding.Default)
                    Do While Not sr.Peek() = -1
                        Zeile = sr.ReadLine
                        Zeilen.Add(Zeile)
                    Loop
                    sr.Close()
                End Using
                PathImport = Zeilen(0)
                PathExport = Zeilen(1)
                TxtPathImport.Text = PathImport
                TxtPathExport.Text = PathExport
                ' An empty second line shows PathExportStandard in the box while PathExport itself
                ' stays empty, so the variable and the text box can differ.
                If PathExport = "" = True Then
                    TxtPathExport.Text = PathExportStandard
                Else
                    TxtPathExport.Text = PathExport
                End If
                ' The Daten folder under PathInstallation is always shown, whether the path file
                ' exists or not; the other two boxes are cleared in both branches.
                TxtPPathAddisonDaten.Text = Path.Combine(PathInstallation, "Daten")
                TxtPPathAkteDaten.Text = ""
                TxtPathHannibalIDaten.Text = ""
            Catch ex As Exception
                MessageBox.Show("Ungültige Datei " & vbNewLine & vbNewLine & DateiPfadangaben & vbNewLine & _
                                vbNewLine & "Bitte wenden Sie sich an den TelroVo Support", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        Else
            TxtPathImport.Text = ""
            TxtPathExport.Text = PathExportStandard
            TxtPPathAddisonDaten.Text = Path.Combine(PathInstallation, "Daten")
            TxtPPathAkteDaten.Text = ""
            TxtPathHannibalIDaten.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Writes the customer data from the five text boxes as five lines. Both checkboxes are checked
    ''' on their own, so one, both or neither of the two files may be written.
    ''' </summary>
    Private Sub ExportLizenzTko()

        ' Only DateiLizenz is checked for the read-only flag; answering No ends the routine before
        ' any file is written.
        If File.Exists(Path.Combine(PathLizenz, DateiLizenz)) AndAlso My.Computer.FileSystem.GetFileInfo(Path.Combine(PathLizenz, DateiLizenz)).IsReadOnly = True Then
            Select Case MessageBox.Show("Die Datei ist schreibgeschützt. " & _
                                    "Wollen Sie die Datei dennoch überschreiben?", _
                                    "Hinweis DateiLizenz", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                Case DialogResult.Yes
                    ' Setting the attributes to Normal removes the read-only flag and any other
                    ' attributes, so the writer below can overwrite the file.
                    File.SetAttributes((Path.Combine(PathLizenz, DateiLizenz)), FileAttributes.Normal)
                Case DialogResult.No
                    Exit Sub
            End Select
        End If

        Dim KundenNr As String = TxtKundenNr.Text
        Dim KundenName1_Administrator As String = TxtName1.Text
        Dim KundenName2 As String = TxtName2.Text
        Dim KundenStrasse As String = TxtStrasse.Text
        Dim KundenPlzOrt As String = TxtPlzOrt.Text

        Try

            'Datei Lizenz erzeugen (verschlüsselt)

            If ChkVerschluesseltJa.Checked = True Then
                ' Append is False, so an existing DateiLizenz is replaced. Each line is a separate
                ' ToBase64 result in the order customer number, name 1, name 2, street, postcode
                ' and city.
                Using sw As StreamWriter = OpenTextFileWriter(Path.Combine(PathLizenz, DateiLizenz), False, Encoding.Default)
                    sw.WriteLine(ToBase64(KundenNr))
                    sw.WriteLine(ToBase64(KundenName1_Administrator))
                    sw.WriteLine(ToBase64(KundenName2))
                    sw.WriteLine(ToBase64(KundenStrasse))
                    sw.WriteLine(ToBase64(KundenPlzOrt))
                    sw.Close()
                End Using
            End If

            'Datei Lizenz erzeugen (unverschlüsselt)

            If ChkVerschluesseltNein.Checked = True Then
                ' The plain-text version goes to a separate file, ExportdateiLizenz_FREI, with the
                ' same five lines in the same order and also overwriting any existing file.
                Using sw As StreamWriter = OpenTextFileWriter(Path.Combine(PathLizenz, ExportdateiLizenz_FREI), False, Encoding.Default)
                    sw.WriteLine(KundenNr)
                    sw.WriteLine(KundenName1_Administrator)
                    sw.WriteLine(KundenName2)
                    sw.WriteLine(KundenStrasse)
                    sw.WriteLine(KundenPlzOrt)
                    sw.Close()
                End Using
            End If

        Catch ex As Exception
            ' Any write error, such as a missing folder or denied access, is shown only as the
            ' exception text, and nothing is retried.
            MessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
