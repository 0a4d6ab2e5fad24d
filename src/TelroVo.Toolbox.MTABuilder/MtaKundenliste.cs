/*
 * Carries only the tag name "Kundenliste" for the inherited MtaObjekt methods and adds no fields.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaKundenliste : MtaObjekt

    {

        public MtaKundenliste() : base("Kundenliste")
        {
            // leer
        }

    }
}
