' Turns each row of the depreciation export into one summary asset movement, then hands every list
' the class has collected to an exporter. AnlagenbuchhaltungBewegungSumme appends to the shared
' ListeInventarBewegung, so it must run before DateienErstellen, which reads that list together
' with the other class-level lists.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports TelroVo.Toolbox.Common.Ausgabe
Imports TelroVo.Toolbox.Common.Parameter

Partial Public Class NavisionImport

    Private Sub AnlagenbuchhaltungBewegungSumme(ListeOriginalAnlagenPosten As List(Of String), ListeOriginalAnlagenAfa As List(Of String), faktoren As Faktoren, krUmleitungImport As KrUmleitungImport, skipKontenImport As SkipKontenImport)
        Dim ci As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        ' The loop starts at 1, so the first row, the header, is skipped, and each remaining row
        ' yields exactly one movement.
        For i = 1 To ListeOriginalAnlagenAfa.Count - 1
            Dim line As String()
            Dim quellKonto As ULong = 0
            Dim Bewegung As New InventarBewegung
            Dim parser As FileIO.TextFieldParser
            ' Each row is first parsed with quoted fields enabled. If that throws, for example on
            ' a stray quote inside a field, the same row is parsed again with quotes treated as
            ' plain text.
            Try
                Dim sr = New StringReader(ListeOriginalAnlagenAfa(i))
                parser = New TextFieldParser(sr)
                parser.Delimiters = {";"}
                parser.TextFieldType = FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = True
                Using (parser)
                    line = parser.ReadFields
                End Using
                sr.Dispose()
                sr = Nothing
            Catch e As Exception
                Dim sr = New StringReader(ListeOriginalAnlagenAfa(i))
                parser = New TextFieldParser(sr)
                parser.Delimiters = {";"}
                parser.TextFieldType = FieldType.Delimited
                parser.HasFieldsEnclosedInQuotes = False
                Using (parser)
                    line = parser.ReadFields
                End Using
                sr.Dispose()
                sr = Nothing
            End Try

            Try
                Bewegung.Buchungskreis = 0
                Bewegung.WgId = line(0).Replace(Chr(34), "")  'wg-id
                Bewegung.BewegKey = "1"                    '일련번호 001부터 시작
                Bewegung.BewegDatum = faktoren.Wj_Beginn    '결산기간시작일
                Bewegung.BewegArtNr = "8000"  'Grundwert 취득가액
                Bewegung.BewegArtText = Chr(34) & "Summe" & Chr(34)
                Bewegung.IntNrBeweg = "1"
                Bewegung.KzIntExt = "i"  '내부전표
                ' Amounts are read with en-US culture, so "1234.56" gives 1234.56 on any machine
                ' locale; leftover quote characters are stripped first.
                Bewegung.StWert = Convert.ToDouble(line(5).Replace(Chr(34), ""), ci)         'Bruttowert 장부가액 增加
                Bewegung.AhkBetrag = Convert.ToDouble(line(6).Replace(Chr(34), ""), ci)       'AHK 취득가액
                Bewegung.NAfa = Convert.ToDouble(line(12).Replace(Chr(34), ""), ci)    '상각최종금액
                ' Column 2 must hold only digits, otherwise Convert.ToUInt64 throws and the row
                ' goes to the handler below.
                quellKonto = Convert.ToUInt64(line(2).Replace(Chr(34), ""))    'alt konto
                ' The old account is mapped through the chart-of-accounts redirection and only the
                ' part before the first dot is kept, so "4830.1" becomes 4830.
                Bewegung.KontoNrNeu = Convert.ToUInt64(krUmleitungImport.KonverterKonto(Convert.ToString(quellKonto), faktoren.KrWechselAktiv).Split("."c)(0)) 'KR korrigieren
                Dim einzelkonten As String() = Bewegung.KontoNrNeu.ToString.Split(".")
                If einzelkonten.Length > 1 Then Bewegung.KontoNrNeu = Convert.ToUInt64(einzelkonten(0))
                Bewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToUInt64(Bewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten)
                ListeInventarBewegung.Add(Bewegung)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Throw
            End Try
        Next i

    End Sub
    Public Sub DateienErstellen()
        ' The factory picks the exporter from faktoren.ZalvoVo.
        Dim ausgabe As TelroVo.Toolbox.Common.Ausgabe.IAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo)
        ' A new Kontenrahmen and empty lists are passed for the investment deduction data, so this
        ' import exports none of it.
        ausgabe.DoExport(faktoren, New TelroVo.Toolbox.Common.Parameter.Kontenrahmen, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren, ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, ListeOffenePosten, ListeInventarStamm, ListeInventarentwicklung, ListeInventarBewegung, New List(Of TelroVo.Toolbox.Common.Parameter.Investitionsabzugsbetrag), New List(Of TelroVo.Toolbox.Common.Parameter.InvestitionsabzugsbetragInvZuordnung), New List(Of TelroVo.Toolbox.Common.Parameter.InvAhkAbzInv), ListeStammMandanten)
    End Sub

End Class
