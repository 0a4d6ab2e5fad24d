<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutForm))
        Me.TabControlAbout = New System.Windows.Forms.TabControl()
        Me.TabPageAboutLizenz = New System.Windows.Forms.TabPage()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxtStand = New System.Windows.Forms.TextBox()
        Me.TxtVersion = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtPlzOrt = New System.Windows.Forms.TextBox()
        Me.TxtStrasse = New System.Windows.Forms.TextBox()
        Me.TxtName2 = New System.Windows.Forms.TextBox()
        Me.TxtName1 = New System.Windows.Forms.TextBox()
        Me.TxtKundenNummer = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPageAboutCopyright = New System.Windows.Forms.TabPage()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox11 = New System.Windows.Forms.TextBox()
        Me.TxtCopyR4 = New System.Windows.Forms.TextBox()
        Me.TxtCopyR3 = New System.Windows.Forms.TextBox()
        Me.TxtCopyR2 = New System.Windows.Forms.TextBox()
        Me.TxtCopyR1 = New System.Windows.Forms.TextBox()
        Me.TxtIdee = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TabControlAbout.SuspendLayout()
        Me.TabPageAboutLizenz.SuspendLayout()
        Me.TabPageAboutCopyright.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControlAbout
        '
        Me.TabControlAbout.Controls.Add(Me.TabPageAboutLizenz)
        Me.TabControlAbout.Controls.Add(Me.TabPageAboutCopyright)
        Me.TabControlAbout.Location = New System.Drawing.Point(10, 12)
        Me.TabControlAbout.Name = "TabControlAbout"
        Me.TabControlAbout.SelectedIndex = 0
        Me.TabControlAbout.Size = New System.Drawing.Size(430, 178)
        Me.TabControlAbout.TabIndex = 6
        '
        'TabPageAboutLizenz
        '
        Me.TabPageAboutLizenz.BackColor = System.Drawing.SystemColors.Window
        Me.TabPageAboutLizenz.Controls.Add(Me.Label5)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtStand)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtVersion)
        Me.TabPageAboutLizenz.Controls.Add(Me.Label4)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtPlzOrt)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtStrasse)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtName2)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtName1)
        Me.TabPageAboutLizenz.Controls.Add(Me.TxtKundenNummer)
        Me.TabPageAboutLizenz.Controls.Add(Me.Label2)
        Me.TabPageAboutLizenz.Controls.Add(Me.Label1)
        Me.TabPageAboutLizenz.Location = New System.Drawing.Point(4, 22)
        Me.TabPageAboutLizenz.Name = "TabPageAboutLizenz"
        Me.TabPageAboutLizenz.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageAboutLizenz.Size = New System.Drawing.Size(422, 152)
        Me.TabPageAboutLizenz.TabIndex = 0
        Me.TabPageAboutLizenz.Text = "Lizenz"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(220, 124)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(38, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Stand:"
        '
        'TxtStand
        '
        Me.TxtStand.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtStand.Location = New System.Drawing.Point(264, 124)
        Me.TxtStand.Name = "TxtStand"
        Me.TxtStand.Size = New System.Drawing.Size(79, 13)
        Me.TxtStand.TabIndex = 9
        '
        'TxtVersion
        '
        Me.TxtVersion.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtVersion.Location = New System.Drawing.Point(153, 124)
        Me.TxtVersion.Name = "TxtVersion"
        Me.TxtVersion.Size = New System.Drawing.Size(61, 13)
        Me.TxtVersion.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(43, 124)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Version:"
        '
        'TxtPlzOrt
        '
        Me.TxtPlzOrt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtPlzOrt.Location = New System.Drawing.Point(153, 105)
        Me.TxtPlzOrt.Name = "TxtPlzOrt"
        Me.TxtPlzOrt.Size = New System.Drawing.Size(215, 13)
        Me.TxtPlzOrt.TabIndex = 6
        '
        'TxtStrasse
        '
        Me.TxtStrasse.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtStrasse.Location = New System.Drawing.Point(153, 86)
        Me.TxtStrasse.Name = "TxtStrasse"
        Me.TxtStrasse.Size = New System.Drawing.Size(215, 13)
        Me.TxtStrasse.TabIndex = 5
        '
        'TxtName2
        '
        Me.TxtName2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtName2.Location = New System.Drawing.Point(153, 67)
        Me.TxtName2.Name = "TxtName2"
        Me.TxtName2.Size = New System.Drawing.Size(215, 13)
        Me.TxtName2.TabIndex = 4
        '
        'TxtName1
        '
        Me.TxtName1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtName1.Location = New System.Drawing.Point(153, 48)
        Me.TxtName1.Name = "TxtName1"
        Me.TxtName1.Size = New System.Drawing.Size(215, 13)
        Me.TxtName1.TabIndex = 3
        '
        'TxtKundenNummer
        '
        Me.TxtKundenNummer.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtKundenNummer.Location = New System.Drawing.Point(153, 26)
        Me.TxtKundenNummer.Name = "TxtKundenNummer"
        Me.TxtKundenNummer.Size = New System.Drawing.Size(163, 13)
        Me.TxtKundenNummer.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(43, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Name:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(43, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Kundennummer:"
        '
        'TabPageAboutCopyright
        '
        Me.TabPageAboutCopyright.Controls.Add(Me.Label6)
        Me.TabPageAboutCopyright.Controls.Add(Me.TextBox11)
        Me.TabPageAboutCopyright.Controls.Add(Me.TxtCopyR4)
        Me.TabPageAboutCopyright.Controls.Add(Me.TxtCopyR3)
        Me.TabPageAboutCopyright.Controls.Add(Me.TxtCopyR2)
        Me.TabPageAboutCopyright.Controls.Add(Me.TxtCopyR1)
        Me.TabPageAboutCopyright.Controls.Add(Me.TxtIdee)
        Me.TabPageAboutCopyright.Controls.Add(Me.Label3)
        Me.TabPageAboutCopyright.Location = New System.Drawing.Point(4, 22)
        Me.TabPageAboutCopyright.Name = "TabPageAboutCopyright"
        Me.TabPageAboutCopyright.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageAboutCopyright.Size = New System.Drawing.Size(422, 152)
        Me.TabPageAboutCopyright.TabIndex = 1
        Me.TabPageAboutCopyright.Text = "Copyright"
        Me.TabPageAboutCopyright.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(45, 51)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(68, 13)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Copyright by:"
        '
        'TextBox11
        '
        Me.TextBox11.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox11.Location = New System.Drawing.Point(172, 127)
        Me.TextBox11.Name = "TextBox11"
        Me.TextBox11.Size = New System.Drawing.Size(244, 13)
        Me.TextBox11.TabIndex = 6
        '
        'TxtCopyR4
        '
        Me.TxtCopyR4.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtCopyR4.Location = New System.Drawing.Point(172, 108)
        Me.TxtCopyR4.Name = "TxtCopyR4"
        Me.TxtCopyR4.Size = New System.Drawing.Size(130, 13)
        Me.TxtCopyR4.TabIndex = 5
        '
        'TxtCopyR3
        '
        Me.TxtCopyR3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtCopyR3.Location = New System.Drawing.Point(172, 89)
        Me.TxtCopyR3.Name = "TxtCopyR3"
        Me.TxtCopyR3.Size = New System.Drawing.Size(130, 13)
        Me.TxtCopyR3.TabIndex = 4
        '
        'TxtCopyR2
        '
        Me.TxtCopyR2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtCopyR2.Location = New System.Drawing.Point(172, 70)
        Me.TxtCopyR2.Name = "TxtCopyR2"
        Me.TxtCopyR2.Size = New System.Drawing.Size(225, 13)
        Me.TxtCopyR2.TabIndex = 3
        '
        'TxtCopyR1
        '
        Me.TxtCopyR1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtCopyR1.Location = New System.Drawing.Point(172, 51)
        Me.TxtCopyR1.Name = "TxtCopyR1"
        Me.TxtCopyR1.Size = New System.Drawing.Size(225, 13)
        Me.TxtCopyR1.TabIndex = 2
        '
        'TxtIdee
        '
        Me.TxtIdee.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtIdee.Location = New System.Drawing.Point(172, 32)
        Me.TxtIdee.Name = "TxtIdee"
        Me.TxtIdee.Size = New System.Drawing.Size(200, 13)
        Me.TxtIdee.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(45, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(31, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Idee:"
        '
        'AboutForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(451, 202)
        Me.Controls.Add(Me.TabControlAbout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.TabControlAbout.ResumeLayout(False)
        Me.TabPageAboutLizenz.ResumeLayout(False)
        Me.TabPageAboutLizenz.PerformLayout()
        Me.TabPageAboutCopyright.ResumeLayout(False)
        Me.TabPageAboutCopyright.PerformLayout()
        Me.ResumeLayout(False)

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
    Friend WithEvents Label6 As Label
    Friend WithEvents TextBox11 As TextBox
    Friend WithEvents TxtCopyR4 As TextBox
    Friend WithEvents TxtCopyR3 As TextBox
    Friend WithEvents TxtCopyR2 As TextBox
    Friend WithEvents TxtCopyR1 As TextBox
    Friend WithEvents TxtIdee As TextBox
    Friend WithEvents Label3 As Label
End Class
