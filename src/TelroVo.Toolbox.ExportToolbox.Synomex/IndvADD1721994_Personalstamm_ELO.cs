/*
 * Turns one employee record of 27 string properties into delimited text: AusgabeHeader builds a
 * header line and AusgabeAddison builds the matching data line, each with 26 columns in the same
 * order. Both use the delimiter supplied by the Faktoren argument. Both methods append to a field
 * of the instance rather than to a fresh local string, so each instance is meant to produce one
 * header or one data line. ExportName returns a fixed label for this export.
 */
using System;
using System.Data.Common;
using System.Windows.Forms;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One instance holds one employee's values, set through the properties before AusgabeAddison
    /// is called.
    /// </summary>
    class IndvADD1721994_Personalstamm_ELO : IDataItem
    {
        /// <summary>
        /// Keeps what AusgabeHeader has built so far; it is never cleared, so a second
        /// AusgabeHeader call on the same instance returns all 26 column names twice in a row.
        /// </summary>
        private String AusgabeHeadlines = "";
        /// <summary>
        /// Keeps what AusgabeAddison has built; it is never cleared either, so repeated calls on
        /// one instance chain the same data line again after the first.
        /// </summary>
        private String AusgabeDaten = "";

        public string Mandant { get; set; }
        public string Exportdatum { get; set; }
        public string PersNummer { get; set; }
        public string NameVorname { get; set; }
        public string GebName { get; set; }
        public string GebDatum { get; set; }
        public string Geschlecht { get; set; }
        public string Strasse { get; set; }
        public string PLZ { get; set; }
        public string Ort { get; set; }
        public string TelefonNummer { get; set; }
        public string MobiltelefonNummer { get; set; }
        public string EmailAdresse { get; set; }
        public string StammkstBez { get; set; }
        public string Staatsangeh { get; set; }
        public string Eintritt { get; set; }
        public string Austritt { get; set; }
        public string KVKasseBez { get; set; }
        public string Steuerklasse0Bis6 { get; set; }
        public string Konfession { get; set; }
        public string KonfessionEG { get; set; }
        public string AnzKiFreibetr { get; set; }
        public string STIDNR { get; set; }
        public string StFreibetrMon { get; set; }
        public string StFreibetrJhr { get; set; }
        public string SchBePersgruppe { get; set; }
        /// <summary>
        /// PersID has no column in either AusgabeHeader or AusgabeAddison, so whatever value it
        /// holds never reaches the output.
        /// </summary>
        public string PersID { get; set; }

        /// <summary>
        /// Writes the column names bare, without the quotes that AusgabeAddison puts around each
        /// value. Every name, the last one included, is followed by the delimiter, so the line ends
        /// with a trailing delimiter and carries no line break.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            // The order of these lines must match the order in AusgabeAddison column for column;
            // moving or adding a name here without doing the same there would shift every later
            // value under the wrong heading.
            AusgabeHeadlines = AusgabeHeadlines + "Mandant" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Exportdatum" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "PersNummer" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "NameVorname" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "GebName" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "GebDatum" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Geschlecht" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Strasse" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "PLZ" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Ort" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "TelefonNummer" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "MobiltelefonNummer" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "EmailAdresse" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "StammkstBez" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Staatsangeh" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Eintritt" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Austritt" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "KVKasseBez" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Steuerklasse0Bis6" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Konfession" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "KonfessionEG" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "AnzKiFreibetr" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "STIDNR" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "StFreibetrMon" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "StFreibetrJhr" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "SchBePersgruppe" + faktoren.Delimiter;

            return AusgabeHeadlines;
        }

        /// <summary>
        /// Wraps each value in double quotes and follows it with the delimiter, giving 26 quoted
        /// fields with a trailing delimiter. A property left null is concatenated as an empty
        /// string, so it yields an empty quoted field rather than an exception. For example, with
        /// delimiter ";" and Mandant "01", the line begins "01"; followed by the quoted Exportdatum
        /// value.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            // Quote characters inside a value are copied unchanged, between the surrounding
            // quotes.
            AusgabeDaten = AusgabeDaten + "\"" + Mandant + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Exportdatum + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + PersNummer + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + NameVorname + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + GebName + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + GebDatum + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Geschlecht + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Strasse + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + PLZ + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Ort + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + TelefonNummer + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + MobiltelefonNummer + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + EmailAdresse + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + StammkstBez + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Staatsangeh + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Eintritt + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Austritt + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + KVKasseBez + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Steuerklasse0Bis6 + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + Konfession + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + KonfessionEG + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + AnzKiFreibetr + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + STIDNR + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + StFreibetrMon + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + "\"" + StFreibetrJhr + "\"" + faktoren.Delimiter;
            // SchBePersgruppe is the last column, and its position matches the last header name
            // written in AusgabeHeader.
            AusgabeDaten = AusgabeDaten + "\"" + SchBePersgruppe + "\"" + faktoren.Delimiter;

            return AusgabeDaten;
        }

        /// <summary>
        /// Returns the same constant string on every call, whatever the property values are.
        /// </summary>
        public string ExportName()
        {
            return "_1721994_ELO_Personal";
        }
    }
}
