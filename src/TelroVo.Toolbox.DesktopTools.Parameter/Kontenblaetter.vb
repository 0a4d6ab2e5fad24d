''' <summary>
''' Holds one record as a flat set of mutable public properties, each backed by a private field with
''' the same name plus a leading underscore. No member computes, validates or converts anything:
''' each getter returns its field and each setter stores the incoming value unchanged, so callers
''' own all formatting, range checks and consistency between related values. The constructor presets
''' SATZART to "B"; every other member keeps its .NET default until assigned, which is Nothing for
''' String and zero for Long, Int32 and Double. Dates, several amounts and identifiers are kept as
''' text, so whatever string a caller supplies is exactly what a reader gets back. Beyond
''' construction, no call order is required.
''' </summary>
Public Class Kontenblaetter

    ''' <summary>
    ''' The only field given a value at construction; all others start at their type default.
    ''' </summary>
    Private _SATZART As String
    ''' <summary>
    ''' Long default is 0, so a reader cannot tell an unassigned instance from one where 0 was set
    ''' on purpose.
    ''' </summary>
    Private _MANDANT As Long
    Private _KONTO As Long
    Private _UKONTO_KONTO As Long
    ''' <summary>
    ''' Declared as String while KONTO, UKONTO_KONTO and UKONTO_GKONTO are Long, so moving a value
    ''' between them needs an explicit conversion: a Long 4400 becomes "4400" through ToString, and
    ''' text that is not a whole number cannot be turned back into a Long.
    ''' </summary>
    Private _GEGENKONTO As String
    Private _UKONTO_GKONTO As Long
    ''' <summary>
    ''' Kept as String with no enforced format, so comparing or sorting these values is textual;
    ''' they only order like dates when every writer uses the same fixed-width layout with the most
    ''' significant part first.
    ''' </summary>
    Private _BUCHUNGSDATUM As String
    ''' <summary>
    ''' Stored independently of BUCHUNGSDATUM; assigning one never updates the other, so callers
    ''' must keep the two in step themselves.
    ''' </summary>
    Private _BUCHUNGSDATUMTAG As String
    ''' <summary>
    ''' Double is binary floating point, so decimal fractions are inexact: 0.1 + 0.2 yields
    ''' 0.30000000000000004, and sums of several values here should be rounded or compared with a
    ''' tolerance.
    ''' </summary>
    Private _BETRAG As Double
    Private _BUCHUNGSTEXT As String
    Private _BELEGDATUM As String
    Private _VALUTADATUM As String
    Private _NETTODATUM As String
    Private _BELEGNR As String
    Private _BELEGNR2 As String
    Private _BUCHUNGSSL As String
    Private _WAEHRUNGSID As String
    ''' <summary>
    ''' KOST1 and KOST2 are String while GKOST1 and GKOST2 further down are Long, so copying between
    ''' the two pairs needs a conversion and fails for non-numeric text.
    ''' </summary>
    Private _KOST1 As String
    Private _KOST2 As String
    ''' <summary>
    ''' Like the other Double members it starts at 0.0, which looks the same as a quantity that was
    ''' explicitly set to zero.
    ''' </summary>
    Private _KOSTMENGE As Double
    Private _GKOST1 As Long
    Private _GKOST2 As Long
    Private _GKOSTMENGE As Double
    Private _SKONTIERBETRAG As Double
    Private _CPDNAME As String
    Private _CPDBRANCHE As String
    Private _CPDSTRASSE As String
    Private _CPDLAND As String
    Private _CPDPLZ As String
    Private _CPDORT As String
    Private _CPD_BLZ As String
    Private _CPD_KONTONR As String
    Private _CPD_BANKNAME As String
    Private _CPD_IBAN As String
    Private _CPD_SWIFT As String
    ''' <summary>
    ''' Int32 members start at 0; the setter accepts any Int32, including negative values, with no
    ''' range check.
    ''' </summary>
    Private _ABW_ZAHLUNGSART As Int32
    Private _ABW_ZAHLSL As Int32
    Private _GBUTEXT As String
    ''' <summary>
    ''' Not calculated from BETRAG or any other member; it stays 0.0 until a caller assigns it and
    ''' is not refreshed when the amounts change.
    ''' </summary>
    Private _KONTROLLSUMME As Double
    Private _BUCHSTEUERSL As String
    Private _OPSTEUERSL As String
    ''' <summary>
    ''' A percentage kept as text, so it must be parsed before any arithmetic; Double.Parse with the
    ''' current culture reads "19,5" and "19.5" differently, so parsing should name a culture
    ''' explicitly.
    ''' </summary>
    Private _BuchSteuerProzent As String
    Private _BELEGLINK As String
    ''' <summary>
    ''' WKURS and HWBETRAG are independent of BETRAG: setting BETRAG to 100 and WKURS to 1.1 leaves
    ''' HWBETRAG at 0.0 until a caller stores the product itself.
    ''' </summary>
    Private _WKURS As Double
    Private _HWBETRAG As Double
    Private _FILIALEOP As Int32
    Private _BUCH_USTID As String
    Private _ABW_SORTIERSL As String
    ''' <summary>
    ''' Declared as Double, unlike the Long KONTO; a Double holds integers exactly only up to 2^53,
    ''' so larger whole numbers copied in from a Long lose their low digits.
    ''' </summary>
    Private _BUCHUNGSKONTO As Double
    Private _MAHNSTATUS As Int32
    Private _SPERRTEXT As String
    ''' <summary>
    ''' The free fields are twenty separate properties rather than an indexed collection, so code
    ''' that fills or reads all of them must name each one or enumerate them by reflection.
    ''' </summary>
    Private _BU_FREIESFELD1 As String
    Private _BU_FREIESFELD2 As String
    Private _BU_FREIESFELD3 As String
    Private _BU_FREIESFELD4 As String
    Private _BU_FREIESFELD5 As String
    Private _BU_FREIESFELD6 As String
    Private _BU_FREIESFELD7 As String
    Private _BU_FREIESFELD8 As String
    Private _BU_FREIESFELD9 As String
    Private _BU_FREIESFELD10 As String
    Private _BU_FREIESFELD11 As String
    Private _BU_FREIESFELD12 As String
    Private _BU_FREIESFELD13 As String
    Private _BU_FREIESFELD14 As String
    Private _BU_FREIESFELD15 As String
    Private _BU_FREIESFELD16 As String
    Private _BU_FREIESFELD17 As String
    Private _BU_FREIESFELD18 As String
    Private _BU_FREIESFELD19 As String
    Private _BU_FREIESFELD20 As String
    Private _STEUERDATUM As String
    ''' <summary>
    ''' These bank values are separate from the CPD_ bank fields above; the class never copies one
    ''' group into the other.
    ''' </summary>
    Private _BU_BANKVERB_BANKNAME As String
    Private _BU_BANKVERB_BLZ As String
    Private _BU_BANKVERB_KONTONR As String
    Private _BU_BANKVERB_IBAN As String
    Private _BU_BANKVERB_SWIFT As String
    Private _BU_BANKVERB_SEPAMANDATREFERENZ As String
    Private _BUCHUNGSKREIS As Int32
    ''' <summary>
    ''' Kept as text like most code values here, so empty string and Nothing are two distinct states
    ''' a reader must both handle.
    ''' </summary>
    Private _FALLART_13b As String
    Private _MOSSEULAND_ISO As String
    Private _LEISTUNGSDATUM As String
    Private _VORANMELDUNGSZEITRAUM As String
    Private _KOSTLEISTUNGSDATUM As String
    Private _GKOSTLEISTUNGSDATUM As String

    ''' <summary>
    ''' All members from here down are String, including ones holding a year, a month and an amount,
    ''' so numeric use requires parsing and the class never checks that the text is numeric.
    ''' </summary>
    Private _ErfassungsDatum As String
    Private _AenderungsDatum As String
    ''' <summary>
    ''' Not derived from BUCHUNGSDATUM; year and month can disagree with the posting date if callers
    ''' set them separately.
    ''' </summary>
    Private _BuchungsJahr As String
    Private _BuchungsMonat As String
    Private _Periode As String
    ''' <summary>
    ''' An amount held as text alongside the Double BETRAG; the two are never reconciled, so they
    ''' can hold different values.
    ''' </summary>
    Private _TransaktionsBetrag As String
    Private _JournalSeite As String
    Private _GeaendertVon As String
    ''' <summary>
    ''' Independent of WAEHRUNGSID; neither is filled from the other.
    ''' </summary>
    Private _WaehrungKuerzel As String
    Private _BuchungsId As String
    Private _ErfasstVon As String

    ''' <summary>
    ''' Leaves every member except SATZART at its default, so a caller must assign any value it
    ''' relies on after construction.
    ''' </summary>
    Public Sub New()
        ' Goes through the property rather than the field; because the setter only stores the
        ' value, the effect is the same as assigning _SATZART directly.
        SATZART = "B"
    End Sub

    ''' <summary>
    ''' The preset "B" can be overwritten with any string, including Nothing; the class does not
    ''' restore or check it.
    ''' </summary>
    Public Property SATZART() As String
        Get
            Return Me._SATZART
        End Get
        Set(ByVal value As String)
            Me._SATZART = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any Long, including negative numbers, and stores it as is.
    ''' </summary>
    Public Property MANDANT() As Long
        Get
            Return Me._MANDANT
        End Get
        Set(ByVal value As Long)
            Me._MANDANT = value
        End Set
    End Property
    Public Property KONTO() As Long
        Get
            Return Me._KONTO
        End Get
        Set(ByVal value As Long)
            Me._KONTO = value
        End Set
    End Property
    Public Property UKONTO_KONTO() As Long
        Get
            Return Me._UKONTO_KONTO
        End Get
        Set(ByVal value As Long)
            Me._UKONTO_KONTO = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned, unlike the numeric account members, which return 0.
    ''' </summary>
    Public Property GEGENKONTO() As String
        Get
            Return Me._GEGENKONTO
        End Get
        Set(ByVal value As String)
            Me._GEGENKONTO = value
        End Set
    End Property
    Public Property UKONTO_GKONTO() As Long
        Get
            Return Me._UKONTO_GKONTO
        End Get
        Set(ByVal value As Long)
            Me._UKONTO_GKONTO = value
        End Set
    End Property
    ''' <summary>
    ''' Any text is accepted, including an empty string, so readers that parse it into a date must
    ''' handle a failed parse.
    ''' </summary>
    Public Property BUCHUNGSDATUM() As String
        Get
            Return Me._BUCHUNGSDATUM
        End Get
        Set(ByVal value As String)
            Me._BUCHUNGSDATUM = value
        End Set
    End Property
    Public Property BUCHUNGSDATUMTAG() As String
        Get
            Return Me._BUCHUNGSDATUMTAG
        End Get
        Set(ByVal value As String)
            Me._BUCHUNGSDATUMTAG = value
        End Set
    End Property
    ''' <summary>
    ''' Negative values are stored unchanged; the class enforces no sign convention.
    ''' </summary>
    Public Property BETRAG() As Double
        Get
            Return Me._BETRAG
        End Get
        Set(ByVal value As Double)
            Me._BETRAG = value
        End Set
    End Property
    Public Property BUCHUNGSTEXT() As String
        Get
            Return Me._BUCHUNGSTEXT
        End Get
        Set(ByVal value As String)
            Me._BUCHUNGSTEXT = value
        End Set
    End Property
    Public Property BELEGDATUM() As String
        Get
            Return Me._BELEGDATUM
        End Get
        Set(ByVal value As String)
            Me._BELEGDATUM = value
        End Set
    End Property
    Public Property VALUTADATUM() As String
        Get
            Return Me._VALUTADATUM
        End Get
        Set(ByVal value As String)
            Me._VALUTADATUM = value
        End Set
    End Property
    Public Property NETTODATUM() As String
        Get
            Return Me._NETTODATUM
        End Get
        Set(ByVal value As String)
            Me._NETTODATUM = value
        End Set
    End Property
    Public Property BELEGNR() As String
        Get
            Return Me._BELEGNR
        End Get
        Set(ByVal value As String)
            Me._BELEGNR = value
        End Set
    End Property
    Public Property BELEGNR2() As String
        Get
            Return Me._BELEGNR2
        End Get
        Set(ByVal value As String)
            Me._BELEGNR2 = value
        End Set
    End Property
    Public Property BUCHUNGSSL() As String
        Get
            Return Me._BUCHUNGSSL
        End Get
        Set(ByVal value As String)
            Me._BUCHUNGSSL = value
        End Set
    End Property
    Public Property WAEHRUNGSID() As String
        Get
            Return Me._WAEHRUNGSID
        End Get
        Set(ByVal value As String)
            Me._WAEHRUNGSID = value
        End Set
    End Property
    Public Property KOST1() As String
        Get
            Return Me._KOST1
        End Get
        Set(ByVal value As String)
            Me._KOST1 = value
        End Set
    End Property
    Public Property KOST2() As String
        Get
            Return Me._KOST2
        End Get
        Set(ByVal value As String)
            Me._KOST2 = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0.0; there is no link to KOST1 or KOST2 that would reset it when they change.
    ''' </summary>
    Public Property KOSTMENGE() As Double
        Get
            Return Me._KOSTMENGE
        End Get
        Set(ByVal value As Double)
            Me._KOSTMENGE = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a Long where the KOST1 counterpart holds a String, so an empty or non-numeric KOST1
    ''' value has no direct equivalent here.
    ''' </summary>
    Public Property GKOST1() As Long
        Get
            Return Me._GKOST1
        End Get
        Set(ByVal value As Long)
            Me._GKOST1 = value
        End Set
    End Property
    Public Property GKOST2() As Long
        Get
            Return Me._GKOST2
        End Get
        Set(ByVal value As Long)
            Me._GKOST2 = value
        End Set
    End Property
    Public Property GKOSTMENGE() As Double
        Get
            Return Me._GKOSTMENGE
        End Get
        Set(ByVal value As Double)
            Me._GKOSTMENGE = value
        End Set
    End Property
    ''' <summary>
    ''' Not derived from BETRAG; it may be set larger or smaller than the amount without any check.
    ''' </summary>
    Public Property SKONTIERBETRAG() As Double
        Get
            Return Me._SKONTIERBETRAG
        End Get
        Set(ByVal value As Double)
            Me._SKONTIERBETRAG = value
        End Set
    End Property
    Public Property CPDNAME() As String
        Get
            Return Me._CPDNAME
        End Get
        Set(ByVal value As String)
            Me._CPDNAME = value
        End Set
    End Property
    Public Property CPDBRANCHE() As String
        Get
            Return Me._CPDBRANCHE
        End Get
        Set(ByVal value As String)
            Me._CPDBRANCHE = value
        End Set
    End Property
    Public Property CPDSTRASSE() As String
        Get
            Return Me._CPDSTRASSE
        End Get
        Set(ByVal value As String)
            Me._CPDSTRASSE = value
        End Set
    End Property
    Public Property CPDLAND() As String
        Get
            Return Me._CPDLAND
        End Get
        Set(ByVal value As String)
            Me._CPDLAND = value
        End Set
    End Property
    Public Property CPDPLZ() As String
        Get
            Return Me._CPDPLZ
        End Get
        Set(ByVal value As String)
            Me._CPDPLZ = value
        End Set
    End Property
    Public Property CPDORT() As String
        Get
            Return Me._CPDORT
        End Get
        Set(ByVal value As String)
            Me._CPDORT = value
        End Set
    End Property
    Public Property CPD_BLZ() As String
        Get
            Return Me._CPD_BLZ
        End Get
        Set(ByVal value As String)
            Me._CPD_BLZ = value
        End Set
    End Property
    Public Property CPD_KONTONR() As String
        Get
            Return Me._CPD_KONTONR
        End Get
        Set(ByVal value As String)
            Me._CPD_KONTONR = value
        End Set
    End Property
    Public Property CPD_BANKNAME() As String
        Get
            Return Me._CPD_BANKNAME
        End Get
        Set(ByVal value As String)
            Me._CPD_BANKNAME = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given; spaces, letter case and length are not normalised.
    ''' </summary>
    Public Property CPD_IBAN() As String
        Get
            Return Me._CPD_IBAN
        End Get
        Set(ByVal value As String)
            Me._CPD_IBAN = value
        End Set
    End Property
    Public Property CPD_SWIFT() As String
        Get
            Return Me._CPD_SWIFT
        End Get
        Set(ByVal value As String)
            Me._CPD_SWIFT = value
        End Set
    End Property
    Public Property ABW_ZAHLUNGSART() As Int32
        Get
            Return Me._ABW_ZAHLUNGSART
        End Get
        Set(ByVal value As Int32)
            Me._ABW_ZAHLUNGSART = value
        End Set
    End Property
    Public Property ABW_ZAHLSL() As Int32
        Get
            Return Me._ABW_ZAHLSL
        End Get
        Set(ByVal value As Int32)
            Me._ABW_ZAHLSL = value
        End Set
    End Property
    Public Property GBUTEXT() As String
        Get
            Return Me._GBUTEXT
        End Get
        Set(ByVal value As String)
            Me._GBUTEXT = value
        End Set
    End Property
    ''' <summary>
    ''' Reads whatever was last assigned, not a sum recomputed on each get.
    ''' </summary>
    Public Property KONTROLLSUMME() As Double
        Get
            Return Me._KONTROLLSUMME
        End Get
        Set(ByVal value As Double)
            Me._KONTROLLSUMME = value
        End Set
    End Property
    Public Property BUCHSTEUERSL() As String
        Get
            Return Me._BUCHSTEUERSL
        End Get
        Set(ByVal value As String)
            Me._BUCHSTEUERSL = value
        End Set
    End Property
    Public Property OPSTEUERSL() As String
        Get
            Return Me._OPSTEUERSL
        End Get
        Set(ByVal value As String)
            Me._OPSTEUERSL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored text exactly, so callers cannot assume it holds a number.
    ''' </summary>
    Public Property BuchSteuerProzent() As String
        Get
            Return Me._BuchSteuerProzent
        End Get
        Set(ByVal value As String)
            Me._BuchSteuerProzent = value
        End Set
    End Property
    Public Property BELEGLINK() As String
        Get
            Return Me._BELEGLINK
        End Get
        Set(ByVal value As String)
            Me._BELEGLINK = value
        End Set
    End Property
    Public Property WKURS() As Double
        Get
            Return Me._WKURS
        End Get
        Set(ByVal value As Double)
            Me._WKURS = value
        End Set
    End Property
    ''' <summary>
    ''' Returns only the stored value; it does not multiply BETRAG by WKURS on read.
    ''' </summary>
    Public Property HWBETRAG() As Double
        Get
            Return Me._HWBETRAG
        End Get
        Set(ByVal value As Double)
            Me._HWBETRAG = value
        End Set
    End Property
    Public Property FILIALEOP() As Int32
        Get
            Return Me._FILIALEOP
        End Get
        Set(ByVal value As Int32)
            Me._FILIALEOP = value
        End Set
    End Property
    Public Property BUCH_USTID() As String
        Get
            Return Me._BUCH_USTID
        End Get
        Set(ByVal value As String)
            Me._BUCH_USTID = value
        End Set
    End Property
    Public Property ABW_SORTIERSL() As String
        Get
            Return Me._ABW_SORTIERSL
        End Get
        Set(ByVal value As String)
            Me._ABW_SORTIERSL = value
        End Set
    End Property
    ''' <summary>
    ''' Getter returns the Double as stored, so a whole number assigned from a large Long may
    ''' already be rounded.
    ''' </summary>
    Public Property BUCHUNGSKONTO() As Double
        Get
            Return Me._BUCHUNGSKONTO
        End Get
        Set(ByVal value As Double)
            Me._BUCHUNGSKONTO = value
        End Set
    End Property
    Public Property MAHNSTATUS() As Int32
        Get
            Return Me._MAHNSTATUS
        End Get
        Set(ByVal value As Int32)
            Me._MAHNSTATUS = value
        End Set
    End Property
    Public Property SPERRTEXT() As String
        Get
            Return Me._SPERRTEXT
        End Get
        Set(ByVal value As String)
            Me._SPERRTEXT = value
        End Set
    End Property
    ''' <summary>
    ''' Each free field is independent; clearing one does not affect the others.
    ''' </summary>
    Public Property BU_FREIESFELD1() As String
        Get
            Return Me._BU_FREIESFELD1
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD1 = value
        End Set
    End Property
    Public Property BU_FREIESFELD2() As String
        Get
            Return Me._BU_FREIESFELD2
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD2 = value
        End Set
    End Property
    Public Property BU_FREIESFELD3() As String
        Get
            Return Me._BU_FREIESFELD3
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD3 = value
        End Set
    End Property
    Public Property BU_FREIESFELD4() As String
        Get
            Return Me._BU_FREIESFELD4
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD4 = value
        End Set
    End Property
    Public Property BU_FREIESFELD5() As String
        Get
            Return Me._BU_FREIESFELD5
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD5 = value
        End Set
    End Property
    Public Property BU_FREIESFELD6() As String
        Get
            Return Me._BU_FREIESFELD6
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD6 = value
        End Set
    End Property
    Public Property BU_FREIESFELD7() As String
        Get
            Return Me._BU_FREIESFELD7
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD7 = value
        End Set
    End Property
    Public Property BU_FREIESFELD8() As String
        Get
            Return Me._BU_FREIESFELD8
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD8 = value
        End Set
    End Property
    Public Property BU_FREIESFELD9() As String
        Get
            Return Me._BU_FREIESFELD9
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD9 = value
        End Set
    End Property
    Public Property BU_FREIESFELD10() As String
        Get
            Return Me._BU_FREIESFELD10
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD10 = value
        End Set
    End Property
    Public Property BU_FREIESFELD11() As String
        Get
            Return Me._BU_FREIESFELD11
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD11 = value
        End Set
    End Property
    Public Property BU_FREIESFELD12() As String
        Get
            Return Me._BU_FREIESFELD12
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD12 = value
        End Set
    End Property
    Public Property BU_FREIESFELD13() As String
        Get
            Return Me._BU_FREIESFELD13
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD13 = value
        End Set
    End Property
    Public Property BU_FREIESFELD14() As String
        Get
            Return Me._BU_FREIESFELD14
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD14 = value
        End Set
    End Property
    Public Property BU_FREIESFELD15() As String
        Get
            Return Me._BU_FREIESFELD15
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD15 = value
        End Set
    End Property
    Public Property BU_FREIESFELD16() As String
        Get
            Return Me._BU_FREIESFELD16
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD16 = value
        End Set
    End Property
    Public Property BU_FREIESFELD17() As String
        Get
            Return Me._BU_FREIESFELD17
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD17 = value
        End Set
    End Property
    Public Property BU_FREIESFELD18() As String
        Get
            Return Me._BU_FREIESFELD18
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD18 = value
        End Set
    End Property
    Public Property BU_FREIESFELD19() As String
        Get
            Return Me._BU_FREIESFELD19
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD19 = value
        End Set
    End Property
    ''' <summary>
    ''' Last of the twenty free fields; any code that handles them by number must stop at 20.
    ''' </summary>
    Public Property BU_FREIESFELD20() As String
        Get
            Return Me._BU_FREIESFELD20
        End Get
        Set(ByVal value As String)
            Me._BU_FREIESFELD20 = value
        End Set
    End Property
    ''' <summary>
    ''' Another date kept as text, with the same ordering caveat as BUCHUNGSDATUM.
    ''' </summary>
    Public Property STEUERDATUM() As String
        Get
            Return Me._STEUERDATUM
        End Get
        Set(ByVal value As String)
            Me._STEUERDATUM = value
        End Set
    End Property
    Public Property BU_BANKVERB_BANKNAME() As String
        Get
            Return Me._BU_BANKVERB_BANKNAME
        End Get
        Set(ByVal value As String)
            Me._BU_BANKVERB_BANKNAME = value
        End Set
    End Property
    Public Property BU_BANKVERB_BLZ() As String
        Get
            Return Me._BU_BANKVERB_BLZ
        End Get
        Set(ByVal value As String)
            Me._BU_BANKVERB_BLZ = value
        End Set
    End Property
    Public Property BU_BANKVERB_KONTONR() As String
        Get
            Return Me._BU_BANKVERB_KONTONR
        End Get
        Set(ByVal value As String)
            Me._BU_BANKVERB_KONTONR = value
        End Set
    End Property
    Public Property BU_BANKVERB_IBAN() As String
        Get
            Return Me._BU_BANKVERB_IBAN
        End Get
        Set(ByVal value As String)
            Me._BU_BANKVERB_IBAN = value
        End Set
    End Property
    Public Property BU_BANKVERB_SWIFT() As String
        Get
            Return Me._BU_BANKVERB_SWIFT
        End Get
        Set(ByVal value As String)
            Me._BU_BANKVERB_SWIFT = value
        End Set
    End Property
    Public Property BU_BANKVERB_SEPAMANDATREFERENZ() As String
        Get
            Return Me._BU_BANKVERB_SEPAMANDATREFERENZ
        End Get
        Set(ByVal value As String)
            Me._BU_BANKVERB_SEPAMANDATREFERENZ = value
        End Set
    End Property
    ''' <summary>
    ''' Int32 default 0 is returned until a caller assigns a value.
    ''' </summary>
    Public Property BUCHUNGSKREIS() As Int32
        Get
            Return Me._BUCHUNGSKREIS
        End Get
        Set(ByVal value As Int32)
            Me._BUCHUNGSKREIS = value
        End Set
    End Property
    ''' <summary>
    ''' The name keeps the lower-case suffix, which matters to any code that looks properties up by
    ''' name with a case-sensitive comparison.
    ''' </summary>
    Public Property FALLART_13b() As String
        Get
            Return Me._FALLART_13b
        End Get
        Set(ByVal value As String)
            Me._FALLART_13b = value
        End Set
    End Property
    Public Property MOSSEULAND_ISO() As String
        Get
            Return Me._MOSSEULAND_ISO
        End Get
        Set(ByVal value As String)
            Me._MOSSEULAND_ISO = value
        End Set
    End Property
    Public Property LEISTUNGSDATUM() As String
        Get
            Return Me._LEISTUNGSDATUM
        End Get
        Set(ByVal value As String)
            Me._LEISTUNGSDATUM = value
        End Set
    End Property
    Public Property VORANMELDUNGSZEITRAUM() As String
        Get
            Return Me._VORANMELDUNGSZEITRAUM
        End Get
        Set(ByVal value As String)
            Me._VORANMELDUNGSZEITRAUM = value
        End Set
    End Property
    Public Property KOSTLEISTUNGSDATUM() As String
        Get
            Return Me._KOSTLEISTUNGSDATUM
        End Get
        Set(ByVal value As String)
            Me._KOSTLEISTUNGSDATUM = value
        End Set
    End Property
    Public Property GKOSTLEISTUNGSDATUM() As String
        Get
            Return Me._GKOSTLEISTUNGSDATUM
        End Get
        Set(ByVal value As String)
            Me._GKOSTLEISTUNGSDATUM = value
        End Set
    End Property

    ''' <summary>
    ''' Text only; nothing here fills it at construction, so it stays Nothing until a caller
    ''' supplies a value.
    ''' </summary>
    Public Property ErfassungsDatum() As String
        Get
            Return Me._ErfassungsDatum
        End Get
        Set(ByVal value As String)
            Me._ErfassungsDatum = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ErfassungsDatum; the class does not check that the two are in any order.
    ''' </summary>
    Public Property AenderungsDatum() As String
        Get
            Return Me._AenderungsDatum
        End Get
        Set(ByVal value As String)
            Me._AenderungsDatum = value
        End Set
    End Property

    Public Property BuchungsJahr() As String
        Get
            Return Me._BuchungsJahr
        End Get
        Set(ByVal value As String)
            Me._BuchungsJahr = value
        End Set
    End Property

    Public Property BuchungsMonat() As String
        Get
            Return Me._BuchungsMonat
        End Get
        Set(ByVal value As String)
            Me._BuchungsMonat = value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from BuchungsJahr and BuchungsMonat; none is computed from the others.
    ''' </summary>
    Public Property Periode() As String
        Get
            Return Me._Periode
        End Get
        Set(ByVal value As String)
            Me._Periode = value
        End Set
    End Property

    ''' <summary>
    ''' Parse before arithmetic; a value that fails to parse has to be handled by the reader, since
    ''' the setter accepted it.
    ''' </summary>
    Public Property TransaktionsBetrag() As String
        Get
            Return Me._TransaktionsBetrag
        End Get
        Set(ByVal value As String)
            Me._TransaktionsBetrag = value
        End Set
    End Property

    Public Property JournalSeite() As String
        Get
            Return Me._JournalSeite
        End Get
        Set(ByVal value As String)
            Me._JournalSeite = value
        End Set
    End Property

    Public Property GeaendertVon() As String
        Get
            Return Me._GeaendertVon
        End Get
        Set(ByVal value As String)
            Me._GeaendertVon = value
        End Set
    End Property

    Public Property WaehrungKuerzel() As String
        Get
            Return Me._WaehrungKuerzel
        End Get
        Set(ByVal value As String)
            Me._WaehrungKuerzel = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, so identifiers compare by string equality and leading zeros are significant:
    ''' "007" and "7" are different values.
    ''' </summary>
    Public Property BuchungsId() As String
        Get
            Return Me._BuchungsId
        End Get
        Set(ByVal value As String)
            Me._BuchungsId = value
        End Set
    End Property

    ''' <summary>
    ''' Like GeaendertVon, it is only a stored string that is never filled in automatically when a
    ''' value changes.
    ''' </summary>
    Public Property ErfasstVon() As String
        Get
            Return Me._ErfasstVon
        End Get
        Set(ByVal value As String)
            Me._ErfasstVon = value
        End Set
    End Property

End Class
