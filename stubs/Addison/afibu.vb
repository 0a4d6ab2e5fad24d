' Stand-in for the ADDISON host's COM library "afibu" (financial accounting: fiscal years,
' accounts and their balances, account sheets, open items). Plain classes over the data file
' of Addison.Stub.AddisonDaten.
Imports Addison.Stub

Namespace afibu

    ''' <summary>The accounting project of one client.</summary>
    Public Class AddFibuProjectImp
        Private _mandant As MandantDaten

        Public Sub AttachMandantenNr(nr As Integer)
            _mandant = AddisonDaten.Mandant(nr)
        End Sub

        Private Function Jahre() As List(Of WirtschaftsjahrDaten)
            If _mandant Is Nothing OrElse _mandant.Fibu Is Nothing Then Return New List(Of WirtschaftsjahrDaten)
            Return _mandant.Fibu.Wirtschaftsjahre.OrderBy(Function(w) w.Beginn).ToList()
        End Function

        ''' <summary>Fiscal year number index (0 = the oldest), or Nothing past the last.</summary>
        Default Public ReadOnly Property WirtschaftsJahr(index As Integer) As RwFibuWJ
            Get
                Dim w = AddisonDaten.Wert(Jahre(), index)
                Return If(w Is Nothing, Nothing, New RwFibuWJ(_mandant, w))
            End Get
        End Property

        ''' <summary>The fiscal year holding this date, or Nothing.</summary>
        Default Public ReadOnly Property WirtschaftsJahr(datum As Date) As RwFibuWJ
            Get
                Dim w = Jahre().FirstOrDefault(Function(x) x.Beginn <= datum.Date AndAlso datum.Date <= x.Ende)
                Return If(w Is Nothing, Nothing, New RwFibuWJ(_mandant, w))
            End Get
        End Property

        ''' <summary>The fiscal year that covers (part of) this month, or Nothing.</summary>
        Public ReadOnly Property SearchFibuWJ(monat As Integer, jahr As Integer) As RwFibuWJ
            Get
                Dim von As New Date(jahr, monat, 1)
                Dim bis As Date = von.AddMonths(1).AddDays(-1)
                Dim w = Jahre().FirstOrDefault(Function(x) x.Beginn <= bis AndAlso von <= x.Ende)
                Return If(w Is Nothing, Nothing, New RwFibuWJ(_mandant, w))
            End Get
        End Property

        ''' <summary>The newest fiscal year, or Nothing.</summary>
        Public ReadOnly Property GetLastWJ As RwFibuWJ
            Get
                Dim w = Jahre().LastOrDefault()
                Return If(w Is Nothing, Nothing, New RwFibuWJ(_mandant, w))
            End Get
        End Property
    End Class

    Public Class RwFibuWJ
        Friend ReadOnly Mandant As MandantDaten
        Friend ReadOnly Daten As WirtschaftsjahrDaten

        Friend Sub New(m As MandantDaten, w As WirtschaftsjahrDaten)
            Mandant = m
            Daten = w
        End Sub

        Public ReadOnly Property m_Beginn As Date
            Get
                Return Daten.Beginn
            End Get
        End Property

        Public ReadOnly Property m_Ende As Date
            Get
                Return Daten.Ende
            End Get
        End Property

        Public ReadOnly Property m_Sachkonten As RwSachkonten
            Get
                Return New RwSachkonten(Me, Daten.Sachkonten)
            End Get
        End Property

        Public ReadOnly Property m_Debitorkonten As RwDebitorkonten
            Get
                Return New RwDebitorkonten(Me, Daten.Debitoren)
            End Get
        End Property

        Public ReadOnly Property m_Kreditorkonten As RwKreditorkonten
            Get
                Return New RwKreditorkonten(Me, Daten.Kreditoren)
            End Get
        End Property

        Public ReadOnly Property m_Kontenrahmen As Integer
            Get
                Return Daten.Kontenrahmen
            End Get
        End Property

        Public ReadOnly Property m_Hauswaehrung As Integer
            Get
                Return Daten.Hauswaehrung
            End Get
        End Property

        Public ReadOnly Property m_Istversteuerer As Integer
            Get
                Return Daten.Istversteuerer
            End Get
        End Property

        Public ReadOnly Property m_BilanzEroeffnungsKonto As Integer
            Get
                Return Daten.BilanzEroeffnungsKonto
            End Get
        End Property

        Public ReadOnly Property m_BilanzEroeffnungDebitorKonto As Integer
            Get
                Return Daten.BilanzEroeffnungDebitorKonto
            End Get
        End Property

        Public ReadOnly Property m_BilanzEroeffnungKreditorKonto As Integer
            Get
                Return Daten.BilanzEroeffnungKreditorKonto
            End Get
        End Property

        Public ReadOnly Property m_DifferenzenKonto As Integer
            Get
                Return Daten.DifferenzenKonto
            End Get
        End Property

        Public ReadOnly Property m_DifferenzenDebitorKonto As Integer
            Get
                Return Daten.DifferenzenDebitorKonto
            End Get
        End Property

        Public ReadOnly Property m_DifferenzenKreditorKonto As Integer
            Get
                Return Daten.DifferenzenKreditorKonto
            End Get
        End Property

        Public ReadOnly Property m_VerdichtForderungen(Optional index As Integer = 0) As Integer
            Get
                Return AddisonDaten.Wert(Daten.VerdichtForderungen, index)
            End Get
        End Property

        Public ReadOnly Property m_VerdichtVerbindlichkeiten(Optional index As Integer = 0) As Integer
            Get
                Return AddisonDaten.Wert(Daten.VerdichtVerbindlichkeiten, index)
            End Get
        End Property

        Public ReadOnly Property CreateOPSuche As RwOPSuche
            Get
                Return New RwOPSuche(Me)
            End Get
        End Property

        ''' <summary>1 when the date lies in this fiscal year, else 0.</summary>
        Public Function IsInWJ(datum As Date) As Integer
            Return If(Daten.Beginn <= datum.Date AndAlso datum.Date <= Daten.Ende, 1, 0)
        End Function

        ''' <summary>The period (1..12, 13/14 as booked) of a posting.</summary>
        Friend Function Periode(b As BuchungDaten) As Integer
            If b.Periode > 0 OrElse Not b.BuchungsDatum.HasValue Then Return b.Periode
            Dim d As Date = b.BuchungsDatum.Value
            Return (d.Year * 12 + d.Month) - (Daten.Beginn.Year * 12 + Daten.Beginn.Month) + 1
        End Function
    End Class

    ''' <summary>A cursor over the accounts of one kind: GetFirst, then GetNext until Nothing.</summary>
    Public MustInherit Class RwKontenListe
        Private ReadOnly _wj As RwFibuWJ
        Private ReadOnly _konten As List(Of KontoDaten)
        Private _pos As Integer = -1

        Friend Sub New(wj As RwFibuWJ, konten As List(Of KontoDaten))
            _wj = wj
            _konten = If(konten, New List(Of KontoDaten))
        End Sub

        Public ReadOnly Property GetFirst As RwFibuKonto
            Get
                _pos = -1
                Return GetNext
            End Get
        End Property

        Public ReadOnly Property GetNext As RwFibuKonto
            Get
                _pos += 1
                If _pos >= _konten.Count Then Return Nothing
                Return New RwFibuKonto(_wj, _konten(_pos))
            End Get
        End Property
    End Class

    Public Class RwSachkonten
        Inherits RwKontenListe

        Public Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        Friend Sub New(wj As RwFibuWJ, konten As List(Of KontoDaten))
            MyBase.New(wj, konten)
        End Sub
    End Class

    Public Class RwDebitorkonten
        Inherits RwKontenListe

        Public Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        Friend Sub New(wj As RwFibuWJ, konten As List(Of KontoDaten))
            MyBase.New(wj, konten)
        End Sub
    End Class

    Public Class RwKreditorkonten
        Inherits RwKontenListe

        Public Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        Friend Sub New(wj As RwFibuWJ, konten As List(Of KontoDaten))
            MyBase.New(wj, konten)
        End Sub
    End Class

    Public Interface IRwFibuKonto
        ReadOnly Property m_Kurzbezeichnung As String
        ReadOnly Property m_pPersonenKontoData As RwPersKontoData
    End Interface

    ''' <summary>
    ''' One account. Balances are cumulative up to period p (1..14) over the booking circles set
    ''' with SetBuchungskreis (all circles until then).
    ''' </summary>
    Public Class RwFibuKonto
        Implements IRwFibuKonto

        Private ReadOnly _d As KontoDaten
        Private _kreise As HashSet(Of Integer)
        Private _unterkonto As Integer = -1

        Public Sub New()
            Me.New(Nothing, New KontoDaten)
        End Sub

        Friend Sub New(wj As RwFibuWJ, d As KontoDaten)
            _d = d
        End Sub

        Public ReadOnly Property m_KontoNr As String
            Get
                Return If(_d.KontoNr, "")
            End Get
        End Property

        Public ReadOnly Property m_Kurzbezeichnung As String Implements IRwFibuKonto.m_Kurzbezeichnung
            Get
                Return If(_d.Kurzbezeichnung, "")
            End Get
        End Property

        Public ReadOnly Property m_Name As String
            Get
                Return If(_d.Name, "")
            End Get
        End Property

        Public ReadOnly Property m_Kontenart As String
            Get
                Return If(_d.Kontenart, "")
            End Get
        End Property

        Public ReadOnly Property m_Hinweis As String
            Get
                Return If(_d.Hinweis, "")
            End Get
        End Property

        Public ReadOnly Property m_Gesperrt As Integer
            Get
                Return _d.Gesperrt
            End Get
        End Property

        Public ReadOnly Property m_Kost1EingabePflicht As Integer
            Get
                Return _d.Kost1EingabePflicht
            End Get
        End Property

        Public ReadOnly Property m_Kost2EingabePflicht As Integer
            Get
                Return _d.Kost2EingabePflicht
            End Get
        End Property

        Public ReadOnly Property m_HasUnterkonten As Integer
            Get
                Return If(_d.Unterkonten IsNot Nothing AndAlso _d.Unterkonten.Count > 0, 1, 0)
            End Get
        End Property

        ''' <summary>The tax key in force on this date.</summary>
        Public ReadOnly Property m_SteuerSL(datum As Date) As String
            Get
                Dim s = _d.SteuerSL.Where(Function(x) x.Ab <= datum).OrderBy(Function(x) x.Ab).LastOrDefault()
                Return If(s Is Nothing, "", If(s.Schluessel, ""))
            End Get
        End Property

        ''' <summary>The plan figures of months von..bis added up.</summary>
        Public Function GetPlanzahlVonBis(von As Integer, bis As Integer) As Double
            Dim summe As Double = 0
            For i As Integer = von To bis
                summe += AddisonDaten.Wert(_d.Planzahlen, i - 1)
            Next
            Return summe
        End Function

        Public Sub SetBuchungskreis(tool As RwBuchungskreisTool)
            _kreise = New HashSet(Of Integer)(tool.Kreise)
        End Sub

        Private Function Kreise() As IEnumerable(Of SaldoDaten)
            Return _d.Salden.Where(Function(s) _kreise Is Nothing OrElse _kreise.Contains(s.Buchungskreis))
        End Function

        Public ReadOnly Property m_AB(periode As Integer) As Double
            Get
                Return Math.Round(Kreise().Sum(Function(s) s.AB), 2)
            End Get
        End Property

        Public ReadOnly Property m_SaldoSoll(periode As Integer) As Double
            Get
                Return Math.Round(Kreise().Sum(Function(s) AddisonDaten.Summe(s.Soll, periode)), 2)
            End Get
        End Property

        Public ReadOnly Property m_SaldoHaben(periode As Integer) As Double
            Get
                Return Math.Round(Kreise().Sum(Function(s) AddisonDaten.Summe(s.Haben, periode)), 2)
            End Get
        End Property

        ''' <summary>Balance: opening balance plus debit minus credit up to the period.</summary>
        Default Public ReadOnly Property m_Saldo(periode As Integer) As Double
            Get
                Return Math.Round(m_AB(periode) + m_SaldoSoll(periode) - m_SaldoHaben(periode), 2)
            End Get
        End Property

        Public ReadOnly Property m_Kreditlimit As Double
            Get
                Return _d.Kreditlimit
            End Get
        End Property

        Public ReadOnly Property m_KreditlimitVersichert As Double
            Get
                Return _d.KreditlimitVersichert
            End Get
        End Property

        Public ReadOnly Property m_VersicherungsNr As String
            Get
                Return If(_d.VersicherungsNr, "")
            End Get
        End Property

        Public ReadOnly Property m_NameVersicherer As String
            Get
                Return If(_d.NameVersicherer, "")
            End Get
        End Property

        Public ReadOnly Property m_VerbandsNr As String
            Get
                Return If(_d.VerbandsNr, "")
            End Get
        End Property

        Public ReadOnly Property m_Verband As String
            Get
                Return If(_d.Verband, "")
            End Get
        End Property

        Public ReadOnly Property m_MitgliedsNr As String
            Get
                Return If(_d.MitgliedsNr, "")
            End Get
        End Property

        Public ReadOnly Property GetGP As addisonbasics.AddGeschaeftspartner
            Get
                Return New addisonbasics.AddGeschaeftspartner(_d.GP)
            End Get
        End Property

        Public ReadOnly Property m_pPersonenKontoData As RwPersKontoData Implements IRwFibuKonto.m_pPersonenKontoData
            Get
                Return New RwPersKontoData(_d.Personenkonto)
            End Get
        End Property

        Public ReadOnly Property GetFirstUnterkonto As RwUnterkonto
            Get
                _unterkonto = -1
                Return GetNextUnterkonto
            End Get
        End Property

        Public ReadOnly Property GetNextUnterkonto As RwUnterkonto
            Get
                _unterkonto += 1
                Dim u = AddisonDaten.Wert(_d.Unterkonten, _unterkonto)
                Return If(u Is Nothing, Nothing, New RwUnterkonto(u))
            End Get
        End Property
    End Class

    Public Class RwUnterkonto
        Private ReadOnly _d As UnterkontoDaten

        Friend Sub New(d As UnterkontoDaten)
            _d = d
        End Sub

        Public ReadOnly Property m_Nummer As String
            Get
                Return If(_d.Nummer, "")
            End Get
        End Property

        Public ReadOnly Property m_Bezeichnung As String
            Get
                Return If(_d.Bezeichnung, "")
            End Get
        End Property

        ''' <summary>Balance from the opening balance up to the period.</summary>
        Default Public ReadOnly Property Item(periode As Integer) As Double
            Get
                Return Math.Round(_d.AB + AddisonDaten.Summe(_d.Soll, periode) - AddisonDaten.Summe(_d.Haben, periode), 2)
            End Get
        End Property
    End Class

    ''' <summary>Which booking circles an account's balances cover.</summary>
    Public Class RwBuchungskreisTool
        Friend ReadOnly Kreise As New HashSet(Of Integer)

        Public Sub SetBuchungskreis(nr As Integer, onOff As Integer)
            If onOff <> 0 Then Kreise.Add(nr) Else Kreise.Remove(nr)
        End Sub
    End Class

    Public Class RwPersKontoData
        Private ReadOnly _d As PersonenKontoDaten

        Friend Sub New(d As PersonenKontoDaten)
            _d = If(d, New PersonenKontoDaten)
        End Sub

        Public ReadOnly Property m_Ansprechpartner As String
            Get
                Return If(_d.Ansprechpartner, "")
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

        Public ReadOnly Property m_Telefon(nummer As Integer) As String
            Get
                Return If(AddisonDaten.Wert(_d.Telefon, nummer - 1), "")
            End Get
        End Property

        Public ReadOnly Property m_Autotelefon As String
            Get
                Return If(_d.Autotelefon, "")
            End Get
        End Property

        Public ReadOnly Property m_Fax As String
            Get
                Return If(_d.Fax, "")
            End Get
        End Property

        Public ReadOnly Property m_DFUE As String
            Get
                Return If(_d.DFUE, "")
            End Get
        End Property

        Public ReadOnly Property m_Email As String
            Get
                Return If(_d.Email, "")
            End Get
        End Property

        Public ReadOnly Property m_Webadresse As String
            Get
                Return If(_d.Webadresse, "")
            End Get
        End Property

        Public ReadOnly Property m_USTID As String
            Get
                Return If(_d.USTID, "")
            End Get
        End Property

        Public ReadOnly Property m_Steuernummer As String
            Get
                Return If(_d.Steuernummer, "")
            End Get
        End Property

        Public ReadOnly Property m_Branche As String
            Get
                Return If(_d.Branche, "")
            End Get
        End Property

        Public ReadOnly Property m_Kundennummer As String
            Get
                Return If(_d.Kundennummer, "")
            End Get
        End Property

        Public ReadOnly Property m_BuchungstextVorschlag As String
            Get
                Return If(_d.BuchungstextVorschlag, "")
            End Get
        End Property

        Public ReadOnly Property m_FreiesFeld1 As String
            Get
                Return If(AddisonDaten.Wert(_d.FreieFelder, 0), "")
            End Get
        End Property

        Public ReadOnly Property m_FreiesFeld2 As String
            Get
                Return If(AddisonDaten.Wert(_d.FreieFelder, 1), "")
            End Get
        End Property

        Public ReadOnly Property m_FreiesFeld3 As String
            Get
                Return If(AddisonDaten.Wert(_d.FreieFelder, 2), "")
            End Get
        End Property

        Public ReadOnly Property m_FreiesFeld4 As String
            Get
                Return If(AddisonDaten.Wert(_d.FreieFelder, 3), "")
            End Get
        End Property

        Public ReadOnly Property m_FreiesFeld5 As String
            Get
                Return If(AddisonDaten.Wert(_d.FreieFelder, 4), "")
            End Get
        End Property

        Public ReadOnly Property m_Bankname(nummer As Integer) As String
            Get
                Return If(AddisonDaten.Wert(_d.Bankname, nummer - 1), "")
            End Get
        End Property

        Public ReadOnly Property m_IBAN(nummer As Integer) As String
            Get
                Return If(AddisonDaten.Wert(_d.IBAN, nummer - 1), "")
            End Get
        End Property

        Public ReadOnly Property m_SWIFT(nummer As Integer) As String
            Get
                Return If(AddisonDaten.Wert(_d.SWIFT, nummer - 1), "")
            End Get
        End Property

        Public ReadOnly Property m_VerdichtungsKontp As String
            Get
                Return If(_d.VerdichtungsKonto, "")
            End Get
        End Property

        Public ReadOnly Property m_Zahlungsart As String
            Get
                Return If(_d.Zahlungsart, "")
            End Get
        End Property

        Public ReadOnly Property m_KontoMahnen As Integer
            Get
                Return _d.KontoMahnen
            End Get
        End Property

        Public ReadOnly Property m_MischKonto As Integer
            Get
                Return _d.MischKonto
            End Get
        End Property

        Public ReadOnly Property m_DiversesKonto As Integer
            Get
                Return _d.DiversesKonto
            End Get
        End Property

        Public ReadOnly Property m_Sprachschluessel As Integer
            Get
                Return _d.Sprachschluessel
            End Get
        End Property

        Public ReadOnly Property m_Steuerschluessel As String
            Get
                Return If(_d.Steuerschluessel, "")
            End Get
        End Property

        Public ReadOnly Property m_Kontierungshilfe As String
            Get
                Return If(_d.Kontierungshilfe, "")
            End Get
        End Property

        ''' <summary>Sort keys 1..3.</summary>
        Default Public ReadOnly Property m_Sortierschluessel(index As Integer) As Integer
            Get
                Return AddisonDaten.Wert(_d.Sortierschluessel, index - 1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The postings of one account in a fiscal year, periods von..bis: those booked on the
    ''' account and, mirrored (amount negated, account and contra account swapped), those booked
    ''' against it. Item(i) selects posting i and returns 0, or 1 past the last.
    ''' </summary>
    Public Class RwKontenblatt
        Private _wj As RwFibuWJ
        Private ReadOnly _zeilen As New List(Of BuchungDaten)
        Private ReadOnly _gespiegelt As New List(Of Boolean)
        Private _pos As Integer = -1

        Public Property ExpandVerdichtung As Integer

        Public Sub LoadBuchungen(mandant As Integer, konto As String, datum As Date, periodeVon As Integer, periodeBis As Integer)
            _zeilen.Clear()
            _gespiegelt.Clear()
            _pos = -1
            Dim fibu As New AddFibuProjectImp
            fibu.AttachMandantenNr(mandant)
            _wj = fibu(datum)
            If _wj Is Nothing Then Exit Sub
            For Each bu In _wj.Daten.Buchungen
                Dim p As Integer = _wj.Periode(bu)
                If p < periodeVon OrElse p > periodeBis Then Continue For
                If bu.Konto = konto Then
                    _zeilen.Add(bu)
                    _gespiegelt.Add(False)
                ElseIf bu.Gegenkonto = konto Then
                    _zeilen.Add(bu)
                    _gespiegelt.Add(True)
                End If
            Next
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Integer
            Get
                If index < 0 OrElse index >= _zeilen.Count Then Return 1
                _pos = index
                Return 0
            End Get
        End Property

        Private ReadOnly Property B As BuchungDaten
            Get
                Return _zeilen(_pos)
            End Get
        End Property

        Private ReadOnly Property Vorzeichen As Integer
            Get
                Return If(_gespiegelt(_pos), -1, 1)
            End Get
        End Property

        Public ReadOnly Property m_Konto As String
            Get
                Return If(If(_gespiegelt(_pos), B.Gegenkonto, B.Konto), "")
            End Get
        End Property

        Public ReadOnly Property m_Gegenkonto As String
            Get
                Return If(If(_gespiegelt(_pos), B.Konto, B.Gegenkonto), "")
            End Get
        End Property

        Public ReadOnly Property m_Betrag As Double
            Get
                Return Vorzeichen * B.Betrag
            End Get
        End Property

        Public ReadOnly Property m_Buchungskreis As Integer
            Get
                Return B.Buchungskreis
            End Get
        End Property

        Public ReadOnly Property m_Buchungsschluessel As String
            Get
                Return If(B.Buchungsschluessel, "")
            End Get
        End Property

        Public ReadOnly Property m_BelegDatum As Date
            Get
                Return AddisonDaten.Datum(B.BelegDatum)
            End Get
        End Property

        Public ReadOnly Property m_BelegNr As String
            Get
                Return If(B.BelegNr, "")
            End Get
        End Property

        Public ReadOnly Property m_BelegNr2 As String
            Get
                Return If(B.BelegNr2, "")
            End Get
        End Property

        Public ReadOnly Property m_Steuerschluessel As String
            Get
                Return If(B.Steuerschluessel, "")
            End Get
        End Property

        Public ReadOnly Property m_Buchungstext As String
            Get
                Return If(B.Buchungstext, "")
            End Get
        End Property

        Public ReadOnly Property m_Kost1 As String
            Get
                Return If(B.Kost1, "")
            End Get
        End Property

        Public ReadOnly Property m_Kost2 As String
            Get
                Return If(B.Kost2, "")
            End Get
        End Property

        Public ReadOnly Property m_Menge As Double
            Get
                Return B.Menge
            End Get
        End Property

        Public ReadOnly Property m_BuchungsDatum As Date
            Get
                Return AddisonDaten.Datum(B.BuchungsDatum)
            End Get
        End Property

        Public ReadOnly Property m_Erfassungsdatum As Date
            Get
                Return AddisonDaten.Datum(B.Erfassungsdatum)
            End Get
        End Property

        Public ReadOnly Property m_ErfasstVon As String
            Get
                Return If(B.ErfasstVon, "")
            End Get
        End Property

        Public ReadOnly Property m_GeaendertAm As Date
            Get
                Return AddisonDaten.Datum(B.GeaendertAm)
            End Get
        End Property

        Public ReadOnly Property m_GeaendertVon As String
            Get
                Return If(B.GeaendertVon, "")
            End Get
        End Property

        Public ReadOnly Property m_13bFallart As Integer
            Get
                Return B.Fallart13b
            End Get
        End Property

        Public ReadOnly Property m_Buchungsjahr As Integer
            Get
                Return m_BuchungsDatum.Year
            End Get
        End Property

        Public ReadOnly Property m_Buchungsmonat As Integer
            Get
                Return _wj.Periode(B)
            End Get
        End Property

        Public ReadOnly Property m_JournalSeite As Integer
            Get
                Return B.JournalSeite
            End Get
        End Property

        Public ReadOnly Property m_KostLeistungsDatum As Date
            Get
                Return AddisonDaten.Datum(B.KostLeistungsDatum)
            End Get
        End Property

        Public ReadOnly Property m_WaehrungID As Integer
            Get
                Return B.WaehrungID
            End Get
        End Property

        Public ReadOnly Property m_WaehrungKuerzel As String
            Get
                Return If(B.WaehrungKuerzel, "")
            End Get
        End Property

        Public ReadOnly Property m_Kurs As Double
            Get
                Return B.Kurs
            End Get
        End Property

        Public ReadOnly Property m_TransaktionsBetrag As Double
            Get
                Return Vorzeichen * B.TransaktionsBetrag
            End Get
        End Property

        Public ReadOnly Property m_VersteuerungsZeitraum As Date
            Get
                Return AddisonDaten.Datum(B.VersteuerungsZeitraum)
            End Get
        End Property

        Public ReadOnly Property m_LeistungsDatum As Date
            Get
                Return AddisonDaten.Datum(B.LeistungsDatum)
            End Get
        End Property

        Public ReadOnly Property m_BelegLink As String
            Get
                Return If(B.BelegLink, "")
            End Get
        End Property

        ''' <summary>Cost-centre split number index of the current posting, or Nothing.</summary>
        Public Function GetKostverteilungKreis1(index As Integer) As RwKostVerteilung
            Dim k = AddisonDaten.Wert(B.Kost1Verteilung, index)
            Return If(k Is Nothing, Nothing, New RwKostVerteilung(k, Vorzeichen))
        End Function

        Public ReadOnly Property GetBuchung As RwBuchung
            Get
                Return New RwBuchung(B)
            End Get
        End Property
    End Class

    Public Class RwKostVerteilung
        Private ReadOnly _d As KostVerteilungDaten
        Private ReadOnly _vorzeichen As Integer

        Friend Sub New(d As KostVerteilungDaten, vorzeichen As Integer)
            _d = d
            _vorzeichen = vorzeichen
        End Sub

        Public ReadOnly Property KostNummer As String
            Get
                Return If(_d.KostNummer, "")
            End Get
        End Property

        Public ReadOnly Property Menge As Double
            Get
                Return _d.Menge
            End Get
        End Property

        Public ReadOnly Property betrag As Double
            Get
                Return _vorzeichen * _d.Betrag
            End Get
        End Property
    End Class

    Public Class RwBuchung
        Private ReadOnly _d As BuchungDaten

        Friend Sub New(d As BuchungDaten)
            _d = d
        End Sub

        Public ReadOnly Property m_BuchungsId As Integer
            Get
                Return _d.BuchungsId
            End Get
        End Property

        ''' <summary>Free field 1..15.</summary>
        Default Public ReadOnly Property Item(nummer As Integer) As String
            Get
                Return If(AddisonDaten.Wert(_d.FreieFelder, nummer - 1), "")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Search for the items of one account in a fiscal year: open items with
    ''' m_AusgezifferterBereich = 0, cleared ones with 1.
    ''' </summary>
    Public Class RwOPSuche
        Private ReadOnly _wj As RwFibuWJ
        Private _treffer As New List(Of OPDaten)

        Public Property m_AusgezifferterBereich As Integer

        Friend Sub New(wj As RwFibuWJ)
            _wj = wj
        End Sub

        Private Function Suchen(konto As String, belegNr As String) As IEnumerable(Of OPDaten)
            Dim ausgeziffert As Boolean = m_AusgezifferterBereich <> 0
            Return _wj.Daten.OffenePosten.Where(Function(o) o.Konto = konto AndAlso o.Auszifferungsdatum.HasValue = ausgeziffert AndAlso If(o.BelegNr, "") Like belegNr)
        End Function

        Public Sub SearchBelegNr(konto As String, belegNr As String)
            _treffer = Suchen(konto, belegNr).ToList()
        End Sub

        ''' <summary>As SearchBelegNr, for document dates von..bis.</summary>
        Public Sub SearchBelegNrAndDatum(konto As String, belegNr As String, von As Date, bis As Date)
            _treffer = Suchen(konto, belegNr).Where(Function(o) von.Date <= AddisonDaten.Datum(o.BelegDatum) AndAlso AddisonDaten.Datum(o.BelegDatum) <= bis).ToList()
        End Sub

        Public ReadOnly Property GetAt(index As Integer) As RwOP
            Get
                Dim o = AddisonDaten.Wert(_treffer, index)
                Return If(o Is Nothing, Nothing, New RwOP(_wj, o))
            End Get
        End Property
    End Class

    Public Class RwOP
        Private ReadOnly _wj As RwFibuWJ
        Private ReadOnly _d As OPDaten

        Friend Sub New(wj As RwFibuWJ, d As OPDaten)
            _wj = wj
            _d = d
        End Sub

        Public ReadOnly Property m_Konto As String
            Get
                Return If(_d.Konto, "")
            End Get
        End Property

        Public ReadOnly Property m_BelegDatum As Date
            Get
                Return AddisonDaten.Datum(_d.BelegDatum)
            End Get
        End Property

        Public ReadOnly Property m_BelegNr As String
            Get
                Return If(_d.BelegNr, "")
            End Get
        End Property

        Public ReadOnly Property m_BelegNr2 As String
            Get
                Return If(_d.BelegNr2, "")
            End Get
        End Property

        Public ReadOnly Property m_NettoFaelligkeit As Date
            Get
                Return AddisonDaten.Datum(_d.NettoFaelligkeit)
            End Get
        End Property

        Public ReadOnly Property m_Gegenkonto As String
            Get
                Return If(_d.Gegenkonto, "")
            End Get
        End Property

        Public ReadOnly Property m_Buchungstext As String
            Get
                Return If(_d.Buchungstext, "")
            End Get
        End Property

        Public ReadOnly Property m_Kost1 As String
            Get
                Return If(_d.Kost1, "")
            End Get
        End Property

        Public ReadOnly Property m_Kost2 As String
            Get
                Return If(_d.Kost2, "")
            End Get
        End Property

        Public ReadOnly Property m_Betrag As Double
            Get
                Return _d.Betrag
            End Get
        End Property

        Public ReadOnly Property m_Mahnstufe As Integer
            Get
                Return _d.Mahnstufe
            End Get
        End Property

        Public ReadOnly Property m_MahnStatus As Integer
            Get
                Return _d.MahnStatus
            End Get
        End Property

        Public ReadOnly Property m_IsMahnungGesperrt As Integer
            Get
                Return _d.IsMahnungGesperrt
            End Get
        End Property

        Public ReadOnly Property m_Steuerart As Integer
            Get
                Return _d.Steuerart
            End Get
        End Property

        Public ReadOnly Property m_SteuerProzentsatz As Double
            Get
                Return _d.SteuerProzentsatz
            End Get
        End Property

        Public ReadOnly Property m_WaehrungsID As Integer
            Get
                Return _d.WaehrungsID
            End Get
        End Property

        Public ReadOnly Property m_WaehrungsKurs As Double
            Get
                Return _d.WaehrungsKurs
            End Get
        End Property

        Public ReadOnly Property m_Zahlstatus As Integer
            Get
                Return _d.Zahlstatus
            End Get
        End Property

        Public ReadOnly Property m_Vermerk As String
            Get
                Return If(_d.Vermerk, "")
            End Get
        End Property

        Public ReadOnly Property m_Auszifferungsdatum As Date
            Get
                Return AddisonDaten.Datum(_d.Auszifferungsdatum)
            End Get
        End Property

        ''' <summary>Dunning date 0..8, or the empty date.</summary>
        Default Public ReadOnly Property Item(index As Integer) As Date
            Get
                If _d.Mahndaten Is Nothing OrElse index < 0 OrElse index >= _d.Mahndaten.Count Then Return AddisonDaten.Leerdatum
                Return _d.Mahndaten(index)
            End Get
        End Property

        ''' <summary>The posting that opened the item (free fields from the posting with its id).</summary>
        Public ReadOnly Property GetBuchung As RwBuchung
            Get
                Dim b = _wj.Daten.Buchungen.FirstOrDefault(Function(x) x.BuchungsId = _d.BuchungsId)
                Return New RwBuchung(If(b, New BuchungDaten With {.BuchungsId = _d.BuchungsId}))
            End Get
        End Property
    End Class

End Namespace
