/*
 * Contract for an export target: it exposes a column delimiter and export folder paths, and
 * DoExport receives every converted master, posting, balance and asset list in a single call.
 */
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Common.Ausgabe
{
    public interface IAusgabe
    {        
        /// <summary>
        /// Column separator that an implementation places between fields of the CSV rows it writes.
        /// </summary>
        string Dlm { get; }

        string Path_Export_Anlagenbuchhaltung { get; set; }

        string Path_Export_Finanzbuchhaltung { get; set; }

        string Path_TdConv { get; set; }        
        
        string WjExport { get; set; }

        /// <summary>
        /// In Akte, the path properties and WjExport are filled inside DoExport, so reading them is
        /// meaningful only after a call has run.
        /// </summary>
        void DoExport(
            Faktoren faktoren, 
            Kontenrahmen kontenrahmenAlt,
            List<Sachkonto> ListeStammSachkonten, 
            List<Unterkonto> ListeStammUnterkonten,
            List<Personenkonto> ListeStammDebitoren, 
            List<Personenkonto> ListeStammKreditoren,
            List<Buchung> ListeBuchung,
            List<Saldo> ListeSaldenDebitoren, 
            List<Saldo> ListeSaldenKreditoren,
            List<Saldo> ListeSaldenSachkonten,
            List<OffenerPosten> ListeOffenePosten,
            List<Wirtschaftsgut> ListeInventarStamm,
            List<Inventarentwicklung> ListeInventarentwicklung,
            List<InventarBewegung> ListeInventarbewegung,
            List<Investitionsabzugsbetrag> ListeInvestitionsabzugsbetrag,
            List<InvestitionsabzugsbetragInvZuordnung> ListeInvestitionsabzugsbetragInvZuordnung,
            List<InvAhkAbzInv> ListeAhkAbzInv,
            List<Mandantenstamm> ListeStammMandanten);
    }
}
