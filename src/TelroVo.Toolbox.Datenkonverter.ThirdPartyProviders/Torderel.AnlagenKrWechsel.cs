/*
 * Rewrites semicolon-separated asset-accounting files for the Torderel provider. Two methods read
 * an import file line by line, convert one account column through the old chart of accounts and
 * the Faktoren settings, and write the result to a fixed file name in the export folder. A third
 * method replaces the client number in the first line of a client data file. Lines are parsed with
 * TextFieldParser, first with quote handling and, if that throws, again without it. Output lines
 * keep the first field bare, wrap every later field in double quotes, and are written in code page
 * 1252.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class Torderel : IThirdPartyProvider
    {
        #region Properties

        public bool Automatically { get; set; } = true;
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Zeigt an, dass dieser Anbieter die Buchungskreisverwaltung 
        /// voll oder gar nicht unterstützt.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; } = true;
        /// <summary>
        /// Used only for reading the input files; every output file is written with code page 1252
        /// directly, so changing this property does not change what is written.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #endregion

        #region Constructor
        public Torderel()
        {
        }
        #endregion

        #region Privat member
  
        // Verdichtungsposten
        private Dictionary<string, string> Dict_Verdichtung =
            new Dictionary<string, string>();
        
        // Sachkontenart
        private Dictionary<string, string> Dict_Kontenart =
            new Dictionary<string, string>();

        // Steuerkonten (alle)
        private Dictionary<string, bool> Dict_Steuerkonten =
            new Dictionary<string, bool>();

        // Steuerkonten (EU)
        private Dictionary<string, bool> Dict_Steuerkonten_EU =
            new Dictionary<string, bool>();

        // Steuerkonten (EU Lieferung)
        private Dictionary<string, bool> Dict_Steuerkonten_EU_Lieferung =
            new Dictionary<string, bool>();

        // Sachkonten (EU)
        private Dictionary<string, bool> Dict_Sachkonten_EU =
            new Dictionary<string, bool>();
        #endregion

        #region Methoden

        /// <summary>
        /// Converts the account number in field index 1 of each line of PathAnlagImport and writes
        /// Inventarentwicklung.csv into PathAnlagenbuchhaltungExport. Any non-empty line with fewer
        /// than two fields throws IndexOutOfRangeException, and no file is written.
        /// </summary>
        private void AnlagKrWechselInventarentwicklung(string PathAnlagenbuchhaltungExport, 
                                                       string PathAnlagImport, 
                                                       Faktoren faktoren, 
                                                       Kontenrahmen kontenrahmen_Alt)
        {
            string[] a;

            List<string> liste_anlagenstamm = new List<string>();
            List<string> liste_anlagenstamm_neu = new List<string>();
            StringReader reader;
            // A single instance is reused for every line; only KONTO is set, and it is overwritten
            // on each pass.
            Sachkonto sachkonto = new Sachkonto();
            
            // The whole file is read into memory, decoded with the encoding property rather than a
            // fixed code page.
            liste_anlagenstamm = File.ReadAllLines(PathAnlagImport, encoding).ToList();
            for (int o = 0; o < liste_anlagenstamm.Count; o++)
            {
                // The first attempt honours quoted fields; any exception from it falls through to
                // the catch, which re-parses the same line with quotes treated as plain text.
                try
                {
                    reader = new StringReader(liste_anlagenstamm[o]);
                    using (TextFieldParser anlagenstammParser =
                        new TextFieldParser(reader))
                    {
                        anlagenstammParser.Delimiters = new string[] { ";" };
                        anlagenstammParser.TextFieldType = FieldType.Delimited;
                        anlagenstammParser.HasFieldsEnclosedInQuotes = true;
                        // ReadFields returns null for an empty line, which is passed over below.
                        a = anlagenstammParser.ReadFields()!;
                    }
                                      
                    reader.Dispose();
                    reader = null;
                }
                catch (Exception)
                {
                    reader = new StringReader(liste_anlagenstamm[o]);
                    using (TextFieldParser anlagenstammParser =
                        new TextFieldParser(reader))
                    {
                        anlagenstammParser.Delimiters = new string[] { ";" };
                        anlagenstammParser.TextFieldType = FieldType.Delimited;
                        anlagenstammParser.HasFieldsEnclosedInQuotes = false;
                        // If this second parse also throws, the exception leaves the method, and
                        // the output file is not written.
                        a = anlagenstammParser.ReadFields()!;
                    }
                    reader.Dispose();
                    reader = null;
                }

                // Skipped lines are not copied to the output, so the output can have fewer lines
                // than the input.
                if (a == null)
                    continue;

                string tempKonto = a[1].Replace("\"", "");

                // The converter receives the account with its quotes stripped, together with the
                // chart-change flag; its result is turned into a string before further handling.
                string newKonto = kontenrahmen_Alt.Konverter_Konto_Sachkonten(tempKonto,faktoren.KrWechselAktiv).ToString();

                // old work around
                string[] tempstringSplit = newKonto.Split('.');
                // Only the part before the first dot is kept, so "4711.00" becomes "4711".
                if (tempstringSplit.Length > 1)
                {
                    newKonto = tempstringSplit[0];
                }
                
                // store new value in object
                sachkonto.KONTO = newKonto;

                // Scaling applies only when no chart change is active, the multiplier is above 1
                // and the account is not empty. For example, "1200" with multiplier 10 becomes
                // "12000". A non-numeric account makes Convert.ToInt64 throw FormatException.
                if (!faktoren.KrWechselAktiv && faktoren.Multiplikator_Sachkonten > 1 && !String.IsNullOrEmpty(sachkonto.KONTO))
                {
                    // Konto umrechnen
                    sachkonto.KONTO = (Convert.ToInt64(sachkonto.KONTO) * faktoren.Multiplikator_Sachkonten).ToString();
                }

                // Konto in das Array schreiben
                a[1] = sachkonto.KONTO;

                // Fields are joined with the first one left bare and each later one quoted, so the
                // fields A, 1200 and X become A;"1200";"X". The original quoting of the first
                // field is not restored.
                var umwandlung = a.Aggregate((current, next) => current + ";\"" + next + "\"");
                liste_anlagenstamm_neu.Add(umwandlung);
            }

            // Any existing Inventarentwicklung.csv in the export folder is replaced.
            File.WriteAllLines(Path.Combine(PathAnlagenbuchhaltungExport, "Inventarentwicklung.csv"), liste_anlagenstamm_neu,Encoding.GetEncoding(1252));

        }
        /// <summary>
        /// Works in the same steps as AnlagKrWechselInventarentwicklung, but the account sits in
        /// field index 33 and the result goes to InventarStamm.csv. Any non-empty line with fewer
        /// than 34 fields throws IndexOutOfRangeException.
        /// </summary>
        private void AnlagKrWechselInventarstamm(string PathAnlagenbuchhaltungExport, string PathAnlagImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            string[] a;

            List<string> liste_anlagenstamm = new List<string>();
            List<string> liste_anlagenstamm_neu = new List<string>();
            StringReader reader;
            Sachkonto sachkonto = new Sachkonto();

            liste_anlagenstamm = File.ReadAllLines(PathAnlagImport, encoding).ToList();
            for (int o = 0; o < liste_anlagenstamm.Count; o++)
            {
                try
                {
                    reader = new StringReader(liste_anlagenstamm[o]);
                    using (TextFieldParser anlagenstammParser =
                        new TextFieldParser(reader))
                    {
                        anlagenstammParser.Delimiters = new string[] { ";" };
                        anlagenstammParser.TextFieldType = FieldType.Delimited;
                        anlagenstammParser.HasFieldsEnclosedInQuotes = true;
                        a = anlagenstammParser.ReadFields()!;
                    }

                    reader.Dispose();
                    reader = null;
                }
                catch (Exception)
                {
                    reader = new StringReader(liste_anlagenstamm[o]);
                    using (TextFieldParser anlagenstammParser =
                        new TextFieldParser(reader))
                    {
                        anlagenstammParser.Delimiters = new string[] { ";" };
                        anlagenstammParser.TextFieldType = FieldType.Delimited;
                        anlagenstammParser.HasFieldsEnclosedInQuotes = false;
                        a = anlagenstammParser.ReadFields()!;
                    }
                    reader.Dispose();
                    reader = null;
                }

                if (a == null)
                    continue;

                // Field index 33 holds the account here; its quotes are removed before conversion.
                string tempKonto = a[33].Replace("\"", "");

                string newKonto = kontenrahmen_Alt.Konverter_Konto_Sachkonten(tempKonto, faktoren.KrWechselAktiv).ToString();

                // work around
                string[] tempstringSplit = newKonto.Split('.');
                // As in the other method, anything from the first dot onward is dropped, so
                // "4711.0" becomes "4711".
                if (tempstringSplit.Length > 1)
                {
                    newKonto = tempstringSplit[0];
                }

                // Objekt schreiben
                sachkonto.KONTO = newKonto;

                // The same scaling rule applies: only without an active chart change, with a
                // multiplier above 1 and a non-empty account.
                if (!faktoren.KrWechselAktiv && faktoren.Multiplikator_Sachkonten > 1 && !String.IsNullOrEmpty(sachkonto.KONTO))
                {
                    // Konto umrechnen
                    sachkonto.KONTO = (Convert.ToInt64(sachkonto.KONTO) * faktoren.Multiplikator_Sachkonten).ToString();
                }

                // Konto in das Array schreiben
                a[33] = sachkonto.KONTO;

                // The same join is used: the first field is bare and the remaining fields are each
                // wrapped in double quotes.
                var umwandlung = a.Aggregate((current, next) => current + ";\"" + next + "\"");                
                liste_anlagenstamm_neu.Add(umwandlung);
            }

            // Any existing InventarStamm.csv in the export folder is replaced.
            File.WriteAllLines(Path.Combine(PathAnlagenbuchhaltungExport, "InventarStamm.csv"),liste_anlagenstamm_neu, Encoding.GetEncoding(1252));
        }
        /// <summary>
        /// Only the target "akte" is handled, compared without regard to case. For any other target
        /// the method does nothing. A null ZalvoVo throws.
        /// </summary>
        private void AnlagMandantennummerAendern(string PathMandantenDaten, Faktoren faktoren)
        {
            // Es muss die mandantendaten.csv in rebuild überschrieben werden
            if (faktoren.ZalvoVo.ToLower() == "akte")
            {
                StringReader reader;
                List<string> liste_mandantendaten = new List<string>();

                // The target folder is built from the conversion export path, the advisor number,
                // the old client number, the literal "ANL" and Wj_Beginn with its dots removed.
                // The file is read from PathMandantenDaten but written into this folder.
                string rebuildPfad = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt, "ANL", faktoren.Wj_Beginn.Replace(".", ""));
                string[] mandantendaten;
                liste_mandantendaten= File.ReadAllLines(PathMandantenDaten, encoding).ToList();

                try
                {
                    // Only the first line is parsed; an empty file makes the index throw
                    // ArgumentOutOfRangeException.
                    reader = new StringReader(liste_mandantendaten[0]);
                    using (TextFieldParser mandantendatenparser =
                        new TextFieldParser(reader))
                    {
                        mandantendatenparser.Delimiters = new string[] { ";" };
                        mandantendatenparser.TextFieldType = FieldType.Delimited;
                        mandantendatenparser.HasFieldsEnclosedInQuotes = true;
                        mandantendaten = mandantendatenparser.ReadFields()!;
                    }

                    reader.Dispose();
                    reader = null;
                }
                catch (Exception)
                {
                    reader = new StringReader(liste_mandantendaten[0]);
                    using (TextFieldParser mandantendatenparser =
                        new TextFieldParser(reader))
                    {
                        mandantendatenparser.Delimiters = new string[] { ";" };
                        mandantendatenparser.TextFieldType = FieldType.Delimited;
                        mandantendatenparser.HasFieldsEnclosedInQuotes = false;
                        mandantendaten = mandantendatenparser.ReadFields()!;
                    }
                    reader.Dispose();
                    reader = null;
                }

                // Field index 1 holds the client number. If the first line is empty, ReadFields
                // returns null and this access throws NullReferenceException.
                string tempMandant = mandantendaten[1].Replace("\"", "");

                // A new number of 0 or less keeps the existing value, still with its quotes
                // stripped.
                if (faktoren.Mandant_Nummer_Neu > 0)
                {
                    tempMandant = faktoren.Mandant_Nummer_Neu.ToString();
                }

                mandantendaten[1] = tempMandant;

                // work around
                var umwandlung = mandantendaten.Aggregate((current, next) => current + ";\"" + next + "\"");
                
                // Liste durch die umgewandelte Zeile ersetzen
                liste_mandantendaten.Clear();
                // The written file holds only this rebuilt first line; any further lines of the
                // input are not carried over.
                liste_mandantendaten.Add(umwandlung);
                
                // Schreiben der Datei
                File.WriteAllLines(Path.Combine(rebuildPfad,"mandantendaten.csv"), liste_mandantendaten,Encoding.GetEncoding(1252));
            }
        }

        #endregion
    }
}
