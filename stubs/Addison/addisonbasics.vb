' Stand-in for the ADDISON host's COM library "addisonbasics" (business-object manager, clients,
' business partners). Plain classes over the data file of Addison.Stub.AddisonDaten.
Imports Addison.Stub

Namespace addisonbasics

    ''' <summary>A collection as the host hands it out: Count, an index from 0 and For Each.</summary>
    Public Interface IDynamicCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(index As Integer) As Object
    End Interface

    Friend Class DynamicCollection
        Implements IDynamicCollection

        Private ReadOnly _liste As IList

        Public Sub New(liste As IList)
            _liste = liste
        End Sub

        Public ReadOnly Property Count As Integer Implements IDynamicCollection.Count
            Get
                Return _liste.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Object Implements IDynamicCollection.Item
            Get
                Return _liste(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _liste.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The host's business-object manager. The sign-in is one per process, as with the host's
    ''' COM server: every manager made after ConnectEx/Connect sees the clients.
    ''' </summary>
    Public Class AddBOManager
        Private Shared _offen As Boolean

        ''' <summary>Signs in with a user and password from the data file; throws otherwise.</summary>
        Public Sub ConnectEx(user As String, password As String)
            Dim b = AddisonDaten.Laden().Benutzer.FirstOrDefault(Function(x) String.Equals(x.Name, user, StringComparison.OrdinalIgnoreCase) AndAlso x.Passwort = password)
            If b Is Nothing Then
                _offen = False
                Throw New UnauthorizedAccessException("Anmeldung fehlgeschlagen: " & user)
            End If
            _offen = True
        End Sub

        ''' <summary>Signs in as the user of the session (the operating system's user name), if the data file knows it.</summary>
        Public Sub Connect()
            _offen = AddisonDaten.Laden().Benutzer.Any(Function(x) String.Equals(x.Name, Environment.UserName, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public ReadOnly Property IsOpen As Integer
            Get
                Return If(_offen, 1, 0)
            End Get
        End Property

        Public Sub Close()
            _offen = False
        End Sub

        Public ReadOnly Property GetMandanten As IDynamicCollection
            Get
                Dim liste As New List(Of AddMandant)
                If _offen Then
                    For Each m In AddisonDaten.Laden().Mandanten.OrderBy(Function(x) x.Nummer)
                        liste.Add(New AddMandant(m))
                    Next
                End If
                Return New DynamicCollection(liste)
            End Get
        End Property

        ''' <summary>The client with this number, or Nothing.</summary>
        Public Function GetMandant(nr As Integer) As AddMandant
            If Not _offen Then Return Nothing
            Dim m = AddisonDaten.Mandant(nr)
            Return If(m Is Nothing, Nothing, New AddMandant(m))
        End Function

        Default Public ReadOnly Property Item(nr As Integer) As AddMandant
            Get
                Return GetMandant(nr)
            End Get
        End Property
    End Class

    Public Interface IAddMandant
        ReadOnly Property m_MandantenNr As Integer
        ReadOnly Property m_Name As String
        ReadOnly Property m_Kurzname As String
        ReadOnly Property GetFibuProject As AddProject
    End Interface

    Public Class AddMandant
        Implements IAddMandant

        Private ReadOnly _d As MandantDaten

        Friend Sub New(d As MandantDaten)
            _d = d
        End Sub

        Public ReadOnly Property m_MandantenNr As Integer Implements IAddMandant.m_MandantenNr
            Get
                Return _d.Nummer
            End Get
        End Property

        Public ReadOnly Property m_Name As String Implements IAddMandant.m_Name
            Get
                Return If(_d.Name, "")
            End Get
        End Property

        Public ReadOnly Property m_Name2 As String
            Get
                Return If(_d.Name2, "")
            End Get
        End Property

        Public ReadOnly Property m_Kurzname As String Implements IAddMandant.m_Kurzname
            Get
                Return If(_d.Kurzname, "")
            End Get
        End Property

        Public ReadOnly Property m_Steuernummer As String
            Get
                Return If(_d.Steuernummer, "")
            End Get
        End Property

        Public ReadOnly Property m_Unternehmensgegenstand As String
            Get
                Return If(_d.Unternehmensgegenstand, "")
            End Get
        End Property

        Public ReadOnly Property m_pFirmenMandant As AddGeschaeftspartner
            Get
                Return New AddGeschaeftspartner(_d.Firma)
            End Get
        End Property

        Public ReadOnly Property m_pFinanzamt As AddFinanzamt
            Get
                Return New AddFinanzamt(_d.Finanzamt)
            End Get
        End Property

        ''' <summary>The accounting project, or Nothing when the client has none.</summary>
        Public ReadOnly Property GetFibuProject As AddProject Implements IAddMandant.GetFibuProject
            Get
                Return If(_d.Fibu Is Nothing, Nothing, New AddProject)
            End Get
        End Property

        ''' <summary>The payroll project, or Nothing when the client has none.</summary>
        Public ReadOnly Property GetLohnProject As AddNode
            Get
                Return If(_d.Lohn Is Nothing, Nothing, New AddNode)
            End Get
        End Property
    End Class

    Public Class AddNode
    End Class

    Public Class AddProject
        Inherits AddNode
    End Class

    Public Class AddGeschaeftspartner
        Private ReadOnly _d As PartnerDaten

        Friend Sub New(d As PartnerDaten)
            _d = If(d, New PartnerDaten)
        End Sub

        Public ReadOnly Property m_Name2 As String
            Get
                Return If(_d.Name2, "")
            End Get
        End Property

        Public ReadOnly Property m_Name3 As String
            Get
                Return If(_d.Name3, "")
            End Get
        End Property

        Public ReadOnly Property m_Anrede As String
            Get
                Return If(_d.Anrede, "")
            End Get
        End Property

        Public ReadOnly Property m_Briefanrede As String
            Get
                Return If(_d.Briefanrede, "")
            End Get
        End Property

        Public ReadOnly Property m_Grussformel As String
            Get
                Return If(_d.Grussformel, "")
            End Get
        End Property

        Public ReadOnly Property m_Strasse As String
            Get
                Return If(_d.Strasse, "")
            End Get
        End Property

        Public ReadOnly Property m_PLZ As String
            Get
                Return If(_d.PLZ, "")
            End Get
        End Property

        Public ReadOnly Property m_Ort As String
            Get
                Return If(_d.Ort, "")
            End Get
        End Property

        Public ReadOnly Property m_Staat As String
            Get
                Return If(_d.Staat, "")
            End Get
        End Property

        Public ReadOnly Property m_PLZPostfach As String
            Get
                Return If(_d.PLZPostfach, "")
            End Get
        End Property

        Public ReadOnly Property m_Postfach As String
            Get
                Return If(_d.Postfach, "")
            End Get
        End Property

        Public ReadOnly Property m_PLZGrossempf As String
            Get
                Return If(_d.PLZGrossempf, "")
            End Get
        End Property

        Public ReadOnly Property m_Tel1 As String
            Get
                Return If(_d.Tel1, "")
            End Get
        End Property

        Public ReadOnly Property m_Tel2 As String
            Get
                Return If(_d.Tel2, "")
            End Get
        End Property

        Public ReadOnly Property m_Fax As String
            Get
                Return If(_d.Fax, "")
            End Get
        End Property

        Public ReadOnly Property m_Mobil As String
            Get
                Return If(_d.Mobil, "")
            End Get
        End Property

        Public ReadOnly Property m_Email As String
            Get
                Return If(_d.Email, "")
            End Get
        End Property

        Public ReadOnly Property m_URL As String
            Get
                Return If(_d.URL, "")
            End Get
        End Property
    End Class

    Public Class AddFinanzamt
        Private ReadOnly _d As FinanzamtDaten

        Friend Sub New(d As FinanzamtDaten)
            _d = If(d, New FinanzamtDaten)
        End Sub

        Public ReadOnly Property m_FAnr As String
            Get
                Return If(_d.FAnr, "")
            End Get
        End Property

        Public ReadOnly Property m_Kurzname As String
            Get
                Return If(_d.Kurzname, "")
            End Get
        End Property
    End Class

End Namespace
