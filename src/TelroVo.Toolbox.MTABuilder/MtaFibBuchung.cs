/*
 * Writes the [FibBuchung] block of an MTA output: a header built from the public p-fields, then
 * one entry per record through MtaBuchungssatz, then an [END] line, all sent to
 * BuildMtaBuchung.SchreibeMtaDatei. Three entry points serve three kinds of input: journal lines
 * (sGetMtaFibBuchung), open items (sGetMtaOpBuchung) and account balances (sGetMtaVzBuchung). Each
 * one fills header fields from its first record, writes the header once, and closes the block only
 * if at least one record came in, so an empty list writes nothing. Balance output can span several
 * calls. A static flag shared by all instances records whether the header is already out, and the
 * TagTyp argument decides when the flag is reset and when [END] is written.
 */
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Funktion;

namespace TelroVo.Toolbox.MTABuilder
{
  public class MtaFibBuchung
  {
    /// <summary>
    /// Position of a sGetMtaVzBuchung call within one block: Start clears the shared header flag,
    /// End writes the closing [END], and Mitte does neither.
    /// </summary>
    public enum TagTyp { Start = 0, Mitte = 1, End = 2 };

    /// <summary>
    /// Header values written by SchreibeMtaObjekt; the sGet* methods overwrite some of them from
    /// the first record, and the rest keep whatever the caller assigned or stay empty.
    /// </summary>
    public string pbyMonat = "";
    public string pdtBuchzeitraum = "";
    public string plStrukturForm = "";
    public string pbAutoFolgebuchung = "";
    public string pbFolgebuchungUSt = "";
    public string pbFolgebuchungAllg = "";
    public string plBuchungsform = "";
    public string pbSkNeuohneAbfrage = "";

    /// <summary>
    /// Static, so every instance sees the same value: one instance's constructor or Start call
    /// changes what all the others see. True means the [FibBuchung] header for the current balance
    /// block has already been written.
    /// </summary>
    private static bool StartTagGeschrieben = false;

    /// <summary>
    /// Clears the shared header flag, so the next balance call writes a header.
    /// </summary>
    public MtaFibBuchung()
    {
      StartTagGeschrieben = false;
    }

    /// <summary>
    /// Passing true marks the header as already written, so sGetMtaVzBuchung skips it until a Start
    /// call clears the flag again.
    /// </summary>
    public MtaFibBuchung(bool OhneStartTag)
    {
      StartTagGeschrieben = OhneStartTag;
    }

    /// <summary>
    /// Builds the header text from the eight fields and writes it immediately; the block's [END]
    /// comes later from the calling sGet* method, after the entries.
    /// </summary>
    public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung, int Einzug = 2)
    {
      string aus = "";

      aus += Static.AusgabeZeile(pbyMonat, "pbyMonat", Einzug, true, true);
      aus += Static.AusgabeZeile(pdtBuchzeitraum, "pdtBuchzeitraum", Einzug, true, true);
      aus += Static.AusgabeZeile(plStrukturForm, "plStrukturForm", Einzug, true, true);
      aus += Static.AusgabeZeile(pbAutoFolgebuchung, "pbAutoFolgebuchung", Einzug, true, true);
      aus += Static.AusgabeZeile(pbFolgebuchungUSt, "pbFolgebuchungUSt", Einzug, true, true);
      aus += Static.AusgabeZeile(pbFolgebuchungAllg, "pbFolgebuchungAllg", Einzug, true, true);
      aus += Static.AusgabeZeile(plBuchungsform, "plBuchungsform", Einzug, true, true);
      aus += Static.AusgabeZeile(pbSkNeuohneAbfrage, "pbSkNeuohneAbfrage", Einzug, true, true);

      // The [FibBuchung] label is added only when at least one field produced text; otherwise the
      // empty string is still passed to SchreibeMtaDatei.
      if (aus.Length > 0)
      {
        aus = Static.Einzug(Einzug) + "[FibBuchung]" + aus;
      }

      buildMtaBuchung.SchreibeMtaDatei(aus);
    }

