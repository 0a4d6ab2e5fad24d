''' <summary>
''' Carries one record as auto-implemented properties with no logic or checks: four strings, twelve
''' Doubles UKTO_Saldo1 to UKTO_Saldo12 and UKTO_SaldoKumuliert; unset balances read 0 and unset
''' strings read Nothing, and nothing here ties the cumulative value to the others.
''' </summary>
Public Class Unterkonten

    Public Property SATZARTUKTO As String

    Public Property KONTO As String

    Public Property UKTO_KONTONR As String

    Public Property UKTO_KONTOBEZEICHNUNG As String

    Public Property UKTO_Saldo1 As Double

    Public Property UKTO_Saldo2 As Double

    Public Property UKTO_Saldo3 As Double

    Public Property UKTO_Saldo4 As Double

    Public Property UKTO_Saldo5 As Double

    Public Property UKTO_Saldo6 As Double

    Public Property UKTO_Saldo7 As Double

    Public Property UKTO_Saldo8 As Double

    Public Property UKTO_Saldo9 As Double

    Public Property UKTO_Saldo10 As Double

    Public Property UKTO_Saldo11 As Double

    Public Property UKTO_Saldo12 As Double

    Public Property UKTO_SaldoKumuliert As Double

End Class
