/*
 * Loads the semicolon-separated export files of one directory into seven typed lists, and reports
 * the outcome both as a Lesestatus and as log entries. AnbDatenEinlesen calls CsvEinlesen once per
 * file in a fixed order and passes a running success flag through the calls, so a file that exists
 * is parsed only while that flag is still true. CsvEinlesen picks the file, parses it row by row
 * with TextFieldParser and hands each row to the matching Fuelle method. That method builds one
 * object from fixed column positions via WerteAusListe and OhneHochkomma and appends it to its
 * list. Missing required files and rows lacking mandatory columns are collected in two instance
 * lists, which AnbDatenEinlesen afterwards turns into the status and the log text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Daten;
using InventarBewegung = TelroVo.Toolbox.Common.Parameter.InventarBewegung;

namespace TelroVo.Toolbox.MTABuilder.Funktion
{
    /// <summary>
    /// One instance holds one directory's data: the seven lists and the two message lists are
    /// filled but never emptied in this class, so a second AnbDatenEinlesen call on the same
    /// instance appends to the first call's results.
    /// </summary>
    public class DatenEinlesen
    {
        /// <summary>
        /// Outcome that AnbDatenEinlesen hands back to its caller.
        /// </summary>
        public enum Lesestatus
        {
            OK = 0,
            Fehler = 1,
            Leer = 2
        }

        /// <summary>
        /// Selects both the file name and the row handler in CsvEinlesen; AnbDatenEinlesen passes
        /// seven of these members, one per file.
        /// </summary>
        private enum Typ
        {
            Stamm = 0,
            Bereich = 1,
            Bewegung = 2,
            Entwicklung = 3,
            AhkAbzInv = 4,
            AhkAbzugsart = 5,
            IAB = 6,
            IABInvZuordnung = 7
        }

        /// <summary>
        /// Backing list for listInvStamm, filled by FuelleInvStamm with one Wirtschaftsgut per row
        /// that has all mandatory columns.
        /// </summary>
        private List<Wirtschaftsgut> _listInvStammm;
        /// <summary>
        /// Each list property returns the live list rather than a copy, so callers see later
        /// additions and any change they make affects this instance.
        /// </summary>
        public List<Wirtschaftsgut> listInvStamm
        {
            get { return _listInvStammm; }
        }

        private List<InventarBereich> _listInvBereich;
        public List<InventarBereich> listInvBereich
        {
            get { return _listInvBereich; }
        }

        private List<InventarBewegung> _listInvBewegung;
        public List<InventarBewegung> listInvBewegung
        {
            get { return _listInvBewegung; }
        }

        private List<Inventarentwicklung> _listInvEntwicklung;
        public List<Inventarentwicklung> listInvEntwicklung
        {
            get { return _listInvEntwicklung; }
        }

        private List<InvAhkAbzInv> _listAhkAbzInv;
        public List<InvAhkAbzInv> listAhkAbzInv
        {
            get { return _listAhkAbzInv; }
        }

        private List<Investitionsabzugsbetrag> _listInvestitionsabzugsbetrag;
        public List<Investitionsabzugsbetrag> listInvestitionsabzugsbetrag
        {
            get { return _listInvestitionsabzugsbetrag; }
        }

        private List<InvestitionsabzugsbetragInvZuordnung> _listInvestitionsabzugsbetragInvZuordnung;
        public List<InvestitionsabzugsbetragInvZuordnung> listInvestitionsabzugsbetragInvZuordnung
        {
            get { return _listInvestitionsabzugsbetragInvZuordnung; }
        }

        /// <summary>
        /// Full paths of the required files that were not found; optional files are never added, so
        /// the count ranges from 0 to 4 for one call and drives the status choice in
        /// AnbDatenEinlesen.
        /// </summary>
        List<string> InputFilesLog = new List<string>();
        /// <summary>
        /// Messages naming a file and its missing mandatory columns; any entry makes
        /// AnbDatenEinlesen report Fehler.
        /// </summary>
        List<string> DateiUnvollst = new List<string>();

        /// <summary>
        /// Bare name of the file CsvEinlesen is reading, set before its rows are parsed so that
        /// FuelleInvStamm can name it in its message.
        /// </summary>
        string FehlerInDatei;
        /// <summary>
        /// Comma-separated labels of mandatory columns missing from the current row; WerteAusListe
        /// appends to it and FuelleInvStamm clears it before each row.
        /// </summary>
        string Fehlertext;

        /// <summary>
        /// Creating every list up front means the properties never return null, even for files that
        /// are missing or skipped.
        /// </summary>
        public DatenEinlesen()
        {
            _listInvStammm = new List<Wirtschaftsgut>();
            _listInvBereich = new List<InventarBereich>();
            _listInvBewegung = new List<InventarBewegung>();
            _listInvEntwicklung = new List<Inventarentwicklung>();
            _listAhkAbzInv = new List<InvAhkAbzInv>();
            _listInvestitionsabzugsbetrag = new List<Investitionsabzugsbetrag>();
            _listInvestitionsabzugsbetragInvZuordnung = new List<InvestitionsabzugsbetragInvZuordnung>();
        }

        /// <summary>
        /// Reads all export files from AnbVerzeichnis into the lists and writes the log. It returns
        /// Fehler for missing required files, missing mandatory fields or a failed file, Leer when all four
        /// required files are absent, and OK otherwise.
        /// </summary>
        public Lesestatus AnbDatenEinlesen(string AnbVerzeichnis, string Ausgabepfad, string ProgrammName, string BeraterNr, string MandantNr, string Wirtschaftsjahr, int MandantWechsel, bool Ende)
        {
            // rc carries each CsvEinlesen result into the next call, and that call parses an
            // existing file only while rc is true.
            bool rc = true;
            // Stays OK unless one of the branches below changes it.
            Lesestatus from1 = Lesestatus.OK;
            // Records whether a log output was started in this call, so Close is only called for a
            // log that was opened.
            bool LOG_done = false;

            // The four required files come first; AhkAbzInv, IAB and IABInvZuordnung may be absent
            // without counting as an error.
            rc = CsvEinlesen(AnbVerzeichnis, Typ.Stamm, rc);
            rc = CsvEinlesen(AnbVerzeichnis, Typ.Bereich, rc);
            rc = CsvEinlesen(AnbVerzeichnis, Typ.Bewegung, rc);
            rc = CsvEinlesen(AnbVerzeichnis, Typ.Entwicklung, rc);
            rc = CsvEinlesen(AnbVerzeichnis, Typ.AhkAbzInv, rc);
            rc = CsvEinlesen(AnbVerzeichnis, Typ.IAB, rc);
            rc = CsvEinlesen(AnbVerzeichnis, Typ.IABInvZuordnung, rc);

            // One logger serves every log step below; a non-empty string returned by
            // StarteLOGAusgabe is taken as a successful start.
            LogdateiSchreiben logger = new LogdateiSchreiben();

            //DVD-Konverter bei Mandantenwechsel (nicht erster Mandant in der Liste) schon LOG-Footer einfügen, da kein weiterer Aufruf vorgesehen.
            if (ProgrammName.Equals(Static.ProgDVD) & MandantWechsel == 1)
            {
                // Opened without arguments, given only the footer and closed before any file
                // message of this call is written.
                logger.StarteLOGAusgabe();
                logger.SchreibeFooter();
                logger.Close();
            }

            if ((InputFilesLog.Count > 0) & (InputFilesLog.Count < 4)) //0 oder 4 heisst 'keine relevanten Output-Daten vorhanden'
            {
                // Only a started log receives the message; the status becomes Fehler either way.
                if (logger.StarteLOGAusgabe(Ausgabepfad, ProgrammName, BeraterNr, MandantNr).Length > 0)
                {
                    LOG_done = true;
                    // Example: with InventarStamm.csv and bereichsuebersicht.csv missing, the
                    // count is 2 and the line becomes "Die Dateien " plus both full paths
                    // separated by ", ", ending with " konnten nicht gefunden werden."
                    string dateien = "Die Datei" + (InputFilesLog.Count > 1 ? "en " : " ");
                    int cnt = 0;
                    foreach (string item in InputFilesLog)
                    {
                        // cnt puts ", " before every entry except the first.
                        dateien = dateien + (cnt > 0 ? ", " : "") + item;
                        cnt++;
                    }
                    dateien = dateien + " " + (InputFilesLog.Count > 1 ? "konnten" : "konnte") + " nicht gefunden werden.";
                    logger.Schreibe(dateien, Wirtschaftsjahr); //MTA-Builder-Log nur für aktuelles WJ fortschreiben, DVD-Konverter für das aktuelle plus 2 Vorjahre.
                }
                from1 = Lesestatus.Fehler;
            }
            else if (DateiUnvollst.Count > 0)
            {
                // DateiUnvollst entries come only from InventarStamm.csv rows, so this branch runs
                // only when no required file is missing.
                if (logger.StarteLOGAusgabe(Ausgabepfad, ProgrammName, BeraterNr, MandantNr).Length > 0)
                {
                    LOG_done = true; //Feldangaben stammen aus verschiedenen Dateien. Daher muss hier das Schreiben in die LOG-Datei geöffnet werden.
                    foreach (string line in DateiUnvollst)
                    {
                        logger.Schreibe(line, Wirtschaftsjahr); //MTA-Builder-Log nur für aktuelles WJ fortschreiben, DVD-Konverter für das aktuelle plus 2 Vorjahre.
                    }
                    // Ende decides whether the footer is added before the log is closed.
                    if (Ende==true)
                    {
                        logger.SchreibeFooter();
                    }
                    logger.Close();
                    // Returning here skips the Ende block below; the footer and Close were already
                    // handled just above.
                    return Lesestatus.Fehler;
                }
                // Reached when the log could not be started: the messages are not written and
                // execution continues to the Ende block with Fehler.
                from1 = Lesestatus.Fehler;
            }
            else if (InputFilesLog.Count == 4)
            {
                // All four required files being absent counts as no data rather than as an error.
                from1 = Lesestatus.Leer;
            }
            else if (rc == false)
            {
                // Every required file was found and complete, yet some file failed to parse, for
                // example through a conversion error already shown in a message box.
                from1 = Lesestatus.Fehler;
            }

            //DVD-Konverter-LOG-Abschluss nur beim letzten Mandanten am Schluss ausgeben.
            if (Ende == true)
            {
                // The footer needs an open log; if none was started above, the parameterless start
                // is tried.
                if (LOG_done == false)
                {
                    if (logger.StarteLOGAusgabe().Length > 0)
                    {
                        LOG_done = true; //Weardebesatz und/oder Bewegungen vorhanden, deshalb ist LOG_done auf true zu setzen.
                    }
                }
                // The footer is written even when that start returned an empty string.
                logger.SchreibeFooter();
            }

            // Close only follows a start that returned a non-empty value.
            if (LOG_done == true)
            {
                logger.Close();
            }

            return from1;
        }

        /// <summary>
        /// Returns true when the file was parsed to its end or is a missing optional file, and
        /// false otherwise. OhneFehler false skips parsing of an existing file, but a missing
        /// required file is still recorded.
        /// </summary>
        private bool CsvEinlesen(string AnbVerzeichnis, Typ Datentyp, bool OhneFehler)
        {
            string Datei = "";
            switch (Datentyp)
            {
                case Typ.Stamm:
                    // FehlerInDatei gets the bare file name for messages, while Datei gets the
                    // full path that is used for reading and for InputFilesLog.
                    FehlerInDatei = "InventarStamm.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "InventarStamm.csv");
                    break;

                case Typ.Bereich:
                    FehlerInDatei = "bereichsuebersicht.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "bereichsuebersicht.csv");
                    break;

                case Typ.Bewegung:
                    FehlerInDatei = "InventarBewegung.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "InventarBewegung.csv");
                    break;

                case Typ.Entwicklung:
                    FehlerInDatei = "Inventarentwicklung.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "Inventarentwicklung.csv");
                    break;

                case Typ.AhkAbzInv:
                    FehlerInDatei = "AhkAbzInv.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "AhkAbzInv.csv");
                    break;

                case Typ.IAB:
                    FehlerInDatei = "Investitionsabzugsbetrag.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "Investitionsabzugsbetrag.csv");
                    break;

                case Typ.IABInvZuordnung:
                    FehlerInDatei = "InvestitionsabzugsbetragInvZuordnung.csv";
                    Datei = Path.Combine(AnbVerzeichnis, "InvestitionsabzugsbetragInvZuordnung.csv");
                    break;
            }
            if (!File.Exists(Datei))
            {
                // The three optional files return true when absent, whatever OhneFehler was, and
                // are never logged as missing.
                if ((Datentyp == Typ.IAB) || (Datentyp == Typ.IABInvZuordnung) || (Datentyp == Typ.AhkAbzInv))
                {    //IAB-Dateien werden nur ggf für mittel-/große Kunden benatigt.
                    return true;
                }
                InputFilesLog.Add(Datei);
                return false;
            }

            // The existence check runs before this one, so every missing required file is logged
            // even after an earlier failure.
            if (OhneFehler == false)
            {
                return false;
            }

            // Declared outside the try block so that the finally block can close it.
            TextFieldParser val = null;
            try
            {
                // Encoding.Default is the platform's default encoding, so non-ASCII characters
                // come out right only if the files were written in that encoding.
                val = new TextFieldParser(Datei, System.Text.Encoding.Default);
                // Semicolons separate the columns, which the Fuelle methods then address by fixed
                // position.
                val.SetDelimiters(new string[1]
                {
                    ";"
                });
                // Quoted fields keep any ";" inside them; quotes still left in a value are removed
                // later by OhneHochkomma.
                val.HasFieldsEnclosedInQuotes = true;
                string[] array = null;
                // Starts as true, so an empty file never enters the loop and returns success with
                // nothing added.
                bool readNextLine = true;

                while (!val.EndOfData)
                {
                    // Every line, the first included, is treated as a data row; ReadFields throws
                    // on a malformed quoted line, which the catch below reports.
                    array = val.ReadFields();

                    switch (Datentyp)
                    {
                        case Typ.Stamm:
                            readNextLine = FuelleInvStamm(array);
                            break;

                        case Typ.Bereich:
                            readNextLine = FuelleInvBereich(array);
                            break;

                        case Typ.Bewegung:
                            readNextLine = FuelleInvBewegung(array);
                            break;

                        case Typ.Entwicklung:
                            readNextLine = FuelleInvEntwicklung(array);
                            break;

                        case Typ.AhkAbzInv:
                            readNextLine = FuelleAhkAbzInv(array);
                            break;

                        case Typ.IAB:
                            readNextLine = FuelleIAB(array);
                            break;

                        case Typ.IABInvZuordnung:
                            readNextLine = FuelleIABInvZuordnung(array);
                            break;
                    }

                    // A false handler result stops the file at that row; rows already added stay
                    // in their list.
                    if (readNextLine == false)
                    {
                        break;
                    }
                }

                val.Close();
                // The handler result of the last row read becomes the file's result, which
                // AnbDatenEinlesen passes into the next call.
                return readNextLine;
            }
            catch (Exception val2)
            {
                // An exception from opening or parsing shows the file name with the message and
                // returns false; the finally block closes the parser.
                MessageBox.Show("Fehler beim Einlesen der Datei " + Path.GetFileName(Datei) + ": " + val2.Message);
                return false;
            }
            finally
            {
                if (val != null)
                {
                    val.Close();
                }
            }
        }

        /// <summary>
        /// Builds one Wirtschaftsgut from fixed column positions 0 to 81 and appends it. It returns
        /// false when a mandatory column is missing or a conversion fails.
        /// </summary>
        private bool FuelleInvStamm(string[] Values)
        {
            // Reset per row so that only this row's missing columns are reported.
            Fehlertext = "";
            try
            {
                // All columns are read before Fehlertext is checked, so one message lists every
                // missing mandatory column. Example: a row with 31 fields (indexes 0 to 30) yields
                // "plNr(Spalte 31), plAnlStammKontoNr(Spalte 33), pckumGesamtAfA(Spalte 45),
                // pcBuchwertAnfangWJ(Spalte 57), pcBuchwertEndeWJ(Spalte 58)". A mandatory column
                // that exists but is empty is not reported; it becomes "0" or "".
                var invStamm = new Wirtschaftsgut()
                {
                    Buchungskreis = Convert.ToInt16(WerteAusListe(Values, 0, true, true, "plNrBuchungskreis(Spalte 0)")),
                    WgId = WerteAusListe(Values, 1),
                    Afa_Art = WerteAusListe(Values, 2),
                    Afa_ArtText = WerteAusListe(Values, 3),
                    Feld4 = WerteAusListe(Values, 4),
                    Feld5 = WerteAusListe(Values, 5),
                    Afa_Ausweis = WerteAusListe(Values, 6),
                    Afa_BeginnDatum = WerteAusListe(Values, 7),
                    Feld8 = WerteAusListe(Values, 8),
                    Afa_Prozent = WerteAusListe(Values, 9, true),
                    Feld10 = WerteAusListe(Values, 10),
                    AKHKBeginnWj = Convert.ToDouble(WerteAusListe(Values, 11, true, true, "pcAnschaffungskosten(Spalte 11)")),
                    AKHKEndeWj = Convert.ToDouble(WerteAusListe(Values, 12, true)),
                    AKHKDatum = WerteAusListe(Values, 13, false, true, "pdtAnschaffungsdatum(Spalte 13)"),
                    BestellDatum = WerteAusListe(Values, 14),
                    Bmgl = WerteAusListe(Values, 15),
                    BmglDat = WerteAusListe(Values, 16),
                    BmglNutzungsDauer = WerteAusListe(Values, 17),
                    BmglProzent = WerteAusListe(Values, 18),
                    ErAfaAhkProzLj = WerteAusListe(Values, 19),
                    ErAfaLj = WerteAusListe(Values, 20),
                    ErhVoll = Convert.ToDouble(WerteAusListe(Values, 21, true)),
                    ErlAfaArt = WerteAusListe(Values, 22),
                    Festwert = WerteAusListe(Values, 23),
                    FilialNr = WerteAusListe(Values, 24),
                    FreieAfaText = WerteAusListe(Values, 25),
                    GesAbMenge = WerteAusListe(Values, 26),
                    NutzungsdauerMonate = Convert.ToInt16(WerteAusListe(Values, 27, true, true, "plNDJahre(Spalte 27)")),
                    GlAfaBetrag = WerteAusListe(Values, 28),
                    HerArt = WerteAusListe(Values, 29),
                    InventarBezeichnung = WerteAusListe(Values, 30, false, true, "psBezeichnung(Spalte 30)"),
                    Inventarnummer = WerteAusListe(Values, 31, false, true, "plNr(Spalte 31)"),
                    JaAbMenge = WerteAusListe(Values, 32),
                    FibuKonto = Convert.ToInt64(WerteAusListe(Values, 33, true, true, "plAnlStammKontoNr(Spalte 33)")),
                    Kost1 = WerteAusListe(Values, 34),
                    Kost2 = WerteAusListe(Values, 35),
                    LEinheitBez = WerteAusListe(Values, 36),
                    LEinheitBj = WerteAusListe(Values, 37),
                    LEinheitNd = WerteAusListe(Values, 38),
                    LEinheitPreis = WerteAusListe(Values, 39),
                    LEinheitVerbr = WerteAusListe(Values, 40),
                    Limit7b = WerteAusListe(Values, 41),
                    Menge = WerteAusListe(Values, 42),
                    Nachholung = WerteAusListe(Values, 43),
                    NAfaVj = Convert.ToDouble(WerteAusListe(Values, 44, true)),
                    NAfaWjEnd = Convert.ToDouble(WerteAusListe(Values, 45, true, true, "pckumGesamtAfA(Spalte 45)")),

                    RestBegZeit = WerteAusListe(Values, 46),
                    Restwert = Convert.ToDouble(WerteAusListe(Values, 47, true)),
                    SAfaArt = WerteAusListe(Values, 48),
                    SAfaArtText = WerteAusListe(Values, 49),
                    SAfaAufgeloeVj = Convert.ToDouble(WerteAusListe(Values, 50, true)),
                    SAfaAufgeVj = Convert.ToDouble(WerteAusListe(Values, 51, true)),
                    SAfaAufzuLj = Convert.ToDouble(WerteAusListe(Values, 52, true)),
                    SAfaGes = Convert.ToDouble(WerteAusListe(Values, 53, true)),
                    SAfaGesProz = WerteAusListe(Values, 54),
                    SAfaWjEnd = Convert.ToDouble(WerteAusListe(Values, 55, true)),

                    Schrottwert = Convert.ToDouble(WerteAusListe(Values, 56, true)),
                    StWertWjBeg = Convert.ToDouble(WerteAusListe(Values, 57, true, true, "pcBuchwertAnfangWJ(Spalte 57)")),
                    StWertWjEnd = Convert.ToDouble(WerteAusListe(Values, 58, true, true, "pcBuchwertEndeWJ(Spalte 58)")),
                    UebDegLin = WerteAusListe(Values, 59),
                    WirkGlAfaBetrag = WerteAusListe(Values, 60),
                    Rundung = WerteAusListe(Values, 61),
                    LieferantenNr = WerteAusListe(Values, 62),
                    Bezugsgroesse1 = WerteAusListe(Values, 63),
                    Bezugsgroesse2 = WerteAusListe(Values, 64),
                    Bezugswert1 = WerteAusListe(Values, 65),
                    Bezugswert2 = WerteAusListe(Values, 66),
                    RueckID = WerteAusListe(Values, 67),
                    InventurDatum = WerteAusListe(Values, 68),
                    Einheit = WerteAusListe(Values, 69),
                    SerienNr = WerteAusListe(Values, 70),
                    VertragsNr = WerteAusListe(Values, 71),
                    Standort = WerteAusListe(Values, 72),
                    NutzungsArt = WerteAusListe(Values, 73),
                    FlurNr = WerteAusListe(Values, 74),
                    Preis = Convert.ToDouble(WerteAusListe(Values, 75, true)),
                    NeuGebraucht = WerteAusListe(Values, 76),
                    UstObjekt = WerteAusListe(Values, 77),
                    GeplAhkUeb = WerteAusListe(Values, 78),
                    RueckUeb = WerteAusListe(Values, 79),
                    RueckBez = WerteAusListe(Values, 80),
                    InvestID = WerteAusListe(Values, 81)
                };

                // The incomplete row is dropped, and returning false stops this file;
                // AnbDatenEinlesen later writes the DateiUnvollst entry to the log.
                if (Fehlertext.Length > 0)
                {
                    DateiUnvollst.Add("In der Datei " + FehlerInDatei + " fehlen Pflichtangaben: " + Fehlertext); //Bearbeitung der Dateien wird abgebrochen, sobald ein Kunde in einer Datei fehlende Angabe enthält.
                    return false;
                }
                _listInvStammm.Add(invStamm);
            }
            catch (Exception err)
            {
                // A failed conversion ends up here, such as text in a numeric column or a number
                // outside the Int16 range; the row is dropped and reading of the file stops.
                MessageBox.Show("Fehler beim Zuordnen der Inventarstammdaten: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads three text columns; WerteAusListe turns any absent column into an empty string, so
        /// every row is added, however short.
        /// </summary>
        private bool FuelleInvBereich(string[] Values)
        {
            try
            {
                InventarBereich invBereich = new InventarBereich();
                invBereich.BereichsId = WerteAusListe(Values, 0);
                invBereich.Rechnlegungskennung = WerteAusListe(Values, 1);
                invBereich.Rechnlegungszweck = WerteAusListe(Values, 2);
                _listInvBereich.Add(invBereich);
            }
            catch (Exception err)
            {
                MessageBox.Show("Fehler beim Zuordnen der Inventarbereichsdaten: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one InventarBewegung from columns 0 to 50. Missing columns become "0" or "", so
        /// the method fails only when a converted column holds a non-numeric or overflowing value.
        /// </summary>
        private bool FuelleInvBewegung(string[] Values)
        {
            try
            {
                var invBewegung = new InventarBewegung
                {
                    Buchungskreis = Convert.ToInt32(WerteAusListe(Values, 0, true, true, "Buchungskreis(Spalte 0)")),
                    WgId = WerteAusListe(Values, 1),
                    BewegKey = WerteAusListe(Values, 2),
                    BewegDatum = WerteAusListe(Values, 3),
                    BewegArtNr = WerteAusListe(Values, 4, false, true, "pbyBewegungsart(Spalte 4)"),
                    BewegArtText = WerteAusListe(Values, 5),
                    IntNrBeweg = WerteAusListe(Values, 6),
                    KzIntExt = WerteAusListe(Values, 7),
                    StWert = WerteAusListe(Values, 8),
                    AhkBetrag = WerteAusListe(Values, 9, false, true, "pcBetragBrutto(Spalte 9)"),
                    SAfa = Convert.ToDouble(WerteAusListe(Values, 10, true)),
                    NAfa = Convert.ToDouble(WerteAusListe(Values, 11, true)),
                    Nachholung = WerteAusListe(Values, 12),
                    SAfaAufzuLj = WerteAusListe(Values, 13),
                    EndeMonatSchicht = WerteAusListe(Values, 14),
                    EndeMonatIndiv = WerteAusListe(Values, 15),
                    BmglDatum = WerteAusListe(Values, 16),
                    KontoNrNeu = Convert.ToInt64(WerteAusListe(Values, 17, true)),
                    KstNrNeu = WerteAusListe(Values, 18),
                    KtrNrNeu = WerteAusListe(Values, 19),
                    FilialNrNeu = WerteAusListe(Values, 20),
                    NdNeu = WerteAusListe(Values, 21),
                    Proz1 = WerteAusListe(Values, 22),
                    Proz2 = WerteAusListe(Values, 23),
                    ZuschNd = WerteAusListe(Values, 24),
                    FoerderErst = WerteAusListe(Values, 25, false, true, "pcBetragBrutto(Spalte 25)"),
                    BuchTxt = WerteAusListe(Values, 26),
                    Bmgl = WerteAusListe(Values, 27),
                    BmglRestNd = WerteAusListe(Values, 28),
                    Erloes = WerteAusListe(Values, 29),
                    Buchgewinn = Convert.ToDouble(WerteAusListe(Values, 30, true)),
                    AltWaehrung = WerteAusListe(Values, 31),
                    AltWkz = WerteAusListe(Values, 32),
                    Kurs = WerteAusListe(Values, 33),
                    NAfaGewinn = WerteAusListe(Values, 34),
                    NAfaAufwand = WerteAusListe(Values, 35),
                    SAfaGewinn = WerteAusListe(Values, 36),
                    SAfaErtrag = WerteAusListe(Values, 37),
                    AhkAbzId = WerteAusListe(Values, 38),
                    AhkAbzugErst = WerteAusListe(Values, 39),
                    AhkAbzugNiag = WerteAusListe(Values, 40),
                    AABilMogGewinn = WerteAusListe(Values, 41),
                    AABilMogErtrag = WerteAusListe(Values, 42),
                    FoerderId = WerteAusListe(Values, 43),
                    FBw = WerteAusListe(Values, 44),
                    FBetrag = WerteAusListe(Values, 45),
                    FKZinsen = WerteAusListe(Values, 46),
                    BasisZuschrRL = WerteAusListe(Values, 47),
                    BewegID = WerteAusListe(Values, 48),
                    ZIBelegID = WerteAusListe(Values, 49),
                    UmWgID = WerteAusListe(Values, 50)
                };
                _listInvBewegung.Add(invBewegung);
            }
            catch (Exception err)
            {
                MessageBox.Show("Fehler beim Zuordnen der Inventarbewegungsdaten: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one Inventarentwicklung from columns 0 to 46; every column other than the text
        /// columns is converted to short or double.
        /// </summary>
        private bool FuelleInvEntwicklung(string[] Values)
        {
            try
            {
                Inventarentwicklung invEntwicklung = new Inventarentwicklung();
                // Convert.ToInt16 throws OverflowException outside -32768 to 32767, for example on
                // "40000", and the catch below turns that into a message and false.
                invEntwicklung.Buchungskreis = (short)Convert.ToInt16(WerteAusListe(Values, 0, true));
                invEntwicklung.FibuKonto = Convert.ToInt64(WerteAusListe(Values, 1, true, true, "plAnlStammKontoNr(Spalte 1)"));
                invEntwicklung.Inventarnummer = WerteAusListe(Values, 2, false, true, "plNr(Spalte 2)");
                invEntwicklung.Bezeichnung = WerteAusListe(Values, 3);
                invEntwicklung.Afa_Art = WerteAusListe(Values, 4);
                invEntwicklung.GesNd = (short)Convert.ToInt16(WerteAusListe(Values, 5, true));
                invEntwicklung.Afa_Prozent = WerteAusListe(Values, 6);
                invEntwicklung.GesRestNd = (short)Convert.ToInt16(WerteAusListe(Values, 7, true));
                invEntwicklung.Feld8 = WerteAusListe(Values, 8);
                invEntwicklung.Akhk_Datum = WerteAusListe(Values, 9);
                invEntwicklung.Afa_BeginnDatum = WerteAusListe(Values, 10);
                invEntwicklung.Akhk_BeginnWj = Convert.ToDouble(WerteAusListe(Values, 11, true));
                invEntwicklung.Akhk_Zugang = Convert.ToDouble(WerteAusListe(Values, 12, true));
                invEntwicklung.Akhk_Abgang = Convert.ToDouble(WerteAusListe(Values, 13, true));
                invEntwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(WerteAusListe(Values, 14, true));
                invEntwicklung.Akhk_UmbuchungMinus = Convert.ToDouble(WerteAusListe(Values, 15, true));
                invEntwicklung.Akhk_Zuschreibung = Convert.ToDouble(WerteAusListe(Values, 16, true));
                invEntwicklung.Akhk_EndeWj = Convert.ToDouble(WerteAusListe(Values, 17, true));
                invEntwicklung.Afa_BeginnWj = Convert.ToDouble(WerteAusListe(Values, 18, true));
                invEntwicklung.Afa_Zugang = Convert.ToDouble(WerteAusListe(Values, 19, true));
                invEntwicklung.Afa_ZugangTW = Convert.ToDouble(WerteAusListe(Values, 20, true));
                invEntwicklung.Afa_ZugangSoAfa = Convert.ToDouble(WerteAusListe(Values, 21, true));
                invEntwicklung.Afa_Abgang = Convert.ToDouble(WerteAusListe(Values, 22, true));
                invEntwicklung.Afa_UmbuchungPlus = Convert.ToDouble(WerteAusListe(Values, 23, true));
                invEntwicklung.Afa_UmbuchungMinus = Convert.ToDouble(WerteAusListe(Values, 24, true));
                invEntwicklung.Afa_Zuschreibung = Convert.ToDouble(WerteAusListe(Values, 25, true));
                invEntwicklung.Afa_EndeWj = Convert.ToDouble(WerteAusListe(Values, 26, true));
                invEntwicklung.Buchwert_BeginnWj = Convert.ToDouble(WerteAusListe(Values, 27, true));
                invEntwicklung.Buchwert_Zugang = Convert.ToDouble(WerteAusListe(Values, 28, true));
                invEntwicklung.Buchwert_Abgang = Convert.ToDouble(WerteAusListe(Values, 29, true));
                invEntwicklung.Buchwert_UmbuchungPlus = Convert.ToDouble(WerteAusListe(Values, 30, true));
                invEntwicklung.Buchwert_UmbuchungMinus = Convert.ToDouble(WerteAusListe(Values, 31, true));
                invEntwicklung.Buchwert_Afa = Convert.ToDouble(WerteAusListe(Values, 32, true));
                invEntwicklung.Buchwert_SoAfa = Convert.ToDouble(WerteAusListe(Values, 33, true));
                invEntwicklung.Buchwert_Zuschreibung = Convert.ToDouble(WerteAusListe(Values, 34, true));
                invEntwicklung.Buchwert_EndeWj = Convert.ToDouble(WerteAusListe(Values, 35, true));
                invEntwicklung.SoPo_BeginnWj = Convert.ToDouble(WerteAusListe(Values, 36, true));
                invEntwicklung.SoPo_Zugang = Convert.ToDouble(WerteAusListe(Values, 37, true));
                invEntwicklung.SoPo_AkhkAbzug = Convert.ToDouble(WerteAusListe(Values, 38, true));
                invEntwicklung.SoPo_Abgang = Convert.ToDouble(WerteAusListe(Values, 39, true));
                invEntwicklung.SoPo_UmbuchungPlus = Convert.ToDouble(WerteAusListe(Values, 40, true));
                invEntwicklung.SoPo_UmbuchungMinus = Convert.ToDouble(WerteAusListe(Values, 41, true));
                invEntwicklung.SoPo_Afa = Convert.ToDouble(WerteAusListe(Values, 42, true));
                invEntwicklung.SoPo_Zuschreibung = Convert.ToDouble(WerteAusListe(Values, 43, true));
                invEntwicklung.SoPo_EndeWj = Convert.ToDouble(WerteAusListe(Values, 44, true));
                invEntwicklung.UstObjekt = WerteAusListe(Values, 45);
                invEntwicklung.FkZinsen = WerteAusListe(Values, 46);
                _listInvEntwicklung.Add(invEntwicklung);
            }
            catch (Exception err)
            {
                MessageBox.Show("Fehler beim Zuordnen der Inventarentwicklungsdaten: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one InvAhkAbzInv from columns 0 to 8 and converts columns 4 to 8 to double.
        /// </summary>
        private bool FuelleAhkAbzInv(string[] Values)
        {
            try
            {
                InvAhkAbzInv ahkAbzInv = new InvAhkAbzInv();
                ahkAbzInv.AhkAbzId = WerteAusListe(Values, 0);
                ahkAbzInv.BereichsId = WerteAusListe(Values, 1);
                ahkAbzInv.WgId = WerteAusListe(Values, 2);
                ahkAbzInv.AhkAbzId = WerteAusListe(Values, 3);
                ahkAbzInv.AhkAbzugNiagSum = Convert.ToDouble(WerteAusListe(Values, 4, true));
                ahkAbzInv.AhkAbzugNiag = Convert.ToDouble(WerteAusListe(Values, 5, true));
                ahkAbzInv.AhkAbzugErstSum = Convert.ToDouble(WerteAusListe(Values, 6, true));
                ahkAbzInv.AhkAbzugAbLj = Convert.ToDouble(WerteAusListe(Values, 7, true));
                ahkAbzInv.AhkAbzugErst = Convert.ToDouble(WerteAusListe(Values, 8, true));
                _listAhkAbzInv.Add(ahkAbzInv);
            }
            catch (Exception err)
            {
                MessageBox.Show("Fehler beim Zuordnen der AhkAbzInv: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one Investitionsabzugsbetrag from columns 0 to 52. Date and flag columns stay
        /// strings, amount columns become doubles, and any column the row lacks gives 0.
        /// </summary>
        private bool FuelleIAB(string[] Values)
        {
            try
            {
                Investitionsabzugsbetrag invAbzugsbetrag = new Investitionsabzugsbetrag();

                invAbzugsbetrag.BereichsId = WerteAusListe(Values, 0);
                invAbzugsbetrag.InvestID = WerteAusListe(Values, 1);
                invAbzugsbetrag.FlagStatus = WerteAusListe(Values, 2);
                invAbzugsbetrag.InvestJahr = WerteAusListe(Values, 3);
                invAbzugsbetrag.InvestBez = WerteAusListe(Values, 4);
                invAbzugsbetrag.InvestAnfDat = WerteAusListe(Values, 5);
                invAbzugsbetrag.InvestEndDat = WerteAusListe(Values, 6);
                invAbzugsbetrag.GeplAhk = Convert.ToDouble(WerteAusListe(Values, 7, true));
                invAbzugsbetrag.GeplAhkSumme = Convert.ToDouble(WerteAusListe(Values, 8, true));
                invAbzugsbetrag.GeplAhkWjBeg = Convert.ToDouble(WerteAusListe(Values, 9, true));
                invAbzugsbetrag.GeplAhkWjEnd = Convert.ToDouble(WerteAusListe(Values, 10, true));
                invAbzugsbetrag.GeplAhkErhAkt = Convert.ToDouble(WerteAusListe(Values, 11, true));
                invAbzugsbetrag.GeplAhkErh2 = Convert.ToDouble(WerteAusListe(Values, 12, true));
                invAbzugsbetrag.GeplAhkErh3 = Convert.ToDouble(WerteAusListe(Values, 13, true));
                invAbzugsbetrag.GeplAhkAuflAkt = Convert.ToDouble(WerteAusListe(Values, 14, true));
                invAbzugsbetrag.GeplAhkAufl2 = Convert.ToDouble(WerteAusListe(Values, 15, true));
                invAbzugsbetrag.GeplAhkAufl3 = Convert.ToDouble(WerteAusListe(Values, 16, true));
                invAbzugsbetrag.GeplAhkAufl4 = Convert.ToDouble(WerteAusListe(Values, 17, true));
                invAbzugsbetrag.GeplAhkUebAkt = Convert.ToDouble(WerteAusListe(Values, 18, true));
                invAbzugsbetrag.GeplAhkUeb2 = Convert.ToDouble(WerteAusListe(Values, 19, true));
                invAbzugsbetrag.GeplAhkUeb3 = Convert.ToDouble(WerteAusListe(Values, 20, true));
                invAbzugsbetrag.GeplAhkUeb4 = Convert.ToDouble(WerteAusListe(Values, 21, true));
                invAbzugsbetrag.GeplAhkErhDat2 = WerteAusListe(Values, 22);
                invAbzugsbetrag.GeplAhkErhDat3 = WerteAusListe(Values, 23);
                invAbzugsbetrag.GeplAhkAuflDat2 = WerteAusListe(Values, 24);
                invAbzugsbetrag.GeplAhkAuflDat3 = WerteAusListe(Values, 25);
                invAbzugsbetrag.GeplAhkAuflDat4 = WerteAusListe(Values, 26);
                invAbzugsbetrag.GeplAhkUebDat2 = WerteAusListe(Values, 27);
                invAbzugsbetrag.GeplAhkUebDat3 = WerteAusListe(Values, 28);
                invAbzugsbetrag.GeplAhkUebDat4 = WerteAusListe(Values, 29);
                invAbzugsbetrag.FlagInvest1 = WerteAusListe(Values, 30);
                invAbzugsbetrag.FlagInvest2 = WerteAusListe(Values, 31);
                invAbzugsbetrag.FlagInvest3 = WerteAusListe(Values, 32);
                invAbzugsbetrag.InvestProz1 = WerteAusListe(Values, 33);
                invAbzugsbetrag.InvestProz2 = WerteAusListe(Values, 34);
                invAbzugsbetrag.InvestProz3 = WerteAusListe(Values, 35);
                invAbzugsbetrag.InvestProzGes = WerteAusListe(Values, 36);
                invAbzugsbetrag.Invest = Convert.ToDouble(WerteAusListe(Values, 37, true));
                invAbzugsbetrag.InvestSumme = Convert.ToDouble(WerteAusListe(Values, 38, true));
                invAbzugsbetrag.InvestWjBeg = Convert.ToDouble(WerteAusListe(Values, 39, true));
                invAbzugsbetrag.InvestWjEnd = Convert.ToDouble(WerteAusListe(Values, 40, true));
                invAbzugsbetrag.InvestErhAkt = Convert.ToDouble(WerteAusListe(Values, 41, true));
                invAbzugsbetrag.InvestErh2 = Convert.ToDouble(WerteAusListe(Values, 42, true));
                invAbzugsbetrag.InvestErh3 = Convert.ToDouble(WerteAusListe(Values, 43, true));
                invAbzugsbetrag.InvestAuflAkt = Convert.ToDouble(WerteAusListe(Values, 44, true));
                invAbzugsbetrag.InvestAufl2 = Convert.ToDouble(WerteAusListe(Values, 45, true));
                invAbzugsbetrag.InvestAufl3 = Convert.ToDouble(WerteAusListe(Values, 46, true));
                invAbzugsbetrag.InvestAufl4 = Convert.ToDouble(WerteAusListe(Values, 47, true));
                invAbzugsbetrag.InvestUebAkt = Convert.ToDouble(WerteAusListe(Values, 48, true));
                invAbzugsbetrag.InvestUeb2 = Convert.ToDouble(WerteAusListe(Values, 49, true));
                invAbzugsbetrag.InvestUeb3 = Convert.ToDouble(WerteAusListe(Values, 50, true));
                invAbzugsbetrag.InvestUeb4 = Convert.ToDouble(WerteAusListe(Values, 51, true));
                invAbzugsbetrag.InvestRueckJahr = WerteAusListe(Values, 52);
                _listInvestitionsabzugsbetrag.Add(invAbzugsbetrag);
            }
            catch (Exception err)
            {
                MessageBox.Show("Fehler beim Zuordnen der Investitionsabzugsbeträge: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one InvestitionsabzugsbetragInvZuordnung from columns 0 to 6, converting columns
        /// 3 and 4 to double.
        /// </summary>
        private bool FuelleIABInvZuordnung(string[] Values)
        {
            try
            {
                InvestitionsabzugsbetragInvZuordnung invZuordnung = new InvestitionsabzugsbetragInvZuordnung();
                invZuordnung.BereichsId = WerteAusListe(Values, 0);
                invZuordnung.WgID = WerteAusListe(Values, 1);
                invZuordnung.InvestID = WerteAusListe(Values, 2);
                invZuordnung.GeplAHKUeb = Convert.ToDouble(WerteAusListe(Values, 3, true));
                invZuordnung.RueckUeb = Convert.ToDouble(WerteAusListe(Values, 4, true));
                invZuordnung.RueckBez = WerteAusListe(Values, 5);
                invZuordnung.RueckDat = WerteAusListe(Values, 6);
                _listInvestitionsabzugsbetragInvZuordnung.Add(invZuordnung);
            }
            catch (Exception err)
            {
                MessageBox.Show("Fehler beim Zuordnen der InvestitionsabzugsbetragInvZuordnungen: " + err.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the cleaned value at Index. When the row is shorter than Index, the
        /// IndexOutOfRangeException is caught and an empty string ("0" for a numeric column) is returned; for a mandatory
        /// column, the label is also appended to Fehlertext, separated by ", ".
        /// </summary>
        private string WerteAusListe(string[] Values, int Index, bool Numerisch = false, bool Pflichtfeld = false, string Spalte = "")
        {
            // Any exception leads to the fallback, not only a short row. Example: with Fehlertext
            // "plNr(Spalte 31)", a further missing column 33 makes it "plNr(Spalte 31),
            // plAnlStammKontoNr(Spalte 33)".
            try
            {
                // A present value is cleaned by OhneHochkomma. An empty numeric field becomes "0"
                // there, not here, and is never counted as missing.
                return OhneHochkomma(Values[Index], Numerisch);
            }
            catch (Exception)
            {
                if (Pflichtfeld)
                {
                    Fehlertext = Fehlertext + (Fehlertext.Length > 0 ? ", " : "") + Spalte;
                }
                return Numerisch ? "0" : "";
            }
        }

        /// <summary>
        /// Null or empty input becomes "", or "0" for a numeric column, so the callers' Convert
        /// calls get a parsable zero.
        /// </summary>
        public string OhneHochkomma(string Inhalt, bool Numerisch = false)
        {
            if (string.IsNullOrEmpty(Inhalt))
            {
                if (!Numerisch)
                {
                    return "";
                }
                return "0";
            }
            if (Inhalt.Length > 0)
            {
                return Inhalt.Replace("\"", "").Trim();
            }
            return "";
        }
    }
}