    /// <summary>
    /// Records must arrive grouped. A line whose GEGENKONTO is empty or "A" opens a split group and
    /// is not written itself. Following lines with the same SortNumber become numbered parts of
    /// that group, and any other line is written as a standalone entry.
    /// </summary>
    public void sGetMtaFibBuchung(BuildMtaBuchung buildMtaBuchung, System.Collections.Generic.List<Buchung> ListeBuchungen, System.Collections.Generic.List<Sachkonto> ListeSachkonto, System.DateTime buchzeitraum, int DokSBA, int Einzug)
    {
      bool erster = true;
      string AlteSortNumber = "";
      string OpRef = "";
      int ZindexOp = 0;
      int myZindex = 0;

      foreach (var Einzelbuchung in ListeBuchungen)
      {
        MtaBuchungssatz mtaBuchungssatz = new MtaBuchungssatz();

        if (erster)
        {
          plStrukturForm = "0";
          System.Globalization.CultureInfo CI = new System.Globalization.CultureInfo("de-DE");
          // de-DE short date format, day.month.year separated by dots.
          pdtBuchzeitraum = buchzeitraum.ToString("d", CI);
          // Fiscal months above 12 are all reported as 13, e.g. WjMonat 15 gives "13".
          pbyMonat = Einzelbuchung.WjMonat > 12 ? "13" : Einzelbuchung.WjMonat.ToString();
          erster = false;
          SchreibeMtaObjekt(buildMtaBuchung, Einzug);
        }

        if (string.IsNullOrEmpty(Einzelbuchung.GEGENKONTO) || Einzelbuchung.GEGENKONTO.Equals("A"))
        {
          AlteSortNumber = Einzelbuchung.SortNumber;
          myZindex++;
          // Group reference = today's date as six digits (yyMMdd) followed by the group counter of
          // this call, so the third group of a run ends in "3".
          OpRef = System.DateTime.Now.ToString("yyMMdd") + myZindex.ToString();
          // Parts of a group are numbered from 1 upward.
          ZindexOp = 1;
        }
        else if (AlteSortNumber == Einzelbuchung.SortNumber)
        {
          // Passes the group reference and the part number, then counts up for the next part of
          // the same group.
          mtaBuchungssatz.GetMtaBuchungssatz(buildMtaBuchung, Einzelbuchung, ListeSachkonto, OpRef, ZindexOp, DokSBA, Einzug + 2);
          ZindexOp++;
        }
        else
        {
          // A line outside any group gets no reference and part 0. It also ends the current group,
          // so a later line with the old SortNumber is not joined to it.
          mtaBuchungssatz.GetMtaBuchungssatz(buildMtaBuchung, Einzelbuchung, ListeSachkonto, "", 0, DokSBA, Einzug + 2);
          AlteSortNumber = "";
          OpRef = "";
        }
      }

      // erster is still true only when the list was empty; in that case neither the header nor
      // [END] is written.
      if (erster == false)
      {
        buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
      }
    }

    /// <summary>
    /// Open items need no grouping: each becomes one entry under a header with structure form and
    /// posting form both "2". WjMonat is written as given, without the cap at 13 used for journal
    /// lines.
    /// </summary>
    public void sGetMtaOpBuchung(BuildMtaBuchung buildMtaBuchung, System.Collections.Generic.List<OffenerPosten> ListeOpBuchungen, int WjMonat, System.DateTime buchzeitraum, int Einzug)
    {
      bool erster = true;

      foreach (var Einzelbuchung in ListeOpBuchungen)
      {
        MtaBuchungssatz mtaBuchungssatz = new MtaBuchungssatz();

        if (erster)
        {
          plStrukturForm = "2";
          plBuchungsform = "2";
          System.Globalization.CultureInfo CI = new System.Globalization.CultureInfo("de-DE");
          pdtBuchzeitraum = buchzeitraum.ToString("d", CI);
          pbyMonat = System.Convert.ToString(WjMonat);
          erster = false;
          SchreibeMtaObjekt(buildMtaBuchung, Einzug);
        }

        mtaBuchungssatz.GetMtaBuchungssatz(buildMtaBuchung, Einzelbuchung, Einzug + 2);
      }

      if (erster == false)
      {
        buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
      }
    }

