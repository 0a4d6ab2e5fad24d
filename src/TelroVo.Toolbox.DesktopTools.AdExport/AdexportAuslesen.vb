' Reads the master data of one client (Mandant) from the accounting back end through AddBOManager
' and the afibu fiscal-year objects, and turns it into export records. The caller sets
' MandantenNummer, WirtschaftsJahr, Dlm and the option flags, then calls StammdatenMandant and
' StammdatenSachkonten. Each method clears its own public result list, shows its step name on the
' status bar and pumps the message loop before reading. ListeMandantenstamm gets a typed record.
' ListeSachkonten gets a header line and then one Dlm-separated text row per account. On a failure
' the user sees a message box instead of an exception.
Imports System.Windows.Forms
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports addisonbasics

Partial Public Class AdexportAuslesen

	''' <summary>
	''' Column separator placed between every field of the header and data rows in ListeSachkonten.
	''' </summary>
	Private _Dlm As String

	Public Property Dlm As String
		Get
			Return _Dlm
		End Get
		Set
			_Dlm = Value
		End Set
	End Property

	''' <summary>
	''' Supplies DtlSkipSachKonten, whose first column holds the account numbers that
	''' StammdatenSachkonten leaves out when SkipStammdaten is set.
	''' </summary>
	Public ParameterUsed As New ParameterImport()
	''' <summary>
	''' Zero or a negative value makes both reading methods stop right after clearing their list, so
	''' the list stays empty.
	''' </summary>
	Private _MandantenNummer As Long

	Public Property MandantenNummer As Long
		Get
			Return _MandantenNummer
		End Get
		Set
			_MandantenNummer = Value
		End Set
	End Property


	''' <summary>
	''' Expected as two parts joined by "-". Only the part before the first "-" is parsed with
	''' CDate, and its month and year select the fiscal year in StammdatenSachkonten. Text that
	''' CDate cannot parse throws inside the method's Try, which shows the error message.
	''' </summary>
	Private _WirtschaftsJahr As String

	Public Property WirtschaftsJahr As String
		Get
			Return _WirtschaftsJahr
		End Get
		Set
			_WirtschaftsJahr = Value
		End Set
	End Property


	Private _Periode As String

	Public Property Periode As String
		Get
			Return _Periode
		End Get
		Set
			_Periode = Value
		End Set
	End Property


	Private _PeriodeWJ As String

	Public Property PeriodeWJ As String
		Get
			Return _PeriodeWJ
		End Get
		Set
			_PeriodeWJ = Value
		End Set
	End Property


	''' <summary>
	''' When True, every semicolon in the quoted text columns of an account row is replaced by
	''' ReplaceCharKurzBez. This keeps those texts from adding extra columns when Dlm is a
	''' semicolon.
	''' </summary>
	Private _SemikolonKurzbez As Boolean

	Public Property SemikolonKurzbez As Boolean
		Get
			Return _SemikolonKurzbez
		End Get
		Set
			_SemikolonKurzbez = Value
		End Set
	End Property


	Private _ReplaceCharKurzBez As String

	Public Property ReplaceCharKurzBez As String
		Get
			Return _ReplaceCharKurzBez
		End Get
		Set
			_ReplaceCharKurzBez = Value
		End Set
	End Property


	Private _SemikolonBuchungstext As Boolean

	Public Property SemikolonBuchungstext As Boolean
		Get
			Return _SemikolonBuchungstext
		End Get
		Set
			_SemikolonBuchungstext = Value
		End Set
	End Property


	Private _ReplaceCharBuText As String

	Public Property ReplaceCharBuText As String
		Get
			Return _ReplaceCharBuText
		End Get
		Set
			_ReplaceCharBuText = Value
		End Set
	End Property


	''' <summary>
	''' When True, StammdatenSachkonten drops every account whose number appears in
	''' ParameterUsed.DtlSkipSachKonten.
	''' </summary>
	Private _SkipStammdaten As Boolean

	Public Property SkipStammdaten As Boolean
		Get
			Return _SkipStammdaten
		End Get
		Set
			_SkipStammdaten = Value
		End Set
	End Property


	Private _SkipSaldenlisten As Boolean

	Public Property SkipSaldenlisten As Boolean
		Get
			Return _SkipSaldenlisten
		End Get
		Set
			_SkipSaldenlisten = Value
		End Set
	End Property


	Private _SkipKontenblaetter As Boolean

	Public Property SkipKontenblaetter As Boolean
		Get
			Return _SkipKontenblaetter
		End Get
		Set
			_SkipKontenblaetter = Value
		End Set
	End Property


	Private _SkipOpListen As Boolean

	Public Property SkipOpListen As Boolean
		Get
			Return _SkipOpListen
		End Get
		Set
			_SkipOpListen = Value
		End Set
	End Property


	Private _AusgeziffertVon As Long

	Public Property AusgeziffertVon As Long
		Get
			Return _AusgeziffertVon
		End Get
		Set
			_AusgeziffertVon = Value
		End Set
	End Property


	Private _AusgeziffertBis As Long

	Public Property AusgeziffertBis As Long
		Get
			Return _AusgeziffertBis
		End Get
		Set
			_AusgeziffertBis = Value
		End Set
	End Property


	Private _ExpandVerdichtung As Boolean

	Public Property ExpandVerdichtung As Boolean
		Get
			Return _ExpandVerdichtung
		End Get
		Set
			_ExpandVerdichtung = Value
		End Set
	End Property

	''' <summary>
	''' Builds at most one Mandantenstamm record for MandantenNummer. Address and contact texts come
	''' from the client object, tax office data comes from its tax office object, and ledger
	''' settings come from the last fiscal year of its accounting project.
	''' </summary>
	Public Sub StammdatenMandant(ByVal statusBar As StatusBarValues)
		Dim addmandantenstamm As New Mandantenstamm
		statusBar.SetTsLabel1("Mandantenstamm")
		System.Windows.Forms.Application.DoEvents()
		' Cleared first so that repeated calls never leave an earlier client's record in the list.
		ListeMandantenstamm.Clear()
		addmandantenstamm = Nothing
		addmandantenstamm = New Mandantenstamm
		If Not _MandantenNummer <= 0 Then

			Dim AddBoManager As New addisonbasics.AddBOManager
			Dim Mandant As addisonbasics.AddMandant = AddBoManager.Item(_MandantenNummer)

			If Not IsNothing(Mandant) Then
				' Any other failure drops the whole record and shows a message, so the list
				' stays empty.
				Try
					addmandantenstamm.MandantNummer = Mandant.m_MandantenNr
					' Text fields are wrapped in literal double quotes, so each one reaches the
					' export as a quoted field.
					addmandantenstamm.Name1 = """" + Mandant.m_Name + """"
					addmandantenstamm.Name2 = """" + Mandant.m_Name2 + """"
					addmandantenstamm.Kurzbezeichnung = """" + Mandant.m_Kurzname + """"
					addmandantenstamm.Strasse = """" + Mandant.m_pFirmenMandant.m_Strasse + """"
					addmandantenstamm.Plz = """" + Mandant.m_pFirmenMandant.m_PLZ + """"
					addmandantenstamm.Ort = """" + Mandant.m_pFirmenMandant.m_Ort + """"
					addmandantenstamm.Land = """" + Mandant.m_pFirmenMandant.m_Staat + """"
					addmandantenstamm.PlzPostfach = """" + Mandant.m_pFirmenMandant.m_PLZPostfach + """"
					addmandantenstamm.Postfach = """" + Mandant.m_pFirmenMandant.m_Postfach + """"

					addmandantenstamm.PlzGross = """" + Mandant.m_pFirmenMandant.m_PLZGrossempf + """"
					addmandantenstamm.Tel1Nr = """" + Mandant.m_pFirmenMandant.m_Tel1 + """"
					addmandantenstamm.Tel2Nr = """" + Mandant.m_pFirmenMandant.m_Tel2 + """"
					addmandantenstamm.Fax = """" + Mandant.m_pFirmenMandant.m_Fax + """"
					addmandantenstamm.Mobil = """" + Mandant.m_pFirmenMandant.m_Mobil + """"
					addmandantenstamm.Email = """" + Mandant.m_pFirmenMandant.m_Email + """"
					addmandantenstamm.Url = """" + Mandant.m_pFirmenMandant.m_URL + """"
					addmandantenstamm.UnternehmensGegenstand = """" + Mandant.m_Unternehmensgegenstand + """"
					' Tax office number, tax office name and tax number each have their own Try. A
					' client without them still gets a record, with a field of just two quote
					' characters.
					Try
						addmandantenstamm.FinanzamtNr = """" + Mandant.m_pFinanzamt.m_FAnr + """"
					Catch ex As Exception
						addmandantenstamm.FinanzamtNr = """"""
					End Try

					Try
						addmandantenstamm.FinanzamtName = """" + Mandant.m_pFinanzamt.m_Kurzname + """"
					Catch ex As Exception
						addmandantenstamm.FinanzamtName = """"""
					End Try

					Try
						addmandantenstamm.Steuernummer = """" + Mandant.m_Steuernummer + """"
					Catch ex As Exception
						addmandantenstamm.Steuernummer = """"""
					End Try

					' Ledger settings are filled only when an accounting project exists. They come
					' from GetLastWJ, not from the WirtschaftsJahr property.
					If Not IsNothing(Mandant.GetFibuProject) Then
						Dim ImportFibuProject As afibu.AddFibuProjectImp 'Get project from addison-bof
						ImportFibuProject = New afibu.AddFibuProjectImp
						ImportFibuProject.AttachMandantenNr(_MandantenNummer)
						Dim WJ As afibu.RwFibuWJ = ImportFibuProject.GetLastWJ
						Dim Sachkonten As afibu.RwSachkonten = WJ.m_Sachkonten
						Dim Konto As afibu.RwFibuKonto = Sachkonten.GetFirst
						' If reading any fiscal-year value fails, every ledger field is reset to 0
						' or empty text. The record itself is still added.
						Try
							addmandantenstamm.Kontenrahmen = WJ.m_Kontenrahmen
							' The currency value is turned into text and each "1" in it is swapped
							' for "EUR", so a value of 1 is exported as EUR.
							addmandantenstamm.Hauswaehrung = Replace(CStr(WJ.m_Hauswaehrung), "1", "EUR")
							addmandantenstamm.SvKontoSach = WJ.m_BilanzEroeffnungsKonto
							addmandantenstamm.SvKontoDebitor = WJ.m_BilanzEroeffnungDebitorKonto
							addmandantenstamm.SvKontoKreditor = WJ.m_BilanzEroeffnungKreditorKonto
							addmandantenstamm.DifferenzKontoSach = WJ.m_DifferenzenKonto
							addmandantenstamm.DifferenzKontoDebitor = WJ.m_DifferenzenDebitorKonto
							addmandantenstamm.DifferenzKontoKreditor = WJ.m_DifferenzenKreditorKonto
							' Only the first entry of each collective-account array is exported.
							addmandantenstamm.VerdichtForderungen = WJ.m_VerdichtForderungen(0)
							addmandantenstamm.VerdichtVerbindlichkeiten = WJ.m_VerdichtVerbindlichkeiten(0)
							addmandantenstamm.Versteuerung = WJ.m_Istversteuerer
							' Tax basis codes 0, 1 and 2 become Soll, Ist and Frei. Any other
							' value stays as its digit text.
							If addmandantenstamm.Versteuerung = "0" Then
								addmandantenstamm.Versteuerung = "Soll"
							ElseIf addmandantenstamm.Versteuerung = "1" Then
								addmandantenstamm.Versteuerung = "Ist"
							ElseIf addmandantenstamm.Versteuerung = "2" Then
								addmandantenstamm.Versteuerung = "Frei"
							End If
						Catch ex As Exception
							addmandantenstamm.Kontenrahmen = 0
							addmandantenstamm.Hauswaehrung = ""
							addmandantenstamm.SvKontoSach = 0
							addmandantenstamm.SvKontoDebitor = 0
							addmandantenstamm.SvKontoKreditor = 0
							addmandantenstamm.DifferenzKontoSach = 0
							addmandantenstamm.DifferenzKontoDebitor = 0
							addmandantenstamm.DifferenzKontoKreditor = 0
							addmandantenstamm.VerdichtForderungen = 0
							addmandantenstamm.VerdichtVerbindlichkeiten = 0
							addmandantenstamm.Versteuerung = ""
						End Try

					End If
					' Reached only when no step outside the inner Try blocks threw, so a failed
					' client adds nothing.
					ListeMandantenstamm.Add(addmandantenstamm)
				Catch ex As Exception
					MessageBox.Show("Fehler bei Mandant: " + CStr(_MandantenNummer), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
				End Try
			End If

		End If

	End Sub

	''' <summary>
	''' Writes the general-ledger accounts of the fiscal year chosen by WirtschaftsJahr into
	''' ListeSachkonten as delimited text. Accounts are walked with the GetFirst/GetNext cursor,
	''' skipped accounts are filtered out, and each remaining account becomes one row.
	''' </summary>
	Public Sub StammdatenSachkonten(ByVal statusBar As StatusBarValues)
		Dim KontoBlatt As afibu.RwSachkonten
		Dim Konto As afibu.RwFibuKonto

		Dim WirtschaftsjahrTeile() As String

		' One Sachkonto instance is reused for every account, and each field is overwritten per
		' row. The error message also reads its KONTO, which may still hold the previous account's
		' number if a failure happens before the number is assigned.
		Dim Sachkonto As New TelroVo.Toolbox.DesktopTools.Parameter.Sachkonten
		statusBar.SetTsLabel1("Sachkonten")
		System.Windows.Forms.Application.DoEvents()
		ListeSachkonten.Clear()
		If Not _MandantenNummer <= 0 Then

			Dim AddBoManager As New addisonbasics.AddBOManager
			Dim Mandant As addisonbasics.AddMandant = AddBoManager.Item(_MandantenNummer)

			If Not IsNothing(Mandant) Then
				If Not IsNothing(Mandant.GetFibuProject) Then ' there exists a project ?
					Try
						Dim ImportFibuProject As afibu.AddFibuProjectImp
						ImportFibuProject = New afibu.AddFibuProjectImp
						ImportFibuProject.AttachMandantenNr(_MandantenNummer)

						' For example, "A-B" splits into "A" and "B". Only element 0 is used to
						' find the fiscal year by month and year.
						WirtschaftsjahrTeile = Split(_WirtschaftsJahr, "-")
						Dim FibuWJ As afibu.RwFibuWJ = ImportFibuProject.SearchFibuWJ(Month(CDate(WirtschaftsjahrTeile(0))), Year(CDate(WirtschaftsjahrTeile(0))))
						KontoBlatt = FibuWJ.m_Sachkonten
						Konto = KontoBlatt.GetFirst
						' The header line has 25 columns in the same order as the row built below,
						' so any column change must be made in both places. The SSL columns hold
						' the tax key at the start and end of the fiscal year. "Planzahl_1-12"
						' holds the yearly plan total.
						ListeSachkonten.Add("Mandant" + _Dlm + "Konto" + _Dlm + "Kurzbezeichnung" + _Dlm + "Name1" + _Dlm + "Art" + _Dlm + "SSL-01" + _Dlm + "SSL-12" + _Dlm + "Kost1Pflicht" + _Dlm + "Kost2Pflicht" + _Dlm + "Gesperrt" + _Dlm + "Hinweis" + _Dlm + "Ukto?" + _Dlm + "Planzahl_1-12" + _Dlm + "Planzahl1" + _Dlm + "Planzahl2" + _Dlm + "Planzahl3" + _Dlm + "Planzahl4" + _Dlm + "Planzahl5" + _Dlm + "Planzahl6" + _Dlm + "Planzahl7" + _Dlm + "Planzahl8" + _Dlm + "Planzahl9" + _Dlm + "Planzahl10" + _Dlm + "Planzahl11" + _Dlm + "Planzahl12")
						Do Until IsNothing(Konto)
							If SkipStammdaten Then

								With ParameterUsed.DtlSkipSachKonten
									' Linear scan of the skip table for every account. A match
									' jumps to CloseDo, which still advances the cursor, so the
									' loop does not repeat the same account forever.
									For i As Integer = 0 To .Rows.Count - 1

										If Konto.m_KontoNr = .Rows(i).Item(0) Then
											GoTo CloseDo
										End If
									Next
								End With
							End If

							Sachkonto.Mandant = CStr(_MandantenNummer)
							Sachkonto.KONTO = Konto.m_KontoNr

							If SemikolonKurzbez Then
								Sachkonto.KURZBEZ = Replace("""" + Konto.m_Kurzbezeichnung + """", ";", _ReplaceCharKurzBez)
								Sachkonto.BEZEICHNUNG = Replace("""" + Konto.m_Name + """", ";", _ReplaceCharKurzBez)
								Sachkonto.KONTENART = Replace("""" + Konto.m_Kontenart + """", ";", _ReplaceCharKurzBez)
								' Flag texts are mapped "0" to "Nein" and "1" to "Ja" before
								' quoting. A flag of "1" therefore ends up as "Ja" with its
								' quotes. The semicolon replacement then runs over the whole
								' quoted text.
								Sachkonto.KOST1EiNGABE = Replace("""" + Replace(Konto.m_Kost1EingabePflicht, "0", "Nein").Replace("1", "Ja") + """", ";", _ReplaceCharKurzBez)
								Sachkonto.KOST2EINGABE = Replace("""" + Replace(Konto.m_Kost2EingabePflicht, "0", "Nein").Replace("1", "Ja") + """", ";", _ReplaceCharKurzBez)
								Sachkonto.GESPERRT = Replace("""" + Replace(Konto.m_Gesperrt, "0", "Nein").Replace("1", "Ja") + """", ";", _ReplaceCharKurzBez)
								Sachkonto.HINWEIS = Replace("""" + Konto.m_Hinweis + """", ";", _ReplaceCharKurzBez)
							ElseIf Not SemikolonKurzbez Then
								Sachkonto.KURZBEZ = """" + Konto.m_Kurzbezeichnung + """"
								Sachkonto.BEZEICHNUNG = """" + Konto.m_Name + """"
								Sachkonto.KONTENART = """" + Konto.m_Kontenart + """"
								Sachkonto.KOST1EiNGABE = """" + Replace(Konto.m_Kost1EingabePflicht, "0", "Nein").Replace("1", "Ja") + """"
								Sachkonto.KOST2EINGABE = """" + Replace(Konto.m_Kost2EingabePflicht, "0", "Nein").Replace("1", "Ja") + """"
								Sachkonto.GESPERRT = """" + Replace(Konto.m_Gesperrt, "0", "Nein").Replace("1", "Ja") + """"
								Sachkonto.HINWEIS = """" + Konto.m_Hinweis + """"
							End If
							' The subaccount flag is not subject to the semicolon option. "0"
							' becomes an empty quoted field and "1" becomes Ja.
							Sachkonto.UNTERKONTENJA = """" + Replace(Konto.m_HasUnterkonten, "0", "").Replace("1", "Ja") + """"
							' The tax key is read as it stood on the first and on the last day of
							' the selected fiscal year.
							Sachkonto.STEUERSLBeginnWJ = Konto.m_SteuerSL(FibuWJ.m_Beginn)
							Sachkonto.STEUERSLEndeWJ = Konto.m_SteuerSL(FibuWJ.m_Ende)


							' Each monthly plan figure is requested as a range from one month to
							' the same month. The total uses months 1 to 12.
							Sachkonto.Planzahl1 = Konto.GetPlanzahlVonBis(1, 1)
							Sachkonto.Planzahl2 = Konto.GetPlanzahlVonBis(2, 2)
							Sachkonto.Planzahl3 = Konto.GetPlanzahlVonBis(3, 3)
							Sachkonto.Planzahl4 = Konto.GetPlanzahlVonBis(4, 4)
							Sachkonto.Planzahl5 = Konto.GetPlanzahlVonBis(5, 5)
							Sachkonto.Planzahl6 = Konto.GetPlanzahlVonBis(6, 6)
							Sachkonto.Planzahl7 = Konto.GetPlanzahlVonBis(7, 7)
							Sachkonto.Planzahl8 = Konto.GetPlanzahlVonBis(8, 8)
							Sachkonto.Planzahl9 = Konto.GetPlanzahlVonBis(9, 9)
							Sachkonto.Planzahl10 = Konto.GetPlanzahlVonBis(10, 10)
							Sachkonto.Planzahl11 = Konto.GetPlanzahlVonBis(11, 11)
							Sachkonto.Planzahl12 = Konto.GetPlanzahlVonBis(12, 12)
							Sachkonto.PlanzahlGesamt = Konto.GetPlanzahlVonBis(1, 12)


							' Numbers are converted with CStr, and text fields already carry their
							' quotes. The result is one data line matching the header's 25
							' columns.
							ListeSachkonten.Add(CStr(_MandantenNummer) + _Dlm + CStr(Sachkonto.KONTO) + _Dlm + Sachkonto.KURZBEZ + _Dlm + Sachkonto.BEZEICHNUNG + _Dlm + Sachkonto.KONTENART + _Dlm + Sachkonto.STEUERSLBeginnWJ + _Dlm + Sachkonto.STEUERSLEndeWJ + _Dlm + Sachkonto.KOST1EiNGABE + _Dlm + Sachkonto.KOST2EINGABE + _Dlm + Sachkonto.GESPERRT + _Dlm + Sachkonto.HINWEIS + _Dlm + Sachkonto.UNTERKONTENJA + _Dlm + CStr(Sachkonto.PlanzahlGesamt) + _Dlm + CStr(Sachkonto.Planzahl1) + _Dlm + CStr(Sachkonto.Planzahl2) + _Dlm + CStr(Sachkonto.Planzahl3) + _Dlm + CStr(Sachkonto.Planzahl4) + _Dlm + CStr(Sachkonto.Planzahl5) + _Dlm + CStr(Sachkonto.Planzahl6) + _Dlm + CStr(Sachkonto.Planzahl7) + _Dlm + CStr(Sachkonto.Planzahl8) + _Dlm + CStr(Sachkonto.Planzahl9) + _Dlm + CStr(Sachkonto.Planzahl10) + _Dlm + CStr(Sachkonto.Planzahl11) + _Dlm + CStr(Sachkonto.Planzahl12))
CloseDo:
							Konto = KontoBlatt.GetNext
						Loop
					Catch ex As Exception

						' Any exception ends the whole account loop. The header and the rows
						' already added stay in ListeSachkonten.
						MessageBox.Show("Fehler bei Konto: " + CStr(Sachkonto.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)

					End Try
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Result lists read by the caller after the reading methods run. ListeMandantenstamm holds
	''' typed records, while ListeSachkonten holds finished text lines whose first entry is the
	''' header.
	''' </summary>
	Public ListeMandantenstamm As New List(Of Mandantenstamm)

	Public ListeSachkonten As New List(Of String)
	Public ListeUnterkonten As New List(Of String)
	Public ListeDebitoren As New List(Of String)
	Public ListeKreditoren As New List(Of String)
	Public ListeKontenblattSachkonten As New List(Of String)
	Public ListeKontenblattDebitoren As New List(Of String)
	Public ListeKontenblattKreditoren As New List(Of String)
	Public ListeSaldenSachkonten As New List(Of String)
	Public ListeSaldenDebitoren As New List(Of String)
	Public ListeSaldenKreditoren As New List(Of String)
	Public ListeOpDebitoren As New List(Of String)
	Public ListeOpKreditoren As New List(Of String)
	Public ListeKostenstellen As New List(Of String)
	Public ListeKostentraeger As New List(Of String)
	Public ListePersonalstamm As New List(Of String)
	Public ListeAusgleichOpDebitoren As New List(Of ExporterOP)
	Public ListeAusgleichOpKreditoren As New List(Of ExporterOP)

End Class
