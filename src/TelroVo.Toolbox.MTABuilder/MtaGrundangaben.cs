/*
 * Builds the [Grundangaben] block for one booking entry as text and returns it rather than writing
 * it. Every field is a string that starts empty. The three GetMtaGrundangaben overloads fill a
 * subset of fields from a journal line (Buchung), an open item (OffenerPosten) or a signed balance
 * amount, then each calls SchreibeMtaObjekt to turn the fields into labelled lines. The journal
 * overload also works out debit and credit sides and reversal codes, and sets sub-account markers
 * through UnterkontenBestimmen and KennerUnterkontoGesellschafter. Fields are never cleared, so an
 * instance reused for a second entry keeps any value that the second call does not overwrite.
 */
using System;
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Funktion;

namespace TelroVo.Toolbox.MTABuilder
{
  public class MtaGrundangaben
  {
    /// <summary>
    /// EB selects type "0" in the balance overload; SH selects type "1".
    /// </summary>
    public enum EbTyp { EB = 0, SH = 1 };

    /// <summary>
    /// The label written for each field is fixed in SchreibeMtaObjekt and sometimes differs from
    /// the field name, for example the hyphen in the St-Schl and Haben-Fremd labels.
    /// </summary>
    public string plNr = "";
    public string plLfdNr = "";
    public string pbyTyp = "";
    public string pbyOpos = "";
    public string pbyHerkunft = "";
    public string pbyKreis = "";
    public string plNrBuchungskreis = "";
    public string pbyTransfer = "";
    public string pbHaben = "";
    public string pbyErfassung = "";
    public string pbyTeilsatz = "";
    public string pbyStorno = "";
    public string pcBetrag = "";
    public string pdtDatum_Beleg = "";
    public string pdtFibuLeistungsDatum = "";
    public string pdtDatum_Buchung_endg = "";
    public string pdtDatum_Buchung_vorl = "";
    public string plSkNr_Haben = "";
    public string psSkBez_Haben = "";
    public string plSkNr_Soll = "";
    public string psSkBez_Soll = "";
    public string psBeleg1 = "";
    public string plBeleg2 = "";
    public string psText = "";
    public string pdtBelegDatumStSchl = "";
    public string plStschlNr_Haben = "";
    public string plStschlNr_Soll = "";
    public string pbyStArt_Haben = "";
    public string pbyStArt_Soll = "";
    public string psUStIdent = "";
    public string psISO2Land_Soll = "";
    public string psISO2Land_Haben = "";
    public string psISO2Land_Skonto = "";
    public string pcBetragSkonto = "";
    public string plStschlNr_Skonto = "";
    public string pbyStArt_Skonto = "";
    public string plFremdStSchlArt_Soll = "";
    public string plFremdStSchlArt_Haben = "";
    public string plFremdStSchlArt_Skonto = "";
    public string plFremdStSchlNr_Soll = "";
    public string plFremdStSchlNr_Haben = "";
    public string plFremdStSchlNr_Skonto = "";
    public string pbOhneSteuerArt = "";
    public string plStSchlAutomatik = "";
    public string plTorderelStschlNr_Soll = "";
    public string plTorderelStschlNr_Haben = "";
    public string pcMenge1 = "";
    public string pcMenge2 = "";
    public string pcMenge3 = "";
    public string psKontoNrSollFremd = "";
    public string psKontoNrHabenFremd = "";
    public string plBruttoNetto = "";
    public string psGesFiBuEndNrSoll = "";
    public string psGesFiBuEndNrHaben = "";
    public string plUkArtSoll = "";
    public string plUkArtHaben = "";
    public string plFolBuNr = "";
    public string plAbwSKonto = "";
    public string psDevisenISO = "";
    public string pbyKursTyp = "";
    public string pvDevisenkursEUR = "";
    public string pvDevisenkursFremd = "";
    public string pcBasisBetrag = "";
    public string plKategorie = "";
    public string psFahrgestellnr = "";
    public string psVerkaeufer = "";
    public string psBusZusatzfeld1 = "";
    public string pcEuroBetrag = "";
    public string pcEuroBetragSteuerHaben = "";

