' Builds account-sheet export lines, one delimited line per booking. KontenblaetterKreditoren
' walks the supplier accounts of the selected fiscal year. For each account it loads the bookings
' into one reused RwKontenblatt, steps through them by index and passes each to
' KontenblattNormalKreditoren. The row helpers share one path: KontenblattBuchung copies the
' sheet's current booking into a Kontenblaetter record, and KontenblattZeile joins it with Dlm
' into 37 fields headed by MandantenNummer. The caller then appends the line to
' ListeKontenblattSachkonten or ListeKontenblattDebitoren. Kost1Verteilung adds one such line per
' cost split.
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports afibu
Imports addisonbasics

Partial Public Class AdexportAuslesen

#Region "Kontenblätter Kreditoren"
    ''' <summary>
    ''' Same as KontenblaetterDebitoren for the supplier accounts; every booking gives one call to
    ''' KontenblattNormalKreditoren.
    ''' </summary>
    Public Sub KontenblaetterKreditoren(statusBar As StatusBarValues)
        ' One sheet object serves all accounts, and LoadBuchungen refills it for each account.
        ' Nothing here resets the ExpandVerdichtung value set below, so it stays for later
        ' accounts.
        Dim kblatt As RwKontenblatt = New RwKontenblatt
        Dim stapel As RwKreditorkonten
        Dim fibukonto As RwFibuKonto
        statusBar.SetTsLabel1("Kontenblätter Kreditoren")
        System.Windows.Forms.Application.DoEvents()
        ListeKontenblattKreditoren.Clear()
        If CBool(MandantenNummer > 0) Then
            Dim mgr As AddBOManager
            Dim mdt As AddMandant
            Dim proj As AddProject
            Dim objAFP As AddFibuProjectImp
            Dim objAFWJ As RwFibuWJ
            Dim wertedlm() As String
            Dim ende As Long = 0
            mgr = New AddBOManager
            mdt = mgr.Item(CInt(MandantenNummer))
            If IsNothing(mdt) = False Then
                proj = mdt.GetFibuProject
                If IsNothing(proj) = False Then
                    objAFP = New AddFibuProjectImp
                    objAFP.AttachMandantenNr(CInt(MandantenNummer))
                    wertedlm = Split(WirtschaftsJahr, "-")
                    ' This runs before On Error is set, so a failing date conversion or lookup
                    ' here propagates to the caller instead of showing the message.
                    objAFWJ = objAFP.SearchFibuWJ(Month(wertedlm(0)), Year(wertedlm(0)))
                    stapel = objAFWJ.m_Kreditorkonten
                    fibukonto = stapel.GetFirst
                    On Error GoTo Fehler
                    ' The header is written only when the first account exists and has a non-empty
                    ' number, so an empty fiscal year leaves the list empty.
                    If CBool(IsNothing(fibukonto) = False AndAlso CBool(Len(fibukonto.m_KontoNr))) Then
                        ListeKontenblattKreditoren.Add("Mandant" + Dlm + "Konto" + Dlm + "BK" + Dlm + "B-SL" + Dlm + "Belegdatum" + Dlm + "BelegNr.1" + Dlm + "SSL" + Dlm + "Ggkto" + Dlm + "Betrag" + Dlm + "Buchungstext" + Dlm + "Kost1" + Dlm + "Kost2" + Dlm + "Menge" + Dlm + "BelegNr.2" + Dlm + "BuchungsMonat" + Dlm + "Angelegt am" + Dlm + "Angelegt von" + Dlm + "Geändert am" + Dlm + "Geändert von" + Dlm + "13bFallArt" + Dlm + "BuchJahr" + Dlm + "BuchMonat" + Dlm + "Journalseite" + Dlm + "KostLeistDat" + Dlm + "Waehrung" + Dlm + "W-Kuerzel" + Dlm + "Kurs" + Dlm + "TransaktBetrag" + Dlm + "VerstZeitRaum" + Dlm + "Leistungsdatum" + Dlm + "Beleglink" + Dlm + "FF1" + Dlm + "FF2" + Dlm + "FF3" + Dlm + "FF4" + Dlm + "FF5" + Dlm + "BuchID")
                    End If
                    While IsNothing(fibukonto) <> True
                        ' Bookings are loaded from objAFWJ.m_Beginn, and this happens before the
                        ' skip check.
                        kblatt.LoadBuchungen(CInt(MandantenNummer), fibukonto.m_KontoNr, objAFWJ.m_Beginn, 1, PeriodeWJ)
                        If SkipKontenblaetter Then
                            With ParameterUsed.DtlSkipKreditoren
                                For index As Integer = 0 To .Rows.Count - 1
                                    ' A match jumps to Abfrage, which still advances the cursor.
                                    ' Without that GetNext the loop would stay on the same account
                                    ' forever.
                                    If fibukonto.m_KontoNr = .Rows(index).Item(0) Then
                                        GoTo Abfrage
                                    End If
                                Next
                            End With
                        End If
                        ' ende indexes the bookings of the current account and restarts at 0 for
                        ' each account.
                        ende = 0
                        If ExpandVerdichtung = False Then
                            ' Set only when the export option is off, and never reset for later
                            ' accounts.
                            kblatt.ExpandVerdichtung = 1
                        End If
                        ' The indexer is called with ende before each pass, and the loop stops at
                        ' the first index where it returns non-zero. The body then reads the
                        ' sheet's fields without an index.
                        While kblatt(ende) = 0
                            KontenblattNormalKreditoren(kblatt, kblatt.m_Kost1)
                            ende = ende + 1
                            ' The status is updated per booking, and DoEvents lets the label
                            ' repaint.
                            statusBar.SetTsLabel2("Konto: " + fibukonto.m_KontoNr)
                            System.Windows.Forms.Application.DoEvents()
                        End While
