/*
 * AS400-Beos: pipe-separated c_ideaf*.txt files (master data, account postings, totals, open
 * items), read by the VB importer BeosImport.
 */
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.Beos;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Open items are read from c_ideafdop.txt and c_ideafkop.txt, so that option is on.
    /// </summary>
    class Beos : VbImportProvider
    {
        public override bool chk_OpListen_Enabled => true;
        public override bool chk_OpListen_Checked => true;

        /// <summary>
        /// Recognises the export when the file list contains c_ideafsko.txt and c_ideafsst.txt; the
        /// open-item files c_ideafdop.txt and c_ideafkop.txt are not among the names checked.
        /// </summary>
        public override bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            return DateienVorhanden(FremdanbieterInfos, "c_ideafsko.txt", "c_ideafsst.txt");
        }

        public override List<string> EmbeddedProvider()
        {
            return new List<string>() { "AS400-Beos" };
        }

        public override void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            BeosImport beosImport = new BeosImport();
            beosImport.FaktorenImportieren(new List<Faktoren>() { faktoren });
            // The factors and the old chart's redirect and skip lists are handed to the importer
            // before OrdnerAuslesen reads the folder, so the read runs with them in place.
            KontenUebergeben(kontenrahmen_Alt, beosImport.krUmleitungImport, beosImport.skipKontenImport);
            beosImport.OrdnerAuslesen(StatusBar());

            // Master data, postings and balances are taken over first, and the open items follow
            // in a separate call; the Hannibal provider has no such second call.
            ListenUebernehmen(thirdPartyProvidersImport, beosImport.ListeStammSachkonten, beosImport.ListeStammUnterkonten,
                beosImport.ListeStammDebitoren, beosImport.ListeStammKreditoren, beosImport.ListeBuchung,
                beosImport.ListeSaldenDebitoren, beosImport.ListeSaldenKreditoren, beosImport.ListeSaldenSachkonten);
            OffenePostenUebernehmen(thirdPartyProvidersImport, beosImport.ListeOffenePosten,
                beosImport.ListeAddOpDebitoren, beosImport.ListeAddOpKreditoren, beosImport.ListeAddOpSachkonten);
        }
    }
}
