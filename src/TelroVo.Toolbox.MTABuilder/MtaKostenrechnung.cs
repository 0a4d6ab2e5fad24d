/*
 * Builds the text block for a booking's cost accounting. Eight field lines come from the public
 * fields, followed by any cost-centre split blocks collected in a private string, all wrapped in a
 * [Kostenrechnung] header and an [END] line at the given indent. GetMtaKostenrechnung fills that
 * private string from a booking's KOST1 and KOST2 through MtaKostenstellenAufteilung and then
 * calls SchreibeMtaObjekt, so sub-blocks must be added before writing.
 */
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Funktion;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaKostenrechnung
    {
        public string plBuchNrKost = "";
        public string psKost1Nr = "";
        public string psKost2Nr = "";
        public string psKost3Nr = "";
        public string psBezeichnung1 = "";
        public string psBezeichnung2 = "";
        public string psBezeichnung3 = "";
        public string plKostenartNr = "";
        /// <summary>
        /// Holds already formatted sub-blocks separated by \r\n. It only grows, so reusing one
        /// instance for a second booking keeps the first booking's blocks and appends the new ones
        /// after them.
        /// </summary>
        private string SubObjekt_Kostenrechnung = "";

        public string AddSubObjekt_Kostenrechnung
        {
            get { return this.SubObjekt_Kostenrechnung; }
            // The setter appends instead of replacing. An empty value is ignored, the first value
            // is stored as is and later ones follow after \r\n, so "A" then "B" gives "A\r\nB".
            // The value must not be null, since its Length is read.
            set
            {
                if (value.Length > 0)
                {
                    if (this.SubObjekt_Kostenrechnung.Length > 0)
                    {
                        this.SubObjekt_Kostenrechnung = this.SubObjekt_Kostenrechnung + "\r\n" + value;
                    }
                    else
                    {
                        this.SubObjekt_Kostenrechnung = value;
                    }
                }
            }
        }

        #region SchreibeMtaObjekt
        public string SchreibeMtaObjekt(int Einzug = 6)
        {
            string x = "";

            x += Static.AusgabeZeile(plBuchNrKost, "plBuchNrKost", Einzug,true,true);
            x += Static.AusgabeZeile(psKost1Nr, "psKost1Nr", Einzug, true, true);
            x += Static.AusgabeZeile(psKost2Nr, "psKost2Nr", Einzug, true, true);
            x += Static.AusgabeZeile(psKost3Nr, "psKost3Nr", Einzug, true, true);
            x += Static.AusgabeZeile(psBezeichnung1, "psBezeichnung1", Einzug, true, true);
            x += Static.AusgabeZeile(psBezeichnung2, "psBezeichnung2", Einzug, true, true);
            x += Static.AusgabeZeile(psBezeichnung3, "psBezeichnung3", Einzug, true, true);
            x += Static.AusgabeZeile(plKostenartNr, "plKostenartNr", Einzug, true, true);

            // The sub-blocks count as content too, so a header and [END] are written even when all
            // eight field lines come back empty.
            if (this.SubObjekt_Kostenrechnung.Length > 0)
            { x = x + "\r\n" + this.SubObjekt_Kostenrechnung; }

            if (x.Length > 0)
            {
                x = Static.Einzug(Einzug) + "[Kostenrechnung]" + x;
                x = x + "\r\n" + Static.Einzug(Einzug) + "[END]";
                return x;
            }
            else
            {
                return "";
            }
        }
        #endregion

        public string GetMtaKostenrechnung(Common.Parameter.Buchung EinzelBuchung,
            KkUmleiten KkUmleiten,
            int Einzug)
        {
            // KOST1 goes in with circle "1" and KOST2 with circle "2", each two indent steps
            // deeper. With the default indent of 6 that gives 8, the default of
            // MtaKostenstellenAufteilung.
            if (!string.IsNullOrEmpty(EinzelBuchung.KOST1))
            {
                var Kzt = new MtaKostenstellenAufteilung();
                this.AddSubObjekt_Kostenrechnung = Kzt.GetMtaKostenstellenAufteilung(
                    EinzelBuchung.KOST1, "1", KkUmleiten, Einzug + 2);
            }
            if (!string.IsNullOrEmpty(EinzelBuchung.KOST2))
            {
                var Kzt = new MtaKostenstellenAufteilung();
                this.AddSubObjekt_Kostenrechnung = Kzt.GetMtaKostenstellenAufteilung(
                    EinzelBuchung.KOST2, "2", KkUmleiten, Einzug + 2);
            }
            return this.SchreibeMtaObjekt(Einzug);
        }

    }
}
