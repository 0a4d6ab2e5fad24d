' Runs the main form only when a "-Key:" argument matches today's date, written in German
' short-date form and Base64-encoded; otherwise it shows an error and exits. User settings are
' saved after the form closes.
Imports System.Windows.Forms

Public Module Program
    ''' <summary>
    ''' Der Haupteinstiegspunkt für die Anwendung.
    ''' </summary>
    <STAThread()> _
    Public Sub Main(ByVal commandLineArgs As String())
        Application.EnableVisualStyles()
        Dim chekkey = False

        For Each s As String In commandLineArgs
            If (s.StartsWith("-Key:")) Then
                Dim key As String = s.Substring("-Key:".Length)

                Dim chkstr As String = System.DateTime.Now.Date.ToString("d", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE"))
                chkstr = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(chkstr))

                ' Both strings are cut to the shorter length, so an 8-character key is compared
                ' with only the first 8 of the 16 Base64 characters.
                If (key.Length < chkstr.Length) Then chkstr = chkstr.Substring(0, key.Length)
                If (chkstr.Length < key.Length) Then key = key.Substring(0, chkstr.Length)

                If (String.Compare(key, chkstr) = 0) Then chekkey = True
            ElseIf (s.StartsWith("-Env:")) Then
                Dim env As String = s.Substring("-Env:".Length).ToLower()
            End If
        Next

        ' This is reached when no "-Key:" argument was given or none matched.
        If chekkey = False Then
            System.Windows.Forms.MessageBox.Show(String.Format("Ein direkter Aufruf ist nicht möglich.{0}Sarten Sie den Torderel Unternehmen Online-Konverter über den Menüpunkt in der Hauptanwendung.", System.Environment.NewLine), "Torderel Unternehmen Online-Konverter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Run blocks until the form closes, so the settings are saved only after that.
        Application.Run(My.Forms.Form1)
        My.Settings.Save()

    End Sub

End Module
