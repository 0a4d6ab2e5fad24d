/*
 * Plain holder for one balance row. It stores the account as a double, the period both as a string
 * and as a year string plus a period number, several text attributes, and debit, credit and
 * carry-forward amounts, each in an Ew and an Fw variant.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    class TempSaldenliste
    {
        /// <summary>
        /// Konto is numeric here, not a string, so leading zeros in account numbers are not kept.
        /// </summary>
        public double Konto { get; set; }
        public string Periode { get; set; }
        public string PeriodeJahr { get; set; }
        public int PeriodePeriode { get; set; }
        public string Whrung { get; set; }
        public string Anlag { get; set; }
        public string Planung { get; set; }
        public string Kontotyp { get; set; }
        public string Mandant { get; set; }
        public string Journal { get; set; }
        public long Jahr { get; set; }
        public double SollEw { get; set; }
        public double SollFw { get; set; }
        public double HabenEw { get; set; }
        public double HabenFw { get; set; }
        public double SaldoVortragEw { get; set; }
        public double SaldoVortragFw { get; set; }
    }
}
