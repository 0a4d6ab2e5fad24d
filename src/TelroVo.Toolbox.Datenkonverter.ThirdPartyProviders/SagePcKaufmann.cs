/*
 * Describes the "Sage PC Kaufmann" provider behind IThirdPartyProvider, mostly through constant
 * property values, nearly all false or zero. EmbeddedProvider supplies the one provider name, and
 * SetControls checks a requested name against that list. MandantenstammAusWirtschaftsjahr returns
 * a fixed one-entry result whatever it is given. The setters shown keep state only in
 * auto-properties, and no method reads that state.
 */
using System.Collections.Generic;
using System.Text;

using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;


using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public class SagePcKaufmann : IThirdPartyProvider
    {
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        /// <summary>
        /// Defaults to 1 but can be set; no method here reads it.
        /// </summary>
        public int cbx_Aufbereitung { get; set; } = 1;
        /// <summary>
        /// Defaults to code page 1252 (Windows-1252); callers can assign a different encoding
        /// through the setter.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);


        // Systemvorgaben
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        /// <summary>
        /// Unlike the get-only constants around it, this flag can be set; it starts false.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool cbx_Dokumentenablage_Visible { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        public bool chk_Buchungen_Enabled { get { return false; } }
        public bool chk_Buchungen_Checked { get { return false; } }
        public bool chk_Debitoren_Enabled { get { return false; } }
        public bool chk_Debitoren_Checked { get { return false; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return false; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return false; } }
        public bool chk_Kreditoren_Enabled { get { return false; } }
        public bool chk_Kreditoren_Checked { get { return false; } }
        public bool chk_Lohnbuchhaltung_Enabled { get { return false; } }
        public bool chk_Lohnbuchhaltung_Checked { get { return false; } }
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return false; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return false; } }
        public bool chk_Sachkonten_Checked { get { return false; } }
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        /// <summary>
        /// Both prefix values are fixed at 0, alongside the disabled and unchecked prefix flags
        /// above.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// This class has no ToString override, so the Object version returns the full type name
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.SagePcKaufmann".
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// Returns false for any argument, null included, without reading FremdanbieterInfos.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            return false;
        }

        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Sage PC Kaufmann" };
        }

        /// <summary>
        /// Scans the list from EmbeddedProvider with string ==, which is ordinal and
        /// case-sensitive. "Sage PC Kaufmann" gives true, while "sage pc kaufmann" or null gives
        /// false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {

            bool isFound = false;

            foreach (var p in EmbeddedProvider())
            {
                if (p == ProviderName)
                {
                    isFound = true;
                    break;
                }

            }

            return isFound;
        }

        /// <summary>
        /// None of the arguments is read. The list always holds exactly one Mandantenstamm with
        /// Result set to true, and its other members stay as the parameterless constructor leaves
        /// them.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {


            List<Mandantenstamm> mandanten = new List<Mandantenstamm>();
            Mandantenstamm mandant = new Mandantenstamm();
            mandant.Result = true;
            mandanten.Add(mandant);

            return mandanten;
        }

        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            MessageBox.Show("In Arbeit", "Under Construction", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }
    }
}
