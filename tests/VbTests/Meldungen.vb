Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Test helper for forms that show modal message boxes: a WinForms timer, which the modal loop of
''' MessageBox.Show keeps running, closes every open message box and records its text. Also reads
''' the Friend controls of a form by name.
''' </summary>
Public Class Meldungen
    Implements IDisposable

    Public ReadOnly Texte As New List(Of String)
    Private ReadOnly Uhr As New Timer With {.Interval = 200}
    Private Shared ReadOnly BoxTyp As Type = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)

    Public Sub New()
        AddHandler Uhr.Tick, AddressOf Schliessen
        Uhr.Start()
    End Sub

    Private Sub Schliessen(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType() Is BoxTyp Then
                Texte.Add(CStr(BoxTyp.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            End If
        Next
    End Sub

    Public Shared Function Feld(Of T)(form As Object, name As String) As T
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Uhr.Stop()
        Uhr.Dispose()
    End Sub
End Class
