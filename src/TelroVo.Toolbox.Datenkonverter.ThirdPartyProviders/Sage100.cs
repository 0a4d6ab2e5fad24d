/*
 * Sage 100: khk*.csv tables (addresses, banks, accounts, journal, account totals, open items),
 * read by the VB importer Sage100Import.
 */
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.Sage100;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Open items are read from khkophauptsatz and khkopnebensatz, so that option is on.
    /// </summary>
    class Sage100 : VbImportProvider
    {
        public override bool chk_OpListen_Enabled => true;
        public override bool chk_OpListen_Checked => true;

        /// <summary>
        /// The files that Analyse expects for Sage100, by their exact names.
        /// </summary>
        public override bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            return DateienVorhanden(FremdanbieterInfos, "khkmandantenperioden.csv", "khkbuchungsjournal.csv", "khksachkonten.csv");
        }

        public override List<string> EmbeddedProvider()
        {
            return new List<string>() { "Sage100" };
        }

        public override void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            Sage100Import sage100Import = new Sage100Import();
            sage100Import.FaktorenImportieren(new List<Faktoren>() { faktoren });
            KontenUebergeben(kontenrahmen_Alt, sage100Import.krUmleitungImport, sage100Import.skipKontenImport);
            sage100Import.OrdnerAuslesen(StatusBar());

            ListenUebernehmen(thirdPartyProvidersImport, sage100Import.ListeStammSachkonten, sage100Import.ListeStammUnterkonten,
                sage100Import.ListeStammDebitoren, sage100Import.ListeStammKreditoren, sage100Import.ListeBuchung,
                sage100Import.ListeSaldenDebitoren, sage100Import.ListeSaldenKreditoren, sage100Import.ListeSaldenSachkonten);
            OffenePostenUebernehmen(thirdPartyProvidersImport, sage100Import.ListeOffenePosten,
                sage100Import.ListeAddOpDebitoren, sage100Import.ListeAddOpKreditoren, sage100Import.ListeAddOpSachkonten);
        }
    }
}
