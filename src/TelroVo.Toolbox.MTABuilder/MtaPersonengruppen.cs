/*
 * An MtaObjekt named "Personengruppen" with no fields, usable only for its base start and end
 * tags.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaPersonengruppen : MtaObjekt
    {
        public MtaPersonengruppen() : base("Personengruppen")
        {
        }
    }
}
