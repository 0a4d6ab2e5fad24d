/*
 * Common part of the providers whose reading lives in the older VB importers: Hannibal,
 * Beos, Agenda, AkteDaltetec and Sage100. Those importers keep their own
 * FaktorenImportieren / OrdnerAuslesen steps and public result lists; the classes here answer the
 * form's provider questions, run the importer and hand its lists to ThirdPartyProvidersImport, so
 * that Dateien_Erstellen_NEU writes them like the lists of any other provider.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Fixed answers to the form: general ledger, customers, suppliers and postings are enabled
    /// and checked; balance lists unless a provider turns them off; open items only where the
    /// importer reads them; no assets, prefixes or client editing.
    /// </summary>
    abstract class VbImportProvider : IThirdPartyProvider
    {
        public string Aufbereitungsart => "Verrechnungskonto";
        public bool cbx_Aufbereitung_Enabled { get; set; } = false;
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;
        public virtual bool chk_OpListen_Enabled => false;
        public virtual bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public virtual bool chk_SaldenListen_Enabled => true;
        public virtual bool chk_SaldenListen_Checked => true;

        public virtual bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => true;
        public bool skipKonten_Standard => true;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        public string NameDerKlasse => this.ToString();

        public abstract bool CanConvert(IEnumerable<string> FremdanbieterInfos);
        public abstract void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu);
        public abstract List<string> EmbeddedProvider();

        /// <summary>
        /// Case-sensitive comparison with the embedded names, as in the other providers.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            return EmbeddedProvider().Contains(ProviderName);
        }

        /// <summary>
        /// The exports carry no client record: the entry holds the import folder and the provider,
        /// and the user supplies client number and fiscal year. In manual mode Analyse checks the
        /// expected files first; a failed check answered with OK gives an entry with an empty
        /// client number.
        /// </summary>
        public virtual List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstammLIST = new List<Mandantenstamm>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result && analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                mandantenstamm.Mandantennummer = string.Empty;
                mandantenstammLIST.Add(mandantenstamm);
                return mandantenstammLIST;
            }

            mandantenstamm.PathOriginalFibu = PathZeitraum;
            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
            mandantenstammLIST.Add(mandantenstamm);
            return mandantenstammLIST;
        }

        /// <summary>
        /// The VB importers report their progress to a StatusBarValues; the converter form shows
        /// its own status, so they get controls of their own here.
        /// </summary>
        protected static StatusBarValues StatusBar()
        {
            ToolStripProgressBar progressBar = new ToolStripProgressBar();
            ToolStripLabel tsLabel1 = new ToolStripLabel();
            ToolStripLabel tsLabel2 = new ToolStripLabel();
            ToolStripLabel tsLabel3 = new ToolStripLabel();
            return new StatusBarValues(ref progressBar, ref tsLabel1, ref tsLabel2, ref tsLabel3);
        }

        /// <summary>
        /// The importers redirect and skip accounts through their own KrUmleitungImport and
        /// SkipKontenImport; they get the redirects and skip accounts loaded into the old chart.
        /// </summary>
        protected static void KontenUebergeben(Kontenrahmen kontenrahmen_Alt, KrUmleitungImport krUmleitungImport, SkipKontenImport skipKontenImport)
        {
            krUmleitungImport.dictUmleitung = new Dictionary<string, string>(kontenrahmen_Alt.dictKrUmleitung);
            skipKontenImport.ListeSkipkonten = kontenrahmen_Alt.dictSkipkonten.Keys.ToList();
        }

        /// <summary>
        /// Appends an importer's result lists to the lists that Dateien_Erstellen_NEU writes. The
        /// importers wrap the posting text in quotes, which the ADDISON output adds itself, so
        /// the text is handed over without them.
        /// </summary>
        protected static void ListenUebernehmen(ThirdPartyProvidersImport thirdPartyProvidersImport, List<Sachkonto> sachkonten, List<Unterkonto> unterkonten,
            List<Personenkonto> debitoren, List<Personenkonto> kreditoren, List<Buchung> buchungen,
            List<Saldo> saldenDebitoren, List<Saldo> saldenKreditoren, List<Saldo> saldenSachkonten)
        {
            thirdPartyProvidersImport.ListeStammSachkonten.AddRange(sachkonten);
            thirdPartyProvidersImport.ListeStammUnterkonten.AddRange(unterkonten);
            thirdPartyProvidersImport.ListeStammDebitoren.AddRange(debitoren);
            thirdPartyProvidersImport.ListeStammKreditoren.AddRange(kreditoren);
            buchungen.ForEach(b => b.BUCHUNGSTEXT = b.BUCHUNGSTEXT?.Trim('"'));
            thirdPartyProvidersImport.ListeBuchung.AddRange(buchungen);
            thirdPartyProvidersImport.ListeSaldenDebitoren.AddRange(saldenDebitoren);
            thirdPartyProvidersImport.ListeSaldenKreditoren.AddRange(saldenKreditoren);
            thirdPartyProvidersImport.ListeSaldenSachkonten.AddRange(saldenSachkonten);
        }

        /// <summary>
        /// Open items: the combined list is what gets written, the lists by kind are kept as well.
        /// </summary>
        protected static void OffenePostenUebernehmen(ThirdPartyProvidersImport thirdPartyProvidersImport, List<OffenerPosten> offenePosten,
            List<OffenerPosten> opDebitoren, List<OffenerPosten> opKreditoren, List<OffenerPosten> opSachkonten)
        {
            thirdPartyProvidersImport.ListeOffenePosten.AddRange(offenePosten);
            thirdPartyProvidersImport.ListeOpDebitoren.AddRange(opDebitoren);
            thirdPartyProvidersImport.ListeOpKreditoren.AddRange(opKreditoren);
            thirdPartyProvidersImport.ListeOpSachkonten.AddRange(opSachkonten);
        }

        /// <summary>
        /// True when every fragment occurs in some file name (lower case, without the folder).
        /// </summary>
        protected static bool DateienVorhanden(IEnumerable<string> FremdanbieterInfos, params string[] teile)
        {
            List<string> namen = FremdanbieterInfos.Select(f => new FileInfo(f).Name.ToLower()).ToList();
            return teile.All(t => namen.Any(n => n.Contains(t)));
        }
    }
}
