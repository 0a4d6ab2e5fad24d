' Collects the settled open items of one client's fiscal year into ListeAusgleichOpDebitoren for
' debtor accounts and ListeAusgleichOpKreditoren for creditor accounts. Both methods follow the
' same path. They resolve the client by MandantenNummer, open its accounting project and pick the
' fiscal year from the start of WirtschaftsJahr. They then walk every account of the matching kind
' and search each account's items up to a cutoff date derived from PeriodeWJ. Each hit is wrapped
' in an ExporterOP and kept only when the account number and settlement date fall inside the given
' ranges. A separate class, Anlagenbuchhaltung, holds export settings as plain properties.
Imports System
Imports adparam = TelroVo.Toolbox.DesktopTools.Parameter
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Data

Partial Public Class AdexportAuslesen

    ''' <summary>
    ''' Rebuilds the debtor list from scratch. If the client number is zero or less, or the client
    ''' or its accounting project cannot be resolved, the list stays empty. This method has no
    ''' exception handling, so a failing lookup or date parse propagates to the caller and leaves
    ''' the list partly filled.
    ''' </summary>
    Public Sub AusgeglicheneOpDebitoren(ByVal statusBar As adparam.StatusBarValues, ByVal AusgleichdsdatumVon As DateTime, ByVal AusgleichdsdatumBis As DateTime)

        statusBar.SetTsLabel1("OP-ausgeglichene Debitoren")
        Application.DoEvents()

        ' Cleared first so that repeated runs do not accumulate items from earlier calls.
        ListeAusgleichOpDebitoren.Clear()


        Dim opdeb As afibu.RwOP
        Dim rwopsuche As afibu.RwOPSuche
        Dim opcount As Long
        Dim bu As afibu.RwBuchung

        If Me.MandantenNummer > 0 Then

            ' Looks up the client through the indexer of a new AddBOManager; CInt overflows for
            ' client numbers beyond the Int32 range.
            Dim addmanr As addisonbasics.AddMandant = (New addisonbasics.AddBOManager())(CInt(Me.MandantenNummer))

            If Not IsNothing(addmanr) AndAlso Not IsNothing(addmanr.GetFibuProject) Then

                Dim aFibuP As afibu.AddFibuProjectImp = New afibu.AddFibuProjectImp()
                aFibuP.AttachMandantenNr(CInt(Me.MandantenNummer))
                ' The first ten characters of WirtschaftsJahr are parsed as a date to select the
                ' fiscal year, so the string must be at least ten characters long or Substring
                ' throws.
                Dim wj As afibu.RwFibuWJ = aFibuP(CType(Me.WirtschaftsJahr.Substring(0, 10), DateTime))

                Dim debitorKonten As afibu.RwDebitorkonten = wj.m_Debitorkonten
                ' Accounts are read with a GetFirst/GetNext cursor, and the loop ends when the
                ' cursor returns Nothing.
                Dim fibuKonto As afibu.RwFibuKonto = debitorKonten.GetFirst

                While Not IsNothing(fibuKonto)
                    'Wenn SkipKontenlisten zur nächsten Konte 
                    If SkipOpListen = True Then
                        ' The first column of each skip-table row is compared with the account
                        ' number. A match jumps to nexteFibuKonto, so that account gets no search
                        ' and no status update.
                        With ParameterUsed.DtlSkipDebitoren
                            For i = 0 To .Rows.Count - 1
                                If fibuKonto.m_KontoNr = .Rows(i)(0) Then
                                    GoTo nexteFibuKonto
                                End If
                            Next
                        End With
                    End If

                    ' A fresh search object is created for each account and configured before
                    ' SearchBelegNrAndDatum runs.
                    rwopsuche = wj.CreateOPSuche
                    rwopsuche.m_AusgezifferterBereich = 1
                    Dim DatumZuference As DateTime
                    ' Derives the search cutoff as the last day of month PeriodeWJ. The year comes
                    ' from the fiscal year's end, or from its beginning if that date lies outside
                    ' the fiscal year. Example: for fiscal year 01.07.2023–30.06.2024 and
                    ' PeriodeWJ 9, the date 30.9.2024 is outside, so the cutoff becomes 30.9.2023.
                    Select Case PeriodeWJ
                        Case 1, 3, 5, 7, 8, 10, 12
                            ' Builds a day.month.year string, taking the year as the last four
                            ' characters of CStr(wj.m_Ende), and parses it with the current
                            ' culture.
                            DatumZuference = Convert.ToDateTime(31 & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                            ' Only an IsInWJ result of 1 keeps the end year; any other result
                            ' switches to the beginning year.
                            If wj.IsInWJ(DatumZuference) = 1 Then
                                DatumZuference = Convert.ToDateTime("31" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                            Else
                                DatumZuference = Convert.ToDateTime("31" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Beginn), 4))
                            End If
                        Case 4, 6, 9, 11
                            DatumZuference = Convert.ToDateTime("30" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                            If wj.IsInWJ(DatumZuference) = 1 Then
                                DatumZuference = Convert.ToDateTime("30" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                            Else
                                DatumZuference = Convert.ToDateTime("30" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Beginn), 4))
                            End If
                        Case 2
                            ' February takes its day count from DaysInMonth for the chosen year,
                            ' giving 29.2.2024 but 28.2.2023. The else branch recounts the days
                            ' for the beginning year.
                            DatumZuference = Convert.ToDateTime(CStr(DateTime.DaysInMonth(CInt(Right(CStr(wj.m_Ende), 4)), 2)) & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                            If wj.IsInWJ(DatumZuference) = 1 Then
                                DatumZuference = Convert.ToDateTime(CStr(DateTime.DaysInMonth(CInt(Right(CStr(wj.m_Ende), 4)), 2)) & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                            Else
                                DatumZuference = Convert.ToDateTime(CStr(DateTime.DaysInMonth(CInt(Right(CStr(wj.m_Beginn), 4)), 2)) & "." & PeriodeWJ & "." & Right(CStr(wj.m_Beginn), 4))
                            End If
                        Case Else
                            ' Any other period value, such as 0 or 13, falls back to the end of
                            ' the fiscal year.
                            DatumZuference = wj.m_Ende
                    End Select

                    ' Searches the account with "*" for the document number, over the range from
                    ' the start of the fiscal year to the cutoff.
                    rwopsuche.SearchBelegNrAndDatum(fibuKonto.m_KontoNr, "*", wj.m_Beginn, DatumZuference)
                    opcount = 0
                    ' Results are read by index from 0 upward until GetAt returns Nothing; no
                    ' result count is used.
                    opdeb = rwopsuche.GetAt(opcount)
                    While Not (opdeb Is Nothing)
                        bu = opdeb.GetBuchung
                        ' The ExporterOP is built for every item found, before the filter decides
                        ' whether to keep it.
                        Dim exOpDebi As ExporterOP = New ExporterOP(opdeb, Convert.ToString(Me.MandantenNummer), bu, fibuKonto)

                        ' Both ranges are inclusive. If the account is outside its range, AndAlso
                        ' skips the date check. Otherwise the settlement date is converted twice,
                        ' and an unparsable value throws.
                        If (fibuKonto.m_KontoNr >= Me.AusgeziffertVon And fibuKonto.m_KontoNr <= Me.AusgeziffertBis) AndAlso _
                            (Convert.ToDateTime(opdeb.m_Auszifferungsdatum) >= AusgleichdsdatumVon And Convert.ToDateTime(opdeb.m_Auszifferungsdatum) <= AusgleichdsdatumBis) Then

                            ListeAusgleichOpDebitoren.Add(exOpDebi)

                        End If

                        ' The account label is refreshed for every item. DoEvents lets the form
                        ' repaint and handle input during long walks.
                        statusBar.SetTsLabel2("Konto: " & fibuKonto.m_KontoNr)
                        Application.DoEvents()

                        opcount += 1
                        opdeb = rwopsuche.GetAt(opcount)

                    End While
' Jump target for skipped accounts, which only advances the cursor.
nexteFibuKonto:
                    fibuKonto = debitorKonten.GetNext
                End While

            End If

        End If

        ' The account label is cleared even when no account was processed.
        statusBar.SetTsLabel2("")

    End Sub

    ''' <summary>
    ''' Follows the same flow for creditor accounts, using DtlSkipKreditoren as the skip table.
    ''' Unlike the debtor method, any exception here shows a message box and ends the walk over the
    ''' remaining accounts. Items collected before the failure stay in the list, and the label is
    ''' still cleared.
    ''' </summary>
    Public Sub AusgeglicheneOpKreditoren(ByVal statusBar As adparam.StatusBarValues, ByVal AusgleichdsdatumVon As DateTime, ByVal AusgleichdsdatumBis As DateTime)

        statusBar.SetTsLabel1("OP-ausgeglichene Kreditoren")
        Application.DoEvents()

        ListeAusgleichOpKreditoren.Clear()


        Dim opkred As afibu.RwOP
        Dim rwopsuche As afibu.RwOPSuche
        Dim opcount As Long
        Dim bu As afibu.RwBuchung

        If Me.MandantenNummer > 0 Then
            ' These variables are declared outside the Try block so that the Catch block can
            ' report them.
            Dim wj As afibu.RwFibuWJ
            Dim fibuKonto As afibu.RwFibuKonto
            Dim datumZuference As DateTime
            Try

                Dim addmanr As addisonbasics.AddMandant = (New addisonbasics.AddBOManager())(CInt(Me.MandantenNummer))
                If Not IsNothing(addmanr) AndAlso Not IsNothing(addmanr.GetFibuProject) Then

                    Dim aFibuP As afibu.AddFibuProjectImp = New afibu.AddFibuProjectImp()
                    aFibuP.AttachMandantenNr(CInt(Me.MandantenNummer))
                    wj = aFibuP(CType(Me.WirtschaftsJahr.Substring(0, 10), DateTime))

                    Dim kreditorKonten As afibu.RwKreditorkonten = wj.m_Kreditorkonten
                    fibuKonto = kreditorKonten.GetFirst

                    While Not IsNothing(fibuKonto)
                        'Wenn SkipKontenlisten zur nächsten Konte 
                        If SkipOpListen = True Then
                            With ParameterUsed.DtlSkipKreditoren
                                For i = 0 To .Rows.Count - 1
                                    If fibuKonto.m_KontoNr = .Rows(i)(0) Then
                                        GoTo nexteFibukonto
                                    End If
                                Next
                            End With
                        End If
                        ' The cutoff is computed before the search object is created, using the
                        ' same month, year and February rules as the debtor method.
                        Select Case PeriodeWJ
                            Case 1, 3, 5, 7, 8, 10, 12
                                datumZuference = Convert.ToDateTime("31" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                                If wj.IsInWJ(datumZuference) = 1 Then
                                    datumZuference = Convert.ToDateTime("31" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                                Else
                                    datumZuference = Convert.ToDateTime("31" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Beginn), 4))
                                End If
                            Case 4, 6, 9, 11
                                datumZuference = Convert.ToDateTime("30" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                                If wj.IsInWJ(datumZuference) = 1 Then
                                    datumZuference = Convert.ToDateTime("30" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                                Else
                                    datumZuference = Convert.ToDateTime("30" & "." & PeriodeWJ & "." & Right(CStr(wj.m_Beginn), 4))
                                End If
                            Case 2
                                datumZuference = Convert.ToDateTime(CStr(DateTime.DaysInMonth(CInt(Right(CStr(wj.m_Ende), 4)), 2)) & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                                If wj.IsInWJ(datumZuference) = 1 Then
                                    datumZuference = Convert.ToDateTime(CStr(DateTime.DaysInMonth(CInt(Right(CStr(wj.m_Ende), 4)), 2)) & "." & PeriodeWJ & "." & Right(CStr(wj.m_Ende), 4))
                                Else
                                    datumZuference = Convert.ToDateTime(CStr(DateTime.DaysInMonth(CInt(Right(CStr(wj.m_Beginn), 4)), 2)) & "." & PeriodeWJ & "." & Right(CStr(wj.m_Beginn), 4))
                                End If
                            Case Else
                                datumZuference = wj.m_Ende
                        End Select
                        rwopsuche = wj.CreateOPSuche
                        ' Set on each new search object before the search runs.
                        rwopsuche.m_AusgezifferterBereich = 1
                        rwopsuche.SearchBelegNrAndDatum(fibuKonto.m_KontoNr, "*", wj.m_Beginn, datumZuference)
                        opcount = 0
                        ' Reads results by index until GetAt returns Nothing.
                        opkred = rwopsuche.GetAt(opcount)
                        While Not (opkred Is Nothing)
                            bu = opkred.GetBuchung

                            Dim exOPKred As ExporterOP = New ExporterOP(opkred, Convert.ToString(Me.MandantenNummer), bu, fibuKonto)

                            ' Both ranges are inclusive; the settlement date is only converted
                            ' when the account number is in range.
                            If (fibuKonto.m_KontoNr >= Me.AusgeziffertVon And fibuKonto.m_KontoNr <= Me.AusgeziffertBis) AndAlso _
                                (Convert.ToDateTime(opkred.m_Auszifferungsdatum) >= AusgleichdsdatumVon And Convert.ToDateTime(opkred.m_Auszifferungsdatum) <= AusgleichdsdatumBis) Then

                                ListeAusgleichOpKreditoren.Add(exOPKred)

                            End If

                            statusBar.SetTsLabel2("Konto: " & fibuKonto.m_KontoNr)
                            Application.DoEvents()

                            opcount += 1
                            opkred = rwopsuche.GetAt(opcount)

                        End While
nexteFibukonto:
                        fibuKonto = kreditorKonten.GetNext
                    End While
                End If
            Catch ex As Exception
                ' The message reports the account, client, fiscal year start, cutoff and the last
                ' item's document number. Values that are Nothing show as empty text, and a cutoff
                ' not yet computed shows the default DateTime.
                MsgBox(ex.Message & vbCrLf & "Konto:" & If(fibuKonto Is Nothing, "", fibuKonto.m_KontoNr) & " Mandant: " & CStr(MandantenNummer) & " Wirtschaftsjahr " & If(wj Is Nothing, "", CStr(wj.m_Beginn)) & "-" & CStr(datumZuference) & " Belegnummer: " & If(opkred Is Nothing, "", opkred.m_BelegNr), 0, "Fehler beim Kreditoren ausgeglichene OPs")
            End Try
        End If
        ' Runs after a caught exception as well.
        statusBar.SetTsLabel2("")
    End Sub

End Class

''' <summary>
''' Export settings stored as get/set properties over private fields with no validation, plus three
''' public fields.
''' </summary>
Public Class Anlagenbuchhaltung

    Private _MandantenNummer As Long
    Private _WirtschaftsJahr As String
    Private _Periode As String
    Private _SemikolonKurzbez As Boolean
    Private _ReplaceCharKurzBez As String
    Private _SemikolonBuchungstext As Boolean
    Private _ReplaceCharBuText As String
    Private _SkipStammdaten As Boolean
    Private _SkipSaldenlisten As Boolean
    Private _SkipKontenblaetter As Boolean
    Private _SkipOpListen As Boolean

    ''' <summary>
    ''' Not created here, so it stays Nothing until the caller assigns it.
    ''' </summary>
    Public mybom As addisonbasics.AddBOManager
    ''' <summary>
    ''' Created empty, with no columns, when the object is constructed, so it is never Nothing
    ''' initially.
    ''' </summary>
    Public DtlWG As System.Data.DataTable = New System.Data.DataTable
    ''' <summary>
    ''' Nothing until the caller assigns an array.
    ''' </summary>
    Public wj_daten() As String

    Property MandantenNummer() As Long
        Get
            Return _MandantenNummer
        End Get
        Set(ByVal value As Long)
            _MandantenNummer = value
        End Set
    End Property

    Property WirtschaftsJahr() As String
        Get
            Return _WirtschaftsJahr
        End Get
        Set(ByVal value As String)
            _WirtschaftsJahr = value
        End Set
    End Property

    Property Periode() As String
        Get
            Return _Periode
        End Get
        Set(ByVal value As String)
            _Periode = value
        End Set
    End Property

    Property SemikolonKurzbez() As Boolean
        Get
            Return _SemikolonKurzbez
        End Get
        Set(ByVal value As Boolean)
            _SemikolonKurzbez = value
        End Set
    End Property

    Property ReplaceCharKurzBez() As String
        Get
            Return _ReplaceCharKurzBez
        End Get
        Set(ByVal value As String)
            _ReplaceCharKurzBez = value
        End Set
    End Property

    Property SemikolonBuchungstext() As Boolean
        Get
            Return _SemikolonBuchungstext
        End Get
        Set(ByVal value As Boolean)
            _SemikolonBuchungstext = value
        End Set
    End Property

    Property ReplaceCharBuText() As String
        Get
            Return _ReplaceCharBuText
        End Get
        Set(ByVal value As String)
            _ReplaceCharBuText = value
        End Set
    End Property


    ''' <summary>
    ''' The skip flags default to False until they are set.
    ''' </summary>
    Property SkipStammdaten() As Boolean
        Get
            Return _SkipStammdaten
        End Get
        Set(ByVal value As Boolean)
            _SkipStammdaten = value
        End Set
    End Property

    Property SkipSaldenlisten() As Boolean
        Get
            Return _SkipSaldenlisten
        End Get
        Set(ByVal value As Boolean)
            _SkipSaldenlisten = value
        End Set
    End Property

    Property SkipKontenblaetter() As Boolean
        Get
            Return _SkipKontenblaetter
        End Get
        Set(ByVal value As Boolean)
            _SkipKontenblaetter = value
        End Set
    End Property

    Property SkipOpListen() As Boolean
        Get
            Return _SkipOpListen
        End Get
        Set(ByVal value As Boolean)
            _SkipOpListen = value
        End Set
    End Property


End Class
