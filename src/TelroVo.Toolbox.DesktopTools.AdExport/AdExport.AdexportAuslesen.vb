' Builds delimited text lines for three exports from a bookkeeping client: a balance list of
' creditor accounts, ledger sheets for general ledger accounts and ledger sheets for debtor
' accounts. Each public method clears its own list and opens the client by MandantenNummer. It
' takes the fiscal year from the first part of WirtschaftsJahr and walks the account collection
' with GetFirst and GetNext. It adds a header line, then lines joined with Dlm for each account or
' booking. Accounts found in the first column of a skip table are passed over when the matching
' skip flag is set, and errors stop the current list with a message.
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports afibu
Imports addisonbasics
Partial Public Class AdexportAuslesen
#Region "SaldenlisteKreditoren"
    ''' <summary>
    ''' Fills ListeSaldenKreditoren with a header and one row per creditor account whose opening
    ''' balance, debit, credit or balance at Periode is non-zero. Setting the status label and
    ''' calling DoEvents lets the label repaint before the long loop starts.
    ''' </summary>
    Public Sub SaldenlistenKreditoren(statusBar As StatusBarValues)
        Dim wertedlm As String()
        Dim mandantendaten As Personenkonten = New Personenkonten
        statusBar.SetTsLabel1("Saldenliste Kreditoren")
        System.Windows.Forms.Application.DoEvents()
        ' Cleared before any check, so every early exit leaves an empty list rather than rows from
        ' an earlier run.
        ListeSaldenKreditoren.Clear()
        ' Needs a positive client number and a Periode that compares greater than the empty
        ' string; otherwise the list stays empty. Because And is used, both sides are evaluated.
        If CBool(MandantenNummer > 0 And Periode > "") Then
            Dim mgr As AddBOManager
            Dim mdt As AddMandant
            Dim stapel As RwKreditorkonten
            Dim fibukonto As RwFibuKonto

            mgr = New AddBOManager
            mdt = mgr.Item(CInt(MandantenNummer))
            ' A missing client or a client without a fibu project ends the method silently with an
            ' empty list, not even a header.
            If IsNothing(mdt) = False Then
                If IsNothing(mdt.GetFibuProject) = False Then
                    ' Any exception ends the whole list with a message naming the account last
                    ' assigned to KONTO. The lines already added remain.
                    Try
                        ' The column order here must match the row built below: the fixed columns,
                        ' then Soll and Haben interleaved for periods 01 to 14, then the five free
                        ' fields.
                        ListeSaldenKreditoren.Add("Mandant" + Dlm + "Konto" + Dlm + "Kurzbezeichnung" + Dlm + "AB" + Dlm + "Soll" + Dlm + "Haben" + Dlm + "Saldo" + Dlm + "Soll01" + Dlm + "Haben01" + Dlm + "Soll02" + Dlm + "Haben02" + Dlm + "Soll03" + Dlm + "Haben03" + Dlm + "Soll04" + Dlm + "Haben04" + Dlm + "Soll05" + Dlm + "Haben05" + Dlm + "Soll06" + Dlm + "Haben06" + Dlm + "Soll07" + Dlm + "Haben07" + Dlm + "Soll08" + Dlm + "Haben08" + Dlm + "Soll09" + Dlm + "Haben09" + Dlm + "Soll10" + Dlm + "Haben10" + Dlm + "Soll11" + Dlm + "Haben11" + Dlm + "Soll12" + Dlm + "Haben12" + Dlm + "Soll13" + Dlm + "Haben13" + Dlm + "Soll14" + Dlm + "Haben14" + Dlm + "FF1" + Dlm + "FF2" + Dlm + "FF3" + Dlm + "FF4" + Dlm + "FF5")

                        Dim objAFP As New AddFibuProjectImp
                        objAFP.AttachMandantenNr(CInt(MandantenNummer))
                        ' Only the text before the first "-" is used, or the whole value if there
                        ' is none. Month and Year convert it to a date, and its month and year
                        ' select the fiscal year searched on the next line.
                        wertedlm = Split(WirtschaftsJahr, "-")
                        stapel = objAFP.SearchFibuWJ(Month(wertedlm(0)), Year(wertedlm(0))).m_Kreditorkonten
                        fibukonto = stapel.GetFirst
                        ' GetFirst and GetNext walk the creditor accounts until Nothing is
                        ' returned.
                        While IsNothing(fibukonto) <> True
                            ' When the flag is set, the account number is compared late bound with
                            ' the first cell of each skip row. A match jumps to Abfrage, which
                            ' only fetches the next account, so no row is written for it.
                            If SkipSaldenlisten Then
                                With ParameterUsed.DtlSkipKreditoren
                                    For index As Integer = 0 To .Rows.Count - 1
                                        If fibukonto.m_KontoNr = .Rows(index).Item(0) Then
                                            GoTo Abfrage
                                        End If
                                    Next
                                End With
                            End If
                            ' mandantendaten is a single object made before the loop and
                            ' overwritten for each account. Every field used in the row is
                            ' assigned below, so no value from the previous account reaches the
                            ' output.
                            mandantendaten.KONTO = fibukonto.m_KontoNr
                            ' The short name is always wrapped in double quotes. With
                            ' SemikolonKurzbez set, each ";" inside it is replaced by
                            ' ReplaceCharKurzBez; the quotes themselves are untouched.
                            If SemikolonKurzbez Then
                                mandantendaten.KURZBEZ = Replace("""" + fibukonto.m_Kurzbezeichnung + """", ";", ReplaceCharKurzBez)
                            ElseIf SemikolonKurzbez = False Then
                                mandantendaten.KURZBEZ = """" + fibukonto.m_Kurzbezeichnung + """"
                            End If
                            ' These four values use Periode as the index, while the monthly
                            ' columns below use fixed indexes 1 to 14. SALDO comes from the
                            ' account's default indexed property.
                            mandantendaten.AB = fibukonto.m_AB(Periode)
                            mandantendaten.SOLL = fibukonto.m_SaldoSoll(Periode)
                            mandantendaten.HABEN = fibukonto.m_SaldoHaben(Periode)
                            mandantendaten.SALDO = fibukonto(Periode)
                            ' Each monthly debit is the value at period n minus the already
                            ' rounded monthly values before it, so m_SaldoSoll(n) is used as a
                            ' running total. Example: totals 100, 250, 250 give SOLL01 = 100,
                            ' SOLL02 = 250 - 100 = 150 and SOLL03 = 250 - 150 - 100 = 0. Because
                            ' rounded values are subtracted, SOLL01 to SOLLn add up to the total
                            ' at n within the rounding of that total.
                            mandantendaten.SOLL01 = Math.Round(fibukonto.m_SaldoSoll(1), 2)
                            mandantendaten.SOLL02 = Math.Round(fibukonto.m_SaldoSoll(2) - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL03 = Math.Round(fibukonto.m_SaldoSoll(3) - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL04 = Math.Round(fibukonto.m_SaldoSoll(4) - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL05 = Math.Round(fibukonto.m_SaldoSoll(5) - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL06 = Math.Round(fibukonto.m_SaldoSoll(6) - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL07 = Math.Round(fibukonto.m_SaldoSoll(7) - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL08 = Math.Round(fibukonto.m_SaldoSoll(8) - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL09 = Math.Round(fibukonto.m_SaldoSoll(9) - mandantendaten.SOLL08 - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL10 = Math.Round(fibukonto.m_SaldoSoll(10) - mandantendaten.SOLL09 - mandantendaten.SOLL08 - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL11 = Math.Round(fibukonto.m_SaldoSoll(11) - mandantendaten.SOLL10 - mandantendaten.SOLL09 - mandantendaten.SOLL08 - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL12 = Math.Round(fibukonto.m_SaldoSoll(12) - mandantendaten.SOLL11 - mandantendaten.SOLL10 - mandantendaten.SOLL09 - mandantendaten.SOLL08 - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL13 = Math.Round(fibukonto.m_SaldoSoll(13) - mandantendaten.SOLL12 - mandantendaten.SOLL11 - mandantendaten.SOLL10 - mandantendaten.SOLL09 - mandantendaten.SOLL08 - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)
                            mandantendaten.SOLL14 = Math.Round(fibukonto.m_SaldoSoll(14) - mandantendaten.SOLL13 - mandantendaten.SOLL12 - mandantendaten.SOLL11 - mandantendaten.SOLL10 - mandantendaten.SOLL09 - mandantendaten.SOLL08 - mandantendaten.SOLL07 - mandantendaten.SOLL06 - mandantendaten.SOLL05 - mandantendaten.SOLL04 - mandantendaten.SOLL03 - mandantendaten.SOLL02 - mandantendaten.SOLL01, 2)


                            ' The credit side is derived the same way from m_SaldoHaben, giving
                            ' HABEN01 to HABEN14.
                            mandantendaten.HABEN01 = Math.Round(fibukonto.m_SaldoHaben(1), 2)
                            mandantendaten.HABEN02 = Math.Round(fibukonto.m_SaldoHaben(2) - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN03 = Math.Round(fibukonto.m_SaldoHaben(3) - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN04 = Math.Round(fibukonto.m_SaldoHaben(4) - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN05 = Math.Round(fibukonto.m_SaldoHaben(5) - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN06 = Math.Round(fibukonto.m_SaldoHaben(6) - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN07 = Math.Round(fibukonto.m_SaldoHaben(7) - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN08 = Math.Round(fibukonto.m_SaldoHaben(8) - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN09 = Math.Round(fibukonto.m_SaldoHaben(9) - mandantendaten.HABEN08 - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN10 = Math.Round(fibukonto.m_SaldoHaben(10) - mandantendaten.HABEN09 - mandantendaten.HABEN08 - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN11 = Math.Round(fibukonto.m_SaldoHaben(11) - mandantendaten.HABEN10 - mandantendaten.HABEN09 - mandantendaten.HABEN08 - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN12 = Math.Round(fibukonto.m_SaldoHaben(12) - mandantendaten.HABEN11 - mandantendaten.HABEN10 - mandantendaten.HABEN09 - mandantendaten.HABEN08 - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN13 = Math.Round(fibukonto.m_SaldoHaben(13) - mandantendaten.HABEN12 - mandantendaten.HABEN11 - mandantendaten.HABEN10 - mandantendaten.HABEN09 - mandantendaten.HABEN08 - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)
                            mandantendaten.HABEN14 = Math.Round(fibukonto.m_SaldoHaben(14) - mandantendaten.HABEN13 - mandantendaten.HABEN12 - mandantendaten.HABEN11 - mandantendaten.HABEN10 - mandantendaten.HABEN09 - mandantendaten.HABEN08 - mandantendaten.HABEN07 - mandantendaten.HABEN06 - mandantendaten.HABEN05 - mandantendaten.HABEN04 - mandantendaten.HABEN03 - mandantendaten.HABEN02 - mandantendaten.HABEN01, 2)

                            ' The free fields come from the account's personal data and are
                            ' written as they are, without quotes.
                            mandantendaten.FREIESFELD1 = fibukonto.m_pPersonenKontoData.m_FreiesFeld1
                            mandantendaten.FREIESFELD2 = fibukonto.m_pPersonenKontoData.m_FreiesFeld2
                            mandantendaten.FREIESFELD3 = fibukonto.m_pPersonenKontoData.m_FreiesFeld3
                            mandantendaten.FREIESFELD4 = fibukonto.m_pPersonenKontoData.m_FreiesFeld4
                            mandantendaten.FREIESFELD5 = fibukonto.m_pPersonenKontoData.m_FreiesFeld5
                            ' A row is skipped only when AB, SOLL, HABEN and SALDO are all zero;
                            ' the monthly values and free fields are not part of this test.
                            If CBool(mandantendaten.AB = 0 And mandantendaten.SOLL = 0 And mandantendaten.HABEN = 0 And mandantendaten.SALDO = 0) = False Then
                                ' Values are joined with the & operator, so numbers get its
                                ' default string conversion. The client number is repeated in each
                                ' row as the first column.
                                ListeSaldenKreditoren.Add(MandantenNummer & Dlm & mandantendaten.KONTO & Dlm & mandantendaten.KURZBEZ & Dlm & mandantendaten.AB & Dlm & mandantendaten.SOLL & Dlm & mandantendaten.HABEN & Dlm & mandantendaten.SALDO & Dlm & mandantendaten.SOLL01 & Dlm & mandantendaten.HABEN01 & Dlm & mandantendaten.SOLL02 & Dlm & mandantendaten.HABEN02 & Dlm & mandantendaten.SOLL03 & Dlm & mandantendaten.HABEN03 & Dlm & mandantendaten.SOLL04 & Dlm & mandantendaten.HABEN04 & Dlm & mandantendaten.SOLL05 & Dlm & mandantendaten.HABEN05 & Dlm & mandantendaten.SOLL06 & Dlm & mandantendaten.HABEN06 & Dlm & mandantendaten.SOLL07 & Dlm & mandantendaten.HABEN07 & Dlm & mandantendaten.SOLL08 & Dlm & mandantendaten.HABEN08 & Dlm & mandantendaten.SOLL09 & Dlm & mandantendaten.HABEN09 & Dlm & mandantendaten.SOLL10 & Dlm & mandantendaten.HABEN10 & Dlm & mandantendaten.SOLL11 & Dlm & mandantendaten.HABEN11 & Dlm & mandantendaten.SOLL12 & Dlm & mandantendaten.HABEN12 & Dlm & mandantendaten.SOLL13 & Dlm & mandantendaten.HABEN13 & Dlm & mandantendaten.SOLL14 & Dlm & mandantendaten.HABEN14 & Dlm & mandantendaten.FREIESFELD1 & Dlm & mandantendaten.FREIESFELD2 & Dlm & mandantendaten.FREIESFELD3 & Dlm & mandantendaten.FREIESFELD4 & Dlm & mandantendaten.FREIESFELD5)
                            End If
' Abfrage is also the target of the skip jump; when GetNext returns Nothing, the loop ends.
Abfrage:                    fibukonto = stapel.GetNext
                        End While
                    Catch ex As Exception
                        MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & CStr(mandantendaten.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            End If
        End If
    End Sub
#End Region

#Region "Kontenblätter Sachkonten"
    ''' <summary>
    ''' Fills ListeKontenblattSachkonten with a header and one line per booking of each general
    ''' ledger account. A booking without its own Kost1 value but with cost distributions in circle
    ''' 1 is written once per distribution through Kost1Verteilung.
    ''' </summary>
    Public Sub KontenblaetterSachkonten(statusBar As StatusBarValues)
        Dim kblatt As RwKontenblatt = New RwKontenblatt
        Dim stapel As RwSachkonten
        Dim fibukonto As RwFibuKonto
        Dim kostverteilung As RwKostVerteilung
        ' One object is passed into each Kost1Verteilung call and replaced by what that call
        ' returns, so it carries over from distribution to distribution and from account to
        ' account.
        Dim kontenblattDetail As Kontenblaetter = New Kontenblaetter
        statusBar.SetTsLabel1("Kontenblätter Sachkonten")
        System.Windows.Forms.Application.DoEvents()
        ListeKontenblattSachkonten.Clear()
        ' Only a positive client number is needed here; Periode is not checked.
        If CBool(MandantenNummer > 0) Then
            Dim mgr As AddBOManager
            Dim mdt As AddMandant
            Dim proj As AddProject
            Dim objAFP As AddFibuProjectImp
            Dim objAFWJ As RwFibuWJ
            Dim wertedlm() As String
            Dim ende As Long = 0
            Dim indextemp As Integer
            mgr = New AddBOManager
            mdt = mgr.Item(CInt(MandantenNummer))
            If IsNothing(mdt) = False Then
                proj = mdt.GetFibuProject
                If IsNothing(proj) = False Then
                    objAFP = New AddFibuProjectImp
                    objAFP.AttachMandantenNr(CInt(MandantenNummer))
                    wertedlm = Split(WirtschaftsJahr, "-")
                    ' The fiscal year object is kept because both the account collection and the
                    ' m_Beginn passed to LoadBuchungen come from it.
                    objAFWJ = objAFP.SearchFibuWJ(Month(wertedlm(0)), Year(wertedlm(0)))
                    stapel = objAFWJ.m_Sachkonten
                    fibukonto = stapel.GetFirst
                    ' From here to the end of the method, any runtime error ends the list with a
                    ' message naming the account. The lines already added remain.
                    On Error GoTo Fehler
                    ' The header is added only when the first account exists and has a non-empty
                    ' number; with no accounts the list stays empty without a header.
                    If CBool(IsNothing(fibukonto) = False AndAlso CBool(Len(fibukonto.m_KontoNr))) Then
                        ListeKontenblattSachkonten.Add("Mandant" + Dlm + "Konto" + Dlm + "BK" + Dlm + "B-SL" + Dlm + "Belegdatum" + Dlm + "BelegNr.1" + Dlm + "SSL" + Dlm + "Ggkto" + Dlm + "Betrag" + Dlm + "Buchungstext" + Dlm + "Kost1" + Dlm + "Kost2" + Dlm + "Menge" + Dlm + "BelegNr.2" + Dlm + "BuchungsMonat" + Dlm + "Angelegt am" + Dlm + "Angelegt von" + Dlm + "Geändert am" + Dlm + "Geändert von" + Dlm + "13bFallArt" + Dlm + "BuchJahr" + Dlm + "BuchMonat" + Dlm + "Journalseite" + Dlm + "KostLeistDat" + Dlm + "Waehrung" + Dlm + "W-Kuerzel" + Dlm + "Kurs" + Dlm + "TransaktBetrag" + Dlm + "VerstZeitRaum" + Dlm + "Leistungsdatum" + Dlm + "Beleglink" + Dlm + "FF1" + Dlm + "FF2" + Dlm + "FF3" + Dlm + "FF4" + Dlm + "FF5" + Dlm + "BuchID")
                    End If
                    While IsNothing(fibukonto) <> True
                        ' kblatt is one object reused for every account, and each call reloads it
                        ' with the current account's bookings from the fiscal year start, 1 and
                        ' PeriodeWJ. This call comes before the skip test, so skipped accounts are
                        ' loaded too.
                        kblatt.LoadBuchungen(CInt(MandantenNummer), fibukonto.m_KontoNr, objAFWJ.m_Beginn, 1, PeriodeWJ)
                        If SkipKontenblaetter Then
                            With ParameterUsed.DtlSkipSachKonten
                                For index As Integer = 0 To .Rows.Count - 1
                                    If fibukonto.m_KontoNr = .Rows(index).Item(0) Then
                                        GoTo Abfrage
                                    End If
                                Next
                            End With
                        End If
                        ' Reset for each account so that reading starts at booking index 0.
                        ende = 0
                        ' ExpandVerdichtung on kblatt is set to 1 only when the class flag is
                        ' False. It is never set back here, and because kblatt is shared, it stays
                        ' set for all later accounts.
                        If ExpandVerdichtung = False Then
                            kblatt.ExpandVerdichtung = 1
                        End If
                        ' Bookings are read by index ende while kblatt(ende) returns 0; the first
                        ' other return value ends this account. The m_ fields read inside refer to
                        ' the booking at that index.
                        While kblatt(ende) = 0
                            ' A booking with its own Kost1 value is written once with its full
                            ' amount.
                            If kblatt.m_Kost1 <> "" Then
                                KontenblattNormal(kblatt, kblatt.m_Betrag)
                            Else
                                ' Otherwise cost distributions are fetched by index from 0 until
                                ' GetKostverteilungKreis1 returns Nothing, and each one goes to
                                ' Kost1Verteilung. A booking with no distribution at all falls
                                ' back to KontenblattNormal, so it still produces a line.
                                indextemp = 0
                                kostverteilung = kblatt.GetKostverteilungKreis1(indextemp)
                                If IsNothing(kostverteilung) = False Then
                                    While IsNothing(kostverteilung) = False
                                        kontenblattDetail = Kost1Verteilung(kblatt, kostverteilung, kontenblattDetail)
                                        indextemp = indextemp + 1
                                        kostverteilung = kblatt.GetKostverteilungKreis1(indextemp)
                                    End While
                                Else
                                    KontenblattNormal(kblatt, kblatt.m_Betrag)
                                End If
                            End If
                            ende = ende + 1
                            ' The status label and DoEvents run for each booking so the window
                            ' keeps repainting during long accounts.
                            statusBar.SetTsLabel2("Konto: " + fibukonto.m_KontoNr)
                            System.Windows.Forms.Application.DoEvents()
                        End While
