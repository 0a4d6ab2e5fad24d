/*
 * Holds one client row as loaded by Factory_Akte.GetMandanten, keyed by Id and client number.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    public class Mandant
    {
        /// <summary>
        /// Person.id des Mandanten
        /// </summary>
        public int Id { get; set; }
        public int Nummer { get; set; }
        public string KurzName { get; set; }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public int IstAktiv { get; set; }
    }
}
