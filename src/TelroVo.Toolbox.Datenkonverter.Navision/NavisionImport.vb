' Holds the state of a Navision data import: public lists gather debtor, creditor, ledger and
' sub-account master data, bookings and balances for callers, while open items, inventory and
' client data stay in private lists. Factors start as a default instance until FaktorenImportieren
' replaces them.
Option Explicit On
Option Strict On

Imports System.IO
Imports TelroVo.Toolbox.Common.Parameter
Imports Microsoft.VisualBasic.FileIO
Imports TelroVo.Toolbox.Common.Ausgabe

Partial Public Class NavisionImport

    Public krUmleitungImport As New KrUmleitungImport ' Umleitung Kreditoren Sachkonten Import
    Public skipKontenImport As New SkipKontenImport ' Buchungen mit diesen Konten werden ignoriert
    Private faktoren As New Faktoren
    Private CultureUS As System.Globalization.CultureInfo
    Private Stringreader As StringReader
    Private fieldParser As TextFieldParser

    ' öffentliche Listen
    Public ListeStammDebitoren As New List(Of Personenkonto)
    Public ListeStammKreditoren As New List(Of Personenkonto)
    Public ListeStammSachkonten As New List(Of Sachkonto)
    Public ListeStammUnterkonten As New List(Of Unterkonto)
    Public ListeBuchung As New List(Of Buchung)
    Public ListeSaldenDebitoren As New List(Of Saldo)
    Public ListeSaldenKreditoren As New List(Of Saldo)
    Public ListeSaldenSachkonten As New List(Of Saldo)

    ' private Listen
    Private ListeOffenePosten As New List(Of OffenerPosten)

    ' Inventar
    Private ListeInventarStamm As New List(Of Wirtschaftsgut)
    Private ListeInventarentwicklung As New List(Of Inventarentwicklung)
    Private ListeInventarBewegung As New List(Of InventarBewegung)

    ' Mandanten Daten
    Private ListeStammMandanten As New List(Of Mandantenstamm)


    ''' <summary>
    ''' Only the first list entry is kept and later entries are ignored; an empty list makes Item(0)
    ''' throw ArgumentOutOfRangeException, leaving the earlier factors in place.
    ''' </summary>
    Public Sub FaktorenImportieren(ByVal ListeFaktoren As List(Of Faktoren))
        Me.faktoren = ListeFaktoren.Item(0)
    End Sub
End Class
