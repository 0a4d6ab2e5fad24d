/*
 * Holds one fixed-asset record as a flat set of properties and turns it into two
 * semicolon-separated text lines: a header of 82 column names and a data line of the 82 matching
 * values. The properties are filled first. FibuKonto can be derived from a raw account number and
 * a Faktoren object through NEU_KontoNummernErweiternKonto. AusgabeInventarstammHeader and
 * AusgabeInventarstamm then read the current state and append their text to the public fields
 * AusgabeHeadlines and AusgabeWirtschaftsgut, so state carries from one call to the next.
 * ErrorResult is the error path: it shows a modal Windows Forms dialog and turns the user's choice
 * into a string the caller can test.
 */
using System;

namespace TelroVo.Toolbox.Common.Parameter;

/// <summary>
/// Fixed-asset master record that writes one semicolon-separated header line and one data line in
/// matching column order.
/// </summary>
public class Wirtschaftsgut
{
    /// <summary>
    /// Both output strings are only appended to, so each method call adds to what earlier calls
    /// left; to get a single line, use a new instance or reset the field first.
    /// </summary>
    public string AusgabeHeadlines = "";

    /// <summary>
    /// Starts empty, so the first AusgabeInventarstamm call yields exactly one record ending in a
    /// separator. A second call on the same instance yields two records joined directly, with no
    /// line break between them.
    /// </summary>
    public string AusgabeWirtschaftsgut = "";

    /// <summary>
    /// Written as the first column. Being an int it defaults to 0, so an unset value prints 0
    /// rather than an empty column.
    /// </summary>
    public int Buchungskreis { get; set; }

    /// <summary>
    /// Besides filling the second column, this id appears in the ErrorResult dialog text; a null id
    /// there just leaves a blank after the label.
    /// </summary>
    public string WgId { get; set; }

    /// <summary>
    /// The header writes this column as AfaArt and Afa_Ausweis as AfaAusweis, without the
    /// underscore, while Afa_BeginnDatum and Afa_Prozent keep it in their headings.
    /// </summary>
    public string Afa_Art { get; set; }

    public string Afa_ArtText { get; set; }

    /// <summary>
    /// Feld4, Feld5, Feld8 and Feld10 are written under headings with those same names, at column
    /// positions 5, 6, 9 and 11.
    /// </summary>
    public string Feld4 { get; set; }

    public string Feld5 { get; set; }

    public string Afa_Ausweis { get; set; }

    /// <summary>
    /// Dates here and in AKHKDatum, BestellDatum, BmglDat and InventurDatum are strings, so they
    /// are written exactly as set, with no date formatting or culture applied.
    /// </summary>
    public string Afa_BeginnDatum { get; set; }

    public string Feld8 { get; set; }

    /// <summary>
    /// Percentages are strings too, so they bypass the culture formatting that the double columns
    /// get and appear exactly as assigned.
    /// </summary>
    public string Afa_Prozent { get; set; }

    public string Feld10 { get; set; }

    /// <summary>
    /// Double, so an unset value prints 0 rather than an empty column; the same holds for
    /// AKHKEndeWj, ErhVoll and the depreciation amounts below.
    /// </summary>
    public double AKHKBeginnWj { get; set; }

    public double AKHKEndeWj { get; set; }

    public string AKHKDatum { get; set; }

    public string BestellDatum { get; set; }

    public string Bmgl { get; set; }

    public string BmglDat { get; set; }

    public string BmglNutzungsDauer { get; set; }

    public string BmglProzent { get; set; }

    public string ErAfaAhkProzLj { get; set; }

    public string ErAfaLj { get; set; }

    public double ErhVoll { get; set; }

    public string ErlAfaArt { get; set; }

    public string Festwert { get; set; }

    public string FilialNr { get; set; }

    public string FreieAfaText { get; set; }

    public string GesAbMenge { get; set; }

    /// <summary>
    /// Int column, unlike BmglNutzungsDauer and LEinheitNd, which are strings copied as set; this
    /// one is always printed as a whole number, 0 when unset.
    /// </summary>
    public int NutzungsdauerMonate { get; set; }

    public string GlAfaBetrag { get; set; }

    public string HerArt { get; set; }

