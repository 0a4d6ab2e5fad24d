' Opens the converter form only when a "-Key:" argument matches a key built from today's date.
' Otherwise it shows an error and exits. An optional "-Env:" value is lower-cased and handed to
' the form.
Imports System.Globalization
Imports System.Text

Public Module Program

    ''' <summary>
    ''' Der Haupteinstiegspunkt für die Anwendung.
    ''' </summary>
    <STAThread>
    Public Sub Main(commandLineArgs As String())
        Application.EnableVisualStyles()

        Dim directCall As Boolean
            Dim currentEnvironment As String

        For Each arg In commandLineArgs
            If arg.StartsWith("-Key:") Then
                Dim keyString = arg.Substring("-Key:".Length())
                Dim actualDate = DateTime.Now.Date
                Dim dateString = actualDate.ToString("d", CultureInfo.CreateSpecificCulture("de-DE"))
                ' The expected key is the Base64 of today's German short date, encoded with the
                ' system's default code page.
                dateString = Convert.ToBase64String(Encoding.Default.GetBytes(dateString))
                ' Both strings are cut to the shorter length, so a 6-character key is compared
                ' with only the first 6 expected characters.
                If keyString.Length() < dateString.Length() Then
                    dateString = dateString.Substring(0, keyString.Length())
                End If
                If dateString.Length() < keyString.Length() Then
                    keyString = keyString.Substring(0, dateString.Length())
                End If

                If String.Compare(keyString, dateString) = 0 Then
                    directCall = True
                End If
            ElseIf arg.StartsWith("-Env:") Then
                ' If this argument appears more than once, the last one wins.
                currentEnvironment = arg.Substring("-Env:".Length()).ToLower()
            End If
        Next

        If Not directCall Then
            MessageBox.Show(String.Format("Ein direkter Aufruf ist nicht möglich.{0}Sarten Sie den GDPdU-Konverter über den Menüpunkt in der Hauptanwendung.", Environment.NewLine), "GDPdU-Konverter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim form = New Datenkonverter.Form1 With {.Umgebung = currentEnvironment}
        Application.Run(form)
        ' Application.Run blocks until the form closes, so settings are saved only afterwards.
        My.Settings.Save()
    End Sub
End Module
