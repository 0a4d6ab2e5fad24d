Imports TelroVo.Toolbox.DesktopTools.Parameter

Public Class AboutForm

    Dim ParameterUsed As New ParameterImport

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = "Lizenz und Copyright"


        ' Runs before the property reads that follow, since those copy the licence fields into the
        ' text boxes.
        ParameterUsed.ImportLizenz()

        TxtKundenNummer.Text = ParameterUsed.KundenNummer
        TxtName1.Text = ParameterUsed.Name1
        TxtName2.Text = ParameterUsed.Name2
        TxtStrasse.Text = ParameterUsed.Strasse
        TxtPlzOrt.Text = ParameterUsed.PlzOrt

        TxtIdee.Text = "Max Beispiel"
        TxtCopyR1.Text = "(c) 2020-2022 by Musterfirma"
        TxtCopyR2.Text = "Beispielvertrieb AG"
        TxtCopyR3.Text = "Musterweg 1"
        TxtCopyR4.Text = "12345 Musterstadt"
    End Sub

End Class
