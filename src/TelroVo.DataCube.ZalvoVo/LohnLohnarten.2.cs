using System;

namespace TelroVo.DataCube.ZalvoVo
{
    public class LohnLohnarten : IDataItem
    {
        public int PlanLoA { get; set; }
        public int Nummer { get; set; }
        public string Bezeichnung { get; set; } = string.Empty;
        /// <summary>
        /// zusammengesetztes Feld. Es wird für die ODASoft benötigt.
        /// z.B. "1020 - Gehalt". 
        /// </summary>
        public string Nr_Bezeichnung { get => Nummer + " - " + Bezeichnung; }
        public int Kostenart { get; set; }
        public int Sachkonto { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufBetrag { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufKostenart { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufKostenstelle { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufKostentraeger { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufLohnsatz { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufProzent { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufStunden { get; set; }
        /// <summary>
        /// als int: 0 = nein, 1 = ja
        /// </summary>
        public int AbrufTage { get; set; }

        /// <summary>
        /// Key in the form "OrgIdName_PlanLoA_Nummer", for example "X_1_1020". Both numbers are
        /// needed because the same Nummer can appear in different PlanLoA values.
        /// </summary>
        public string ID { get => OrgIdName + "_" + PlanLoA + "_" + Nummer; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Exportdatum has no initializer and so defaults to DateTime.MinValue.
        /// </summary>
        public DateTime Exportdatum { get; private set; }
    }
}
