/*
 * Turns semicolon-separated fixed-asset lines into InventarBewegung records appended to
 * thirdPartyProvidersImport.ListeInventarBewegung, with one method per kind of record. Each method
 * walks the whole list on its own. For each line it parses the fields, maps the account number
 * through kontenrahmen_Alt, normalises the depreciation kind and reads amounts by fixed field
 * position. The addition method writes a "1300" record only for lines with a nonzero field 22 and
 * counts them in faktoren.Anzahl_Inventar_Zugang. The disposal method writes a "4100" record only
 * for lines with a nonzero field 23 and counts them in faktoren.Anzahl_Inventar_Abgang, while the
 * sum method writes an "8000" record for each line it can read. A failing line opens a dialog
 * where OK moves on to the next line and Cancel ends only the current method, leaving the records
 * already added in the list.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        public bool Buchungskreisverwaltung { get; set; } = true;

        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        private Dictionary<string, string> Dict_Lohnkonten = new Dictionary<string, string>();

        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        /// <summary>
        /// Builds one "Zugang plus" movement per line that has a date in field 10 and a nonzero
        /// amount in field 22. The Wirtschaftsgut and Inventarentwicklung objects only hold parsed
        /// values for the current line; the InventarBewegung is the only object that reaches the
        /// shared list.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            // This is a 1-based count of lines that goes into the error dialog. It counts every
            // line, including the ones that are skipped.
            int stringPointer = 0;

            // Each line is treated as a data record. A line whose account or amount fields don't
            // convert, such as a heading row, ends up in the error dialog below.
            foreach (string zeile in listeOriginalAnlagenInventarStamm)
            {
                stringPointer++;

                String[] fields;
                // New objects are created for each line, so no values carry over from one line to
                // the next, even when a line is skipped half-way.
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                // das passiert wenn ein Feld ein String char "Unistrich " enthält, dann darf man kein FieldType.Delimited nehmen, sondern HasFieldsEnclosedInQuotes = true
                // Dann aber gibt es die Exception "Fehler bei der Feststellung des Dateitendes", das passiert wenn die Importdatei z.B. eine CSV - Datei aus Excel ist. Excel exportiert nämlich nur mit Features FieldType.Delimited, nicht mit HasFieldsEnclosedInQuotes = true. 
                // Somit wird jetzt mit dem Weg try .. catch geprüft ob es nur FieldType.Delimited sein kann oder soll. Wenn die Exception auftritt, dann, nicht Programmabbruch sondern Versuch ohne HasFieldsEnclosedInQuotes - Feature, dann geht es meistens.
                try
                {
                    // A single-line StringReader gives TextFieldParser exactly one record, and
                    // ReadFields returns its fields split at ';'. This first attempt honours
                    // double quotes around fields.
                    sr = new StringReader(zeile);
                    TextFieldParser tfp = new TextFieldParser(sr);
                    tfp.Delimiters = new String[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;

                    fields = tfp.ReadFields();
                    tfp.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception ex)
                {
                    // This is the fallback when the quoted parse threw. This parse sits outside
                    // the per-line dialog, so an exception here leaves the method.
                    sr = new StringReader(zeile);
                    TextFieldParser tfp = new TextFieldParser(sr);
                    tfp.Delimiters = new String[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    // With quote handling off, any double quotes stay inside the field text. That
                    // is why every field read below has '"' removed first.
                    tfp.HasFieldsEnclosedInQuotes = false;

                    fields = tfp.ReadFields();
                    tfp.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // Jetzt die Inv - Daten
                try
                {
                    wirtschaftsgut.Buchungskreis = 0;
                    // Field 14 holds the account number and must be an integer once the quotes are
                    // gone. Otherwise Convert throws and the line goes to the dialog.
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(fields[14].Replace("\"", String.Empty));
                    // The account is converted through the old chart of accounts, taking
                    // faktoren.KrWechselAktiv into account. Only the text before the first '.' is
                    // kept. For example, a result of "480.1" becomes 480, and a result without a
                    // dot is kept whole.
                    String[] fibukonto_mit_alpha = Convert.ToString(kontenrahmen_Alt.Konverter_Konto_Sachkonten(Convert.ToString(wirtschaftsgut.FibuKonto), faktoren.KrWechselAktiv)).Split('.');
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(fibukonto_mit_alpha[0]);

                    // This is called with the already converted account number; any value it
                    // returns is not used here.
                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                    // The asset id is field 0 with quotes and slashes removed, so "12/3" becomes
                    // "123". It also becomes the Inventarnummer that the error dialog shows.
                    wirtschaftsgut.WgId = fields[0].Replace("\"", "").Replace("/", String.Empty);
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;
                    // Semicolons are removed from the name, because in quoted mode a field may
                    // contain them.
                    wirtschaftsgut.InventarBezeichnung = fields[2].Replace("\"", "").Replace(";", String.Empty);
                    // Field 19 is the depreciation kind as text. The checks below compare it in
                    // lower case. An empty value or "0" both become "80", and "Lineare AfA"
                    // becomes "1". Any other text is kept unchanged and leaves Afa_ArtText unset.
                    wirtschaftsgut.Afa_Art = fields[19].Replace("\"", "");
                    if (String.IsNullOrEmpty(wirtschaftsgut.Afa_Art)) // Anpassung der AfAArt im Bezug auf die Affin - Ausgabe von TelroVo 
                    {
                        // Im Alteingabebeispiel, war wohl eine 80 die am Häufigsten !
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("0"))
                    {
                        // Im Alteingabebeispiel, war wohl eine 80 die am Häufigsten !
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("gebäude afa"))
                    {
                        // A value of "Gebäude AfA" in any letter case maps here.
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("lineare afa"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("gwg afa"))
                    {
                        wirtschaftsgut.Afa_Art = "8";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }

                    // Field 10 is the acquisition date. The text "00.00.0000" is removed wherever
                    // it occurs, so a zero date becomes empty and the line is skipped. A skipped
                    // line adds nothing and changes no counter.
                    wirtschaftsgut.AKHKDatum = fields[10].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    if (String.IsNullOrEmpty(wirtschaftsgut.AKHKDatum))
                    {
                        continue;
                    }

                    wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(fields[21].Replace("\"", ""));
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(fields[25].Replace("\"", ""));

                    wirtschaftsgut.Afa_BeginnDatum = fields[11].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    // The useful life is years (field 16) times 12 plus months (field 17). For
                    // example, 5 and 6 give 66 months.
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(fields[16].Replace("\"", "")) * 12 + Convert.ToInt32(fields[17].Replace("\"", ""));
                    // Field 22 is the acquisition amount added during the year. It decides whether
                    // this line produces a record at all.
                    inventarentwicklung.Akhk_Zugang = Convert.ToDouble(fields[22].Replace("\"", ""));

                    wirtschaftsgut.StWertWjEnd = Convert.ToDouble(fields[38].Replace("\"", ""));
                    wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(fields[30].Replace("\"", ""));

                    // This reads the same field 22 again, so Afa_Zugang ends up equal to
                    // Akhk_Zugang.
                    double aAfaZugang = Convert.ToDouble(fields[22].Replace("\"", ""));
                    // Lines with no addition are dropped here, before anything is written to the
                    // list or counters.
                    if (inventarentwicklung.Akhk_Zugang == 0)
                    {
                        // erspart hier uns das Einlesen irrsinnig vieler unnöten Datensätze
                        continue;
                    }
                    inventarentwicklung.Afa_Zugang = aAfaZugang;
                    wirtschaftsgut.NAfaVj = 0;

                    // The movement takes the converted account and the cleaned name. Its date is
                    // the acquisition date, so it is never empty at this point.
                    inventarBewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarBewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = wirtschaftsgut.AKHKDatum;
                    inventarBewegung.BewegArtNr = "1300";
                    // The stored text includes literal double quotes as part of the value.
                    inventarBewegung.BewegArtText = "\"Zugang plus\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "e";
                    // An addition carries no residual value and no depreciation, so StWert is "0"
                    // and NAfa is 0.
                    inventarBewegung.StWert = "0";
                    // ToString uses the current culture. For example, 1234.5 becomes "1234,5"
                    // under a German culture.
                    inventarBewegung.AhkBetrag = inventarentwicklung.Akhk_Zugang.ToString();
                    inventarBewegung.NAfa = 0;

                    // A zero amount already returned earlier, so this holds for every line that
                    // gets this far. It keeps the add and the counter update together.
                    if (inventarentwicklung.Akhk_Zugang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                    }

                }
                catch (Exception ex)
                {
                    // The dialog names the asset, the 1-based line and the exception message. If
                    // the failure happened before the id was read, the asset number is empty. OK
                    // continues with the next line. Cancel returns from the method, and movements
                    // added for earlier lines stay in the list.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "in Zeile: " + stringPointer.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Builds one "Vollabgang" movement per line that has a date in field 10 and a nonzero
        /// disposal amount in field 23. The depreciation and residual value are derived from the
        /// start-of-year figures and the year's depreciation in field 27.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            int stringPointer = 0;

            foreach (string zeile in listeOriginalAnlagenInventarStamm)
            {
                stringPointer++;

                String[] fields;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                // das passiert wenn ein Feld ein String char "Unistrich " enthält, dann darf man kein FieldType.Delimited nehmen, sondern HasFieldsEnclosedInQuotes = true
                // Dann aber gibt es die Exception "Fehler bei der Feststellung des Dateitendes", das passiert wenn die Importdatei z.B. eine CSV - Datei aus Excel ist. Excel exportiert nämlich nur mit Features FieldType.Delimited, nicht mit HasFieldsEnclosedInQuotes = true. 
                // Somit wird jetzt mit dem Weg try .. catch geprüft ob es nur FieldType.Delimited sein kann oder soll. Wenn die Exception auftritt, dann, nicht Programmabbruch sondern Versuch ohne HasFieldsEnclosedInQuotes - Feature, dann geht es meistens.
                try
                {
                    // This is the same two-step parse as for additions. The quoted parse is tried
                    // first, and the unquoted parse runs when it throws.
                    sr = new StringReader(zeile);
                    TextFieldParser tfp = new TextFieldParser(sr);
                    tfp.Delimiters = new String[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;

                    fields = tfp.ReadFields();
                    tfp.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception ex)
                {
                    // An exception in this fallback parse is not caught by the per-line dialog and
                    // leaves the method.
                    sr = new StringReader(zeile);
                    TextFieldParser tfp = new TextFieldParser(sr);
                    tfp.Delimiters = new String[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;

                    fields = tfp.ReadFields();
                    tfp.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // Jetzt die Inv - Daten
                try
                {
                    wirtschaftsgut.Buchungskreis = 0;
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(fields[14].Replace("\"", String.Empty));
                    String[] fibukonto_mit_alpha = Convert.ToString(kontenrahmen_Alt.Konverter_Konto_Sachkonten(Convert.ToString(wirtschaftsgut.FibuKonto), faktoren.KrWechselAktiv)).Split('.');
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(fibukonto_mit_alpha[0]);

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    wirtschaftsgut.WgId = fields[0].Replace("\"", "").Replace("/", String.Empty);
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;
                    wirtschaftsgut.InventarBezeichnung = fields[2].Replace("\"", "").Replace(";", String.Empty);
                    wirtschaftsgut.Afa_Art = fields[19].Replace("\"", "");
                    if (String.IsNullOrEmpty(wirtschaftsgut.Afa_Art)) // Anpassung der AfAArt im Bezug auf die Affin - Ausgabe von TelroVo 
                    {
                        // Im Alteingabebeispiel, war wohl eine 80 die am Häufigsten !
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("0"))
                    {
                        // Im Alteingabebeispiel, war wohl eine 80 die am Häufigsten !
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("gebäude afa"))
                    {
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("lineare afa"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("gwg afa"))
                    {
                        wirtschaftsgut.Afa_Art = "8";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }

                    // A zero or missing acquisition date skips the line before any amount is read.
                    wirtschaftsgut.AKHKDatum = fields[10].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    if (String.IsNullOrEmpty(wirtschaftsgut.AKHKDatum))
                    {
                        continue;
                    }

                    wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(fields[21].Replace("\"", ""));
                    wirtschaftsgut.Afa_BeginnDatum = fields[11].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(fields[16].Replace("\"", "")) * 12 + Convert.ToInt32(fields[17].Replace("\"", ""));

                    // Field 26 is parsed here but replaced further down by AKHKBeginnWj minus
                    // StWertWjBeg. Field 26 still has to be numeric, though, or the line goes to
                    // the dialog.
                    wirtschaftsgut.NAfaVj = Convert.ToDouble(fields[26].Replace("\"", ""));
                    // Field 27 is the depreciation of the current year. The derived values below
                    // are all built from it.
                    double aAfaZugang = Convert.ToDouble(fields[27].Replace("\"", ""));

                    // In a full disposal nothing remains at year end, so the end-of-year cost and
                    // residual value are set to 0.
                    wirtschaftsgut.AKHKEndeWj = 0;
                    // Field 23 is the disposed acquisition cost. Field 34 is the residual value at
                    // the start of the year.
                    inventarentwicklung.Akhk_Abgang = Convert.ToDouble(fields[23].Replace("\"", ""));
                    wirtschaftsgut.StWertWjBeg = Convert.ToDouble(fields[34].Replace("\"", ""));
                    wirtschaftsgut.StWertWjEnd = 0;

                    // Lines without a disposal produce no record and leave the counter unchanged.
                    if (inventarentwicklung.Akhk_Abgang == 0)
                    {
                        // erspart hier uns das Einlesen irrsinnig vieler unnöten Datensätze
                        continue;
                    }

                    // This re-reads field 10, the same source as AKHKDatum. The check below
                    // therefore cannot skip a line that the earlier date check let through.
                    inventarBewegung.BewegDatum = fields[10].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    if (String.IsNullOrEmpty(inventarBewegung.BewegDatum))
                    {
                        continue;
                    }

                    inventarentwicklung.Afa_Zugang = aAfaZugang;
                    inventarentwicklung.Buchwert_Zugang = aAfaZugang;
                    inventarentwicklung.Buchwert_Afa = 0;
                    // Worked example: AKHKBeginnWj 10000, StWertWjBeg 4000 and aAfaZugang 500 give
                    // Buchwert_Abgang 3500, NAfaWjEnd and NAfa 6500, and NAfaVj 6000.
                    inventarentwicklung.Buchwert_Abgang = wirtschaftsgut.StWertWjBeg - aAfaZugang;
                    wirtschaftsgut.NAfaWjEnd = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg + aAfaZugang;
                    inventarBewegung.NAfa = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg + aAfaZugang;
                    inventarentwicklung.Afa_Abgang = wirtschaftsgut.NAfaWjEnd;
                    // This overwrites the value read from field 26 with the depreciation
                    // accumulated before this year.
                    wirtschaftsgut.NAfaVj = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg;

                    inventarBewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarBewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = inventarBewegung.BewegDatum;
                    // The type is 4100. The date is the one from field 10 checked above.
                    inventarBewegung.BewegArtNr = "4100";
                    inventarBewegung.BewegArtText = "\"Vollabgang\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "e";
                    // The residual value written is the start-of-year value minus this year's
                    // depreciation, for example 4000 - 500 = "3500". It is formatted with the
                    // current culture.
                    inventarBewegung.StWert = Convert.ToString(wirtschaftsgut.StWertWjBeg - aAfaZugang);
                    inventarBewegung.AhkBetrag = inventarentwicklung.Akhk_Abgang.ToString();

                    // This is always true here because a zero disposal returned earlier. It keeps
                    // the add and the counter update together.
                    if (inventarentwicklung.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                    }

                }
                catch (Exception ex)
                {
                    // This works like the addition dialog, with its own title. Cancel ends only
                    // the disposal pass.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "in Zeile: " + stringPointer.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Writes one "8000" summary movement for each line that has a date and numeric fields.
        /// Unlike the other two passes, no amount test filters the lines, and no counter on
        /// faktoren is changed.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            int stringPointer = 0;
            foreach (string zeile in listeOriginalAnlagenInventarStamm)
            {
                stringPointer++;

                // das passiert wenn ein Feld ein String char "Unistrich " enthält, dann darf man kein FieldType.Delimited nehmen, sondern HasFieldsEnclosedInQuotes = true
                // Dann aber gibt es die Exception "Fehler bei der Feststellung des Dateitendes", das passiert wenn die Importdatei z.B. eine CSV - Datei aus Excel ist. Excel exportiert nämlich nur mit Features FieldType.Delimited, nicht mit HasFieldsEnclosedInQuotes = true. 
                // Somit wird jetzt mit dem Weg try .. catch geprüft ob es nur FieldType.Delimited sein kann oder soll. Wenn die Exception auftritt, dann, nicht Programmabbruch sondern Versuch ohne HasFieldsEnclosedInQuotes - Feature, dann geht es meistens.

                String[] fields;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();
                try
                {
                    // The quoted parse is tried first. The unquoted parse below runs only if it
                    // throws, and an exception there is not caught by the per-line dialog.
                    sr = new StringReader(zeile);
                    TextFieldParser tfp = new TextFieldParser(sr);
                    tfp.Delimiters = new String[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;

                    fields = tfp.ReadFields();
                    tfp.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception ex)
                {
                    sr = new StringReader(zeile);
                    TextFieldParser tfp = new TextFieldParser(sr);
                    tfp.Delimiters = new String[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;

                    fields = tfp.ReadFields();
                    tfp.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // Jetzt die Inv - Daten
                try
                {
                    wirtschaftsgut.Buchungskreis = 0;
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(fields[14].Replace("\"", String.Empty));
                    String[] fibukonto_mit_alpha = Convert.ToString(kontenrahmen_Alt.Konverter_Konto_Sachkonten(Convert.ToString(wirtschaftsgut.FibuKonto), faktoren.KrWechselAktiv)).Split('.');
                    wirtschaftsgut.FibuKonto = Convert.ToInt64(fibukonto_mit_alpha[0]);

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);
                    wirtschaftsgut.WgId = fields[0].Replace("\"", "").Replace("/", String.Empty);
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;
                    wirtschaftsgut.InventarBezeichnung = fields[2].Replace("\"", "").Replace(";", String.Empty);
                    wirtschaftsgut.Afa_Art = fields[19].Replace("\"", "");
                    if (String.IsNullOrEmpty(wirtschaftsgut.Afa_Art)) // Anpassung der AfAArt im Bezug auf die Affin - Ausgabe von TelroVo 
                    {
                        // Im Alteingabebeispiel, war wohl eine 80 die am Häufigsten !
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("0"))
                    {
                        // Im Alteingabebeispiel, war wohl eine 80 die am Häufigsten !
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("gebäude afa"))
                    {
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("lineare afa"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.ToLower().Equals("gwg afa"))
                    {
                        wirtschaftsgut.Afa_Art = "8";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }

                    // Only a missing or zero acquisition date skips a line in this pass.
                    wirtschaftsgut.AKHKDatum = fields[10].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    if (String.IsNullOrEmpty(wirtschaftsgut.AKHKDatum))
                    {
                        continue;
                    }

                    // This pass reads every amount field the other two use. A non-numeric value in
                    // any of them sends the line to the dialog.
                    wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(fields[21].Replace("\"", ""));
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(fields[25].Replace("\"", ""));
                    wirtschaftsgut.Afa_BeginnDatum = fields[11].Replace("\"", "").Replace("00.00.0000", String.Empty);
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(fields[16].Replace("\"", "")) * 12 + Convert.ToInt32(fields[17].Replace("\"", ""));
                    wirtschaftsgut.NAfaVj = Convert.ToDouble(fields[26].Replace("\"", ""));

                    double aAfaZugang = Convert.ToDouble(fields[27].Replace("\"", ""));
                    inventarentwicklung.Akhk_Zugang = Convert.ToDouble(fields[22].Replace("\"", ""));
                    inventarentwicklung.Akhk_Abgang = Convert.ToDouble(fields[23].Replace("\"", ""));

                    // Field 34 is the residual value at the start of the year, field 38 the one at
                    // the end, and field 30 the accumulated depreciation at year end.
                    wirtschaftsgut.StWertWjBeg = Convert.ToDouble(fields[34].Replace("\"", ""));
                    wirtschaftsgut.StWertWjEnd = Convert.ToDouble(fields[38].Replace("\"", ""));
                    wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(fields[30].Replace("\"", ""));

                    inventarentwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarentwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;
                    inventarentwicklung.Afa_Zugang = aAfaZugang;

                    // The type and text are set here. The residual value starts as the
                    // start-of-year value and may be replaced with "0" below.
                    inventarBewegung.BewegArtNr = "8000";
                    inventarBewegung.BewegArtText = "\"Summe\"";
                    inventarBewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();

                    // A line with no acquisition cost at the start of the year carries no residual
                    // value. For example, StWertWjBeg 4000 with AKHKBeginnWj 0 gives "0".
                    if (Convert.ToDouble(wirtschaftsgut.AKHKBeginnWj) == 0)
                    {
                        inventarBewegung.StWert = "0";
                    }

                    // The summary carries the year-end acquisition cost and the year-end
                    // accumulated depreciation, with no special depreciation.
                    inventarBewegung.AhkBetrag = wirtschaftsgut.AKHKEndeWj.ToString();
                    inventarBewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                    inventarBewegung.SAfa = 0;

                    // A line with any disposal this year gets residual value "0". Otherwise
                    // AKHKBeginnWj 10000 with StWertWjBeg 4000 keeps "4000".
                    if (inventarentwicklung.Akhk_Abgang != 0)
                    {
                        inventarBewegung.StWert = "0";
                    }

                    inventarBewegung.FoerderErst = String.Empty;
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = wirtschaftsgut.WgId;
                    inventarBewegung.BewegKey = "1";
                    // The summary is dated at the end of the fiscal year from faktoren, not at the
                    // asset's own date. KzIntExt is "i" here, where the other two passes use "e".
                    // KontoNrNeu and BuchTxt are not set on this record.
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;

                    inventarBewegung.BewegArtNr = inventarBewegung.BewegArtNr;
                    inventarBewegung.BewegArtText = inventarBewegung.BewegArtText;
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";

                    // This is added without a condition, so every line that got this far appears
                    // once in the list, even when all its amounts are zero.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception ex)
                {
                    // This works like the other dialogs. Cancel ends only the summary pass, and
                    // the summaries already added stay in the list.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine + "in Zeile: " + stringPointer.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }
    }
}
