/*
 * Holds one account check as four strings: old account, new account, result and criterion.
 */
using System.Text.Json;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class Kontencheck
    {
        public string Konto_Alt { get; set; }
        public string Konto_Neu { get; set; }
        public string Ergebnis { get; set; }
        public string Kriterium { get; set; }
    }

}
