/*
 * Holds one numbered master record with texts, billing fields, a start date and a note, plus
 * organisation and client keys. It has no logic and implements IDataItem.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Bereich is the only property with a public setter. All others are assigned inside the class.
    /// </summary>
    public class StammKost1 : IDataItem
    {
        public int Mandant { get; private set; }

        #region Stammdaten

        public int Nummer { get; private set; }
        public string Bezeichnung { get; private set; }
        public string Kurzbezeichnung { get; private set; }
        public int Bereich { get; set; }
        public string Typ { get; private set; }
        public string Verantwortlich { get; private set; }
        public string Leitkostenstelle { get; private set; }

        #endregion "Stammdaten"

        #region Abrechnung

        public int Abgerechnet { get; private set; }
        /// <summary>
        /// AbgerechnetDatum is text, not a DateTime, and starts empty, while Startdatum uses a
        /// fixed default date.
        /// </summary>
        public string AbgerechnetDatum { get; private set; } = string.Empty;
        public int Vortrag { get; private set; }

        #endregion "Abrechnung"

        #region zusatz datum und notizen

        public DateTime Startdatum { get; private set; } = new DateTime(1899, 12, 30);
        public string Notiz { get; private set; } = string.Empty;

        #endregion "zusatz datum und notizen"

        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }

        public string KostId { get; private set; }
        /// <summary>
        /// Nr_Bezeichnung and Nr_Kurzbezeichnung are stored values, not computed from Nummer and
        /// the texts.
        /// </summary>
        public string Nr_Bezeichnung { get; private set; }

        public string Nr_Kurzbezeichnung { get; private set; }

        public DateTime Exportdatum { get; private set; }
    }
}