    /// <summary>
    /// The only column that AusgabeInventarstamm wraps in quotes; a null value is written as two
    /// quote characters, an empty quoted field.
    /// </summary>
    public string InventarBezeichnung { get; set; }

    public string Inventarnummer { get; set; }

    public string JaAbMenge { get; set; }

    /// <summary>
    /// Long value normally set through NEU_KontoNummernErweiternKonto; assigning it directly
    /// through the setter writes the number as given, without the scaling step.
    /// </summary>
    public long FibuKonto { get; set; }

    public string Kost1 { get; set; }

    public string Kost2 { get; set; }

    public string LEinheitBez { get; set; }

    public string LEinheitBj { get; set; }

    public string LEinheitNd { get; set; }

    public string LEinheitPreis { get; set; }

    public string LEinheitVerbr { get; set; }

    public string Limit7b { get; set; }

    public string Menge { get; set; }

    public string Nachholung { get; set; }

    public double NAfaVj { get; set; }

    public double NAfaWjEnd { get; set; }

    public string RestBegZeit { get; set; }

    public double Restwert { get; set; }

    public string SAfaArt { get; set; }

    public string SAfaArtText { get; set; }

    public double SAfaAufgeloeVj { get; set; }

    public double SAfaAufgeVj { get; set; }

    public double SAfaAufzuLj { get; set; }

    public double SAfaGes { get; set; }

    public string SAfaGesProz { get; set; }

    public double SAfaWjEnd { get; set; }

    public double Schrottwert { get; set; }

    public double StWertWjBeg { get; set; }

    public double StWertWjEnd { get; set; }

    public string UebDegLin { get; set; }

    public string WirkGlAfaBetrag { get; set; }

    public string Rundung { get; set; }

    public string LieferantenNr { get; set; }

    public string Bezugsgroesse1 { get; set; }

    public string Bezugsgroesse2 { get; set; }

    public string Bezugswert1 { get; set; }

    public string Bezugswert2 { get; set; }

    public string RueckID { get; set; }

    public string InventurDatum { get; set; }

    public string Einheit { get; set; }

    public string SerienNr { get; set; }

    public string VertragsNr { get; set; }

    public string Standort { get; set; }

    public string NutzungsArt { get; set; }

    public string FlurNr { get; set; }

    /// <summary>
    /// Double, so it gets current-culture number formatting, unlike LEinheitPreis, which is a
    /// string written unchanged.
    /// </summary>
    public double Preis { get; set; }

    public string NeuGebraucht { get; set; }

    public string UstObjekt { get; set; }

    public string GeplAhkUeb { get; set; }

    public string RueckUeb { get; set; }

    public string RueckBez { get; set; }

    /// <summary>
    /// Last column in both lines, number 82 of 82.
    /// </summary>
    public string InvestID { get; set; }

    /// <summary>
    /// Field separator for the header and the data line. Only the description is quoted, as it
    /// may hold a semicolon; other values are written as they are.
    /// </summary>
    private string Dlm = ";";

    /// <summary>
    /// With KrWechselAktiv the account number is taken unchanged; otherwise it is scaled. Example:
    /// 420 with a multiplier of 100 becomes 42000.
    /// </summary>
    public void NEU_KontoNummernErweiternKonto(long WgFibuKonto, Faktoren faktoren)
    {
        // A raw account of 420 with KrWechselAktiv true stays 420. A null faktoren throws
        // NullReferenceException here, before FibuKonto is changed, so the previous value stays in
        // place.
        if (faktoren.KrWechselAktiv)
            FibuKonto = WgFibuKonto;
        else FibuKonto = WgFibuKonto * faktoren.Multiplikator_Sachkonten;
    }

    /// <summary>
    /// Shows the asset id and the row number i with the error text. The result "OK" means the
    /// caller may skip to the next record; an empty string means Cancel, which stops the
    /// preparation.
    /// </summary>
    public object ErrorResult(Exception e, long i)
    {
        // Show blocks until the user closes the dialog, so the code that called this method waits
        // here. Pairs of Environment.NewLine put blank lines between the id line, the error
        // message and the two button hints. The row number i is used only in this text.
        var result = System.Windows.Forms.MessageBox.Show(  "Fehler bei Wirtschaftsgut-ID: " + this.WgId + " in Zeile: " + i + Environment.NewLine + Environment.NewLine +
                "Fehlermeldung:" + Environment.NewLine + e.Message
                + Environment.NewLine + Environment.NewLine + 
                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + 
                "Abbrechen = Aufbereitung abbrechen"
                , "Hinweis Inventarstamm", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Hand);

