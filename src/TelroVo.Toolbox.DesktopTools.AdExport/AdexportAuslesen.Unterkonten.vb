' Exports the sub-accounts of the selected client into the text list ListeUnterkonten, as
' delimited rows holding account data and twelve balances. The first part of WirtschaftsJahr
' before a "-" is read as a date, and its month and year pick the fiscal year whose accounts are
' walked. Each account is walked with a GetFirst/GetNext cursor. An account is passed over if its
' number is in the skip table while SkipStammdaten is set. Otherwise, if it flags sub-accounts,
' its own sub-account cursor yields one row each. MandantenNummer, WirtschaftsJahr, Dlm,
' SkipStammdaten and ParameterUsed are read from the enclosing class and must be set before the
' call.
Partial Public Class AdexportAuslesen

    ''' <summary>
    ''' Clears the list, then adds a header and one row per sub-account. Nothing at all is added
    ''' when MandantenNummer is not above zero or the client or its project is missing. Any
    ''' exception ends the read with a message and keeps the rows added so far.
    ''' </summary>
    Public Sub StammdatenUnterkonten(statusBar As Parameter.StatusBarValues)
        ' Both objects are reused for every row, so each row overwrites their fields;
        ' Sachkonten.KONTO also feeds the error message in the Catch.
        Dim Sachkonten As New Parameter.Sachkonten
        Dim Unterkonten As New Parameter.Unterkonten
        Dim objRwSachkonten As afibu.RwSachkonten
        Dim objRwFibuKonto As afibu.RwFibuKonto
        Dim objRwUnterkonto As afibu.RwUnterkonto
        Dim Datumsarray As String()
        ' DoEvents lets the status label repaint before the long read blocks the UI thread.
        statusBar.SetTsLabel1("Unterkonten")
        Application.DoEvents()
        ListeUnterkonten.Clear()

        If MandantenNummer > 0 Then

            ' This lookup sits outside the Try, so a CInt overflow or a failing lookup goes to the
            ' caller instead of the message box.
            Dim objM As addisonbasics.AddMandant = (New addisonbasics.AddBOManager())(CInt(MandantenNummer))
            If Not IsNothing(objM) Then
                If Not IsNothing(objM.GetFibuProject) Then
                    Try
                        Dim objFibuProject As afibu.AddFibuProjectImp = New afibu.AddFibuProjectImp
                        objFibuProject.AttachMandantenNr(CInt(MandantenNummer))

                        ' Only the first element is used; a value without "-" is parsed whole, and
                        ' a string that does not convert to a date throws into the Catch.
                        Datumsarray = Split(WirtschaftsJahr, "-")
                        objRwSachkonten = objFibuProject.SearchFibuWJ(Month(CType(Datumsarray(0), DateTime)), Year(CType(Datumsarray(0), DateTime))).m_Sachkonten
                        objRwFibuKonto = objRwSachkonten.GetFirst

                        ' Six descriptive columns plus twelve balance columns, in the same order
                        ' as the row built below.
                        ListeUnterkonten.Add("Mandant" & Dlm & "Konto" & Dlm & "Ukto" & Dlm & "Kurzbezeichnung" & Dlm & "UktoBezeichnung" & Dlm & "Art" & _
                                    Dlm & "Saldo P0-P1" & Dlm & "Saldo P0-P2" & Dlm & "Saldo P0-P3" & Dlm & "Saldo P0-P4" & Dlm & "Saldo P0-P5" & _
                                    Dlm & "Saldo P0-P6" & Dlm & "Saldo P0-P7" & Dlm & "Saldo P0-P8" & Dlm & "Saldo P0-P9" & _
                                    Dlm & "Saldo P0-P10" & Dlm & "Saldo P0-P11" & Dlm & "Saldo P0-P12")
                        While Not IsNothing(objRwFibuKonto)
                            'Kriterium Stammdaten überspringen?
                            If SkipStammdaten = True Then
                                ' Each account number is compared with the first column of every
                                ' skip row; a match jumps to the label, so no row is written for
                                ' that account.
                                Dim dataTable As DataTable = ParameterUsed.DtlSkipSachKonten
                                For j As Integer = 0 To dataTable.Rows.Count - 1
                                    If objRwFibuKonto.m_KontoNr = dataTable.Rows(j)(0) Then
                                        GoTo naechstesKonto
                                    End If
                                Next
                            End If
                            'kein Kriterium, also benötigte Saldengruppen zum Ausdruck aus dem Mandanten auslesen
                            Sachkonten.KONTO = CLng(objRwFibuKonto.m_KontoNr)
                            ' The flag goes through a string to a Double, so only a value equal to
                            ' 1 counts as having sub-accounts; any other value goes straight to
                            ' the next account.
                            Sachkonten.UNTERKONTENJA = CStr(objRwFibuKonto.m_HasUnterkonten)
                            If CDbl(Sachkonten.UNTERKONTENJA) = 1 Then
                                objRwUnterkonto = objRwFibuKonto.GetFirstUnterkonto
                                While Not IsNothing(objRwUnterkonto)
                                    Dim spalten As String
                                    ' These account fields are set inside the inner loop, so they
                                    ' repeat on every sub-account row of the account.
                                    Sachkonten.KURZBEZ = objRwFibuKonto.m_Kurzbezeichnung
                                    Sachkonten.KONTENART = objRwFibuKonto.m_Kontenart
                                    Unterkonten.UKTO_KONTONR = objRwUnterkonto.m_Nummer
                                    Unterkonten.UKTO_KONTOBEZEICHNUNG = objRwUnterkonto.m_Bezeichnung

                                    ' Indexes 1 to 12 of the sub-account record become the twelve
                                    ' balance columns, which the header labels P0-P1 to P0-P12.
                                    Unterkonten.UKTO_Saldo1 = Convert.ToDouble(objRwUnterkonto(1))
                                    Unterkonten.UKTO_Saldo2 = Convert.ToDouble(objRwUnterkonto(2))
                                    Unterkonten.UKTO_Saldo3 = Convert.ToDouble(objRwUnterkonto(3))
                                    Unterkonten.UKTO_Saldo4 = Convert.ToDouble(objRwUnterkonto(4))
                                    Unterkonten.UKTO_Saldo5 = Convert.ToDouble(objRwUnterkonto(5))
                                    Unterkonten.UKTO_Saldo6 = Convert.ToDouble(objRwUnterkonto(6))
                                    Unterkonten.UKTO_Saldo7 = Convert.ToDouble(objRwUnterkonto(7))
                                    Unterkonten.UKTO_Saldo8 = Convert.ToDouble(objRwUnterkonto(8))
                                    Unterkonten.UKTO_Saldo9 = Convert.ToDouble(objRwUnterkonto(9))
                                    Unterkonten.UKTO_Saldo10 = Convert.ToDouble(objRwUnterkonto(10))
                                    Unterkonten.UKTO_Saldo11 = Convert.ToDouble(objRwUnterkonto(11))
                                    Unterkonten.UKTO_Saldo12 = Convert.ToDouble(objRwUnterkonto(12))

                                    spalten = MandantenNummer & Dlm & Sachkonten.KONTO & Dlm & Unterkonten.UKTO_KONTONR & Dlm &
                                               Sachkonten.KURZBEZ & Dlm & Unterkonten.UKTO_KONTOBEZEICHNUNG & Dlm & Sachkonten.KONTENART & Dlm &
                                               Unterkonten.UKTO_Saldo1 & Dlm & Unterkonten.UKTO_Saldo2 & Dlm & Unterkonten.UKTO_Saldo3 & Dlm &
                                               Unterkonten.UKTO_Saldo4 & Dlm & Unterkonten.UKTO_Saldo5 & Dlm & Unterkonten.UKTO_Saldo6 & Dlm &
                                               Unterkonten.UKTO_Saldo7 & Dlm & Unterkonten.UKTO_Saldo8 & Dlm & Unterkonten.UKTO_Saldo9 & Dlm &
                                               Unterkonten.UKTO_Saldo10 & Dlm & Unterkonten.UKTO_Saldo11 & Dlm & Unterkonten.UKTO_Saldo12

                                    ListeUnterkonten.Add(spalten)
                                    ' Advancing the sub-account cursor ends the inner loop once it
                                    ' returns Nothing.
                                    objRwUnterkonto = objRwFibuKonto.GetNextUnterkonto
                                End While
                            Else
                                GoTo naechstesKonto
                            End If
' Both the skip jumps and normal flow reach this label, so the outer cursor always advances and
' the loop cannot repeat an account.
naechstesKonto:
                            objRwFibuKonto = objRwSachkonten.GetNext
                        End While
                    Catch ex As Exception
                        ' KONTO still holds the previous account if the failure comes before it is
                        ' reassigned, such as during the skip check. After the message, the walk
                        ' stops and no further accounts are read.
                        MessageBox.Show("Fehler bei Konto: " & CStr(Sachkonten.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                End If
            End If
        End If
    End Sub

End Class
