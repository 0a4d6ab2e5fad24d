' Stand-in for the ADDISON host's COM library "AddisonLohn" (payroll: staff and their versioned
' master data). Plain classes over the data file of Addison.Stub.AddisonDaten.
Imports System.Text.Json
Imports Addison.Stub

Namespace AddisonLohn

    ''' <summary>The payroll project of one client.</summary>
    Public Class Lohn
        Private _mandant As MandantDaten

        Public Sub AttachMandantenNr(nr As Integer)
            _mandant = AddisonDaten.Mandant(nr)
        End Sub

        Public ReadOnly Property Personal As addisonbasics.IDynamicCollection
            Get
                Dim liste As New List(Of Personal)
                If _mandant IsNot Nothing AndAlso _mandant.Lohn IsNot Nothing Then
                    For Each p In _mandant.Lohn.Personal
                        liste.Add(New Personal(p))
                    Next
                End If
                Return New addisonbasics.DynamicCollection(liste)
            End Get
        End Property
    End Class

    Public Interface IPersonal
        ReadOnly Property Nummer As Integer
        ReadOnly Property Name As String
        ''' <summary>The version in force on the date; Date.MinValue: the newest.</summary>
        Default ReadOnly Property Version(datum As Date, art As Short) As PersonalVersion
    End Interface

    Public Class Personal
        Implements IPersonal

        Private ReadOnly _d As PersonalDaten

        Public Sub New()
            Me.New(New PersonalDaten)
        End Sub

        Friend Sub New(d As PersonalDaten)
            _d = d
        End Sub

        Public ReadOnly Property Nummer As Integer Implements IPersonal.Nummer
            Get
                Return _d.Nummer
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IPersonal.Name
            Get
                Return If(_d.Name, "")
            End Get
        End Property

        Default Public ReadOnly Property Version(datum As Date, art As Short) As PersonalVersion Implements IPersonal.Version
            Get
                Dim versionen = _d.Versionen.OrderBy(Function(x) x.Ab).ToList()
                Dim gefunden As PersonalVersionDaten = If(datum = Date.MinValue, versionen.LastOrDefault(), versionen.LastOrDefault(Function(x) x.Ab <= datum))
                Return New PersonalVersion(gefunden)
            End Get
        End Property
    End Class

    ''' <summary>One version of a person's master data: fields by name; dates as OLE date numbers.</summary>
    Public Class PersonalVersion
        Private ReadOnly _d As PersonalVersionDaten

        Public Sub New()
            Me.New(Nothing)
        End Sub

        Friend Sub New(d As PersonalVersionDaten)
            _d = If(d, New PersonalVersionDaten)
        End Sub

        Default Public ReadOnly Property Item(feld As String) As Object
            Get
                Dim eintrag = _d.Felder.FirstOrDefault(Function(f) String.Equals(f.Key, feld, StringComparison.OrdinalIgnoreCase))
                If eintrag.Key Is Nothing Then Return ""
                Dim w As JsonElement = eintrag.Value
                Select Case w.ValueKind
                    Case JsonValueKind.Number
                        Return w.GetDouble()
                    Case JsonValueKind.String
                        Dim d As Date
                        If Date.TryParseExact(w.GetString(), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d.ToOADate()
                        Return w.GetString()
                    Case JsonValueKind.True
                        Return 1
                    Case JsonValueKind.False
                        Return 0
                    Case Else
                        Return ""
                End Select
            End Get
        End Property
    End Class

End Namespace
