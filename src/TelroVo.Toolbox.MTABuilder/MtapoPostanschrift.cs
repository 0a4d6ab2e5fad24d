/*
 * Fixes MtaXAnschrift to the address type AnschriftTyp.poPostAnschrift; all other behaviour comes
 * from that base.
 */
namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoPostAnschrift : MtaXAnschrift
    {
        public MtapoPostAnschrift() : base(AnschriftTyp.poPostAnschrift)
        {
        }
    }
}
