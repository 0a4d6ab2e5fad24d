/*
 * Holds a set of text values as string auto-properties on a partial class that implements
 * IDataItem. Each property starts as string.Empty and has a private setter, so only code inside
 * StammPersonal, including its other partial declarations, can assign values, while callers can
 * only read them. A private dictionary is also created empty with each instance.
 */
using System.Collections.Generic;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class StammPersonal : IDataItem 
    {
        /// <summary>
        /// Because each property starts as string.Empty rather than null, reading a value that was
        /// never assigned gives an empty string, so calls such as Length or Trim do not throw. A
        /// reader cannot tell an unset value from one that was set to empty.
        /// </summary>
        public string Email { get; private set; } = string.Empty;
        public string Fax { get; private set; } = string.Empty;
        public  string Geschlecht { get; private set; } = string.Empty;
        public string Mobil {  get; private set; } = string.Empty;
        public string  Name { get; private set; } = string.Empty;
        public  string Nation { get;private set; } = string.Empty;
        public string Ort { get; private set;} = string.Empty;
        public string PLZ { get; private set; } = string.Empty;
        public string Staatsangeh { get; private set; } = string.Empty;
        public string StammKst { get; private set; } = string.Empty;
        public string Strasse { get; private set; } = string.Empty;
        public string Telefon { get; private set; } = string.Empty;

        /// <summary>
        /// This group follows the same pattern as the one above: a private setter and an
        /// empty-string default.
        /// </summary>
        public string Vorname { get; private set; } = string.Empty;
        public string Familienstand { get; private set; } = string.Empty;
        public string Konfession { get; private set; } = string.Empty;
        public string KonfessionEG { get; private set; } = string.Empty;
        public string Kirchensteuerpflicht { get; private set; } = string.Empty;
        /// <summary>
        /// Like every property here, these are typed as string, so the property itself parses and
        /// checks nothing. Whatever text is assigned is returned unchanged.
        /// </summary>
        public string PortalStatus { get; private set; } = string.Empty;
        public string PortalLohnTyp { get; private set; } = string.Empty;
        public string PortalBeantragt { get; private set; } = string.Empty;
        public string PortalDeaktiviert { get; private set; } = string.Empty;
        public string PortalLogin { get; private set; } = string.Empty;
        public string PortalAusschluss { get; private set; } = string.Empty;
        public string Stammktr { get; private set; } = string.Empty;
        public string Personengruppe { get; private set; } = string.Empty;
        public string RVVersnr { get; private set; } = string.Empty;
        public string TaetigkSchlNeu { get; private set; } = string.Empty;
        public string TaetigkSchlNeuBezeichnung { get; private set; } = string.Empty;
        public string Status { get; private set; } = string.Empty;
        public string KVSchl { get; private set; } = string.Empty;
        public string RVSchl { get; private set; } = string.Empty;
        public string AVSchl { get; private set; } = string.Empty;
        public string PVSchl { get; private set; } = string.Empty;
        public string KVKasse { get; private set; } = string.Empty;
        public string KVKasseBez { get; private set; } = string.Empty;
        public string KVKasseBetrNr { get; private set; } = string.Empty;
        public string RVKasse { get; private set; } = string.Empty;
        public string RVKasseBetrNr { get; private set; } = string.Empty;
        public string RVKasseBez { get; private set; } = string.Empty;
        public string ULKasse { get; private set; } = string.Empty;
        public string ULKasseBetrNr { get; private set; } = string.Empty;
        public string ULKasseBez { get; private set; } = string.Empty;
        public string GFKasse { get; private set; } = string.Empty;
        public string GFKasseBez { get; private  set; } = string.Empty;
        public string PKVersichert { get ; private set; } = string.Empty;
        public string InLandwirtschaftlKasse { get; private set; } = string.Empty;
        public string Steuerklasse { get; private set; } = string.Empty;
        public string STIDNR { get; private set; } = string.Empty;
        /// <summary>
        /// Being auto-properties, reads and writes do no conversion and no locking. Any concurrent
        /// writes from inside the class would need their own coordination.
        /// </summary>
        public string AbrPrgVersion { get; private set; } = string.Empty;
        public string AbrStatus { get; private set; } = string.Empty;
        public string AbrStatusSimuliert { get; private set; } = string.Empty;
        public string AbrStatusTxt { get; private set; } = string.Empty;
        public string AbrTyp { get; private set; } = string.Empty;
        public string AbrUser { get; private set; } = string.Empty;
        public string AbteilungBez { get; private set; } = string.Empty;
        public string AbwBetriebsstaette { get; private set; } = string.Empty;
        public string AbwBetriebsstaetteBez { get; private set; } = string.Empty;
        public string SchwerbehinderterMensch { get; private set; } = string.Empty;
        public string Mehrfachbesch { get; private set; } = string.Empty;
        public string BeschaeftArt { get; private set; } = string.Empty;
        public string VergModell { get; private set; } = string.Empty;
        public string BefreiungRV2013 { get; private set; } = string.Empty;
        public string StatusKZAnmeld { get; private set; } = string.Empty;
        /// <summary>
        /// Each Von and Bis value is a separate string. Nothing here ties a pair together or checks
        /// the two values against each other.
        /// </summary>
        public string ImmatrikuliertVon { get; private set; } = string.Empty;
        public string ImmatrikuliertBis { get; private set; } = string.Empty;
        public string AufenthaltVon { get; private set; } = string.Empty;
        public string AufenthaltBis { get; private set; } = string.Empty;
        public string ArbErlaubnVon { get; private set; } = string.Empty;
        public string ArbErlaubnBis { get; private set; } = string.Empty;
        /// <summary>
        /// If DlsId is never assigned, it reports an empty string rather than null.
        /// </summary>
        public string DlsId { get; private set; } = string.Empty;

        /// <summary>
        /// This field has no modifier, so it is private, and each StammPersonal gets its own empty
        /// map. String keys use the default case-sensitive ordinal comparer, so keys that differ
        /// only by case are separate entries. Calling Add with an existing key throws.
        /// </summary>
        Dictionary<string, int> DictPersonal = new Dictionary<string, int>();


    }
}
