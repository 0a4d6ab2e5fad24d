/*
 * Flattens one account's master data into a single delimited text row for export. The constructor
 * copies values from three sources: the GetGP object, the m_pPersonenKontoData record and the
 * account itself. It also takes the fiscal-year bounds from wj, turns flag integers into the text
 * Ja or Nein, and turns credit limits into two-decimal strings. HeaderPersonenkonto and
 * StringAusgabe then render the column names and one row of values, using the delimiter from
 * Faktoren. Both emit the same 74 columns in the same order, so a column added to one must be
 * added to the other at the same position. Many properties are filled by neither the constructor
 * nor the writer and keep their defaults.
 */
using Addison.Connect.AFibu;
using System;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Holds the export fields as public settable properties. The values set by the constructor are
    /// the ones StringAusgabe reads, and callers may overwrite any of them before the row is
    /// written.
    /// </summary>
    internal class IndvADD2513575_Choice_Personenkontenstamm
    {
        /// <summary>
        /// Requires non-null konto and wj, since both are dereferenced without a check. A null GP
        /// or a null personal-account record only leaves that block's properties at null, zero or
        /// false. mandantennummer is stored as is.
        /// </summary>
        public IndvADD2513575_Choice_Personenkontenstamm(RwFibuKonto konto, long mandantennummer, DateTime exportdatum,
            RwFibuWJ wj)
        {
            // Fetched once into locals, so each block tests for null a single time and then reads
            // many members from the same object.
            IAddGeschaeftspartner GP = konto.GetGP;
            RwPersKontoData Stamm = konto.m_pPersonenKontoData;

            // When GP is null, the second and third names, the salutation fields, the postbox
            // fields and LAND stay null, and StringAusgabe then writes empty fields for them.
            if (GP != null)
            {
                // Replace strips only the two-character sequence CR LF, so "Abt.\r\nEinkauf"
                // becomes "Abt.Einkauf", while a lone CR or LF stays in the value and still ends
                // up in the row. Replace is called on the value itself, so the value must not be
                // null here.
                this.BEZEICHNUNG2 = this.BEZEICHNUNG2 = GP.m_Name2.Replace("\r\n", "");
                this.BEZEICHNUNG3 = this.BEZEICHNUNG3 = GP.m_Name3.Replace("\r\n", "");
                this.ANREDE = GP.m_Anrede;
                this.BRIEFANREDE = GP.m_Briefanrede;
                this.GRUSSFORMEL = GP.m_Grussformel;
                this.PLZPOSTFACH = GP.m_PLZPostfach;
                this.PLZ_GROSS = GP.m_PLZGrossempf;
                this.POSTFACH = GP.m_Postfach;
                this.LAND = GP.m_Staat;
            }

            // Most contact, tax and bank fields come from the personal-account record. If it is
            // null, all of them stay null, SORTSL1 to SORTSL3 stay 0 and MISCHKONTO stays false.
            if (Stamm != null)
            {
                this.ANSPRECHPARTNER = Stamm.m_Ansprechpartner;
                this.STRASSE = Stamm.m_Strasse;
                this.ORT = Stamm.m_Ort;
                // The phone values are read at positions 1 and 2 only; position 0 is not exported.
                this.TELEFON1 = Stamm.m_Telefon[1];
                this.TELEFON2 = Stamm.m_Telefon[2];
                this.MOBIL = Stamm.m_Autotelefon;
                this.TELEFAX = Stamm.m_Fax;
                this.DFUE = Stamm.m_DFUE;
                this.EMAIL = Stamm.m_Email;
                this.WEBADRESSE = Stamm.m_Webadresse;
                this.USTID = Stamm.m_USTID;
                this.STEUERNUMMER = Stamm.m_Steuernummer;
                this.BRANCHE = Stamm.m_Branche;
                this.KUNDENNUMMER = Stamm.m_Kundennummer;
                this.BUCHUNGSTEXT = this.BUCHUNGSTEXT = Stamm.m_BuchungstextVorschlag.Replace("\r\n", "");
                this.PLZ = Stamm.m_PLZ;
                // Bank slots 1 through 6 map one-to-one onto BANKNAME, IBAN and SWIFT 1 through 6.
                // Slot 0 of each source is not read, and index 6 must be valid in each source or
                // the access throws.
                this.BANKNAME1 = Stamm.m_Bankname[1];
                this.IBAN1 = Stamm.m_IBAN[1];
                this.SWIFT1 = Stamm.m_SWIFT[1];
                this.BANKNAME2 = Stamm.m_Bankname[2];
                this.IBAN2 = Stamm.m_IBAN[2];
                this.SWIFT2 = Stamm.m_SWIFT[2];
                this.BANKNAME3 = Stamm.m_Bankname[3];
                this.IBAN3 = Stamm.m_IBAN[3];
                this.SWIFT3 = Stamm.m_SWIFT[3];
                this.BANKNAME4 = Stamm.m_Bankname[4];
                this.IBAN4 = Stamm.m_IBAN[4];
                this.SWIFT4 = Stamm.m_SWIFT[4];
                this.BANKNAME5 = Stamm.m_Bankname[5];
                this.IBAN5 = Stamm.m_IBAN[5];
                this.SWIFT5 = Stamm.m_SWIFT[5];
                this.BANKNAME6 = Stamm.m_Bankname[6];
                this.IBAN6 = Stamm.m_IBAN[6];
                this.SWIFT6 = Stamm.m_SWIFT[6];
                this.VERDICHTKONTO = Stamm.m_VerdichtungsKontp;
                this.ZAHLUNGSART = Stamm.m_Zahlungsart;

                // Only the exact value 1 counts as Ja; 0, 2 or a negative value all give Nein.
                if (Stamm.m_KontoMahnen == 1)
                {
                    this.MAHNKONTO = "Ja";
                }
                else
                {
                    this.MAHNKONTO = "Nein";
                }

                // Unlike the Ja/Nein flags, this stays a bool and is later written with
                // bool.ToString, so the Mischkonto column holds True or False.
                this.MISCHKONTO = Convert.ToBoolean(Stamm.m_MischKonto);
                // DIVERSES and SPRACHSCHLUESSEL store the ToString of the raw values, with no
                // Ja/Nein mapping.
                this.DIVERSES = Stamm.m_DiversesKonto.ToString();
                this.SPRACHSCHLUESSEL = Stamm.m_Sprachschluessel.ToString();
                // The sorting keys come from the record's own indexer at 1 to 3 and are kept as
                // integers.
                this.SORTSL1 = Stamm[1];
                this.SORTSL2 = Stamm[2];
                this.SORTSL3 = Stamm[3];
                this.STEUERSL = Stamm.m_Steuerschluessel;
                this.KONTIERHILFE = Stamm.m_Kontierungshilfe;
                this.FREIESFELD1 = Stamm.m_FreiesFeld1;
                this.FREIESFELD2 = Stamm.m_FreiesFeld2;
                this.FREIESFELD3 = Stamm.m_FreiesFeld3;
                this.FREIESFELD4 = Stamm.m_FreiesFeld4;
                this.FREIESFELD5 = Stamm.m_FreiesFeld5;
            }



            // The fields from here on come from the account itself and are filled whether or not
            // GP or the record were present.
            this.MANDANT = mandantennummer;
            // Convert.ToInt64 throws when the account number can't be turned into a long, so
            // construction fails for such an account rather than producing a row.
            this.KONTO = Convert.ToInt64(konto.m_KontoNr);
            // The name and short name get the same CR LF removal as the GP names. The short name
            // is later the one column wrapped in quotes.
            this.BEZEICHNUNG = konto.m_Name.Replace("\r\n", "");
            this.KURZBEZ = konto.m_Kurzbezeichnung.Replace("\r\n", "");
            this.VERSICHERUNGSNR = konto.m_VersicherungsNr;
            this.VERSICHERUNG = konto.m_NameVersicherer;
            this.VERBAND = konto.m_Verband;
            this.VERBANDSNR = konto.m_VerbandsNr;
            this.MITGLIEDSNR = konto.m_MitgliedsNr;

            // Ja is set only for exactly 1. The later ternary assignment to GESPERRT overwrites
            // this result.
            if (konto.m_Gesperrt == 1)
            {
                this.GESPERRT = "Ja";
            }
            else
            {
                this.GESPERRT = "Nein";
            }

            // A positive limit is formatted with two decimals in the current culture, so 1500.5
            // yields 1500,50 under a German culture and 1500.50 under the invariant one. Zero or a
            // negative limit yields the fixed text 0,00, with a comma whatever the culture.
            if (konto.m_Kreditlimit > 0)
            {
                this.KREDITLIMIT = konto.m_Kreditlimit.ToString("F2");
            }
            else
            {
                this.KREDITLIMIT = "0,00";
            }

            // The insured limit follows the same rule: -200 becomes 0,00, and 2500 becomes 2500,00
            // or 2500.00 depending on culture.
            if (konto.m_KreditlimitVersichert > 0)
            {
                this.KREDITLIMITVERSICHERT = konto.m_KreditlimitVersichert.ToString("F2");
            }
            else
            {
                this.KREDITLIMITVERSICHERT = "0,00";
            }

            // The cost-entry flags follow the other flags' rule: exactly 1 gives Ja, anything else
            // gives Nein.
            this.KOST1EiNGABE = konto.m_Kost1EingabePflicht == 1 ? "Ja" : "Nein";
            this.KOST2EINGABE = konto.m_Kost2EingabePflicht == 1 ? "Ja" : "Nein";
            // This overwrites the earlier GESPERRT assignment with the same result, so a change to
            // the locking rule takes effect only if made here.
            this.GESPERRT = konto.m_Gesperrt == 1 ? "Ja" : "Nein";
            this.HINWEIS = konto.m_Hinweis;
            // Exportdatum and the fiscal-year bounds are kept on the object but appear in neither
            // the header nor the row.
            this.Exportdatum = exportdatum;

            // wj is dereferenced here without a check, so a null fiscal year throws at this point,
            // after the other fields are already set.
            this.WirtschaftsjahrAnfang = wj.m_Beginn;
            this.WirtschaftsjahrEnde = wj.m_Ende;

        }

        /// <summary>
        /// Written first in each row; the header calls this column Mandant.
        /// </summary>
        public long MANDANT { get; set; }
        /// <summary>
        /// Holds the account number as a long, converted from m_KontoNr by the constructor.
        /// </summary>
        public long KONTO { get; set; }
        public string BEZEICHNUNG { get; set; }
        public string BEZEICHNUNG2 { get; set; }
        public string BEZEICHNUNG3 { get; set; }
        public string KURZBEZ { get; set; }
        /// <summary>
        /// KOSTENART is not set by the constructor and not written by StringAusgabe, so it keeps
        /// its default unless a caller assigns it.
        /// </summary>
        public int KOSTENART { get; set; }
        public string KOST1EiNGABE { get; set; }
        public string KOST2EINGABE { get; set; }
        public string STEUERSL { get; set; }
        public string DIVERSES { get; set; }
        /// <summary>
        /// The two fiscal-year STEUERSL properties are never assigned by the constructor. Only
        /// STEUERSL is assigned, and only it appears in the row, under the header SSL.
        /// </summary>
        public string STEUERSLBeginnWJ { get; set; }
        public string STEUERSLEndeWJ { get; set; }
        public string BUCHUNGSTEXT { get; set; }
        public string KONTOBEZ { get; set; }
        public string BRANCHE { get; set; }
        public string STRASSE { get; set; }
        public string LAND { get; set; }
        public string PLZ { get; set; }
        public string ORT { get; set; }
        public string ANSPRECHPARTNER { get; set; }
        public string POSTFACH { get; set; }
        public string PLZPOSTFACH { get; set; }
        public string PLZ_GROSS { get; set; }
        public string TELEFON1 { get; set; }
        public string TELEFON2 { get; set; }
        public string EMAIL { get; set; }
        public string WEBADRESSE { get; set; }
        public string MOBIL { get; set; }
        public string TELEFAX { get; set; }
        public string TELETEX { get; set; }
        public string BTX { get; set; }
        public string KURZW1 { get; set; }
        public string KURZW2 { get; set; }
        public string KURZW3 { get; set; }
        public string KURZW4 { get; set; }
        public string KURZW5 { get; set; }
        public string KURZW6 { get; set; }
        public string KURZW7 { get; set; }
        public string DFUE { get; set; }
        public string USTID { get; set; }
        public string ZAHLUNGSART { get; set; }
        /// <summary>
        /// The BLZ, BANKKONTO and BANKLOESCHEN properties are not set by the constructor, which
        /// fills only BANKNAME, IBAN and SWIFT for each slot.
        /// </summary>
        public string BLZ1 { get; set; }
        public string BANKKONTO1 { get; set; }
        public string BANKNAME1 { get; set; }
        public bool BANKLOESCHEN { get; set; }
        public string BLZ2 { get; set; }
        public string BANKKONTO2 { get; set; }
        public string BANKNAME2 { get; set; }
        public bool BANKLOESCHEN2 { get; set; }
        public string BLZ3 { get; set; }
        public string BANKKONTO3 { get; set; }
        public string BANKNAME3 { get; set; }
        public bool BANKLOESCHEN3 { get; set; }
        public string BLZ4 { get; set; }
        public string BANKKONTO4 { get; set; }
        public string BANKNAME4 { get; set; }
        public bool BANKLOESCHEN4 { get; set; }
        public string BLZ5 { get; set; }
        public string BANKKONTO5 { get; set; }
        public string BANKNAME5 { get; set; }
        public bool BANKLOESCHEN5 { get; set; }
        public string BLZ6 { get; set; }
        public string BANKKONTO6 { get; set; }
        public string BANKNAME6 { get; set; }
        public bool BANKLOESCHEN6 { get; set; }
        public bool CPDKONTO { get; set; }
        public int SORTSL1 { get; set; }
        public string SORTSL1BEZ { get; set; }
        public int SORTSL2 { get; set; }
        public string SORTSL2BEZ { get; set; }
        public int SORTSL3 { get; set; }
        public string SORTSL3BEZ { get; set; }
        public string VERDICHTKONTO { get; set; }
        /// <summary>
        /// Holds the text Ja or Nein rather than a bool, so the Mahnbar column reads the same way
        /// as the Gesperrt and Kost columns.
        /// </summary>
        public string MAHNKONTO { get; set; }
        /// <summary>
        /// Stays a bool, unlike the neighbouring flag texts, so its column prints True or False.
        /// </summary>
        public bool MISCHKONTO { get; set; }
        public string SPRACHSCHLUESSEL { get; set; }
        /// <summary>
        /// Kept as preformatted text, so the row writer outputs it unchanged. The constructor
        /// decides between the culture-formatted value and the fixed 0,00.
        /// </summary>
        public string KREDITLIMIT { get; set; }
        public string KREDITLIMITVERSICHERT { get; set; }
        public string VERSICHERUNGSNR { get; set; }
        public string VERSICHERUNG { get; set; }
        public string KUNDENNUMMER { get; set; }
        public string VERBANDSNR { get; set; }
        public string VERBAND { get; set; }
        public string MITGLIEDSNR { get; set; }
        public string FREIESFELD1 { get; set; }
        public string FREIESFELD2 { get; set; }
        public string FREIESFELD3 { get; set; }
        public string FREIESFELD4 { get; set; }
        public string FREIESFELD5 { get; set; }
        public string FREIESFELD6 { get; set; }
        public string FREIESFELD7 { get; set; }
        public string FREIESFELD8 { get; set; }
        public string FREIESFELD9 { get; set; }
        public string FREIESFELD10 { get; set; }
        public string FREIESFELD11 { get; set; }
        public string FREIESFELD12 { get; set; }
        public string FREIESFELD13 { get; set; }
        public string FREIESFELD14 { get; set; }
        public string FREIESFELD15 { get; set; }
        public string FREIESFELD16 { get; set; }
        public string FREIESFELD17 { get; set; }
        public string FREIESFELD18 { get; set; }
        public string FREIESFELD19 { get; set; }
        public string FREIESFELD20 { get; set; }
        public int WARNSTUFE { get; set; }
        public string HINWEIS { get; set; }
        /// <summary>
        /// Holds Ja or Nein, decided only by whether m_Gesperrt equals 1.
        /// </summary>
        public string GESPERRT { get; set; }
        public int ZAHLSL { get; set; }
        public string GRUSSFORMEL { get; set; }
        public string ANREDE { get; set; }
        public string BRIEFANREDE { get; set; }
        public int SKONTOTOLERANZ { get; set; }
        public string WID_KONTO { get; set; }
        public int MAHNKONDITION { get; set; }
        public bool ZUSATZDATENERFASSEN { get; set; }
        public int AZV_ZAHLUNGSART { get; set; }
        public string AZV_ISOLAND { get; set; }
        public string AZV_BIC { get; set; }
        public string AZV_IBAN_CHECK { get; set; }
        public string AZV_KONTONUMMER { get; set; }
        public string AZV_BANKNAME1 { get; set; }
        public string AZV_BANKNAME2 { get; set; }
        public string AZV_BANKSTRASSE { get; set; }
        public string AZV_BANKLAND { get; set; }
        public string AZV_BANKPLZ { get; set; }
        public string AZV_BANKORT { get; set; }
        public string AZV_BANKISOLAND { get; set; }
        public int AZV_ENTGELTREGELUNG { get; set; }
        public int AZV_WEISUNG1 { get; set; }
        public int AZV_WEISUNG2 { get; set; }
        public int AZV_WEISUNG3 { get; set; }
        public int AZV_WEISUNG4 { get; set; }
        public string AZV_ZUSATZINFO { get; set; }
        public string AZV_ORDERVERMERK { get; set; }
        public int SALDOVORTRAG { get; set; }
        public long VERBANDSREGULIERUNG { get; set; }
        public string IBAN1 { get; set; }
        public string IBAN2 { get; set; }
        public string IBAN3 { get; set; }
        public string IBAN4 { get; set; }
        public string IBAN5 { get; set; }
        public string IBAN6 { get; set; }
        public string SWIFT1 { get; set; }
        public string SWIFT2 { get; set; }
        public string SWIFT3 { get; set; }
        public string SWIFT4 { get; set; }
        public string SWIFT5 { get; set; }
        public string SWIFT6 { get; set; }
        /// <summary>
        /// The ABWIN and ABWKTOINH properties are not filled by the constructor and have no column
        /// in the row.
        /// </summary>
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
        public string ABWKTOINH_PLZPOSTFACH_1 { get; set; }
        public string ABWKTOINH_PLZPOSTFACH_2 { get; set; }
        public string ABWKTOINH_PLZPOSTFACH_3 { get; set; }
        public string ABWKTOINH_POSTFACH_1 { get; set; }
        public string ABWKTOINH_POSTFACH_2 { get; set; }
        public string ABWKTOINH_POSTFACH_3 { get; set; }
        public string ABWKTOINH_PLZGROSSEMPF_1 { get; set; }
        public string ABWKTOINH_PLZGROSSEMPF_2 { get; set; }
        public string ABWKTOINH_PLZGROSSEMPF_3 { get; set; }
        public string ABWKTOINH_LAND_1 { get; set; }
        public string ABWKTOINH_LAND_2 { get; set; }
        public string ABWKTOINH_LAND_3 { get; set; }
        public string ABWKTOINH_ANREDE_1 { get; set; }
        public string ABWKTOINH_ANREDE_2 { get; set; }
        public string ABWKTOINH_ANREDE_3 { get; set; }
        public string ABWKTOINH_BRIEFANREDE_1 { get; set; }
        public string ABWKTOINH_BRIEFANREDE_2 { get; set; }
        public string ABWKTOINH_BRIEFANREDE_3 { get; set; }
        public string ABWKTOINH_GRUSSFORMEL_1 { get; set; }
        public string ABWKTOINH_GRUSSFORMEL_2 { get; set; }
        public string ABWKTOINH_GRUSSFORMEL_3 { get; set; }
        public string ABWKTOINH_TELEFON_1 { get; set; }
        public string ABWKTOINH_TELEFON_2 { get; set; }
        public string ABWKTOINH_TELEFON_3 { get; set; }
        public string ABWKTOINH_FAX_1 { get; set; }
        public string ABWKTOINH_FAX_2 { get; set; }
        public string ABWKTOINH_FAX_3 { get; set; }
        public string ABWKTOINH_EMAIL_1 { get; set; }
        public string ABWKTOINH_EMAIL_2 { get; set; }
        public string ABWKTOINH_EMAIL_3 { get; set; }
        public string BUCHUNGSDATUM { get; set; }
        public string BUCHUNGSDATUMTAG { get; set; }
        public long VERRECHNUNGSKTOKUNDE { get; set; }
        public string STEUERNUMMER { get; set; }
        public string SACHKONTOKONTIERHILFE { get; set; }
        public string KONTIERHILFE { get; set; }
        public bool EINZELUEBERWPROOP { get; set; }

        /// <summary>
        /// These totals and the 14 SOLL, HABEN and SaldoBewegung values below are not computed
        /// here. They start at 0 and are not part of the row.
        /// </summary>
        public double AB { get; set; }
        public double SOLL { get; set; }
        public double HABEN { get; set; }
        public double SALDO { get; set; }

        public double SOLL01 { get; set; }
        public double SOLL02 { get; set; }
        public double SOLL03 { get; set; }
        public double SOLL04 { get; set; }
        public double SOLL05 { get; set; }
        public double SOLL06 { get; set; }
        public double SOLL07 { get; set; }
        public double SOLL08 { get; set; }
        public double SOLL09 { get; set; }
        public double SOLL10 { get; set; }
        public double SOLL11 { get; set; }
        public double SOLL12 { get; set; }
        public double SOLL13 { get; set; }
        public double SOLL14 { get; set; }

        public double HABEN01 { get; set; }
        public double HABEN02 { get; set; }
        public double HABEN03 { get; set; }
        public double HABEN04 { get; set; }
        public double HABEN05 { get; set; }
        public double HABEN06 { get; set; }
        public double HABEN07 { get; set; }
        public double HABEN08 { get; set; }
        public double HABEN09 { get; set; }
        public double HABEN10 { get; set; }
        public double HABEN11 { get; set; }
        public double HABEN12 { get; set; }
        public double HABEN13 { get; set; }
        public double HABEN14 { get; set; }

        public double SaldoBewegung01 { get; set; }
        public double SaldoBewegung02 { get; set; }
        public double SaldoBewegung03 { get; set; }
        public double SaldoBewegung04 { get; set; }
        public double SaldoBewegung05 { get; set; }
        public double SaldoBewegung06 { get; set; }
        public double SaldoBewegung07 { get; set; }
        public double SaldoBewegung08 { get; set; }
        public double SaldoBewegung09 { get; set; }
        public double SaldoBewegung10 { get; set; }
        public double SaldoBewegung11 { get; set; }
        public double SaldoBewegung12 { get; set; }
        public double SaldoBewegung13 { get; set; }
        public double SaldoBewegung14 { get; set; }

        /// <summary>
        /// Taken from the constructor arguments and output by neither HeaderPersonenkonto nor
        /// StringAusgabe.
        /// </summary>
        public DateTime Exportdatum { get; set; }
        public DateTime WirtschaftsjahrAnfang { get; set; }
        public DateTime WirtschaftsjahrEnde { get; set; }

        /// <summary>
        /// Returns the 74 column names joined by faktoren.Delimiter. Each name sits at the same
        /// position as its value in StringAusgabe, for example Name1 with BEZEICHNUNG, Kontierhilfe
        /// with KONTIERHILFE and SSL with STEUERSL. With a semicolon delimiter the result starts
        /// Mandant;Konto;Kurzbezeichnung;Name1 and ends FF4;FF5.
        /// </summary>
        public string HeaderPersonenkonto(Faktoren faktoren)
        {
            string header = "";
            // Read once into a local so every column uses the same delimiter. A null delimiter
            // concatenates as empty and runs all names together.
            string delimeter = faktoren.Delimiter;

            header += "Mandant" + delimeter;
            header += "Konto" + delimeter;
            header += "Kurzbezeichnung" + delimeter;
            header += "Name1" + delimeter;
            header += "Name2" + delimeter;
            header += "Name3" + delimeter;
            header += "Strasse" + delimeter;
            header += "Plz" + delimeter;
            header += "Ort" + delimeter;
            header += "Land" + delimeter;
            header += "Ansprechpartner" + delimeter;
            header += "Anrede" + delimeter;
            header += "Briefanrede" + delimeter;
            header += "Grussformel" + delimeter;
            header += "PlzPostfach" + delimeter;
            header += "Postfach" + delimeter;
            header += "PlzGross" + delimeter;
            header += "Branche" + delimeter;
            header += "Tel1" + delimeter;
            header += "Tel2" + delimeter;
            header += "Mobil" + delimeter;
            header += "Fax" + delimeter;
            header += "DFUE" + delimeter;
            header += "Email" + delimeter;
            header += "Url" + delimeter;
            header += "UstID" + delimeter;
            header += "Bank1" + delimeter;
            header += "Iban1" + delimeter;
            header += "Swift1" + delimeter;
            header += "Bank2" + delimeter;
            header += "Iban2" + delimeter;
            header += "Swift2" + delimeter;
            header += "Bank3" + delimeter;
            header += "Iban3" + delimeter;
            header += "Swift3" + delimeter;
            header += "Bank4" + delimeter;
            header += "Iban4" + delimeter;
            header += "Swift4" + delimeter;
            header += "Bank5" + delimeter;
            header += "Iban5" + delimeter;
            header += "Swift5" + delimeter;
            header += "Bank6" + delimeter;
            header += "Iban6" + delimeter;
            header += "Swift6" + delimeter;
            header += "Verdichtung" + delimeter;
            header += "Kontierhilfe" + delimeter;
            header += "SSL" + delimeter;
            header += "Buchungstext" + delimeter;
            header += "Steuernummer" + delimeter;
            header += "Zahlungsart" + delimeter;
            header += "Mahnbar" + delimeter;
            header += "Mischkonto" + delimeter;
            header += "Diverses" + delimeter;
            header += "Sprache" + delimeter;
            header += "Kundennummer" + delimeter;
            header += "Kreditlimit" + delimeter;
            header += "Vers.Nr." + delimeter;
            header += "Versicherung" + delimeter;
            header += "BetragVers." + delimeter;
            header += "SortierSL1" + delimeter;
            header += "SortierSL2" + delimeter;
            header += "SortierSL3" + delimeter;
            header += "Kost1Pflicht" + delimeter;
            header += "Kost2Pflicht" + delimeter;
            header += "VerbandNr" + delimeter;
            header += "Verband" + delimeter;
            header += "MitgliedsNr" + delimeter;
            header += "Gesperrt" + delimeter;
            header += "Hinweis-/Gesperrt-Text" + delimeter;
            header += "FF1" + delimeter;
            header += "FF2" + delimeter;
            header += "FF3" + delimeter;
            header += "FF4" + delimeter;
            // The last column takes no trailing delimiter, matching FREIESFELD5 at the end of the
            // data row.
            header += "FF5";

            return header;
        }

        /// <summary>
        /// Builds one data row in the same column order as HeaderPersonenkonto. The short name is
        /// enclosed in quotes, as in the open-item rows; other values are joined as they stand, so
        /// a value that holds the delimiter or a line break adds fields or rows to the output. Null
        /// strings come out as empty fields, because string concatenation treats null as empty.
        /// </summary>
        public string StringAusgabe(Faktoren faktoren)
        {
            string bodyString = "";
            string delimeter = faktoren.Delimiter;

            // Numbers use ToString in the current culture. With MANDANT 12, KONTO 10001, KURZBEZ
            // ABC and a semicolon delimiter, the row starts 12;10001;"ABC";.
            bodyString += MANDANT.ToString() + delimeter;
            bodyString += KONTO.ToString() + delimeter;
            // Any quote character inside KURZBEZ is written as is between the two added quotes.
            bodyString += "\"" + KURZBEZ + "\"" + delimeter;
            bodyString += BEZEICHNUNG + delimeter;
            bodyString += BEZEICHNUNG2 + delimeter;
            bodyString += BEZEICHNUNG3 + delimeter;
            bodyString += STRASSE + delimeter;
            bodyString += PLZ + delimeter;
            bodyString += ORT + delimeter;
            bodyString += LAND + delimeter;
            bodyString += ANSPRECHPARTNER + delimeter;
            bodyString += ANREDE + delimeter;
            bodyString += BRIEFANREDE + delimeter;
            bodyString += GRUSSFORMEL + delimeter;
            bodyString += PLZPOSTFACH + delimeter;
            bodyString += POSTFACH + delimeter;
            bodyString += PLZ_GROSS + delimeter;
            bodyString += BRANCHE + delimeter;
            bodyString += TELEFON1 + delimeter;
            bodyString += TELEFON2 + delimeter;
            bodyString += MOBIL + delimeter;
            bodyString += TELEFAX + delimeter;
            bodyString += DFUE + delimeter;
            bodyString += EMAIL + delimeter;
            bodyString += WEBADRESSE + delimeter;
            bodyString += USTID + delimeter;
            bodyString += BANKNAME1 + delimeter;
            bodyString += IBAN1 + delimeter;
            bodyString += SWIFT1 + delimeter;
            bodyString += BANKNAME2 + delimeter;
            bodyString += IBAN2 + delimeter;
            bodyString += SWIFT2 + delimeter;
            bodyString += BANKNAME3 + delimeter;
            bodyString += IBAN3 + delimeter;
            bodyString += SWIFT3 + delimeter;
            bodyString += BANKNAME4 + delimeter;
            bodyString += IBAN4 + delimeter;
            bodyString += SWIFT4 + delimeter;
            bodyString += BANKNAME5 + delimeter;
            bodyString += IBAN5 + delimeter;
            bodyString += SWIFT5 + delimeter;
            bodyString += BANKNAME6 + delimeter;
            bodyString += IBAN6 + delimeter;
            bodyString += SWIFT6 + delimeter;
            bodyString += VERDICHTKONTO + delimeter;
            bodyString += KONTIERHILFE + delimeter;
            bodyString += STEUERSL + delimeter;
            bodyString += BUCHUNGSTEXT + delimeter;
            bodyString += STEUERNUMMER + delimeter;
            bodyString += ZAHLUNGSART + delimeter;
            bodyString += MAHNKONTO + delimeter;
            // bool.ToString gives True or False here, not Ja or Nein.
            bodyString += MISCHKONTO.ToString() + delimeter;
            bodyString += DIVERSES + delimeter;
            bodyString += SPRACHSCHLUESSEL + delimeter;
            bodyString += KUNDENNUMMER + delimeter;
            // KREDITLIMIT and later KREDITLIMITVERSICHERT are already text, so the constructor's
            // formatting, not this method, fixes their decimal separator.
            bodyString += KREDITLIMIT + delimeter;
            bodyString += VERSICHERUNGSNR + delimeter;
            bodyString += VERSICHERUNG + delimeter;
            bodyString += KREDITLIMITVERSICHERT + delimeter;
            // The sorting keys are ints, so an account without personal-account data writes 0 here
            // rather than an empty field.
            bodyString += SORTSL1.ToString() + delimeter;
            bodyString += SORTSL2.ToString() + delimeter;
            bodyString += SORTSL3.ToString() + delimeter;
            bodyString += KOST1EiNGABE + delimeter;
            bodyString += KOST2EINGABE + delimeter;
            bodyString += VERBANDSNR + delimeter;
            bodyString += VERBAND + delimeter;
            bodyString += MITGLIEDSNR + delimeter;
            // GESPERRT and HINWEIS sit side by side, matching the header pair Gesperrt and
            // Hinweis-/Gesperrt-Text.
            bodyString += GESPERRT + delimeter;
            bodyString += HINWEIS + delimeter;
            bodyString += FREIESFELD1 + delimeter;
            bodyString += FREIESFELD2 + delimeter;
            bodyString += FREIESFELD3 + delimeter;
            bodyString += FREIESFELD4 + delimeter;
            // No trailing delimiter here, so the row has exactly as many fields as the header has
            // names, unless a value itself contains the delimiter.
            bodyString += FREIESFELD5;

            return bodyString;
        }


    }
}
