' Exports one client's converted fiscal-year accounting data, either as semicolon-separated files
' or through the archive builder. DateienErstellen first builds the client and year folder paths
' from Faktoren. Depending on ZalvoVo, it then either writes import, balance, open-item, asset,
' configuration and log files, or fills counters on Faktoren and passes the lists to BuildMTA
' through AusgabeBuchungenMTA. After the file case, TdConvReorg merges the fiscal-year info files
' of all year folders into tdconv.cfg, and MandantenZMIS joins every client's extended client file
' into one list at the export root. The write-only properties set MandWechsel and LastMandWj,
' which decide whether the builder's shared state is reset before an archive run and whether its
' status is written after it.
Imports System.IO
Imports System.Windows.Forms
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.MTABuilder

Namespace TelroVo.Toolbox.Common.Ausgabe
''' <summary>
''' Writes one client's fiscal-year data either as import files in the export folder or through the
''' migration-archive builder, depending on ZalvoVo.
''' </summary>
Public Class Ausgabe

    ''' <summary>
    ''' Inside DateienErstellen a parameter with the same name hides this field. The skip-account
    ''' log and the fiscal-year info written there therefore read the Kontenrahmen passed in, not
    ''' this instance.
    ''' </summary>
    Public kontenrahmen_Alt As New Kontenrahmen          ' Dictionary for Logging typeconversion, skippaccounts and missing counter relevant
    ''' <summary>
    ''' Replaced by the faktoren passed to DateienErstellen at its start. AusgabeBuchungenMTA later
    ''' reads Beraternummer and Path_Export_Konvertierung from it, so the archive step relies on
    ''' that assignment having run first.
    ''' </summary>
    Dim Myfaktoren As New Faktoren
    ''' <summary>
    ''' Counts postings with a non-empty BELEGLINK across both posting lists. It is reset to zero at
    ''' the start of each ZalvoVo case and then copied into faktoren.Anzahl_Belegkinks.
    ''' </summary>
    Private BuchungenAnzahlBelegkinks As Long
    ''' <summary>
    ''' When True, the current client and year is treated as the last of the run, and
    ''' AusgabeBuchungenMTA calls BuildMTA.SchreibeStatus after all archive parts. The flag is also
    ''' handed to every SchreibeBuchungenMta call. The default of True lets a single call without
    ''' setup still write the status.
    ''' </summary>
    Private LastMandWj As Boolean = True
    ''' <summary>
    ''' A value of 1 makes AusgabeBuchungenMTA call BuildMTA.Init before any part is written. The
    ''' value is also passed on to each SchreibeBuchungenMta call. The default of 1 fits a single
    ''' first call.
    ''' </summary>
    Private MandWechsel As Integer = 1


    ''' <summary>
    ''' Set by the caller before DateienErstellen to say whether this call handles the last client
    ''' and year. There is no getter; the value is read only inside the class.
    ''' </summary>
    Public WriteOnly Property bLastMandWj() As Boolean
        Set(ByVal value As Boolean)
            LastMandWj = value
        End Set
    End Property


    ''' <summary>
    ''' Set by the caller before DateienErstellen. A value of 1 resets the builder in the archive
    ''' case; any other value skips BuildMTA.Init.
    ''' </summary>
    Public WriteOnly Property iMandWechsel() As Integer
        Set(ByVal value As Integer)
            MandWechsel = value
        End Set
    End Property


    ''' <summary>
    ''' Creates the export folder and, for ZalvoVo "Addison", writes the import, balance, client,
    ''' open-item, asset, config and log files. For "Akte" it sets the counters and hands the lists
    ''' to the archive builder. Any other value only creates the folder.
    ''' </summary>
    Public Sub DateienErstellen(ByVal faktoren As Faktoren, ByVal kontenrahmen_Alt As Kontenrahmen, _
                ByVal ListeStammSachkonten As List(Of Sachkonto), _
                ByVal ListeStammUnterkonten As List(Of Unterkonto), _
                ByVal ListeStammDebitoren As List(Of Personenkonto), _
                ByVal ListeStammKreditoren As List(Of Personenkonto), _
                ByVal ListeBuchung As List(Of Buchung), _
                ByVal ListeBuchung2 As List(Of Buchung), _
                ByVal ListeSaldenDebitoren As List(Of Saldo), _
                ByVal ListeSaldenKreditoren As List(Of Saldo), _
                ByVal ListeSaldenSachkonten As List(Of Saldo), _
                ByVal ListeOffenePosten As List(Of OffenerPosten), _
                ByVal ListeInventarStamm As List(Of Wirtschaftsgut), _
                ByVal ListeInventarentwicklung As List(Of Inventarentwicklung), _
                ByVal ListeInventarbewegung As List(Of InventarBewegung), _
                ByVal ListeInvestitionsabzugsbetrag As List(Of Investitionsabzugsbetrag), _
                ByVal ListeInvestitionsabzugsbetragInvZuordnung As List(Of InvestitionsabzugsbetragInvZuordnung), _
                ByVal ListeAhkAbzInv As List(Of InvAhkAbzInv), _
                ByVal ListeStammMandanten As List(Of Mandantenstamm))

        ' Erzeuge die Dateien des Addison Im- und Export.
        Dim subfolder As String = Replace(faktoren.Wj_Beginn, ".", "")
        ' ExportPath_Anl is set in both branches below, as the ANL folder of the client folder.
        Dim ExportPath As String = ""
        Dim ExportPath2 As String = ""
        Dim ExportPath_Anl As String = ""
        ' Static keeps the separator between calls. Every CSV line built below joins its fields
        ' with it.
        Static Semikolon As String = ";"

        ' Stored first so that AusgabeBuchungenMTA, which gets no Beraternummer or export root as
        ' parameters, can read both from the same faktoren.
        Myfaktoren = faktoren
        ' Paths depend on the provider, compared in lower case. For this provider the tree is
        ' root, Beraternummer, old client number; for all others it is root, new client number.
        ' Postings go below that into Fibu and the year folder, assets into ANL and the year
        ' folder. The year folder is Wj_Beginn with its dots removed, so a value in the form
        ' dd.MM.yyyy becomes ddMMyyyy.
        If faktoren.ProviderName.ToLower = "torderel" Then
            ExportPath = Path.Combine(New String() {faktoren.Path_Export_Konvertierung, faktoren.Beraternummer, faktoren.Mandant_Nummer_Alt, "Fibu", subfolder})
            ' The client folder: tdconv.cfg is written here, and TdConvReorg searches below it for
            ' the info files of every year.
            ExportPath2 = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer, faktoren.Mandant_Nummer_Alt) ' 24091
            ExportPath_Anl = Path.Combine(ExportPath2, "ANL", subfolder)

        Else
            ExportPath = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu, "Fibu", subfolder)
            ExportPath2 = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu)
            ExportPath_Anl = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu, "ANL", subfolder)
        End If


        ' Directory.CreateDirectory also creates missing parent folders, so the full client and
        ' year path exists before any writer opens a file there. The ANL folder is not created
        ' here; it is created only when asset files are written.
        If Not System.IO.Directory.Exists(ExportPath) Then
            System.IO.Directory.CreateDirectory(ExportPath)
        End If

        ' ZalvoVo selects the form of output. A value matching neither case leaves only the folder
        ' created above, with no files written and no counters set.
        Dim DateiWjBeginn As String = faktoren.ZalvoVo

        Select Case DateiWjBeginn

            Case "Addison"

                ' Reset so that the link count covers only this call's posting lists.
                BuchungenAnzahlBelegkinks = 0
                ' Written into each year folder and later searched for by name in TdConvReorg, so
                ' both uses must keep the same name.
                Dim DateiWjInfo As String = "wirtschaftsjahrinfo.ini"

                ' Stammdaten Sachkonten
                Try
                    ' One file receives, in order, ledger accounts, sub-accounts, debtors,
                    ' creditors, the first posting list and the second posting list, after one
                    ' header line built from faktoren. Passing False overwrites a file left by an
                    ' earlier run.
                    Using objStreamWriter As StreamWriter = New StreamWriter((Path.Combine(ExportPath, "Addisonimport.csv")), False, System.Text.Encoding.Default)
                        ' write header        faktoren.Konten_von     faktoren.Konten_bis
                        objStreamWriter.WriteLine(New Faktoren().HeaderKonfigurationAddison(faktoren))

                        ' write data
                        For Each Sachkonto_ As Sachkonto In ListeStammSachkonten
                            ' Record type K lines have six fields and leave out KONTENART. Every
                            ' other record type has seven fields, with KONTENART fifth. Short name
                            ' and name are wrapped in double quotes; the other fields are not.
                            If Sachkonto_.SATZART = "K" Then
                                objStreamWriter.WriteLine(Sachkonto_.SATZART & Semikolon & Sachkonto_.MANDANT & Semikolon & Sachkonto_.BUCHUNGSDATUMTAG & Semikolon & Sachkonto_.KONTO & Semikolon & """" & Sachkonto_.KURZBEZ & """" & Semikolon & """" & Sachkonto_.BEZEICHNUNG & """")

                            Else
                                objStreamWriter.WriteLine(Sachkonto_.SATZART & Semikolon & Sachkonto_.MANDANT & Semikolon & Sachkonto_.BUCHUNGSDATUMTAG & Semikolon & Sachkonto_.KONTO & Semikolon & Sachkonto_.KONTENART & Semikolon & """" & Sachkonto_.KURZBEZ & """" & Semikolon & """" & Sachkonto_.BEZEICHNUNG & """")

                            End If
                        Next
                        ' Unterkonto
                        For Each Unterkonto_ As Unterkonto In ListeStammUnterkonten
                            ' Sub-account lines use SATZARTUKTO as record type and add the
                            ' sub-account number after the main account. Only the sub-account name
                            ' is quoted.
                            objStreamWriter.WriteLine(Unterkonto_.SATZARTUKTO & Semikolon & Unterkonto_.MANDANT & Semikolon & Unterkonto_.BUCHUNGSDATUMTAG & Semikolon & Unterkonto_.KONTO & Semikolon & Unterkonto_.UKTO_KONTONR & Semikolon & """" & Unterkonto_.UKTO_KONTOBEZEICHNUNG & """")
                        Next

                        ' write extend
                        ' Addison Stammdaten Debitor
                        For Each Debitor As Personenkonto In ListeStammDebitoren
                            ' Debtor lines have 41 fields. Short name, the three name lines,
                            ' street and city are quoted. Postal, contact and tax fields follow
                            ' unquoted, then three bank blocks of BLZ, account, IBAN, SWIFT and
                            ' ABWIN.
                            objStreamWriter.WriteLine(Debitor.SATZART & Semikolon & Debitor.MANDANT & Semikolon & Debitor.BUCHUNGSDATUMTAG & Semikolon & Debitor.KONTO & Semikolon & """" & Debitor.KURZBEZ & """" & Semikolon & """" & Debitor.BEZEICHNUNG & """" _
                                                      & Semikolon & """" & Debitor.BEZEICHNUNG2 & """" & Semikolon & """" & Debitor.BEZEICHNUNG3 & """" & Semikolon & """" & Debitor.STRASSE & """" & Semikolon & Debitor.PLZ & Semikolon & """" & Debitor.ORT & """" _
                                                      & Semikolon & Debitor.LAND & Semikolon & Debitor.PLZPOSTFACH & Semikolon & Debitor.POSTFACH & Semikolon & Debitor.ANREDE & Semikolon & Debitor.BRANCHE & Semikolon & Debitor.VERDICHTKONTO _
                                                      & Semikolon & Debitor.STEUERNUMMER & Semikolon & Debitor.USTID & Semikolon & Debitor.TELEFON1 & Semikolon & Debitor.TELEFON2 & Semikolon & Debitor.TELEFAX & Semikolon & Debitor.MOBIL _
                                                      & Semikolon & Debitor.EMAIL & Semikolon & Debitor.WEBADRESSE & Semikolon & Debitor.KUNDENNUMMER & Semikolon & Debitor.BLZ1 & Semikolon & Debitor.BANKKONTO1 & Semikolon & Debitor.IBAN1 _
                                                      & Semikolon & Debitor.SWIFT1 & Semikolon & Debitor.ABWIN1 & Semikolon & Debitor.BLZ2 & Semikolon & Debitor.BANKKONTO2 & Semikolon & Debitor.IBAN2 & Semikolon & Debitor.SWIFT2 _
                                                      & Semikolon & Debitor.ABWIN2 & Semikolon & Debitor.BLZ3 & Semikolon & Debitor.BANKKONTO3 & Semikolon & Debitor.IBAN3 & Semikolon & Debitor.SWIFT3 & Semikolon & Debitor.ABWIN3)
                        Next
                        ' Addison Stammdaten Kreditor
                        For Each Kreditor As Personenkonto In ListeStammKreditoren
                            ' Uses exactly the same 41-field layout as the debtor loop, so both
                            ' kinds of record read with one column definition. A change to either
                            ' loop has to be copied to the other.
                            objStreamWriter.WriteLine(Kreditor.SATZART & Semikolon & Kreditor.MANDANT & Semikolon & Kreditor.BUCHUNGSDATUMTAG & Semikolon & Kreditor.KONTO & Semikolon & """" & Kreditor.KURZBEZ & """" & Semikolon & """" & Kreditor.BEZEICHNUNG & """" _
                                                      & Semikolon & """" & Kreditor.BEZEICHNUNG2 & """" & Semikolon & """" & Kreditor.BEZEICHNUNG3 & """" & Semikolon & """" & Kreditor.STRASSE & """" & Semikolon & Kreditor.PLZ & Semikolon & """" & Kreditor.ORT & """" _
                                                      & Semikolon & Kreditor.LAND & Semikolon & Kreditor.PLZPOSTFACH & Semikolon & Kreditor.POSTFACH & Semikolon & Kreditor.ANREDE & Semikolon & Kreditor.BRANCHE & Semikolon & Kreditor.VERDICHTKONTO _
                                                      & Semikolon & Kreditor.STEUERNUMMER & Semikolon & Kreditor.USTID & Semikolon & Kreditor.TELEFON1 & Semikolon & Kreditor.TELEFON2 & Semikolon & Kreditor.TELEFAX & Semikolon & Kreditor.MOBIL _
                                                      & Semikolon & Kreditor.EMAIL & Semikolon & Kreditor.WEBADRESSE & Semikolon & Kreditor.KUNDENNUMMER & Semikolon & Kreditor.BLZ1 & Semikolon & Kreditor.BANKKONTO1 & Semikolon & Kreditor.IBAN1 _
                                                      & Semikolon & Kreditor.SWIFT1 & Semikolon & Kreditor.ABWIN1 & Semikolon & Kreditor.BLZ2 & Semikolon & Kreditor.BANKKONTO2 & Semikolon & Kreditor.IBAN2 & Semikolon & Kreditor.SWIFT2 _
                                                      & Semikolon & Kreditor.ABWIN2 & Semikolon & Kreditor.BLZ3 & Semikolon & Kreditor.BANKKONTO3 & Semikolon & Kreditor.IBAN3 & Semikolon & Kreditor.SWIFT3 & Semikolon & Kreditor.ABWIN3)
                        Next

                        For Each Buchung_ As Buchung In ListeBuchung
                            ' FreieFelderUebernehmen decides the posting layout. A value of 0
                            ' writes 31 fields, with BU_FREIESFELD1 to 5 between BUCH_USTID and
                            ' KOST1. Any other value writes 26 fields without them. Only the
                            ' booking text is quoted.
                            If faktoren.FreieFelderUebernehmen = 0 Then

                                objStreamWriter.WriteLine(Buchung_.SATZART & Semikolon & Buchung_.MANDANT & Semikolon & Buchung_.BUCHUNGSDATUMTAG & Semikolon & Buchung_.BUCHUNGSKREIS & Semikolon & Buchung_.KONTO & Semikolon & Buchung_.UKONTO_KONTO & Semikolon & Buchung_.BELEGNR _
                                                  & Semikolon & Buchung_.BELEGNR2 & Semikolon & Buchung_.BELEGDATUM & Semikolon & Buchung_.BETRAG & Semikolon & Buchung_.WAEHRUNGSID & Semikolon & Buchung_.WKURS & Semikolon & Buchung_.GEGENKONTO & Semikolon & Buchung_.UKONTO_GKONTO _
                                                  & Semikolon & """" & Buchung_.BUCHUNGSTEXT & """" & Semikolon & Buchung_.BUCHUNGSSL & Semikolon & Buchung_.BUCHSTEUERSL & Semikolon & Buchung_.MOSSEULAND_ISO & Semikolon & Buchung_.OPSTEUERSL & Semikolon & Buchung_.LEISTUNGSDATUM _
                                                  & Semikolon & Buchung_.BELEGLINK & Semikolon & Buchung_.BUCH_USTID & Semikolon & Buchung_.BU_FREIESFELD1 & Semikolon & Buchung_.BU_FREIESFELD2 & Semikolon & Buchung_.BU_FREIESFELD3 & Semikolon & Buchung_.BU_FREIESFELD4 _
                                                  & Semikolon & Buchung_.BU_FREIESFELD5 & Semikolon & Buchung_.KOST1 & Semikolon & Buchung_.KOST2 & Semikolon & Buchung_.GKOST1 & Semikolon & Buchung_.GKOST2)

                            Else 'FreieFelderUebernehmen bei Addison über Grunddatei
                                objStreamWriter.WriteLine(Buchung_.SATZART & Semikolon & Buchung_.MANDANT & Semikolon & Buchung_.BUCHUNGSDATUMTAG & Semikolon & Buchung_.BUCHUNGSKREIS & Semikolon & Buchung_.KONTO & Semikolon & Buchung_.UKONTO_KONTO & Semikolon & Buchung_.BELEGNR _
                                                  & Semikolon & Buchung_.BELEGNR2 & Semikolon & Buchung_.BELEGDATUM & Semikolon & Buchung_.BETRAG & Semikolon & Buchung_.WAEHRUNGSID & Semikolon & Buchung_.WKURS & Semikolon & Buchung_.GEGENKONTO & Semikolon & Buchung_.UKONTO_GKONTO _
                                                  & Semikolon & """" & Buchung_.BUCHUNGSTEXT & """" & Semikolon & Buchung_.BUCHUNGSSL & Semikolon & Buchung_.BUCHSTEUERSL & Semikolon & Buchung_.MOSSEULAND_ISO & Semikolon & Buchung_.OPSTEUERSL & Semikolon & Buchung_.LEISTUNGSDATUM _
                                                  & Semikolon & Buchung_.BELEGLINK & Semikolon & Buchung_.BUCH_USTID & Semikolon & Buchung_.KOST1 & Semikolon & Buchung_.KOST2 & Semikolon & Buchung_.GKOST1 & Semikolon & Buchung_.GKOST2)
                            End If

                            ' Counted for every posting written, whichever layout was used.
                            ' Anzahl_Belegkinks therefore equals the number of lines in both lists
                            ' that carry a document link.
                            If Buchung_.BELEGLINK <> "" Then BuchungenAnzahlBelegkinks += 1 ' Zähler füllen

                        Next

                        ' The second posting list is appended with the same layout rules and link
                        ' counting. Below, it adds to the total posting count but not to the
                        ' cost-centre, carry-forward, period or sub-account counters, which scan
                        ' only ListeBuchung.
                        For Each Buchung_ As Buchung In ListeBuchung2
                            If faktoren.FreieFelderUebernehmen = 0 Then

                                objStreamWriter.WriteLine(Buchung_.SATZART & Semikolon & Buchung_.MANDANT & Semikolon & Buchung_.BUCHUNGSDATUMTAG & Semikolon & Buchung_.BUCHUNGSKREIS & Semikolon & Buchung_.KONTO & Semikolon & Buchung_.UKONTO_KONTO & Semikolon & Buchung_.BELEGNR _
                                                  & Semikolon & Buchung_.BELEGNR2 & Semikolon & Buchung_.BELEGDATUM & Semikolon & Buchung_.BETRAG & Semikolon & Buchung_.WAEHRUNGSID & Semikolon & Buchung_.WKURS & Semikolon & Buchung_.GEGENKONTO & Semikolon & Buchung_.UKONTO_GKONTO _
                                                  & Semikolon & """" & Buchung_.BUCHUNGSTEXT & """" & Semikolon & Buchung_.BUCHUNGSSL & Semikolon & Buchung_.BUCHSTEUERSL & Semikolon & Buchung_.MOSSEULAND_ISO & Semikolon & Buchung_.OPSTEUERSL & Semikolon & Buchung_.LEISTUNGSDATUM _
                                                  & Semikolon & Buchung_.BELEGLINK & Semikolon & Buchung_.BUCH_USTID & Semikolon & Buchung_.BU_FREIESFELD1 & Semikolon & Buchung_.BU_FREIESFELD2 & Semikolon & Buchung_.BU_FREIESFELD3 & Semikolon & Buchung_.BU_FREIESFELD4 _
                                                  & Semikolon & Buchung_.BU_FREIESFELD5 & Semikolon & Buchung_.KOST1 & Semikolon & Buchung_.KOST2 & Semikolon & Buchung_.GKOST1 & Semikolon & Buchung_.GKOST2)

                            Else
                                objStreamWriter.WriteLine(Buchung_.SATZART & Semikolon & Buchung_.MANDANT & Semikolon & Buchung_.BUCHUNGSDATUMTAG & Semikolon & Buchung_.BUCHUNGSKREIS & Semikolon & Buchung_.KONTO & Semikolon & Buchung_.UKONTO_KONTO & Semikolon & Buchung_.BELEGNR _
                                                  & Semikolon & Buchung_.BELEGNR2 & Semikolon & Buchung_.BELEGDATUM & Semikolon & Buchung_.BETRAG & Semikolon & Buchung_.WAEHRUNGSID & Semikolon & Buchung_.WKURS & Semikolon & Buchung_.GEGENKONTO & Semikolon & Buchung_.UKONTO_GKONTO _
                                                  & Semikolon & """" & Buchung_.BUCHUNGSTEXT & """" & Semikolon & Buchung_.BUCHUNGSSL & Semikolon & Buchung_.BUCHSTEUERSL & Semikolon & Buchung_.MOSSEULAND_ISO & Semikolon & Buchung_.OPSTEUERSL & Semikolon & Buchung_.LEISTUNGSDATUM _
                                                  & Semikolon & Buchung_.BELEGLINK & Semikolon & Buchung_.BUCH_USTID & Semikolon & Buchung_.KOST1 & Semikolon & Buchung_.KOST2 & Semikolon & Buchung_.GKOST1 & Semikolon & Buchung_.GKOST2)

                            End If
                            If Buchung_.BELEGLINK <> "" Then BuchungenAnzahlBelegkinks += 1 ' Zähler füllen

                        Next
                        objStreamWriter.Close()
                    End Using
                Catch ex As Exception
                    ' A failure here only shows a message. The method then goes on to the balance
                    ' lists, so a partly written import file can sit next to complete other files.
                    MessageBox.Show(ex.Message, "Hinweis Ausgabe", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                ' Nur falls alle Dateien kopiert
                Try
                    ' The balance files need more than one entry in at least one of the three
                    ' lists. With one entry or none in each list, neither Saldenliste.csv nor
                    ' SummenSalden.txt is written.
                    If ListeSaldenDebitoren.Count > 1 Or _
                       ListeSaldenKreditoren.Count > 1 Or _
                       ListeSaldenSachkonten.Count > 1 Then
                        ' Apollo-, Atoss-, CSPlus-, IBV-, Peps-Saldenliste
                        Using objStreamWriter As StreamWriter = New StreamWriter((Path.Combine(ExportPath, "Saldenliste.csv")), False, System.Text.Encoding.GetEncoding(1252))
                            ' These two balance files use the Windows-1252 code page explicitly,
                            ' while the other files use Encoding.Default. Lines follow the order
                            ' ledger accounts, debtors, creditors.
                            objStreamWriter.WriteLine(New Saldo().HeaderSaldenlisteAddison)

                            For Each Sachkonto In ListeSaldenSachkonten
                                ' Only balances with BuKr of 1 or less are listed, unless the
                                ' provider equals the name tested here, in which case every
                                ' company code is written. Opening and closing balances are
                                ' rounded to two decimals with Math.Round, which rounds midpoints
                                ' to even.
                                If Sachkonto.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                    objStreamWriter.WriteLine(Sachkonto.KONTO & Semikolon & """" & Sachkonto.BEZEICHNUNG & """" & Semikolon & Math.Round(Sachkonto.EbSaldo, 2) & Semikolon & Math.Round(Sachkonto.EndSaldo, 2))
                                End If
                            Next
                            For Each Debitor In ListeSaldenDebitoren
                                If Debitor.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                    objStreamWriter.WriteLine(Debitor.KONTO & Semikolon & """" & Debitor.BEZEICHNUNG & """" & Semikolon & Math.Round(Debitor.EbSaldo, 2) & Semikolon & Math.Round(Debitor.EndSaldo, 2))
                                End If
                            Next
                            For Each Kreditor In ListeSaldenKreditoren
                                If Kreditor.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                    objStreamWriter.WriteLine(Kreditor.KONTO & Semikolon & """" & Kreditor.BEZEICHNUNG & """" & Semikolon & Math.Round(Kreditor.EbSaldo, 2) & Semikolon & Math.Round(Kreditor.EndSaldo, 2))
                                End If
                            Next
                        End Using

                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "SummenSalden.txt")), _
                                                                              False, System.Text.Encoding.GetEncoding(1252))

                            ' Holds the same selection of balances in the same order as the CSV,
                            ' but each line is formatted by TxtSaldenliste using faktoren.
                            objstreamwriter.WriteLine(New Saldo().TxtHeaderSaldenliste)

                            For Each dieSaldo In ListeSaldenSachkonten
                                If dieSaldo.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                    objstreamwriter.WriteLine(dieSaldo.TxtSaldenliste(faktoren))
                                End If

                            Next
                            For Each dieSaldo In ListeSaldenDebitoren
                                If dieSaldo.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                    objstreamwriter.WriteLine(dieSaldo.TxtSaldenliste(faktoren))
                                End If
                            Next
                            For Each dieSaldo In ListeSaldenKreditoren
                                If dieSaldo.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                    objstreamwriter.WriteLine(dieSaldo.TxtSaldenliste(faktoren))
                                End If
                            Next
                        End Using
                    End If

                    ' For this provider a combined list of all balances, without the company-code
                    ' filter, is written together with its cfg file. This happens regardless of
                    ' the list-size check above, so empty lists give a file with just the header.
                    If faktoren.ProviderName = "SAP R/3" Then ' 14128 Ausgabe gesamt
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "SaldenlisteGesamt.csv")),
                                                                              False, System.Text.Encoding.Default)
                            objstreamwriter.WriteLine(New Saldo().HeaderGesamt)
                            For Each dieSaldo In ListeSaldenSachkonten
                                objstreamwriter.WriteLine(dieSaldo.SaldenlisteGesamt(faktoren))
                            Next
                            For Each dieSaldo In ListeSaldenDebitoren
                                objstreamwriter.WriteLine(dieSaldo.SaldenlisteGesamt(faktoren))
                            Next
                            For Each dieSaldo In ListeSaldenKreditoren
                                objstreamwriter.WriteLine(dieSaldo.SaldenlisteGesamt(faktoren))
                            Next
                        End Using
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "saldenlistegesamt.cfg")),
                                                                              False, System.Text.Encoding.Default)
                            objstreamwriter.WriteLine(New Saldo().CfgSaldenlisteGesamt(faktoren))
                        End Using
                    End If

                    ' Stammdaten Buchungen, Debitoren, Kreditoren, Sachkonten(, Inventarstamm?)

                    If ListeBuchung.Count > 0 Or _
                        ListeStammDebitoren.Count > 0 Or _
                        ListeStammKreditoren.Count > 0 Or _
                        ListeStammSachkonten.Count > 0 Or _
                        ListeInventarStamm.Count > 0 Then


                        ' These three files are written only when there is at least one posting in
                        ' the first list, a master record or an asset item. An export that has
                        ' only balances or open items gets none of them. TdConvReorg rewrites
                        ' tdconv.cfg later only if it exists.
                        Using objStreamWriter As StreamWriter = New StreamWriter((Path.Combine(ExportPath, "Mandantendaten2.txt")), False, System.Text.Encoding.Default)

                            ' Header WirtschaftsJahresInfos.dbf (tdconv)
                            objStreamWriter.WriteLine(New Mandantenstamm().HeaderMandantenstamm())

                            ' Inhalt WirtschaftsJahresInfos.dbf (tdconv)
                            objStreamWriter.WriteLine(New Mandantenstamm().Mandantendaten2(faktoren))

                        End Using

                        ' tdconv.cfg in the client folder starts with the header, the free-field
                        ' settings and this year's info. TdConvReorg replaces this content
                        ' afterwards with the merged info of all years.
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath2, "tdconv.cfg")), False, System.Text.Encoding.Default)

                            objstreamwriter.WriteLine(New Mandantenstamm().TdConvHeader(faktoren))
                            objstreamwriter.WriteLine(New Mandantenstamm().TdConvFreieFelder(faktoren))
                            objstreamwriter.WriteLine(New Mandantenstamm().WirtschaftsJahresInfo(faktoren, kontenrahmen_Alt))

                        End Using

                        ' Ausgabe der Wirtschaftsjahresinformationen
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, DateiWjInfo)), False, System.Text.Encoding.Default)

                            ' The same fiscal-year info is also stored in the year folder under
                            ' the name in DateiWjInfo, which is the file TdConvReorg collects.
                            objstreamwriter.WriteLine(New Mandantenstamm().WirtschaftsJahresInfo(faktoren, kontenrahmen_Alt))

                        End Using

                    End If

                    ' Stammdaten offene Posten
                    If faktoren.Chk_OpListen = True And ListeOffenePosten.Count > 0 Then
                        ' Open items are written only when the open-item option is set and the
                        ' list has entries. OpImport.cfg is written with them as their
                        ' configuration.
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "OpListe.csv")), False, System.Text.Encoding.Default)

                            objstreamwriter.WriteLine(New OffenerPosten().AusgabeHeader)

                            For Each dieOP In ListeOffenePosten
                                objstreamwriter.WriteLine(dieOP.AusgabeAddison)
                            Next

                        End Using
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "OpImport.cfg")), False, System.Text.Encoding.Default)

                            objstreamwriter.WriteLine(New OffenerPosten().OffenePostenKonfiguration)

                        End Using

                    End If

                    ' Ausgabe Anlagenbuchhaltung
                    If (faktoren.Chk_Anlagenbuchhaltung = True And ListeInventarentwicklung.Count > 0) Or (ListeInventarStamm.Count > 0 And faktoren.ProviderName.ToLower <> "torderel") Then
                        If Not System.IO.Directory.Exists(ExportPath_Anl) Then
                            System.IO.Directory.CreateDirectory(ExportPath_Anl)
                        End If

                        ' Wirtschaftsgutzuordnungstabelle Standard AHK-Abzugsart schreiben
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath_Anl, "AhkAbzugsart.csv")), False, System.Text.Encoding.Default)

                            ' The deduction-type, area overview and client data files each get one
                            ' string built from faktoren alone, not from the lists.
                            objstreamwriter.WriteLine(New Inventarentwicklung().AhkAbzugsart(faktoren))

                        End Using

                        ' Bereichsübersicht
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath_Anl, "bereichsuebersicht.csv")), False, System.Text.Encoding.Default)

                            objstreamwriter.WriteLine(New Inventarentwicklung().Bereichsuebersicht(faktoren))

                        End Using


                        ' Mandantendaten Anlag
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath_Anl, "mandantendaten.csv")), False, System.Text.Encoding.Default)

                            objstreamwriter.WriteLine(New Inventarentwicklung().MandantenstammAnlag(faktoren))

                        End Using

                        ' Ausgabe des Inventarstamms in Spaltenform
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath_Anl, "InventarStamm.csv")), False, System.Text.Encoding.Default)

                            ' The master, development and movement files have no header line. Each
                            ' list entry gives one line, formatted by the entry itself.
                            For Each dasWirtschaftsgut As Wirtschaftsgut In ListeInventarStamm
                                objstreamwriter.WriteLine(dasWirtschaftsgut.AusgabeInventarstamm())
                            Next

                        End Using


                        ' Ausgabe Inventarentwicklungen in FormTiXX 
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath_Anl, "Inventarentwicklung.csv")), False, System.Text.Encoding.Default)

                            For Each dieInventarentwicklung As Inventarentwicklung In ListeInventarentwicklung
                                objstreamwriter.WriteLine(dieInventarentwicklung.AusgabeInventarEntwicklung)
                            Next

                        End Using


                        ' Ausgabe Inventarbewegungen
                        Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath_Anl, "InventarBewegung.csv")), False, System.Text.Encoding.Default)

                            For Each dieInventarbewegung As InventarBewegung In ListeInventarbewegung
                                objstreamwriter.WriteLine(dieInventarbewegung.AusgabeInventarBewegung)
                            Next

                        End Using


                    End If


                    ' ListeStammMandanten may be Nothing, so both checks must pass before
                    ' mandantenErweitert.csv is written. MandantenZMIS later gathers every file of
                    ' that name below the export root.
                    If Not IsNothing(ListeStammMandanten) Then
                        If ListeStammMandanten.Count > 0 Then
                            Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "mandantenErweitert.csv")), _
                                                                                   False, System.Text.Encoding.Default)
                                For Each dasMandantenstamm As Mandantenstamm In ListeStammMandanten
                                    objstreamwriter.WriteLine(dasMandantenstamm.MandantenstammZMIS(faktoren))

                                Next
                            End Using
                            Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "mandantenErweitert.cfg")), _
                                                                                   False, System.Text.Encoding.Default)
                                objstreamwriter.WriteLine(New Mandantenstamm().MandantenZmisCfg())

                            End Using
                        End If
                    End If

                    ' The counters are filled after the files are written and before
                    ' konvertierung.log, so the log line built from faktoren below sees them.
                    faktoren.Anzahl_Debitoren = ListeStammDebitoren.Count
                    faktoren.Anzahl_Kreditoren = ListeStammKreditoren.Count
                    faktoren.Anzahl_Sachkonten = ListeStammSachkonten.Count
                    faktoren.Anzahl_Unterkonten = ListeStammUnterkonten.Count
                    ' The total includes both posting lists; for example, 100 and 20 postings give
                    ' 120.
                    faktoren.Anzahl_Buchungen = ListeBuchung.Count + ListeBuchung2.Count
                    ' Start 24091
                    Dim FakBuchungskreise As New List(Of Long)
                    ' These counters are added to whatever faktoren already holds, and nothing
                    ' here resets them first. They scan only ListeBuchung.
                    For i As Integer = 0 To ListeBuchung.Count - 1
                        If ListeBuchung.Item(i).KOST1 <> "" Then faktoren.Anzahl_Kost1 += 1
                        If ListeBuchung.Item(i).KOST2 <> "" Then faktoren.Anzahl_Kost2 += 1
                        ' Postings with key "7" are counted into Anzahl_Saldovortraege.
                        If ListeBuchung.Item(i).BUCHUNGSSL = "7" Then faktoren.Anzahl_Saldovortraege += 1 ' 23403
                        ' A posting dated before Wj_Beginn or after Wj_Ende counts as a period
                        ' error, so a posting on either boundary date is valid. Convert.ToDateTime
                        ' throws on a date it cannot parse, which jumps to the Catch below and
                        ' skips the log and cfg files.
                        If Convert.ToDateTime(ListeBuchung.Item(i).BUCHUNGSDATUMTAG) < Convert.ToDateTime(faktoren.Wj_Beginn) Or Convert.ToDateTime(ListeBuchung.Item(i).BUCHUNGSDATUMTAG) > Convert.ToDateTime(faktoren.Wj_Ende) Then faktoren.Anzahl_Buchungen_PeriodeFehler += 1
                        If ListeBuchung.Item(i).UKONTO_KONTO <> "" Then faktoren.Anzahl_Buchungen_Ukto_Konto += 1 'Start 24909
                        If ListeBuchung.Item(i).UKONTO_GKONTO <> "" Then faktoren.Anzahl_Buchungen_Ukto_GgKonto += 1
                        FakBuchungskreise.Add(ListeBuchung.Item(i).BUCHUNGSKREIS)
                    Next
                    ' Counts each side once, so a posting that has both a sub-account and a
                    ' counter sub-account adds 2.
                    faktoren.Anzahl_Buchungen_Ukto = faktoren.Anzahl_Buchungen_Ukto_Konto + faktoren.Anzahl_Buchungen_Ukto_GgKonto
                    FakBuchungskreise = FakBuchungskreise.Distinct.ToList
                    If faktoren.ProviderName = "SAP R/3" Or faktoren.ProviderName = "HMD" Then
                        faktoren.Anzahl_Buchungskreise_Alt = faktoren.Anzahl_Buchungskreise_Alt
                    End If
                    'Ende 24091
                    faktoren.Anzahl_Belegkinks = BuchungenAnzahlBelegkinks
                    faktoren.Anzahl_SaldenDebitoren = ListeSaldenDebitoren.Count
                    faktoren.Anzahl_SaldenKreditoren = ListeSaldenKreditoren.Count
                    faktoren.Anzahl_SaldenSachkonten = ListeSaldenSachkonten.Count
                    If faktoren.ProviderName.ToLower <> "torderel" Then
                        faktoren.Anzahl_Inventar_Stamm = ListeInventarStamm.Count
                    End If
                    If Not System.IO.Directory.Exists(ExportPath) Then
                        System.IO.Directory.CreateDirectory(ExportPath)
                    End If

                    ' konvertierung.log gets the faktoren summary first, then one line for each
                    ' entry of dictSkipkonten in the Kontenrahmen passed in.
                    Using objstreamwriter As New StreamWriter((Path.Combine(ExportPath, "konvertierung.log")), False, System.Text.Encoding.Default)

                        objstreamwriter.WriteLine(faktoren.FaktorenToList)
                        For Each item In kontenrahmen_Alt.dictSkipkonten
                            objstreamwriter.WriteLine(item)
                        Next

                    End Using

                    If Not System.IO.Directory.Exists(ExportPath) Then
                        System.IO.Directory.CreateDirectory(ExportPath)
                    End If
                    Dim myPath As String = String.Empty
                    Dim listDatenkonverter As New List(Of String)
                    ' File.WriteAllLines writes the one-item list as Datenkonverter.cfg, replacing
                    ' any earlier file.
                    myPath = System.IO.Path.Combine(ExportPath, "Datenkonverter.cfg")
                    listDatenkonverter.Add(CType((New Mandantenstamm()).DatenkonverterCfg(faktoren), String))
                    System.IO.File.WriteAllLines(myPath, listDatenkonverter.ToArray, System.Text.Encoding.Default)

                    If faktoren.MehrJahresUebernahme = 0 Then

                        Dim iAnzFehlendeSachkonten As Integer = kontenrahmen_Alt.dictKrUmleitungFehlende.Count

                    End If

                Catch ex As Exception
                    ' Any failure in this block stops the files that would follow it, and the
                    ' message names the folder. TdConvReorg and MandantenZMIS below still run.
                    MessageBox.Show("Fehler beim Speichern der Datei(en)" & Environment.NewLine & Environment.NewLine _
                        & ExportPath & Environment.NewLine & Environment.NewLine & ex.Message, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                ' 24091 Konsolidierung ZMIS
                TdConvReorg(ExportPath2, DateiWjInfo, faktoren)

                ' Datei (neu) erzeugen
                If Not IsNothing(ListeStammMandanten) Then
                    If ListeStammMandanten.Count > 0 Then
                        ' Runs after this client's mandantenErweitert.csv has been written, so the
                        ' combined list includes it.
                        MandantenZMIS(faktoren)
                    End If
                End If

            ' In this case no import files are written. Counters are filled first, then the lists
            ' go to AusgabeBuchungenMTA, and Saldenliste.csv is still written to the year folder.
            Case "Akte"
                '  Mehrjahresumstellung für die Weitergabe in den MTA-Konverter auswerten
                ' Ansonsten werden die Counter falsch gesetzt (=0)

                ' Mehrjahresumstellung: relevant flaggen in Abhängigkeit der Wahlabfrage.
                Dim iDokumenteSBA As Integer = faktoren.Dokumente_SBA
                Dim iDokumenteFilesystem As Integer = faktoren.Dokumente_Filesystem
                Dim iDokumenteDocuware As Integer = faktoren.Dokumente_Docuware

                ' These four flags, read once, decide which builder parts AusgabeBuchungenMTA
                ' runs: postings, open items, assets and balance lists.
                Dim ChkAnlag As Boolean = faktoren.Chk_Anlagenbuchhaltung
                Dim ChkOpListen As Boolean = faktoren.Chk_OpListen
                Dim ChkBuchungen As Boolean = faktoren.Chk_Buchungen
                Dim ChkSaldenListen As Boolean = faktoren.Chk_Saldenlisten

                Dim DArrayWjBeginn As String = faktoren.Wj_Beginn
                Dim DArrayWjEnde As String = faktoren.Wj_Ende
                ' The archive always uses the new client number, even for the provider whose
                ' folder path uses the old one.
                Dim sExportMand As String = faktoren.Mandant_Nummer_Neu

                faktoren.Anzahl_Debitoren = ListeStammDebitoren.Count
                faktoren.Anzahl_Kreditoren = ListeStammKreditoren.Count
                faktoren.Anzahl_Sachkonten = ListeStammSachkonten.Count
                faktoren.Anzahl_Unterkonten = ListeStammUnterkonten.Count
                faktoren.Anzahl_Buchungen = ListeBuchung.Count + ListeBuchung2.Count

                ' Start 24091
                Dim FakBuchungskreise As New List(Of Long)
                For ii As Integer = 0 To ListeBuchung.Count - 1
                    If ListeBuchung.Item(ii).KOST1 <> "" Then faktoren.Anzahl_Kost1 += 1
                    If ListeBuchung.Item(ii).KOST2 <> "" Then faktoren.Anzahl_Kost2 += 1
                    If ListeBuchung.Item(ii).BUCHUNGSSL = "7" Then faktoren.Anzahl_Saldovortraege += 1 ' 23403
                    ' As in the file case, an unparsable date throws. Here there is no Try, so the
                    ' exception leaves DateienErstellen and nothing after it runs, including the
                    ' archive.
                    If Convert.ToDateTime(ListeBuchung.Item(ii).BUCHUNGSDATUMTAG) < Convert.ToDateTime(faktoren.Wj_Beginn) Or Convert.ToDateTime(ListeBuchung.Item(ii).BUCHUNGSDATUMTAG) > Convert.ToDateTime(faktoren.Wj_Ende) Then faktoren.Anzahl_Buchungen_PeriodeFehler += 1
                    If ListeBuchung.Item(ii).UKONTO_KONTO <> "" Then faktoren.Anzahl_Buchungen_Ukto_Konto += 1 'Start 24909
                    If ListeBuchung.Item(ii).UKONTO_GKONTO <> "" Then faktoren.Anzahl_Buchungen_Ukto_GgKonto += 1
                    FakBuchungskreise.Add(ListeBuchung.Item(ii).BUCHUNGSKREIS)
                Next
                faktoren.Anzahl_Buchungen_Ukto = faktoren.Anzahl_Buchungen_Ukto_Konto + faktoren.Anzahl_Buchungen_Ukto_GgKonto
                FakBuchungskreise = FakBuchungskreise.Distinct.ToList
                If faktoren.ProviderName = "SAP R/3" Or faktoren.ProviderName = "HMD" Then
                    'Kein Ausgabesatz für Faktoren
                    faktoren.Anzahl_Buchungskreise_Alt = faktoren.Anzahl_Buchungskreise_Alt
                End If
                'Ende 24091

                BuchungenAnzahlBelegkinks = 0
                ' The link counter is computed in its own loops here, because no posting lines are
                ' written in this case.
                For Each Buchung_ As Buchung In ListeBuchung
                    If Buchung_.BELEGLINK <> "" Then BuchungenAnzahlBelegkinks += 1 ' Zähler füllen
                Next
                For Each Buchung_ As Buchung In ListeBuchung2
                    If Buchung_.BELEGLINK <> "" Then BuchungenAnzahlBelegkinks += 1 ' Zähler füllen
                Next
                faktoren.Anzahl_Belegkinks = BuchungenAnzahlBelegkinks
                faktoren.Anzahl_SaldenDebitoren = ListeSaldenDebitoren.Count
                faktoren.Anzahl_SaldenKreditoren = ListeSaldenKreditoren.Count
                faktoren.Anzahl_SaldenSachkonten = ListeSaldenSachkonten.Count

                If faktoren.ProviderName.ToLower <> "torderel" Then
                    faktoren.Anzahl_Inventar_Stamm = ListeInventarStamm.Count

                End If

                ' Only ListeBuchung goes to the builder as postings; ListeBuchung2 enters only the
                ' counts. The ANL path passed here is built the same way as ExportPath_Anl, and
                ' iDokumenteSBA is the only document setting handed on.
                If Not AusgabeBuchungenMTA(sExportMand, DArrayWjBeginn, DArrayWjEnde, _
                                    faktoren, ListeBuchung, ListeStammSachkonten, _
                                    ListeOffenePosten, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeStammDebitoren, ListeStammKreditoren, _
                                    ListeInventarStamm, ListeInventarentwicklung, ListeInventarbewegung, ListeInvestitionsabzugsbetrag, ListeInvestitionsabzugsbetragInvZuordnung, _
                                    ExportPath, System.IO.Path.Combine(ExportPath2, "ANL", Replace(DArrayWjBeginn, ".", "")), iDokumenteSBA, ChkAnlag, ChkOpListen, ChkBuchungen, ChkSaldenListen) Then
                    ' A False result only shows a message, and the balance list below is still
                    ' written.
                    MessageBox.Show("Fehler beim Erstellen des Archivs" & Environment.NewLine & Environment.NewLine & ExportPath, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                ' Nur falls alle Dateien kopiert
                If ListeSaldenDebitoren.Count > 1 Or _
                   ListeSaldenKreditoren.Count > 1 Or _
                   ListeSaldenSachkonten.Count > 1 Then
                    ' Apollo-, Atoss-, CSPlus-, IBV-, Peps-Saldenliste

                    Using objStreamWriter As StreamWriter = New StreamWriter((Path.Combine(ExportPath, "Saldenliste.csv")), False, System.Text.Encoding.GetEncoding(1252))
                        ' Uses the same filter, rounding, code page and file name as the balance
                        ' list in the first case.
                        objStreamWriter.WriteLine(New Saldo().HeaderSaldenlisteAddison)

                        For Each Sachkonto In ListeSaldenSachkonten
                            If Sachkonto.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                objStreamWriter.WriteLine(Sachkonto.KONTO & Semikolon & """" & Sachkonto.BEZEICHNUNG & """" & Semikolon & Math.Round(Sachkonto.EbSaldo, 2) & Semikolon & Math.Round(Sachkonto.EndSaldo, 2))
                            End If
                        Next
                        For Each Debitor In ListeSaldenDebitoren
                            If Debitor.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                objStreamWriter.WriteLine(Debitor.KONTO & Semikolon & """" & Debitor.BEZEICHNUNG & """" & Semikolon & Math.Round(Debitor.EbSaldo, 2) & Semikolon & Math.Round(Debitor.EndSaldo, 2))
                            End If
                        Next
                        For Each Kreditor In ListeSaldenKreditoren
                            If Kreditor.BuKr <= 1 Or faktoren.ProviderName = "SAP R/3" Then
                                objStreamWriter.WriteLine(Kreditor.KONTO & Semikolon & """" & Kreditor.BEZEICHNUNG & """" & Semikolon & Math.Round(Kreditor.EbSaldo, 2) & Semikolon & Math.Round(Kreditor.EndSaldo, 2))
                            End If
                        Next
                    End Using

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds tdconv.cfg in the client folder from every fiscal-year info file found below it.
    ''' The newest year's file is copied whole. Older files add only their WJ lines, renumbered by
    ''' position. Listed providers also get a company-code line.
    ''' </summary>
    Private Sub TdConvReorg(ByVal ExportpfadTdConv As String, _
             ByVal DateiWjInfo As String, ByVal faktoren As Faktoren)

        'Neue bzw. Erweiterte Eintragunmg der Servicedaten für tdconv, z.B. zum Zeitpunkt der Konvertierung 
        'insbesondere relevant im Rahmen einer ZMIS-Konvertierung, da diese nicht
        'über den Konverterpasswordmanager läuft.

        Dim InhalteWjFile As New List(Of String)
        Dim myinhalteServicedaten As New List(Of String)
        Dim Satz As String = ""
        Dim DateiTdConv As String = "tdconv.cfg"
        Dim FilePath As String = ""
        Dim Wirtschaftsjahr As Long = 0

        ' AllDirectories finds the info file in every year folder of this client, including years
        ' written by earlier calls.
        Dim FileEntries As String() = Directory.GetFiles(ExportpfadTdConv, DateiWjInfo.ToLower, _
                                                         SearchOption.AllDirectories)
        Dim FileEntry As String
        For Each FileEntry In FileEntries
            Dim FInfo As New FileInfo(FileEntry)
            FilePath = FInfo.FullName.ToString
            ' Substring(4, 4) expects the folder name in the year-folder form ddMMyyyy and takes
            ' yyyy. A shorter name throws before the Try is reached.
            Wirtschaftsjahr = CLng(FInfo.Directory.Name.Substring(4, 4))
            Try
                InhalteWjFile.Add(Wirtschaftsjahr & ";" & FilePath)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Next

        ' Each entry has the form "year;path". With four-digit years the text sort matches year
        ' order, and Reverse puts the newest year at index 0.
        InhalteWjFile.Sort()
        InhalteWjFile.Reverse()

        ' Kopfsätze erzeugen
        ' jede bekannte Datei öffnen, erste Datei: ersten Satz ermitteln, dahinter 
        ' jeden Satz aus allen weiteren WJ-Dateien prüfen, ob Comparer gegeben ist
        ' wenn ja: entfernen
        'comparer definieren, für WirtschaftsJahresInfos.ini datei
        'comparer: "WJ AktBuchungsmonat=..."

        myinhalteServicedaten.Add((New Mandantenstamm()).TdConvHeader(faktoren))
        ' The cfg is built fresh: header and free-field lines come from faktoren, followed by the
        ' year lines. Nothing is read from the existing tdconv.cfg.
        myinhalteServicedaten.Add((New Mandantenstamm()).TdConvFreieFelder(faktoren))

        For index As Integer = 0 To InhalteWjFile.Count - 1
            Dim dateiPath As String = Split(InhalteWjFile.Item(index), ";")(1)
            ' The newest year's file is taken line for line with all double quotes removed, and
            ' its lines keep their own numbering.
            If index = 0 Then
                Using objFileReader As System.IO.StreamReader = FileIO.FileSystem.OpenTextFileReader(dateiPath, System.Text.Encoding.Default)
                    While objFileReader.Peek <> -1
                        Satz = objFileReader.ReadLine
                        Satz = Replace(Satz, Chr(34), "")
                        myinhalteServicedaten.Add(Satz) ' Hinzufügen des ersten Satzes
                    End While
                    objFileReader.Close()
                End Using

            ElseIf index > 0 Then

                Using objFileReader As System.IO.StreamReader = FileIO.FileSystem.OpenTextFileReader(dateiPath, System.Text.Encoding.Default)
                    While objFileReader.Peek <> -1
                        Satz = objFileReader.ReadLine
                        Satz = Replace(Satz, Chr(34), "")
                        If Not IsNothing(Satz) Then
                            ' From older years, lines starting "1 WJ AktBuchungsmonat=" and lines
                            ' not starting "1 WJ" are dropped; every other line is kept after
                            ' renumbering.
                            If Satz.StartsWith("1 WJ AktBuchungsmonat=") Then
                                Satz = ""
                            ElseIf Not Satz.StartsWith("1 WJ") Then
                                Satz = ""

                            Else  ' mach mal
                                ' The number follows the file's position in the sorted list: the
                                ' second newest file becomes "2 WJ", the third "3 WJ". Replace
                                ' changes every "1 WJ" in the line. "WJ Typ=0" becomes "WJ Typ=2"
                                ' for these older years.
                                Satz = Replace(Satz, "1 WJ", (index + 1) & " WJ")
                                Satz = Replace(Satz, "WJ Typ=0", "WJ Typ=2")
                                myinhalteServicedaten.Add(Satz)
                            End If
                        End If
                        Satz = ""
                    End While
                    objFileReader.Close()
                End Using
            End If
        Next
        ' The company-code line is appended only for the providers listed. Some names are compared
        ' in lower case, others exactly as written.
        If faktoren.ProviderName.ToLower = "torderel" Or faktoren.ProviderName.ToLower = "agenda" _
            Or faktoren.ProviderName = "HMD" Or faktoren.ProviderName.ToLower = "aktesbs" _
            Or faktoren.ProviderName = "cs:Plus" Or faktoren.ProviderName = "DALTETEC Rewe neo®" _
            Or faktoren.ProviderName = "tse:nit" Or faktoren.ProviderName.ToLower = "fibunet" Then
            myinhalteServicedaten.Add(CType((New Mandantenstamm()).TdConvBuchungsKreise(faktoren), String))
        End If

        ' Only an existing tdconv.cfg is replaced, so a client whose call skipped the master-data
        ' block above gets no cfg from here.
        If System.IO.File.Exists(Path.Combine(ExportpfadTdConv, DateiTdConv)) Then
            System.IO.File.WriteAllLines(Path.Combine(ExportpfadTdConv, DateiTdConv), myinhalteServicedaten.ToArray, System.Text.Encoding.Default)
        End If
    End Sub

    ''' <summary>
    ''' Joins every mandantenErweitert.csv found anywhere below the export root into
    ''' mandantenAlle.csv there, and writes a one-line mandantenAlle.cfg next to it.
    ''' </summary>
    Private Sub MandantenZMIS(ByVal faktoren As Faktoren)

        Dim InhalteZmis As New List(Of String)
        Dim InhalteMandanten As New List(Of String)
        Dim InhalteMandantenCfg As New List(Of String)
        Dim Satz As String = ""
        Dim DateiMandanten As String = "mandantenAlle.csv"
        Dim DateiMandantenCfg As String = "mandantenAlle.cfg"
        Dim FilePath As String = ""
        Dim Wirtschaftsjahr As Long = 0

        ' The search covers all clients and all years below the export root, and files are read in
        ' the order GetFiles returns them.
        Dim FileEntries As String() = Directory.GetFiles(faktoren.Path_Export_Konvertierung, "mandantenErweitert.csv", _
                                                         SearchOption.AllDirectories)
        Dim FileEntry As String
        For Each FileEntry In FileEntries
            Dim FInfo As New FileInfo(FileEntry)
            FilePath = FInfo.FullName.ToString
            ' The folder holding each mandantenErweitert.csv is a year folder, so Substring(4, 4)
            ' takes yyyy from ddMMyyyy. Only the path part of each entry is read back below.
            Wirtschaftsjahr = CLng(FInfo.Directory.Name.Substring(4, 4))
            Try
                InhalteZmis.Add(Wirtschaftsjahr & ";" & FilePath)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Next

        For index As Integer = 0 To InhalteZmis.Count - 1
            Dim dateiPath As String = Split(InhalteZmis.Item(index), ";")(1)

            ' Lines are copied unchanged, quotes included, unlike the quote removal in
            ' TdConvReorg.
            Using objFileReader As System.IO.StreamReader = FileIO.FileSystem.OpenTextFileReader(dateiPath, System.Text.Encoding.Default)
                While objFileReader.Peek <> -1
                    Satz = objFileReader.ReadLine
                    InhalteMandanten.Add(Satz)
                End While
                objFileReader.Close()
            End Using
        Next
        ' The cfg text comes from the same MandantenZmisCfg that writes each
        ' mandantenErweitert.cfg.
        InhalteMandantenCfg.Add((New Mandantenstamm()).MandantenZmisCfg)

        ' File.WriteAllLines creates or replaces the file. Each write has its own Try, so a
        ' failure on the list file still lets the cfg file be written.
        If System.IO.File.Exists(Path.Combine(faktoren.Path_Export_Konvertierung, DateiMandanten)) Then
            Try
                System.IO.File.WriteAllLines(Path.Combine(faktoren.Path_Export_Konvertierung, DateiMandanten), InhalteMandanten.ToArray, System.Text.Encoding.Default)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Hinweis Ausgabe", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Try
                System.IO.File.WriteAllLines(Path.Combine(faktoren.Path_Export_Konvertierung, DateiMandantenCfg), InhalteMandantenCfg.ToArray, System.Text.Encoding.Default)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Hinweis Ausgabe", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Else

            Try
                System.IO.File.WriteAllLines(Path.Combine(faktoren.Path_Export_Konvertierung, DateiMandanten), InhalteMandanten.ToArray, System.Text.Encoding.Default)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Hinweis Ausgabe", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Try
                System.IO.File.WriteAllLines(Path.Combine(faktoren.Path_Export_Konvertierung, DateiMandantenCfg), InhalteMandantenCfg.ToArray, System.Text.Encoding.Default)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Hinweis Ausgabe", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Hands the client's lists to BuildMTA, with one builder instance per enabled data type. It
    ''' returns True only if every SchreibeBuchungenMta call returned True. Several lists arrive
    ''' typed as Object and are used late-bound, for example .Count on ListeKunden.
    ''' </summary>
    Private Function AusgabeBuchungenMTA(ByVal Mandant As String, ByVal WjBeginn As String, _
                                        ByVal WjEnde As String, ByVal Faktoren As Faktoren, _
                                        ByVal ListeMtaBu As Object, _
                                        ByVal ListeMtaSKto As Object, _
                                        ByVal ListeMtaOp As Object, _
                                        ByVal ListeSaldenDebitoren As Object, _
                                        ByVal ListeSaldenKreditoren As Object, _
                                        ByVal ListeSaldenSachkonten As Object, _
                                        ByVal ListeKunden As Object, _
                                        ByVal ListeLieferanten As Object, _
                                        ByVal ListeInventarStamm As List(Of Wirtschaftsgut), _
                                        ByVal ListeInventarentwicklung As List(Of Inventarentwicklung), _
                                        ByVal ListeInventarbewegung As List(Of InventarBewegung), _
                                        ByVal ListeInvestitionsabzugsbetrag As List(Of Investitionsabzugsbetrag), _
                                        ByVal ListeInvestitionsabzugsbetragInvZuordnung As List(Of InvestitionsabzugsbetragInvZuordnung), _
                                        ByVal Exportpfad As String, _
                                        ByVal AnlVerzeichnis As String, _
                                        ByVal DokumenteSBA As Integer, _
                                        ByVal ChkAnlag As Object, _
                                        ByVal ChkOpListen As Object, _
                                        ByVal ChkBuchungen As Object, _
                                        ByVal ChkSaldenListen As Object) As Boolean


        Dim Mandant_neu As New TelroVo.Toolbox.MTABuilder.Daten.Mandant
        Dim Schreibstatus As Boolean = True

        ' Any runtime error, such as a bad date string or a builder call that throws, jumps to
        ' errtxt and returns False. Parts already written are not undone, and SchreibeStatus is
        ' not called.
        On Error GoTo errtxt

        Dim ProgrammName As String
        ' The program name passed to the builder comes from the running executable's file name,
        ' compared in lower case; any other host gets a fixed fallback text.
        Dim dasProgramm As String = System.AppDomain.CurrentDomain.FriendlyName.ToLower
        Select Case dasProgramm
            Case "datenkonverter.exe"
                ProgrammName = "GDPdU-Konverter"

            Case "archivdvdkonverter.exe"
                ProgrammName = "DVD-Konverter"

            Case Else
                ProgrammName = "Programm unbekannt"
        End Select
        Mandant_neu.MandNr = Mandant
        ' WjBeginn and WjEnde must be in the form dd.MM.yyyy: characters 7 to 10 hold the year, 4
        ' to 5 the month and 1 to 2 the day. DateSerial converts these substrings to numbers.
        Mandant_neu.WjVon = DateSerial(WjBeginn.Substring(6, 4), WjBeginn.Substring(3, 2), WjBeginn.Substring(0, 2))
        Mandant_neu.WjBis = DateSerial(WjEnde.Substring(6, 4), WjEnde.Substring(3, 2), WjEnde.Substring(0, 2))

        ' Both redirection helpers are built from the client number once and shared by every
        ' builder call below.
        Dim iBuKreisUmleiten As New TelroVo.Toolbox.MTABuilder.Funktion.BkUmleiten(Mandant)
        Dim iKrUmleiten As New TelroVo.Toolbox.MTABuilder.Funktion.KkUmleiten(Mandant)
        Dim abspeichern As TelroVo.Toolbox.MTABuilder.BuildMTA

        ' With MandWechsel equal to 1, the builder's shared state is reset before this client's
        ' parts are added; other values skip the reset.
        If MandWechsel = 1 Then
            BuildMTA.Init()
        End If


        ' Each enabled part uses its own BuildMTA constructor overload, and its result is ANDed
        ' into Schreibstatus. One False makes the total False, but later parts still run.
        If ChkBuchungen Then
            abspeichern = New BuildMTA(Mandant_neu, ListeMtaBu, ListeMtaSKto, Exportpfad, DokumenteSBA)

            Schreibstatus = Schreibstatus And abspeichern.SchreibeBuchungenMta(ProgrammName, Faktoren, _
                                                                               iBuKreisUmleiten, iKrUmleiten, _
                                                                               MandWechsel, LastMandWj)
            abspeichern = Nothing
        End If

        If ChkOpListen Then
            ' The open-item builder gets no account list, only the open items, export folder and
            ' document setting.
            abspeichern = New BuildMTA(Mandant_neu, ListeMtaOp, Exportpfad, DokumenteSBA)
            Schreibstatus = Schreibstatus And abspeichern.SchreibeBuchungenMta(ProgrammName, Faktoren, _
                                                                               iBuKreisUmleiten, iKrUmleiten, _
                                                                               MandWechsel, LastMandWj)
            abspeichern = Nothing
        End If

        ' The asset builder takes Beraternummer and the export root from Myfaktoren, set at the
        ' start of DateienErstellen, together with the ANL folder and the year folder.
        If ChkAnlag Then
            'Inventarstamm/Neugüter kommt nach der MandantenNr
            abspeichern = New BuildMTA(Me.Myfaktoren.Beraternummer, Mandant_neu, Faktoren, ListeInventarStamm, _
                                       ListeInventarentwicklung, ListeInventarbewegung, ListeInvestitionsabzugsbetrag, _
                                       ListeInvestitionsabzugsbetragInvZuordnung, AnlVerzeichnis, _
                                       Me.Myfaktoren.Path_Export_Konvertierung, Exportpfad)
            Schreibstatus = Schreibstatus And abspeichern.SchreibeBuchungenMta(ProgrammName, Faktoren, _
                                                                               iBuKreisUmleiten, iKrUmleiten, _
                                                                               MandWechsel, LastMandWj)
            abspeichern = Nothing
        End If


        If ChkSaldenListen Then
            ' Balance lists for debtors, creditors and ledger accounts go into one builder
            ' instance.
            abspeichern = New BuildMTA(Mandant_neu, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, Exportpfad)
            Schreibstatus = Schreibstatus And abspeichern.SchreibeBuchungenMta(ProgrammName, Faktoren, _
                                                                               iBuKreisUmleiten, iKrUmleiten, _
                                                                              MandWechsel, LastMandWj)
            abspeichern = Nothing
        End If


        ' Customers and suppliers are written whenever their lists have entries, regardless of any
        ' option flag. Both use the same constructor overload with a DatenArt value.
        If True And ListeKunden.Count > 0 Then
            abspeichern = New BuildMTA(Mandant_neu, BuildMTA.DatenArt.Kunden, ListeKunden, Exportpfad)
            Schreibstatus = Schreibstatus And abspeichern.SchreibeBuchungenMta(ProgrammName, Faktoren, _
                                                                               iBuKreisUmleiten, iKrUmleiten, _
                                                                             MandWechsel, LastMandWj)
            abspeichern = Nothing
        End If
        If True And ListeLieferanten.Count > 0 Then
            abspeichern = New BuildMTA(Mandant_neu, BuildMTA.DatenArt.Lieferanten, ListeLieferanten, Exportpfad)
            Schreibstatus = Schreibstatus And abspeichern.SchreibeBuchungenMta(ProgrammName, Faktoren, _
                                                                               iBuKreisUmleiten, iKrUmleiten, _
                                                                              MandWechsel, LastMandWj)
            abspeichern = Nothing
        End If

        ' The result is set before the status step, so an error inside SchreibeStatus still
        ' returns False through errtxt.
        AusgabeBuchungenMTA = Schreibstatus

        ' SchreibeStatus runs only for the last client and year, after all of its parts have been
        ' written.
        If LastMandWj Then
            BuildMTA.SchreibeStatus()
        End If

        Exit Function

errtxt:
        AusgabeBuchungenMTA = False
    End Function

    ''' <summary>
    ''' Converts the calendar month of Zeitraum into the month number within a fiscal year starting
    ''' in the month of WjBeginn. For a start in month 4, month 6 gives 6 + 1 - 4 = 3 and month 2
    ''' gives 2 + 13 - 4 = 11. A January start returns the calendar month unchanged, and 0 is
    ''' returned if either string is not a date.
    ''' </summary>
    Function ErmittelnWirtschaftsmonat(ByVal WjBeginn As String, ByVal Zeitraum As String) As Integer

        On Error GoTo errtxt
        Dim WjBeginn_kor As DateTime
        Dim Wirtschaftsmonat_kor As DateTime
        Dim WirtschaftsMonat As Integer = 0

        ' IsDate and Convert.ToDateTime read the strings with the current culture, so both must
        ' match its date format.
        If IsDate(WjBeginn) AndAlso IsDate(Zeitraum) Then
            WjBeginn_kor = Convert.ToDateTime(WjBeginn)
            Wirtschaftsmonat_kor = Convert.ToDateTime(Zeitraum)

            ' Default result, kept as it is when the fiscal year starts in January.
            WirtschaftsMonat = Wirtschaftsmonat_kor.Month

            If WjBeginn_kor.Month > 1 Then
                ' Months from the start month onward count up from 1, and earlier months wrap to
                ' the end. For a start in month 4, month 3 gives 12 and month 12 gives 9, so the
                ' result stays between 1 and 12.
                If WjBeginn_kor.Month > 1 And Wirtschaftsmonat_kor.Month >= WjBeginn_kor.Month Then
                    WirtschaftsMonat = Wirtschaftsmonat_kor.Month + 1 - WjBeginn_kor.Month
                End If
                If WjBeginn_kor.Month > 1 And Wirtschaftsmonat_kor.Month < WjBeginn_kor.Month Then
                    WirtschaftsMonat = Wirtschaftsmonat_kor.Month + 13 - WjBeginn_kor.Month
                End If
            End If
        End If

        ErmittelnWirtschaftsmonat = WirtschaftsMonat
        Exit Function

' Reached only on a runtime error; it returns whatever month had been computed, or 0 if none had.
errtxt:
        ErmittelnWirtschaftsmonat = WirtschaftsMonat
        Exit Function
    End Function
End Class
End Namespace
