/*
 * Holds one record as a set of string and number properties and turns it into semicolon-separated
 * text. AusgabeHeader builds a line of column names, AusgabeAddison a data line in the same
 * 62-column order, and OffenePostenKonfiguration an INI-style import description whose numbered
 * field entries refer to those zero-based column positions. All three builders append to public
 * string fields and never reset them, so repeated calls on one instance keep growing the returned
 * text. The account methods overwrite KONTO (and in one case TypKonto), and AusgabeAddison reads
 * KONTO when it is called, so the widening has to run first for the widened number to appear.
 * ErrorResult lets the user choose between skipping a failed record and stopping.
 */
using System;
using System.Windows.Forms;


namespace TelroVo.Toolbox.Common.Parameter
{
    public class OffenerPosten
    {
        public bool Abgelehnt { get; set; }

        /// <summary>
        /// Accumulates AusgabeHeader's output; no line break is added, so a second call puts a
        /// second copy of the column names on the same line.
        /// </summary>
        public string AusgabeHeadlines = "";

        /// <summary>
        /// Accumulates AusgabeAddison's output with no line break between calls, so using one
        /// instance for two records yields a single long line.
        /// </summary>
        public string AusgabeOffenePosten = "";

        /// <summary>
        /// Accumulates OffenePostenKonfiguration's output; a second call appends the whole
        /// configuration again.
        /// </summary>
        public string AusgabeOpcfg = "";
        /// <summary>
        /// Written as column 46. NEU_KontoNummernErweiternKonto has a parameter of the same name,
        /// which hides this property inside that method.
        /// </summary>
        public string AltKonto { get; set; }

        /// <summary>
        /// Defaults to "0", so column 45 holds a value even if it is never set.
        /// </summary>
        public string BUCHUNGSKREIS { get; set; } = "0";

        /// <summary>Debitor/Kreditorennummer</summary>
        public string KONTO { get; set; }

        public string KURZBEZ { get; set; }

        /// <summary>Belegdatum: DD.MM.YYYY</summary>
        public string BELEGDATUM { get; set; }

        public string BELEGNR { get; set; }

        public string BELEGNR2 { get; set; }

        /// <summary>
        /// Double columns are turned into text with the current culture, so the decimal separator
        /// follows the thread settings: 1234.5 becomes "1234,5" under a German culture.
        /// </summary>
        public double BETRAG { get; set; }

        public string WAEHRUNGSID { get; set; }

        public string WKURS { get; set; }

        public string BUCHUNGSTEXT { get; set; }

        public string MahnDatum { get; set; }

        public string Mahnstufe { get; set; }

        public string MAHNSTATUS { get; set; }

        public string BUCHSTEUERSL { get; set; }

        public string OPSTEUERSL { get; set; }

        public string BUCHUNGSSL { get; set; }

        /// <summary>
        /// As a long, an unset value is written as "0" rather than left empty; MANDANT behaves the
        /// same.
        /// </summary>
        public long GEGENKONTO { get; set; }

        public double SKONTIERBETRAG { get; set; }

        public double BetragSoll { get; set; }

        public double BetragHaben { get; set; }

        public double BetragFWSoll { get; set; }

        public double BetragFWHaben { get; set; }

        public double BetragRechnung { get; set; }

        public double BetragZahlung { get; set; }

        public double BetragFwRechnung { get; set; }

        public double BetragFwZahlung { get; set; }

        public double BetragFwOffen { get; set; }

        public string TorderelKontoKto { get; set; }

        public string TorderelKontoGgkto { get; set; }

        public string Memo { get; set; }

        public string Notiz { get; set; }

        public string BelegArt { get; set; }

        public string WaehrungsSchluessel { get; set; }

        public string FaelligkeitsDatum { get; set; }

        public string SKONTODATUM { get; set; }

        public string NETTODATUM { get; set; }

        public string VALUTADATUM { get; set; }

        public string ZinsDatum { get; set; }

        public string Skontotage1 { get; set; }

        public string SkontoProzent1 { get; set; }

        public string Skontotage2 { get; set; }

        public string SkontoProzent2 { get; set; }

        public string Nettotage { get; set; }

        public long MANDANT { get; set; }

        public string BUCHUNGSDATUMTAG { get; set; }

        public string TypKonto { get; set; }

