''' <summary>
''' Carries one open item in plain properties: the posting (account, counter-account, amount, dates,
''' document numbers, keys, cost centres, discount base), the CPD-prefixed payee data, alternative
''' payment and tax keys, a document link, an exchange rate, dunning data with nine dates, and
''' several status texts. Every member returns exactly what was last assigned, with no validation,
''' conversion or cross-check between fields. KONTO is a Long, BETRAG and SKONTIERBETRAG are Doubles
''' and the keys are Integers, all starting at 0. Every other member, dates, rate and tax percent
''' included, is a String starting as Nothing, so parsing and formatting rest with callers.
''' </summary>
Public Class OffenePosten

    ''' <summary>
    ''' Account number as Long, default 0; unlike GEGENKONTO it cannot hold leading zeros or
    ''' letters.
    ''' </summary>
    Private _KONTO As Long
    Public Property KONTO() As Long
        Get
            Return _KONTO
        End Get
        Set(ByVal value As Long)
            _KONTO = value
        End Set
    End Property

    ''' <summary>
    ''' The counter-account is text, so "0815" and "815" are different values here, and an unset
    ''' counter-account is Nothing rather than 0.
    ''' </summary>
    Private _GEGENKONTO As String
    Public Property GEGENKONTO() As String
        Get
            Return _GEGENKONTO
        End Get
        Set(ByVal value As String)
            _GEGENKONTO = value
        End Set
    End Property

    ''' <summary>
    ''' Amount as Double: binary floating point cannot hold most decimal fractions exactly, so 0.1 +
    ''' 0.2 gives 0.30000000000000004, and totals may need rounding to two places before comparison.
    ''' </summary>
    Private _BETRAG As Double
    Public Property BETRAG() As Double
        Get
            Return _BETRAG
        End Get
        Set(ByVal value As Double)
            _BETRAG = value
        End Set
    End Property

    Private _BUCHUNGSTEXT As String
    Public Property BUCHUNGSTEXT() As String
        Get
            Return _BUCHUNGSTEXT
        End Get
        Set(ByVal value As String)
            _BUCHUNGSTEXT = value
        End Set
    End Property

    ''' <summary>
    ''' The document date is a String; any text is accepted, so a date in an unexpected format only
    ''' shows up in code that later parses it.
    ''' </summary>
    Private _BELEGDATUM As String
    Public Property BELEGDATUM() As String
        Get
            Return _BELEGDATUM
        End Get
        Set(ByVal value As String)
            _BELEGDATUM = value
        End Set
    End Property

    ''' <summary>
    ''' VALUTADATUM and NETTODATUM follow the same rule: text kept as assigned, with no ordering
    ''' enforced against BELEGDATUM.
    ''' </summary>
    Private _VALUTADATUM As String
    Public Property VALUTADATUM() As String
        Get
            Return _VALUTADATUM
        End Get
        Set(ByVal value As String)
            _VALUTADATUM = value
        End Set
    End Property

    Private _NETTODATUM As String
    Public Property NETTODATUM() As String
        Get
            Return _NETTODATUM
        End Get
        Set(ByVal value As String)
            _NETTODATUM = value
        End Set
    End Property

    ''' <summary>
    ''' BELEGNR and BELEGNR2 are independent text fields; neither is derived from the other.
    ''' </summary>
    Private _BELEGNR As String
    Public Property BELEGNR() As String
        Get
            Return _BELEGNR
        End Get
        Set(ByVal value As String)
            _BELEGNR = value
        End Set
    End Property

    Private _BELEGNR2 As String
    Public Property BELEGNR2() As String
        Get
            Return _BELEGNR2
        End Get
        Set(ByVal value As String)
            _BELEGNR2 = value
        End Set
    End Property

    ''' <summary>
    ''' Integer key, 0 until assigned, so an unset key and an explicit 0 look the same to readers.
    ''' </summary>
    Private _BUCHUNGSSL As Integer
    Public Property BUCHUNGSSL() As Integer
        Get
            Return _BUCHUNGSSL
        End Get
        Set(ByVal value As Integer)
            _BUCHUNGSSL = value
        End Set
    End Property

    ''' <summary>
    ''' KOST1 and KOST2 are stored as text and start as Nothing.
    ''' </summary>
    Private _KOST1 As String
    Public Property KOST1() As String
        Get
            Return _KOST1
        End Get
        Set(ByVal value As String)
            _KOST1 = value
        End Set
    End Property

    Private _KOST2 As String
    Public Property KOST2() As String
        Get
            Return _KOST2
        End Get
        Set(ByVal value As String)
            _KOST2 = value
        End Set
    End Property

    ''' <summary>
    ''' The discount base is a separate Double; nothing here keeps it at or below BETRAG, so 50 may
    ''' stand next to an amount of 40.
    ''' </summary>
    Private _SKONTIERBETRAG As Double
    Public Property SKONTIERBETRAG() As Double
        Get
            Return _SKONTIERBETRAG
        End Get
        Set(ByVal value As Double)
            _SKONTIERBETRAG = value
        End Set
    End Property

    '"Stammdaten für definiertes Debitor-/Kreditorenkonto zum Buchungssatz"

    Private _CPDNAME As String
    ''' <summary>
    ''' First of the CPD-prefixed payee fields; all of them are Strings starting as Nothing and are
    ''' filled independently of KONTO.
    ''' </summary>
    Public Property CPDNAME() As String
        Get
            Return _CPDNAME
        End Get
        Set(ByVal value As String)
            _CPDNAME = value
        End Set
    End Property

    Private _CPDBRANCHE As String
    Public Property CPDBRANCHE() As String
        Get
            Return _CPDBRANCHE
        End Get
        Set(ByVal value As String)
            _CPDBRANCHE = value
        End Set
    End Property

    Private _CPDSTRASSE As String
    Public Property CPDSTRASSE() As String
        Get
            Return _CPDSTRASSE
        End Get
        Set(ByVal value As String)
            _CPDSTRASSE = value
        End Set
    End Property

    Private _CPDLAND As String
    Public Property CPDLAND() As String
        Get
            Return _CPDLAND
        End Get
        Set(ByVal value As String)
            _CPDLAND = value
        End Set
    End Property

    Private _CPDPLZ As String
    Public Property CPDPLZ() As String
        Get
            Return _CPDPLZ
        End Get
        Set(ByVal value As String)
            _CPDPLZ = value
        End Set
    End Property

    Private _CPDORT As String
    Public Property CPDORT() As String
        Get
            Return _CPDORT
        End Get
        Set(ByVal value As String)
            _CPDORT = value
        End Set
    End Property

    ''' <summary>
    ''' Bank code, account number and bank name sit side by side with CPD_IBAN and CPD_SWIFT below;
    ''' the class neither derives one set from the other nor checks them against each other.
    ''' </summary>
    Private _CPD_BLZ As String
    Public Property CPD_BLZ() As String
        Get
            Return _CPD_BLZ
        End Get
        Set(ByVal value As String)
            _CPD_BLZ = value
        End Set
    End Property

    Private _CPD_KONTONR As String
    Public Property CPD_KONTONR() As String
        Get
            Return _CPD_KONTONR
        End Get
        Set(ByVal value As String)
            _CPD_KONTONR = value
        End Set
    End Property

    Private _CPD_BANKNAME As String
    Public Property CPD_BANKNAME() As String
        Get
            Return _CPD_BANKNAME
        End Get
        Set(ByVal value As String)
            _CPD_BANKNAME = value
        End Set
    End Property

    ''' <summary>
    ''' The IBAN is stored as given, with or without spaces; no length or check-digit test is made.
    ''' </summary>
    Private _CPD_IBAN As String
    Public Property CPD_IBAN() As String
        Get
            Return _CPD_IBAN
        End Get
        Set(ByVal value As String)
            _CPD_IBAN = value
        End Set
    End Property

    Private _CPD_SWIFT As String
    Public Property CPD_SWIFT() As String
        Get
            Return _CPD_SWIFT
        End Get
        Set(ByVal value As String)
            _CPD_SWIFT = value
        End Set
    End Property

    ''' <summary>
    ''' ABW_ZAHLUNGSART is an Integer while ZahlungsArt further down is a String; the two are
    ''' separate fields, and setting one leaves the other untouched.
    ''' </summary>
    Private _ABW_ZAHLUNGSART As Integer
    Public Property ABW_ZAHLUNGSART() As Integer
        Get
            Return _ABW_ZAHLUNGSART
        End Get
        Set(ByVal value As Integer)
            _ABW_ZAHLUNGSART = value
        End Set
    End Property

    Private _ABW_ZAHLSL As Integer
    Public Property ABW_ZAHLSL() As Integer
        Get
            Return _ABW_ZAHLSL
        End Get
        Set(ByVal value As Integer)
            _ABW_ZAHLSL = value
        End Set
    End Property

    ''' <summary>
    ''' BUCHSTEUERSL and OPSTEUERSL are two independent tax keys on the same item, each 0 until set.
    ''' </summary>
    Private _BUCHSTEUERSL As Integer
    Public Property BUCHSTEUERSL() As Integer
        Get
            Return _BUCHSTEUERSL
        End Get
        Set(ByVal value As Integer)
            _BUCHSTEUERSL = value
        End Set
    End Property

    Private _OPSTEUERSL As Integer
    Public Property OPSTEUERSL() As Integer
        Get
            Return _OPSTEUERSL
        End Get
        Set(ByVal value As Integer)
            _OPSTEUERSL = value
        End Set
    End Property

    ''' <summary>
    ''' Document link text, stored without checking that it points to anything.
    ''' </summary>
    Private _BELEGLINK As String
    Public Property BELEGLINK() As String
        Get
            Return _BELEGLINK
        End Get
        Set(ByVal value As String)
            _BELEGLINK = value
        End Set
    End Property

    ''' <summary>
    ''' The exchange rate is kept as text, so the decimal separator stays as supplied; "1,08" and
    ''' "1.08" are different strings, and converting them to a number depends on the culture used.
    ''' </summary>
    Private _WKURS As String
    Public Property WKURS() As String
        Get
            Return _WKURS
        End Get
        Set(ByVal value As String)
            _WKURS = value
        End Set
    End Property


    ''' <summary>
    ''' The dunning level is a String, so "2" and "02" are distinct values, and comparing levels
    ''' needs a conversion first.
    ''' </summary>
    Private _Mahnstufe As String
    Public Property Mahnstufe() As String
        Get
            Return _Mahnstufe
        End Get
        Set(ByVal Value As String)
            _Mahnstufe = Value
        End Set
    End Property

    ''' <summary>
    ''' MahnSperre is also text; the class gives no meaning to any particular value.
    ''' </summary>
    Private _MahnSperre As String
    Public Property MahnSperre() As String
        Get
            Return _MahnSperre
        End Get
        Set(ByVal Value As String)
            _MahnSperre = Value
        End Set
    End Property


    ''' <summary>
    ''' MahnDatum0 to MahnDatum8 are nine separate properties rather than an array, so code that
    ''' walks them must name each one, and a tenth date needs a new property.
    ''' </summary>
    Private _MahnDatum0 As String
    Public Property MahnDatum0() As String
        Get
            Return _MahnDatum0
        End Get
        Set(ByVal Value As String)
            _MahnDatum0 = Value
        End Set
    End Property

    Private _MahnDatum1 As String
    Public Property MahnDatum1() As String
        Get
            Return _MahnDatum1
        End Get
        Set(ByVal Value As String)
            _MahnDatum1 = Value
        End Set
    End Property

    Private _MahnDatum2 As String
    Public Property MahnDatum2() As String
        Get
            Return _MahnDatum2
        End Get
        Set(ByVal Value As String)
            _MahnDatum2 = Value
        End Set
    End Property

    Private _MahnDatum3 As String
    Public Property MahnDatum3() As String
        Get
            Return _MahnDatum3
        End Get
        Set(ByVal Value As String)
            _MahnDatum3 = Value
        End Set
    End Property

    Private _MahnDatum4 As String
    Public Property MahnDatum4() As String
        Get
            Return _MahnDatum4
        End Get
        Set(ByVal Value As String)
            _MahnDatum4 = Value
        End Set
    End Property

    Private _MahnDatum5 As String
    Public Property MahnDatum5() As String
        Get
            Return _MahnDatum5
        End Get
        Set(ByVal Value As String)
            _MahnDatum5 = Value
        End Set
    End Property

    Private _MahnDatum6 As String
    Public Property MahnDatum6() As String
        Get
            Return _MahnDatum6
        End Get
        Set(ByVal Value As String)
            _MahnDatum6 = Value
        End Set
    End Property

    Private _MahnDatum7 As String
    Public Property MahnDatum7() As String
        Get
            Return _MahnDatum7
        End Get
        Set(ByVal Value As String)
            _MahnDatum7 = Value
        End Set
    End Property

    Private _MahnDatum8 As String
    Public Property MahnDatum8() As String
        Get
            Return _MahnDatum8
        End Get
        Set(ByVal Value As String)
            _MahnDatum8 = Value
        End Set
    End Property


    ' -----------------------------------------------------------------------------------------------------------
    ' Property:     SteuerArt          [UStArt] [ [ EG ] | [ Export | IMP [ DE | EWG ] ] ]
    ' -----------------------------------------------------------------------------------------------------------
    Private _SteuerArt As String
    ''' <summary>
    ''' Like the other text fields it accepts any value; the variants listed above are not checked.
    ''' </summary>
    Public Property SteuerArt() As String
        Get
            Return _SteuerArt
        End Get
        Set(ByVal Value As String)
            _SteuerArt = Value
        End Set
    End Property


    ' -----------------------------------------------------------------------------------------------------------
    ' Property:     SteuerProzent          [UStAlternative | MwStAlternativeProzentsatz | MwStAlternativeProzent]
    ' -----------------------------------------------------------------------------------------------------------
    Private _SteuerProzent As String
    ''' <summary>
    ''' The percentage is kept as text, so "19" and "19,0" are different strings, and arithmetic
    ''' needs parsing first.
    ''' </summary>
    Public Property SteuerProzent() As String
        Get
            Return _SteuerProzent
        End Get
        Set(ByVal Value As String)
            _SteuerProzent = Value
        End Set
    End Property


    ' -----------------------------------------------------------------------------------------------------------
    ' Property:  WaehrungsID         [ISO-Code der Währung "TORDEREL-Enumeration Währungskennzeichen"]
    ' -----------------------------------------------------------------------------------------------------------
    Private _WaehrungsID As String
    ''' <summary>
    ''' Currency identifier as text; nothing here ties it to WKURS or to the amounts.
    ''' </summary>
    Public Property WaehrungsID() As String
        Get
            Return _WaehrungsID
        End Get
        Set(ByVal Value As String)
            _WaehrungsID = Value
        End Set
    End Property

    ' -----------------------------------------------------------------------------------------------------------
    ' Property:     Mahnstatus          [Mahnstatus]
    ' -----------------------------------------------------------------------------------------------------------
    Private _Mahnstatus As String
    ''' <summary>
    ''' Mahnstatus is separate from Mahnstufe and MahnSperre; none of the three updates the others.
    ''' </summary>
    Public Property Mahnstatus() As String
        Get
            Return _Mahnstatus
        End Get
        Set(ByVal Value As String)
            _Mahnstatus = Value
        End Set
    End Property

    ' -----------------------------------------------------------------------------------------------------------
    ' Property:     Vermerk          [Vermerk]
    ' -----------------------------------------------------------------------------------------------------------
    Private _Vermerk As String
    Public Property Vermerk() As String
        Get
            Return _Vermerk
        End Get
        Set(ByVal Value As String)
            _Vermerk = Value
        End Set
    End Property

    ' -----------------------------------------------------------------------------------------------------------
    ' Property:     ZahlStatus          [ZahlStatus]
    ' -----------------------------------------------------------------------------------------------------------
    Private _ZahlStatus As String
    ''' <summary>
    ''' Payment status text, with no link in code to ABW_ZAHLSL or ZahlungsArt.
    ''' </summary>
    Public Property ZahlStatus() As String
        Get
            Return _ZahlStatus
        End Get
        Set(ByVal Value As String)
            _ZahlStatus = Value
        End Set
    End Property

    ' -----------------------------------------------------------------------------------------------------------
    ' Property:     ZahlungsArt          [ZahlungsArt]
    ' -----------------------------------------------------------------------------------------------------------
    Private _ZahlungsArt As String
    ''' <summary>
    ''' Last field of the record; text that starts as Nothing, as do the other status fields above.
    ''' </summary>
    Public Property ZahlungsArt() As String
        Get
            Return _ZahlungsArt
        End Get
        Set(ByVal Value As String)
            _ZahlungsArt = Value
        End Set
    End Property

End Class
