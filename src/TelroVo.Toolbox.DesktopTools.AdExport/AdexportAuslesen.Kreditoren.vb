' Exports the creditor master data of one client's accounting project as text lines in
' ListeKreditoren: first a header row, then one row per account. StammdatenKreditoren finds the
' client from MandantenNummer, opens its accounting project for the fiscal year taken from
' WirtschaftsJahr, and walks that year's creditor accounts with GetFirst and GetNext. Several
' members of the partial class shape the output. Dlm separates the columns, SkipStammdaten with
' ParameterUsed.DtlSkipKreditoren leaves out listed accounts, and SemikolonKurzbez with
' ReplaceCharKurzBez decides whether semicolons inside text fields are replaced. Option Strict Off
' lets the late-bound comparisons and implicit conversions of the accounting objects' values
' compile.
Option Strict Off
Option Explicit On

Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports addisonbasics
Imports System.Data
Imports System.Data.OleDb
Imports afibu
Imports addisonstapelverarbeiter
Imports adfibudialoge
Imports addisondesktoptools

Partial Public Class AdexportAuslesen

	''' <summary>
	''' Rebuilds ListeKreditoren from scratch on every call, and callers read the list afterwards.
	''' Nothing is returned and no exception leaves the method: errors appear only as message boxes,
	''' so a caller cannot tell a partial list from a complete one. If MandantenNummer is zero or
	''' negative, the client is not found, or it has no accounting project, the list stays empty and
	''' no message is shown.
	''' </summary>
	Public Sub StammdatenKreditoren(ByVal statusBar As StatusBarValues)
		' objKtoStamm holds the creditor accounts of the chosen fiscal year, and objScan is the
		' account the cursor is currently on.
		Dim objKtoStamm As RwKreditorkonten
		Dim objScan As RwFibuKonto
		' A single Personenkonten instance is reused as a scratch record for every account. Its
		' fields are overwritten for each account before the row is built, and both catch handlers
		' read KONTO from it to name the account in their message.
		Dim DtlKreditoren As Personenkonten = New Personenkonten
		' Holds the parts of WirtschaftsJahr split at "-". Only element 0 is used.
		Dim wjsplit() As String
		statusBar.SetTsLabel1("Kreditoren")
		' DoEvents lets the form handle pending messages, so the new status text is painted before
		' the account loop below keeps the calling thread busy.
		System.Windows.Forms.Application.DoEvents()
        'Stammdaten ermitteln:'

        ListeKreditoren.Clear()

        ' Only positive client numbers are looked up. CInt converts MandantenNummer for the
        ' manager's Item call and for AttachMandantenNr.
        If MandantenNummer > 0 Then
            Dim objMandantenamager As AddBOManager = New AddBOManager

            ' Item yields Nothing for an unknown client number, and the next check ends the method
            ' quietly in that case.
            Dim AddMand As AddMandant = objMandantenamager.Item(CInt(MandantenNummer))


            If Not IsNothing(AddMand) Then
                ' GetFibuProject is only tested here to see that a project exists. The project
                ' actually read is a new AddFibuProjectImp attached by client number.
                If Not IsNothing(AddMand.GetFibuProject) Then
                ' If opening the project or finding the fiscal year fails, control jumps to the
                ' outer Catch before the header row is added, so the list stays empty apart from
                ' the message.
                Try
                    Dim objrwFibu As AddFibuProjectImp = New AddFibuProjectImp
                    ' Attaches the client number before anything else. The fiscal-year search
                    ' below runs on this same object.
                    objrwFibu.AttachMandantenNr(CInt(MandantenNummer))
                    ' WirtschaftsJahr is read as a range with "-" between its parts, and only the
                    ' text before the first "-" is used. If there is no "-", Split returns the
                    ' whole string as element 0.
                    wjsplit = Split(WirtschaftsJahr, "-")
                    ' CDate parses the start text with the current culture's date rules, and its
                    ' month and year choose the fiscal year. The m_Kreditorkonten collection of
                    ' that year is the one walked below. A start text that CDate cannot parse
                    ' throws, which ends in the outer Catch.
                    objKtoStamm = objrwFibu.SearchFibuWJ(Month(CDate(wjsplit(0))), Year(CDate(wjsplit(0)))).m_Kreditorkonten
                    ' GetFirst places the cursor on the first account. If the collection is empty
                    ' it yields Nothing, the While never runs, and the list holds only the header
                    ' row.
                    objScan = objKtoStamm.GetFirst
                    'Überschriftenzeile'
                    ListeKreditoren.Add("Mandant" & Dlm _
                                & "Konto" & Dlm _
                                & "Kurzbezeichnung" & Dlm _
                                & "Name1" & Dlm _
                                & "Name2" & Dlm _
                                & "Name3" & Dlm _
                                & "Strasse" & Dlm _
                                & "Plz" & Dlm _
                                & "Ort" & Dlm _
                                & "Land" & Dlm _
                                & "Ansprechpartner" & Dlm _
                                & "Anrede" & Dlm _
                                & "Briefanrede" & Dlm _
                                & "Grussformel" & Dlm _
                                & "PlzPostfach" & Dlm _
                                & "Postfach" & Dlm _
                                & "PlzGross" & Dlm _
                                & "Branche" & Dlm _
                                & "Tel1" & Dlm _
                                & "Tel2" & Dlm _
                                & "Mobil" & Dlm _
                                & "Fax" & Dlm _
                                & "DFUE" & Dlm _
                                & "Email" & Dlm _
                                & "Url" & Dlm _
                                & "UstID" & Dlm _
                                & "Bank1" & Dlm _
                                & "Iban1" & Dlm _
                                & "Swift1" & Dlm _
                                & "Bank2" & Dlm _
                                & "Iban2" & Dlm _
                                & "Swift2" & Dlm _
                                & "Bank3" & Dlm _
                                & "Iban3" & Dlm _
                                & "Swift3" & Dlm _
                                & "Bank4" & Dlm _
                                & "Iban4" & Dlm _
                                & "Swift4" & Dlm _
                                & "Bank5" & Dlm _
                                & "Iban5" & Dlm _
                                & "Swift5" & Dlm _
                                & "Bank6" & Dlm _
                                & "Iban6" & Dlm _
                                & "Swift6" & Dlm _
                                & "Verdichtung" & Dlm _
                                & "Kontierhilfe" & Dlm _
                                & "SSL" & Dlm _
                                & "Buchungstext" & Dlm _
                                & "Steuernummer" & Dlm _
                                & "Zahlungsart" & Dlm _
                                & "Mahnbar" & Dlm _
                                & "Mischkonto" & Dlm _
                                & "Diverses" & Dlm _
                                & "Sprache" & Dlm _
                                & "Kundennummer" & Dlm _
                                & "Kreditlimit" & Dlm _
                                & "Vers.Nr." & Dlm _
                                & "Versicherung" & Dlm _
                                & "BetragVers." & Dlm _
                                & "SortierSL1" & Dlm _
                                & "SortierSL2" & Dlm _
                                & "SortierSL3" & Dlm _
                                & "Kost1Pflicht" & Dlm _
                                & "Kost2Pflicht" & Dlm _
                                & "VerbandNr" & Dlm _
                                & "Verband" & Dlm _
                                & "MitgliedsNr" & Dlm _
                                & "Gesperrt" & Dlm _
                                & "Hinweis" & Dlm _
                                & "FF1" & Dlm _
                                & "FF2" & Dlm _
                                & "FF3" & Dlm _
                                & "FF4" & Dlm _
                                & "FF5")

                    ' Runs until GetFirst or GetNext yields Nothing. A normal pass, a skip and a
                    ' caught error all leave the body through the label before GetNext, so the
                    ' cursor always moves on.
                    While Not IsNothing(objScan)
                        Try
                        ' When skipping is on, the current account number is compared with column
                        ' 0 of every row of ParameterUsed.DtlSkipKreditoren. The table is read
                        ' again for each account.
                        If SkipStammdaten = True Then
                            Dim DtlSkipRows As DataTable
                            DtlSkipRows = ParameterUsed.DtlSkipKreditoren
                            For i = 0 To DtlSkipRows.Rows.Count - 1 Step 1
                                ' Because Option Strict is Off, this is a late-bound comparison of
                                ' m_KontoNr with the cell's Object value. A numeric account number
                                ' and a numeric text in the cell can therefore compare equal.
                                If objScan.m_KontoNr = DtlSkipRows.Rows(i).Item(0) Then
                                    ' GoTo leaves the For loop and the per-account Try and goes
                                    ' straight to the label before GetNext. A skipped account gets
                                    ' no row and no message, and the scratch record keeps the
                                    ' previous account's values until they are overwritten.
                                    GoTo laberlabersk
                                End If
                            Next
                        End If

                        ' KONTO is set before any other field, so a failure in a later read is
                        ' reported with this account's number.
                        DtlKreditoren.KONTO = objScan.m_KontoNr
                        ' With SemikolonKurzbez on, each text field is wrapped in double quotes,
                        ' and then every ";" in it is replaced by ReplaceCharKurzBez. For example,
                        ' if ReplaceCharKurzBez is "," the short name Meier;Sohn becomes
                        ' "Meier,Sohn" with the quotes. The quotes are added before Replace runs
                        ' and are not changed by it.
                        If SemikolonKurzbez = True Then
                            DtlKreditoren.KURZBEZ = Replace("""" & objScan.m_Kurzbezeichnung & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.BEZEICHNUNG = Replace("""" & objScan.m_Name & """", ";", ReplaceCharKurzBez)
                            Try
                                ' Only the Name2 and Name3 reads are guarded; if GetGP fails here,
                                ' the placeholder "AutoAnlage-Exporter" is written, while a
                                ' failure in a later GetGP read goes to the account's Catch.
                                DtlKreditoren.BEZEICHNUNG2 = Replace("""" & objScan.GetGP.m_Name2 & """", ";", ReplaceCharKurzBez)
                            Catch ex As Exception
                                ' The fallback text is written without the surrounding quotes that
                                ' a value read from GetGP gets.
                                DtlKreditoren.BEZEICHNUNG2 = "AutoAnlage-Exporter"
                            End Try
                            Try
                                DtlKreditoren.BEZEICHNUNG3 = Replace("""" & objScan.GetGP.m_Name3 & """", ";", ReplaceCharKurzBez)
                            Catch ex As Exception
                                DtlKreditoren.BEZEICHNUNG3 = "AutoAnlage-Exporter"
                            End Try

                            ' Fields come from two sources: m_pPersonenKontoData and the object
                            ' returned by GetGP. GetGP is called anew for each field that reads
                            ' from it.
                            DtlKreditoren.ANSPRECHPARTNER = Replace("""" & objScan.m_pPersonenKontoData.m_Ansprechpartner & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.ANREDE = Replace("""" & objScan.GetGP.m_Anrede & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.BRIEFANREDE = Replace("""" & objScan.GetGP.m_Briefanrede & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.GRUSSFORMEL = Replace("""" & objScan.GetGP.m_Grussformel & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.STRASSE = Replace("""" & objScan.m_pPersonenKontoData.m_Strasse & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.ORT = Replace("""" & objScan.m_pPersonenKontoData.m_Ort & """", ";", ReplaceCharKurzBez)
                            ' m_Telefon is read at indexes 1 and 2, which become the Tel1 and Tel2
                            ' columns.
                            DtlKreditoren.TELEFON1 = Replace("""" & objScan.m_pPersonenKontoData.m_Telefon(1) & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.TELEFON2 = Replace("""" & objScan.m_pPersonenKontoData.m_Telefon(2) & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.MOBIL = Replace("""" & objScan.m_pPersonenKontoData.m_Autotelefon & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.TELEFAX = Replace("""" & objScan.m_pPersonenKontoData.m_Fax & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.DFUE = Replace("""" & objScan.m_pPersonenKontoData.m_DFUE & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.EMAIL = Replace("""" & objScan.m_pPersonenKontoData.m_Email & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.WEBADRESSE = Replace("""" & objScan.m_pPersonenKontoData.m_Webadresse & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.USTID = Replace("""" & objScan.m_pPersonenKontoData.m_USTID & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.STEUERNUMMER = Replace("""" & objScan.m_pPersonenKontoData.m_Steuernummer & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.BRANCHE = Replace("""" & objScan.m_pPersonenKontoData.m_Branche & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.LAND = Replace("""" & objScan.GetGP.m_Staat & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.KUNDENNUMMER = Replace("""" & objScan.m_pPersonenKontoData.m_Kundennummer & """", ";", ReplaceCharKurzBez)
                            ' In this mode Buchungstext only has its semicolons replaced and is
                            ' not wrapped in quotes. The other branch quotes it.
                            DtlKreditoren.BUCHUNGSTEXT = Replace(objScan.m_pPersonenKontoData.m_BuchungstextVorschlag, ";", ReplaceCharKurzBez)
                            DtlKreditoren.VERSICHERUNGSNR = Replace("""" & objScan.m_VersicherungsNr & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.VERSICHERUNG = Replace("""" & objScan.m_NameVersicherer & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.PLZPOSTFACH = Replace("""" & objScan.GetGP.m_PLZPostfach & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.PLZ_GROSS = Replace("""" & objScan.GetGP.m_PLZGrossempf & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.POSTFACH = Replace("""" & objScan.GetGP.m_Postfach & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.VERBANDSNR = Replace("""" & objScan.m_VerbandsNr & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.VERBAND = Replace("""" & objScan.m_Verband & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.MITGLIEDSNR = Replace("""" & objScan.m_MitgliedsNr & """", ";", ReplaceCharKurzBez)
                            ' m_Gesperrt is turned into text, with "0" mapped to Nein and "1" to
                            ' Ja, then quoted. For example, 1 gives "Ja". The semicolon
                            ' replacement that follows has no effect here, because Ja and Nein
                            ' contain no ";".
                            DtlKreditoren.GESPERRT = Replace("""" & Replace(CStr(objScan.m_Gesperrt), "0", "Nein").Replace("1", "Ja") & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.HINWEIS = Replace("""" & objScan.m_Hinweis & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.FREIESFELD1 = Replace("""" & objScan.m_pPersonenKontoData.m_FreiesFeld1 & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.FREIESFELD2 = Replace("""" & objScan.m_pPersonenKontoData.m_FreiesFeld2 & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.FREIESFELD3 = Replace("""" & objScan.m_pPersonenKontoData.m_FreiesFeld3 & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.FREIESFELD4 = Replace("""" & objScan.m_pPersonenKontoData.m_FreiesFeld4 & """", ";", ReplaceCharKurzBez)
                            DtlKreditoren.FREIESFELD5 = Replace("""" & objScan.m_pPersonenKontoData.m_FreiesFeld5 & """", ";", ReplaceCharKurzBez)
                        ElseIf SemikolonKurzbez = False Then
                            ' Reads the same fields from the same sources as the branch above,
                            ' with the same Name2 and Name3 fallbacks. Values are quoted, but any
                            ' ";" in them is left as it is.
                            DtlKreditoren.KURZBEZ = """" & objScan.m_Kurzbezeichnung & """"
                            DtlKreditoren.BEZEICHNUNG = """" & objScan.m_Name & """"
                            Try
                                DtlKreditoren.BEZEICHNUNG2 = """" & objScan.GetGP.m_Name2 & """"
                            Catch ex As Exception
                                DtlKreditoren.BEZEICHNUNG2 = "AutoAnlage-Exporter"
                            End Try
                            Try
                                DtlKreditoren.BEZEICHNUNG3 = """" & objScan.GetGP.m_Name3 & """"
                            Catch ex As Exception
                                DtlKreditoren.BEZEICHNUNG3 = "AutoAnlage-Exporter"
                            End Try

                            DtlKreditoren.ANSPRECHPARTNER = """" & objScan.m_pPersonenKontoData.m_Ansprechpartner & """"
                            DtlKreditoren.ANREDE = """" & objScan.GetGP.m_Anrede & """"
                            DtlKreditoren.BRIEFANREDE = """" & objScan.GetGP.m_Briefanrede & """"
                            DtlKreditoren.GRUSSFORMEL = """" & objScan.GetGP.m_Grussformel & """"
                            DtlKreditoren.STRASSE = """" & objScan.m_pPersonenKontoData.m_Strasse & """"
                            DtlKreditoren.ORT = """" & objScan.m_pPersonenKontoData.m_Ort & """"
                            DtlKreditoren.TELEFON1 = """" & objScan.m_pPersonenKontoData.m_Telefon(1) & """"
                            DtlKreditoren.TELEFON2 = """" & objScan.m_pPersonenKontoData.m_Telefon(2) & """"
                            DtlKreditoren.MOBIL = """" & objScan.m_pPersonenKontoData.m_Autotelefon & """"
                            DtlKreditoren.TELEFAX = """" & objScan.m_pPersonenKontoData.m_Fax & """"
                            DtlKreditoren.DFUE = """" & objScan.m_pPersonenKontoData.m_DFUE & """"
                            DtlKreditoren.EMAIL = """" & objScan.m_pPersonenKontoData.m_Email & """"
                            DtlKreditoren.WEBADRESSE = """" & objScan.m_pPersonenKontoData.m_Webadresse & """"
                            DtlKreditoren.USTID = """" & objScan.m_pPersonenKontoData.m_USTID & """"
                            DtlKreditoren.STEUERNUMMER = """" & objScan.m_pPersonenKontoData.m_Steuernummer & """"
                            DtlKreditoren.BRANCHE = """" & objScan.m_pPersonenKontoData.m_Branche & """"
                            DtlKreditoren.LAND = """" & objScan.GetGP.m_Staat & """"
                            DtlKreditoren.KUNDENNUMMER = """" & objScan.m_pPersonenKontoData.m_Kundennummer & """"
                            ' Buchungstext is quoted in this mode, unlike in the branch above.
                            DtlKreditoren.BUCHUNGSTEXT = """" & objScan.m_pPersonenKontoData.m_BuchungstextVorschlag & """"
                            DtlKreditoren.VERSICHERUNGSNR = """" & objScan.m_VersicherungsNr & """"
                            DtlKreditoren.VERSICHERUNG = """" & objScan.m_NameVersicherer & """"
                            DtlKreditoren.PLZPOSTFACH = """" & objScan.GetGP.m_PLZPostfach & """"
                            DtlKreditoren.PLZ_GROSS = """" & objScan.GetGP.m_PLZGrossempf & """"
                            DtlKreditoren.POSTFACH = """" & objScan.GetGP.m_Postfach & """"
                            DtlKreditoren.VERBANDSNR = """" & objScan.m_VerbandsNr & """"
                            DtlKreditoren.VERBAND = """" & objScan.m_Verband & """"
                            DtlKreditoren.MITGLIEDSNR = """" & objScan.m_MitgliedsNr & """"
                            DtlKreditoren.GESPERRT = """" & Replace(CStr(objScan.m_Gesperrt), "0", "Nein").Replace("1", "Ja") & """"
                            DtlKreditoren.HINWEIS = """" & objScan.m_Hinweis & """"
                            DtlKreditoren.FREIESFELD1 = """" & objScan.m_pPersonenKontoData.m_FreiesFeld1 & """"
                            DtlKreditoren.FREIESFELD2 = """" & objScan.m_pPersonenKontoData.m_FreiesFeld2 & """"
                            DtlKreditoren.FREIESFELD3 = """" & objScan.m_pPersonenKontoData.m_FreiesFeld3 & """"
                            DtlKreditoren.FREIESFELD4 = """" & objScan.m_pPersonenKontoData.m_FreiesFeld4 & """"
                            DtlKreditoren.FREIESFELD5 = """" & objScan.m_pPersonenKontoData.m_FreiesFeld5 & """"
                        End If

                        ' From here on both modes share the same code. The postal code, bank
                        ' details and remaining codes are written without quotes and without ";"
                        ' replacement.
                        DtlKreditoren.PLZ = objScan.m_pPersonenKontoData.m_PLZ
                        ' The six bank slots are read at indexes 1 to 6 of the m_Bankname, m_IBAN
                        ' and m_SWIFT arrays, one slot from each array per Bank, Iban and Swift
                        ' column group.
                        DtlKreditoren.BANKNAME1 = objScan.m_pPersonenKontoData.m_Bankname(1)
                        DtlKreditoren.IBAN1 = objScan.m_pPersonenKontoData.m_IBAN(1)
                        DtlKreditoren.SWIFT1 = objScan.m_pPersonenKontoData.m_SWIFT(1)
                        DtlKreditoren.BANKNAME2 = objScan.m_pPersonenKontoData.m_Bankname(2)
                        DtlKreditoren.IBAN2 = objScan.m_pPersonenKontoData.m_IBAN(2)
                        DtlKreditoren.SWIFT2 = objScan.m_pPersonenKontoData.m_SWIFT(2)
                        DtlKreditoren.BANKNAME3 = objScan.m_pPersonenKontoData.m_Bankname(3)
                        DtlKreditoren.IBAN3 = objScan.m_pPersonenKontoData.m_IBAN(3)
                        DtlKreditoren.SWIFT3 = objScan.m_pPersonenKontoData.m_SWIFT(3)
                        DtlKreditoren.BANKNAME4 = objScan.m_pPersonenKontoData.m_Bankname(4)
                        DtlKreditoren.IBAN4 = objScan.m_pPersonenKontoData.m_IBAN(4)
                        DtlKreditoren.SWIFT4 = objScan.m_pPersonenKontoData.m_SWIFT(4)
                        DtlKreditoren.BANKNAME5 = objScan.m_pPersonenKontoData.m_Bankname(5)
                        DtlKreditoren.IBAN5 = objScan.m_pPersonenKontoData.m_IBAN(5)
                        DtlKreditoren.SWIFT5 = objScan.m_pPersonenKontoData.m_SWIFT(5)
                        DtlKreditoren.BANKNAME6 = objScan.m_pPersonenKontoData.m_Bankname(6)
                        DtlKreditoren.IBAN6 = objScan.m_pPersonenKontoData.m_IBAN(6)
                        DtlKreditoren.SWIFT6 = objScan.m_pPersonenKontoData.m_SWIFT(6)
                        DtlKreditoren.VERDICHTKONTO = objScan.m_pPersonenKontoData.m_VerdichtungsKontp
                        DtlKreditoren.ZAHLUNGSART = objScan.m_pPersonenKontoData.m_Zahlungsart
                        ' Here "1" is replaced before "0". Because Ja and Nein contain no digits,
                        ' the order makes no difference for a single digit: 0 gives Nein and 1
                        ' gives Ja.
                        DtlKreditoren.MAHNKONTO = Replace(CStr(objScan.m_pPersonenKontoData.m_KontoMahnen), "1", "Ja").Replace("0", "Nein")
                        ' CBool turns zero into False and any other number into True. The row
                        ' writes the result with CStr, so the Mischkonto column holds True or
                        ' False.
                        DtlKreditoren.MISCHKONTO = CBool(objScan.m_pPersonenKontoData.m_MischKonto)
                        DtlKreditoren.DIVERSES = CStr(objScan.m_pPersonenKontoData.m_DiversesKonto)
                        DtlKreditoren.SPRACHSCHLUESSEL = CStr(objScan.m_pPersonenKontoData.m_Sprachschluessel)
                        ' The format "#,##0.00" gives two decimals and a grouping separator, both
                        ' taken from the current culture. For example, 1234.5 becomes 1,234.50
                        ' under an English culture and 1.234,50 under a German one. The insured
                        ' credit limit on the next line is formatted the same way.
                        DtlKreditoren.KREDITLIMIT = Format(objScan.m_Kreditlimit, "#,##0.00")
                        DtlKreditoren.KREDITLIMITVERSICHERT = Format(objScan.m_KreditlimitVersichert, "#,##0.00")
                        ' The three sort keys come from the default indexed member of
                        ' m_pPersonenKontoData at indexes 1, 2 and 3. They fill the SortierSL1 to
                        ' SortierSL3 columns.
                        DtlKreditoren.SORTSL1 = objScan.m_pPersonenKontoData(1)
                        DtlKreditoren.SORTSL2 = objScan.m_pPersonenKontoData(2)
                        DtlKreditoren.SORTSL3 = objScan.m_pPersonenKontoData(3)
                        ' The cost-entry flags get the same 0 to Nein and 1 to Ja mapping. They
                        ' sit outside the SemikolonKurzbez branches, so they are quoted in both
                        ' modes.
                        DtlKreditoren.KOST1EiNGABE = """" & Replace(CStr(objScan.m_Kost1EingabePflicht), "0", "Nein").Replace("1", "Ja") & """"
                        DtlKreditoren.KOST2EINGABE = """" & Replace(CStr(objScan.m_Kost2EingabePflicht), "0", "Nein").Replace("1", "Ja") & """"
                        ' STEUERSL fills the SSL column and KONTIERHILFE the Kontierhilfe column,
                        ' which come right after Verdichtung in both the header and the row.
                        DtlKreditoren.STEUERSL = objScan.m_pPersonenKontoData.m_Steuerschluessel
                        DtlKreditoren.KONTIERHILFE = objScan.m_pPersonenKontoData.m_Kontierungshilfe

                        ' The row starts with the client number and must list the fields in the
                        ' same order as the header row added before the loop, 74 columns each. A
                        ' column added, removed or moved in one place must be changed in the other
                        ' as well. Values are joined with Dlm as they are.
                        ListeKreditoren.Add(CStr(MandantenNummer) & Dlm _
                                & DtlKreditoren.KONTO & Dlm _
                                & DtlKreditoren.KURZBEZ & Dlm _
                                & DtlKreditoren.BEZEICHNUNG & Dlm _
                                & DtlKreditoren.BEZEICHNUNG2 & Dlm _
                                & DtlKreditoren.BEZEICHNUNG3 & Dlm _
                                & DtlKreditoren.STRASSE & Dlm _
                                & DtlKreditoren.PLZ & Dlm _
                                & DtlKreditoren.ORT & Dlm _
                                & DtlKreditoren.LAND & Dlm _
                                & DtlKreditoren.ANSPRECHPARTNER & Dlm _
                                & DtlKreditoren.ANREDE & Dlm _
                                & DtlKreditoren.BRIEFANREDE & Dlm _
                                & DtlKreditoren.GRUSSFORMEL & Dlm _
                                & DtlKreditoren.PLZPOSTFACH & Dlm _
                                & DtlKreditoren.POSTFACH & Dlm _
                                & DtlKreditoren.PLZ_GROSS & Dlm _
                                & DtlKreditoren.BRANCHE & Dlm _
                                & DtlKreditoren.TELEFON1 & Dlm _
                                & DtlKreditoren.TELEFON2 & Dlm _
                                & DtlKreditoren.MOBIL & Dlm _
                                & DtlKreditoren.TELEFAX & Dlm _
                                & DtlKreditoren.DFUE & Dlm _
                                & DtlKreditoren.EMAIL & Dlm _
                                & DtlKreditoren.WEBADRESSE & Dlm _
                                & DtlKreditoren.USTID & Dlm _
                                & DtlKreditoren.BANKNAME1 & Dlm _
                                & DtlKreditoren.IBAN1 & Dlm _
                                & DtlKreditoren.SWIFT1 & Dlm _
                                & DtlKreditoren.BANKNAME2 & Dlm _
                                & DtlKreditoren.IBAN2 & Dlm _
                                & DtlKreditoren.SWIFT2 & Dlm _
                                & DtlKreditoren.BANKNAME3 & Dlm _
                                & DtlKreditoren.IBAN3 & Dlm _
                                & DtlKreditoren.SWIFT3 & Dlm _
                                & DtlKreditoren.BANKNAME4 & Dlm _
                                & DtlKreditoren.IBAN4 & Dlm _
                                & DtlKreditoren.SWIFT4 & Dlm _
                                & DtlKreditoren.BANKNAME5 & Dlm _
                                & DtlKreditoren.IBAN5 & Dlm _
                                & DtlKreditoren.SWIFT5 & Dlm _
                                & DtlKreditoren.BANKNAME6 & Dlm _
                                & DtlKreditoren.IBAN6 & Dlm _
                                & DtlKreditoren.SWIFT6 & Dlm _
                                & DtlKreditoren.VERDICHTKONTO & Dlm _
                                & DtlKreditoren.KONTIERHILFE & Dlm _
                                & DtlKreditoren.STEUERSL & Dlm _
                                & DtlKreditoren.BUCHUNGSTEXT & Dlm _
                                & DtlKreditoren.STEUERNUMMER & Dlm _
                                & DtlKreditoren.ZAHLUNGSART & Dlm _
                                & DtlKreditoren.MAHNKONTO & Dlm _
                                & CStr(DtlKreditoren.MISCHKONTO) & Dlm _
                                & DtlKreditoren.DIVERSES & Dlm _
                                & DtlKreditoren.SPRACHSCHLUESSEL & Dlm _
                                & DtlKreditoren.KUNDENNUMMER & Dlm _
                                & DtlKreditoren.KREDITLIMIT & Dlm _
                                & DtlKreditoren.VERSICHERUNGSNR & Dlm _
                                & DtlKreditoren.VERSICHERUNG & Dlm _
                                & DtlKreditoren.KREDITLIMITVERSICHERT & Dlm _
                                & CStr(DtlKreditoren.SORTSL1) & Dlm _
                                & CStr(DtlKreditoren.SORTSL2) & Dlm _
                                & CStr(DtlKreditoren.SORTSL3) & Dlm _
                                & DtlKreditoren.KOST1EiNGABE & Dlm _
                                & DtlKreditoren.KOST2EINGABE & Dlm _
                                & DtlKreditoren.VERBANDSNR & Dlm _
                                & DtlKreditoren.VERBAND & Dlm _
                                & DtlKreditoren.MITGLIEDSNR & Dlm _
                                & DtlKreditoren.GESPERRT & Dlm _
                                & DtlKreditoren.HINWEIS & Dlm _
                                & DtlKreditoren.FREIESFELD1 & Dlm _
                                & DtlKreditoren.FREIESFELD2 & Dlm _
                                & DtlKreditoren.FREIESFELD3 & Dlm _
                                & DtlKreditoren.FREIESFELD4 & Dlm _
                                & DtlKreditoren.FREIESFELD5)
                        Catch ex As Exception
                            ' A failing account is reported and left out; the loop goes on with
                            ' the next one.
                            MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & CStr(DtlKreditoren.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
' Both a finished account and a skip from the GoTo arrive here, after the per-account Try has
' ended.
laberlabersk:
                        ' Moves the cursor to the next account. A result of Nothing ends the
                        ' While, and the method then returns with the rows built so far.
                        objScan = objKtoStamm.GetNext
                    End While

                Catch ex As Exception
                    ' A failure outside a single account's read ends the whole loop; rows already
                    ' added stay in ListeKreditoren, and the message names the account last
                    ' assigned to KONTO.
                    MessageBox.Show("Fehler bei Konto: Mandant: " & CStr(MandantenNummer) & " - " & CStr(DtlKreditoren.KONTO), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            End If


        End If

    End If

End Sub

End Class