        public string AltGegenKonto { get; set; }

        public string OpNummer { get; set; }

        public string OpUnterNummer { get; set; }

        public string LfdNummer { get; set; }

        public string LfdBuPos { get; set; }

        public string Bereich { get; set; }

        public string TageNettoFaelligkeit { get; set; }

        public string Zahlkennzeichen { get; set; }

        public string Mahnkennzeichen { get; set; }

        public string Zinskennzeichen { get; set; }

        public string Wechselkennzeichen { get; set; }

        public string Anzahlungsstatus { get; set; }

        public string Sammelkonto { get; set; }

        public string Verbandskontonummer { get; set; }

        public string Verbandsmitgliedsnummer { get; set; }

        public string Buchungsperiode { get; set; }


        /// <summary>
        /// Separator placed after every column, including the last, so each line ends with ";".
        /// </summary>
        private String Dlm = ";";
        /// <summary>
        /// Written as data column 0. The header writes the literal "B" there, so a different
        /// SATZART does not change the header.
        /// </summary>
        public string SATZART { get; set; } = "B"; //Satzart B



        /// <summary>
        /// Builds the header line in the same order as AusgabeAddison; adding or moving a column
        /// needs the same change in both methods and a check of the indices in
        /// OffenePostenKonfiguration.
        /// </summary>
        public object AusgabeHeader()
        {

            // Column 0's heading is the record type itself, not a field name.
            AusgabeHeadlines += "B" + Dlm;// Satzart 1
            AusgabeHeadlines += "MANDANT" + Dlm;
            AusgabeHeadlines += "BUCHUNGSDATUMTAG" + Dlm;
            AusgabeHeadlines += "KONTO" + Dlm;
            AusgabeHeadlines += "KURZBEZ" + Dlm;
            AusgabeHeadlines += "BELEGDATUM" + Dlm;
            AusgabeHeadlines += "BELEGNR" + Dlm;
            AusgabeHeadlines += "BELEGNR2" + Dlm;
            AusgabeHeadlines += "BETRAG" + Dlm;
            AusgabeHeadlines += "WAEHRUNGSID" + Dlm;
            AusgabeHeadlines += "WKURS" + Dlm;
            AusgabeHeadlines += "BUCHUNGSTEXT" + Dlm;
            AusgabeHeadlines += "MahnDatum" + Dlm;
            AusgabeHeadlines += "Mahnstufe" + Dlm;
            AusgabeHeadlines += "MAHNSTATUS" + Dlm;
            AusgabeHeadlines += "BUCHSTEUERSL" + Dlm;
            AusgabeHeadlines += "OPSTEUERSL" + Dlm;
            AusgabeHeadlines += "BUCHUNGSSL" + Dlm;
            AusgabeHeadlines += "GEGENKONTO" + Dlm;
            AusgabeHeadlines += "SKONTIERBETRAG" + Dlm;
            AusgabeHeadlines += "BetragSoll" + Dlm;
            AusgabeHeadlines += "BetragHaben" + Dlm;
            AusgabeHeadlines += "BetragFwSoll" + Dlm;
            AusgabeHeadlines += "BetragFwHaben" + Dlm;
            AusgabeHeadlines += "BetragRechnung" + Dlm;
            AusgabeHeadlines += "BetragZahlung" + Dlm;
            AusgabeHeadlines += "BetragFwRechnung" + Dlm;
            AusgabeHeadlines += "BetragFwZahlung" + Dlm;
            AusgabeHeadlines += "BetragFwOffen" + Dlm;
            AusgabeHeadlines += "TorderelKontoKto" + Dlm;
            AusgabeHeadlines += "TorderelKontoGgkto" + Dlm;
            AusgabeHeadlines += "Memo" + Dlm;
            AusgabeHeadlines += "Notiz" + Dlm;
            AusgabeHeadlines += "BelegArt" + Dlm;
            AusgabeHeadlines += "WaehrungsSchluessel" + Dlm;
            AusgabeHeadlines += "FaelligkeitsDatum" + Dlm;
            AusgabeHeadlines += "SKONTODATUM" + Dlm;
            AusgabeHeadlines += "NETTODATUM" + Dlm;
            AusgabeHeadlines += "VALUTADATUM" + Dlm;
            AusgabeHeadlines += "ZinsDatum" + Dlm;
            // This heading keeps a trailing space before the separator, which becomes part of the
            // header text.
            AusgabeHeadlines += "Skontotage1 " + Dlm;
            AusgabeHeadlines += "SkontoProzent1" + Dlm;
            AusgabeHeadlines += "Skontotage2" + Dlm;
            AusgabeHeadlines += "SkontoProzent2" + Dlm;
            AusgabeHeadlines += "Nettotage" + Dlm;
            AusgabeHeadlines += "BUCHUNGSKREIS" + Dlm;
            AusgabeHeadlines += "Altkonto" + Dlm;
            AusgabeHeadlines += "OpNummer" + Dlm;
            AusgabeHeadlines += "OpUnterNummer" + Dlm;
            AusgabeHeadlines += "LfdNummer" + Dlm;
            AusgabeHeadlines += "LfdBuPos" + Dlm;
            // Bereich is column 51 counted from zero, or 52 counted from one.
            AusgabeHeadlines += "Bereich" + Dlm; //Neu 52
            AusgabeHeadlines += "TageNettoFaelligkeit" + Dlm;
            AusgabeHeadlines += "Zahlkennzeichen" + Dlm;
            AusgabeHeadlines += "Mahnkennzeichen" + Dlm;
            AusgabeHeadlines += "Zinskennzeichen" + Dlm;
            AusgabeHeadlines += "Wechselkennzeichen" + Dlm;
            AusgabeHeadlines += "Anzahlungsstatus" + Dlm;
            AusgabeHeadlines += "Sammelkonto" + Dlm;
            AusgabeHeadlines += "Verbandskontonummer" + Dlm;
            AusgabeHeadlines += "Verbandsmitgliedsnummer" + Dlm;
            AusgabeHeadlines += "Buchungsperiode" + Dlm;


