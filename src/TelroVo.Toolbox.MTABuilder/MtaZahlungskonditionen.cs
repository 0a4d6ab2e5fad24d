/*
 * Declares an MtaObjekt named "Zahlungskonditionen" whose base constructor gets no ID.
 */
namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaZahlungskonditionen : MtaObjekt
    {
        public MtaZahlungskonditionen() : base("Zahlungskonditionen") { }
    }
}
