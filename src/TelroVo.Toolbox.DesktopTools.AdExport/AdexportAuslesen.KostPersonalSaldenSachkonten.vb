' Exports master data and balances from the accounting back end into delimited text lists for one
' client, identified by MandantenNummer. There are four public routines: cost centres, cost units,
' staff master data and general-ledger balances. Each routine follows the same sequence: it shows
' a status text, clears its target list, checks the client number, resolves the client through
' AddBOManager, writes a header row and then appends one row per record, joining fields with Dlm.
' MandantenNummer, Dlm, Periode and WirtschaftsJahr are shared class state, and they must be set
' before any routine runs. Errors stop the routine with a message box, and rows added before the
' error stay in the list.
Imports System.Runtime.InteropServices
Imports AddisonLohn
Imports AKOSTLib
Imports afibu
Imports addisonbasics
Imports system.Reflection.BindingFlags
Imports System.Data
Imports System.Data.OleDb

Partial Public Class AdexportAuslesen

#Region "Stammdaten"
	''' <summary>
	''' Builds ListeKostenstellen from the cost-centre administration at index 0 of the controlling
	''' project: a five-column header, then one row per entry with the client number, the item
	''' number and three quoted text fields.
	''' </summary>
	Public Sub StammdatenKostenstellen(statusBar As Parameter.StatusBarValues)
		Dim ACP As AddControllingProject
		Dim ACP_KST As IAddKostenstellenVerwaltung
		Dim ACP_KSTItem As AddKostenstelle = New AddKostenstelle
		statusBar.SetTsLabel1("Kostenstellen")
		' Processes pending window messages so the new status text is painted before the long COM
		' reads start.
		System.Windows.Forms.Application.DoEvents()
		ListeKostenstellen.Clear()
		' A client number of zero or below leaves the list empty, without even a header row.
		If MandantenNummer <= 0 Then
			Exit Sub
		End If

		Dim oItem As Object
		' Indexes a new AddBOManager by the client number; when that returns Nothing, the routine
		' ends before the header is written, so the list stays empty.
		oItem = CType(New addisonbasics.AddBOManager(), _
			 addisonbasics.AddBOManager)(CType(MandantenNummer, Integer))
		If IsNothing(oItem) = True Then Exit Sub

		' Any failure inside this block ends the export with a message. The list keeps the header and
		' whatever rows were added before the error.
		Try
			ACP = New AddControllingProject
			If IsNothing(ACP) = True Then Exit Sub
			' Header and data rows both have five fields, in the same order, so column positions
			' in the output line up.
			ListeKostenstellen.Add("Mandant" & Dlm & _
							 "Nummer" & Dlm & _
							 "Bezeichnung" & Dlm & _
							 "Kurzbezeichnung" & Dlm & _
							 "Verantwortlich")
			' The project must be attached to the client before its indexer is used; otherwise the
			' administration below is not tied to this client.
			ACP.AttachMandantenNr(MandantenNummer)
			ACP_KST = ACP(0).KostenstellenVerwaltung()
			' With zero entries the loop does not run and the list holds only the header.
			For i As Integer = 0 To ACP_KST.Count - 1
				Dim iNummer As Long
				Dim sBeze, sKurzBeze, sVerantwortlicher, sBereich, sLeitKst As String
				Dim sStart As String
				ACP_KSTItem = ACP_KST(i)
				iNummer = ACP_KSTItem.Nummer
				' Text fields are wrapped in double quotes, while the client and item numbers are
				' written unquoted.
				sBeze = "" & """" & ACP_KSTItem.Bezeichnung & """" & ""
				sKurzBeze = "" & """" & ACP_KSTItem.KurzBezeichnung & """" & ""
				sVerantwortlicher = "" & """" & ACP_KSTItem.Verantwortlicher & """" & ""
				sStart = Replace(ACP_KSTItem.Startdatum, "31.12.1899", "")
				sLeitKst = ACP_KSTItem.Leitkostenstelle
				sBereich = ACP_KSTItem.Bereich
				ListeKostenstellen.Add(MandantenNummer & Dlm & _
							 iNummer & Dlm & _
							 sBeze & Dlm & _
							 sKurzBeze & Dlm & _
							 sVerantwortlicher)
			Next
		Catch ex As Exception
			System.Windows.Forms.MessageBox.Show("Fehler bei Kostenstellen: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Works the same way as StammdatenKostenstellen, but fills ListeKostentraeger and reads the
	''' administration at index 1 of the controlling project instead of index 0.
	''' </summary>
	Public Sub StammdatenKostentraeger(statusBar As Parameter.StatusBarValues)
		Dim ACP As AddControllingProject
		Dim ACP_KST As IAddKostenstellenVerwaltung
		Dim ACP_KSTItem As AddKostenstelle = New AddKostenstelle
		statusBar.SetTsLabel1("Kostenträger")
		System.Windows.Forms.Application.DoEvents()
		ListeKostentraeger.Clear()
		If MandantenNummer <= 0 Then
			Exit Sub
		End If

		Dim oItem As Object
		oItem = CType(New addisonbasics.AddBOManager(), _
			 addisonbasics.AddBOManager)(CType(MandantenNummer, Integer))
		If IsNothing(oItem) = True Then Exit Sub

		Try
			ACP = New AddControllingProject
			If IsNothing(ACP) = True Then Exit Sub
			ListeKostentraeger.Add("Mandant" & Dlm & _
							 "Nummer" & Dlm & _
							 "Bezeichnung" & Dlm & _
							 "Kurzbezeichnung" & Dlm & _
							 "Verantwortlich")
			ACP.AttachMandantenNr(MandantenNummer)
			' Index 1 is the only functional difference from the cost-centre export, apart from
			' the target list and the status text.
			ACP_KST = ACP(1).KostenstellenVerwaltung()
			For i As Integer = 0 To ACP_KST.Count - 1
				Dim iNummer As Long
				Dim sBeze, sKurzBeze, sVerantwortlicher, sBereich, sLeitKst As String
				Dim sStart As String
				ACP_KSTItem = ACP_KST(i)
				iNummer = ACP_KSTItem.Nummer
				sBeze = "" & """" & ACP_KSTItem.Bezeichnung & """" & ""
				sKurzBeze = "" & """" & ACP_KSTItem.KurzBezeichnung & """" & ""
				sVerantwortlicher = "" & """" & ACP_KSTItem.Verantwortlicher & """" & ""
				sStart = Replace(ACP_KSTItem.Startdatum, "31.12.1899", "")
				sLeitKst = ACP_KSTItem.Leitkostenstelle
				sBereich = ACP_KSTItem.Bereich
				ListeKostentraeger.Add(MandantenNummer & Dlm & _
							 iNummer & Dlm & _
							 sBeze & Dlm & _
							 sKurzBeze & Dlm & _
							 sVerantwortlicher)
			Next
		Catch ex As Exception
			System.Windows.Forms.MessageBox.Show("Fehler bei Kostenträger: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Builds ListePersonalstamm with one row per employee of the client's payroll project, taking
	''' the fields from the PersonalVersion returned for each employee.
	''' </summary>
	Public Sub StammdatenPersonal(statusBar As Parameter.StatusBarValues)
		Dim ePersonal As AddisonLohn.Personal
		Dim APL_Project As AddisonLohn.Lohn
		Dim APL_Personal As AddisonLohn.PersonalVersion
		Dim sUsedNumberPerformance As Double
		Dim sTemp() As String
		Dim Mandant As addisonbasics.AddMandant
		Dim oNode As addisonbasics.AddNode
		' A single Personalstamm instance is reused for every row, and each field is overwritten
		' in every iteration, so no value carries over from one employee to the next.
		Dim PersonalStammdaten As Parameter.Personalstamm = New Parameter.Personalstamm
		Dim dateampel As String

		statusBar.SetTsLabel1("Personalstamm")
		System.Windows.Forms.Application.DoEvents()
		ListePersonalstamm.Clear()
		If MandantenNummer <= 0 Then Exit Sub

		Mandant = CType(New addisonbasics.AddBOManager(), _
			 addisonbasics.AddBOManager)(CType(MandantenNummer, Integer))
		If IsNothing(Mandant) = True Then Exit Sub

		' A failure while getting the payroll project or creating the Lohn object ends the routine
		' silently, leaving the list cleared and without a header.
		Try
			oNode = Mandant.GetLohnProject
			APL_Project = New AddisonLohn.Lohn
		Catch ex As Exception
			Exit Sub
		End Try

		Try
			' Attaching the client number comes before any access to APL_Project.Personal, so the
			' enumeration only sees this client's staff.
			APL_Project.AttachMandantenNr(MandantenNummer)
			If IsNothing(APL_Project) = True Then Exit Sub
			' This inner handler catches per-employee failures, and its message names the employee
			' number. The outer handler only catches errors from attaching the project.
			Try
				' hier die Anzeige der Personalstammdaten
				ListePersonalstamm.Add("Mandant" & Dlm & _
								 "Per.-Nr." & Dlm & _
								 "Name" & Dlm & _
								 "Vorname" & Dlm & _
								 "Geschl." & Dlm & _
								 "Geb.Dat." & Dlm & _
								 "Straße" & Dlm & _
								 "Plz" & Dlm & _
								 "Ort" & Dlm & _
								 "Land" & Dlm & _
								 "Kost1" & Dlm & _
								 "Staatsang." & Dlm & _
								 "Tel" & Dlm & _
								 "Handy" & Dlm & _
								 "Fax" & Dlm & _
								 "Email" & Dlm & _
								 "Eintritt" & Dlm & _
								 "Austritt")

				ePersonal = New AddisonLohn.Personal
				APL_Personal = New AddisonLohn.PersonalVersion
				For Each ePersonal In APL_Project.Personal
					' Casts the employee to IPersonal and indexes it with Date.MinValue and 0; the
					' PersonalVersion returned supplies every Item value read below.
					APL_Personal = CType(ePersonal, AddisonLohn.IPersonal)(Date.MinValue, 0)
					' Stored before any field is read, so the error message at the inner Catch
					' shows the employee being processed. If the failure happens at the cast
					' above, the message shows the previous employee's number instead, or 0 for
					' the first employee.
					sUsedNumberPerformance = ePersonal.Nummer
					' Name is expected as "surname, first name". A name without a comma is
					' exported with an empty first name.
					sTemp = Split(ePersonal.Name, ",")
					PersonalStammdaten.Name = sTemp(0)
					' LTrim drops the blank after the comma, so "Meier, Anna" gives Name "Meier"
					' and Vorname "Anna". Any text after a second comma is discarded.
					PersonalStammdaten.Vorname = If(sTemp.Length > 1, LTrim(sTemp(1)), "")
					' Replace works on the value as a string: a stored 1 becomes "m" and a 2
					' becomes "w". Any other value passes through unchanged.
					PersonalStammdaten.Geschlecht = Replace(APL_Personal.Item("Geschlecht"), 1, "m").Replace(2, "w")
					PersonalStammdaten.GebDatum = APL_Personal.Item("GebDatum")
					PersonalStammdaten.Strasse = APL_Personal.Item("Strasse")
					PersonalStammdaten.PLZ = APL_Personal.Item("PLZ")
					PersonalStammdaten.Ort = APL_Personal.Item("Ort")
					PersonalStammdaten.Nation = APL_Personal.Item("Nation")
					PersonalStammdaten.TelefonNummer = APL_Personal.Item("TelefonNummer")
					PersonalStammdaten.MobiltelefonNummer = APL_Personal.Item("MobiltelefonNummer")
					PersonalStammdaten.FaxNummer = APL_Personal.Item("FaxNummer")
					PersonalStammdaten.EmailAdresse = APL_Personal.Item("EmailAdresse")
					PersonalStammdaten.Eintritt = APL_Personal.Item("Eintritt")
					PersonalStammdaten.Austritt = APL_Personal.Item("Austritt")
					' Austritt is an OLE Automation date number, and 0 converts to 30.12.1899.
					' With a German short-date format, that text is removed, so employees without
					' an exit date get an empty last column.
					dateampel = Replace(Date.FromOADate(PersonalStammdaten.Austritt).ToShortDateString, "30.12.1899", "")
					PersonalStammdaten.Stammkst = APL_Personal.Item("Stammkst")
					PersonalStammdaten.Staatsangeh = APL_Personal.Item("Staatsangeh")
					' The column order matches the header: the Kost1 column is filled from
					' Stammkst. Birth and entry dates go through FromOADate, but unlike the exit
					' date they are not blanked.
					ListePersonalstamm.Add(MandantenNummer & Dlm & _
								 sUsedNumberPerformance & Dlm & _
								 PersonalStammdaten.Name & Dlm & _
								 PersonalStammdaten.Vorname & Dlm & _
								 PersonalStammdaten.Geschlecht & Dlm & _
								 Date.FromOADate(PersonalStammdaten.GebDatum).ToShortDateString & Dlm & _
								 PersonalStammdaten.Strasse & Dlm & _
								 PersonalStammdaten.PLZ & Dlm & _
								 PersonalStammdaten.Ort & Dlm & _
								 PersonalStammdaten.Nation & Dlm & _
								 PersonalStammdaten.Stammkst & Dlm & _
								 PersonalStammdaten.Staatsangeh & Dlm & _
								 PersonalStammdaten.TelefonNummer & Dlm & _
								 PersonalStammdaten.MobiltelefonNummer & Dlm & _
								 PersonalStammdaten.FaxNummer & Dlm & _
								 PersonalStammdaten.EmailAdresse & Dlm & _
								 Date.FromOADate(PersonalStammdaten.Eintritt).ToShortDateString & Dlm & _
								 dateampel)
				Next
			Catch ex As Exception
				' After this message the loop does not resume, so employees after the failing one
				' are missing from the list.
				System.Windows.Forms.MessageBox.Show("Fehler bei Personal-Nr.: " & CStr(sUsedNumberPerformance) & " " & ex.Message)
			End Try
		Catch ex As Exception
			System.Windows.Forms.MessageBox.Show("Fehler Personalstamm: " & ex.Message)
		End Try
	End Sub
#End Region

#Region "Saldenlisten"
	''' <summary>
	''' Builds ListeSaldenSachkonten from the general-ledger accounts of the fiscal year that starts
	''' at WirtschaftsJahr. Each row holds the Periode values for opening balance, debit, credit and
	''' balance, followed by debit and credit amounts for each of the 14 periods.
	''' </summary>
	Public Sub SaldenlistenSachkonten(statusBar As Parameter.StatusBarValues)
		Dim RW_Fibu_Container As afibu.RwSachkonten
		Dim RW_Fibu_Konto As afibu.RwFibuKonto
		Dim Sachkonten As Parameter.Sachkonten = New Parameter.Sachkonten
		statusBar.SetTsLabel1("Saldenliste Sachkonten")
		System.Windows.Forms.Application.DoEvents()
		ListeSaldenSachkonten.Clear()

		' Periode is compared as a string, so an empty Periode ends the routine just as a
		' non-positive client number does, and both cases leave the list empty.
		If MandantenNummer <= 0 Or Periode <= "" Then Exit Sub

		Dim Mandant = CType(New addisonbasics.AddBOManager(), _
							  addisonbasics.AddBOManager)(CType(MandantenNummer, Integer))
		' OrElse short-circuits, so GetFibuProject is only called on a client that exists.
		If IsNothing(Mandant) OrElse IsNothing(Mandant.GetFibuProject) Then
			Exit Sub
		End If


		Try
			ListeSaldenSachkonten.Add("Mandant" & Dlm & _
			   "Konto" & Dlm & _
			   "Kurzbezeichnung" & Dlm & _
			   "AB" & Dlm & _
			   "Soll" & Dlm & _
			   "Haben" & Dlm & _
			   "Saldo" & Dlm & _
			   "Art" & Dlm & _
			   "Soll01" & Dlm & _
			   "Haben01" & Dlm & _
			   "Soll02" & Dlm & _
			   "Haben02" & Dlm & _
			   "Soll03" & Dlm & _
			   "Haben03" & Dlm & _
			   "Soll04" & Dlm & _
			   "Haben04" & Dlm & _
			   "Soll05" & Dlm & _
			   "Haben05" & Dlm & _
			   "Soll06" & Dlm & _
			   "Haben06" & Dlm & _
			   "Soll07" & Dlm & _
			   "Haben07" & Dlm & _
			   "Soll08" & Dlm & _
			   "Haben08" & Dlm & _
			   "Soll09" & Dlm & _
			   "Haben09" & Dlm & _
			   "Soll10" & Dlm & _
			   "Haben10" & Dlm & _
			   "Soll11" & Dlm & _
			   "Haben11" & Dlm & _
			   "Soll12" & Dlm & _
			   "Haben12" & Dlm & _
			   "Soll13" & Dlm & _
			   "Haben13" & Dlm & _
			   "Soll14" & Dlm & _
			   "Haben14")

			' A separate AddFibuProjectImp is created and attached here; the project checked above
			' is only used as a guard.
			Dim fibu_pro As New afibu.AddFibuProjectImp()
			fibu_pro.AttachMandantenNr(CType(MandantenNummer, Integer))
			' Only the part before the first "-" is parsed as a date, and its month and year
			' select the fiscal year. A WirtschaftsJahr whose first part is not a valid date
			' throws and ends up in the Catch below.
			Dim steps() As String = Split(WirtschaftsJahr, "-")
			RW_Fibu_Container = fibu_pro.SearchFibuWJ(Month(CDate(steps(0))), Year(CDate(steps(0)))).m_Sachkonten
			' The container is walked with GetFirst and then GetNext until Nothing comes back, so
			' there is exactly one pass over all accounts.
			RW_Fibu_Konto = RW_Fibu_Container.GetFirst
			While Not IsNothing(RW_Fibu_Konto)
				' When SkipSaldenlisten is set, each account number is compared with the first
				' column of every row in DtlSkipSachKonten. A match jumps to NextInWhile, which
				' still advances to the next account, so the loop cannot stall on a skipped
				' account.
				If SkipSaldenlisten = True Then
					Dim dtSkipSachKonten As DataTable = ParameterUsed.DtlSkipSachKonten
					For idx As Integer = 0 To dtSkipSachKonten.Rows.Count - 1
						If RW_Fibu_Konto.m_KontoNr = dtSkipSachKonten.Rows(idx).Item(0) Then
							GoTo NextInWhile
						End If
					Next
				End If

				Sachkonten.KONTO = RW_Fibu_Konto.m_KontoNr
				' Every semicolon in the quoted short description is replaced by
				' ReplaceCharKurzBez; otherwise the text is written quoted but unchanged.
				If SemikolonKurzbez = True Then
					Sachkonten.KURZBEZ = Replace("" & """" & RW_Fibu_Konto.m_Kurzbezeichnung & """" & "", ";", ReplaceCharKurzBez)
				ElseIf SemikolonKurzbez = False Then
					Sachkonten.KURZBEZ = "" & """" & RW_Fibu_Konto.m_Kurzbezeichnung & """" & ""
				End If
				' Periode is converted to Integer and used as the index, so these four values come
				' from that single period only.
				Sachkonten.AB = Convert.ToDouble(RW_Fibu_Konto.m_AB(CType(Periode, Integer)))
				Sachkonten.SOLL = Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(CType(Periode, Integer)))
				Sachkonten.HABEN = Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(CType(Periode, Integer)))
				Sachkonten.SALDO = Convert.ToDouble(RW_Fibu_Konto.m_Saldo(CType(Periode, Integer)))
				Sachkonten.KONTENART = RW_Fibu_Konto.m_Kontenart
				' The loop treats each m_SaldoSoll(n) as a running total and derives the amount
				' for a single period n by subtracting the derived amounts of periods 1 to n-1,
				' rounding each result to two decimals. For example, totals of 100, 250 and 250
				' give SOLL01 = 100, SOLL02 = 250 - 100 = 150 and SOLL03 = 250 - 150 - 100 = 0.
				Sachkonten.SOLL01 = Convert.ToDouble(Math.Round(RW_Fibu_Konto.m_SaldoSoll(1), 2))
				Sachkonten.SOLL02 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(2))) - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL03 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(3))) - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL04 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(4))) - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL05 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(5))) - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL06 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(6))) - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL07 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(7))) - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL08 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(8))) - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL09 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(9))) - Sachkonten.SOLL08 - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL10 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(10))) - Sachkonten.SOLL09 - Sachkonten.SOLL08 - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL11 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(11))) - Sachkonten.SOLL10 - Sachkonten.SOLL09 - Sachkonten.SOLL08 - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL12 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(12))) - Sachkonten.SOLL11 - Sachkonten.SOLL10 - Sachkonten.SOLL09 - Sachkonten.SOLL08 - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL13 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(13))) - Sachkonten.SOLL12 - Sachkonten.SOLL11 - Sachkonten.SOLL10 - Sachkonten.SOLL09 - Sachkonten.SOLL08 - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				Sachkonten.SOLL14 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoSoll(14))) - Sachkonten.SOLL13 - Sachkonten.SOLL12 - Sachkonten.SOLL11 - Sachkonten.SOLL10 - Sachkonten.SOLL09 - Sachkonten.SOLL08 - Sachkonten.SOLL07 - Sachkonten.SOLL06 - Sachkonten.SOLL05 - Sachkonten.SOLL04 - Sachkonten.SOLL03 - Sachkonten.SOLL02 - Sachkonten.SOLL01, 2)
				' Credit amounts per period are derived from the m_SaldoHaben running totals in
				' exactly the same way as the debit amounts above. For example, totals of 40 and
				' 40 give HABEN01 = 40 and HABEN02 = 0.
				Sachkonten.HABEN01 = Convert.ToDouble(Math.Round(RW_Fibu_Konto.m_SaldoHaben(1), 2))
				Sachkonten.HABEN02 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(2))) - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN03 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(3))) - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN04 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(4))) - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN05 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(5))) - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN06 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(6))) - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN07 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(7))) - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN08 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(8))) - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN09 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(9))) - Sachkonten.HABEN08 - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN10 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(10))) - Sachkonten.HABEN09 - Sachkonten.HABEN08 - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN11 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(11))) - Sachkonten.HABEN10 - Sachkonten.HABEN09 - Sachkonten.HABEN08 - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN12 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(12))) - Sachkonten.HABEN11 - Sachkonten.HABEN10 - Sachkonten.HABEN09 - Sachkonten.HABEN08 - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN13 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(13))) - Sachkonten.HABEN12 - Sachkonten.HABEN11 - Sachkonten.HABEN10 - Sachkonten.HABEN09 - Sachkonten.HABEN08 - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)
				Sachkonten.HABEN14 = Math.Round((Convert.ToDouble(RW_Fibu_Konto.m_SaldoHaben(14))) - Sachkonten.HABEN13 - Sachkonten.HABEN12 - Sachkonten.HABEN11 - Sachkonten.HABEN10 - Sachkonten.HABEN09 - Sachkonten.HABEN08 - Sachkonten.HABEN07 - Sachkonten.HABEN06 - Sachkonten.HABEN05 - Sachkonten.HABEN04 - Sachkonten.HABEN03 - Sachkonten.HABEN02 - Sachkonten.HABEN01, 2)

				' An account is left out when its opening balance, debit, credit and balance for
				' the chosen Periode are all zero, even if other periods carry amounts.
				If Sachkonten.AB = 0 And Sachkonten.SOLL = 0 And Sachkonten.HABEN = 0 And Sachkonten.SALDO = 0 Then
				Else
					' The per-period columns alternate debit and credit (SOLL01, HABEN01, SOLL02,
					' ...) to match the header order.
					ListeSaldenSachkonten.Add(MandantenNummer & Dlm & _
						Sachkonten.KONTO & Dlm & _
						Sachkonten.KURZBEZ & Dlm & _
						Sachkonten.AB & Dlm & _
						Sachkonten.SOLL & Dlm & _
						Sachkonten.HABEN & Dlm & _
						Sachkonten.SALDO & Dlm & _
						Sachkonten.KONTENART & Dlm & _
						Sachkonten.SOLL01 & Dlm & _
						Sachkonten.HABEN01 & Dlm & _
						Sachkonten.SOLL02 & Dlm & _
						Sachkonten.HABEN02 & Dlm & _
						Sachkonten.SOLL03 & Dlm & _
						Sachkonten.HABEN03 & Dlm & _
						Sachkonten.SOLL04 & Dlm & _
						Sachkonten.HABEN04 & Dlm & _
						Sachkonten.SOLL05 & Dlm & _
						Sachkonten.HABEN05 & Dlm & _
						Sachkonten.SOLL06 & Dlm & _
						Sachkonten.HABEN06 & Dlm & _
						Sachkonten.SOLL07 & Dlm & _
						Sachkonten.HABEN07 & Dlm & _
						Sachkonten.SOLL08 & Dlm & _
						Sachkonten.HABEN08 & Dlm & _
						Sachkonten.SOLL09 & Dlm & _
						Sachkonten.HABEN09 & Dlm & _
						Sachkonten.SOLL10 & Dlm & _
						Sachkonten.HABEN10 & Dlm & _
						Sachkonten.SOLL11 & Dlm & _
						Sachkonten.HABEN11 & Dlm & _
						Sachkonten.SOLL12 & Dlm & _
						Sachkonten.HABEN12 & Dlm & _
						Sachkonten.SOLL13 & Dlm & _
						Sachkonten.HABEN13 & Dlm & _
						Sachkonten.SOLL14 & Dlm & _
						Sachkonten.HABEN14)
				End If
' Both the skip check and the normal path reach this label, so GetNext runs exactly once per
' account.
NextInWhile:
				RW_Fibu_Konto = RW_Fibu_Container.GetNext
			End While

		Catch ex As Exception
			System.Windows.Forms.MessageBox.Show("Fehler bei Konto: " & CStr(Sachkonten.KONTO))
		End Try
	End Sub

#End Region

End Class