        // Any result other than OK yields the empty string. This includes closing the window with
        // its close button or Escape, which an OKCancel box reports as Cancel.
        if (System.Windows.Forms.DialogResult.OK == result)
            return "OK";
        else
            return "";
    }

    /// <summary>
    /// The column order here must match AusgabeInventarstamm one to one; adding, removing or moving
    /// a column in only one method shifts every following value under the wrong heading.
    /// </summary>
    public object AusgabeInventarstammHeader()
    {
        // Each name is followed by the separator, so the line ends with a trailing semicolon, the
        // same as the data line.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Buchungskreis" + this.Dlm;
        // The heading is WgID with a capital D, while the property is WgId; only the text written
        // here reaches the output.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "WgID" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "AfaArt" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "AfaArtText" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Feld4" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Feld5" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "AfaAusweis" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Afa_BeginnDatum" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Feld8" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Afa_Prozent" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Feld10" + this.Dlm;
        // Columns 12 and 13 hold the two double values AKHKBeginnWj and AKHKEndeWj, followed by
        // the string date AKHKDatum at 14.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "AKHKBeginnWj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "AKHKEndeWj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "AKHKDatum" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "BestellDatum" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Bmgl" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "BmglDat" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "BmglNutzungsDauer" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "BmglProzent" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "ErAfaAhkProzLj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "ErAfaLj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "ErhVoll" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "ErlAfaArt" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Festwert" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "FilialNr" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "FreieAfaText" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "GesAbMenge" + this.Dlm;
        // Column 28, which holds the int NutzungsdauerMonate in the data line.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "NutzungsdauerMonate" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "GlAfaBetrag" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "HerArt" + this.Dlm;
        // Column 31. Header names are written unquoted, this one included, while the matching data
        // value is quoted. None of these heading texts holds a semicolon or a quote, so none needs
        // escaping.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "InventarBezeichnung" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Inventarnummer" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "JaAbMenge" + this.Dlm;
        // Column 34; the data line puts the value left by NEU_KontoNummernErweiternKonto here.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "FibuKonto" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Kost1" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Kost2" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "LEinheitBez" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "LEinheitBj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "LEinheitNd" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "LEinheitPreis" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "LEinheitVerbr" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Limit7b" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Menge" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Nachholung" + this.Dlm;
        // From column 45 (NAfaVj) through 59 (StWertWjEnd), most data values are doubles. Only
        // RestBegZeit, SAfaArt, SAfaArtText and SAfaGesProz in this run are strings.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "NAfaVj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "NAfaWjEnd" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "RestBegZeit" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Restwert" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaArt" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaArtText" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaAufgeloeVj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaAufgeVj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaAufzuLj" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaGes" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaGesProz" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SAfaWjEnd" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Schrottwert" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "StWertWjBeg" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "StWertWjEnd" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "UebDegLin" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "WirkGlAfaBetrag" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Rundung" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "LieferantenNr" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Bezugsgroesse1" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Bezugsgroesse2" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Bezugswert1" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Bezugswert2" + this.Dlm;
        // RueckID sits at column 68, apart from RueckUeb and RueckBez at 80 and 81; moving one of
        // them here means moving it in AusgabeInventarstamm too.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "RueckID" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "InventurDatum" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Einheit" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "SerienNr" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "VertragsNr" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Standort" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "NutzungsArt" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "FlurNr" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "Preis" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "NeuGebraucht" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "UstObjekt" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "GeplAhkUeb" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "RueckUeb" + this.Dlm;
        this.AusgabeHeadlines = this.AusgabeHeadlines + "RueckBez" + this.Dlm;
        // Last of the 82 headings. The text now ends in a semicolon and no line break is added, so
        // any newline between the header and the data line has to come from outside this method.
        this.AusgabeHeadlines = this.AusgabeHeadlines + "InvestID" + this.Dlm;