Abfrage:                fibukonto = stapel.GetNext
                    End While
                End If
            End If
        End If
        ' Exit Sub keeps the normal path from running into the error handler below.
        Exit Sub
Fehler:
        ' Only errors raised after On Error GoTo Fehler arrive here. Errors while opening the
        ' client or the fiscal year reach the caller instead. The account part is empty if no
        ' account was fetched.
        MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & If(fibukonto Is Nothing, "", CStr(fibukonto.m_KontoNr)), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
#End Region

#Region "Kontenblätter Debitoren"
    ''' <summary>
    ''' Works like the general ledger sheet, but over debtor accounts and the skip table
    ''' DtlSkipDebitoren. Each booking becomes exactly one line through KontenblattNormalDebitoren,
    ''' with no split by cost distribution.
    ''' </summary>
    Public Sub KontenblaetterDebitoren(statusBar As StatusBarValues)
        Dim kblatt As RwKontenblatt = New RwKontenblatt
        Dim stapel As RwDebitorkonten
        Dim fibukonto As RwFibuKonto
        statusBar.SetTsLabel1("Kontenblätter Debitoren")
        System.Windows.Forms.Application.DoEvents()
        ListeKontenblattDebitoren.Clear()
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
                    ' The same fiscal year object supplies the debtor accounts and the start date
                    ' used for every LoadBuchungen call below.
                    objAFWJ = objAFP.SearchFibuWJ(Month(wertedlm(0)), Year(wertedlm(0)))
                    stapel = objAFWJ.m_Debitorkonten
                    fibukonto = stapel.GetFirst
                    ' From here to the end of the method, any runtime error ends the list with a
                    ' message; lines already added remain. Errors raised earlier reach the caller.
                    On Error GoTo Fehler
                    ' As above, the header appears only when a first account with a non-empty
                    ' number exists.
                    If CBool(IsNothing(fibukonto) = False AndAlso CBool(Len(fibukonto.m_KontoNr))) Then
                        ListeKontenblattDebitoren.Add("Mandant" + Dlm + "Konto" + Dlm + "BK" + Dlm + "B-SL" + Dlm + "Belegdatum" + Dlm + "BelegNr.1" + Dlm + "SSL" + Dlm + "Ggkto" + Dlm + "Betrag" + Dlm + "Buchungstext" + Dlm + "Kost1" + Dlm + "Kost2" + Dlm + "Menge" + Dlm + "BelegNr.2" + Dlm + "BuchungsMonat" + Dlm + "Angelegt am" + Dlm + "Angelegt von" + Dlm + "Geändert am" + Dlm + "Geändert von" + Dlm + "13bFallArt" + Dlm + "BuchJahr" + Dlm + "BuchMonat" + Dlm + "Journalseite" + Dlm + "KostLeistDat" + Dlm + "Waehrung" + Dlm + "W-Kuerzel" + Dlm + "Kurs" + Dlm + "TransaktBetrag" + Dlm + "VerstZeitRaum" + Dlm + "Leistungsdatum" + Dlm + "Beleglink" + Dlm + "FF1" + Dlm + "FF2" + Dlm + "FF3" + Dlm + "FF4" + Dlm + "FF5" + Dlm + "BuchID")
                    End If
                    While IsNothing(fibukonto) <> True
                        ' Reloads the shared kblatt with this debtor's bookings before the skip
                        ' test, using the fiscal year start, 1 and PeriodeWJ.
                        kblatt.LoadBuchungen(CInt(MandantenNummer), fibukonto.m_KontoNr, objAFWJ.m_Beginn, 1, PeriodeWJ)
                        If SkipKontenblaetter Then
                            With ParameterUsed.DtlSkipDebitoren
                                For index As Integer = 0 To .Rows.Count - 1
                                    If fibukonto.m_KontoNr = .Rows(index).Item(0) Then
                                        GoTo Abfrage
                                    End If
                                Next
                            End With
                        End If
                        ende = 0
                        ' Once set to 1, kblatt's ExpandVerdichtung stays set for every later
                        ' debtor, because kblatt is not recreated.
                        If ExpandVerdichtung = False Then
                            kblatt.ExpandVerdichtung = 1
                        End If
                        ' The loop condition is the same as for general ledger accounts: reading
                        ' continues while kblatt(ende) returns 0, and the first other value moves
                        ' on to the next debtor.
                        While kblatt(ende) = 0
                            KontenblattNormalDebitoren(kblatt, kblatt.m_Betrag)
                            ende = ende + 1
                            statusBar.SetTsLabel2("Konto: " + fibukonto.m_KontoNr)
                            System.Windows.Forms.Application.DoEvents()
                        End While
' Target of the skip jump; fetching Nothing here ends the loop.
Abfrage:                fibukonto = stapel.GetNext
                    End While
                End If
            End If
        End If
        ' Keeps the normal path away from the error message.
        Exit Sub
Fehler:
        ' The account part of the message is empty when the error came before any account was
        ' fetched.
        MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & If(fibukonto Is Nothing, "", CStr(fibukonto.m_KontoNr)), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
#End Region
End Class