            // Returned as object although it is always a string.
            return AusgabeHeadlines;
        }

        /// <summary>
        /// Writes the current property values as one data line; a null string gives an empty
        /// column.
        /// </summary>
        public object AusgabeAddison()
        {

            AusgabeOffenePosten += SATZART + Dlm; // Satzart
            AusgabeOffenePosten += MANDANT + Dlm; // Mandant
            AusgabeOffenePosten += BUCHUNGSDATUMTAG + Dlm;
            AusgabeOffenePosten += KONTO + Dlm;
            // KURZBEZ is the only column placed in double quotes; a null value gives just the two
            // quotes.
            AusgabeOffenePosten += "\"" + KURZBEZ + "\"" + Dlm;
            AusgabeOffenePosten += BELEGDATUM + Dlm;
            AusgabeOffenePosten += BELEGNR + Dlm;
            AusgabeOffenePosten += BELEGNR2 + Dlm;
            // BETRAG uses the current culture, like the other double columns.
            AusgabeOffenePosten += BETRAG + Dlm;
            AusgabeOffenePosten += WAEHRUNGSID + Dlm;
            AusgabeOffenePosten += WKURS + Dlm;
            AusgabeOffenePosten += BUCHUNGSTEXT + Dlm;
            AusgabeOffenePosten += MahnDatum + Dlm;
            AusgabeOffenePosten += Mahnstufe + Dlm;
            AusgabeOffenePosten += MAHNSTATUS + Dlm;
            AusgabeOffenePosten += BUCHSTEUERSL + Dlm;
            AusgabeOffenePosten += OPSTEUERSL + Dlm;
            AusgabeOffenePosten += BUCHUNGSSL + Dlm;
            AusgabeOffenePosten += GEGENKONTO + Dlm;
            // Explicit ToString gives the same culture-dependent text as the implicit conversion
            // used for the other doubles.
            AusgabeOffenePosten += SKONTIERBETRAG.ToString() + Dlm;
            AusgabeOffenePosten += BetragSoll + Dlm;
            AusgabeOffenePosten += BetragHaben + Dlm;
            AusgabeOffenePosten += BetragFWSoll + Dlm;
            AusgabeOffenePosten += BetragFWHaben + Dlm;
            AusgabeOffenePosten += BetragRechnung + Dlm;
            AusgabeOffenePosten += BetragZahlung + Dlm;
            AusgabeOffenePosten += BetragFwRechnung + Dlm;
            AusgabeOffenePosten += BetragFwZahlung + Dlm;
            AusgabeOffenePosten += BetragFwOffen + Dlm;
            AusgabeOffenePosten += TorderelKontoKto + Dlm;
            AusgabeOffenePosten += TorderelKontoGgkto + Dlm;
            AusgabeOffenePosten += Memo + Dlm;
            AusgabeOffenePosten += Notiz + Dlm;
            AusgabeOffenePosten += BelegArt + Dlm;
            AusgabeOffenePosten += WaehrungsSchluessel + Dlm;
            AusgabeOffenePosten += FaelligkeitsDatum + Dlm;
            AusgabeOffenePosten += SKONTODATUM + Dlm;
            AusgabeOffenePosten += NETTODATUM + Dlm;
            AusgabeOffenePosten += VALUTADATUM + Dlm;
            AusgabeOffenePosten += ZinsDatum + Dlm;
            AusgabeOffenePosten += Skontotage1 + Dlm;
            AusgabeOffenePosten += SkontoProzent1 + Dlm;
            AusgabeOffenePosten += Skontotage2 + Dlm;
            AusgabeOffenePosten += SkontoProzent2 + Dlm;
            AusgabeOffenePosten += Nettotage + Dlm;
            //Neue Felder
            AusgabeOffenePosten += BUCHUNGSKREIS + Dlm;
            // This column, BUCHUNGSKREIS before it and those after it (indices 45 to 61) have no
            // entry in OffenePostenKonfiguration's field list.
            AusgabeOffenePosten += AltKonto + Dlm;
            AusgabeOffenePosten += OpNummer + Dlm;
            AusgabeOffenePosten += OpUnterNummer + Dlm;
            AusgabeOffenePosten += LfdNummer + Dlm;
            AusgabeOffenePosten += LfdBuPos + Dlm;
            AusgabeOffenePosten += Bereich + Dlm;
            AusgabeOffenePosten += TageNettoFaelligkeit + Dlm;
            AusgabeOffenePosten += Zahlkennzeichen + Dlm;
            AusgabeOffenePosten += Mahnkennzeichen + Dlm;
            AusgabeOffenePosten += Zinskennzeichen + Dlm;
            AusgabeOffenePosten += Wechselkennzeichen + Dlm;
            AusgabeOffenePosten += Anzahlungsstatus + Dlm;
            AusgabeOffenePosten += Sammelkonto + Dlm;
            AusgabeOffenePosten += Verbandskontonummer + Dlm;
            AusgabeOffenePosten += Verbandsmitgliedsnummer + Dlm;
            AusgabeOffenePosten += Buchungsperiode + Dlm;



