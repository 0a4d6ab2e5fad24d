' Stand-in for the ADDISON host's COM library "AKOSTLib" (cost accounting: cost centres and
' cost units). Plain classes over the data file of Addison.Stub.AddisonDaten.
Imports Addison.Stub

Namespace AKOSTLib

    ''' <summary>The cost-accounting project of one client: (0) cost centres, (1) cost units.</summary>
    Public Class AddControllingProject
        Private _mandant As MandantDaten

        Public Sub AttachMandantenNr(nr As Integer)
            _mandant = AddisonDaten.Mandant(nr)
        End Sub

        Default Public ReadOnly Property Item(kstType As Integer) As AddKostkreis
            Get
                If _mandant Is Nothing Then Return New AddKostkreis(New List(Of KostenstelleDaten))
                Return New AddKostkreis(If(kstType = 0, _mandant.Kostenstellen, _mandant.Kostentraeger))
            End Get
        End Property
    End Class

    Public Class AddKostkreis
        Private ReadOnly _liste As List(Of KostenstelleDaten)

        Friend Sub New(liste As List(Of KostenstelleDaten))
            _liste = If(liste, New List(Of KostenstelleDaten))
        End Sub

        Public ReadOnly Property KostenstellenVerwaltung As IAddKostenstellenVerwaltung
            Get
                Return New KostenstellenVerwaltung(_liste)
            End Get
        End Property
    End Class

    Public Interface IAddKostenstellenVerwaltung
        ReadOnly Property Count As Integer
        Default ReadOnly Property GetAt(pos As Integer) As AddKostenstelle
    End Interface

    Friend Class KostenstellenVerwaltung
        Implements IAddKostenstellenVerwaltung

        Private ReadOnly _liste As List(Of KostenstelleDaten)

        Public Sub New(liste As List(Of KostenstelleDaten))
            _liste = liste
        End Sub

        Public ReadOnly Property Count As Integer Implements IAddKostenstellenVerwaltung.Count
            Get
                Return _liste.Count
            End Get
        End Property

        Default Public ReadOnly Property GetAt(pos As Integer) As AddKostenstelle Implements IAddKostenstellenVerwaltung.GetAt
            Get
                Return New AddKostenstelle(_liste(pos))
            End Get
        End Property
    End Class

    Public Class AddKostenstelle
        Private ReadOnly _d As KostenstelleDaten

        Public Sub New()
            Me.New(New KostenstelleDaten)
        End Sub

        Friend Sub New(d As KostenstelleDaten)
            _d = d
        End Sub

        Public ReadOnly Property Nummer As Integer
            Get
                Return _d.Nummer
            End Get
        End Property

        Public ReadOnly Property Bezeichnung As String
            Get
                Return If(_d.Bezeichnung, "")
            End Get
        End Property

        Public ReadOnly Property KurzBezeichnung As String
            Get
                Return If(_d.KurzBezeichnung, "")
            End Get
        End Property

        Public ReadOnly Property Verantwortlicher As String
            Get
                Return If(_d.Verantwortlicher, "")
            End Get
        End Property

        Public ReadOnly Property Startdatum As Date
            Get
                Return AddisonDaten.Datum(_d.Startdatum)
            End Get
        End Property

        Public ReadOnly Property Leitkostenstelle As Integer
            Get
                Return _d.Leitkostenstelle
            End Get
        End Property

        Public ReadOnly Property Bereich As String
            Get
                Return If(_d.Bereich, "")
            End Get
        End Property
    End Class

End Namespace
