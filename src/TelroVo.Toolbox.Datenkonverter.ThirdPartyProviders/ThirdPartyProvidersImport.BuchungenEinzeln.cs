/*
 * Turns the booking lines of each voucher in buchungsliste into the records appended to
 * ListeBuchung, using rules chosen by faktoren.ProviderName. Buchungen_Einzeln_BSL4 groups the
 * lines by SortNumber and picks a branch by provider name and by the group's line count. Small
 * groups usually pass one grouped line through unchanged. Larger groups are rebuilt as new Buchung
 * objects, either around a head line that the other lines are booked against, or against
 * faktoren.Neu_Skr_VerrechnungsKonto. Account numbers are compared through Convert.ToInt64, so a
 * KONTO or GEGENKONTO that a branch inspects must be numeric text. The working variables declared
 * before the loop keep their values from one group to the next, and buchungsliste is emptied once
 * every group has been handled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	public partial class ThirdPartyProvidersImport
	{
		/// <summary>
		/// Appends to ListeBuchung and never clears it, so the records of repeated calls pile up.
		/// Inside each group, an empty or non-numeric KONTO or GEGENKONTO that reaches
		/// Convert.ToInt64 throws FormatException. That aborts the call part-way, so the groups
		/// before it stay in ListeBuchung and buchungsliste is not cleared. A null reads as 0
		/// instead.
		/// </summary>
		public void Buchungen_Einzeln_BSL4(List<Buchung> buchungsliste, Faktoren faktoren)
		{
			// kontoModus, fall and the three haupt* strings live outside the group loop, so a
			// value left by one group is still there when the next starts. The multi-line branches
			// below reset these values, or set them from the group's first line, before they read
			// them.
			int kontoModus = 0;
			int fall = 0;
			string hauptKonto = string.Empty;
			string hauptBezeichnung = string.Empty;
			string hauptGegenkonto = string.Empty;
			// GroupBy yields the groups in the order their SortNumber first appears, and each
			// group keeps the input order of its lines. That order matters wherever a branch takes
			// First() or Last() or treats index 0 as the head without sorting.
			foreach (IGrouping<string, Buchung> gruppe in from b in buchungsliste
				group b by b.SortNumber)
			{
				Buchung buchung = new Buchung();
				// The provider name is matched in lower case. A name not listed here matches no
				// case, so its groups add nothing to ListeBuchung and are lost when buchungsliste
				// is cleared.
				switch (faktoren.ProviderName.ToLower())
				{
				// For these five providers a single line passes through as it is, and a pair
				// yields only one of its two lines. Three or more lines are rebuilt around the
				// personenKonten count worked out below.
				case "addison":
				case "aktesbs":
				case "diamant":
				case "candis":
				case "syskaeurofibu":
				{
					int anzahl = gruppe.Count();
					if (anzahl == 1)
					{
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
					}
					else if (anzahl != 2)
					{
						// Reached for three or more lines. GroupBy never yields an empty group,
						// and counts 1 and 2 are taken by the neighbouring branches.
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						// A line adds its KONTO when that number is above Neu_Skr_Bis_Sachkonten,
						// and otherwise its GEGENKONTO when that one is above. So each line adds
						// at most one account, and Distinct then leaves the number of different
						// accounts above the threshold in the voucher.
						List<string> personenKonten = new List<string>();
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].KONTO);
							}
							else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].GEGENKONTO);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						if (personenKonten.Count == 0)
						{
							fall = 0;
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							// Descending numeric order puts the highest KONTO first. Only one
							// account above the threshold exists, so when it occurs as a KONTO it
							// is the largest and becomes the head at index 0. When it occurs only
							// as a GEGENKONTO, the highest account at or below the threshold leads
							// instead.
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						// Cleared per group so that the head line of this voucher, not a leftover
						// from an earlier group, supplies the contra for the lines after it.
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						hauptGegenkonto = string.Empty;
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								// Fall 0 keeps group order, so the first line as read becomes the
								// head. Its contra becomes the literal "A", its cost fields and
								// contra label are blanked, and its KONTO and UKONTO_KONTO become
								// the contra and label of every later line.
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = "A";
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									// Each later line is booked against the head's account and
									// takes the head's account label as its contra label.
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 1)
							{
								// The fall 1 head goes out with an empty GEGENKONTO and blank cost
								// fields. Every later line is then written against the head's
								// KONTO, with no line dropped.
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									buchung.GEGENKONTO = string.Empty;
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 2)
							{
								// With two or more accounts above the threshold there is no single
								// head. Every line, the first included, is booked against
								// faktoren.Neu_Skr_VerrechnungsKonto and loses its contra label.
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
						}
					}
					else if (faktoren.ProviderName.ToLower().Equals("addison"))
					{
						// This test reads the first line of the group. The choice between First()
						// and Last() depends on that line's contra account.
						if (Convert.ToInt64(gruppe.First().GEGENKONTO) > 0)
						{
							buchung = gruppe.First();
						}
						else
						{
							buchung = gruppe.Last();
						}
						// Only one line of the pair is written. A GEGENKONTO of 0 or below on the
						// first line selects the last line. The record added is the grouped
						// instance itself, not a new Buchung, so it is the same object
						// buchungsliste held.
						ListeBuchung.Add(buchung);
					}
					else
					{
						// The other four providers keep the first line of a pair and drop the
						// second.
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
					}
					break;
				}
				// A single line passes through and a pair keeps only its last line. Three or more
				// lines are each rebuilt against faktoren.Neu_Skr_VerrechnungsKonto, and here
				// their contra label is left as it came in.
				case "adnova":
				{
					int anzahl = gruppe.Count();
					if (anzahl == 1)
					{
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
					}
					else if (anzahl != 2)
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						for (int i = 0; i < liste.Count; i++)
						{
							buchung = new Buchung(liste[i]);
							buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
							ListeBuchung.Add(buchung);
						}
					}
					else
					{
						// Unlike the first provider group, a two-line adnova voucher keeps its
						// last line.
						buchung = gruppe.Last();
						ListeBuchung.Add(buchung);
					}
					break;
				}
				// Cases 3 and 4 to 8 run identical head logic, so a change to one should be copied
				// to the other. The default section is written before cases 4 to 8, but C# matches
				// switch sections by label, not position, so it only takes nine or more lines.
				case "agenda":
				{
					int anzahl = gruppe.Count();
					switch (anzahl)
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						// Of a pair, the line with a non-empty KOST1 is kept, and the first wins
						// when both have one. When neither has one, the first is kept.
						if (!string.IsNullOrEmpty(gruppe.First().KOST1))
						{
							buchung = gruppe.First();
						}
						else if (!string.IsNullOrEmpty(gruppe.Last().KOST1))
						{
							buchung = gruppe.Last();
						}
						else
						{
							buchung = gruppe.First();
						}
						ListeBuchung.Add(buchung);
						break;
					case 3:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						// Ordering by absolute amount makes the line of largest magnitude the
						// head. For example, amounts -500, 300 and 200 put -500 first. LINQ
						// ordering is stable, so lines of equal magnitude keep their group order.
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						kontoModus = 0;
						hauptKonto = "";
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								// A head whose TypKonto is "D" or "K" is written with empty contra
								// fields, and kontoModus becomes 1. Any other head is not written
								// at all, and its KONTO only serves as the contra for the
								// remaining lines.
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									hauptKonto = buchung.KONTO;
									buchung.GEGENKONTO = "";
									buchung.UKONTO_GKONTO = "";
									kontoModus = 1;
									ListeBuchung.Add(buchung);
								}
								else
								{
									hauptKonto = buchung.KONTO;
									kontoModus = 0;
								}
							}
							else
							{
								buchung = new Buchung(liste[i]);
								// A line whose KONTO equals its own GEGENKONTO is dropped rather
								// than rebooked.
								if (buchung.KONTO == buchung.GEGENKONTO)
								{
									continue;
								}
								// Both modes set the same contra, so kontoModus only records
								// whether the head line itself was written. It does not change how
								// the remaining lines are booked.
								if (kontoModus == 1)
								{
									buchung.GEGENKONTO = hauptKonto;
								}
								if (kontoModus == 0)
								{
									buchung.GEGENKONTO = hauptKonto;
								}
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					// Nine or more lines get no head. Each line not booked against itself goes out
					// against faktoren.Neu_Skr_VerrechnungsKonto with its contra label cleared.
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						for (int i = 0; i < liste.Count; i++)
						{
							buchung = new Buchung(liste[i]);
							if (buchung.KONTO == buchung.GEGENKONTO)
							{
								continue;
							}
							buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
							buchung.UKONTO_GKONTO = "";
							ListeBuchung.Add(buchung);
						}
						break;
					}
					// Same steps as the three-line case: sort by magnitude, write a "D" or "K"
					// head, drop self-booked lines and book the rest against the head's KONTO.
					case 4:
					case 5:
					case 6:
					case 7:
					case 8:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						kontoModus = 0;
						hauptKonto = "";
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									hauptKonto = buchung.KONTO;
									buchung.GEGENKONTO = "";
									buchung.UKONTO_GKONTO = "";
									kontoModus = 1;
									ListeBuchung.Add(buchung);
								}
								else
								{
									hauptKonto = buchung.KONTO;
									kontoModus = 0;
								}
							}
							else
							{
								buchung = new Buchung(liste[i]);
								if (buchung.KONTO == buchung.GEGENKONTO)
								{
									continue;
								}
								if (kontoModus == 1)
								{
									buchung.GEGENKONTO = hauptKonto;
								}
								if (kontoModus == 0)
								{
									buchung.GEGENKONTO = hauptKonto;
								}
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					}
					break;
				}
				// TORDEREL passes the first line of one- or two-line vouchers through. For three
				// or more lines it uses the personenKonten layout, and a foreign-currency voucher
				// gets the variant in the second loop.
				case "torderel":
				{
					switch (gruppe.Count())
					{
					case 1:
						// The tax keys are cleared on the grouped instance itself, so the object
						// held in buchungsliste is changed as well. The second line of a pair is
						// not written.
						buchung = gruppe.First();
						// TORDEREL tax keys are cleared on every emitted line, including single-line
						// and two-line vouchers.
						buchung.BUCHSTEUERSL = string.Empty;
						buchung.OPSTEUERSL = string.Empty;
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						buchung.BUCHSTEUERSL = string.Empty;
						buchung.OPSTEUERSL = string.Empty;
						ListeBuchung.Add(buchung);
						break;
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						// fremdWaehrung turns true at the first line whose WAEHRUNGSID is
						// non-empty and is not "eur" in any letter case. Null or empty IDs never
						// set it.
						bool fremdWaehrung = false;
						for (int i = 0; i < liste.Count; i++)
						{
							if (!string.IsNullOrEmpty(liste[i].WAEHRUNGSID) && !liste[i].WAEHRUNGSID.ToLower().Equals("eur"))
							{
								fremdWaehrung = true;
								break;
							}
						}
						List<string> personenKonten = new List<string>();
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].KONTO);
							}
							else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].GEGENKONTO);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						if (personenKonten.Count == 0)
						{
							fall = 0;
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						hauptGegenkonto = string.Empty;
						// In the non-foreign path both tax keys are cleared on every line written,
						// head included. The break after this loop leaves the switch section, so
						// the loop that follows runs only for foreign-currency vouchers.
						if (!fremdWaehrung)
						{
							for (int i = 0; i < liste.Count; i++)
							{
								if (fall == 0)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = "A";
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.KOST1 = string.Empty;
										buchung.KOST2 = string.Empty;
										buchung.GKOST1 = string.Empty;
										buchung.GKOST2 = string.Empty;
										buchung.BUCHSTEUERSL = string.Empty;
										buchung.OPSTEUERSL = string.Empty;
										hauptKonto = buchung.KONTO;
										hauptBezeichnung = buchung.UKONTO_KONTO;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										buchung.BUCHSTEUERSL = string.Empty;
										buchung.OPSTEUERSL = string.Empty;
										ListeBuchung.Add(buchung);
									}
								}
								else if (fall == 1)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										hauptKonto = buchung.KONTO;
										hauptBezeichnung = buchung.UKONTO_KONTO;
										hauptGegenkonto = buchung.GEGENKONTO;
										buchung.GEGENKONTO = string.Empty;
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.KOST1 = string.Empty;
										buchung.KOST2 = string.Empty;
										buchung.GKOST1 = string.Empty;
										buchung.GKOST2 = string.Empty;
										buchung.BUCHSTEUERSL = string.Empty;
										buchung.OPSTEUERSL = string.Empty;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										buchung.BUCHSTEUERSL = string.Empty;
										buchung.OPSTEUERSL = string.Empty;
										ListeBuchung.Add(buchung);
									}
								}
								else if (fall == 2)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.BUCHSTEUERSL = string.Empty;
										buchung.OPSTEUERSL = string.Empty;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.BUCHSTEUERSL = string.Empty;
										buchung.OPSTEUERSL = string.Empty;
										ListeBuchung.Add(buchung);
									}
								}
							}
							break;
						}
						// Foreign-currency vouchers: in fall 0 and fall 1 the head line is only
						// read for hauptKonto and hauptBezeichnung and is not written, unlike the
						// loop above. The head's tax keys are therefore never cleared, and fall 2
						// is written the same way as in the first loop.
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									buchung.BUCHSTEUERSL = string.Empty;
									buchung.OPSTEUERSL = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 1)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									buchung.BUCHSTEUERSL = string.Empty;
									buchung.OPSTEUERSL = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 2)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									buchung.BUCHSTEUERSL = string.Empty;
									buchung.OPSTEUERSL = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									buchung.BUCHSTEUERSL = string.Empty;
									buchung.OPSTEUERSL = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				// kontoModus and fall are reset for every group here. fall only becomes 1 in the
				// default case, when the head found there is neither "D" nor "K".
				case "eurodata":
				case "edrewe-bwa":
				case "microdat rodat":
				{
					kontoModus = 0;
					fall = 0;
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					// Both lines of a pair come in, but only the first is written, unchanged.
					case 2:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 3:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						// Largest magnitude first, so the head is the line with the biggest
						// absolute amount, as in the agenda branch.
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								// Only a "D" or "K" head is written, with contra and cost fields
								// blanked, and it switches kontoModus to 1. Any other head is
								// neither written nor used as contra.
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									hauptKonto = buchung.KONTO;
									buchung.GEGENKONTO = "";
									buchung.UKONTO_GKONTO = "";
									buchung.BETRAG = buchung.BETRAG;
									buchung.KOST1 = "";
									buchung.KOST2 = "";
									buchung.GKOST1 = "";
									buchung.GKOST2 = "";
									ListeBuchung.Add(buchung);
									kontoModus = 1;
								}
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								// When the head was written, lines on the head's own account are
								// dropped and the rest are booked against it. When it was not,
								// each later line is written as a new Buchung with its contra
								// unchanged.
								if (kontoModus == 1)
								{
									if (buchung.KONTO == hauptKonto)
									{
										continue;
									}
									buchung.GEGENKONTO = hauptKonto;
								}
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						// This orders by KONTO as a number, so "10000" sorts before "9".
						liste = liste.OrderByDescending((Buchung maxBetrag) => Convert.ToInt64(maxBetrag.KONTO)).ToList();
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								double summe = 0.0;
								// The summing loop walks every line, the head included, so the
								// head's own amount is part of summe. The list is sorted by KONTO
								// descending, so the last match has the lowest account number.
								// Matching KONTO 10200 and 10100 leave the head on 10100.
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									buchung = new Buchung(liste[i]);
									for (int j = 0; j < liste.Count; j++)
									{
										// All lines of the head's account type are summed into
										// the head line, and each sum is rounded to 2 places. For
										// example, 10.005 plus 5 gives 15.01. The head's KONTO
										// becomes the last matching account, and the matched lines
										// are flagged "Skip".
										if (liste[j].TypKonto == buchung.TypKonto)
										{
											summe = Math.Round(summe + liste[j].BETRAG, 2);
											buchung.KONTO = liste[j].KONTO;
											liste[j].BU_FREIESFELD19 = "Skip";
											kontoModus = 1;
										}
									}
									// hauptKonto takes the rewritten KONTO. Later lines are
									// compared with, and booked against, that account rather than
									// the one the head line arrived with.
									hauptKonto = buchung.KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									buchung.GEGENKONTO = "";
									buchung.UKONTO_GKONTO = "";
									buchung.BETRAG = summe;
									buchung.KOST1 = "";
									buchung.KOST2 = "";
									buchung.GKOST1 = "";
									buchung.GKOST2 = "";
									ListeBuchung.Add(buchung);
									kontoModus = 1;
								}
								else
								{
									// A head of another type is not written. fall 1 then books
									// every later line against this KONTO without the "Skip" or
									// same-account checks, so summed lines cannot arise on that
									// path.
									hauptKonto = buchung.KONTO;
									fall = 1;
								}
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								if (fall == 1)
								{
									buchung.GEGENKONTO = hauptKonto;
									buchung.BETRAG = buchung.BETRAG;
								}
								else
								{
									// The "Skip" test reads the flag on the new Buchung, so it
									// relies on the constructor carrying BU_FREIESFELD19 over from
									// the flagged source line. Lines already on hauptKonto are
									// dropped as well.
									if (buchung.BU_FREIESFELD19 == "Skip" || buchung.KONTO == hauptKonto)
									{
										continue;
									}
									if (kontoModus == 1)
									{
										buchung.GEGENKONTO = hauptKonto;
									}
								}
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					}
					break;
				}
				// A single line passes through. Of a pair, the first line is kept unless its
				// GEGENKONTO equals faktoren.Neu_Skr_VerrechnungsKonto as a number, in which case
				// the last line is kept.
				case "fibunet":
				case "fibu.net":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
					{
						buchung = gruppe.First();
						// The comparison is numeric, so a GEGENKONTO such as "0001200" matches a
						// clearing account of 1200 here. A non-numeric contra throws before either
						// line is chosen.
						if (Convert.ToInt64(buchung.GEGENKONTO) != faktoren.Neu_Skr_VerrechnungsKonto)
						{
							buchung = gruppe.First();
						}
						else
						{
							buchung = gruppe.Last();
						}
						ListeBuchung.Add(buchung);
						break;
					}
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						List<string> personenKonten = new List<string>();
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].KONTO);
							}
							else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].GEGENKONTO);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						// summe is built only when there is one account above the threshold.
						// Example in group order: lines of 40.00 flagged "0", 60.00 flagged "1"
						// and 25.00 flagged "0". The first counts as the first such line and 60.00
						// counts by its flag, so summe is 100.00. FindIndex runs before the list
						// is re-sorted, so "first" means first in group order.
						double summe = 0.0;
						if (personenKonten.Count == 1)
						{
							for (int i = 0; i < liste.Count; i++)
							{
								// Personal lines flagged "0" in BU_FREIESFELD10 are written separately
								// and so are left out of the sum, except the first, which becomes the head.
								if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten & (liste[i].BU_FREIESFELD10 != "0" | liste.FindIndex(b => Convert.ToInt64(b.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten) == i))
								{
									summe += Math.Round(liste[i].BETRAG, 2);
								}
							}
						}
						if (personenKonten.Count == 0)
						{
							fall = 0;
							// Unlike the first provider group, fibu.net orders a fall 0 voucher by
							// absolute amount, so the head is the line of largest magnitude.
							liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						hauptGegenkonto = string.Empty;
						string belegDatum = string.Empty;
						string buchungsTag = string.Empty;
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = "A";
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 1)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									// The head carries the rounded summe instead of its own
									// amount, and its BELEGDATUM and BUCHUNGSDATUMTAG are kept for
									// the lines written after it.
									buchung.BETRAG = Math.Round(summe, 2);
									belegDatum = buchung.BELEGDATUM;
									buchungsTag = buchung.BUCHUNGSDATUMTAG;
									buchung.GEGENKONTO = string.Empty;
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									// After the head, only lines flagged "0" in BU_FREIESFELD10
									// are written, dated like the head and booked against it.
									// Lines with any other flag are dropped; for those above the
									// threshold their amount already sits in the head's summe.
									if (buchung.BU_FREIESFELD10 == "0")
									{
										buchung.BUCHUNGSDATUMTAG = buchungsTag;
										buchung.BELEGDATUM = belegDatum;
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										ListeBuchung.Add(buchung);
									}
								}
							}
							else if (fall == 2)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				// GSD splits by count. One or two lines pass the first through, three or four use
				// kontoModus, and five or more use the local modus and sammelKonto. Both
				// multi-line paths test accounts against Neu_Skr_Von_Debitoren instead of
				// Neu_Skr_Bis_Sachkonten.
				case "gsd":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 3:
					case 4:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						kontoModus = 0;
						hauptKonto = "";
						// mehrereKonten becomes 1 when either the KONTO list or the GEGENKONTO
						// list holds more than one distinct account above Neu_Skr_Von_Debitoren.
						List<string> personenKonten = new List<string>();
						List<string> personenGegenkonten = new List<string>();
						int mehrereKonten = 0;
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								for (int j = 0; j < liste.Count; j++)
								{
									// These lists take accounts strictly above
									// Neu_Skr_Von_Debitoren, while the sum below also takes a
									// KONTO equal to it.
									if (Convert.ToInt64(liste[j].KONTO) > faktoren.Neu_Skr_Von_Debitoren)
									{
										personenKonten.Add(liste[j].KONTO);
									}
								}
								for (int j = 0; j < liste.Count; j++)
								{
									if (Convert.ToInt64(liste[j].GEGENKONTO) > faktoren.Neu_Skr_Von_Debitoren)
									{
										personenGegenkonten.Add(liste[j].GEGENKONTO);
									}
								}
								personenKonten = personenKonten.Distinct().ToList();
								personenGegenkonten = personenGegenkonten.Distinct().ToList();
								if (personenKonten.Count > 1 || personenGegenkonten.Count > 1)
								{
									mehrereKonten = 1;
								}
								// Every line with KONTO at or above Neu_Skr_Von_Debitoren adds its
								// amount, rounded to 2 places after each step. It also moves its
								// account onto the head and is flagged "Skip" on the source line.
								// With KONTO 10100 then 10050 in list order, the head ends on
								// 10050.
								double summe = 0.0;
								for (int j = 0; j < liste.Count; j++)
								{
									if (Convert.ToInt64(liste[j].KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
									{
										summe = Math.Round(summe + liste[j].BETRAG, 2);
										buchung.KONTO = liste[j].KONTO;
										liste[j].BU_FREIESFELD19 = "Skip";
									}
								}
								// This break leaves the line loop, not the switch, so nothing of
								// the voucher is written. That also covers a voucher with no KONTO
								// at or above the threshold, since its summe stays 0.0.
								if (summe == 0.0)
								{
									break;
								}
								// A "D" or "K" head keeps its own amount with one account and
								// carries summe with several. Either way it goes out with an empty
								// contra and sets kontoModus 1.
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									if (mehrereKonten == 0)
									{
										hauptKonto = buchung.KONTO;
										buchung.GEGENKONTO = "";
										buchung.UKONTO_GKONTO = "";
										buchung.BETRAG = buchung.BETRAG;
										kontoModus = 1;
										ListeBuchung.Add(buchung);
									}
									else if (mehrereKonten == 1)
									{
										hauptKonto = buchung.KONTO;
										buchung.GEGENKONTO = "";
										buchung.UKONTO_GKONTO = "";
										buchung.BETRAG = summe;
										kontoModus = 1;
										ListeBuchung.Add(buchung);
									}
								}
								else if (buchung.TypKonto == "S")
								{
									// An "S" head is booked against
									// faktoren.Neu_Skr_VerrechnungsKonto and resets mehrereKonten,
									// so all later lines take the single-account path. A head of
									// any other type is not written, and kontoModus stays 0.
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									mehrereKonten = 0;
									ListeBuchung.Add(buchung);
								}
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								string alterGegenkonto = buchung.GEGENKONTO;
								// On the single-account path no line is dropped: "Skip"-flagged
								// lines are written too. A line booked against itself first gets
								// faktoren.Neu_Skr_VerrechnungsKonto as KONTO.
								if (mehrereKonten == 0)
								{
									if (buchung.KONTO == buchung.GEGENKONTO)
									{
										buchung.KONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									}
									if (kontoModus == 1)
									{
										buchung.GEGENKONTO = hauptKonto;
										if (buchung.KONTO == buchung.GEGENKONTO)
										{
											buchung.KONTO = alterGegenkonto;
										}
									}
									if (kontoModus == 0)
									{
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									}
									ListeBuchung.Add(buchung);
								}
								else if (mehrereKonten == 1 && !buchung.BU_FREIESFELD19.Equals("Skip"))
								{
									// On the several-accounts path, lines already summed into the
									// head are left out by their "Skip" flag. The rest, when
									// booked against the head, take faktoren.Wj_Ende as
									// BELEGDATUM.
									if (buchung.KONTO == buchung.GEGENKONTO)
									{
										buchung.KONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									}
									if (kontoModus == 1)
									{
										buchung.GEGENKONTO = hauptKonto;
										if (buchung.KONTO == buchung.GEGENKONTO)
										{
											buchung.KONTO = alterGegenkonto;
										}
										buchung.BELEGDATUM = faktoren.Wj_Ende;
									}
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					// Five or more lines follow the same classification and summing as the
					// three-to-four case. The head layout differs: modus and sammelKonto replace
					// kontoModus and hauptKonto.
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						int modus = 0;
						string sammelKonto = "";
						List<string> personenKonten = new List<string>();
						List<string> personenGegenkonten = new List<string>();
						int mehrereKonten = 0;
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								for (int j = 0; j < liste.Count; j++)
								{
									if (Convert.ToInt64(liste[j].KONTO) > faktoren.Neu_Skr_Von_Debitoren)
									{
										personenKonten.Add(liste[j].KONTO);
									}
								}
								for (int j = 0; j < liste.Count; j++)
								{
									if (Convert.ToInt64(liste[j].GEGENKONTO) > faktoren.Neu_Skr_Von_Debitoren)
									{
										personenGegenkonten.Add(liste[j].GEGENKONTO);
									}
								}
								personenKonten = personenKonten.Distinct().ToList();
								personenGegenkonten = personenGegenkonten.Distinct().ToList();
								if (personenKonten.Count > 1 || personenGegenkonten.Count > 1)
								{
									mehrereKonten = 1;
								}
								// summe is rounded to 2 places after each addition, and the
								// matched source lines are flagged "Skip" for the zero check and
								// head logic below.
								double summe = 0.0;
								// In this branch the personal-line sum is built for single- and
								// multi-account vouchers. A voucher whose personal lines sum to 0
								// stops at the check below without emitting anything.
								if (mehrereKonten == 0 || mehrereKonten == 1)
								{
									for (int j = 0; j < liste.Count; j++)
									{
										if (Convert.ToInt64(liste[j].KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
										{
											summe = Math.Round(summe + liste[j].BETRAG, 2);
											buchung.KONTO = liste[j].KONTO;
											liste[j].BU_FREIESFELD19 = "Skip";
										}
									}
								}
								if (summe == 0.0)
								{
									break;
								}
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									// With one account the head carries summe and becomes
									// sammelKonto for the rest. With several, the head keeps its
									// own amount but stays on the rewritten KONTO and goes against
									// faktoren.Neu_Skr_VerrechnungsKonto.
									if (mehrereKonten == 0)
									{
										sammelKonto = buchung.KONTO;
										buchung.BETRAG = summe;
										buchung.GEGENKONTO = "";
										buchung.UKONTO_GKONTO = "";
										modus = 1;
										ListeBuchung.Add(buchung);
									}
									else if (mehrereKonten == 1)
									{
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = "";
										ListeBuchung.Add(buchung);
									}
								}
								else if (buchung.TypKonto == "S")
								{
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									modus = 0;
									mehrereKonten = 0;
									ListeBuchung.Add(buchung);
								}
							}
							else
							{
								buchung = new Buchung(liste[i]);
								if (mehrereKonten == 0)
								{
									if (buchung.KONTO == buchung.GEGENKONTO)
									{
										buchung.KONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									}
									// After rebooking to sammelKonto, a line left on sammelKonto
									// itself is dropped. This removes the summed lines in place of
									// a "Skip" check. The remaining lines take faktoren.Wj_Ende as
									// BELEGDATUM.
									if (modus == 1)
									{
										buchung.GEGENKONTO = sammelKonto;
										if (buchung.GEGENKONTO == buchung.KONTO)
										{
											continue;
										}
										buchung.BELEGDATUM = faktoren.Wj_Ende;
									}
									else if (modus == 0)
									{
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									}
									ListeBuchung.Add(buchung);
								}
								else if (mehrereKonten == 1)
								{
									// With several accounts every later line goes against
									// faktoren.Neu_Skr_VerrechnungsKonto. "Skip" flags are not
									// checked here, so the summed lines are written too.
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = "";
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				// HMD passes the first line of one- or two-line vouchers through and rebuilds
				// three or more lines with the personenKonten layout. It also uses a Soll/Haben
				// count that can switch fall 0 to the clearing account.
				case "hmd":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						double summe = 0.0;
						List<string> personenKonten = new List<string>();
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].KONTO);
							}
							else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].GEGENKONTO);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						if (personenKonten.Count == 0)
						{
							fall = 0;
							liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							// KONTO amounts above the threshold are summed for the head, and those
							// source lines are flagged in BU_FREIESFELD12, not BU_FREIESFELD19 as
							// in other branches. When the single account appears only as
							// GEGENKONTO, nothing is flagged and summe stays 0.
							for (int i = 0; i < liste.Count; i++)
							{
								if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
								{
									summe += liste[i].BETRAG;
									liste[i].BU_FREIESFELD12 = "Skip";
								}
							}
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						else
						{
							fall = 2;
							for (int i = 0; i < liste.Count; i++)
							{
								if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
								{
									summe += liste[i].BETRAG;
									liste[i].BU_FREIESFELD12 = "Skip";
								}
							}
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						// A line counts as Soll when BetragSoll is non-zero, and as Haben only
						// otherwise. A line with both at zero counts for neither.
						int anzahlSoll = 0;
						int anzahlHaben = 0;
						for (int i = 0; i < liste.Count; i++)
						{
							if (liste[i].BetragSoll != 0.0)
							{
								anzahlSoll++;
							}
							else if (liste[i].BetragHaben != 0.0)
							{
								anzahlHaben++;
							}
						}
						hauptKonto = "";
						hauptBezeichnung = "";
						hauptGegenkonto = "";
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									// More than one Soll line and more than one Haben line send
									// every line against faktoren.Neu_Skr_VerrechnungsKonto. Two
									// of each do that, while three Soll and one Haben keep the "A"
									// head layout.
									if (anzahlSoll > 1 && anzahlHaben > 1)
									{
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										ListeBuchung.Add(buchung);
									}
									else
									{
										buchung.GEGENKONTO = "A";
										buchung.KOST1 = string.Empty;
										buchung.KOST2 = string.Empty;
										buchung.GKOST1 = string.Empty;
										buchung.GKOST2 = string.Empty;
										buchung.UKONTO_GKONTO = string.Empty;
										hauptKonto = buchung.KONTO;
										hauptBezeichnung = buchung.UKONTO_KONTO;
										ListeBuchung.Add(buchung);
									}
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									if (anzahlSoll > 1 && anzahlHaben > 1)
									{
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										ListeBuchung.Add(buchung);
									}
									else
									{
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										ListeBuchung.Add(buchung);
									}
								}
							}
							else if (fall == 1)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									buchung.GEGENKONTO = string.Empty;
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									// The head's amount becomes the rounded sum of the flagged
									// lines. If no line was flagged, the head goes out with 0.
									buchung.BETRAG = Math.Round(summe, 2);
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									// Flagged lines are already inside the head's amount and are
									// not written again.
									if (!(buchung.BU_FREIESFELD12 == "Skip"))
									{
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										ListeBuchung.Add(buchung);
									}
								}
							}
							else if (fall == 2)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									// With several accounts each line goes against
									// faktoren.Neu_Skr_VerrechnungsKonto, and the sum built above
									// is not used.
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				// This case has no braces. Each count path ends in its own break, and the
				// unlabelled block after the pair test handles three or more lines.
				case "microsoftdynamicsbtr":
					if (gruppe.Count() == 1)
					{
						buchung = gruppe.First();
						// A single line with amount 0 is dropped. Any other single line is written
						// as the grouped instance.
						if (buchung.BETRAG != 0.0)
						{
							ListeBuchung.Add(buchung);
						}
						break;
					}
					if (gruppe.Count() == 2)
					{
						Buchung erste = gruppe.First();
						Buchung letzte = gruppe.Last();
						// The paths below change and add the grouped instances themselves, not new
						// Buchung objects. Both contras are converted here because & does not
						// short-circuit, so a non-numeric contra on either line throws.
						if (Convert.ToInt64(erste.GEGENKONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(letzte.GEGENKONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							ListeBuchung.Add(erste);
							if (letzte.KONTO != letzte.GEGENKONTO)
							{
								ListeBuchung.Add(letzte);
							}
						}
						else if (erste.GEGENKONTO.Equals("0"))
						{
							// A first line with contra "0" takes the last line's KONTO as contra.
							// It is written only if that does not book it against itself, and the
							// last line is not written.
							erste.GEGENKONTO = letzte.KONTO;
							if (erste.KONTO != erste.GEGENKONTO)
							{
								ListeBuchung.Add(erste);
							}
						}
						else if (erste.KONTO == erste.GEGENKONTO)
						{
							// The first line is booked against itself here, so only letzte.KONTO
							// == erste.KONTO decides the inner test. If that fails and the last
							// line's contra is "0", only the last line is written, booked against
							// the first line's account. Otherwise nothing is written.
							if (letzte.KONTO != letzte.GEGENKONTO)
							{
								if (erste.KONTO == erste.GEGENKONTO & letzte.KONTO == erste.KONTO)
								{
									erste.GEGENKONTO = letzte.GEGENKONTO;
									ListeBuchung.Add(erste);
									ListeBuchung.Add(letzte);
								}
								else if (letzte.GEGENKONTO == "0")
								{
									letzte.GEGENKONTO = erste.GEGENKONTO;
									ListeBuchung.Add(letzte);
								}
							}
							else
							{
								// Both lines booked against themselves go out against
								// faktoren.Neu_Skr_VerrechnungsKonto.
								erste.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								ListeBuchung.Add(erste);
								letzte.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								ListeBuchung.Add(letzte);
							}
						}
						else
						{
							// In every other pair only the first line is written, and the second
							// is dropped.
							ListeBuchung.Add(erste);
						}
						break;
					}
					{
						List<Buchung> liste = new List<Buchung>();
						List<Buchung> restListe = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						List<string> personenKonten = new List<string>();
						// alleKonten keeps duplicates, so its Count is the number of lines that
						// involve an account above the threshold. anzahlKonto counts those found
						// through KONTO, anzahlGegenkonto those found only through GEGENKONTO.
						List<string> alleKonten = new List<string>();
						int anzahlKonto = 0;
						int anzahlGegenkonto = 0;
						double summe = 0.0;
						foreach (Buchung eintrag in liste)
						{
							if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(eintrag.KONTO);
								anzahlKonto++;
							}
							else if (Convert.ToInt64(eintrag.GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(eintrag.GEGENKONTO);
								anzahlGegenkonto++;
							}
						}
						alleKonten = personenKonten.ToList();
						personenKonten = personenKonten.Distinct().ToList();
						if (personenKonten.Count == 0)
						{
							// Largest magnitude first, with the negative amount first among equal
							// magnitudes. For example, 200, -200 and 50 become -200, 200, 50.
							liste = liste.OrderByDescending((Buchung b) => Math.Abs(b.BETRAG)).ThenBy((Buchung d) => d.BETRAG).ToList();
							fall = 0;
							foreach (Buchung eintrag in liste)
							{
								summe += Math.Round(eintrag.BETRAG, 2);
							}
							summe = Math.Round(summe, 2);
							// When the voucher does not balance to 0.00, lines that already carry
							// a contra other than "0" are written unchanged as grouped instances.
							// Only the "0"-contra lines stay in liste for the fall 0 head layout
							// below.
							if (Math.Round(summe, 2) != 0.0)
							{
								summe = 0.0;
								List<Buchung> offeneBuchungen = new List<Buchung>();
								foreach (Buchung eintrag in liste)
								{
									if (eintrag.GEGENKONTO != "0")
									{
										ListeBuchung.Add(eintrag);
										continue;
									}
									offeneBuchungen.Add(eintrag);
									summe += Math.Round(eintrag.BETRAG, 2);
								}
								liste.Clear();
								liste = offeneBuchungen;
								liste = liste.OrderByDescending((Buchung b) => Math.Abs(b.BETRAG)).ToList();
							}
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							// When the account only occurs as GEGENKONTO, the list is ordered by
							// GEGENKONTO, then by amount, both descending. The swap below turns
							// those contras into KONTO, so the list is already in the head-first
							// order the loop expects.
							if (anzahlKonto > 0)
							{
								liste = liste.OrderByDescending((Buchung k) => Convert.ToInt64(k.KONTO)).ToList();
							}
							else
							{
								liste = liste.OrderByDescending((Buchung k) => Convert.ToInt64(k.GEGENKONTO)).ThenByDescending((Buchung b) => b.BETRAG).ToList();
							}
							// The swap exchanges account and contra with their labels and negates
							// the amount on the source lines. For example, 1200/10000 at 50.00
							// becomes 10000/1200 at -50.00.
							if (anzahlKonto == 0 & anzahlGegenkonto > 0)
							{
								foreach (Buchung eintrag in liste)
								{
									string gegenkonto = eintrag.GEGENKONTO;
									string konto = eintrag.KONTO;
									string ukontoGkonto = eintrag.UKONTO_GKONTO;
									string ukontoKonto = eintrag.UKONTO_KONTO;
									eintrag.KONTO = gegenkonto;
									eintrag.GEGENKONTO = konto;
									eintrag.UKONTO_KONTO = ukontoGkonto;
									eintrag.UKONTO_GKONTO = ukontoKonto;
									eintrag.BETRAG *= -1.0;
								}
							}
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung b) => Convert.ToInt64(b.KONTO)).ToList();
						}
						bool nurZahlungen = false;
						int anzahlBank = 0;
						double summePersonenkonto = 0.0;
						// The payment and summing tests run only for one account above the
						// threshold that occurs on more than one line and at least once as KONTO.
						if (personenKonten.Count == 1 & alleKonten.Count > 1 & anzahlKonto > 0)
						{
							List<Buchung> bankBuchungen = new List<Buchung>();
							foreach (Buchung eintrag in liste)
							{
								// nurZahlungen ends true only if every line's BU_FREIESFELD12 is
								// "zahlung" in any case. The loop stops at the first other line,
								// so bank lines after it are not counted.
								if (eintrag.BU_FREIESFELD12.ToLower().Equals("zahlung"))
								{
									nurZahlungen = true;
								}
								else
								{
									nurZahlungen = false;
									break;
								}
								if (eintrag.BU_FREIESFELD13.ToLower().Equals("bankkonto"))
								{
									anzahlBank++;
									bankBuchungen.Add(eintrag);
								}
							}
							if (nurZahlungen & anzahlBank > 1)
							{
								List<double> bankBetraege = new List<double>();
								double minBetrag = 0.0;
								foreach (Buchung eintrag in bankBuchungen)
								{
									bankBetraege.Add(eintrag.BETRAG);
								}
								// Min compares signed amounts, so bank lines -500 and -120 give
								// -500. A "sachkonto" line of +500 and a "bankkonto" line of -500
								// each count a hit, and other lines go to restListe. Exactly two
								// hits give fall 5. A second -500 bank line makes three, leaving
								// fall at 1.
								minBetrag = bankBetraege.Min();
								int treffer = 0;
								foreach (Buchung eintrag in liste)
								{
									if (Math.Abs(eintrag.BETRAG) != Math.Abs(minBetrag))
									{
										restListe.Add(eintrag);
									}
									else if (eintrag.BETRAG == minBetrag * -1.0 & eintrag.BU_FREIESFELD13.ToLower().Equals("sachkonto"))
									{
										treffer++;
									}
									else if (eintrag.BETRAG == minBetrag & eintrag.BU_FREIESFELD13.ToLower().Equals("bankkonto"))
									{
										treffer++;
									}
									else
									{
										restListe.Add(eintrag);
									}
								}
								if (treffer == 2)
								{
									fall = 5;
								}
							}
							else
							{
								// Otherwise the amounts of lines whose KONTO is above the
								// threshold are summed for the head and flagged with lowercase
								// "skip". fall becomes 4.
								foreach (Buchung eintrag in liste)
								{
									if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
									{
										summePersonenkonto += eintrag.BETRAG;
										eintrag.BU_FREIESFELD19 = "skip";
									}
								}
								fall = 4;
							}
						}
						// Checked only with one account above the threshold. When exactly one such
						// KONTO has contra 0, the loop overwrites vortragsKennung on every line,
						// so only the last line in liste decides. If that line qualifies with
						// BU_FREIESFELD11 "ja", fall 3 replaces fall 4 or 5.
						bool vortragsKennung = false;
						if (personenKonten.Count == 1)
						{
							List<long> offenePersonenKonten = new List<long>();
							foreach (Buchung eintrag in liste)
							{
								if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten & Convert.ToInt64(eintrag.GEGENKONTO) == 0L)
								{
									offenePersonenKonten.Add(Convert.ToInt64(eintrag.KONTO));
								}
							}
							offenePersonenKonten = offenePersonenKonten.Distinct().ToList();
							if (offenePersonenKonten.Count == 1)
							{
								foreach (Buchung eintrag in liste)
								{
									if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten & Convert.ToInt64(eintrag.GEGENKONTO) == 0L & eintrag.BU_FREIESFELD11.ToLower().Equals("ja"))
									{
										vortragsKennung = true;
									}
									else
									{
										vortragsKennung = false;
									}
								}
								if (vortragsKennung)
								{
									fall = 3;
								}
							}
						}
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						hauptGegenkonto = string.Empty;
						string buchungsTag = string.Empty;
						string belegDatum = string.Empty;
						double ersterBetrag = 0.0;
						// Falls 0 to 4 write from liste and fall 5 from restListe. Each written
						// line's BELEGNR2 gets "A" plus the fall number and an underscore as
						// prefix.
						if (fall <= 4)
						{
							for (int i = 0; i < liste.Count; i++)
							{
								if (fall == 0)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = "A";
										buchung.KOST1 = string.Empty;
										buchung.KOST2 = string.Empty;
										buchung.GKOST1 = string.Empty;
										buchung.GKOST2 = string.Empty;
										buchung.UKONTO_GKONTO = string.Empty;
										hauptKonto = buchung.KONTO;
										hauptBezeichnung = buchung.UKONTO_KONTO;
										// In fall 0 the head's BELEGDATUM is copied onto every
										// later line.
										belegDatum = buchung.BELEGDATUM;
										buchung.BELEGNR2 = "A0_" + buchung.BELEGNR2;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.BELEGDATUM = belegDatum;
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										buchung.BELEGNR2 = "A0_" + buchung.BELEGNR2;
										ListeBuchung.Add(buchung);
									}
								}
								else if (fall == 1)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										hauptKonto = buchung.KONTO;
										hauptBezeichnung = buchung.UKONTO_KONTO;
										hauptGegenkonto = buchung.GEGENKONTO;
										buchungsTag = buchung.BUCHUNGSDATUMTAG;
										belegDatum = buchung.BELEGDATUM;
										ersterBetrag = buchung.BETRAG;
										buchung.GEGENKONTO = string.Empty;
										buchung.KOST1 = string.Empty;
										buchung.KOST2 = string.Empty;
										buchung.GKOST1 = string.Empty;
										buchung.GKOST2 = string.Empty;
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.BELEGNR2 = "A1_" + buchung.BELEGNR2;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										// A later line is written only if its amount differs from
										// the head's and is not a mirror of it. With a head of
										// 100.00, a line of 100.00 is dropped, and so is a line of
										// -100.00 whose AltKonto equals its AltGegenkonto.
										if (buchung.BETRAG != ersterBetrag)
										{
											buchung.BUCHUNGSDATUMTAG = buchungsTag;
											buchung.BELEGDATUM = belegDatum;
											buchung.GEGENKONTO = hauptKonto;
											// A line that would end up booked against itself takes
											// the head's original contra as KONTO.
											if (buchung.KONTO == buchung.GEGENKONTO)
											{
												buchung.KONTO = hauptGegenkonto;
											}
											if (!(buchung.AltKonto == buchung.AltGegenkonto & Math.Abs(buchung.BETRAG) == Math.Abs(ersterBetrag)))
											{
												buchung.BELEGNR2 = "A1_" + buchung.BELEGNR2;
												buchung.UKONTO_GKONTO = hauptBezeichnung;
												ListeBuchung.Add(buchung);
											}
										}
									}
								}
								else if (fall == 2)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.BELEGNR2 = "A2_" + buchung.BELEGNR2;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = string.Empty;
										buchung.BELEGNR2 = "A2_" + buchung.BELEGNR2;
										ListeBuchung.Add(buchung);
									}
								}
								else if (fall == 3)
								{
									// fall 3 has no head: every line, the first included, goes
									// against faktoren.Neu_Skr_VerrechnungsKonto.
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									buchung.BELEGNR2 = "A3_" + buchung.BELEGNR2;
									ListeBuchung.Add(buchung);
								}
								else if (fall == 4)
								{
									if (i == 0)
									{
										buchung = new Buchung(liste[i]);
										hauptKonto = buchung.KONTO;
										hauptBezeichnung = buchung.UKONTO_KONTO;
										hauptGegenkonto = buchung.GEGENKONTO;
										buchungsTag = buchung.BUCHUNGSDATUMTAG;
										belegDatum = buchung.BELEGDATUM;
										// The fall 4 head carries summePersonenkonto, the sum of
										// the lines flagged "skip", instead of its own amount.
										buchung.BETRAG = summePersonenkonto;
										buchung.GEGENKONTO = string.Empty;
										buchung.KOST1 = string.Empty;
										buchung.KOST2 = string.Empty;
										buchung.GKOST1 = string.Empty;
										buchung.GKOST2 = string.Empty;
										buchung.UKONTO_GKONTO = string.Empty;
										belegDatum = buchung.BELEGDATUM;
										buchung.BELEGNR2 = "A4_" + buchung.BELEGNR2;
										ListeBuchung.Add(buchung);
									}
									else if (i > 0)
									{
										buchung = new Buchung(liste[i]);
										// The lowercase "skip" set above keeps the summed lines
										// out. The check reads the flag on the new Buchung.
										if (string.IsNullOrEmpty(buchung.BU_FREIESFELD19) || !buchung.BU_FREIESFELD19.Equals("skip"))
										{
											buchung.BUCHUNGSDATUMTAG = buchungsTag;
											buchung.BELEGDATUM = belegDatum;
											buchung.GEGENKONTO = hauptKonto;
											if (buchung.KONTO == buchung.GEGENKONTO)
											{
												buchung.KONTO = hauptGegenkonto;
											}
											// ersterBetrag is still 0.0 in fall 4, so this test
											// drops only zero-amount lines whose AltKonto equals
											// their AltGegenkonto.
											if (!(buchung.AltKonto == buchung.AltGegenkonto & Math.Abs(buchung.BETRAG) == Math.Abs(ersterBetrag)))
											{
												buchung.UKONTO_GKONTO = hauptBezeichnung;
												buchung.BELEGNR2 = "A4_" + buchung.BELEGNR2;
												ListeBuchung.Add(buchung);
											}
										}
									}
								}
							}
						}
						if (fall == 5)
						{
							// fall 5 builds the head from restListe[0]. The matched bank and
							// sachkonto pair was kept out of restListe and is not written.
							for (int i = 0; i < restListe.Count; i++)
							{
								if (i == 0)
								{
									buchung = new Buchung(restListe[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									buchungsTag = buchung.BUCHUNGSDATUMTAG;
									belegDatum = buchung.BELEGDATUM;
									buchung.GEGENKONTO = string.Empty;
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									buchung.BELEGNR2 = "A5_" + buchung.BELEGNR2;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(restListe[i]);
									buchung.BUCHUNGSDATUMTAG = buchungsTag;
									buchung.BELEGDATUM = belegDatum;
									buchung.GEGENKONTO = hauptKonto;
									if (buchung.KONTO == buchung.GEGENKONTO)
									{
										buchung.KONTO = hauptGegenkonto;
									}
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									buchung.BELEGNR2 = "A5_" + buchung.BELEGNR2;
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
				// These providers tag BELEGNR2 with "C1_" or "C2_" for one or two lines. Three or
				// more lines get "A" plus the fall number, as in the microsoftdynamicsbtr branch.
				case "microsoftdynamics365":
				case "microsoftdynamicsche":
				case "microsoftdynamicsli":
				case "microsoftdynamicsus":
				case "microsoftdynamicsde":
				case "navision":
				{
					switch (gruppe.Count())
					{
					case 1:
					{
						buchung = gruppe.First();
						// A single line with amount 0 is dropped; any other is prefixed and
						// written as the grouped instance.
						if (buchung.BETRAG == 0.0)
						{
							break;
						}
						buchung.BELEGNR2 = "C1_" + buchung.BELEGNR2;
						ListeBuchung.Add(buchung);
						break;
					}
					case 2:
					{
						buchung = gruppe.First();
						// A "0" contra takes the last line's KONTO, and the pair is dropped if
						// that books the first line against itself.
						if (buchung.GEGENKONTO.Equals("0"))
						{
							buchung.GEGENKONTO = gruppe.Last().KONTO;
							if (buchung.KONTO == buchung.GEGENKONTO)
							{
								break;
							}
						}
						// A first line originally booked against itself yields two new records,
						// built from the first and the last line, each against
						// faktoren.Neu_Skr_VerrechnungsKonto. Otherwise only the first line is
						// written.
						if (buchung.KONTO == buchung.GEGENKONTO)
						{
							buchung = new Buchung(gruppe.First());
							buchung.BELEGNR2 = "C2_" + buchung.BELEGNR2;
							buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
							ListeBuchung.Add(buchung);
							buchung = new Buchung(gruppe.Last());
							buchung.BELEGNR2 = "C2_" + buchung.BELEGNR2;
							buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
							ListeBuchung.Add(buchung);
						}
						else
						{
							buchung.BELEGNR2 = "C2_" + buchung.BELEGNR2;
							ListeBuchung.Add(buchung);
						}
						break;
					}
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						// personenBetraege collects the amounts of lines involving an account
						// above the threshold, and sachBetraege the rest. Both feed the size test
						// for fall 1 below.
						List<double> personenBetraege = new List<double>();
						List<double> sachBetraege = new List<double>();
						List<string> personenKonten = new List<string>();
						foreach (Buchung eintrag in liste)
						{
							if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(eintrag.KONTO);
								personenBetraege.Add(eintrag.BETRAG);
							}
							else if (Convert.ToInt64(eintrag.GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(eintrag.GEGENKONTO);
								personenBetraege.Add(eintrag.BETRAG);
							}
							else
							{
								sachBetraege.Add(eintrag.BETRAG);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						// fall 0 here keeps group order, with no sorting.
						if (personenKonten.Count == 0)
						{
							fall = 0;
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							liste = liste.OrderByDescending((Buchung k) => Convert.ToInt64(k.KONTO)).ToList();
							double maxPersonen;
							double maxSach;
							// Max works on signed amounts before Abs, so sach amounts -900 and 100
							// give maxSach 100. fall 2 follows only when that value's magnitude
							// exceeds the magnitude of the largest signed personenBetraege value.
							// More than five lines also force fall 2.
							if (sachBetraege.Count() > 0)
							{
								maxPersonen = personenBetraege.Max();
								maxSach = sachBetraege.Max();
								if (personenKonten.Count == 1 && Math.Abs(maxSach) > Math.Abs(maxPersonen))
								{
									fall = 2;
								}
							}
							if (liste.Count() > 5)
							{
								fall = 2;
							}
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung b) => Convert.ToInt64(b.KONTO)).ToList();
						}
						bool vortragsKennung = false;
						if (personenKonten.Count == 1)
						{
							List<long> offenePersonenKonten = new List<long>();
							foreach (Buchung eintrag in liste)
							{
								if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten & Convert.ToInt64(eintrag.GEGENKONTO) == 0L)
								{
									offenePersonenKonten.Add(Convert.ToInt64(eintrag.KONTO));
								}
							}
							offenePersonenKonten = offenePersonenKonten.Distinct().ToList();
							if (offenePersonenKonten.Count == 1)
							{
								foreach (Buchung eintrag in liste)
								{
									if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten & Convert.ToInt64(eintrag.GEGENKONTO) == 0L & eintrag.BU_FREIESFELD11.ToLower().Equals("ja"))
									{
										vortragsKennung = true;
									}
									else
									{
										vortragsKennung = false;
									}
								}
								if (vortragsKennung)
								{
									fall = 3;
								}
							}
						}
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						hauptGegenkonto = string.Empty;
						string buchungsTag = string.Empty;
						string belegDatum = string.Empty;
						double ersterBetrag = 0.0;
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								// In fall 0 the head only supplies account, label and dates and is
								// not added to ListeBuchung. Only the other lines appear, each
								// booked against it.
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = "A";
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									belegDatum = buchung.BELEGDATUM;
									buchungsTag = buchung.BUCHUNGSDATUMTAG;
									buchung.BELEGNR2 = "A0_" + buchung.BELEGNR2;
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									buchung.BELEGDATUM = belegDatum;
									buchung.BUCHUNGSDATUMTAG = buchungsTag;
									buchung.BELEGNR2 = "A0_" + buchung.BELEGNR2;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 1)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									belegDatum = buchung.BELEGDATUM;
									buchungsTag = buchung.BUCHUNGSDATUMTAG;
									buchung.BELEGNR2 = "A1_" + buchung.BELEGNR2;
									ersterBetrag = buchung.BETRAG;
									buchung.GEGENKONTO = string.Empty;
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									// A later line with exactly the head's amount is dropped.
									// Unlike the microsoftdynamicsbtr branch, there is no AltKonto
									// test for mirrored amounts.
									if (buchung.BETRAG != ersterBetrag)
									{
										buchung.BELEGDATUM = belegDatum;
										buchung.BUCHUNGSDATUMTAG = buchungsTag;
										buchung.BELEGNR2 = "A1_" + buchung.BELEGNR2;
										buchung.GEGENKONTO = hauptKonto;
										if (buchung.KONTO == buchung.GEGENKONTO)
										{
											buchung.KONTO = hauptGegenkonto;
										}
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										ListeBuchung.Add(buchung);
									}
								}
							}
							else if (fall == 2)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									buchung.BELEGNR2 = "A2_" + buchung.BELEGNR2;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									buchung.BELEGNR2 = "A2_" + buchung.BELEGNR2;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 3)
							{
								buchung = new Buchung(liste[i]);
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								buchung.BELEGNR2 = "A3_" + buchung.BELEGNR2;
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					}
					break;
				}
				// MYFACTORY passes the first line of one- or two-line vouchers through. Three or
				// more lines use the personenKonten count, but only fall 0 builds a head.
				case "myfactory":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						List<string> personenKonten = new List<string>();
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].KONTO);
							}
							else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].GEGENKONTO);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						if (personenKonten.Count == 0)
						{
							fall = 0;
							liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						}
						else if (personenKonten.Count == 1)
						{
							fall = 1;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						hauptGegenkonto = string.Empty;
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								// The fall 0 head is not written; it only serves as contra and
								// label for the lines after it.
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall >= 1)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				case "novaline":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						// The contra is set to faktoren.Neu_Skr_VerrechnungsKonto before the three
						// comparisons. So BUCHUNGSSL "7" with BetragSaldovortrag = BETRAG, or else
						// "4", depends only on whether that account equals Neu_Skr_Sv_Sach,
						// Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred.
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
						{
							buchung.BUCHUNGSSL = "7";
							buchung.BetragSaldovortrag = buchung.BETRAG;
						}
						else if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
						{
							buchung.BUCHUNGSSL = "7";
							buchung.BetragSaldovortrag = buchung.BETRAG;
						}
						else if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
						{
							buchung.BUCHUNGSSL = "7";
							buchung.BetragSaldovortrag = buchung.BETRAG;
						}
						else
						{
							buchung.BUCHUNGSSL = "4";
						}
						ListeBuchung.Add(buchung);
						break;
					case 2:
						// Of a pair only the last line is written, booked against the first line's
						// KONTO. The same three comparisons then run on that account.
						buchung = gruppe.Last();
						buchung.GEGENKONTO = gruppe.First().KONTO;
						if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
						{
							buchung.BUCHUNGSSL = "7";
							buchung.BetragSaldovortrag = buchung.BETRAG;
						}
						else if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
						{
							buchung.BUCHUNGSSL = "7";
							buchung.BetragSaldovortrag = buchung.BETRAG;
						}
						else if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
						{
							buchung.BUCHUNGSSL = "7";
							buchung.BetragSaldovortrag = buchung.BETRAG;
						}
						else
						{
							buchung.BUCHUNGSSL = "4";
						}
						ListeBuchung.Add(buchung);
						break;
					// Three or more lines are each rebuilt against
					// faktoren.Neu_Skr_VerrechnungsKonto with their contra label cleared, and no
					// line is dropped.
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						for (int i = 0; i < liste.Count; i++)
						{
							buchung = new Buchung(liste[i]);
							buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
							buchung.UKONTO_GKONTO = string.Empty;
							ListeBuchung.Add(buchung);
						}
						break;
					}
					}
					break;
				}
				// POWERBIRD passes the first line of one- or two-line vouchers through. For three
				// or more it uses the magnitude-ordered head logic of the GSD three-to-four case,
				// differing where noted.
				case "powerbird":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						// Largest magnitude first, so the head is the line with the biggest
						// absolute amount.
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						kontoModus = 0;
						hauptKonto = "";
						List<string> personenKonten = new List<string>();
						List<string> personenGegenkonten = new List<string>();
						int mehrereKonten = 0;
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								for (int j = 0; j < liste.Count; j++)
								{
									if (Convert.ToInt64(liste[j].KONTO) > faktoren.Neu_Skr_Von_Debitoren)
									{
										personenKonten.Add(liste[j].KONTO);
									}
								}
								for (int j = 0; j < liste.Count; j++)
								{
									if (Convert.ToInt64(liste[j].GEGENKONTO) > faktoren.Neu_Skr_Von_Debitoren)
									{
										personenGegenkonten.Add(liste[j].GEGENKONTO);
									}
								}
								personenKonten = personenKonten.Distinct().ToList();
								personenGegenkonten = personenGegenkonten.Distinct().ToList();
								if (personenKonten.Count > 1 || personenGegenkonten.Count > 1)
								{
									mehrereKonten = 1;
								}
								double summe = 0.0;
								// Unlike GSD, the sum and its "Skip" flags are built only with
								// several accounts. With one account the head keeps its own
								// amount, and the zero check below never stops the voucher.
								if (mehrereKonten == 1)
								{
									for (int j = 0; j < liste.Count; j++)
									{
										if (Convert.ToInt64(liste[j].KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
										{
											summe = Math.Round(summe + liste[j].BETRAG, 2);
											buchung.KONTO = liste[j].KONTO;
											liste[j].BU_FREIESFELD19 = "Skip";
										}
									}
								}
								// This break leaves the line loop, so a several-accounts voucher
								// whose summed lines total 0.00 writes nothing.
								if (mehrereKonten == 1 && summe == 0.0)
								{
									break;
								}
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									if (mehrereKonten == 0)
									{
										hauptKonto = buchung.KONTO;
										buchung.GEGENKONTO = "";
										buchung.UKONTO_GKONTO = "";
										buchung.BETRAG = buchung.BETRAG;
										kontoModus = 1;
										ListeBuchung.Add(buchung);
									}
									else if (mehrereKonten == 1)
									{
										hauptKonto = buchung.KONTO;
										buchung.GEGENKONTO = "";
										buchung.UKONTO_GKONTO = "";
										buchung.BETRAG = summe;
										kontoModus = 1;
										ListeBuchung.Add(buchung);
									}
								}
								else if (buchung.TypKonto == "S" && !(buchung.KONTO == buchung.GEGENKONTO))
								{
									// An "S" head booked against itself is not written. Either way
									// mehrereKonten stays or becomes 0 only through this branch.
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									mehrereKonten = 0;
									ListeBuchung.Add(buchung);
								}
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								string alterGegenkonto = buchung.GEGENKONTO;
								if (mehrereKonten == 0)
								{
									// On the single-account path, lines booked against themselves
									// are dropped instead of being moved to
									// faktoren.Neu_Skr_VerrechnungsKonto as in GSD. The rest are
									// rebooked against the head or the clearing account.
									if (!(buchung.KONTO == buchung.GEGENKONTO))
									{
										if (kontoModus == 1)
										{
											buchung.GEGENKONTO = hauptKonto;
											if (buchung.KONTO == buchung.GEGENKONTO)
											{
												buchung.KONTO = alterGegenkonto;
											}
										}
										if (kontoModus == 0)
										{
											buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										}
										ListeBuchung.Add(buchung);
									}
								}
								else if (mehrereKonten == 1 && !buchung.BU_FREIESFELD19.Equals("Skip"))
								{
									// On the several-accounts path, summed lines are left out by
									// their "Skip" flag, and a self-booked line first gets
									// faktoren.Neu_Skr_VerrechnungsKonto as KONTO.
									if (buchung.KONTO == buchung.GEGENKONTO)
									{
										buchung.KONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									}
									if (kontoModus == 1)
									{
										buchung.GEGENKONTO = hauptKonto;
										if (buchung.KONTO == buchung.GEGENKONTO)
										{
											buchung.KONTO = alterGegenkonto;
										}
									}
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				case "sage100":
				case "sageofficeline":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						// A first line booked against faktoren.Neu_Skr_VerrechnungsKonto is
						// rebooked against the last line's KONTO. The string comparison needs the
						// exact text of that account number.
						if (buchung.GEGENKONTO == faktoren.Neu_Skr_VerrechnungsKonto.ToString())
						{
							buchung.GEGENKONTO = gruppe.Last().KONTO;
						}
						ListeBuchung.Add(buchung);
						// The last line is also written only when the first line's AltKonto
						// differs from its AltGegenkonto and the two amounts differ. If either
						// matches, only the first goes out. gruppe.First() is the instance just
						// changed, but only its GEGENKONTO was touched.
						if (!(gruppe.First().AltKonto != gruppe.Last().AltGegenkonto) || !(gruppe.First().BETRAG != gruppe.Last().BETRAG))
						{
							break;
						}
						buchung = gruppe.Last();
						ListeBuchung.Add(buchung);
						break;
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						fall = 0;
						List<string> personenKonten = new List<string>();
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].KONTO);
							}
							else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								personenKonten.Add(liste[i].GEGENKONTO);
							}
						}
						personenKonten = personenKonten.Distinct().ToList();
						// summe is added without rounding here and is written to the head
						// unrounded, unlike the rounded sums of other branches.
						double summe = 0.0;
						if (personenKonten.Count == 0)
						{
							fall = 0;
						}
						else if (personenKonten.Count == 1)
						{
							// KONTO amounts above the threshold are summed for the head and
							// flagged with lowercase "skip" in BU_FREIESFELD19.
							fall = 1;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
							foreach (Buchung eintrag in liste)
							{
								if (Convert.ToInt64(eintrag.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
								{
									summe += eintrag.BETRAG;
									eintrag.BU_FREIESFELD19 = "skip";
								}
							}
						}
						else
						{
							fall = 2;
							liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						}
						hauptKonto = string.Empty;
						hauptBezeichnung = string.Empty;
						string steuerSchluessel = string.Empty;
						for (int i = 0; i < liste.Count; i++)
						{
							if (fall == 0)
							{
								// fall 0 keeps group order, and the head is not written; it only
								// supplies contra and label for the later lines.
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = "A";
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
							else if (fall == 1)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.BETRAG = summe;
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									hauptGegenkonto = buchung.GEGENKONTO;
									// The head's BU_FREIESFELD1 and BU_FREIESFELD2 choose the tax
									// key for later lines. For example, "v" with "0" gives "50"
									// and "u" with "2" gives "2". Any other BU_FREIESFELD1 leaves
									// the key empty.
									if (buchung.BU_FREIESFELD1.ToLower() == "v")
									{
										if (buchung.BU_FREIESFELD2 == "2")
										{
											steuerSchluessel = "8";
										}
										else if (buchung.BU_FREIESFELD2 == "1")
										{
											steuerSchluessel = "9";
										}
										else if (buchung.BU_FREIESFELD2 == "0")
										{
											steuerSchluessel = "50";
										}
										else
										{
											steuerSchluessel = "9";
										}
									}
									else if (buchung.BU_FREIESFELD1.ToLower() == "u")
									{
										if (buchung.BU_FREIESFELD2 == "2")
										{
											steuerSchluessel = "2";
										}
										else if (buchung.BU_FREIESFELD2 == "1")
										{
											steuerSchluessel = "3";
										}
										else if (buchung.BU_FREIESFELD2 == "0")
										{
											steuerSchluessel = "1";
										}
										else
										{
											steuerSchluessel = "3";
										}
									}
									buchung.GEGENKONTO = string.Empty;
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									// Summed lines are not written again. Every other line goes
									// against the head and takes the tax key in OPSTEUERSL.
									if (!(buchung.BU_FREIESFELD19 == "skip"))
									{
										buchung.GEGENKONTO = hauptKonto;
										buchung.UKONTO_GKONTO = hauptBezeichnung;
										buchung.OPSTEUERSL = steuerSchluessel;
										ListeBuchung.Add(buchung);
									}
								}
							}
							else if (fall == 2)
							{
								if (i == 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
								else if (i > 0)
								{
									buchung = new Buchung(liste[i]);
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = string.Empty;
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					}
					break;
				}
				// SAGENEWCLASSIC passes the first line of one- or two-line vouchers through. Three
				// lines get the magnitude-ordered head logic, and more than three are each booked
				// against faktoren.Neu_Skr_VerrechnungsKonto.
				case "sagenewclassic":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 3:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
						kontoModus = 0;
						hauptKonto = "";
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								// A head booked against itself is dropped and leaves kontoModus at
								// 0, so the remaining lines go against
								// faktoren.Neu_Skr_VerrechnungsKonto.
								if (!(buchung.KONTO == buchung.GEGENKONTO))
								{
									if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
									{
										hauptKonto = buchung.KONTO;
										buchung.GEGENKONTO = "";
										buchung.UKONTO_GKONTO = "";
										buchung.KOST1 = "";
										buchung.KOST2 = "";
										buchung.GKOST1 = "";
										buchung.GKOST2 = "";
										kontoModus = 1;
										ListeBuchung.Add(buchung);
									}
									else
									{
										// A head that is not "D" or "K" is written against
										// faktoren.Neu_Skr_VerrechnungsKonto. kontoModus stays 0,
										// so the other lines follow it there.
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = "";
										ListeBuchung.Add(buchung);
									}
								}
							}
							else
							{
								buchung = new Buchung(liste[i]);
								if (!(buchung.KONTO == buchung.GEGENKONTO))
								{
									if (kontoModus == 1)
									{
										buchung.GEGENKONTO = hauptKonto;
									}
									else if (kontoModus == 0)
									{
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.UKONTO_GKONTO = "";
									}
									ListeBuchung.Add(buchung);
								}
							}
						}
						break;
					}
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						// Each line not booked against itself goes out against
						// faktoren.Neu_Skr_VerrechnungsKonto, with no head and no sorting.
						foreach (Buchung eintrag in liste)
						{
							buchung = new Buchung(eintrag);
							if (!(buchung.KONTO == buchung.GEGENKONTO))
							{
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = "";
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					}
					break;
				}
				// SAP Business One writes single lines unchanged. Every larger group, pairs
				// included, runs the personenKonten layout with the Soll/Haben test used in the
				// HMD branch.
				case "sapbusinessone":
				{
					if (gruppe.Count() == 1)
					{
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					}
					// From two lines on, the group goes through the full classification. A pair is
					// not reduced to one of its lines here.
					List<Buchung> liste = new List<Buchung>();
					foreach (Buchung eintrag in gruppe)
					{
						liste.Add(eintrag);
					}
					fall = 0;
					double summe = 0.0;
					List<string> personenKonten = new List<string>();
					for (int i = 0; i < liste.Count; i++)
					{
						if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
						{
							personenKonten.Add(liste[i].KONTO);
						}
						else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
						{
							personenKonten.Add(liste[i].GEGENKONTO);
						}
					}
					personenKonten = personenKonten.Distinct().ToList();
					if (personenKonten.Count == 0)
					{
						fall = 0;
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
					}
					else if (personenKonten.Count == 1)
					{
						fall = 1;
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								summe += liste[i].BETRAG;
								liste[i].BU_FREIESFELD12 = "Skip";
							}
						}
						liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
					}
					else
					{
						fall = 2;
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								summe += liste[i].BETRAG;
								liste[i].BU_FREIESFELD12 = "Skip";
							}
						}
						liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
					}
					// A line counts as Soll when BetragSoll is non-zero, and as Haben only
					// otherwise. More than one of each switches fall 0 to the clearing account.
					int anzahlSoll = 0;
					int anzahlHaben = 0;
					for (int i = 0; i < liste.Count; i++)
					{
						if (liste[i].BetragSoll != 0.0)
						{
							anzahlSoll++;
						}
						else if (liste[i].BetragHaben != 0.0)
						{
							anzahlHaben++;
						}
					}
					hauptKonto = "";
					hauptBezeichnung = "";
					hauptGegenkonto = "";
					for (int i = 0; i < liste.Count; i++)
					{
						if (fall == 0)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								// More than one Soll and more than one Haben line send every line
								// against faktoren.Neu_Skr_VerrechnungsKonto; otherwise the "A"
								// head layout applies.
								if (anzahlSoll > 1 && anzahlHaben > 1)
								{
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									ListeBuchung.Add(buchung);
								}
								else
								{
									buchung.GEGENKONTO = "A";
									buchung.KOST1 = string.Empty;
									buchung.KOST2 = string.Empty;
									buchung.GKOST1 = string.Empty;
									buchung.GKOST2 = string.Empty;
									buchung.UKONTO_GKONTO = string.Empty;
									hauptKonto = buchung.KONTO;
									hauptBezeichnung = buchung.UKONTO_KONTO;
									ListeBuchung.Add(buchung);
								}
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								if (anzahlSoll > 1 && anzahlHaben > 1)
								{
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									ListeBuchung.Add(buchung);
								}
								else
								{
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
						}
						else if (fall == 1)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								hauptKonto = buchung.KONTO;
								hauptBezeichnung = buchung.UKONTO_KONTO;
								hauptGegenkonto = buchung.GEGENKONTO;
								buchung.GEGENKONTO = string.Empty;
								buchung.KOST1 = string.Empty;
								buchung.KOST2 = string.Empty;
								buchung.GKOST1 = string.Empty;
								buchung.GKOST2 = string.Empty;
								buchung.UKONTO_GKONTO = string.Empty;
								buchung.BETRAG = Math.Round(summe, 2);
								ListeBuchung.Add(buchung);
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								if (!(buchung.BU_FREIESFELD12 == "Skip"))
								{
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									ListeBuchung.Add(buchung);
								}
							}
						}
						else if (fall == 2)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								ListeBuchung.Add(buchung);
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								ListeBuchung.Add(buchung);
							}
						}
					}
					break;
				}
				// These SAP names write single lines unchanged. Larger groups, pairs included, use
				// the personenKonten layout with head dates copied onto every later line and an
				// extra fall 3.
				case "sapr3":
				case "sap r/3":
				case "saperp6ec":
				{
					if (gruppe.Count() == 1)
					{
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					}
					List<Buchung> liste = new List<Buchung>();
					foreach (Buchung eintrag in gruppe)
					{
						liste.Add(eintrag);
					}
					fall = 0;
					double summe = 0.0;
					List<string> personenKonten = new List<string>();
					for (int i = 0; i < liste.Count; i++)
					{
						if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
						{
							personenKonten.Add(liste[i].KONTO);
						}
						else if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
						{
							personenKonten.Add(liste[i].GEGENKONTO);
						}
					}
					personenKonten = personenKonten.Distinct().ToList();
					if (personenKonten.Count == 0)
					{
						fall = 0;
						liste = liste.OrderByDescending((Buchung maxBetrag) => Math.Abs(maxBetrag.BETRAG)).ToList();
					}
					else if (personenKonten.Count == 1)
					{
						fall = 1;
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								summe += liste[i].BETRAG;
								liste[i].BU_FREIESFELD12 = "Skip";
							}
						}
						liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
					}
					else
					{
						fall = 2;
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
							{
								summe += liste[i].BETRAG;
								liste[i].BU_FREIESFELD12 = "Skip";
							}
						}
						liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
					}
					// Without accounts above Neu_Skr_Bis_Sachkonten, any KONTO or GEGENKONTO above
					// Neu_Skr_Sv_Sach switches to fall 3. There every line goes against
					// faktoren.Neu_Skr_VerrechnungsKonto instead of an "A" head.
					if (fall == 0)
					{
						for (int i = 0; i < liste.Count; i++)
						{
							if (Convert.ToInt64(liste[i].KONTO) > faktoren.Neu_Skr_Sv_Sach)
							{
								fall = 3;
								break;
							}
							if (Convert.ToInt64(liste[i].GEGENKONTO) > faktoren.Neu_Skr_Sv_Sach)
							{
								fall = 3;
								break;
							}
						}
					}
					hauptKonto = "";
					hauptBezeichnung = "";
					hauptGegenkonto = "";
					string belegDatum = string.Empty;
					string buchungsTag = string.Empty;
					// In every fall the head's BELEGDATUM and BUCHUNGSDATUMTAG are copied onto all
					// later lines.
					for (int i = 0; i < liste.Count; i++)
					{
						if (fall == 0)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								belegDatum = buchung.BELEGDATUM;
								buchungsTag = buchung.BUCHUNGSDATUMTAG;
								buchung.GEGENKONTO = "A";
								buchung.KOST1 = string.Empty;
								buchung.KOST2 = string.Empty;
								buchung.GKOST1 = string.Empty;
								buchung.GKOST2 = string.Empty;
								buchung.UKONTO_GKONTO = string.Empty;
								hauptKonto = buchung.KONTO;
								hauptBezeichnung = buchung.UKONTO_KONTO;
								ListeBuchung.Add(buchung);
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								buchung.BELEGDATUM = belegDatum;
								buchung.BUCHUNGSDATUMTAG = buchungsTag;
								buchung.GEGENKONTO = hauptKonto;
								buchung.UKONTO_GKONTO = hauptBezeichnung;
								ListeBuchung.Add(buchung);
							}
						}
						else if (fall == 1)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								belegDatum = buchung.BELEGDATUM;
								buchungsTag = buchung.BUCHUNGSDATUMTAG;
								hauptKonto = buchung.KONTO;
								hauptBezeichnung = buchung.UKONTO_KONTO;
								hauptGegenkonto = buchung.GEGENKONTO;
								buchung.GEGENKONTO = string.Empty;
								buchung.KOST1 = string.Empty;
								buchung.KOST2 = string.Empty;
								buchung.GKOST1 = string.Empty;
								buchung.GKOST2 = string.Empty;
								buchung.UKONTO_GKONTO = string.Empty;
								buchung.BETRAG = Math.Round(summe, 2);
								ListeBuchung.Add(buchung);
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								if (!(buchung.BU_FREIESFELD12 == "Skip"))
								{
									buchung.BELEGDATUM = belegDatum;
									buchung.BUCHUNGSDATUMTAG = buchungsTag;
									buchung.GEGENKONTO = hauptKonto;
									buchung.UKONTO_GKONTO = hauptBezeichnung;
									// The key depends on the head's account: at or above
									// Neu_Skr_Von_Kreditoren it is "1", below it "50".
									if (Convert.ToInt64(buchung.GEGENKONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
									{
										buchung.OPSTEUERSL = "1";
									}
									else
									{
										buchung.OPSTEUERSL = "50";
									}
									ListeBuchung.Add(buchung);
								}
							}
						}
						else if (fall == 2)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								belegDatum = buchung.BELEGDATUM;
								buchungsTag = buchung.BUCHUNGSDATUMTAG;
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								ListeBuchung.Add(buchung);
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								buchung.BELEGDATUM = belegDatum;
								buchung.BUCHUNGSDATUMTAG = buchungsTag;
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								// Here GEGENKONTO is always faktoren.Neu_Skr_VerrechnungsKonto, so
								// every line after the head gets the same key. The head line keeps
								// its own OPSTEUERSL.
								if (Convert.ToInt64(buchung.GEGENKONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
								{
									buchung.OPSTEUERSL = "1";
								}
								else
								{
									buchung.OPSTEUERSL = "50";
								}
								ListeBuchung.Add(buchung);
							}
						}
						else if (fall == 3)
						{
							// fall 3 rebooks every line against faktoren.Neu_Skr_VerrechnungsKonto
							// with the head's dates and sets no tax key.
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								belegDatum = buchung.BELEGDATUM;
								buchungsTag = buchung.BUCHUNGSDATUMTAG;
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								ListeBuchung.Add(buchung);
							}
							else if (i > 0)
							{
								buchung = new Buchung(liste[i]);
								buchung.BELEGDATUM = belegDatum;
								buchung.BUCHUNGSDATUMTAG = buchungsTag;
								buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
								buchung.UKONTO_GKONTO = string.Empty;
								ListeBuchung.Add(buchung);
							}
						}
					}
					break;
				}
				// SCOPEVISIO passes single lines through and keeps one line of a pair. Three or
				// more lines get a KONTO-ordered head when the top line is "D" or "K".
				case "scopevisio":
				{
					switch (gruppe.Count())
					{
					case 1:
						buchung = gruppe.First();
						ListeBuchung.Add(buchung);
						break;
					case 2:
						buchung = gruppe.First();
						// The first line of a pair is kept unless its GEGENKONTO is exactly one of
						// the four listed strings, in which case the last line is kept.
						if (!(buchung.GEGENKONTO == "1400") && !(buchung.GEGENKONTO == "1401") && !(buchung.GEGENKONTO == "1600") && !(buchung.GEGENKONTO == "1601"))
						{
							buchung = gruppe.First();
						}
						else
						{
							buchung = gruppe.Last();
						}
						ListeBuchung.Add(buchung);
						break;
					default:
					{
						List<Buchung> liste = new List<Buchung>();
						foreach (Buchung eintrag in gruppe)
						{
							liste.Add(eintrag);
						}
						// Sorting by KONTO descending makes the highest account number the head,
						// not the largest amount.
						liste = liste.OrderByDescending((Buchung maxKonto) => Convert.ToInt64(maxKonto.KONTO)).ToList();
						kontoModus = 0;
						hauptKonto = "";
						for (int i = 0; i < liste.Count; i++)
						{
							if (i == 0)
							{
								buchung = new Buchung(liste[i]);
								if (buchung.TypKonto == "D" || buchung.TypKonto == "K")
								{
									hauptKonto = buchung.KONTO;
									buchung.GEGENKONTO = "";
									buchung.UKONTO_GKONTO = "";
									buchung.KOST1 = "";
									buchung.KOST2 = "";
									buchung.GKOST1 = "";
									buchung.GKOST2 = "";
									kontoModus = 1;
									ListeBuchung.Add(buchung);
								}
								else
								{
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = "";
									ListeBuchung.Add(buchung);
								}
							}
							else
							{
								buchung = new Buchung(liste[i]);
								// There is no self-booking check here. In mode 1 every later line
								// is booked against the head and keeps its contra label.
								if (kontoModus == 1)
								{
									buchung.GEGENKONTO = hauptKonto;
								}
								else if (kontoModus == 0)
								{
									buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
									buchung.UKONTO_GKONTO = "";
								}
								ListeBuchung.Add(buchung);
							}
						}
						break;
					}
					}
					break;
				}
				}
			}
			// buchungsliste is emptied only after every group is done. Grouped instances that were
			// passed straight into ListeBuchung stay there, since Clear only drops the list's
			// references.
			buchungsliste.Clear();
		}
	}
}