Abfrage:                fibukonto = stapel.GetNext
                    End While
                End If
            End If
        End If
        ' Keeps the normal path from falling into the error handler.
        Exit Sub
Fehler:
        ' Any error after On Error ends the whole export here. There is no Resume, so later
        ' accounts are not read, and rows already added stay in the list.
        MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & If(fibukonto Is Nothing, "", CStr(fibukonto.m_KontoNr)), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
#End Region

#Region "Kontenblatt Zeilen"
    ''' <summary>
    ''' One line of the general-ledger account sheet for the current booking of kontenblatt,
    ''' with the given amount.
    ''' </summary>
    Private Sub KontenblattNormal(kontenblatt As RwKontenblatt, ByVal Betrag As Double)
        ListeKontenblattSachkonten.Add(KontenblattZeile(KontenblattBuchung(New Kontenblaetter(), kontenblatt, Betrag)))
    End Sub

    ''' <summary>
    ''' Same as KontenblattNormal, but appends to the debtor sheet list.
    ''' </summary>
    Private Sub KontenblattNormalDebitoren(kontenblatt As RwKontenblatt, ByVal Betrag As Double)
        ListeKontenblattDebitoren.Add(KontenblattZeile(KontenblattBuchung(New Kontenblaetter(), kontenblatt, Betrag)))
    End Sub

    ''' <summary>
    ''' One line of the general-ledger account sheet per cost-centre split: amount and Kost1 come
    ''' from the split, everything else from the booking. The detail object is filled and returned.
    ''' </summary>
    Private Function Kost1Verteilung(kontenblatt As RwKontenblatt, kostverteilung As RwKostVerteilung, detail As Kontenblaetter) As Kontenblaetter
        If IsNothing(detail) Then detail = New Kontenblaetter()
        ' All fields are filled from the booking with the split amount first, and then KOST1 is
        ' overwritten, so the order of these two lines matters.
        KontenblattBuchung(detail, kontenblatt, kostverteilung.betrag)
        detail.KOST1 = kostverteilung.KostNummer
        ListeKontenblattSachkonten.Add(KontenblattZeile(detail))
        Return detail
    End Function

    ''' <summary>Fills buchung from the current booking of kontenblatt, as KontenblattNormalKreditoren does.</summary>
    Private Function KontenblattBuchung(buchung As Kontenblaetter, kontenblatt As RwKontenblatt, ByVal Betrag As Double) As Kontenblaetter
        buchung.KONTO = CLng(kontenblatt.m_Konto)
        buchung.BUCHUNGSKREIS = kontenblatt.m_Buchungskreis
        buchung.BUCHUNGSSL = kontenblatt.m_Buchungsschluessel
        ' In a custom format the dots are literal, so the text is always day.month.year. That is
        ' why the OLE base date replacements below match under any culture.
        buchung.BELEGDATUM = kontenblatt.m_BelegDatum.ToString("dd.MM.yyyy")
        buchung.BELEGNR = """" & LTrim(kontenblatt.m_BelegNr) & """"
        buchung.BUCHSTEUERSL = kontenblatt.m_Steuerschluessel
        buchung.GEGENKONTO = kontenblatt.m_Gegenkonto
        buchung.BETRAG = Betrag
        If SemikolonBuchungstext = True Then
            buchung.BUCHUNGSTEXT = Replace("""" & kontenblatt.m_Buchungstext & """", ";", ReplaceCharBuText)
        Else
            buchung.BUCHUNGSTEXT = """" & kontenblatt.m_Buchungstext & """"
        End If
        buchung.KOST1 = kontenblatt.m_Kost1
        buchung.KOST2 = kontenblatt.m_Kost2
        buchung.KOSTMENGE = kontenblatt.m_Menge
        buchung.BELEGNR2 = """" & LTrim(kontenblatt.m_BelegNr2) & """"
        buchung.BUCHUNGSDATUM = kontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy")
        ' Skipping the first three characters of a dd.MM.yyyy string leaves the seven characters
        ' MM.yyyy. This value fills the column headed BuchungsMonat.
        buchung.Periode = buchung.BUCHUNGSDATUM.Substring(3, 7)
        ' A zero date converts to the OLE base date, which is blanked so that unset dates export
        ' empty.
        buchung.ErfassungsDatum = Replace(kontenblatt.m_Erfassungsdatum.ToString("dd.MM.yyyy"), "30.12.1899", "")
        buchung.ErfasstVon = kontenblatt.m_ErfasstVon
        buchung.AenderungsDatum = Replace(kontenblatt.m_GeaendertAm.ToString("dd.MM.yyyy"), "30.12.1899", "")
        buchung.GeaendertVon = kontenblatt.m_GeaendertVon
        buchung.FALLART_13b = kontenblatt.m_13bFallart
        buchung.BuchungsJahr = kontenblatt.m_Buchungsjahr
        buchung.BuchungsMonat = kontenblatt.m_Buchungsmonat
        buchung.JournalSeite = kontenblatt.m_JournalSeite
        buchung.KOSTLEISTUNGSDATUM = Replace(kontenblatt.m_KostLeistungsDatum.ToString("dd.MM.yyyy"), "30.12.1899", "")
        buchung.WAEHRUNGSID = kontenblatt.m_WaehrungID
        buchung.WaehrungKuerzel = kontenblatt.m_WaehrungKuerzel
        buchung.WKURS = kontenblatt.m_Kurs
        ' Formatted with the current culture's group and decimal separators, while BETRAG is
        ' written as the raw Double.
        buchung.TransaktionsBetrag = Format((kontenblatt.m_TransaktionsBetrag), "#,##0.00")
        buchung.VORANMELDUNGSZEITRAUM = Replace(kontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy"), "30.12.1899", "")
        buchung.LEISTUNGSDATUM = Replace(kontenblatt.m_LeistungsDatum.ToString("dd.MM.yyyy"), "30.12.1899", "")
        buchung.BELEGLINK = kontenblatt.m_BelegLink
        buchung.BU_FREIESFELD1 = """" & kontenblatt.GetBuchung(1) & """"
        buchung.BU_FREIESFELD2 = """" & kontenblatt.GetBuchung(2) & """"
        buchung.BU_FREIESFELD3 = """" & kontenblatt.GetBuchung(3) & """"
        buchung.BU_FREIESFELD4 = """" & kontenblatt.GetBuchung(4) & """"
        buchung.BU_FREIESFELD5 = """" & kontenblatt.GetBuchung(5) & """"
        buchung.BuchungsId = kontenblatt.GetBuchung.m_BuchungsId
        Return buchung
    End Function

    ''' <summary>The 37 fields of an account sheet line, in the order of the header.</summary>
    Private Function KontenblattZeile(buchung As Kontenblaetter) As String
        ' The field order here must stay in step with the header in KontenblaetterKreditoren.
        Return MandantenNummer & Dlm & buchung.KONTO & Dlm & buchung.BUCHUNGSKREIS & Dlm & buchung.BUCHUNGSSL & Dlm & buchung.BELEGDATUM & Dlm & buchung.BELEGNR & Dlm & buchung.BUCHSTEUERSL & Dlm & buchung.GEGENKONTO & Dlm & buchung.BETRAG & Dlm & buchung.BUCHUNGSTEXT & Dlm & buchung.KOST1 & Dlm & buchung.KOST2 & Dlm & buchung.KOSTMENGE & Dlm & buchung.BELEGNR2 & Dlm & buchung.Periode & Dlm & buchung.ErfassungsDatum & Dlm & buchung.ErfasstVon & Dlm & buchung.AenderungsDatum & Dlm & buchung.GeaendertVon & Dlm & buchung.FALLART_13b & Dlm & buchung.BuchungsJahr & Dlm & buchung.BuchungsMonat & Dlm & buchung.JournalSeite & Dlm & buchung.KOSTLEISTUNGSDATUM & Dlm & buchung.WAEHRUNGSID & Dlm & buchung.WaehrungKuerzel & Dlm & buchung.WKURS & Dlm & buchung.TransaktionsBetrag & Dlm & buchung.VORANMELDUNGSZEITRAUM & Dlm & buchung.LEISTUNGSDATUM & Dlm & buchung.BELEGLINK & Dlm & buchung.BU_FREIESFELD1 & Dlm & buchung.BU_FREIESFELD2 & Dlm & buchung.BU_FREIESFELD3 & Dlm & buchung.BU_FREIESFELD4 & Dlm & buchung.BU_FREIESFELD5 & Dlm & buchung.BuchungsId
    End Function
#End Region

End Class
