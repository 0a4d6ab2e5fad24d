' Runs SageNewClassicImport on semicolon files that begin with a "Kopf" line followed by rows
' built with Zeile and F, so only the fields a test cares about are filled. Each test creates its
' own temporary folder and passes one Faktoren through FaktorenImportieren. It then calls
' OrdnerAuslesen, plus DateienErstellen in the last test, and checks the person, open-item and
' posting lists or the written Addisonimport.csv. The Meldungen texts must stay empty, and the
' folder is deleted at the end.
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.SageNewClassic

''' <summary>
''' SageNewClassicImport (Datenkonverter.SageNewClassic), driven directly: nothing in the programs
''' calls it yet.
''' </summary>
Public Class SageNewClassicImportTests
    ''' <summary>
    ''' A fresh GUID per instance means tests never share a folder, because xUnit creates one
    ''' instance per test.
    ''' </summary>
    Private ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), "SageNewClassic_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Zeile starts with anzahl empty fields, overwrites the positions given in felder and joins
    ''' them with semicolons, so the line always has anzahl - 1 separators. Example: Zeile(4, F(1,
    ''' "a"), F(3, "b")) gives ";a;;b". A repeated index keeps its last value, and an index of
    ''' anzahl or more throws IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function Zeile(anzahl As Integer, ParamArray felder() As KeyValuePair(Of Integer, String)) As String
        Dim werte = Enumerable.Repeat("", anzahl).ToArray()
        For Each feld In felder
            werte(feld.Key) = feld.Value
        Next
        Return String.Join(";", werte)
    End Function

    ''' <summary>
    ''' Pairs a field position with its value, so rows read as F(index, value) inside calls to
    ''' Zeile.
    ''' </summary>
    Private Shared Function F(index As Integer, wert As String) As KeyValuePair(Of Integer, String)
        Return New KeyValuePair(Of Integer, String)(index, wert)
    End Function

    ''' <summary>
    ''' The lines of bankverbindungen.csv reach the customer (slot 1) and the supplier (slot 2) of
    ''' the same account, also when the person accounts are widened.
    ''' </summary>
    <Fact>
    Public Sub SageNewClassic_BankverbindungenAmPersonenkonto()
        Directory.CreateDirectory(Ordner)
        ' In the bank rows, field 0 is D or K and field 1 the person number. Fields 3, 4 and 5
        ' hold IBAN, BIC and bank name, and fields 19 and 20 hold bank code and account number, as
        ' the assertions below trace back.
        File.WriteAllLines(Path.Combine(Ordner, "bankverbindungen.csv"), {"Kopf",
            Zeile(21, F(0, "D"), F(1, "00001"), F(2, "1"), F(3, "DE02100100100000123456"), F(4, "PBNKDEFF"), F(5, "Postbank"), F(19, "10010010"), F(20, "123456")),
            Zeile(21, F(0, "K"), F(1, "00002"), F(2, "2"), F(3, "DE89370400440532013000"), F(4, "COBADEFF"), F(5, "Commerzbank"), F(19, "37040044"), F(20, "532013000"))})
        File.WriteAllLines(Path.Combine(Ordner, "kunden.csv"), {"Kopf", Zeile(65, F(0, "00001"), F(1, "Kunde Muster"))})
        File.WriteAllLines(Path.Combine(Ordner, "lieferanten.csv"), {"Kopf", Zeile(50, F(0, "00002"), F(1, "Lieferant Beispiel"))})
        Using m As New Meldungen
            Dim import As New SageNewClassicImport()
            ' With old person length 5 and multiplier 10, 00001 becomes 100001 with the customer
            ' prefix and then 1000010, and the supplier 00002 becomes 7000020. The bank lines must
            ' still reach these widened accounts.
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Mandant_Nummer_Neu = 1000,
                .Wj_Beginn = "01.01.2024", .Alt_Skr_Laenge_Personenkonten = 5, .Multiplikator_Personenkonten = 10,
                .Chk_Debitoren = True, .Chk_Kreditoren = True}})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)

            Dim kunde = import.ListeStammDebitoren.Single()
            Assert.Equal({"1000010", "Postbank", "123456", "10010010", "DE02100100100000123456", "PBNKDEFF"},
                         {kunde.KONTO, kunde.BANKNAME1, kunde.BANKKONTO1, kunde.BLZ1, kunde.IBAN1, kunde.SWIFT1})
            Dim lieferant = import.ListeStammKreditoren.Single()
            Assert.Equal({"7000020", "Commerzbank", "532013000", "37040044", "DE89370400440532013000", "COBADEFF"},
                         {lieferant.KONTO, lieferant.BANKNAME2, lieferant.BANKKONTO2, lieferant.BLZ2, lieferant.IBAN2, lieferant.SWIFT2})
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' With person accounts of length 7, a customer number whose prefixed form has exactly 7
    ''' characters keeps all of them, so neighbouring customers stay apart.
    ''' </summary>
    <Fact>
    Public Sub SageNewClassic_PersonenkontoVollerLaenge()
        Directory.CreateDirectory(Ordner)
        ' "123456" gets the prefix 1 and becomes "1123456", exactly the length 7 set below, so
        ' every digit is kept and the two customers differ.
        File.WriteAllLines(Path.Combine(Ordner, "kunden.csv"), {"Kopf", Zeile(65, F(0, "123456"), F(1, "Kunde A")), Zeile(65, F(0, "123457"), F(1, "Kunde B"))})
        Using m As New Meldungen
            Dim import As New SageNewClassicImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Mandant_Nummer_Neu = 1000,
                .Wj_Beginn = "01.01.2024", .Alt_Skr_Laenge_Personenkonten = 7, .Multiplikator_Personenkonten = 1, .Chk_Debitoren = True}})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal({"1123456", "1123457"}, import.ListeStammDebitoren.Select(Function(k) k.KONTO).ToArray())
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' The exchange rate of an open item is written with a decimal point, like its amounts, and
    ''' is read as such on a machine with German settings.
    ''' </summary>
    <Fact>
    Public Sub SageNewClassic_OpWechselkurs()
        Directory.CreateDirectory(Ordner)
        ' Debtor and supplier items carry currency USD in field 9 and rate 1.0850 in field 10,
        ' beside amounts in fields 23, 25 and 47. The expected "1,085" shows the rate stored as
        ' text with a decimal comma and the trailing zero gone.
        File.WriteAllLines(Path.Combine(Ordner, "opdebitoren.csv"), {"Kopf",
            Zeile(48, F(0, "12345"), F(9, "USD"), F(10, "1.0850"), F(23, "119.00"), F(25, "0.00"), F(40, "1"), F(47, "119.00"))})
        File.WriteAllLines(Path.Combine(Ordner, "opkreditoren.csv"), {"Kopf",
            Zeile(48, F(0, "23456"), F(9, "USD"), F(10, "1.0850"), F(23, "150.00"), F(25, "0.00"), F(40, "1"), F(47, "150.00"))})
        Using m As New Meldungen
            Dim import As New SageNewClassicImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Mandant_Nummer_Neu = 1000,
                .Wj_Beginn = "01.01.2024", .Alt_Skr_Laenge_Personenkonten = 5, .Multiplikator_Personenkonten = 1, .Chk_OpListen = True}})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal("1,085", import.ListeAddOpDebitoren.Single().WKURS)
            Assert.Equal("1,085", import.ListeAddOpKreditoren.Single().WKURS)
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' An open item of a supplier is set against the clearing account for supplier items.
    ''' </summary>
    <Fact>
    Public Sub SageNewClassic_OpKreditorGegenkonto()
        Directory.CreateDirectory(Ordner)
        File.WriteAllLines(Path.Combine(Ordner, "opkreditoren.csv"), {"Kopf",
            Zeile(48, F(0, "23456"), F(10, "1.00"), F(23, "150.00"), F(25, "0.00"), F(40, "1"), F(47, "150.00"))})
        Using m As New Meldungen
            Dim import As New SageNewClassicImport()
            ' Debtor and supplier clearing accounts get distinct numbers, so a GEGENKONTO of 1610
            ' rather than 1410 shows which one was chosen.
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Mandant_Nummer_Neu = 1000,
                .Wj_Beginn = "01.01.2024", .Alt_Skr_Laenge_Personenkonten = 5, .Multiplikator_Personenkonten = 1, .Chk_OpListen = True,
                .Neu_Skr_Verrechnung_Op_Debitoren = 1410, .Neu_Skr_Verrechnung_Op_Kreditoren = 1610}})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal(1610L, import.ListeAddOpKreditoren.Single().GEGENKONTO)
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' A journal posting whose counter account is a general ledger account (type 3) cuts that account
    ''' to the ledger length, as the booked account is cut, so the carry-forward account is found.
    ''' </summary>
    <Fact>
    Public Sub SageNewClassic_BuchungSachkontoAlsGegenkonto()
        Directory.CreateDirectory(Ordner)
        ' Field 8 = 3 marks the counter account 90000000 in field 9 as a ledger account. Cut to
        ' the ledger length 4, it and the account 12000000 become 9000 and 1200. Because 9000
        ' equals Alt_Skr_Sv_Sach, the posting gets Neu_Skr_Sv_Sach 9000 as counter account and key
        ' 7.
        File.WriteAllLines(Path.Combine(Ordner, "v00_buchungsjournal.csv"), {"Kopf",
            Zeile(45, F(4, "3"), F(5, "12000000"), F(6, "R1"), F(7, "15.01.2024"), F(8, "3"), F(9, "90000000"), F(10, "EUR"), F(11, "1.0"),
                  F(12, "100.00"), F(13, "100.00"), F(15, "0"), F(17, "0"), F(20, "1"), F(22, "0"), F(23, "EB-Wert"), F(31, "0"))})
        Using m As New Meldungen
            Dim import As New SageNewClassicImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Mandant_Nummer_Neu = 1000,
                .Wj_Beginn = "01.01.2024", .Wj_Ende = "31.12.2024", .Alt_Skr_Laenge_Sachkonten = 4, .Alt_Skr_Laenge_Personenkonten = 5,
                .Multiplikator_Sachkonten = 1, .Multiplikator_Personenkonten = 1, .Alt_Skr_Sv_Sach = 9000, .Neu_Skr_Sv_Sach = 9000,
                .Neu_Skr_VerrechnungsKonto = 1360, .Chk_Buchungen = True}})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Dim buchung = import.ListeBuchung.Single()
            Assert.Equal({"1200", "9000", "9000", "7"}, {buchung.KONTO, buchung.BU_FREIESFELD1, buchung.GEGENKONTO, buchung.BUCHUNGSSL})
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' The posting text of a journal posting, with the third text column appended, stands in one pair
    ''' of quotes in the written Addisonimport.csv.
    ''' </summary>
    <Fact>
    Public Sub SageNewClassic_BuchungstextEinmalInAnfuehrungszeichen()
        Directory.CreateDirectory(Ordner)
        ' Field 23 holds the posting text and field 41 the third text column; "Miete Januar" and
        ' "/Raum 2" are joined with nothing between them.
        File.WriteAllLines(Path.Combine(Ordner, "v00_buchungsjournal.csv"), {"Kopf",
            Zeile(45, F(4, "1"), F(5, "12345"), F(6, "R1"), F(7, "15.01.2024"), F(8, "3"), F(9, "DIV"), F(10, "EUR"), F(11, "1.0"),
                  F(12, "100.00"), F(13, "100.00"), F(15, "0"), F(17, "0"), F(20, "1"), F(22, "0"), F(23, "Miete Januar"), F(31, "0"), F(41, "/Raum 2"))})
        ' The export folder lies inside Ordner, so the final Directory.Delete removes the output
        ' as well.
        Dim export As String = Path.Combine(Ordner, "out")
        Using m As New Meldungen
            Dim import As New SageNewClassicImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Path_Export_Konvertierung = export,
                .ZalvoVo = "Addison", .ProviderName = "SageNewClassic", .Mandant_Nummer_Neu = 1000, .Wj_Beginn = "01.01.2024", .Wj_Ende = "31.12.2024",
                .Alt_Skr_Laenge_Personenkonten = 5, .Multiplikator_Sachkonten = 1, .Multiplikator_Personenkonten = 1,
                .Neu_Skr_VerrechnungsKonto = 1360, .Chk_Buchungen = True}})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            import.DateienErstellen()
            Assert.Empty(m.Texte)
        End Using
        ' The file is read with code page 1252 after the Meldungen block ends. In the posting line
        ' of client 1000 the text stands in field 14, and it must carry exactly one pair of quotes
        ' there.
        Dim zeilen = File.ReadAllLines(Path.Combine(export, "1000", "Fibu", "01012024", "Addisonimport.csv"), System.Text.Encoding.GetEncoding(1252))
        Assert.Equal("""Miete Januar/Raum 2""", zeilen.Single(Function(z) z.StartsWith("B;1000;")).Split(";"c)(14))
        Directory.Delete(Ordner, True)
    End Sub
End Class