    /// <summary>
    /// Fields are written in a fixed order. The label strings, not the field names, are the keys in
    /// the output, so renaming a field does not change the file.
    /// </summary>
    public string SchreibeMtaObjekt(int Einzug = 6)
    {
      string aus = "";
      aus += Static.AusgabeZeile(plNr, "plNr", Einzug, true, true);
      aus += Static.AusgabeZeile(plLfdNr, "plLfdNr", Einzug, true, true);
      // pbyTyp and plNrBuchungskreis are the only fields passed false as the fourth argument.
      aus += Static.AusgabeZeile(pbyTyp, "pbyTyp", Einzug, false, true);
      aus += Static.AusgabeZeile(pbyOpos, "pbyOpos", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyHerkunft, "pbyHerkunft", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyKreis, "pbyKreis", Einzug, true, true);
      aus += Static.AusgabeZeile(plNrBuchungskreis, "plNrBuchungskreis", Einzug, false, true);
      aus += Static.AusgabeZeile(pbyTransfer, "pbyTransfer", Einzug, true, true);
      aus += Static.AusgabeZeile(pbHaben, "pbHaben", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyErfassung, "pbyErfassung", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyTeilsatz, "pbyTeilsatz", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyStorno, "pbyStorno", Einzug, true, true);
      aus += Static.AusgabeZeile(pcBetrag, "pcBetrag", Einzug, true, true);
      aus += Static.AusgabeZeile(pdtDatum_Beleg, "pdtDatum_Beleg", Einzug, true, true);
      aus += Static.AusgabeZeile(pdtFibuLeistungsDatum, "pdtFibuLeistungsDatum", Einzug, true, true);
      aus += Static.AusgabeZeile(pdtDatum_Buchung_endg, "pdtDatum_Buchung_endg", Einzug, true, true);
      aus += Static.AusgabeZeile(pdtDatum_Buchung_vorl, "pdtDatum_Buchung_vorl", Einzug, true, true);
      aus += Static.AusgabeZeile(plSkNr_Haben, "plSkNr_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(psSkBez_Haben, "psSkBez_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(plSkNr_Soll, "plSkNr_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(psSkBez_Soll, "psSkBez_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(psBeleg1, "psBeleg1", Einzug, true, true);
      aus += Static.AusgabeZeile(plBeleg2, "plBeleg2", Einzug, true, true);
      aus += Static.AusgabeZeile(psText, "psText", Einzug, true, true);
      aus += Static.AusgabeZeile(pdtBelegDatumStSchl, "pdtBelegDatumSt-Schl", Einzug, true, true);
      aus += Static.AusgabeZeile(plStschlNr_Haben, "plStschlNr_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(plStschlNr_Soll, "plStschlNr_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyStArt_Haben, "pbyStArt_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyStArt_Soll, "pbyStArt_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(psUStIdent, "psUStIdent", Einzug, true, true);
      aus += Static.AusgabeZeile(psISO2Land_Soll, "psISO2Land_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(psISO2Land_Haben, "psISO2Land_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(psISO2Land_Skonto, "psISO2Land_Skonto", Einzug, true, true);
      aus += Static.AusgabeZeile(pcBetragSkonto, "pcBetragSkonto", Einzug, true, true);
      aus += Static.AusgabeZeile(plStschlNr_Skonto, "plStschlNr_Skonto", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyStArt_Skonto, "pbyStArt_Skonto", Einzug, true, true);
      aus += Static.AusgabeZeile(plFremdStSchlArt_Soll, "plFremdSt-SchlArt_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(plFremdStSchlArt_Haben, "plFremdSt-SchlArt_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(plFremdStSchlArt_Skonto, "plFremdSt-SchlArt_Skonto", Einzug, true, true);
      aus += Static.AusgabeZeile(plFremdStSchlNr_Soll, "plFremdSt-SchlNr_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(plFremdStSchlNr_Haben, "plFremdSt-SchlNr_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(plFremdStSchlNr_Skonto, "plFremdSt-SchlNr_Skonto", Einzug, true, true);
      aus += Static.AusgabeZeile(pbOhneSteuerArt, "pbOhneSteuerArt", Einzug, true, true);
      aus += Static.AusgabeZeile(plStSchlAutomatik, "plStSchlAutomatik", Einzug, true, true);
      aus += Static.AusgabeZeile(plTorderelStschlNr_Soll, "plTorderelStschlNr_Soll", Einzug, true, true);
      aus += Static.AusgabeZeile(plTorderelStschlNr_Haben, "plTorderelStschlNr_Haben", Einzug, true, true);
      aus += Static.AusgabeZeile(pcMenge1, "pcMenge1", Einzug, true, true);
      aus += Static.AusgabeZeile(pcMenge2, "pcMenge2", Einzug, true, true);
      aus += Static.AusgabeZeile(pcMenge3, "pcMenge3", Einzug, true, true);
      aus += Static.AusgabeZeile(psKontoNrSollFremd, "psKontoNrSollFremd", Einzug, true, true);
      aus += Static.AusgabeZeile(psKontoNrHabenFremd, "psKontoNrHaben-Fremd", Einzug, true, true);
      aus += Static.AusgabeZeile(plBruttoNetto, "plBruttoNetto", Einzug, true, true);
      aus += Static.AusgabeZeile(psGesFiBuEndNrSoll, "psGesFiBuEndNrSoll", Einzug, true, true);
      aus += Static.AusgabeZeile(psGesFiBuEndNrHaben, "psGesFiBuEndNrHaben", Einzug, true, true);
      aus += Static.AusgabeZeile(plUkArtSoll, "plUkArtSoll", Einzug, true, true);
      aus += Static.AusgabeZeile(plUkArtHaben, "plUkArtHaben", Einzug, true, true);
      aus += Static.AusgabeZeile(plFolBuNr, "plFolBuNr", Einzug, true, true);
      aus += Static.AusgabeZeile(plAbwSKonto, "plAbwSKonto", Einzug, true, true);
      aus += Static.AusgabeZeile(psDevisenISO, "psDevisenISO", Einzug, true, true);
      aus += Static.AusgabeZeile(pbyKursTyp, "pbyKursTyp", Einzug, true, true);
      aus += Static.AusgabeZeile(pvDevisenkursEUR, "pvDevisenkursEUR", Einzug, true, true);
      aus += Static.AusgabeZeile(pvDevisenkursFremd, "pvDevisenkursFremd", Einzug, true, true);
      aus += Static.AusgabeZeile(pcBasisBetrag, "pcBasisBetrag", Einzug, true, true);
      aus += Static.AusgabeZeile(plKategorie, "plKategorie", Einzug, true, true);
      aus += Static.AusgabeZeile(psFahrgestellnr, "psFahrgestellnr", Einzug, true, true);
      aus += Static.AusgabeZeile(psVerkaeufer, "psVerkaeufer", Einzug, true, true);
      aus += Static.AusgabeZeile(psBusZusatzfeld1, "psBusZusatzfeld1", Einzug, true, true);
      aus += Static.AusgabeZeile(pcEuroBetrag, "pcEuroBetrag", Einzug, true, true);
      aus += Static.AusgabeZeile(pcEuroBetragSteuerHaben, "pcEuroBetragSteuerHaben", Einzug, true, true);

      // The header and [END] are added only when some field produced text; otherwise the caller
      // gets an empty string.
      if (aus.Length > 0)
      {
        aus = Static.Einzug(Einzug) + "[Grundangaben]" + aus;
        aus += "\r\n" + Static.Einzug(Einzug) + "[END]";
        return aus;
      }
      else return "";
    }

    /// <summary>
    /// Maps one journal line to the block. The sign of BETRAG decides the sides. A negative amount
    /// swaps KONTO and GEGENKONTO and leaves pbHaben "False"; a non-negative one keeps them and
    /// sets pbHaben to "True". Example: KONTO 1200, GEGENKONTO 8400, BETRAG -100 gives Soll 8400,
    /// Haben 1200, pbHaben "False" and pcBetrag "-100", because the amount keeps its sign here.
    /// </summary>
    public string GetMtaGrundangaben(Buchung Einzelbuchung, BkUmleiten BkUmleitung, List<Sachkonto> ListeSachkonto, string KennerTeilbuchung, int LfdNrTeilbuchung, int Einzug, String provider)
    {
      bool haben = false;
      string Konto;
      string Gegenkonto;
      double Betrag = 0;

      // Applies only to three fixed provider names: the first is compared case-insensitively, the
      // other two exactly.
      if (provider.ToLower().Equals("vectronkasse") || provider.Equals("Vectron Kassensystem") || provider.Equals("bluepos"))
        plStSchlAutomatik = "1";

      bool HabenSatz;
      if (Einzelbuchung.BETRAG < 0)
      {
        HabenSatz = true;
      }
      else
      {
        HabenSatz = false;
      }

      // A reference of at least two characters marks the entry as a part: plNr takes the reference
      // and plLfdNr the part number. An empty reference leaves all three fields unchanged.
      if (KennerTeilbuchung.Length > 1)
      {
        pbyTeilsatz = "1";
        plNr = KennerTeilbuchung;
        plLfdNr = LfdNrTeilbuchung.ToString();
      }

      // Any GeneralumkehrGU other than empty or "0" flips the side decision and sets reversal code
      // 2.
      if (!String.IsNullOrEmpty(Einzelbuchung.GeneralumkehrGU) && Einzelbuchung.GeneralumkehrGU != "0")
      {
        HabenSatz = !HabenSatz;
        pbyStorno = "2";
      }

      // BUCHUNGSSL "4" yields reversal code 4, or 8 when it combines with the reversal above.
      if (Einzelbuchung.BUCHUNGSSL == "4")
      {
        if (pbyStorno == "2")
        {
          pbyStorno = "8";
        }
        else
        {
          pbyStorno = "4";
        }
      }

      if (HabenSatz)
      {
        Konto = Einzelbuchung.GEGENKONTO;
        Gegenkonto = Einzelbuchung.KONTO;
        haben = false;
      }
      else
      {
        Konto = Einzelbuchung.KONTO;
        Gegenkonto = Einzelbuchung.GEGENKONTO;
        haben = true;
      }

      Betrag = Einzelbuchung.BETRAG;
      // Receives the unswapped KONTO and GEGENKONTO with their sub-accounts; the haben flag tells
      // it which of the two is on the debit side.
      UnterkontenBestimmen(ListeSachkonto, Einzelbuchung.KONTO, Einzelbuchung.UKONTO_KONTO, Einzelbuchung.GEGENKONTO, Einzelbuchung.UKONTO_GKONTO, Einzelbuchung.Beteiligtennummer, haben);
      pbHaben = haben ? "True" : "False";
      plSkNr_Soll = Konto;
      plSkNr_Haben = Gegenkonto;
      // Formatted with the current culture's defaults; a foreign-currency line overwrites this
      // value below.
      pcBetrag = Betrag.ToString();
      pbyTyp = "1";

      // The booking circle number is then passed through the redirection in BkUmleitung.
      plNrBuchungskreis = string.IsNullOrEmpty(Einzelbuchung.BUCHUNGSKREIS.ToString()) ? "" : Einzelbuchung.BUCHUNGSKREIS.ToString();
      plNrBuchungskreis = BkUmleitung.ErsetzeBk(plNrBuchungskreis);

      pdtDatum_Beleg = string.IsNullOrEmpty(Einzelbuchung.BELEGDATUM) ? "" : Einzelbuchung.BELEGDATUM;

      if (!String.IsNullOrEmpty(Einzelbuchung.BELEGNR))
      {
        // Document numbers are cut to 36 characters, the booking text to 255 and the extra field
        // to 40.
        if (Einzelbuchung.BELEGNR.Length > 36)
        {
          psBeleg1 = Einzelbuchung.BELEGNR.Substring(0, 36);
        }
        else
        {
          psBeleg1 = Einzelbuchung.BELEGNR;
        }
      }

      if (!String.IsNullOrEmpty(Einzelbuchung.BELEGNR2))
      {
        if (Einzelbuchung.BELEGNR2.Length > 36)
        {
          plBeleg2 = Einzelbuchung.BELEGNR2.Substring(0, 36);
        }
        else
        {
          plBeleg2 = Einzelbuchung.BELEGNR2;
        }
      }
      else if (!String.IsNullOrEmpty(psBeleg1))
      {
        // Without a second document number the first one is reused, so plBeleg2 stays empty only
        // when both numbers are empty; Beleg2Konform then applies to whichever value was chosen.
        plBeleg2 = psBeleg1;
      }

      plBeleg2 = Static.Beleg2Konform(plBeleg2);

      string BU = Static.HochkommaEntfernen(Einzelbuchung.BUCHUNGSTEXT);

      if (!String.IsNullOrEmpty(BU))
      {
        if (BU.Length > 255)
        {
          psText = BU.Substring(0, 255);
        }
        else
        {
          psText = BU;
        }
      }

      string buzusatzfeld1 = Static.HochkommaEntfernen(Einzelbuchung.BU_FREIESFELD1);

      if (!String.IsNullOrEmpty(buzusatzfeld1))
      {
        if (buzusatzfeld1.Length > 40)
        {
          psBusZusatzfeld1 = buzusatzfeld1.Substring(0, 40);
        }
        else
        {
          psBusZusatzfeld1 = buzusatzfeld1;
        }
      }

      // For any currency other than empty or EUR: rate type 3, the line's rate as the foreign rate
      // against a EUR rate of 1, and both the line amount and HWBETRAG written with exactly two
      // decimals.
      if (!String.IsNullOrEmpty(Einzelbuchung.WAEHRUNGSID) && (!Einzelbuchung.WAEHRUNGSID.Equals("EUR")))
      {
        pbyKursTyp = "3";
        psDevisenISO = Einzelbuchung.WAEHRUNGSID;
        pvDevisenkursFremd = Einzelbuchung.WKURS;
        pvDevisenkursEUR = "1";
        pcBetrag = Betrag.ToString("0.00");
        pcEuroBetrag = Einzelbuchung.HWBETRAG.ToString("0.00");
      }

      pdtFibuLeistungsDatum = string.IsNullOrEmpty(Einzelbuchung.LEISTUNGSDATUM) ? "" : Einzelbuchung.LEISTUNGSDATUM;

      return SchreibeMtaObjekt(Einzug);
    }

    /// <summary>
    /// An open item is booked by absolute amount. A negative BETRAG sets pbHaben, is negated and
    /// puts KONTO on the credit side, e.g. -50 gives pcBetrag "50", plSkNr_Haben = KONTO and
    /// plSkNr_Soll = GEGENKONTO. A non-negative amount puts KONTO on the debit side.
    /// </summary>
    public string GetMtaGrundangaben(OffenerPosten EinzelOpBuchung, int Einzug)
    {
      bool Haben = false;
      double Betrag = System.Convert.ToDouble(EinzelOpBuchung.BETRAG);

      if (Betrag < 0)
      {
        Haben = true;
        Betrag = -Betrag;
      }
      else
      {
        Haben = false;
      }

      pcBetrag = Betrag.ToString();

      pbHaben = Haben ? "True" : "False";
      if (Haben)
      {
        plSkNr_Haben = EinzelOpBuchung.KONTO;
        plSkNr_Soll = EinzelOpBuchung.GEGENKONTO.ToString();
      }
      else
      {
        plSkNr_Haben = EinzelOpBuchung.GEGENKONTO.ToString();
        plSkNr_Soll = EinzelOpBuchung.KONTO;
      }

      // Marks the entry as an open item (pbyOpos "2") of type 1.
      pbyOpos = "2";
      pbyTyp = "1";
      pdtDatum_Beleg = EinzelOpBuchung.BELEGDATUM;
      psBeleg1 = EinzelOpBuchung.BELEGNR;

      if (!String.IsNullOrEmpty(EinzelOpBuchung.BELEGNR2))
      {
        plBeleg2 = EinzelOpBuchung.BELEGNR2;
      }
      else if (!String.IsNullOrEmpty(psBeleg1))
      {
        plBeleg2 = psBeleg1;
      }

      plBeleg2 = Static.Beleg2Konform(plBeleg2);

      psText = EinzelOpBuchung.BUCHUNGSTEXT;

      return SchreibeMtaObjekt(Einzug);
    }

    /// <summary>
    /// Writes one side of a balance. A zero amount returns an empty string and sets no field. A
    /// negative amount fills the credit account and name, a positive one the debit account and
    /// name, and the absolute value becomes the amount. Example: -250.5 gives pcBetrag "250.5" on
    /// the credit side.
    /// </summary>
    public string GetMtaGrundangaben(EbTyp ebTyp, double Betrag, string DatumBeleg, string Konto, string Bezeichung, string Buchungskreis, string KennerTeilbuchung, int Einzug)
    {
      if (Betrag != 0)
      {
        pbyErfassung = "1";
        // The reference text goes straight into pbyTeilsatz, whereas the journal overload sets
        // "1".
        pbyTeilsatz = KennerTeilbuchung;
        pbyTyp = (ebTyp == EbTyp.EB) ? "0" : "1";
        pcBetrag = Math.Abs(Betrag).ToString();
        pdtDatum_Beleg = DatumBeleg;

        if (Betrag < 0)
        {
          plSkNr_Haben = Konto;
          psSkBez_Haben = Bezeichung;
        }
        else
        {
          plSkNr_Soll = Konto;
          psSkBez_Soll = Bezeichung;
        }
        plNrBuchungskreis = Buchungskreis;

        return SchreibeMtaObjekt(Einzug);
      }

      return "";
    }

    /// <summary>
    /// Sets the sub-account number and its kind for each side. KONTO's sub-account goes to the
    /// debit fields when haben is true (KONTO is then the debit account) and to the credit fields
    /// otherwise. GEGENKONTO's sub-account goes to the other side and is ignored when it is "0".
    /// Any exception is shown in a message box, and fields set before it keep their values.
    /// </summary>
    private void UnterkontenBestimmen(List<Sachkonto> ListeSachkonto, string Konto, string UKonto_Konto, string GKonto, string UK_GKonto, string Beteiligtennr, bool haben)
    {
      try
      {
        if ((!String.IsNullOrEmpty(UKonto_Konto)) && UKonto_Konto.Length > 0)
        {
          if (haben)
          {
            psGesFiBuEndNrSoll = UKonto_Konto;
            plUkArtSoll = KennerUnterkontoGesellschafter(Konto, UKonto_Konto, Beteiligtennr, ListeSachkonto);
          }
          else
          {
            psGesFiBuEndNrHaben = UKonto_Konto;
            plUkArtHaben = KennerUnterkontoGesellschafter(Konto, UKonto_Konto, Beteiligtennr, ListeSachkonto);
          }
        }

        if (!String.IsNullOrEmpty(UK_GKonto) && UK_GKonto != "0")
        {
          if (haben)
          {
            psGesFiBuEndNrHaben = UK_GKonto;
            plUkArtHaben = KennerUnterkontoGesellschafter(GKonto, UK_GKonto, Beteiligtennr, ListeSachkonto);
          }
          else
          {
            psGesFiBuEndNrSoll = UK_GKonto;
            plUkArtSoll = KennerUnterkontoGesellschafter(GKonto, UK_GKonto, Beteiligtennr, ListeSachkonto);
          }
        }
      }
      catch (Exception ex)
      {
        System.Windows.Forms.MessageBox.Show("Fehler beim Ermitteln der Unterkonten: " + ex.Message);
      }
    }

    /// <summary>
    /// Returns the sub-account kind: "2" for a sub-account longer than two characters; otherwise
    /// "1" when there is no Beteiligtennr; otherwise "2" if the account appears in ListSachkonto
    /// with KONTENART "10", else "1". Example: UKonto "12" with Beteiligtennr set and a matching
    /// KONTENART "10" entry gives "2".
    /// </summary>
    private string KennerUnterkontoGesellschafter(string Konto, string UKonto, string Beteiligtennr, List<Sachkonto> ListSachkonto)
    {
      try
      {
        if ((!String.IsNullOrEmpty(UKonto)) && UKonto.Length > 2)
        {
          return "2";
        }
        else if (String.IsNullOrEmpty(Beteiligtennr))
        {
          return "1";
        }

        foreach (Sachkonto EinzelSachkonto in ListSachkonto)
        {
          if (Konto == EinzelSachkonto.KONTO && EinzelSachkonto.KONTENART == "10")
          {
            return "2";
          }
        }

        return "1";
      }
      catch (Exception ex)
      {
        // On error the message is shown and an empty kind is returned.
        System.Windows.Forms.MessageBox.Show("Fehler beim Ermitteln KennerUnterkontoGesellschafter: " + ex.Message);
        return "";
      }
    }
  }
}
