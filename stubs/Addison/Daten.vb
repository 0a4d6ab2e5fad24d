' Stand-in for the ADDISON host's data store (the database behind its COM libraries
' addisonbasics, afibu, AKOSTLib and AddisonLohn). Everything the stand-in's objects return
' is read from one plain JSON file, AddisonDaten.json, in the host's data folder: the folder
' that the registry value HKLM\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations\ZMISDATA names
' (Mono: /etc/mono/registry). The environment variable ADDISON_DATEN, if set, names the file
' itself. The file is read again whenever it changes.
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Win32

Namespace Addison.Stub

    Public Class DatenDatei
        Public Property Benutzer As New List(Of Benutzer)
        Public Property Mandanten As New List(Of MandantDaten)
    End Class

    Public Class Benutzer
        Public Property Name As String
        Public Property Passwort As String
    End Class

    Public Class PartnerDaten
        Public Property Name2 As String
        Public Property Name3 As String
        Public Property Anrede As String
        Public Property Briefanrede As String
        Public Property Grussformel As String
        Public Property Strasse As String
        Public Property PLZ As String
        Public Property Ort As String
        Public Property Staat As String
        Public Property PLZPostfach As String
        Public Property Postfach As String
        Public Property PLZGrossempf As String
        Public Property Tel1 As String
        Public Property Tel2 As String
        Public Property Fax As String
        Public Property Mobil As String
        Public Property Email As String
        Public Property URL As String
    End Class

    Public Class FinanzamtDaten
        Public Property FAnr As String
        Public Property Kurzname As String
    End Class

    Public Class MandantDaten
        Public Property Nummer As Integer
        Public Property Name As String
        Public Property Name2 As String
        Public Property Kurzname As String
        Public Property Steuernummer As String
        Public Property Unternehmensgegenstand As String
        Public Property IsTypPrivat As Integer
        Public Property IsAktiv As Integer = 1
        Public Property Firma As New PartnerDaten
        Public Property Privat As New PartnerDaten
        Public Property Finanzamt As New FinanzamtDaten
        ''' <summary>Nothing: the client has no accounting (Fibu) project.</summary>
        Public Property Fibu As FibuDaten
        ''' <summary>Nothing: the client has no payroll (Lohn) project.</summary>
        Public Property Lohn As LohnDaten
        Public Property Kostenstellen As New List(Of KostenstelleDaten)
        Public Property Kostentraeger As New List(Of KostenstelleDaten)
        ''' <summary>The controlling's alternative plans (plan variants).</summary>
        Public Property Alternativplaene As New List(Of AlternativplanDaten)
    End Class

    Public Class AlternativplanDaten
        Public Property Nummer As Integer
        Public Property Bezeichnung As String
    End Class

    Public Class FibuDaten
        Public Property Wirtschaftsjahre As New List(Of WirtschaftsjahrDaten)
    End Class

    Public Class WirtschaftsjahrDaten
        Public Property Beginn As Date
        Public Property Ende As Date
        Public Property Kontenrahmen As Integer
        Public Property Hauswaehrung As Integer = 1
        Public Property Istversteuerer As Integer
        Public Property BilanzEroeffnungsKonto As Integer
        Public Property BilanzEroeffnungDebitorKonto As Integer
        Public Property BilanzEroeffnungKreditorKonto As Integer
        Public Property DifferenzenKonto As Integer
        Public Property DifferenzenDebitorKonto As Integer
        Public Property DifferenzenKreditorKonto As Integer
        Public Property VerdichtForderungen As New List(Of Integer)
        Public Property VerdichtVerbindlichkeiten As New List(Of Integer)
        Public Property Sachkonten As New List(Of KontoDaten)
        Public Property Debitoren As New List(Of KontoDaten)
        Public Property Kreditoren As New List(Of KontoDaten)
        Public Property Buchungen As New List(Of BuchungDaten)
        Public Property OffenePosten As New List(Of OPDaten)
        Public Property Steuerschluessel As New List(Of SteuerschluesselDaten)
        Public Property Zahlungskonditionen As New List(Of ZahlungskonditionDaten)
    End Class

    ''' <summary>A tax key of the fiscal year.</summary>
    Public Class SteuerschluesselDaten
        Public Property Nummer As Integer
        Public Property Bezeichnung As String
        Public Property SteuerartText As String
        Public Property ProzentSatz As Double
        Public Property RechenformelBrutto As Integer
        Public Property AusbuchungsKonto As String
        Public Property ErwerbsteuerKonto As String
        Public Property NichtFaelligeUStKonto As String
        Public Property SkontoKonto As String
        Public Property SteuerKonto As String
        Public Property UStVAKezi As Integer
        Public Property UStJEKezi As Integer
    End Class

    ''' <summary>A payment term of the fiscal year.</summary>
    Public Class ZahlungskonditionDaten
        Public Property Nummer As Integer
        Public Property Bezeichnung As String
        Public Property NettoTage As Integer
        Public Property SkontoProzent1 As Double
        Public Property SkontoProzent2 As Double
        Public Property SkontoProzent3 As Double
        Public Property SkontoTage1 As Integer
        Public Property SkontoTage2 As Integer
        Public Property SkontoTage3 As Integer
        Public Property SkontoBeiFixNetto As Integer
    End Class

    ''' <summary>Opening balance and debit/credit per period 1..14 of one booking circle.</summary>
    Public Class SaldoDaten
        Public Property Buchungskreis As Integer
        Public Property AB As Double
        Public Property Soll As New List(Of Double)
        Public Property Haben As New List(Of Double)
    End Class

    Public Class SteuerSLDaten
        Public Property Ab As Date
        Public Property Schluessel As String
    End Class

    Public Class UnterkontoDaten
        Public Property Nummer As String
        Public Property Bezeichnung As String
        Public Property AB As Double
        Public Property Soll As New List(Of Double)
        Public Property Haben As New List(Of Double)
    End Class

    Public Class PersonenKontoDaten
        Public Property Ansprechpartner As String
        Public Property Strasse As String
        Public Property PLZ As String
        Public Property Ort As String
        Public Property Telefon As New List(Of String)
        Public Property Autotelefon As String
        Public Property Fax As String
        Public Property DFUE As String
        Public Property Email As String
        Public Property Webadresse As String
        Public Property USTID As String
        Public Property Steuernummer As String
        Public Property Branche As String
        Public Property Kundennummer As String
        Public Property BuchungstextVorschlag As String
        Public Property FreieFelder As New List(Of String)
        Public Property Bankname As New List(Of String)
        Public Property IBAN As New List(Of String)
        Public Property SWIFT As New List(Of String)
        Public Property VerdichtungsKonto As String
        Public Property Zahlungsart As String
        Public Property KontoMahnen As Integer
        Public Property MischKonto As Integer
        Public Property DiversesKonto As Integer
        Public Property Sprachschluessel As Integer
        Public Property Steuerschluessel As String
        Public Property Kontierungshilfe As String
        Public Property Sortierschluessel As New List(Of Integer)
    End Class

    Public Class KontoDaten
        Public Property KontoNr As String
        Public Property Kurzbezeichnung As String
        Public Property Name As String
        Public Property Kontenart As String
        Public Property Hinweis As String
        Public Property Gesperrt As Integer
        Public Property Kost1EingabePflicht As Integer
        Public Property Kost2EingabePflicht As Integer
        Public Property SteuerSL As New List(Of SteuerSLDaten)
        ''' <summary>Plan figures of months 1..12.</summary>
        Public Property Planzahlen As New List(Of Double)
        Public Property Salden As New List(Of SaldoDaten)
        Public Property Unterkonten As New List(Of UnterkontoDaten)
        Public Property Kreditlimit As Double
        Public Property KreditlimitVersichert As Double
        Public Property VersicherungsNr As String
        Public Property NameVersicherer As String
        Public Property VerbandsNr As String
        Public Property Verband As String
        Public Property MitgliedsNr As String
        Public Property GP As New PartnerDaten
        Public Property Personenkonto As New PersonenKontoDaten
    End Class

    Public Class KostVerteilungDaten
        Public Property KostNummer As String
        Public Property Menge As Double
        Public Property Betrag As Double
    End Class

    ''' <summary>
    ''' One posting. Betrag is signed from the view of Konto (debit positive); the account
    ''' sheet of Gegenkonto shows it mirrored.
    ''' </summary>
    Public Class BuchungDaten
        Public Property BuchungsId As Integer
        Public Property Konto As String
        Public Property Gegenkonto As String
        Public Property Buchungskreis As Integer
        Public Property Buchungsschluessel As String
        Public Property BelegDatum As Date?
        Public Property BuchungsDatum As Date?
        Public Property BelegNr As String
        Public Property BelegNr2 As String
        Public Property Steuerschluessel As String
        Public Property Betrag As Double
        Public Property Buchungstext As String
        Public Property Kost1 As String
        Public Property Kost2 As String
        Public Property Menge As Double
        ''' <summary>Period 1..14; 0 means: from BuchungsDatum within the fiscal year.</summary>
        Public Property Periode As Integer
        Public Property Erfassungsdatum As Date?
        Public Property ErfasstVon As String
        Public Property GeaendertAm As Date?
        Public Property GeaendertVon As String
        Public Property Fallart13b As Integer
        Public Property JournalSeite As Integer
        Public Property KostLeistungsDatum As Date?
        Public Property WaehrungID As Integer
        Public Property WaehrungKuerzel As String
        Public Property Kurs As Double
        Public Property TransaktionsBetrag As Double
        Public Property VersteuerungsZeitraum As Date?
        Public Property LeistungsDatum As Date?
        Public Property BelegLink As String
        ''' <summary>Free fields 1..15.</summary>
        Public Property FreieFelder As New List(Of String)
        Public Property Kost1Verteilung As New List(Of KostVerteilungDaten)
    End Class

    ''' <summary>An open item; cleared once Auszifferungsdatum is set.</summary>
    Public Class OPDaten
        Public Property Konto As String
        Public Property BuchungsId As Integer
        Public Property BelegDatum As Date?
        Public Property BelegNr As String
        Public Property BelegNr2 As String
        Public Property NettoFaelligkeit As Date?
        Public Property Gegenkonto As String
        Public Property Buchungstext As String
        Public Property Kost1 As String
        Public Property Kost2 As String
        Public Property Betrag As Double
        Public Property Mahnstufe As Integer
        Public Property MahnStatus As Integer
        Public Property IsMahnungGesperrt As Integer
        ''' <summary>Dunning dates 0..8.</summary>
        Public Property Mahndaten As New List(Of Date)
        Public Property Steuerart As Integer
        Public Property SteuerProzentsatz As Double
        Public Property WaehrungsID As Integer
        Public Property WaehrungsKurs As Double
        Public Property Zahlstatus As Integer
        Public Property Vermerk As String
        Public Property Auszifferungsdatum As Date?
    End Class

    Public Class KostenstelleDaten
        Public Property Nummer As Integer
        Public Property Bezeichnung As String
        Public Property KurzBezeichnung As String
        Public Property Verantwortlicher As String
        Public Property Startdatum As Date?
        Public Property Leitkostenstelle As Integer
        Public Property Bereich As String
        ''' <summary>Plan values of the cost centre per cost type and month.</summary>
        Public Property Plan As New List(Of KostPlanDaten)
    End Class

    Public Class KostPlanDaten
        Public Property Kostenart As Integer
        ''' <summary>First day of the planned month.</summary>
        Public Property Monat As Date
        Public Property Betrag As Double
    End Class

    Public Class LohnDaten
        Public Property Personal As New List(Of PersonalDaten)
        Public Property Lohnarten As New List(Of LohnartDaten)
        ''' <summary>The fields of each health insurer by name ("Betriebsnummer", ...).</summary>
        Public Property Krankenkassen As New List(Of Dictionary(Of String, JsonElement))
    End Class

    ''' <summary>A wage type: number, text, plan flag, posting and the Abruf* recall flags.</summary>
    Public Class LohnartDaten
        Public Property Nummer As Integer
        Public Property Bezeichnung As String
        Public Property Plan As Integer
        Public Property Kostenart As Integer
        Public Property Sachkonto As Integer
        Public Property AbrufBetrag As Integer
        Public Property AbrufKostenart As Integer
        Public Property AbrufKostenstelle As Integer
        Public Property AbrufKostentraeger As Integer
        Public Property AbrufLohnsatz As Integer
        Public Property AbrufProzent As Integer
        Public Property AbrufStunden As Integer
        Public Property AbrufTage As Integer
    End Class

    Public Class PersonalDaten
        Public Property Nummer As Integer
        ''' <summary>"Nachname, Vorname".</summary>
        Public Property Name As String
        Public Property Versionen As New List(Of PersonalVersionDaten)
        Public Property Bewegungen As New List(Of LohnbewegungDaten)
    End Class

    ''' <summary>A payroll movement of one month; Felder are read by name ("Lohnartnr", "Lohntext", ...).</summary>
    Public Class LohnbewegungDaten
        Public Property Monat As Date
        Public Property Betrag As Double
        Public Property Tage As Double
        Public Property Stunden As Double
        Public Property Prozentsatz As Double
        Public Property Lohnsatz As Double
        Public Property Kostenstelle As Integer
        Public Property Kostentraeger As Integer
        Public Property Tag As Integer
        Public Property Version As Integer
        Public Property Felder As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>
    ''' The staff fields valid from Ab on. A text "yyyy-MM-dd" is a date and is handed out as an
    ''' OLE date number, as the host does.
    ''' </summary>
    Public Class PersonalVersionDaten
        Public Property Ab As Date
        Public Property Felder As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>Finds, reads and caches the data file; shared by all stand-in objects.</summary>
    Public NotInheritable Class AddisonDaten
        Private Shared _pfad As String
        Private Shared _stand As Date
        Private Shared _daten As New DatenDatei
        Private Shared ReadOnly _sperre As New Object

        ''' <summary>The OLE zero date, which the host returns for an empty date.</summary>
        Public Shared ReadOnly Leerdatum As New Date(1899, 12, 30)

        Public Shared ReadOnly Property Datei As String
            Get
                Dim pfad As String = Environment.GetEnvironmentVariable("ADDISON_DATEN")
                If String.IsNullOrEmpty(pfad) Then
                    Dim ordner As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMISDATA", ""))
                    If String.IsNullOrEmpty(ordner) Then Return ""
                    pfad = Path.Combine(ordner, "AddisonDaten.json")
                End If
                Return pfad
            End Get
        End Property

        Public Shared Function Laden() As DatenDatei
            SyncLock _sperre
                Dim pfad As String = Datei
                If pfad = "" OrElse Not File.Exists(pfad) Then
                    _pfad = pfad
                    _daten = New DatenDatei
                    Return _daten
                End If
                Dim stand As Date = File.GetLastWriteTimeUtc(pfad)
                If pfad <> _pfad OrElse stand <> _stand Then
                    Dim optionen As New JsonSerializerOptions With {
                        .PropertyNameCaseInsensitive = True,
                        .ReadCommentHandling = JsonCommentHandling.Skip,
                        .AllowTrailingCommas = True,
                        .NumberHandling = Serialization.JsonNumberHandling.AllowReadingFromString}
                    _daten = JsonSerializer.Deserialize(Of DatenDatei)(File.ReadAllText(pfad), optionen)
                    _pfad = pfad
                    _stand = stand
                End If
                Return _daten
            End SyncLock
        End Function

        Public Shared Function Mandant(nr As Integer) As MandantDaten
            Return Laden().Mandanten.FirstOrDefault(Function(m) m.Nummer = nr)
        End Function

        Public Shared Function Datum(d As Date?) As Date
            Return If(d.HasValue, d.Value, Leerdatum)
        End Function

        Public Shared Function Wert(Of T)(liste As List(Of T), index As Integer) As T
            If liste Is Nothing OrElse index < 0 OrElse index >= liste.Count Then Return Nothing
            Return liste(index)
        End Function

        ''' <summary>Sum of the first n entries (debit or credit of periods 1..n).</summary>
        Public Shared Function Summe(liste As List(Of Double), n As Integer) As Double
            If liste Is Nothing Then Return 0
            Return liste.Take(Math.Max(0, n)).Sum()
        End Function
    End Class

End Namespace
