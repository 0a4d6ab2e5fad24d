' Converts one export folder of CSV files (accounts, persons, postings, balances, client master
' data, receipts) either into delimited Addison-style import lines or, for the "Akte" format, into
' objects handed to BuildMTA. The caller fills the public properties first. MandantEinlesen then
' scans every subfolder for mandantendaten.csv and fills three DataTables, and
' AusgabeKonfigurationAddison and AusgabeKonfigurationMandant clear the output lists and add their
' header lines. OrdnerAuslesen hands each known CSV to a reader that appends to ListeAddison,
' ListeSaldenAlle and the MTA lists, and DateienErstellen moves receipts, copies asset files and
' writes the result. Because AusgabeKonfigurationAddison clears the lists the readers fill,
' calling it after OrdnerAuslesen discards the read data; the readers also share scratch fields
' (Daten, counter, Datei, the current BU, PK, SK objects and MD), and paths one method sets are
' read by later ones.
Option Explicit On
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security
Imports System.Text
Imports System.Data

Imports TelroVo.Toolbox.Common.MultiTif
Imports TelroVo.Toolbox.Common
Imports TelroVo.Toolbox.Common.Exceptions
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.MTABuilder

''' <summary>
''' Every method keeps its records, lists and paths in instance fields rather than locals, so one
''' instance handles one import at a time; two imports run through the same instance at once would
''' mix their lists and paths.
''' </summary>
Public Class TorderelImport

    ''' <summary>
    ''' Selects the output. The readers compare it case-insensitively with "addison" and "akte",
    ''' while the receipt handlers, AusgabeKonfigurationAddison and DateienErstellen compare it
    ''' case-sensitively with "Addison" and "Akte". A value spelled "addison" therefore gets the
    ''' Addison Buchungskreis rule but no Addison header and no written files.
    ''' </summary>
    Public Property AusgabeFormat As String
    Public Property FileExtension As String
    Public Property VersteuArt As String
    Public Property VersteuZeitraum As String
    ''' <summary>
    ''' Separator placed between the fields of every line this class builds for ListeAddison,
    ''' ListeSaldenAlle and ListeMandantendaten; the input files are always split on ";" whatever
    ''' this value is.
    ''' </summary>
    Public Property Dlm As String
    Public Property PathImport As String
    Public Property PathBasisExport As String
    ''' <summary>
    ''' Overwritten by MandantEinlesen for each mandantendaten.csv line, so after a scan it holds
    ''' the Fibu path built from the last line read. BeleglinkSbaErmitteln and BelegeKopierenSBA put
    ''' receipts here, DateienErstellen writes the output files here, and AusgabeMTA derives the ANL
    ''' path from it.
    ''' </summary>
    Public Property PathExportBuchungen As String
    ''' <summary>
    ''' Target folder for the five asset CSV files and the rewritten mandantendaten.csv;
    ''' AnlagKopieren creates it when missing and AnlMandantenummerChange writes into it.
    ''' </summary>
    Public Property PathAnlagenbuchhaltung As String
    ''' <summary>
    ''' Written by AnlMandantenummerChange into column 1 of the copied mandantendaten.csv; the
    ''' readers only assign it to itself.
    ''' </summary>
    Public Property MandantAlt As String
    ''' <summary>
    ''' Converted with CLng for the MANDANT of every record and used as a folder name under
    ''' PathAddisonDaten. A non-numeric value makes CLng throw: the per-line Try blocks of the
    ''' Sachkonten, Personen and Salden readers turn that into one message per line, while
    ''' BuchungenEinlesen has no Try, so there the exception leaves OrdnerAuslesen.
    ''' </summary>
    Public Property MandantNeu As String
    Public Property NameMandant As String
    ''' <summary>
    ''' Expected as dd.mm.yyyy, because AusgabeMTA slices characters 0-1, 3-4 and 6-9 for day, month
    ''' and year. It is also written as BUCHUNGSDATUMTAG of every account record and passed to
    ''' faktoren for each posting.
    ''' </summary>
    Public Property WjBeginn As String
    Public Property WjEnde As String
    ''' <summary>
    ''' This flag and the two below are strings compared with the number 1, so VB converts them to
    ''' numbers for the comparison and a non-numeric value throws. BuchungenEinlesen tests them in
    ''' the order filesystem, SBA, Docuware and DateienErstellen in the order filesystem, SBA; the
    ''' first one equal to 1 wins.
    ''' </summary>
    Public Property DokumenteFilesystem As String
    Public Property DokumenteDocuware As String
    Public Property DokumenteSBA As String
    ''' <summary>
    ''' Compared with 1 and 0 in the TIF branches of the receipt handlers; any other value leaves a
    ''' TIF link as matched and copies nothing.
    ''' </summary>
    Public Property MergenTiffJa As String
    Public Property SkrAlt As Long
    Public Property SkrNeu As Long
    Public Property SachkontenLaenge As Long
    ''' <summary>
    ''' Target counter accounts for opening-balance postings: BuchungenEinlesen replaces an old
    ''' counter account matching AltSkrSvSach, AltSkrSvDeb or AltSkrSvKred, or their "2" variants,
    ''' by the matching value of this group.
    ''' </summary>
    Public Property SkrSvSach As Double
    Public Property SkrSvDeb As Double
    Public Property SkrSvKred As Double
    ''' <summary>
    ''' Counter account given to every posting whose KennungEB is 0 and whose old counter account
    ''' matches none of the three "2" old values.
    ''' </summary>
    Public Property SkrVerrechnungsKonto As Double
    Public Property AltSkrSvSach As Double
    Public Property AltSkrSvDeb As Double
    Public Property AltSkrSvKred As Double
    Public Property AltSkrSvSach2 As Double
    Public Property AltSkrSvDeb2 As Double
    Public Property AltSkrSvKred2 As Double
    Public Property VonSachkonten As Double
    Public Property BisSachkonten As Double
    Public Property VonDebitoren As Double
    Public Property BisDebitoren As Double
    Public Property VonKreditoren As Double
    Public Property BisKreditoren As Double
    ''' <summary>
    ''' AusgabeMTA treats values below 2 as the start of a new run: it discards the stored BuildMTA
    ''' instance and calls BuildMTA.Init. The value is also passed to every SchreibeBuchungenMta
    ''' call.
    ''' </summary>
    Public Property MandNrWechsel As Integer
    ''' <summary>
    ''' When true, AusgabeMTA calls BuildMTA.SchreibeStatus after the exports and drops the stored
    ''' BuildMTA instance, so the next call builds a new one.
    ''' </summary>
    Public Property LetzterMandant As Boolean

    ''' <summary>
    ''' One MergerTif reused for every TIF receipt; the handlers set its search text, paths and
    ''' storage flags before each Belegesuchen call and set Suchstring back to Nothing afterwards.
    ''' </summary>
    Private ReadOnly MultiTifUsed As New MergerTif

    ''' <summary>
    ''' Supplies PathAddisonDaten, the root below which the file-system handlers place receipts in
    ''' the MandantNeu\Belege subfolder.
    ''' </summary>
    Public ParameterUsed As New ParameterImport
    ''' <summary>
    ''' Its DtlSkipKonten table lists, in column 0, the account numbers whose postings Skipkonten
    ''' turns into account 0, so BuchungenEinlesen drops them.
    ''' </summary>
    Public SkipKontenUsed As New SkipKontenImport

    ''' <summary>
    ''' Gets one row per line of every mandantendaten.csv found by MandantEinlesen; unlike the two
    ''' tables below it is not deduplicated, so several years of one client give several rows.
    ''' </summary>
    Public DtlMandant As New DataTable
    ''' <summary>
    ''' One row per Berater and Mandant pair, because DoppelteEntfernenMandantenNummern keeps only
    ''' the first row for each RemoveNumber.
    ''' </summary>
    Public DtlMandantNummern As New DataTable

    ''' <summary>
    ''' Only its first five columns are filled here; DoppelteEntfernen keeps one row per Sort2
    ''' value, which is the Berater and Mandant numbers without the year.
    ''' </summary>
    Public DtlTdConv As New DataTable
    ''' <summary>
    ''' Full paths of the files directly in the Belege folder. OrdnerAuslesen clears it and refills
    ''' it only when that folder exists; BuchungenEinlesen searches it for receipt links and the
    ''' BelegeKopieren methods move its non-TIF files.
    ''' </summary>
    Private ListeTorderelBelege As New List(Of String)
    ''' <summary>
    ''' Output lines for Addisonimport.csv: the configuration block from AusgabeKonfigurationAddison
    ''' (only for "Addison"), followed by K lines from the account readers and B lines from
    ''' BuchungenEinlesen, in the order the files were read.
    ''' </summary>
    Public ListeAddison As New List(Of String)
    Public ListeMandantendaten As New List(Of String)
    ''' <summary>
    ''' Saldenliste.csv lines: the header from AusgabeKonfigurationAddison, then one line per
    ''' balance whose Buchungskreis ends up as "0".
    ''' </summary>
    Public ListeSaldenAlle As New List(Of String)
    ''' <summary>
    ''' Objects handed to AusgabeMTA for the "Akte" format; each reader adds a new instance per
    ''' accepted line, so the entries do not share one object.
    ''' </summary>
    Private ListeMtaBu As New List(Of Buchung)
    Private ListeMtaSKto As New List(Of Sachkonto)
    Private ListeMtaOp As New List(Of OffenerPosten)
    Private ListeMtaPerson As New List(Of Personenkonto)
    Private MyFileInfo As FileInfo

    ''' <summary>
    ''' Line index shared by the three list-based readers; each resets it to 0 before its loop.
    ''' </summary>
    Private counter As Long
    ''' <summary>
    ''' Scratch file name shared by many methods. Several For Each loops use it as their loop
    ''' variable without declaring one, so after a loop it keeps the last path or name, and
    ''' AnlMandantenummerChange sets it to the mandantendaten file name.
    ''' </summary>
    Private Datei As String
    Private DateiMultiTif As String
    ''' <summary>
    ''' Fields of the line being read, filled by Split or TextFieldParser.ReadFields; the readers'
    ''' error messages show Daten(0) or Daten(1) from it.
    ''' </summary>
    Private Daten() As String

    ''' <summary>
    ''' Current record objects. The readers replace PK, SK, BU, UK and Susa with a new instance per
    ''' line before filling it, while MD is reused for every mandantendaten line, so after
    ''' MandantEinlesen it holds the last line's values, which AusgabeMTA reads for the Berater
    ''' number.
    ''' </summary>
    Private PK As New Personenkonto
    Private SK As New Sachkonto
    Private UK As New Unterkonto
    Private BU As New Buchung
    Private Susa As New Saldo
    Private MD As New Mandantenstamm
    Private OP As New OffenerPosten

    Private faktoren As New Faktoren

    Private PathTorderel As String
    Private PathBelegeTorderel As String
    Private PathImportBuchungen As String
    Private WjExport As String
    ''' <summary>
    ''' Account number of the current line as Double; setting it to Nothing after each line resets
    ''' it to 0.
    ''' </summary>
    Private KontoAlt As Double
    ''' <summary>
    ''' Counter account of the current posting as read, before any SKR replacement; it goes
    ''' unchanged into the BU_FREIESFELD1 position of the B line and decides GEGENKONTO.
    ''' </summary>
    Private GegenkontoAlt As Double
    Private ArtPersonenkonten As String

    ''' <summary>
    ''' BuildMTA instance kept across AusgabeMTA calls; it is rebuilt only after a reset through
    ''' MandNrWechsel below 2 or after LetzterMandant released it.
    ''' </summary>
    Private MtaBuchungen As BuildMTA

    ''' <summary>
    ''' Looks only at the top level of PathImport and hands each of the four known file names to its
    ''' reader; other CSV files are ignored. Files are processed in the order GetFiles returns them,
    ''' and each reader appends to the shared output lists, so the order of the output lines follows
    ''' that order too.
    ''' </summary>
    Public Sub OrdnerAuslesen()

        Dim Mandantendaten As String
        Dim Sachkonten As String
        Dim Personenkonten As String
        Dim Salden As String

        Dim ListeSachkonten As New List(Of String)
        Dim ListePersonenkonten As New List(Of String)
        Dim ListeSalden As New List(Of String)

        ' Clearing first means a folder without Belege leaves the list empty instead of keeping
        ' receipts from an earlier import.
        ListeTorderelBelege.Clear()
        For Each suchfile As String In Directory.GetFiles(PathImport, "*.csv")

            MyFileInfo = New FileInfo(suchfile)

            ' File names are compared in lower case, so the match ignores the case of the names on
            ' disk.
            Select Case True
                Case MyFileInfo.Name.ToLower.Equals("sachkontenstamm.csv")
                    Sachkonten = MyFileInfo.ToString
                    Try
                        ' Encoding.Default is the system's ANSI code page. A read error or an
                        ' exception escaping SachkontenEinlesen shows a message and the loop goes
                        ' on with the next file.
                        ListeSachkonten = File.ReadAllLines(Sachkonten, Encoding.Default).ToList

                        SachkontenEinlesen(ListeSachkonten)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Hinweis Sachkonten einlesen")
                    End Try

                Case MyFileInfo.Name.ToLower.Equals("debitorenkreditorenstammdaten.csv")
                    Personenkonten = MyFileInfo.ToString
                    Try
                        ListePersonenkonten = File.ReadAllLines(Personenkonten, Encoding.Default).ToList

                        PersonenEinlesen(ListePersonenkonten)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Hinweis Personenkonten einlesen")
                    End Try

                Case MyFileInfo.Name.ToLower.Equals("kontobuchungen.csv")
                    ' PathTorderel and PathBelegeTorderel are set only here. SichernBelege,
                    ' AnlagKopieren and the receipt handlers depend on kontobuchungen.csv
                    ' having been found.
                    PathImportBuchungen = MyFileInfo.ToString
                    PathTorderel = MyFileInfo.DirectoryName
                    PathBelegeTorderel = Path.Combine(PathTorderel, "Belege")

                    ' Without a Belege folder the list stays empty, so BuchungenEinlesen finds no
                    ' receipt for any link.
                    If Directory.Exists(PathBelegeTorderel) Then
                        Try
                            ListeTorderelBelege = FileIO.FileSystem.GetFiles(PathBelegeTorderel, FileIO.SearchOption.SearchTopLevelOnly).ToList
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Hinweis Buchungen mit Belege einlesen")
                        End Try
                    End If

                    ' Not wrapped in Try: an exception from BuchungenEinlesen, such as a
                    ' non-numeric amount, leaves OrdnerAuslesen and the remaining files are not
                    ' read.
                    BuchungenEinlesen(ListeTorderelBelege)

                ' mvz.csv holds the balances read by SaldenlistenEinlesen.
                Case MyFileInfo.Name.ToLower.Equals("mvz.csv")
                    Salden = MyFileInfo.ToString
                    Try
                        ListeSalden = File.ReadAllLines(Salden, Encoding.Default).ToList

                        SaldenlistenEinlesen(ListeSalden)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Hinweis Saldenliste einlesen")
                    End Try
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the three client tables. Rows are cleared, columns are created only the first time
    ''' (one column name is checked per table), then every mandantendaten.csv below PathImport, in
    ''' any subfolder, is read line by line. Each line adds one row to each table, and both
    ''' deduplications run after every line. The method also leaves MD and PathExportBuchungen
    ''' holding the last line's values.
    ''' </summary>
    Public Sub MandantEinlesen()

        Dim Mandantendaten As String = ""

        ' Rows.Clear keeps the columns, so the Columns.Contains checks below skip recreating them
        ' on later calls.
        DtlMandant.Rows.Clear()
        DtlMandantNummern.Rows.Clear()
        DtlTdConv.Rows.Clear()

        'Mandanteneinstellungen
        If Not DtlMandant.Columns.Contains("Berater") Then

            ' Rows.Add further down fills this table by position, so its 36 values must stay in
            ' the same order as these columns.
            With DtlMandant
                .Columns.Add("Berater", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Jahr", Type.GetType("System.String"))
                .Columns.Add("Kurzbez.", Type.GetType("System.String"))
                .Columns.Add("Name1", Type.GetType("System.String"))
                .Columns.Add("Name2", Type.GetType("System.String"))
                .Columns.Add("Name3", Type.GetType("System.String"))
                .Columns.Add("Gegenstand", Type.GetType("System.String"))
                .Columns.Add("Anrede", Type.GetType("System.String"))
                .Columns.Add("Unt.-Form", Type.GetType("System.String"))
                .Columns.Add("Land", Type.GetType("System.String"))
                .Columns.Add("UstID", Type.GetType("System.String"))
                .Columns.Add("Strasse", Type.GetType("System.String"))
                .Columns.Add("Plz", Type.GetType("System.String"))
                .Columns.Add("Ort", Type.GetType("System.String"))
                .Columns.Add("Postfach", Type.GetType("System.String"))
                .Columns.Add("Telefon", Type.GetType("System.String"))
                .Columns.Add("Fax", Type.GetType("System.String"))
                .Columns.Add("Mobil", Type.GetType("System.String"))
                .Columns.Add("Email", Type.GetType("System.String"))
                .Columns.Add("URL", Type.GetType("System.String"))
                .Columns.Add("SKR", Type.GetType("System.String"))
                .Columns.Add("BesteuerArt", Type.GetType("System.String"))
                .Columns.Add("Anmeldezeitraum", Type.GetType("System.String"))
                .Columns.Add("WjBeginn", Type.GetType("System.String"))
                .Columns.Add("WjEnde", Type.GetType("System.String"))
                .Columns.Add("Hauswaehrung", Type.GetType("System.String"))
                .Columns.Add("Länge Sachk.", Type.GetType("System.String"))
                .Columns.Add("Fa", Type.GetType("System.String"))
                .Columns.Add("St.-Nr.", Type.GetType("System.String"))
                .Columns.Add("ExportPfadBuchungen", Type.GetType("System.String"))
                ' SortNumber receives MandantNr, the Berater, Mandant and Jahr fields joined as
                ' digits; Sort2 receives MandantJahr, the same without Jahr. Example: Berater 100,
                ' Mandant 25 and Jahr 7 give 100257 and 10025.
                .Columns.Add("SortNumber", GetType(Long))
                .Columns.Add("Sort2", GetType(Long))
                ' NrWj receives the local Mandantendaten, which nothing assigns after its
                ' declaration; ImportPfadJahr receives the folder of the file read; ExportpfadANL
                ' receives the local ExportpfadBuchungen, which holds the ANL path.
                .Columns.Add("NrWj", Type.GetType("System.String"))
                .Columns.Add("ImportPfadJahr", Type.GetType("System.String"))
                .Columns.Add("ExportpfadANL", Type.GetType("System.String"))

            End With
        End If

        If Not DtlMandantNummern.Columns.Contains("Alt") Then

            With DtlMandantNummern
                .Columns.Add("Berater", Type.GetType("System.String"))
                ' Alt and Neu both receive the same Mandant number here; RemoveNumber receives
                ' MandantJahr and is the deduplication key.
                .Columns.Add("Alt", Type.GetType("System.String"))
                .Columns.Add("Neu", Type.GetType("System.String"))
                .Columns.Add("RemoveNumber", Type.GetType("System.String"))
            End With
        End If

        If Not DtlTdConv.Columns.Contains("Mandant") Then
            'Mandantendaten Überbleibsel
            With DtlTdConv
                ' Rows.Add fills only Berater, Mandant, Pfad, Sort1 and Sort2; the remaining
                ' columns stay DBNull.
                .Columns.Add("Berater", Type.GetType("System.String"))
                .Columns.Add("Mandant", Type.GetType("System.String"))
                .Columns.Add("Pfad", Type.GetType("System.String"))
                .Columns.Add("Sort1", GetType(Long))
                .Columns.Add("Sort2", GetType(Long))
                .Columns.Add("Torderel-Nr.", GetType(Double))
                .Columns.Add("ZMIS-Nr.", GetType(Double))
                .Columns.Add("Mandantentyp", Type.GetType("System.String"))
                .Columns.Add("1 WJ AktBuchungsmonat", Type.GetType("System.String"))
                .Columns.Add("Kontoumschlüsselung", Type.GetType("System.String"))
                .Columns.Add("BXP Ende", Type.GetType("System.String"))
                ' From here on, ten numbered blocks of the same 29 per-year columns follow, from
                ' "1 WJ" to "10 WJ"; nothing in this class writes them.
                .Columns.Add("1 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("1 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("1 WJ KR", Type.GetType("System.String"))
                .Columns.Add("1 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("1 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("1 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("1 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("1 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("1 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("1 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("1 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("1 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("1 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("1 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("1 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("1 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("1 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("1 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("1 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("1 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("1 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("1 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("1 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("1 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("1 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("1 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("1 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("1 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("1 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("2 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("2 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("2 WJ KR", Type.GetType("System.String"))
                .Columns.Add("2 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("2 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("2 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("2 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("2 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("2 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("2 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("2 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("2 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("2 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("2 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("2 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("2 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("2 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("2 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("2 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("2 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("2 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("2 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("2 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("2 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("2 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("2 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("2 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("2 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("2 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("3 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("3 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("3 WJ KR", Type.GetType("System.String"))
                .Columns.Add("3 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("3 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("3 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("3 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("3 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("3 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("3 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("3 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("3 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("3 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("3 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("3 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("3 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("3 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("3 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("3 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("3 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("3 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("3 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("3 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("3 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("3 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("3 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("3 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("3 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("3 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("4 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("4 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("4 WJ KR", Type.GetType("System.String"))
                .Columns.Add("4 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("4 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("4 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("4 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("4 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("4 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("4 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("4 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("4 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("4 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("4 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("4 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("4 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("4 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("4 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("4 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("4 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("4 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("4 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("4 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("4 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("4 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("4 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("4 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("4 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("4 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("5 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("5 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("5 WJ KR", Type.GetType("System.String"))
                .Columns.Add("5 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("5 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("5 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("5 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("5 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("5 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("5 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("5 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("5 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("5 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("5 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("5 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("5 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("5 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("5 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("5 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("5 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("5 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("5 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("5 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("5 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("5 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("5 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("5 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("5 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("5 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("6 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("6 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("6 WJ KR", Type.GetType("System.String"))
                .Columns.Add("6 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("6 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("6 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("6 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("6 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("6 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("6 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("6 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("6 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("6 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("6 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("6 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("6 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("6 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("6 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("6 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("6 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("6 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("6 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("6 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("6 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("6 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("6 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("6 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("6 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("6 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("7 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("7 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("7 WJ KR", Type.GetType("System.String"))
                .Columns.Add("7 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("7 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("7 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("7 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("7 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("7 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("7 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("7 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("7 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("7 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("7 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("7 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("7 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("7 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("7 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("7 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("7 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("7 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("7 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("7 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("7 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("7 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("7 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("7 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("7 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("7 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("8 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("8 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("8 WJ KR", Type.GetType("System.String"))
                .Columns.Add("8 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("8 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("8 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("8 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("8 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("8 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("8 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("8 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("8 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("8 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("8 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("8 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("8 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("8 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("8 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("8 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("8 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("8 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("8 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("8 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("8 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("8 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("8 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("8 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("8 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("8 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("9 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("9 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("9 WJ KR", Type.GetType("System.String"))
                .Columns.Add("9 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("9 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("9 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("9 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("9 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("9 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("9 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("9 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("9 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("9 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("9 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("9 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("9 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("9 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("9 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("9 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("9 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("9 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("9 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("9 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("9 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("9 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("9 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("9 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("9 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("9 WJ Validierungsstatus", Type.GetType("System.String"))
                .Columns.Add("10 WJ Beginn", Type.GetType("System.String"))
                .Columns.Add("10 WJ Ende", Type.GetType("System.String"))
                .Columns.Add("10 WJ KR", Type.GetType("System.String"))
                .Columns.Add("10 WJ Typ", Type.GetType("System.String"))
                .Columns.Add("10 WJ Hauswährung", Type.GetType("System.String"))
                .Columns.Add("10 WJ OPVerwaltung", Type.GetType("System.String"))
                .Columns.Add("10 WJ Versteuerungsart", Type.GetType("System.String"))
                .Columns.Add("10 WJ Versteuerungszeitraum", Type.GetType("System.String"))
                .Columns.Add("10 WJ Zahlungsträger UStVA", Type.GetType("System.String"))
                .Columns.Add("10 WJ Standard-Bilanzschema", Type.GetType("System.String"))
                .Columns.Add("10 WJ BLZ1", Type.GetType("System.String"))
                .Columns.Add("10 WJ Konto1", Type.GetType("System.String"))
                .Columns.Add("10 WJ BLZ2", Type.GetType("System.String"))
                .Columns.Add("10 WJ Konto2", Type.GetType("System.String"))
                .Columns.Add("10 WJ BLZ3", Type.GetType("System.String"))
                .Columns.Add("10 WJ Konto3", Type.GetType("System.String"))
                .Columns.Add("10 WJ KostausgabeOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("10 WJ JWOhneJournalisierung", Type.GetType("System.String"))
                .Columns.Add("10 WJ UStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("10 WJ VStSLOhneEingabe", Type.GetType("System.String"))
                .Columns.Add("10 WJ DebKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("10 WJ DebKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("10 WJ KredKtoNrVon", Type.GetType("System.String"))
                .Columns.Add("10 WJ KredKtoNrBis", Type.GetType("System.String"))
                .Columns.Add("10 WJ VZ Monat", Type.GetType("System.String"))
                .Columns.Add("10 WJ Importart", Type.GetType("System.String"))
                .Columns.Add("10 WJ StammStatus", Type.GetType("System.String"))
                .Columns.Add("10 WJ SourceStatus", Type.GetType("System.String"))
                .Columns.Add("10 WJ Validierungsstatus", Type.GetType("System.String"))
            End With
        End If

        Dim Verzeichnis As String
        Dim WirtschaftsjahrV As String

        Dim ExportpfadBuchungen As String

        Dim MandantNr As Long
        Dim MandantJahr As Long

        Try
            ' Any exception, for example from a short line or a non-numeric number field, ends
            ' the whole scan with a message; only a too-long path shows the path-length
            ' message. Rows added up to then stay in the tables.
            For Each Datei In FileIO.FileSystem.GetFiles(PathImport, FileIO.SearchOption.SearchAllSubDirectories, "mandantendaten.csv".ToLower)

                MyFileInfo = FileIO.FileSystem.GetFileInfo(Datei)

                ' Datei becomes the bare name and is joined back to the directory below, which
                ' gives the same path that GetFiles returned.
                Datei = FileIO.FileSystem.GetName(Datei)
                WirtschaftsjahrV = MyFileInfo.DirectoryName

                Using MyReader As New FileIO.TextFieldParser(Path.Combine(WirtschaftsjahrV, Datei), Encoding.Default)

                    With MyReader
                        .TextFieldType = FileIO.FieldType.Delimited
                        .Delimiters = New String() {";"}
                        .CommentTokens = New String() {""}
                        ' With quoted fields the parser removes the surrounding quotes; the text
                        ' fields below are wrapped in literal quotes again, so those values carry
                        ' quote characters into DtlMandant.
                        .HasFieldsEnclosedInQuotes = True
                    End With

                    While Not MyReader.EndOfData

                        Daten = MyReader.ReadFields

                        ' A line needs at least 39 fields, because index 38 is read; a shorter one
                        ' throws and ends the scan through the outer Catch.
                        MD.Beraternummer = Daten(0)
                        MD.Mandantennummer = Daten(1)

                        MD.Jahr = Daten(2)
                        MD.Kurzbezeichnung = """" & Daten(3) & """"
                        MD.Name1 = """" & Daten(4) & """"
                        MD.Name2 = """" & Daten(5) & """"
                        MD.Name3 = """" & Daten(6) & """"
                        MD.Name4 = """" & Daten(7) & """"
                        MD.Gegenstand = """" & Daten(8) & """"
                        MD.Anrede = """" & Daten(9) & """"
                        MD.Unternehmensform = """" & Daten(10) & """"
                        MD.EuLand = Daten(11)
                        ' The country field is prefixed to the VAT number inside one pair of
                        ' quotes, e.g. country "AT" and number "U123" give "ATU123" in quotes.
                        MD.UstID = """" & MD.EuLand & Daten(12) & """"
                        MD.Strasse = """" & Daten(13) & """"
                        MD.Plz = Daten(14)
                        MD.Ort = """" & Daten(15) & """"
                        MD.Postfach = Daten(16)
                        MD.Telefon1 = """" & Daten(17) & """"
                        MD.Fax = """" & Daten(18) & """"
                        MD.Mobiltelefon = """" & Daten(19) & """"
                        MD.Email = """" & Daten(20) & """"
                        MD.Url = """" & Daten(21) & """"

                        MD.SKR = Daten(22)

                        Try
                            MD.Besteuerungsart = Replace(Daten(23), "S", "1")
                            MD.Besteuerungsart = Replace(MD.Besteuerungsart, "I", "0")
                            MD.Besteuerungsart = Replace(MD.Besteuerungsart, "F", "2")
                            MD.Besteuerungsart = Replace(MD.Besteuerungsart, "K", "2")
                        Catch ex As Exception
                            MD.Besteuerungsart = Replace(Daten(23), "S", "1")
                        End Try

                        Try
                            ' Same scheme for the filing period: M to 0, V and Q to 2, J and K to
                            ' 1, so "Q" becomes "2".
                            MD.Voranmeldezeitraum = Replace(Daten(24), "M", "0")
                            MD.Voranmeldezeitraum = Replace(MD.Voranmeldezeitraum, "V", "2")
                            MD.Voranmeldezeitraum = Replace(MD.Voranmeldezeitraum, "Q", "2")
                            MD.Voranmeldezeitraum = Replace(MD.Voranmeldezeitraum, "J", "1")
                            MD.Voranmeldezeitraum = Replace(MD.Voranmeldezeitraum, "K", "1")

                        Catch ex As Exception
                            MD.Voranmeldezeitraum = Replace(Daten(24), "M", "0")

                        End Try

                        ' Expects dd.mm.yyyy: characters 0-1, 3-4 and 6-9 are taken as day, month
                        ' and year. A shorter value makes Substring throw and ends the whole scan.
                        MD.WjBeginn = Daten(25)
                        MD.WjBeginnTag = Daten(25).Substring(0, 2)
                        MD.WjBeginnMonat = Daten(25).Substring(3, 2)
                        MD.WjBeginnJahr = Daten(25).Substring(6, 4)
                        MD.WjEnde = Daten(26)
                        MD.WjEndeTag = Daten(26).Substring(0, 2)
                        MD.WjEndeMonat = Daten(26).Substring(3, 2)
                        MD.WjEndeJahr = Daten(26).Substring(6, 4)

                        MD.Hauswaehrung = Daten(27)

                        MD.LaengeSachkonten = Daten(28)

                        ' Fields 29 to 36 are not read.
                        MD.FinanzamtNummer = Daten(37)
                        MD.SteuerNummer = """" & Daten(38) & """"

                        ' The digit strings are joined before CLng, so Berater 100 and Mandant 25
                        ' give 10025; a non-digit character or a result beyond the Long range
                        ' throws.
                        MandantNr = CLng(MD.Beraternummer & MD.Mandantennummer & MD.Jahr)
                        MandantJahr = CLng(MD.Beraternummer & MD.Mandantennummer)

                        ' Builds PathBasisExport\Berater\Mandant\Fibu\ followed by WjBeginn
                        ' without dots, so dd.mm.yyyy becomes ddmmyyyy, and overwrites the public
                        ' property for every line.
                        PathExportBuchungen = Path.Combine(PathBasisExport, MD.Beraternummer, MD.Mandantennummer, "Fibu", Replace(MD.WjBeginn, ".", ""))
                        Verzeichnis = Path.Combine(PathBasisExport, MD.Beraternummer, MD.Mandantennummer)
                        ' Same layout with ANL instead of Fibu; AusgabeMTA derives the identical
                        ' path from PathExportBuchungen by swapping that folder name.
                        ExportpfadBuchungen = Path.Combine(PathBasisExport, MD.Beraternummer, MD.Mandantennummer, "ANL", Replace(MD.WjBeginn, ".", ""))

                        DtlMandant.Rows.Add( _
                        MD.Beraternummer, MD.Mandantennummer, MD.Jahr, MD.Kurzbezeichnung, MD.Name1, MD.Name2, MD.Name3, MD.Gegenstand, MD.Anrede, MD.Unternehmensform, MD.EuLand, MD.UstID, _
                        MD.Strasse, MD.Plz, MD.Ort, MD.Postfach, MD.Telefon1, MD.Fax, MD.Mobiltelefon, MD.Email, MD.Url, MD.SKR, MD.Besteuerungsart, MD.Voranmeldezeitraum, MD.WjBeginn, MD.WjEnde, _
                        MD.Hauswaehrung, MD.LaengeSachkonten, MD.FinanzamtNummer, MD.SteuerNummer, PathExportBuchungen, MandantNr, MandantJahr, Mandantendaten, WirtschaftsjahrV, ExportpfadBuchungen)

                        DtlMandantNummern.Rows.Add(MD.Beraternummer, MD.Mandantennummer, MD.Mandantennummer, MandantJahr)
                        DtlTdConv.Rows.Add(MD.Beraternummer, MD.Mandantennummer, Verzeichnis, MandantNr, MandantJahr)

                        ' Both deduplications run over their whole table after every line and keep
                        ' the first row per key. Example: Berater 100 and Mandant 25 with Jahr 7
                        ' and then Jahr 8 both have key 10025, so only the Jahr 7 row stays in
                        ' DtlTdConv and DtlMandantNummern, while DtlMandant keeps both.
                        DoppelteEntfernen()
                        DoppelteEntfernenMandantenNummern()

                    End While
                End Using
            Next
        Catch ex As PathTooLongException
            MessageBox.Show("Die Dateien können nicht geöffnet werden, da der Dateipfad mehr als 260 Zeichen beinhaltet." & vbCrLf & vbCrLf & "Bitte kürzen Sie den Importpfad." & vbCrLf & vbCrLf & PathImport, "Hinweis Windows-Systemmeldung", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show("Die Mandantendaten können nicht eingelesen werden." & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & PathImport, "Hinweis Mandantendaten einlesen", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Splits each line on ";" without quote handling, reads the account number from field 0 and
    ''' the name from field 1, and adds a K line to ListeAddison plus a Sachkonto to ListeMtaSKto.
    ''' The parameter is untyped, so Count and Item are resolved at run time. A failing line shows a
    ''' message naming the Mandant and the raw account field and is skipped; the loop goes on.
    ''' </summary>
    Private Sub SachkontenEinlesen(ListeSachkonten)

        counter = 0

        While counter <= ListeSachkonten.Count - 1

            If SK IsNot Nothing Then SK = Nothing
            ' A new instance per line matters because the list stores references; reusing one
            ' object would leave every entry with the last line's values.
            SK = New Sachkonto

            Try
                Daten = Split(ListeSachkonten.Item(counter), ";")
                SK.SATZART = "K"
                MandantAlt = MandantAlt
                SK.MANDANT = CLng(MandantNeu)
                ' CDbl then CStr normalises the number, e.g. "04711" becomes "4711". Because Split
                ' keeps quotes, an account number written in quotes fails CDbl and the line is
                ' skipped with a message.
                KontoAlt = CDbl(Daten(0))
                SK.KONTO = CStr(KontoAlt)
                SK.BEZEICHNUNG = Daten(1)
                SK.KURZBEZ = Daten(1)
                SK.BUCHUNGSDATUMTAG = WjBeginn

                ' Field order matches the K layout declared in AusgabeKonfigurationAddison: type,
                ' Mandant, date, account, short name, name; the later K fields are left out.
                ListeAddison.Add(SK.SATZART & Dlm & SK.MANDANT & Dlm & SK.BUCHUNGSDATUMTAG & Dlm & SK.KONTO & Dlm & SK.KURZBEZ & Dlm & SK.BEZEICHNUNG)
                ListeMtaSKto.Add(SK)

            Catch ex As Exception
                ' If CLng(MandantNeu) failed, SK.MANDANT in this message still holds the new
                ' instance's default.
                MessageBox.Show("Fehler bei Mandant - Konto: " & SK.MANDANT & " - " & Daten(0), "Hinweis Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            counter += 1
            KontoAlt = Nothing
        End While
    End Sub

    ''' <summary>
    ''' Reads person accounts from raw ";"-split lines that need at least 69 fields, because index
    ''' 68 is read; a shorter line throws and is skipped with a message. Most text fields have their
    ''' quote characters removed, but fields 2, 5, 6, 9, 15, 16 and 68 keep them. Each line yields
    ''' one K line in ListeAddison and one Personenkonto in ListeMtaPerson.
    ''' </summary>
    Private Sub PersonenEinlesen(ListePersonen)

        counter = 0

        While counter <= ListePersonen.Count - 1

            If PK IsNot Nothing Then PK = Nothing
            PK = New Personenkonto

            Try
                Daten = Split(ListePersonen.Item(counter), ";")
                ArtPersonenkonten = Replace(Daten(67), """", "")
                PK.SATZART = "K"
                PK.BUCHUNGSDATUMTAG = WjBeginn
                MandantAlt = MandantAlt
                PK.MANDANT = CLng(MandantNeu)
                ' Quotes are removed before CDbl here, so a number written in quotes parses, and
                ' leading zeros vanish: 010001 becomes 10001.
                KontoAlt = CDbl(Replace(Daten(0), """", ""))
                PK.KONTO = CStr(KontoAlt)
                PK.BEZEICHNUNG = Replace(Daten(1), """", "")
                PK.KURZBEZ = Replace(Daten(1), """", "")

                PK.UnternehmenGegestand = Daten(2)
                PK.Nachname = Replace(Daten(3), """", "")
                PK.Vorname = Replace(Daten(4), """", "")
                PK.AdressatNameNeutral = Daten(5)


                ' Daten(1) fills both names, so they are only ever empty together. Both then
                ' become "Nachname, Vorname" when at least one name part is present.
                If PK.BEZEICHNUNG = "" And PK.KURZBEZ = "" AndAlso (PK.Nachname <> "" Or PK.Vorname <> "") Then
                    PK.BEZEICHNUNG = PK.Nachname & ", " & PK.Vorname
                    PK.KURZBEZ = PK.Nachname & ", " & PK.Vorname
                End If

                ' The neutral addressee name fills whichever of the two names is still empty after
                ' the Nachname/Vorname step, and only when it is not empty itself.
                If PK.KURZBEZ = "" And PK.AdressatNameNeutral <> "" Then
                    PK.KURZBEZ = PK.AdressatNameNeutral
                End If

                If PK.BEZEICHNUNG = "" And PK.AdressatNameNeutral <> "" Then
                    PK.BEZEICHNUNG = PK.AdressatNameNeutral
                End If

                ' When BEZEICHNUNG2 of the new instance compares equal to "" (Nothing does in VB),
                ' it becomes Nachname and Vorname joined by a space, e.g. "A B".
                If PK.BEZEICHNUNG2 = "" Then PK.BEZEICHNUNG2 = PK.Nachname & " " & PK.Vorname

                PK.Adresstyp = Daten(6)

                PK.EuLand = Replace(Daten(7), """", "")

                PK.USTID = Replace(Daten(8), """", "")

                ' The country code is prefixed only when a VAT number exists, e.g. "AT" and "U123"
                ' give "ATU123", so an empty VAT number does not become a bare country code.
                If PK.USTID <> "" Then
                    PK.USTID = PK.EuLand & PK.USTID
                Else
                    PK.USTID = PK.USTID
                End If

                PK.AdressArt = Daten(9)
                PK.STRASSE = Replace(Daten(10), """", "")
                PK.POSTFACH = Replace(Daten(11), """", "")
                PK.PLZ = Replace(Daten(12), """", "")
                PK.ORT = Replace(Daten(13), """", "")
                PK.LAND = Replace(Daten(14), """", "")
                PK.AdressGueltigVon = Daten(15)
                PK.AdressGueltigBis = Daten(16)
                ' Five bank blocks are read at a stride of 10 from field 17. In each block,
                ' offsets 0, 1, 2, 4, 5 and 6 give BLZ, bank name, account, IBAN, SWIFT and ABWIN,
                ' while offsets 3 and 7 to 9 are skipped, so block 2 starts at field 27 and block
                ' 5 at field 57.
                PK.BLZ1 = Replace(Daten(17), """", "")
                PK.BANKNAME1 = Replace(Daten(18), """", "")
                PK.BANKKONTO1 = Replace(Daten(19), """", "")
                PK.IBAN1 = Replace(Daten(21), """", "")
                PK.SWIFT1 = Replace(Daten(22), """", "")
                PK.ABWIN1 = Replace(Daten(23), """", "")

                PK.BLZ2 = Replace(Daten(27), """", "")
                PK.BANKNAME2 = Replace(Daten(28), """", "")
                PK.BANKKONTO2 = Replace(Daten(29), """", "")
                PK.IBAN2 = Replace(Daten(31), """", "")
                PK.SWIFT2 = Replace(Daten(32), """", "")
                PK.ABWIN2 = Replace(Daten(33), """", "")

                PK.BLZ3 = Replace(Daten(37), """", "")
                PK.BANKNAME3 = Replace(Daten(38), """", "")
                PK.BANKKONTO3 = Replace(Daten(39), """", "")
                PK.IBAN3 = Replace(Daten(41), """", "")
                PK.SWIFT3 = Replace(Daten(42), """", "")
                PK.ABWIN3 = Replace(Daten(43), """", "")

                PK.BLZ4 = Replace(Daten(47), """", "")
                PK.BANKNAME4 = Replace(Daten(48), """", "")
                PK.BANKKONTO4 = Replace(Daten(49), """", "")
                PK.IBAN4 = Replace(Daten(51), """", "")
                PK.SWIFT4 = Replace(Daten(52), """", "")
                PK.ABWIN4 = Replace(Daten(53), """", "")

                PK.BLZ5 = Replace(Daten(57), """", "")
                PK.BANKNAME5 = Replace(Daten(58), """", "")
                PK.BANKKONTO5 = Replace(Daten(59), """", "")
                PK.IBAN5 = Replace(Daten(61), """", "")
                PK.SWIFT5 = Replace(Daten(62), """", "")
                PK.ABWIN5 = Replace(Daten(63), """", "")

                ' AusgabeMTA sends "D" to Debitorenliste and "K" to KreditorenListe.
                PK.PersonenArt = Replace(Daten(67), """", "")
                PK.STEUERNUMMER = Daten(68)

                ' Only bank blocks 1 to 3 go into the K line, matching the header; blocks 4 and 5
                ' reach only the Personenkonto object for the MTA output.
                ListeAddison.Add(PK.SATZART & Dlm & PK.MANDANT & Dlm & PK.BUCHUNGSDATUMTAG & Dlm & PK.KONTO & Dlm & PK.KURZBEZ & Dlm & PK.BEZEICHNUNG & Dlm & PK.BEZEICHNUNG2 & Dlm & PK.STRASSE & Dlm & PK.PLZ & Dlm & PK.ORT & Dlm & PK.LAND & Dlm & PK.POSTFACH & Dlm & PK.USTID & Dlm & PK.BLZ1 & Dlm & PK.BANKNAME1 & Dlm & PK.BANKKONTO1 & Dlm & PK.IBAN1 & Dlm & PK.SWIFT1 & Dlm & PK.ABWIN1 & Dlm & PK.BLZ2 & Dlm & PK.BANKNAME2 & Dlm & PK.BANKKONTO2 & Dlm & PK.IBAN2 & Dlm & PK.SWIFT2 & Dlm & PK.ABWIN2 & Dlm & PK.BLZ3 & Dlm & PK.BANKNAME3 & Dlm & PK.BANKKONTO3 & Dlm & PK.IBAN3 & Dlm & PK.SWIFT3 & Dlm & PK.ABWIN3 & Dlm & PK.STEUERNUMMER)

                ListeMtaPerson.Add(PK)

            Catch ex As Exception
                MessageBox.Show("Fehler bei Mandant - Konto: " & PK.MANDANT & " - " & Daten(0), "Hinweis Personenkonten", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            counter += 1
            KontoAlt = Nothing

        End While
    End Sub

    ''' <summary>
    ''' Reads kontobuchungen.csv with TextFieldParser, which removes field quotes. Each line whose
    ''' account is not 0 after the DIV and skip-list rules must have at least 50 fields (index 49 is
    ''' read) and becomes a Buchung with a receipt link, a counter account, one B line in
    ''' ListeAddison and an entry in ListeMtaBu. There is no Try around the loop, so a short line or
    ''' a non-numeric amount ends the read with an exception. The parameter has the same name as the
    ''' field and receives that same list from OrdnerAuslesen.
    ''' </summary>
    Private Sub BuchungenEinlesen(ListeTorderelBelege As List(Of String))

        Dim Suchstring As String = ""

        Using MyReader As New FileIO.TextFieldParser(PathImportBuchungen, Encoding.Default)

            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.Delimiters = New String() {";"}
            MyReader.HasFieldsEnclosedInQuotes = True

            While Not MyReader.EndOfData
                If BU IsNot Nothing Then BU = Nothing
                BU = New Buchung

                If UK IsNot Nothing Then UK = Nothing
                ' UK is not filled in this method, so the UKONTO_KONTO position of the B line
                ' carries whatever a new Unterkonto holds.
                UK = New Unterkonto

                Daten = MyReader.ReadFields

                BU.SATZART = "B"
                MandantAlt = MandantAlt
                BU.MANDANT = CLng(MandantNeu)

                ' For "addison" every "1" in field 0 becomes "0" before CInt, so 1 gives 0 and 12
                ' gives 2; for "akte" the value is kept; any other format leaves BUCHUNGSKREIS at
                ' the new instance's default.
                Select Case AusgabeFormat.ToLower
                    Case "addison"
                        BU.BUCHUNGSKREIS = CInt(Replace(Daten(CInt(0)), "1", "0"))
                    Case "akte"
                        BU.BUCHUNGSKREIS = CInt(Daten(CInt(0)))
                End Select

                ' Every "DIV" becomes "0": a plain "DIV" account becomes 0 and the line is
                ' dropped, while "DIV5" becomes "05".
                Suchstring = Replace(Daten(1), "DIV", "0")

                BU.KONTO = Suchstring
                ' Skipkonten sets BU.KONTO to "0" when the account is on the skip list; its return
                ' value is not used.
                Skipkonten(Suchstring)


                ' A string compared with a number, so VB converts the account numerically: "0" and
                ' "00" are both dropped, and a non-numeric account throws.
                If BU.KONTO <> 0 Then
                    BU.BELEGDATUM = Daten(2)
                    BU.BUCHUNGSSL = Daten(3)
                    GegenkontoAlt = CDbl(Daten(4))
                    BU.BU_FREIESFELD1 = CStr(GegenkontoAlt)
                    BU.BUCHUNGSTEXT = """" & Replace(Daten(5), """", "") & """"
                    ' Only the exact text "0,00" counts as no rate and becomes empty; "0" or "0,0"
                    ' are kept as they are.
                    BU.TorderelSteuersatz = If(Daten(6) = "0,00", "", Daten(6))
                    BU.TorderelEuSteuersatz = If(Daten(7) = "0,00", "", Daten(7))
                    BU.BELEGNR = Daten(8)
                    BU.BELEGNR2 = Daten(9)


                    ' CDbl parses with the current culture, so a decimal comma as in "1234,56" is
                    ' read as intended only under a culture that uses the comma.
                    BU.BetragSoll = CDbl(Daten(10))
                    BU.BetragHaben = CDbl(Daten(11))
                    BU.BetragVorzeichen = Daten(12)
                    BU.BetragFW = CDbl(Daten(13))
                    BU.WhrngsID_FW = Replace(Daten(14), "EUR", "")
                    BU.WKURS = If(Daten(15) = "0,000000", "", Daten(15))
                    BU.WAEHRUNGSID = Replace(Daten(16), "EUR", "")
                    BU.Hauswaehrung = Daten(16)

                    ' The sign field decides BETRAG: "S" takes the Soll amount, "H" the Haben
                    ' amount negated, and the foreign amount gets the same sign. Example: H with
                    ' Haben 100 gives BETRAG -100. Any other sign value leaves BETRAG at the
                    ' default of the new instance.
                    If BU.BetragVorzeichen = "S" Then
                        BU.BETRAG = BU.BetragSoll
                        BU.BetragFW = BU.BetragFW
                    ElseIf BU.BetragVorzeichen = "H" Then
                        BU.BETRAG = BU.BetragHaben * -1
                        BU.BetragFW = BU.BetragFW * -1
                    End If

                    BU.Stapelnummer = Daten(17)
                    BU.Buchungssatznummer = Daten(18)
                    BU.KOST1 = Daten(19)
                    BU.KOST2 = Daten(20)
                    BU.KOSTMENGE = Daten(21)
                    BU.KennungEB = Daten(22)

                    BU.WjMonat = Daten(23)
                    Try
                        ' faktoren computes BUCHUNGSDATUMTAG from the month field together with
                        ' WjBeginn and WjEnde; if it throws, a message box appears,
                        ' BUCHUNGSDATUMTAG stays unset and the line is still processed.
                        BU.BUCHUNGSDATUMTAG = CStr(faktoren.BuchungsMonatArchivDvdKonverter(CInt(BU.WjMonat), WjBeginn, WjEnde))
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try

                    BU.Buchungstyp = Daten(24)
                    BU.Bearbeitungsstatus = Daten(25)
                    BU.Belegpruefungsstatus = Daten(26)
                    BU.Kontobewegungstyp = Daten(27)
                    BU.RolleKonto = Daten(28)

                    BU.Folgebuchungssatzzaehler = Daten(29)
                    BU.BesteuerArtABW = Daten(30)
                    BU.SachverhaltLL = Daten(31)
                    BU.FunktionsergaenzungLL = Daten(32)
                    BU.HauptfunktionstypSteuerschluessel49 = Daten(33)
                    BU.HauptfktNrSchl49 = Daten(34)

                    BU.FktErgSchl49 = Daten(35)
                    BU.Herkunftskz = Daten(36)

                    ' The link text is unquoted and trimmed, and "BEDI " is replaced by "Beleg_",
                    ' so "BEDI 17" becomes "Beleg_17", the search text used in the receipt folder.
                    BU.SuchstringBelegLink = Trim(Replace(Daten(37), """", "")).Replace("BEDI ", "Beleg_")

                    ' Links containing "DDMS" are not searched. The first file in
                    ' ListeTorderelBelege whose name contains the search text wins, matched
                    ' case-sensitively, so "Beleg_17" also matches "Beleg_170.pdf" if that
                    ' file comes first.
                    If BU.SuchstringBelegLink <> "" AndAlso Not BU.SuchstringBelegLink.Contains("DDMS") Then

                        For Each BelegDatei As String In ListeTorderelBelege
                            BelegDatei = IO.Path.GetFileName(BelegDatei)

                            If BelegDatei.ToString.Contains(BU.SuchstringBelegLink) Then
                                BU.BELEGLINK = BelegDatei
                                Exit For
                            End If
                        Next

                        ' With no match the link becomes empty; with a match, the handler for the
                        ' first storage flag equal to 1 rewrites it, receiving the matched file
                        ' name and the search text.
                        If IsNothing(BU.BELEGLINK) Then
                            BU.BELEGLINK = ""
                        ElseIf DokumenteFilesystem = 1 Then
                            BeleglinkFileSystemErmitteln(BU.BELEGLINK, BU.SuchstringBelegLink)
                        ElseIf DokumenteSBA = 1 Then
                            BeleglinkSbaErmitteln(BU.BELEGLINK, BU.SuchstringBelegLink)
                        ElseIf DokumenteDocuware = 1 Then
                            BeleglinkDocuwareErmitteln()
                        End If
                    End If

                    BU.Stapelidentifikator = Daten(38)
                    BU.Belegidentifikator = Daten(39)
                    BU.Stueck = Daten(40)
                    BU.Gewicht = Daten(41)
                    BU.Gesellschaftername = """" & Daten(42) & """"
                    BU.Beteiligtennummer = """" & Daten(43) & """"
                    BU.Identifikationsnummer = Daten(44)
                    BU.Zeichnernummer = Daten(45)
                    BU.LEISTUNGSDATUM = Daten(46)
                    BU.DatumZuordSteuerperiode = Daten(47)
                    BU.Faelligkeit = Daten(48)
                    BU.GeneralumkehrGU = Daten(49)

                    ' And binds tighter than Or, so each test reads (KennungEB = 1 And old = first
                    ' old account) Or old = second old account. The "2" accounts therefore match
                    ' whatever KennungEB is: a posting with KennungEB 0 whose counter account
                    ' equals AltSkrSvDeb2 gets SkrSvDeb, not SkrVerrechnungsKonto. A KennungEB
                    ' other than 0 or 1 without a match leaves GEGENKONTO unset.
                    If BU.KennungEB = 1 And GegenkontoAlt = AltSkrSvSach Or
                        GegenkontoAlt = AltSkrSvSach2 Then
                        BU.GEGENKONTO = CStr(SkrSvSach)
                    ElseIf BU.KennungEB = 1 And GegenkontoAlt = AltSkrSvDeb Or
                        GegenkontoAlt = AltSkrSvDeb2 Then
                        BU.GEGENKONTO = CStr(SkrSvDeb)
                    ElseIf BU.KennungEB = 1 And GegenkontoAlt = AltSkrSvKred Or
                        GegenkontoAlt = AltSkrSvKred2 Then
                        BU.GEGENKONTO = CStr(SkrSvKred)
                    ElseIf BU.KennungEB = 0 Then
                        BU.GEGENKONTO = CStr(SkrVerrechnungsKonto)
                    End If


                    ' Field order follows the B layout. After BELEGDATUM come the tax key
                    ' (BU_FREIESFELD2) and the old counter account (BU_FREIESFELD1), the tax rate
                    ' fills BU_FREIESFELD3, and WKURS, LEISTUNGSDATUM and DatumZuordSteuerperiode
                    ' fill the unnamed header slots. Both have 24 fields after the record type, so
                    ' a field added here needs a matching header entry.
                    ListeAddison.Add(BU.SATZART & Dlm & BU.MANDANT & Dlm & BU.BUCHUNGSDATUMTAG & Dlm & BU.BUCHUNGSKREIS & Dlm & BU.KONTO & Dlm & _
                                 UK.UKTO_KONTONR & Dlm & BU.BELEGDATUM & Dlm & BU.BUCHUNGSSL & Dlm & GegenkontoAlt & Dlm & BU.BUCHUNGSTEXT & Dlm & BU.TorderelSteuersatz & Dlm & _
                                 BU.BELEGNR & Dlm & BU.BELEGNR2 & Dlm & BU.BETRAG & Dlm & _
                                 BU.WAEHRUNGSID & Dlm & BU.WKURS & Dlm & BU.KOST1 & Dlm & BU.KOST2 & Dlm & BU.KOSTMENGE & Dlm & BU.BELEGLINK & Dlm & BU.Gesellschaftername & Dlm & _
                                 BU.Beteiligtennummer & Dlm & BU.LEISTUNGSDATUM & Dlm & BU.DatumZuordSteuerperiode & Dlm & BU.GEGENKONTO)

                    ListeMtaBu.Add(BU)

                End If

            End While
        End Using

    End Sub

    ''' <summary>
    ''' Splits each balance line on ";" and needs at least 8 fields. The opening balance is EB Soll
    ''' minus EB Haben, and the closing balance is that plus the year's Soll minus Haben, both
    ''' rounded to two places. Only lines whose Buchungskreis ends up as "0" reach ListeSaldenAlle;
    ''' a failing line shows a message and is skipped.
    ''' </summary>
    Private Sub SaldenlistenEinlesen(ListeSaldenSach)

        counter = 0

        While counter <= ListeSaldenSach.Count - 1

            If Susa IsNot Nothing Then Susa = Nothing
            Susa = New Saldo

            Try
                Daten = Split(ListeSaldenSach.Item(counter), ";")
                Susa.MANDANT = CLng(MandantNeu)

                Select Case AusgabeFormat.ToLower
                    Case "addison"
                        ' For "addison" every "1" becomes "0", so circles 0 and 1 both pass the
                        ' test below while "10" turns into "00" and does not; for "akte" only the
                        ' literal "0" passes.
                        Susa.BuKr = Replace(Daten(CInt(0)), "1", "0")
                    Case "akte"
                        Susa.BuKr = Daten(CInt(0))
                End Select

                KontoAlt = CDbl(Daten(1))
                Susa.KONTO = CStr(KontoAlt)

                Susa.BEZEICHNUNG = Daten(2)
                Susa.EbSoll = CDbl(Daten(4))
                Susa.EbHaben = CDbl(Daten(5))
                ' Example: EB Soll 500 and EB Haben 200 give 300; with year Soll 50 and Haben 120
                ' the closing balance is 300 + 50 - 120 = 230.
                Susa.EbSaldo = Math.Round(Susa.EbSoll - Susa.EbHaben, 2)
                Susa.JvkzSoll = CDbl(Daten(6))
                Susa.JvkZHaben = CDbl(Daten(7))
                Susa.Saldo = Math.Round(Susa.EbSaldo + Susa.JvkzSoll - Susa.JvkZHaben, 2)

                If Susa.BuKr = CStr(0) Then
                    ListeSaldenAlle.Add(Susa.KONTO & Dlm & Susa.BEZEICHNUNG & Dlm & Susa.EbSaldo & Dlm & Susa.Saldo)
                End If

            Catch ex As Exception
                MessageBox.Show("Fehler bei Mandant - Konto: " & Susa.MANDANT & " - " & Daten(1), "Hinweis Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            counter += 1
            KontoAlt = Nothing
        End While

    End Sub

    Private Sub BeleglinkFileSystemErmitteln(BELEGLINK, Suchstring)

        Dim PathAddisonDaten = ParameterUsed.PathAddisonDaten

        Dim BeleglinkText As String = CStr(BELEGLINK)

        ' The target folder is created on every call when missing, so later copies and moves into
        ' it have a destination.
        If Not Directory.Exists(Path.Combine(PathAddisonDaten, MandantNeu, "Belege")) Then
            Directory.CreateDirectory(Path.Combine(PathAddisonDaten, MandantNeu, "Belege"))
        End If

        ' The test ignores case, and a name ending in "tiff" does not end in "tif", so such files
        ' take the non-TIF path.
        If Not BeleglinkText.ToLower.EndsWith("tif") Then

            If Directory.Exists(PathBelegeTorderel) Then

                ' The matched file name is used as the search pattern, so the exact name is looked
                ' up at the top level only.
                Dim searchedFiles = FileIO.FileSystem.GetFiles(PathBelegeTorderel, FileIO.SearchOption.SearchTopLevelOnly, BELEGLINK).ToList

                For Each Datei In searchedFiles

                    ' PathBelegeTorderel is reassigned to the file's folder, which is the same
                    ' folder because the search is top-level.
                    PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
                    Datei = IO.Path.GetFileName(Datei)

                    ' Compared case-sensitively: any other spelling of the format leaves the link
                    ' as the bare name from BuchungenEinlesen.
                    If AusgabeFormat = "Addison" Then
                        BU.BELEGLINK = "file://" & PathAddisonDaten & "\" & MandantNeu & "\Belege\" & Datei
                    ElseIf AusgabeFormat = "Akte" Then
                        BU.BELEGLINK = Datei
                    End If
                Next

            End If

        Else
            ' Shared scratch fields are cleared so values from an earlier receipt do not carry
            ' into this one.
            Datei = Nothing
            DateiMultiTif = Nothing
            MyFileInfo = Nothing
            MultiTifUsed.Suchstring = CStr(Suchstring)
            MultiTifUsed.PathBelegeTorderel = PathBelegeTorderel
            MultiTifUsed.PathExportBuchungen = PathExportBuchungen

            ' MergerTif receives the same target folder that the links below point to.
            MultiTifUsed.PathAddisonDaten = Path.Combine(PathAddisonDaten, MandantNeu, "Belege")


            MultiTifUsed.DokumenteDocuware = DokumenteDocuware
            MultiTifUsed.DokumenteFilesystem = DokumenteFilesystem
            MultiTifUsed.DokumenteSBA = DokumenteSBA
            ' Belegesuchen runs for every TIF link whatever MergenTiffJa is; only the use of
            ' RueckgabeDatei depends on that flag.
            MultiTifUsed.Belegesuchen(PathBelegeTorderel)
            DateiMultiTif = MultiTifUsed.RueckgabeDatei

            If MergenTiffJa = 1 Then
                ' A result of Nothing also compares equal to "" in VB, so both mean no merged
                ' file.
                If DateiMultiTif <> "" Then
                    ' The link is set only when PathExportBuchungen exists, yet it points to the
                    ' Belege folder under PathAddisonDaten; otherwise the link stays the matched
                    ' name.
                    If Directory.Exists(PathExportBuchungen) Then
                        MyFileInfo = FileIO.FileSystem.GetFileInfo(DateiMultiTif)
                        Datei = FileIO.FileSystem.GetName(DateiMultiTif)
                        BU.BELEGLINK = "file://" & PathAddisonDaten & "\" & MandantNeu & "\Belege\" & Datei
                    End If
                Else
                    If Directory.Exists(PathBelegeTorderel) Then
                        ' Without a merged file, the first file whose name contains the current
                        ' link is linked and copied with overwrite into the target folder.
                        For Each Datei In FileIO.FileSystem.GetFiles(PathBelegeTorderel, FileIO.SearchOption.SearchTopLevelOnly, BU.BELEGLINK & "*.*").ToList
                            PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
                            Datei = IO.Path.GetFileName(Datei)

                            If Datei.Contains(BU.BELEGLINK) Then
                                If AusgabeFormat = "Addison" Then
                                    BU.BELEGLINK = "file://" & PathAddisonDaten & "\" & MandantNeu & "\Belege\" & Datei
                                ElseIf AusgabeFormat = "Akte" Then
                                    BU.BELEGLINK = Datei
                                End If
                                ' The Catch repeats the same copy once; if that fails too, the
                                ' exception escapes through BuchungenEinlesen and OrdnerAuslesen.
                                Try
                                    File.Copy(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathAddisonDaten, MandantNeu, "Belege", Datei), True)
                                Catch ex As Exception
                                    File.Copy(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathAddisonDaten, MandantNeu, "Belege", Datei), True)
                                End Try
                                Exit For
                            End If
                        Next
                    End If
                End If
            ElseIf MergenTiffJa = 0 Then

                ' Same lookup and copy as in the merged branch's fallback, used when TIFs are not
                ' merged.
                If Directory.Exists(PathBelegeTorderel) Then
                    For Each Datei In FileIO.FileSystem.GetFiles(PathBelegeTorderel, FileIO.SearchOption.SearchTopLevelOnly, BU.BELEGLINK & "*.*").ToList
                        PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
                        Datei = IO.Path.GetFileName(Datei)

                        If Datei.Contains(BU.BELEGLINK) Then
                            If AusgabeFormat = "Addison" Then
                                BU.BELEGLINK = "file://" & PathAddisonDaten & "\" & MandantNeu & "\Belege\" & Datei
                            ElseIf AusgabeFormat = "Akte" Then
                                BU.BELEGLINK = Datei
                            End If
                            Try
                                File.Copy(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathAddisonDaten, MandantNeu, "Belege", Datei), True)
                            Catch ex As Exception
                                File.Copy(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathAddisonDaten, MandantNeu, "Belege", Datei), True)
                            End Try
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Clearing the search text keeps the next receipt from reusing it.
            MultiTifUsed.Suchstring = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Handles a matched receipt for SBA storage, placing files in PathExportBuchungen, which it
    ''' creates when missing. Only names ending in tif are handled here; other links keep the bare
    ''' matched name, and their files are moved later by BelegeKopierenSBA. With MergenTiffJa 1 the
    ''' MergerTif result becomes the link, or else the first matching TIF is copied; with 0 the file
    ''' is copied for "Addison" and only linked for "Akte".
    ''' </summary>
    Private Sub BeleglinkSbaErmitteln(BELEGLINK, Suchstring)

        Dim PathAddisonDaten As String = ParameterUsed.PathAddisonDaten
        Dim BeleglinkText As String = CStr(BELEGLINK)

        If Not Directory.Exists(PathExportBuchungen) Then
            Directory.CreateDirectory(PathExportBuchungen)
        End If

        If BeleglinkText.ToLower.EndsWith("tif") = True Then

            Datei = Nothing
            DateiMultiTif = Nothing
            MyFileInfo = Nothing

            If Directory.Exists(PathBelegeTorderel) Then
                If MergenTiffJa = 1 Then

                    MultiTifUsed.Suchstring = CStr(Suchstring)
                    MultiTifUsed.PathBelegeTorderel = PathBelegeTorderel
                    MultiTifUsed.PathExportBuchungen = PathExportBuchungen
                    MultiTifUsed.DokumenteDocuware = DokumenteDocuware
                    MultiTifUsed.DokumenteFilesystem = DokumenteFilesystem

                    MultiTifUsed.DokumenteSBA = DokumenteSBA
                    MultiTifUsed.Belegesuchen(PathBelegeTorderel)
                    DateiMultiTif = MultiTifUsed.RueckgabeDatei

                    ' Only Nothing counts as no result here, unlike the file-system handler, which
                    ' also treats an empty name as none.
                    If DateiMultiTif IsNot Nothing Then

                        Datei = FileIO.FileSystem.GetName(DateiMultiTif)
                        BU.BELEGLINK = Datei
                    Else
                        ' This fallback copies the file but leaves BU.BELEGLINK as the matched
                        ' name.
                        For Each Datei In FileIO.FileSystem.GetFiles(PathBelegeTorderel, FileIO.SearchOption.SearchTopLevelOnly, BU.BELEGLINK & "*.*").ToList
                            PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
                            Datei = IO.Path.GetFileName(Datei)

                            If Datei.Contains(BU.BELEGLINK) Then
                                Try
                                    ' CopyFile overwrites; the Catch repeats the same copy once,
                                    ' and a second failure escapes to the caller.
                                    FileIO.FileSystem.CopyFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathExportBuchungen, Datei), True)
                                Catch ex As Exception
                                    FileIO.FileSystem.CopyFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathExportBuchungen, Datei), True)
                                End Try
                                Exit For
                            End If
                        Next
                    End If
                    MultiTifUsed.Suchstring = Nothing

                ElseIf MergenTiffJa = 0 Then
                    If Directory.Exists(PathBelegeTorderel) Then

                        Dim dateien As List(Of String) = FileIO.FileSystem.GetFiles(PathBelegeTorderel, FileIO.SearchOption.SearchTopLevelOnly, BU.BELEGLINK & "*.*").ToList
                        If dateien.Count > 0 Then
                            For Each Datei In dateien
                                PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
                                Datei = IO.Path.GetFileName(Datei)

                                If Datei.Contains(BU.BELEGLINK) Then
                                    ' For "Addison" the TIF is copied into the export folder; for
                                    ' "Akte" only the link is set and no file is copied.
                                    If AusgabeFormat = "Addison" Then
                                        BU.BELEGLINK = Datei
                                        Try
                                            File.Copy(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathExportBuchungen, Datei), True)
                                        Catch ex As Exception
                                            File.Copy(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathExportBuchungen, Datei), True)
                                        End Try
                                        Exit For

                                    ElseIf AusgabeFormat = "Akte" Then
                                        BU.BELEGLINK = Datei
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

            End If
        End If

    End Sub


    Private Sub BeleglinkDocuwareErmitteln()

    End Sub

    ''' <summary>
    ''' Copies every file directly in the Belege folder into a sibling folder named
    ''' "Belege_Sicherung_ ", space included, plus the current date as CStr formats it, overwriting
    ''' files there; runs on the same day share that folder. Because DateienErstellen moves non-TIF
    ''' receipts out of the Belege folder, a backup taken afterwards misses them. Nothing happens
    ''' when the Belege folder does not exist.
    ''' </summary>
    Public Sub SichernBelege()

        Dim PathBelegeSicherung As String = Path.Combine(PathTorderel, "Belege_Sicherung_ " & CStr(Today))

        If Directory.Exists(PathBelegeTorderel) Then

            If Not Directory.Exists(PathBelegeSicherung) Then
                Directory.CreateDirectory(PathBelegeSicherung)
            End If

            For Each Datei In FileIO.FileSystem.GetFiles(PathBelegeTorderel)
                Datei = FileIO.FileSystem.GetName(Datei)
                FileIO.FileSystem.CopyFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathBelegeSicherung, Datei), True)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Moves every non-TIF file listed in ListeTorderelBelege, linked or not, into the file-system
    ''' target and overwrites existing files. Afterwards the source folder no longer holds them,
    ''' so a second run on the same import finds none of these receipts.
    ''' </summary>
    Private Sub BelegeKopierenFilesystem(PathAddisonDaten)

        If Not Directory.Exists(Path.Combine(PathAddisonDaten, MandantNeu, "Belege")) Then
            Directory.CreateDirectory(Path.Combine(PathAddisonDaten, MandantNeu, "Belege"))
        End If

        For Each Datei In ListeTorderelBelege

            ' PathBelegeTorderel is reassigned per file to that file's folder.
            PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
            Datei = IO.Path.GetFileName(Datei)

            ' TIF files stay in place; the file-system handler copies them while it links them.
            If Not Datei.ToLower.EndsWith("tif") Then
                Try
                    ' Overwrites an existing target. The Catch repeats the move once, and a second
                    ' failure reaches DateienErstellen's Catch, which then skips asset copying and
                    ' writing the output.
                    FileIO.FileSystem.MoveFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathAddisonDaten, MandantNeu, "Belege", Datei), True)
                Catch ex As Exception
                    FileIO.FileSystem.MoveFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathAddisonDaten, MandantNeu, "Belege", Datei), True)
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Moves every non-TIF file from ListeTorderelBelege into PathExportBuchungen, which it creates
    ''' when missing; the parameter has the same name as the property and receives its value from
    ''' DateienErstellen.
    ''' </summary>
    Private Sub BelegeKopierenSBA(PathExportBuchungen)

        If Not Directory.Exists(PathExportBuchungen) Then
            Directory.CreateDirectory(PathExportBuchungen)
        End If


        For Each Datei In ListeTorderelBelege

            PathBelegeTorderel = IO.Path.GetDirectoryName(Datei)
            Datei = IO.Path.GetFileName(Datei)

            If Not Datei.ToLower.EndsWith("tif") Then
                Try
                    ' This MoveFile overload does not overwrite, so a file already in the target
                    ' throws; the Catch repeats the same move, which throws again into
                    ' DateienErstellen's Catch.
                    FileIO.FileSystem.MoveFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathExportBuchungen, Datei))
                Catch ex As Exception
                    FileIO.FileSystem.MoveFile(Path.Combine(PathBelegeTorderel, Datei), Path.Combine(PathExportBuchungen, Datei))
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies mandantendaten.csv from the Torderel folder into PathAnlagenbuchhaltung with every
    ''' quote character removed, and replaces column 1 by MandantAlt when that column is longer than
    ''' one character. Example: "100;25;7" becomes "100;" plus MandantAlt plus ";7", while "100;5;7"
    ''' stays. If the source file is missing, the list stays empty and the writer still creates an
    ''' empty file at the target.
    ''' </summary>
    Private Sub AnlMandantenummerChange()

        Dim strSatz, strArray(), Phrase2 As String
        Dim iCount As Long
        Dim ListeMandDaten As New List(Of String)

        ' Datei is the shared field; it names both the source and the target file.
        Datei = "mandantendaten.csv"

        If File.Exists(Path.Combine(PathTorderel, Datei)) Then
            Using MyReader As StreamReader = FileIO.FileSystem.OpenTextFileReader(Path.Combine(PathTorderel, Datei), Encoding.Default)
                Do While MyReader.Peek <> -1

                    strSatz = MyReader.ReadLine()

                    'Anführungszeichen entfernen
                    strSatz = Replace(strSatz, """", "")
                    ListeMandDaten.Add(strSatz)
                Loop
                MyReader.Close()
            End Using


            'Mandantenummer anpassen
            For iCount = 0 To ListeMandDaten.Count - 1
                ' A line without ";" gives a one-element array, and reading index 1 throws into
                ' DateienErstellen's Catch.
                strArray = Split(ListeMandDaten(CInt(iCount)), ";")
                Phrase2 = strArray(CInt(1))

                If Phrase2.Length > 1 Then
                    Phrase2 = MandantAlt
                End If
                strArray(1) = Phrase2

                ' Join rebuilds the line with the other fields unchanged apart from the removed
                ' quotes.
                ListeMandDaten(CInt(iCount)) = Join(strArray, ";")
            Next iCount
        End If

        ' False means overwrite, so the target holds only this run's lines.
        Using MyWriter As StreamWriter = FileIO.FileSystem.OpenTextFileWriter(Path.Combine(PathAnlagenbuchhaltung, Datei), False, Encoding.Default)
            For Each strSatz In ListeMandDaten
                MyWriter.WriteLine(strSatz)
            Next

            MyWriter.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Copies the five asset files from the Torderel folder into PathAnlagenbuchhaltung with
    ''' overwrite, then rewrites mandantendaten.csv there. All five must exist; if any is missing,
    ''' nothing is copied and the mandantendaten rewrite is skipped too.
    ''' </summary>
    Private Sub AnlagKopieren()

        Dim Datei01 As String = "AhkAbzugsart.csv"
        Dim Datei02 As String = "bereichsuebersicht.csv"
        Dim Datei03 As String = "InventarBewegung.csv"
        Dim Datei04 As String = "Inventarentwicklung.csv"
        Dim Datei05 As String = "InventarStamm.csv"

        If File.Exists(Path.Combine(PathTorderel, Datei01)) And File.Exists(Path.Combine(PathTorderel, Datei02)) And File.Exists(Path.Combine(PathTorderel, Datei03)) And File.Exists(Path.Combine(PathTorderel, Datei04)) And File.Exists(Path.Combine(PathTorderel, Datei05)) Then

            If Not Directory.Exists(PathAnlagenbuchhaltung) Then
                Directory.CreateDirectory(PathAnlagenbuchhaltung)
            End If

            FileIO.FileSystem.CopyFile(Path.Combine(PathTorderel, Datei01), Path.Combine(PathAnlagenbuchhaltung, Datei01), True)
            FileIO.FileSystem.CopyFile(Path.Combine(PathTorderel, Datei02), Path.Combine(PathAnlagenbuchhaltung, Datei02), True)
            FileIO.FileSystem.CopyFile(Path.Combine(PathTorderel, Datei03), Path.Combine(PathAnlagenbuchhaltung, Datei03), True)
            FileIO.FileSystem.CopyFile(Path.Combine(PathTorderel, Datei04), Path.Combine(PathAnlagenbuchhaltung, Datei04), True)
            FileIO.FileSystem.CopyFile(Path.Combine(PathTorderel, Datei05), Path.Combine(PathAnlagenbuchhaltung, Datei05), True)

            AnlMandantenummerChange()

        End If
    End Sub

    ''' <summary>
    ''' Sets BU.KONTO to "0" when KontoAlt equals column 0 of any skip-list row, and otherwise to
    ''' KontoAlt. Example: rows 1000 and 1200 with KontoAlt "1200": the first pass sets "1200", the
    ''' second matches and sets "0". With an empty table the loop does not run and BU.KONTO keeps
    ''' what the caller set. The return type is undeclared, so the input comes back unchanged as
    ''' Object.
    ''' </summary>
    Private Function Skipkonten(KontoAlt As String)

        Dim DtlSkipKonten As Data.DataTable = SkipKontenUsed.DtlSkipKonten

        For y As Integer = 0 To DtlSkipKonten.Rows.Count - 1
            ' The string is compared with the cell's Object value through late binding.
            If KontoAlt = DtlSkipKonten.Rows(y)(0) Then
                BU.KONTO = CStr(0)
                ' PK and SK still reference the last objects the account readers created, which
                ' went into their lists when those lines succeeded, so a match also sets KONTO on
                ' those entries.
                PK.KONTO = CStr(0)
                SK.KONTO = CStr(0)
                Exit For
            End If
            BU.KONTO = KontoAlt
        Next

        Return KontoAlt

    End Function

    '///////////////////////////////////////////////////////////////////////////////////////

    Private Sub DoppelteEntfernen()

        ' Hashtable.Add throws on a key already present, and the bare Catch collects those rows,
        ' so the first row per Sort2 value stays. Removal waits until after the loop because
        ' changing Rows during For Each would throw.
        Dim hT As New Hashtable

        Dim mDR As New List(Of DataRow)
        Dim KeyColumn As String = "Sort2"
        For Each row As DataRow In DtlTdConv.Rows
            Try
                hT.Add(row.Item(KeyColumn), String.Empty)
            Catch
                mDR.Add(row)
            End Try
        Next

        For Each row As DataRow In mDR
            DtlTdConv.Rows.Remove(row)
        Next
    End Sub

    Private Sub DoppelteEntfernenMandantenNummern()

        Dim hT As New Hashtable

        Dim mDR As New List(Of DataRow)
        ' RemoveNumber holds MandantJahr, so rows for different years of one Berater and Mandant
        ' collapse into the first.
        Dim KeyColumn As String = "RemoveNumber"
        For Each row As DataRow In DtlMandantNummern.Rows
            Try
                hT.Add(row.Item(KeyColumn), String.Empty)
            Catch
                mDR.Add(row)
            End Try
        Next

        For Each row As DataRow In mDR
            DtlMandantNummern.Rows.Remove(row)
        Next

    End Sub

    ''' <summary>
    ''' Resets the per-import lists (all except ListeMandantendaten) and adds their header lines.
    ''' Only for the exact format "Addison" it builds one configuration string with embedded line
    ''' breaks and adds it as a single list element, which WriteAllLines later writes as several
    ''' lines. The balance header is added for every format.
    ''' </summary>
    Public Sub AusgabeKonfigurationAddison()

        Dim Fibuimport As String = ""
        Dim Susaimport As String = ""

        ListeAddison.Clear()
        ListeSaldenAlle.Clear()
        ListeMtaBu.Clear()
        ListeMtaSKto.Clear()
        ListeMtaPerson.Clear()

        If AusgabeFormat = "Addison" Then
            ' Each record type is declared by a line of SATZARTTYP, kind and code, followed by a
            ' line that starts with that code and names its fields in order, separated by Dlm; K,
            ' UK and B are declared this way.
            Fibuimport = Fibuimport & "BEGINKONFIGURATION" & vbCrLf

            Fibuimport = Fibuimport & "SATZARTTYP" & Dlm

            Fibuimport = Fibuimport & "KONTO" & Dlm

            Fibuimport = Fibuimport & "K" & vbCrLf

            ' The K field order is the one SachkontenEinlesen and PersonenEinlesen write;
            ' Sachkonto lines stop after BEZEICHNUNG.
            Fibuimport = Fibuimport & "K" & Dlm
            Fibuimport = Fibuimport & "MANDANT" & Dlm
            Fibuimport = Fibuimport & "BUCHUNGSDATUMTAG" & Dlm
            Fibuimport = Fibuimport & "KONTO" & Dlm
            Fibuimport = Fibuimport & "KURZBEZ" & Dlm
            Fibuimport = Fibuimport & "BEZEICHNUNG" & Dlm
            Fibuimport = Fibuimport & "BEZEICHNUNG2" & Dlm

            Fibuimport = Fibuimport & "STRASSE" & Dlm
            Fibuimport = Fibuimport & "PLZ" & Dlm
            Fibuimport = Fibuimport & "ORT" & Dlm
            Fibuimport = Fibuimport & "LAND" & Dlm
            Fibuimport = Fibuimport & "POSTFACH" & Dlm
            Fibuimport = Fibuimport & "USTID" & Dlm


            Fibuimport = Fibuimport & "BLZ1" & Dlm
            Fibuimport = Fibuimport & "BANKNAME1" & Dlm
            Fibuimport = Fibuimport & "BANKKONTO1" & Dlm
            Fibuimport = Fibuimport & "IBAN1" & Dlm
            Fibuimport = Fibuimport & "SWIFT1" & Dlm
            Fibuimport = Fibuimport & "ABWIN1" & Dlm

            Fibuimport = Fibuimport & "BLZ2" & Dlm
            Fibuimport = Fibuimport & "BANKNAME2" & Dlm
            Fibuimport = Fibuimport & "BANKKONTO2" & Dlm
            Fibuimport = Fibuimport & "IBAN2" & Dlm
            Fibuimport = Fibuimport & "SWIFT2" & Dlm
            Fibuimport = Fibuimport & "ABWIN2" & Dlm

            Fibuimport = Fibuimport & "BLZ3" & Dlm
            Fibuimport = Fibuimport & "BANKNAME3" & Dlm
            Fibuimport = Fibuimport & "BANKKONTO3" & Dlm
            Fibuimport = Fibuimport & "IBAN3" & Dlm
            Fibuimport = Fibuimport & "SWIFT3" & Dlm
            Fibuimport = Fibuimport & "ABWIN3" & Dlm

            Fibuimport = Fibuimport & "STEUERNUMMER" & vbCrLf

            Fibuimport = Fibuimport & "SATZARTTYP" & Dlm
            Fibuimport = Fibuimport & "UNTERKONTO" & Dlm

            Fibuimport = Fibuimport & "UK" & vbCrLf

            Fibuimport = Fibuimport & "UK" & Dlm
            Fibuimport = Fibuimport & "MANDANT" & Dlm
            Fibuimport = Fibuimport & "BUCHUNGSDATUMTAG" & Dlm
            Fibuimport = Fibuimport & "KONTO" & Dlm
            Fibuimport = Fibuimport & "UKTO_KONTONR" & Dlm
            Fibuimport = Fibuimport & "UKTO_KONTOBEZEICHNUNG" & vbCrLf

            Fibuimport = Fibuimport & "SATZARTTYP" & Dlm
            Fibuimport = Fibuimport & "BUCHUNG" & Dlm

            Fibuimport = Fibuimport & "B" & vbCrLf

            Fibuimport = Fibuimport & "B" & Dlm
            Fibuimport = Fibuimport & "MANDANT" & Dlm
            Fibuimport = Fibuimport & "BUCHUNGSDATUMTAG" & Dlm
            Fibuimport = Fibuimport & "BUCHUNGSKREIS" & Dlm
            Fibuimport = Fibuimport & "KONTO" & Dlm
            Fibuimport = Fibuimport & "UKONTO_KONTO" & Dlm
            Fibuimport = Fibuimport & "BELEGDATUM" & Dlm
            ' BU_FREIESFELD2 receives the tax key and BU_FREIESFELD1 the old counter account, in
            ' that order, matching the B line built in BuchungenEinlesen.
            Fibuimport = Fibuimport & "BU_FREIESFELD2" & Dlm
            Fibuimport = Fibuimport & "BU_FREIESFELD1" & Dlm
            Fibuimport = Fibuimport & "BUCHUNGSTEXT" & Dlm
            Fibuimport = Fibuimport & "BU_FREIESFELD3" & Dlm
            Fibuimport = Fibuimport & "BELEGNR" & Dlm
            Fibuimport = Fibuimport & "BELEGNR2" & Dlm
            Fibuimport = Fibuimport & "BETRAG" & Dlm
            Fibuimport = Fibuimport & "WAEHRUNGSID" & Dlm
            ' The unnamed slots here and before GEGENKONTO line up with WKURS, LEISTUNGSDATUM and
            ' DatumZuordSteuerperiode in the B lines.
            Fibuimport = Fibuimport & Dlm
            Fibuimport = Fibuimport & "KOST1" & Dlm
            Fibuimport = Fibuimport & "KOST2" & Dlm
            Fibuimport = Fibuimport & "KOSTMENGE" & Dlm
            Fibuimport = Fibuimport & "BELEGLINK" & Dlm
            Fibuimport = Fibuimport & "BU_FREIESFELD4" & Dlm
            Fibuimport = Fibuimport & "BU_FREIESFELD5" & Dlm
            Fibuimport = Fibuimport & Dlm
            Fibuimport = Fibuimport & Dlm

            Fibuimport = Fibuimport & "GEGENKONTO" & vbCrLf
            Fibuimport = Fibuimport & "ENDKONFIGURATION"

            ListeAddison.Add(Fibuimport)
        End If


        ' Four column names, each followed by Dlm, so the header ends with a separator while the
        ' data lines from SaldenlistenEinlesen do not.
        Susaimport = Susaimport & "Konto" & Dlm
        Susaimport = Susaimport & "Bezeichnung" & Dlm
        Susaimport = Susaimport & "AB" & Dlm
        Susaimport = Susaimport & "Saldo" & Dlm

        ListeSaldenAlle.Add(Susaimport)

    End Sub

    ''' <summary>
    ''' Clears ListeMandantendaten and adds a header of 54 column names, each followed by Dlm.
    ''' DateienErstellen later appends the data line, so this has to run before it for the header to
    ''' come first.
    ''' </summary>
    Public Sub AusgabeKonfigurationMandant()
        Dim Mandant As String = ""

        ListeMandantendaten.Clear()


        Mandant = Mandant & "Name_lang" & Dlm
        Mandant = Mandant & "Strasse" & Dlm
        Mandant = Mandant & "Plz" & Dlm
        Mandant = Mandant & "Ort" & Dlm
        Mandant = Mandant & "AuslandsPLZ" & Dlm
        Mandant = Mandant & "Nationalitaetskz." & Dlm
        Mandant = Mandant & "Gesellschaftsform" & Dlm
        Mandant = Mandant & "SKR" & Dlm
        Mandant = Mandant & "Kanzleikontenbeschriftung" & Dlm
        Mandant = Mandant & "Laenge_Sachkontonummer" & Dlm
        Mandant = Mandant & "Basis_WKZ" & Dlm
        Mandant = Mandant & "Wirtschaftsjahresbeginn_Tag" & Dlm
        Mandant = Mandant & "Wirtschaftsjahresbeginn_Monat" & Dlm
        Mandant = Mandant & "Wirtschaftsjahresbeginn_Jahr" & Dlm
        Mandant = Mandant & "Wirtschaftsjahresende_Tag" & Dlm
        Mandant = Mandant & "Wirtschaftsjahresende_Monat" & Dlm
        Mandant = Mandant & "Wirtschaftsjahresende_Jahr" & Dlm
        Mandant = Mandant & "hoechstes_Buchungsdatum_REWE_Tag" & Dlm
        Mandant = Mandant & "hoechstes_Buchungsdatum_REWE_Monat" & Dlm
        Mandant = Mandant & "hoechstes_Buchungsdatum_REWE_Jahr" & Dlm
        Mandant = Mandant & "letzte_FIBU-Abrechnungsnummer" & Dlm
        Mandant = Mandant & "AbrNr_RZ" & Dlm
        Mandant = Mandant & "Nationales-Recht" & Dlm
        Mandant = Mandant & "Ust-Artenschl" & Dlm
        Mandant = Mandant & "Kontenfunktionen" & Dlm
        Mandant = Mandant & "ANSP-Funktionen" & Dlm
        Mandant = Mandant & "Datenherkunft" & Dlm
        Mandant = Mandant & "OPOSBereich" & Dlm
        Mandant = Mandant & "InfobezDeb1" & Dlm
        Mandant = Mandant & "InfobezDeb2" & Dlm
        Mandant = Mandant & "InfobezDeb3" & Dlm
        Mandant = Mandant & "InfobezDeb4" & Dlm
        Mandant = Mandant & "InfobezDeb5" & Dlm
        Mandant = Mandant & "InfobezDeb6" & Dlm
        Mandant = Mandant & "InfobezDeb7" & Dlm
        Mandant = Mandant & "InfobezDeb8" & Dlm
        Mandant = Mandant & "InfobezDeb9" & Dlm
        Mandant = Mandant & "InfobezDeb10" & Dlm
        Mandant = Mandant & "InfobezKred1" & Dlm
        Mandant = Mandant & "InfobezKred2" & Dlm
        Mandant = Mandant & "InfobezKred3" & Dlm
        Mandant = Mandant & "InfobezKred4" & Dlm
        Mandant = Mandant & "InfobezKred5" & Dlm
        Mandant = Mandant & "InfobezKred6" & Dlm
        Mandant = Mandant & "InfobezKred7" & Dlm
        Mandant = Mandant & "InfobezKred8" & Dlm
        Mandant = Mandant & "InfobezKred9" & Dlm
        Mandant = Mandant & "InfobezKred10" & Dlm
        Mandant = Mandant & "ZOT_Name_Handelsbil" & Dlm
        Mandant = Mandant & "ZOT_Name_Steuerbil" & Dlm
        Mandant = Mandant & "SSFP_Handelsbil" & Dlm
        Mandant = Mandant & "SSFP_Steuerbil" & Dlm
        Mandant = Mandant & "ASD_Handelsbil" & Dlm
        Mandant = Mandant & "ASD_Steuerbil" & Dlm


        ListeMandantendaten.Add(Mandant)


    End Sub

    ''' <summary>
    ''' Final step: ensures the export folder exists, appends the client data line, moves non-TIF
    ''' receipts according to the storage flag, copies asset files and writes the output in the
    ''' chosen format. Any exception in the Try, including a failed AusgabeMTA, shows one message
    ''' listing the paths and skips the remaining steps; receipts already moved stay moved.
    ''' </summary>
    Public Sub DateienErstellen()

        Dim PathAddisonDaten = ParameterUsed.PathAddisonDaten

        Dim DateiAdd = "Addisonimport.csv"
        Dim DateiMand = "Mandantendaten2.txt"
        Dim DateiSusal = "Saldenliste.csv"

        Dim PathExportSusaMand As String

        If Not Directory.Exists(PathExportBuchungen) Then
            Directory.CreateDirectory(PathExportBuchungen)
        End If

        ' NameMandant fills the first column and SkrAlt the eighth, the SKR column of the header
        ' from AusgabeKonfigurationMandant; all other columns stay empty. Each call appends
        ' another line.
        ListeMandantendaten.Add(NameMandant & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & SkrAlt & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & Dlm & "")

        Try

            ' Select Case True takes the first true case, so filesystem storage wins when both
            ' flags are 1, and with neither flag set nothing is moved.
            Select Case True
                Case DokumenteFilesystem = 1
                    BelegeKopierenFilesystem(PathAddisonDaten)
                Case DokumenteSBA = 1
                    BelegeKopierenSBA(PathExportBuchungen)
            End Select

            ' Runs for both formats, also when no storage flag is set.
            AnlagKopieren()

            If AusgabeFormat = "Addison" Then
                ' Code page 1252 is used for writing, while the inputs were read with
                ' Encoding.Default; existing files are overwritten.
                File.WriteAllLines(Path.Combine(PathExportBuchungen, DateiAdd), ListeAddison.ToArray, Encoding.GetEncoding(1252))
                File.WriteAllLines(Path.Combine(PathExportBuchungen, DateiSusal), ListeSaldenAlle.ToArray, Encoding.GetEncoding(1252))
                File.WriteAllLines(Path.Combine(PathExportBuchungen, DateiMand), ListeMandantendaten.ToArray, Encoding.GetEncoding(1252))
            ElseIf AusgabeFormat = "Akte" Then
                ' A False result is turned into an exception so the same Catch reports it.
                If Not AusgabeMTA(MandantNeu, WjBeginn, WjEnde, ListeMtaBu, ListeMtaSKto, ListeMtaPerson, PathExportBuchungen) Then
                    Throw New Exception("Die Ausgabe im Format Akte ist fehlgeschlagen.")
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Importpfad Buchungen: " & Environment.NewLine & PathImportBuchungen & Environment.NewLine & Environment.NewLine & _
                            "Importpfad Belege: " & Environment.NewLine & PathBelegeTorderel & Environment.NewLine & Environment.NewLine & _
                            "Exportpfad Buchungen: " & Environment.NewLine & PathExportBuchungen & Environment.NewLine & Environment.NewLine & _
                            "Exportpfad Anlag: " & Environment.NewLine & PathAnlagenbuchhaltung & Environment.NewLine & Environment.NewLine & ex.Message, "Mandant: " & MandantNeu & "   Jahr: " & WjBeginn & "-" & WjEnde, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the MTA output for "Akte": postings and accounts go through the BuildMTA instance
    ''' kept in MtaBuchungen, asset data, creditors and debtors through new instances, and the
    ''' result is True only when all four report success. Several parameters shadow fields of the
    ''' same name.
    ''' </summary>
    Private Function AusgabeMTA(ByVal Mandant As String, ByVal WjBeginn As String, ByVal WjEnde As String, ByVal ListeMtaBu As List(Of Buchung), ByVal ListeMtaSKto As List(Of Sachkonto),
                                ByVal ListeMtaPersonen As List(Of Personenkonto), ByVal Exportpfad As String) As Boolean

        Dim MandData As New TelroVo.Toolbox.MTABuilder.Daten.Mandant
        Dim AppName As String = "DVD-Konverter"

        ' Any run-time error jumps to the label and returns the function value as it stands: False
        ' if the error happens before the result is assigned, otherwise the assigned result.
        On Error GoTo ERR_AusgabeMTA


        MandData.MandNr = Mandant

        ' Day, month and year are taken from the dd.mm.yyyy positions and passed to DateSerial;
        ' CStr then formats the date in the current culture.
        MandData.WjVon = CStr(DateSerial(CInt(WjBeginn.Substring(6, 4)), CInt(WjBeginn.Substring(3, 2)), CInt(WjBeginn.Substring(0, 2))))

        MandData.WjBis = CStr(DateSerial(CInt(WjEnde.Substring(6, 4)), CInt(WjEnde.Substring(3, 2)), CInt(WjEnde.Substring(0, 2))))

        ' Values below 2 reset BuildMTA's shared state and discard the stored instance; for larger
        ' values the instance from an earlier call is reused, and the MandData, lists and path of
        ' this call are not passed to it.
        If MandNrWechsel < 2 Then
            MtaBuchungen = Nothing
            BuildMTA.Init()
        End If

        If MtaBuchungen Is Nothing Then
            MtaBuchungen = New BuildMTA(MandData, ListeMtaBu, ListeMtaSKto, Exportpfad, DokumenteSBA)
        End If

        Dim ExportFibu As Boolean = MtaBuchungen.SchreibeBuchungenMta(AppName, MandNrWechsel, LetzterMandant)

        ' Swaps the Fibu folder for ANL in every occurrence, ignoring case, e.g.
        ' ...\100\25\Fibu\ddmmyyyy becomes ...\100\25\ANL\ddmmyyyy, the same path MandantEinlesen
        ' builds for ExportpfadANL.
        Dim ExportpfadAhV As String = Replace(Exportpfad, "\Fibu\", "\ANL\", 1, -1, CompareMethod.Text)

        ' MD.Beraternummer comes from the last mandantendaten line read by MandantEinlesen.
        Dim ExportANL = New BuildMTA(MD.Beraternummer, MandData, ExportpfadAhV, PathBasisExport, Exportpfad).SchreibeBuchungenMta(AppName, MandNrWechsel, LetzterMandant)

        Dim ExportKred As Boolean = False

        ' PersonenArt is upper-cased and unquoted, so "k" and a quoted K both count as creditors.
        Dim KreditorenListe = ListeMtaPersonen.FindAll(Function(p) Replace(p.PersonenArt.ToUpper, """", "") = "K")
        If KreditorenListe.Count > 0 Then
            ExportKred = New BuildMTA(MandData, BuildMTA.DatenArt.Kreditoren, KreditorenListe, Exportpfad).SchreibeBuchungenMta(AppName, MandNrWechsel, LetzterMandant)
        Else
            ' No creditors counts as success, so an empty list does not fail the whole export.
            ExportKred = True
        End If

        Dim ExportDeb As Boolean = False

        ' This filter reads the field ListeMtaPerson while the creditor filter reads the
        ' parameter; DateienErstellen passes that same field, so both see one list.
        Dim Debitorenliste = ListeMtaPerson.FindAll(Function(p) Replace(p.PersonenArt.ToUpper, """", "") = "D")
        If Debitorenliste.Count > 0 Then
            ExportDeb = New BuildMTA(MandData, BuildMTA.DatenArt.Debitoren, Debitorenliste, Exportpfad).SchreibeBuchungenMta(AppName, MandNrWechsel, LetzterMandant)
        Else
            ExportDeb = True
        End If


        ' And does not short-circuit, but all four exports have already run at this point.
        AusgabeMTA = (ExportFibu And ExportANL And ExportKred And ExportDeb)

        ' Only after the last client is the status written and the instance dropped, so the next
        ' run starts with a new BuildMTA.
        If LetzterMandant Then
            TelroVo.Toolbox.MTABuilder.BuildMTA.SchreibeStatus()
            MtaBuchungen = Nothing
        End If

' Normal flow also passes this label, so the return below serves both the success and the error
' path.
ERR_AusgabeMTA:

        Return AusgabeMTA


    End Function

End Class
