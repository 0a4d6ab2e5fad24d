/*
 * Checks the law-firm loaders of GallaNex against CSV exports written into numbered office
 * sub-folders of a temporary folder. Each test recreates its target table, writes the files in
 * code page 1252, runs one loader on the folder, then reads selected columns back and compares
 * whole rows. The expected rows take the office number from the sub-folder name, and two folders
 * with different column orders show that values are matched by header name. Empty fields,
 * currency-suffixed fields and unparsable fields cover the gap handling. Every test deletes its
 * folder in finally, so later runs do not see its files.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCube
{
    /// <summary>
    /// The law-firm loaders with exports in several office folders and with gaps in their fields.
    /// </summary>
    public partial class DataCubeLadenTests
    {
        /// <summary>
        /// Shared by both invoice-line tests below. The DROP before the CREATE gives each test an
        /// empty table, whatever an earlier test left in it. Zehntelsatz is text, so a fraction
        /// such as 6/10.5 is stored as written. The number columns are BIGINT and come back as
        /// long.
        /// </summary>
        internal const string TabelleKanzRechnungspositionen = @"DROP TABLE IF EXISTS KanzRechnungspositionen;
CREATE TABLE KanzRechnungspositionen (OrgId VARCHAR(255), OrgIdName VARCHAR(255), Exportdatum DATETIME, MandantId VARCHAR(255), KanzleiId VARCHAR(255),
  Kanzlei BIGINT, Mandant BIGINT, Name1 VARCHAR(255), Nr_Name1 VARCHAR(255), Auftrag BIGINT, Auftragsbezeichnung VARCHAR(255),
  Nr_Auftragsbezeichnung VARCHAR(255), LfdNr BIGINT, Taetigkeit BIGINT, Taetigkeitsbezeichnung VARCHAR(255),
  Nr_Taetigkeitsbezeichnung VARCHAR(255), Priorität INT, Art VARCHAR(255), Status VARCHAR(255), RgNr VARCHAR(255), RgDatum DATE,
  FkRgDatum DATE, RgDatum_Jahr INT, RgDatum_Monat INT, RgDatum_Tag INT, Zeitraum DATE, ZeitraumPeriode INT, ZeitraumJahr INT, Gebuehr FLOAT,
  USt VARCHAR(255), Standort VARCHAR(255), GGW FLOAT, Zehntelsatz VARCHAR(255), Multiplikator VARCHAR(255), Stunden FLOAT, Stundensatz FLOAT,
  Stueckzahl FLOAT, Stueckpreis FLOAT, Festbetrag FLOAT, Pauschale FLOAT, Postpauschale FLOAT, Auslagen FLOAT, Reisekosten FLOAT,
  VZintKosten FLOAT, VZextKosten FLOAT, Vorauszahlung FLOAT, Erloesaufteilung VARCHAR(255), LEStunden FLOAT, KostenIntern FLOAT,
  KostenExtern FLOAT, DB1 FLOAT, DB2 FLOAT, DB3 FLOAT, DB4 FLOAT, HauptansprechpartnerNummer INT, Hauptansprechpartner VARCHAR(255),
  ZustApNummer INT, ZustAp VARCHAR(255), VolleGebuehr FLOAT, GebuehrabzglVZ FLOAT, UStLeistungsdatum DATE)";

        [Fact]
        public void Kanzlei_Mitarbeiter_jeder_Kanzlei_werden_nach_ihrer_eigenen_Kopfzeile_gelesen()
        {
            // Recreates the staff table, so only the rows of this run are counted.
            SqlServerStandIn.Execute(Db, TabelleKanzMitarbeiter);
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            Directory.CreateDirectory(Path.Combine(ordner, "8"));
            // Office 7 lists number, surname and first name; office 8 uses the reverse order. Both
            // files are written in code page 1252, so the umlauts only come back intact if the
            // loader reads that code page.
            File.WriteAllText(Path.Combine(ordner, "7", "datatablemitarbeiter.csv"),
                "MitarbeiterNr;Nachname;Vorname\r\n" +
                "12;Müller;Jörg\r\n", Encoding.GetEncoding(1252));
            File.WriteAllText(Path.Combine(ordner, "8", "datatablemitarbeiter.csv"),
                "Vorname;Nachname;MitarbeiterNr\r\n" +
                "Anna;Schmidt;21\r\n", Encoding.GetEncoding(1252));
            try
            {
                // The expected rows take Kanzlei from the sub-folder name and match each value to
                // its header. Office 8's reversed columns therefore still land in MitarbeiterNr,
                // Nachname and Vorname.
                new GallaNex().Get_Kanzlei_Mitarbeiter(Faktoren(ordner));

                var zeilen = Zeilen("SELECT Kanzlei, MitarbeiterNr, Nachname, Vorname FROM KanzMitarbeiter ORDER BY Kanzlei");
                Assert.Equal(2, zeilen.Count);
                // Long literals are required because BIGINT columns are read as Int64, and a boxed
                // int would not equal a boxed long in the array comparison.
                Assert.Equal(new object[] { 7L, 12L, "Müller", "Jörg" }, zeilen[0]);
                Assert.Equal(new object[] { 8L, 21L, "Schmidt", "Anna" }, zeilen[1]);
            }
            finally
            {
                // The delete is recursive, since the folder holds the office sub-folders and any
                // file the loader left.
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Rechnungen_ohne_Debitor_werden_mit_den_folgenden_geladen()
        {
            // The invoice-book table is created here with the columns the loader fills;
            // DebitorFibu and RgNr are BIGINT.
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS KanzRechnungsausgangsbuch;
CREATE TABLE KanzRechnungsausgangsbuch (OrgId VARCHAR(100), OrgIdName VARCHAR(100), Exportdatum DATETIME, MandantId VARCHAR(100), KanzleiId VARCHAR(100),
  Kanzlei BIGINT, Mandant BIGINT, Name1 VARCHAR(255), Nr_Name1 VARCHAR(255), DebitorFibu BIGINT, RgNr BIGINT, RgDatum DATE, FkRgDatum DATE,
  RgDatum_Jahr INT, RgDatum_Monat INT, RgDatum_Tag INT, Netto FLOAT, Steuer FLOAT, Brutto FLOAT, Postpauschale FLOAT, Status VARCHAR(100), Versandweg VARCHAR(100))");
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            string datei = Path.Combine(ordner, "7", "datatablerechnungen.csv");
            // The first row has an empty DebitorNr. The amounts use a decimal comma, and the dates
            // are written day.month.year.
            File.WriteAllText(datei,
                "MandantNr;Mandant;RechnungsNr;RechnungsDatum;DebitorNr;Gebühr;UStBetrag;Rechnungsbetrag;Status\r\n" +
                "1000;Muster GmbH;17;15.03.2024;;100,00;19,00;119,00;offen\r\n" +
                "1001;Beta AG;18;16.03.2024;11001;50,00;9,50;59,50;offen\r\n", Encoding.GetEncoding(1252));
            // an unattended run: errors are logged, no dialog waits for a click
            bool onpremise = Statics.ApplicationRunOnpremise;
            Statics.ApplicationRunOnpremise = false;
            try
            {
                new GallaNex().Get_Kanzlei_Rab(Faktoren(ordner));

                var zeilen = Zeilen("SELECT Mandant, RgNr, DebitorFibu, RgDatum, Brutto, Nr_Name1 FROM KanzRechnungsausgangsbuch ORDER BY Mandant");
                Assert.Equal(2, zeilen.Count);
                // The empty debtor is stored as 0, not skipped and not NULL. 119,00 becomes 119.0,
                // and Nr_Name1 joins client number and name with " - ".
                Assert.Equal(new object[] { 1000L, 17L, 0L, new DateTime(2024, 3, 15), 119.0, "1000 - Muster GmbH" }, zeilen[0]);
                Assert.Equal(new object[] { 1001L, 18L, 11001L, new DateTime(2024, 3, 16), 59.5, "1001 - Beta AG" }, zeilen[1]);
                // The loader is expected to remove the export it has read.
                Assert.False(File.Exists(datei));
            }
            finally
            {
                // The flag is static, so it is put back for tests that run later in the same
                // process.
                Statics.ApplicationRunOnpremise = onpremise;
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Leistungen_ohne_Stunden_und_Kosten_werden_mit_0_geladen()
        {
            // The service table holds Stunden and the two cost columns as FLOAT, which is why the
            // expected values are doubles.
            SqlServerStandIn.Execute(Db, @"DROP TABLE IF EXISTS KanzLeistungen;
CREATE TABLE KanzLeistungen (OrgId VARCHAR(255), OrgIdName VARCHAR(255), Exportdatum DATETIME, MandantId VARCHAR(255), KanzleiId VARCHAR(255),
  Kanzlei BIGINT, Mandant BIGINT, Name1 VARCHAR(255), Nr_Name1 VARCHAR(255), MitarbeiterNr BIGINT, MitarbeiterId VARCHAR(255),
  MitarbeiterName VARCHAR(255), MitarbeiterNachname VARCHAR(255), MitarbeiterVorname VARCHAR(255), Nr_MitarbeiterNachname VARCHAR(255),
  Auftrag BIGINT, Auftragsbezeichnung VARCHAR(255), Nr_Auftragsbezeichnung VARCHAR(255), Taetigkeit BIGINT, Taetigkeitsbezeichnung VARCHAR(255),
  Nr_Taetigkeitsbezeichnung VARCHAR(255), LfdNr BIGINT, Art VARCHAR(255), Status VARCHAR(255), LeDatum DATETIME, LeDatum_Jahr BIGINT,
  LeDatum_Monat BIGINT, LeDatum_Tag BIGINT, Fakturierzeitraum DATETIME, FakturierzeitraumPeriode BIGINT, FakturierzeitraumJahr BIGINT,
  Vorgangszeitraum DATETIME, VorgangszeitraumPeriode BIGINT, VorgangszeitraumJahr BIGINT, Stunden FLOAT, KostenIntern FLOAT, KostenExtern FLOAT,
  Kost1 BIGINT, Kost1Bezeichnung VARCHAR(255), UnterTaetigkeit BIGINT, UnterTaetigkeitsBezeichnung VARCHAR(255), HauptansprechpartnerNummer BIGINT,
  Hauptansprechpartner VARCHAR(255), ZustApNummer BIGINT, ZustAp VARCHAR(255), LeVon VARCHAR(255), LeBis VARCHAR(255), RechNummer BIGINT,
  RechDatum DATETIME, JahrRgDatum BIGINT)");
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            // The costs carry a trailing currency sign. The second row leaves hours and both costs
            // empty, so it ends in three semicolons.
            File.WriteAllText(Path.Combine(ordner, "7", "datatableleistungen.csv"),
                "MandantNr;Mandant;MitarbeiterNr;AuftragNr;LEStunden;interneKosten;externeKosten\r\n" +
                "1000;Muster GmbH;12;5;1,5;60,00 €;90,00 €\r\n" +
                "1001;Beta AG;12;5;;;\r\n", Encoding.GetEncoding(1252));
            try
            {
                new GallaNex().Get_Kanzlei_Leistungen(Faktoren(ordner));

                var zeilen = Zeilen("SELECT Mandant, Stunden, KostenIntern, KostenExtern FROM KanzLeistungen ORDER BY Mandant");
                // a service entry without hours and costs is kept with 0
                Assert.Equal(2, zeilen.Count);
                // 60,00 € reads as 60.0, so both the sign and the decimal comma are handled; 1,5
                // hours become 1.5.
                Assert.Equal(new object[] { 1000L, 1.5, 60.0, 90.0 }, zeilen[0]);
                Assert.Equal(new object[] { 1001L, 0.0, 0.0, 0.0 }, zeilen[1]);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Rechnungspositionen_jeder_Kanzlei_mit_eigener_Kopfzeile_und_Zehntelsatz_mit_Punkt_nach_dem_Bruchstrich()
        {
            SqlServerStandIn.Execute(Db, TabelleKanzRechnungspositionen);
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            Directory.CreateDirectory(Path.Combine(ordner, "8"));
            // Office 7 writes the fraction with a point after the slash, office 8 with a point
            // before it. The two files also order their columns differently.
            File.WriteAllText(Path.Combine(ordner, "7", "datatablerechpos.csv"),
                "MandantNr;Mandant;Zehntelsatz\r\n" +
                "1000;Muster GmbH;6/10.5\r\n", Encoding.GetEncoding(1252));
            File.WriteAllText(Path.Combine(ordner, "8", "datatablerechpos.csv"),
                "Zehntelsatz;Mandant;MandantNr\r\n" +
                "3.25/10;Beta AG;1001\r\n", Encoding.GetEncoding(1252));
            try
            {
                new GallaNex().Get_Kanzlei_Rechnungspositionen(Faktoren(ordner));

                var zeilen = Zeilen("SELECT Kanzlei, Mandant, Name1, Zehntelsatz FROM KanzRechnungspositionen ORDER BY Kanzlei");
                Assert.Equal(2, zeilen.Count);
                Assert.Equal(new object[] { 7L, 1000L, "Muster GmbH", "6/10.5" }, zeilen[0]);
                // The office-7 fraction is kept exactly as written. Office 8's 3.25/10 is expected
                // as 3.2/10, with the numerator shortened to one decimal.
                Assert.Equal(new object[] { 8L, 1001L, "Beta AG", "3.2/10" }, zeilen[1]);
            }
            finally
            {
                Directory.Delete(ordner, true);
            }
        }

        [Fact]
        public void Rechnungspositionen_eine_Zeile_ohne_Auftragsnummer_wird_protokolliert()
        {
            SqlServerStandIn.Execute(Db, TabelleKanzRechnungspositionen);
            string ordner = Ordner();
            Directory.CreateDirectory(Path.Combine(ordner, "7"));
            // The second row leaves AuftragNr empty; the expected log entry shows it fails to
            // parse into the BIGINT Auftrag.
            File.WriteAllText(Path.Combine(ordner, "7", "datatablerechpos.csv"),
                "MandantNr;Mandant;AuftragNr\r\n" +
                "1000;Muster GmbH;5\r\n" +
                "1001;Beta AG;\r\n", Encoding.GetEncoding(1252));
            Directory.CreateDirectory(Statics.Path_Logfile);
            // The log name carries the current year and month, so the test looks in the file of
            // the month it runs in.
            string protokoll = Path.Combine(Statics.Path_Logfile, "logfileDataCube_" + DateTime.Now.ToString("yyyyMM") + ".txt");
            try
            {
                new GallaNex().Get_Kanzlei_Rechnungspositionen(Faktoren(ordner));

                // the row without an order number is not stored, and the log has an entry "date time: [caller] text" for it
                Assert.Equal(new object[] { 1000L, 5L }, Assert.Single(Zeilen("SELECT Mandant, Auftrag FROM KanzRechnungspositionen")));
                // Strips everything up to and including the first "] ". A line without that marker
                // gives IndexOf -1, so Substring(1) only drops its first character, and that line
                // cannot match.
                Assert.Contains("Fehler:  - Input string was not in a correct format.",
                    File.ReadLines(protokoll).Select(z => z.Substring(z.IndexOf("] ") + 2)));
            }
            finally
            {
                // Both folders are removed recursively, the log folder together with the log it
                // now holds.
                Directory.Delete(Statics.Path_Logfile, true);
                Directory.Delete(ordner, true);
            }
        }
    }
}
