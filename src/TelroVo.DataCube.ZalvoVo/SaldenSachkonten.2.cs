/*
 * Holds one balance row whose members match SaldenDebitoren and SaldenKreditoren one for one. It
 * groups account keys, EbSaldo, EndSaldo, the two Jvkz amounts, Soll/Haben pairs numbered 01 to 14
 * and the keys that tie it to organisation, client and fiscal year. There is no logic, and the
 * IDataItem interface lets it share list-based processing with the other records.
 */
using System;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Every setter is private, so only code inside the class can change a value.
    /// </summary>
    public class SaldenSachkonten : ZalvoVo.IDataItem
    {
        public int Mandant { get; private set; }

        #region Stammdaten

        public string KONTO { get; private set; }
        public string BEZEICHNUNG { get; private set; }
        /// <summary>
        /// BUCHUNGSKREIS is numeric, KONTO is a string.
        /// </summary>
        public int BUCHUNGSKREIS { get; private set; }

        /// <summary>
        /// All amounts are double and start at zero. The initializers repeat the default.
        /// </summary>
        public double EbSaldo { get; private set; } = 0;
        public double JvkzSoll { get; private set; } = 0;
        public double JvkZHaben { get; private set; } = 0;
        public double EndSaldo { get; private set; } = 0;

        /// <summary>
        /// Fourteen pairs with the number in the name, so 28 properties in all, each addressed by
        /// name.
        /// </summary>
        public double Soll01 { get; private set; } = 0;
        public double Haben01 { get; private set; } = 0;
        public double Soll02 { get; private set; } = 0;
        public double Haben02 { get; private set; } = 0;
        public double Soll03 { get; private set; } = 0;
        public double Haben03 { get; private set; } = 0;
        public double Soll04 { get; private set; } = 0;
        public double Haben04 { get; private set; } = 0;
        public double Soll05 { get; private set; } = 0;
        public double Haben05 { get; private set; } = 0;
        public double Soll06 { get; private set; } = 0;
        public double Haben06 { get; private set; } = 0;
        public double Soll07 { get; private set; } = 0;
        public double Haben07 { get; private set; } = 0;
        public double Soll08 { get; private set; } = 0;
        public double Haben08 { get; private set; } = 0;
        public double Soll09 { get; private set; } = 0;
        public double Haben09 { get; private set; } = 0;
        public double Soll10 { get; private set; } = 0;
        public double Haben10 { get; private set; } = 0;
        public double Soll11 { get; private set; } = 0;
        public double Haben11 { get; private set; } = 0;
        public double Soll12 { get; private set; } = 0;
        public double Haben12 { get; private set; } = 0;
        public double Soll13 { get; private set; } = 0;
        public double Haben13 { get; private set; } = 0;
        public double Soll14 { get; private set; } = 0;
        public double Haben14 { get; private set; } = 0;

        /// <summary>
        /// No initializer, so KontenArt is null until assigned, like every other string in the
        /// class.
        /// </summary>
        public string KontenArt { get; private set; }

        #endregion "Stammdaten"

        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// An unset WirtschaftsjahrAnfang or Exportdatum is DateTime.MinValue, because neither has
        /// an initializer.
        /// </summary>
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// A stored value, not derived from KONTO and BEZEICHNUNG, so it can disagree with them if
        /// only one side changes.
        /// </summary>
        public string Konto_Bezeichnung { get; private set; }
    }
}
