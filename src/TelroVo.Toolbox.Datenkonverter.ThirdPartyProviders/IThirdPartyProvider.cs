/*
 * Sets out what a provider class must supply so the converter can drive it. Read-only flags tell
 * the form which options and checkboxes to enable or preset. CanConvert judges a folder from its
 * file paths, MandantenstammAusWirtschaftsjahr derives client master data and DatenEinlesen fills
 * the import lists. SetControls and EmbeddedProvider tie a chosen provider name to an
 * implementation.
 */
using System;
using System.Collections.Generic;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public interface IThirdPartyProvider
    {
        /// <summary>
        /// Text encoding the implementation uses when it reads the export files.
        /// </summary>
        System.Text.Encoding encoding { get; set; }
        string Aufbereitungsart { get; }
        bool Automatically { get; set; }
        bool Buchungskreisverwaltung { get; set; }
        bool Controlling_Verwaltung { get; }
        bool Steuerschluessel_Verwaltung { get; }
        bool cbx_Aufbereitung_Enabled { get; set; } 
        bool chk_Anlagenbuchhaltung_Enabled { get; }
        bool chk_Anlagenbuchhaltung_Checked { get; }
        bool chk_Buchungen_Enabled { get; }
        bool chk_Buchungen_Checked { get; }
        bool chk_Debitoren_Enabled { get; }
        bool chk_Debitoren_Checked { get; }
        bool chk_Finanzbuchhaltung_Enabled { get; }
        bool chk_Finanzbuchhaltung_Checked { get; }
        bool chk_Kreditoren_Enabled { get; }
        bool chk_Kreditoren_Checked { get; }
        bool chk_Mandant_Enabled { get; }
        bool chk_Mandant_Checked { get; }
        bool chk_OpListen_Enabled { get; }
        bool chk_OpListen_Checked { get; }
        bool chk_Sachkonten_Enabled { get; }
        bool chk_Sachkonten_Checked { get; }
        bool chk_SaldenListen_Enabled { get; }
        bool chk_SaldenListen_Checked { get; }
        bool Dokumente_Aufbereiten { get; }
        bool FreieFelder { get; }
        bool skipKonten_Standard { get; }
        bool Praefix_Freischalten { get; }
        bool Praefix_Chk_Ersetzen_Checked { get; }
        bool Praefix_Chk_Voranstellen_Checked { get; }
        bool Praefix_Chk_Ersetzen_Enabled { get; }
        bool Praefix_Chk_Voranstellen_Enabled { get; }
        Int32 Praefix_Txt_Debitoren_Value { get; }
        Int32 Praefix_Txt_Kreditoren_Value { get; }
        string NameDerKlasse { get; }
        /// <summary>
        /// Receives the file paths of a candidate folder and returns whether this provider
        /// recognises them as its export.
        /// </summary>
        bool CanConvert(IEnumerable<string> FremdanbieterInfos);
        void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu);
        List<string> EmbeddedProvider();
        /// <summary>
        /// Builds client master data entries from an export folder, using the factors and the
        /// detection mode given by ErkennungArt.
        /// </summary>
        List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren);
        /// <summary>
        /// Returns true when the given provider name belongs to this implementation, so its control
        /// settings apply.
        /// </summary>
        bool SetControls(string ProviderName);
    }
}
