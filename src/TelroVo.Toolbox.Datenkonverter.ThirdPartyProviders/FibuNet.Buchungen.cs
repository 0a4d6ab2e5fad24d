/*
 * Reads a semicolon-separated booking export and turns each row into a Buchung, using the column
 * indexes in the import's Dict_Buchungen. The old account and contra account are mapped to new
 * account numbers. Rows are dropped when marked invalid, when they hit a skip account or when
 * their amount is zero. Rows whose account mapping comes back rejected go into the static
 * Liste_Hinweis_Konten_Buchungen list instead. The rows that remain are handed to
 * Buchungen_Einzeln_BSL4, unless an error result stops the import first.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders {
public partial class FibuNet : IThirdPartyProvider {
  void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
    List<Buchung> Liste_Buchung = new List<Buchung>();

    // Each element is one row already split at ";", read with the class's encoding field.
    List<string[]> array_split = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
    // Counts every row, including skipped ones, so ErrorResult gets the 1-based row position.
    int zaehler = 0;
    foreach (string[] s in array_split) {
      zaehler++;

      Buchung buchung = new Buchung();
      // One Unterkonto per row is shared by the Konto and Gegenkonto lookups below.
      Unterkonto unterkonto = new Unterkonto();

      try {
        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

        int index;
        // Only rows whose Valid column reads "false" (any case, quotes removed) are skipped; if
        // the column is not mapped, every row is kept.
        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Valid", out index) && s[index].Replace("\"", "").ToLower() == "false")
          continue;

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out index))
          buchung.Buchungssatznummer = s[index].Replace("\"", "");

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("TransaktionsNr", out index))
          buchung.SortNumber = s[index].Replace("\"", "");

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out index)) {
          buchung.BU_FREIESFELD10 = s[index].Replace("\"", "");
        }

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out index)) {
          buchung.AltKonto = s[index].Replace("\"", "");
          double d;
          // Normalises numeric text such as "01200" to "1200", so the skip check and the lookup
          // see the same form.
          if (double.TryParse(buchung.AltKonto, out d))
            buchung.AltKonto = d.ToString();

          bool skip_konto = false;
          // Numeric accounts are checked as integer strings, and any other text is checked
          // unchanged.
          if (double.TryParse(buchung.AltKonto, out d))
            skip_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
          else
            skip_konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

          if (skip_konto)
            continue;

          // If Kontonummer is not mapped, every row is skipped, because a booking cannot exist
          // without an account.
          buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
          if (buchung.Abgelehnt) {
            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
            continue;
          }
        }
        else
          continue;

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out index)) {
          buchung.AltGegenkonto = s[index].Replace("\"", "");
          // A contra account of "0" is replaced by the new chart's clearing account before
          // normalisation.
          if (buchung.AltGegenkonto == "0")
            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

          double d;
          if (double.TryParse(buchung.AltGegenkonto, out d))
            buchung.AltGegenkonto = d.ToString();

          bool skip_konto = false;
          if (double.TryParse(buchung.AltGegenkonto, out d))
            skip_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltGegenkonto).ToString());
          else
            skip_konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltGegenkonto);

          if (skip_konto)
            continue;

          buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
          if (buchung.Abgelehnt) {
            // Copies the rejected contra account into the Konto fields, so hint entries show the
            // problem account in the same place as Konto rejections.
            buchung.AltKonto = buchung.AltGegenkonto;
            buchung.KONTO = buchung.GEGENKONTO;
            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
            continue;
          }
        }

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out index)) {
          // Periode is a fiscal-year month; BuchungsMonat turns it into a date, and the calendar
          // month and year are read back from that date's short string.
          buchung.WjMonat = Convert.ToInt32(s[index].Replace("\"", string.Empty));

          buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
          buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
          buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
        }

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out index)) {
          buchung.BELEGDATUM = s[index].Replace("\"", "");
          // An unparseable date throws here and is handled by the catch below.
          buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
        }

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer1", out index))
          buchung.BELEGNR = s[index].Replace("\"", "");

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer2", out index))
          buchung.BELEGNR2 = s[index].Replace("\"", "");

        // An empty amount leaves the field at its current value, so a row may carry only a debit
        // or only a credit.
        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sollbetrag", out index) && !string.IsNullOrEmpty(s[index].Replace("\"", "")))
          buchung.BetragSoll = Math.Round(Convert.ToDouble(s[index].Replace("\"", "")), 2);

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Habenbetrag", out index) && !string.IsNullOrEmpty(s[index].Replace("\"", "")))
          buchung.BetragHaben = Math.Round(Convert.ToDouble(s[index].Replace("\"", "")), 2);

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHabenKennz", out index))
          buchung.BetragVorzeichen = s[index].Replace("\"", "");

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIdNr", out index)) {
          buchung.BUCH_USTID = s[index].Replace("\"", "");
        }

        // For example, Soll 100.00 and Haben 0 give 100, and Soll 0 with Haben 50 gives -50; a net
        // zero drops the row.
        buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
        if (buchung.BETRAG == 0)
          continue;

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchtext", out index))
          buchung.BUCHUNGSTEXT = s[index].Replace("\"", "").Replace(";", "-");

        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Anfangsbestand", out index))
          buchung.KennungEB = s[index].Replace("\"", "");

        // For example, transaction "17" and booking "5" become "17_5".
        buchung.SortNumber = $"{buchung.SortNumber}_{buchung.Buchungssatznummer}";
        // Non-integer account text throws here and goes to the catch.
        buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
        buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

        // A booking on any of the three Saldovortrag accounts, on either side, gets key 7 and
        // copies its amount to BetragSaldovortrag; all other bookings get key 4.
        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach) {
          buchung.BUCHUNGSSL = "7";
          buchung.BetragSaldovortrag = buchung.BETRAG;
        } else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb) {
          buchung.BUCHUNGSSL = "7";
          buchung.BetragSaldovortrag = buchung.BETRAG;
        } else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred) {
          buchung.BUCHUNGSSL = "7";
          buchung.BetragSaldovortrag = buchung.BETRAG;
        } else {
          buchung.BUCHUNGSSL = "4";
        }

        Liste_Buchung.Add(buchung);
      }
      catch (Exception ex) {
        // On "OK" the failing row is dropped and the import goes on; on any other result the
        // method returns and nothing is handed over.
        if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
          continue;

        return;
      }
    }
    array_split.Clear();
    thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(Liste_Buchung, faktoren);
  }
}
}