        // Returns the whole accumulated field, so a second call on the same instance yields all 82
        // headings twice, in one unbroken line.
        return this.AusgabeHeadlines;
    }

    /// <summary>
    /// Builds the data line from the property values as they stand at call time. Every property,
    /// including FibuKonto through NEU_KontoNummernErweiternKonto, has to be set before this call
    /// to appear in the output.
    /// </summary>
    public object AusgabeInventarstamm()
    {
        // Same column order as AusgabeInventarstammHeader. Null strings show up as empty columns.
        // Doubles and ints are formatted with the current culture, so a German system writes a
        // decimal comma; a comma never conflicts with the semicolon separator.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Buchungskreis + this.Dlm;
        // A null WgId gives an empty second column, not a missing one, so the line still has 82
        // fields.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.WgId + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Afa_Art + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Afa_ArtText + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Feld4 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Feld5 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Afa_Ausweis + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Afa_BeginnDatum + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Feld8 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Afa_Prozent + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Feld10 + this.Dlm;
        // The double fields are written in their default ToString form with no fixed number of
        // decimals, so 1500.0 appears as 1500.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.AKHKBeginnWj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.AKHKEndeWj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.AKHKDatum + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.BestellDatum + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Bmgl + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.BmglDat + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.BmglNutzungsDauer + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.BmglProzent + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.ErAfaAhkProzLj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.ErAfaLj + this.Dlm;
        // ErhVoll is a double among string neighbours, so it prints 0 when unset, while ErlAfaArt
        // and Festwert print nothing.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.ErhVoll + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.ErlAfaArt + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Festwert + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.FilialNr + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.FreieAfaText + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.GesAbMenge + this.Dlm;
        // Int value, so an unset term prints 0 here, never an empty column.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.NutzungsdauerMonate + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.GlAfaBetrag + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.HerArt + this.Dlm;
        // Wraps the description in quotes and doubles each inner quote, the usual CSV escape. For
        // example, 19" Rack; Gray becomes "19"" Rack; Gray", so its semicolon stays inside one
        // field. The ?? fallback turns null into an empty string before Replace runs, which avoids
        // a NullReferenceException.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + "\"" + (this.InventarBezeichnung ?? "").Replace("\"", "\"\"") + "\"" + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Inventarnummer + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.JaAbMenge + this.Dlm;
        // FibuKonto holds whatever NEU_KontoNummernErweiternKonto set last, or 0 if that method
        // was never called.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.FibuKonto + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Kost1 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Kost2 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.LEinheitBez + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.LEinheitBj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.LEinheitNd + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.LEinheitPreis + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.LEinheitVerbr + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Limit7b + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Menge + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Nachholung + this.Dlm;
        // NAfaVj, NAfaWjEnd, Restwert and the SAfa amounts that follow are doubles, printed in
        // default ToString form, for example 0 when unset and 250,5 for 250.5 on a German system.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.NAfaVj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.NAfaWjEnd + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.RestBegZeit + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Restwert + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaArt + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaArtText + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaAufgeloeVj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaAufgeVj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaAufzuLj + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaGes + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaGesProz + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SAfaWjEnd + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Schrottwert + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.StWertWjBeg + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.StWertWjEnd + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.UebDegLin + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.WirkGlAfaBetrag + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Rundung + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.LieferantenNr + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Bezugsgroesse1 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Bezugsgroesse2 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Bezugswert1 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Bezugswert2 + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.RueckID + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.InventurDatum + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Einheit + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.SerienNr + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.VertragsNr + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Standort + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.NutzungsArt + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.FlurNr + this.Dlm;
        // Preis is the only double among the trailing columns; the string columns around it are
        // copied as set, and null ones become empty.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.Preis + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.NeuGebraucht + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.UstObjekt + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.GeplAhkUeb + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.RueckUeb + this.Dlm;
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.RueckBez + this.Dlm;
        // The record ends with a separator just like the header, so both lines have the same
        // number of fields.
        this.AusgabeWirtschaftsgut = this.AusgabeWirtschaftsgut + this.InvestID + this.Dlm;

        // Returns the accumulated field. On a reused instance it holds earlier records ahead of
        // this one, with the previous record's trailing semicolon followed directly by this
        // record's Buchungskreis value.
        return this.AusgabeWirtschaftsgut;
    }
}
