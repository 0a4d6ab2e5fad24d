' Exports the debtor master data of the current client's fiscal year into ListeDebitoren as
' delimited text lines: one header line, then one line per debtor account. StammdatenDebitoren
' attaches a ledger project to MandantenNummer and picks the fiscal year from the first part of
' WirtschaftsJahr. It then walks that year's debtor accounts with GetFirst and GetNext. When
' SkipStammdaten is set, accounts listed in ParameterUsed.DtlSkipDebitoren are left out.
' SemikolonKurzbez decides whether semicolons in the quoted text fields are replaced by
' ReplaceCharKurzBez, and the shared Dlm separates the columns.
Imports afibu
Imports TelroVo.Toolbox.DesktopTools.Parameter

Partial Public Class AdexportAuslesen
#Region "Klassenmodul Variablen"

#End Region

#Region "Stammdaten Debitoren"

	''' <summary>
	''' Nothing is added when MandantenNummer is not positive or when the client or its ledger
	''' project is missing. A setup failure before the header is written also leaves the list empty.
	''' </summary>
	Public Sub StammdatenDebitoren(ByVal statusBar As StatusBarValues)
		' Counter for the skip-table scan only.
		Dim i As Int32

		' One record is reused for every account. Each completed pass assigns every field the row
		' uses, so no value from a finished account reaches the next row.
		Dim DebitorenDaten As New Personenkonten

		statusBar.SetTsLabel1("Debitoren")
		' Lets the status label repaint before the blocking reads start.
		System.Windows.Forms.Application.DoEvents()

		' Each call starts from an empty list, so rows from an earlier run or another client are
		' dropped.
		ListeDebitoren.Clear()

		If MandantenNummer > 0 Then

			' The manager's default indexer looks up the client by number, and the result is
			' checked for Nothing below.
			Dim DebMand As addisonbasics.AddMandant = (New addisonbasics.AddBOManager())(CInt(MandantenNummer))

			If Not IsNothing(DebMand) AndAlso Not IsNothing(DebMand.GetFibuProject) Then

				Try

					Dim AddFibuProject As AddFibuProjectImp = New AddFibuProjectImp
					Dim Debitorkonten As RwDebitorkonten
					Dim _fibukonto As RwFibuKonto

					' The client is attached before the search, so the fiscal year is looked up in
					' this client's data.
					AddFibuProject.AttachMandantenNr(CInt(MandantenNummer))

					' Only the part before the first "-" is used below. It must parse with CDate
					' under the current culture, and its month and year pick the fiscal year. A
					' parse failure lands in the outer Catch before the header is added.
					Dim WjahrArr As String() = Split(WirtschaftsJahr, "-")

					Debitorkonten = AddFibuProject.SearchFibuWJ(DateAndTime.Month(CDate(WjahrArr(0))), DateAndTime.Year(CDate(WjahrArr(0)))).m_Debitorkonten
					' GetFirst starts the cursor. GetNext moves it on and returns Nothing after
					' the last account, which ends the loop.
					_fibukonto = Debitorkonten.GetFirst

					' The header has 74 columns, and their order must match the row built at the
					' end of the loop. It is added even when the fiscal year has no debtor
					' accounts.
					ListeDebitoren.Add("Mandant" & Dlm & "Konto" & Dlm & "Kurzbezeichnung" & Dlm & "Name1" & Dlm & "Name2" & Dlm & "Name3" & Dlm & "Strasse" & Dlm & "Plz" & Dlm & "Ort" & Dlm & "Land" & Dlm & "Ansprechpartner" & Dlm & "Anrede" & Dlm & "Briefanrede" & Dlm & "Grussformel" & Dlm & "PlzPostfach" & Dlm & "Postfach" & Dlm & "PlzGross" & Dlm & "Branche" & Dlm & "Tel1" & Dlm & "Tel2" & Dlm & "Mobil" & Dlm & "Fax" & Dlm & "DFUE" & Dlm & "Email" & Dlm & "Url" & Dlm & "UstID" & Dlm & "Bank1" & Dlm & "Iban1" & Dlm & "Swift1" & Dlm & "Bank2" & Dlm & "Iban2" & Dlm & "Swift2" & Dlm & "Bank3" & Dlm & "Iban3" & Dlm & "Swift3" & Dlm & "Bank4" & Dlm & "Iban4" & Dlm & "Swift4" & Dlm & "Bank5" & Dlm & "Iban5" & Dlm & "Swift5" & Dlm & "Bank6" & Dlm & "Iban6" & Dlm & "Swift6" & Dlm & "Verdichtung" & Dlm & "Kontierhilfe" & Dlm & "SSL" & Dlm & "Buchungstext" & Dlm & "Steuernummer" & Dlm & "Zahlungsart" & Dlm & "Mahnbar" & Dlm & "Mischkonto" & Dlm & "Diverses" & Dlm & "Sprache" & Dlm & "Kundennummer" & Dlm & "Kreditlimit" & Dlm & "Vers.Nr." & Dlm & "Versicherung" & Dlm & "BetragVers." & Dlm & "SortierSL1" & Dlm & "SortierSL2" & Dlm & "SortierSL3" & Dlm & "Kost1Pflicht" & Dlm & "Kost2Pflicht" & Dlm & "VerbandNr" & Dlm & "Verband" & Dlm & "MitgliedsNr" & Dlm & "Gesperrt" & Dlm & "Hinweis" & Dlm & "FF1" & Dlm & "FF2" & Dlm & "FF3" & Dlm & "FF4" & Dlm & "FF5")

					' Each iteration calls GetNext exactly once, either in the skip branch or
					' after the inner Try. Without that call the same account would repeat
					' forever.
					Do While Not IsNothing(_fibukonto)

						' An error for one account shows a message and drops only that account's
						' row. The loop then continues with the next account.
						Try

						If SkipStammdaten Then

							Dim DtlSkipRows As DataTable = Me.ParameterUsed.DtlSkipDebitoren

							' The account number is compared with column 0 of each skip row. The
							' first match advances the cursor, and Continue Do jumps past the
							' GetNext at the end, so the cursor moves only once.
							For i = 0 To DtlSkipRows.Rows.Count - 1
								If _fibukonto.m_KontoNr = DtlSkipRows.Rows(i).Item(0) Then
									_fibukonto = Debitorkonten.GetNext
									Continue Do
								End If
							Next

						End If

						' Set before the text fields so the error message below names this
						' account. If a failure happens earlier, the previous account's number is
						' shown instead.
						DebitorenDaten.KONTO = _fibukonto.m_KontoNr

						' With the flag set, each text field is wrapped in quotes first and then
						' any semicolon is replaced, so the wrapping quotes survive. Example: a
						' short description A;B with a replacement character of "," becomes "A,B"
						' including the quotes.
						If SemikolonKurzbez Then
							DebitorenDaten.KURZBEZ = Replace("""" & _fibukonto.m_Kurzbezeichnung & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.BEZEICHNUNG = Replace("""" & _fibukonto.m_Name & """", ";", ReplaceCharKurzBez)

							Try
								' If the GetGP read for the second or third name line fails, the
								' text AutoAnlage-Exporter is written instead and the row
								' continues. The other GetGP reads have no such guard, so their
								' failures go to the per-account Catch.
								DebitorenDaten.BEZEICHNUNG2 = Replace("""" & _fibukonto.GetGP.m_Name2 & """", ";", ReplaceCharKurzBez)
							Catch ex As Exception
								DebitorenDaten.BEZEICHNUNG2 = "AutoAnlage-Exporter"
							End Try

							Try
								DebitorenDaten.BEZEICHNUNG3 = Replace("""" & _fibukonto.GetGP.m_Name3 & """", ";", ReplaceCharKurzBez)
							Catch ex As Exception
								DebitorenDaten.BEZEICHNUNG3 = "AutoAnlage-Exporter"
							End Try

							DebitorenDaten.ANSPRECHPARTNER = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Ansprechpartner & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.ANREDE = Replace("""" & _fibukonto.GetGP.m_Anrede & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.BRIEFANREDE = Replace("""" & _fibukonto.GetGP.m_Briefanrede & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.GRUSSFORMEL = Replace("""" & _fibukonto.GetGP.m_Grussformel & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.STRASSE = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Strasse & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.ORT = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Ort & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.TELEFON1 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Telefon(1) & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.TELEFON2 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Telefon(2) & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.MOBIL = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Autotelefon & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.TELEFAX = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Fax & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.DFUE = Replace("""" & _fibukonto.m_pPersonenKontoData.m_DFUE & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.EMAIL = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Email & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.WEBADRESSE = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Webadresse & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.USTID = Replace("""" & _fibukonto.m_pPersonenKontoData.m_USTID & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.STEUERNUMMER = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Steuernummer & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.BRANCHE = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Branche & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.LAND = Replace("""" & _fibukonto.GetGP.m_Staat & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.KUNDENNUMMER = Replace("""" & _fibukonto.m_pPersonenKontoData.m_Kundennummer & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.BUCHUNGSTEXT = Replace(_fibukonto.m_pPersonenKontoData.m_BuchungstextVorschlag, ";", ReplaceCharKurzBez)
							DebitorenDaten.VERSICHERUNGSNR = Replace("""" & _fibukonto.m_VersicherungsNr & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.VERSICHERUNG = Replace("""" & _fibukonto.m_NameVersicherer & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.PLZPOSTFACH = Replace("""" & _fibukonto.GetGP.m_PLZPostfach & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.PLZ_GROSS = Replace("""" & _fibukonto.GetGP.m_PLZGrossempf & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.POSTFACH = Replace("""" & _fibukonto.GetGP.m_Postfach & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.VERBANDSNR = Replace("""" & _fibukonto.m_VerbandsNr & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.VERBAND = Replace("""" & _fibukonto.m_Verband & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.MITGLIEDSNR = Replace("""" & _fibukonto.m_MitgliedsNr & """", ";", ReplaceCharKurzBez)
							' In the flag's text form, "0" is replaced by Nein and then "1" by Ja.
							' Example: 1 passes the first Replace unchanged, becomes Ja, and is
							' written as "Ja" with quotes.
							DebitorenDaten.GESPERRT = Replace("""" & Replace(CStr(_fibukonto.m_Gesperrt), "0", "Nein").Replace("1", "Ja") & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.HINWEIS = Replace("""" & _fibukonto.m_Hinweis & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.FREIESFELD1 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld1 & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.FREIESFELD2 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld2 & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.FREIESFELD3 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld3 & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.FREIESFELD4 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld4 & """", ";", ReplaceCharKurzBez)
							DebitorenDaten.FREIESFELD5 = Replace("""" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld5 & """", ";", ReplaceCharKurzBez)

						ElseIf Not SemikolonKurzbez Then
							DebitorenDaten.KURZBEZ = """" & _fibukonto.m_Kurzbezeichnung & """"
							DebitorenDaten.BEZEICHNUNG = """" & _fibukonto.m_Name & """"

							Try
								DebitorenDaten.BEZEICHNUNG2 = """" & _fibukonto.GetGP.m_Name2 & """"
							Catch ex As Exception
								DebitorenDaten.BEZEICHNUNG2 = "AutoAnlage-Exporter"
							End Try

							Try
								DebitorenDaten.BEZEICHNUNG3 = """" & _fibukonto.GetGP.m_Name3 & """"
							Catch ex As Exception
								DebitorenDaten.BEZEICHNUNG3 = "AutoAnlage-Exporter"
							End Try

							DebitorenDaten.ANSPRECHPARTNER = """" & _fibukonto.m_pPersonenKontoData.m_Ansprechpartner & """"
							DebitorenDaten.ANREDE = """" & _fibukonto.GetGP.m_Anrede & """"
							DebitorenDaten.BRIEFANREDE = """" & _fibukonto.GetGP.m_Briefanrede & """"
							DebitorenDaten.GRUSSFORMEL = """" & _fibukonto.GetGP.m_Grussformel & """"
							DebitorenDaten.STRASSE = """" & _fibukonto.m_pPersonenKontoData.m_Strasse & """"
							DebitorenDaten.ORT = """" & _fibukonto.m_pPersonenKontoData.m_Ort & """"
							DebitorenDaten.TELEFON1 = """" & _fibukonto.m_pPersonenKontoData.m_Telefon(1) & """"
							DebitorenDaten.TELEFON2 = """" & _fibukonto.m_pPersonenKontoData.m_Telefon(2) & """"
							DebitorenDaten.MOBIL = """" & _fibukonto.m_pPersonenKontoData.m_Autotelefon & """"
							DebitorenDaten.TELEFAX = """" & _fibukonto.m_pPersonenKontoData.m_Fax & """"
							DebitorenDaten.DFUE = """" & _fibukonto.m_pPersonenKontoData.m_DFUE & """"
							DebitorenDaten.EMAIL = """" & _fibukonto.m_pPersonenKontoData.m_Email & """"
							DebitorenDaten.WEBADRESSE = """" & _fibukonto.m_pPersonenKontoData.m_Webadresse & """"
							DebitorenDaten.USTID = """" & _fibukonto.m_pPersonenKontoData.m_USTID & """"
							DebitorenDaten.STEUERNUMMER = """" & _fibukonto.m_pPersonenKontoData.m_Steuernummer & """"
							DebitorenDaten.BRANCHE = """" & _fibukonto.m_pPersonenKontoData.m_Branche & """"
							DebitorenDaten.LAND = """" & _fibukonto.GetGP.m_Staat & """"
							DebitorenDaten.KUNDENNUMMER = """" & _fibukonto.m_pPersonenKontoData.m_Kundennummer & """"
							DebitorenDaten.BUCHUNGSTEXT = """" & _fibukonto.m_pPersonenKontoData.m_BuchungstextVorschlag & """"
							DebitorenDaten.VERSICHERUNGSNR = """" & _fibukonto.m_VersicherungsNr & """"
							DebitorenDaten.VERSICHERUNG = """" & _fibukonto.m_NameVersicherer & """"
							DebitorenDaten.PLZPOSTFACH = """" & _fibukonto.GetGP.m_PLZPostfach & """"
							DebitorenDaten.PLZ_GROSS = """" & _fibukonto.GetGP.m_PLZGrossempf & """"
							DebitorenDaten.POSTFACH = """" & _fibukonto.GetGP.m_Postfach & """"
							DebitorenDaten.VERBANDSNR = """" & _fibukonto.m_VerbandsNr & """"
							DebitorenDaten.VERBAND = """" & _fibukonto.m_Verband & """"
							DebitorenDaten.MITGLIEDSNR = """" & _fibukonto.m_MitgliedsNr & """"
							DebitorenDaten.GESPERRT = """" & Replace(CStr(_fibukonto.m_Gesperrt), "0", "Nein").Replace("1", "Ja") & """"
							DebitorenDaten.HINWEIS = """" & _fibukonto.m_Hinweis & """"
							DebitorenDaten.FREIESFELD1 = """" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld1 & """"
							DebitorenDaten.FREIESFELD2 = """" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld2 & """"
							DebitorenDaten.FREIESFELD3 = """" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld3 & """"
							DebitorenDaten.FREIESFELD4 = """" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld4 & """"
							DebitorenDaten.FREIESFELD5 = """" & _fibukonto.m_pPersonenKontoData.m_FreiesFeld5 & """"

						End If

						' From here on, fields are set the same way for both settings of
						' SemikolonKurzbez: they are not quoted and no semicolon is replaced.
						DebitorenDaten.PLZ = _fibukonto.m_pPersonenKontoData.m_PLZ
						' Bank slots 1 to 6 are read by index, and all six are exported for every
						' account.
						DebitorenDaten.BANKNAME1 = _fibukonto.m_pPersonenKontoData.m_Bankname(1)
						DebitorenDaten.IBAN1 = _fibukonto.m_pPersonenKontoData.m_IBAN(1)
						DebitorenDaten.SWIFT1 = _fibukonto.m_pPersonenKontoData.m_SWIFT(1)
						DebitorenDaten.BANKNAME2 = _fibukonto.m_pPersonenKontoData.m_Bankname(2)
						DebitorenDaten.IBAN2 = _fibukonto.m_pPersonenKontoData.m_IBAN(2)
						DebitorenDaten.SWIFT2 = _fibukonto.m_pPersonenKontoData.m_SWIFT(2)
						DebitorenDaten.BANKNAME3 = _fibukonto.m_pPersonenKontoData.m_Bankname(3)
						DebitorenDaten.IBAN3 = _fibukonto.m_pPersonenKontoData.m_IBAN(3)
						DebitorenDaten.SWIFT3 = _fibukonto.m_pPersonenKontoData.m_SWIFT(3)
						DebitorenDaten.BANKNAME4 = _fibukonto.m_pPersonenKontoData.m_Bankname(4)
						DebitorenDaten.IBAN4 = _fibukonto.m_pPersonenKontoData.m_IBAN(4)
						DebitorenDaten.SWIFT4 = _fibukonto.m_pPersonenKontoData.m_SWIFT(4)
						DebitorenDaten.BANKNAME5 = _fibukonto.m_pPersonenKontoData.m_Bankname(5)
						DebitorenDaten.IBAN5 = _fibukonto.m_pPersonenKontoData.m_IBAN(5)
						DebitorenDaten.SWIFT5 = _fibukonto.m_pPersonenKontoData.m_SWIFT(5)
						DebitorenDaten.BANKNAME6 = _fibukonto.m_pPersonenKontoData.m_Bankname(6)
						DebitorenDaten.IBAN6 = _fibukonto.m_pPersonenKontoData.m_IBAN(6)
						DebitorenDaten.SWIFT6 = _fibukonto.m_pPersonenKontoData.m_SWIFT(6)
						DebitorenDaten.VERDICHTKONTO = _fibukonto.m_pPersonenKontoData.m_VerdichtungsKontp
						DebitorenDaten.ZAHLUNGSART = _fibukonto.m_pPersonenKontoData.m_Zahlungsart
						' Here "1" is replaced before "0", the reverse of the Gesperrt mapping.
						' For the values 0 and 1 both orders give the same result.
						DebitorenDaten.MAHNKONTO = Replace(CStr(_fibukonto.m_pPersonenKontoData.m_KontoMahnen), "1", "Ja").Replace("0", "Nein")

						DebitorenDaten.MISCHKONTO = CBool(_fibukonto.m_pPersonenKontoData.m_MischKonto)
						DebitorenDaten.DIVERSES = CStr(_fibukonto.m_pPersonenKontoData.m_DiversesKonto)
						DebitorenDaten.SPRACHSCHLUESSEL = CStr(_fibukonto.m_pPersonenKontoData.m_Sprachschluessel)
						' Format applies the current culture's separators. Example: 1234.5 becomes
						' 1.234,50 under a German culture and 1,234.50 under an English one.
						DebitorenDaten.KREDITLIMIT = Format(_fibukonto.m_Kreditlimit, "#,##0.00")
						DebitorenDaten.KREDITLIMITVERSICHERT = Format(_fibukonto.m_KreditlimitVersichert, "#,##0.00")
						DebitorenDaten.SORTSL1 = _fibukonto.m_pPersonenKontoData.m_Sortierschluessel(1)
						DebitorenDaten.SORTSL2 = _fibukonto.m_pPersonenKontoData.m_Sortierschluessel(2)
						DebitorenDaten.SORTSL3 = _fibukonto.m_pPersonenKontoData.m_Sortierschluessel(3)
						' Quoted regardless of SemikolonKurzbez. 0 becomes "Nein" and 1 becomes
						' "Ja".
						DebitorenDaten.KOST1EiNGABE = """" & Replace(CStr(_fibukonto.m_Kost1EingabePflicht), "0", "Nein").Replace("1", "Ja") & """"
						DebitorenDaten.KOST2EINGABE = """" & Replace(CStr(_fibukonto.m_Kost2EingabePflicht), "0", "Nein").Replace("1", "Ja") & """"
						DebitorenDaten.STEUERSL = _fibukonto.m_pPersonenKontoData.m_Steuerschluessel
						DebitorenDaten.KONTIERHILFE = _fibukonto.m_pPersonenKontoData.m_Kontierungshilfe

						' One line with the 74 values in header order: the client number first,
						' then the account fields.
						ListeDebitoren.Add(MandantenNummer & Dlm & DebitorenDaten.KONTO & Dlm & DebitorenDaten.KURZBEZ & Dlm & DebitorenDaten.BEZEICHNUNG & Dlm & DebitorenDaten.BEZEICHNUNG2 & Dlm & DebitorenDaten.BEZEICHNUNG3 & Dlm & DebitorenDaten.STRASSE & Dlm & DebitorenDaten.PLZ & Dlm & DebitorenDaten.ORT & Dlm & DebitorenDaten.LAND & Dlm & DebitorenDaten.ANSPRECHPARTNER & Dlm & DebitorenDaten.ANREDE & Dlm & DebitorenDaten.BRIEFANREDE & Dlm & DebitorenDaten.GRUSSFORMEL & Dlm & DebitorenDaten.PLZPOSTFACH & Dlm & DebitorenDaten.POSTFACH & Dlm & DebitorenDaten.PLZ_GROSS & Dlm & DebitorenDaten.BRANCHE & Dlm & DebitorenDaten.TELEFON1 & Dlm & DebitorenDaten.TELEFON2 & Dlm & DebitorenDaten.MOBIL & Dlm & DebitorenDaten.TELEFAX & Dlm & DebitorenDaten.DFUE & Dlm & DebitorenDaten.EMAIL & Dlm & DebitorenDaten.WEBADRESSE & Dlm & DebitorenDaten.USTID & Dlm & DebitorenDaten.BANKNAME1 & Dlm & DebitorenDaten.IBAN1 & Dlm & DebitorenDaten.SWIFT1 & Dlm & DebitorenDaten.BANKNAME2 & Dlm & DebitorenDaten.IBAN2 & Dlm & DebitorenDaten.SWIFT2 & Dlm & DebitorenDaten.BANKNAME3 & Dlm & DebitorenDaten.IBAN3 & Dlm & DebitorenDaten.SWIFT3 & Dlm & DebitorenDaten.BANKNAME4 & Dlm & DebitorenDaten.IBAN4 & Dlm & DebitorenDaten.SWIFT4 & Dlm & DebitorenDaten.BANKNAME5 & Dlm & DebitorenDaten.IBAN5 & Dlm & DebitorenDaten.SWIFT5 & Dlm & DebitorenDaten.BANKNAME6 & Dlm & DebitorenDaten.IBAN6 & Dlm & DebitorenDaten.SWIFT6 & Dlm & DebitorenDaten.VERDICHTKONTO & Dlm & DebitorenDaten.KONTIERHILFE & Dlm & DebitorenDaten.STEUERSL & Dlm & DebitorenDaten.BUCHUNGSTEXT & Dlm & DebitorenDaten.STEUERNUMMER & Dlm & DebitorenDaten.ZAHLUNGSART & Dlm & DebitorenDaten.MAHNKONTO & Dlm & DebitorenDaten.MISCHKONTO & Dlm & DebitorenDaten.DIVERSES & Dlm & DebitorenDaten.SPRACHSCHLUESSEL & Dlm & DebitorenDaten.KUNDENNUMMER & Dlm & DebitorenDaten.KREDITLIMIT & Dlm & DebitorenDaten.VERSICHERUNGSNR & Dlm & DebitorenDaten.VERSICHERUNG & Dlm & DebitorenDaten.KREDITLIMITVERSICHERT & Dlm & DebitorenDaten.SORTSL1 & Dlm & DebitorenDaten.SORTSL2 & Dlm & DebitorenDaten.SORTSL3 & Dlm & DebitorenDaten.KOST1EiNGABE & Dlm & DebitorenDaten.KOST2EINGABE & Dlm & DebitorenDaten.VERBANDSNR & Dlm & DebitorenDaten.VERBAND & Dlm & DebitorenDaten.MITGLIEDSNR & Dlm & DebitorenDaten.GESPERRT & Dlm & DebitorenDaten.HINWEIS & Dlm & DebitorenDaten.FREIESFELD1 & Dlm & DebitorenDaten.FREIESFELD2 & Dlm & DebitorenDaten.FREIESFELD3 & Dlm & DebitorenDaten.FREIESFELD4 & Dlm & DebitorenDaten.FREIESFELD5)

						Catch ex As Exception

							' Shows the client and the account number last stored in
							' DebitorenDaten. Execution then continues at GetNext.
							MessageBox.Show("Fehler bei Konto: Mandant: " & MandantenNummer & " - " & DebitorenDaten.KONTO, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)

						End Try

						' Reached after a processed account and after a caught error. It is not
						' reached for skipped accounts, which have already advanced.
						_fibukonto = Debitorkonten.GetNext

					Loop

				Catch ex As Exception

					' Reached for failures outside the per-account Try, such as the date parse,
					' SearchFibuWJ, GetFirst or GetNext. It ends the export, and the header and
					' rows added so far stay in the list.
					MessageBox.Show("Fehler bei Konto: Mandant: " & MandantenNummer & " - " & DebitorenDaten.KONTO, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)

				End Try

			End If

		End If

	End Sub

#End Region


End Class
