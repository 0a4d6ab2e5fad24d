Imports System.IO
Imports System.Text


Public Class AboutForm

    ''' <summary>
    ''' Built from the current working directory, not the executable's folder, so the licence file
    ''' is found only when the program starts with that folder as its working directory.
    ''' </summary>
    Private ReadOnly PathLizenz As String = Directory.GetCurrentDirectory + "\Config\"
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Text = "Lizenz und Copyright"
        ImportLizenz()

        ' Copyright
        TxtIdee.Text = "Max Mustermann"
        TxtDoku.Text = "Erika Musterfrau"
        TxtCopyR1.Text = "(c) 2020-2022 by Solritia Dalnovik"
        TxtCopyR2.Text = "Software und Service GmbH"
        TxtCopyR3.Text = "Musterstraße 1"
        TxtCopyR4.Text = "12345 Musterstadt"
    End Sub

    Private Sub ImportLizenz()

        Dim Filename = "Lizenz.tko"
        Dim line As String
        Dim ListLizenz As New List(Of String)

        ' Versionsnummern
        Versionsnummern()

        ' If the file is missing, the customer fields stay empty and no message appears.
        If File.Exists(PathLizenz & Filename) Then

            Try
                ' The StreamReader allow us access the contents of a file
                Using reader As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(PathLizenz & Filename,
                                                                                            System.Text.Encoding.Default)
                    Do While reader.Peek() <> -1
                        line = reader.ReadLine()
                        ListLizenz.Add(FromBase64(line))
                    Loop
                    reader.Close()
                End Using

                ' The file needs at least five lines; fewer throws ArgumentOutOfRangeException,
                ' and an invalid Base64 line throws FormatException. Either one is caught below.
                TxtKundenNummer.Text = ListLizenz(0)
                TxtName1.Text = ListLizenz(1)
                TxtName2.Text = ListLizenz(2)
                TxtStrasse.Text = ListLizenz(3)
                TxtPlzOrt.Text = ListLizenz(4)

            Catch ex As Exception
                MsgBox(ex.StackTrace)
            End Try

        End If

    End Sub

    Private Function FromBase64(ByVal sText As String) As String
        Dim decbuff() As Byte = System.Convert.FromBase64String(sText)
        ' Uses Encoding.Default, the same encoding used to open the file.
        Return System.Text.Encoding.Default.GetString(decbuff)
    End Function

    Private Sub Versionsnummern()

        Dim exeInfo As System.IO.FileInfo
        ' The build date is the last write time of the executable, named after the assembly, in
        ' the application folder.
        exeInfo = Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe"))
        TxtVersion.Text = My.Application.Info.Version.ToString
        TxtStand.Text = exeInfo.LastWriteTime.ToShortDateString
    End Sub

End Class
