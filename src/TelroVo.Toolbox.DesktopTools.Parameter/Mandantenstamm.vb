''' <summary>
''' Collects one client's master data in plain read/write properties and turns it into one
''' semicolon-separated text line: address, contact numbers, tax office, chart of accounts, currency
''' and several account numbers. Callers fill the properties and then call AusgebenMandant. That
''' method appends all 32 values in a fixed order to the public Ausgabe field and returns that
''' field. The class itself only ever appends to Ausgabe, so repeated calls on the same object also
''' return the earlier lines unless a caller clears Ausgabe in between. Unset String properties are
''' Nothing and unset Long properties are 0, and both still produce a column.
''' </summary>
Public Class Mandantenstamm

    ' -----------------------------------------------------------------------------------------------------------
    ' Mandantenstamm
    ' -----------------------------------------------------------------------------------------------------------
    Public Ausgabe As String = ""

    ''' <summary>
    ''' Client number; as a Long it is 0 until assigned, and that 0 is written as the first column
    ''' of every output line.
    ''' </summary>
    Private _MandantNummer As Long
    Public Property MandantNummer() As Long
        Get
            Return _MandantNummer
        End Get
        Set(ByVal value As Long)
            _MandantNummer = value
        End Set
    End Property

    ''' <summary>
    ''' Name1 and the following text properties start as Nothing; the &amp; operator in
    ''' AusgebenMandant turns Nothing into an empty string, so an unset name gives an empty column
    ''' rather than an exception.
    ''' </summary>
    Private _Name1 As String
    Public Property Name1() As String
        Get
            Return _Name1
        End Get
        Set(ByVal value As String)
            _Name1 = value
        End Set
    End Property

    Private _Name2 As String
    Public Property Name2() As String
        Get
            Return _Name2
        End Get
        Set(ByVal value As String)
            _Name2 = value
        End Set
    End Property

    Private _Kurzbezeichnung As String
    Public Property Kurzbezeichnung() As String
        Get
            Return _Kurzbezeichnung
        End Get
        Set(ByVal value As String)
            _Kurzbezeichnung = value
        End Set
    End Property

    Private _Strasse As String
    Public Property Strasse() As String
        Get
            Return _Strasse
        End Get
        Set(ByVal value As String)
            _Strasse = value
        End Set
    End Property

    ''' <summary>
    ''' The postal code is kept as text, so a value such as "01234" keeps its leading zero in the
    ''' output, which a Long would drop.
    ''' </summary>
    Private _Plz As String
    Public Property Plz() As String
        Get
            Return _Plz
        End Get
        Set(ByVal value As String)
            _Plz = value
        End Set
    End Property

    Private _Ort As String
    Public Property Ort() As String
        Get
            Return _Ort
        End Get
        Set(ByVal value As String)
            _Ort = value
        End Set
    End Property

    Private _Land As String
    Public Property Land() As String
        Get
            Return _Land
        End Get
        Set(ByVal value As String)
            _Land = value
        End Set
    End Property

    Private _UnternehmensGegenstand As String
    Public Property UnternehmensGegenstand() As String
        Get
            Return _UnternehmensGegenstand
        End Get
        Set(ByVal value As String)
            _UnternehmensGegenstand = value
        End Set
    End Property

    Private _Postfach As String
    Public Property Postfach() As String
        Get
            Return _Postfach
        End Get
        Set(ByVal value As String)
            _Postfach = value
        End Set
    End Property

    ''' <summary>
    ''' PlzPostfach and PlzGross are columns separate from Plz; nothing copies or checks one against
    ''' the other.
    ''' </summary>
    Private _PlzPostfach As String
    Public Property PlzPostfach() As String
        Get
            Return _PlzPostfach
        End Get
        Set(ByVal value As String)
            _PlzPostfach = value
        End Set
    End Property

    Private _PlzGross As String
    Public Property PlzGross() As String
        Get
            Return _PlzGross
        End Get
        Set(ByVal value As String)
            _PlzGross = value
        End Set
    End Property

    ''' <summary>
    ''' Phone, fax, mobile, email and URL values are stored exactly as assigned; no format is
    ''' enforced before they are written out.
    ''' </summary>
    Private _Tel1Nr As String
    Public Property Tel1Nr() As String
        Get
            Return _Tel1Nr
        End Get
        Set(ByVal value As String)
            _Tel1Nr = value
        End Set
    End Property

    Private _Tel2Nr As String
    Public Property Tel2Nr() As String
        Get
            Return _Tel2Nr
        End Get
        Set(ByVal value As String)
            _Tel2Nr = value
        End Set
    End Property

    Private _Fax As String
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(ByVal value As String)
            _Fax = value
        End Set
    End Property

    Private _Mobil As String
    Public Property Mobil() As String
        Get
            Return _Mobil
        End Get
        Set(ByVal value As String)
            _Mobil = value
        End Set
    End Property

    Private _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Private _Url As String
    Public Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal value As String)
            _Url = value
        End Set
    End Property


    ''' <summary>
    ''' The tax office number is text while Kontenrahmen below is a Long, so the former keeps any
    ''' leading zeros and the latter is written as plain digits, e.g. 3 becomes "3".
    ''' </summary>
    Private _FinanzamtNr As String

    Public Property FinanzamtNr() As String
        Get
            Return _FinanzamtNr
        End Get
        Set(ByVal value As String)
            _FinanzamtNr = value
        End Set
    End Property

    Private _FinanzamtName As String
    Public Property FinanzamtName() As String
        Get
            Return _FinanzamtName
        End Get
        Set(ByVal value As String)
            _FinanzamtName = value
        End Set
    End Property

    Private _Steuernummer As String
    Public Property Steuernummer() As String
        Get
            Return _Steuernummer
        End Get
        Set(ByVal value As String)
            _Steuernummer = value
        End Set
    End Property

    Private _Kontenrahmen As Long
    Public Property Kontenrahmen() As Long
        Get
            Return _Kontenrahmen
        End Get
        Set(ByVal value As Long)
            _Kontenrahmen = value
        End Set
    End Property

    Private _Versteuerung As String
    Public Property Versteuerung() As String
        Get
            Return _Versteuerung
        End Get
        Set(ByVal value As String)
            _Versteuerung = value
        End Set
    End Property

    ''' <summary>
    ''' Hauswaehrung is free text; whatever code is assigned appears unchanged in its column.
    ''' </summary>
    Private _Hauswaehrung As String
    Public Property Hauswaehrung() As String
        Get
            Return _Hauswaehrung
        End Get
        Set(ByVal value As String)
            _Hauswaehrung = value
        End Set
    End Property

    ''' <summary>
    ''' VerdichtForderungen and VerdichtVerbindlichkeiten are Longs, so an unset value is output as
    ''' "0", which a reader of the line cannot tell apart from an explicit 0.
    ''' </summary>
    Private _VerdichtForderungen As Long
    Public Property VerdichtForderungen() As Long
        Get
            Return _VerdichtForderungen
        End Get
        Set(ByVal value As Long)
            _VerdichtForderungen = value
        End Set
    End Property

    Private _VerdichtVerbindlichkeiten As Long
    Public Property VerdichtVerbindlichkeiten() As Long
        Get
            Return _VerdichtVerbindlichkeiten
        End Get
        Set(ByVal value As Long)
            _VerdichtVerbindlichkeiten = value
        End Set
    End Property

    ''' <summary>
    ''' The six account numbers SvKonto* and DifferenzKonto* appear in this order at the end of the
    ''' output line, each as Long digits, with 0 when not assigned.
    ''' </summary>
    Private _SvKontoSach As Long
    Public Property SvKontoSach() As Long
        Get
            Return _SvKontoSach
        End Get
        Set(ByVal value As Long)
            _SvKontoSach = value
        End Set
    End Property

    Private _SvKontoDebitor As Long
    Public Property SvKontoDebitor() As Long
        Get
            Return _SvKontoDebitor
        End Get
        Set(ByVal value As Long)
            _SvKontoDebitor = value
        End Set
    End Property


    Private _SvKontoKreditor As Long
    Public Property SvKontoKreditor() As Long
        Get
            Return _SvKontoKreditor
        End Get
        Set(ByVal value As Long)
            _SvKontoKreditor = value
        End Set
    End Property


    Private _DifferenzKontoSach As Long
    Public Property DifferenzKontoSach() As Long
        Get
            Return _DifferenzKontoSach
        End Get
        Set(ByVal value As Long)
            _DifferenzKontoSach = value
        End Set
    End Property

    Private _DifferenzKontoDebitor As Long
    Public Property DifferenzKontoDebitor() As Long
        Get
            Return _DifferenzKontoDebitor
        End Get
        Set(ByVal value As Long)
            _DifferenzKontoDebitor = value
        End Set
    End Property

    Private _DifferenzKontoKreditor As Long
    Public Property DifferenzKontoKreditor() As Long
        Get
            Return _DifferenzKontoKreditor
        End Get
        Set(ByVal value As Long)
            _DifferenzKontoKreditor = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the line by appending each property and a semicolon to Ausgabe in declaration order:
    ''' MandantNummer, the 20 text fields from Name1 to Steuernummer, Kontenrahmen, Versteuerung,
    ''' Hauswaehrung and the eight account Longs. For example, with MandantNummer 1001, Name1
    ''' "Alpha" and nothing else set, the result starts "1001;Alpha;;" and ends "0;0;0;0;0;0;0;0;"
    ''' followed by CR LF. Changing the order here changes the column positions in the produced
    ''' text.
    ''' </summary>
    Public Function AusgebenMandant() As String

        ' Values are not quoted or escaped, so a semicolon inside a text property, for instance in
        ' Name2, adds an extra column for any reader that splits on this separator.
        Dim FeldTrenner As String = ";"

        ' Each step extends Ausgabe itself rather than a local string, so a second call on the
        ' same object appends a second line after the first and returns both.
        Ausgabe = Ausgabe & MandantNummer & FeldTrenner
        Ausgabe = Ausgabe & Name1 & FeldTrenner
        Ausgabe = Ausgabe & Name2 & FeldTrenner
        Ausgabe = Ausgabe & Kurzbezeichnung & FeldTrenner
        Ausgabe = Ausgabe & Strasse & FeldTrenner
        Ausgabe = Ausgabe & Plz & FeldTrenner
        Ausgabe = Ausgabe & Ort & FeldTrenner
        Ausgabe = Ausgabe & Land & FeldTrenner
        Ausgabe = Ausgabe & UnternehmensGegenstand & FeldTrenner
        Ausgabe = Ausgabe & Postfach & FeldTrenner
        Ausgabe = Ausgabe & PlzPostfach & FeldTrenner
        Ausgabe = Ausgabe & PlzGross & FeldTrenner
        Ausgabe = Ausgabe & Tel1Nr & FeldTrenner
        Ausgabe = Ausgabe & Tel2Nr & FeldTrenner
        Ausgabe = Ausgabe & Fax & FeldTrenner
        Ausgabe = Ausgabe & Mobil & FeldTrenner
        Ausgabe = Ausgabe & Email & FeldTrenner
        Ausgabe = Ausgabe & Url & FeldTrenner
        Ausgabe = Ausgabe & FinanzamtNr & FeldTrenner
        Ausgabe = Ausgabe & FinanzamtName & FeldTrenner
        Ausgabe = Ausgabe & Steuernummer & FeldTrenner
        Ausgabe = Ausgabe & Kontenrahmen & FeldTrenner
        Ausgabe = Ausgabe & Versteuerung & FeldTrenner
        Ausgabe = Ausgabe & Hauswaehrung & FeldTrenner
        Ausgabe = Ausgabe & VerdichtForderungen & FeldTrenner
        Ausgabe = Ausgabe & VerdichtVerbindlichkeiten & FeldTrenner
        Ausgabe = Ausgabe & SvKontoSach & FeldTrenner
        Ausgabe = Ausgabe & SvKontoDebitor & FeldTrenner
        Ausgabe = Ausgabe & SvKontoKreditor & FeldTrenner
        Ausgabe = Ausgabe & DifferenzKontoSach & FeldTrenner
        Ausgabe = Ausgabe & DifferenzKontoDebitor & FeldTrenner
        ' The last value is also followed by a semicolon before CR LF, so splitting one line
        ' without its line break on ";" yields 33 parts, the last of them empty.
        Ausgabe = Ausgabe & DifferenzKontoKreditor & FeldTrenner & vbCrLf
        ' Returns the complete accumulated buffer; the same text stays in Ausgabe after the call.
        Return Ausgabe
    End Function
End Class
