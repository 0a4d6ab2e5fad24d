/*
 * Carries only the tag name "Lieferantenliste" for the inherited MtaObjekt methods and adds no
 * fields.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaLieferantenliste : MtaObjekt

    {

        public MtaLieferantenliste() : base("Lieferantenliste")
        {
            // leer
        }



    }
}
