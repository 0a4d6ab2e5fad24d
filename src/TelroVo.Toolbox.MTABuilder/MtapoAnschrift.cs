/*
 * An MtaXAnschrift fixed to poAnschrift, for which the switch fills no fields.
 */
namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoAnschrift : MtaXAnschrift
    {
        public MtapoAnschrift() : base(AnschriftTyp.poAnschrift)
        {
            // leer
        }

    }


}
