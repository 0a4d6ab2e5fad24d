/*
 * Exports one client's data of one kind into an MTA file and reports the outcome to the user. Each
 * constructor stores the client, the lists for one data kind and the output path, and sets
 * _DatenArt. SchreibeBuchungenMta then opens the file through BuildMtaBuchung and hands the lists
 * to the writer for that kind. The output path, program name, file count and messages are static
 * fields shared by all instances. A run should therefore call Init, then construct and write each
 * export in turn, then call SchreibeStatus once to show the collected result.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Daten;
using InventarBewegung = TelroVo.Toolbox.Common.Parameter.InventarBewegung;
using TelroVo.Toolbox.MTABuilder.Funktion;

namespace TelroVo.Toolbox.MTABuilder
{
    public class BuildMTA
    {
        /// <summary>
        /// Static, so it keeps the client number of the last instance built with the asset
        /// constructor until Init resets it.
        /// </summary>
        private static string _MandantNrWechsel = "";
        /// <summary>
        /// Counts successful SchreibeBuchungenMta calls across all instances; SchreibeStatus uses
        /// it to choose between singular and plural.
        /// </summary>
        private static int _AnzahlAusgabeDateien = 0;
        /// <summary>
        /// Set by every SchreibeBuchungenMta call, so the program name of the last call decides
        /// which message SchreibeStatus shows.
        /// </summary>
        private static string _ProgrammName = "";
        /// <summary>
        /// Holds the failure text from the asset export; Init clears it, and each later failure
        /// overwrites it.
        /// </summary>
        private static string _Meldetext = "";
        /// <summary>
        /// Client numbers whose asset data could not be read in a ProgDVD run, separated by comma
        /// and space, e.g. "101, 205". Init leaves it alone; only SchreibeStatus empties it.
        /// </summary>
        private static string _MandListeFehlerhaft = "";


        private Mandant _Mandant;
        private string _BeraterNr;

        private List<Buchung> _ListBuchung;
        private List<Sachkonto> _ListSachkonto;
        private List<OffenerPosten> _ListOpBuchung;
        private List<Saldo> _ListSaldoDebitoren;
        private List<Saldo> _ListSaldoKreditoren;
        private List<Saldo> _ListSaldoSachkonten;
        private List<Personenkonto> _ListeKunden;
        private List<Personenkonto> _ListeLieferanten;

        private List<Wirtschaftsgut> _ListeInventarStamm;
        private List<Inventarentwicklung> _ListeInventarEntwicklung;
        private List<InventarBewegung> _ListeInventarBewegung;
        private List<Investitionsabzugsbetrag> _ListeInvestitionsabzugsbetrag;
        private List<InvestitionsabzugsbetragInvZuordnung> _ListeInvestitionsabzugsbetragInvZuordnung;

        /// <summary>
        /// Static: every constructor overwrites it, so SchreibeBuchungenMta and SchreibeStatus use
        /// the path of the most recently constructed instance. Construct and write one export
        /// before constructing the next.
        /// </summary>
        private static string _AusgabePfad;
        private string _AusgabeRoot;
        private string _AnlageVerzeichnis;

        /// <summary>
        /// Passed on unchanged to the Fibu and OP writers.
        /// </summary>
        private int _DokumenteSBA;

        /// <summary>
        /// Selects the branch in SchreibeBuchungenMta; each constructor sets one value, and the
        /// customer/supplier constructor takes it from its caller.
        /// </summary>
        public enum DatenArt
        {
            Fibu
          , OP
          , WG
          , VZ
          , KU
          , LIE
        }
        private DatenArt _DatenArt;


        /// <summary>
        /// Resets the shared counters and texts before a run; _MandListeFehlerhaft is not touched
        /// here and is cleared only by SchreibeStatus.
        /// </summary>
        public static void Init()
        {
            _Meldetext = "";
            _AnzahlAusgabeDateien = 0;
            _MandantNrWechsel = "";

            _AusgabePfad = "";

            _ProgrammName = "";
        }


        #region "Konstruktoren"

        /// <summary>
        /// Fibu export: the bookings and the account master list are later passed together to
        /// MtaMandant.
        /// </summary>
        public BuildMTA(Mandant mandant, List<Buchung> ListBuchung, List<Sachkonto> ListSachkonto, string Ausgabepfad, int DokumenteSBA)
        {
            this._Mandant = mandant;

            this._ListBuchung = ListBuchung;
            this._ListSachkonto = ListSachkonto;

            _AusgabePfad = Ausgabepfad;

            this._DokumenteSBA = DokumenteSBA;

            this._DatenArt = DatenArt.Fibu;
        }

        public BuildMTA(Mandant mandant, List<OffenerPosten> ListOpBuchung, string Ausgabepfad, int DokumenteSBA)
        {
            this._Mandant = mandant;

            this._ListOpBuchung = ListOpBuchung;

            _AusgabePfad = Ausgabepfad;

            this._DokumenteSBA = DokumenteSBA;

            this._DatenArt = DatenArt.OP;
        }

        /// <summary>
        /// Asset export. The lists given here are used only when the provider is not torderel;
        /// otherwise the data is read from AnlageVerzeichnis at write time, and AusgabeRoot is the
        /// base of the log folder named in the ProgGDPDU error message.
        /// </summary>
        public BuildMTA(string berater, Mandant mandant, Faktoren Faktoren
                       , List<Wirtschaftsgut> ListeInventarStamm, List<Inventarentwicklung> ListeInventarEntwicklung, List<InventarBewegung> ListeInventarBewegung
                       , List<Investitionsabzugsbetrag> ListeInvestitionsabzugsbetrag, List<InvestitionsabzugsbetragInvZuordnung> ListeInvestitionsabzugsbetragInvZuordnung
                       , string AnlageVerzeichnis, string AusgabeRoot, string Ausgabepfad
                       )
        {
            this._BeraterNr = berater;

            // After this block the shared field equals mandant.MandNr whichever branch is taken.
            if (!_MandantNrWechsel.Equals(mandant.MandNr))
            {
                _MandantNrWechsel = mandant.MandNr;
            }

            this._Mandant = mandant;

            this._ListeInventarStamm = ListeInventarStamm;
            this._ListeInventarEntwicklung = ListeInventarEntwicklung;
            this._ListeInventarBewegung = ListeInventarBewegung;
            this._ListeInvestitionsabzugsbetrag = ListeInvestitionsabzugsbetrag;
            this._ListeInvestitionsabzugsbetragInvZuordnung = ListeInvestitionsabzugsbetragInvZuordnung;

            this._AnlageVerzeichnis = AnlageVerzeichnis;

            this._AusgabeRoot = AusgabeRoot;
            _AusgabePfad = Ausgabepfad;

            this._DatenArt = DatenArt.WG;
        }

        /// <summary>
        /// Balances export: debtor, creditor and general-ledger balances are later passed together
        /// to MtaMandant.
        /// </summary>
        public BuildMTA(Mandant mandant, List<Saldo> ListSaldoDebitoren, List<Saldo> ListSaldoKreditoren, List<Saldo> ListSaldoSachkonten, string Ausgabepfad)
        {
            this._Mandant = mandant;

            this._ListSaldoDebitoren = ListSaldoDebitoren;
            this._ListSaldoKreditoren = ListSaldoKreditoren;
            this._ListSaldoSachkonten = ListSaldoSachkonten;

            _AusgabePfad = Ausgabepfad;

            this._DatenArt = DatenArt.VZ;
        }
        /// <summary>
        /// TypKuLie decides which list field receives ListKuLie; with a value other than KU or LIE
        /// neither list is set.
        /// </summary>
        public BuildMTA(Mandant mandant, DatenArt TypKuLie, List<Personenkonto> ListKuLie, string Ausgabepfad)
        {
            this._Mandant = mandant;

            this._DatenArt = TypKuLie;
            _AusgabePfad = Ausgabepfad;

            switch (TypKuLie)
            {
                case DatenArt.KU:
                    this._ListeKunden = ListKuLie;
                    break;
                case DatenArt.LIE:
                    this._ListeLieferanten = ListKuLie;
                    break;
            }
		    
        }

        #endregion "Konstruktoren"

        #region "Funktionen"

        /// <summary>
        /// Writes one export of the kind fixed by the constructor and returns true on success. Each
        /// branch first opens the file with StarteMtaDatei. A successful result adds one to the
        /// shared file count. Any exception, including a fiscal-year date that Convert.ToDateTime
        /// cannot parse, is shown in a message box and returns false without counting.
        /// MandantWechsel and LetzerMandant are used only by the torderel asset read.
        /// </summary>
        public bool SchreibeBuchungenMta(string ProgrammName, Faktoren Faktoren, BkUmleiten BkUmleitung, KkUmleiten KkUmleiten, int MandantWechsel, bool LetzerMandant)
        {
            bool Rückgabe = false;
            // Names the data kind in the error message; if the exception is thrown before the
            // switch, it is still empty.
            string Bezeichnung = "";
            _ProgrammName = ProgrammName;

            try
            {
                BuildMtaBuchung buildMtaAusgabe = new BuildMtaBuchung
                {
                    MtaFilePath = _AusgabePfad,
                    MandantNr = this._Mandant.MandNr,
                    WjVonDate = Convert.ToDateTime(this._Mandant.WjVon),
                    WjBisDate = Convert.ToDateTime(this._Mandant.WjBis),

                    Faktoren = Faktoren
                };
                // Both redirection objects are stored on the writer object that every per-kind
                // writer below receives.
                buildMtaAusgabe.BkUmleitung = BkUmleitung;
                buildMtaAusgabe.KkUmleiten = KkUmleiten;

                switch (_DatenArt)
                {
                    case DatenArt.Fibu:
                        Bezeichnung = "Fibu Buchungen";
                        Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                        if (Rückgabe)
                        {
                            MtaMandant mtaMandant = new MtaMandant(this._Mandant);
                            Rückgabe = mtaMandant.GetMtaMandant(buildMtaAusgabe, this._ListBuchung, this._ListSachkonto, this._DokumenteSBA, 0, Faktoren.Buchung_Dateien_Monatlich);
                        }
                        break;

                    case DatenArt.OP:
                        Bezeichnung = "OP Buchungen";
                        Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                        if (Rückgabe)
                        {
                            MtaMandant mtaMandant = new MtaMandant(this._Mandant);
                            Rückgabe = mtaMandant.GetMtaMandant(buildMtaAusgabe, this._ListOpBuchung, 0);
                        }
                        break;

                    case DatenArt.WG:
                        Bezeichnung = "Wirtschaftsgüter";

                        // Becomes true only when at least one asset record passes the booking-area
                        // redirection; it is passed to MtaWGAnlagevermoegen.
                        bool istInvLeer = false;

                        // Comparison ignores case: "TORDEREL" and "Torderel" both take this path. A null
                        // ProviderName throws, and the catch below reports it.
                        if (Faktoren.ProviderName.ToLower() == "torderel")
                        {
                            DatenEinlesen datenEinlesen = new DatenEinlesen();

                            // Reads this client's asset data for the fiscal year starting at
                            // WjVon; the returned status decides between error, empty and OK.
                            DatenEinlesen.Lesestatus Status = datenEinlesen.AnbDatenEinlesen(_AnlageVerzeichnis, _AusgabeRoot, ProgrammName, _BeraterNr, _Mandant.MandNr, _Mandant.WjVon, MandantWechsel, LetzerMandant);
                            if (Status == DatenEinlesen.Lesestatus.Fehler)
                            {
                                Rückgabe = false;

                                // Only ProgGDPDU and ProgDVD set a message; any other program name
                                // just returns false.
                                switch (ProgrammName)
                                {
                                    case Static.ProgGDPDU:
                                        // Each failing client overwrites this text, so after
                                        // several failures only the folder of the last one is
                                        // shown.
                                        _Meldetext = "Die Erstellung der MTA-Datei für die Anlagenbuchhaltung war nicht möglich. Einzelheiten entnehmen Sie bitte der Protokolldatei 'MTA-Konvertierung.LOG'" +
                                                     "\n\r" +
                                                     "im Verzeichnis '" + System.IO.Path.Combine(_AusgabeRoot, this._BeraterNr, this._Mandant.MandNr) + "'";
                                        break;
                                    case Static.ProgDVD:
                                        // Each listed client number is compared whole, so a number
                                        // that is part of one already listed, e.g. "12" inside "123",
                                        // is still added.
                                        if (_MandListeFehlerhaft.Length > 0)
                                        {
                                            if (Array.IndexOf(_MandListeFehlerhaft.Split(new[] { ", " }, StringSplitOptions.None), this._Mandant.MandNr) < 0)
                                            {
                                                _MandListeFehlerhaft = _MandListeFehlerhaft + ", " + this._Mandant.MandNr;
                                            }
                                        }
                                        else
                                        {
                                            _MandListeFehlerhaft = this._Mandant.MandNr;
                                        }
                                        // The article follows the list: "101" gives "den", while
                                        // "101, 205" gives "die".
                                        _Meldetext = "Die Erstellung der MTA-Datei für die Anlagenbuchhaltung war nicht möglich für " + (_MandListeFehlerhaft.Contains(",") ? "die" : "den") + " Mandanten";
                                        break;
                                }
                            }
                            else if (Status == DatenEinlesen.Lesestatus.Leer)
                            {
                                // No data to export: the method returns false without a message,
                                // and no file is started.
                                Rückgabe = false;
                            }
                            else if (Status == DatenEinlesen.Lesestatus.OK)
                            {
                                // An area counts when ErsetzeBk maps its BereichsId to anything
                                // other than "0"; one such area makes istInvLeer true.
                                istInvLeer = (datenEinlesen.listInvBereich.FindAll(x => !BkUmleitung.ErsetzeBk(x.BereichsId).Equals("0"))).Count > 0;

                                // From here on the lists just read by datenEinlesen are written,
                                // not the lists given to the constructor.
                                Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                                MtaWGAnlagevermoegen mtaWGAnlagevermoegen = new MtaWGAnlagevermoegen(
                                    this._Mandant.MandNr, this._Mandant.WjVon, this._Mandant.WjBis, istInvLeer);
                                Rückgabe = mtaWGAnlagevermoegen.GetMtaAnlagevermoegen(buildMtaAusgabe, 
                                                                                      datenEinlesen.listInvStamm, datenEinlesen.listInvEntwicklung, datenEinlesen.listInvBewegung, 
                                                                                      datenEinlesen.listInvestitionsabzugsbetrag, datenEinlesen.listInvestitionsabzugsbetragInvZuordnung, 0);
                            }
                        }
                        else
                        {
                            // Adds up the stock, development and movement records whose booking
                            // area iErsetzeBK maps above 0. For example, 2 + 0 + 1 = 3 gives true,
                            // and 0 + 0 + 0 gives false.
                            istInvLeer = (this._ListeInventarStamm.FindAll(x => BkUmleitung.iErsetzeBK(x.Buchungskreis) > 0)).Count
                                       + (this._ListeInventarEntwicklung.FindAll(x => BkUmleitung.iErsetzeBK(x.Buchungskreis) > 0)).Count
                                       + (this._ListeInventarBewegung.FindAll(x => BkUmleitung.iErsetzeBK(x.Buchungskreis) > 0)).Count > 0;


                            Rückgabe = true;
                            Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                            if (Rückgabe)
                            {
                                MtaWGAnlagevermoegen mtaWGAnlagevermoegen = new MtaWGAnlagevermoegen(this._Mandant.MandNr, this._Mandant.WjVon, this._Mandant.WjBis, istInvLeer);
                                Rückgabe = mtaWGAnlagevermoegen.GetMtaAnlagevermoegen(buildMtaAusgabe, 
                                                                                      this._ListeInventarStamm, this._ListeInventarEntwicklung, this._ListeInventarBewegung, 
                                                                                      this._ListeInvestitionsabzugsbetrag, this._ListeInvestitionsabzugsbetragInvZuordnung, 0);
                            }
                        }
                        break;

                    case DatenArt.VZ:
                        Bezeichnung = "Verkehrszahlen";
                        Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                        if (Rückgabe)
                        {
                            MtaMandant mtaMandant = new MtaMandant(this._Mandant);
                            Rückgabe = mtaMandant.GetMtaMandant(buildMtaAusgabe, this._ListSaldoDebitoren, this._ListSaldoKreditoren, this._ListSaldoSachkonten, 0);
                        }
                        break;
                    case DatenArt.KU:
                        Bezeichnung = "Kunden";
                        Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                        if (Rückgabe)
                        {
                            MtaPersKundLief mtaPersKundLief = new MtaPersKundLief(this._DatenArt);
                            // Writes each customer as its own record and then finishes the file.
                            Rückgabe = mtaPersKundLief.SchreibeMtaObjekt(buildMtaAusgabe, this._ListeKunden, 0, false);
                        }
                        break;
                    case DatenArt.LIE:
                        Bezeichnung = "Lieferanten";
                        Rückgabe = buildMtaAusgabe.StarteMtaDatei(_DatenArt);
                        if (Rückgabe)
                        {
                            MtaPersKundLief mtaPersKundLief = new MtaPersKundLief(this._DatenArt);
                            Rückgabe = mtaPersKundLief.SchreibeMtaObjekt(buildMtaAusgabe, this._ListeLieferanten, 0, false);
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Schreiben der " + Bezeichnung + " " + "\r\n" + ex.Message);
                return false;
            }
            // Only a successful export is counted.
            if (Rückgabe) 
                _AnzahlAusgabeDateien++;
            return Rückgabe;
        }

        /// <summary>
        /// Shows the summary for the whole run; call it once, after the last SchreibeBuchungenMta.
        /// </summary>
        public static void SchreibeStatus()
        {
            string _Meldung;
            switch (_ProgrammName)
            {
                case Static.ProgGDPDU:
                    // The plural "Dateien" appears only for two or more files; with one or zero
                    // files the text reads "Datei".
                    _Meldung = "Datei" + (_AnzahlAusgabeDateien > 1 ? "en" : "") + " gespeichert unter " + _AusgabePfad;
                    if (_Meldetext.Length > 0)
                    {
                        _Meldung += "\r\n\r\n" + _Meldetext;
                    }
                    // _Meldung always holds at least the saved-to text here, so the box appears on
                    // every ProgGDPDU run.
                    if (_Meldung.Length > 0 || _Meldetext.Length > 0)
                    {
                        MessageBox.Show(_Meldung, "Hinweis Akte MTA", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    break;
                case Static.ProgDVD:
                    if (_MandListeFehlerhaft.Length > 0)
                    {
                        // A comma means more than one client, which switches the wording to
                        // plural: "den Protokolldateien der" instead of "der Protokolldatei des".
                        bool MandListKomplett = _MandListeFehlerhaft.Contains(",");

                        MessageBox.Show(_Meldetext + "\r\n\r\n" + _MandListeFehlerhaft
                                      + "\r\n\r\n"
                                      + "Einzelheiten entnehmen Sie bitte de" + (MandListKomplett ? "n" : "r") + " Protokolldatei" + (MandListKomplett ? "en der" : " des") + " Mandanten. "
                                      + "Sie finden die zugehörige Protokolldatei" + (MandListKomplett ? "en" : "") + " jeweils im Exportverzeichis des Mandanten."
                                       , "Hinweis Akte MTA", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    // Cleared whether or not a box was shown, so the next ProgDVD run starts with
                    // an empty list.
                    _MandListeFehlerhaft = "";
                    break;
            }
        }
        #endregion "Funktionen"
    }
}
