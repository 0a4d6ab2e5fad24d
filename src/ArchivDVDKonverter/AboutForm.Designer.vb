<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        TabControlAbout = New TabControl()
        TabPageAboutLizenz = New TabPage()
        Label5 = New Label()
        TxtStand = New TextBox()
        TxtVersion = New TextBox()
        Label4 = New Label()
        TxtPlzOrt = New TextBox()
        TxtStrasse = New TextBox()
        TxtName2 = New TextBox()
        TxtName1 = New TextBox()
        TxtKundenNummer = New TextBox()
        Label2 = New Label()
        Label1 = New Label()
        TabPageAboutCopyright = New TabPage()
        TxtDoku = New TextBox()
        Label7 = New Label()
        Label6 = New Label()
        TxtCopyR4 = New TextBox()
        TxtCopyR3 = New TextBox()
        TxtCopyR2 = New TextBox()
        TxtCopyR1 = New TextBox()
        TxtIdee = New TextBox()
        Label3 = New Label()
        TabControlAbout.SuspendLayout()
        TabPageAboutLizenz.SuspendLayout()
        TabPageAboutCopyright.SuspendLayout()
        SuspendLayout()
        ' 
        ' TabControlAbout
        ' 
        TabControlAbout.Controls.Add(TabPageAboutLizenz)
        TabControlAbout.Controls.Add(TabPageAboutCopyright)
        TabControlAbout.Location = New Drawing.Point(15, 12)
        TabControlAbout.Name = "TabControlAbout"
        TabControlAbout.SelectedIndex = 0
        TabControlAbout.Size = New Drawing.Size(430, 178)
        TabControlAbout.TabIndex = 6
        ' 
        ' TabPageAboutLizenz
        ' 
        TabPageAboutLizenz.BackColor = SystemColors.Window
        TabPageAboutLizenz.Controls.Add(Label5)
        TabPageAboutLizenz.Controls.Add(TxtStand)
        TabPageAboutLizenz.Controls.Add(TxtVersion)
        TabPageAboutLizenz.Controls.Add(Label4)
        TabPageAboutLizenz.Controls.Add(TxtPlzOrt)
        TabPageAboutLizenz.Controls.Add(TxtStrasse)
        TabPageAboutLizenz.Controls.Add(TxtName2)
        TabPageAboutLizenz.Controls.Add(TxtName1)
        TabPageAboutLizenz.Controls.Add(TxtKundenNummer)
        TabPageAboutLizenz.Controls.Add(Label2)
        TabPageAboutLizenz.Controls.Add(Label1)
        TabPageAboutLizenz.Location = New Drawing.Point(4, 22)
        TabPageAboutLizenz.Name = "TabPageAboutLizenz"
        TabPageAboutLizenz.Padding = New Padding(3)
        TabPageAboutLizenz.Size = New Drawing.Size(422, 152)
        TabPageAboutLizenz.TabIndex = 0
        TabPageAboutLizenz.Text = "Lizenz"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Drawing.Point(220, 124)
        Label5.Name = "Label5"
        Label5.Size = New Drawing.Size(38, 13)
        Label5.TabIndex = 10
        Label5.Text = "Stand:"
        ' 
        ' TxtStand
        ' 
        TxtStand.BorderStyle = BorderStyle.None
        TxtStand.Location = New Drawing.Point(264, 124)
        TxtStand.Name = "TxtStand"
        TxtStand.Size = New Drawing.Size(79, 13)
        TxtStand.TabIndex = 9
        ' 
        ' TxtVersion
        ' 
        TxtVersion.BorderStyle = BorderStyle.None
        TxtVersion.Location = New Drawing.Point(153, 124)
        TxtVersion.Name = "TxtVersion"
        TxtVersion.Size = New Drawing.Size(61, 13)
        TxtVersion.TabIndex = 8
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Drawing.Point(43, 124)
        Label4.Name = "Label4"
        Label4.Size = New Drawing.Size(45, 13)
        Label4.TabIndex = 7
        Label4.Text = "Version:"
        ' 
        ' TxtPlzOrt
        ' 
        TxtPlzOrt.BorderStyle = BorderStyle.None
        TxtPlzOrt.Location = New Drawing.Point(153, 105)
        TxtPlzOrt.Name = "TxtPlzOrt"
        TxtPlzOrt.Size = New Drawing.Size(215, 13)
        TxtPlzOrt.TabIndex = 6
        ' 
        ' TxtStrasse
        ' 
        TxtStrasse.BorderStyle = BorderStyle.None
        TxtStrasse.Location = New Drawing.Point(153, 86)
        TxtStrasse.Name = "TxtStrasse"
        TxtStrasse.Size = New Drawing.Size(215, 13)
        TxtStrasse.TabIndex = 5
        ' 
        ' TxtName2
        ' 
        TxtName2.BorderStyle = BorderStyle.None
        TxtName2.Location = New Drawing.Point(153, 67)
        TxtName2.Name = "TxtName2"
        TxtName2.Size = New Drawing.Size(215, 13)
        TxtName2.TabIndex = 4
        ' 
        ' TxtName1
        ' 
        TxtName1.BorderStyle = BorderStyle.None
        TxtName1.Location = New Drawing.Point(153, 48)
        TxtName1.Name = "TxtName1"
        TxtName1.Size = New Drawing.Size(215, 13)
        TxtName1.TabIndex = 3
        ' 
        ' TxtKundenNummer
        ' 
        TxtKundenNummer.BorderStyle = BorderStyle.None
        TxtKundenNummer.Location = New Drawing.Point(153, 26)
        TxtKundenNummer.Name = "TxtKundenNummer"
        TxtKundenNummer.Size = New Drawing.Size(163, 13)
        TxtKundenNummer.TabIndex = 2
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Drawing.Point(43, 48)
        Label2.Name = "Label2"
        Label2.Size = New Drawing.Size(38, 13)
        Label2.TabIndex = 1
        Label2.Text = "Name:"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Drawing.Point(43, 26)
        Label1.Name = "Label1"
        Label1.Size = New Drawing.Size(84, 13)
        Label1.TabIndex = 0
        Label1.Text = "Kundennummer:"
        ' 
        ' TabPageAboutCopyright
        ' 
        TabPageAboutCopyright.Controls.Add(TxtDoku)
        TabPageAboutCopyright.Controls.Add(Label7)
        TabPageAboutCopyright.Controls.Add(Label6)
        TabPageAboutCopyright.Controls.Add(TxtCopyR4)
        TabPageAboutCopyright.Controls.Add(TxtCopyR3)
        TabPageAboutCopyright.Controls.Add(TxtCopyR2)
        TabPageAboutCopyright.Controls.Add(TxtCopyR1)
        TabPageAboutCopyright.Controls.Add(TxtIdee)
        TabPageAboutCopyright.Controls.Add(Label3)
        TabPageAboutCopyright.Location = New Drawing.Point(4, 22)
        TabPageAboutCopyright.Name = "TabPageAboutCopyright"
        TabPageAboutCopyright.Padding = New Padding(3)
        TabPageAboutCopyright.Size = New Drawing.Size(422, 152)
        TabPageAboutCopyright.TabIndex = 1
        TabPageAboutCopyright.Text = "Copyright"
        TabPageAboutCopyright.UseVisualStyleBackColor = True
        ' 
        ' TxtDoku
        ' 
        TxtDoku.BorderStyle = BorderStyle.None
        TxtDoku.Location = New Drawing.Point(172, 50)
        TxtDoku.Name = "TxtDoku"
        TxtDoku.Size = New Drawing.Size(200, 13)
        TxtDoku.TabIndex = 9
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Drawing.Point(45, 50)
        Label7.Name = "Label7"
        Label7.Size = New Drawing.Size(82, 13)
        Label7.TabIndex = 8
        Label7.Text = "Dokumentation:"
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Drawing.Point(45, 71)
        Label6.Name = "Label6"
        Label6.Size = New Drawing.Size(68, 13)
        Label6.TabIndex = 7
        Label6.Text = "Copyright by:"
        ' 
        ' TxtCopyR4
        ' 
        TxtCopyR4.BorderStyle = BorderStyle.None
        TxtCopyR4.Location = New Drawing.Point(172, 128)
        TxtCopyR4.Name = "TxtCopyR4"
        TxtCopyR4.Size = New Drawing.Size(130, 13)
        TxtCopyR4.TabIndex = 5
        ' 
        ' TxtCopyR3
        ' 
        TxtCopyR3.BorderStyle = BorderStyle.None
        TxtCopyR3.Location = New Drawing.Point(172, 109)
        TxtCopyR3.Name = "TxtCopyR3"
        TxtCopyR3.Size = New Drawing.Size(130, 13)
        TxtCopyR3.TabIndex = 4
        ' 
        ' TxtCopyR2
        ' 
        TxtCopyR2.BorderStyle = BorderStyle.None
        TxtCopyR2.Location = New Drawing.Point(172, 90)
        TxtCopyR2.Name = "TxtCopyR2"
        TxtCopyR2.Size = New Drawing.Size(225, 13)
        TxtCopyR2.TabIndex = 3
        ' 
        ' TxtCopyR1
        ' 
        TxtCopyR1.BorderStyle = BorderStyle.None
        TxtCopyR1.Location = New Drawing.Point(172, 71)
        TxtCopyR1.Name = "TxtCopyR1"
        TxtCopyR1.Size = New Drawing.Size(225, 13)
        TxtCopyR1.TabIndex = 2
        ' 
        ' TxtIdee
        ' 
        TxtIdee.BorderStyle = BorderStyle.None
        TxtIdee.Location = New Drawing.Point(172, 31)
        TxtIdee.Name = "TxtIdee"
        TxtIdee.Size = New Drawing.Size(200, 13)
        TxtIdee.TabIndex = 1
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Drawing.Point(45, 31)
        Label3.Name = "Label3"
        Label3.Size = New Drawing.Size(31, 13)
        Label3.TabIndex = 0
        Label3.Text = "Idee:"
        ' 
        ' AboutForm
        ' 
        AutoScaleDimensions = New Drawing.SizeF(6.0F, 13.0F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Drawing.Size(460, 202)
        Controls.Add(TabControlAbout)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "AboutForm"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Form1"
        TabControlAbout.ResumeLayout(False)
        TabPageAboutLizenz.ResumeLayout(False)
        TabPageAboutLizenz.PerformLayout()
        TabPageAboutCopyright.ResumeLayout(False)
        TabPageAboutCopyright.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents TabControlAbout As TabControl
    Friend WithEvents TabPageAboutLizenz As TabPage
    Friend WithEvents Label5 As Label
    Friend WithEvents TxtStand As TextBox
    Friend WithEvents TxtVersion As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxtPlzOrt As TextBox
    Friend WithEvents TxtStrasse As TextBox
    Friend WithEvents TxtName2 As TextBox
    Friend WithEvents TxtName1 As TextBox
    Friend WithEvents TxtKundenNummer As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents TabPageAboutCopyright As TabPage
    Friend WithEvents TxtDoku As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents TxtCopyR4 As TextBox
    Friend WithEvents TxtCopyR3 As TextBox
    Friend WithEvents TxtCopyR2 As TextBox
    Friend WithEvents TxtCopyR1 As TextBox
    Friend WithEvents TxtIdee As TextBox
    Friend WithEvents Label3 As Label
End Class
