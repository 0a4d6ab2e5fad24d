/*
 * Converts a tab- or semicolon-separated SAP posting export into Buchung records for the import.
 * Each data line is split into fields, and its old account is normalised, prefixed for debtors or
 * creditors and checked against the skip list. The account is then mapped to a new one. Month,
 * amount, cost centre, text and document date are filled from fixed field positions. Finished
 * postings go straight to the import's ListeBuchung or into a local list, which BSL4 processing
 * receives after the file has been read.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {
		/// <summary>
		/// Reads one posting per line and converts it, skipping the first eight lines (zeilenNummer 0 to 7)
		/// as header. Reading stops at the first empty line, so anything after a blank line is
		/// never read.
		/// </summary>
		private void BuchungenMatching(string pathBuchungenSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			StringReader stringReader;
			CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-US");
			List<Buchung> listeBuchungen = new List<Buchung>();
			int zeilenNummer = 0;
			StreamReader streamReader = new StreamReader(pathBuchungenSachkonten, System.Text.Encoding.UTF8);
			try
			{
				string zeile = streamReader.ReadLine();
				while (!String.IsNullOrEmpty(zeile))
				{
					// The counter also goes up for data lines, so after the header this branch is
					// never taken again.
					if (zeilenNummer <= 7)
					{
						zeilenNummer++;
						zeile = streamReader.ReadLine();
					}
					else {
						zeilenNummer++;

						Buchung buchung = new Buchung();
						Unterkonto unterkonto = new Unterkonto();
						string[] fields;
						TextFieldParser textFieldParser;

						//Exportformate Sap sind unterschiedlich!
						try
						{
							// The line is parsed on its own through a StringReader, so a quoted
							// field can't run on into the next line of the file.
							stringReader = new StringReader(zeile);
							textFieldParser = new TextFieldParser(stringReader);
							textFieldParser.Delimiters = new string[] { "\t" };
							textFieldParser.TextFieldType = FieldType.Delimited;
							textFieldParser.HasFieldsEnclosedInQuotes = true;
							fields = textFieldParser.ReadFields();
							textFieldParser.Dispose();
							stringReader.Dispose();
							stringReader = null;
						}
						catch (Exception ex)
						{
							fields = null;
							// After a parser error fields stays null, so the fields[1] access
							// below throws and the line goes through ErrorResult.
							MessageBox.Show(ex.Message, "Hinweis Sachkontenbuchungen", MessageBoxButtons.OK, MessageBoxIcon.Hand);
						}
						// A single field means the tab split found no separator, so the line is
						// parsed again with semicolons as the separator.
						if (fields != null && fields.Length == 1)
						{
							fields = null;
							stringReader = new StringReader(zeile);
							textFieldParser = new TextFieldParser(stringReader);
							textFieldParser.Delimiters = new string[] { ";" };
							textFieldParser.TextFieldType = FieldType.Delimited;
							textFieldParser.HasFieldsEnclosedInQuotes = true;
							try
							{
								fields = textFieldParser.ReadFields();
							}
							catch (MalformedLineException)
							{
								fields = null;
							}
							finally
							{
								textFieldParser.Dispose();
								stringReader.Dispose();
							}
							stringReader = null;
						}
						try
						{
							buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
							buchung.BUCHUNGSKREIS = Convert.ToInt32(fields[1].Replace("\"", ""));
							buchung.BELEGNR = fields[2].Replace("\"", "");
							buchung.SortNumber = fields[2].Replace("\"", "");

							// The Int64 round trip strips leading zeros: "0000400000" becomes
							// "400000".
							buchung.AltKonto = Convert.ToInt64(fields[9].Replace("\"", "")).ToString();
							double kontoZahl;
							if (double.TryParse(buchung.AltKonto, out kontoZahl))
							{
								buchung.AltKonto = kontoZahl.ToString();
							}
							string debitor = fields[23].Replace("\"", "");
							string kreditor = fields[22].Replace("\"", "");
							// A debtor number (field 23) wins over a creditor number (field 22).
							// Either one replaces the general-ledger account and gets its
							// configured prefix.
							if (!String.IsNullOrEmpty(debitor))
							{
								buchung.AltKonto = Convert.ToInt64(debitor).ToString();
								buchung.AltKonto = faktoren.Praefix_Debitor + buchung.AltKonto;
							}
							else if (!String.IsNullOrEmpty(kreditor))
							{
								buchung.AltKonto = Convert.ToInt64(kreditor).ToString();
								buchung.AltKonto = faktoren.Praefix_Kreditor + buchung.AltKonto;
							}
							// A prefixed account that still parses as a number is normalised again
							// before the skip check. Otherwise the text is checked as it stands.
							if (double.TryParse(buchung.AltKonto, out kontoZahl))
							{
								if (kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()))
								{
									zeile = streamReader.ReadLine();
									continue;
								}
							}
							else if (kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto))
							{
								zeile = streamReader.ReadLine();
								continue;
							}
							buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
							// A rejected posting is collected in the static
							// Liste_Hinweis_Konten_Buchungen instead of being imported.
							if (buchung.Abgelehnt)
							{
								//Abgelehnte Buchung in der Liste mit können.
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								//Nächsten Datensatz
								zeile = streamReader.ReadLine();
								continue;
							}

							buchung.WjMonat = Convert.ToInt32(fields[4].Replace("\"", string.Empty));
							// Field 4 holds the fiscal month, and BuchungsMonat turns it into a
							// date. The short date string is parsed back with the same current
							// culture to split out calendar month and year.
							buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
							buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month).ToString();
							buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year).ToString();

							string betrag = fields[14].Replace("\"", string.Empty);
							// A minus sign anywhere is handled, including a trailing one. With
							// en-US parsing, "125.50-" becomes -125.5.
							if (betrag.Contains("-"))
							{
								betrag = betrag.Replace("-", string.Empty);
								buchung.BETRAG = Convert.ToDouble(betrag, cultureInfo) * -1.0;
							}
							else
							{
								buchung.BETRAG = Convert.ToDouble(betrag, cultureInfo);
							}
							if (buchung.BETRAG < 0.0)
							{
								buchung.BetragHaben = buchung.BETRAG;
							}
							else
							{
								buchung.BetragSoll = buchung.BETRAG;
							}
							// This check comes after Soll or Haben is set, but a zero posting is
							// dropped anyway.
							if(buchung.BETRAG == 0.0)
							{
								//Wenn Betrag = 0 dann auch Buchung löschen
								zeile = streamReader.ReadLine();
								continue;
							}

							buchung.KOST1 = fields[31].Replace("\"", "");
							// A cost centre is replaced through Dict_Kost1 only when it has an
							// entry there. Otherwise the raw value is kept, and GKOST1 mirrors it.
							if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
							{
								buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
							}
							buchung.GKOST1 = buchung.KOST1;

							// Semicolons in the posting text are turned into dashes so the text
							// holds no semicolons.
							buchung.BUCHUNGSTEXT = fields[70].Replace("\"", "").Replace(";", "-");

							//Faktura = Beleg
							string rechnungsdatum = fields[80].Replace("\"", "").Replace("00.00.0000", string.Empty);
							string belegdatum = fields[71].Replace("\"", "").Replace("00.00.0000", string.Empty);
							string buchungsdatum = fields[45].Replace("\"", "").Replace("00.00.0000", string.Empty);
							// The document date comes from the invoice date (field 80), then the
							// document date (71), then the entry date (45), and last the derived
							// posting day. "00.00.0000" counts as empty.
							if (!String.IsNullOrEmpty(rechnungsdatum))
							{
								buchung.BELEGDATUM = rechnungsdatum;
							}
							else if (!String.IsNullOrEmpty(belegdatum))
							{
								buchung.BELEGDATUM = belegdatum;
							}
							else if (!String.IsNullOrEmpty(buchungsdatum))
							{
								buchung.BELEGDATUM = buchungsdatum;
							}
							else
							{
								buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
							}
							DateTime dateTime;
							bool rechnungsdatumLesbar = DateTime.TryParse(rechnungsdatum, out dateTime);
							//Ist Rechnungsdatum vor Wirtschaftsjahr-Beginn vom falschen Monat?
							if (rechnungsdatumLesbar && Convert.ToDateTime(rechnungsdatum) < Convert.ToDateTime(faktoren.Wj_Beginn))
							{
								// Only when a readable invoice date lies before the fiscal year
								// start is the entry date used instead, and only if it falls
								// inside the fiscal year. An empty or unreadable entry date throws
								// here and leaves the value unchanged.
								try
								{
									//Dann nehme das Buchungsdatum Datum ;-)
									if (Convert.ToDateTime(buchungsdatum) >= Convert.ToDateTime(faktoren.Wj_Beginn) && Convert.ToDateTime(buchungsdatum) <= Convert.ToDateTime(faktoren.Wj_Ende))
									{
										buchung.BELEGDATUM = buchungsdatum;
									}
								}
								catch (Exception)
								{
									//Wenn Buchungsdatum nicht lesbar ist, dann belassen.
								}
							}
							//Prüfung ob Belegdatum und BuchungsDatum = gleicher Monat, wenn nicht dann Buchungsdatum!
							buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);


							// The value date uses the same field 71 as the document date.
							buchung.VALUTADATUM = fields[71].Replace("\"", "").Replace("00.00.0000", string.Empty);
							buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
							buchung.BUCHUNGSSL = "4";
							
							// With the value 1 the posting goes straight into the import.
							// Otherwise it waits in the local list, which is passed on only when
							// the value is 0.
							if(faktoren.Aufbereitung_Buchungssatz==1)
							{
								thirdPartyProvidersImport.ListeBuchung.Add(buchung);
							}
							else
							{
								listeBuchungen.Add(buchung);
							}

						}
						catch (Exception ex)
						{
							// Any parse or conversion error goes to ErrorResult with the line
							// counter; OK skips the line, anything else aborts the whole import,
							// and the postings collected so far in listeBuchungen are then never handed on.
							if (buchung.ErrorResult(ex, zeilenNummer).ToString() == DialogResult.OK.ToString())
							{
								zeile = streamReader.ReadLine();
								continue;
							}
							else
							{
								return;
							}
						}
						// Normal advance to the next line once a posting has been handled without
						// skipping.
						zeile = streamReader.ReadLine();
					}
				}
			}
			finally
			{
				// The reader is disposed on every exit, including the early return after a refused
				// error dialog.
				if (streamReader != null)
				{
					streamReader.Dispose();
				}
			}

			// This runs only after the whole file was read without an abort.
			if (faktoren.Aufbereitung_Buchungssatz == 0)
			{

				//Buchungen Buchungssatz 4
				thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(listeBuchungen, faktoren);

			}

		}
	}
}
