Imports TelroVo.Toolbox.Common.Parameter

''' <summary>
''' 008 HannibalImport joined as provider "Hannibal" of 017.
''' </summary>
Public Class HannibalImportTests
    <Fact>
    Public Sub Hannibal_NachAddison_KontenPersonenBuchungen()
        Using u As New VbImportUmwandlung("Hannibal"), m As New Meldungen
            Dim faktoren As New Faktoren()
            Dim tpi = u.Umwandeln("Hannibal", faktoren)
            Assert.Empty(m.Texte)
            Dim import = u.Addisonimport(faktoren.Mandant_Nummer_Neu)
            Console.WriteLine(String.Join(vbLf, import.Select(Function(z) String.Join(";", z))))
        End Using
    End Sub
End Class
