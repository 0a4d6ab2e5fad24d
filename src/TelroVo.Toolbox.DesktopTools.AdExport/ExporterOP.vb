' Turns one open item, the booking behind it and its account into a single delimited text line for
' export. The constructor copies and formats values from the three sources into string fields, and
' each source is skipped when it is Nothing. abrufstring then joins those fields in a fixed order
' of 42 columns. The properties pass straight through to the fields, so a caller may overwrite any
' value between construction and abrufstring. Dates become text once, in the constructor, and
' abrufstring only compares and joins text.
Imports afibu
Imports TelroVo.Toolbox.DesktopTools.Parameter

Public Class ExporterOP

#Region " Variablen "
    ''' <summary>
    ''' Every value is kept as a string already in export form. An unset field stays Nothing and
    ''' comes out as an empty column, because the &amp; operator treats Nothing as an empty string.
    ''' </summary>
    Private _Mandant As String
    Private _Konto As String
    Private _Kurzbezeichnung As String
    Private _Belegdatum As String
    Private _BelegNr1 As String
    Private _BelegNr2 As String
    Private _Fälligkeit As String
    Private _Ggkto As String
    Private _Betrag As String
    Private _Text As String
    Private _Kost1 As String
    Private _Kost2 As String
    Private _Mahnstufe As String
    ''' <summary>
    ''' Dunning dates one to three come from the open item's indexes 0 to 2. abrufstring blanks any
    ''' of them that equals 30.12.1899.
    ''' </summary>
    Private _Mahndatum1 As String
    Private _Mahndatum2 As String
    Private _Mahndatum3 As String
    Private _Mahnstatus As String
    ''' <summary>
    ''' Holds Ja or Nein after the constructor maps the lock flag, not the raw flag.
    ''' </summary>
    Private _Mahnsperre As String
    Private _Steuerart As String
    Private _Steuer As String
    Private _WID As String
    Private _Kurs As String
    Private _Zahlstatus As String
    Private _Zahlungsart As String
    Private _Vermerk As String
    Private _BuchID As String
    ''' <summary>
    ''' FF1 to FF15 take the booking's indexes 1 to 15 in the same order, so FFn matches buchung(n).
    ''' </summary>
    Private _FF1 As String
    Private _FF2 As String
    Private _FF3 As String
    Private _FF4 As String
    Private _FF5 As String
    Private _FF6 As String
    Private _FF7 As String
    Private _FF8 As String
    Private _FF9 As String
    Private _FF10 As String
    Private _FF11 As String
    Private _FF12 As String
    Private _FF13 As String
    Private _FF14 As String
    Private _FF15 As String
    ''' <summary>
    ''' Filled from the open item's Auszifferungsdatum and written as the last column, with no
    ''' separator after it.
    ''' </summary>
    Private _Ausgleichsdatum As String
#End Region

