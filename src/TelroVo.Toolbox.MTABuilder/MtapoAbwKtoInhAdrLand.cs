/*
 * Writes the country part of a differing account-holder address. The given country name goes into
 * psAbwKtoInhAdrLandName, while psAbwKtoInhAdrLaenderKuerzel is never set and stays empty.
 */
using System;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoAbwKtoInhAdrLand : MtaObjekt
    {
        private String psAbwKtoInhAdrLaenderKuerzel = "";
        private String psAbwKtoInhAdrLandName = "";

        public MtapoAbwKtoInhAdrLand() : base("poAbwKtoInhAdrLand")
        {
            
        }

        /// <summary>
        /// The default indent is 6. The collected lines are passed to SchreibeMta only when the
        /// text is non-empty.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, String Landname, int Einzug = 6, bool Komplett = true)
        {
            psAbwKtoInhAdrLandName = Static.HochkommaEntfernen(Landname);
            String Inhalt = SammleInhalt(Einzug);
            if (Inhalt.Length > 0)
            {
                SchreibeMta(buildMtaAusgabe, Inhalt, Einzug, Komplett);
            }
        }

        private String SammleInhalt(int Einzug)
        {
            return "" +
                Static.AusgabeZeile(psAbwKtoInhAdrLaenderKuerzel, "psAbwKtoInhAdrLaenderKuerzel", Einzug, requiered: true) +
                Static.AusgabeZeile(psAbwKtoInhAdrLandName, "psAbwKtoInhAdrLandName", Einzug, requiered: true) +
                "";
        }
    }
}
