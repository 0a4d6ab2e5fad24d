Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.Sage100

''' <summary>
''' Sage100Import (Datenkonverter.Sage100), joined as provider "Sage100" of ThirdPartyProviders: the
''' khk*.csv tables go to Addisonimport.csv, Saldenliste.csv and OpListe.csv. Persons take name,
''' address and bank from khkadressen/khkbankverbindungend by their address id; amounts in the
''' tables are en-US.
''' </summary>
Public Class Sage100ImportTests
    <Fact>
    Public Sub Sage100_NachAddison_PersonenBuchungenSaldenOp()
        Using u As New VbImportUmwandlung("Sage100"), m As New Meldungen
            Dim faktoren As New Faktoren()
            Dim tpi = u.Umwandeln("Sage100", faktoren)
            Assert.Empty(m.Texte)

            Dim import = u.Addisonimport(faktoren.Mandant_Nummer_Neu)
            Dim konten = import.Where(Function(z) z(0) = "K").ToDictionary(Function(z) z(3))
            Assert.Equal("""Erlöse 19%""", konten("8400")(5))
            ' KURZBEZ from khkkontokorrent, the rest from the address with id 1 and its bank.
            Assert.Equal({"""Kunde""", """Kunde Muster GmbH""", """Hauptstr. 1""", "12345", """Berlin""", "DE123456789", "10010010", "123456", "DE02100100100000123456", "PBNKDEFF"},
                         {4, 5, 8, 9, 10, 18, 26, 27, 28, 29}.Select(Function(i) konten("10000")(i)))
            Assert.Equal("""Lieferant Beispiel KG""", konten("70000")(5))
            Assert.Single(tpi.ListeStammKreditoren)

            ' Debit and credit go against the clearing account (key 4), a carry-forward amount
            ' against the general ledger carry-forward account (key 7); the date is the first day
            ' of the period.
            Dim buchungen = import.Where(Function(z) z(0) = "B" AndAlso z(1) = "99999").ToDictionary(Function(z) z(4))
            Assert.Equal({"01.03.2024", "RE1", "15.03.2024", "119", "1360", "4"}, {2, 6, 8, 9, 12, 15}.Select(Function(i) buchungen("10000")(i)))
            Assert.Equal({"-119", "1360"}, {9, 12}.Select(Function(i) buchungen("8400")(i)))
            Assert.Equal({"1000", "9000", "7"}, {9, 12, 15}.Select(Function(i) buchungen("1200")(i)))

            Dim fibu As String = Path.Combine(u.Export, "99999", "Fibu", "01012024")
            Dim salden = File.ReadAllLines(Path.Combine(fibu, "Saldenliste.csv"), System.Text.Encoding.GetEncoding(1252))
            Assert.Equal({"1200;"""";1000;1000", "8400;"""";0;-119", "10000;"""";0;119"}, salden.Skip(1))

            ' Open amount = invoice minus payment; creditor items change sign.
            Dim op = File.ReadAllLines(Path.Combine(fibu, "OpListe.csv"), System.Text.Encoding.GetEncoding(1252)).Skip(1).Select(Function(z) z.Split(";"c)).ToDictionary(Function(z) z(3))
            Assert.Equal({"15.03.2024", "RE1", "100", "1410"}, {5, 6, 8, 18}.Select(Function(i) op("10000")(i)))
            Assert.Equal({"-50", "1610"}, {8, 18}.Select(Function(i) op("70000")(i)))
        End Using
    End Sub

    ''' <summary>
    ''' A debtor account that already has the old person account length (D10000, kind 1) is widened
    ''' by the person account multiplier like a shorter one, general ledger accounts by theirs.
    ''' </summary>
    <Fact>
    Public Sub Sage100_Buchungen_VolleLaengePersonenkonto()
        Using u As New VbImportUmwandlung("Sage100"), m As New Meldungen
            Dim faktoren As New Faktoren With {.Path_Import = u.Import, .Wj_Beginn = "01.01.2024", .Wj_Ende = "31.12.2024",
                .Alt_Skr_Laenge_Personenkonten = 5, .Alt_Skr_Laenge_Sachkonten = 4,
                .Multiplikator_Personenkonten = 10, .Multiplikator_Sachkonten = 1, .Chk_Buchungen = True}
            Dim import As New Sage100Import()
            import.FaktorenImportieren(New List(Of Faktoren) From {faktoren})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal({"100000", "8400", "1200"}, import.ListeBuchung.Select(Function(b) b.KONTO))
        End Using
    End Sub

    ''' <summary>
    ''' A person account with a leading zero (D01234, K01234; five-digit old person accounts) gets the
    ''' same new number in master data, bookings and open items: the zero goes first, then the 1 or 7
    ''' is put before the shorter number.
    ''' </summary>
    <Fact>
    Public Sub Sage100_PersonenkontoMitFuehrenderNull_StammBuchungOpGleich()
        Using u As New VbImportUmwandlung("Sage100"), m As New Meldungen
            For Each datei In {"khkkontokorrent.csv", "khkbuchungsjournal.csv", "khkophauptsatz.csv"}
                Dim pfad = Path.Combine(u.Import, datei)
                File.WriteAllText(pfad, File.ReadAllText(pfad).Replace("D10000", "D01234").Replace("K70000", "K01234"))
            Next
            Dim faktoren As New Faktoren With {.Path_Import = u.Import, .Wj_Beginn = "01.01.2024", .Wj_Ende = "31.12.2024",
                .Alt_Skr_Laenge_Personenkonten = 5, .Alt_Skr_Laenge_Sachkonten = 4,
                .Multiplikator_Personenkonten = 1, .Multiplikator_Sachkonten = 1,
                .Chk_Debitoren = True, .Chk_Kreditoren = True, .Chk_Buchungen = True, .Chk_OpListen = True}
            Dim import As New Sage100Import()
            import.FaktorenImportieren(New List(Of Faktoren) From {faktoren})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal({"11234"}, import.ListeStammDebitoren.Select(Function(p) p.KONTO))
            Assert.Equal({"71234"}, import.ListeStammKreditoren.Select(Function(p) p.KONTO))
            Assert.Equal({"11234", "8400", "1200"}, import.ListeBuchung.Select(Function(b) b.KONTO))
            Assert.Equal({"11234", "71234"}, import.ListeOffenePosten.Select(Function(o) o.KONTO))
        End Using
    End Sub

    ''' <summary>
    ''' An address with two bank connections (indicator 1 and 2, two rows) gives its account both banks.
    ''' </summary>
    <Fact>
    Public Sub Sage100_ZweiBankverbindungen_BeideBanken()
        Using u As New VbImportUmwandlung("Sage100"), m As New Meldungen
            File.AppendAllText(Path.Combine(u.Import, "khkbankverbindungend.csv"), ";;1;;;2;;;654321;20020020;DE12200200200000654321;Sparkasse;;SPKADEFF" & vbCrLf)
            Dim import = Einlesen(u, New Faktoren With {.Chk_Debitoren = True})
            Assert.Empty(m.Texte)
            Dim p = import.ListeStammDebitoren.Single()
            Assert.Equal({"Postbank", "123456", "10010010", "DE02100100100000123456", "PBNKDEFF", "Sparkasse", "654321", "20020020", "DE12200200200000654321", "SPKADEFF"},
                         {p.BANKNAME1, p.BANKKONTO1, p.BLZ1, p.IBAN1, p.SWIFT1, p.BANKNAME2, p.BANKKONTO2, p.BLZ2, p.IBAN2, p.SWIFT2})
        End Using
    End Sub

    ''' <summary>
    ''' Two balance rows of the debtor D01234 (leading zero, five-digit old person accounts) in period 3
    ''' are merged: account 11234 gets Soll 100 + 50.
    ''' </summary>
    <Fact>
    Public Sub Sage100_Salden_FuehrendeNull_ZeilenZusammengefasst()
        Using u As New VbImportUmwandlung("Sage100"), m As New Meldungen
            File.WriteAllText(Path.Combine(u.Import, "khkkontenumsatz.csv"), "Konto;Periode;;;;;;;;;;;;" & vbCrLf &
                "D01234;2024,03,3;0;;;1;;;;100.00;;0.00;;0.00" & vbCrLf & "D01234;2024,03,3;1;;;1;;;;50.00;;0.00;;0.00" & vbCrLf)
            Dim import = Einlesen(u, New Faktoren With {.Chk_Saldenlisten = True})
            Assert.Empty(m.Texte)
            Dim s = import.ListeSaldenDebitoren.Single()
            Assert.Equal({"11234", "150"}, {s.KONTO, CStr(s.Soll03)})
        End Using
    End Sub

    ''' <summary>
    ''' Two balance rows of account 1200 in period 3 with carry-forward 1000 and 500 give an opening
    ''' balance of 1500.
    ''' </summary>
    <Fact>
    Public Sub Sage100_Salden_ZweiZeilenMitVortrag_EbSaldoEinmal()
        Using u As New VbImportUmwandlung("Sage100"), m As New Meldungen
            File.WriteAllText(Path.Combine(u.Import, "khkkontenumsatz.csv"), "Konto;Periode;;;;;;;;;;;;" & vbCrLf &
                "1200;2024,03,3;0;;;3;;;;0.00;;0.00;;1000.00" & vbCrLf & "1200;2024,03,3;1;;;3;;;;0.00;;0.00;;500.00" & vbCrLf)
            Dim import = Einlesen(u, New Faktoren With {.Chk_Saldenlisten = True})
            Assert.Empty(m.Texte)
            Assert.Equal(1500.0, import.ListeSaldenSachkonten.Single().EbSaldo)
        End Using
    End Sub

    Private Shared Function Einlesen(u As VbImportUmwandlung, faktoren As Faktoren) As Sage100Import
        faktoren.Path_Import = u.Import
        faktoren.Wj_Beginn = "01.01.2024"
        faktoren.Wj_Ende = "31.12.2024"
        faktoren.Alt_Skr_Laenge_Personenkonten = 5
        faktoren.Alt_Skr_Laenge_Sachkonten = 4
        faktoren.Multiplikator_Personenkonten = 1
        faktoren.Multiplikator_Sachkonten = 1
        Dim import As New Sage100Import()
        import.FaktorenImportieren(New List(Of Faktoren) From {faktoren})
        import.OrdnerAuslesen(VbImportUmwandlung.Status())
        Return import
    End Function
End Class
