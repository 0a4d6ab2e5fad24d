Imports TelroVo.Toolbox.Common.Parameter
Public Class ZzDump
    <Theory>
    <InlineData("Beos", "AS400-Beos")>
    Public Sub Dump(daten As String, name As String)
        Using u As New VbImportUmwandlung(daten), m As New Meldungen
            Dim faktoren As New Faktoren()
            Dim tpi = u.Umwandeln(name, faktoren)
            Console.WriteLine("MELDUNGEN: " & String.Join(" | ", m.Texte))
            For Each f In Directory.GetFiles(u.Export, "*", SearchOption.AllDirectories)
                Console.WriteLine("=== " & f)
                Console.WriteLine(File.ReadAllText(f, System.Text.Encoding.GetEncoding(1252)))
            Next
        End Using
    End Sub
End Class
