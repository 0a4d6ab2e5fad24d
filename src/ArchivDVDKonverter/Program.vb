' Starts the export window only when a launch key matching a value derived from today's date is
' passed. Arguments are scanned in turn: a matching key sets a flag and -Env: stores a lowercased
' name for the form. Without a matching key, an error box is shown and the program ends.
Imports System.Globalization

Public Module Program
  <STAThread>
  Public Sub Main(ByVal commandLineArgs As String())
    System.Windows.Forms.Application.EnableVisualStyles()
    Dim keyCheck As Boolean = False
    Dim umgebung As String = Nothing

    For Each item As String In commandLineArgs
      If item.StartsWith("-Key:") Then
        Dim directKey As String = item.Substring("-Key:".Length)
        ' The expected key is today's date in German short format, which is ten characters and
        ' Base64-encodes to 16.
        Dim sessionKey As String = DateTime.Now.Date.ToString("d", CultureInfo.CreateSpecificCulture("de-DE"))
        sessionKey = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sessionKey))
        ' Both strings are cut to the shorter length, so only their common prefix is compared.
        If directKey.Length < sessionKey.Length Then
          sessionKey = sessionKey.Substring(0, directKey.Length)
        End If
        If sessionKey.Length < directKey.Length Then
          directKey = directKey.Substring(0, sessionKey.Length)
        End If

        If String.Compare(directKey, sessionKey) = 0 Then
          keyCheck = True
        End If
      ElseIf item.StartsWith("-Env:") Then
        ' A later -Env: argument overwrites an earlier one.
        umgebung = item.Substring("-Env:".Length).ToLower
      End If
    Next item

    If Not keyCheck Then
      System.Windows.Forms.MessageBox.Show(String.Format("Ein direkter Aufruf ist nicht möglich.{0}Sarten Sie die Export Toolbox über den Menüpunkt in der Hauptanwendung.", Environment.NewLine), "Export Toolbox", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
      Exit Sub
    End If

    Dim MainForm As New Form1() With {.Umgebung = umgebung}
    System.Windows.Forms.Application.Run(MainForm)
    ' Runs only after Application.Run returns, when the main form has closed.
    My.Settings.Save()
  End Sub
End Module
