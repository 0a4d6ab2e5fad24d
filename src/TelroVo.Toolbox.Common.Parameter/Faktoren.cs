/*
 * Holds the settings and running counts for one transfer of a client's accounting data between old
 * (Alt) and new (Neu) account settings, together with helpers that work on them. Callers fill the
 * properties and can clone them with the copy constructor. MonateZaehlen derives Anzahl_Monate
 * from Wj_Beginn and Wj_Ende. BuchungsMonat maps a fiscal month number to a date inside that year,
 * and ErmittelnWirtschaftJahresMonat goes the other way for a start date and a date passed in.
 * FreieFelderWerte sets the five free-field labels Ff1 to Ff5 from a provider key, and
 * FaktorenToList renders part of the state as key;value lines under bracketed headings. The two
 * static PrepareData methods use no instance state: they write a cleaned copy of a delimited text
 * file and parse it line by line into string arrays.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;

namespace TelroVo.Toolbox.Common.Parameter;

/// <summary>
/// Mutable parameter set; no setter validates its input, so the date helpers below throw
/// FormatException when Wj_Beginn or Wj_Ende hold text Convert.ToDateTime cannot parse.
/// </summary>
public class Faktoren
{
    public bool Abbruch { get; set; }
    /// <summary>
    /// Kept as text, unlike the long lengths below; FaktorenToList writes it unchanged as
    /// AltLaengeDebitoren, and a null prints as nothing after the separator.
    /// </summary>
    public string Alt_Skr_Laenge_Debitoren { get; set; }
    public string Alt_Skr_Laenge_Kreditoren { get; set; }
    public long Alt_Skr_Laenge_Sachkonten { get; set; }
    public long Alt_Skr_Laenge_Personenkonten { get; set; }
    public long Alt_Skr_Sv_Sach { get; set; }
    public long Alt_Skr_Sv_Sach2 { get; set; }
    public long Alt_Skr_Sv_Deb { get; set; }
    public long Alt_Skr_Sv_Deb2 { get; set; }
    public long Alt_Skr_Sv_Kred { get; set; }
    public long Alt_Skr_Sv_Kred2 { get; set; }
    /// <summary>
    /// The Anzahl_ counters are plain settable values; nothing in this class increments or resets
    /// them.
    /// </summary>
    public long Anzahl_Buchungen { get; set; }
    public long Anzahl_Buchungen_Beleglinks { get; set; }
    public long Anzahl_Buchungen_PeriodeFehler { get; set; }
    public long Anzahl_Buchungen_Ukto { get; set; }
    public long Anzahl_Buchungen_Ukto_Konto { get; set; }
    public long Anzahl_Buchungen_Ukto_GgKonto { get; set; }
    /// <summary>
    /// Starts at 1 rather than 0, so an instance that never sets the Buchungskreis counts still
    /// reports one old and one new.
    /// </summary>
    public long Anzahl_Buchungskreise_Alt { get; set; } = 1;

    public long Anzahl_Buchungskreise_Neu { get; set; } = 1;
    public long Anzahl_Belegkinks { get; set; }
    public long Anzahl_Belege_Alle { get; set; }
    public long Anzahl_Belege_Format_ArchivDvd { get; set; }
    public long Anzahl_Belege_Format_Andere { get; set; }
    public long Anzahl_Belege_Tif { get; set; }
    public long Anzahl_Belege_Pdf { get; set; }
    public long Anzahl_Belege_Jpg { get; set; }
    public long Anzahl_Belege_Andere { get; set; }
    public long Anzahl_Belege_Aufbereitet_Mehrseitig { get; set; }
    public long Anzahl_Debitoren { get; set; }
    public long Anzahl_Kreditoren { get; set; }
    public long Anzahl_Sachkonten { get; set; }
    public long Anzahl_Unterkonten { get; set; }
    public long Anzahl_SaldenDebitoren { get; set; }
    public long Anzahl_SaldenKreditoren { get; set; }
    public long Anzahl_SaldenSachkonten { get; set; }
    public long Anzahl_Kost1 { get; set; }
    public long Anzahl_Kost2 { get; set; }
    public long Anzahl_Saldovortraege { get; set; }
    public long Anzahl_Inventar_Stamm { get; set; }
    public long Anzahl_Inventar_Zugang { get; set; }
    public long Anzahl_Inventar_Abgang { get; set; }
    public int Aufbereitung_Buchungssatz { get; set; }
    public string Aufbereitung_Art { get; set; }
    public bool Automatik { get; set; }

    public long Beraternummer { get; set; }

    public bool Buchungskreis_Verwaltung { get; set; }
    public string Buchungskreise_Aufbereitung_Art { get; set; }
    public bool Buchung_Dateien_Monatlich { get; set; }
    public bool Chk_Anlagenbuchhaltung { get; set; }
    public bool Chk_Buchungen { get; set; }
    public bool Chk_Finanzbuchhaltung { get; set; }
    public bool Chk_Debitoren { get; set; }
    public bool Chk_Kreditoren { get; set; }
    public bool Chk_Lohnbuchhaltung { get; set; }
    public bool Chk_Mandant { get; set; }
    public bool Chk_OpListen { get; set; }
    public bool Chk_PraefixPerskto { get; set; }
    public bool Chk_Sachkonten { get; set; }
    public bool Chk_Saldenlisten { get; set; }
    /// <summary>
    /// Defaults to true, while every other Chk_ flag starts false.
    /// </summary>
    public bool Chk_Konvertieren { get; set; } = true;
    public bool chk_Akte_IndividuellerAusgabepfad { get; set; }
    public int Dokumente_Docuware { get; set; }
    public int Dokumente_Filesystem { get; set; }
    public int Dokumente_SBA { get; set; }
    public bool Dokumente_Aufbereiten { get; set; }
    /// <summary>
    /// 0 copies the original receipts into the export, 1 moves them.
    /// </summary>
    public int DokumenteBewegen { get; set; }
    public bool Fixierung { get; set; }
    public bool FreieFelderUebernehmen { get; set; }
    /// <summary>
    /// Ff1 to Ff5 hold labels, not field values; they start empty so an unconfigured instance names
    /// no free field, and each FreieFelderWerte call overwrites all five.
    /// </summary>
    public string Ff1 { get; set; } = String.Empty;
    public string Ff2 { get; set; } = String.Empty;
    public string Ff3 { get; set; } = String.Empty;
    public string Ff4 { get; set; } = String.Empty;
    public string Ff5 { get; set; } = String.Empty;
    public string GdpduVersion { get; set; } = String.Empty;
    public bool KrWechselAktiv { get; set; }
    public bool KrWechselStandard { get; set; }
    public string Mandant_Name { get; set; }
    /// <summary>
    /// The old client number is text while Mandant_Nummer_Neu is a long; FaktorenToList prints them
    /// as MdtNummerAlt and MdtNummerNeu.
    /// </summary>
    public string Mandant_Nummer_Alt { get; set; }
    public long Mandant_Nummer_Neu { get; set; }
    public int MehrJahresUebernahme { get; set; }
    public long Multiplikator_Sachkonten { get; set; }
    public long Multiplikator_Personenkonten { get; set; }
    public long Multiplikator_Personenkonten_VorPraefix { get; set; }
    public long Neu_Skr_Laenge_Sachkonten { get; set; }
    public long Neu_Skr_Laenge_Personenkonten { get; set; }
    public long Neu_Skr_Sv_Sach { get; set; }
    public long Neu_Skr_Sv_Deb { get; set; }
    public long Neu_Skr_Sv_Kred { get; set; }
    public long Neu_Skr_VerrechnungsKonto { get; set; }
    public long Neu_Skr_Von_Sachkonten { get; set; }
    public long Neu_Skr_Bis_Sachkonten { get; set; }
    public long Neu_Skr_Von_Debitoren { get; set; }
    public long Neu_Skr_Bis_Debitoren { get; set; }
    public long Neu_Skr_Von_Kreditoren { get; set; }
    public long Neu_Skr_Bis_Kreditoren { get; set; }
    public long Neu_Skr_Verrechnung_Op_Debitoren { get; set; }
    public long Neu_Skr_Verrechnung_Op_Kreditoren { get; set; }
    public long Neu_Skr_Verrechnung_Op_Sachkonten { get; set; }
    public long Neu_Skr_Differenz_Sachkonten { get; set; }
    public long Neu_Skr_Differenz_Debitoren { get; set; }
    public long Neu_Skr_Differenz_Kreditoren { get; set; }
    /// <summary>
    /// A string whose default is the text "0", not null or empty.
    /// </summary>
    public string OpVerwaltung { get; set; } = "0";
    public string Path_Import { get; set; }
    public string Path_Export_Konvertierung { get; set; }
    /// <summary>
    /// Folder the receipts were copied into (set by Buchung.BelegeKopieren).
    /// </summary>
    public string PathExportBelege { get; set; }
    /// <summary>
    /// ADDISON data folder that document links point into ("file://" + it + client + "\Belege\").
    /// </summary>
    public string PathAddisonDaten { get; set; }
    /// <summary>
    /// First and last fiscal month (WjMonat) whose postings are taken over; by default every
    /// period of the period list (1 to 16).
    /// </summary>
    public int PeriodeVon { get; set; } = 1;
    public int PeriodeBis { get; set; } = 16;
    /// <summary>
    /// Field separator of the CSV files an importer writes itself.
    /// </summary>
    public string Dlm { get; set; } = ";";
    /// <summary>
    /// Printed by FaktorenToList; FreieFelderWerte takes its provider key as an argument and does
    /// not read this property.
    /// </summary>
    public string ProviderName { get; set; }
    public string Praefix_Debitor { get; set; }
    public string Praefix_Kreditor { get; set; }
    public bool Praefix_Personen_Ersetzen { get; set; }
    public bool Praefix_Personen_Voranstellen { get; set; }
    public string Skr_Alt { get; set; }
    public string Skr_Neu { get; set; }
    public int Skr_TdConv { get; set; }
    public bool SkipKonten_Standard { get; set; }
    public bool SkipKonten_Buchungen { get; set; } = true;
    public bool SkipKonten_SusaSachkonten { get; set; }
    public string Versteuerung_Art { get; set; }
    public string Versteuerung_Zeitraum { get; set; }
    /// <summary>
    /// Defaults to a 12-month year; MonateZaehlen replaces it with the count derived from Wj_Beginn
    /// and Wj_Ende.
    /// </summary>
    public int Anzahl_Monate { get; set; } = 12;
    public bool Vorab_Pruefung_Erledigt { get; set; }
    /// <summary>
    /// Wj_Beginn and Wj_Ende are date texts that BuchungsMonat and MonateZaehlen parse with
    /// Convert.ToDateTime in the current culture, so they must be written in a format that culture
    /// accepts; FaktorenToList prints them as stored.
    /// </summary>
    public string Wj_Beginn { get; set; }
    public string Wj_Ende { get; set; }
    public string Wj_Id { get; set; } = string.Empty;
    public string ZalvoVo { get; set; }

    /// <summary>
    /// Leaves every property at its initializer: counters at 0, both Buchungskreis counts at 1,
    /// Anzahl_Monate 12, PeriodeVon 1 and PeriodeBis 16, Dlm ";" and the free-field labels empty.
    /// </summary>
    public Faktoren() { }

    /// <summary>
    /// Copies the source property by property. Every property is a value type or a string, so the
    /// new object shares no mutable state with the source. A null argument throws
    /// NullReferenceException at the first read. Properties not assigned below keep their
    /// initializers in the new instance, not the source's values.
    /// </summary>
    public Faktoren(Faktoren existingfaktoren)
    {
        Abbruch = existingfaktoren.Abbruch;
        Alt_Skr_Laenge_Sachkonten = existingfaktoren.Alt_Skr_Laenge_Sachkonten;
        Alt_Skr_Laenge_Personenkonten = existingfaktoren.Alt_Skr_Laenge_Personenkonten;
        Alt_Skr_Sv_Sach = existingfaktoren.Alt_Skr_Sv_Sach;
        Alt_Skr_Sv_Sach2 = existingfaktoren.Alt_Skr_Sv_Sach2;
        Alt_Skr_Sv_Deb = existingfaktoren.Alt_Skr_Sv_Deb;
        Alt_Skr_Sv_Deb2 = existingfaktoren.Alt_Skr_Sv_Deb2;
        Alt_Skr_Sv_Kred = existingfaktoren.Alt_Skr_Sv_Kred;
        Alt_Skr_Sv_Kred2 = existingfaktoren.Alt_Skr_Sv_Kred2;
        Anzahl_Buchungskreise_Alt = existingfaktoren.Anzahl_Buchungskreise_Alt;
        Anzahl_Buchungskreise_Neu = existingfaktoren.Anzahl_Buchungskreise_Neu;
        Anzahl_Monate = existingfaktoren.Anzahl_Monate;
        Anzahl_Buchungen = existingfaktoren.Anzahl_Buchungen;
        Anzahl_Buchungen_PeriodeFehler = existingfaktoren.Anzahl_Buchungen_PeriodeFehler;
        Anzahl_Belegkinks = existingfaktoren.Anzahl_Belegkinks;
        Anzahl_Belege_Alle = existingfaktoren.Anzahl_Belege_Alle;
        Anzahl_Belege_Format_ArchivDvd = existingfaktoren.Anzahl_Belege_Format_ArchivDvd;
        Anzahl_Belege_Format_Andere = existingfaktoren.Anzahl_Belege_Format_Andere;
        Anzahl_Belege_Tif = existingfaktoren.Anzahl_Belege_Tif;
        Anzahl_Belege_Pdf = existingfaktoren.Anzahl_Belege_Pdf;
        Anzahl_Belege_Jpg = existingfaktoren.Anzahl_Belege_Jpg;
        Anzahl_Belege_Andere = existingfaktoren.Anzahl_Belege_Andere;
        Anzahl_Belege_Aufbereitet_Mehrseitig = existingfaktoren.Anzahl_Belege_Aufbereitet_Mehrseitig;
        Anzahl_Debitoren = existingfaktoren.Anzahl_Debitoren;
        Anzahl_Kreditoren = existingfaktoren.Anzahl_Kreditoren;
        Anzahl_Sachkonten = existingfaktoren.Anzahl_Sachkonten;
        Anzahl_Unterkonten = existingfaktoren.Anzahl_Unterkonten;
        Anzahl_SaldenDebitoren = existingfaktoren.Anzahl_SaldenDebitoren;
        Anzahl_SaldenKreditoren = existingfaktoren.Anzahl_SaldenKreditoren;
        Anzahl_SaldenSachkonten = existingfaktoren.Anzahl_SaldenSachkonten;
        Anzahl_Kost1 = existingfaktoren.Anzahl_Kost1;
        Anzahl_Kost2 = existingfaktoren.Anzahl_Kost2;
        Anzahl_Saldovortraege = existingfaktoren.Anzahl_Saldovortraege;
        Aufbereitung_Buchungssatz = existingfaktoren.Aufbereitung_Buchungssatz;
        Aufbereitung_Art = existingfaktoren.Aufbereitung_Art;
        Automatik = existingfaktoren.Automatik;
        Beraternummer = existingfaktoren.Beraternummer;
        Buchungskreis_Verwaltung = existingfaktoren.Buchungskreis_Verwaltung;
        Buchungskreise_Aufbereitung_Art = existingfaktoren.Buchungskreise_Aufbereitung_Art;
        Chk_Anlagenbuchhaltung = existingfaktoren.Chk_Anlagenbuchhaltung;
        Chk_Buchungen = existingfaktoren.Chk_Buchungen;
        Chk_Debitoren = existingfaktoren.Chk_Debitoren;
        Chk_Kreditoren = existingfaktoren.Chk_Kreditoren;
        Chk_Mandant = existingfaktoren.Chk_Mandant;
        Chk_OpListen = existingfaktoren.Chk_OpListen;
        Chk_Sachkonten = existingfaktoren.Chk_Sachkonten;
        Chk_Saldenlisten = existingfaktoren.Chk_Saldenlisten;
        Chk_PraefixPerskto = existingfaktoren.Chk_PraefixPerskto;
        chk_Akte_IndividuellerAusgabepfad = existingfaktoren.chk_Akte_IndividuellerAusgabepfad;
        Dokumente_Docuware = existingfaktoren.Dokumente_Docuware;
        Dokumente_Filesystem = existingfaktoren.Dokumente_Filesystem;
        Dokumente_SBA = existingfaktoren.Dokumente_SBA;
        Dokumente_Aufbereiten = existingfaktoren.Dokumente_Aufbereiten;
        FreieFelderUebernehmen = existingfaktoren.FreieFelderUebernehmen;
        Ff1 = existingfaktoren.Ff1;
        Ff2 = existingfaktoren.Ff2;
        Ff3 = existingfaktoren.Ff3;
        Ff4 = existingfaktoren.Ff4;
        Ff5 = existingfaktoren.Ff5;
        GdpduVersion = existingfaktoren.GdpduVersion;
        KrWechselAktiv = existingfaktoren.KrWechselAktiv;
        KrWechselStandard = existingfaktoren.KrWechselStandard;
        Mandant_Nummer_Alt = existingfaktoren.Mandant_Nummer_Alt;
        Mandant_Nummer_Neu = existingfaktoren.Mandant_Nummer_Neu;
        MehrJahresUebernahme = existingfaktoren.MehrJahresUebernahme;
        Multiplikator_Sachkonten = existingfaktoren.Multiplikator_Sachkonten;
        Multiplikator_Personenkonten = existingfaktoren.Multiplikator_Personenkonten;
        Mandant_Name = existingfaktoren.Mandant_Name;
        Neu_Skr_Laenge_Sachkonten = existingfaktoren.Neu_Skr_Laenge_Sachkonten;
        Neu_Skr_Laenge_Personenkonten = existingfaktoren.Neu_Skr_Laenge_Personenkonten;
        Neu_Skr_Sv_Sach = existingfaktoren.Neu_Skr_Sv_Sach;
        Neu_Skr_Sv_Deb = existingfaktoren.Neu_Skr_Sv_Deb;
        Neu_Skr_Sv_Kred = existingfaktoren.Neu_Skr_Sv_Kred;
        Neu_Skr_VerrechnungsKonto = existingfaktoren.Neu_Skr_VerrechnungsKonto;
        Neu_Skr_Von_Sachkonten = existingfaktoren.Neu_Skr_Von_Sachkonten;
        Neu_Skr_Bis_Sachkonten = existingfaktoren.Neu_Skr_Bis_Sachkonten;
        Neu_Skr_Von_Debitoren = existingfaktoren.Neu_Skr_Von_Debitoren;
        Neu_Skr_Bis_Debitoren = existingfaktoren.Neu_Skr_Bis_Debitoren;
        Neu_Skr_Von_Kreditoren = existingfaktoren.Neu_Skr_Von_Kreditoren;
        Neu_Skr_Bis_Kreditoren = existingfaktoren.Neu_Skr_Bis_Kreditoren;
        Neu_Skr_Verrechnung_Op_Debitoren = existingfaktoren.Neu_Skr_Verrechnung_Op_Debitoren;
        Neu_Skr_Verrechnung_Op_Kreditoren = existingfaktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
        Neu_Skr_Verrechnung_Op_Sachkonten = existingfaktoren.Neu_Skr_Verrechnung_Op_Sachkonten;
        Neu_Skr_Differenz_Sachkonten = existingfaktoren.Neu_Skr_Differenz_Sachkonten;
        Neu_Skr_Differenz_Debitoren = existingfaktoren.Neu_Skr_Differenz_Debitoren;
        Neu_Skr_Differenz_Kreditoren = existingfaktoren.Neu_Skr_Differenz_Kreditoren;
        OpVerwaltung = existingfaktoren.OpVerwaltung;
        Path_Import = existingfaktoren.Path_Import;
        Path_Export_Konvertierung = existingfaktoren.Path_Export_Konvertierung;
        ProviderName = existingfaktoren.ProviderName;
        Praefix_Debitor = existingfaktoren.Praefix_Debitor;
        Praefix_Kreditor = existingfaktoren.Praefix_Kreditor;
        Praefix_Personen_Ersetzen = existingfaktoren.Praefix_Personen_Ersetzen;
        Praefix_Personen_Voranstellen = existingfaktoren.Praefix_Personen_Voranstellen;
        Skr_Alt = existingfaktoren.Skr_Alt;
        Skr_Neu = existingfaktoren.Skr_Neu;
        SkipKonten_Standard = existingfaktoren.SkipKonten_Standard;
        SkipKonten_Buchungen = existingfaktoren.SkipKonten_Buchungen;
        SkipKonten_SusaSachkonten = existingfaktoren.SkipKonten_SusaSachkonten;
        Versteuerung_Art = existingfaktoren.Versteuerung_Art;
        Versteuerung_Zeitraum = existingfaktoren.Versteuerung_Zeitraum;
        Wj_Beginn = existingfaktoren.Wj_Beginn;
        Wj_Ende = existingfaktoren.Wj_Ende;
        Wj_Id = existingfaktoren.Wj_Id;
        ZalvoVo = existingfaktoren.ZalvoVo;
    }

    /// <summary>
    /// Builds a text report as key;value lines under the headings [Allgemein], [Kontenrahmen Alt]
    /// and [Kontenrahmen Neu], and returns the builder for the caller to write or extend. Values
    /// are appended as they are, with no quoting.
    /// </summary>
    public System.Text.StringBuilder FaktorenToList()
    {
        // Fixed separator for the report; it does not follow the Dlm property.
        char trennzeichen = ';';

        System.Text.StringBuilder tempurl = new System.Text.StringBuilder();
        // The lower-cased friendly name of the running program is used as a file path, so a bare
        // name is resolved against the current working directory. Only its LastWriteTime is read,
        // and it is shown after the version.
        System.IO.FileInfo fi =
            Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(System.AppDomain.CurrentDomain.FriendlyName
                .ToLower());
        tempurl.AppendLine("[Allgemein]");
        // Local time formatted in the current culture, so the text of this line differs between
        // machines.
        tempurl.AppendLine("DateTime" + trennzeichen.ToString() + System.DateTime.Now.ToString());
        // The version comes from the assembly that contains this class, not from the program named
        // on the next line.
        tempurl.AppendLine("Version" + trennzeichen.ToString() + typeof(Faktoren).Assembly.GetName().Version.ToString() +
                           " vom " + fi.LastWriteTime.ToShortDateString());
        tempurl.AppendLine("Programm" + trennzeichen.ToString() +
                           System.AppDomain.CurrentDomain.FriendlyName.ToLower());
        tempurl.AppendLine("ProviderName" + trennzeichen.ToString() + ProviderName);
        tempurl.AppendLine("Name" + trennzeichen.ToString() + Mandant_Name);
        tempurl.AppendLine("MdtNummerAlt" + trennzeichen.ToString() + Mandant_Nummer_Alt);
        // Long values print as plain digits with no padding.
        tempurl.AppendLine("MdtNummerNeu" + trennzeichen.ToString() + Mandant_Nummer_Neu.ToString());
        tempurl.AppendLine("Beraternummer" + trennzeichen.ToString() + Beraternummer.ToString());
        tempurl.AppendLine("JahrBeginn" + trennzeichen.ToString() + Wj_Beginn);
        tempurl.AppendLine("JahrEnde" + trennzeichen.ToString() + Wj_Ende);
        tempurl.AppendLine("AnzahlMonate" + trennzeichen.ToString() + Anzahl_Monate.ToString());
        tempurl.AppendLine("AnzahlBuKrAlt" + trennzeichen.ToString() + Anzahl_Buchungskreise_Alt.ToString());
        tempurl.AppendLine("AnzahlBuKrNeu" + trennzeichen.ToString() + Anzahl_Buchungskreise_Neu.ToString());
        tempurl.AppendLine("Versteuerungsart" + trennzeichen.ToString() + Versteuerung_Art);
        // The "\r\n" inside the value plus AppendLine's own line end leave one blank line before
        // the next heading. The last section gets no such trailing blank line.
        tempurl.AppendLine("VerstZeitraum" + trennzeichen.ToString() + Versteuerung_Zeitraum + "\r\n");

        tempurl.AppendLine("[Kontenrahmen Alt]");
        tempurl.AppendLine("AltSKR" + trennzeichen.ToString() + Skr_Alt);
        tempurl.AppendLine("AltLaengeSachkonten" + trennzeichen.ToString() + Alt_Skr_Laenge_Sachkonten.ToString());
        tempurl.AppendLine("AltLaengePersonen" + trennzeichen.ToString() + Alt_Skr_Laenge_Personenkonten.ToString());
        // Debitor and Kreditor lengths are strings and print exactly as stored.
        tempurl.AppendLine("AltLaengeDebitoren" + trennzeichen.ToString() + Alt_Skr_Laenge_Debitoren);
        tempurl.AppendLine("AltLaengeKreditoren" + trennzeichen.ToString() + Alt_Skr_Laenge_Kreditoren + "\r\n");


        tempurl.AppendLine("[Kontenrahmen Neu]");
        tempurl.AppendLine("NeuSKR" + trennzeichen.ToString() + Skr_Neu);
        tempurl.AppendLine("NeuLaengeSachkonten" + trennzeichen.ToString() + Neu_Skr_Laenge_Sachkonten.ToString());
        tempurl.AppendLine("NeuLaengePersonen" + trennzeichen.ToString() + Neu_Skr_Laenge_Personenkonten.ToString());
        // Booleans print through bool.ToString as "True" or "False".
        tempurl.AppendLine("KrWechselAktiv" + trennzeichen.ToString() + KrWechselAktiv.ToString());
        tempurl.AppendLine("MultiplikatorSachkonten" + trennzeichen.ToString() + Multiplikator_Sachkonten.ToString());
        tempurl.AppendLine("MultiplikatorPersonen" + trennzeichen.ToString() + Multiplikator_Personenkonten.ToString());
        tempurl.AppendLine("PraefixPerskto" + trennzeichen.ToString() + Chk_PraefixPerskto.ToString());
        tempurl.AppendLine("PraefixDebitor" + trennzeichen.ToString() + Praefix_Debitor);
        tempurl.AppendLine("PraefixKreditor" + trennzeichen.ToString() + Praefix_Kreditor);


        return tempurl;
    }


    /// <summary>
    /// Maps a fiscal month number to a date: Wj_Beginn moved forward by WjMonat - 1 months, capped
    /// at Wj_Ende. For a 12-month year starting in July, WjMonat 1 gives the July date and 3 the
    /// September one. WjMonat 14 would lie past the year's end and returns Wj_Ende instead, so
    /// periods beyond the last month resolve to the final day.
    /// </summary>
    public DateTime BuchungsMonat(int WjMonat)
    {
        DateTime d1 = Convert.ToDateTime(Wj_Beginn);
        // AddMonths keeps the day of month where that month has it and otherwise uses the month's
        // last day, so a start on the 31st gives the 30th in a 30-day month. There is no lower
        // bound: WjMonat 0 yields the month before Wj_Beginn.
        d1 = d1.AddMonths(WjMonat - 1);
        // Only the upper end is checked; Wj_Ende is parsed again here on each call.
        if (Convert.ToDateTime(Wj_Ende) < d1)
        {
            d1 = Convert.ToDateTime(Wj_Ende);
        }

        return d1;
    }

    /// <summary>
    /// Returns the 1-based position of Zeitraum's month within a fiscal year that begins in
    /// WjBeginn's month, from 1 to 12. The year and day of both texts are ignored. It reads only
    /// its parameters, not the Wj_Beginn property. If either text fails DateTime.TryParse, the
    /// result is 0.
    /// </summary>
    public int ErmittelnWirtschaftJahresMonat(string WjBeginn, string Zeitraum)
    {
        DateTime dtAktuell;
        DateTime dtWjBeginn;
        int retWjMonat = 0;
        if (DateTime.TryParse(WjBeginn, out dtWjBeginn) && DateTime.TryParse(Zeitraum, out dtAktuell))
        {
            // With a January start, the calendar month already is the fiscal month, so this value
            // stands.
            retWjMonat = dtAktuell.Month;
            if (dtWjBeginn.Month > 1)
            {
                if (dtWjBeginn.Month > 1 & dtAktuell.Month >= dtWjBeginn.Month)
                {
                    // Month on or after the start month: a start in month 7 and Zeitraum in month
                    // 9 give 9 + 1 - 7 = 3, and Zeitraum in the start month gives 1.
                    retWjMonat = dtAktuell.Month + 1 - dtWjBeginn.Month;
                }

                if (dtWjBeginn.Month > 1 & dtAktuell.Month < dtWjBeginn.Month)
                {
                    // Month before the start month belongs to the next calendar year of the fiscal
                    // year: start 7 and Zeitraum 2 give 2 + 13 - 7 = 8, and Zeitraum 6 gives 12.
                    retWjMonat = dtAktuell.Month + 13 - dtWjBeginn.Month;
                }
            }
        }

        return retWjMonat;
    }


    /// <summary>
    /// Counts the calendar months the fiscal year spans, stores the result in Anzahl_Monate and
    /// returns it. Date text that cannot be parsed throws FormatException before Anzahl_Monate
    /// changes.
    /// </summary>
    public int MonateZaehlen()
    {
        List<DateTime> dates = new()
        {
            Convert.ToDateTime(Wj_Beginn),
            Convert.ToDateTime(Wj_Ende)
        };
        // Sorting makes the count independent of which of the two dates is the earlier one.
        dates.Sort(DateTime.Compare);
        int i = 0;

        // Counts the whole-month steps from the earlier date that stay on or before the later
        // date, then adds one for the starting month. Take a start on the first of a month and an
        // end on the last day eleven months later: steps 1 to 11 fit and step 12 passes the end,
        // so i is 11 and the result 12. Equal dates give 1, and an end on the same day one month
        // after the start gives 2.
        while (dates[0].AddMonths(i + 1).CompareTo(dates[1]) <= 0)
        {
            i++;
        }

        Anzahl_Monate = i + 1;
        return Anzahl_Monate;
    }


    /// <summary>
    /// Sets the display labels of the five free fields for a provider key. Matching is
    /// case-sensitive against the listed keys. Every branch assigns all five labels, so nothing
    /// from an earlier call survives. For example, "simba" yields "SSL %" and "SSL" with the other
    /// three empty, while "bmd" sets only Ff1 to "Ggkto Alt".
    /// </summary>
    [SuppressMessage("ReSharper", "StringLiteralTypo")]
    [SuppressMessage("ReSharper", "CommentTypo")]
    public void FreieFelderWerte(string Provider)
    {
        // Provider - Freie Felder und Wert
        switch (Provider)
        {
            // Ff1Name - Ff2Name                                  Basis-Systeme
            case "adata":
            case "bausu":
            case "eunds":
            case "syska":
            case "csbsystem":
            case "cssfixfibu":
            case "hamburgersoftware":
            case "integra":
            case "isffibu":
            case "unielectronic":
            case "mesonicwinline":
            case "microsoftdynamicsax":
            case "gdi":
            case "xba":
            case "wilkenentire":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ggkto Neu";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name  (@SSL1%=SSL2)               TORDEREL compatible
            case "simba":
            case "exact":
            case "powerbird":
            case "addison":
            case "aktesbs":
            case "sagenewclassic":
            case "pds":
            case "gsd":
            case "agenda":
            case "egecko":
            case "netsuite":
            {
                Ff1 = "SSL %";
                Ff2 = "SSL";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name  (@SSL1%=SSL2)               ERP
            case "AS400-Beos":
            case "beos":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ggkto Neu";
                Ff3 = "SSL Alt";
                Ff4 = "SSL%";
                Ff5 = String.Empty;
                break;
            }
            case "hscfinanzplus":
            case "inform":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "SSL Alt";
                Ff3 = "SSL%";
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name                                  ERP2
            case "bmd":
            case "microsoftdynamics365":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = String.Empty;
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name                                  ERP3
            case "kaps2":
            case "abas2":
            case "mention":
            case "maxima":
            case "unitrade":
            case "abas":
            case "kaps":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ggkto Neu";
                Ff3 = "SSL Alt";
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "schilling":
            case "AS400-Schilling":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "SSL Alt";
                Ff3 = "St-Betrag Alt";
                Ff4 = "Belegart";
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name - Ff3Name                        Branchen-Systeme
            case "bab":
            {
                Ff1 = "SSL %";
                Ff2 = "St-Betrag Alt";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "varial":
            case "brzbau":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "SSL Alt";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "bueroware":
            case "opensoft":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ust Satz";
                Ff3 = "Ust Betrag";
                Ff4 = "Ust Konto";
                Ff5 = String.Empty;
                break;
            }
            case "ecaros":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ust Code";
                Ff3 = "Ust Bezeichnung";
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name - Ff3Name - Ff4Name              Einnahmen-Überschuss-Rechnung
            case "Diamant":
            case "Candis":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ggkto Neu";
                Ff3 = "SSL Alt";
                Ff4 = "SSL%";
                Ff5 = String.Empty;
                break;
            }
            // Ff1Name - Ff2Name - Ff3Name - Ff4Name              Kassenbuch
            case "Eurodata":
            case "edRewe-bwa":
            case "Microdat Rodat":
            {
                Ff1 = "SSL %";
                Ff2 = "SSL";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // "Ff1Name - Ff2Name - Ff3Name - Ff4Name - Ff5Name"  Öffentliche Systeme
            case "Hannibal":
            case "hannibal":
            {
                Ff1 = "PersonenKto";
                Ff2 = "SSL Alt";
                Ff3 = "SSL %";
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "wisomeinbueroplus":
            case "Orgamax":
            case "Wiso Sparbuch":
            case "Wiso Mein Büro-Plus":
            case "wisosparbuch":
            {
                Ff1 = "SSL %";
                Ff2 = "SSL";
                Ff3 = "Rechnungsdatum";
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "bueroeasy":
            case "Lexware Buero Easy":
            {
                Ff1 = "SSL %";
                Ff2 = String.Empty;
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // Weiter Branchensysteme
            case "Loco-Soft":
            case "MonKey":
            case "monkey":
            case "locosoft":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "SSL";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "microsoftdynamics":
            case "Navision":
            case "MicrosoftDynamicsDE":
            case "Microsoft Dynamics":
            case "Business Central":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "SSL %";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "Mesonic":
            case "mesonic":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Kto Ust Alt";
                Ff3 = "Konto Vst Alt";
                Ff4 = "SSL%";
                Ff5 = String.Empty;
                break;
            }
            case "nevaris":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = "Ggkto Neu";
                Ff3 = "Menge";
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "Sage100":
            case "sage100":
            case "sageofficeline":
            case "Sage - Classic Line":
            case "Sage - New Classic":
            case "sageclassicline":
            case "Sage - Office Line":
            {
                Ff1 = "St-Art";
                Ff2 = "St-Code";
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            case "Sage200":
            case "sage200":
            {
                Ff1 = "Ggkto Alt";
                Ff2 = String.Empty;
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
            // A name with no label of its own takes the label of its lower-case form. Unlisted
            // providers end with all five labels empty, so no free field is given a name.
            default:
            {
                // A null Provider equals its own null lower-case form and falls through to
                // clearing the labels. Otherwise the retry runs at most once, because a lower-case
                // key either matches a case or reaches this test with nothing left to change. For
                // example, "ADDISON" is retried as "addison" and gets "SSL %" and "SSL".
                if (Provider?.ToLowerInvariant() != Provider)
                {
                    FreieFelderWerte(Provider.ToLowerInvariant());
                    break;
                }
                Ff1 = String.Empty;
                Ff2 = String.Empty;
                Ff3 = String.Empty;
                Ff4 = String.Empty;
                Ff5 = String.Empty;
                break;
            }
        }
    }

    /// <summary>
    /// Writes a cleaned copy of the file beside it and parses that copy into one string array per
    /// non-blank line, split on the given delimiters. Each line is parsed on its own, so a quoted
    /// field cannot span lines. Rows may differ in field count, so callers must check array lengths
    /// themselves.
    /// </summary>
    public static System.Collections.Generic.List<string[]> PrepareData(string path, string[] delimiters,
        Encoding encoding)
    {
        // Inserts "-konvertiert" before the last '.', so "buchungen.csv" becomes
        // "buchungen-konvertiert.csv". A path without any '.' makes LastIndexOf return -1 and
        // Insert throw ArgumentOutOfRangeException. A dot that appears only in a folder name puts
        // the suffix into that folder name.
        string newPath = path.Insert(path.LastIndexOf('.'), "-konvertiert");
        TextPreparation textPreparation = new TextPreparation();
        // The pairs are registered in this order: CRLF mapped to itself ahead of the removal of a
        // lone CR and a lone LF, then removal of the quotation marks „ and “.
        textPreparation.AddReplacement("\r\n", "\r\n");
        textPreparation.AddReplacement("\r", ""); // new line changing
        textPreparation.AddReplacement("\n", ""); // new line changing
        textPreparation.AddReplacement("„", "");
        textPreparation.AddReplacement("“", "");
        // The loop below reads newPath, not path, so the rows reflect these replacements; the
        // converted file stays on disk afterwards.
        textPreparation.Replace(path, newPath, encoding);
        List<string[]> data = [];
        using (System.IO.StreamReader fileReader = new System.IO.StreamReader(newPath, encoding))
        {
            // StreamReader.ReadLine ends a line at CR, LF or CRLF, so any break left in the
            // converted file starts a new row.
            while (!fileReader.EndOfStream)
            {
                string readText = fileReader.ReadLine();
                string[] fields = null;

                try
                {
                    System.IO.StringReader stringReader = new System.IO.StringReader(readText);
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    parser.Delimiters = delimiters;
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    // The first attempt honours quotes, so a delimiter inside a quoted field stays
                    // part of that field and the enclosing quotes are dropped.
                    fields = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                }
                catch (System.Exception)
                {
                    System.IO.StringReader stringReader = new System.IO.StringReader(readText);
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    parser.Delimiters = delimiters;
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                }

                // ReadFields returns null when the line holds no fields, as with a blank line, so
                // such a line adds no row.
                if (fields != null)
                {
                    data.Add(fields);
                }
            }
        }

        return data;
    }

    /// <summary>
    /// Parses the same way as PrepareData, with one difference in the cleanup: a bare LF is turned
    /// into CRLF instead of being removed, and no rule for a lone CR is registered. Files that end
    /// lines with LF alone therefore keep one row per line.
    /// </summary>
    public static System.Collections.Generic.List<string[]> PrepareData_LF(string path, string[] delimiters,
        Encoding encoding)
    {
        // Builds the same "-konvertiert" path as PrepareData, so both methods write to the same
        // file name for a given input.
        string newPath = path.Insert(path.LastIndexOf('.'), "-konvertiert");
        TextPreparation textPreparation = new TextPreparation();
        textPreparation.AddReplacement("\r\n", "\r\n");
        // Preparation of file with LF
        textPreparation.AddReplacement("\n", "\r\n");
        textPreparation.AddReplacement("„", "");
        textPreparation.AddReplacement("“", "");
        textPreparation.Replace(path, newPath, encoding);
        List<string[]> data = [];
        using (System.IO.StreamReader fileReader = new System.IO.StreamReader(newPath, encoding))
        {
            while (!fileReader.EndOfStream)
            {
                string readText = fileReader.ReadLine();
                string[] fields = null;

                // Quoted parse first and an unquoted retry on failure, exactly as in PrepareData;
                // a change to one loop needs the same change in the other to keep results alike.
                try
                {
                    System.IO.StringReader stringReader = new System.IO.StringReader(readText);
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    parser.Delimiters = delimiters;
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                }
                catch (System.Exception)
                {
                    System.IO.StringReader stringReader = new System.IO.StringReader(readText);
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    parser.Delimiters = delimiters;
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    stringReader.Dispose();
                }

                if (fields != null)
                {
                    data.Add(fields);
                }
            }
        }

        return data;
    }
}
