/*
 * Carries only the tag name "Mahnstammdaten" for the inherited MtaObjekt methods.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaMahnstammdaten : MtaObjekt
    {
        public MtaMahnstammdaten() : base("Mahnstammdaten")
        {
            // leer
        }

    }
}
