/*
 * Copies a posting's id and its twenty free fields from the current RwKontenblatt entry into any
 * record that implements IKontenblatt. Because the interface declares these members, one static
 * method can fill the account-sheet record types; KontenblattSachkonten, the one shown, calls it
 * for each posting it builds.
 */
using Addison.Connect.AFibu;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// What the account sheets of customers, suppliers and general-ledger accounts share: the
    /// posting id and the posting's free fields.
    /// </summary>
    public interface IKontenblatt
    {
        /// <summary>
        /// The setters are public so that FillBuchungInfo can write them through the interface.
        /// </summary>
        string m_BuchungsId { get; set; }
        string BU_FREIESFELD1 { get; set; }
        string BU_FREIESFELD2 { get; set; }
        string BU_FREIESFELD3 { get; set; }
        string BU_FREIESFELD4 { get; set; }
        string BU_FREIESFELD5 { get; set; }
        string BU_FREIESFELD6 { get; set; }
        string BU_FREIESFELD7 { get; set; }
        string BU_FREIESFELD8 { get; set; }
        string BU_FREIESFELD9 { get; set; }
        string BU_FREIESFELD10 { get; set; }
        string BU_FREIESFELD11 { get; set; }
        string BU_FREIESFELD12 { get; set; }
        string BU_FREIESFELD13 { get; set; }
        string BU_FREIESFELD14 { get; set; }
        string BU_FREIESFELD15 { get; set; }
        string BU_FREIESFELD16 { get; set; }
        string BU_FREIESFELD17 { get; set; }
        string BU_FREIESFELD18 { get; set; }
        string BU_FREIESFELD19 { get; set; }
        string BU_FREIESFELD20 { get; set; }
    }

    public partial class KontenblattSachkonten
    {
        /// <summary>
        /// Copies the posting id and the free fields 1..20 of the current posting.
        /// </summary>
        internal static void FillBuchungInfo(RwKontenblatt rwKontenblatt, Faktoren faktoren, IKontenblatt kontenblatt)
        {
            // A null posting id becomes an empty string, matching the property's default.
            kontenblatt.m_BuchungsId = rwKontenblatt.m_BuchungsId ?? string.Empty;
            // Free field n of the posting goes to BU_FREIESFELDn, for n from 1 to 20.
            kontenblatt.BU_FREIESFELD1 = rwKontenblatt.get_m_FreiesFeld(1);
            kontenblatt.BU_FREIESFELD2 = rwKontenblatt.get_m_FreiesFeld(2);
            kontenblatt.BU_FREIESFELD3 = rwKontenblatt.get_m_FreiesFeld(3);
            kontenblatt.BU_FREIESFELD4 = rwKontenblatt.get_m_FreiesFeld(4);
            kontenblatt.BU_FREIESFELD5 = rwKontenblatt.get_m_FreiesFeld(5);
            kontenblatt.BU_FREIESFELD6 = rwKontenblatt.get_m_FreiesFeld(6);
            kontenblatt.BU_FREIESFELD7 = rwKontenblatt.get_m_FreiesFeld(7);
            kontenblatt.BU_FREIESFELD8 = rwKontenblatt.get_m_FreiesFeld(8);
            kontenblatt.BU_FREIESFELD9 = rwKontenblatt.get_m_FreiesFeld(9);
            kontenblatt.BU_FREIESFELD10 = rwKontenblatt.get_m_FreiesFeld(10);
            kontenblatt.BU_FREIESFELD11 = rwKontenblatt.get_m_FreiesFeld(11);
            kontenblatt.BU_FREIESFELD12 = rwKontenblatt.get_m_FreiesFeld(12);
            kontenblatt.BU_FREIESFELD13 = rwKontenblatt.get_m_FreiesFeld(13);
            kontenblatt.BU_FREIESFELD14 = rwKontenblatt.get_m_FreiesFeld(14);
            kontenblatt.BU_FREIESFELD15 = rwKontenblatt.get_m_FreiesFeld(15);
            kontenblatt.BU_FREIESFELD16 = rwKontenblatt.get_m_FreiesFeld(16);
            kontenblatt.BU_FREIESFELD17 = rwKontenblatt.get_m_FreiesFeld(17);
            kontenblatt.BU_FREIESFELD18 = rwKontenblatt.get_m_FreiesFeld(18);
            kontenblatt.BU_FREIESFELD19 = rwKontenblatt.get_m_FreiesFeld(19);
            kontenblatt.BU_FREIESFELD20 = rwKontenblatt.get_m_FreiesFeld(20);
        }
    }
}
