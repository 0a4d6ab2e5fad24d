/*
 * Holds one client's master data, mostly as strings with placeholder defaults, fills it from
 * outside sources and renders it as text for export files. MandantenstammGespeichert reads the
 * first data row of a semicolon-separated file. SkrParameter infers the SKR code and account
 * length from sample account numbers. Personen_Laengen derives personal-account lengths and asks
 * the user, through modal dialogs, how to handle mixed lengths. These three fill methods write to
 * the Mandantenstamm passed in, which need not be the instance they are called on, while
 * MandantenstammZMIS reads the instance's own properties. HeaderMandantenstamm and Mandantendaten2
 * build a matching 54-column header and data line, MandantenZmisCfg describes the column layout of
 * the MandantenstammZMIS line, and all text builders return strings typed as object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Mandantenstammdaten
    /// </summary>
    public class Mandantenstamm
    {
        /// <summary>
        /// The Art_ properties record where the matching value came from. Each holds "unbekannt"
        /// until set and "aus Vorlage" once MandantenstammGespeichert has read the file.
        /// Art_Laenge_Sachkonten and Art_Laenge_Personenkonten also become "ermittelt" when
        /// SkrParameter or Personen_Laengen derive the value.
        /// </summary>
        public string Art_Laenge_Sachkonten { get; set; } = "unbekannt";
        public string Art_Laenge_Debitoren { get; set; } = "unbekannt";
        public string Art_Laenge_Kreditoren { get; set; } = "unbekannt";
        /// <summary>
        /// Personen_Laengen sets this to "Sachkonten +1" when no personal-account lengths were
        /// found; only the label changes, and LaengePersonenkonten keeps its previous value.
        /// </summary>
        public string Art_Laenge_Personenkonten { get; set; } = "unbekannt";
        public string Beraternummer { get; set; }
        public long Mandant_Nummer_Neu { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public string Name3 { get; set; }
        public string Name4 { get; set; }
        public string Gegenstand { get; set; }
        public string Anrede { get; set; }
        public string Unternehmensform { get; set; }
        public string Strasse { get; set; }
        public string Plz { get; set; }
        public string Ort { get; set; }
        /// <summary>
        /// This default stays when MandantenstammGespeichert cannot read the file. It is not the
        /// first column of the MandantenstammZMIS line, which comes from
        /// Faktoren.Mandant_Nummer_Neu instead.
        /// </summary>
        public string Mandantennummer { get; set; } = "99999";
        /// <summary>
        /// The defaults "4" and "5" stay until MandantenstammGespeichert, SkrParameter or
        /// Personen_Laengen overwrite them. LaengeSachkonten is written to zero-based column 34 of
        /// the MandantenstammZMIS line.
        /// </summary>
        public string LaengeSachkonten { get; set; } = "4";
        public string LaengePersonenkonten { get; set; } = "5";
        /// <summary>
        /// An empty SKR is what lets the first six checks in SkrParameter run; once it is set, only
        /// the FLL/VLL pair checks there can still change it.
        /// </summary>
        public string SKR { get; set; }
        public string SkrArt { get; set; } = "unbekannt";
        public string Laenge_Debitoren_Min { get; set; }
        public string Laenge_Debitoren_Max { get; set; }
        public string Laenge_Kreditoren_Min { get; set; }
        public string Laenge_Kreditoren_Max { get; set; }
        /// <summary>
        /// MandantenstammGespeichert fills this from the third dot-separated part of WjBeginn, and
        /// MandantenstammZMIS writes it as its second column.
        /// </summary>
        public string Jahr { get; set; }
        public string VersteuerungsArt { get; set; } = "unbekannt";
        public string VersteuerungsZeitraum { get; set; } = "unbekannt";
        /// <summary>
        /// Expected as day.month.year with dots, e.g. "01.01.2023", because
        /// MandantenstammGespeichert splits it on '.' to get Jahr.
        /// </summary>
        public string WjBeginn { get; set; } = string.Empty;
        public string WjEnde { get; set; } = string.Empty;
        /// <summary>
        /// Nothing in this class sets the day, month and year parts. MandantenstammZMIS writes them
        /// as they are, and a null value becomes an empty field because string concatenation treats
        /// null as empty.
        /// </summary>
        public string WjBeginnTag { get; set; }
        public string WjBeginnMonat { get; set; }
        public string WjBeginnJahr { get; set; }
        public string WjEndeTag { get; set; }
        public string WjEndeMonat { get; set; }
        public string WjEndeJahr { get; set; }
        public string WjId { get; set; } = string.Empty;
        public string EuLand { get; set; }
        public string UstID { get; set; }
        public string Postfach { get; set; }
        public string PlzPostfach { get; set; }
        public string Telefon1 { get; set; }
        public string Fax { get; set; }
        public string Mobiltelefon { get; set; }
        public string Email { get; set; }
        public string Url { get; set; }
        public string Hauswaehrung { get; set; }
        public string FinanzamtNummer { get; set; }
        public string SteuerNummer { get; set; }
        public string PathOriginalFibu { get; set; }
        public string GdpduVersion { get; set; } = string.Empty;
        public string Provider { get; set; } = string.Empty;
        /// <summary>
        /// Personen_Laengen sets this to false when the user answers No to a length warning.
        /// Nothing in this class sets it to true, and a new instance starts as false.
        /// </summary>
        public bool Result { get; set; }

        /// <summary>
        /// Wert aus der 2v1.trn Datei auslesen
        /// </summary>
        /// <param name="mandantenstamm"></param>
        /// <param name="MandantGespeichert"></param>
        public void MandantenstammGespeichert(Mandantenstamm mandantenstamm, List<string> MandantGespeichert)
        {


            // erste Datei nehmen und Dateiinformation erzeugen
            string first = MandantGespeichert.FirstOrDefault();
            // Only the first path in the list is used. An empty list yields null here, and the
            // FileInfo constructor then throws before the try block, so that exception reaches the
            // caller instead of being swallowed.
            FileInfo path = new System.IO.FileInfo(first);

            // Attribute aus der .trn holen
            try
            {

                // The file is read as Windows-1252 text with its first line skipped, and every
                // value below comes from the first remaining line, split on ';' by position. For
                // example, "10001;01.01.2023;31.12.2023;3;4;5;..." gives Mandantennummer "10001",
                // WjBeginn "01.01.2023", WjEnde "31.12.2023", SKR "3" and LaengeSachkonten "4".
                var list = new List<string>();
                list = System.IO.File.ReadAllLines(path.FullName, System.Text.Encoding.GetEncoding(1252)).Skip(1).ToList();


                //Mandantennummer
                mandantenstamm.Mandantennummer = list.First().Split(';').ElementAt(0).ToString();

                //WjBeginn
                mandantenstamm.WjBeginn = list.First().Split(';').ElementAt(1).ToString();

                //WjEnde
                mandantenstamm.WjEnde = list.First().Split(';').ElementAt(2).ToString();

                //Jahr
                string[] dateParts = mandantenstamm.WjBeginn.Split('.');
                // A WjBeginn such as "01.01.2023" splits into three parts, so Jahr becomes "2023";
                // with fewer than three parts, Jahr keeps its previous value.
                if (dateParts.Count() > 2) mandantenstamm.Jahr = dateParts[2];

                //SKR
                mandantenstamm.SKR = list.First().Split(';').ElementAt(3).ToString();

                //LaengeSachkonten
                mandantenstamm.LaengeSachkonten = list.First().Split(';').ElementAt(4).ToString();

                //LaengePersonenkonten
                mandantenstamm.LaengePersonenkonten = list.First().Split(';').ElementAt(5).ToString();

                //VersteuerungsArt
                mandantenstamm.VersteuerungsArt = list.First().Split(';').ElementAt(6).ToString();

                //VersteuerungsZeitraum
                mandantenstamm.VersteuerungsZeitraum = list.First().Split(';').ElementAt(7).ToString();

                //Felder aus Vorlage
                mandantenstamm.SkrArt = "aus Vorlage";
                // These markers, together with SkrArt just above, are set only when all eight
                // fields were read without an exception.
                mandantenstamm.Art_Laenge_Sachkonten = "aus Vorlage";
                mandantenstamm.Art_Laenge_Personenkonten = "aus Vorlage";
                mandantenstamm.Art_Laenge_Debitoren = "aus Vorlage";
                mandantenstamm.Art_Laenge_Kreditoren = "aus Vorlage";
            }
            catch (Exception)
            {

            }

        }


        /// <summary>
        /// definiert den Kopf der Datei MandantenstammZMIS.so 
        /// </summary>
        public object HeaderMandantenstamm()
        {
            // Builds 54 column names, each followed by ';', so the line ends with a separator.
            // Mandantendaten2 produces a data line with the same 54 separators, and the two must
            // stay in step column by column.
            var header =
                "Name_lang" + ";" +
                "Strasse" + ";" +
                "Plz" + ";" +
                "Ort" + ";" +
                "AuslandsPLZ" + ";" +
                "Nationalitaetskz." + ";" +
                "Gesellschaftsform" + ";" +
                "SKR" + ";" +
                "Kanzleikontenbeschriftung" + ";" +
                "Laenge_Sachkontonummer" + ";" +
                "Basis_WKZ" + ";" +
                "Wirtschaftsjahresbeginn_Tag" + ";" +
                "Wirtschaftsjahresbeginn_Monat" + ";" +
                "Wirtschaftsjahresbeginn_Jahr" + ";" +
                "Wirtschaftsjahresende_Tag" + ";" +
                "Wirtschaftsjahresende_Monat" + ";" +
                "Wirtschaftsjahresende_Jahr" + ";" +
                "hoechstes_Buchungsdatum_REWE_Tag" + ";" +
                "hoechstes_Buchungsdatum_REWE_Monat" + ";" +
                "hoechstes_Buchungsdatum_REWE_Jahr" + ";" +
                "letzte_FIBU-Abrechnungsnummer" + ";" +
                "AbrNr_RZ" + ";" +
                "Nationales-Recht" + ";" +
                "Ust-Artenschl" + ";" +
                "Kontenfunktionen" + ";" +
                "ANSP-Funktionen" + ";" +
                "Datenherkunft" + ";" +
                "OPOSBereich" + ";" +
                "InfobezDeb1" + ";" +
                "InfobezDeb2" + ";" +
                "InfobezDeb3" + ";" +
                "InfobezDeb4" + ";" +
                "InfobezDeb5" + ";" +
                "InfobezDeb6" + ";" +
                "InfobezDeb7" + ";" +
                "InfobezDeb8" + ";" +
                "InfobezDeb9" + ";" +
                "InfobezDeb10" + ";" +
                "InfobezKred1" + ";" +
                "InfobezKred2" + ";" +
                "InfobezKred3" + ";" +
                "InfobezKred4" + ";" +
                "InfobezKred5" + ";" +
                "InfobezKred6" + ";" +
                "InfobezKred7" + ";" +
                "InfobezKred8" + ";" +
                "InfobezKred9" + ";" +
                "InfobezKred10" + ";" +
                "ZOT_Name_Handelsbil" + ";" +
                "ZOT_Name_Steuerbil" + ";" +
                "SSFP_Handelsbil" + ";" +
                "SSFP_Steuerbil" + ";" +
                "ASD_Handelsbil" + ";" +
                "ASD_Steuerbil" + ";";

            return header;
        }

        /// <summary>
        ///  definiert die Wert in der Datei MandantenstammZMIS.so 
        /// </summary>
        /// <param name="faktoren"></param>
        public object MandantenstammZMIS(Faktoren faktoren)
        {
            // Every field comes from this instance's properties except the first column, which is
            // taken from faktoren. Text fields are wrapped in the double-quote character \x0022,
            // while codes and numbers such as Plz, SKR and LaengeSachkonten are written bare.
            var value = "";

            char faktor = ';';

            // Each of the 37 steps appends one field and a ';', so the line ends with a separator
            // and zero-based positions follow append order: 0 is the number, 12 Strasse and 35
            // FinanzamtNummer. MandantenZmisCfg refers to fields by these positions.
            value = value + faktoren.Mandant_Nummer_Neu.ToString() + faktor;
            value = value + Jahr + faktor;
            // A null property becomes an empty quoted field, because string concatenation treats
            // null as empty.
            value = value + '\x0022' + Name1 + '\x0022' + faktor;
            value = value + '\x0022' + Name2 + '\x0022' + faktor;
            value = value + '\x0022' + Name3 + '\x0022' + faktor;
            value = value + '\x0022' + Name4 + '\x0022' + faktor;
            value = value + '\x0022' + Kurzbezeichnung + '\x0022' + faktor;
            value = value + '\x0022' + Gegenstand + '\x0022' + faktor;
            value = value + '\x0022' + Anrede + '\x0022' + faktor;
            value = value + '\x0022' + Unternehmensform + '\x0022' + faktor;
            value = value + '\x0022' + EuLand + '\x0022' + faktor;
            value = value + '\x0022' + UstID + '\x0022' + faktor;
            value = value + '\x0022' + Strasse + '\x0022' + faktor;
            value = value + Plz + faktor;
            value = value + '\x0022' + Ort + '\x0022' + faktor;
            value = value + '\x0022' + Postfach + '\x0022' + faktor;
            value = value + PlzPostfach + faktor;
            value = value + '\x0022' + Telefon1 + '\x0022' + faktor;
            value = value + '\x0022' + Fax + '\x0022' + faktor;
            value = value + '\x0022' + Mobiltelefon + '\x0022' + faktor;
            value = value + '\x0022' + Email + '\x0022' + faktor;
            value = value + '\x0022' + Url + '\x0022' + faktor;
            value = value + SKR + faktor;
            value = value + VersteuerungsArt + faktor;
            value = value + VersteuerungsZeitraum + faktor;
            value = value + '\x0022' + WjBeginn + '\x0022' + faktor;
            value = value + '\x0022' + WjEnde + '\x0022' + faktor;
            value = value + WjBeginnTag + faktor;
            value = value + WjBeginnMonat + faktor;
            value = value + WjBeginnJahr + faktor;
            value = value + WjEndeTag + faktor;
            value = value + WjEndeMonat + faktor;
            value = value + WjEndeJahr + faktor;
            value = value + '\x0022' + Hauswaehrung + '\x0022' + faktor;
            value = value + LaengeSachkonten + faktor;
            value = value + FinanzamtNummer + faktor;
            value = value + SteuerNummer + faktor;



            return value;
        }

        /// <summary>
        /// definiert ein Abschnit in der pexaccc.par
        /// </summary>
        /// <returns></returns>
        public object MandantenZmisCfg()
        {
            // Describes how to import the MandantenstammZMIS line, with ';' as separator, '"' as
            // text delimiter and day.month.year dates, matching how that method writes its fields.
            // In [Feldbeschreibung], the number after each comma is the zero-based column of that
            // line, e.g. 6 is Kurzbezeichnung, 12 Strasse and 36 SteuerNummer, so reordering that
            // method's fields means updating these numbers. Columns 2 and 6 are each mapped twice,
            // once to a company field and once to a client field.
            var text =

                "[Dateibeschreibung]" + Environment.NewLine +
                "Zeichenformat=0" + Environment.NewLine +
                "ErsteImportZeile=1" + Environment.NewLine +
                "Feldtrenner=;" + Environment.NewLine +
                "Textbegrenzer=\"" + Environment.NewLine +
                "Dezimaltrennzeichen=," + Environment.NewLine +
                "SymbolZifferngruppierung=." + Environment.NewLine +
                "DefaultVorzeichen=+" + Environment.NewLine +
                "VorzeichenPlus=+" + Environment.NewLine +
                "VorzeichenMinus=-" + Environment.NewLine +
                "Datumsformat=TT.MM.JJJJ" + Environment.NewLine +
                "MandantenTyp=2" + Environment.NewLine +
                Environment.NewLine +
                "[MandantenVerwaltung]" + Environment.NewLine +
                "MandantenimportFirma=Firma" + Environment.NewLine +
                Environment.NewLine +
                "[Feldbeschreibung]" + Environment.NewLine +
                "0=MandantenNr,0" + Environment.NewLine +
                "1=Firma_Kurzname,6" + Environment.NewLine +
                "2=Firma_Name1,2" + Environment.NewLine +
                "3=Firma_Name2,3" + Environment.NewLine +
                "4=MandantenName,2" + Environment.NewLine +
                "5=MandantenKurzname,6" + Environment.NewLine +
                "6=Firma_Strasse,12" + Environment.NewLine +
                "7=Firma_Plz,13" + Environment.NewLine +
                "8=Firma_Ort,14" + Environment.NewLine +
                "9=Firma_Staat,10" + Environment.NewLine +
                "10=Firma_UstIdentNr,11" + Environment.NewLine +
                "11=Firma_Postfach,15" + Environment.NewLine +
                "12=Firma_Telefon1,17" + Environment.NewLine +
                "13=Firma_Telefax,18" + Environment.NewLine +
                "14=Firma_EMail,20" + Environment.NewLine +
                "15=Firma_URL,21" + Environment.NewLine +
                "16=Firma_Anrede,8" + Environment.NewLine +
                "17=Finanzamt,35" + Environment.NewLine +
                "18=SteuerNr,36" + Environment.NewLine +
                "19=Firma_Rechtsform,9";

            return text;
        }
        /// <summary>
        ///  definiert die Mandantendaten passend zum Kopf aus HeaderMandantenstamm
        /// </summary>
        /// <param name="faktoren"></param>
        public object Mandantendaten2(Faktoren faktoren)
        {
            // Wj_Beginn and Wj_Ende must have at least ten characters in day.month.year layout:
            // "01.07.2023" yields "01", "07" and "2023". A shorter string makes Substring throw
            // ArgumentOutOfRangeException.
            string wjBeginnTag = faktoren.Wj_Beginn.Substring(0, 2);
            string wjBeginnMonat = faktoren.Wj_Beginn.Substring(3, 2);
            string wjBeginnJahr = faktoren.Wj_Beginn.Substring(6, 4);

            string wjEndeTag = faktoren.Wj_Ende.Substring(0, 2);
            string wjEndeMonat = faktoren.Wj_Ende.Substring(3, 2);
            string wjEndeJahr = faktoren.Wj_Ende.Substring(6, 4);

            var trenner = ";";

            // Columns, counted from 1, follow HeaderMandantenstamm: Mandant_Name in 1, Skr_Neu in
            // 8, Neu_Skr_Laenge_Sachkonten in 10, the fiscal-year start day, month and year in 12
            // to 14 and the end in 15 to 17; every other column stays empty. The separators total
            // 54, the same as the header, so adding or dropping one shifts every later column.
            return
                faktoren.Mandant_Name + trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                faktoren.Skr_Neu + trenner +
                trenner +
                faktoren.Neu_Skr_Laenge_Sachkonten.ToString() + trenner +
                trenner +
                wjBeginnTag + trenner +
                wjBeginnMonat + trenner +
                wjBeginnJahr + trenner +
                wjEndeTag + trenner +
                wjEndeMonat + trenner +
                wjEndeJahr + trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner +
                trenner;
        }
        /// <summary>
        /// Builds "1 WJ key=value" lines joined by Environment.NewLine, with no newline after the
        /// last one. Most values are fixed; the dates, Skr_TdConv, Versteuerung_Art,
        /// Versteuerung_Zeitraum and the debtor and creditor number ranges come from faktoren.
        /// </summary>
        public object WirtschaftsJahresInfo(Faktoren faktoren, Kontenrahmen kontenrahmen)
        {
            var text = "";

            long von_debitoren;
            long bis_debitoren;
            long von_kreditoren;
            long bis_kreditoren;



            // The ranges are written when personal-account length exceeds Sachkonten length by
            // more than one, or otherwise when Neu_Skr_Bis_Debitoren differs from
            // kontenrahmen.DebitorBis. For example, lengths 4 and 6 (difference 2) take the first
            // branch, while 4 and 5 with Neu_Skr_Bis_Debitoren equal to DebitorBis write 0 for all
            // four bounds.
            if ((faktoren.Neu_Skr_Laenge_Personenkonten - faktoren.Neu_Skr_Laenge_Sachkonten) > 1)
            {
                von_debitoren = faktoren.Neu_Skr_Von_Debitoren;
                bis_debitoren = faktoren.Neu_Skr_Bis_Debitoren;
                von_kreditoren = faktoren.Neu_Skr_Von_Kreditoren;
                bis_kreditoren = faktoren.Neu_Skr_Bis_Kreditoren;
            }
            else if (faktoren.Neu_Skr_Bis_Debitoren != Convert.ToInt64(kontenrahmen.DebitorBis))
            {
                von_debitoren = faktoren.Neu_Skr_Von_Debitoren;
                bis_debitoren = faktoren.Neu_Skr_Bis_Debitoren;
                von_kreditoren = faktoren.Neu_Skr_Von_Kreditoren;
                bis_kreditoren = faktoren.Neu_Skr_Bis_Kreditoren;
            }
            else
            {
                von_debitoren = 0;
                bis_debitoren = 0;
                von_kreditoren = 0;
                bis_kreditoren = 0;
            }

            text = text +
                "1 WJ Beginn=" + faktoren.Wj_Beginn + Environment.NewLine +
                "1 WJ Ende=" + faktoren.Wj_Ende + Environment.NewLine +
                "1 WJ KR=" + faktoren.Skr_TdConv.ToString() + Environment.NewLine +
                "1 WJ Typ=0" + Environment.NewLine +
                "1 WJ Hauswährung=1" + Environment.NewLine +
                "1 WJ OPVerwaltung=1" + Environment.NewLine +
                "1 WJ Versteuerungsart=" + faktoren.Versteuerung_Art + Environment.NewLine +
                "1 WJ Versteuerungszeitraum=" + faktoren.Versteuerung_Zeitraum + Environment.NewLine +
                "1 WJ Zahlungsträger UStVA=4" + Environment.NewLine +
                "1 WJ Standard-Bilanzschema=0" + Environment.NewLine +
                "1 WJ BLZ1=" + Environment.NewLine +
                "1 WJ Konto1=" + Environment.NewLine +
                "1 WJ BLZ2=" + Environment.NewLine +
                "1 WJ Konto2=" + Environment.NewLine +
                "1 WJ BLZ3=" + Environment.NewLine +
                "1 WJ Konto3=" + Environment.NewLine +
                "1 WJ KostausgabeOhneJournalisierung=0" + Environment.NewLine +
                "1 WJ JWOhneJournalisierung=0" + Environment.NewLine +
                "1 WJ UStSLOhneEingabe=0" + Environment.NewLine +
                "1 WJ VStSLOhneEingabe=0" + Environment.NewLine +
                "1 WJ DebKtoNrVon=" + von_debitoren.ToString() + Environment.NewLine +
                "1 WJ DebKtoNrBis=" + bis_debitoren.ToString() + Environment.NewLine +
                "1 WJ KredKtoNrVon=" + von_kreditoren.ToString() + Environment.NewLine +
                "1 WJ KredKtoNrBis=" + bis_kreditoren.ToString() + Environment.NewLine +
                "1 WJ VZ Monat=1" + Environment.NewLine +
                "1 WJ Importart=1" + Environment.NewLine +
                "1 WJ StammStatus=0" + Environment.NewLine +
                "1 WJ SourceStatus=0" + Environment.NewLine +
                "1 WJ Validierungsstatus=1";




            return text;
        }

        /// <summary>
        /// Skr_Mandanten_Sachkonten_Laengen
        /// </summary>
        /// <param name="mandantenstamm"></param>
        /// <param name="Bank"></param>
        /// <param name="FLL"></param>
        /// <param name="Geldtransit"></param>
        /// <param name="Kasse"></param>
        /// <param name="Software"></param>
        /// <param name="SvSachkonten"></param>
        /// <param name="VLL"></param>
        public void SkrParameter(Mandantenstamm mandantenstamm, string Bank, string FLL, string Geldtransit, string Kasse, string Software, string SvSachkonten, string VLL)
        {


            // Each of these six checks runs only while SKR is still empty, so the first match wins
            // in the order Kasse, Bank, Geldtransit, Software, VLL, SvSachkonten, and an SKR
            // already set on entry skips all six. Contains tests for substrings, so Kasse "11000"
            // also matches "1000". A null argument reached here throws NullReferenceException,
            // unlike the length checks below, which allow null.
            if (string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                if (Kasse.Contains("1000")) { mandantenstamm.SKR = "3"; }
                else if (Kasse.Contains("1600")) { mandantenstamm.SKR = "4"; }


            }

            if (string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                if (Bank.Contains("1200")) { mandantenstamm.SKR = "3"; }
                else if (Bank.Contains("1800")) { mandantenstamm.SKR = "4"; }
            }

            if (string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                if (Geldtransit.Contains("1360")) { mandantenstamm.SKR = "3"; }
                else if (Geldtransit.Contains("1460")) { mandantenstamm.SKR = "4"; }
            }

            if (string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                if (Software.Contains("27")) { mandantenstamm.SKR = "3"; }
                else if (Software.Contains("135")) { mandantenstamm.SKR = "4"; }
            }

            if (string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                if (VLL.Contains("1600")) { mandantenstamm.SKR = "3"; }
                else if (VLL.Contains("3300")) { mandantenstamm.SKR = "4"; }
            }

            if (string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                if (SvSachkonten.Contains("8400")) { mandantenstamm.SKR = "45"; }

            }

            // This block runs whether or not SKR is already set, so a matching FLL/VLL pair
            // overrides any earlier result. For example, Kasse "1000" first gives "3", then FLL
            // "1401" with VLL "1601" turns it into "13". The non-short-circuit & evaluates every
            // operand, so the last branch reads SvSachkonten even when FLL does not match.
            if (!string.IsNullOrEmpty(FLL) & !string.IsNullOrEmpty(VLL))
            {
                if (FLL.Contains("1401") & VLL.Contains("1601")) { mandantenstamm.SKR = "13"; }
                else if (FLL.Contains("1100") & VLL.Contains("3000")) { mandantenstamm.SKR = "45"; }
                else if (FLL.Contains("650") & VLL.Contains("1340")) { mandantenstamm.SKR = "49"; }
                else if (FLL.Contains("14000") & VLL.Contains("16000") & SvSachkonten.Contains("98000")) { mandantenstamm.SKR = "521"; }
            }

            // Sachkonten length is taken from the longest non-empty parameter, e.g. Bank "1200"
            // and FLL "14000" give "5". If every parameter is null or empty, LaengeSachkonten and
            // its marker keep their previous values.
            List<int> list = new System.Collections.Generic.List<int>() { };


            if (!string.IsNullOrEmpty(Bank)) { list.Add(Bank.Length); }
            if (!string.IsNullOrEmpty(FLL)) { list.Add(FLL.Length); }
            if (!string.IsNullOrEmpty(Geldtransit)) { list.Add(Geldtransit.Length); }
            if (!string.IsNullOrEmpty(Kasse)) { list.Add(Kasse.Length); }
            if (!string.IsNullOrEmpty(Software)) { list.Add(Software.Length); }
            if (!string.IsNullOrEmpty(SvSachkonten)) { list.Add(SvSachkonten.Length); }
            if (!string.IsNullOrEmpty(VLL)) { list.Add(VLL.Length); }


            if (list.Count > 0)
            {
                int maxLaenge = list.Max();
                mandantenstamm.LaengeSachkonten = Convert.ToString(maxLaenge);
                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }



            // Ausgabe des Ergebnis

            if (!string.IsNullOrEmpty(mandantenstamm.SKR))
            {
                // Any non-empty SKR counts as derived, including one already present on entry, so
                // calling this after MandantenstammGespeichert replaces its "aus Vorlage" marker.
                mandantenstamm.SkrArt = "ermittelt";
            }

            list.Clear();



        }
        /// <summary>
        /// Shows a modal notice with only an OK button, giving the number of years found under the
        /// given caption. Returns "OK" when the box reports DialogResult.OK and an empty string
        /// otherwise.
        /// </summary>
        public object Error_AnzahlJahre_Result(int AnzahlJahre, string NameDerKlasse)
        {
            string ret;

            System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show(
                "Es wurden in dem ausgewählten Ordner " + "\r\n" +
                "\r\n" + AnzahlJahre.ToString() + " Jahre gefunden." +
                "\r\n" +
                "\r\n" + "Bitte konvertieren Sie bei diesem Anbieter" + "\r\n" + "die Wirtschaftsjahre jeweils einzeln.", NameDerKlasse, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
            if (System.Windows.Forms.DialogResult.OK == dialogResult)
            {
                ret = "OK";
            }
            else
            {
                ret = "";
            }

            return ret;
        }
        /// <summary>
        /// Derives personal-account lengths from three lists of lengths and writes them into the
        /// given Mandantenstamm as strings, then checks for mixed lengths and asks the user by a
        /// Yes/No dialog whether to go on. Yes clears the caller's ListLaengePersonen, and No sets
        /// Result to false. The length fields are written before any dialog, so they stay set
        /// either way.
        /// </summary>
        public void Personen_Laengen(Mandantenstamm mandantenstamm, List<int> ListLaengeDebitoren, List<int> ListLaengeKreditoren, List<int> ListLaengePersonen)
        {
            int MaxLängeDebitoren = 0;
            int MinLängeDebitoren = 0;
            int MaxLängeKreditoren = 0;
            int MinLängeKreditoren = 0;

            // For an empty list, min and max stay 0 and the matching Laenge_ fields are left
            // untouched.
            if (ListLaengeDebitoren.Count > 0)
            {

                MaxLängeDebitoren = ListLaengeDebitoren.Max();
                MinLängeDebitoren = ListLaengeDebitoren.Min();

                mandantenstamm.Laenge_Debitoren_Min = MinLängeDebitoren.ToString();
                mandantenstamm.Laenge_Debitoren_Max = MaxLängeDebitoren.ToString();

            }

            if (ListLaengeKreditoren.Count > 0)
            {


                MaxLängeKreditoren = ListLaengeKreditoren.Max();
                MinLängeKreditoren = ListLaengeKreditoren.Min();

                mandantenstamm.Laenge_Kreditoren_Min = MinLängeKreditoren.ToString();
                mandantenstamm.Laenge_Kreditoren_Max = MaxLängeKreditoren.ToString();
            }


            //Wenn die Längen aus der Mandantenset gefunden werden, dann unter Personen Längen speichern
            if (ListLaengePersonen.Count > 0)
            {
                // Only the maximum is kept, e.g. lengths {5, 6} give "6". This runs before any
                // dialog below clears the list.
                int LaengePersonen = ListLaengePersonen.Max();
                mandantenstamm.LaengePersonenkonten = LaengePersonen.ToString();
            }

            //Personen_Laengen_unbekant umbenennen
            if (ListLaengePersonen.Count > 0)
            {
                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }
            else
            {
                mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
            }

            // With both lists filled, the checks run in order: different maxima first; then, for
            // equal maxima, both lists mixed, only debtors mixed, only creditors mixed. The last
            // three return after their dialog, so at most one of them appears. For example,
            // debtors {5, 6} and creditors {6} have equal maxima and only the debtors are mixed,
            // so only the debtor warning is shown.
            if ((ListLaengeDebitoren.Count > 0 & ListLaengeKreditoren.Count > 0))
            {

                // Maxima such as 5 for debtors and 6 for creditors trigger this warning. It does
                // not return, but the later checks all require equal maxima, so they are skipped.
                if (MaxLängeDebitoren != MaxLängeKreditoren)
                {

                    System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show("Die Debitoren" + " und " + "Kreditoren haben unterschiedliche Längen." +
                        "\r\n" +
                        "\r\n" + MinLängeDebitoren.ToString() + " bis " + MaxLängeDebitoren.ToString() + " stellige Debitoren" +
                        "\r\n" + MinLängeKreditoren.ToString() + " bis " + MaxLängeKreditoren.ToString() + " stellige Kreditoren" +
                        "\r\n" +
                        "\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                        "\r\n" +
                        "\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Länge Personenkonten",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    if (System.Windows.Forms.DialogResult.Yes == dialogResult)
                    {
                        ListLaengePersonen.Clear();
                    }
                    else if (System.Windows.Forms.DialogResult.No == dialogResult)
                    {
                        mandantenstamm.Result = false;
                    }
                }

                if ((MaxLängeDebitoren == MaxLängeKreditoren) & (MinLängeDebitoren != MaxLängeDebitoren) & (MinLängeKreditoren != MaxLängeKreditoren))
                {
                    System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show("Die Debitoren" + " und " + "Kreditoren haben unterschiedliche Längen." +
                       "\r\n" +
                       "\r\n" + MinLängeDebitoren.ToString() + " bis " + MaxLängeDebitoren.ToString() + " stellige Debitoren" +
                       "\r\n" + MinLängeKreditoren.ToString() + " bis " + MaxLängeKreditoren.ToString() + " stellige Kreditoren" +
                       "\r\n" +
                       "\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                       "\r\n" +
                       "\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Länge Personenkonten",
                   System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    if (System.Windows.Forms.DialogResult.Yes == dialogResult)
                    {
                        ListLaengePersonen.Clear();
                        return;
                    }
                    // Any answer other than Yes ends here and marks the run as declined.
                    mandantenstamm.Result = false;
                    return;
                }

                if ((MaxLängeDebitoren == MaxLängeKreditoren) & (MinLängeDebitoren != MaxLängeDebitoren))
                {
                    System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show("Die Debitoren" + " haben unterschiedliche Längen." +
                        "\r\n" +
                        "\r\n" + MinLängeDebitoren.ToString() + " bis " + MaxLängeDebitoren.ToString() + " stellige Debitoren" +
                        "\r\n" +
                        "\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                        "\r\n" +
                        "\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Länge Personenkonten",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    if (System.Windows.Forms.DialogResult.Yes == dialogResult)
                    {
                        ListLaengePersonen.Clear();
                        return;
                    }
                    mandantenstamm.Result = false;
                    return;
                }

                if ((MaxLängeDebitoren == MaxLängeKreditoren) & (MinLängeKreditoren != MaxLängeKreditoren))
                {
                    System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show("Die Kreditoren" + " haben unterschiedliche Längen." +
                        "\r\n" +
                        "\r\n" + MinLängeKreditoren.ToString() + " bis " + MaxLängeKreditoren.ToString() + " stellige Kreditoren" +
                        "\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                        "\r\n" +
                        "\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Länge Personenkonten",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    if (System.Windows.Forms.DialogResult.Yes == dialogResult)
                    {
                        ListLaengePersonen.Clear();
                        return;
                    }
                    mandantenstamm.Result = false;
                    return;
                }


            }
            else if ((ListLaengeDebitoren.Count > 0 & ListLaengeKreditoren.Count == 0))

            {
                // Only debtor lengths exist here. A warning appears when they are mixed, e.g. {4,
                // 5}; with all lengths equal, nothing is asked.
                if (MinLängeDebitoren != MaxLängeDebitoren)
                {
                    System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show("Die Debitoren" + " haben unterschiedliche Längen." +
                        "\r\n" +
                        "\r\n" + MinLängeDebitoren.ToString() + " bis " + MaxLängeDebitoren.ToString() + " stellige Debitoren" +
                        "\r\n" +
                        "\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                        "\r\n" +
                        "\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Länge Personenkonten",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    if (System.Windows.Forms.DialogResult.Yes == dialogResult)
                    {
                        ListLaengePersonen.Clear();
                    }
                    else if (System.Windows.Forms.DialogResult.No == dialogResult)
                    {
                        mandantenstamm.Result = false;
                    }
                }

            }

            else if (ListLaengeKreditoren.Count > 0 & ListLaengeDebitoren.Count == 0)
            {
                // The same rule applies to creditors when no debtor lengths were found. If both
                // lists are empty, no dialog is shown at all.
                if ((MinLängeKreditoren != MaxLängeKreditoren))
                {
                    System.Windows.Forms.DialogResult dialogResult = System.Windows.Forms.MessageBox.Show("Die Kreditoren" + " haben unterschiedliche Längen." +
                        "\r\n" +
                        "\r\n" + MinLängeKreditoren.ToString() + " bis " + MaxLängeKreditoren.ToString() + " stellige Kreditoren" +
                        "\r\n" +
                        "\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                        "\r\n" +
                        "\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Länge Personenkonten",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    if (System.Windows.Forms.DialogResult.Yes == dialogResult)
                    {
                        ListLaengePersonen.Clear();
                    }
                    else if (System.Windows.Forms.DialogResult.No == dialogResult)
                    {
                        mandantenstamm.Result = false;
                    }
                }
            }


        }

    } // Ende Mandantenstamm

}// Ende Namespace