    /// <summary>
    /// Writes one balance entry per account for fiscal month WjMonat. Month 0 and months 1 to 15
    /// pick the matching balance fields; any other month yields zero amounts.
    /// </summary>
    public void sGetMtaVzBuchung(BuildMtaBuchung buildMtaBuchung, System.Collections.Generic.List<Saldo> ListeVzBuchungen, int WjMonat, System.DateTime buchzeitraum, TagTyp tagTyp, int Einzug)
    {
      bool erster = true;

      DatenEinlesen datenEinlesen = new DatenEinlesen();

      foreach (var Einzelbuchung in ListeVzBuchungen)
      {
        MtaBuchungssatz mtaBuchungssatz = new MtaBuchungssatz();

        if (erster)
        {
          // Start begins a new block, so the shared flag is cleared and this call writes the
          // header.
          if (tagTyp == TagTyp.Start)
          {
            StartTagGeschrieben = false;
          }

          if (erster)
          {
            plStrukturForm = "1";
            System.Globalization.CultureInfo CI = new System.Globalization.CultureInfo("de-DE");
            if (WjMonat <= 12)
            {
              // Date = buchzeitraum plus one month minus one day, so a first-of-month value gives
              // the last day of that month; both branches compute it the same way.
              pdtBuchzeitraum = buchzeitraum.AddMonths(1).AddDays(-1).ToString("d", CI);
              // Month 0 (opening balances) is reported as month 1, and months above 12 as 12.
              pbyMonat = WjMonat == 0 ? "1" : System.Convert.ToString(WjMonat);
            }
            else
            {
              pdtBuchzeitraum = buchzeitraum.AddMonths(1).AddDays(-1).ToString("d", CI);
              pbyMonat = "12";
            }
            erster = false;
            // Mitte and End calls skip the header when an earlier call has already written it.
            if (!StartTagGeschrieben)
            {
              StartTagGeschrieben = true;
              SchreibeMtaObjekt(buildMtaBuchung, Einzug);
            }
          }
        }

        double Betrag = 0;
        double BetragProTeil = 0;
        // Defaults to SH; only month 0 switches it to EB.
        MtaGrundangaben.EbTyp ebTyp = MtaGrundangaben.EbTyp.SH;
        string Konto = datenEinlesen.OhneHochkomma(Einzelbuchung.KONTO, false);
        string Bezeichnung = datenEinlesen.OhneHochkomma(Einzelbuchung.BEZEICHNUNG, false);
        // Falls back to "0" when the text of BuKr is empty.
        string Bukr = string.IsNullOrEmpty(Einzelbuchung.BuKr.ToString()) ? "0" : Einzelbuchung.BuKr.ToString();

        switch (WjMonat)
        {
          case 0:
            Betrag = Einzelbuchung.EbSoll;
            // The credit value is passed negated as the second amount.
            BetragProTeil = -Einzelbuchung.EbHaben;
            ebTyp = MtaGrundangaben.EbTyp.EB;
            break;
          case 1:
            Betrag = Einzelbuchung.Soll01;
            BetragProTeil = -Einzelbuchung.Haben01;
            break;
          case 2:
            Betrag = Einzelbuchung.Soll02;
            BetragProTeil = -Einzelbuchung.Haben02;
            break;
          case 3:
            Betrag = Einzelbuchung.Soll03;
            BetragProTeil = -Einzelbuchung.Haben03;
            break;
          case 4:
            Betrag = Einzelbuchung.Soll04;
            BetragProTeil = -Einzelbuchung.Haben04;
            break;
          case 5:
            Betrag = Einzelbuchung.Soll05;
            BetragProTeil = -Einzelbuchung.Haben05;
            break;
          case 6:
            Betrag = Einzelbuchung.Soll06;
            BetragProTeil = -Einzelbuchung.Haben06;
            break;
          case 7:
            Betrag = Einzelbuchung.Soll07;
            BetragProTeil = -Einzelbuchung.Haben07;
            break;
          case 8:
            Betrag = Einzelbuchung.Soll08;
            BetragProTeil = -Einzelbuchung.Haben08;
            break;
          case 9:
            Betrag = Einzelbuchung.Soll09;
            BetragProTeil = -Einzelbuchung.Haben09;
            break;
          case 10:
            Betrag = Einzelbuchung.Soll10;
            BetragProTeil = -Einzelbuchung.Haben10;
            break;
          case 11:
            Betrag = Einzelbuchung.Soll11;
            BetragProTeil = -Einzelbuchung.Haben11;
            break;
          case 12:
            Betrag = Einzelbuchung.Soll12;
            BetragProTeil = -Einzelbuchung.Haben12;
            break;
          case 13:
            Betrag = Einzelbuchung.Soll13;
            BetragProTeil = -Einzelbuchung.Haben13;
            break;
          case 14:
            Betrag = Einzelbuchung.Soll14;
            BetragProTeil = -Einzelbuchung.Haben14;
            break;
          case 15:
            Betrag = Einzelbuchung.Soll15;
            BetragProTeil = -Einzelbuchung.Haben15;
            // For month 15, JvkzSoll and JvkZHaben replace the month-15 values only when every
            // monthly debit and credit field is zero.
            if ((Einzelbuchung.Soll01 == 0)
              && (Einzelbuchung.Soll02 == 0)
              && (Einzelbuchung.Soll03 == 0)
              && (Einzelbuchung.Soll04 == 0)
              && (Einzelbuchung.Soll05 == 0)
              && (Einzelbuchung.Soll06 == 0)
              && (Einzelbuchung.Soll07 == 0)
              && (Einzelbuchung.Soll08 == 0)
              && (Einzelbuchung.Soll09 == 0)
              && (Einzelbuchung.Soll10 == 0)
              && (Einzelbuchung.Soll11 == 0)
              && (Einzelbuchung.Soll12 == 0)
              && (Einzelbuchung.Soll13 == 0)
              && (Einzelbuchung.Soll14 == 0)
              && (Einzelbuchung.Soll15 == 0)
              && (Einzelbuchung.Haben01 == 0)
              && (Einzelbuchung.Haben02 == 0)
              && (Einzelbuchung.Haben03 == 0)
              && (Einzelbuchung.Haben04 == 0)
              && (Einzelbuchung.Haben05 == 0)
              && (Einzelbuchung.Haben06 == 0)
              && (Einzelbuchung.Haben07 == 0)
              && (Einzelbuchung.Haben08 == 0)
              && (Einzelbuchung.Haben09 == 0)
              && (Einzelbuchung.Haben10 == 0)
              && (Einzelbuchung.Haben11 == 0)
              && (Einzelbuchung.Haben12 == 0)
              && (Einzelbuchung.Haben13 == 0)
              && (Einzelbuchung.Haben14 == 0)
              && (Einzelbuchung.Haben15 == 0))
            {

              Betrag = Einzelbuchung.JvkzSoll;
              BetragProTeil = -Einzelbuchung.JvkZHaben;
            }
            break;
        }
        // Both amounts, the computed date and the Bukr text go to MtaBuchungssatz, with the entry
        // indented two steps deeper than the header.
        mtaBuchungssatz.GetMtaBuchungssatz(buildMtaBuchung, ebTyp, Betrag, BetragProTeil, pdtBuchzeitraum, Konto, Bezeichnung, Bukr, "", Einzug + 2);
      }
      // [END] is written only on an End call that had records of its own while a header is marked
      // as written; the flag is then cleared for the next block. An End call with an empty list
      // leaves the block open.
      if ((tagTyp == TagTyp.End) & StartTagGeschrieben & (erster == false))
      {
        buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
        StartTagGeschrieben = false;
      }
    }
  }
}
