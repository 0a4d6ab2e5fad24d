' Declares the controls of an administration window as fields of a designer-generated partial form
' class. Each control field is declared WithEvents, so a method of this class can handle its
' events with a Handles clause. Assigning a new control to such a field moves those handlers from
' the old instance to the new one. Friend access lets other code in the same assembly read and set
' these controls directly, so renaming a field breaks every such caller as well as the designer.
Imports TelroVo.Toolbox.DesktopTools.Parameter

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Nur für Datagridview

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TxtAutoIndiv1 As System.Windows.Forms.TextBox
    Friend WithEvents ChkBoxAutoIndiv8 As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBoxAutoIndiv7 As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBoxAutoIndiv6 As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBoxAutoIndiv5 As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBoxAutoIndiv4 As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBoxAutoIndiv3 As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBoxAutoIndiv2 As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Unlike radio buttons, these eight checkboxes do not exclude one another, so any combination,
    ''' from none to all eight, can be checked at once.
    ''' </summary>
    Friend WithEvents ChkBoxAutoIndiv1 As System.Windows.Forms.CheckBox
    Friend WithEvents TabPageProgramme As TabPage
    Friend WithEvents GroupBoxAdminProgramme As GroupBox
    Friend WithEvents ChkBoxProgrammIndividual As CheckBox
    Friend WithEvents ChkBoxProgrammAnlag As CheckBox
    Friend WithEvents ChkBoxProgrammLohn As CheckBox
    Friend WithEvents ChkBoxProgrammKost As CheckBox
    Friend WithEvents ChkBoxProgrammFibu As CheckBox
    Friend WithEvents ChkBoxProgrammMandant As CheckBox
    Friend WithEvents TxtStand As TextBox
    Friend WithEvents TxtVersion As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    ''' <summary>
    ''' These ten year options act as one exclusive choice only while all ten share the same parent
    ''' container. Moving one into another group box lets it be checked together with another.
    ''' </summary>
    Friend WithEvents OptAdminWjAktuell4 As RadioButton
    Friend WithEvents OptAdminWjAktuell3 As RadioButton
    Friend WithEvents OptAdminWjAktuell2 As RadioButton
    Friend WithEvents OptAdminWjAktuell1 As RadioButton
    Friend WithEvents OptAdminWjAktuell0 As RadioButton
    Friend WithEvents OptAdminWjAktuell9 As RadioButton
    Friend WithEvents OptAdminWjAktuell8 As RadioButton
    Friend WithEvents OptAdminWjAktuell7 As RadioButton
    Friend WithEvents OptAdminWjAktuell6 As RadioButton
    Friend WithEvents OptAdminWjAktuell5 As RadioButton
    Friend WithEvents GroupBoxAutoJahre As GroupBox
    Friend WithEvents BtnMandantSaveFile As Button
    Friend WithEvents BtnMandantLoadFile As Button
    Friend WithEvents TxtMandantLoadFile As TextBox
    Friend WithEvents LblUebMandantLoadFile As Label
    Friend WithEvents GroupBoxPfade As GroupBox
    Friend WithEvents GroupBoxPfadeReplace As GroupBox
    Friend WithEvents BtnReplace As Button
    Friend WithEvents TxtPfadeErsetze As TextBox
    Friend WithEvents Label164 As Label
    Friend WithEvents TxtPfadeSuche As TextBox
    Friend WithEvents Label163 As Label
    Friend WithEvents GroupBoxMandantenAutomatik As GroupBox
    ''' <summary>
    ''' The four export checkboxes are independent, so several export formats can be selected
    ''' together or none at all.
    ''' </summary>
    Friend WithEvents ChkExportXml As CheckBox
    Friend WithEvents ChkExportSql As CheckBox
    Friend WithEvents ChkExportSap As CheckBox
    Friend WithEvents ChkExportJson As CheckBox
    Friend WithEvents CbxFormatEncoding As ComboBox
    Friend WithEvents GrpExportStandard As GroupBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TxtPathExportStandard As TextBox
    Friend WithEvents TxtExportMandantStandard As TextBox
    ''' <summary>
    ''' ChkBoxManAusgezifferteOP and ChkBoxAutoAusgezifferteOP are separate checkboxes, so the two
    ''' settings can be checked or cleared independently of each other.
    ''' </summary>
    Friend WithEvents ChkBoxManAusgezifferteOP As CheckBox
    Friend WithEvents ChkBoxAutoAusgezifferteOP As CheckBox
    Friend WithEvents grpKostAufteilung As GroupBox
    ''' <summary>
    ''' Windows Forms groups radio buttons by parent container, so these two options act as one
    ''' exclusive choice only while they share a parent. Declaring grpKostAufteilung here does not
    ''' place them inside it.
    ''' </summary>
    Friend WithEvents optKostauftKost2 As RadioButton
    Friend WithEvents optKostauftKost1 As RadioButton
    Friend WithEvents GroupBox1 As GroupBox
    ''' <summary>
    ''' The yes/no timestamp pair follows the same rule. Checking one clears the other only within a
    ''' common parent, so both must stay in one container to give a single answer.
    ''' </summary>
    Friend WithEvents OptTimestampJa As RadioButton
    Friend WithEvents OptTimestampNein As RadioButton
End Class
