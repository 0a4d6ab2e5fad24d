/*
 * Reads exported text files from an import folder and turns their lines into account master
 * records and balance records for Sachkonten, Debitoren and Kreditoren, appending them to the
 * lists of a shared ThirdPartyProvidersImport object. DatenEinlesen picks files by name, loads
 * each selected one fully into memory, then calls six processing methods in a fixed order. Each
 * processing method parses one line at a time with TextFieldParser, copies fixed column positions
 * into a new record, and maps the old account number through KrUmleitungImport. Per-line failures
 * go to the record's ErrorResult. At the end each method replaces its target list with a copy
 * sorted numerically by KONTO. Faktoren supplies the folder, the selection flags, MandantNeu,
 * WjBeginn and the limits and multipliers used on account numbers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Has no fields of its own, so every piece of state arrives through method parameters and
    /// leaves through the lists on ThirdPartyProvidersImport.
    /// </summary>
    class NavisionVorjahr: IThirdPartyProvider
    {
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string PathZeitraum)
        {
            var ArtikelstammErgebnis = new List<Mandantenstamm>();
            var wirtschaftsjahr = new List<string>();
            var ergebnisEinzelMandant = new Mandantenstamm();

            return ArtikelstammErgebnis;
        }

        /// <summary>
        /// Entry point of the import: gathers the raw lines of up to six files first and only then
        /// processes them, so a locked file stops the run before any record has been built.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, 
            Faktoren faktoren, KrUmleitungImport krUmleitungImport, SkipKontenImport skipKontenImport)
        {
            // All six lists start empty, so a file that is missing or whose check box is off still
            // reaches its processing method, whose loop then does not run because Count - 1 is
            // negative.
            var ListeOriginalSachkonten = new List<string>();
            var ListeOriginalDebitoren = new List<string>();
            var ListeOriginalKreditoren = new List<string>();
            var ListeOriginalSaldenlisteSachkonten = new List<string>();
            var ListeOriginalSaldenlisteDebitoren = new List<string>();
            var ListeOriginalSaldenlisteKreditoren = new List<string>();

            // Searches subfolders too. If several files match the same name pattern, the list
            // keeps the lines of whichever file is enumerated last.
            foreach (var file in Directory.EnumerateFiles(faktoren.PathImport, "*.csv", System.IO.SearchOption.AllDirectories))
            {

                var myFile = new FileInfo(file);

                string filepath;
                string filepath2;
                string filepath3;
                string filepath4;
                string filepath5;
                string filepath6;

                var name = myFile.Name;

                // Contains is an ordinal, case-sensitive test on the file name, so a file named
                // with other letter case is not picked up by any branch.
                if (name.Contains("stammdatenliste debitor.csv"))
                {
                    if (faktoren.ChkDebitoren)
                    {
                        filepath2 = myFile.ToString();

                        try
                        {
                            // Encoding.Default reads the file with the system's ANSI code page on
                            // .NET Framework, so umlauts in these exports depend on that setting.
                            ListeOriginalDebitoren = File.ReadAllLines(filepath2, System.Text.Encoding.Default).ToList();

                        }
                        catch (Exception mye)
                        {
                            // The message asks the user to close the file, and then the exception
                            // is rethrown, so the whole import stops here.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }
                    }
                }
                else if (name.Contains("stammdatenliste kreditor.csv"))
                {
                    if (faktoren.ChkKreditoren)
                    {
                        filepath3 = myFile.ToString();

                        try
                        {
                            ListeOriginalKreditoren = File.ReadAllLines(filepath3, System.Text.Encoding.Default).ToList();
                        }
                        catch (Exception mye)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }
                    }
                }
                else if (name.Contains("stammdatenliste sachkonten.csv"))
                {
                    if (faktoren.ChkSachkonten)
                    {
                        filepath = myFile.ToString();
                        try
                        {
                            ListeOriginalSachkonten = File.ReadAllLines(filepath, System.Text.Encoding.Default).ToList();
                        }
                        catch (Exception mye)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }
                    }
                }
                else if (name.Contains("sach-sal.csv"))
                {
                    // The three Saldenlisten files share the single ChkSaldenlisten flag, so they
                    // are always selected or skipped together.
                    if (faktoren.ChkSaldenlisten)
                    {
                        filepath4 = myFile.ToString();

                        try
                        {
                            ListeOriginalSaldenlisteSachkonten = File.ReadAllLines(filepath4, System.Text.Encoding.Default).ToList();
                        }
                        catch (Exception mye)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }
                    }
                }
                else if (name.Contains("deb-sal.csv"))
                {
                    if (faktoren.ChkSaldenlisten)
                    {
                        filepath5 = myFile.ToString();
                        try
                        {
                            ListeOriginalSaldenlisteDebitoren = File.ReadAllLines(filepath5, System.Text.Encoding.Default).ToList();
                        }
                        catch (Exception mye)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }
                    }
                }
                else if (name.Contains("kred-sal.csv"))
                {
                    if (faktoren.ChkSaldenlisten)
                    {
                        filepath6 = myFile.ToString();
                        try
                        {
                            ListeOriginalSaldenlisteKreditoren = File.ReadAllLines(filepath6, System.Text.Encoding.Default).ToList();
                        }
                        catch (Exception mye)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }
                    }
                }
            }

            // Each call appends to and then re-sorts its own list on thirdPartyProvidersImport.
            // Any records already in those lists before this call are sorted along with the new
            // ones.
            Sachkonten(ListeOriginalSachkonten, faktoren, krUmleitungImport, thirdPartyProvidersImport);
            Debitoren(ListeOriginalDebitoren, faktoren, krUmleitungImport, thirdPartyProvidersImport);
            Kreditoren(ListeOriginalKreditoren, faktoren, krUmleitungImport, thirdPartyProvidersImport);
            SaldenlistenSachkonten(ListeOriginalSaldenlisteSachkonten, faktoren, krUmleitungImport, thirdPartyProvidersImport);
            SaldenlistenDebitoren(ListeOriginalSaldenlisteDebitoren, faktoren, krUmleitungImport, thirdPartyProvidersImport);
            SaldenlistenKreditoren(ListeOriginalSaldenlisteKreditoren, faktoren, krUmleitungImport, thirdPartyProvidersImport);
        }

        #region Debitoren
        
        /// <summary>
        /// Builds one Personenkonto with TypKonto "D" per data line, adds it to
        /// ListeStammDebitoren, and finally sorts that list by the numeric value of KONTO.
        /// </summary>
        private void Debitoren(List<string> listeOriginalDebitoren, Faktoren faktoren, KrUmleitungImport krUmleitungImport, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader strReader;
            // Index 0 is treated as the header. Because the bound is Count - 1, the last line of
            // the file is not read either.
            for (int i = 1; i < listeOriginalDebitoren.Count - 1; i++)
            {
                Personenkonto stammDebitoren = new Personenkonto();
                string[] lineFields;
                // The first parse honours quoted fields. A line with an unbalanced quote makes
                // ReadFields throw, and the catch below parses it again with quotes treated as
                // plain text.
                try
                {
                    strReader = new StringReader(listeOriginalDebitoren[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        lineFields = parser.ReadFields();
                    }

                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception yy)
                {

                    // This second parse is not guarded, so if it throws as well, the exception
                    // leaves the method and the remaining lines are not processed.
                    strReader = new StringReader(listeOriginalDebitoren[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        lineFields = parser.ReadFields();
                    }

                    strReader.Dispose();
                    strReader = null;
                }
                

                    try
                {
                    stammDebitoren.SATZART = "K";
                    stammDebitoren.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    stammDebitoren.MANDANT = faktoren.MandantNeu;
                    // Stripping quote characters after parsing removes any quotes that the
                    // unquoted fallback parse left inside the fields.
                    stammDebitoren.AltKonto = lineFields[0].Replace("\"", "");
                    stammDebitoren.KONTO = krUmleitungImport.KonverterKonto(stammDebitoren.AltKonto, faktoren.KrWechselAktiv);
                    // Convert.ToUInt64 throws for a KONTO that is empty or not purely numeric.
                    // That exception, like an index beyond the fields of a short line, lands in
                    // the catch below.
                    stammDebitoren.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammDebitoren.KONTO), stammDebitoren.AltKonto, faktoren);
                    stammDebitoren.BEZEICHNUNG = lineFields[2].Replace("\"", "");
                    stammDebitoren.KURZBEZ = lineFields[9].Replace("\"", "");
                    stammDebitoren.STRASSE = lineFields[3].Replace("\"", "");
                    stammDebitoren.PLZ = lineFields[4].Replace("\"", "");
                    stammDebitoren.ORT = lineFields[5].Replace("\"", "");
                    stammDebitoren.TELEFON1 = lineFields[6].Replace("\"", "");
                    stammDebitoren.USTID = lineFields[8].Replace("\"", "");

                    stammDebitoren.TypKonto = "D";

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stammDebitoren);
                }
                catch (Exception exeption)
                {
                    // An "OK" result from ErrorResult skips only this line. Any other result ends
                    // the method at once, so the sorting at the end does not run.
                    if (stammDebitoren.ErrorResult(exeption, i).ToString() == "OK") { continue; }
                    else
                    {
                        return;
                    }
                }
            }

            // Convert.ToInt64 orders "100" before "20", which a string sort would not do. A
            // non-numeric KONTO throws here, and unlike Sachkonten this sort has no catch of its
            // own.
            var ListeStammDebitorenSortieren = from StammDebitoren in thirdPartyProvidersImport.ListeStammDebitoren orderby Convert.ToInt64(StammDebitoren.KONTO) select StammDebitoren;
            thirdPartyProvidersImport.ListeStammDebitoren = ListeStammDebitorenSortieren.ToList();
        }
        
        #endregion

        #region Kreditoren
        
        /// <summary>
        /// Same flow as Debitoren, but TypKonto is "K" and the columns differ. Field 13 becomes
        /// KURZBEZ, field 12 TELEFON1, field 6 LAND, field 8 STEUERNUMMER and field 9 USTID, so a
        /// line needs at least 14 fields or it goes to ErrorResult.
        /// </summary>
        private void Kreditoren(List<string> listeOriginalKreditoren, Faktoren faktoren, KrUmleitungImport krUmleitungImport, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader strReader;
            for (int i = 1; i < listeOriginalKreditoren.Count - 1; i++)
            {
                Personenkonto stammKreditoren = new Personenkonto();
                string[] lineFields;
                try
                {
                    strReader = new StringReader(listeOriginalKreditoren[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        lineFields = parser.ReadFields();
                    }

                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception yy)
                {

                    strReader = new StringReader(listeOriginalKreditoren[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        lineFields = parser.ReadFields();
                    }

                    strReader.Dispose();
                    strReader = null;
                }


                try
                {
                    stammKreditoren.SATZART = "K";
                    stammKreditoren.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    stammKreditoren.MANDANT = faktoren.MandantNeu;
                    stammKreditoren.AltKonto = lineFields[0].Replace("\"", "");
                    stammKreditoren.KONTO = krUmleitungImport.KonverterKonto(stammKreditoren.AltKonto, faktoren.KrWechselAktiv);
                    stammKreditoren.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammKreditoren.KONTO), stammKreditoren.AltKonto, faktoren);
                    
                    stammKreditoren.BEZEICHNUNG = lineFields[2].Replace("\"", "");
                    stammKreditoren.KURZBEZ = lineFields[13].Replace("\"", "");
                    stammKreditoren.STRASSE = lineFields[3].Replace("\"", "");
                    stammKreditoren.PLZ = lineFields[4].Replace("\"", "");
                    stammKreditoren.ORT = lineFields[5].Replace("\"", "");
                    stammKreditoren.LAND = lineFields[6].Replace("\"", "");
                    stammKreditoren.STEUERNUMMER = lineFields[8].Replace("\"", "");
                    stammKreditoren.USTID = lineFields[9].Replace("\"", "");
                    stammKreditoren.TELEFON1 = lineFields[12].Replace("\"", "");

                    stammKreditoren.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stammKreditoren);
                }
                catch (Exception exeption)
                {
                    if (stammKreditoren.ErrorResult(exeption, i).ToString() == "OK") { continue; }
                    else
                    {
                        return;
                    }
                }
            }

            var ListeStammKreditorenSortieren = from StammKreditoren in thirdPartyProvidersImport.ListeStammKreditoren orderby Convert.ToInt64(StammKreditoren.KONTO) select StammKreditoren;
            thirdPartyProvidersImport.ListeStammKreditoren = ListeStammKreditorenSortieren.ToList();
        }

        #endregion

        #region Sachkonten
        
        /// <summary>
        /// Builds a Sachkonto per line and, for account numbers with a dot, an Unterkonto as well.
        /// Then it sorts both ListeStammSachkonten and ListeStammUnterkonten by numeric KONTO.
        /// </summary>
        private void Sachkonten(List<string> listeOriginalSachkonten, Faktoren faktoren, KrUmleitungImport krUmleitungImport, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] lineFields;
            //*************************************************
            //Sachkonten
            //*************************************************

            StringReader strReader;
            for (int i = 1; i < listeOriginalSachkonten.Count - 1; i++)
            {
                // Both objects are created fresh for each line, so an Unterkonto from an earlier
                // line can never be added again for a later one.
                Sachkonto stammSachkonten = new Sachkonto();
                Unterkonto stammUnterkonto = new Unterkonto();
                string[] unterkontoArray;

                try
                {
                    strReader = new StringReader(listeOriginalSachkonten[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        lineFields = parser.ReadFields();
                    }

                    strReader.Dispose();
                    strReader = null;
                }
                catch (Exception yy)
                {

                    strReader = new StringReader(listeOriginalSachkonten[i]);
                    using (TextFieldParser parser = new TextFieldParser(strReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        lineFields = parser.ReadFields();
                    }

                    strReader.Dispose();
                    strReader = null;
                }

                try
                {
                    stammSachkonten.SATZART = "K";
                    stammSachkonten.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    stammSachkonten.MANDANT = faktoren.MandantNeu;
                    stammSachkonten.AltKonto = lineFields[0].Replace("\"", "");
                    stammSachkonten.KONTO = krUmleitungImport.KonverterKonto(stammSachkonten.AltKonto, faktoren.KrWechselAktiv);
                    
                    stammSachkonten.KURZBEZ = lineFields[3].Replace("\"", "");
                    stammSachkonten.BEZEICHNUNG = lineFields[2].Replace("\"", "");

                    // Example: a mapped KONTO of "4400.01" splits into "4400" and "01". KONTO
                    // becomes "4400", and "01" is passed with the description and "4400" to
                    // UnterkontoSachkontoErmitteln. KURZBEZ and BEZEICHNUNG are then cleared on
                    // the Sachkonto.
                    unterkontoArray = stammSachkonten.KONTO.Split('.');
                    if (unterkontoArray.Length > 1)
                    {
                        stammSachkonten.KONTO = unterkontoArray[0];
                        stammUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.MandantNeu), faktoren.WjBeginn, unterkontoArray[1],
                        stammSachkonten.BEZEICHNUNG, unterkontoArray[0]);
                        stammSachkonten.KURZBEZ = "";
                        stammSachkonten.BEZEICHNUNG = "";
                    }
                    // Runs after the split, so only the part before the dot is converted. A dotted
                    // KONTO would otherwise fail the ToUInt64 conversion.
                    stammSachkonten.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammSachkonten.KONTO), stammSachkonten.AltKonto, faktoren);

                    // The relational test binds first, so this reads (KONTO <= NeuBisSachkonten)
                    // == false. With NeuBisSachkonten 9999, KONTO 10000 is skipped before either
                    // record is added, while 9999 passes.
                    if (Convert.ToUInt64(stammSachkonten.KONTO) <= faktoren.NeuBisSachkonten == false) { continue; }

                    stammSachkonten.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonten);

                    // The Unterkonto goes into the list only when its SATZARTUKTO reads "UK", and
                    // this check comes after the Sachkonto has already been added.
                    if (stammUnterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonto);
                    }
                }
                catch (Exception exeption)
                {
                    if (stammSachkonten.ErrorResult(exeption, i).ToString() == "OK") { continue; }
                    else
                    {
                        return;
                    }
                }
            }

            // Any exception from the numeric sort, for example a non-numeric KONTO, is shown to
            // the user and then rethrown, which stops the calls that follow in DatenEinlesen.
            try
            {
                var ListeStammSachkontenSortieren = from StammSachkonten in thirdPartyProvidersImport.ListeStammSachkonten orderby Convert.ToInt64(StammSachkonten.KONTO) select StammSachkonten;
                thirdPartyProvidersImport.ListeStammSachkonten = ListeStammSachkontenSortieren.ToList();

                var ListeStammUnterkontoSortieren = from StammUnterkonto in thirdPartyProvidersImport.ListeStammUnterkonten orderby Convert.ToInt64(StammUnterkonto.KONTO) select StammUnterkonto;
                thirdPartyProvidersImport.ListeStammUnterkonten = ListeStammUnterkontoSortieren.ToList();
            }
            catch (Exception wj)
            {
                MessageBox.Show(wj.Message, "Hinweis Sortieren Sachkonten");
                throw;
            }
        }

        #endregion

        #region Susa_Sachkonten

        /// <summary>
        /// Turns each line of the Sachkonten balance list into a Saldo. It skips the first three
        /// lines and the last one, reads pipe-separated fields, and derives the opening, movement
        /// and closing balances from them.
        /// </summary>
        private void SaldenlistenSachkonten(List<string> listeOriginalSaldenlisteSachkonten, Faktoren faktoren, KrUmleitungImport krUmleitungImport, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader strReader;
            for (int i = 3; i < listeOriginalSaldenlisteSachkonten.Count - 1; i++)
            {
                Saldo saldo = new Saldo();
                // The reader is created before the try, so the parser, the field mapping and the
                // numeric conversions all report their failures through ErrorResult.
                strReader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                // The parse runs inside the try, so a malformed line, for example one with a stray
                // quote, is passed to ErrorResult like any other faulty row. There is no unquoted
                // fallback here.
                try
                {
                    TextFieldParser parser = new TextFieldParser(strReader);
                    // Lines are split on "|", not ";", even though the file is found by its .csv
                    // name.
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    var lineFields = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    strReader.Dispose();
                    strReader = null;

                    //IS Konto//"Nr."//", Bezeichnung"//", EB"//", Vorzeichen EB"//",Jv., DjS, DjH, Jv. Sp., Jvkz,SL,BGrd.,SgA..."
                    saldo.AltKonto = lineFields[0].Replace("\"", "");
                    // Lines with an empty first field carry no account and are skipped without a
                    // call to ErrorResult.
                    if (string.IsNullOrEmpty(saldo.AltKonto)) { continue; }
                    saldo.KONTO = krUmleitungImport.KonverterKonto(saldo.AltKonto, faktoren.KrWechselAktiv);
                    // Only the part before a dot is kept as KONTO. Unlike Sachkonten, no
                    // Unterkonto record is produced from the balance list.
                    var unterkontoArray = saldo.KONTO.Split('.');
                    if (unterkontoArray.Length > 1)
                    {
                        saldo.KONTO = unterkontoArray[0];
                    }
                    // Sachkonten balances use MultiplikatorSachkonten, while the two
                    // Personenkonten balance lists call KontoNummernErweiternSusaPersKto with
                    // MultiplikatorPersonenkonten.
                    saldo.KontoNummernErweiternSusaSachKto(faktoren.KrWechselAktiv, Convert.ToUInt64(saldo.KONTO), faktoren.MultiplikatorSachkonten);

                    saldo.BuKr = "0";
                    saldo.BEZEICHNUNG = lineFields[1].Replace("\"", "");

                    //Soll = +; Haben = -
                    saldo.VorzeichenEB = lineFields[3].Replace("\"", "");
                    // Field 2 holds the opening amount and field 3 its side. The amount is
                    // converted with the current culture's number format, and only the exact text
                    // "Haben" makes it negative. Example: "100,50" with "Haben" gives -100.5 under
                    // a German culture.
                    saldo.EbSaldo = Convert.ToDouble(lineFields[2].Replace("\"", ""));
                    if (saldo.VorzeichenEB == "Haben")
                    {
                        saldo.EbSaldo = saldo.EbSaldo * -1;
                    }

                    // Field 8 is taken as debit movement and field 9 as credit movement. The
                    // credit value is negated so that debit stays positive and credit negative,
                    // matching the sign rule of the opening balance.
                    saldo.JvkzSoll = Convert.ToDouble(lineFields[8].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(lineFields[9].Replace("\"", "")) * -1;

                    // Worked example: Soll 200 and Haben 50 give 200 + (-50) = 150 as
                    // JahrBewegung. With an opening balance of -100.5, EndSaldo is -100.5 + 150 =
                    // 49.5. Both sums are rounded to two decimals.
                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll + saldo.JvkZHaben), 2);
                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JahrBewegung), 2);

                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                }
                catch (Exception exeption)
                {
                    // As in the master-data methods, a result other than "OK" returns at once, and
                    // this list is then left unsorted.
                    if (saldo.ErrorResult(exeption, i).ToString() == "OK") { continue; }
                    else
                    {
                        return;
                    }
                }
            }

            try
            {
                var ListeSaldenSachkontenSortieren = from SaldoSachkonten in thirdPartyProvidersImport.ListeSaldenSachkonten orderby Convert.ToInt64(SaldoSachkonten.KONTO) select SaldoSachkonten;
                thirdPartyProvidersImport.ListeSaldenSachkonten = ListeSaldenSachkontenSortieren.ToList();
            }
            catch (Exception wj)
            {

                MessageBox.Show(wj.Message, "Hinweis Sortieren Saldenlisten");
                throw;
            }

        }

        #endregion

        #region Susa_Debitoren

        /// <summary>
        /// Same balance logic as SaldenlistenSachkonten, applied to the Debitoren balance file and
        /// written to ListeSaldenDebitoren.
        /// </summary>
        private void SaldenlistenDebitoren(List<string> listeOriginalSaldenlisteDebitoren, Faktoren faktoren, KrUmleitungImport krUmleitungImport, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader strReader;

            // Starting at 3 skips the first three lines, and the bound Count - 1 also leaves out
            // the final line.
            for (int i = 3; i < listeOriginalSaldenlisteDebitoren.Count - 1; i++)
            {
                Saldo saldo = new Saldo();
                strReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                // A malformed line is passed to ErrorResult, because this parse is inside the try.
                try
                {   //IS Konto//"Nr."//", Bezeichnung"//", EB"//", Vorzeichen EB"//",Jv., DjS, DjH, Jv. Sp., Jvkz,SL,BGrd.,SgA..."
                    TextFieldParser parser = new TextFieldParser(strReader);
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    var lineFields = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    strReader.Dispose();
                    strReader = null;

                    saldo.AltKonto = lineFields[0].Replace("\"", "");
                    if (string.IsNullOrEmpty(saldo.AltKonto)) { continue; }
                    saldo.KONTO = krUmleitungImport.KonverterKonto(saldo.AltKonto, faktoren.KrWechselAktiv);
                    var unterkontoArray = saldo.KONTO.Split('.');
                    if (unterkontoArray.Length > 1)
                    {
                        saldo.KONTO = unterkontoArray[0];
                    }
                    // Personenkonten balances are widened with MultiplikatorPersonenkonten through
                    // KontoNummernErweiternSusaPersKto.
                    saldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, Convert.ToUInt64(saldo.KONTO), faktoren.MultiplikatorPersonenkonten);

                    saldo.BuKr = "0";
                    
                    saldo.BEZEICHNUNG = lineFields[1].Replace("\"", "");

                    //Soll = +; Haben = -
                    saldo.VorzeichenEB = lineFields[3].Replace("\"", "");
                    saldo.EbSaldo = Convert.ToDouble(lineFields[2].Replace("\"", ""));
                    if (saldo.VorzeichenEB == "Haben")
                    {
                        saldo.EbSaldo = saldo.EbSaldo * -1;
                    }

                    saldo.JvkzSoll = Convert.ToDouble(lineFields[8].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(lineFields[9].Replace("\"", "")) * -1;

                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll + saldo.JvkZHaben), 2);
                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JahrBewegung), 2);

                    thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                }
                catch (Exception exeption)
                {
                    if (saldo.ErrorResult(exeption, i).ToString() == "OK") { continue; }
                    else
                    {
                        return;
                    }
                }
            }

            try
            {
                var ListeSaldenDebitorenSortieren = from SaldoDebitoren in thirdPartyProvidersImport.ListeSaldenDebitoren orderby Convert.ToInt64(SaldoDebitoren.KONTO) select SaldoDebitoren;
                thirdPartyProvidersImport.ListeSaldenDebitoren = ListeSaldenDebitorenSortieren.ToList();
            }
            catch (Exception wj)
            {

                MessageBox.Show(wj.Message, "Hinweis Sortieren Saldenlisten");
                throw;
            }
        }

        #endregion

        #region Susa_Kreditoren

        /// <summary>
        /// Same balance logic as SaldenlistenDebitoren, applied to the Kreditoren balance file and
        /// written to ListeSaldenKreditoren. It is the last step called from DatenEinlesen.
        /// </summary>
        private void SaldenlistenKreditoren(List<string> listeOriginalSaldenlisteKreditoren, Faktoren faktoren, KrUmleitungImport krUmleitungImport, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader strReader;
            for (int i = 3; i < listeOriginalSaldenlisteKreditoren.Count - 1; i++)
            {
                Saldo saldo = new Saldo();
                strReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                // A malformed line is passed to ErrorResult, because this parse is inside the try.
                try
                {
                    TextFieldParser parser = new TextFieldParser(strReader);
                    parser.Delimiters = new string[] { "|" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;

                    var lineFields = parser.ReadFields();
                    parser.Dispose();
                    parser = null;
                    strReader.Dispose();
                    strReader = null;

                    //IS Konto//"Nr."//", Bezeichnung"//", EB"//", Vorzeichen EB"//",Jv., DjS, DjH, Jv. Sp., Jvkz,SL,BGrd.,SgA..."

                    saldo.AltKonto = lineFields[0].Replace("\"", "");
                    if (string.IsNullOrEmpty(saldo.AltKonto)) { continue; }
                    saldo.KONTO = krUmleitungImport.KonverterKonto(saldo.AltKonto, faktoren.KrWechselAktiv);
                    var unterkontoArray = saldo.KONTO.Split('.');
                    if (unterkontoArray.Length > 1)
                    {
                        saldo.KONTO = unterkontoArray[0];
                    }
                    saldo.KontoNummernErweiternSusaPersKto(faktoren.KrWechselAktiv, Convert.ToUInt64(saldo.KONTO), faktoren.MultiplikatorPersonenkonten);

                    saldo.BuKr = "0";
                    
                    saldo.BEZEICHNUNG = lineFields[1].Replace("\"", "");

                    //Soll = +; Haben = -
                    saldo.VorzeichenEB = lineFields[3].Replace("\"", "");
                    saldo.EbSaldo = Convert.ToDouble(lineFields[2].Replace("\"", ""));
                    if (saldo.VorzeichenEB == "Haben")
                    {
                        saldo.EbSaldo = saldo.EbSaldo * -1;
                    }

                    saldo.JvkzSoll = Convert.ToDouble(lineFields[8].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(lineFields[9].Replace("\"", "")) * -1;

                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll + saldo.JvkZHaben), 2);
                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JahrBewegung), 2);

                    thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                }
                catch (Exception exeption)
                {
                    if (saldo.ErrorResult(exeption, i).ToString() == "OK") { continue; }
                    else
                    {
                        return;
                    }
                }
            }

            try
            {
                // A KONTO that is not numeric makes Convert.ToInt64 throw during ToList. The
                // message box shows it, and the rethrow passes it on to the caller of
                // DatenEinlesen.
                var ListeSaldenKreditorenSortieren = from SaldoKreditoren in thirdPartyProvidersImport.ListeSaldenKreditoren orderby Convert.ToInt64(SaldoKreditoren.KONTO) select SaldoKreditoren;
                thirdPartyProvidersImport.ListeSaldenKreditoren = ListeSaldenKreditorenSortieren.ToList();
            }
            catch (Exception wj)
            {

                MessageBox.Show(wj.Message, "Hinweis Sortieren Saldenlisten");
                throw;
            }
        }

        #endregion

    }
}
