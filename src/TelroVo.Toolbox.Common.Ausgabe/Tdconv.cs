using System.Text;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Common.Ausgabe
{
    /// <summary>
    /// Builds the parts of tdconv.cfg that Addison.DoExport puts around the fiscal-year blocks
    /// (dtb_wirtschaftsjahr.txt): the client header, the names of the free fields and the booking
    /// circles of the newest fiscal year. Lines are key=value, like the "1 WJ" block; the last
    /// line has no line break, since the caller writes each part as one line.
    /// </summary>
    public static class Tdconv
    {
        //---------------------------------------------------------------------
        // Kopf der tdconv.cfg: Mandant, Berater und Kontenlängen
        public static StringBuilder TdConvHeader(Faktoren faktoren)
        {
            StringBuilder Dateikopf = new StringBuilder();
            Dateikopf.Append("[TdConv]\r\n");
            Dateikopf.Append("Mandant=" + faktoren.Mandant_Nummer_Neu + "\r\n");
            Dateikopf.Append("MandantAlt=" + faktoren.Mandant_Nummer_Alt + "\r\n");
            Dateikopf.Append("Berater=" + faktoren.Beraternummer + "\r\n");
            Dateikopf.Append("Name=" + faktoren.Mandant_Name + "\r\n");
            Dateikopf.Append("Quellsystem=" + faktoren.ProviderName + "\r\n");
            Dateikopf.Append("KR=" + faktoren.Skr_TdConv + "\r\n");
            Dateikopf.Append("LaengeSachkonten=" + faktoren.Neu_Skr_Laenge_Sachkonten + "\r\n");
            Dateikopf.Append("LaengePersonenkonten=" + faktoren.Neu_Skr_Laenge_Personenkonten);
            return Dateikopf;
        }
        //---------------------------------------------------------------------
        // Bezeichnungen der freien Felder (Faktoren.FreieFelderWerte), leer wenn sie nicht übernommen werden
        public static StringBuilder TdConvFreieFelder(Faktoren faktoren)
        {
            StringBuilder Dateikopf = new StringBuilder();
            string[] Felder = { faktoren.Ff1, faktoren.Ff2, faktoren.Ff3, faktoren.Ff4, faktoren.Ff5 };
            for (int i = 0; i < Felder.Length; i++)
            {
                Dateikopf.Append("FreiesFeld" + (i + 1) + "=" + (faktoren.FreieFelderUebernehmen ? Felder[i] : string.Empty));
                if (i < Felder.Length - 1)
                {
                    Dateikopf.Append("\r\n");
                }
            }
            return Dateikopf;
        }
        //---------------------------------------------------------------------
        // Buchungskreise (Buchungskreis.listBuKrNeu) für das neueste Wirtschaftsjahr
        public static StringBuilder BuchungsKreise(Faktoren faktoren, int maxWJ)
        {
            StringBuilder Dateikopf = new StringBuilder();
            Dateikopf.Append("BK Wirtschaftsjahr=" + maxWJ);
            if (Buchungskreis.listBuKrNeu != null)
            {
                int i = 1;
                foreach (var item in Buchungskreis.listBuKrNeu)
                {
                    Dateikopf.Append("\r\n" + i + " BK Nummer=" + item.NummerNeu);
                    Dateikopf.Append("\r\n" + i + " BK NummerAlt=" + item.NummerAlt);
                    Dateikopf.Append("\r\n" + i + " BK Name=" + item.Name);
                    i++;
                }
            }
            return Dateikopf;
        }
        //---------------------------------------------------------------------
    }
}
