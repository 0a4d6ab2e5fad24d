' Declares the designer-generated partial Form1 and its instance fields: an AddBOManager, a list
' of RwFibuWJ records, six String settings and an Encoding.
Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports addisonbasics
Imports System.Text
Imports TelroVo.Toolbox.DesktopTools.AdExport


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Mybom As addisonbasics.AddBOManager


    Private Liste_wirtschaftsjahre As List(Of afibu.RwFibuWJ)


    ''' <summary>
    ''' All six String fields start as Nothing until assigned, as does Enc.
    ''' </summary>
    Private PathExport, Delimiter, FileExtension, EncodingFormatParameter, Zeit, MandantenNummerExport As String

    Private Enc As Encoding

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

End Class
