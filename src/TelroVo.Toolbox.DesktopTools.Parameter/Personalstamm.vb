''' <summary>
''' Holds one person's master record as plain read-write properties with no logic, so every value is
''' stored exactly as assigned, unchecked and defaulting to Nothing or zero.
''' </summary>
Public Class Personalstamm
    Public Property Mandant As String
    ''' <summary>
    ''' The only numeric property; defaults to 0 when never set.
    ''' </summary>
    Public Property PersNummer As Long
    Public Property Geschlecht As String
    Public Property Vorname As String
    Public Property Name As String
    Public Property Strasse As String
    Public Property PLZ As String
    Public Property Ort As String
    Public Property Nation As String
    Public Property TelefonNummer As String
    Public Property MobiltelefonNummer As String
    Public Property FaxNummer As String
    Public Property EmailAdresse As String
    ''' <summary>
    ''' Dates are kept as text, so their format is not checked and comparing or sorting them is
    ''' textual rather than chronological.
    ''' </summary>
    Public Property GebDatum As String
    Public Property GebName As String
    Public Property GebOrt As String
    Public Property GebLand As String
    Public Property Staatsangeh As String
    Public Property Eintritt As String
    Public Property Austritt As String
    Public Property Personengruppe As String
    Public Property Stammkst As String
End Class
