' Holds one account record in a flat set of typed properties and turns it into a
' semicolon-separated text line. A caller sets the properties it knows, then calls
' AusgebenSachkonten, which reads all of them back through their getters, appends one line to the
' public Ausgabe buffer and returns that buffer. Ausgabe is the only state that carries over
' between calls, so a caller either resets it to "" for each record or reuses one instance to
' gather several lines. With Option Strict Off, callers may assign values of another type to these
' properties; the conversion then happens at run time and fails there if the value cannot be
' converted.
Option Strict Off
Option Explicit On

''' <summary>
''' One general-ledger account held as plain properties with no validation, plus AusgebenSachkonten,
''' which turns them into one semicolon-separated export line.
''' </summary>
Public Class Sachkonten

    ''' <summary>
    ''' String fields start as Nothing until set; the export writes an unset one as an empty column.
    ''' </summary>
    Private _Mandant As String
    ''' <summary>
    ''' Stored as Long, so the account number is exported as plain digits with no grouping or
    ''' leading zeros.
    ''' </summary>
    Private _KONTO As Long
    ''' <summary>
    ''' BEZEICHNUNG and the other text fields are exported verbatim, so Nothing and an empty string
    ''' both end up as the same empty column, and a reader of the export cannot tell them apart.
    ''' </summary>
    Private _BEZEICHNUNG As String
    Private _KURZBEZ As String
    Private _KONTENART As String
    Private _KOST1EiNGABE As String
    Private _KOST2EINGABE As String
    Private _UNTERKONTENJA As String
    ''' <summary>
    ''' Both fields are held as text rather than numbers, so whatever format the caller stores here
    ''' reaches the export unchanged; nothing in this class checks or normalizes it.
    ''' </summary>
    Private _STEUERSLBeginnWJ As String
    Private _STEUERSLEndeWJ As String
    ''' <summary>
    ''' GESPERRT is a String, not a Boolean: any value the caller assigns is written as it is, and
    ''' no value is mapped to a fixed flag form.
    ''' </summary>
    Private _GESPERRT As String
    Private _HINWEIS As String

    ''' <summary>
    ''' Plan figures 1 to 12 and PlanzahlGesamt are independent values; nothing here keeps the total
    ''' equal to their sum.
    ''' </summary>
    Private _Planzahl1 As Double
    ''' <summary>
    ''' Double fields start at 0, and CStr writes an unset one as "0". In the export, a plan figure
    ''' the caller never set therefore looks the same as one set to zero.
    ''' </summary>
    Private _Planzahl2 As Double
    Private _Planzahl3 As Double
    Private _Planzahl4 As Double
    Private _Planzahl5 As Double
    Private _Planzahl6 As Double
    Private _Planzahl7 As Double
    Private _Planzahl8 As Double
    Private _Planzahl9 As Double
    Private _Planzahl10 As Double
    Private _Planzahl11 As Double
    Private _Planzahl12 As Double
    Private _PlanzahlGesamt As Double

    ''' <summary>
    ''' Opening balance, debit, credit and balance are stored as given; no property derives SALDO
    ''' from the others.
    ''' </summary>
    Private _AB As Double
    ''' <summary>
    ''' SOLL and HABEN are kept apart from the period values SOLL01 to SOLL14 and HABEN01 to
    ''' HABEN14. Nothing makes a total match the sum of its periods.
    ''' </summary>
    Private _SOLL As Double
    Private _HABEN As Double
    Private _SALDO As Double

    ''' <summary>
    ''' Debit and credit run to 14 periods while SaldoBewegung runs to 12, so the three blocks
    ''' differ in length in the export.
    ''' </summary>
    Private _SOLL01 As Double
    Private _SOLL02 As Double
    Private _SOLL03 As Double
    Private _SOLL04 As Double
    Private _SOLL05 As Double
    Private _SOLL06 As Double
    Private _SOLL07 As Double
    Private _SOLL08 As Double
    Private _SOLL09 As Double
    Private _SOLL10 As Double
    Private _SOLL11 As Double
    Private _SOLL12 As Double
    ''' <summary>
    ''' SOLL13 and SOLL14, like HABEN13 and HABEN14, have no SaldoBewegung counterpart, because that
    ''' block stops at 12.
    ''' </summary>
    Private _SOLL13 As Double
    Private _SOLL14 As Double

    Private _HABEN01 As Double
    Private _HABEN02 As Double
    Private _HABEN03 As Double
    Private _HABEN04 As Double
    Private _HABEN05 As Double
    Private _HABEN06 As Double
    Private _HABEN07 As Double
    Private _HABEN08 As Double
    Private _HABEN09 As Double
    Private _HABEN10 As Double
    Private _HABEN11 As Double
    Private _HABEN12 As Double
    Private _HABEN13 As Double
    Private _HABEN14 As Double

    ''' <summary>
    ''' The SaldoBewegung values are stored separately. No property computes a period's movement
    ''' from its SOLL and HABEN values, so the caller must set all three consistently if they are
    ''' meant to agree.
    ''' </summary>
    Private _SaldoBewegung01 As Double
    Private _SaldoBewegung02 As Double
    Private _SaldoBewegung03 As Double
    Private _SaldoBewegung04 As Double
    Private _SaldoBewegung05 As Double
    Private _SaldoBewegung06 As Double
    Private _SaldoBewegung07 As Double
    Private _SaldoBewegung08 As Double
    Private _SaldoBewegung09 As Double
    Private _SaldoBewegung10 As Double
    Private _SaldoBewegung11 As Double
    Private _SaldoBewegung12 As Double

    ''' <summary>
    ''' Public and never cleared inside the class. Each call to AusgebenSachkonten appends to it, so
    ''' its content grows with every call on the same instance.
    ''' </summary>
    Public Ausgabe As String = ""

    ''' <summary>
    ''' Plain pass-through: the setter stores any value, including Nothing, and the getter returns
    ''' it unchanged. AusgebenSachkonten reads it through this getter for column 1.
    ''' </summary>
    Public Property Mandant() As String
        Get
            ' Returns the field as stored, so reading an unset text property gives Nothing, not an
            ' empty string; callers that call string methods on the result must allow for that.
            Return Me._Mandant
        End Get
        Set(ByVal Value As String)
            ' Assigning here does not touch Ausgabe. A line already built keeps the old value
            ' until AusgebenSachkonten runs again and appends a new line.
            _Mandant = Value
        End Set
    End Property

    ''' <summary>
    ''' A Long holds whole numbers only. Under Option Strict Off, assigning a Double converts it
    ''' implicitly and rounds a tie to the nearest even number, so 1200.5 is stored as 1200 and
    ''' 1201.5 as 1202. A String such as "1200" is converted too, and a non-numeric one fails at run
    ''' time.
    ''' </summary>
    Public Property KONTO() As Long
        Get
            Return Me._KONTO
        End Get
        Set(ByVal Value As Long)
            _KONTO = Value
        End Set
    End Property

    Public Property BEZEICHNUNG() As String
        Get
            Return Me._BEZEICHNUNG
        End Get
        Set(ByVal Value As String)
            _BEZEICHNUNG = Value
        End Set
    End Property

    Public Property KURZBEZ() As String
        Get
            Return Me._KURZBEZ
        End Get
        Set(ByVal Value As String)
            _KURZBEZ = Value
        End Set
    End Property

    Public Property KONTENART() As String
        Get
            Return Me._KONTENART
        End Get
        Set(ByVal Value As String)
            _KONTENART = Value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic names are not case-sensitive, so callers that write KOST1EINGABE reach this
    ''' same property despite the mixed casing.
    ''' </summary>
    Public Property KOST1EiNGABE() As String
        Get
            Return Me._KOST1EiNGABE
        End Get
        Set(ByVal Value As String)
            _KOST1EiNGABE = Value
        End Set
    End Property

    Public Property KOST2EINGABE() As String
        Get
            Return Me._KOST2EINGABE
        End Get
        Set(ByVal Value As String)
            _KOST2EINGABE = Value
        End Set
    End Property

    Public Property UNTERKONTENJA() As String
        Get
            Return Me._UNTERKONTENJA
        End Get
        Set(ByVal Value As String)
            _UNTERKONTENJA = Value
        End Set
    End Property

    Public Property STEUERSLBeginnWJ() As String
        Get
            Return Me._STEUERSLBeginnWJ
        End Get
        Set(ByVal Value As String)
            _STEUERSLBeginnWJ = Value
        End Set
    End Property

    Public Property STEUERSLEndeWJ() As String
        Get
            Return Me._STEUERSLEndeWJ
        End Get
        Set(ByVal Value As String)
            _STEUERSLEndeWJ = Value
        End Set
    End Property

    Public Property GESPERRT() As String
        Get
            Return Me._GESPERRT
        End Get
        Set(ByVal Value As String)
            _GESPERRT = Value
        End Set
    End Property

    Public Property HINWEIS() As String
        Get
            Return Me._HINWEIS
        End Get
        Set(ByVal Value As String)
            _HINWEIS = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Double, including negative values, NaN and infinity. CStr later
    ''' writes NaN and infinity as the current culture's symbols rather than as digits.
    ''' </summary>
    Public Property Planzahl1() As Double
        Get
            Return Me._Planzahl1
        End Get
        Set(ByVal Value As Double)
            _Planzahl1 = Value
        End Set
    End Property

    Public Property Planzahl2() As Double
        Get
            Return Me._Planzahl2
        End Get
        Set(ByVal Value As Double)
            _Planzahl2 = Value
        End Set
    End Property

    Public Property Planzahl3() As Double
        Get
            Return Me._Planzahl3
        End Get
        Set(ByVal Value As Double)
            _Planzahl3 = Value
        End Set
    End Property

    Public Property Planzahl4() As Double
        Get
            Return Me._Planzahl4
        End Get
        Set(ByVal Value As Double)
            _Planzahl4 = Value
        End Set
    End Property

    Public Property Planzahl5() As Double
        Get
            Return Me._Planzahl5
        End Get
        Set(ByVal Value As Double)
            _Planzahl5 = Value
        End Set
    End Property

    Public Property Planzahl6() As Double
        Get
            Return Me._Planzahl6
        End Get
        Set(ByVal Value As Double)
            _Planzahl6 = Value
        End Set
    End Property

    Public Property Planzahl7() As Double
        Get
            Return Me._Planzahl7
        End Get
        Set(ByVal Value As Double)
            _Planzahl7 = Value
        End Set
    End Property

    Public Property Planzahl8() As Double
        Get
            Return Me._Planzahl8
        End Get
        Set(ByVal Value As Double)
            _Planzahl8 = Value
        End Set
    End Property

    Public Property Planzahl9() As Double
        Get
            Return Me._Planzahl9
        End Get
        Set(ByVal Value As Double)
            _Planzahl9 = Value
        End Set
    End Property

    Public Property Planzahl10() As Double
        Get
            Return Me._Planzahl10
        End Get
        Set(ByVal Value As Double)
            _Planzahl10 = Value
        End Set
    End Property

    Public Property Planzahl11() As Double
        Get
            Return Me._Planzahl11
        End Get
        Set(ByVal Value As Double)
            _Planzahl11 = Value
        End Set
    End Property

    Public Property Planzahl12() As Double
        Get
            Return Me._Planzahl12
        End Get
        Set(ByVal Value As Double)
            _Planzahl12 = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the twelve monthly values does not update this property, and setting it does not
    ''' change them.
    ''' </summary>
    Public Property PlanzahlGesamt() As Double
        Get
            Return Me._PlanzahlGesamt
        End Get
        Set(ByVal Value As Double)
            _PlanzahlGesamt = Value
        End Set
    End Property

    Public Property AB() As Double
        Get
            Return Me._AB
        End Get
        Set(ByVal Value As Double)
            _AB = Value
        End Set
    End Property

    Public Property SOLL() As Double
        Get
            Return Me._SOLL
        End Get
        Set(ByVal Value As Double)
            _SOLL = Value
        End Set
    End Property

    Public Property HABEN() As Double
        Get
            Return Me._HABEN
        End Get
        Set(ByVal Value As Double)
            _HABEN = Value
        End Set
    End Property

    ''' <summary>
    ''' Example: with AB 100, SOLL 50 and HABEN 30, SALDO still reads 0 until the caller assigns it,
    ''' and the export writes that 0 in column 29.
    ''' </summary>
    Public Property SALDO() As Double
        Get
            Return Me._SALDO
        End Get
        Set(ByVal Value As Double)
            _SALDO = Value
        End Set
    End Property

    ''' <summary>
    ''' The period properties are plain pass-through like the rest. A period the caller never sets
    ''' reads 0 and is exported as "0".
    ''' </summary>
    Public Property SOLL01() As Double
        Get
            Return Me._SOLL01
        End Get
        Set(ByVal Value As Double)
            _SOLL01 = Value
        End Set
    End Property

    Public Property SOLL02() As Double
        Get
            Return Me._SOLL02
        End Get
        Set(ByVal Value As Double)
            _SOLL02 = Value
        End Set
    End Property

    Public Property SOLL03() As Double
        Get
            Return Me._SOLL03
        End Get
        Set(ByVal Value As Double)
            _SOLL03 = Value
        End Set
    End Property

    Public Property SOLL04() As Double
        Get
            Return Me._SOLL04
        End Get
        Set(ByVal Value As Double)
            _SOLL04 = Value
        End Set
    End Property

    Public Property SOLL05() As Double
        Get
            Return Me._SOLL05
        End Get
        Set(ByVal Value As Double)
            _SOLL05 = Value
        End Set
    End Property

    Public Property SOLL06() As Double
        Get
            Return Me._SOLL06
        End Get
        Set(ByVal Value As Double)
            _SOLL06 = Value
        End Set
    End Property

    Public Property SOLL07() As Double
        Get
            Return Me._SOLL07
        End Get
        Set(ByVal Value As Double)
            _SOLL07 = Value
        End Set
    End Property

    Public Property SOLL08() As Double
        Get
            Return Me._SOLL08
        End Get
        Set(ByVal Value As Double)
            _SOLL08 = Value
        End Set
    End Property

    Public Property SOLL09() As Double
        Get
            Return Me._SOLL09
        End Get
        Set(ByVal Value As Double)
            _SOLL09 = Value
        End Set
    End Property

    Public Property SOLL10() As Double
        Get
            Return Me._SOLL10
        End Get
        Set(ByVal Value As Double)
            _SOLL10 = Value
        End Set
    End Property

    Public Property SOLL11() As Double
        Get
            Return Me._SOLL11
        End Get
        Set(ByVal Value As Double)
            _SOLL11 = Value
        End Set
    End Property

    Public Property SOLL12() As Double
        Get
            Return Me._SOLL12
        End Get
        Set(ByVal Value As Double)
            _SOLL12 = Value
        End Set
    End Property

    Public Property SOLL13() As Double
        Get
            Return Me._SOLL13
        End Get
        Set(ByVal Value As Double)
            _SOLL13 = Value
        End Set
    End Property

    ''' <summary>
    ''' SOLL14 ends the debit block at column 43: 12 master, 13 plan and 4 total fields make 29,
    ''' plus 14 periods.
    ''' </summary>
    Public Property SOLL14() As Double
        Get
            Return Me._SOLL14
        End Get
        Set(ByVal Value As Double)
            _SOLL14 = Value
        End Set
    End Property

    ''' <summary>
    ''' HABEN01 lands in column 44, directly after SOLL14 in column 43.
    ''' </summary>
    Public Property HABEN01() As Double
        Get
            Return Me._HABEN01
        End Get
        Set(ByVal Value As Double)
            _HABEN01 = Value
        End Set
    End Property

    Public Property HABEN02() As Double
        Get
            Return Me._HABEN02
        End Get
        Set(ByVal Value As Double)
            _HABEN02 = Value
        End Set
    End Property

    Public Property HABEN03() As Double
        Get
            Return Me._HABEN03
        End Get
        Set(ByVal Value As Double)
            _HABEN03 = Value
        End Set
    End Property

    Public Property HABEN04() As Double
        Get
            Return Me._HABEN04
        End Get
        Set(ByVal Value As Double)
            _HABEN04 = Value
        End Set
    End Property

    Public Property HABEN05() As Double
        Get
            Return Me._HABEN05
        End Get
        Set(ByVal Value As Double)
            _HABEN05 = Value
        End Set
    End Property

    Public Property HABEN06() As Double
        Get
            Return Me._HABEN06
        End Get
        Set(ByVal Value As Double)
            _HABEN06 = Value
        End Set
    End Property

    Public Property HABEN07() As Double
        Get
            Return Me._HABEN07
        End Get
        Set(ByVal Value As Double)
            _HABEN07 = Value
        End Set
    End Property

    Public Property HABEN08() As Double
        Get
            Return Me._HABEN08
        End Get
        Set(ByVal Value As Double)
            _HABEN08 = Value
        End Set
    End Property

    Public Property HABEN09() As Double
        Get
            Return Me._HABEN09
        End Get
        Set(ByVal Value As Double)
            _HABEN09 = Value
        End Set
    End Property

    Public Property HABEN10() As Double
        Get
            Return Me._HABEN10
        End Get
        Set(ByVal Value As Double)
            _HABEN10 = Value
        End Set
    End Property

    Public Property HABEN11() As Double
        Get
            Return Me._HABEN11
        End Get
        Set(ByVal Value As Double)
            _HABEN11 = Value
        End Set
    End Property

    Public Property HABEN12() As Double
        Get
            Return Me._HABEN12
        End Get
        Set(ByVal Value As Double)
            _HABEN12 = Value
        End Set
    End Property

    Public Property HABEN13() As Double
        Get
            Return Me._HABEN13
        End Get
        Set(ByVal Value As Double)
            _HABEN13 = Value
        End Set
    End Property

    ''' <summary>
    ''' HABEN14 closes the credit block at column 57, which is 43 plus 14.
    ''' </summary>
    Public Property HABEN14() As Double
        Get
            Return Me._HABEN14
        End Get
        Set(ByVal Value As Double)
            _HABEN14 = Value
        End Set
    End Property


    ''' <summary>
    ''' SaldoBewegung01 lands in column 58, and SaldoBewegung12 in column 69, the last data column.
    ''' </summary>
    Public Property SaldoBewegung01() As Double
        Get
            Return Me._SaldoBewegung01
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung01 = Value
        End Set
    End Property

    Public Property SaldoBewegung02() As Double
        Get
            Return Me._SaldoBewegung02
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung02 = Value
        End Set
    End Property

    Public Property SaldoBewegung03() As Double
        Get
            Return Me._SaldoBewegung03
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung03 = Value
        End Set
    End Property

    Public Property SaldoBewegung04() As Double
        Get
            Return Me._SaldoBewegung04
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung04 = Value
        End Set
    End Property

    Public Property SaldoBewegung05() As Double
        Get
            Return Me._SaldoBewegung05
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung05 = Value
        End Set
    End Property

    Public Property SaldoBewegung06() As Double
        Get
            Return Me._SaldoBewegung06
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung06 = Value
        End Set
    End Property

    Public Property SaldoBewegung07() As Double
        Get
            Return Me._SaldoBewegung07
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung07 = Value
        End Set
    End Property

    Public Property SaldoBewegung08() As Double
        Get
            Return Me._SaldoBewegung08
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung08 = Value
        End Set
    End Property

    Public Property SaldoBewegung09() As Double
        Get
            Return Me._SaldoBewegung09
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung09 = Value
        End Set
    End Property

    Public Property SaldoBewegung10() As Double
        Get
            Return Me._SaldoBewegung10
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung10 = Value
        End Set
    End Property

    Public Property SaldoBewegung11() As Double
        Get
            Return Me._SaldoBewegung11
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung11 = Value
        End Set
    End Property

    Public Property SaldoBewegung12() As Double
        Get
            Return Me._SaldoBewegung12
        End Get
        Set(ByVal Value As Double)
            _SaldoBewegung12 = Value
        End Set
    End Property


    ''' <summary>
    ''' Builds one line of 69 fields in a fixed order: 12 master fields, 13 plan figures, AB, SOLL,
    ''' HABEN, SALDO, 14 debit periods, 14 credit periods, 12 balance movements. A reader of the
    ''' export depends on this order, so moving, adding or removing a field shifts every later
    ''' column.
    ''' </summary>
    Function AusgebenSachkonten() As String
        ' Values are written without quoting or escaping. A semicolon or line break inside a text
        ' field therefore adds columns or lines for any reader that splits on this separator.
        Dim Trenner As String = ";"
        ' In Visual Basic, + between a String and Nothing yields the String, so an unset text
        ' field becomes an empty column instead of raising an error.
        Ausgabe = Ausgabe + Mandant + Trenner
        ' Column 2. CStr on a Long gives only digits and an optional minus sign, for example 1200
        ' becomes "1200".
        Ausgabe = Ausgabe + CStr(KONTO) + Trenner
        ' Columns 3 to 12 follow the same order as the field declarations, and the
        ' Nothing-to-empty rule above applies to each of them.
        Ausgabe = Ausgabe + BEZEICHNUNG + Trenner
        Ausgabe = Ausgabe + KURZBEZ + Trenner
        Ausgabe = Ausgabe + KONTENART + Trenner
        Ausgabe = Ausgabe + KOST1EiNGABE + Trenner
        Ausgabe = Ausgabe + KOST2EINGABE + Trenner
        Ausgabe = Ausgabe + UNTERKONTENJA + Trenner
        Ausgabe = Ausgabe + STEUERSLBeginnWJ + Trenner
        Ausgabe = Ausgabe + STEUERSLEndeWJ + Trenner
        ' GESPERRT is column 11 and HINWEIS column 12, the last text column before the numeric
        ' block starts.
        Ausgabe = Ausgabe + GESPERRT + Trenner
        Ausgabe = Ausgabe + HINWEIS + Trenner


        ' Columns 13 to 25. CStr on a Double follows the current thread culture, so 1234.5 becomes
        ' "1234,5" under German settings and "1234.5" under English ones. The output is only
        ' comparable between machines with the same culture, and an unset value becomes "0".
        Ausgabe = Ausgabe + CStr(Planzahl1) + Trenner
        ' Each value is read through its property getter, not its field, so any logic placed in a
        ' getter also changes the exported text. The semicolon separator does not clash with the
        ' German decimal comma, so a value such as "1234,5" stays one column.
        Ausgabe = Ausgabe + CStr(Planzahl2) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl3) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl4) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl5) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl6) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl7) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl8) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl9) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl10) + Trenner
        Ausgabe = Ausgabe + CStr(Planzahl11) + Trenner
        ' Planzahl12 is column 24, so PlanzahlGesamt follows as column 25.
        Ausgabe = Ausgabe + CStr(Planzahl12) + Trenner
        ' Written as stored, not recomputed from the twelve values above it.
        Ausgabe = Ausgabe + CStr(PlanzahlGesamt) + Trenner

        ' Columns 26 to 29, in the order AB, SOLL, HABEN, SALDO.
        Ausgabe = Ausgabe + CStr(AB) + Trenner
        ' SOLL is column 27 and HABEN column 28, between AB at 26 and SALDO at 29.
        Ausgabe = Ausgabe + CStr(SOLL) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN) + Trenner
        Ausgabe = Ausgabe + CStr(SALDO) + Trenner

        ' Columns 30 to 43, one per debit period from 01 to 14.
        Ausgabe = Ausgabe + CStr(SOLL01) + Trenner
        ' Strings are immutable, so every + builds a new string that contains all of Ausgabe so
        ' far. On an instance that has gathered many lines, each call copies that whole text once
        ' per field, about 70 times.
        Ausgabe = Ausgabe + CStr(SOLL02) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL03) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL04) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL05) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL06) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL07) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL08) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL09) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL10) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL11) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL12) + Trenner
        ' SOLL13 is column 42. The fourteen debit periods sit at column 29 plus the period number.
        Ausgabe = Ausgabe + CStr(SOLL13) + Trenner
        Ausgabe = Ausgabe + CStr(SOLL14) + Trenner

        ' Columns 44 to 57, one per credit period from 01 to 14.
        Ausgabe = Ausgabe + CStr(HABEN01) + Trenner
        ' The credit block repeats the debit layout of 14 periods, so credit period n is at column
        ' 43 plus n. For n = 5, debit is column 34 and credit is column 48.
        Ausgabe = Ausgabe + CStr(HABEN02) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN03) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN04) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN05) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN06) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN07) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN08) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN09) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN10) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN11) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN12) + Trenner
        Ausgabe = Ausgabe + CStr(HABEN13) + Trenner
        ' The credit block ends with HABEN14 in column 57. The balance movements start right at
        ' column 58, with no empty placeholder for periods 13 and 14.
        Ausgabe = Ausgabe + CStr(HABEN14) + Trenner

        ' Columns 58 to 69, only 12 balance movements.
        Ausgabe = Ausgabe + CStr(SaldoBewegung01) + Trenner
        ' Balance movement n sits at column 57 plus n, so SaldoBewegung02 is column 59.
        Ausgabe = Ausgabe + CStr(SaldoBewegung02) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung03) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung04) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung05) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung06) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung07) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung08) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung09) + Trenner
        Ausgabe = Ausgabe + CStr(SaldoBewegung10) + Trenner
        ' SaldoBewegung11 is column 68, which leaves only SaldoBewegung12 for column 69.
        Ausgabe = Ausgabe + CStr(SaldoBewegung11) + Trenner
        ' The last field still gets a trailing separator before vbCrLf. Splitting the line on ";"
        ' therefore yields 70 parts, the last one empty. vbCrLf makes each call produce one
        ' complete line.
        Ausgabe = Ausgabe + CStr(SaldoBewegung12) + Trenner + vbCrLf

        ' Returns everything in Ausgabe, not only the line just built. After two calls on the same
        ' instance without resetting Ausgabe to "", the result holds two lines.
        AusgebenSachkonten = Ausgabe
    End Function

End Class