            // Returns the whole accumulated text, including lines from earlier calls on this
            // instance.
            return AusgabeOffenePosten;
        }

        /// <summary>
        /// Builds an INI-style text with sections for the formats, the file description, the field
        /// description and the options; each line ends with Environment.NewLine.
        /// </summary>
        public object OffenePostenKonfiguration()
        {

            AusgabeOpcfg += "[Dateiformate]" + Environment.NewLine;
            AusgabeOpcfg += "0=opliste" + Environment.NewLine;
            AusgabeOpcfg += Environment.NewLine; // BlankLine
            AusgabeOpcfg += "[opliste Dateibeschreibung]" + Environment.NewLine;
            // The header from AusgabeHeader takes the first line, so import is set to start at the
            // second line.
            AusgabeOpcfg += "ErsteImportZeile=2" + Environment.NewLine;
            AusgabeOpcfg += "Satzartfeldnummer=-1" + Environment.NewLine;
            AusgabeOpcfg += Environment.NewLine; // BlankLine
            AusgabeOpcfg += "[opliste Feldbeschreibung]" + Environment.NewLine;
            // Keys are zero-based column positions of the AusgabeAddison line. 3=STMKontonummer
            // reads KONTO and 8=Betrag reads BETRAG, while Leerfeld marks a column that is not
            // mapped, here SATZART.
            AusgabeOpcfg += "0=Leerfeld" + Environment.NewLine; // Satzart
            AusgabeOpcfg += "1=Mandantennummer" + Environment.NewLine;
            AusgabeOpcfg += "2=Buchungsdatum" + Environment.NewLine;
            AusgabeOpcfg += "3=STMKontonummer" + Environment.NewLine;
            // Column 4 is KURZBEZ, which is not mapped.
            AusgabeOpcfg += "4=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "5=Belegdatum" + Environment.NewLine;
            AusgabeOpcfg += "6=BelegNr1" + Environment.NewLine;
            AusgabeOpcfg += "7=BelegNr2" + Environment.NewLine;
            AusgabeOpcfg += "8=Betrag" + Environment.NewLine;
            // Columns 9 and 10 (WAEHRUNGSID and WKURS) are not mapped.
            AusgabeOpcfg += "9=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "10=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "11=Buchungstext" + Environment.NewLine;
            AusgabeOpcfg += "12=Mahndatum1" + Environment.NewLine;
            AusgabeOpcfg += "13=Mahnstufe" + Environment.NewLine;
            AusgabeOpcfg += "14=Mahnstatus" + Environment.NewLine;
            AusgabeOpcfg += "15=Leerfeld" + Environment.NewLine;
            // Column 16 is OPSTEUERSL; BUCHSTEUERSL at 15 is the one listed as Leerfeld.
            AusgabeOpcfg += "16=Steuerschluessel" + Environment.NewLine;
            AusgabeOpcfg += "17=Buchungsschluessel" + Environment.NewLine;
            AusgabeOpcfg += "18=GegenkontoNr" + Environment.NewLine;
            // Columns 19 to 34 cover SKONTIERBETRAG, all Betrag* amounts, the two TorderelKonto
            // fields, Memo, Notiz, BelegArt and WaehrungsSchluessel, and none of them is mapped.
            AusgabeOpcfg += "19=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "20=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "21=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "22=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "23=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "24=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "25=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "26=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "27=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "28=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "29=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "30=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "31=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "32=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "33=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "34=Leerfeld" + Environment.NewLine;
            // Column 35 holds FaelligkeitsDatum; SKONTODATUM and NETTODATUM at 36 and 37 are
            // skipped.
            AusgabeOpcfg += "35=Nettofaelligkeit" + Environment.NewLine;
            AusgabeOpcfg += "36=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "37=Leerfeld" + Environment.NewLine;
            // Column 38 is VALUTADATUM; ZinsDatum at 39 is skipped.
            AusgabeOpcfg += "38=Valutadatum" + Environment.NewLine;
            AusgabeOpcfg += "39=Leerfeld" + Environment.NewLine;
            AusgabeOpcfg += "40=Skontotag1" + Environment.NewLine;
            AusgabeOpcfg += "41=Skontoprozent1" + Environment.NewLine;
            AusgabeOpcfg += "42=Skontotag2" + Environment.NewLine;
            AusgabeOpcfg += "43=Skontoprozent2" + Environment.NewLine;
            // The list ends at column 44, so the newer columns from 45 on are not described.
            AusgabeOpcfg += "44=Nettotage" + Environment.NewLine;
            AusgabeOpcfg += Environment.NewLine; // BlankLine
            AusgabeOpcfg += "[Optionen]" + Environment.NewLine;
            AusgabeOpcfg += "Autostart=opliste" + Environment.NewLine;
            AusgabeOpcfg += "LastImportFormat=0" + Environment.NewLine;
            AusgabeOpcfg += "Hinweis=Manuelle Einträge unter [Optionen] haben beim FASCII-Import keine Auswirkungen!" + Environment.NewLine;
            AusgabeOpcfg += "IgnoriereAktuellenBuchungsmonat=1" + Environment.NewLine;



