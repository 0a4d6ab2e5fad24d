using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Contract each bookkeeping-product plug-in fulfils; the screen reads these members to decide
    /// which import options and prefix settings it offers for the detected source.
    /// </summary>
    public interface IThirdPartyProvider
    {

        #region Properties

        /// <summary>
        /// Wird benötigt und gesetzt in WOW_Konverter 
        /// </summary>        
        bool Automatically { get; }

        // Properties, die im InitialisierungsProzess gesetzt werden im ThirdPartyController
        string Aufbereitungsart { get; }


        /// <summary>
        /// One of the few settable members, so callers may change it after SetControls has run; a
        /// plug-in must not assume its own initial value stays.
        /// </summary>
        bool cbx_Aufbereitung_Enabled { get; set; }

        /// <summary>
        /// Settable as well; the plug-in's value is only a starting point for the screen.
        /// </summary>
        bool Buchungskreisverwaltung { get; set; }

        bool Controlling_Verwaltung { get; }

        bool Steuerschluessel_Verwaltung { get; }    

        bool chk_Anlagenbuchhaltung_Enabled { get; }

        /// <summary>
        /// Each Checked flag pairs with the Enabled flag above or below it; a checked option that
        /// is not enabled still reaches the screen as checked.
        /// </summary>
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

        // Property Präfixbereich

        bool Praefix_Freischalten { get; }

        bool Praefix_Chk_Ersetzen_Checked { get; }

        bool Praefix_Chk_Voranstellen_Checked { get; }

        bool Praefix_Chk_Ersetzen_Enabled { get; }

        bool Praefix_Chk_Voranstellen_Enabled { get; }

        /// <summary>
        /// Prefix values are plain ints, so zero is a valid value the screen receives as is.
        /// </summary>
        int Praefix_Txt_Debitoren_Value { get; }

        int Praefix_Txt_Kreditoren_Value { get; }

        string NameDerKlasse { get; }        

        /// <summary>
        /// Settable and used as the text encoding when reading the source files; callers may
        /// replace it.
        /// </summary>
        System.Text.Encoding encoding { get; set; }
        #endregion Properties

        #region Methods

        /// <summary>
        /// Prüft ob es sich beim Wirtschaftsjahr (Entpackten temporären Wirtschaftsjahr) um eine gültige Fremdanbieter Struktur handelt
        /// </summary>        
        /// <param name="FremdanbieterInfos">Anwendungen wie z.b BMD, Torderel</param>
        bool CanConvert(IEnumerable<string> FremdanbieterInfos);

        /// <summary>
        /// Passt das Control Object an, nach dem der Provider erkannt wurde zb: NewBMDProvider
        /// Methode kommt zu anfang im InitialisierungProzess
        /// </summary>        
        bool SetControls(string ProviderName);

        /// <summary>
        /// Art der Eingabe ob Manuell oder über ein Tree Knoten bei Konvertierung
        /// </summary>                
        List<string> EmbeddedProvider();

        /// <summary>
        /// Ermittlung der Mandantenstamm aus den vorhandenen Wirtschaftsjahren
        /// </summary>
        /// <param name="faktoren">Beinhaltet Rahmendaten wie pfad etc...</param>
        List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren);
        #endregion Methods

    }
}