#Region " Properties "
    ''' <summary>
    ''' Each property only reads or writes its backing field, with no checks. A value set here skips
    ''' the formatting the constructor applies, such as date conversion or the Ja/Nein mapping.
    ''' </summary>
    Public Property Mandant() As String
        Get
            Return _Mandant
        End Get
        Set(ByVal Value As String)
            _Mandant = Value
        End Set
    End Property
    Public Property Konto() As String
        Get
            Return _Konto
        End Get
        Set(ByVal Value As String)
            _Konto = Value
        End Set
    End Property
    Public Property Kurzbezeichnung() As String
        Get
            Return _Kurzbezeichnung
        End Get
        Set(ByVal Value As String)
            _Kurzbezeichnung = Value
        End Set
    End Property
    Public Property Belegdatum() As String
        Get
            Return _Belegdatum
        End Get
        Set(ByVal Value As String)
            _Belegdatum = Value
        End Set
    End Property
    Public Property BelegNr1() As String
        Get
            Return _BelegNr1
        End Get
        Set(ByVal Value As String)
            _BelegNr1 = Value
        End Set
    End Property
    Public Property BelegNr2() As String
        Get
            Return _BelegNr2
        End Get
        Set(ByVal Value As String)
            _BelegNr2 = Value
        End Set
    End Property
    Public Property Fälligkeit() As String
        Get
            Return _Fälligkeit
        End Get
        Set(ByVal Value As String)
            _Fälligkeit = Value
        End Set
    End Property
    Public Property Ggkto() As String
        Get
            Return _Ggkto
        End Get
        Set(ByVal Value As String)
            _Ggkto = Value
        End Set
    End Property
    Public Property Betrag() As String
        Get
            Return _Betrag
        End Get
        Set(ByVal Value As String)
            _Betrag = Value
        End Set
    End Property
    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
        End Set
    End Property
    Public Property Kost1() As String
        Get
            Return _Kost1
        End Get
        Set(ByVal Value As String)
            _Kost1 = Value
        End Set
    End Property
    Public Property Kost2() As String
        Get
            Return _Kost2
        End Get
        Set(ByVal Value As String)
            _Kost2 = Value
        End Set
    End Property
    Public Property Mahnstufe() As String
        Get
            Return _Mahnstufe
        End Get
        Set(ByVal Value As String)
            _Mahnstufe = Value
        End Set
    End Property
    Public Property Mahndatum1() As String
        Get
            Return _Mahndatum1
        End Get
        Set(ByVal Value As String)
            _Mahndatum1 = Value
        End Set
    End Property
    Public Property Mahndatum2() As String
        Get
            Return _Mahndatum2
        End Get
        Set(ByVal Value As String)
            _Mahndatum2 = Value
        End Set
    End Property
    Public Property Mahndatum3() As String
        Get
            Return _Mahndatum3
        End Get
        Set(ByVal Value As String)
            _Mahndatum3 = Value
        End Set
    End Property
    Public Property Mahnstatus() As String
        Get
            Return _Mahnstatus
        End Get
        Set(ByVal Value As String)
            _Mahnstatus = Value
        End Set
    End Property
    Public Property Mahnsperre() As String
        Get
            Return _Mahnsperre
        End Get
        Set(ByVal Value As String)
            _Mahnsperre = Value
        End Set
    End Property
    Public Property Steuerart() As String
        Get
            Return _Steuerart
        End Get
        Set(ByVal Value As String)
            _Steuerart = Value
        End Set
    End Property
    Public Property Steuer() As String
        Get
            Return _Steuer
        End Get
        Set(ByVal Value As String)
            _Steuer = Value
        End Set
    End Property
    Public Property WID() As String
        Get
            Return _WID
        End Get
        Set(ByVal Value As String)
            _WID = Value
        End Set
    End Property
    Public Property Kurs() As String
        Get
            Return _Kurs
        End Get
        Set(ByVal Value As String)
            _Kurs = Value
        End Set
    End Property
    Public Property Zahlstatus() As String
        Get
            Return _Zahlstatus
        End Get
        Set(ByVal Value As String)
            _Zahlstatus = Value
        End Set
    End Property
    Public Property Zahlungsart() As String
        Get
            Return _Zahlungsart
        End Get
        Set(ByVal Value As String)
            _Zahlungsart = Value
        End Set
    End Property
    Public Property Vermerk() As String
        Get
            Return _Vermerk
        End Get
        Set(ByVal Value As String)
            _Vermerk = Value
        End Set
    End Property
    Public Property BuchID() As String
        Get
            Return _BuchID
        End Get
        Set(ByVal Value As String)
            _BuchID = Value
        End Set
    End Property
    Public Property FF1() As String
        Get
            Return _FF1
        End Get
        Set(ByVal Value As String)
            _FF1 = Value
        End Set
    End Property
    Public Property FF2() As String
        Get
            Return _FF2
        End Get
        Set(ByVal Value As String)
            _FF2 = Value
        End Set
    End Property
    Public Property FF3() As String
        Get
            Return _FF3
        End Get
        Set(ByVal Value As String)
            _FF3 = Value
        End Set
    End Property
    Public Property FF4() As String
        Get
            Return _FF4
        End Get
        Set(ByVal Value As String)
            _FF4 = Value
        End Set
    End Property
    Public Property FF5() As String
        Get
            Return _FF5
        End Get
        Set(ByVal Value As String)
            _FF5 = Value
        End Set
    End Property
    Public Property FF6() As String
        Get
            Return _FF6
        End Get
        Set(ByVal Value As String)
            _FF6 = Value
        End Set
    End Property
    Public Property FF7() As String
        Get
            Return _FF7
        End Get
        Set(ByVal Value As String)
            _FF7 = Value
        End Set
    End Property
    Public Property FF8() As String
        Get
            Return _FF8
        End Get
        Set(ByVal Value As String)
            _FF8 = Value
        End Set
    End Property
    Public Property FF9() As String
        Get
            Return _FF9
        End Get
        Set(ByVal Value As String)
            _FF9 = Value
        End Set
    End Property
    Public Property FF10() As String
        Get
            Return _FF10
        End Get
        Set(ByVal Value As String)
            _FF10 = Value
        End Set
    End Property
    Public Property FF11() As String
        Get
            Return _FF11
        End Get
        Set(ByVal Value As String)
            _FF11 = Value
        End Set
    End Property
    Public Property FF12() As String
        Get
            Return _FF12
        End Get
        Set(ByVal Value As String)
            _FF12 = Value
        End Set
    End Property
    Public Property FF13() As String
        Get
            Return _FF13
        End Get
        Set(ByVal Value As String)
            _FF13 = Value
        End Set
    End Property
    Public Property FF14() As String
        Get
            Return _FF14
        End Get
        Set(ByVal Value As String)
            _FF14 = Value
        End Set
    End Property
    Public Property FF15() As String
        Get
            Return _FF15
        End Get
        Set(ByVal Value As String)
            _FF15 = Value
        End Set
    End Property
    Public Property Ausgleichsdatum() As String
        Get
            Return _Ausgleichsdatum
        End Get
        Set(ByVal Value As String)
            _Ausgleichsdatum = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Any of op, buchung and konto may be Nothing, and the matching group of fields is then left
    ''' unset. mandantennummer is stored in every case.
    ''' </summary>
    Public Sub New(ByVal op As RwOP, ByVal mandantennummer As String, ByVal buchung As RwBuchung, ByVal konto As IRwFibuKonto)


        Try
            Me.Mandant = mandantennummer
            ' The account supplies only the short name and the payment type, which is read from
            ' its person-account data.
            If Not IsNothing(konto) Then
                Me.Kurzbezeichnung = konto.m_Kurzbezeichnung
                Me.Zahlungsart = konto.m_pPersonenKontoData.m_Zahlungsart
            End If


            ' Fills every column apart from Mandant, Kurzbezeichnung, Zahlungsart, BuchID and FF1
            ' to FF15.
            If Not IsNothing(op) Then
                Me.Konto = op.m_Konto
                ' ToShortDateString formats by the current culture, so this date text depends on
                ' the machine's regional settings. The same holds for the 30.12.1899 checks in
                ' abrufstring.
                Me.Belegdatum = op.m_BelegDatum.ToShortDateString
                Me.BelegNr1 = op.m_BelegNr
                Me.BelegNr2 = op.m_BelegNr2
                Me.Fälligkeit = op.m_NettoFaelligkeit.ToShortDateString
                Me.Ggkto = op.m_Gegenkonto
                Me.Betrag = op.m_Betrag 'In der CSV als Text nehmen
                Me.Text = op.m_Buchungstext
                Me.Kost1 = op.m_Kost1
                Me.Kost2 = op.m_Kost2
                Me.Mahnstufe = op.m_Mahnstufe
                ' The open item's default index 0 to 2 yields the three dunning dates. They are
                ' formatted here even when unset, and abrufstring filters out the placeholder
                ' value.
                Me.Mahndatum1 = op(0).ToShortDateString
                Me.Mahndatum2 = op(1).ToShortDateString
                Me.Mahndatum3 = op(2).ToShortDateString
                Me.Mahnstatus = op.m_MahnStatus
                ' The flag is turned into text, then every 0 becomes Nein and then every 1 becomes
                ' Ja. So 0 gives Nein and 1 gives Ja, and any other value passes through
                ' unchanged.
                Me.Mahnsperre = Replace(op.m_IsMahnungGesperrt, "0", "Nein").Replace("1", "Ja")
                Me.Steuerart = op.m_Steuerart
                Me.Steuer = op.m_SteuerProzentsatz
                Me.WID = op.m_WaehrungsID
                Me.Kurs = op.m_WaehrungsKurs
                Me.Zahlstatus = op.m_Zahlstatus
                Me.Vermerk = op.m_Vermerk
                Me.Ausgleichsdatum = op.m_Auszifferungsdatum.ToShortDateString
            End If

            If Not IsNothing(buchung) Then
                ' The booking's default index 1 to 15 fills the fifteen FF fields one to one,
                ' after the booking ID.
                Me.BuchID = buchung.m_BuchungsId
                Me.FF1 = buchung(1)
                Me.FF2 = buchung(2)
                Me.FF3 = buchung(3)
                Me.FF4 = buchung(4)
                Me.FF5 = buchung(5)
                Me.FF6 = buchung(6)
                Me.FF7 = buchung(7)
                Me.FF8 = buchung(8)
                Me.FF9 = buchung(9)
                Me.FF10 = buchung(10)
                Me.FF11 = buchung(11)
                Me.FF12 = buchung(12)
                Me.FF13 = buchung(13)
                Me.FF14 = buchung(14)
                Me.FF15 = buchung(15)
            End If

        Catch ex As Exception
            ' The exception is shown and then passed on to the caller, so no partly filled
            ' object is returned.
            MsgBox(ex.Message, , "OP-Konstruktor")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Builds one export line of 42 columns, with each value followed by Trennzeichen except the
    ''' last one, Ausgleichsdatum. With Trennzeichen ';', Mandant '1' and everything else empty, the
    ''' line starts '1;' and holds 41 separators. parameter is read only for the Buchungstext
    ''' semicolon option.
    ''' </summary>
    Public Function abrufstring(ByVal Trennzeichen As String, ByVal parameter As ParameterImport) As String
        Dim strLine As String = ""
        strLine = Mandant & Trennzeichen
        strLine &= Konto & Trennzeichen
        strLine &= Kurzbezeichnung & Trennzeichen
        strLine &= Belegdatum & Trennzeichen
        strLine &= BelegNr1 & Trennzeichen
        strLine &= BelegNr2 & Trennzeichen
        strLine &= Fälligkeit & Trennzeichen
        strLine &= Ggkto & Trennzeichen
        strLine &= Betrag & Trennzeichen
        'Gravierende Auswirkung, wenn im Buchtext ein Semikolon vorkommt
        If parameter.SemikolonBuchungstext = 1 Then
            ' Only the CR+LF pair is stripped, so a lone CR or LF stays in the text. Semicolons
            ' become parameter.ReplaceCharBuchungstext, so 'A;B' with replacement '/' becomes
            ' 'A/B'. This replacement applies to semicolons whatever Trennzeichen is.
            strLine &= Replace(Replace(Text, vbCrLf, ""), ";", parameter.ReplaceCharBuchungstext) & Trennzeichen
        Else
            ' Without the option, each semicolon becomes a space, so 'A;B' becomes 'A B'.
            strLine &= Replace(Replace(Text, vbCrLf, ""), ";", " ") & Trennzeichen
        End If

        ' The columns after Text keep fixed positions because each branch above appends exactly
        ' one Trennzeichen.
        strLine &= Kost1 & Trennzeichen
        strLine &= Kost2 & Trennzeichen
        strLine &= Mahnstufe & Trennzeichen
        'Das Datum 30.12.1899 Soll nicht übernommen werden (Wenn OP gesperrt ist, dann übernimmt WSOP als Datum den 30.12.1899
        If Mahndatum1 = "30.12.1899" Then
            strLine &= Trennzeichen
        Else
            strLine &= Mahndatum1 & Trennzeichen
        End If
        If Mahndatum2 = "30.12.1899" Then
            strLine &= Trennzeichen
        Else
            strLine &= Mahndatum2 & Trennzeichen
        End If
        If Mahndatum3 = "30.12.1899" Then
            strLine &= Trennzeichen
        Else
            strLine &= Mahndatum3 & Trennzeichen
        End If
        strLine &= Mahnstatus & Trennzeichen
        strLine &= Mahnsperre & Trennzeichen
        strLine &= Steuerart & Trennzeichen
        strLine &= Steuer & Trennzeichen
        strLine &= WID & Trennzeichen
        strLine &= Kurs & Trennzeichen
        strLine &= Zahlstatus & Trennzeichen
        strLine &= Zahlungsart & Trennzeichen
        ' Vermerk gets the same cleaning as Text without the option: CR+LF is removed and every
        ' semicolon becomes a space.
        strLine &= Replace(Replace(Vermerk, vbCrLf, ""), ";", " ") & Trennzeichen
        strLine &= BuchID & Trennzeichen
        strLine &= FF1 & Trennzeichen
        strLine &= FF2 & Trennzeichen
        strLine &= FF3 & Trennzeichen
        strLine &= FF4 & Trennzeichen
        strLine &= FF5 & Trennzeichen
        strLine &= FF6 & Trennzeichen
        strLine &= FF7 & Trennzeichen
        strLine &= FF8 & Trennzeichen
        strLine &= FF9 & Trennzeichen
        strLine &= FF10 & Trennzeichen
        strLine &= FF11 & Trennzeichen
        strLine &= FF12 & Trennzeichen
        strLine &= FF13 & Trennzeichen
        strLine &= FF14 & Trennzeichen
        strLine &= FF15 & Trennzeichen
        ' No separator follows the last column, so a line has one fewer separator than columns.
        strLine &= Ausgleichsdatum
        Return strLine

    End Function

End Class
