/*
 * Holds text properties of the partial LohnKonten class, each settable only from within the class.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class LohnKonten : IDataItem
    {
        /// <summary>
        /// Each of these properties starts as string.Empty, so reading one before it is assigned
        /// gives an empty string, not null.
        /// </summary>
        public string Geschlecht { get; private set; } = string.Empty;
        public String Name { get; private set; } = string.Empty;
        public String Vorname { get; private set; } = string.Empty;
        public String Personengruppe { get; private set; } = string.Empty;
        public String KVSchl { get; private set; } = string.Empty;
        public String RVSchl { get; private set; } = string.Empty;
        public String AVSchl { get; private set; } = string.Empty;
        public String PVSchl { get; private set; } = string.Empty;
        public String AbrStatusTxt { get; private set; } = string.Empty;
        public String AbrTyp { get; private set; } = string.Empty;
        public String AbrUser { get; private set; } = string.Empty;
        public String DLS_Anm_Ztr { get; private set; } = string.Empty;
        public String SatzId { get; private set; } = string.Empty;

        /// <summary>
        /// The constructor does no work itself; the property initializers run on construction, so a
        /// new instance holds only empty strings.
        /// </summary>
        public LohnKonten()
        {
        }
    }
}
