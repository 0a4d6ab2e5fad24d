/*
 * Turns a fixed-width balance list of general-ledger accounts into bookings, one file line per
 * account. Each line is split on tabs only to get its first field, and the old account number and
 * 32 amount columns are cut from that field at fixed offsets. The amounts are the opening debit
 * and credit plus a debit and a credit for each of 15 periods. The account is normalised, checked
 * against the old chart's skip list and mapped through the Buchung object; rejected accounts go to
 * a static note list, and accounts mapped onto an opening-balance clearing account are dropped.
 * For the rest, periods 13 to 15 are added into month 12, and the opening balance and each
 * non-zero monthly debit and credit are appended to the import object's booking list. A failure on
 * a line goes to ErrorResult, whose answer decides whether the next line is read or the import
 * stops.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	internal partial class Schilling : IThirdPartyProvider
	{
		/// <summary>
		/// Reads one balance list of general-ledger accounts and turns each mapped account into
		/// bookings in thirdPartyProvidersImport.ListeBuchung. The bookings are one opening-balance
		/// booking plus one booking per non-zero monthly debit or credit. Accounts that are
		/// skipped, rejected or map to an opening-balance clearing account produce no bookings.
		/// Rejected accounts are collected in Liste_Hinweis_Konten_Buchungen.
		/// </summary>
		private void Buchungen_SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// This value is passed to ErrorResult as the position of the failing line. It stays 0
			// throughout the method.
			int fehlerPosition = 0;
			// The reader uses the encoding held by the class. Opening the file is outside every
			// try, so a missing or locked file throws straight to the caller. The using block
			// closes the file on every way out of the loop, including the break after a failed
			// ErrorResult.
			using (StreamReader streamReader = new StreamReader(path, this.encoding))
			{
				// This is the first read, done before the loop. An empty file makes it null, so
				// the loop never runs and neither the booking list nor the note list changes.
				string line = streamReader.ReadLine();
				// Reading stops at end of file only. An empty line is passed over and reading goes
				// on with the next line.
				while (line != null)
				{
					// Only a line of length zero is skipped here. A line made only of blanks has a
					// non-zero length, so it goes on to parsing and is handled by the steps below
					// like any other line.
					if (line.Length == 0)
					{
						// Each continue in this loop reads the next line first, because continue
						// jumps past the read at the bottom of the loop body. Without that read
						// the same line would be processed again and again.
						line = streamReader.ReadLine();
						continue;
					}

					// A new Saldo and Buchung are created for each line, so amounts and mapping
					// flags from one line cannot leak into the next. The Buchung created here
					// carries only the mapping result and is replaced before any booking is added
					// to the list.
					Saldo saldo = new Saldo();
					Buchung buchung = new Buchung();
					TelroVo.Toolbox.Common.Parameter.Unterkonto kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
					// The booking circle is 0 for every booking created from this file.
					int buchungskreis = 0;
					// These start empty. Further down, bookings are created only when neukonto is
					// non-empty, so a line whose mapping never fills these values produces no
					// bookings.
					var altkonto = string.Empty;
					var neukonto = string.Empty;
					var unterkontoKonto = string.Empty;
					// Exactly one of the two parses below assigns this. If the fallback parse also
					// throws, the exception leaves the method and no value is needed.
					string[] felder;
					// The line is parsed first with quoted fields. If the quoting is malformed and
					// ReadFields throws, the same line is parsed again with quotes treated as
					// plain text. Only the first field is used afterwards.
					try
					{
						// Each line gets its own StringReader and parser, so TextFieldParser sees
						// exactly one record. It cannot run on into the next file line, even when
						// a quote is left open.
						StringReader stringReader = new StringReader(line);
						TextFieldParser textFieldParser = new TextFieldParser(stringReader);
						// Tab is the only delimiter. All columns are later cut out of the first
						// field, so the split matters only because it ends that field at the first
						// tab that is not inside quotes.
						textFieldParser.Delimiters = new string[] { "\t" };
						textFieldParser.TextFieldType = FieldType.Delimited;
						// In this mode a field wrapped in quotes comes back without its enclosing
						// quotes, and a stray or unclosed quote makes ReadFields throw, which
						// leads to the fallback parse.
						textFieldParser.HasFieldsEnclosedInQuotes = true;
						felder = textFieldParser.ReadFields();
						textFieldParser.Dispose();
						stringReader.Dispose();
						stringReader = null;
					}
					catch (Exception ex)
					{
						// This fallback parse has no try of its own and sits outside the per-line
						// try further down. If it throws as well, the exception leaves the method,
						// the using block closes the file and the remaining lines are not read.
						StringReader stringReader = new StringReader(line);
						TextFieldParser textFieldParser = new TextFieldParser(stringReader);
						textFieldParser.Delimiters = new string[] { "\t" };
						textFieldParser.TextFieldType = FieldType.Delimited;
						// With quotes treated as plain text, quote characters stay in the first
						// field. Every later cut therefore removes them with Replace first, and
						// all offsets count positions in the text without quotes.
						textFieldParser.HasFieldsEnclosedInQuotes = false;
						felder = textFieldParser.ReadFields();
						textFieldParser.Dispose();
						stringReader.Dispose();
						stringReader = null;
					}
					// Everything from here to the last booking of the line runs inside this one
					// try. A failure at any step goes to the single catch at its end, and the
					// remaining steps for that line are not done.
					try
					{
						// The old account number is the first 8 characters with quotes removed and
						// trailing blanks trimmed. A line shorter than 8 characters throws here
						// and is handled by the outer catch.
						buchung.AltKonto = felder[0].Replace("\"", "").Substring(0, 8).TrimEnd(new char[0]);
						double kontoZahl;
						// Numeric account numbers are normalised so that leading zeros drop out.
						// For example, "00001200" becomes "1200". The account is then stored and
						// matched in that form.
						if (double.TryParse(buchung.AltKonto, out kontoZahl))
						{
							// The normalised string is built with the current culture's number
							// format. For an integral value such as 1200 this gives only the
							// digits.
							buchung.AltKonto = kontoZahl.ToString();
						}
						bool ueberspringen;
						// For the skip check, numeric accounts are converted to an integer string.
						// Non-numeric accounts are checked exactly as read.
						if (double.TryParse(buchung.AltKonto, out _))
						{
							// Convert.ToInt64 reads the string as an integer. A numeric account
							// with decimals passes the double check but throws here, and the line
							// goes to the outer catch.
							ueberspringen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
						}
						else
						{
							// Account strings that are not numeric, such as ones that contain
							// letters, go to the skip check after quote removal and trimming only.
							ueberspringen = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
						}
						// Excluded accounts are dropped silently, with no booking and no note.
						if (ueberspringen)
						{
							line = streamReader.ReadLine();
							continue;
						}
						else
						{
							// The mapping runs on the Buchung itself. It takes the factors, the
							// old chart and the sub-account object, and its result becomes the new
							// account as text. Abgelehnt and UKONTO_KONTO are read from this same
							// object right after the call.
							buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, kontoeindeutigerkennit).ToString();
							// Accounts the mapping rejects go to the note list for the user. No
							// bookings are created for them.
							if (buchung.Abgelehnt)
							{
								// The note list is reached through the type name, so it is a
								// static member of ThirdPartyProvidersImport. It is separate from
								// the instance whose ListeBuchung receives the bookings, and the
								// whole Buchung object with its old and mapped account is stored
								// in it.
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								line = streamReader.ReadLine();
								continue;
							}
							else
							{
								// These values are copied here because buchung is pointed at a new
								// object for every booking below. Each new booking then takes the
								// account data from these copies.
								altkonto = buchung.AltKonto;
								neukonto = buchung.KONTO;
								unterkontoKonto = buchung.UKONTO_KONTO;
								// Accounts that map onto one of the opening-balance clearing
								// accounts (debtors, creditors or general ledger) are left out.
								// Their balances would otherwise be booked against the clearing
								// account itself.
								if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
								{
									// The clearing accounts are compared as text with the mapped
									// account. A match therefore needs the exact same string:
									// "9000" does not match "09000".
									line = streamReader.ReadLine();
									continue;
								}
								else
								{
									saldo.EbSoll = Convert.ToDouble(felder[0].Replace("\"", "").Substring(17, 14).TrimEnd(new char[0]));
									saldo.EbHaben = Convert.ToDouble(felder[0].Replace("\"", "").Substring(32, 14).TrimEnd(new char[0]));
									// The opening balance is the debit minus the credit, rounded
									// to cents. For example, 1000.00 - 250.10 gives 749.90. A
									// result of exactly 0 means no opening booking is created.
									saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
									// From here, period n has its debit at offset 47 + 30 × (n −
									// 1) and its credit 15 characters later. For example, the
									// period 12 debit starts at 47 + 330 = 377 and its credit at
									// 392. A line must reach offset 481 to hold the period 15
									// debit, and anything shorter throws.
									saldo.Soll01 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(47, 14).TrimEnd(new char[0]));
									saldo.Haben01 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(62, 14).TrimEnd(new char[0]));
									saldo.Soll02 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(77, 14).TrimEnd(new char[0]));
									saldo.Haben02 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(92, 14).TrimEnd(new char[0]));
									saldo.Soll03 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(107, 14).TrimEnd(new char[0]));
									saldo.Haben03 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(122, 14).TrimEnd(new char[0]));
									saldo.Soll04 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(137, 14).TrimEnd(new char[0]));
									saldo.Haben04 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(152, 14).TrimEnd(new char[0]));
									// Periods 5 to 11 use the same layout. None of the values from
									// periods 1 to 11 is rounded, so the zero checks below compare
									// them exactly as parsed.
									saldo.Soll05 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(167, 14).TrimEnd(new char[0]));
									saldo.Haben05 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(182, 14).TrimEnd(new char[0]));
									saldo.Soll06 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(197, 14).TrimEnd(new char[0]));
									saldo.Haben06 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(212, 14).TrimEnd(new char[0]));
									saldo.Soll07 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(227, 14).TrimEnd(new char[0]));
									saldo.Haben07 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(242, 14).TrimEnd(new char[0]));
									saldo.Soll08 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(257, 14).TrimEnd(new char[0]));
									saldo.Haben08 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(272, 14).TrimEnd(new char[0]));
									saldo.Soll09 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(287, 14).TrimEnd(new char[0]));
									saldo.Haben09 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(302, 14).TrimEnd(new char[0]));
									saldo.Soll10 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(317, 14).TrimEnd(new char[0]));
									saldo.Haben10 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(332, 14).TrimEnd(new char[0]));
									saldo.Soll11 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(347, 14).TrimEnd(new char[0]));
									saldo.Haben11 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(362, 14).TrimEnd(new char[0]));
									saldo.Soll12 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(377, 14).TrimEnd(new char[0]));
									saldo.Haben12 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(392, 14).TrimEnd(new char[0]));
									// Periods 13 to 15 are read only so that they can be added
									// into period 12 below. No booking is ever created with their
									// own period number.
									saldo.Soll13 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(407, 14).TrimEnd(new char[0]));
									saldo.Haben13 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(422, 14).TrimEnd(new char[0]));
									saldo.Soll14 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(437, 14).TrimEnd(new char[0]));
									saldo.Haben14 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(452, 14).TrimEnd(new char[0]));
									saldo.Soll15 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(467, 14).TrimEnd(new char[0]));
									// The credit column for period 15 is the last one and may be
									// cut off on shorter lines. Only this column falls back to 0.
									// Any earlier column that is missing or unreadable still
									// throws, and the outer catch handles the whole line.
									try
									{
										// Besides a line that is too short, a value here that is
										// unreadable or blank also ends in the catch and becomes
										// 0. A damaged last column is therefore not reported.
										saldo.Haben15 = Convert.ToDouble(felder[0].Replace("\"", "").Substring(482, 14).TrimEnd(new char[0]));
									}
									catch (Exception ex2)
									{
										saldo.Haben15 = 0.0;
									}
									// Periods 13 to 15 have no month of their own in the import,
									// so they are folded into month 12 and then cleared. This
									// keeps every amount in the yearly totals. For example, a
									// December debit of 100 plus period 13 of 20.50 and periods 14
									// and 15 of 0 gives a month 12 debit of 120.50.
									saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14 + saldo.Soll15, 2);
									// The fields are cleared after the sum, so each period's
									// amount is counted only once, in month 12.
									saldo.Soll13 = 0.0;
									saldo.Soll14 = 0.0;
									saldo.Soll15 = 0.0;
									// The credit side is folded in the same way. Rounding to two
									// places after the sum stops floating-point remainders from
									// reaching the booking amount; for example, 0.1 + 0.2 gives
									// 0.30000000000000004 before rounding and 0.3 after.
									saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14 + saldo.Haben15, 2);
									saldo.Haben13 = 0.0;
									saldo.Haben14 = 0.0;
									saldo.Haben15 = 0.0;
									// Bookings are created only when the mapping returned a
									// non-empty new account.
									if (!string.IsNullOrEmpty(neukonto))
									{
										// The opening balance is booked once, with booking key
										// "7". It is posted against the general-ledger
										// opening-balance clearing account in financial month 1.
										// Because the amount is signed, a credit balance becomes a
										// negative amount.
										if (saldo.EbSaldo != 0.0)
										{
											// Each booking gets its own object before it is added
											// to the list. Filling in one shared object would
											// change bookings already added.
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "7";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											// Only the opening booking uses Neu_Skr_Sv_Sach as its
											// counter account, and the monthly bookings below use
											// Neu_Skr_VerrechnungsKonto. Accounts that map onto
											// Neu_Skr_Sv_Sach were left out above, so KONTO and
											// GEGENKONTO always differ here.
											buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
											// For example, an opening debit of 100.00 and an
											// opening credit of 400.00 give an amount of -300.00.
											buchung.BETRAG = saldo.EbSaldo;
											buchung.WjMonat = 1;
											// The booking date comes from the financial month
											// through BuchungsMonat. Calendar month and year are
											// read back from that date, because the financial year
											// need not start in January. Parsing the short date
											// string relies on the same culture that formatted it.
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											// The document date is the same string as the booking
											// date, so both use the culture-dependent short date
											// format.
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											// The document number is the new account plus the
											// financial month. For example, account 1200 in month
											// 1 gives "1200_1". The opening booking and the month
											// 1 debit and credit bookings of an account therefore
											// share one number.
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											// This text marks opening bookings. All monthly
											// bookings share a different text, so the text as well
											// as the key tells the two kinds apart.
											buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
											// Appending in this order puts, for each account, the
											// opening booking first and then months 1 to 12 with
											// the debit before the credit. For example, an account
											// with an opening balance, a month 1 debit and credit
											// and a month 3 debit adds four entries.
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// Monthly movements are booked with key "4" against the
										// clearing account. Debits keep their sign, and zero
										// amounts are skipped. As a result, each month yields at
										// most one debit booking and one credit booking per
										// account.
										if (saldo.Soll01 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											// Key "4" marks every monthly movement, debit and
											// credit alike. Only the sign of BETRAG separates the
											// two sides.
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											// The debit is taken as parsed, without rounding,
											// because only the opening balance and month 12 are
											// rounded. A negative value in the file stays
											// negative.
											buchung.BETRAG = saldo.Soll01;
											buchung.WjMonat = 1;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											// Every monthly booking gets this text, whatever its
											// month or side.
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// The credit check does not depend on the debit, so a
										// month with both gives two bookings rather than one net
										// amount. For example, a debit of 500.00 and a credit of
										// 200.00 give +500.00 and -200.00.
										if (saldo.Haben01 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											// Credits are booked as negative amounts against the
											// same clearing account. For example, a credit of
											// 300.00 becomes -300.00, so that each month's debit
											// and credit net to the account's movement.
											buchung.BETRAG = saldo.Haben01 * (0.0 - 1.0);
											buchung.WjMonat = 1;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// Months 2 to 12 repeat the month 1 pair, and only the
										// Soll or Haben field and WjMonat change. The blocks share
										// no code, so an edit to one block does not reach the
										// others.
										if (saldo.Soll02 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll02;
											// WjMonat 2 gives document numbers ending in "_2",
											// such as "1200_2", and the date that BuchungsMonat
											// returns for month 2.
											buchung.WjMonat = 2;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben02 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											// Multiplying by (0.0 - 1.0), which is -1, also turns
											// a negative credit in the file into a positive
											// amount. For example, -50.00 becomes 50.00.
											buchung.BETRAG = saldo.Haben02 * (0.0 - 1.0);
											buchung.WjMonat = 2;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// No rounding happens before the check, so a parsed value
										// such as 0.001 still counts as non-zero and creates a
										// booking.
										if (saldo.Soll03 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll03;
											buchung.WjMonat = 3;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben03 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben03 * (0.0 - 1.0);
											buchung.WjMonat = 3;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Soll04 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll04;
											buchung.WjMonat = 4;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben04 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben04 * (0.0 - 1.0);
											buchung.WjMonat = 4;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// A comparison with 0.0 treats -0.0 as equal, so a column
										// that reads "-0.00" creates no booking.
										if (saldo.Soll05 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll05;
											buchung.WjMonat = 5;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben05 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben05 * (0.0 - 1.0);
											buchung.WjMonat = 5;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Soll06 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll06;
											buchung.WjMonat = 6;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben06 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben06 * (0.0 - 1.0);
											buchung.WjMonat = 6;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Soll07 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll07;
											buchung.WjMonat = 7;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben07 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben07 * (0.0 - 1.0);
											buchung.WjMonat = 7;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Soll08 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll08;
											buchung.WjMonat = 8;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben08 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben08 * (0.0 - 1.0);
											buchung.WjMonat = 8;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Soll09 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll09;
											buchung.WjMonat = 9;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben09 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben09 * (0.0 - 1.0);
											buchung.WjMonat = 9;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// From month 10 on, the document number has a two-digit
										// suffix, such as "1200_10". Single-digit months are not
										// padded, so month 1 gives "1200_1".
										if (saldo.Soll10 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll10;
											buchung.WjMonat = 10;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben10 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben10 * (0.0 - 1.0);
											buchung.WjMonat = 10;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Soll11 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll11;
											buchung.WjMonat = 11;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										if (saldo.Haben11 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben11 * (0.0 - 1.0);
											buchung.WjMonat = 11;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// The month 12 debit already includes periods 13 to 15 and
										// has been rounded. It can therefore be non-zero even when
										// the December column is 0: for example, 0 plus 15.00 from
										// period 13 gives 15.00.
										if (saldo.Soll12 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Soll12;
											buchung.WjMonat = 12;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
										// The month 12 credit also includes periods 13 to 15, and
										// its sign is reversed like every other credit.
										if (saldo.Haben12 != 0.0)
										{
											buchung = new Buchung();
											kontoeindeutigerkennit = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
											buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
											buchung.BUCHUNGSKREIS = buchungskreis;
											buchung.BUCHUNGSSL = "4";
											buchung.AltKonto = altkonto;
											buchung.KONTO = neukonto;
											buchung.UKONTO_KONTO = unterkontoKonto;
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
											buchung.BETRAG = saldo.Haben12 * (0.0 - 1.0);
											buchung.WjMonat = 12;
											buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
											buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
											buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
											buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
											buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
											buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
											// This is the last booking a line can produce. Control
											// then reaches the read at the bottom of the loop.
											thirdPartyProvidersImport.ListeBuchung.Add(buchung);
										}
									}
								}
							}
						}
					}
					catch (Exception ex3)
					{
						// Any failure on a line, whether in parsing, mapping or a missing column,
						// is reported through ErrorResult. If that does not return "OK", reading
						// stops and the remaining lines are not imported. Otherwise the line is
						// skipped and reading continues. Bookings already added for the failing
						// line stay in the list.
						if (buchung.ErrorResult(ex3, fehlerPosition).ToString() != "OK")
						{
							// break leaves the while loop without reading further. The using block
							// then closes the file, and the method returns normally because the
							// caught exception is not thrown again.
							break;
						}
						// When ErrorResult returns "OK", the failing line is dropped and the next
						// line is read. ErrorResult is called on whatever object buchung refers to
						// at the time of the failure. If bookings for the line had already
						// started, that is the last booking built.
						line = streamReader.ReadLine();
						continue;
					}
					// This advances to the next line after a record was fully processed.
					line = streamReader.ReadLine();
				}
			}
		}
	}
}
