' Builds a delimited debtor balance list (Saldenliste) for one client and adds it to
' ListeSaldenDebitoren: a header row first, then one row per debtor account of the fiscal year.
' The caller must set MandantenNummer, Periode, WirtschaftsJahr, Dlm and the skip and
' Kurzbezeichnung options on the instance before calling. Accounts come from the afibu library one
' at a time. Each account passes through an optional skip table, then has its values at the
' selected period and per-period debit and credit amounts computed. Only accounts with a non-zero
' value at the selected period are written.
Option Explicit On

Imports TelroVo.Toolbox.DesktopTools.Parameter

Partial Public Class AdexportAuslesen

    ''' <summary>
    ''' Reports progress through statusBar. The result goes only into ListeSaldenDebitoren; nothing
    ''' is returned, and a failure is shown in a message box rather than thrown.
    ''' </summary>
    Public Sub SaldenlistenDebitoren(ByVal statusBar As StatusBarValues)
        ' A single Personenkonten object is reused for every account, and each pass overwrites its
        ' fields. The Catch reports its KONTO, which is the last account number assigned, not
        ' necessarily the account that failed.
        Dim myDebitoren As Personenkonten = New Personenkonten
        statusBar.SetTsLabel1("Saldenliste Debitoren")
        ' Lets the status label repaint before the account loop blocks the UI thread.
        System.Windows.Forms.Application.DoEvents()
        ' Clearing first means repeated calls do not append to earlier results, and the list stays
        ' empty when the guard below fails.
        Me.ListeSaldenDebitoren.Clear()
        ' The non-short-circuit And evaluates both conditions. A client number of zero or less, or
        ' no Periode, produces an empty list with no header.
        If (Me.MandantenNummer > 0 And Me.Periode > "") Then
            Dim oFiBuDocList As afibu.RwDebitorkonten
            Dim oKonto As afibu.RwFibuKonto
            ' Looks up the client only to check that it exists and has a fibu project. The data
            ' itself is read through a separate AddFibuProjectImp below.
            Dim myMand As addisonbasics.AddMandant = New addisonbasics.AddBOManager().Item(MandantenNummer)
            ' When the client is not found or has no fibu project, nothing is added, not even the
            ' header row.
            If (IsNothing(myMand) = False AndAlso IsNothing(myMand.GetFibuProject) = False) Then
                Try

                    ' The header has 40 columns: 7 leading fields, 14 Soll/Haben pairs and 5 free
                    ' fields. The data row built further down must keep exactly this order and
                    ' count.
                    ListeSaldenDebitoren.Add("Mandant" & Dlm & "Konto" & Dlm & "Kurzbezeichnung" & Dlm & "AB" & Dlm & "Soll" & Dlm & "Haben" & Dlm & "Saldo" & Dlm & "Soll01" & Dlm & "Haben01" & Dlm & "Soll02" & Dlm & "Haben02" & Dlm & "Soll03" & Dlm & "Haben03" & Dlm & "Soll04" & Dlm & "Haben04" & Dlm & "Soll05" & Dlm & "Haben05" & Dlm & "Soll06" & Dlm & "Haben06" & Dlm & "Soll07" & Dlm & "Haben07" & Dlm & "Soll08" & Dlm & "Haben08" & Dlm & "Soll09" & Dlm & "Haben09" & Dlm & "Soll10" & Dlm & "Haben10" & Dlm & "Soll11" & Dlm & "Haben11" & Dlm & "Soll12" & Dlm & "Haben12" & Dlm & "Soll13" & Dlm & "Haben13" & Dlm & "Soll14" & Dlm & "Haben14" & Dlm & "FF1" & Dlm & "FF2" & Dlm & "FF3" & Dlm & "FF4" & Dlm & "FF5")

                    Dim myFibuProject As afibu.AddFibuProjectImp = New afibu.AddFibuProjectImp
                    ' Binds the new project to the same client number that was checked above.
                    myFibuProject.AttachMandantenNr(MandantenNummer)
                    ' Only the part before the first hyphen is used. CDate parses it with the
                    ' current culture, and its month and year select the fiscal year passed to
                    ' SearchFibuWJ.
                    Dim myPeriode() As String = Split(Me.WirtschaftsJahr, "-")
                    oFiBuDocList = myFibuProject.SearchFibuWJ(Month(CDate(myPeriode(0))), Year(CDate(myPeriode(0)))).m_Debitorkonten
                    ' The list is walked with GetFirst and GetNext until Nothing is returned.
                    ' Every path through the loop body reaches the GetNext at the label.
                    oKonto = oFiBuDocList.GetFirst
                    While (IsNothing(oKonto) = False)
                        ' The first column of each row in DtlSkipDebitoren is compared with the
                        ' account number. A match jumps straight to the next account, so that
                        ' account gets no row and its fields are not overwritten.
                        If (Me.SkipSaldenlisten = True) Then
                            Dim myTable As DataTable = Me.ParameterUsed.DtlSkipDebitoren
                            For i = 0 To myTable.Rows.Count - 1
                                If (oKonto.m_KontoNr = myTable.Rows(i).Item(0)) Then
                                    GoTo weiter
                                End If
                            Next i
                        End If

                        myDebitoren.KONTO = CLng(oKonto.m_KontoNr)
                        ' The short name is always wrapped in double quotes. With SemikolonKurzbez
                        ' set, every semicolon inside it is replaced by ReplaceCharKurzBez; the
                        ' added quotes are not touched by the replacement.
                        If (Me.SemikolonKurzbez = True) Then
                            myDebitoren.KURZBEZ = Replace("""" & oKonto.m_Kurzbezeichnung & """", ";", Me.ReplaceCharKurzBez)
                        ElseIf (Me.SemikolonKurzbez = False) Then
                            myDebitoren.KURZBEZ = """" & oKonto.m_Kurzbezeichnung & """"
                        End If

                        ' Periode must convert to a number that is a valid period index. If it
                        ' does not, the Catch below shows a message and the list
                        ' keeps only the header and the rows already added.
                        myDebitoren.AB = Convert.ToDouble(oKonto.m_AB(CInt(Me.Periode)))
                        ' These four values come from the period index given by Periode. They also
                        ' decide below whether the account is written at all.
                        myDebitoren.SOLL = Convert.ToDouble(oKonto.m_SaldoSoll(CInt(Me.Periode)))
                        myDebitoren.HABEN = Convert.ToDouble(oKonto.m_SaldoHaben(CInt(Me.Periode)))
                        myDebitoren.SALDO = Convert.ToDouble(oKonto.m_Saldo(CInt(Me.Periode)))

                        ' The code treats m_SaldoSoll(n) as a running total and turns it into a
                        ' per-period amount by subtracting all earlier derived amounts, rounded to
                        ' two decimals. Example: running totals 100, 250 and 250 give SOLL01 =
                        ' 100, SOLL02 = 150 and SOLL03 = 0. Each line depends on the ones before
                        ' it, so their order must be kept.
                        myDebitoren.SOLL01 = Convert.ToDouble(Math.Round(oKonto.m_SaldoSoll(1), 2))
                        myDebitoren.SOLL02 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(2)) - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL03 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(3)) - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL04 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(4)) - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL05 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(5)) - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL06 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(6)) - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL07 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(7)) - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL08 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(8)) - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL09 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(9)) - myDebitoren.SOLL08 - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL10 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(10)) - myDebitoren.SOLL09 - myDebitoren.SOLL08 - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL11 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(11)) - myDebitoren.SOLL10 - myDebitoren.SOLL09 - myDebitoren.SOLL08 - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL12 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(12)) - myDebitoren.SOLL11 - myDebitoren.SOLL10 - myDebitoren.SOLL09 - myDebitoren.SOLL08 - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        ' Indices 13 and 14 are read the same way, so the per-period columns cover
                        ' indices 1 to 14 regardless of Periode.
                        myDebitoren.SOLL13 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(13)) - myDebitoren.SOLL12 - myDebitoren.SOLL11 - myDebitoren.SOLL10 - myDebitoren.SOLL09 - myDebitoren.SOLL08 - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)
                        myDebitoren.SOLL14 = Math.Round(Convert.ToDouble(oKonto.m_SaldoSoll(14)) - myDebitoren.SOLL13 - myDebitoren.SOLL12 - myDebitoren.SOLL11 - myDebitoren.SOLL10 - myDebitoren.SOLL09 - myDebitoren.SOLL08 - myDebitoren.SOLL07 - myDebitoren.SOLL06 - myDebitoren.SOLL05 - myDebitoren.SOLL04 - myDebitoren.SOLL03 - myDebitoren.SOLL02 - myDebitoren.SOLL01, 2)

                        ' Credit (Haben) amounts are derived exactly like the debit ones. For
                        ' example, running totals 40 and 40 give HABEN01 = 40 and HABEN02 = 0.
                        myDebitoren.HABEN01 = Convert.ToDouble(Math.Round(oKonto.m_SaldoHaben(1), 2))
                        myDebitoren.HABEN02 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(2)) - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN03 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(3)) - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN04 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(4)) - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN05 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(5)) - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN06 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(6)) - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN07 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(7)) - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN08 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(8)) - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN09 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(9)) - myDebitoren.HABEN08 - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN10 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(10)) - myDebitoren.HABEN09 - myDebitoren.HABEN08 - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN11 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(11)) - myDebitoren.HABEN10 - myDebitoren.HABEN09 - myDebitoren.HABEN08 - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN12 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(12)) - myDebitoren.HABEN11 - myDebitoren.HABEN10 - myDebitoren.HABEN09 - myDebitoren.HABEN08 - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN13 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(13)) - myDebitoren.HABEN12 - myDebitoren.HABEN11 - myDebitoren.HABEN10 - myDebitoren.HABEN09 - myDebitoren.HABEN08 - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)
                        myDebitoren.HABEN14 = Math.Round(Convert.ToDouble(oKonto.m_SaldoHaben(14)) - myDebitoren.HABEN13 - myDebitoren.HABEN12 - myDebitoren.HABEN11 - myDebitoren.HABEN10 - myDebitoren.HABEN09 - myDebitoren.HABEN08 - myDebitoren.HABEN07 - myDebitoren.HABEN06 - myDebitoren.HABEN05 - myDebitoren.HABEN04 - myDebitoren.HABEN03 - myDebitoren.HABEN02 - myDebitoren.HABEN01, 2)

                        ' The free fields are copied unchanged, without the quoting or semicolon
                        ' replacement applied to KURZBEZ.
                        myDebitoren.FREIESFELD1 = oKonto.m_pPersonenKontoData.m_FreiesFeld1
                        myDebitoren.FREIESFELD2 = oKonto.m_pPersonenKontoData.m_FreiesFeld2
                        myDebitoren.FREIESFELD3 = oKonto.m_pPersonenKontoData.m_FreiesFeld3
                        myDebitoren.FREIESFELD4 = oKonto.m_pPersonenKontoData.m_FreiesFeld4
                        myDebitoren.FREIESFELD5 = oKonto.m_pPersonenKontoData.m_FreiesFeld5

                        ' An account is dropped when AB, SOLL, HABEN and SALDO at the selected
                        ' period are all zero. The per-period columns are not considered, so
                        ' activity only in other periods does not keep the row.
                        If (myDebitoren.AB = 0.0 And myDebitoren.SOLL = 0.0 And myDebitoren.HABEN = 0.0 And myDebitoren.SALDO = 0.0) Then
                        Else
                            ' The row follows the header's column order. Doubles are turned into
                            ' text by string concatenation, so their decimal separator follows the
                            ' current culture.
                            ListeSaldenDebitoren.Add("" & Me.MandantenNummer & Dlm & myDebitoren.KONTO & Dlm & myDebitoren.KURZBEZ & Dlm & myDebitoren.AB & Dlm & myDebitoren.SOLL & Dlm & myDebitoren.HABEN & Dlm & myDebitoren.SALDO & Dlm & myDebitoren.SOLL01 & Dlm & myDebitoren.HABEN01 & Dlm & myDebitoren.SOLL02 & Dlm & myDebitoren.HABEN02 & Dlm & myDebitoren.SOLL03 & Dlm & myDebitoren.HABEN03 & Dlm & myDebitoren.SOLL04 & Dlm & myDebitoren.HABEN04 & Dlm & myDebitoren.SOLL05 & Dlm & myDebitoren.HABEN05 & Dlm & myDebitoren.SOLL06 & Dlm & myDebitoren.HABEN06 & Dlm & myDebitoren.SOLL07 & Dlm & myDebitoren.HABEN07 & Dlm & myDebitoren.SOLL08 & Dlm & myDebitoren.HABEN08 & Dlm & myDebitoren.SOLL09 & Dlm & myDebitoren.HABEN09 & Dlm & myDebitoren.SOLL10 & Dlm & myDebitoren.HABEN10 & Dlm & myDebitoren.SOLL11 & Dlm & myDebitoren.HABEN11 & Dlm & myDebitoren.SOLL12 & Dlm & myDebitoren.HABEN12 & Dlm & myDebitoren.SOLL13 & Dlm & myDebitoren.HABEN13 & Dlm & myDebitoren.SOLL14 & Dlm & myDebitoren.HABEN14 & Dlm & myDebitoren.FREIESFELD1 & Dlm & myDebitoren.FREIESFELD2 & Dlm & myDebitoren.FREIESFELD3 & Dlm & myDebitoren.FREIESFELD4 & Dlm & myDebitoren.FREIESFELD5)
                        End If
' Target of the skip-table jump. Skipped accounts rejoin the loop here so they still advance to
' the next account.
weiter:
                        oKonto = oFiBuDocList.GetNext
                    End While
                Catch ex As Exception
                    ' The message shows the client and the last assigned account number with an
                    ' error icon. The loop is not resumed after it.
                    MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & CStr(myDebitoren.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            End If
        End If

    End Sub

End Class
