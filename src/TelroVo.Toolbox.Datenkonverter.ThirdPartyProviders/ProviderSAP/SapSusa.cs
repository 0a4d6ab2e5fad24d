/*
 * Plain data record for the SAP provider; every property is publicly settable, and the class adds
 * no logic, defaults or validation.
 */
using System.Xml.Serialization;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ProviderSAP {
    public class SapSusa {
        public long Mandant { get; set; }
        public int Buchungskreis { get; set; }
        public long Wj { get; set; }
        public int Periode { get; set; }
        public long Konto { get; set; }
        /// <summary>
        /// Stays null unless it is set, since no default is assigned.
        /// </summary>
        public string Vorzeichen { get; set; }
        public double EbSoll { get; set; }
        public double EbHaben { get; set; }
        public double EbSaldo { get; set; }
        public double Saldoperiode { get; set; }
        public string Waehrung { get; set; }
    }

}