            return AusgabeOpcfg;
        }

        /// <summary>
        /// Widening by one factor, as in Buchung.KontoNummernErweiternKontoSachKto/PersKto.
        /// </summary>
        public void KontoNummernErweiternOpSachKto(bool KrWechselAktiv, long BuKonto, long FaktorLaengeSachkonten)
        {
            // Keeps BuKonto as it is when KrWechselAktiv is set, otherwise widens it: 1200 with
            // factor 10 becomes "12000".
            KONTO = System.Convert.ToString(KrWechselAktiv ? BuKonto : BuKonto * FaktorLaengeSachkonten);
        }

        public void KontoNummernErweiternOpPersKto(bool KrWechselAktiv, long BuKonto, long FaktorLaengePersonenkonten)
        {
            // Always multiplies: 10000 with factor 10 becomes "100000".
            KONTO = System.Convert.ToString(BuKonto * FaktorLaengePersonenkonten);
        }

        /// <summary>
        /// Chooses a widening factor by comparing old and new length and KrWechselAktiv. Depending
        /// on the branch, KONTO may keep the value it had before the call.
        /// </summary>
        public void NEU_KontoNummernErweiternKonto(Int64 BuKonto, string AltKonto, Faktoren faktoren)
        {


            // Same length without KrWechselAktiv: KONTO changes only if the widened number passes
            // Neu_Skr_Bis_Sachkonten; otherwise the method falls through and leaves KONTO as it
            // was.
            if (faktoren.Alt_Skr_Laenge_Sachkonten == faktoren.Neu_Skr_Laenge_Sachkonten && faktoren.KrWechselAktiv == false)
            {
                //Vorsichtsmaßnahme
                if (BuKonto * faktoren.Multiplikator_Sachkonten > System.Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                {
                    // KrWechselAktiv is false on this path, so the ternary always uses
                    // Multiplikator_Personenkonten.
                    KONTO = System.Convert.ToString(faktoren.KrWechselAktiv == false ? BuKonto * faktoren.Multiplikator_Personenkonten : BuKonto);
                    return;
                }
            }
            else
            {
                // Reached only when the lengths differ or KrWechselAktiv is set, and this
                // condition takes the first of those cases.
                if (faktoren.Alt_Skr_Laenge_Sachkonten != faktoren.Neu_Skr_Laenge_Sachkonten && faktoren.KrWechselAktiv == false)
                {
                    // With Multiplikator_Sachkonten 10 and Neu_Skr_Bis_Sachkonten "99999", BuKonto
                    // 10000 gives 100000, which is too large and switches to the person-account
                    // multiplier.
                    if (BuKonto * faktoren.Multiplikator_Sachkonten > System.Convert.ToInt64(faktoren.Neu_Skr_Bis_Sachkonten))
                    {
                        KONTO = System.Convert.ToString(faktoren.KrWechselAktiv == false ? BuKonto * faktoren.Multiplikator_Personenkonten : BuKonto);
                        return;
                    }
                    // With the same values, BuKonto 1200 gives "12000", and TypKonto is marked
                    // "S".
                    KONTO = System.Convert.ToString(faktoren.KrWechselAktiv == false ? BuKonto * faktoren.Multiplikator_Sachkonten : BuKonto);
                    TypKonto = "S";
                    return;
                }
                else
                {
                    // Only reached when KrWechselAktiv is set. Parsing removes leading zeros
                    // before the digits are counted: "0012345" becomes "12345", whose 5 digits
                    // exceed an old length of 4. Text that is not numeric throws here.
                    if (System.Convert.ToString(System.Convert.ToInt64(AltKonto)).Length > faktoren.Alt_Skr_Laenge_Sachkonten)
                    {
                        // Both branches of the ternary give the same value, so the account is
                        // always multiplied by Multiplikator_Personenkonten.
                        KONTO = System.Convert.ToString(faktoren.KrWechselAktiv == false ? BuKonto * faktoren.Multiplikator_Personenkonten : BuKonto * faktoren.Multiplikator_Personenkonten);
                    }
                    else
                    {
                        // Short enough to count as a ledger account, so KONTO is left unchanged.
                        return;
                    }



                }
            }
        }

        /// <summary>
        /// Shows a modal error dialog and returns "OK" when the user picks OK, otherwise an empty
        /// string.
        /// </summary>
        public object ErrorResult(Exception e, long i)
        {
            // Shows the current KONTO and the row number passed as i, together with the exception
            // message. OK means go on with the next record, Cancel means stop the processing.
            var result = MessageBox.Show("Fehler bei Konto: " + this.KONTO + " in Zeile: " + i + Environment.NewLine + Environment.NewLine +
            "Fehlermeldung:" + Environment.NewLine + e.Message + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen", "Hinweis offene Posten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

            var resultString = string.Empty;

            // Every result other than OK, including Cancel, leads to the empty string.
            if (DialogResult.OK == result)
            {
                resultString = "OK";
            }
            else
            {
                resultString = "";
            }

            return resultString;
        }

    }
}
