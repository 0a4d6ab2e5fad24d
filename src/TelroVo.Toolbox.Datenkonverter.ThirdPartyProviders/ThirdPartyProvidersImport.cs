/*
 * Holds a fixed registry of readers for third-party accounting exports, picks one for a folder
 * either by probing its files or by an explicit name, and stores the client master records that
 * reader returns. The constructor fills Providers in a set order, and FindThirdPartyProvider,
 * FindAllThirdPartyProvider and SetControls all take the first provider in that order that answers
 * true, so list order decides which reader wins when several match. MandantenDaten skips probing
 * and maps a display name to a new reader through a switch. Results land in ListeStammMandanten,
 * while Analyse_Archiv hands this instance itself to four readers after emptying
 * ListeMandantenAlle and ListeMandantenAlleBearbeiten.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using System.IO;
using System.Linq;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class ThirdPartyProvidersImport
    {
        /// <summary>
        /// None of these string-keyed maps is initialized here, unlike the lists below, so each one
        /// stays null until some caller assigns it.
        /// </summary>
        public Dictionary<string, int> Dict_Buchungen { get; set; }
        public Dictionary<string, int> Dict_Buchungen_Debitoren { get; set; }
        public Dictionary<string, int> Dict_Buchungen_Kreditoren { get; set; }
        public Dictionary<string, int> Dict_Buchungen_Sachkonten { get; set; }
        public Dictionary<string, int> Dict_Debitoren { get; set; }
        public Dictionary<string, int> Dict_Kontenplan { get; set; }
        public Dictionary<string, int> Dict_Kreditoren { get; set; }
        public Dictionary<string, int> Dict_Offeneposten { get; set; }
        public Dictionary<string, int> Dict_Offeneposten_Debitoren { get; set; }
        public Dictionary<string, int> Dict_Offeneposten_Kreditoren { get; set; }
        public Dictionary<string, int> Dict_Personenkonten { get; set; }
        public Dictionary<string, int> Dict_Sachkonten { get; set; }
        public Dictionary<string, int> Dict_Saldenliste { get; set; }
        public Dictionary<string, int> Dict_Saldenliste_Debitoren { get; set; }
        public Dictionary<string, int> Dict_Saldenliste_Kreditoren { get; set; }
        public Dictionary<string, int> Dict_Saldenliste_Sachkonten { get; set; }
        public Dictionary<string, int> Dict_Saldovortraege { get; set; }
        /// <summary>
        /// This is the only map with double values; like the others, it starts as null.
        /// </summary>
        public Dictionary<string, double> Dict_Abgleich_Saldenliste { get; set; }

        /// <summary>
        /// MandantenDaten clears this list and then replaces it, FindThirdPartyProvider replaces
        /// it, and FindAllThirdPartyProvider appends to it without clearing, so its contents depend
        /// on which of these ran last.
        /// </summary>
        public List<Mandantenstamm> ListeStammMandanten { get; set; } = new List<Mandantenstamm>();
        /// <summary>
        /// Analyse_Archiv empties this list and the next one before the archive readers receive
        /// this instance.
        /// </summary>
        public List<Mandantenstamm> ListeMandantenAlle { get; set; } = new List<Mandantenstamm>();
        /// <summary>
        /// This list holds ArchivDVD entries rather than Mandantenstamm, although Analyse_Archiv
        /// empties it together with ListeMandantenAlle.
        /// </summary>
        public List<ArchivDVD> ListeMandantenAlleBearbeiten { get; set; } = new List<ArchivDVD>();

        public List<Sachkonto> ListeStammSachkonten { get; set; } = new List<Sachkonto>();
        public List<Unterkonto> ListeStammUnterkonten { get; set; } = new List<Unterkonto>();
        public List<Personenkonto> ListeStammDebitoren { get; set; } = new List<Personenkonto>();
        public List<Personenkonto> ListeStammKreditoren { get; set; } = new List<Personenkonto>();
        public List<Buchung> ListeBuchung { get; set; } = new List<Buchung>();
        public List<Buchung> ListeBuchung2 { get; set; } = new List<Buchung>();
        public List<string> listeOriginalBelege { get; set; } = new List<string>();

        public List<Saldo> ListeSaldenSachkonten { get; set; } = new List<Saldo>();
        public List<Saldo> ListeSaldenDebitoren { get; set; } = new List<Saldo>();
        public List<Saldo> ListeSaldenKreditoren { get; set; } = new List<Saldo>();
        public List<OffenerPosten> ListeOpDebitoren { get; set; } = new List<OffenerPosten>();
        public List<OffenerPosten> ListeOpKreditoren { get; set; } = new List<OffenerPosten>();
        public List<OffenerPosten> ListeOpSachkonten { get; set; } = new List<OffenerPosten>();
        public List<OffenerPosten> ListeOffenePosten { get; set; } = new List<OffenerPosten>();
        public List<Wirtschaftsgut> ListeInventarstamm { get; set; } = new List<Wirtschaftsgut>();
        public List<Inventarentwicklung> ListeInventarEntwicklung { get; set; } = new List<Inventarentwicklung>();
        public List<InventarBewegung> ListeInventarBewegung { get; set; } = new List<InventarBewegung>();
        public List<Investitionsabzugsbetrag> ListeInvestitionsabzugsbetrag { get; set; } = new List<Investitionsabzugsbetrag>();
        public List<InvestitionsabzugsbetragInvZuordnung> ListeInvestitionsabzugsbetragInvZuordnung { get; set; } = new List<InvestitionsabzugsbetragInvZuordnung>();
        public List<InvAhkAbzInv> ListeAhkAbzInv { get; set; } = new List<InvAhkAbzInv>();

        /// <summary>
        /// The order of this list matters: the probing methods stop at the first provider that
        /// matches, so a reader added earlier takes priority over a later one that would also
        /// accept the same files.
        /// </summary>
        public List<IThirdPartyProvider> Providers { get; set; } = new List<IThirdPartyProvider>();

        /// <summary>
        /// Registers one instance of each reader, with the standard set first and an extra set only
        /// when the static flag is on.
        /// </summary>
        public ThirdPartyProvidersImport()
        {
            Providers.Add(new Abas());
            Providers.Add(new Abas2());
            Providers.Add(new Adata());
            Providers.Add(new Addison());
            Providers.Add(new Adnova());
            Providers.Add(new Agenda());
            Providers.Add(new AkteDaltetec());
            Providers.Add(new Bab());
            Providers.Add(new BauAv());
            Providers.Add(new Beos());
            Providers.Add(new Bmd());
            Providers.Add(new Brzbau());
            Providers.Add(new BueroEasy());
            Providers.Add(new BueroWare());
            Providers.Add(new Cao());
            Providers.Add(new Torderel());
            Providers.Add(new DbFibu());
            Providers.Add(new Diamant());
            Providers.Add(new Ecaros());
            Providers.Add(new Egecko());
            Providers.Add(new Eurodata());
            Providers.Add(new Exact());
            Providers.Add(new FibuNet());
            Providers.Add(new Gdi());
            Providers.Add(new Gsd());
            Providers.Add(new Hannibal());
            Providers.Add(new HscFinanzPlus());
            Providers.Add(new Inform());
            Providers.Add(new Integra());
            Providers.Add(new IsfFibu());
            Providers.Add(new LexOffice());
            Providers.Add(new LexOfficeMac());
            Providers.Add(new Lexware());
            Providers.Add(new LexwareAnlagenbuchhaltung());
            Providers.Add(new Locosoft());
            Providers.Add(new Maxima());
            Providers.Add(new Mention());
            Providers.Add(new Mesonic());
            Providers.Add(new MesonicWinline());
            Providers.Add(new MicrosoftDynamicsBTR());
            Providers.Add(new MicrosoftDynamicsCHE());
            Providers.Add(new MicrosoftDynamicsDE());
            Providers.Add(new MicrosoftDynamicsUS());
            Providers.Add(new MicrosoftDynamics365());
            Providers.Add(new MonKey());
            Providers.Add(new Msu());
            Providers.Add(new MyFactory());
            Providers.Add(new Netsuite());
            Providers.Add(new Novaline());
            Providers.Add(new Parity());
            Providers.Add(new Powerbird());
            Providers.Add(new Sage50());
            Providers.Add(new Sage100());
            Providers.Add(new SageNewClassic());
            Providers.Add(new SapR3());
            Providers.Add(new Schilling());
            Providers.Add(new Scopevisio());
            Providers.Add(new Simba());
            Providers.Add(new Syska());
            Providers.Add(new SyskaEuroFibu());
            Providers.Add(new Unitrade());
            Providers.Add(new Varial());
            Providers.Add(new VectronKasse());
            Providers.Add(new WisoMeinBueroPlus());
            Providers.Add(new WisoSparbuch());

            // Readers added inside this block come after all standard ones, so they are probed
            // only when no standard reader claims the files. MandantenDaten still creates these
            // types by name whatever the flag says.
            if (Statics.IsVorabstand)
            {
                Providers.Add(new Amic());
                Providers.Add(new BauSu());
                Providers.Add(new CsbSystem());
                Providers.Add(new CssFixFibu());
                Providers.Add(new Datac());
                Providers.Add(new Kaps2());
                Providers.Add(new Micos());
                Providers.Add(new Oracle());
                Providers.Add(new TimeLine());
                Providers.Add(new Unit4Coda());
                Providers.Add(new Xba());
            }
        }

        /// <summary>
        /// Asks each provider in list order and stops at the first whose SetControls returns true
        /// for the name; if none does, the result is null.
        /// </summary>
        public IThirdPartyProvider SetControls(string ProviderName)
        {
            return Providers
                .FirstOrDefault(p => p.SetControls(ProviderName));
        }

        /// <summary>
        /// The incoming ProviderName value is never read, because it is overwritten from the
        /// matched provider before use. On success the client list is replaced; on failure
        /// faktoren.Abbruch is set and null is returned.
        /// </summary>
        public IThirdPartyProvider FindThirdPartyProvider(string ProviderName, string PathZeitraum, Faktoren faktoren)
        {
            IEnumerable<string> FremdanbieterInfos = null;

            // The sequence is lazy, so each CanConvert call that iterates it walks the whole
            // directory tree again. Access errors raised during that walk therefore surface inside
            // the try below rather than here.
            FremdanbieterInfos = Directory.EnumerateFiles(PathZeitraum,
                 "*.*", SearchOption.AllDirectories);

            // Tells the provider that it was picked by automatic detection; MandantenDaten passes
            // "manuell" in the same position.
            string strProviderCheck = "automatik";
            IThirdPartyProvider tpp = null;
            try
            {
                // The first provider whose CanConvert accepts the file list wins, and the
                // remaining ones are not asked.
                tpp = Providers.FirstOrDefault(p => p.CanConvert(FremdanbieterInfos));
            }
            catch (UnauthorizedAccessException ex)
            {
                // After either message tpp is still null, so control falls through to the branch
                // that sets faktoren.Abbruch.
                MessageBox.Show(ex.Message + "\r\n\r\nBitte wählen Sie einen anderen Ordner aus.", "FindThirdPartyProvider", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "FindThirdPartyProvider", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

            if (tpp != null)
            {
                // The provider reports its own name list, and only its first entry is used. An
                // empty list yields a null name, which is then passed on as is.
                ProviderName = tpp.EmbeddedProvider().FirstOrDefault();

                // Replaces the client list instead of appending, so clients found by an earlier
                // call are dropped.
                ListeStammMandanten = tpp.MandantenstammAusWirtschaftsjahr(ProviderName, PathZeitraum, strProviderCheck, faktoren);
            }
            else
            {
                // This is reached both when no provider matched and when probing threw, since each
                // case leaves tpp null.
                faktoren.Abbruch = true;
            }

            return tpp;
        }

        /// <summary>
        /// Treats every folder that holds an index.xml anywhere below PathZeitraum as a separate
        /// export and probes each one on its own. Clients from every folder with a match are
        /// appended, and each distinct provider name is recorded in dictAnbieter. The return value
        /// is only the result for the last folder, so it is null whenever the last folder matched
        /// nothing, even if earlier ones did.
        /// </summary>
        public IThirdPartyProvider FindAllThirdPartyProvider(string ProviderName, string PathZeitraum, Dictionary<string, string> dictAnbieter, Faktoren faktoren)
        {
            IThirdPartyProvider tpp = null;
            IEnumerable<string> FremdanbieterInfos = null;

            // For example, with PathZeitraum\A\index.xml and PathZeitraum\B\x\index.xml, the loop
            // probes folders A and B\x. If index.xml files are nested, the outer folder's file
            // list also includes the inner folder's files.
            IEnumerable<string> Indizes_Mandanten = Directory.EnumerateFiles(PathZeitraum,
                 "index.xml", SearchOption.AllDirectories);

            int i = 0;

            foreach (string indexKopie in Indizes_Mandanten)
            {
                // The folder containing the index file becomes the root for probing and for
                // reading client data.
                string pathKopie = new DirectoryInfo(indexKopie).Parent.FullName;

                FremdanbieterInfos = Directory.EnumerateFiles(pathKopie,
                     "*.*", SearchOption.AllDirectories);

                // Resetting here keeps a match from an earlier folder from carrying over when
                // probing this folder fails or finds nothing.
                tpp = null;
                try
                {
                    // The same first-match rule as in FindThirdPartyProvider applies, but scoped
                    // to this one folder's files.
                    tpp = Providers.FirstOrDefault(p => p.CanConvert(FremdanbieterInfos));
                }
                catch (UnauthorizedAccessException ex)
                {
                    // A failure in one folder shows a message and the loop moves on to the next
                    // folder; nothing is aborted.
                    MessageBox.Show(ex.Message + "\r\n\r\nBitte wählen Sie einen anderen Ordner aus.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                if (tpp != null)
                {
                    ProviderName = tpp.EmbeddedProvider().FirstOrDefault();

                    // Results are added to whatever the list already holds, so calling this method
                    // twice without clearing yields duplicate clients.
                    ListeStammMandanten.AddRange(tpp.MandantenstammAusWirtschaftsjahr(ProviderName, pathKopie, "automatik", faktoren).ToList());

                    // dictAnbieter serves as a set of the distinct provider names found, with
                    // empty values. The check avoids the exception that Add throws on a duplicate
                    // key when several folders match the same provider.
                    if (!dictAnbieter.ContainsKey(ProviderName))
                    {
                        dictAnbieter.Add(ProviderName, "");
                    }
                }

                i++;
            }

            return tpp;
        }

        /// <summary>
        /// Empties both archive lists, then gives four fixed readers the same instance, parameters
        /// and path in a set order. Any entries those readers add therefore appear in that order.
        /// </summary>
        public void Analyse_Archiv(ParameterImport parameterImport, Faktoren faktoren, string Path_Import_Archiv)
        {
            ListeMandantenAlle.Clear();
            ListeMandantenAlleBearbeiten.Clear();

            Torderel dv = new Torderel();
            dv.MandantenAlleEinlesen(this, parameterImport, faktoren, Path_Import_Archiv);

            Agenda ag = new Agenda();
            ag.MandantenAlleEinlesen(this, parameterImport, faktoren, Path_Import_Archiv);

            Eurodata ed = new Eurodata();
            ed.MandantenAlleEinlesen(this, parameterImport, faktoren, Path_Import_Archiv);

            Simba sb = new Simba();
            sb.MandantenAlleEinlesen(this, parameterImport, faktoren, Path_Import_Archiv);
        }

        /// <summary>
        /// Selects the reader by exact, case-sensitive name, so "abas" matches but "Abas" does not.
        /// Several aliases share one reader, and the name is passed to it unchanged. An unknown
        /// name leaves tpp null, so the call below throws inside the try and ends up as a message
        /// box with the list already cleared.
        /// </summary>
        public void MandantenDaten(string ProviderName, string PathZeitraum, Faktoren faktoren)
        {
            ListeStammMandanten.Clear();

            IThirdPartyProvider tpp = null;

            switch (ProviderName)
            {
                case "abas":
                    tpp = new Abas();
                    break;
                case "abas2":
                    tpp = new Abas2();
                    break;
                case "Adata":
                    tpp = new Adata();
                    break;
                case "ADDISON":
                    tpp = new Addison();
                    break;
                case "Adnova":
                    tpp = new Adnova();
                    break;
                case "Agenda":
                    tpp = new Agenda();
                    break;
                case "AS400-Beos":
                    tpp = new Beos();
                    break;
                case "AS400-Kaps2":
                    tpp = new Kaps2();
                    break;
                case "AS400-Schilling":
                    tpp = new Schilling();
                    break;
                case "Amic":
                    tpp = new Amic();
                    break;
                case "Lexware Buero Easy":
                    tpp = new BueroEasy();
                    break;
                case "BAB":
                    tpp = new Bab();
                    break;
                case "bauAV":
                    tpp = new BauAv();
                    break;
                case "BauSu":
                    tpp = new BauSu();
                    break;
                // Both names build the same reader; that reader receives whichever name was given,
                // as it is passed through unchanged.
                case "BüroWare":
                case "Opensoft":
                    tpp = new BueroWare();
                    break;
                case "BMD":
                    tpp = new Bmd();
                    break;
                case "BRZ-Bau":
                    tpp = new Brzbau();
                    break;
                case "CAO":
                    tpp = new Cao();
                    break;
                case "CSB-System":
                    tpp = new CsbSystem();
                    break;
                // All three names are served by AkteDaltetec.
                case "cs:Plus":
                case "tse:nit":
                case "ADDISON DALTETEC Rewe":
                    tpp = new AkteDaltetec();
                    break;
                case "CssFixFibu":
                    tpp = new CssFixFibu();
                    break;
                case "Datac":
                    tpp = new Datac();
                    break;
                case "Torderel":
                    tpp = new Torderel();
                    break;
                case "DB-Fibu":
                    tpp = new DbFibu();
                    break;
                case "Diamant":
                case "Candis":
                    tpp = new Diamant();
                    break;
                case "ecaros":
                    tpp = new Ecaros();
                    break;
                case "eGECKO":
                case "pds":
                    tpp = new Egecko();
                    break;
                // These aliases share the Eurodata reader, but the empty-result notice further
                // down checks for the exact name "Eurodata", so it does not appear for them.
                case "Eurodata":
                case "edRewe-bwa":
                case "Microdat Rodat":
                    tpp = new Eurodata();
                    break;
                case "Exact Online":
                    tpp = new Exact();
                    break;
                case "Fibu.Net":
                    tpp = new FibuNet();
                    break;
                case "Gdi":
                    tpp = new Gdi();
                    break;
                case "GSD":
                    tpp = new Gsd();
                    break;
                case "Hannibal":
                    tpp = new Hannibal();
                    break;
                case "HSC-FinanzPlus":
                    tpp = new HscFinanzPlus();
                    break;
                case "IN-Form":
                    tpp = new Inform();
                    break;
                case "Integra":
                    tpp = new Integra();
                    break;
                case "ISF-Finanzbuchhaltung":
                    tpp = new IsfFibu();
                    break;
                case "LexOffice":
                case "Lexware Office":
                    tpp = new LexOffice();
                    break;
                case "LexOfficeMac":
                case "Lexware Office Mac":
                    tpp = new LexOfficeMac();
                    break;
                case "Lexware Anlagenbuchhaltung Pro":
                    tpp = new LexwareAnlagenbuchhaltung();
                    break;
                case "Lexware Premium":
                case "Lexware Buchhalter":
                case "Lexware Professional":
                case "Lexware neue Steuerkanzlei":
                case "Lexware Financial Office":
                    tpp = new Lexware();
                    break;
                case "Loco-Soft":
                    tpp = new Locosoft();
                    break;
                case "Maxima":
                    tpp = new Maxima();
                    break;
                case "Mention":
                    tpp = new Mention();
                    break;
                case "MonKey":
                    tpp = new MonKey();
                    break;
                case "Mesonic":
                    tpp = new Mesonic();
                    break;
                case "Mesonic Winline":
                    tpp = new MesonicWinline();
                    break;
                case "Micos":
                    tpp = new Micos();
                    break;
                case "msu":
                    tpp = new Msu();
                    break;
                case "MyFactory":
                    tpp = new MyFactory();
                    break;
                // Each Microsoft Dynamics variant has its own reader; only the CHE/LI and
                // Navision/DE pairs share one.
                case "MicrosoftDynamics365":
                    tpp = new MicrosoftDynamics365();
                    break;
                case "MicrosoftDynamicsCHE":
                case "MicrosoftDynamicsLI":
                    tpp = new MicrosoftDynamicsCHE();
                    break;
                case "Navision":
                case "MicrosoftDynamicsDE":
                    tpp = new MicrosoftDynamicsDE();
                    break;
                case "MicrosoftDynamicsBTR":
                    tpp = new MicrosoftDynamicsBTR();
                    break;
                case "MicrosoftDynamicsUS":
                    tpp = new MicrosoftDynamicsUS();
                    break;
                case "Netsuite":
                    tpp = new Netsuite();
                    break;
                case "Novaline":
                    tpp = new Novaline();
                    break;
                case "Oracle":
                    tpp = new Oracle();
                    break;
                case "Parity Software":
                    tpp = new Parity();
                    break;
                case "Powerbird":
                    tpp = new Powerbird();
                    break;
                case "Sage50":
                    tpp = new Sage50();
                    break;
                case "Sage100":
                    tpp = new Sage100();
                    break;
                case "Sage - New Classic":
                case "Sage - Classic Line":
                    tpp = new SageNewClassic();
                    break;
                // Both SAP names build SapR3 through separate cases with the same result.
                case "SapErp6Ec":
                    tpp = new SapR3();
                    break;
                case "SAP R/3":
                    tpp = new SapR3();
                    break;
                case "Scopevisio":
                    tpp = new Scopevisio();
                    break;
                case "Simba":
                    tpp = new Simba();
                    break;
                case "Syska":
                    tpp = new Syska();
                    break;
                case "SyskaEuroFibu":
                    tpp = new SyskaEuroFibu();
                    break;
                case "Timeline":
                    tpp = new TimeLine();
                    break;
                case "Unit4Coda":
                    tpp = new Unit4Coda();
                    break;
                case "Unitrade":
                    tpp = new Unitrade();
                    break;
                case "Varial":
                    tpp = new Varial();
                    break;
                case "Vectron Kassensystem":
                case "bluepos":
                    tpp = new VectronKasse();
                    break;
                case "Orgamax":
                case "Wiso Mein Büro-Plus":
                    tpp = new WisoMeinBueroPlus();
                    break;
                case "Wiso Sparbuch":
                    tpp = new WisoSparbuch();
                    break;
                case "Xba":
                    tpp = new Xba();
                    break;
            }

            try
            {
                // Marks the choice as made by name instead of by file detection, in contrast to
                // "automatik" in the probing methods.
                string strProviderCheck = "manuell";

                // Replaces the list that was cleared at the top of the method. If this throws, the
                // list stays empty.
                ListeStammMandanten = tpp.MandantenstammAusWirtschaftsjahr(ProviderName, PathZeitraum, strProviderCheck, faktoren);

                // Only the exact name "Eurodata" gets an explanation for an empty result; any
                // other reader that returns no clients leaves the list empty without a message.
                if (ListeStammMandanten.Count == 0 && ProviderName=="Eurodata")
                {
                    MessageBox.Show("Es konnten keine Mandanteninformationen ermittelt werden." + Environment.NewLine + "Vermutlich handelt es sich um eine unvollständige oder veraltete Version der GDPdU-Ausgabe.", "Hinweis",MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                // This catches every failure, including a null tpp for an unmatched name, and
                // shows only the exception text; nothing is rethrown to the caller.
                MessageBox.Show(ex.Message, "TpP-Import - MandantenDaten");
            }
        }
    }
}
