/*
 * Holds one account row as GetSalden fills it: type, number as text, name, opening balance, period
 * debit and credit, closing balance.
 */
namespace TelroVo.Toolbox.Saldenabgleich.AkteDALTETECSalden
{
    public class SaldoAkteDALTETEC
    {
        public int KTOART { get; set; }
        public string KONTO { get; set;}
        public string BEZEICHNUNG { get; set; }
        public double EbSaldo { get; set; }
        public double JvkzSoll { get; set; }
        public double JvkZHaben { get; set; }
        public double EndSaldo { get; set; }
    }
}
