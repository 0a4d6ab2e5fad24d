' Wraps three tool strip labels given at construction so callers can set each label's text through
' its own setter.
Imports System.Windows.Forms

Public Class StatusBarValues
    Private ReadOnly MyTsLabel1 As ToolStripLabel
    Private ReadOnly MyTsLabel2 As ToolStripLabel
    Private ReadOnly MyTsLabel3 As ToolStripLabel

    Public Sub New(ByRef TsLabel1 As ToolStripLabel,
                   ByRef TsLabel2 As ToolStripLabel,
                   ByRef TsLabel3 As ToolStripLabel)
        ' Stores the passed label objects themselves, not copies, so later setter calls change the
        ' text shown on the caller's own status strip.
        MyTsLabel1 = TsLabel1
        MyTsLabel2 = TsLabel2
        MyTsLabel3 = TsLabel3
    End Sub

    Public Function SetTsLabel1(ByVal value As String)
        MyTsLabel1.Text = value
    End Function

    Public Function SetTsLabel2(ByVal value As String)
        MyTsLabel2.Text = value
    End Function

    Public Function SetTsLabel3(ByVal value As String)
        MyTsLabel3.Text = value
    End Function

End Class
