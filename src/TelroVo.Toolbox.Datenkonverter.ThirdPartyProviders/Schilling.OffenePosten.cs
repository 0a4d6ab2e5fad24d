/*
 * Reads Schilling open-item export files, one record per line, and turns each line into an
 * OffenerPosten that is added both to a debtor or creditor list and to the shared
 * ListeOffenePosten of the given import object. Each line is first split on tabs with quote
 * handling. If that throws, it is split again with quotes treated as plain characters. The first
 * field is then cut at fixed character positions. Records whose net amount rounds to zero are
 * dropped, the account label is looked up in dictKontenbeschriftungen, and after reading the side
 * list is sorted by account and document date.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	internal partial class Schilling : IThirdPartyProvider
	{
    #region Enums

    #endregion
    #region Fields

    /// <summary>
    /// Keyed by the converted account number (KONTO, not AltKonto). When an account has no entry,
    /// the record's KURZBEZ ends up as an empty string.
    /// </summary>
    private Dictionary<string, string> dictKontenbeschriftungen = new Dictionary<string, string>();
		#endregion
    #region Constructors

    #endregion
    #region Properties

    public bool cbx_Aufbereitung_Enabled { get; set; } = true;
		/// <summary>
		/// Code page 1252 is used to decode both the debtor and the creditor file.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

		#endregion
    #region FeldPositionsProcedures

    /// <summary>
    /// Fills ListeOpDebitoren and ListeOffenePosten from the file at path, using the debtor
    /// offsetting account from faktoren. faktoren, kontenrahmen_Alt and the import object must not
    /// be null.
    /// </summary>
    private void OffenePostenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			using (var reader = new StreamReader(path, encoding))
			{
				var strLine = reader.ReadLine();
				long zeile = 0;

				// Reading stops at the end of the file or at the first empty line. Any records
				// after a blank line are not read.
				while (!string.IsNullOrEmpty(strLine))
				{
					// The counter rises for every line read, including zero-amount and failed
					// lines, so the number passed to ErrorResult is the line's position in the
					// file.
					zeile++;
					var osO = new OffenerPosten();

					string[] fields;

					StringReader stringReader;

					// If a line has an unbalanced quote, the quoted parse throws and the catch
					// parses the line again with quotes treated as ordinary text. An exception
					// from that second parse is not caught and leaves the method.
					try
					{
						stringReader = new StringReader(strLine);
						var TextFieldParser = new TextFieldParser(stringReader);
						TextFieldParser.Delimiters = new[] { "\t" };
						TextFieldParser.TextFieldType = FieldType.Delimited;
						TextFieldParser.HasFieldsEnclosedInQuotes = true;
						fields = TextFieldParser.ReadFields();
						TextFieldParser.Dispose();
						stringReader.Dispose();
						stringReader = null;
					}
					catch (Exception)
					{
						stringReader = new StringReader(strLine);
						var TextFieldParser = new TextFieldParser(stringReader);
						TextFieldParser.Delimiters = new[] { "\t" };
						TextFieldParser.TextFieldType = FieldType.Delimited;
						TextFieldParser.HasFieldsEnclosedInQuotes = false;
						fields = TextFieldParser.ReadFields();
						TextFieldParser.Dispose();
						stringReader.Dispose();
						stringReader = null;
					}

					try
					{

						// The booking date is today's date, formatted as the current culture's
						// short date.
						osO.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());

						osO.MANDANT = faktoren.Mandant_Nummer_Neu;

						// Only fields[0] is used: the whole record is expected in one field, cut
						// up by fixed character positions. The positions count after all double
						// quotes have been removed. A line shorter than a field's end makes
						// Substring throw, and the outer catch then shows the error and drops the
						// whole record.
						osO.AltKonto = fields[0].Replace(@"""", "").Substring(0, 8).TrimEnd();
						// If the converted account contains a dot, only the part before the first
						// dot is kept, for example "10000.00" becomes "10000". The following
						// Convert.ToInt64 throws on a non-numeric account, which lands in the
						// catch.
						osO.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(osO.AltKonto, faktoren.KrWechselAktiv);
						var altKontoSplit = osO.KONTO.Split('.'); //Wenn interne KR-Wechsel auf Personenkonten; ACHTUNG: .00 fehlt.
						if (altKontoSplit.Length > 1)
						{
							osO.KONTO = altKontoSplit[0];
						}

						osO.NEU_KontoNummernErweiternKonto(Convert.ToInt64(osO.KONTO), osO.AltKonto, faktoren);

						// This KURZBEZ is overwritten further down by the label lookup, so the
						// text cut here is kept only until then.
						osO.KURZBEZ = fields[0].Replace(@"""", "").Substring(9, 32).TrimEnd();
						osO.OpNummer = fields[0].Replace(@"""", "").Substring(41, 10).TrimEnd();
						osO.OpUnterNummer = fields[0].Replace(@"""", "").Substring(51, 2).TrimEnd();
						osO.BELEGNR = fields[0].Replace(@"""", "").Substring(54, 10).TrimEnd();
						osO.LfdNummer = fields[0].Replace(@"""", "").Substring(64, 13).TrimEnd();
						osO.LfdBuPos = fields[0].Replace(@"""", "").Substring(77, 5).TrimEnd();
						osO.Bereich = fields[0].Replace(@"""", "").Substring(82, 3).TrimEnd();
						osO.BELEGDATUM = fields[0].Replace(@"""", "").Substring(85, 10).TrimEnd();
						osO.Buchungsperiode = fields[0].Replace(@"""", "").Substring(95, 7).TrimEnd();
						osO.BetragRechnung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(102, 15).TrimEnd());
						osO.BetragZahlung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(117, 15).TrimEnd());
						// For example, 100.00 invoiced and 40.50 paid gives 59.50. 150.00 against
						// 150.004 rounds to 0 and the record is skipped.
						osO.BETRAG = Math.Round((osO.BetragRechnung - osO.BetragZahlung), 2);
						//Wenn Null-Buchung, dann überspringen
						if (osO.BETRAG == 0.00)
						{
							// The continue bypasses the read at the end of the loop, so the next
							// line must be read here. Without this read the same line would be
							// processed again forever.
							strLine = reader.ReadLine();
							continue;
						}
						osO.WaehrungsSchluessel = fields[0].Replace(@"""", "").Substring(132, 4).TrimEnd();
						osO.WKURS = fields[0].Replace(@"""", "").Substring(135, 10).TrimEnd();
						osO.BetragFwRechnung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(145, 15).TrimEnd());
						osO.BetragFwZahlung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(160, 15).TrimEnd());
						osO.Anzahlungsstatus = fields[0].Replace(@"""", "").Substring(175, 1).TrimEnd();

						osO.Wechselkennzeichen = fields[0].Replace(@"""", "").Substring(178, 1).TrimEnd();
						osO.Sammelkonto = fields[0].Replace(@"""", "").Substring(181, 3).TrimEnd();
						osO.Verbandskontonummer = fields[0].Replace(@"""", "").Substring(184, 9).TrimEnd();
						osO.Verbandsmitgliedsnummer = fields[0].Replace(@"""", "").Substring(193, 15).TrimEnd();
						osO.FaelligkeitsDatum = fields[0].Replace(@"""", "").Substring(208, 10).TrimEnd();
						osO.TageNettoFaelligkeit = fields[0].Replace(@"""", "").Substring(222, 4).TrimEnd();
						osO.Zahlkennzeichen = fields[0].Replace(@"""", "").Substring(226, 1).TrimEnd();
						osO.Mahnkennzeichen = fields[0].Replace(@"""", "").Substring(229, 1).TrimEnd();
						osO.Mahnstufe = fields[0].Replace(@"""", "").Substring(232, 1).TrimEnd();
						osO.MahnDatum = fields[0].Replace(@"""", "").Substring(234, 10).TrimEnd();
						osO.Zinskennzeichen = fields[0].Replace(@"""", "").Substring(244, 1).TrimEnd();
						osO.ZinsDatum = fields[0].Replace(@"""", "").Substring(247, 10).TrimEnd();
						osO.BUCHUNGSTEXT = fields[0].Replace(@"""", "").Substring(257, 20).TrimEnd();
						// Memo reaches index 296, so a non-zero record needs at least 297
						// characters after quote removal. A zero-amount record returns before this
						// and only needs to reach index 131.
						osO.Memo = fields[0].Replace(@"""", "").Substring(277, 20).TrimEnd();
						// The offsetting account comes from faktoren and the booking key is fixed
						// at "90" for every debtor record.
						osO.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
						osO.BUCHUNGSSL = "90";
						var KTO = string.Empty;
						// Lookup is by the converted, dot-trimmed account number.
						if (dictKontenbeschriftungen.ContainsKey(osO.KONTO))
						{
							KTO = dictKontenbeschriftungen[osO.KONTO];
						}
						osO.KURZBEZ = KTO;
						// The same object goes into both lists, so a change made through one list
						// is seen through the other.
						thirdPartyProvidersImport.ListeOpDebitoren.Add(osO);
						thirdPartyProvidersImport.ListeOffenePosten.Add(osO);
					}
					catch (Exception ex)
					{
						// Any failure while mapping or cutting the record is shown; OK skips that
						// line and moves on to the next one, any other answer stops reading.
						if (osO.ErrorResult(ex, zeile).ToString() != "OK")
							return;
						// The failed record is not added to either list, and reading carries on
						// with the next line.
						strLine = reader.ReadLine();
						continue;
					}

					//readerLine
					strLine = reader.ReadLine();
				} //eof While (strLine)

			} //EOF Using Reader

			// This sort runs only after the loop ends normally. If ErrorResult did not return
			// "OK", the method returns before this point and the list stays in file order.
			// BELEGDATUM is parsed with the current culture. A value that is not a date, or an
			// account that is not numeric, throws here outside any try. ListeOffenePosten is not
			// sorted.
			thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();

		}

		/// <summary>
		/// Does the same as the debtor import but fills ListeOpKreditoren and uses the creditor
		/// offsetting account from faktoren.
		/// </summary>
		private void OffenePostenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			using (var reader = new StreamReader(path, encoding))
			{
				var strLine = reader.ReadLine();
				long zeile = 0;

				// As with debtors, the first empty line ends reading.
				while (!string.IsNullOrEmpty(strLine))
				{
					zeile++;
					var osO = new OffenerPosten();

					string[] fields;

					StringReader stringReader;

					// Quoted parse first, with a quote-less retry on failure. A failing retry
					// leaves the method.
					try
					{
						stringReader = new StringReader(strLine);
						var TextFieldParser = new TextFieldParser(stringReader);
						TextFieldParser.Delimiters = new[] { "\t" };
						TextFieldParser.TextFieldType = FieldType.Delimited;
						TextFieldParser.HasFieldsEnclosedInQuotes = true;
						fields = TextFieldParser.ReadFields();
						TextFieldParser.Dispose();
						stringReader.Dispose();
						stringReader = null;
					}
					catch (Exception)
					{
						stringReader = new StringReader(strLine);
						var TextFieldParser = new TextFieldParser(stringReader);
						TextFieldParser.Delimiters = new[] { "\t" };
						TextFieldParser.TextFieldType = FieldType.Delimited;
						TextFieldParser.HasFieldsEnclosedInQuotes = false;
						fields = TextFieldParser.ReadFields();
						TextFieldParser.Dispose();
						stringReader.Dispose();
						stringReader = null;
					}

					try
					{

						osO.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());

						osO.MANDANT = faktoren.Mandant_Nummer_Neu;

						// Same fixed positions as for debtors, counted after double quotes are
						// removed. A line too short for any cut fails the whole record.
						osO.AltKonto = fields[0].Replace(@"""", "").Substring(0, 8).TrimEnd();
						osO.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(osO.AltKonto, faktoren.KrWechselAktiv);
						var altKontoSplit = osO.KONTO.Split('.'); //Wenn interne KR-Wechsel auf Personenkonten; ACHTUNG: .00 fehlt.
						if (altKontoSplit.Length > 1)
						{
							osO.KONTO = altKontoSplit[0];
						}

						// Convert.ToInt64 requires the dot-trimmed account to be numeric,
						// otherwise the catch handles the record.
						osO.NEU_KontoNummernErweiternKonto(Convert.ToInt64(osO.KONTO), osO.AltKonto, faktoren);

						osO.KURZBEZ = fields[0].Replace(@"""", "").Substring(9, 32).TrimEnd();
						osO.OpNummer = fields[0].Replace(@"""", "").Substring(41, 10).TrimEnd();
						osO.OpUnterNummer = fields[0].Replace(@"""", "").Substring(51, 2).TrimEnd();
						osO.BELEGNR = fields[0].Replace(@"""", "").Substring(54, 10).TrimEnd();
						osO.LfdNummer = fields[0].Replace(@"""", "").Substring(64, 13).TrimEnd();
						osO.LfdBuPos = fields[0].Replace(@"""", "").Substring(77, 5).TrimEnd();
						osO.Bereich = fields[0].Replace(@"""", "").Substring(82, 3).TrimEnd();
						osO.BELEGDATUM = fields[0].Replace(@"""", "").Substring(85, 10).TrimEnd();
						osO.Buchungsperiode = fields[0].Replace(@"""", "").Substring(95, 7).TrimEnd();
						osO.BetragRechnung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(102, 15).TrimEnd());
						osO.BetragZahlung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(117, 15).TrimEnd());
						// A net amount that rounds to zero skips the record before the
						// foreign-currency fields are read.
						osO.BETRAG = Math.Round((osO.BetragRechnung - osO.BetragZahlung), 2);
						//Wenn Null-Buchung, dann überspringen
						if (osO.BETRAG == 0.00)
						{
							// The next line must be read here because continue skips the read at
							// the end of the loop.
							strLine = reader.ReadLine();
							continue;
						}
						osO.WaehrungsSchluessel = fields[0].Replace(@"""", "").Substring(132, 4).TrimEnd();
						osO.WKURS = fields[0].Replace(@"""", "").Substring(135, 10).TrimEnd();
						osO.BetragFwRechnung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(145, 15).TrimEnd());
						osO.BetragFwZahlung = Convert.ToDouble(fields[0].Replace(@"""", "").Substring(160, 15).TrimEnd());
						osO.Anzahlungsstatus = fields[0].Replace(@"""", "").Substring(175, 1).TrimEnd();

						osO.Wechselkennzeichen = fields[0].Replace(@"""", "").Substring(178, 1).TrimEnd();
						osO.Sammelkonto = fields[0].Replace(@"""", "").Substring(181, 3).TrimEnd();
						osO.Verbandskontonummer = fields[0].Replace(@"""", "").Substring(184, 9).TrimEnd();
						osO.Verbandsmitgliedsnummer = fields[0].Replace(@"""", "").Substring(193, 15).TrimEnd();
						osO.FaelligkeitsDatum = fields[0].Replace(@"""", "").Substring(208, 10).TrimEnd();
						osO.TageNettoFaelligkeit = fields[0].Replace(@"""", "").Substring(222, 4).TrimEnd();
						osO.Zahlkennzeichen = fields[0].Replace(@"""", "").Substring(226, 1).TrimEnd();
						osO.Mahnkennzeichen = fields[0].Replace(@"""", "").Substring(229, 1).TrimEnd();
						osO.Mahnstufe = fields[0].Replace(@"""", "").Substring(232, 1).TrimEnd();
						osO.MahnDatum = fields[0].Replace(@"""", "").Substring(234, 10).TrimEnd();
						osO.Zinskennzeichen = fields[0].Replace(@"""", "").Substring(244, 1).TrimEnd();
						osO.ZinsDatum = fields[0].Replace(@"""", "").Substring(247, 10).TrimEnd();
						osO.BUCHUNGSTEXT = fields[0].Replace(@"""", "").Substring(257, 20).TrimEnd();
						osO.Memo = fields[0].Replace(@"""", "").Substring(277, 20).TrimEnd();
						// Creditor records get the creditor offsetting account and the same fixed
						// booking key "90".
						osO.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
						osO.BUCHUNGSSL = "90";
						var KTO = string.Empty;
						if (dictKontenbeschriftungen.ContainsKey(osO.KONTO))
						{
							KTO = dictKontenbeschriftungen[osO.KONTO];
						}
						// The text cut from the record earlier is replaced by the label, or by an
						// empty string when the account has no entry.
						osO.KURZBEZ = KTO;
						thirdPartyProvidersImport.ListeOpKreditoren.Add(osO);
						thirdPartyProvidersImport.ListeOffenePosten.Add(osO);
					}
					catch (Exception ex)
					{
						// A non-OK answer leaves the method before the sort, so ListeOpKreditoren
						// is left in file order.
						if (osO.ErrorResult(ex, zeile).ToString() != "OK")
							return;
						strLine = reader.ReadLine();
						continue;
					}

					//readerLine
					strLine = reader.ReadLine();
				} //eof While (strLine)

			} //EOF Using Reader
			// Sorted by numeric account, then by document date parsed with the current culture.
			// Bad values throw here, outside any try.
			thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
		}

		#endregion

		#region Procedures



		#endregion
	}
}
