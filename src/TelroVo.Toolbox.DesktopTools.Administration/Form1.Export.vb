' Saves the administration form's start options to three files in PathLizenz: Manuell.ini for
' manual start, Automatik.ini for automatic start, and Login.ini for the user name and password.
' Each export method reads checkboxes and text boxes into local strings, turns each checkbox into
' "1" or "0", passes every value through ToBase64, and writes one value per line, overwriting the
' file. The files have no keys, so a setting is known only by its line number, and the write order
' is the file format. The methods share only the PathLizenz folder, and they do not depend on
' being called in any order. Option Strict Off lets integers be assigned straight to the String
' variables.
Option Strict Off
Option Explicit On
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region "Exports mit System.IO"


    ''' <summary>
    ''' Builds Manuell.ini from the controls for manual start. It writes 38 lines: 21 fixed flags,
    ''' eight individual flags, eight individual names, and the cleared-items flag last.
    ''' </summary>
    Private Sub ExportManuell()

        ' This is a bare file name. It is combined with PathLizenz when the writer is opened.
        Dim StrDatei As String = "Manuell.ini"
        Dim strZeit As String = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss")  'für Timestamp
        Dim strManSachkonten As String
        If ChkBoxManSachkonten.Checked = True Then
            strManSachkonten = 1
        ElseIf ChkBoxManSachkonten.Checked = False Then
            strManSachkonten = 0
        End If
        Dim strManUnterkonten As String
        If ChkBoxManUnterkonten.Checked = True Then
            strManUnterkonten = 1
        ElseIf ChkBoxManUnterkonten.Checked = False Then
            strManUnterkonten = 0
        End If
        Dim strManDebitoren As String
        If ChkBoxManDebitoren.Checked = True Then
            strManDebitoren = 1
        ElseIf ChkBoxManDebitoren.Checked = False Then
            strManDebitoren = 0
        End If
        Dim strManKreditoren As String
        If ChkBoxManKreditoren.Checked = True Then
            strManKreditoren = 1
        ElseIf ChkBoxManKreditoren.Checked = False Then
            strManKreditoren = 0
        End If
        Dim strManKBlattSACH As String
        If ChkBoxManKblattSachkonten.Checked = True Then
            strManKBlattSACH = 1
        ElseIf ChkBoxManKblattSachkonten.Checked = False Then
            strManKBlattSACH = 0
        End If
        Dim strManKBlattDEB As String
        If ChkBoxManKblattDebitoren.Checked = True Then
            strManKBlattDEB = 1
        ElseIf ChkBoxManKblattDebitoren.Checked = False Then
            strManKBlattDEB = 0
        End If
        Dim strManKBlattKRED As String
        If ChkBoxManKblattKreditoren.Checked = True Then
            strManKBlattKRED = 1
        ElseIf ChkBoxManKblattKreditoren.Checked = False Then
            strManKBlattKRED = 0
        End If
        Dim strManBelege As String
        ' Here Else is used instead of ElseIf False. For a Boolean this gives the same "1" or "0"
        ' as the other flags.
        If ChkManBelege.Checked = True Then
            strManBelege = 1
        Else
            strManBelege = 0
        End If
        Dim strManSusaSach As String
        If ChkBoxManSusaSach.Checked = True Then
            strManSusaSach = 1
        ElseIf ChkBoxManSusaSach.Checked = False Then
            strManSusaSach = 0
        End If
        Dim strManSusaDeb As String
        If ChkBoxManSusaDeb.Checked = True Then
            strManSusaDeb = 1
        ElseIf ChkBoxManSusaDeb.Checked = False Then
            strManSusaDeb = 0
        End If
        Dim strManSusaKred As String
        If ChkBoxManSusaKred.Checked = True Then
            strManSusaKred = 1
        ElseIf ChkBoxManSusaKred.Checked = False Then
            strManSusaKred = 0
        End If
        Dim strManOPListe As String
        If ChkBoxManOpListe.Checked = True Then
            strManOPListe = 1
        ElseIf ChkBoxManOpListe.Checked = False Then
            strManOPListe = 0
        End If
        Dim strManAuszifferteOP As String
        If ChkBoxManAusgezifferteOP.Checked = True Then
            strManAuszifferteOP = 1
        ElseIf ChkBoxManAusgezifferteOP.Checked = False Then
            strManAuszifferteOP = 0
        End If
        Dim strManKost1 As String
        If ChkBoxManKost1.Checked = True Then
            strManKost1 = 1
        ElseIf ChkBoxManKost1.Checked = False Then
            strManKost1 = 0
        End If
        Dim strManKost2 As String
        If ChkBoxManKost2.Checked = True Then
            strManKost2 = 1
        ElseIf ChkBoxManKost2.Checked = False Then
            strManKost2 = 0
        End If
        Dim strManKost3 As String = 0
        Dim strManBKOST As String = 0

        Dim strManPersonal As String
        If ChkBoxManPersonal.Checked = True Then
            strManPersonal = 1
        ElseIf ChkBoxManPersonal.Checked = False Then
            strManPersonal = 0
        End If
        Dim strManAuftrag As String = 0

        Dim strManAnlWG As String
        If ChkBoxManAnlWG.Checked = True Then
            strManAnlWG = 1
        ElseIf ChkBoxManAnlWG.Checked = False Then
            strManAnlWG = 0
        End If
        Dim strManAnlSpiegel As String
        If ChkBoxManAnlSpiegel.Checked = True Then
            strManAnlSpiegel = 1
        ElseIf ChkBoxManAnlSpiegel.Checked = False Then
            strManAnlSpiegel = 0
        End If
        Dim strManMandanten As String
        If ChkBoxManMandant.Checked = True Then
            strManMandanten = 1
        ElseIf ChkBoxManMandant.Checked = False Then
            strManMandanten = 0
        End If
        Dim strManIndiv1 As String
        Dim strManIndiv2 As String
        Dim strManIndiv3 As String
        Dim strManIndiv4 As String
        Dim strManIndiv5 As String
        Dim strManIndiv6 As String
        Dim strManIndiv7 As String
        Dim strManIndiv8 As String
        Dim ManIndiv1Name As String
        Dim ManIndiv2Name As String
        Dim ManIndiv3Name As String
        Dim ManIndiv4Name As String
        Dim ManIndiv5Name As String
        Dim ManIndiv6Name As String
        Dim ManIndiv7Name As String
        Dim ManIndiv8Name As String
        If ChkBoxManIndiv1.Checked = True Then
            strManIndiv1 = 1
            ManIndiv1Name = TxtManIndiv1.Text
        ElseIf ChkBoxManIndiv1.Checked = False Then
            strManIndiv1 = 0
            ManIndiv1Name = TxtManIndiv1.Text
        End If
        If ChkBoxManIndiv2.Checked = True Then
            strManIndiv2 = 1
            ManIndiv2Name = TxtManIndiv2.Text
        ElseIf ChkBoxManIndiv2.Checked = False Then
            strManIndiv2 = 0
            ManIndiv2Name = TxtManIndiv2.Text
        End If
        If ChkBoxManIndiv3.Checked = True Then
            strManIndiv3 = 1
            ManIndiv3Name = TxtManIndiv3.Text
        ElseIf ChkBoxManIndiv3.Checked = False Then
            strManIndiv3 = 0
            ManIndiv3Name = TxtManIndiv3.Text
        End If
        If ChkBoxManIndiv4.Checked = True Then
            strManIndiv4 = 1
            ManIndiv4Name = TxtManIndiv4.Text
        ElseIf ChkBoxManIndiv4.Checked = False Then
            strManIndiv4 = 0
            ManIndiv4Name = TxtManIndiv4.Text
        End If
        If ChkBoxManIndiv5.Checked = True Then
            strManIndiv5 = 1
            ManIndiv5Name = TxtManIndiv5.Text
        ElseIf ChkBoxManIndiv5.Checked = False Then
            strManIndiv5 = 0
            ManIndiv5Name = TxtManIndiv5.Text
        End If
        If ChkBoxManIndiv6.Checked = True Then
            strManIndiv6 = 1
            ManIndiv6Name = TxtManIndiv6.Text
        ElseIf ChkBoxManIndiv6.Checked = False Then
            strManIndiv6 = 0
            ManIndiv6Name = TxtManIndiv6.Text
        End If
        If ChkBoxManIndiv7.Checked = True Then
            strManIndiv7 = 1
            ManIndiv7Name = TxtManIndiv7.Text
        ElseIf ChkBoxManIndiv7.Checked = False Then
            strManIndiv7 = 0
            ManIndiv7Name = TxtManIndiv7.Text
        End If
        If ChkBoxManIndiv8.Checked = True Then
            strManIndiv8 = 1
            ManIndiv8Name = TxtManIndiv8.Text
        ElseIf ChkBoxManIndiv8.Checked = False Then
            strManIndiv8 = 0
            ManIndiv8Name = TxtManIndiv8.Text
        End If
        ' Every value, flags and names alike, is encoded before writing. The order of these calls
        ' does not matter; only the WriteLine order below fixes each value's line.
        strManSachkonten = ToBase64(strManSachkonten)
        strManUnterkonten = ToBase64(strManUnterkonten)
        strManDebitoren = ToBase64(strManDebitoren)
        strManKreditoren = ToBase64(strManKreditoren)
        strManKBlattSACH = ToBase64(strManKBlattSACH)
        strManKBlattDEB = ToBase64(strManKBlattDEB)
        strManKBlattKRED = ToBase64(strManKBlattKRED)
        strManBelege = ToBase64(strManBelege)
        strManSusaSach = ToBase64(strManSusaSach)
        strManSusaDeb = ToBase64(strManSusaDeb)
        strManSusaKred = ToBase64(strManSusaKred)
        strManOPListe = ToBase64(strManOPListe)
        strManKost1 = ToBase64(strManKost1)
        strManKost2 = ToBase64(strManKost2)
        strManKost3 = ToBase64(strManKost3)
        strManBKOST = ToBase64(strManBKOST)
        strManPersonal = ToBase64(strManPersonal)
        strManAuftrag = ToBase64(strManAuftrag)
        strManAnlWG = ToBase64(strManAnlWG)
        strManAnlSpiegel = ToBase64(strManAnlSpiegel)
        strManMandanten = ToBase64(strManMandanten)
        strManIndiv1 = ToBase64(strManIndiv1)
        strManIndiv2 = ToBase64(strManIndiv2)
        strManIndiv3 = ToBase64(strManIndiv3)
        strManIndiv4 = ToBase64(strManIndiv4)
        strManIndiv5 = ToBase64(strManIndiv5)
        strManIndiv6 = ToBase64(strManIndiv6)
        strManIndiv7 = ToBase64(strManIndiv7)
        strManIndiv8 = ToBase64(strManIndiv8)
        ManIndiv1Name = ToBase64(ManIndiv1Name)
        ManIndiv2Name = ToBase64(ManIndiv2Name)
        ManIndiv3Name = ToBase64(ManIndiv3Name)
        ManIndiv4Name = ToBase64(ManIndiv4Name)
        ManIndiv5Name = ToBase64(ManIndiv5Name)
        ManIndiv6Name = ToBase64(ManIndiv6Name)
        ManIndiv7Name = ToBase64(ManIndiv7Name)
        ManIndiv8Name = ToBase64(ManIndiv8Name)
        ' The cleared-items flag is encoded here and written as the last line, after the names,
        ' not beside the open-items flag.
        strManAuszifferteOP = ToBase64(strManAuszifferteOP)
        ' The folder is created first so the writer can open the file in a new location. This step
        ' is outside the Try, so an error here goes to the caller instead of the message box
        ' below.
        If Not System.IO.Directory.Exists(PathLizenz) Then
            My.Computer.FileSystem.CreateDirectory(PathLizenz)
        End If
        Try
            ' Append is False, so each save truncates and replaces the whole file. The text is
            ' written in the system default encoding.
            Using writer As System.IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, StrDatei), False, System.Text.Encoding.Default)

                writer.WriteLine(strManSachkonten)
                writer.WriteLine(strManUnterkonten)
                writer.WriteLine(strManDebitoren)
                writer.WriteLine(strManKreditoren)
                writer.WriteLine(strManKBlattSACH)
                writer.WriteLine(strManKBlattDEB)
                writer.WriteLine(strManKBlattKRED)
                writer.WriteLine(strManBelege)
                writer.WriteLine(strManSusaSach)
                writer.WriteLine(strManSusaDeb)
                writer.WriteLine(strManSusaKred)
                writer.WriteLine(strManOPListe)
                writer.WriteLine(strManKost1)
                writer.WriteLine(strManKost2)
                writer.WriteLine(strManKost3)       'noch nicht im Programm
                writer.WriteLine(strManBKOST)      'noch nicht im Programm
                writer.WriteLine(strManPersonal)
                writer.WriteLine(strManAuftrag)    'noch nicht im Programm
                writer.WriteLine(strManAnlWG)
                writer.WriteLine(strManAnlSpiegel)
                writer.WriteLine(strManMandanten)
                writer.WriteLine(strManIndiv1)
                writer.WriteLine(strManIndiv2)
                writer.WriteLine(strManIndiv3)
                writer.WriteLine(strManIndiv4)
                writer.WriteLine(strManIndiv5)
                writer.WriteLine(strManIndiv6)
                writer.WriteLine(strManIndiv7)
                writer.WriteLine(strManIndiv8)
                writer.WriteLine(ManIndiv1Name)
                writer.WriteLine(ManIndiv2Name)
                writer.WriteLine(ManIndiv3Name)
                writer.WriteLine(ManIndiv4Name)
                writer.WriteLine(ManIndiv5Name)
                writer.WriteLine(ManIndiv6Name)
                writer.WriteLine(ManIndiv7Name)
                writer.WriteLine(ManIndiv8Name)
                writer.WriteLine(strManAuszifferteOP)

                ' Close flushes and closes the stream inside the block. The Using block's dispose
                ' afterwards then has nothing left to release.
                writer.Close()
            End Using
        Catch ex As Exception
            ' Only the message is shown. Because the file was truncated when it was opened, a
            ' failure while writing leaves it empty or partly written.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub ExportAutomatik()

        Dim StrDatei As String = "Automatik.ini"
        Dim strZeit As String = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss")
        Dim strAutoSachkonten As String
        If ChkBoxAutoSachkonten.Checked = True Then
            strAutoSachkonten = 1
        ElseIf ChkBoxAutoSachkonten.Checked = False Then
            strAutoSachkonten = 0
        End If
        Dim strAutoUnterkonten As String
        If ChkBoxAutoUnterkonten.Checked = True Then
            strAutoUnterkonten = 1
        ElseIf ChkBoxAutoUnterkonten.Checked = False Then
            strAutoUnterkonten = 0
        End If
        Dim strAutoDebitoren As String
        If ChkBoxAutoDebitoren.Checked = True Then
            strAutoDebitoren = 1
        ElseIf ChkBoxAutoDebitoren.Checked = False Then
            strAutoDebitoren = 0
        End If
        Dim strAutoKreditoren As String
        If ChkBoxAutoKreditoren.Checked = True Then
            strAutoKreditoren = 1
        ElseIf ChkBoxAutoKreditoren.Checked = False Then
            strAutoKreditoren = 0
        End If
        Dim strAutoKblattSACH As String
        If ChkBoxAutoKblattSach.Checked = True Then
            strAutoKblattSACH = 1
        ElseIf ChkBoxAutoKblattSach.Checked = False Then
            strAutoKblattSACH = 0
        End If
        Dim strAutoKblattDEB As String
        If ChkBoxAutoKblattDeb.Checked = True Then
            strAutoKblattDEB = 1
        ElseIf ChkBoxAutoKblattDeb.Checked = False Then
            strAutoKblattDEB = 0
        End If
        Dim strAutoKblattKRED As String
        If ChkBoxAutoKblattKred.Checked = True Then
            strAutoKblattKRED = 1
        ElseIf ChkBoxAutoKblattKred.Checked = False Then
            strAutoKblattKRED = 0
        End If
        Dim strAutoBelege As String
        If ChkAutoBelege.Checked = True Then
            strAutoBelege = 1
        Else
            strAutoBelege = 0
        End If
        Dim strAutoSusaSach As String
        If ChkBoxAutoSusaSach.Checked = True Then
            strAutoSusaSach = 1
        ElseIf ChkBoxAutoSusaSach.Checked = False Then
            strAutoSusaSach = 0
        End If
        Dim strAutoSusaDeb As String
        If ChkBoxAutoSusaDeb.Checked = True Then
            strAutoSusaDeb = 1
        ElseIf ChkBoxAutoSusaDeb.Checked = False Then
            strAutoSusaDeb = 0
        End If
        Dim strAutoSusaKred As String
        If ChkBoxAutoSusaKred.Checked = True Then
            strAutoSusaKred = 1
        ElseIf ChkBoxAutoSusaKred.Checked = False Then
            strAutoSusaKred = 0
        End If
        Dim strAutoOPListe As String
        If ChkBoxAutoOpListe.Checked = True Then
            strAutoOPListe = 1
        ElseIf ChkBoxAutoOpListe.Checked = False Then
            strAutoOPListe = 0
        End If
        Dim strAutoAuszifferteOP As String
        If ChkBoxAutoAusgezifferteOP.Checked = True Then
            strAutoAuszifferteOP = 1
        ElseIf ChkBoxAutoAusgezifferteOP.Checked = False Then
            strAutoAuszifferteOP = 0
        End If
        Dim strautoKost1 As String
        If ChkBoxAutoKost1.Checked = True Then
            strautoKost1 = 1
        ElseIf ChkBoxAutoKost1.Checked = False Then
            strautoKost1 = 0
        End If
        Dim strAutoKost2 As String
        If ChkBoxAutoKost2.Checked = True Then
            strAutoKost2 = 1
        ElseIf ChkBoxAutoKost2.Checked = False Then
            strAutoKost2 = 0
        End If
        Dim strAutoKost3 As String = 0
        Dim strAutoBKOST As String = 0
        Dim strAutoPersonal As String
        If ChkBoxAutoPersonal.Checked = True Then
            strAutoPersonal = 1
        ElseIf ChkBoxAutoPersonal.Checked = False Then
            strAutoPersonal = 0
        End If
        Dim strAutoAuftrag As String = 0

        Dim strAutoAnlWG As String
        If ChkBoxAutoAnlWG.Checked = True Then
            strAutoAnlWG = 1
        ElseIf ChkBoxAutoAnlWG.Checked = False Then
            strAutoAnlWG = 0
        End If
        Dim strAutoAnlSpiegel As String
        If ChkBoxAutoAnlSpiegel.Checked = True Then
            strAutoAnlSpiegel = 1
        ElseIf ChkBoxAutoAnlSpiegel.Checked = False Then
            strAutoAnlSpiegel = 0
        End If
        Dim strAutoMandanten As String
        If ChkBoxAutoMandant.Checked = True Then
            strAutoMandanten = 1
        ElseIf ChkBoxAutoMandant.Checked = False Then
            strAutoMandanten = 0
        End If
        Dim strAutoIndiv1 As String
        Dim strAutoIndiv2 As String
        Dim strAutoIndiv3 As String
        Dim strAutoIndiv4 As String
        Dim strAutoIndiv5 As String
        Dim strAutoIndiv6 As String
        Dim strAutoIndiv7 As String
        Dim strAutoIndiv8 As String
        Dim AutoIndivText1 As String
        Dim AutoIndivText2 As String
        Dim AutoIndivText3 As String
        Dim AutoIndivText4 As String
        Dim AutoIndivText5 As String
        Dim AutoIndivText6 As String
        Dim AutoIndivText7 As String
        Dim AutoIndivText8 As String
        If ChkBoxAutoIndiv1.Checked = True Then
            strAutoIndiv1 = 1
            AutoIndivText1 = TxtAutoIndiv1.Text
        ElseIf ChkBoxAutoIndiv1.Checked = False Then
            strAutoIndiv1 = 0
            AutoIndivText1 = TxtAutoIndiv1.Text
        End If
        If ChkBoxAutoIndiv2.Checked = True Then
            strAutoIndiv2 = 1
            AutoIndivText2 = TxtAutoIndiv2.Text
        ElseIf ChkBoxAutoIndiv2.Checked = False Then
            strAutoIndiv2 = 0
            AutoIndivText2 = TxtAutoIndiv2.Text
        End If
        If ChkBoxAutoIndiv3.Checked = True Then
            strAutoIndiv3 = 1
            AutoIndivText3 = TxtAutoIndiv3.Text
        ElseIf ChkBoxAutoIndiv3.Checked = False Then
            strAutoIndiv3 = 0
            AutoIndivText3 = TxtAutoIndiv3.Text
        End If
        If ChkBoxAutoIndiv4.Checked = True Then
            strAutoIndiv4 = 1
            AutoIndivText4 = TxtAutoIndiv4.Text
        ElseIf ChkBoxAutoIndiv4.Checked = False Then
            strAutoIndiv4 = 0
            AutoIndivText4 = TxtAutoIndiv4.Text
        End If
        If ChkBoxAutoIndiv5.Checked = True Then
            strAutoIndiv5 = 1
            AutoIndivText5 = TxtAutoIndiv5.Text
        ElseIf ChkBoxAutoIndiv5.Checked = False Then
            strAutoIndiv5 = 0
            AutoIndivText5 = TxtAutoIndiv5.Text
        End If
        If ChkBoxAutoIndiv6.Checked = True Then
            strAutoIndiv6 = 1
            AutoIndivText6 = TxtAutoIndiv6.Text
        ElseIf ChkBoxAutoIndiv6.Checked = False Then
            strAutoIndiv6 = 0
            AutoIndivText6 = TxtAutoIndiv6.Text
        End If
        If ChkBoxAutoIndiv7.Checked = True Then
            strAutoIndiv7 = 1
            AutoIndivText7 = TxtAutoIndiv7.Text
        ElseIf ChkBoxAutoIndiv7.Checked = False Then
            strAutoIndiv7 = 0
            AutoIndivText7 = TxtAutoIndiv7.Text
        End If
        If ChkBoxAutoIndiv8.Checked = True Then
            strAutoIndiv8 = 1
            AutoIndivText8 = TxtAutoIndiv8.Text
        ElseIf ChkBoxAutoIndiv8.Checked = False Then
            strAutoIndiv8 = 0
            AutoIndivText8 = TxtAutoIndiv8.Text
        End If
        Dim strAdminWjAktuell0 As String
        Dim strAdminWjAktuell1 As String
        Dim strAdminWjAktuell2 As String
        Dim strAdminWjAktuell3 As String
        Dim strAdminWjAktuell4 As String
        Dim strAdminWjAktuell5 As String
        Dim strAdminWjAktuell6 As String
        Dim strAdminWjAktuell7 As String
        Dim strAdminWjAktuell8 As String
        Dim strAdminWjAktuell9 As String

        ' Each of the ten options gets its own 0/1 line, not a single index. Any number of them
        ' that is checked is stored as it stands.
        If OptAdminWjAktuell0.Checked = True Then
            strAdminWjAktuell0 = 1
        ElseIf OptAdminWjAktuell0.Checked = False Then
            strAdminWjAktuell0 = 0
        End If
        If OptAdminWjAktuell1.Checked = True Then
            strAdminWjAktuell1 = 1
        ElseIf OptAdminWjAktuell1.Checked = False Then
            strAdminWjAktuell1 = 0
        End If
        If OptAdminWjAktuell2.Checked = True Then
            strAdminWjAktuell2 = 1
        ElseIf OptAdminWjAktuell2.Checked = False Then
            strAdminWjAktuell2 = 0
        End If
        If OptAdminWjAktuell3.Checked = True Then
            strAdminWjAktuell3 = 1
        ElseIf OptAdminWjAktuell3.Checked = False Then
            strAdminWjAktuell3 = 0
        End If
        If OptAdminWjAktuell4.Checked = True Then
            strAdminWjAktuell4 = 1
        ElseIf OptAdminWjAktuell4.Checked = False Then
            strAdminWjAktuell4 = 0
        End If
        If OptAdminWjAktuell5.Checked = True Then
            strAdminWjAktuell5 = 1
        ElseIf OptAdminWjAktuell5.Checked = False Then
            strAdminWjAktuell5 = 0
        End If
        If OptAdminWjAktuell6.Checked = True Then
            strAdminWjAktuell6 = 1
        ElseIf OptAdminWjAktuell6.Checked = False Then
            strAdminWjAktuell6 = 0
        End If
        If OptAdminWjAktuell7.Checked = True Then
            strAdminWjAktuell7 = 1
        ElseIf OptAdminWjAktuell7.Checked = False Then
            strAdminWjAktuell7 = 0
        End If
        If OptAdminWjAktuell8.Checked = True Then
            strAdminWjAktuell8 = 1
        ElseIf OptAdminWjAktuell8.Checked = False Then
            strAdminWjAktuell8 = 0
        End If
        If OptAdminWjAktuell9.Checked = True Then
            strAdminWjAktuell9 = 1
        ElseIf OptAdminWjAktuell9.Checked = False Then
            strAdminWjAktuell9 = 0
        End If
        ' All 48 values are encoded here, and each one is later written on its own line.
        strAutoSachkonten = ToBase64(strAutoSachkonten)
        strAutoUnterkonten = ToBase64(strAutoUnterkonten)
        strAutoDebitoren = ToBase64(strAutoDebitoren)
        strAutoKreditoren = ToBase64(strAutoKreditoren)
        strAutoKblattSACH = ToBase64(strAutoKblattSACH)
        strAutoKblattDEB = ToBase64(strAutoKblattDEB)
        strAutoKblattKRED = ToBase64(strAutoKblattKRED)
        strAutoBelege = ToBase64(strAutoBelege)
        strAutoSusaSach = ToBase64(strAutoSusaSach)
        strAutoSusaDeb = ToBase64(strAutoSusaDeb)
        strAutoSusaKred = ToBase64(strAutoSusaKred)
        strAutoOPListe = ToBase64(strAutoOPListe)
        strAutoAuszifferteOP = ToBase64(strAutoAuszifferteOP)
        strautoKost1 = ToBase64(strautoKost1)
        strAutoKost2 = ToBase64(strAutoKost2)
        strAutoKost3 = ToBase64(strAutoKost3)
        strAutoBKOST = ToBase64(strAutoBKOST)
        strAutoPersonal = ToBase64(strAutoPersonal)
        strAutoAuftrag = ToBase64(strAutoAuftrag)
        strAutoAnlWG = ToBase64(strAutoAnlWG)
        strAutoAnlSpiegel = ToBase64(strAutoAnlSpiegel)
        strAutoMandanten = ToBase64(strAutoMandanten)
        strAutoIndiv1 = ToBase64(strAutoIndiv1)
        strAutoIndiv2 = ToBase64(strAutoIndiv2)
        strAutoIndiv3 = ToBase64(strAutoIndiv3)
        strAutoIndiv4 = ToBase64(strAutoIndiv4)
        strAutoIndiv5 = ToBase64(strAutoIndiv5)
        strAutoIndiv6 = ToBase64(strAutoIndiv6)
        strAutoIndiv7 = ToBase64(strAutoIndiv7)
        strAutoIndiv8 = ToBase64(strAutoIndiv8)
        AutoIndivText1 = ToBase64(AutoIndivText1)
        AutoIndivText2 = ToBase64(AutoIndivText2)
        AutoIndivText3 = ToBase64(AutoIndivText3)
        AutoIndivText4 = ToBase64(AutoIndivText4)
        AutoIndivText5 = ToBase64(AutoIndivText5)
        AutoIndivText6 = ToBase64(AutoIndivText6)
        AutoIndivText7 = ToBase64(AutoIndivText7)
        AutoIndivText8 = ToBase64(AutoIndivText8)
        strAdminWjAktuell0 = ToBase64(strAdminWjAktuell0)
        strAdminWjAktuell1 = ToBase64(strAdminWjAktuell1)
        strAdminWjAktuell2 = ToBase64(strAdminWjAktuell2)
        strAdminWjAktuell3 = ToBase64(strAdminWjAktuell3)
        strAdminWjAktuell4 = ToBase64(strAdminWjAktuell4)
        strAdminWjAktuell5 = ToBase64(strAdminWjAktuell5)
        strAdminWjAktuell6 = ToBase64(strAdminWjAktuell6)
        strAdminWjAktuell7 = ToBase64(strAdminWjAktuell7)
        strAdminWjAktuell8 = ToBase64(strAdminWjAktuell8)
        strAdminWjAktuell9 = ToBase64(strAdminWjAktuell9)
        ' The folder is created before opening for the same reason as in ExportManuell, and also
        ' outside the Try.
        If Not System.IO.Directory.Exists(PathLizenz) Then
            My.Computer.FileSystem.CreateDirectory(PathLizenz)
        End If
        Try
            Using writer As System.IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, StrDatei), False, System.Text.Encoding.Default)

                writer.WriteLine(strAutoSachkonten)
                writer.WriteLine(strAutoUnterkonten)
                writer.WriteLine(strAutoDebitoren)
                writer.WriteLine(strAutoKreditoren)
                writer.WriteLine(strAutoKblattSACH)
                writer.WriteLine(strAutoKblattDEB)
                writer.WriteLine(strAutoKblattKRED)
                writer.WriteLine(strAutoBelege)
                writer.WriteLine(strAutoSusaSach)
                writer.WriteLine(strAutoSusaDeb)
                writer.WriteLine(strAutoSusaKred)
                writer.WriteLine(strAutoOPListe)
                writer.WriteLine(strautoKost1)
                writer.WriteLine(strAutoKost2)
                writer.WriteLine(strAutoKost3)       'noch nicht im Programm
                writer.WriteLine(strAutoBKOST)
                writer.WriteLine(strAutoPersonal)
                writer.WriteLine(strAutoAuftrag)    'noch nicht im Programm
                writer.WriteLine(strAutoAnlWG)
                writer.WriteLine(strAutoAnlSpiegel)
                writer.WriteLine(strAutoMandanten)
                writer.WriteLine(strAutoIndiv1)
                writer.WriteLine(strAutoIndiv2)
                writer.WriteLine(strAutoIndiv3)
                writer.WriteLine(strAutoIndiv4)
                writer.WriteLine(strAutoIndiv5)
                writer.WriteLine(strAutoIndiv6)
                writer.WriteLine(strAutoIndiv7)
                writer.WriteLine(strAutoIndiv8)
                writer.WriteLine(AutoIndivText1)
                writer.WriteLine(AutoIndivText2)
                writer.WriteLine(AutoIndivText3)
                writer.WriteLine(AutoIndivText4)
                writer.WriteLine(AutoIndivText5)
                writer.WriteLine(AutoIndivText6)
                writer.WriteLine(AutoIndivText7)
                writer.WriteLine(AutoIndivText8)
                writer.WriteLine(strAdminWjAktuell0)
                writer.WriteLine(strAdminWjAktuell1)
                writer.WriteLine(strAdminWjAktuell2)
                writer.WriteLine(strAdminWjAktuell3)
                writer.WriteLine(strAdminWjAktuell4)
                writer.WriteLine(strAdminWjAktuell5)
                writer.WriteLine(strAdminWjAktuell6)
                writer.WriteLine(strAdminWjAktuell7)
                writer.WriteLine(strAdminWjAktuell8)
                writer.WriteLine(strAdminWjAktuell9)
                writer.WriteLine(strAutoAuszifferteOP)

                writer.Close()
            End Using
        Catch ex As Exception
            ' As in ExportManuell, the file may already have been truncated when this message
            ' appears.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes Login.ini as two lines. The first holds the encoded user name, the encoded password
    ''' and a fixed third field, joined by ';'. The second is a fixed literal.
    ''' </summary>
    Private Sub ExportUser()

        Dim StrDatei As String = "Login.ini"
        Dim StrUser As String = TxtUser.Text
        Dim StrPassWort As String = TxtPasswort.Text
        ' User name and password are encoded separately, before joining. A ';' typed into either
        ' field is then inside the encoded text and cannot split the line, since Base64 text
        ' contains no ';'.
        Dim StrUserBase64 As String = ToBase64(StrUser)
        Dim StrPassWortBase64 As String = ToBase64(StrPassWort)
        ' The folder is created first, outside the Try, as in the other exports.
        If Not System.IO.Directory.Exists(PathLizenz) Then
            My.Computer.FileSystem.CreateDirectory(PathLizenz)
        End If
        Try
            Using writer As System.IO.StreamWriter = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileWriter(System.IO.Path.Combine(PathLizenz, StrDatei), False, System.Text.Encoding.Default)

                ' The separator stays outside the encoding here, unlike the client file, where a
                ' whole row is encoded. The third field is a fixed literal written unchanged.
                writer.WriteLine(StrUserBase64 & ";" & StrPassWortBase64 & ";" & "Kd765fd??-=")
                ' This second line is a constant. It is written the same way on every save,
                ' whatever the form contains.
                writer.WriteLine("129@dfgh-=;;AAAAdsdfAAAAAccAAAAAA")

                writer.Close()
            End Using
        Catch ex As Exception
            ' Write errors are shown by their message only, and the calling save continues with
            ' the next export.
            MessageBox.Show(ex.Message)
        End Try
    End Sub
#End Region

End Class
