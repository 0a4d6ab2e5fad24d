' Builds semicolon-style export lines for the accounting data read from the afibu library: one
' function turns a single account-sheet entry of a creditor account into a row, and two parallel
' routines walk every debtor or creditor account of the last fiscal year and emit one row per open
' item. All three write into lists shared across the partial class (ListeKontenblattKreditoren,
' ListeOpDebitoren, ListeOpKreditoren) and read shared settings such as MandantenNummer, the
' delimiter Dlm and the semicolon flags with their replacement characters. Rows are built by plain
' string concatenation, so the order of fields in each Add call is the column order of the export.
' The two open-item routines clear their list first, write a header row, then append data rows,
' and update the status bar as they go.
Imports TelroVo.Toolbox.DesktopTools.Parameter

Imports addisonbasics
Imports afibu


Partial Public Class AdexportAuslesen

#Region "Deklaration Listen/Performance"


#End Region

#Region "Kontenblaetter Kreditoren"

       ''' <summary>
       ''' Maps one account-sheet entry into a Kontenblaetter object, appends its delimited row to
       ''' ListeKontenblattKreditoren and returns the object; the caller gets both effects from one
       ''' call, so calling it twice for the same entry writes the row twice. Without an As clause
       ''' the return type is Object.
       ''' </summary>
       Private Function KontenblattNormalKreditoren(kontenblatt As afibu.RwKontenblatt, ByVal Kost1 As String)
           Dim buchung As New Kontenblaetter()

           ' CLng raises an exception for an account number that cannot be converted, so a bad
           ' entry stops before anything is added to the list.
           buchung.KONTO = CLng(kontenblatt.m_Konto)

           buchung.BUCHUNGSKREIS = kontenblatt.m_Buchungskreis
           buchung.BUCHUNGSSL = kontenblatt.m_Buchungsschluessel
           buchung.BELEGDATUM = kontenblatt.m_BelegDatum.ToString("dd.MM.yyyy")
           ' Only leading spaces are trimmed; the quotes keep the document number as text in the
           ' export, so leading zeros survive when it is opened in a spreadsheet.
           buchung.BELEGNR = """" & LTrim(kontenblatt.m_BelegNr) & """"
           buchung.BUCHSTEUERSL = kontenblatt.m_Steuerschluessel
           buchung.GEGENKONTO = kontenblatt.m_Gegenkonto
           buchung.BETRAG = kontenblatt.m_Betrag

           If SemikolonBuchungstext = True Then
               ' The quotes are added first and then only semicolons are replaced, so the
               ' surrounding quotes stay intact while semicolons inside the text cannot split the
               ' row into extra columns.
               buchung.BUCHUNGSTEXT = Replace("""" & kontenblatt.m_Buchungstext & """", ";", ReplaceCharBuText)
           ElseIf SemikolonBuchungstext = False Then
               buchung.BUCHUNGSTEXT = """" & kontenblatt.m_Buchungstext & """"
           End If

           buchung.KOST1 = kontenblatt.m_Kost1
           buchung.KOST2 = kontenblatt.m_Kost2
           buchung.KOSTMENGE = kontenblatt.m_Menge
           buchung.BELEGNR2 = """" & LTrim(kontenblatt.m_BelegNr2) & """"
           buchung.BUCHUNGSDATUM = kontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy")
           ' The booking date was just formatted as dd.MM.yyyy, so skipping the first three
           ' characters (day and dot) and taking seven leaves MM.yyyy, the month and year.
           ' BUCHUNGSDATUM itself is not written to the row; only this period is.
           buchung.Periode = buchung.BUCHUNGSDATUM.Substring(3, 7)
           buchung.ErfassungsDatum = kontenblatt.m_Erfassungsdatum.ToString("dd.MM.yyyy")
           ' A date that formats to 30.12.1899 is blanked, so an unset date is exported as an
           ' empty field instead of that value. The same replacement follows each of the other
           ' optional dates below.
           buchung.ErfassungsDatum = Replace(buchung.ErfassungsDatum, "30.12.1899", "")
           buchung.ErfasstVon = kontenblatt.m_ErfasstVon
           buchung.AenderungsDatum = kontenblatt.m_GeaendertAm.ToString("dd.MM.yyyy")
           buchung.AenderungsDatum = Replace(buchung.AenderungsDatum, "30.12.1899", "")
           buchung.GeaendertVon = kontenblatt.m_GeaendertVon
           buchung.FALLART_13b = kontenblatt.m_13bFallart
           buchung.BuchungsJahr = kontenblatt.m_Buchungsjahr
           buchung.BuchungsMonat = kontenblatt.m_Buchungsmonat
           buchung.JournalSeite = kontenblatt.m_JournalSeite
           buchung.KOSTLEISTUNGSDATUM = kontenblatt.m_KostLeistungsDatum.ToString("dd.MM.yyyy")
           buchung.KOSTLEISTUNGSDATUM = Replace(buchung.KOSTLEISTUNGSDATUM, "30.12.1899", "")
           buchung.WAEHRUNGSID = kontenblatt.m_WaehrungID
           buchung.WaehrungKuerzel = kontenblatt.m_WaehrungKuerzel
           buchung.WKURS = kontenblatt.m_Kurs
           ' Formatted with thousands grouping and two decimals under the current culture, e.g.
           ' 1234.5 becomes 1.234,50 with German settings or 1,234.50 with English ones.
           buchung.TransaktionsBetrag = Format((kontenblatt.m_TransaktionsBetrag), "#,##0.00")
           buchung.VORANMELDUNGSZEITRAUM = kontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy")
           buchung.VORANMELDUNGSZEITRAUM = Replace(buchung.VORANMELDUNGSZEITRAUM, "30.12.1899", "")
           buchung.LEISTUNGSDATUM = kontenblatt.m_LeistungsDatum.ToString("dd.MM.yyyy")
           buchung.LEISTUNGSDATUM = Replace(buchung.LEISTUNGSDATUM, "30.12.1899", "")
           buchung.BELEGLINK = kontenblatt.m_BelegLink
           ' The five free fields are the values GetBuchung returns for 1 to 5, each wrapped in
           ' quotes like the other text columns.
           buchung.BU_FREIESFELD1 = """" & kontenblatt.GetBuchung(1) & """"
           buchung.BU_FREIESFELD2 = """" & kontenblatt.GetBuchung(2) & """"
           buchung.BU_FREIESFELD3 = """" & kontenblatt.GetBuchung(3) & """"
           buchung.BU_FREIESFELD4 = """" & kontenblatt.GetBuchung(4) & """"
           buchung.BU_FREIESFELD5 = """" & kontenblatt.GetBuchung(5) & """"
           buchung.BuchungsId = kontenblatt.GetBuchung.m_BuchungsId


           ' The row starts with the client number followed by the fields in this exact order; any
           ' export reader that depends on column positions breaks if fields are added or
           ' reordered here. No header row is written for this list by this function.
           ListeKontenblattKreditoren.Add(MandantenNummer & Dlm & buchung.KONTO & Dlm & buchung.BUCHUNGSKREIS & Dlm & buchung.BUCHUNGSSL & Dlm & buchung.BELEGDATUM & Dlm & buchung.BELEGNR & Dlm & buchung.BUCHSTEUERSL & Dlm & buchung.GEGENKONTO & Dlm & buchung.BETRAG & Dlm & buchung.BUCHUNGSTEXT & Dlm & buchung.KOST1 & Dlm & buchung.KOST2 & Dlm & buchung.KOSTMENGE & Dlm & buchung.BELEGNR2 & Dlm & buchung.Periode & Dlm & buchung.ErfassungsDatum & Dlm & buchung.ErfasstVon & Dlm & buchung.AenderungsDatum & Dlm & buchung.GeaendertVon & Dlm & buchung.FALLART_13b & Dlm & buchung.BuchungsJahr & Dlm & buchung.BuchungsMonat & Dlm & buchung.JournalSeite & Dlm & buchung.KOSTLEISTUNGSDATUM & Dlm & buchung.WAEHRUNGSID & Dlm & buchung.WaehrungKuerzel & Dlm & buchung.WKURS & Dlm & buchung.TransaktionsBetrag & Dlm & buchung.VORANMELDUNGSZEITRAUM & Dlm & buchung.LEISTUNGSDATUM & Dlm & buchung.BELEGLINK & Dlm & buchung.BU_FREIESFELD1 & Dlm & buchung.BU_FREIESFELD2 & Dlm & buchung.BU_FREIESFELD3 & Dlm & buchung.BU_FREIESFELD4 & Dlm & buchung.BU_FREIESFELD5 & Dlm & buchung.BuchungsId)
           Return buchung
       End Function

#End Region

#Region "OP Debitoren"

	''' <summary>
	''' Rebuilds ListeOpDebitoren from scratch: header row first, then one row per open item of each
	''' debtor account in the last fiscal year. If MandantenNummer is zero or negative, or the
	''' client or its fibu project is not found, the list stays empty without even a header.
	''' </summary>
	Public Sub OpDebitoren(ByVal statusBar As StatusBarValues)

		Dim personenkonto As New Personenkonten()

		Dim debitor As afibu.RwFibuKonto
		Dim op As New OffenePosten()

		statusBar.SetTsLabel1("OP-Debitoren")
		' DoEvents lets the form repaint the new label text before the long read starts.
		System.Windows.Forms.Application.DoEvents()


		ListeOpDebitoren.Clear()


		' The client and project lookups only decide whether reading happens; the data itself is
		' read through a new AddFibuProjectImp attached by client number below.
		If MandantenNummer > 0 Then

			Dim mand As addisonbasics.AddMandant

			Dim mb As New addisonbasics.AddBOManager

			mand = mb.GetMandant(MandantenNummer)

			If Not IsNothing(mand) Then

				If Not IsNothing(mand.GetFibuProject) Then

					' Any exception ends the whole read with a message naming the account last
					' assigned to KONTO. Lines added until then stay in the list, and the status
					' label after the block is still reset.
					Try
                           ' The header has 26 columns and matches the 26 fields of each data row;
                           ' both must change together.
                           ListeOpDebitoren.Add("Mandant" & Dlm & "Konto" & Dlm & "Kurzbezeichnung" & Dlm & "Belegdatum" & Dlm & "BelegNr.1" & Dlm & "BelegNr.2" & Dlm & "Fälligkeit" & Dlm & "Ggkto" & Dlm & "Betrag" & Dlm & "Text" & Dlm & "Kost1" & Dlm & "Kost2" & Dlm & "Mahnstufe" & Dlm & "Mahndatum 1" & Dlm & "Mahndatum 2" & Dlm & "Mahndatum 3" & Dlm & "Mahnstatus" & Dlm & "Mahnsperre" & Dlm & "Steuerart" & Dlm & "Steuer%" & Dlm & "WID" & Dlm & "Kurs" & Dlm & "Zahlstatus" & Dlm & "Zahlungsart" & Dlm & "Vermerk" & Dlm & "BuchID")

						Dim fibup As New afibu.AddFibuProjectImp

						fibup.AttachMandantenNr(MandantenNummer)

						' Only the fiscal year returned by GetLastWJ is read, so open items held
						' in other years do not appear in this export.
						Dim wj As afibu.RwFibuWJ = fibup.GetLastWJ

						Dim debitoren As afibu.RwDebitorkonten

						debitoren = wj.m_Debitorkonten
						' Accounts are walked with GetFirst/GetNext until Nothing is returned; the
						' loop depends on GetNext being reached for every account, including
						' skipped ones, which is why the skip label sits directly before it.
						debitor = debitoren.GetFirst

						While Not IsNothing(debitor)

							' With SkipOpListen set, an account whose number equals the first
							' column of any row in DtlSkipDebitoren is left out entirely; the jump
							' bypasses its open-item search and goes straight to the next account.
							If SkipOpListen = True Then

								Dim dtDebitor As DataTable = ParameterUsed.DtlSkipDebitoren

								For Cnt As Integer = 0 To dtDebitor.Rows.Count - 1
									If debitor.m_KontoNr = dtDebitor.Rows(Cnt).Item(0) Then
										GoTo SkipDebitor
									End If
								Next

							End If

							Dim suche As afibu.RwOPSuche

							' A new search object is created for each account and reset to 0
							' before searching all document numbers ("*") of that account.
							suche = wj.CreateOPSuche
							suche.m_AusgezifferterBereich = 0
							suche.SearchBelegNr(debitor.m_KontoNr, "*")

							Dim cnt2 As Long

							cnt2 = 0

							' Results are fetched by index starting at 0 until GetAt returns
							' Nothing; an account with no open items writes no rows.
							Dim opposten As afibu.RwOP = suche.GetAt(cnt2)
							While Not opposten Is Nothing

								' The same OffenePosten object is reused for every row, but each
								' field written to the row is assigned again here, so no value
								' carries over from the previous item.
								op.KONTO = CLng(debitor.m_KontoNr)

								If SemikolonKurzbez = True Then
									' The short name belongs to the account, not the item, so it
									' is rebuilt identically for every open item of the same
									' debtor.
									personenkonto.KURZBEZ = Replace("""" & debitor.m_Kurzbezeichnung & """", ";", ReplaceCharKurzBez)
								ElseIf SemikolonKurzbez = False Then
									personenkonto.KURZBEZ = """" & debitor.m_Kurzbezeichnung & """"
								End If

								op.BELEGNR = """" & opposten.m_BelegNr & """"

								op.BELEGNR2 = """" & opposten.m_BelegNr2 & """"

								op.BELEGDATUM = opposten.m_BelegDatum.ToString("dd.MM.yyyy")

								op.NETTODATUM = opposten.m_NettoFaelligkeit.ToString("dd.MM.yyyy")

								op.GEGENKONTO = opposten.m_Gegenkonto

								If SemikolonBuchungstext = True Then
									op.BUCHUNGSTEXT = Replace("""" & opposten.m_Buchungstext & """", ";", ReplaceCharBuText)
								ElseIf SemikolonBuchungstext = False Then
									op.BUCHUNGSTEXT = """" & opposten.m_Buchungstext & """"
								End If

								op.KOST1 = opposten.m_Kost1

								op.KOST2 = opposten.m_Kost2

								op.BETRAG = opposten.m_Betrag

								op.Mahnstufe = opposten.m_Mahnstufe
								' Each dunning date comes back as text; removing 00:00:00 drops
								' the midnight time part so only the date remains. Nine dates are
								' read, but only the first three go into the row, under the
								' headers Mahndatum 1 to 3.
								op.MahnDatum0 = Replace(opposten.Item(0), "00:00:00", "")
								op.MahnDatum1 = Replace(opposten.Item(1), "00:00:00", "")
								op.MahnDatum2 = Replace(opposten.Item(2), "00:00:00", "")
								op.MahnDatum3 = Replace(opposten.Item(3), "00:00:00", "")
								op.MahnDatum4 = Replace(opposten.Item(4), "00:00:00", "")
								op.MahnDatum5 = Replace(opposten.Item(5), "00:00:00", "")
								op.MahnDatum6 = Replace(opposten.Item(6), "00:00:00", "")
								op.MahnDatum7 = Replace(opposten.Item(7), "00:00:00", "")
								op.MahnDatum8 = Replace(opposten.Item(8), "00:00:00", "")
								op.Mahnstatus = opposten.m_MahnStatus
								' Turns the flag into words: "0" becomes "Nein", then "1" becomes
								' "Ja". Neither replacement word contains the other digit, so the
								' second Replace cannot alter the result of the first.
								op.MahnSperre = Replace(opposten.m_IsMahnungGesperrt, "0", "Nein").Replace("1", "Ja")
								op.SteuerArt = opposten.m_Steuerart
								op.SteuerProzent = opposten.m_SteuerProzentsatz
								op.WaehrungsID = opposten.m_WaehrungsID
								op.WKURS = opposten.m_WaehrungsKurs
								' A positive exchange rate is kept as is; zero or a negative value
								' is exported as an empty field.
								If op.WKURS > 0 Then
									op.WKURS = op.WKURS
								Else
									op.WKURS = ""
								End If
								op.ZahlStatus = opposten.m_Zahlstatus
								' The payment method comes from the debtor's person-account data,
								' so every open item of one account shows the same value.
								op.ZahlungsArt = debitor.m_pPersonenKontoData.m_Zahlungsart
								op.Vermerk = opposten.m_Vermerk
                                   ListeOpDebitoren.Add(MandantenNummer & Dlm & op.KONTO & Dlm & personenkonto.KURZBEZ & Dlm & op.BELEGDATUM & Dlm & op.BELEGNR & Dlm & op.BELEGNR2 & Dlm & op.NETTODATUM & Dlm & op.GEGENKONTO & Dlm & op.BETRAG & Dlm & op.BUCHUNGSTEXT & Dlm & op.KOST1 & Dlm & op.KOST2 & Dlm & op.Mahnstufe & Dlm & op.MahnDatum0 & Dlm & op.MahnDatum1 & Dlm & op.MahnDatum2 & Dlm & op.Mahnstatus & Dlm & op.MahnSperre & Dlm & op.SteuerArt & Dlm & op.SteuerProzent & Dlm & op.WaehrungsID & Dlm & op.WKURS & Dlm & op.ZahlStatus & Dlm & op.ZahlungsArt & Dlm & op.Vermerk & Dlm & opposten.GetBuchung.m_BuchungsId)

								' Shows the current account number for every open item processed,
								' with DoEvents so the label and the window stay responsive during
								' the loop.
								statusBar.SetTsLabel2("Konto: " & debitor.m_KontoNr)

								System.Windows.Forms.Application.DoEvents()

								cnt2 = cnt2 + 1
								' Advancing the index after each row is what ends the inner loop;
								' GetAt is asked for the next position until it returns Nothing.
								opposten = suche.GetAt(cnt2)

							End While
SkipDebitor:
							debitor = debitoren.GetNext
						End While
					Catch ex As Exception
						MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & CStr(op.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				End If
			End If


		End If

		' Runs on every path, including when no client was found or the read failed, so the
		' account label never keeps a stale value.
		statusBar.SetTsLabel2("")
		System.Windows.Forms.Application.DoEvents()

	End Sub

#End Region

#Region "OP Kreditoren"


       ''' <summary>
       ''' Same flow as OpDebitoren, applied to the creditor accounts of the last fiscal year and
       ''' writing into ListeOpKreditoren; changes to columns or formatting usually have to be made
       ''' in both routines to keep the two exports alike.
       ''' </summary>
       Public Sub OpKreditoren(ByVal statusBar As StatusBarValues)

           Dim personenkonto As New Personenkonten()

           Dim kreditor As afibu.RwFibuKonto
           Dim op As New OffenePosten()

           statusBar.SetTsLabel1("OP-Kreditoren")
           System.Windows.Forms.Application.DoEvents()

           ' Cleared before the client checks, so a failed lookup leaves an empty list rather than
           ' the rows of an earlier run.
           ListeOpKreditoren.Clear()


           If MandantenNummer > 0 Then


               Dim mand As addisonbasics.AddMandant

               Dim mb As New addisonbasics.AddBOManager

               mand = mb.GetMandant(MandantenNummer)

               If Not IsNothing(mand) Then

                   If Not IsNothing(mand.GetFibuProject) Then

                       ' Error handling matches OpDebitoren: rows appended before a failure remain
                       ' in the list, and the message names the last account assigned to KONTO.
                       Try

                           ' Uses the same 26 header names as the debtor export, so both lists can
                           ' be read with one column layout.
                           ListeOpKreditoren.Add("Mandant" & Dlm & "Konto" & Dlm & "Kurzbezeichnung" & Dlm & "Belegdatum" & Dlm & "BelegNr.1" & Dlm & "BelegNr.2" & Dlm & "Fälligkeit" & Dlm & "Ggkto" & Dlm & "Betrag" & Dlm & "Text" & Dlm & "Kost1" & Dlm & "Kost2" & Dlm & "Mahnstufe" & Dlm & "Mahndatum 1" & Dlm & "Mahndatum 2" & Dlm & "Mahndatum 3" & Dlm & "Mahnstatus" & Dlm & "Mahnsperre" & Dlm & "Steuerart" & Dlm & "Steuer%" & Dlm & "WID" & Dlm & "Kurs" & Dlm & "Zahlstatus" & Dlm & "Zahlungsart" & Dlm & "Vermerk" & Dlm & "BuchID")

                           Dim fibup As New afibu.AddFibuProjectImp

                           fibup.AttachMandantenNr(MandantenNummer)

                           Dim wj As afibu.RwFibuWJ = fibup.GetLastWJ

                           Dim kreditoren As afibu.RwKreditorkonten

                           kreditoren = wj.m_Kreditorkonten

                           kreditor = kreditoren.GetFirst

                           While Not IsNothing(kreditor)


                               If SkipOpListen = True Then

                                   Dim dtKreditor As DataTable = ParameterUsed.DtlSkipKreditoren

                                   ' The account number is compared with the first column of each
                                   ' row in DtlSkipKreditoren; a single match is enough to skip
                                   ' the account.
                                   For Cnt As Integer = 0 To dtKreditor.Rows.Count - 1
                                       If kreditor.m_KontoNr = dtKreditor.Rows(Cnt).Item(0) Then
                                           GoTo SkipKreditor
                                       End If
                                   Next

                               End If

                               Dim suche As afibu.RwOPSuche

                               suche = wj.CreateOPSuche
                               suche.m_AusgezifferterBereich = 0
                               ' As for debtors, every document number of the account is searched
                               ' and a fresh search object is used per account.
                               suche.SearchBelegNr(kreditor.m_KontoNr, "*")

                               Dim cnt2 As Long

                               cnt2 = 0

                               Dim opposten As afibu.RwOP = suche.GetAt(cnt2)
                               While Not opposten Is Nothing

                                   op.KONTO = CLng(kreditor.m_KontoNr)


                                   If SemikolonKurzbez = True Then
                                       personenkonto.KURZBEZ = Replace("""" & kreditor.m_Kurzbezeichnung & """", ";", ReplaceCharKurzBez)
                                   ElseIf SemikolonKurzbez = False Then
                                       personenkonto.KURZBEZ = """" & kreditor.m_Kurzbezeichnung & """"
                                   End If


                                   op.BELEGNR = """" & opposten.m_BelegNr & """"

                                   op.BELEGNR2 = """" & opposten.m_BelegNr2 & """"

                                   op.BELEGDATUM = opposten.m_BelegDatum.ToString("dd.MM.yyyy")

                                   op.NETTODATUM = opposten.m_NettoFaelligkeit.ToString("dd.MM.yyyy")

                                   op.GEGENKONTO = opposten.m_Gegenkonto


                                   If SemikolonBuchungstext = True Then
                                       op.BUCHUNGSTEXT = Replace("""" & opposten.m_Buchungstext & """", ";", ReplaceCharBuText)
                                   ElseIf SemikolonBuchungstext = False Then
                                       op.BUCHUNGSTEXT = """" & opposten.m_Buchungstext & """"
                                   End If


                                   op.KOST1 = opposten.m_Kost1

                                   op.KOST2 = opposten.m_Kost2

                                   op.BETRAG = opposten.m_Betrag


                                   op.Mahnstufe = opposten.m_Mahnstufe
                                   ' Only MahnDatum0 to MahnDatum2 are written to the row below,
                                   ' even though nine dunning dates are read.
                                   op.MahnDatum0 = Replace(opposten.Item(0), "00:00:00", "")
                                   op.MahnDatum1 = Replace(opposten.Item(1), "00:00:00", "")
                                   op.MahnDatum2 = Replace(opposten.Item(2), "00:00:00", "")
                                   op.MahnDatum3 = Replace(opposten.Item(3), "00:00:00", "")
                                   op.MahnDatum4 = Replace(opposten.Item(4), "00:00:00", "")
                                   op.MahnDatum5 = Replace(opposten.Item(5), "00:00:00", "")
                                   op.MahnDatum6 = Replace(opposten.Item(6), "00:00:00", "")
                                   op.MahnDatum7 = Replace(opposten.Item(7), "00:00:00", "")
                                   op.MahnDatum8 = Replace(opposten.Item(8), "00:00:00", "")
                                   op.Mahnstatus = opposten.m_MahnStatus
                                   op.MahnSperre = Replace(opposten.m_IsMahnungGesperrt, "0", "Nein").Replace("1", "Ja")
                                   op.SteuerArt = opposten.m_Steuerart
                                   op.SteuerProzent = opposten.m_SteuerProzentsatz
                                   op.WaehrungsID = opposten.m_WaehrungsID
                                   op.WKURS = opposten.m_WaehrungsKurs
                                   ' The same rate rule as for debtors applies: zero or a negative
                                   ' rate becomes an empty column.
                                   If op.WKURS > 0 Then
                                       op.WKURS = op.WKURS
                                   Else
                                       op.WKURS = ""
                                   End If

                                   op.ZahlStatus = opposten.m_Zahlstatus

                                   op.ZahlungsArt = kreditor.m_pPersonenKontoData.m_Zahlungsart

                                   op.Vermerk = opposten.m_Vermerk

                                   ' Field order must stay identical to the header row and to the
                                   ' debtor export; the last column is the booking ID taken from
                                   ' the item's booking.
                                   ListeOpKreditoren.Add(MandantenNummer & Dlm & op.KONTO & Dlm & personenkonto.KURZBEZ & Dlm & op.BELEGDATUM & Dlm & op.BELEGNR & Dlm & op.BELEGNR2 & Dlm & op.NETTODATUM & Dlm & op.GEGENKONTO & Dlm & op.BETRAG & Dlm & op.BUCHUNGSTEXT & Dlm & op.KOST1 & Dlm & op.KOST2 & Dlm & op.Mahnstufe & Dlm & op.MahnDatum0 & Dlm & op.MahnDatum1 & Dlm & op.MahnDatum2 & Dlm & op.Mahnstatus & Dlm & op.MahnSperre & Dlm & op.SteuerArt & Dlm & op.SteuerProzent & Dlm & op.WaehrungsID & Dlm & op.WKURS & Dlm & op.ZahlStatus & Dlm & op.ZahlungsArt & Dlm & op.Vermerk & Dlm & opposten.GetBuchung.m_BuchungsId)

                                   statusBar.SetTsLabel2("Konto: " & kreditor.m_KontoNr)

                                   System.Windows.Forms.Application.DoEvents()

                                   cnt2 = cnt2 + 1
                                   opposten = suche.GetAt(cnt2)

                               End While
SkipKreditor:
                               ' Reached both after the open items are read and after a skip jump,
                               ' so every creditor account advances the walk exactly once.
                               kreditor = kreditoren.GetNext
                           End While

                       Catch ex As Exception
                           MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & CStr(op.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                       End Try

                   End If
               End If


           End If

           ' Clears the account label once the read ends, whether it succeeded, failed or never
           ' started.
           statusBar.SetTsLabel2("")
           System.Windows.Forms.Application.DoEvents()

       End Sub
#End Region


   End Class
