/*
 * Agenda: semicolon-separated AGF_*.csv tables (accounts, customers, suppliers, postings, yearly
 * totals) and the client record agc_man.csv, read by the VB importer AgendaImport, whose
 * readers run one by one. MandantenAlleEinlesen collects every client of an archive folder for
 * Analyse_Archiv.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.Agenda;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Plugs the Agenda reader into the VB import pipeline; the methods below feed client detection
    /// and data loading.
    /// </summary>
    class Agenda : VbImportProvider
    {
        public override bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Both names go to DateienVorhanden, so a folder is recognised only with postings and
            // account files together.
            return DateienVorhanden(FremdanbieterInfos, "agf_kbu.csv", "agf_sak.csv");
        }

        public override List<string> EmbeddedProvider()
        {
            return new List<string>() { "Agenda" };
        }

        /// <summary>
        /// The client records come from agc_man.csv (number, fiscal year, chart, account length,
        /// name and address); without one the entry of the base class is returned.
        /// </summary>
        public override List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // When the base entry's first client number is empty, that list is returned and
            // agc_man.csv is not read.
            List<Mandantenstamm> mandantenstammLIST = base.MandantenstammAusWirtschaftsjahr(ProviderName, PathZeitraum, ErkennungArt, faktoren);
            if (string.IsNullOrEmpty(mandantenstammLIST[0].Mandantennummer))
            {
                return mandantenstammLIST;
            }

            List<Mandantenstamm> agendaMandanten = MandantenEinlesen(PathZeitraum);
            // The agc_man.csv list wins only when it has at least one client; otherwise the base
            // entry stays.
            return agendaMandanten.Count > 0 ? agendaMandanten : mandantenstammLIST;
        }

        public override void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // A fresh importer gets a one-element Faktoren list for this client.
            AgendaImport agendaImport = new AgendaImport();
            StatusBarValues statusBar = StatusBar();
            agendaImport.FaktorenImportieren(new List<Faktoren>() { faktoren });
            // The redirect and skip lists are handed over before any reader runs, so every reader
            // below sees them.
            KontenUebergeben(kontenrahmen_Alt, agendaImport.krUmleitungImport, agendaImport.skipKontenImport);

            // Each reader runs only when its option is checked, in this order: customers,
            // suppliers, accounts, postings, balances.
            if (faktoren.Chk_Debitoren) { agendaImport.DebitorenEinlesen(statusBar); }
            if (faktoren.Chk_Kreditoren) { agendaImport.KreditorenEinlesen(statusBar); }
            if (faktoren.Chk_Sachkonten) { agendaImport.SachkontenEinlesen(statusBar); }
            // BuchungenEinlesenGdpDu takes the posting details that BuchungenEinlesen collected.
            if (faktoren.Chk_Buchungen)
            {
                agendaImport.BuchungenEinlesen(statusBar);
                agendaImport.BuchungenEinlesenGdpDu(statusBar);
            }
            if (faktoren.Chk_Saldenlisten) { agendaImport.SaldenlisteEinlesen(statusBar); }

            // All eight lists are passed on whatever the options; lists of parts not read stay as
            // the importer left them.
            ListenUebernehmen(thirdPartyProvidersImport, agendaImport.ListeStammSachkonten, agendaImport.ListeStammUnterkonten,
                agendaImport.ListeStammDebitoren, agendaImport.ListeStammKreditoren, agendaImport.ListeBuchung,
                agendaImport.ListeSaldenDebitoren, agendaImport.ListeSaldenKreditoren, agendaImport.ListeSaldenSachkonten);
        }

        /// <summary>
        /// Every client of the archive with a chart and an account length goes to
        /// ListeMandantenAlle, with its redirect record in ListeMandantenAlleBearbeiten, as in
        /// Eurodata.MandantenAlleEinlesen.
        /// </summary>
        public void MandantenAlleEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, ParameterImport parameterImport, Faktoren faktoren, string pathImportMandanten)
        {
            foreach (Mandantenstamm mandantenstamm in MandantenEinlesen(pathImportMandanten))
            {
                try
                {
                    // Chart and account length are both required; without them a warning is shown
                    // and the client is left out.
                    if (!string.IsNullOrEmpty(mandantenstamm.SKR) && !string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                    {
                        // The Addison chart number is looked up from the delivered chart and
                        // length and kept as text in Skr_Neu_Addison.
                        int value = Kontenrahmen.Get_Addison_SKR(parameterImport, 0, Convert.ToInt32(mandantenstamm.SKR), Convert.ToInt32(mandantenstamm.LaengeSachkonten));
                        // Old and new client numbers and lengths are the same values.
                        // Convert.ToInt64 and Convert.ToInt32 turn a null string into 0 but throw
                        // on non-numeric text, which the catch below reports.
                        ArchivDVD umleitung = new ArchivDVD()
                        {
                            Berater = Convert.ToInt64(mandantenstamm.Beraternummer),
                            Mandant_Nr_Alt = Convert.ToInt64(mandantenstamm.Mandantennummer),
                            Mandant_Nr_Neu = Convert.ToInt64(mandantenstamm.Mandantennummer),
                            Name1 = mandantenstamm.Name1,
                            Skr_Alt = Convert.ToInt32(mandantenstamm.SKR),
                            Laenge_Sachkonten_Alt = Convert.ToInt32(mandantenstamm.LaengeSachkonten),
                            Laenge_Personenkonten_Alt = Convert.ToInt32(mandantenstamm.LaengePersonenkonten),
                            Jahr = mandantenstamm.Jahr,
                            Skr_Neu_Basis = Convert.ToInt32(mandantenstamm.SKR),
                            Skr_Neu_Addison = value.ToString(),
                            Laenge_Sachkonten_Neu = Convert.ToInt32(mandantenstamm.LaengeSachkonten),
                            Laenge_Personenkonten_Neu = Convert.ToInt32(mandantenstamm.LaengePersonenkonten),
                            Path_Umleitung = string.Empty,
                            Provider = mandantenstamm.Provider
                        };
                        // Both lists are filled only after the record is built, so a conversion
                        // error adds to neither, and entries at the same position belong together.
                        thirdPartyProvidersImport.ListeMandantenAlle.Add(mandantenstamm);
                        thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Add(umleitung);
                    }
                    else
                    {
                        MessageBox.Show("Das Jahr " + mandantenstamm.Jahr + " bei Mandant " + mandantenstamm.Mandantennummer + " hat Fehler in den GDPdU Daten bei der Ermittlung des Kontenplans und wird nicht in die Liste aufgenommen! ", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
                catch (Exception ex)
                {
                    // The error is shown and the loop goes on with the next client.
                    MessageBox.Show(ex.Message, "Analyse alle Mandanten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// All agc_man.csv below the folder; personal accounts are one digit longer than general
        /// ledger accounts.
        /// </summary>
        private List<Mandantenstamm> MandantenEinlesen(string pathImportMandanten)
        {
            AgendaImport agendaImport = new AgendaImport();
            // MandantenstammEinlesen fills ListMandantenstamm, which is read and changed below.
            agendaImport.MandantenstammEinlesen(pathImportMandanten);
            foreach (Mandantenstamm mandantenstamm in agendaImport.ListMandantenstamm)
            {
                mandantenstamm.Result = true;
                // Provider is the last dotted part of NameDerKlasse, e.g. "A.B.Agenda" gives
                // "Agenda".
                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                mandantenstamm.SkrArt = "angeliefert";
                // Lengths that parse give personal accounts one more digit, e.g. "4" gives "5".
                // Otherwise LaengePersonenkonten and the two Art fields keep what the reader set.
                if (int.TryParse(mandantenstamm.LaengeSachkonten, out int laenge))
                {
                    mandantenstamm.LaengePersonenkonten = Convert.ToString(laenge + 1);
                    mandantenstamm.Art_Laenge_Sachkonten = "angeliefert";
                    mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                }
            }
            // The importer's own list is returned, holding the entries changed above.
            return agendaImport.ListMandantenstamm;
        }
    }
}
