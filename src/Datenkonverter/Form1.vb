' Partial Windows Forms class that holds the form's state: a String, two Boolean flags and a Long,
' references to parameter, Kontenrahmen, third-party and Faktoren import objects, and a text box
' with its label.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.ComponentModel
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	Private _Umgebung As String
	Private _Abbruchwert As Boolean
	Private _MandantenNummerDorrinex As Long
	Private _SkipKontenStandard As Boolean

#Region "Objekte"
	Private parameterImport As ParameterImport

	Private kontenrahmen As Kontenrahmen

	'Die benötigten ThirdPartyProvider Import Klassen liegen in einer separaten DLL
	Private thirdPartyProvidersImport As ThirdPartyProvidersImport

	Private faktoren As Faktoren

#End Region

	'Wird vom Windows Form-Designer benötigt.
	Private components As System.ComponentModel.IContainer

	''' <summary>
	''' WithEvents lets methods in other parts of this partial class handle this text box's events
	''' through Handles clauses.
	''' </summary>
	Friend WithEvents TxtSkrNeuDorrinex As System.Windows.Forms.TextBox
	Friend WithEvents LblSkrNeuDorrinex As System.Windows.Forms.Label

End Class ' Form1
