/*
 * Hannibal: semicolon-separated CSV files told apart by letters in their names (accounts,
 * persons, postings), read by the VB importer HannibalImport.
 */
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.Hannibal;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The export has no balance lists, so that option is off.
    /// </summary>
    class Hannibal : VbImportProvider
    {
        public override bool chk_SaldenListen_Enabled => false;
        public override bool chk_SaldenListen_Checked => false;

        /// <summary>
        /// The same file fragments that Analyse expects for Hannibal: "b", "ks", "pks" and an
        /// index.xml.
        /// </summary>
        public override bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            return DateienVorhanden(FremdanbieterInfos, "b", "ks", "pks", "index.xml");
        }

        public override List<string> EmbeddedProvider()
        {
            return new List<string>() { "Hannibal" };
        }

        public override void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            HannibalImport hannibalImport = new HannibalImport();
            hannibalImport.FaktorenImportieren(new List<Faktoren>() { faktoren });
            KontenUebergeben(kontenrahmen_Alt, hannibalImport.krUmleitungImport, hannibalImport.skipKontenImport);
            hannibalImport.OrdnerAuslesen(StatusBar());

            ListenUebernehmen(thirdPartyProvidersImport, hannibalImport.ListeStammSachkonten, hannibalImport.ListeStammUnterkonten,
                hannibalImport.ListeStammDebitoren, hannibalImport.ListeStammKreditoren, hannibalImport.ListeBuchung,
                hannibalImport.ListeSaldenDebitoren, hannibalImport.ListeSaldenKreditoren, hannibalImport.ListeSaldenSachkonten);
        }
    }
}
