/*
 * Two account records, Personenkonto and Sachkonto, each hold one master-data row, mostly as
 * strings, and widen their account numbers by a length factor taken from Faktoren or passed in.
 * Sachkonto_Nummern_Erweitern multiplies the stored KONTO itself, while the KontoNummernErweitern
 * methods rebuild KONTO from a passed number each time. The dialog helpers show WinForms message
 * boxes naming the current KONTO and turn the user's button into a result the caller branches on:
 * a DialogResult for number-range errors, or "OK" versus an empty string from ErrorResult.
 */
using System;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class Personenkonto
    {
        /// <summary>
        /// SATZART defaults to "K" for every new record.
        /// </summary>
        public string SATZART { get; set; } = "K";
        public string AltKonto { get; set; }
        public string KONTO { get; set; }
        public string TorderelKonto { get; set; }
        public string KURZBEZ { get; set; }
        public string VERDICHTKONTO { get; set; }
        public string STRASSE { get; set; }
        public string PLZ { get; set; }
        public string ORT { get; set; }
        public string LAND { get; set; }
        public string PLZPOSTFACH { get; set; }
        public string POSTFACH { get; set; }
        public string STEUERNUMMER { get; set; }
        public string USTID { get; set; }
        public string BLZ1 { get; set; }
        public string BANKKONTO1 { get; set; }
        public string IBAN1 { get; set; }
        public string SWIFT1 { get; set; }
        public string BLZ2 { get; set; }
        public string BANKKONTO2 { get; set; }
        public string IBAN2 { get; set; }
        public string SWIFT2 { get; set; }
        public long MANDANT { get; set; }
        public string BUCHUNGSDATUMTAG { get; set; }
        public string ANSPRECHPARTNER { get; set; }
        public string ABWIN1 { get; set; }
        public string ABWIN2 { get; set; }
        public string ABWIN3 { get; set; }
        public string ABWKTOINH_STRASSE_1 { get; set; }
        public string ABWKTOINH_STRASSE_2 { get; set; }
        public string ABWKTOINH_STRASSE_3 { get; set; }
        public string ABWKTOINH_PLZ_1 { get; set; }
        public string ABWKTOINH_PLZ_2 { get; set; }
        public string ABWKTOINH_PLZ_3 { get; set; }
        public string ABWKTOINH_ORT_1 { get; set; }
        public string ABWKTOINH_ORT_2 { get; set; }
        public string ABWKTOINH_ORT_3 { get; set; }
        public string ABWKTOINH_LAND_1 { get; set; }
        public string ABWKTOINH_LAND_2 { get; set; }
        public string ABWKTOINH_LAND_3 { get; set; }
        public string AdressArt { get; set; }
        public string AdressGueltigVon { get; set; }
        public string AdressGueltigBis { get; set; }
        public string AdressatNameNeutral { get; set; }
        public string Adresstyp { get; set; }
        public string ANREDE { get; set; }
        public bool Abgelehnt { get; set; }
        public string BEZEICHNUNG { get; set; }
        public string BEZEICHNUNG2 { get; set; }
        public string BEZEICHNUNG3 { get; set; }
        public string BANKNAME1 { get; set; }
        public string BANKNAME2 { get; set; }
        public string BLZ3 { get; set; }
        public string BANKKONTO3 { get; set; }
        public string BANKNAME3 { get; set; }
        public string BRANCHE { get; set; }
        public string BRIEFANREDE { get; set; }
        public string EuLand { get; set; }
        public string EMAIL { get; set; }
        public string FREIESFELD1 { get; set; }
        public string FREIESFELD19 { get; set; }
        public string FREIESFELD20 { get; set; }
        public string GRUSSFORMEL { get; set; }
        public string IBAN3 { get; set; }
        public string KREDITLIMIT { get; set; }
        public string KUNDENNUMMER { get; set; }
        public string LandIsoCode { get; set; }
        public string Landname { get; set; }
        public string MOBIL { get; set; }
        public int MAHNKONTO { get; set; }
        public string Nachname { get; set; }
        public string PersonenArt { get; set; }
        public string SWIFT3 { get; set; }
        public string SLKONTIERHILFE { get; set; }
        public string SPRACHSCHLUESSEL { get; set; }
        public string TELEFON1 { get; set; }
        public string TELEFON2 { get; set; }
        public string TELEFAX { get; set; }
        public string TypKonto { get; set; }
        public string UnternehmenGegestand { get; set; }
        public string Vorname { get; set; }
        public string WEBADRESSE { get; set; }
        public string WID_KONTO { get; set; }
        public string ZAHLUNGSART { get; set; }
        public Personenkonto()
        {
        }

        /// <summary>
        /// Shows an OK/Cancel warning that KONTO lies outside the number range for area Bereich and
        /// returns the button pressed. Such a box yields only OK or Cancel, and closing it counts
        /// as Cancel; the other cases keep the OK default.
        /// </summary>
        public DialogResult Error_Multiplizieren(string Bereich)
        {
            DialogResult einstellungenGesetzt = DialogResult.OK;
            switch (MessageBox.Show(Bereich + ": " + "Das Konto " + "\r\n\r\n" + KONTO + "\r\n\r\n" + "liegt außerhalb des vorgesehenen Nummernbereichs. Buchungen auf diesen Konten führen zu Differenzen bei der Übernahme. Passen Sie den Nummernbereich der Personenkonten per Doppelklick an oder erstellen Sie eine Umleitungstabelle." + "\r\n\r\nOK = Konto ignorieren und Fortfahren\r\n\r\nAbbrechen = Mit der nächsten Kategorie fortfahren", Bereich + " Kontenbereich Fehler bei Konto:  " + KONTO, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning))
            {
                case DialogResult.OK:
                    einstellungenGesetzt = DialogResult.OK;
                    break;
                case DialogResult.Cancel:
                    einstellungenGesetzt = DialogResult.Cancel;
                    break;
                case DialogResult.None:
                    break;
                case DialogResult.Abort:
                    break;
                case DialogResult.Retry:
                    break;
                case DialogResult.Ignore:
                    break;
                case DialogResult.Yes:
                    break;
                case DialogResult.No:
                    break;
            }

            return einstellungenGesetzt;
        }
        /// <summary>
        /// Shows the same dialog and returns its result the same way as Error_Multiplizieren.
        /// </summary>
        public DialogResult Error_Multiplizieren_Vor_Deb_Kred(string Bereich)
        {
            DialogResult einstellungenGesetzt = DialogResult.OK;
            switch (MessageBox.Show(Bereich + ": " + "Das Konto " + "\r\n\r\n" + KONTO + "\r\n\r\n" + "liegt außerhalb des vorgesehenen Nummernbereichs. Buchungen auf diesen Konten führen zu Differenzen bei der Übernahme. Passen Sie den Nummernbereich der Personenkonten per Doppelklick an oder erstellen Sie eine Umleitungstabelle." + "\r\n\r\nOK = Konto ignorieren und Fortfahren\r\n\r\nAbbrechen = Mit der nächsten Kategorie fortfahren", Bereich + " Kontenbereich Fehler bei Konto:  " + KONTO, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning))
            {
                case DialogResult.OK:
                    einstellungenGesetzt = DialogResult.OK;
                    break;
                case DialogResult.Cancel:
                    einstellungenGesetzt = DialogResult.Cancel;
                    break;
                case DialogResult.None:
                    break;
                case DialogResult.Abort:
                    break;
                case DialogResult.Retry:
                    break;
                case DialogResult.Ignore:
                    break;
                case DialogResult.Yes:
                    break;
                case DialogResult.No:
                    break;
            }

            return einstellungenGesetzt;
        }
        public void VerdichtungskontoErweitern(long Verdichtungskonto, Faktoren faktoren)
        {
            // Multiplies by Multiplikator_Sachkonten unless KrWechselAktiv is true, and keeps the
            // number otherwise. For example, 1200 with factor 10 gives "12000" without a chart
            // change and "1200" with one. The factor used is the general-ledger one, even for this
            // personal account.
            VERDICHTKONTO = Convert.ToString(!(faktoren.KrWechselAktiv == true) ? Verdichtungskonto * faktoren.Multiplikator_Sachkonten : Verdichtungskonto);
        }
        /// <summary>
        /// A personal account is always widened by the factor, as Saldo.KontoNummernErweiternSusaPersKto.
        /// </summary>
        public void KontoNummernErweitern(bool KrWechselAktiv, long BuKonto, long FaktorLaengePersonenkonten)
        {
            // For example, BuKonto 10001 with factor 10 gives "100010"; the KrWechselAktiv
            // parameter is not read.
            KONTO = Convert.ToString(BuKonto * FaktorLaengePersonenkonten);
        }
        /// <summary>
        /// Reports exception e for row i. It returns "OK" when the user chooses to continue with
        /// the next record, and "" for Cancel, which the message text offers as aborting the
        /// preparation.
        /// </summary>
        public object ErrorResult(Exception e, long i)
        {
            var errorresult = MessageBox.Show("Fehler bei Konto: " + KONTO + " in Zeile: " + i + "\r\n\r\n" + "Fehlermeldung:" + "\r\n" + e.Message + "\r\n\r\n" + "OK = Nächster Datensatz" + "\r\n\r\n" + "Abbrechen = Aufbereitung abbrechen", "Hinweis Personenkonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);
            return (DialogResult.OK == errorresult) ?  "OK" : "";
        }
    }
    public class Sachkonto
    {
        public string KONTO { get; set; }
        public string KURZBEZ { get; set; }
        public string BEZEICHNUNG { get; set; }
        public string KONTENART { get; set; }
        public bool WAEHRUNGKONTO { get; set; }
        public int WID_KONTO { get; set; }
        public long MANDANT { get; set; }
        /// <summary>
        /// TypKonto defaults to "S" and SATZART to "K" for each new record.
        /// </summary>
        public string TypKonto { get; set; } = "S";
        public string TorderelKonto { get; set; }
        public string BUCHUNGSDATUMTAG { get; set; }
        public string AltKonto { get; set; }
        public bool Abgelehnt { get; set; }
        public string SATZART { get; set; } = "K";
        /// <summary>
        /// Widens this instance's KONTO in place and returns the sachkonto argument; the number is
        /// kept only when both KrWechselAktiv and KrWechselStandard are true. For example, KONTO
        /// "4400" with Multiplikator_Sachkonten 10 becomes "44000", and a non-numeric KONTO throws
        /// FormatException from Convert.ToInt64. Because it reads KONTO itself, a second call
        /// multiplies again.
        /// </summary>
        public Sachkonto Sachkonto_Nummern_Erweitern(Sachkonto sachkonto, Faktoren faktoren)
        {
            if (faktoren.KrWechselAktiv == true)
            {
                if (faktoren.KrWechselStandard == true)
                {
                    KONTO = KONTO;
                }
                else
                {
                    KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
                }
            }
            else
            {
                KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
            }

            return sachkonto;
        }
        /// <summary>
        /// Sets KONTO from BuKonto: kept while a chart change is active, else widened by the
        /// factor, as Saldo.KontoNummernErweiternSusaSachKto.
        /// </summary>
        public void KontoNummernErweitern(bool KrWechselAktiv, long BuKonto, long FaktorLaengeSachkonten)
        {
            // For example, BuKonto 4400 with factor 10 gives "44000", or "4400" while
            // KrWechselAktiv is true.
            KONTO = Convert.ToString(KrWechselAktiv ? BuKonto : BuKonto * FaktorLaengeSachkonten);
        }
        /// <summary>
        /// Makes the same choice as Personenkonto.ErrorResult, under the title "Hinweis
        /// Kontenstamm" and with Environment.NewLine for line breaks.
        /// </summary>
        public object ErrorResult(Exception e, long i)
        {
            var errorresult = MessageBox.Show("Fehler bei Konto: " + KONTO + " in Zeile: " + i + Environment.NewLine + Environment.NewLine + "Fehlermeldung:" + Environment.NewLine + e.Message + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen", "Hinweis Kontenstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);
            return (DialogResult.OK == errorresult) ? "OK" : "";
        }
        public Sachkonto()
        {
        }
    }
}
