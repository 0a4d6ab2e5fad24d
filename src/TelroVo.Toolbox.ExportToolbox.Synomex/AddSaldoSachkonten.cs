/*
 * Reads the general ledger accounts of one client through the ADDISON COM objects and turns each
 * one into balance-list lines, one per account and booking-area pass. GetSaldenSachkonten walks
 * the accounts of the fiscal year found from JahrVon and switches the booking area on a shared
 * RwBuchungskreisTool. It reads opening, closing and per-period values into new AddSaldoSachkonten
 * items and keeps only items whose account reports HasBuchungen as 1. In direct mode each kept
 * item is appended at once to a delimited file, with AusgabeHeader giving the header of a new file
 * and AusgabeAddison the line; otherwise all items are returned to the caller. Both modes set
 * faktoren.AnzahlSaldenlisteSachkonten, and the header and line methods must list the same columns
 * in the same order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
  /// <summary>
  /// One line of the general ledger balance list: an account in one booking area, with opening
  /// and closing balance and debit and credit totals for up to 14 periods. The layout follows
  /// the debtor and creditor balance lists (SaldenlisteSachkonten table).
  /// </summary>
  public class AddSaldoSachkonten :  IDataItem
  {
    /// <summary>
    /// All values have private setters, so only code of this class fills them; GetSaldenSachkonten
    /// sets them on a fresh instance per pass, and amounts it does not set stay 0.
    /// </summary>
    public int Mandant {get; private set;}
    public string KONTO {get; private set;}
    public string BEZEICHNUNG {get; private set;}
    public int BUCHUNGSKREIS {get; private set;}
    /// <summary>
    /// EbSaldo, JvkzSoll, JvkZHaben and EndSaldo are read for faktoren.PeriodeBis and kept
    /// unrounded, unlike the per-period amounts.
    /// </summary>
    public double EbSaldo {get; private set;} = 0;
    public double JvkzSoll {get; private set;} = 0;
    public double JvkZHaben {get; private set;} = 0;
    public double EndSaldo {get; private set;} = 0;
    public string KontenArt { get; private set; }
    /// <summary>
    /// Soll01 to Haben14 hold the movement of each single period, rounded to two places; periods
    /// above faktoren.PeriodeBis keep 0, so with PeriodeBis 3 the columns Soll04 to Haben14 are all
    /// 0.
    /// </summary>
    public double Soll01 {get; private set;} =0;
    public double Haben01 {get; private set;} = 0;
    public double Soll02 {get; private set;} = 0;
    public double Haben02 {get; private set;} = 0;
    public double Soll03 {get; private set;} =0;
    public double Haben03 {get; private set;} = 0;
    public double Soll04 {get; private set;} = 0;
    public double Haben04 {get; private set;} = 0;
    public double Soll05 {get; private set;} =0;
    public double Haben05 {get; private set;} = 0;
    public double Soll06 {get; private set;} = 0;
    public double Haben06 {get; private set;} = 0;
    public double Soll07 {get; private set;} =0;
    public double Haben07 {get; private set;} = 0;
    public double Soll08 {get; private set;} = 0;
    public double Haben08 {get; private set;} = 0;
    public double Soll09 {get; private set;} =0;
    public double Haben09 {get; private set;} = 0;
    public double Soll10 {get; private set;} = 0;
    public double Haben10 {get; private set;} = 0;
    public double Soll11 {get; private set;} =0;
    public double Haben11 {get; private set;} = 0;
    public double Soll12 {get; private set;} = 0;
    public double Haben12 {get; private set;} = 0;
    public double Soll13 {get; private set;} =0;
    public double Haben13 {get; private set;} = 0;
    public double Soll14 {get; private set;} = 0;
    public double Haben14 {get; private set;} = 0;
   
    /// <summary>
    /// Builds the items for client faktoren.MandantNummer. With direct output off, the returned
    /// list holds every kept item; with direct output on, it comes back empty, because each item is
    /// written and the list cleared right after the item is added. An exception while writing is
    /// logged in steuerung.Exceptions and rethrown, so nothing is returned in that case.
    /// </summary>
    public List<IDataItem> GetSaldenSachkonten(
        Steuerung steuerung,
        Addison.Connect.ABasic.AddBOManager addBOManager,
        Faktoren faktoren)
    {
      List<IDataItem> list = new List<IDataItem>();
      Addison.Connect.ABasic.AddProject addProject;
      Addison.Connect.ABasic.IAddMandant addMandant;
      Addison.Connect.AFibu.AddFibuProjectImp fibuproject;
      Addison.Connect.AFibu.RwSachkonten sachkonten =
        new Addison.Connect.AFibu.RwSachkonten();
      Addison.Connect.AFibu.RwFibuKonto fibukonto = 
          new Addison.Connect.AFibu.RwFibuKonto();
      Addison.Connect.AFibu.RwFibuWJ wj = new Addison.Connect.AFibu.RwFibuWJ();
      // This tool is released and recreated for each account before its area passes, so the area
      // settings of one account never carry into the next.
      Addison.Connect.AFibu.RwBuchungskreisTool buchungskreistool = 
          new Addison.Connect.AFibu.RwBuchungskreisTool();
      addMandant = addBOManager[faktoren.MandantNummer];
      addProject = addMandant.GetFibuProject;
      string append = Faktoren.Zeitstempel;
      string appenddatei = ".csv";
      if(faktoren.OptExportTxt){appenddatei=".txt";}
      string outstr = String.Empty;
      // The file name is built once per call, so every direct append of this run goes to the same
      // file; with client 12, timestamp on and OptExportTxt set, it is
      // 12_Direkt_Saldenliste_Sachkonten_ followed by Faktoren.Zeitstempel and .txt.
      if(faktoren.OptTimestampYes)
      {outstr = faktoren.MandantNummer + "_Direkt_Saldenliste_Sachkonten"+"_"+ append + appenddatei;}
      else
      {outstr = faktoren.MandantNummer + "_Direkt_Saldenliste_Sachkonten"+ appenddatei;}        
      // Without a Fibu project for the client, nothing is read, the counter is left as it was and
      // the empty list is returned.
      if (addProject != null)
        {
          fibuproject = 
            new Addison.Connect.AFibu.AddFibuProjectImp();
            fibuproject.AttachMandantenNr((int)faktoren.MandantNummer);
            // The fiscal year is looked up by the month and year of JahrVon, as for the other
            // general ledger readers.
            wj = fibuproject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
            // Accounts are walked like a cursor: GetFirst, then GetNext until null. Both the skip
            // branch and the end of the loop body must call GetNext, or the loop would read the
            // same account forever.
            sachkonten = wj.m_Sachkonten;
            fibukonto = sachkonten.GetFirst;
            while (fibukonto != null)
            {
              // Skipping applies only when ChkSkipSaldenlisten is set, and it matches the account
              // number against the keys of steuerung.dictSkipkonten.
              if(faktoren.ChkSkipSaldenlisten)
              {
                // Skipped accounts release their COM object and go to the next account straight
                // away.
                if (steuerung.dictSkipkonten.ContainsKey(fibukonto.m_KontoNr))  {if (System.Runtime.InteropServices.Marshal.IsComObject(fibukonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(fibukonto); fibukonto = sachkonten.GetNext; continue;}
              }
              if (System.Runtime.InteropServices.Marshal.IsComObject(buchungskreistool)) System.Runtime.InteropServices.Marshal.ReleaseComObject(buchungskreistool);
              buchungskreistool = 
                new Addison.Connect.AFibu.RwBuchungskreisTool();
              // Runs BuKrSaldenliste + 1 passes, from 0 up to and including BuKrSaldenliste; a
              // value below 0 gives no pass and so no item for the account. With BuKrSaldenliste 2
              // the passes are 0, 1 and 2, so the account yields up to three items.
              for (int i = 0; i <= faktoren.BuKrSaldenliste; i++)
              {
                AddSaldoSachkonten item = new AddSaldoSachkonten();
                // Pass 0 leaves the fresh tool unchanged. A later pass i first calls
                // SetBuchungskreis with 0 for area i-1, the area that pass i-1 set with 1, and
                // then with 1 for area i; this order matters because the same tool object serves
                // all passes of the account.
                if (i!=0)
                {
                  buchungskreistool.SetBuchungskreis((i - 1), 0);
                    buchungskreistool.SetBuchungskreis(i, 1);
                }
                // The tool is handed to the account before any value is read in this pass, so the
                // reads below see this pass's area setting.
                fibukonto.SetBuchungskreis(buchungskreistool);
                item.BUCHUNGSKREIS = i;
                item.Mandant = faktoren.MandantNummer;//Muss dazu kommen im Export
                item.KONTO = fibukonto.m_KontoNr;
                item.BEZEICHNUNG = fibukonto.m_Kurzbezeichnung;
                // The reads for PeriodeBis and the rounded reads of the period blocks are separate
                // calls on the same account object.
                item.EbSaldo = Convert.ToDouble(fibukonto.get_m_AB(faktoren.PeriodeBis));
                item.JvkzSoll = Convert.ToDouble(fibukonto.get_m_SaldoSoll(faktoren.PeriodeBis));
                item.JvkZHaben = Convert.ToDouble(fibukonto.get_m_SaldoHaben(faktoren.PeriodeBis));
                item.EndSaldo = Convert.ToDouble(fibukonto[faktoren.PeriodeBis]);
                item.KontenArt = fibukonto.m_Kontenart;
                #region "periode"
                // The code treats get_m_SaldoSoll(p) and get_m_SaldoHaben(p) as running totals up
                // to period p: period 1 takes the total itself, and each later period takes its
                // rounded total minus the rounded total of the period before. Each block runs only
                // when its period is not above PeriodeBis.
                if (1 <= faktoren.PeriodeBis)
                {
                  item.Soll01 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(1)),2);
                  item.Haben01 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(1)),2);
                }
                if (2 <= faktoren.PeriodeBis)
                {
                  // Example: debit totals of 100.004 at period 1 and 250.006 at period 2 round to
                  // 100.00 and 250.01, so Soll02 is 150.01; both totals are rounded before the
                  // subtraction.
                  item.Soll02 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(2)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(1)),2);
                  item.Haben02 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(2)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(1)),2);
                }
                if (3 <= faktoren.PeriodeBis)
                {
                  item.Soll03 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(3)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(2)),2);
                  item.Haben03 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(3)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(2)),2);
                }
                if (4 <= faktoren.PeriodeBis)
                {
                  item.Soll04 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(4)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(3)),2);
                  item.Haben04 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(4)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(3)),2);
                }
                if (5 <= faktoren.PeriodeBis)
                {
                  item.Soll05 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(5)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(4)),2);
                  item.Haben05 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(5)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(4)),2);
                }
                if (6 <= faktoren.PeriodeBis)
                {
                  item.Soll06 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(6)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(5)),2);
                  item.Haben06 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(6)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(5)),2);
                }
                if (7 <= faktoren.PeriodeBis)
                {
                  item.Soll07 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(7)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(6)),2);
                  item.Haben07 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(7)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(6)),2);
                }
                if (8 <= faktoren.PeriodeBis)
                {
                  item.Soll08 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(8)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(7)),2);
                  item.Haben08 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(8)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(7)),2);
                }
                if (9 <= faktoren.PeriodeBis)
                {
                  item.Soll09 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(9)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(8)),2);
                  item.Haben09 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(9)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(8)),2);
                }
                if (10 <= faktoren.PeriodeBis)
                {
                  item.Soll10 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(10)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(9)),2);
                  item.Haben10 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(10)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(9)),2);
                }
                if (11 <= faktoren.PeriodeBis)
                {
                  item.Soll11 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(11)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(10)),2);
                  item.Haben11 =Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(11)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(10)),2);
                }
                if (12 <= faktoren.PeriodeBis)
                {
                  item.Soll12 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(12)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(11)),2);
                  item.Haben12 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(12)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(11)),2);
                }
                if (13 <= faktoren.PeriodeBis)
                {
                  item.Soll13 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(13)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(12)),2);
                  item.Haben13 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(13)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(12)),2);
                }
                if (14 <= faktoren.PeriodeBis)
                {
                  item.Soll14 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(14)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoSoll(13)),2);
                  item.Haben14 = Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(14)),2) - Math.Round(Convert.ToDouble(fibukonto.get_m_SaldoHaben(13)),2);
                }
                #endregion
                // If the account does not report HasBuchungen as 1 in this pass, the item is
                // dropped after all its values were read, so it reaches neither the list, the file
                // nor the counter.
                if (fibukonto.HasBuchungen == 1)
                {
                  list.Add(item);
                  //Export in Datei Direkt - Start
                  if (faktoren.OptDirektAusgabeJa)
                  {
                    // Output folder: PathExport, then the client number, then JahrVon and JahrBis
                    // as short date strings joined by a hyphen; the short date layout follows the
                    // current culture.
                    string pfadausgabe = System.IO.Path.Combine(faktoren.PathExport,faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-"+ faktoren.JahrBis.ToShortDateString());
                    if (!Directory.Exists(pfadausgabe))
                    {
                      Directory.CreateDirectory(pfadausgabe);
                    }
                    var textLinie = new List<string>();
                    // Here the list holds only the item added above, since it is cleared after
                    // every append; first serves only for the header, which takes nothing from the
                    // item and only the delimiter from faktoren.
                    var first = list.FirstOrDefault();
                    try
                    {
                      // A header is written only when the file does not exist yet, so a file gets
                      // one header, and a later run with the timestamp off appends to the existing
                      // file without another.
                      if(!File.Exists(System.IO.Path.Combine(pfadausgabe,outstr)))
                      {
                      textLinie.Add(first.AusgabeHeader(faktoren).ToString());
                      }
                      foreach (var listItem in list)
                      {
                        textLinie.Add(listItem.AusgabeAddison(faktoren).ToString());
                      }
                      // Encoding.Default depends on the runtime and the machine settings, so the
                      // bytes of non-ASCII text such as umlauts in BEZEICHNUNG can differ between
                      // systems.
                      File.AppendAllLines(System.IO.Path.Combine(pfadausgabe,outstr), textLinie.ToArray(), Encoding.Default);
                      // In direct mode the list is emptied after each append, so each line is
                      // written only once.
                      list.Clear();
                      textLinie.Clear();
                    }
                    catch (Exception ex)
                    {
                      // The error is logged with row and column 0, the source "Direkt OLE" and the
                      // class name, then rethrown unchanged, which ends this method for every
                      // remaining account.
                      steuerung.Exceptions.Add(new Helpers.Exceptions(faktoren.MandantNummer, 0, 0, ex.Message, "Direkt OLE", this.GetType().Name));
                      throw;
                    }
                    // A failed write throws before this, so the counter counts the lines written:
                    // one per account and area pass that had bookings.
                    faktoren.AnzahlSaldenlisteSachkonten += 1;
                  }
                  //Export in Datei Direkt - End
                }


              }
              if (System.Runtime.InteropServices.Marshal.IsComObject(fibukonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(fibukonto);
              fibukonto = sachkonten.GetNext;
            }
          //Export ALLE
          if (faktoren.OptDirektAusgabeNein)
          {
            // When all lines go out together, the counter is set to the number of kept items; in
            // direct mode it was counted up per written line instead, and the list is empty here.
            faktoren.AnzahlSaldenlisteSachkonten = list.Count;
          }
      }
        
      return list;
    }

    /// <summary>
    /// Returns a fixed name suffix for this export; the direct output in GetSaldenSachkonten builds
    /// its file name without calling this.
    /// </summary>
    public string ExportName()
    {
      return "_Saldenliste_Sachkonten";
    }

    /// <summary>
    /// Header of 41 columns: 11 account columns, 28 period columns, then fiscal year start and end.
    /// Every name, the last one included, is followed by faktoren.Delimiter, so the line ends with
    /// a delimiter; AusgabeAddison must keep this count and order.
    /// </summary>
    public string AusgabeHeader(Faktoren faktoren)
    {
      var sb = new StringBuilder();
      sb.Append("Mandant" + faktoren.Delimiter);
      sb.Append("Wirtschaftsjahr" + faktoren.Delimiter);
      sb.Append("Exportdatum" + faktoren.Delimiter);
      sb.Append("KONTO" + faktoren.Delimiter);
      sb.Append("BEZEICHNUNG" + faktoren.Delimiter);
      sb.Append("BUCHUNGSKREIS" + faktoren.Delimiter);
      sb.Append("EbSaldo" + faktoren.Delimiter);
      sb.Append("JvkzSoll" + faktoren.Delimiter);
      sb.Append("JvkZHaben" + faktoren.Delimiter);
      sb.Append("EndSaldo" + faktoren.Delimiter);
      sb.Append("KontenArt" + faktoren.Delimiter);
      sb.Append("Soll01" + faktoren.Delimiter);
      sb.Append("Haben01" + faktoren.Delimiter);
      sb.Append("Soll02" + faktoren.Delimiter);
      sb.Append("Haben02" + faktoren.Delimiter);
      sb.Append("Soll03" + faktoren.Delimiter);
      sb.Append("Haben03" + faktoren.Delimiter);
      sb.Append("Soll04" + faktoren.Delimiter);
      sb.Append("Haben04" + faktoren.Delimiter);
      sb.Append("Soll05" + faktoren.Delimiter);
      sb.Append("Haben05" + faktoren.Delimiter);
      sb.Append("Soll06" + faktoren.Delimiter);
      sb.Append("Haben06" + faktoren.Delimiter);
      sb.Append("Soll07" + faktoren.Delimiter);
      sb.Append("Haben07" + faktoren.Delimiter);
      sb.Append("Soll08" + faktoren.Delimiter);
      sb.Append("Haben08" + faktoren.Delimiter);
      sb.Append("Soll09" + faktoren.Delimiter);
      sb.Append("Haben09" + faktoren.Delimiter);
      sb.Append("Soll10" + faktoren.Delimiter);
      sb.Append("Haben10" + faktoren.Delimiter);
      sb.Append("Soll11" + faktoren.Delimiter);
      sb.Append("Haben11" + faktoren.Delimiter);
      sb.Append("Soll12" + faktoren.Delimiter);
      sb.Append("Haben12" + faktoren.Delimiter);
      sb.Append("Soll13" + faktoren.Delimiter);
      sb.Append("Haben13" + faktoren.Delimiter);
      sb.Append("Soll14" + faktoren.Delimiter);
      sb.Append("Haben14" + faktoren.Delimiter);
      sb.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
      sb.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

      return sb.ToString();
    }

    /// <summary>
    /// One data line in the same 41-column order as AusgabeHeader, with each value followed by
    /// faktoren.Delimiter. Numbers and dates are formatted with the current culture, so the decimal
    /// separator and the date layout follow the machine settings.
    /// </summary>
    public string AusgabeAddison(Faktoren faktoren)
    {
      var sb = new StringBuilder();
      sb.Append(String.Format("{0}{1}", Mandant, faktoren.Delimiter));//1
      // Column 2 joins JahrVon and JahrBis as short dates, while the last two columns write the
      // same values in the full default DateTime format, time included.
      sb.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);//2
      // The export date is taken when each line is formatted, so lines written during one run can
      // differ in this column.
      sb.Append(String.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));//3
      sb.Append(KONTO + faktoren.Delimiter);//4
      sb.Append(BEZEICHNUNG + faktoren.Delimiter);//5
      sb.Append(String.Format("{0}{1}", BUCHUNGSKREIS, faktoren.Delimiter));//6
      sb.Append(String.Format("{0}{1}", EbSaldo, faktoren.Delimiter));//7
      sb.Append(String.Format("{0}{1}", JvkzSoll, faktoren.Delimiter));//8
      sb.Append(String.Format("{0}{1}", JvkZHaben, faktoren.Delimiter));//9
      sb.Append(String.Format("{0}{1}", EndSaldo, faktoren.Delimiter));//10
      sb.Append(KontenArt + faktoren.Delimiter);//11
      sb.Append(String.Format("{0}{1}", Soll01, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben01, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll02, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben02, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll03, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben03, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll04, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben04, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll05, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben05, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll06, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben06, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll07, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben07, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll08, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben08, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll09, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben09, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll10, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben10, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll11, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben11, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll12, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben12, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll13, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben13, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Soll14, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", Haben14, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", faktoren.JahrVon, faktoren.Delimiter));
      sb.Append(String.Format("{0}{1}", faktoren.JahrBis, faktoren.Delimiter));
      return sb.ToString();
    }

  }
}
