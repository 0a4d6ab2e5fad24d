Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents TabPageIndiv3 As System.Windows.Forms.TabPage
    Friend WithEvents DgvInd3 As System.Windows.Forms.DataGridView
    Friend WithEvents TabPageIndiv4 As System.Windows.Forms.TabPage
    Friend WithEvents DgvInd4 As System.Windows.Forms.DataGridView
    Friend WithEvents TabPageIndiv5 As System.Windows.Forms.TabPage
    Friend WithEvents DgvInd5 As System.Windows.Forms.DataGridView
    Friend WithEvents TabPageIndiv6 As System.Windows.Forms.TabPage
    Friend WithEvents DgvInd6 As System.Windows.Forms.DataGridView
    Friend WithEvents TabPageIndiv7 As System.Windows.Forms.TabPage
    Friend WithEvents DgvInd7 As System.Windows.Forms.DataGridView
    Friend WithEvents TabPageIndiv8 As System.Windows.Forms.TabPage
    Friend WithEvents DgvInd8 As System.Windows.Forms.DataGridView
    Friend WithEvents CbxIndPeriodeBis As System.Windows.Forms.ComboBox
    Friend WithEvents CbxIndPeriodeVon As System.Windows.Forms.ComboBox
    Friend WithEvents CbxIndWj As System.Windows.Forms.ComboBox
    Friend WithEvents LblIndPeriodeBis As System.Windows.Forms.Label
    Friend WithEvents LblIndPeriodeVon As System.Windows.Forms.Label
    Friend WithEvents LblIndWj As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents NeuToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents FolderExportToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ChkBoxAusgezifferteOp As System.Windows.Forms.CheckBox
    Friend WithEvents GrpAusgeziffertKontoVonBis As System.Windows.Forms.GroupBox
    Friend WithEvents TxtAusgeziffertKontoBis As System.Windows.Forms.TextBox
    Friend WithEvents TxtAusgeziffertKontoVon As System.Windows.Forms.TextBox
    Friend WithEvents ChkBelegeSBA As System.Windows.Forms.CheckBox
    Friend WithEvents GrpAusgeziffertDatum As System.Windows.Forms.GroupBox
    Friend WithEvents TxtAusgeziffertDatumBis As System.Windows.Forms.TextBox
    Friend WithEvents TxtAusgeziffertDatumVon As System.Windows.Forms.TextBox
    Friend WithEvents grpKostAufteilung As System.Windows.Forms.GroupBox
    Friend WithEvents optKostAuftKost2 As System.Windows.Forms.RadioButton
    Friend WithEvents optKostAuftKost1 As System.Windows.Forms.RadioButton
    Friend WithEvents chkExportSQL As System.Windows.Forms.CheckBox
End Class
