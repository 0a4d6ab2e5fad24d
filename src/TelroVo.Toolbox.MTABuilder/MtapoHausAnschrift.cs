/*
 * Address variant that passes AnschriftTyp.poHausAnschrift to the MtaXAnschrift base.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoHausAnschrift : MtaXAnschrift
    {
        public MtapoHausAnschrift()
                                : base(AnschriftTyp.poHausAnschrift)
        {

        }
    }
}
