/*
 * Holds one organisation record keyed by Betriebsnummer, with names, address, bank data and a
 * validity date. ID_KK and Nr_Bezeichnung are composed on each read from OrgIdName, Betriebsnummer
 * and Bezeichnung.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    //ODA-Quellname: "LohnKrankenkassen"
    public class LohnKrankenkassen : IDataItem
    {
        public string Betriebsnummer { get; set; }
        /// <summary>
        /// String concatenation treats null as empty. OrgIdName "X" with Betriebsnummer "123" gives
        /// "X_123", and a null OrgIdName gives "_123".
        /// </summary>
        public string ID_KK { get => OrgIdName + "_" + Betriebsnummer; }
        public string Bezeichnung { get; set; }
        /// <summary>
        /// zusammengesetztes Feld. Es wird für die ODASoft benötigt.
        /// z.B. "825315201 - Barmer". 
        /// </summary>
        public string Nr_Bezeichnung { get => Betriebsnummer + " - " + Bezeichnung; }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        /// <summary>
        /// Unlike the neighbouring text properties, this has a private setter and starts at
        /// 1899-12-30.
        /// </summary>
        public DateTime GueltigBis { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Returns 1899 while GueltigBis keeps its default.
        /// </summary>
        public int GueltigBis_Jahr { get => Convert.ToInt32(GueltigBis.Year); }
        public string NachfolgeBetrNr { get; set; }
        public string Strasse { get; set; }
        public string Ort { get; set; }
        public string Plz { get; set; }
        public string PlzPostfach { get; set; }
        public string Postfach { get; set; }
        public string Bankname { get; set; }
        public string SWIFTBIC { get; set; }
        public string IBAN { get; set; }
        public string AnnahmestelleBNR { get; set; }
        public string AnnahmestelleBezeichnung { get; set; }


        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// The only string property here with an empty default. The others read as null until set.
        /// </summary>
        public string IsVersorgungswerk { get; set; } = string.Empty;
    }
}
