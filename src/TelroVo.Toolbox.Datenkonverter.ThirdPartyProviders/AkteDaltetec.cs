/*
 * AKTE / DALTETEC exports (cs:Plus, tse:nit, ADDISON DALTETEC Rewe): *saldenliste*,
 * *buchungsliste* with the *Kontenliste.csv beside it, *opliste* and the documents below
 * Dokumente\, read by the VB importer AkteDALTETECImport.
 */
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.AkteDALTETEC;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Open items and document links are read, so both options are on.
    /// </summary>
    class AkteDaltetec : VbImportProvider
    {
        public override bool chk_OpListen_Enabled => true;
        public override bool chk_OpListen_Checked => true;
        public override bool Dokumente_Aufbereiten => true;

        /// <summary>
        /// The file fragments that Analyse expects for these products: "kontenliste",
        /// "saldenliste" and an index.xml.
        /// </summary>
        public override bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            return DateienVorhanden(FremdanbieterInfos, "kontenliste", "saldenliste", "index.xml");
        }

        public override List<string> EmbeddedProvider()
        {
            return new List<string>() { "cs:Plus", "tse:nit", "ADDISON DALTETEC Rewe" };
        }

        /// <summary>
        /// The document files found for the client go to listeOriginalBelege, which
        /// Dateien_Erstellen_NEU copies before the output is written.
        /// </summary>
        public override void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            AkteDALTETECImport akteImport = new AkteDALTETECImport();
            akteImport.FaktorenImportieren(new List<Faktoren>() { faktoren });
            KontenUebergeben(kontenrahmen_Alt, akteImport.krUmleitungImport, akteImport.skipKontenImport);
            akteImport.OrdnerAuslesen(StatusBar());

            ListenUebernehmen(thirdPartyProvidersImport, akteImport.ListeStammSachkonten, akteImport.ListeStammUnterkonten,
                akteImport.ListeStammDebitoren, akteImport.ListeStammKreditoren, akteImport.ListeBuchung,
                akteImport.ListeSaldenDebitoren, akteImport.ListeSaldenKreditoren, akteImport.ListeSaldenSachkonten);
            OffenePostenUebernehmen(thirdPartyProvidersImport, akteImport.ListeOffenePosten,
                akteImport.ListeAddOpDebitoren, akteImport.ListeAddOpKreditoren, akteImport.ListeAddOpSachkonten);
            thirdPartyProvidersImport.listeOriginalBelege.AddRange(akteImport.ListeOriginalBelege);
        }
    }
}
