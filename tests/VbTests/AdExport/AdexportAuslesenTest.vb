' Checks the AdexportAuslesen readers against host data read from a JSON file under TestData. Each
' test builds a fresh reader through Auslesen, which points the ADDISON_DATEN variable at that
' file and connects first. It then calls one or more reader methods with throwaway status labels
' from Status and splits the semicolon-separated rows those methods leave in the Liste*
' collections. In the string lists the tests treat index 0 as the header and read data from index
' 1 on.
Imports System.Windows.Forms
Imports TelroVo.Toolbox.DesktopTools.AdExport
Imports TelroVo.Toolbox.DesktopTools.Parameter

Namespace AdExport

    ''' <summary>DesktopTools.AdExport's readers on host data given to the ADDISON stand-in (TestData/AdExport/AddisonDaten.json).</summary>
    Public Class AdexportAuslesenTest

        ''' <summary>
        ''' The variable is set before the connect call, so every test reads the same JSON file. Dlm
        ''' is ';', which is why each row is split on ';' and why data rows begin with the client
        ''' number 1000.
        ''' </summary>
        Private Shared Function Auslesen() As AdexportAuslesen
            Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "AdExport", "AddisonDaten.json"))
            Call New addisonbasics.AddBOManager().ConnectEx("ADMIN", "geheim")
            Return New AdexportAuslesen With {.Dlm = ";", .MandantenNummer = 1000, .WirtschaftsJahr = "01.01.2024 - 31.12.2024",
                                              .Periode = "14", .PeriodeWJ = "12"}
        End Function

        Private Shared Function Status() As StatusBarValues
            Return New StatusBarValues(New ToolStripLabel(), New ToolStripLabel(), New ToolStripLabel())
        End Function

        <Fact>
        Public Sub Mandant_und_Saldenliste_kommen_aus_den_Hostdaten()
            Dim a = Auslesen()
            a.StammdatenMandant(Status())
            a.SaldenlistenKreditoren(Status())

            ' Text fields keep their surrounding double quotes, as the CSV rows do.
            Assert.Equal("""Muster GmbH""", a.ListeMandantenstamm(0).Name1)
            Assert.Equal("""FA Mitte""", a.ListeMandantenstamm(0).FinanzamtName)
            Assert.Equal(2, a.ListeSaldenKreditoren.Count)
            ' AB over both booking circles, debit, credit, balance, then debit/credit of periods 1, 2, 3.
            Assert.Equal("1000;70000;""Lieferant A"";-200;150;325;-375;0;300;150;0;0;25",
                         String.Join(";", a.ListeSaldenKreditoren(1).Split(";"c).Take(13)))
        End Sub

        <Fact>
        Public Sub Kontenblaetter_teilen_nach_Kost1_und_lesen_Kreditoren()
            Dim a = Auslesen()
            a.KontenblaetterSachkonten(Status())
            a.KontenblaetterKreditoren(Status())

            Dim zeilen = a.ListeKontenblattSachkonten.Skip(1).Select(Function(z) z.Split(";"c)).ToList()
            ' 1200: booking 11 split over Kost1 100/200, booking 12 with its own Kost1; 8400: the same mirrored.
            Assert.Equal({"1200|8400|70|100|11", "1200|8400|49|200|11", "1200|8400|50|300|12",
                          "8400|1200|-70|100|11", "8400|1200|-49|200|11", "8400|1200|-50|300|12"},
                         zeilen.Select(Function(f) String.Join("|", f(1), f(7), f(8), f(10), f(36))).ToArray())
            ' Column 31 is quoted text and column 4 a date written as day.month.year.
            Assert.Equal("""FF-a""", zeilen(0)(31))
            Assert.Equal("15.01.2024", zeilen(0)(4))

            Assert.Equal(2, a.ListeKontenblattKreditoren.Count)
            ' The index overload of Where keeps columns 0, 1, 7, 8, 9, 27 and 36; amounts use a
            ' decimal comma, as in -119,50.
            Assert.Equal({"1000", "70000", "3400", "-300", """Wareneinkauf""", "-119,50", "13"},
                         a.ListeKontenblattKreditoren(1).Split(";"c).Where(Function(f, i) {0, 1, 7, 8, 9, 27, 36}.Contains(i)).ToArray())
        End Sub

        <Fact>
        Public Sub Kreditorenstamm_Kopf_und_Zeile_haben_gleich_viele_Spalten()
            Dim a = Auslesen()
            a.StammdatenKreditoren(Status())

            Assert.Equal(2, a.ListeKreditoren.Count)
            ' Index 0 is the header and index 1 the one creditor, so equal split lengths mean the
            ' row has no missing or extra column.
            Assert.Equal(a.ListeKreditoren(0).Split(";"c).Length, a.ListeKreditoren(1).Split(";"c).Length)
        End Sub

        <Fact>
        Public Sub Personal_ohne_Komma_im_Namen_haelt_die_Liste_nicht_an()
            Dim a = Auslesen()
            ' Employee 1 has no comma in its name and comes out with an empty first name. Employee
            ' 2 still follows, so such a name must not end the list.
            a.StammdatenPersonal(Status())

            ' Per.-Nr., Name, Vorname of each employee.
            Assert.Equal({"1;Meier;", "2;Schulz;Max"},
                         a.ListePersonalstamm.Skip(1).Select(Function(z) String.Join(";", z.Split(";"c).Skip(1).Take(3))).ToArray())
        End Sub

    End Class

End Namespace
