/*
 * Exports a client's debtor and creditor master accounts and its open and settled items, either as
 * CSV files below faktoren.PathExport or into SQL Server tables, as faktoren.OptExportSql chooses.
 * Get_Choice_Auswertungen drives the run: it resolves the fiscal year, fetches each data set with
 * an Abruf method and passes non-empty lists to a CSV writer or an ExportSQL method. The SQL
 * helpers share the Connection field, which is set only through pruefenSQLTabelllevorhanden, so
 * that check must run first; each helper opens and closes the connection itself. Each SQL export
 * deletes the client's rows that carry another export timestamp, then bulk-inserts the new list.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using Addison.Connect.ATools;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    //IndvADD - Zugehörige Objeke
    public class IndvADD2513575_Choice
    {

        #region Definition der Variablen-Deklarationen
        /////////////////////////////////////////
        //Definition der Variablen-Deklarationen
        #region SQL



        private SqlConnection Connection = null;

        #endregion
        #endregion

        /////////////////////////////////////////
        //Definition der Routinen
        #region public interface
        #region Get_Choice_Auswertungen
        public void Get_Choice_Auswertungen(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren, Parameter parameter)
        {
            //Belegerstellungsdatum der auszugebenen Datensätze
            DateTime exportdatum = DateTime.Now;
            // mandant is assigned only inside the addBOManager check below. It comes from the
            // manager's indexer by faktoren.MandantNummer, and every fetch method receives it for
            // the client number.
            IAddMandant mandant;

            //Auslesen des über den DestinationManager gewählten Ausgabeorts der Datensätze (data - Pfad des entsprechenden ZMIS)
            AddDestinationManager datapathZMIS = new AddDestinationManager();
            // The settings list stays empty unless a data path is set and the settings file
            // already contains the [2513575] section. On a first run the file is only created or
            // extended.
            List<IndvADD2513575_Choice_CustomerSettings> customerSettings = new List<IndvADD2513575_Choice_CustomerSettings>();
            // The destination manager's "datapath" entry is the base folder for the settings file;
            // an empty string skips the whole settings check.
            string zmisdatapath = datapathZMIS["datapath"];

            if (zmisdatapath != "")
            {
                //Prüfen ob die Customer Settings vorhanden, sowie auslesen selbiger
                customerSettings = PruefenCustomerSettings(zmisdatapath);
            }

            // Without a business-object manager the method returns without any output.
            if (addBOManager != null)
            {
                mandant = addBOManager[faktoren.MandantNummer];

                // Only a client with an accounting project is exported; for other clients nothing
                // is fetched or written.
                if (mandant.GetFibuProject != null)
                {
                    // This project object serves the fiscal-year lookup here; each fetch method
                    // attaches its own project to the same client number.
                    AddFibuProjectImp projekt = new AddFibuProjectImp();
                    projekt.AttachMandantenNr(mandant.m_MandantenNr);
                    RwFibuWJ wj = projekt.GetLastWJ;

                    // A start date of 01.01.1900 marks that no year was chosen.
                    if (faktoren.JahrVon.Date == new DateTime(1900, 1, 1))
                    {
                        // With no year chosen, the most recent fiscal year becomes the export
                        // range. Its begin and end fill JahrVon/JahrBis and the settled-date
                        // window, and periods 1 to 14 are selected. The values are written into
                        // the caller's faktoren and parameter objects, so they stay set after the
                        // call.
                        wj = projekt.GetLastWJ;
                        faktoren.JahrVon = wj.m_Beginn;
                        faktoren.JahrBis = wj.m_Ende;
                        faktoren.PeriodeVon = 1;
                        faktoren.PeriodeBis = 14;
                        faktoren.AusgezifferteDatumVon = wj.m_Beginn;
                        faktoren.AusgezifferteDatumBis = wj.m_Ende;

                        // The four range strings get the fiscal-year dates as short-date text in
                        // the current culture. They are the von and bis values later handed to
                        // AbrufOffenePosten.
                        parameter.AusgeziffertDebitorVon = wj.m_Beginn.ToShortDateString();
                        parameter.AusgeziffertDebitorBis = wj.m_Ende.ToShortDateString();
                        parameter.AusgeziffertKreditorVon = wj.m_Beginn.ToShortDateString();
                        parameter.AusgeziffertKreditorBis = wj.m_Ende.ToShortDateString();
                    }
                    else
                    {
                        // With an explicit start date, the fiscal year containing faktoren.JahrVon
                        // is looked up, and faktoren and parameter keep the caller's values.
                        wj = projekt.get_GetWJDate(faktoren.JahrVon);
                    }

                    //Erstellung der Format - CSV Dateien

                    List<IndvADD2513575_Choice_OffenePosten> ausOPKunde = new List<IndvADD2513575_Choice_OffenePosten>();
                    // The steps below run in a fixed order: debtor and creditor master accounts,
                    // open debtor and creditor items, then settled debtor and creditor items. A
                    // step whose list is empty writes nothing, neither a file nor a table change.
                    List<IndvADD2513575_Choice_OffenePosten> ausOPLief = new List<IndvADD2513575_Choice_OffenePosten>();
                    List<IndvADD2513575_Choice_OffenePosten> ausgezifferteKunde = new List<IndvADD2513575_Choice_OffenePosten>();
                    List<IndvADD2513575_Choice_OffenePosten> ausgezifferteLief = new List<IndvADD2513575_Choice_OffenePosten>();
                    List<IndvADD2513575_Choice_Personenkontenstamm> personenkontenDeb = new List<IndvADD2513575_Choice_Personenkontenstamm>();
                    List<IndvADD2513575_Choice_Personenkontenstamm> personenkontenKred = new List<IndvADD2513575_Choice_Personenkontenstamm>();

                    // Debtor and creditor master accounts go into one SQL table. Its delete keeps
                    // rows whose Exportdatum equals this run's exportdatum, taken once at the
                    // start, so the creditor step does not remove the debtor rows just written.
                    personenkontenDeb.Clear();
                    personenkontenDeb = AbrufenPersonenkonten(faktoren, "Debitoren", mandant, exportdatum);
                    if (personenkontenDeb.Count() > 0)
                    {
                        // OptExportSql chooses the target for every step; in CSV mode each step
                        // writes its own timestamped file.
                        if (faktoren.OptExportSql)
                        {
                            ExportSQLPersonenkonten(faktoren, personenkontenDeb, parameter);
                        }
                        else
                        {
                            SchreibenPersonenkonten(personenkontenDeb, "_Stamm_Debitoren_", faktoren);
                        }
                    }
                    // Creditor master accounts follow the same flow with their own CSV name.
                    personenkontenKred.Clear();
                    personenkontenKred = AbrufenPersonenkonten(faktoren, "Kreditoren", mandant, exportdatum);
                    if (personenkontenKred.Count() > 0)
                    {
                        if (faktoren.OptExportSql)
                        {
                            ExportSQLPersonenkonten(faktoren, personenkontenKred, parameter);
                        }
                        else
                        {
                            SchreibenPersonenkonten(personenkontenKred, "_Stamm_Kreditoren_", faktoren);
                        }
                    }

                    personenkontenDeb.Clear();
                    personenkontenKred.Clear();

                    // Open debtor items: ausgeziffert=false takes every item the search reports as
                    // open for the debtor accounts between the two parameter values.
                    ausOPKunde = AbrufOffenePosten(mandant, parameter.AusgeziffertDebitorVon, parameter.AusgeziffertDebitorBis, "Debitoren", false, faktoren, exportdatum);
                    if (ausOPKunde.Count > 0)
                    {
                        if (faktoren.OptExportSql)
                        {
                            // Open debtor and creditor items share one SQL table. The same
                            // exportdatum rule keeps the debtor rows when the creditor step
                            // deletes.
                            ExportSQLOffenePosten(faktoren, ausOPKunde, "Choice_OffenePosten", parameter);
                        }
                        else
                        {
                            SchreibenDateien(faktoren, ausOPKunde, "_Op_Debitoren_");
                        }
                        ausOPKunde.Clear();
                    }

                    ausOPLief = AbrufOffenePosten(mandant, parameter.AusgeziffertKreditorVon, parameter.AusgeziffertKreditorBis, "Kreditoren", false, faktoren, exportdatum);
                    if (ausOPLief.Count > 0)
                    {
                        if (faktoren.OptExportSql)
                        {
                            ExportSQLOffenePosten(faktoren, ausOPLief, "Choice_OffenePosten", parameter);
                        }
                        else
                        {
                            SchreibenDateien(faktoren, ausOPLief, "_Op_Kreditoren_");
                        }
                        ausOPLief.Clear();
                    }

                    // Settled items: ausgeziffert=true keeps only items settled within
                    // faktoren.AusgezifferteDatumVon..Bis. They go to a separate SQL table or to
                    // CSV files named for settled items.
                    ausgezifferteKunde = AbrufOffenePosten(mandant, parameter.AusgeziffertDebitorVon, parameter.AusgeziffertDebitorBis, "Debitoren", true, faktoren, exportdatum);
                    if (ausgezifferteKunde.Count > 0)
                    {
                        if (faktoren.OptExportSql)
                        {
                            ExportSQLOffenePostenausgeziffert(faktoren, ausgezifferteKunde, "Choice_ausgezifferte_OffenePosten", parameter);
                        }
                        else
                        {
                            SchreibenDateien(faktoren, ausgezifferteKunde, "_ausgeglichene_Debitoren_OP");
                        }
                        ausgezifferteKunde.Clear();
                    }

                    // Settled creditor items go into the same settled-item table as the debtors.
                    ausgezifferteLief = AbrufOffenePosten(mandant, parameter.AusgeziffertKreditorVon, parameter.AusgeziffertKreditorBis, "Kreditoren", true, faktoren, exportdatum);
                    if (ausgezifferteLief.Count > 0)
                    {
                        if (faktoren.OptExportSql)
                        {
                            ExportSQLOffenePostenausgeziffert(faktoren, ausgezifferteLief, "Choice_ausgezifferte_OffenePosten", parameter);
                        }
                        else
                        {
                            SchreibenDateien(faktoren, ausgezifferteLief, "_ausgeglichene_Kreditoren_OP");
                        }
                        ausgezifferteLief.Clear();
                    }
                }
            }
        }
        #endregion
        #region ExportSQLOffenePostenausgeziffert
        /// <summary>
        /// posten must hold at least one item, because its first entry supplies the export
        /// timestamp for the delete. The table is created when missing and then checked again;
        /// delete and insert only run when that second check finds it.
        /// </summary>
        private void ExportSQLOffenePostenausgeziffert(Faktoren faktoren, List<IndvADD2513575_Choice_OffenePosten> posten, string tabellenname, Parameter parameter)
        {
            if (!pruefenSQLTabelllevorhanden(tabellenname, parameter))
            {
                anlegenSQLTabelle(tabellenname);
            }
            if (pruefenSQLTabelllevorhanden(tabellenname, parameter))
            {
                List<SQLValue> whereBedingungen = new List<SQLValue>();
                whereBedingungen.Add(new SQLValue() { Name = "Mandant", Value = faktoren.MandantNummer.ToString(), pruefung = "=" });
                // Together with the Mandant condition, this removes the client's rows from other
                // runs. The timestamp goes in as DateTime.ToString() text.
                whereBedingungen.Add(new SQLValue() { Name = "Exportdatum", Value = posten.Select(x => x.Exportdatum).First().ToString(), pruefung = "<>" });
                // erzeugeninArgument returns an empty string only when the window's start month
                // lies after its end month; the Ausgleichsdatum condition is then left out.
                string inArgument = erzeugeninArgument(faktoren.AusgezifferteDatumVon, faktoren.AusgezifferteDatumBis);
                if (inArgument != "")
                {
                    // Value carries the closing parenthesis and pruefung the opening one, so
                    // loeschenInhaltSQLTabelle produces Ausgleichsdatum in ('…','…' ). This list
                    // is placed into the SQL text directly rather than bound as a parameter.
                    whereBedingungen.Add(new SQLValue() { Name = "Ausgleichsdatum", Value = inArgument + " )", pruefung = " in (" });
                }

                // Delete and bulk insert each open and close Connection on their own; no
                // transaction spans the two.
                loeschenInhaltSQLTabelle(tabellenname, whereBedingungen);
                insertPostenBulkInsert(posten, tabellenname);
            }
        }

        /// <summary>
        /// Produces the body of an SQL IN list. It holds one quoted dd.MM.yyyy text for the first
        /// day of each month, from vonFaktoren's month to bisFaktoren's month, both inclusive,
        /// separated by commas. Example: a window from mid-November to mid-January yields '01.11.',
        /// '01.12.', '31.12.' and '01.01.', each followed by its year.
        /// </summary>
        private string erzeugeninArgument(DateTime vonFaktoren, DateTime bisFaktoren)
        {
            string inArgument = "";
            // Day and time are cut off so the loop steps cleanly by whole months.
            DateTime beginn = new DateTime(vonFaktoren.Year, vonFaktoren.Month, 1);
            DateTime ende = new DateTime(bisFaktoren.Year, bisFaktoren.Month, 1);

            for (DateTime i = beginn; i <= ende; i = i.AddMonths(1))
            {
                // December adds a second entry. In the custom format "31.MM.yyyy" the digits 3 and
                // 1 are not format specifiers and are copied literally, so that entry reads 31.12
                // of the same year.
                switch (i.Month)
                {
                    case 12:
                        inArgument = inArgument + "'" + i.ToString("dd.MM.yyyy") + "'";
                        inArgument += ",";
                        inArgument = inArgument + "'" + i.ToString("31.MM.yyyy") + "'";
                        break;
                    default:
                        inArgument = inArgument + "'" + i.ToString("dd.MM.yyyy") + "'";
                        break;
                }

                // A comma follows every month except the last. The equality test works because i
                // and ende are both first-of-month values at midnight, and the loop stops right
                // after reaching ende.
                if (i != ende)
                {
                    inArgument += ",";
                }
            }
            return inArgument;
        }
        #endregion
        #region ExportSQLOffenePosten
        /// <summary>
        /// Replaces the client's open items in tabellenname: create the table if missing, re-check,
        /// delete all of the client's rows with another export timestamp, then bulk-insert posten.
        /// Unlike the settled variant, no date condition narrows the delete. posten must be
        /// non-empty for the timestamp lookup.
        /// </summary>
        private void ExportSQLOffenePosten(Faktoren faktoren, List<IndvADD2513575_Choice_OffenePosten> posten, string tabellenname, Parameter parameter)
        {
            if (!pruefenSQLTabelllevorhanden(tabellenname, parameter))
            {
                anlegenSQLTabelle(tabellenname);
            }
            if (pruefenSQLTabelllevorhanden(tabellenname, parameter))
            {
                List<SQLValue> whereBedingungen = new List<SQLValue>();
                whereBedingungen.Add(new SQLValue() { Name = "Mandant", Value = faktoren.MandantNummer.ToString(), pruefung = "=" });
                whereBedingungen.Add(new SQLValue() { Name = "Exportdatum", Value = posten.Select(x => x.Exportdatum).First().ToString(), pruefung = "<>" });

                loeschenInhaltSQLTabelle(tabellenname, whereBedingungen);
                insertPostenBulkInsert(posten, tabellenname);
            }
        }
        #endregion
        #region ExportSQLBuchungen
        /// <summary>
        /// Replaces the client's bookings of one fiscal year. Rows with the same Mandant and
        /// WirtschaftsjahrAnfang but another Exportdatum are deleted, then the list is
        /// bulk-inserted. Both values come from the first booking, so the list must be non-empty
        /// and its entries are expected to share one fiscal year.
        /// </summary>
        private void ExportSQLBuchungen(Faktoren faktoren, List<IndvADD2513575_Choice_Buchung> aDDISONBuchungen, Parameter parameter)
        {
            if (!pruefenSQLTabelllevorhanden("Choice_Buchungen", parameter))
            {
                anlegenSQLTabelle("Choice_Buchungen");
            }
            if (pruefenSQLTabelllevorhanden("Choice_Buchungen", parameter))
            {
                List<SQLValue> whereBedingungen = new List<SQLValue>();
                whereBedingungen.Add(new SQLValue() { Name = "Mandant", Value = faktoren.MandantNummer.ToString(), pruefung = "=" });
                whereBedingungen.Add(new SQLValue() { Name = "WirtschaftsjahrAnfang", Value = aDDISONBuchungen.Select(x => x.WirtschaftsjahrAnfang).First().ToString(), pruefung = "=" });
                whereBedingungen.Add(new SQLValue() { Name = "Exportdatum", Value = aDDISONBuchungen.Select(x => x.Exportdatum).First().ToString(), pruefung = "<>" });

                loeschenInhaltSQLTabelle("Choice_Buchungen", whereBedingungen);
                insertBuchungenBulkInsert(aDDISONBuchungen);
            }
        }
        #endregion
        #region ExportSQLPersonenkonten
        /// <summary>
        /// Master-account variant of the same pattern, keyed by client and fiscal-year start. Both
        /// the debtor and the creditor list pass through here into one table.
        /// </summary>
        private void ExportSQLPersonenkonten(Faktoren faktoren, List<IndvADD2513575_Choice_Personenkontenstamm> listeKonten, Parameter parameter)
        {
            if (!pruefenSQLTabelllevorhanden("Choice_Personenkonten", parameter))
            {
                anlegenSQLTabelle("Choice_Personenkonten");

            }
            if (pruefenSQLTabelllevorhanden("Choice_Personenkonten", parameter))
            {
                List<SQLValue> whereBedingungen = new List<SQLValue>();
                whereBedingungen.Add(new SQLValue() { Name = "Mandant", Value = faktoren.MandantNummer.ToString(), pruefung = "=" });
                whereBedingungen.Add(new SQLValue() { Name = "WirtschaftsjahrAnfang", Value = listeKonten.Select(x => x.WirtschaftsjahrAnfang).First().ToString(), pruefung = "=" });
                whereBedingungen.Add(new SQLValue() { Name = "Exportdatum", Value = listeKonten.Select(x => x.Exportdatum).First().ToString(), pruefung = "<>" });

                loeschenInhaltSQLTabelle("Choice_Personenkonten", whereBedingungen);
                insertPersonenkontenBulkInsert(listeKonten);
            }
        }
        #endregion
        #region schreibenBuchungen
        /// <summary>
        /// Writes bookings as UTF-8 CSV files, each with a header taken from its first booking.
        /// Without wj, all bookings go into one file named after dateiname. With wj, they are split
        /// by account range into three files with fixed names, and dateiname is not used.
        /// </summary>
        private void schreibenBuchungen(Faktoren faktoren, List<IndvADD2513575_Choice_Buchung> buchungen, string dateiname, RwFibuWJ wj = null, IAddMandant mandant = null)
        {
            List<string> CSVListe = new List<string>();


            //Erstellen der Dateinamenserweiterung mit der aktuellen Zeit
            string dateinamenserweiterung = DateTime.Now.ToString("yyyyMMddhhmmss");

            //Erstellen der Dateinamenserweiterung mit dem CSV Endung
            string ext = ".csv";

            if (wj == null)
            {
                if (buchungen.Count() > 0)
                {
                    CSVListe.Add(buchungen.First().HeaderBuchung(faktoren));
                    foreach (IndvADD2513575_Choice_Buchung buchung in buchungen)
                    {
                        CSVListe.Add(buchung.StringAusgabe(faktoren));
                    }

                    // The target folder is PathExport\<client>\<JahrVon>-<JahrBis>, with dates as
                    // short-date text of the current culture, and it is created when missing. All
                    // CSV writers in this class use this same folder.
                    string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                    string Dateiname = faktoren.MandantNummer.ToString() + "_" + dateiname + "_" + dateinamenserweiterung + ext;

                    if (!(Directory.Exists(Pfad)))
                    {
                        Directory.CreateDirectory(Pfad);
                    }

                    File.WriteAllLines(Path.Combine(Pfad, Dateiname), CSVListe.ToArray(), System.Text.Encoding.UTF8);
                }
            }
            else
            {
                if (buchungen.Count() > 0)
                {
                    // Each range runs from the first to the last account number of its collection
                    // in wj. These numbers and every KONTO are compared as Int64, so the account
                    // numbers must parse as whole numbers.
                    string debitorenvon = wj.m_Debitorkonten.GetFirst.m_KontoNr;
                    string debitorenbis = wj.m_Debitorkonten.GetLast.m_KontoNr;
                    string kreditorenvon = wj.m_Kreditorkonten.GetFirst.m_KontoNr;
                    string kreditorenbis = wj.m_Kreditorkonten.GetLast.m_KontoNr;
                    string sachkontenvon = wj.m_Sachkonten.GetFirst.m_KontoNr;
                    string sachkontenbis = wj.m_Sachkonten.GetLast.m_KontoNr;

                    // A booking is written to each file whose range contains its KONTO; a booking
                    // outside all three ranges appears in none of them.
                    var sachkonten = buchungen.Where(x => x.KONTO >= Convert.ToInt64(sachkontenvon) && x.KONTO <= Convert.ToInt64(sachkontenbis));

                    if (sachkonten.Count() > 0)
                    {
                        CSVListe.Clear();
                        CSVListe.Add(sachkonten.First().HeaderBuchung(faktoren));
                        foreach (IndvADD2513575_Choice_Buchung buchung in sachkonten)
                        {
                            CSVListe.Add(buchung.StringAusgabe(faktoren));
                        }

                        string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                        // The three files share the timestamp taken once at the start of the
                        // method and differ only in their fixed middle part.
                        string Dateiname = faktoren.MandantNummer.ToString() + "_Kontenblaetter_Sachkonten_" + dateinamenserweiterung + ext;

                        if (!(Directory.Exists(Pfad)))
                        {
                            Directory.CreateDirectory(Pfad);
                        }

                        File.WriteAllLines(Path.Combine(Pfad, Dateiname), CSVListe.ToArray(), System.Text.Encoding.UTF8);
                        CSVListe.Clear();
                    }

                    // Debtor bookings repeat the steps with the debtor range.
                    var debitoren = buchungen.Where(x => x.KONTO >= Convert.ToInt64(debitorenvon) && x.KONTO <= Convert.ToInt64(debitorenbis));

                    if (debitoren.Count() > 0)
                    {
                        CSVListe.Clear();
                        CSVListe.Add(debitoren.First().HeaderBuchung(faktoren));
                        foreach (IndvADD2513575_Choice_Buchung buchung in debitoren)
                        {
                            CSVListe.Add(buchung.StringAusgabe(faktoren));
                        }

                        string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                        string Dateiname = faktoren.MandantNummer.ToString() + "_Kontenblaetter_Debitoren_" + dateinamenserweiterung + ext;

                        if (!(Directory.Exists(Pfad)))
                        {
                            Directory.CreateDirectory(Pfad);
                        }

                        File.WriteAllLines(Path.Combine(Pfad, Dateiname), CSVListe.ToArray(), System.Text.Encoding.UTF8);
                        CSVListe.Clear();
                    }

                    var kreditoren = buchungen.Where(x => x.KONTO >= Convert.ToInt64(kreditorenvon) && x.KONTO <= Convert.ToInt64(kreditorenbis));

                    if (kreditoren.Count() > 0)
                    {
                        CSVListe.Clear();
                        CSVListe.Add(kreditoren.First().HeaderBuchung(faktoren));
                        foreach (IndvADD2513575_Choice_Buchung buchung in kreditoren)
                        {
                            CSVListe.Add(buchung.StringAusgabe(faktoren));
                        }

                        string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                        string Dateiname = faktoren.MandantNummer.ToString() + "_Kontenblaetter_Kreditoren_" + dateinamenserweiterung + ext;

                        if (!(Directory.Exists(Pfad)))
                        {
                            Directory.CreateDirectory(Pfad);
                        }

                        File.WriteAllLines(Path.Combine(Pfad, Dateiname), CSVListe.ToArray(), System.Text.Encoding.UTF8);
                        CSVListe.Clear();
                    }
                }
            }
        }
        #endregion
        #region PruefenCustomerSettings
        /// <summary>
        /// Prüfen, ob die CustomerSettings-Ini vorhanden ist, und legt das File mit den relevantem Inhalt an falls es nicht existiert
        /// </summary>
        /// <param name="zmisdatapath"></param>
        /// <returns></returns>
        private List<IndvADD2513575_Choice_CustomerSettings> PruefenCustomerSettings(string zmisdatapath)
        {
            // Returns an empty list whenever the section had to be written in this call, because
            // the new template lines are not parsed until a later run.
            List<IndvADD2513575_Choice_CustomerSettings> customerSettings = new List<IndvADD2513575_Choice_CustomerSettings>();

            //customerSettings Datei die erstellt oder ergänzt werden soll
            List<string> customerInhalt = fuellenCustomerSettings();
            string pfad;
            System.IO.FileStream file;

            // The settings file is kept in the DesktopToolbox folder below the data path, and the
            // folder is created when missing. If it still does not exist afterwards, pfad stays
            // empty and no file is read or written.
            if (Directory.Exists(Path.Combine(zmisdatapath, "DesktopToolbox")))
            {
                pfad = Path.Combine(zmisdatapath, "DesktopToolbox");
            }
            else
            {
                Directory.CreateDirectory(Path.Combine(zmisdatapath, "DesktopToolbox"));
                if (Directory.Exists(Path.Combine(zmisdatapath, "DesktopToolbox")))
                {
                    pfad = Path.Combine(zmisdatapath, "DesktopToolbox");
                }
                else
                {
                    pfad = "";
                }
            }

            if (pfad != "")
            {
                if (File.Exists(Path.Combine(pfad, "CustomerSettings.ini")))
                {
                    //es wird geprüft ob das File den relevanten Inhalt hält, und wenn nicht soll das eintsprechende File ergänzt werden
                    List<string> customerIn = File.ReadAllLines(Path.Combine(pfad, "CustomerSettings.ini"), System.Text.Encoding.Default).ToList();
                    // The section is detected here with Contains, while AuslesenCustomerSettings
                    // looks for a line equal to "[2513575]". A header line with extra characters
                    // therefore counts as present here but is parsed to an empty list.
                    if (customerIn.Any(x => x.Contains("[2513575]")))
                    {
                        customerSettings = AuslesenCustomerSettings(customerIn);
                    }
                    else
                    {
                        // The whole template, header included, is appended after the existing
                        // lines, which remain as they are.
                        File.AppendAllLines(Path.Combine(pfad, "CustomerSettings.ini"), customerInhalt.ToArray());
                    }
                }
                else
                {
                    //es wird das File neu angelegt mit den relevanten Inhalten
                    file = File.Create(Path.Combine(pfad, "CustomerSettings.ini"));
                    // File.Create makes the file; the StreamWriter takes over the stream and
                    // closes it, and with it the file, when the writer is closed.
                    using (StreamWriter tw = new StreamWriter(file))
                    {
                        foreach (string customer in customerInhalt)
                        {
                            tw.WriteLine(customer);
                        }
                        tw.Close();
                    }
                }
            }
            return customerSettings;
        }
        #endregion
        #region AuslesenCustomerSettings
        /// <summary>
        /// Auslesen des custumer settings zur Durchführung des export.
        /// </summary>
        /// <param name="settings"></param>
        /// <returns></returns>
        private List<IndvADD2513575_Choice_CustomerSettings> AuslesenCustomerSettings(List<string> settings)
        {
            // Parses the value of one KontenMitUStID line from the section into one settings
            // object per '&'-separated entry.
            List<IndvADD2513575_Choice_CustomerSettings> customerSettings = new List<IndvADD2513575_Choice_CustomerSettings>();

            //Index des entsprechenden Eintrags dieser Schnittstelle
            int iindex = settings.FindIndex(x => x.Equals("[2513575]"));

            //Prüfung, ob das entsprechende ZMIS existiert in diesem File (einschließlich des entsprechenden Inhalts)
            if (iindex != -1)
            {
                // The scan starts on the header line itself and does not stop at a following
                // section header. It runs until a usable key line is found or the file ends.
                while (iindex < settings.Count())
                {
                    if (settings[iindex].Contains("KontenMitUStID="))
                    {
                        // Requiring a leading K skips the commented template line
                        // ';KontenMitUStID=…', which also contains the key. Substring(0, 1) cannot
                        // fail here, since a line containing the key is never empty.
                        if (settings[iindex].Substring(0, 1) == "K")
                        {
                            //hier bekommen wir den Teil nach dem Gleichzeichen von ...=

                            string[] parameter = settings[iindex].Split('=');
                            // Exactly one '=' is required; a line with more is passed over and the
                            // scan continues. Example: 'KontenMitUStID=10|1000;1001&20|2000'
                            // splits into '10|1000;1001' and '20|2000', giving two settings
                            // objects.
                            if (parameter.Length == 2)
                            {
                                parameter = parameter[1].Split('&');
                                foreach (string param in parameter)
                                {
                                    // Empty parts are dropped. The template line 'KontenMitUStID='
                                    // gives the value '' and thus no entries, and a trailing '&'
                                    // adds nothing.
                                    if (param != "")
                                    {
                                        customerSettings.Add(new IndvADD2513575_Choice_CustomerSettings(param));
                                    }
                                }
                                // Only the first line with exactly one '=' is used; later key
                                // lines, even in other sections, are ignored.
                                break;
                            }
                        }
                    }
                    iindex += 1;
                }
            }
            customerSettings.RemoveAll(x => x == null);
            return customerSettings;
        }
        #endregion
        #region fuellenCustomerSettings
        /// <summary>
        /// Füllen der entsprechende Informationen in das customersettings File
        /// </summary>
        /// <returns></returns>
        private List<string> fuellenCustomerSettings()
        {
            // Template for a new section: the header, two comment lines starting with ';' that
            // show the value format, and an empty key line. In that format clients are separated
            // by '&', a client number from its accounts by '|', and accounts by ';'.
            // AuslesenCustomerSettings reads the empty key line as no entries.
            List<string> ret = new List<string>();
            ret.Add("[2513575]");
            ret.Add(";Beispiel :");
            ret.Add(";KontenMitUStID=Mandantennummer1|Kontonummer-1;Kontonummer-2;...;Kontonummer-n&Mandantennummer2|Kontonummer-1;Kontonummer-2;...;Kontonummer-n&...");
            ret.Add("KontenMitUStID=");
            return ret;
        }
        #endregion
        #region AbrufenBuchungen
        /// <summary>
        /// Entsprechende Konten uns deren Buchungen auslesen der entstprechenden Settings dieser Schnittstelle sowie aus den vorgegebenen Rahmenbedingungen
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="faktoren"></param>
        /// <param name="listePersonenkonten"></param>
        /// <param name="parameter"></param>
        /// <param name="steuerung"></param>
        /// <param name="customerSettings"></param>
        /// <param name="exportdatum"></param>
        /// <returns></returns>
        private List<IndvADD2513575_Choice_Buchung> AbrufenBuchungen(IAddMandant mandant, Faktoren faktoren, List<IndvADD2513575_Choice_Personenkontenstamm> listePersonenkonten, Parameter parameter, Steuerung steuerung, List<IndvADD2513575_Choice_CustomerSettings> customerSettings, DateTime exportdatum)
        {
            //Objekt zur Ausgabe
            List<IndvADD2513575_Choice_Buchung> buchungsBelege = new List<IndvADD2513575_Choice_Buchung>();

            // Builds one booking record per account-sheet row, or one per cost-distribution entry
            // when a row is split, for every account with bookings in the fiscal year containing
            // faktoren.JahrVon. If no such fiscal year exists, the list is empty.
            AddFibuProjectImp projekt = new AddFibuProjectImp();
            projekt.AttachMandantenNr(mandant.m_MandantenNr);
            RwFibuWJ wj = projekt.get_GetWJDate(faktoren.JahrVon);
            if (wj != null)
            {
                // Accounts are collected in the order general ledger, debtors, creditors, and the
                // records follow this order. An account counts only when HasBuchungen equals 1.
                List<RwFibuKonto> konten = new List<RwFibuKonto>();
                RwSachkonten sachkonten = wj.m_Sachkonten;
                RwDebitorkonten debitorkonten = wj.m_Debitorkonten;
                RwKreditorkonten kreditorkonten = wj.m_Kreditorkonten;
                RwFibuKonto konto = null;
                konto = sachkonten.GetFirst;
                // GetFirst and GetNext walk the collection; GetNext returning null ends the loop
                // after the last account.
                while (konto != null)
                {
                    if (konto.HasBuchungen == 1)
                    {
                        konten.Add(konto);
                    }
                    konto = sachkonten.GetNext;
                }

                konto = null;
                konto = debitorkonten.GetFirst;
                while (konto != null)
                {
                    if (konto.HasBuchungen == 1)
                    {
                        konten.Add(konto);
                    }
                    konto = debitorkonten.GetNext;
                }

                konto = null;
                konto = kreditorkonten.GetFirst;
                while (konto != null)
                {
                    if (konto.HasBuchungen == 1)
                    {
                        konten.Add(konto);
                    }
                    konto = kreditorkonten.GetNext;
                }

                foreach (RwFibuKonto konten2 in konten)
                {
                    bool skipKonto = false;
                    // The skip list applies only when ChkSkipKontenblaetter is set. An account is
                    // then skipped when dictSkipkonten has a key equal to its account number.
                    if (faktoren.ChkSkipKontenblaetter)
                    {
                        skipKonto = steuerung.dictSkipkonten.Any(x => x.Key.Equals(konten2.m_KontoNr));
                    }
                    if (!skipKonto)
                    {
                        RwKontenblatt kontenblatt = new RwKontenblatt();
                        RwBuchungskreisTool bktool = new RwBuchungskreisTool();
                        // Every circle number from 1 to 31 is passed to SetBuchungskreis with 1.
                        // The tool is attached before LoadBuchungen, so the load runs with these
                        // settings.
                        for (int i = 1; i <= 31; i++)
                        {
                            bktool.SetBuchungskreis(i, 1);
                        }
                        kontenblatt.SetBuchungskreisTool(bktool);
                        // Bookings are loaded from the fiscal-year start for periods PeriodeVon to
                        // PeriodeBis. ExpandVerdichtung is set to 1 or 0 from OptVerdichtExpandJa
                        // before the rows are read.
                        kontenblatt.LoadBuchungen(mandant.m_MandantenNr, konten2.m_KontoNr, wj.m_Beginn, faktoren.PeriodeVon, faktoren.PeriodeBis);
                        kontenblatt.ExpandVerdichtung = faktoren.OptVerdichtExpandJa ? 1 : 0;

                        int j = 0;
                        // Row j is visited while kontenblatt[j] returns 0. Inside the loop, the
                        // values are read from the sheet's m_ fields and its cost distribution.
                        while (kontenblatt[j] == 0)
                        {
                            // A null first distribution means the row is not split: one record
                            // carries the row's amount, Kost1 and quantity.
                            RwKostVerteilung kost = kontenblatt.GetKostverteilungKreis1(0);
                            if (kost == null)
                            {
                                buchungsBelege.Add(new IndvADD2513575_Choice_Buchung(kontenblatt, Convert.ToDecimal(kontenblatt.m_Betrag), kontenblatt.m_Kost1, kontenblatt.m_Menge, mandant.m_MandantenNr, 1, customerSettings, wj, listePersonenkonten, exportdatum));
                            }
                            else
                            {
                                // Otherwise each distribution entry k = 0, 1, … becomes its own
                                // record with its own amount, cost number and quantity, until the
                                // getter returns null. Example: a row of 100 split 60 and 40 over
                                // two cost numbers yields records of 60 and 40 and none of 100.
                                int k = 0;
                                while (kost != null)
                                {
                                    buchungsBelege.Add(new IndvADD2513575_Choice_Buchung(kontenblatt, Convert.ToDecimal(kost.betrag), kost.KostNummer, Convert.ToDecimal(kost.Menge), mandant.m_MandantenNr, 1, customerSettings, wj, listePersonenkonten, exportdatum));
                                    k++;
                                    kost = kontenblatt.GetKostverteilungKreis1(k);
                                }
                            }
                            j++;
                        }
                    }
                }
            }
            return buchungsBelege;
        }
        #endregion
        #region SchreibenPersonenkonten
        private void SchreibenPersonenkonten(List<IndvADD2513575_Choice_Personenkontenstamm> konten, string dateiname, Faktoren faktoren)
        {
            // Writes master accounts as one UTF-8 CSV file: a header from the first account, then
            // one line per account; an empty list writes nothing. The name is
            // <client>_<dateiname>_<timestamp>.csv, so the caller's '_Stamm_Debitoren_' gives a
            // name like 7__Stamm_Debitoren__<timestamp>.csv for client 7.
            List<string> CSVListe = new List<string>();


            //Erstellen der Dateinamenserweiterung mit der aktuellen Zeit
            string dateinamenserweiterung = DateTime.Now.ToString("yyyyMMddhhmmss");

            //Erstellen der Dateinamenserweiterung mit dem CSV Endung
            string ext = ".csv";

            if (konten.Count() > 0)
            {
                CSVListe.Add(konten.First().HeaderPersonenkonto(faktoren));
                foreach (IndvADD2513575_Choice_Personenkontenstamm konto in konten)
                {
                    CSVListe.Add(konto.StringAusgabe(faktoren));
                }

                string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                string Dateiname = faktoren.MandantNummer.ToString() + "_" + dateiname + "_" + dateinamenserweiterung + ext;

                if (!(Directory.Exists(Pfad)))
                {
                    Directory.CreateDirectory(Pfad);
                }

                File.WriteAllLines(Path.Combine(Pfad, Dateiname), CSVListe.ToArray(), System.Text.Encoding.UTF8);
            }
        }
        #endregion
        #region AbrufenPersonenkonten
        private List<IndvADD2513575_Choice_Personenkontenstamm> AbrufenPersonenkonten(Faktoren faktoren, string kontenart, IAddMandant mandant, DateTime exportdatum)
        {
            // Wraps every debtor or creditor account of the fiscal year containing
            // faktoren.JahrVon, with no range filter. A kontenart other than "Debitoren" or
            // "Kreditoren", or a missing fiscal year, gives an empty list.
            List<IndvADD2513575_Choice_Personenkontenstamm> konten = new List<IndvADD2513575_Choice_Personenkontenstamm>();

            AddFibuProjectImp projekt = new AddFibuProjectImp();
            projekt.AttachMandantenNr(mandant.m_MandantenNr);

            if (projekt != null)
            {
                RwFibuWJ wj = projekt.get_GetWJDate(faktoren.JahrVon);
                if (wj != null)
                {
                    switch (kontenart)
                    {
                        case "Debitoren":
                            RwDebitorkonten kontenliste = wj.m_Debitorkonten;
                            // Each record receives the client number, this run's export timestamp
                            // and the fiscal year. The SQL export later reads Exportdatum and
                            // WirtschaftsjahrAnfang from the records for its delete.
                            for (RwFibuKonto konto = kontenliste.GetFirst; konto != null; konto = kontenliste.GetNext)
                            {
                                konten.Add(new IndvADD2513575_Choice_Personenkontenstamm(konto, mandant.m_MandantenNr, exportdatum, wj));
                            }
                            break;
                        case "Kreditoren":
                            RwKreditorkonten kredkontenliste = wj.m_Kreditorkonten;
                            for (RwFibuKonto konto = kredkontenliste.GetFirst; konto != null; konto = kredkontenliste.GetNext)
                            {
                                konten.Add(new IndvADD2513575_Choice_Personenkontenstamm(konto, mandant.m_MandantenNr, exportdatum, wj));
                            }
                            break;
                    }
                }
                konten.RemoveAll(x => x == null);
            }
            return konten;
        }
        #endregion
        #region SchreibenOffenePosten
        public void SchreibenDateien(Faktoren faktoren, List<IndvADD2513575_Choice_OffenePosten> posten, string dateiname)
        {
            // Open-item counterpart of SchreibenPersonenkonten, with the same folder, naming and
            // empty-list rule. The header comes from HeaderOPListe of the first item.
            List<string> CSVListe = new List<string>();


            //Erstellen der Dateinamenserweiterung mit der aktuellen Zeit
            string dateinamenserweiterung = DateTime.Now.ToString("yyyyMMddhhmmss");

            //Erstellen der Dateinamenserweiterung mit dem CSV Endung
            string ext = ".csv";

            if (posten.Count() > 0)
            {
                CSVListe.Add(posten.First().HeaderOPListe(faktoren));
                foreach (IndvADD2513575_Choice_OffenePosten op in posten)
                {
                    CSVListe.Add(op.StringAusgabe(faktoren));
                }

                string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                string Dateiname = faktoren.MandantNummer.ToString() + "_" + dateiname + "_" + dateinamenserweiterung + ext;

                if (!(Directory.Exists(Pfad)))
                {
                    Directory.CreateDirectory(Pfad);
                }

                File.WriteAllLines(Path.Combine(Pfad, Dateiname), CSVListe.ToArray(), System.Text.Encoding.UTF8);
            }
        }
        #endregion
        #region AbrufOffenePosten
        private List<IndvADD2513575_Choice_OffenePosten> AbrufOffenePosten(IAddMandant mandant, string von, string bis,
             string kontenart, bool ausgeziffert, Faktoren faktoren, DateTime exportdatum)
        {
            // Fetches the items of one account kind between von and bis and converts them to
            // export records. The fiscal year is found by the month and year of faktoren.JahrVon.
            // A missing year, an empty account range or no hit returns an empty list.
            List<IndvADD2513575_Choice_OffenePosten> osOffene = new List<IndvADD2513575_Choice_OffenePosten>();

            AddFibuProjectImp projekt = new AddFibuProjectImp();
            projekt.AttachMandantenNr(mandant.m_MandantenNr);

            if (projekt != null)
            {
                RwFibuWJ wj = projekt.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                if (wj != null)
                {
                    // von and bis are account numbers as text. auslesenKontenbereich starts at the
                    // first and ends at the last account when they are empty or do not parse as
                    // whole numbers.
                    List<RwFibuKonto> konten = auslesenKontenbereich(kontenart, wj, von, bis);

                    if (konten.Count > 0)
                    {
                        //Sälltliche offene Posten der entsprechenden Konten auslesen
                        RwOPSuche opSuche = wj.CreateOPSuche;
                        // m_AusgezifferterBereich selects open (0) or settled (1) items and must
                        // be set before the search runs.
                        if (!(ausgeziffert))
                        {
                            opSuche.m_AusgezifferterBereich = 0;
                        }
                        else
                        {
                            opSuche.m_AusgezifferterBereich = 1;
                        }

                        // The search uses '*' for both document-number bounds; its hits are
                        // matched to the account range further below.
                        opSuche.SearchBelegNr("*", "*");

                        if (opSuche.m_Count > 0)
                        {
                            List<RwOP> opAusgeziffert = new List<RwOP>();

                            if (ausgeziffert == false)
                            {
                                for (int i = 0; i < opSuche.m_Count; i++)
                                {
                                    opAusgeziffert.Add(opSuche[i]);
                                }
                            }
                            else
                            {
                                for (int i = 0; i < opSuche.m_Count; i++)
                                {
                                    RwOP auszifferung = opSuche[i];
                                    // Settled items are kept only when their settlement date lies
                                    // within AusgezifferteDatumVon..Bis, both ends inclusive.
                                    // Items outside have their COM reference released at once,
                                    // since nothing refers to them later.
                                    if (auszifferung.m_Auszifferungsdatum >= faktoren.AusgezifferteDatumVon && auszifferung.m_Auszifferungsdatum <= faktoren.AusgezifferteDatumBis)
                                    {
                                        opAusgeziffert.Add(auszifferung);
                                    }
                                    else
                                    {
                                        if (Marshal.IsComObject(auszifferung)) Marshal.ReleaseComObject(auszifferung);
                                    }
                                }
                            }

                            if (opAusgeziffert.Count() > 0)
                            {
                                List<RwOP> opListe = new List<RwOP>();
                                // Grouping by account lets each account be looked up once, and
                                // groups whose account is not in konten are left out. This
                                // guarantees that konvertierenOffenePosten finds the account of
                                // every item it receives.
                                var list = opAusgeziffert.GroupBy(x => x.m_Konto);

                                foreach (var opKunde in list)
                                {
                                    var konto = konten.Find(k => k.m_KontoNr.Equals(opKunde.Key));
                                    if (konto != null)
                                    {
                                        foreach (var op in opKunde)
                                        {
                                            opListe.Add(op);
                                        }
                                    }
                                }

                                // konten is passed in for the account lookups and is only cleared
                                // after conversion.
                                osOffene = konvertierenOffenePosten(opListe, mandant, konten, exportdatum, ausgeziffert);
                                konten.Clear();
                                opAusgeziffert.Clear();
                                opListe.Clear();
                            }
                        }
                    }
                }
            }
            return osOffene;
        }

        private List<IndvADD2513575_Choice_OffenePosten> konvertierenOffenePosten(List<RwOP> oposAuswertung, IAddMandant mandant, List<RwFibuKonto> konten, DateTime exportdatum, bool ausgeziffert)
        {
            // Maps each item to a flat export record of text fields, then sets Restbetrag per
            // document. konten must contain the account of every item, because the lookup uses
            // First, which throws when nothing matches.
            List<IndvADD2513575_Choice_OffenePosten> posten = new List<IndvADD2513575_Choice_OffenePosten>();
            Dictionary<string, DateTime> dictHighestBelegdatum = null;
            if (ausgeziffert)
            {
                // Only settled items need the latest document date of their settlement ring. For
                // open items the dictionary stays null and is never read.
                dictHighestBelegdatum = ErstellenHighestAuszifferungsdatum(oposAuswertung);
            }

            var opKonto = oposAuswertung.GroupBy(x => x.m_Konto);

            foreach (var konto in opKonto)
            {
                RwFibuKonto fibuKonto = konten.Where(x => x.m_KontoNr.Equals(konto.Key)).First();
                RwPersKontoData persDaten = fibuKonto.m_pPersonenKontoData;

                foreach (RwOP op in konto)
                {
                    IndvADD2513575_Choice_OffenePosten offenerPosten = new IndvADD2513575_Choice_OffenePosten();
                    offenerPosten.Mandant = mandant.m_MandantenNr.ToString();
                    offenerPosten.Konto = op.m_Konto;
                    offenerPosten.Belegdatum = op.m_BelegDatum.ToShortDateString();
                    offenerPosten.BelegNr1 = op.m_BelegNr;
                    offenerPosten.BelegNr2 = op.m_BelegNr2;
                    offenerPosten.Fälligkeit = op.m_NettoFaelligkeit.ToShortDateString();
                    offenerPosten.Ggkto = op.m_Gegenkonto;
                    // Amounts, tax rate and exchange rate are formatted with two decimals in the
                    // current culture. BerechnenRestbetrag parses Betrag back with the same
                    // culture.
                    offenerPosten.Betrag = op.m_Betrag.ToString("F2");
                    // CR LF pairs are removed, and text longer than 255 characters is cut to its
                    // first 254. Example: 300 characters become 254, while exactly 255 stay whole.
                    // The same rule applies to Vermerk and the free fields.
                    offenerPosten.Text = op.m_Buchungstext.Replace("\r\n", "").Length <= 255 ? op.m_Buchungstext.Replace("\r\n", "") : op.m_Buchungstext.Replace("\r\n", "").Substring(0, 254);
                    offenerPosten.Kost1 = op.m_Kost1;
                    offenerPosten.Kost2 = op.m_Kost2;
                    offenerPosten.Mahnstufe = op.m_Mahnstufe.ToString();
                    // op[0] to op[2] give three dunning dates. A value on 1899-12-30 counts as
                    // unset and is exported as an empty string, and the settlement date below
                    // follows the same rule.
                    offenerPosten.Mahndatum1 = op[0].Date == new DateTime(1899, 12, 30) ? "" : op[0].ToShortDateString();
                    offenerPosten.Mahndatum2 = op[1].Date == new DateTime(1899, 12, 30) ? "" : op[1].ToShortDateString();
                    offenerPosten.Mahndatum3 = op[2].Date == new DateTime(1899, 12, 30) ? "" : op[2].ToShortDateString();
                    offenerPosten.Mahnstatus = op.m_MahnStatus;
                    // The dunning block is exported as text: 0 gives "Nein", any other value "Ja".
                    offenerPosten.Mahnsperre = op.m_IsMahnungGesperrt == 0 ? "Nein" : "Ja";
                    offenerPosten.Steuerart = op.m_Steuerart;
                    offenerPosten.Steuer = op.m_SteuerProzentsatz.ToString("F2");
                    offenerPosten.WID = op.m_WaehrungsID.ToString();
                    offenerPosten.Kurs = op.m_WaehrungsKurs.ToString("F2");
                    offenerPosten.Zahlstatus = op.m_Zahlstatus;
                    offenerPosten.Vermerk = op.m_Vermerk.Replace("\r\n", "").Length <= 255 ? op.m_Vermerk.Replace("\r\n", "") : op.m_Vermerk.Replace("\r\n", "").Substring(0, 254);
                    offenerPosten.Ausgleichsdatum = op.m_Auszifferungsdatum.Date == new DateTime(1899, 12, 30) ? "" : op.m_Auszifferungsdatum.ToShortDateString();
                    if (ausgeziffert)
                    {
                        // Every settled item needs an entry from
                        // ErstellenHighestAuszifferungsdatum; the indexer throws
                        // KeyNotFoundException when its ObjectID was not recorded.
                        offenerPosten.HighestBelegdatumausgleich = dictHighestBelegdatum[op.m_ObjectID].ToShortDateString();
                    }
                    else
                    {
                        offenerPosten.HighestBelegdatumausgleich = "";
                    }
                    offenerPosten.BuchDatum = op.m_BuchungsDatum.ToShortDateString();
                    // For items without a linked booking, BuchID and FF1 to FF15 are not assigned
                    // here.
                    var buchung = op.GetBuchung;
                    if (buchung != null)
                    {
                        offenerPosten.BuchID = buchung.m_BuchungsId;
                        // Free fields 1 to 15 of the booking map to FF1 to FF15, and a null field
                        // becomes an empty string.
                        for (int i = 1; i < 16; i++)
                        {
                            string ff_value = "";

                            if (buchung[i] != null)
                            {
                                ff_value = buchung[i];
                                ff_value = ff_value.Length <= 255 ? ff_value : ff_value.Substring(0, 254);
                            }
                            switch (i)
                            {
                                case 1:
                                    offenerPosten.FF1 = ff_value;
                                    break;

                                case 2:
                                    offenerPosten.FF2 = ff_value;
                                    break;

                                case 3:
                                    offenerPosten.FF3 = ff_value;
                                    break;

                                case 4:
                                    offenerPosten.FF4 = ff_value;
                                    break;

                                case 5:
                                    offenerPosten.FF5 = ff_value;
                                    break;

                                case 6:
                                    offenerPosten.FF6 = ff_value;
                                    break;

                                case 7:
                                    offenerPosten.FF7 = ff_value;
                                    break;

                                case 8:
                                    offenerPosten.FF8 = ff_value;
                                    break;

                                case 9:
                                    offenerPosten.FF9 = ff_value;
                                    break;

                                case 10:
                                    offenerPosten.FF10 = ff_value;
                                    break;

                                case 11:
                                    offenerPosten.FF11 = ff_value;
                                    break;

                                case 12:
                                    offenerPosten.FF12 = ff_value;
                                    break;

                                case 13:
                                    offenerPosten.FF13 = ff_value;
                                    break;

                                case 14:
                                    offenerPosten.FF14 = ff_value;
                                    break;

                                case 15:
                                    offenerPosten.FF15 = ff_value;
                                    break;
                            }
                        }
                        // The booking's COM reference is released once its fields are copied.
                        if (Marshal.IsComObject(buchung)) Marshal.ReleaseComObject(buchung);
                    }
                    if (fibuKonto != null)
                    {
                        offenerPosten.Kurzbezeichnung = fibuKonto.m_Kurzbezeichnung;
                    }
                    if (persDaten != null)
                    {
                        offenerPosten.Zahlungsart = persDaten.m_Zahlungsart;
                    }

                    offenerPosten.Exportdatum = exportdatum;
                    // KontenBereich comes from the account's own flags, not from the kontenart
                    // requested by the caller.
                    offenerPosten.KontenBereich = AuslesenKontenbereich(fibuKonto);

                    // OPID carries the item's ObjectID, the same key used for the settlement-ring
                    // dates.
                    offenerPosten.OPID = op.m_ObjectID;

                    posten.Add(offenerPosten);
                }
            }

            if (posten.Count > 0)
            {
                posten = BerechnenRestbetrag(posten);
            }

            return posten;
        }

        private string AuslesenKontenbereich(RwFibuKonto konto)
        {
            string bereich = "";

            // The debtor flag is checked first, so an account flagged as both reads as Debitor. An
            // account with neither flag set to 1 reads as Sachkonto.
            if (konto.IsDebitor == 1)
            {
                bereich = "Debitor";
            }
            else if (konto.IsKreditor == 1)
            {
                bereich = "Kreditor";
            }
            else
            {
                bereich = "Sachkonto";
            }

            return bereich;
        }

        private Dictionary<string, DateTime> ErstellenHighestAuszifferungsdatum(List<RwOP> oposAuswertung)
        {
            // Maps each item's ObjectID to the latest document date among the items of its
            // settlement ring, so all members of one ring share that date. Example: an invoice
            // dated the 5th and its payment dated the 20th in one ring both map to the 20th.
            Dictionary<string, DateTime> dictHighestBelegdatum = new Dictionary<string, DateTime>();
            RwOP ringOP;
            foreach (RwOP ausgeglichenerOP in oposAuswertung)
            {
                // Items already recorded through an earlier ring are skipped, so each ring is
                // walked only once.
                if (!dictHighestBelegdatum.ContainsKey(ausgeglichenerOP.m_ObjectID))
                {
                    List<RwOP> ausgeglichenerRingOP = new List<RwOP>();
                    int iRingIndex = 0;
                    // GetRingOPAt is called with 0, 1, 2, … until it returns null. At least one
                    // entry is required, since Max over an empty list throws
                    // InvalidOperationException. The starting item is recorded only if it appears
                    // among its own ring entries.
                    ringOP = ausgeglichenerOP.GetRingOPAt(iRingIndex);
                    while (ringOP != null)
                    {
                        ausgeglichenerRingOP.Add(ringOP);
                        iRingIndex++;
                        ringOP = ausgeglichenerOP.GetRingOPAt(iRingIndex);
                    }
                    DateTime belegdatum = ausgeglichenerRingOP.Max(x => x.m_BelegDatum);

                    foreach (RwOP ringausgeglichenerOP in ausgeglichenerRingOP)
                    {
                        // When rings overlap, the first date recorded for an ObjectID is kept.
                        if (!dictHighestBelegdatum.ContainsKey(ringausgeglichenerOP.m_ObjectID))
                        {
                            dictHighestBelegdatum.Add(ringausgeglichenerOP.m_ObjectID, belegdatum);
                        }
                    }
                }
            }

            return dictHighestBelegdatum;
        }

        /// <summary>
        /// Sets Restbetrag for items sharing account and document number to the sum of their Betrag
        /// values; a lone item keeps its own Betrag text. Example: an invoice of 100.00 and a
        /// payment of -40.00 with the same BelegNr1 on one account both get 60.00. The result is
        /// regrouped, so items of one document become adjacent, in order of first appearance.
        /// </summary>
        private List<IndvADD2513575_Choice_OffenePosten> BerechnenRestbetrag(List<IndvADD2513575_Choice_OffenePosten> listeBelege)
        {
            List<IndvADD2513575_Choice_OffenePosten> bereinigteListe = new List<IndvADD2513575_Choice_OffenePosten>();
            var opkonto = listeBelege.GroupBy(x => new { x.Konto, x.BelegNr1 });

            foreach (var op in opkonto)
            {
                switch (op.Count())
                {
                    case 1:
                        op.First().Restbetrag = op.First().Betrag;
                        bereinigteListe.Add(op.First());
                        continue;
                    default:
                        double restbetrag = op.Sum(x => Convert.ToDouble(x.Betrag));
                        foreach (IndvADD2513575_Choice_OffenePosten op2 in op)
                        {
                            op2.Restbetrag = restbetrag.ToString("F2");
                            bereinigteListe.Add(op2);
                        }
                        break;
                }
            }
            return bereinigteListe;
        }

        /// <summary>
        /// Auslesen der entsprechenden Kontonummern der definierten Kontenart
        /// </summary>
        /// <param name="kontenart"></param>
        /// <param name="wj"></param>
        /// <param name="von"></param>
        /// <param name="bis"></param>
        /// <returns></returns>

        private List<RwFibuKonto> auslesenKontenbereich(string kontenart, RwFibuWJ wj, string von, string bis)
        {
            // Returns the accounts of one kind whose numbers lie between von and bis, in
            // collection order. When the first and last account numbers are equal, that one
            // account is returned whatever von and bis say.
            List<RwFibuKonto> konten = new List<RwFibuKonto>();

            RwFibuKonto fibu = null;
            RwFibuKonto tofibu = null;
            RwFibuKonto nextfibu = null;

            switch (kontenart)
            {
                case "Debitoren":
                    RwDebitorkonten debitorenKonto = wj.m_Debitorkonten;
                    if (debitorenKonto.GetFirst != null)
                    {
                        if (debitorenKonto.GetFirst.m_KontoNr.Equals(debitorenKonto.GetLast.m_KontoNr))
                        {
                            konten.Add(debitorenKonto.GetFirst);
                        }
                        else
                        {
                            // Empty von, or von that is not a whole number, starts at the first
                            // account.
                            if (von == "")
                            {
                                fibu = debitorenKonto.GetFirst;
                            }
                            else if (long.TryParse(von, out long vonCounter))
                            {
                                // Example with accounts 10000, 10005 and 10020 and von 10003: the
                                // direct lookup misses, probes of 10003 and 10004 miss, and 10005
                                // hits and becomes the start. A von above the last account number
                                // ends the probing at once and leaves the start on the first
                                // account.
                                fibu = debitorenKonto.GetFirst;
                                if (fibu != null)
                                {
                                    // Looks up von directly. If it is missing, the following
                                    // account numbers are probed one by one while the counter does
                                    // not pass the last account's number.
                                    nextfibu = debitorenKonto[von];
                                    while (nextfibu == null && Convert.ToInt64(debitorenKonto.GetLast.m_KontoNr) >= vonCounter)
                                    {
                                        nextfibu = debitorenKonto[vonCounter++.ToString()];
                                    }
                                    if (nextfibu != null)
                                    {
                                        fibu = nextfibu;
                                        nextfibu = null;
                                    }
                                }
                            }
                            else
                            {
                                fibu = debitorenKonto.GetFirst;
                            }
                            // Empty bis, or bis that is not a whole number, ends at the last
                            // account. Example with the accounts above and bis 10010: the direct
                            // lookup misses, probes 10009 down to 10006 miss, and 10005 hits and
                            // becomes the end, so with von 10003 only account 10005 is returned.
                            if (bis == "")
                            {
                                tofibu = debitorenKonto.GetLast;
                            }
                            else if (long.TryParse(bis, out long bisCounter))
                            {
                                tofibu = debitorenKonto.GetLast;
                                // Looks up bis directly. If it is missing and bis lies below the
                                // last account's number, numbers from bis downward are probed
                                // down to the first account's number.
                                // Otherwise the end stays on the last account.
                                nextfibu = debitorenKonto[bis];
                                while (nextfibu == null && Convert.ToInt64(tofibu.m_KontoNr) > bisCounter && Convert.ToInt64(debitorenKonto.GetFirst.m_KontoNr) < bisCounter)
                                {
                                    nextfibu = debitorenKonto[(--bisCounter).ToString()];
                                }
                                if (nextfibu != null)
                                {
                                    tofibu = nextfibu;
                                    nextfibu = null;
                                }
                            }
                            else
                            {
                                tofibu = debitorenKonto.GetLast;
                            }
                            if (fibu != null)
                            {
                                // get_SearchAndPosKonto positions the collection on the start
                                // account and returns it. GetNext then walks forward, and the walk
                                // stops at the first number above the end or at the collection's
                                // end. If the start lies above the end, the first comparison fails
                                // and nothing is added.
                                nextfibu = debitorenKonto.get_SearchAndPosKonto(fibu.m_KontoNr);
                                if (nextfibu != null)
                                {
                                    while (nextfibu != null)
                                    {
                                        if (Convert.ToInt64(nextfibu.m_KontoNr) <= Convert.ToInt64(tofibu.m_KontoNr))
                                        {
                                            konten.Add(nextfibu);
                                            nextfibu = debitorenKonto.GetNext;
                                        }
                                        else
                                        {
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    break;

                case "Kreditoren":
                    // Creditor accounts follow the same start, end and walk rules as debtors, on
                    // the creditor collection.
                    RwKreditorkonten kreditorenKonto = wj.m_Kreditorkonten;
                    if (kreditorenKonto.GetFirst != null)
                    {
                        if (kreditorenKonto.GetFirst.m_KontoNr.Equals(kreditorenKonto.GetLast.m_KontoNr))
                        {
                            konten.Add(kreditorenKonto.GetFirst);
                        }
                        else
                        {
                            if (von == "")
                            {
                                fibu = kreditorenKonto.GetFirst;
                            }
                            else if (long.TryParse(von, out long vonCounter))
                            {
                                fibu = kreditorenKonto.GetFirst;
                                if (fibu != null)
                                {
                                    nextfibu = kreditorenKonto[von];
                                    while (nextfibu == null && Convert.ToInt64(kreditorenKonto.GetLast.m_KontoNr) >= vonCounter)
                                    {
                                        nextfibu = kreditorenKonto[vonCounter++.ToString()];
                                    }
                                    if (nextfibu != null)
                                    {
                                        fibu = nextfibu;
                                        nextfibu = null;
                                    }
                                }
                            }
                            else
                            {
                                fibu = kreditorenKonto.GetFirst;
                            }
                            if (bis == "")
                            {
                                tofibu = kreditorenKonto.GetLast;
                            }
                            else if (long.TryParse(bis, out long bisCounter))
                            {
                                tofibu = kreditorenKonto.GetLast;
                                nextfibu = kreditorenKonto[bis];
                                while (nextfibu == null && Convert.ToInt64(tofibu.m_KontoNr) > bisCounter && Convert.ToInt64(kreditorenKonto.GetFirst.m_KontoNr) < bisCounter)
                                {
                                    nextfibu = kreditorenKonto[(--bisCounter).ToString()];
                                }
                                if (nextfibu != null)
                                {
                                    tofibu = nextfibu;
                                    nextfibu = null;
                                }
                            }
                            else
                            {
                                tofibu = kreditorenKonto.GetLast;
                            }
                            if (fibu != null)
                            {
                                nextfibu = kreditorenKonto.get_SearchAndPosKonto(fibu.m_KontoNr);
                                if (nextfibu != null)
                                {
                                    while (nextfibu != null)
                                    {
                                        if (Convert.ToInt64(nextfibu.m_KontoNr) <= Convert.ToInt64(tofibu.m_KontoNr))
                                        {
                                            konten.Add(nextfibu);
                                            nextfibu = kreditorenKonto.GetNext;
                                        }
                                        else
                                        {
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    break;

                case "Sachkonten":
                    RwSachkonten sachKonto = wj.m_Sachkonten;
                    if (sachKonto.GetFirst != null)
                    {
                        // A single general-ledger account is returned on its own, as for the other
                        // kinds.
                        if (sachKonto.GetFirst.m_KontoNr.Equals(sachKonto.GetLast.m_KontoNr))
                        {
                            konten.Add(sachKonto.GetFirst);
                        }
                        else
                        {
                            if (von == "")
                            {
                                fibu = sachKonto.GetFirst;
                            }
                            else if (long.TryParse(von, out long vonCounter))
                            {
                                fibu = sachKonto.GetFirst;
                                if (fibu != null)
                                {
                                    nextfibu = sachKonto[von];
                                    while (nextfibu == null && Convert.ToInt64(fibu.m_KontoNr) >= vonCounter)
                                    {
                                        nextfibu = sachKonto[vonCounter++.ToString()];
                                    }
                                    if (nextfibu != null)
                                    {
                                        fibu = nextfibu;
                                        nextfibu = null;
                                    }
                                }
                            }
                            else
                            {
                                fibu = sachKonto.GetFirst;
                            }
                            if (bis == "")
                            {
                                tofibu = sachKonto.GetLast;
                            }
                            else if (long.TryParse(bis, out long bisCounter))
                            {
                                tofibu = sachKonto.GetLast;
                                nextfibu = sachKonto[bis];
                                while (nextfibu == null && Convert.ToInt64(tofibu.m_KontoNr) > bisCounter)
                                {
                                    nextfibu = sachKonto.get_SearchAndPosKonto((bisCounter++).ToString());
                                }
                                if (nextfibu != null)
                                {
                                    tofibu = nextfibu;
                                    nextfibu = null;
                                }
                            }
                            else
                            {
                                tofibu = sachKonto.GetLast;
                            }
                        }
                    }
                    break;
            }
            return konten;
        }
        #endregion
        #region SQL methoden
        private void verbindenSQLDatenbank(Parameter parameter)
        {
            // Builds a connection string with SQL Server login from the four parameter values and
            // opens it. Connection is set only when the state then reads Open. Open throws on
            // failure, so a failed login reaches the caller of the export as an exception.
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            builder.DataSource = parameter.SqlServer;
            builder.InitialCatalog = parameter.SqlDatenbank;
            builder.UserID = parameter.SqlUser;
            builder.Password = parameter.SqlPassword;
            SqlConnection myConnection = new SqlConnection(builder.ConnectionString);
            myConnection.Open();
            if (myConnection.State.ToString() == "Open")
            {
                Connection = myConnection;
            }
        }

        private bool pruefenSQLTabelllevorhanden(string tabellenname, Parameter parameter)
        {
            // Checks INFORMATION_SCHEMA.TABLES for the table name, which is passed as a parameter.
            // The first call creates and opens Connection through verbindenSQLDatenbank; later
            // calls reopen the stored one. The connection is closed before returning, so the next
            // helper finds it closed and opens it itself.
            bool ret = false;
            if (Connection == null)
            {
                verbindenSQLDatenbank(parameter);
            }
            else
            {
                Connection.Open();
            }
            if (Connection.State.ToString() == "Open")
            {
                SqlCommand sqlCommand;
                string sql = "select * from INFORMATION_SCHEMA.TABLES where  TABLE_NAME = @tabellenname";
                sqlCommand = new SqlCommand();
                sqlCommand.CommandText = sql;
                sqlCommand.Parameters.AddWithValue("@tabellenname", tabellenname);
                sqlCommand.Connection = Connection;

                // Any returned row means the table exists; the rows themselves are not read.
                SqlDataReader sqlDataReader = sqlCommand.ExecuteReader();
                if (sqlDataReader.HasRows)
                {
                    ret = true;
                }
                Connection.Close();
            }
            return ret;
        }

        private void anlegenSQLTabelle(string tabellenname)
        {
            SqlCommand cmd;
            string sql = "";
            // Only the four table names have a definition; any other name leaves sql empty.
            switch (tabellenname)
            {
                case "Choice_Personenkonten":
                    sql = definitionSQLTabelle_Choice_Personenkonten();
                    break;

                case "Choice_Buchungen":
                    sql = definitionSQLTabelle_Choice_Buchungen();
                    break;

                case "Choice_OffenePosten":
                    sql = definitionSQLTabelle_Choice_OffenePosten();
                    break;

                case "Choice_ausgezifferte_OffenePosten":
                    sql = definitionSQLTabelle_Choice_ausgezifferte_OffenePosten();
                    break;
            }

            // The preceding existence check closed the connection, so it is reopened here.
            if (Connection.State.ToString() == "Closed")
            {
                Connection.Open();
            }
            cmd = new SqlCommand();
            cmd.CommandText = sql;
            cmd.Connection = Connection;
            cmd.ExecuteNonQuery();
            Connection.Close();
        }

        private void loeschenInhaltSQLTabelle(string tabellenname, List<SQLValue> whereBedingungen)
        {
            SqlCommand cmd;
            // Builds 'Delete from [name] where c1 And c2 …'. '=' and '<>' conditions are bound as
            // @p plus their list index, while the ' in (' condition is pasted as text and binds
            // nothing under its index. Example: Mandant '=' and Exportdatum '<>' give 'Mandant=@p0
            // And Exportdatum<>@p1'.
            string sql = "Delete from [" + tabellenname + "] where ";
            cmd = new SqlCommand();
            for (int i = 0; i < whereBedingungen.Count; i++)
            {
                SQLValue value = whereBedingungen[i];
                switch (value.pruefung)
                {
                    case "=":
                        sql = sql + value.Name + value.pruefung + "@p" + i;
                        cmd.Parameters.AddWithValue("@p" + i, value.Value);
                        break;

                    case " in (":
                        sql = sql + value.Name + value.pruefung + value.Value;
                        break;

                    case "<>":
                        sql = sql + value.Name + value.pruefung + "@p" + i;
                        cmd.Parameters.AddWithValue("@p" + i, value.Value);
                        break;
                }
                // And joins the conditions and never follows the last one.
                if (i < whereBedingungen.Count - 1)
                {
                    sql += " And ";
                }
            }

            if (Connection.State.ToString() == "Closed")
            {
                Connection.Open();
            }
            cmd.CommandText = sql;
            cmd.Connection = Connection;
            cmd.ExecuteNonQuery();
            Connection.Close();
        }

        private string definitionSQLTabelle_Choice_Personenkonten()
        {
            string sql = "";
            // The table definition and a clustered index on Mandant and KONTO go to the server as
            // one batch, separated by a line break. Column names must match the mappings in
            // insertPersonenkontenBulkInsert and the property names of the master-account record.
            sql = "CREATE TABLE [Choice_Personenkonten] (";
            sql += "MANDANT BIGINT ,";
            sql += "KONTO BIGINT ,";
            sql += "KURZBEZ VARCHAR (255) ,";
            sql += "BEZEICHNUNG VARCHAR (255) ,";
            sql += "BEZEICHNUNG2 VARCHAR (255) ,";
            sql += "BEZEICHNUNG3 VARCHAR (255) ,";
            sql += "STRASSE VARCHAR (255) ,";
            sql += "PLZ VARCHAR (255) ,";
            sql += "ORT VARCHAR (255) ,";
            sql += "LAND VARCHAR (255) ,";
            sql += "ANSPRECHPARTNER VARCHAR (255) ,";
            sql += "ANREDE VARCHAR (255) ,";
            sql += "BRIEFANREDE VARCHAR (255) ,";
            sql += "GRUSSFORMEL VARCHAR (255) ,";
            sql += "PLZPOSTFACH VARCHAR (255) ,";
            sql += "POSTFACH VARCHAR (255) ,";
            sql += "PLZ_GROSS VARCHAR (255) ,";
            sql += "BRANCHE VARCHAR (255) ,";
            sql += "TELEFON1 VARCHAR (255) ,";
            sql += "TELEFON2 VARCHAR (255) ,";
            sql += "MOBIL VARCHAR (255) ,";
            sql += "TELEFAX VARCHAR (255) ,";
            sql += "DFUE VARCHAR (255) ,";
            sql += "EMAIL VARCHAR (255) ,";
            sql += "WEBADRESSE VARCHAR (255) ,";
            sql += "USTID VARCHAR (255) ,";
            sql += "BANKNAME1 VARCHAR (255) ,";
            sql += "IBAN1 VARCHAR (255) ,";
            sql += "SWIFT1 VARCHAR (255) ,";
            sql += "BANKNAME2 VARCHAR (255) ,";
            sql += "IBAN2 VARCHAR (255) ,";
            sql += "SWIFT2 VARCHAR (255) ,";
            sql += "BANKNAME3 VARCHAR (255) ,";
            sql += "IBAN3 VARCHAR (255) ,";
            sql += "SWIFT3 VARCHAR (255) ,";
            sql += "BANKNAME4 VARCHAR (255) ,";
            sql += "IBAN4 VARCHAR (255) ,";
            sql += "SWIFT4 VARCHAR (255) ,";
            sql += "BANKNAME5 VARCHAR (255) ,";
            sql += "IBAN5 VARCHAR (255) ,";
            sql += "SWIFT5 VARCHAR (255) ,";
            sql += "BANKNAME6 VARCHAR (255) ,";
            sql += "IBAN6 VARCHAR (255) ,";
            sql += "SWIFT6 VARCHAR (255) ,";
            sql += "VERDICHTKONTO VARCHAR (255) ,";
            sql += "KONTIERHILFE VARCHAR (255) ,";
            sql += "STEUERSL VARCHAR (255) ,";
            sql += "BUCHUNGSTEXT VARCHAR (255) ,";
            sql += "STEUERNUMMER VARCHAR (255) ,";
            sql += "ZAHLUNGSART VARCHAR (255) ,";
            sql += "MAHNKONTO VARCHAR (255) ,";
            sql += "MISCHKONTO BIT ,";
            sql += "DIVERSES VARCHAR (255) ,";
            sql += "SPRACHSCHLUESSEL VARCHAR (255) ,";
            sql += "KUNDENNUMMER VARCHAR (255) ,";
            sql += "KREDITLIMIT VARCHAR (255) ,";
            sql += "VERSICHERUNGSNR VARCHAR (255) ,";
            sql += "VERSICHERUNG VARCHAR (255) ,";
            sql += "KREDITLIMITVERSICHERT VARCHAR (255) ,";
            sql += "SORTSL1 BIGINT ,";
            sql += "SORTSL2 BIGINT ,";
            sql += "SORTSL3 BIGINT ,";
            sql += "KOST1EiNGABE VARCHAR (255) ,";
            sql += "KOST2EINGABE VARCHAR (255) ,";
            sql += "VERBANDSNR VARCHAR (255) ,";
            sql += "VERBAND VARCHAR (255) ,";
            sql += "MITGLIEDSNR VARCHAR (255) ,";
            sql += "GESPERRT VARCHAR (255) ,";
            sql += "HINWEIS VARCHAR (255) ,";
            sql += "FREIESFELD1 VARCHAR (255) ,";
            sql += "FREIESFELD2 VARCHAR (255) ,";
            sql += "FREIESFELD3 VARCHAR (255) ,";
            sql += "FREIESFELD4 VARCHAR (255) ,";
            sql += "FREIESFELD5 VARCHAR (255) ,";
            sql += "WirtschaftsjahrAnfang DATETIME ,";
            sql += "WirtschaftsjahrEnde DATETIME ,";
            sql += "Exportdatum DATETIME ) \r\n";

            sql += "CREATE CLUSTERED INDEX Choice_Personenkonten ON[dbo].[Choice_Personenkonten]([Mandant] ASC, [KONTO] ASC) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]";

            return sql;
        }

        private string definitionSQLTabelle_Choice_Buchungen()
        {
            string sql = "";
            // Same layout for bookings: BETRAG, KOSTMENGE and WKURS are DECIMAL(18,2), and the
            // clustered index covers Mandant only.
            sql = "CREATE TABLE [Choice_Buchungen] (";
            sql += "MANDANT BIGINT ,";
            sql += "KONTO BIGINT ,";
            sql += "UKONTO_KONTO BIGINT ,";
            sql += "BUCHUNGSKREIS BIGINT ,";
            sql += "BUCHUNGSSL VARCHAR (255) ,";
            sql += "BELEGDATUM VARCHAR (255) ,";
            sql += "BELEGNR VARCHAR (255) ,";
            sql += "BUCHSTEUERSL VARCHAR (255) ,";
            sql += "GEGENKONTO VARCHAR (255) ,";
            sql += "BETRAG DECIMAL(18,2) ,";
            sql += "BUCHUNGSTEXT VARCHAR (255) ,";
            sql += "KOST1 VARCHAR (255) ,";
            sql += "KOST2 VARCHAR (255) ,";
            sql += "KOSTMENGE DECIMAL(18,2) ,";
            sql += "BELEGNR2 VARCHAR (255) ,";
            sql += "BUCHUNGSDATUM VARCHAR (255) ,";
            sql += "ErfassungsDatum VARCHAR (255) ,";
            sql += "ErfasstVon VARCHAR (255) ,";
            sql += "AenderungsDatum VARCHAR (255) ,";
            sql += "GeaendertVon VARCHAR (255) ,";
            sql += "FALLART_13b VARCHAR (255) ,";
            sql += "BuchungsJahr VARCHAR (255) ,";
            sql += "BuchungsMonat VARCHAR (255) ,";
            sql += "JournalSeite VARCHAR (255) ,";
            sql += "KOSTLEISTUNGSDATUM VARCHAR (255) ,";
            sql += "WAEHRUNGSID VARCHAR (255) ,";
            sql += "WaehrungKuerzel VARCHAR (255) ,";
            sql += "WKURS DECIMAL(18,2) ,";
            sql += "TransaktionsBetrag VARCHAR (255) ,";
            sql += "VORANMELDUNGSZEITRAUM VARCHAR (255) ,";
            sql += "LEISTUNGSDATUM VARCHAR (255) ,";
            sql += "BELEGLINK VARCHAR (255) ,";
            sql += "BU_FREIESFELD1 VARCHAR (255) ,";
            sql += "BU_FREIESFELD2 VARCHAR (255) ,";
            sql += "BU_FREIESFELD3 VARCHAR (255) ,";
            sql += "BU_FREIESFELD4 VARCHAR (255) ,";
            sql += "BU_FREIESFELD5 VARCHAR (255) ,";
            sql += "BUCH_USTID VARCHAR (255) ,";
            sql += "BU_FREIESFELD6 VARCHAR (255) ,";
            sql += "BU_FREIESFELD7 VARCHAR (255) ,";
            sql += "BU_FREIESFELD8 VARCHAR (255) ,";
            sql += "BU_FREIESFELD9 VARCHAR (255) ,";
            sql += "BU_FREIESFELD10 VARCHAR (255) ,";
            sql += "BU_FREIESFELD11 VARCHAR (255) ,";
            sql += "BU_FREIESFELD12 VARCHAR (255) ,";
            sql += "BU_FREIESFELD13 VARCHAR (255) ,";
            sql += "BU_FREIESFELD14 VARCHAR (255) ,";
            sql += "BU_FREIESFELD15 VARCHAR (255) ,";
            sql += "Abgestimmt VARCHAR (255) ,";
            sql += "WirtschaftsjahrAnfang DATETIME ,";
            sql += "WirtschaftsjahrEnde DATETIME ,";
            sql += "Exportdatum DATETIME ) \r\n";

            sql += "CREATE CLUSTERED INDEX Choice_Buchungen ON[dbo].[Choice_Buchungen]([Mandant] ASC) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]";

            return sql;
        }

        private string definitionSQLTabelle_Choice_OffenePosten()
        {
            string sql = "";
            // Every item column is VARCHAR(255) except Exportdatum, matching the text fields
            // filled in konvertierenOffenePosten, whose cut texts stay within 255 characters.
            sql = "CREATE TABLE [Choice_OffenePosten] (";
            sql += "Mandant VARCHAR (255) ,";
            sql += "Konto VARCHAR (255) ,";
            sql += "Kurzbezeichnung VARCHAR (255) ,";
            sql += "Belegdatum VARCHAR (255) ,";
            sql += "BelegNr1 VARCHAR (255) ,";
            sql += "BelegNr2 VARCHAR (255) ,";
            sql += "Fälligkeit VARCHAR (255) ,";
            sql += "Ggkto VARCHAR (255) ,";
            sql += "Betrag VARCHAR (255) ,";
            sql += "Restbetrag VARCHAR (255) ,";
            sql += "Text VARCHAR (255) ,";
            sql += "Kost1 VARCHAR (255) ,";
            sql += "Kost2 VARCHAR (255) ,";
            sql += "Mahnstufe VARCHAR (255) ,";
            sql += "Mahndatum1 VARCHAR (255) ,";
            sql += "Mahndatum2 VARCHAR (255) ,";
            sql += "Mahndatum3 VARCHAR (255) ,";
            sql += "Mahnstatus VARCHAR (255) ,";
            sql += "Mahnsperre VARCHAR (255) ,";
            sql += "Steuerart VARCHAR (255) ,";
            sql += "Steuer VARCHAR (255) ,";
            sql += "WID VARCHAR (255) ,";
            sql += "Kurs VARCHAR (255) ,";
            sql += "Zahlstatus VARCHAR (255) ,";
            sql += "Zahlungsart VARCHAR (255) ,";
            sql += "Vermerk VARCHAR (255) ,";
            sql += "BuchID VARCHAR (255) ,";
            sql += "BuchDatum VARCHAR (255) ,";
            sql += "FF1 VARCHAR (255) ,";
            sql += "FF2 VARCHAR (255) ,";
            sql += "FF3 VARCHAR (255) ,";
            sql += "FF4 VARCHAR (255) ,";
            sql += "FF5 VARCHAR (255) ,";
            sql += "FF6 VARCHAR (255) ,";
            sql += "FF7 VARCHAR (255) ,";
            sql += "FF8 VARCHAR (255) ,";
            sql += "FF9 VARCHAR (255) ,";
            sql += "FF10 VARCHAR (255) ,";
            sql += "FF11 VARCHAR (255) ,";
            sql += "FF12 VARCHAR (255) ,";
            sql += "FF13 VARCHAR (255) ,";
            sql += "FF14 VARCHAR (255) ,";
            sql += "FF15 VARCHAR (255) ,";
            sql += "Ausgleichsdatum VARCHAR (255) ,";
            sql += "HighestBelegdatumausgleich VARCHAR (255) ,";
            sql += "Kontenbereich VARCHAR (255) ,";
            sql += "OPID VARCHAR (255) ,";
            sql += "Exportdatum DATETIME ) \r\n";

            sql += "CREATE CLUSTERED INDEX Choice_OffenePosten ON[dbo].[Choice_OffenePosten]([Mandant] ASC) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]";

            return sql;
        }

        private string definitionSQLTabelle_Choice_ausgezifferte_OffenePosten()
        {
            string sql = "";
            // Same columns as the open-item table, with BuchDatum placed after
            // HighestBelegdatumausgleich. Bulk copy maps by name, so this order does not affect
            // insertPostenBulkInsert.
            sql = "CREATE TABLE [Choice_ausgezifferte_OffenePosten] (";
            sql += "Mandant VARCHAR (255) ,";
            sql += "Konto VARCHAR (255) ,";
            sql += "Kurzbezeichnung VARCHAR (255) ,";
            sql += "Belegdatum VARCHAR (255) ,";
            sql += "BelegNr1 VARCHAR (255) ,";
            sql += "BelegNr2 VARCHAR (255) ,";
            sql += "Fälligkeit VARCHAR (255) ,";
            sql += "Ggkto VARCHAR (255) ,";
            sql += "Betrag VARCHAR (255) ,";
            sql += "Restbetrag VARCHAR (255) ,";
            sql += "Text VARCHAR (255) ,";
            sql += "Kost1 VARCHAR (255) ,";
            sql += "Kost2 VARCHAR (255) ,";
            sql += "Mahnstufe VARCHAR (255) ,";
            sql += "Mahndatum1 VARCHAR (255) ,";
            sql += "Mahndatum2 VARCHAR (255) ,";
            sql += "Mahndatum3 VARCHAR (255) ,";
            sql += "Mahnstatus VARCHAR (255) ,";
            sql += "Mahnsperre VARCHAR (255) ,";
            sql += "Steuerart VARCHAR (255) ,";
            sql += "Steuer VARCHAR (255) ,";
            sql += "WID VARCHAR (255) ,";
            sql += "Kurs VARCHAR (255) ,";
            sql += "Zahlstatus VARCHAR (255) ,";
            sql += "Zahlungsart VARCHAR (255) ,";
            sql += "Vermerk VARCHAR (255) ,";
            sql += "BuchID VARCHAR (255) ,";
            sql += "FF1 VARCHAR (255) ,";
            sql += "FF2 VARCHAR (255) ,";
            sql += "FF3 VARCHAR (255) ,";
            sql += "FF4 VARCHAR (255) ,";
            sql += "FF5 VARCHAR (255) ,";
            sql += "FF6 VARCHAR (255) ,";
            sql += "FF7 VARCHAR (255) ,";
            sql += "FF8 VARCHAR (255) ,";
            sql += "FF9 VARCHAR (255) ,";
            sql += "FF10 VARCHAR (255) ,";
            sql += "FF11 VARCHAR (255) ,";
            sql += "FF12 VARCHAR (255) ,";
            sql += "FF13 VARCHAR (255) ,";
            sql += "FF14 VARCHAR (255) ,";
            sql += "FF15 VARCHAR (255) ,";
            sql += "Ausgleichsdatum VARCHAR (255) ,";
            sql += "HighestBelegdatumausgleich VARCHAR (255) ,";
            sql += "BuchDatum VARCHAR (255) ,";
            sql += "Kontenbereich VARCHAR (255) ,";
            sql += "OPID VARCHAR (255) ,";
            sql += "Exportdatum DATETIME ) \r\n";

            sql += "CREATE CLUSTERED INDEX Choice_ausgezifferte_OffenePosten ON[dbo].[Choice_ausgezifferte_OffenePosten]([Mandant] ASC) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON[PRIMARY]";

            return sql;
        }

        internal void insertPersonenkontenBulkInsert(List<IndvADD2513575_Choice_Personenkontenstamm> personenkonten)
        {
            // Expects a non-null, closed Connection, as left by the preceding existence check and
            // delete. Each mapping pairs a DataTable column, named after a public property, with
            // the table column of the same name. Only mapped columns are copied, and a mapping
            // whose source column is missing makes WriteToServer fail.
            Connection.Open();
            using (SqlBulkCopy bulkCopy = new SqlBulkCopy(Connection))
            {
                bulkCopy.DestinationTableName = "Choice_Personenkonten";
                bulkCopy.ColumnMappings.Add("MANDANT", "MANDANT");
                bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                bulkCopy.ColumnMappings.Add("KURZBEZ", "KURZBEZ");
                bulkCopy.ColumnMappings.Add("BEZEICHNUNG", "BEZEICHNUNG");
                bulkCopy.ColumnMappings.Add("BEZEICHNUNG2", "BEZEICHNUNG2");
                bulkCopy.ColumnMappings.Add("BEZEICHNUNG3", "BEZEICHNUNG3");
                bulkCopy.ColumnMappings.Add("STRASSE", "STRASSE");
                bulkCopy.ColumnMappings.Add("PLZ", "PLZ");
                bulkCopy.ColumnMappings.Add("ORT", "ORT");
                bulkCopy.ColumnMappings.Add("LAND", "LAND");
                bulkCopy.ColumnMappings.Add("ANSPRECHPARTNER", "ANSPRECHPARTNER");
                bulkCopy.ColumnMappings.Add("ANREDE", "ANREDE");
                bulkCopy.ColumnMappings.Add("BRIEFANREDE", "BRIEFANREDE");
                bulkCopy.ColumnMappings.Add("GRUSSFORMEL", "GRUSSFORMEL");
                bulkCopy.ColumnMappings.Add("PLZPOSTFACH", "PLZPOSTFACH");
                bulkCopy.ColumnMappings.Add("POSTFACH", "POSTFACH");
                bulkCopy.ColumnMappings.Add("PLZ_GROSS", "PLZ_GROSS");
                bulkCopy.ColumnMappings.Add("BRANCHE", "BRANCHE");
                bulkCopy.ColumnMappings.Add("TELEFON1", "TELEFON1");
                bulkCopy.ColumnMappings.Add("TELEFON2", "TELEFON2");
                bulkCopy.ColumnMappings.Add("MOBIL", "MOBIL");
                bulkCopy.ColumnMappings.Add("TELEFAX", "TELEFAX");
                bulkCopy.ColumnMappings.Add("DFUE", "DFUE");
                bulkCopy.ColumnMappings.Add("EMAIL", "EMAIL");
                bulkCopy.ColumnMappings.Add("WEBADRESSE", "WEBADRESSE");
                bulkCopy.ColumnMappings.Add("USTID", "USTID");
                bulkCopy.ColumnMappings.Add("BANKNAME1", "BANKNAME1");
                bulkCopy.ColumnMappings.Add("IBAN1", "IBAN1");
                bulkCopy.ColumnMappings.Add("SWIFT1", "SWIFT1");
                bulkCopy.ColumnMappings.Add("BANKNAME2", "BANKNAME2");
                bulkCopy.ColumnMappings.Add("IBAN2", "IBAN2");
                bulkCopy.ColumnMappings.Add("SWIFT2", "SWIFT2");
                bulkCopy.ColumnMappings.Add("BANKNAME3", "BANKNAME3");
                bulkCopy.ColumnMappings.Add("IBAN3", "IBAN3");
                bulkCopy.ColumnMappings.Add("SWIFT3", "SWIFT3");
                bulkCopy.ColumnMappings.Add("BANKNAME4", "BANKNAME4");
                bulkCopy.ColumnMappings.Add("IBAN4", "IBAN4");
                bulkCopy.ColumnMappings.Add("SWIFT4", "SWIFT4");
                bulkCopy.ColumnMappings.Add("BANKNAME5", "BANKNAME5");
                bulkCopy.ColumnMappings.Add("IBAN5", "IBAN5");
                bulkCopy.ColumnMappings.Add("SWIFT5", "SWIFT5");
                bulkCopy.ColumnMappings.Add("BANKNAME6", "BANKNAME6");
                bulkCopy.ColumnMappings.Add("IBAN6", "IBAN6");
                bulkCopy.ColumnMappings.Add("SWIFT6", "SWIFT6");
                bulkCopy.ColumnMappings.Add("VERDICHTKONTO", "VERDICHTKONTO");
                bulkCopy.ColumnMappings.Add("KONTIERHILFE", "KONTIERHILFE");
                bulkCopy.ColumnMappings.Add("STEUERSL", "STEUERSL");
                bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                bulkCopy.ColumnMappings.Add("STEUERNUMMER", "STEUERNUMMER");
                bulkCopy.ColumnMappings.Add("ZAHLUNGSART", "ZAHLUNGSART");
                bulkCopy.ColumnMappings.Add("MAHNKONTO", "MAHNKONTO");
                bulkCopy.ColumnMappings.Add("MISCHKONTO", "MISCHKONTO");
                bulkCopy.ColumnMappings.Add("DIVERSES", "DIVERSES");
                bulkCopy.ColumnMappings.Add("SPRACHSCHLUESSEL", "SPRACHSCHLUESSEL");
                bulkCopy.ColumnMappings.Add("KUNDENNUMMER", "KUNDENNUMMER");
                bulkCopy.ColumnMappings.Add("KREDITLIMIT", "KREDITLIMIT");
                bulkCopy.ColumnMappings.Add("VERSICHERUNGSNR", "VERSICHERUNGSNR");
                bulkCopy.ColumnMappings.Add("VERSICHERUNG", "VERSICHERUNG");
                bulkCopy.ColumnMappings.Add("KREDITLIMITVERSICHERT", "KREDITLIMITVERSICHERT");
                bulkCopy.ColumnMappings.Add("SORTSL1", "SORTSL1");
                bulkCopy.ColumnMappings.Add("SORTSL2", "SORTSL2");
                bulkCopy.ColumnMappings.Add("SORTSL3", "SORTSL3");
                bulkCopy.ColumnMappings.Add("KOST1EiNGABE", "KOST1EiNGABE");
                bulkCopy.ColumnMappings.Add("KOST2EINGABE", "KOST2EINGABE");
                bulkCopy.ColumnMappings.Add("VERBANDSNR", "VERBANDSNR");
                bulkCopy.ColumnMappings.Add("VERBAND", "VERBAND");
                bulkCopy.ColumnMappings.Add("MITGLIEDSNR", "MITGLIEDSNR");
                bulkCopy.ColumnMappings.Add("GESPERRT", "GESPERRT");
                bulkCopy.ColumnMappings.Add("HINWEIS", "HINWEIS");
                bulkCopy.ColumnMappings.Add("FREIESFELD1", "FREIESFELD1");
                bulkCopy.ColumnMappings.Add("FREIESFELD2", "FREIESFELD2");
                bulkCopy.ColumnMappings.Add("FREIESFELD3", "FREIESFELD3");
                bulkCopy.ColumnMappings.Add("FREIESFELD4", "FREIESFELD4");
                bulkCopy.ColumnMappings.Add("FREIESFELD5", "FREIESFELD5");
                bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                bulkCopy.ColumnMappings.Add("WirtschaftsjahrEnde", "WirtschaftsjahrEnde");
                bulkCopy.WriteToServer(ToDataTablePersonenkonten(personenkonten));

                // The connection is closed inside the using block, before the bulk copy object is
                // disposed.
                Connection.Close();
            }
        }

        private DataTable ToDataTablePersonenkonten(List<IndvADD2513575_Choice_Personenkontenstamm> personenkonten)
        {
            // Builds a DataTable by reflection: one column per public instance property, added by
            // name only and thus typed as string, and one row per record with values in column
            // order.
            DataTable tbl = new DataTable(typeof(IndvADD2513575_Choice_Personenkontenstamm).Name);

            var props = typeof(IndvADD2513575_Choice_Personenkontenstamm).GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);

            foreach (var prop in props)
            {
                tbl.Columns.Add(prop.Name);
            }

            foreach (var kunde in personenkonten)
            {
                object[] values = new object[props.Length];
                for (int i = 0; i < props.Length; i++)
                {
                    values[i] = props[i].GetValue(kunde, null);
                }

                tbl.Rows.Add(values);
            }
            return tbl;
        }

        internal void insertBuchungenBulkInsert(List<IndvADD2513575_Choice_Buchung> buchungen)
        {
            // Booking counterpart of insertPersonenkontenBulkInsert, with the same connection
            // expectations and name-based mapping.
            Connection.Open();
            using (SqlBulkCopy bulkCopy = new SqlBulkCopy(Connection))
            {
                bulkCopy.DestinationTableName = "Choice_Buchungen";
                bulkCopy.ColumnMappings.Add("MANDANT", "MANDANT");
                bulkCopy.ColumnMappings.Add("KONTO", "KONTO");
                bulkCopy.ColumnMappings.Add("UKONTO_KONTO", "UKONTO_KONTO");
                bulkCopy.ColumnMappings.Add("BUCHUNGSKREIS", "BUCHUNGSKREIS");
                bulkCopy.ColumnMappings.Add("BUCHUNGSSL", "BUCHUNGSSL");
                bulkCopy.ColumnMappings.Add("BELEGDATUM", "BELEGDATUM");
                bulkCopy.ColumnMappings.Add("BELEGNR", "BELEGNR");
                bulkCopy.ColumnMappings.Add("BUCHSTEUERSL", "BUCHSTEUERSL");
                bulkCopy.ColumnMappings.Add("GEGENKONTO", "GEGENKONTO");
                bulkCopy.ColumnMappings.Add("BETRAG", "BETRAG");
                bulkCopy.ColumnMappings.Add("BUCHUNGSTEXT", "BUCHUNGSTEXT");
                bulkCopy.ColumnMappings.Add("KOST1", "KOST1");
                bulkCopy.ColumnMappings.Add("KOST2", "KOST2");
                bulkCopy.ColumnMappings.Add("KOSTMENGE", "KOSTMENGE");
                bulkCopy.ColumnMappings.Add("BELEGNR2", "BELEGNR2");
                bulkCopy.ColumnMappings.Add("BUCHUNGSDATUM", "BUCHUNGSDATUM");
                bulkCopy.ColumnMappings.Add("ErfassungsDatum", "ErfassungsDatum");
                bulkCopy.ColumnMappings.Add("ErfasstVon", "ErfasstVon");
                bulkCopy.ColumnMappings.Add("AenderungsDatum", "AenderungsDatum");
                bulkCopy.ColumnMappings.Add("GeaendertVon", "GeaendertVon");
                bulkCopy.ColumnMappings.Add("FALLART_13b", "FALLART_13b");
                bulkCopy.ColumnMappings.Add("BuchungsJahr", "BuchungsJahr");
                bulkCopy.ColumnMappings.Add("BuchungsMonat", "BuchungsMonat");
                bulkCopy.ColumnMappings.Add("JournalSeite", "JournalSeite");
                bulkCopy.ColumnMappings.Add("KOSTLEISTUNGSDATUM", "KOSTLEISTUNGSDATUM");
                bulkCopy.ColumnMappings.Add("WAEHRUNGSID", "WAEHRUNGSID");
                bulkCopy.ColumnMappings.Add("WaehrungKuerzel", "WaehrungKuerzel");
                bulkCopy.ColumnMappings.Add("WKURS", "WKURS");
                bulkCopy.ColumnMappings.Add("TransaktionsBetrag", "TransaktionsBetrag");
                bulkCopy.ColumnMappings.Add("VORANMELDUNGSZEITRAUM", "VORANMELDUNGSZEITRAUM");
                bulkCopy.ColumnMappings.Add("LEISTUNGSDATUM", "LEISTUNGSDATUM");
                bulkCopy.ColumnMappings.Add("BELEGLINK", "BELEGLINK");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD1", "BU_FREIESFELD1");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD2", "BU_FREIESFELD2");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD3", "BU_FREIESFELD3");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD4", "BU_FREIESFELD4");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD5", "BU_FREIESFELD5");
                bulkCopy.ColumnMappings.Add("BUCH_USTID", "BUCH_USTID");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD6", "BU_FREIESFELD6");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD7", "BU_FREIESFELD7");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD8", "BU_FREIESFELD8");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD9", "BU_FREIESFELD9");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD10", "BU_FREIESFELD10");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD11", "BU_FREIESFELD11");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD12", "BU_FREIESFELD12");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD13", "BU_FREIESFELD13");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD14", "BU_FREIESFELD14");
                bulkCopy.ColumnMappings.Add("BU_FREIESFELD15", "BU_FREIESFELD15");
                bulkCopy.ColumnMappings.Add("Abgestimmt", "Abgestimmt");
                bulkCopy.ColumnMappings.Add("WirtschaftsjahrAnfang", "WirtschaftsjahrAnfang");
                bulkCopy.ColumnMappings.Add("WirtschaftsjahrEnde", "WirtschaftsjahrEnde");
                bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                bulkCopy.WriteToServer(ToDataTableBuchungen(buchungen));

                Connection.Close();
            }
        }

        private DataTable ToDataTableBuchungen(List<IndvADD2513575_Choice_Buchung> buchungen)
        {
            // Same reflection copy for bookings, with one string column per public property.
            DataTable tbl = new DataTable(typeof(IndvADD2513575_Choice_Buchung).Name);

            var props = typeof(IndvADD2513575_Choice_Buchung).GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);

            foreach (var prop in props)
            {
                tbl.Columns.Add(prop.Name);
            }

            foreach (var buchung in buchungen)
            {
                object[] values = new object[props.Length];
                for (int i = 0; i < props.Length; i++)
                {
                    values[i] = props[i].GetValue(buchung, null);
                }

                tbl.Rows.Add(values);
            }
            return tbl;
        }

        internal void insertPostenBulkInsert(List<IndvADD2513575_Choice_OffenePosten> posten, string tabellenname)
        {
            // Writes to the table name passed in, so both item tables share these mappings. The
            // record property KontenBereich maps to the column Kontenbereich; all other names
            // match exactly.
            Connection.Open();
            using (SqlBulkCopy bulkCopy = new SqlBulkCopy(Connection))
            {
                bulkCopy.DestinationTableName = tabellenname;
                bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                bulkCopy.ColumnMappings.Add("Konto", "Konto");
                bulkCopy.ColumnMappings.Add("Kurzbezeichnung", "Kurzbezeichnung");
                bulkCopy.ColumnMappings.Add("Belegdatum", "Belegdatum");
                bulkCopy.ColumnMappings.Add("BelegNr1", "BelegNr1");
                bulkCopy.ColumnMappings.Add("BelegNr2", "BelegNr2");
                bulkCopy.ColumnMappings.Add("Fälligkeit", "Fälligkeit");
                bulkCopy.ColumnMappings.Add("Ggkto", "Ggkto");
                bulkCopy.ColumnMappings.Add("Betrag", "Betrag");
                bulkCopy.ColumnMappings.Add("Restbetrag", "Restbetrag");
                bulkCopy.ColumnMappings.Add("Text", "Text");
                bulkCopy.ColumnMappings.Add("Kost1", "Kost1");
                bulkCopy.ColumnMappings.Add("Kost2", "Kost2");
                bulkCopy.ColumnMappings.Add("Mahnstufe", "Mahnstufe");
                bulkCopy.ColumnMappings.Add("Mahndatum1", "Mahndatum1");
                bulkCopy.ColumnMappings.Add("Mahndatum2", "Mahndatum2");
                bulkCopy.ColumnMappings.Add("Mahndatum3", "Mahndatum3");
                bulkCopy.ColumnMappings.Add("Mahnstatus", "Mahnstatus");
                bulkCopy.ColumnMappings.Add("Mahnsperre", "Mahnsperre");
                bulkCopy.ColumnMappings.Add("Steuerart", "Steuerart");
                bulkCopy.ColumnMappings.Add("Steuer", "Steuer");
                bulkCopy.ColumnMappings.Add("WID", "WID");
                bulkCopy.ColumnMappings.Add("Kurs", "Kurs");
                bulkCopy.ColumnMappings.Add("Zahlstatus", "Zahlstatus");
                bulkCopy.ColumnMappings.Add("Zahlungsart", "Zahlungsart");
                bulkCopy.ColumnMappings.Add("Vermerk", "Vermerk");
                bulkCopy.ColumnMappings.Add("BuchID", "BuchID");
                bulkCopy.ColumnMappings.Add("FF1", "FF1");
                bulkCopy.ColumnMappings.Add("FF2", "FF2");
                bulkCopy.ColumnMappings.Add("FF3", "FF3");
                bulkCopy.ColumnMappings.Add("FF4", "FF4");
                bulkCopy.ColumnMappings.Add("FF5", "FF5");
                bulkCopy.ColumnMappings.Add("FF6", "FF6");
                bulkCopy.ColumnMappings.Add("FF7", "FF7");
                bulkCopy.ColumnMappings.Add("FF8", "FF8");
                bulkCopy.ColumnMappings.Add("FF9", "FF9");
                bulkCopy.ColumnMappings.Add("FF10", "FF10");
                bulkCopy.ColumnMappings.Add("FF11", "FF11");
                bulkCopy.ColumnMappings.Add("FF12", "FF12");
                bulkCopy.ColumnMappings.Add("FF13", "FF13");
                bulkCopy.ColumnMappings.Add("FF14", "FF14");
                bulkCopy.ColumnMappings.Add("FF15", "FF15");
                bulkCopy.ColumnMappings.Add("Ausgleichsdatum", "Ausgleichsdatum");
                bulkCopy.ColumnMappings.Add("HighestBelegdatumausgleich", "HighestBelegdatumausgleich");
                bulkCopy.ColumnMappings.Add("BuchDatum", "BuchDatum");
                bulkCopy.ColumnMappings.Add("KontenBereich", "Kontenbereich");
                bulkCopy.ColumnMappings.Add("OPID", "OPID");
                bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");


                bulkCopy.WriteToServer(ToDataTableOffenePosten(posten));

                Connection.Close();
            }
        }

        private DataTable ToDataTableOffenePosten(List<IndvADD2513575_Choice_OffenePosten> posten)
        {
            // Same reflection copy for items. Every public property becomes a column, including
            // any that no mapping uses.
            DataTable tbl = new DataTable(typeof(IndvADD2513575_Choice_OffenePosten).Name);

            var props = typeof(IndvADD2513575_Choice_OffenePosten).GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);

            foreach (var prop in props)
            {
                tbl.Columns.Add(prop.Name);
            }

            foreach (IndvADD2513575_Choice_OffenePosten op in posten)
            {
                object[] values = new object[props.Length];

                for (int i = 0; i < props.Length; i++)
                {
                    values[i] = props[i].GetValue(op, null);
                }

                tbl.Rows.Add(values);
            }

            return tbl;
        }
        #endregion
        #endregion
    }
}
