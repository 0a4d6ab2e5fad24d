/*
 * Writes one address of a Personenkonto. The enum value chosen in the constructor both names the
 * tag and decides which Personenkonto fields fill the postcode, street and town. If the record has
 * a country, the address is wrapped in explicit start and end tags with a nested MtapoLand block
 * between them; otherwise a single SchreibeMta call does the writing.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder

{
    public class MtaXAnschrift : MtaObjekt
    {
        public enum AnschriftTyp
        {
            poHausAnschrift,
            poPostAnschrift,
            poAnschrift,

        }

        private AnschriftTyp MyTyp;


        private string plAdrTyp = "";       //Mittelsgewinnung im Tabelle 90. 1=Beruf, 2=Privat
        private string psPLZ = "";
        private string psStrasse = "";
        private string psZusatz = "";
        private string psOrt = "";


        /// <summary>
        /// Convert.ToString on an enum yields its member name, so AnschriftTyp.poHausAnschrift
        /// gives the tag name "poHausAnschrift".
        /// </summary>
        public MtaXAnschrift(AnschriftTyp ATyp) : base(System.Convert.ToString(ATyp))
        {
            this.MyTyp = ATyp;
        }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto KuLie, int Einzug = 6, bool Komplett = true)
        {

            switch (this.MyTyp)
            {
                case AnschriftTyp.poHausAnschrift:
                    this.psPLZ = Static.HochkommaEntfernen(KuLie.PLZ);
                    this.psStrasse = Static.HochkommaEntfernen(KuLie.STRASSE);
                    this.psOrt = Static.HochkommaEntfernen(KuLie.ORT);
                    break;
                // A post address is filled only when POSTFACH is set. In that case the postbox
                // goes into psStrasse and PLZPOSTFACH into psPLZ, while poAnschrift falls to the
                // default case and sets nothing.
                case AnschriftTyp.poPostAnschrift:
                    if (!string.IsNullOrEmpty(KuLie.POSTFACH))
                    {
                        this.psPLZ = Static.HochkommaEntfernen(KuLie.PLZPOSTFACH);
                        this.psStrasse = Static.HochkommaEntfernen(KuLie.POSTFACH);
                        this.psOrt = Static.HochkommaEntfernen(KuLie.ORT);
                    }
                    break;
                default:
                    break;
            }


            string x = this.SammleInhalt(Einzug);
            if (x.Length > 0)
            {
                // Komplett applies only in the branch without a country. With a country, the
                // content goes to SchreibeMta with false and the start and end tags are written
                // here around it and the MtapoLand block.
                if (string.IsNullOrEmpty(KuLie.LAND))
                {
                    this.SchreibeMta(buildMtaAusgabe, x, Einzug, Komplett);
                }
                else
                {
                    this.SchreibeMtaStartTag(buildMtaAusgabe, Einzug);

                    this.SchreibeMta(buildMtaAusgabe, x, Einzug, false);

                    var poLand = new MtapoLand();
                    poLand.SchreibeMtaObjekt(buildMtaAusgabe,KuLie,Einzug + 2, true);

                    this.SchreibeMtaEndTag(buildMtaAusgabe, Einzug);
                }

            }
        }


        private string SammleInhalt(int Einzug)
        {
            string x = "";


            x += Static.AusgabeZeile(plAdrTyp, "plAdrTyp", Einzug, true, true);
            x += Static.AusgabeZeile(psPLZ, "psPLZ", Einzug, true, true);
            x += Static.AusgabeZeile(psStrasse, "psStrasse", Einzug, true, true);
            x += Static.AusgabeZeile(psZusatz, "psZusatz", Einzug, true, true);
            x += Static.AusgabeZeile(psOrt, "psOrt", Einzug, true, true);


            return x;
        }


    }
}
