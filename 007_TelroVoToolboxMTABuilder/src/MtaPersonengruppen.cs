using static TelroVo.Toolbox.Common.Parameter.StaticElements;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.DataHandling;

namespace TelroVo.Toolbox.MTABuilder
{
    /// <summary>
    /// Tag-only container "[Personengruppen]" with no fields of its own.
    /// </summary>
    public class MtaPersonengruppen : MtaObjekt
    {
        public MtaPersonengruppen() : base("Personengruppen")
        {
        }
    }
}
