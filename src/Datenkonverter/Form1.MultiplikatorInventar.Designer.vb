Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtMultiplikatorSachkonten As System.Windows.Forms.TextBox
    Friend WithEvents txtMultiplikatorPersonen As System.Windows.Forms.TextBox
    Friend WithEvents tsBtnAutoFind As System.Windows.Forms.ToolStripButton
    Friend WithEvents ChkLohnDLS As System.Windows.Forms.CheckBox
    Friend WithEvents tpStatistikInventar As System.Windows.Forms.TabPage
    Friend WithEvents grpStatistikInventar As System.Windows.Forms.GroupBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblStatInventarAbgang As System.Windows.Forms.Label
    Friend WithEvents lblStatInventarStamm As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents lblStatInventarZugang As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label

End Class
