''' <summary>
''' Plain string record pairing old and new Mandant and Skr values, with no validation.
''' </summary>
Public Class MandantenArchivDVD
    Property Beraternummer As String
    Property MandantAlt As String
    Property MandantNeu As String
    Property Name1 As String
    Property SkrAlt As String
    Property SkrNeu As String
End Class
