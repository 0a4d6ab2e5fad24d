/*
 * Reconciles bookings against target account balances and writes the resulting correction bookings
 * to a semicolon-separated file. It also hands every collected list to a chosen exporter.
 * Saldenabgleich_ListeBuchung reads the instance's ListeBuchung and Dict_Abgleich_Saldenliste, and
 * appends a correction booking to ListeBuchung for each account whose net booked amount misses its
 * target. It writes these corrections to Differenzen.csv under a header built by
 * Header_Saldenabgleich, and both switch the five free-field columns on
 * faktoren.FreieFelderUebernehmen. Dateien_Erstellen_NEU exports ListeBuchung, so the corrections
 * reach the export only if reconciliation runs first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class ThirdPartyProvidersImport
    {

        /// <summary>
        /// These four lists are static, so all instances share them and they keep their contents
        /// across calls until something clears them. Their initializers run once, when the class is
        /// first used.
        /// </summary>
        public static List<Buchung> Liste_Hinweis_Konten_Buchungen { get; set; } = new List<Buchung>();
        public static List<Sachkonto> Liste_Hinweis_Konten_Kontenplan { get; set; } = new List<Sachkonto>();
        public static List<Personenkonto> Liste_Hinweis_Konten_Personenkonten { get; set; } = new List<Personenkonto>();
        public static List<Sachkonto> Liste_Hinweis_Konten_Sachkonten { get; set; } = new List<Sachkonto>();

        /// <summary>
        /// Runs three passes over the target accounts in Dict_Abgleich_Saldenliste. The first sums
        /// bookings by KONTO, the second sums them by GEGENKONTO, and the third compares KONTO
        /// minus GEGENKONTO with the target. Each nonzero difference becomes a new booking against
        /// the difference account from faktoren, goes into both Differenz and ListeBuchung, and the
        /// corrections are written to CSV. Every amount is rounded to two decimal places at each
        /// step.
        /// </summary>
        public void Saldenabgleich_ListeBuchung(Faktoren faktoren)
        {

            // Holds only the corrections created in this call; its count decides whether the CSV
            // file is written at all.
            List<Buchung> Differenz = new List<Buchung>();

            Dictionary<string, double> BuchungenKonto = new Dictionary<string, double>();

            Dictionary<string, double> BuchungenGegenKonto = new Dictionary<string, double>();

            // Both groupings are materialized here, so correction bookings added to ListeBuchung
            // later in this method do not change the sums.
            List<IGrouping<string, Buchung>> Gruppe_1 = ListeBuchung.GroupBy(g => g.KONTO).ToList();
            List<IGrouping<string, Buchung>> Gruppe_2 = ListeBuchung.GroupBy(g => g.GEGENKONTO).ToList();

            // First pass: for each target account, adds BETRAG of the bookings that have it as
            // KONTO, skipping those whose GEGENKONTO is empty or "A". Each amount is rounded to
            // cents before adding, and an account with no bookings gets no entry.
            foreach (var kontoSaldenliste in Dict_Abgleich_Saldenliste)
            {
                double SummeKonto = 0;

                var TestKonto = Gruppe_1.FirstOrDefault(b => b.Key == kontoSaldenliste.Key);

                if (TestKonto != null && kontoSaldenliste.Key == TestKonto.Key)
                {
                    foreach (var item in TestKonto)
                    {
                        if (!string.IsNullOrEmpty(item.GEGENKONTO) && !item.GEGENKONTO.Equals("A"))
                        {
                            SummeKonto += Math.Round(item.BETRAG, 2);
                        }
                    }

                    if (!BuchungenKonto.ContainsKey(kontoSaldenliste.Key))
                    {
                        BuchungenKonto.Add(kontoSaldenliste.Key, SummeKonto);
                    }
                }
            }

            // Second pass: sums every booking that has the account as GEGENKONTO, without the
            // empty or "A" filter, and rounds only the total.
            foreach (var kontoSaldenliste in Dict_Abgleich_Saldenliste)
            {
                double SummeGegenKonto = 0;

                var TestGegenKonto = Gruppe_2.FirstOrDefault(b => b.Key == kontoSaldenliste.Key);

                if (TestGegenKonto != null && kontoSaldenliste.Key == TestGegenKonto.Key)
                {
                    SummeGegenKonto = Math.Round(TestGegenKonto.Sum(b => b.BETRAG), 2);

                    if (!BuchungenGegenKonto.ContainsKey(kontoSaldenliste.Key))
                    {
                        BuchungenGegenKonto.Add(kontoSaldenliste.Key, SummeGegenKonto);
                    }
                }
            }

            // Third pass: a missing sum counts as 0. Example: a KONTO sum of 150.00 and a
            // GEGENKONTO sum of 30.00 give 120.00; with a target of 100.00, Diff is 20.00 and a
            // booking of -20.00 is created.
            foreach (var kontoSaldenliste in Dict_Abgleich_Saldenliste)
            {
                double SummeKonto = 0;
                double SummeGegenKonto = 0;
                double SummeGes = 0;
                double Benoetigt = 0;
                double Diff = 0;

                if (BuchungenKonto.ContainsKey(kontoSaldenliste.Key))
                {
                    SummeKonto = Math.Round(BuchungenKonto[kontoSaldenliste.Key], 2);
                }

                if (BuchungenGegenKonto.ContainsKey(kontoSaldenliste.Key))
                {
                    SummeGegenKonto = Math.Round(BuchungenGegenKonto[kontoSaldenliste.Key], 2);
                }

                SummeGes = Math.Round(SummeKonto - SummeGegenKonto, 2);

                if (Dict_Abgleich_Saldenliste.ContainsKey(kontoSaldenliste.Key))
                {
                    Benoetigt = Math.Round(Dict_Abgleich_Saldenliste[kontoSaldenliste.Key], 2);

                    Diff = Math.Round(SummeGes - Benoetigt, 2);
                }

                // The exact comparison works because Diff is already rounded to two places; a zero
                // difference creates no booking.
                if (Diff != 0)
                {
                    Buchung NeueBuchung = new Buchung();

                    NeueBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    NeueBuchung.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    NeueBuchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, NeueBuchung.BUCHUNGSDATUMTAG);
                    // DateTime.Parse uses the current culture and throws if Wj_Ende is not a
                    // readable date, which ends the method before any file is written.
                    NeueBuchung.KaldenderJahrMonat = DateTime.Parse(NeueBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                    NeueBuchung.KaldenderJahrJahr = DateTime.Parse(NeueBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                    // Negated so the correction cancels the difference on KONTO; the counter side
                    // is the configured difference account.
                    NeueBuchung.BETRAG = Math.Round(Diff * -1d, 2);
                    NeueBuchung.KONTO = kontoSaldenliste.Key;
                    NeueBuchung.GEGENKONTO = faktoren.Neu_Skr_Differenz_Sachkonten.ToString();
                    NeueBuchung.BELEGDATUM = faktoren.Wj_Ende;
                    // The document number ties each correction to its account, e.g. KONTO 1200
                    // yields Susa_1200.
                    NeueBuchung.BELEGNR = "Susa_" + NeueBuchung.KONTO;
                    NeueBuchung.BUCHUNGSTEXT = "Saldenabgleich";
                    NeueBuchung.BUCHUNGSSL = "4";

                    Differenz.Add(NeueBuchung);

                    // Also added to ListeBuchung so that the later export in Dateien_Erstellen_NEU
                    // includes the corrections.
                    ListeBuchung.Add(NeueBuchung);
                }
            }

            // hier schreiben wir die Datei raus.

            if (Differenz.Count() > 0)
            {
                // The folder name is Wj_Beginn with its dots removed; the file goes under export
                // path, new client number, Fibu, then that folder.
                string Pfad_Jahr = faktoren.Wj_Beginn.Replace(".", string.Empty);
                string Verzeichnis = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", Pfad_Jahr);

                if (!Directory.Exists(Verzeichnis))
                {
                    Directory.CreateDirectory(Verzeichnis);
                }

                string Trennzeichen = ";";

                try
                {
                    // Opened with append set to false, so an existing Differenzen.csv is
                    // overwritten; the text is written in code page 1252.
                    using (StreamWriter streamWriter = new StreamWriter(Path.Combine(Verzeichnis, "Differenzen.csv"), false, System.Text.Encoding.GetEncoding(1252)))
                    {
                        streamWriter.WriteLine(Header_Saldenabgleich(faktoren));

                        foreach (Buchung item in Differenz)
                        {
                            // The two row layouts differ only by the five BU_FREIESFELD columns,
                            // matching the same switch in Header_Saldenabgleich. Both write every
                            // currency and tax field whatever the provider, while the header may
                            // leave those slots unnamed.
                            if (faktoren.FreieFelderUebernehmen)
                            {
                                // Only BUCHUNGSTEXT is wrapped in quotes; BETRAG.ToString uses the
                                // current culture's decimal separator.
                                streamWriter.WriteLine(item.SATZART
                                + Trennzeichen + item.MANDANT.ToString()
                                + Trennzeichen + item.BUCHUNGSDATUMTAG
                                + Trennzeichen + item.BUCHUNGSKREIS.ToString()
                                + Trennzeichen + item.KONTO
                                + Trennzeichen + item.UKONTO_KONTO
                                + Trennzeichen + item.BELEGNR
                                + Trennzeichen + item.BELEGNR2
                                + Trennzeichen + item.BELEGDATUM
                                + Trennzeichen + item.BETRAG.ToString()
                                + Trennzeichen + item.WAEHRUNGSID
                                + Trennzeichen + item.WKURS
                                + Trennzeichen + item.GEGENKONTO
                                + Trennzeichen + item.UKONTO_GKONTO
                                + Trennzeichen + "\"" + item.BUCHUNGSTEXT + "\""
                                + Trennzeichen + item.BUCHUNGSSL
                                + Trennzeichen + item.BUCHSTEUERSL
                                + Trennzeichen + item.MOSSEULAND_ISO
                                + Trennzeichen + item.OPSTEUERSL
                                + Trennzeichen + item.LEISTUNGSDATUM
                                + Trennzeichen + item.BELEGLINK
                                + Trennzeichen + item.BUCH_USTID
                                + Trennzeichen + item.BU_FREIESFELD1
                                + Trennzeichen + item.BU_FREIESFELD2
                                + Trennzeichen + item.BU_FREIESFELD3
                                + Trennzeichen + item.BU_FREIESFELD4
                                + Trennzeichen + item.BU_FREIESFELD5
                                + Trennzeichen + item.KOST1
                                + Trennzeichen + item.KOST2
                                + Trennzeichen + item.GKOST1
                                + Trennzeichen + item.GKOST2);
                            }
                            else
                            {
                                streamWriter.WriteLine(item.SATZART
                                + Trennzeichen + item.MANDANT.ToString()
                                + Trennzeichen + item.BUCHUNGSDATUMTAG
                                + Trennzeichen + item.BUCHUNGSKREIS.ToString()
                                + Trennzeichen + item.KONTO
                                + Trennzeichen + item.UKONTO_KONTO
                                + Trennzeichen + item.BELEGNR
                                + Trennzeichen + item.BELEGNR2
                                + Trennzeichen + item.BELEGDATUM
                                + Trennzeichen + item.BETRAG.ToString()
                                + Trennzeichen + item.WAEHRUNGSID
                                + Trennzeichen + item.WKURS
                                + Trennzeichen + item.GEGENKONTO
                                + Trennzeichen + item.UKONTO_GKONTO
                                + Trennzeichen + "\"" + item.BUCHUNGSTEXT + "\""
                                + Trennzeichen + item.BUCHUNGSSL
                                + Trennzeichen + item.BUCHSTEUERSL
                                + Trennzeichen + item.MOSSEULAND_ISO
                                + Trennzeichen + item.OPSTEUERSL
                                + Trennzeichen + item.LEISTUNGSDATUM
                                + Trennzeichen + item.BELEGLINK
                                + Trennzeichen + item.BUCH_USTID
                                + Trennzeichen + item.KOST1
                                + Trennzeichen + item.KOST2
                                + Trennzeichen + item.GKOST1
                                + Trennzeichen + item.GKOST2);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception while writing is shown in a message box and not rethrown, so
                    // the caller continues and the correction bookings stay in ListeBuchung.
                    MessageBox.Show(ex.Message, "Erstellung Addisonimport.csv", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }

        }

        /// <summary>
        /// Builds a configuration block. A BEGINKONFIGURATION line comes first, then a line mapping
        /// record type B to BUCHUNG. Next is one column line whose names depend on the provider,
        /// and the block ends with ENDKONFIGURATION. Columns a provider does not name still get an
        /// empty slot, so later names keep their positions.
        /// </summary>
        private System.Text.StringBuilder Header_Saldenabgleich(Faktoren faktoren)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            string Trennzeichen = ";";

            sb.Append("BEGINKONFIGURATION" + "\r\n");
            sb.Append("SATZARTTYP" + Trennzeichen);
            sb.Append("BUCHUNG" + Trennzeichen);
            sb.Append("B" + "\r\n");
            sb.Append("B" + Trennzeichen);
            sb.Append("MANDANT" + Trennzeichen);
            sb.Append("BUCHUNGSDATUMTAG" + Trennzeichen);
            sb.Append("BUCHUNGSKREIS" + Trennzeichen);
            sb.Append("KONTO" + Trennzeichen);
            sb.Append("UKONTO_KONTO" + Trennzeichen);
            sb.Append("BELEGNR" + Trennzeichen);
            sb.Append("BELEGNR2" + Trennzeichen);
            sb.Append("BELEGDATUM" + Trennzeichen);
            sb.Append("BETRAG" + Trennzeichen);

            // Provider names are compared in lowercase, and ToLower throws if ProviderName is
            // null. Only these providers name the two currency columns.
            if (faktoren.ProviderName.ToLower() == "torderel" || faktoren.ProviderName.ToLower() == "egecko" 
                || faktoren.ProviderName.ToLower() == "sage100"  || faktoren.ProviderName.ToLower() == "sageofficeline" 
                || faktoren.ProviderName.ToLower() == "sageclassicline"  || faktoren.ProviderName.ToLower() == "sagenewclassic")
            {
                sb.Append("WAEHRUNGSID" + Trennzeichen);
                sb.Append("WKURS" + Trennzeichen);
            }
            else
            {
                sb.Append(Trennzeichen);
                sb.Append(Trennzeichen);
            }

            sb.Append("GEGENKONTO" + Trennzeichen);
            sb.Append("UKONTO_GKONTO" + Trennzeichen);
            sb.Append("BUCHUNGSTEXT" + Trennzeichen);
            sb.Append("BUCHUNGSSL" + Trennzeichen);

            // Four tax-related slots follow; each branch fills them with names or with empty
            // columns.
            if (faktoren.ProviderName.ToLower() == "torderel" || faktoren.ProviderName.ToLower() == "sage100" 
                || faktoren.ProviderName.ToLower() == "vectronkasse")
            {
                // Values 0 and 1 name only the third slot, and 2 names all four. Any other value
                // appends nothing here, so the header then has four columns fewer.
                if (faktoren.Aufbereitung_Buchungssatz==0 || faktoren.Aufbereitung_Buchungssatz==1) // nur opsteuersl
                {
                    sb.Append(Trennzeichen);
                    sb.Append(Trennzeichen);
                    sb.Append("OPSTEUERSL" + Trennzeichen); ;
                    sb.Append(Trennzeichen);
                }
                else if (faktoren.Aufbereitung_Buchungssatz == 2)
                {
                    sb.Append("BUCHSTEUERSL" + Trennzeichen);
                    sb.Append("MOSSEULAND_ISO" + Trennzeichen);
                    sb.Append("OPSTEUERSL" + Trennzeichen);
                    sb.Append("LEISTUNGSDATUM" + Trennzeichen);
                }
            }
            else if (faktoren.ProviderName.ToLower() == "cao" || faktoren.ProviderName.ToLower() == "bauav")
            {
                sb.Append("BUCHSTEUERSL" + Trennzeichen);
                sb.Append("MOSSEULAND_ISO" + Trennzeichen);
                sb.Append(Trennzeichen);
                sb.Append(Trennzeichen);
            }
            else if (faktoren.ProviderName.ToLower() == "hmd")
            {
                sb.Append("BUCHSTEUERSL" + Trennzeichen);
                sb.Append("MOSSEULAND_ISO" + Trennzeichen);
                sb.Append("OPSTEUERSL" + Trennzeichen);
                sb.Append(Trennzeichen);
            }
            else
            {
                sb.Append(Trennzeichen);
                sb.Append(Trennzeichen);
                sb.Append(Trennzeichen);
                sb.Append(Trennzeichen);
            }

            sb.Append("BELEGLINK" + Trennzeichen);
            sb.Append("BUCH_USTID" + Trennzeichen);

            // These five columns appear only when FreieFelderUebernehmen is set, the same flag
            // that picks the row layout in Saldenabgleich_ListeBuchung.
            if (faktoren.FreieFelderUebernehmen)
            {
                sb.Append("BU_FREIESFELD1" + Trennzeichen);
                sb.Append("BU_FREIESFELD2" + Trennzeichen);
                sb.Append("BU_FREIESFELD3" + Trennzeichen);
                sb.Append("BU_FREIESFELD4" + Trennzeichen);
                sb.Append("BU_FREIESFELD5" + Trennzeichen);
            };

            sb.Append("KOST1" + Trennzeichen);
            sb.Append("KOST2" + Trennzeichen);
            sb.Append("GKOST1" + Trennzeichen);
            // The last column ends the header line with CRLF. ENDKONFIGURATION has no line break
            // of its own; the caller's WriteLine adds it.
            sb.Append("GKOST2" + "\r\n");
            sb.Append("ENDKONFIGURATION");

            return sb;
        }

        /// <summary>
        /// First copies the original documents, but only when any were collected. It then passes
        /// every collected master, booking, balance, open-item and asset list to the exporter.
        /// </summary>
        public void Dateien_Erstellen_NEU(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            if (listeOriginalBelege.Count > 0)
            {
                Buchung b = new Buchung();
                // A fresh Buchung instance serves only to call BelegeKopieren; its own fields are
                // not used.
                b.BelegeKopieren(faktoren, listeOriginalBelege);
            }

            // The exporter is chosen by the lowercased ZalvoVo value, and ToLower throws if that
            // value is null.
            IAusgabe thisAusgabe = TelroVo.Toolbox.Common.Ausgabe.Factory.GetAusgabe(faktoren.ZalvoVo.ToLower());
            thisAusgabe.DoExport(faktoren, kontenrahmen_Alt, ListeStammSachkonten, ListeStammUnterkonten, ListeStammDebitoren,
                ListeStammKreditoren, ListeBuchung, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten,
                ListeOffenePosten, ListeInventarstamm, ListeInventarEntwicklung, ListeInventarBewegung,
                ListeInvestitionsabzugsbetrag, ListeInvestitionsabzugsbetragInvZuordnung, ListeAhkAbzInv, ListeStammMandanten);
        }
    }
}
