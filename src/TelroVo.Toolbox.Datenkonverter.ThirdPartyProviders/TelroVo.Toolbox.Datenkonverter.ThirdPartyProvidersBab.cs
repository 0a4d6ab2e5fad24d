/*
 * Reads one "BSL 4" export folder into client master data, account master lists, postings and
 * balances. The folder is recognised by a fib_prisum.unl file. The client record is built from the
 * folder name, index.xml and bil_bk.unl. DatenEinlesen fixes the reading order: Kontenstamm first,
 * then postings from fib_prisum.unl or synthetic postings from the trial balance, then the trial
 * balance, whose names come from the ledger accounts Kontenstamm collected. Kontenstamm and
 * Buchungssaetze share one parse of fib_prisum.unl through the listeBuchungen cache. For each
 * failing row, ErrorResult decides whether to skip it or stop reading.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using TelroVo.Toolbox.Common.Parameter;

    /**
     * <summary>
     * Dies ist die Provider-Klasse für BasWare BSL Einheitsformat 4
     * </summary>
     */
    public class Bab : IThirdPartyProvider
    {
        #region ThirdPartyProvider Aufbereitungsart

        /**
         * <summary>
         * Gibt die Aufbereitungsart zurück
         * </summary>
         * <remarks>   
         * Gibt die Aufbereitungsart zurück
         * </remarks> 
         * <returns>
         * Aufbereitungsart "BSL 4"
         * </returns> 
         */

        public string Aufbereitungsart => "BSL 4";

        /**
         * <summary>
         * Gibt an, ob ein Zahlenraumtest ausgeführt wird
         * </summary>
         * <remarks>   
         * Gibt an, ob ein Zahlenraumtest ausgeführt wird
         * </remarks> 
         * <returns>
         * Gibt je nach Rückgabe True/False zurück
         * <para><strong>False</strong> Automatische Neuzuordnung ist unzulässig</para>
         * <para><strong>True</strong> Automatische Neuzuordnung ist zulässig</para>
         * </returns> 
         */
        public bool Automatically { get; set; }

        /**
         * <summary>
         * Gibt an, ob für diese Aufbereitungsart die Buchungskreisverwaltung genutzt wird
         * </summary>
         * <remarks>   
         * Gibt an, ob für diese Aufbereitungsart die Buchungskreisverwaltung genutzt wird
         * </remarks> 
         * <returns>
         * Gibt je nach Rückgabe True/False zurück
         * <para><strong>False</strong> Buchungskreisverwaltung wird nicht genutzt</para>
         * <para><strong>True</strong> Buchungskreisverwaltung wird genutzt</para>
         * </returns> 
         */
        public bool Buchungskreisverwaltung { get; set; }

        /**
         * <summary>
         * Gibt an, ob für diese Aufbereitungsart die Controlling Verwaltung genutzt wird
         * </summary>
         * <remarks>   
         * Gibt an, ob für diese Aufbereitungsart die Controlling Verwaltung genutzt wird
         * </remarks> 
         * <returns>
         * Gibt je nach Rückgabe True/False zurück
         * <para><strong>False</strong> Controlling Verwaltung wird nicht genutzt</para>
         * <para><strong>True</strong> Controlling Verwaltung wird genutzt</para>
         * </returns> 
         */
        public bool Controlling_Verwaltung => false;
        /**
         * <summary>
         * Gibt an, ob für diese Aufbereitungsart die Steuerschlüssel Verwaltung genutzt wird
         * </summary>
         * <remarks>   
         * Gibt an, ob für diese Aufbereitungsart die Steuerschlüssel Verwaltung genutzt wird
         * </remarks> 
         * <returns>
         * Gibt je nach Rückgabe True/False zurück
         * <para><strong>False</strong> Steuerschlüssel Verwaltung wird nicht genutzt</para>
         * <para><strong>True</strong> Steuerschlüssel Verwaltung wird genutzt</para>
         * </returns> 
         */
        public bool Steuerschluessel_Verwaltung => false;
        /**
         * <summary>
         * CheckBox Anlagenbuchhaltung kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Anlagenbuchhaltung zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Anlagenbuchhaltung zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        /**
         * <summary>
         * CheckBox Anlagenbuchhaltung wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Anlagenbuchhaltung zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Anlagenbuchhaltung zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Anlagenbuchhaltung_Checked => false;
        /**
         * <summary>
         * CheckBox Buchungen kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Buchungen zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Buchungen zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Buchungen_Enabled => true;
        /**
         * <summary>
         * CheckBox Buchungen wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Buchungen zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Buchungen zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Buchungen_Checked => true;
        /**
         * <summary>
         * CheckBox Debitoren kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Debitoren zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Debitoren zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Debitoren_Enabled => true;
        /**
         * <summary>
         * CheckBox Debitoren wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Debitoren zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Debitoren zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Debitoren_Checked => true;
        /**
         * <summary>
         * CheckBox Finanzbuchhaltung kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Finanzbuchhaltung zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Finanzbuchhaltung zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Finanzbuchhaltung_Enabled => true;
        /**
         * <summary>
         * CheckBox Finanzbuchhaltung wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Finanzbuchhaltung zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Finanzbuchhaltung zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Finanzbuchhaltung_Checked => true;
        /**
         * <summary>
         * CheckBox Kreditoren kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Kreditoren zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Kreditoren zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Kreditoren_Enabled => true;
        /**
         * <summary>
         * CheckBox Kreditoren wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Kreditoren zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Kreditoren zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Kreditoren_Checked => true;
        /**
         * <summary>
         * CheckBox Mandant kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Mandant zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Mandant zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Mandant_Enabled => false;
        /**
         * <summary>
         * CheckBox Mandant wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Mandant zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Mandant zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Mandant_Checked => true;
        /**
         * <summary>
         * CheckBox OP-Listen kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox OP-Listen zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox OP-Listen zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_OpListen_Enabled => false;
        /**
         * <summary>
         * CheckBox OP-Listen wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox OP-Listen zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox OP-Listen zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_OpListen_Checked => false;
        /**
         * <summary>
         * CheckBox Sachkonten kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Sachkonten zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Sachkonten zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Sachkonten_Enabled => true;
        /**
         * <summary>
         * CheckBox Sachkonten wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Sachkonten zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Sachkonten zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_Sachkonten_Checked => true;
        /**
         * <summary>
         * CheckBox Salden Listen kann ausgewählt werden
         * </summary>
         * <remarks>   
         * Gibt die Enable Eigenschaft von der CheckBox Salden Listen zurück
         * </remarks> 
         * <returns>   
         *  Gibt die Enable Eigenschaft von der CheckBox Salden Listen zurück
         * <para><strong>True</strong> Enabled Eigenschaft auf True</para>
         * <para><strong>False</strong> Enabled Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_SaldenListen_Enabled => true;
        /**
         * <summary>
         * CheckBox Salden Listen wird aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Checked Eigenschaft von der CheckBox Salden Listen zurück
         * </remarks> 
         * <returns>  
         * Gibt die Checked Eigenschaft von der CheckBox Salden Listen zurück
         * <para><strong>True</strong> Checked Eigenschaft auf True</para>
         * <para><strong>False</strong> Checked Eigenschaft auf False</para>
         * </returns> 
         */
        public bool chk_SaldenListen_Checked => true;
        /**
         * <summary>
         * Dokumente werden aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft Dokumente_Aufbereiten zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft Dokumente_Aufbereiten auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft Dokumente_Aufbereiten auf False</para>
         * </returns> 
         */
        public bool Dokumente_Aufbereiten => false;
        /**
         * <summary>
         * Freie Felder werden aufbereitet
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft FreieFelder zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft FreieFelder auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft FreieFelder auf False</para>
         * </returns> 
         */
        public bool FreieFelder => false;
        /**
         * <summary>
         * Zahlenraumtest wird bearbeitet
         * </summary>
         * <remarks>   
         * Gibt die Bool-eigenschaft skipKonten_Standard zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft skipKonten_Standard auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft skipKonten_Standard auf False</para>
         * </returns> 
         */
        public bool skipKonten_Standard => true;
        /**
         * <summary>
         * CheckBox Präfix freischalten
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft CheckBox Präfix freischalten zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft Präfix_Freischalten auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft Präfix_Freischalten auf False</para>
         * </returns> 
         */
        public bool Praefix_Freischalten => false;
        /**
         * <summary>
         * CheckBox Präfix Ersetzen
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft CheckBox Präfix Ersetzen zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft Praefix_Chk_Ersetzen_Checked auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft Praefix_Chk_Ersetzen_Checked auf False</para>
         * </returns> 
         */
        public bool Praefix_Chk_Ersetzen_Checked => false;
        /**
         * <summary>
         * CheckBox Präfix Voranstellen
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft CheckBox Präfix Voranstellen zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft Praefix_Chk_Voranstellen_Checked auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft Praefix_Chk_Voranstellen_Checked auf False</para>
         * </returns> 
         */
        public bool Praefix_Chk_Voranstellen_Checked => false;
        /**
         * <summary>
         * CheckBox Präfix Ersetzen Freischalten
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft CheckBox Präfix Ersetzen Freischalten zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft Praefix_Chk_Ersetzen_Enabled auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft Praefix_Chk_Ersetzen_Enabled auf False</para>
         * </returns> 
         */
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        /**
         * <summary>
         * CheckBox Präfix Voranstellen Freischalten
         * </summary>
         * <remarks>   
         * Gibt die Bool-Eigenschaft CheckBox Präfix Voranstellen Freischalten zurück
         * </remarks> 
         * <returns>  
         * <para><strong>True</strong> Bool-Eigenschaft Praefix_Chk_Voranstellen_Enabled auf True</para>
         * <para><strong>False</strong> Bool-Eigenschaft Praefix_Chk_Voranstellen_Enabled auf False</para>
         * </returns> 
         */
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        /**
         * <summary>
         * Wert Präfix Debitoren
         * </summary>
         * <remarks>   
         * Gibt den Wert Präfix Debitoren zurück
         * </remarks> 
         * <returns>  
         * <para><strong>0</strong> Wert Präfix Debitoren auf 0</para>
         * <para>Sonst Wert Präfix Debitoren wird zurückgegeben</para>
         * </returns> 
         */
        public int Praefix_Txt_Debitoren_Value => 0;
        /**
         * <summary>
         * Wert Präfix Kreditoren
         * </summary>
         * <remarks>   
         * Gibt den Wert Präfix Kreditoren zurück
         * </remarks> 
         * <returns>  
         * <para><strong>0</strong> Wert Präfix Kreditoren auf 0</para>
         * <para>Sonst Wert Präfix Kreditoren wird zurückgegeben</para>
         * </returns> 
         */
        public int Praefix_Txt_Kreditoren_Value => 0;
        /**
         * <summary>
         * Die Aufbereitung wird automatisch gestartet, wenn alle vorhandenen Dateien erkannt wurden
         * </summary>
         * <remarks>
         * <para><strong>true</strong> Die Aufbereitung wird automatisch gestartet, wenn alle vorhandenen Dateien erkannt wurden</para>
         * <para><strong>false</strong> Die Aufbereitung wird nicht automatisch gestartet, der Start muss manuell angestoßen werden</para>
         * </remarks> 
         */
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Das Encoding für diesen Fremdanbieter
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        /**
         * <summary>
         * Name der Klasse wird zurückgegeben
         * </summary>
         * <remarks> 
         * <para>Name der Klasse</para>
         * <para>Diese Methode muss identisch in allen Providern implementiert werden.</para>
         * </remarks>   
         */
        public string NameDerKlasse => ToString();
        #endregion ThirdPartyProvider

        /// <summary>
        /// Prüft, ob die Klasse für die zur Verfügung gestellten Dateien geeignet ist
        /// </summary>
        /// <param name="FremdanbieterInfos">Prüfliste der einzulesenden Dateien </param>
        /// <returns>TRUE/FALSE</returns>
        /// 
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The match is a lower-cased substring test on the bare file name, so "FIB_PRISUM.UNL"
            // or "old_fib_prisum.unl.bak" count as well; folder names in the path are never looked
            // at because only FileInfo.Name is tested.
            string checkFileName = @"fib_prisum.unl";
            bool checkResult = false;
            // The loop does not stop at the first hit, but the result is the same: true as soon as
            // any entry matches, false for an empty sequence. A null entry makes the FileInfo
            // constructor throw.
            foreach (string datei in FremdanbieterInfos)
            {
                var fileinfo = new FileInfo(datei);
                string filenameInfo = fileinfo.Name.ToLower();
                if (filenameInfo.Contains(checkFileName))
                {
                    checkResult = true;
                }
            }
            return checkResult;
        }

        /// <summary>
        /// The single name "BAB" is the only value for which SetControls answers true.
        /// </summary>
        public List<string> EmbeddedProvider() => new List<string>() { "BAB" };

        #region ThirdPartyProvider SetControls

        /// <summary>
        /// Werte der Controls für diesen Provider setzen
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // Uses the ordinal, case-sensitive string comparison, so "BAB" gives true while "bab",
            // "Bab" or null give false; the method only answers whether the name belongs to this
            // provider and changes no control itself.
            bool eProvider = false;

            List<string> embeddedProvider = EmbeddedProvider();

            foreach (string embedProvider in embeddedProvider)
            {
                if (embedProvider == ProviderName)
                {
                    eProvider = true;
                    break;
                }
            }
            return eProvider;
        }

        #endregion ThirdPartyProvider SetControls

        /// <summary>
        /// Cache of the parsed fib_prisum.unl rows, one string array per line split at '|'. It is
        /// null until the first GetBuchungen call and is never reset in this class, so it lives as
        /// long as the provider instance.
        /// </summary>
        List<string[]> listeBuchungen;
        /// <summary>
        /// Lazy loader: the first call parses the file at the given path and keeps the rows; every
        /// later call returns the cached rows and ignores its argument. Kontenstamm and
        /// Buchungssaetze both read through here, so the file is split once for both, and the rows
        /// always belong to the path of the first call on this instance.
        /// </summary>
        List<string[]> GetBuchungen(string pathVerdichtungskonten)
        {
            if (listeBuchungen == null)
                listeBuchungen = Faktoren.PrepareData(pathVerdichtungskonten, new string[] { "|" }, encoding);
            return listeBuchungen;
        }

        #region ThirdPartyProvider Mandantenstamm_ausWirtschaftsjahr

        /**
         * <summary>
         * Die Felder werden vorbelegt
         * </summary>
         * <remarks>   
         * Diese Methode wird von der Berechnungskomponente zum Ausfüllen des Mandantenstammes verwendet
         * </remarks> 
         * <param name="ProviderName">Name des Providers</param> 
         * <param name="PathZeitraum">Über die FolderBrowserDialog selektierter Pfad</param> 
         * <param name="ErkennungArt">Art der Erkennung</param> 
         * <param name="faktoren">Faktoren der Aufbereitung</param> 
         * 
         * <returns> 
         * Es wird eine Liste mit den vorbelegten Mandantenstämmen zurückgegeben
         * </returns> 
         */
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Every return adds exactly one Mandantenstamm to the list, so callers always get one
            // entry; failure is signalled by an empty Mandantennummer and Result false, not by an
            // empty list.
            var analyse = new Analyse();
            var mandantenstammen = new List<Mandantenstamm>();
            var jahre = new List<string>();
            FileInfo fileinfo;
            var mandantenstamm = new Mandantenstamm();
            #region Grundkriterien prüfen

            // Only the exact string "manuell" runs the manual check, which sets
            // mandantenstamm.Result; any other value, null included, counts as passed.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
                mandantenstamm.Result = true;

            // If the check failed and ErrorResult answers "OK", an entry with empty client number
            // is returned at once. For any other answer the method goes on with Result false: the
            // detection block below is skipped, but the dtb_mandant2.csv step still runs and the
            // record is returned.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstammen.Add(mandantenstamm);
                    return mandantenstammen;
                }
            }
            else
            {
                jahre = new List<string>();
                // Counts fib_prisum.unl files in all subfolders. More than one is refused with a
                // single record holding an empty client number and Result false. Zero files passes
                // this test, and the loop below then leaves Jahr and Mandantennummer unset.
                jahre = Directory.EnumerateFiles(PathZeitraum, "fib_prisum.unl".ToLower(), SearchOption.AllDirectories).ToList();
                // NameDerKlasse is ToString(), which for this class gives the full type name, so
                // the last dot-separated piece is "Bab".
                string[] klassenNameTeile = NameDerKlasse.Split(new char[] { '.' });
                if (jahre.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(jahre.Count, klassenNameTeile.Last()).ToString();
                    jahre.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammen.Add(mandantenstamm);
                    return mandantenstammen;
                }
            }
            #endregion Grundkriterien prüfen

            if (mandantenstamm.Result)
            {
                #region Mandantstämme ermitteln

                try
                {
                    // The name of the folder holding fib_prisum.unl carries year and number: its
                    // first four characters become Jahr and the rest Mandantennummer, e.g.
                    // "20231042" gives "2023" and "1042". A name shorter than four characters
                    // throws and ends in the message box below.
                    foreach (string datei in Directory.EnumerateFiles(PathZeitraum, "fib_prisum.unl", SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(datei);
                        string mandantenVerzeichnisname = fileinfo.Directory.Name;
                        mandantenstamm.Jahr = mandantenVerzeichnisname.Substring(0, 4);
                        mandantenstamm.Mandantennummer = mandantenVerzeichnisname.Substring(4);
                    }
                    // Every index.xml in the tree is read and every DataSupplier element
                    // overwrites the same record, so with several suppliers the last one read
                    // wins.
                    foreach (string index_xml in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(index_xml);
                        var DataSupplierList = new List<string>();
                        var index_xmlDoc = new System.Xml.XmlDocument();
                        index_xmlDoc.Load(fileinfo.FullName);
                        System.Xml.XmlNodeList dataSupplierNodes = index_xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < dataSupplierNodes.Count; i++)
                        {
                            // Removing every '/' turns each closing tag into a copy of its opening
                            // tag, which lets the split below find the values by position; it also
                            // drops any '/' inside the values.
                            DataSupplierList.Add(dataSupplierNodes[i].InnerXml.Replace("/", ""));
                        }
                        for (int i = 0; i < DataSupplierList.Count; i++)
                        {
                            string[] splitChar = { "<Name>", "<Location>", "<Comment>" };
                            // Example:
                            // "<Name>A&amp;B</Name><Location>X</Location><Comment>C</Comment>"
                            // becomes
                            // "<Name>A&amp;B<Name><Location>X<Location><Comment>C<Comment>", and
                            // splitting at the three tags gives "", "A&amp;B", "", "X", "", "C",
                            // "". Index 1 is the name, 3 the place and 5 the comment. The elements
                            // must come in this order, otherwise other values are picked or the
                            // index runs past the end.
                            string[] strManDatenSplit = DataSupplierList[i].Split(splitChar, StringSplitOptions.None);
                            // InnerXml writes '&' as "&amp;", which is replaced by "und", so
                            // "A&amp;B" becomes "AundB"; place and comment keep their text.
                            string strMandantBezeichnung = strManDatenSplit[1].Replace("&amp;", "und");
                            string strManDatenOrt = strManDatenSplit[3];
                            string strManDatenBemerkung = strManDatenSplit[5];

                            string[] strSplitChar = { "(Fibu ", ")", "-" };
                            // The comment must hold the period as "(Fibu MM.YYYY - MM.YYYY)" or
                            // "(Fibu MM/YYYY - MM/YYYY)", whose slashes are gone by now:
                            // splitting "(Fibu 01.2023 - 12.2023)" at "(Fibu ", "-" and ")" gives
                            // "", "01.2023 ", " 12.2023", "", so piece 1 is the start and piece 2
                            // the end. An extra hyphen or parenthesis before the end date shifts
                            // the pieces.
                            string[] strManDatenBemerkungSplit = strManDatenBemerkung.Split(strSplitChar, StringSplitOptions.None);

                            // After removing blanks, characters 0-1 are the month and the last four
                            // the year, with or without a separator between them: "01.2023" and
                            // "012023" give month "01" and year "2023". The start day is always the
                            // first.
                            string strBjBeginn = strManDatenBemerkungSplit[1].Replace(" ", "");
                            string strMonatBeginn = strBjBeginn.Substring(0, 2);
                            string strJahrBeginn = strBjBeginn.Substring(strBjBeginn.Length - 4);
                            string strTagBeginn = "01";

                            string strBjEnde = strManDatenBemerkungSplit[2].Replace(" ", "");
                            string strMonatEnde = strBjEnde.Substring(0, 2);
                            string strJahrEnde = strBjEnde.Substring(strBjEnde.Length - 4);
                            // The end day is the last day of the end month, e.g. 02.2024 gives 29
                            // and 12.2023 gives 31; a month outside 1 to 12 makes DaysInMonth
                            // throw, which the catch below reports.
                            int tageImMonat = DateTime.DaysInMonth(Convert.ToInt32(strJahrEnde), Convert.ToInt32(strMonatEnde));

                            mandantenstamm.Name1 = strMandantBezeichnung;
                            // Name1 and Kurzbezeichnung always get the same text.
                            mandantenstamm.Kurzbezeichnung = strMandantBezeichnung;
                            mandantenstamm.Ort = strManDatenOrt;

                            mandantenstamm.WjBeginnTag = strTagBeginn.ToString(); ;
                            mandantenstamm.WjBeginnMonat = strMonatBeginn.ToString();
                            mandantenstamm.WjBeginnJahr = strJahrBeginn.ToString();

                            mandantenstamm.WjEndeTag = tageImMonat.ToString();
                            mandantenstamm.WjEndeMonat = strMonatEnde.ToString();
                            mandantenstamm.WjEndeJahr = strJahrEnde.ToString();

                            // Both dates are assembled as day.month.year text, e.g. "01.01.2023"
                            // and "31.12.2023".
                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                            // The original data path is the folder of the index.xml, not that of
                            // fib_prisum.unl.
                            mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName;
                            string[] providerNameTeile = NameDerKlasse.Split(new char[] { '.' });
                            mandantenstamm.Provider = providerNameTeile.Last();
                        }
                    }
                }
                catch (Exception msex)
                {
                    // A failure while reading the folder name or index.xml is only shown to the
                    // user; the record keeps whatever was filled before the exception, and the
                    // account ranges are still read.
                    MessageBox.Show(msex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                #endregion

                #region SKR-Bereiche für Saldenliste
                try
                {
                    var analyseFilesList = new List<string>();
                    List<string> analyseFilesString = new List<string>();
                    // Only the first bil_bk.unl found is used. Each search below takes the first
                    // row whose column 5, without quotes and lower-cased, starts with a given
                    // label, and reads column 3 of that row.
                    analyseFilesList = Directory.EnumerateFiles(PathZeitraum, "bil_bk.unl".ToLower(), SearchOption.AllDirectories).ToList();

                    if (analyseFilesList.Count > 0)
                    {
                        // Both column numbers are 0-based positions in the row split at '|'.
                        int columnFinBuha = 5;
                        int columnValue = 3;
                        string LaengeFinance = string.Empty;
                        string LaengeDebitor = string.Empty;
                        string LaengeTransitkonten = string.Empty;
                        string LaengeKasse = string.Empty;
                        string LaengeEdv = string.Empty;
                        string LaengeTorderel = string.Empty;
                        string LaengeKreditor = string.Empty;

                        // The file is read with the provider encoding; every label search walks it
                        // again from the top and splits each line anew.
                        analyseFilesString = File.ReadAllLines(analyseFilesList[0], encoding).ToList();
                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            // Each row before a match needs at least six '|' fields; a shorter row
                            // makes ElementAt throw, and the catch below ends the whole
                            // range section with a message, leaving later values empty.
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                LaengeFinance = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                // The Int64 round trip strips leading zeros, e.g. "0001200"
                                // becomes "1200"; a non-numeric value throws and ends the section
                                // like a short row. A label that never occurs leaves its value as
                                // an empty string.
                                LaengeFinance = Convert.ToString(Convert.ToInt64(LaengeFinance));
                                break;
                            }
                        }
                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                LaengeDebitor = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                LaengeDebitor = Convert.ToString(Convert.ToInt64(LaengeDebitor));
                                break;
                            }
                        }
                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                LaengeTransitkonten = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                LaengeTransitkonten = Convert.ToString(Convert.ToInt64(LaengeTransitkonten));
                                break;
                            }
                        }
                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                LaengeKasse = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                LaengeKasse = Convert.ToString(Convert.ToInt64(LaengeKasse));
                                break;
                            }
                        }
                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                LaengeEdv = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                LaengeEdv = Convert.ToString(Convert.ToInt64(LaengeEdv));
                                break;
                            }
                        }

                        #region  für Saldenvortragskonto -> EB I
                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            // This label contains an umlaut, so the match depends on the file
                            // being decoded with the provider's code page 1252 encoding.
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                LaengeTorderel = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                LaengeTorderel = Convert.ToString(Convert.ToInt64(LaengeTorderel));
                                break;
                            }
                        }
                        #endregion

                        for (int i = 0; i < analyseFilesString.Count; i++)
                        {
                            char[] delimiterChars = { '|' };
                            if (analyseFilesString[i].Split(delimiterChars).ElementAt(columnFinBuha).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                LaengeKreditor = analyseFilesString[i].Split(delimiterChars).ElementAt(columnValue).Replace("\"", string.Empty);
                                LaengeKreditor = Convert.ToString(Convert.ToInt64(LaengeKreditor));
                                break;
                            }
                        }

                        // All seven values, empty ones included, are handed over together;
                        // LaengeSachkonten, checked next, is read from the record after this call.
                        mandantenstamm.SkrParameter(mandantenstamm, LaengeFinance, LaengeDebitor, LaengeTransitkonten, LaengeKasse, LaengeEdv, LaengeTorderel, LaengeKreditor);


                        // Only a numeric LaengeSachkonten is used: Personenkonten length becomes
                        // one higher, and values under 4 are raised to the pair 4 and 5. Examples:
                        // "3" gives 4 and 5, "6" gives 6 and 7. A non-numeric value leaves both
                        // lengths and their Art fields untouched.
                        if (double.TryParse(mandantenstamm.LaengeSachkonten, out var tester))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            // Convert.ToInt32 needs integral text; a value that passes
                            // double.TryParse but has a fraction, such as "6.5", throws here and
                            // is reported by the catch below.
                            mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                            mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                            if (Convert.ToInt32(mandantenstamm.LaengeSachkonten) < 4)
                            {
                                mandantenstamm.LaengeSachkonten = "4";

                                mandantenstamm.LaengePersonenkonten = "5";
                            }
                        }
                        analyseFilesList.Clear();
                        analyseFilesString.Clear();
                    }
                }
                catch (Exception msex)
                {
                    MessageBox.Show(msex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                #endregion //SKR-Bereiche für Saldenliste
            }

            #region Auslesen der Gucklist
            // Runs on every path that gets this far, also when the checks above failed; if a
            // dtb_mandant2.csv exists anywhere below the folder, MandantenstammGespeichert gets
            // the record and all found paths.
            List<string> gucklist = new List<string>();
            gucklist = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (gucklist.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, gucklist);
            }
            #endregion Auslesen der Gucklist
            mandantenstammen.Add(mandantenstamm);
            return mandantenstammen;
        }
        #endregion ThirdPartyProvider Mandantenstamm_ausWirtschaftsjahr

        #region ThirdPartyProvider DatenEinlesen

        /**
         * <summary>
         * Einlesen der Fremdanbieterdaten
         * </summary>
         * <remarks>   
         * Diese Daten werden eingelesen
         * <para><strong>Sachkonto</strong> = Sachkonten einlesen</para>
         * <para><strong>Debitor</strong> = Debitoren einlesen</para>
         * <para><strong>Kreditor</strong> = Kreditoren einlesen</para>
         * <para><strong>Buchung</strong> = Buchungssätze einlesen</para>
         * <para><strong>Saldenliste</strong> = Saldenliste einlesen</para>
         * </remarks> 
         * <param name="thirdPartyProvidersImport"> 
         * thirdPartyProvidersImport enthält die folgenden Listen
         * <para><strong>ListeBuchung</strong> Buchungsstruktur</para>
         * <para><strong>ListeStammSachkonten</strong> Sachkontenstruktur</para>
         * <para><strong>ListeStammUnterkonten</strong> Unterkontenstruktur</para>
         * <para><strong>ListeStammDebitoren</strong> Debitorenstruktur</para>
         * <para><strong>ListeStammKreditoren</strong> Kreditorenstruktur</para>
         *  </param> 
         * <param name="faktoren">
         * Beinhaltet den BuNr, den DFV Kennzeichen, die Wj, die BuSa- und Kontenbereiche
         * Der Pfad zu den Fremdanbieterdaten
         * Der Pfad zur Suchdatenbank
         * Aufbereitungsart
         * <para><strong>Aufbereitung_Buchungssatz</strong> Aufbereitung Buchungssatz</para>
         * 
         * </param> 
        * <param name="kontenrahmen_Alt">
         *  Verdichtungskontenrahmen siehe beispielhaft Struktur.Gem2Axi
         * </param> 
        * <param name="kontenrahmen_Neu">
         *  Kontenrahmen Ziel siehe beispielhaft Struktur.Gem2Axi
         * </param> 
         */
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // The paths stay empty when no matching file is found, and each step below checks for
            // that. Among *.unl files in all subfolders, the exact name fib_prisum.unl feeds
            // master data and postings. A name containing bil_bk.unl becomes the trial balance
            // only when Chk_Saldenlisten is set. When several files match, the one enumerated last
            // wins.
            string pathFibuFibPrisum = string.Empty;
            string pathFibuFibBuSa = string.Empty;
            string pathSaldenlisten = string.Empty;
            foreach (string datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.unl", SearchOption.AllDirectories))
            {
                FileInfo fileinfo = new FileInfo(datei);
                var DateiName = fileinfo.Name.ToLower();

                if (DateiName.Equals(@"fib_prisum.unl"))
                {
                    pathFibuFibBuSa = fileinfo.FullName;
                    pathFibuFibPrisum = fileinfo.FullName;

                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                        pathFibuFibBuSa = fileinfo.FullName;
                }

                else if (DateiName.Contains(@"bil_bk.unl"))
                    if (faktoren.Chk_Saldenlisten)
                        pathSaldenlisten = fileinfo.FullName;
            }
            // Master data must come first: Saldenlisten takes account names from
            // ListeStammSachkonten, and this call also fills the cache that Buchungssaetze reads.
            if (!string.IsNullOrEmpty(pathFibuFibBuSa))
                Kontenstamm(pathFibuFibBuSa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // Aufbereitung_Buchungssatz chooses the posting source: 0 reads real postings from
            // fib_prisum.unl, 1 builds opening and monthly postings from the trial balance, and
            // any other value produces no postings at all.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {   // Buchungssatz normal
                if (!string.IsNullOrEmpty(pathFibuFibPrisum))
                    Buchungssaetze(pathFibuFibPrisum, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {   // Buchungssatz aus Saldenliste durch schließende Buchungen
                if (!string.IsNullOrEmpty(pathSaldenlisten))
                    Buchungen_Saldenliste(pathSaldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // The trial balance is read after the postings, whatever their source; without a
            // bil_bk.unl path the user gets an error box and ListeSaldenSachkonten stays as it
            // was.
            if (!string.IsNullOrEmpty(pathSaldenlisten))
            {
                Saldenlisten(pathSaldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Parses the trial balance file directly rather than through the cache, so GetBuchungen
        /// keeps holding the fib_prisum.unl rows afterwards.
        /// </summary>
        void Saldenlisten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var lines = Faktoren.PrepareData(path, new string[] { "|" }, encoding);
            int numberOfLines = 0;
            foreach (string[] splitted in lines)
            {
                var saldo = new Saldo();
                try
                {
                    #region Saldo

                    // Every balance gets the new client number, the business-year end as date and
                    // Neu_Skr_VerrechnungsKonto as counter account, whatever the row holds.
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    saldo.TypKonto = "S";
                    // Column 3 holds the old account; after mapping, anything after a '.' is cut
                    // off, so "1200.01" keeps "1200".
                    saldo.AltKonto = splitted[3].Replace("\"", "");
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                    string[] kontoCopy = saldo.KONTO.Split(new char[] { '.' });
                    if (kontoCopy.Length > 1)
                    {
                        saldo.KONTO = kontoCopy[0];
                    }

                    // A non-numeric mapped account throws here and is handled as a failed row.
                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                    // Rows with BuKr in column 4 above 0 are skipped before anything is stored, so
                    // only values of 0 or below reach the list.
                    saldo.BuKr = Convert.ToInt32(splitted[4].Replace("\"", ""));
                    if (saldo.BuKr > 0)
                    {
                        continue;
                    }
                    // The column 12 balance is split by sign: -150.5 becomes EbHaben 150.5, while
                    // 0 or a positive value goes to EbSoll.
                    saldo.EbSaldo = Convert.ToDouble(splitted[12].Replace("\"", ""));
                    if (saldo.EbSaldo < 0)
                        saldo.EbHaben = saldo.EbSaldo * -1;
                    else
                        saldo.EbSoll = saldo.EbSaldo;

                    // Column 14 goes to the Soll side and column 16 to the Haben side. Movement
                    // and end balance are rounded to two places: EbSaldo 100, Soll 50 and Haben 20
                    // give JahrBewegung 30 and EndSaldo 130.
                    saldo.JvkzSoll = Convert.ToDouble(splitted[14].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(splitted[16].Replace("\"", ""));
                    saldo.SaldoLetzterMonat(Convert.ToDouble(splitted[14].Replace("\"", "")), Convert.ToDouble(splitted[16].Replace("\"", "")), faktoren);

                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);
                    //Kontobezeichnung
                    if (thirdPartyProvidersImport.ListeStammSachkonten.Count > 0)
                    {
                        // Linear search over all ledger accounts for every row, keeping the last
                        // match; after Kontenstamm's grouping each number occurs once. Rows
                        // without a match keep BEZEICHNUNG as the Saldo had it.
                        for (int z = 0; z < thirdPartyProvidersImport.ListeStammSachkonten.Count; z++)
                        {
                            if (saldo.KONTO == thirdPartyProvidersImport.ListeStammSachkonten[z].KONTO)
                            {
                                saldo.BEZEICHNUNG = thirdPartyProvidersImport.ListeStammSachkonten[z].KURZBEZ;
                            }
                        }
                    }
                    #endregion Saldo

                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                }
                catch (Exception e)
                {
                    // ErrorResult decides for each failing row: "OK" skips it and goes on, any
                    // other answer ends the method at once, before the rows are cleared and the
                    // list is sorted.
                    if (saldo.ErrorResult(e, numberOfLines).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                        return;
                }
            }
            // Reached only when the loop completes; the early return in the error path leaves the
            // parsed rows in place.
            lines.Clear();

            try
            {
                // Sorting parses every KONTO as Int64; a single non-numeric account makes ToList
                // throw, the message is shown and the list stays in file order.
                IOrderedEnumerable<Saldo> s1 = from SaldoSachkonten in thirdPartyProvidersImport.ListeSaldenSachkonten
                                               orderby Convert.ToInt64(SaldoSachkonten.KONTO)
                                               select SaldoSachkonten;
                thirdPartyProvidersImport.ListeSaldenSachkonten = s1.ToList();
            }
            catch (Exception msex)
            {
                MessageBox.Show(msex.Message, "Hinweis Sortieren Saldenlisten");
            }
        }

        /// <summary>
        /// Each fib_prisum.unl row names two accounts, number and text in columns 11 and 12 and in
        /// columns 16 and 17. Both are classified and collected, so the master lists are built from
        /// the accounts used in postings.
        /// </summary>
        void Kontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var lines = GetBuchungen(path);
            int numberOfLines = 0;

            foreach (string[] splitted in lines)
            {
                var sachkonten = new Sachkonto();
                var unterkonten = new Unterkonto();
                var kreditoren_Debitoren = new Personenkonto();
                try
                {
                    #region Sachkonten

                    string konto = splitted[11].Replace("\"", "");

                    // Classification uses the old, unmapped number times Multiplikator_Sachkonten:
                    // with multiplier 10 and Neu_Skr_Von_Debitoren 100000, account 1200 gives
                    // 12000 and is a ledger account, account 20000 gives 200000 and goes to the
                    // person branch.
                    if (Convert.ToInt64(konto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        // Sachkonten
                        sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // Ledger records get the business-year start as date and the new client
                        // number.
                        sachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                        sachkonten.AltKonto = konto;
                        sachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(konto, faktoren.KrWechselAktiv);
                        sachkonten.KURZBEZ = splitted[12].Replace("\"", "");
                        sachkonten.BEZEICHNUNG = splitted[12].Replace("\"", "");
                        // A mapped number containing '.' is split: the part before the dot stays
                        // as KONTO, the part after creates the sub-account record carrying the
                        // text, and the ledger entry itself loses both names.
                        string[] kontoCopy = sachkonten.KONTO.Split(new char[] { '.' });
                        if (kontoCopy.Length > 1)
                        {
                            sachkonten.KONTO = kontoCopy[0];
                            // Mandant_Nummer_Neu must be numeric here; otherwise the conversion
                            // throws and the row fails.
                            unterkonten.UnterkontoSachkontoErmitteln(
                                                                      Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                                                      faktoren.Wj_Beginn,
                                                                      kontoCopy[1],
                                                                      sachkonten.BEZEICHNUNG,
                                                                      kontoCopy[0]);
                            sachkonten.KURZBEZ = "";
                            sachkonten.BEZEICHNUNG = "";
                        }
                        sachkonten.Sachkonto_Nummern_Erweitern(sachkonten, faktoren);

                        // Every occurrence is added; repeated numbers are reduced at the end of
                        // the method.
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonten);

                        // The sub-account record is kept only when its SATZARTUKTO is "UK".
                        if (unterkonten.SATZARTUKTO == "UK")
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonten);
                    }
                    #endregion Sachkonten

                    #region debitoren & kreditoren & Unterkonten

                    else
                    {
                        // debitoren & kreditoren & Unterkonten

                        kreditoren_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        kreditoren_Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                        kreditoren_Debitoren.AltKonto = konto;
                        // Person accounts are mapped through the person-account table and
                        // multiplied only when the multiplier is above 1, e.g. 10001 times 10
                        // gives 100010.
                        kreditoren_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(konto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                            kreditoren_Debitoren.KONTO = Convert.ToString(Convert.ToInt64(kreditoren_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // The result must lie between Neu_Skr_Von_Debitoren and
                        // Neu_Skr_Bis_Kreditoren inclusive. Inside that range it is stored only
                        // when above Neu_Skr_Bis_Sachkonten; below Neu_Skr_Von_Kreditoren it is a
                        // debtor, from there on a creditor.
                        if (Convert.ToInt64(kreditoren_Debitoren.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(kreditoren_Debitoren.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            kreditoren_Debitoren.KURZBEZ = splitted[12].Replace("\"", "");
                            kreditoren_Debitoren.BEZEICHNUNG = splitted[12].Replace("\"", "");

                            if (Convert.ToInt64(kreditoren_Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                if (Convert.ToInt64(kreditoren_Debitoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                                {
                                    thirdPartyProvidersImport.ListeStammDebitoren.Add(kreditoren_Debitoren);
                                }
                                else
                                    thirdPartyProvidersImport.ListeStammKreditoren.Add(kreditoren_Debitoren);
                            }
                        }
                        else
                        {
                            // An out-of-range number asks the user. OK records it in the shared
                            // static hint list and skips the rest of this row, counter account
                            // included; any other answer ends the method, so the sorting and
                            // duplicate removal below do not run.
                            if (kreditoren_Debitoren.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditoren_Debitoren);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    #endregion debitoren & kreditoren & Unterkonten

                    #region Sachkonten
                    // Second half of the row, same rules with columns 16 and 17.
                    konto = splitted[16].Replace("\"", "");
                    sachkonten = new Sachkonto();
                    unterkonten = new Unterkonto();
                    kreditoren_Debitoren = new Personenkonto();

                    if (Convert.ToInt64(konto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        // Sachkonten
                        sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        sachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                        sachkonten.AltKonto = konto;
                        sachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(konto, faktoren.KrWechselAktiv);
                        sachkonten.KURZBEZ = splitted[17].Replace("\"", "");
                        sachkonten.BEZEICHNUNG = splitted[17].Replace("\"", "");
                        string[] kontoCopy = sachkonten.KONTO.Split(new char[] { '.' });
                        if (kontoCopy.Length > 1)
                        {
                            sachkonten.KONTO = kontoCopy[0];

                            unterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoCopy[1], sachkonten.BEZEICHNUNG, kontoCopy[0]);
                            sachkonten.KURZBEZ = "";
                            sachkonten.BEZEICHNUNG = "";
                        }
                        sachkonten.Sachkonto_Nummern_Erweitern(sachkonten, faktoren);

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonten);

                        if (unterkonten.SATZARTUKTO == "UK")
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonten);
                    }
                    #endregion Sachkonten

                    #region debitoren & kreditoren & Unterkonten
                    else
                    {
                        // debitoren & kreditoren & Unterkonten
                        kreditoren_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        kreditoren_Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                        kreditoren_Debitoren.AltKonto = konto;
                        kreditoren_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(konto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                            kreditoren_Debitoren.KONTO = Convert.ToString(Convert.ToInt64(kreditoren_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);

                        if (Convert.ToInt64(kreditoren_Debitoren.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(kreditoren_Debitoren.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            kreditoren_Debitoren.KURZBEZ = splitted[17].Replace("\"", "");
                            kreditoren_Debitoren.BEZEICHNUNG = splitted[17].Replace("\"", "");

                            if (Convert.ToInt64(kreditoren_Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                if (Convert.ToInt64(kreditoren_Debitoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                                {
                                    thirdPartyProvidersImport.ListeStammDebitoren.Add(kreditoren_Debitoren);
                                }
                                else
                                    thirdPartyProvidersImport.ListeStammKreditoren.Add(kreditoren_Debitoren);
                            }
                        }
                        else
                        {
                            if (kreditoren_Debitoren.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditoren_Debitoren);
                                continue;
                            }
                            else
                                return;
                        }
                    }

                    #endregion debitoren & kreditoren & Unterkonten
                }
                catch (Exception e)
                {
                    // The failure is reported through the ledger object; "OK" goes on with the
                    // next row, any other answer ends the method before sorting.
                    if (sachkonten.ErrorResult(e, numberOfLines).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                        return;
                }
            }

            // Accounts are collected once per posting, so numbers repeat. Sorting numerically and
            // then keeping the first of each KONTO group leaves one entry per number in ascending
            // order. GroupBy keeps the order of first occurrence and OrderBy is stable, so the
            // earliest entry from the file wins.
            try
            {
                IOrderedEnumerable<Sachkonto> s1 = from StammSachkonto in thirdPartyProvidersImport.ListeStammSachkonten
                                                   orderby Convert.ToInt64(StammSachkonto.KONTO)
                                                   select StammSachkonto;
                thirdPartyProvidersImport.ListeStammSachkonten = s1.ToList();
                IEnumerable<Sachkonto> s2 = thirdPartyProvidersImport.ListeStammSachkonten.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammSachkonten = s2.ToList();

                // Sub-accounts get the same numeric sort and first-per-KONTO reduction.
                IOrderedEnumerable<Unterkonto> k1 = from StammUnterkonto in thirdPartyProvidersImport.ListeStammUnterkonten
                                                    orderby Convert.ToInt64(StammUnterkonto.KONTO)
                                                    select StammUnterkonto;
                thirdPartyProvidersImport.ListeStammUnterkonten = k1.ToList();
                IEnumerable<Unterkonto> k2 = thirdPartyProvidersImport.ListeStammUnterkonten.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammUnterkonten = k2.ToList();
            }
            catch (Exception msex)
            {
                MessageBox.Show(msex.Message, "Hinweis Sortieren Sachkonten");
            }

            // A separate try block, so a non-numeric ledger number that stops the sort above does
            // not stop sorting and reducing debtors and creditors.
            try
            {
                IOrderedEnumerable<Personenkonto> d1 = from StammDebitoren in thirdPartyProvidersImport.ListeStammDebitoren
                                                       orderby Convert.ToInt64(StammDebitoren.KONTO)
                                                       select StammDebitoren;
                thirdPartyProvidersImport.ListeStammDebitoren = d1.ToList();
                IOrderedEnumerable<Personenkonto> s1 = from StammKreditoren in thirdPartyProvidersImport.ListeStammKreditoren
                                                       orderby Convert.ToInt64(StammKreditoren.KONTO)
                                                       select StammKreditoren;
                thirdPartyProvidersImport.ListeStammKreditoren = s1.ToList();
                // Debtors and creditors are reduced independently, after sorting, each keeping its
                // first entry per KONTO.
                IEnumerable<Personenkonto> d2 = thirdPartyProvidersImport.ListeStammDebitoren.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammDebitoren = d2.ToList();
                IEnumerable<Personenkonto> s2 = thirdPartyProvidersImport.ListeStammKreditoren.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammKreditoren = s2.ToList();
            }
            catch (Exception msex)
            {
                MessageBox.Show(msex.Message, "Hinweis Sortieren Personenkonten");
            }
        }

        /// <summary>
        /// Turns each cached fib_prisum.unl row into one main posting and, where the row names
        /// sub-accounts in columns 20 and 25, up to two further postings. All of them go into
        /// ListeBuchung in that order.
        /// </summary>
        void Buchungssaetze(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int numberOfLines = 0;
            foreach (var splitted in from lines in GetBuchungen(path)
                                     select (lines))
            {
                numberOfLines++;
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                try
                {
                    #region Buchung normal

                    #region Grunddaten

                    // Every posting gets the new client number and BUCHUNGSKREIS 0.
                    buchung.MANDANT = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                    buchung.BUCHUNGSKREIS = 0;
                    // The posting date is always the first of the month built from columns 3 and
                    // 5, e.g. "03" and "2023" give "01.03.2023". Calendar month and year are
                    // parsed from it with the current culture.
                    buchung.BUCHUNGSDATUMTAG = "01." + splitted[3] + "." + splitted[5];
                    buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGDATUM = splitted[7].Replace("\"", "");
                    // Column 7 is parsed with the current culture and checked against the posting
                    // date by the Buchung itself.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BELEGNR = splitted[9].Replace("\"", "");
                    buchung.BELEGNR2 = splitted[10].Replace("\"", "");

                    buchung.AltKonto = splitted[11].Replace("\"", "");
                    // A numeric account is normalised through double, which drops leading zeros,
                    // e.g. "001200" becomes "1200"; non-numeric text stays as it is.
                    if (double.TryParse(buchung.AltKonto, out var kontoResult))
                    {
                        buchung.AltKonto = kontoResult.ToString();
                    }

                    bool skipKonto = false;

                    // Numeric accounts are checked in their Int64 form, others as text; a listed
                    // account drops the whole row, sub-account postings included.
                    if (double.TryParse(buchung.AltKonto, out var kontoIntResult))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    if (skipKonto)
                    {
                        continue;
                    }
                    // When the Buchung marks itself Abgelehnt, it goes to the shared static hint
                    // list and the row produces nothing else.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    buchung.BetragSoll = Convert.ToDouble(splitted[13].Replace("\"", ""));
                    buchung.BetragHaben = Convert.ToDouble(splitted[18].Replace("\"", ""));
                    // The posted amount comes from column 36; columns 13 and 18 are kept
                    // separately as BetragSoll and BetragHaben.
                    buchung.BetragEingegeben = Convert.ToDouble(splitted[36].Replace("\"", ""));

                    buchung.GeneralumkehrGU = splitted[37].Replace("\"", "");

                    // Column 37 decides the sign. 0 keeps column 36 as it is. 1 negates it, except
                    // when column 17 contains "§ 13b Abs. 1"; that is the text Kontenstamm reads
                    // as counter-account name, and then the amount stays positive. A non-numeric
                    // flag throws into the error handling, and other numbers set no amount here.
                    switch (Convert.ToInt64(buchung.GeneralumkehrGU))
                    {
                        case 0:
                            {
                                buchung.BETRAG = Convert.ToDouble(splitted[36].Replace("\"", ""));
                                break;
                            }
                        case 1:
                            {
                                if (splitted[17].Contains("§ 13b Abs. 1"))
                                {
                                    buchung.BETRAG = Convert.ToDouble(splitted[36].Replace("\"", ""));
                                }
                                else
                                    buchung.BETRAG = (Convert.ToDouble(splitted[36].Replace("\"", "")) * -1);
                                break;
                            }
                    }
                    // Rows whose amount ends up 0 are dropped completely, sub-account postings
                    // included, because this continue comes before them.
                    if (buchung.BETRAG == 0.00)
                    {
                        continue;
                    }

                    // Semicolons in the text from column 15 become hyphens.
                    buchung.BUCHUNGSTEXT = splitted[15].Replace("\"", "").Replace(";", "-");
                    GhostCharClean(buchung.BUCHUNGSTEXT);
                    buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(" \x1A ", "");

                    buchung.BUCH_USTID = splitted[35].Replace("\"", "");

                    // The counter account from column 16 gets the same double normalisation, then
                    // Ermitteln_Gegenkonto; a rejection again ends the row in the hint list.
                    buchung.AltGegenkonto = splitted[16].Replace("\"", ""); // Gegenkonto
                    if (double.TryParse(buchung.AltGegenkonto, out var gKontoResult))
                    {
                        buchung.AltGegenkonto = gKontoResult.ToString();
                    }
                    buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    #endregion Grunddaten

                    #region Freie Felder

                    // Numeric columns pass through a double round trip using the current culture,
                    // which removes leading zeros; non-numeric text throws and fails the row.
                    buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(splitted[22].Replace("\"", ""))); // Soll_Haben_Kz
                    buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(splitted[23].Replace("\"", ""))); // Betrag
                    buchung.BU_FREIESFELD10 = splitted[24].Replace("\"", ""); // Soll_Haben_Kennzeichen_Gegenkonto
                    buchung.BU_FREIESFELD11 = splitted[20].Replace("\"", ""); // Unterkonto
                    buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(splitted[29].Replace("\"", ""))); // Betrag Gegenkonto
                    buchung.BU_FREIESFELD13 = splitted[30].Replace("\"", ""); // Soll_Haben_Kennzeichen_Gegenkonto
                    buchung.BU_FREIESFELD14 = splitted[25].Replace("\"", ""); // Unterkonto Gegenkonto
                    #endregion Freie Felder

                    // Column 34 "J" gives BUCHUNGSSL "7", everything else "4";
                    // Buchungen_Saldenliste uses the same two values for its opening and monthly
                    // postings.
                    buchung.KennungEB = splitted[34].Replace("\"", "");
                    if (buchung.KennungEB == "J")
                        buchung.BUCHUNGSSL = "7";
                    else
                        buchung.BUCHUNGSSL = "4";

                    // Account types come from the old numbers, so non-numeric AltKonto or
                    // AltGegenkonto text throws here, before the posting is added.
                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

                    // The main posting is stored before the sub-account work; if that later work
                    // fails, the main posting stays in the list.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    #endregion Buchung normal
                    #region Unterkonto

                    // A non-zero column 20 adds a second posting for that account. It starts as a
                    // fresh Buchung, so fields not set below keep their defaults, and buchung now
                    // refers to this new posting.
                    if (Convert.ToInt64(buchung.BU_FREIESFELD11) != 0) // im 2. Konto
                    {
                        #region Buchungsdaten
                        buchung = new Buchung();
                        buchung.MANDANT = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                        buchung.BUCHUNGSKREIS = 0;
                        buchung.BUCHUNGSDATUMTAG = "01." + splitted[3] + "." + splitted[5];
                        buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.AltKonto = splitted[20].Replace("\"", "");
                        // Mapped through the posting table; a '.' in the result is split by
                        // UnterkontoBuchungErmitteln, which supplies the sub-account and the
                        // ledger number.
                        buchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[20].Replace("\"", ""), faktoren.KrWechselAktiv); // Konto
                        string[] kontoCopy = buchung.KONTO.Split(new char[] { '.' });
                        if (kontoCopy.Length > 1)
                        {
                            unterkonto.UnterkontoBuchungErmitteln(kontoCopy[0], kontoCopy[1]);
                            buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                            buchung.KONTO = unterkonto.KONTO;
                        }
                        // The mapped number is passed with the old one to
                        // NEU_KontoNummernErweiternKonto; a non-numeric KONTO throws and fails the
                        // row.
                        buchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung.KONTO), buchung.AltKonto, faktoren);

                        buchung.BELEGNR = splitted[9].Replace("\"", "");
                        string sollhaben = splitted[14].Replace("\"", "");
                        string SvSh = splitted[19].Replace("\"", "");
                        string SvShUk = splitted[24].Replace("\"", "");
                        string UkShv = splitted[27].Replace("\"", "");
                        // Column 24 sets the sign of the column 23 amount: "S" positive, "H"
                        // negative, anything else positive with no counter account. The counter
                        // account depends on column 14 under "S" and column 19 under "H". An "S"
                        // there with column 27 equal to 0 uses column 11, otherwise column 16.
                        // Example: column 24 "H", column 19 "S", column 27 "0", amount 50 gives
                        // -50 against column 11.
                        switch (SvShUk)
                        {
                            case "S":
                                {
                                    buchung.BETRAG = Convert.ToDouble(splitted[23].Replace("\"", ""));
                                    switch (sollhaben)
                                    {
                                        case "S":
                                            {
                                                if (Convert.ToDouble(UkShv) == 0)
                                                {
                                                    buchung.AltGegenkonto = splitted[11].Replace("\"", "");
                                                    buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[11].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                                }
                                                else
                                                {
                                                    buchung.AltGegenkonto = splitted[16].Replace("\"", "");
                                                    buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[16].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                                }
                                                // A counter account with '.' keeps the part before
                                                // it, and the part after goes to UKONTO_GKONTO
                                                // through the shared Unterkonto object.
                                                kontoCopy = buchung.GEGENKONTO.Split(new char[] { '.' });
                                                if (kontoCopy.Length > 1)
                                                {
                                                    unterkonto.UKTO_KONTONR = kontoCopy[1];
                                                    buchung.GEGENKONTO = kontoCopy[0];
                                                    buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                                }
                                                buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                                break;
                                            }
                                        case "H":
                                            {
                                                buchung.AltGegenkonto = splitted[16].Replace("\"", "");
                                                buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[16].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                                kontoCopy = buchung.GEGENKONTO.Split(new char[] { '.' });
                                                if (kontoCopy.Length > 1)
                                                {
                                                    unterkonto.UKTO_KONTONR = kontoCopy[1];
                                                    buchung.GEGENKONTO = kontoCopy[0];
                                                    buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                                }
                                                buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);

                                                break;
                                            }
                                    }
                                    break;
                                }
                            case "H":
                                {
                                    // "H" negates the column 23 amount, e.g. 80 becomes -80.
                                    buchung.BETRAG = Convert.ToDouble(splitted[23].Replace("\"", "")) * -1;
                                    switch (SvSh)
                                    {
                                        case "S":
                                            {
                                                if (Convert.ToDouble(UkShv) == 0)
                                                {
                                                    buchung.AltGegenkonto = splitted[11].Replace("\"", "");
                                                    buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[11].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                                }
                                                else
                                                {
                                                    buchung.AltGegenkonto = splitted[16].Replace("\"", "");
                                                    buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[16].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                                }
                                                kontoCopy = buchung.GEGENKONTO.Split(new char[] { '.' });
                                                if (kontoCopy.Length > 1)
                                                {
                                                    unterkonto.UKTO_KONTONR = kontoCopy[1];
                                                    buchung.GEGENKONTO = kontoCopy[0];
                                                    buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                                }
                                                buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                                break;
                                            }
                                        case "H":
                                            {
                                                buchung.AltGegenkonto = splitted[16].Replace("\"", "");
                                                buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[16].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                                kontoCopy = buchung.GEGENKONTO.Split(new char[] { '.' });
                                                if (kontoCopy.Length > 1)
                                                {
                                                    unterkonto.UKTO_KONTONR = kontoCopy[1];
                                                    buchung.GEGENKONTO = kontoCopy[0];
                                                    buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                                }
                                                buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                                break;
                                            }
                                    }
                                    break;
                                }
                            default:
                                buchung.BETRAG = Convert.ToDouble(splitted[23].Replace("\"", ""));
                                break;
                        }

                        buchung.BUCHUNGSTEXT = splitted[15].Replace("\"", ""); // Buchungstext
                        GhostCharClean(buchung.BUCHUNGSTEXT);
                        buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(" \x1A ", "");
                        buchung.BUCH_USTID = splitted[35].Replace("\"", "");
                        buchung.BELEGDATUM = splitted[7].Replace("\"", "");

                        buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(splitted[22].Replace("\"", ""))); // Soll_Haben_Kz
                        buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(splitted[23].Replace("\"", ""))); // Betrag
                        buchung.BU_FREIESFELD10 = splitted[24].Replace("\"", ""); // Soll_Haben_Kennzeichen_Gegenkonto
                        buchung.BU_FREIESFELD11 = splitted[20].Replace("\"", ""); // Unterkonto
                        buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(splitted[29].Replace("\"", ""))); // Betrag Gegenkonto
                        buchung.BU_FREIESFELD13 = splitted[30].Replace("\"", ""); // Soll_Haben_Kennzeichen_Gegenkonto
                        buchung.BU_FREIESFELD14 = splitted[25].Replace("\"", ""); // Unterkonto Gegenkonto
                        #endregion Buchungsdaten
                        // Sub-account postings always get "4", even when the row's main posting
                        // was marked "7".
                        buchung.BUCHUNGSSL = "4";
                        buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                        buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    #endregion Unterkonto
                    #region Unterkonto 3. Freies fled (BU_FREIESFELD14)
                    // Column 25 is tested through BU_FREIESFELD14, which both earlier postings
                    // filled from the same column, so the test gives the same answer whether or
                    // not the second posting was created.
                    if (Convert.ToInt64(buchung.BU_FREIESFELD14) != 0) // 3.Konto
                    {
                        #region Buchungsdaten
                        buchung = new Buchung();
                        buchung.MANDANT = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                        buchung.BUCHUNGSKREIS = 0;
                        buchung.BUCHUNGSDATUMTAG = "01." + splitted[3] + "." + splitted[5];
                        buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        // The third posting gets the document number from column 9 but no
                        // BELEGNR2.
                        buchung.BELEGNR = splitted[9].Replace("\"", "");

                        string SHKz = splitted[30].Replace("\"", "");

                        // Column 30 sets the side of the column 29 amount: "S" positive, "H"
                        // negative. The account is column 25 and the counter account always column
                        // 16. Any other flag sets neither amount nor accounts.
                        switch (SHKz)
                        {
                            case "S":
                                {
                                    buchung.BETRAG = Convert.ToDouble(splitted[29].Replace("\"", ""));
                                    buchung.AltKonto = splitted[25].Replace("\"", "");
                                    buchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[25].Replace("\"", ""), faktoren.KrWechselAktiv); // 4 Konto
                                    string[] kontoCopy = buchung.KONTO.Split(new char[] { '.' });
                                    if (kontoCopy.Length > 1)
                                    {
                                        unterkonto.UnterkontoBuchungErmitteln(kontoCopy[0], kontoCopy[1]);
                                        buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                                        buchung.KONTO = unterkonto.KONTO;
                                    }
                                    buchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung.KONTO), buchung.AltKonto, faktoren);
                                    buchung.AltGegenkonto = splitted[16].Replace("\"", "");
                                    buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[16].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                    kontoCopy = buchung.GEGENKONTO.Split(new char[] { '.' });
                                    if (kontoCopy.Length > 1)
                                    {
                                        unterkonto.UKTO_KONTONR = kontoCopy[1];
                                        buchung.GEGENKONTO = kontoCopy[0];
                                        buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                    }
                                    buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);

                                    break;
                                }
                            case "H":
                                {
                                    buchung.BETRAG = (Convert.ToDouble(splitted[29].Replace("\"", "")) * -1);
                                    buchung.AltKonto = splitted[25].Replace("\"", "");
                                    buchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[25].Replace("\"", ""), faktoren.KrWechselAktiv); // 4 Konto
                                    string[] kontoCopy = buchung.KONTO.Split(new char[] { '.' });
                                    if (kontoCopy.Length > 1)
                                    {
                                        unterkonto.UnterkontoBuchungErmitteln(kontoCopy[0], kontoCopy[1]);
                                        buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                                        buchung.KONTO = unterkonto.KONTO;
                                    }
                                    buchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung.KONTO), buchung.AltKonto, faktoren);

                                    buchung.AltGegenkonto = splitted[16].Replace("\"", "");
                                    buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(splitted[16].Replace("\"", ""), faktoren.KrWechselAktiv); // Gegenkonto
                                    kontoCopy = buchung.GEGENKONTO.Split(new char[] { '.' });
                                    if (kontoCopy.Length > 1)
                                    {
                                        unterkonto.UKTO_KONTONR = kontoCopy[1];
                                        buchung.GEGENKONTO = kontoCopy[0];
                                        buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                    }
                                    buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);

                                    break;
                                }
                        }

                        buchung.BUCHUNGSTEXT = splitted[15].Replace("\"", ""); // Buchungstext
                        GhostCharClean(buchung.BUCHUNGSTEXT);
                        buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(" \x1A ", "");
                        buchung.BUCH_USTID = splitted[35].Replace("\"", "");
                        buchung.BELEGDATUM = splitted[7].Replace("\"", "");

                        buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(splitted[22].Replace("\"", ""))); // Soll_Haben_Kz
                        buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(splitted[23].Replace("\"", ""))); // Betrag
                        buchung.BU_FREIESFELD10 = splitted[24].Replace("\"", ""); // Soll_Haben_Kennzeichen_Gegenkonto
                        buchung.BU_FREIESFELD11 = splitted[20].Replace("\"", ""); // Unterkonto
                        buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(splitted[29].Replace("\"", ""))); // Betrag Gegenkonto
                        buchung.BU_FREIESFELD13 = splitted[30].Replace("\"", ""); // Soll_Haben_Kennzeichen_Gegenkonto
                        buchung.BU_FREIESFELD14 = splitted[25].Replace("\"", ""); // Unterkonto Gegenkonto
                        #endregion Buchungsdaten
                        buchung.BUCHUNGSSL = "4";
                        // Account types for this posting come from the old numbers of columns 25
                        // and 16.
                        buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                        buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    #endregion Unterkonto 3. Freies fled (BU_FREIESFELD14)
                }
                catch (Exception e)
                {
                    // Postings already added for the row stay in ListeBuchung when a later step
                    // fails; ErrorResult then decides between going on with the next row and
                    // ending the method.
                    if (buchung.ErrorResult(e, numberOfLines).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                        return;
                }
            }
        }

        /// <summary>
        /// Builds postings from the trial balance instead of fib_prisum.unl. Each row with BuKr 0
        /// gives up to three postings for its account. One carries the opening balance, and one
        /// each carries the non-zero Soll and Haben totals.
        /// </summary>
        void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var lines = Faktoren.PrepareData(path, new string[] { "|" }, encoding);
            int numberOfLines = 0;
            foreach (string[] splitted in lines)
            {
                var saldo = new Saldo();
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();

                // buknr never changes, so every generated posting has BUCHUNGSKREIS 0. The old*
                // values carry the mapped account across, because each generated posting starts as
                // a fresh Buchung.
                int buknr = 0;
                string oldAltKonto = string.Empty;
                string oldKonto = string.Empty;
                string oldUKonto = string.Empty;
                try
                {
                    #region Saldo Vortrag EB-/Monat-Vortrag

                    // Same account preparation as in Buchungssaetze: column 3 is normalised
                    // through double, checked against the skip list and mapped by Ermitteln_Konto;
                    // rejected accounts go to the static hint list.
                    buchung.AltKonto = splitted[3].Replace("\"", string.Empty);
                    if (double.TryParse(buchung.AltKonto, out var tester3))
                    {
                        buchung.AltKonto = tester3.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out var kontoTest1))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    if (skipKonto)
                        continue;

                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    oldAltKonto = buchung.AltKonto;
                    oldKonto = buchung.KONTO;
                    oldUKonto = buchung.UKONTO_KONTO;

                    // Rows whose mapped account equals one of the three opening-balance accounts
                    // are left out completely.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())    // Eröffnungskonten
                        continue;

                    // As in Saldenlisten, rows with BuKr above 0 are skipped.
                    saldo.BuKr = Convert.ToInt32(splitted[4].Replace("\"", ""));
                    if (saldo.BuKr > 0)
                    {
                        continue;
                    }
                    saldo.EbSaldo = Convert.ToDouble(splitted[12].Replace("\"", ""));

                    #region EB-Vortrag
                    // The opening posting uses the signed column 12 balance and picks its counter
                    // account from the old number. Times Multiplikator_Sachkonten up to
                    // Neu_Skr_Bis_Sachkonten gives Neu_Skr_Sv_Sach; times
                    // Multiplikator_Personenkonten within the debtor range gives Neu_Skr_Sv_Deb;
                    // anything else, Neu_Skr_Sv_Kred. Example: both multipliers 1, ledger end
                    // 9999, debtors 10000 to 69999. Then 1200 gives Sv_Sach, 10005 Sv_Deb, 70001
                    // Sv_Kred.
                    if (saldo.EbSaldo != 0.00)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buknr;
                        buchung.BUCHUNGSSL = "7";
                        buchung.AltKonto = oldAltKonto;
                        buchung.KONTO = oldKonto;
                        buchung.UKONTO_KONTO = oldUKonto;

                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        else
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                        buchung.BETRAG = saldo.EbSaldo;
                        // Dated in business-year month 1 through BuchungsMonat; the document
                        // number joins account and month, e.g. "1200_1".
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    #endregion EB-Vortrag

                    #region Monat-Vortrag

                    // A non-zero column 14 becomes a positive posting against
                    // Neu_Skr_VerrechnungsKonto; its month comes from Saldo_LetzterMonat_WjMonat.
                    saldo.JvkzSoll = Convert.ToDouble(splitted[14].Replace("\"", ""));//  JvkzSoll

                    if (saldo.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buknr;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = oldAltKonto;
                        buchung.KONTO = oldKonto;
                        buchung.UKONTO_KONTO = oldUKonto;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkzSoll;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // Document number in the same pattern, e.g. "1200_12" when the month is
                        // 12.
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // A non-zero column 16 becomes a negative posting against the same clearing
                    // account, e.g. 40 gives -40.
                    saldo.JvkZHaben = Convert.ToDouble(splitted[16].Replace("\"", ""));// JvkzHaben

                    if (saldo.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buknr;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = oldAltKonto;
                        buchung.KONTO = oldKonto;
                        buchung.UKONTO_KONTO = oldUKonto;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkZHaben * -1;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    #endregion Monat-Vortrag

                    #endregion Saldo Vortrag EB-/Monat-Vortrag

                }
                catch (Exception e)
                {
                    // The error is reported through whichever Buchung the variable holds at that
                    // moment, the row's first object or the last generated posting; postings
                    // already added stay.
                    if (buchung.ErrorResult(e, numberOfLines).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                        return;
                }
            }
            lines.Clear();
        }

        /// <summary>
        /// Keeps only word characters, dots, '@' and '-', and drops blanks and other punctuation.
        /// .NET's \w also matches Unicode letters, so umlauts stay. Example: "Re. 12/3 (x)" becomes
        /// "Re.123x". If matching takes longer than 1.5 seconds, an empty string comes back instead
        /// of an exception.
        /// </summary>
        static string GhostCharClean(string buchungstext)
        {
            try
            {
                return Regex.Replace(buchungstext, @"[^\w\.@-]", "", RegexOptions.None, TimeSpan.FromSeconds(1.5));
            }
            catch (RegexMatchTimeoutException)
            {
                return string.Empty;
            }
        }

        #endregion ThirdPartyProvider DatenEinlesen
    }
}
