/*
 * Converts a semicolon-separated balance list into Saldo objects, split into ledger, debtor and
 * creditor lists on the shared ThirdPartyProvidersImport, and copies or converts the fixed-asset
 * CSV files into an export folder. Saldenlisten finds each column by name in Dict_Saldenliste and
 * maps the old account through the Kontenrahmen. It then classifies the account by its multiplied
 * number and merges repeated company-code/account pairs into one entry. AnlagenbuchhaltungKopieren
 * scans the import folder and counts asset lines on Faktoren. It copies each known file unchanged,
 * or hands it to a chart-change converter when a chart change or multiplier is set.
 * AnlagKrWechselInventarbewegung is one such converter and rewrites the account column of the
 * asset movement file.
 */
using TelroVo.Toolbox.Common.Parameter;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class Torderel : IThirdPartyProvider
    {
        #region Saldenlisten

        /// <summary>
        /// Reads the file at path and adds to ListeSaldenSachkonten, ListeSaldenDebitoren,
        /// ListeSaldenKreditoren and Dict_Abgleich_Saldenliste, so these must exist beforehand.
        /// Entries already there take part in the duplicate merge. Nothing is returned, and the
        /// three lists are sorted by numeric account only if the loop runs to its end.
        /// </summary>
        private void Saldenlisten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            /*
             * Dieses Array enthält jede Zeile der importierten Datei
             * die Felder in jeder einzelnen Zeile werde über Semikolon getrennt.
             * Torderel verarbeitet dat allerdings als Sting in den Tabellen mit einem " getrennt. Dim Ausgabe als Feld [] enthält demzufolge " \" " als ersten
             * und letzten Eintrag. Dieser ist für den Import per "SED" für die Torderel Zielsoftware aber erforderlich.
             */
            List<string[]> Ausgabe = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // zählvariable zur besseren Fehleranalyse bei vorbereitung der Daten
            int indexZeile = 0;
            // Each row is handled inside its own try, so one bad value reports and may stop the
            // import. A row is simply skipped when the mapping has no Ktonr column.
            foreach (string[] Eintrag in Ausgabe)
            {
                // Counted before any parsing, so the first row is reported as 1 and skipped rows
                // still advance the count.
                indexZeile++;
                // Variable für die Saldo Klasse zur Speicherung der Werte
                Saldo Feldname = new Saldo(); 
                  Unterkonto unterkonto = new Unterkonto();
                /* bis auf den Buchungskreis-Umleiter sind alle anderen Länderspezifischen Anpassungen
                 * direkt in der Import-Funktion erledigt
                 */
                try
                {
                    // Booking date, client number and offset account come from Faktoren and are
                    // the same for every row, whatever the file holds.
                    Feldname.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Feldname.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Feldname.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    // Daten aus dem Eintrag in das Objekt übernehmen verwendet die Informationen
                    // aus dem Thirdpartyimport im Feld dict_... enthalten
                    int zwischenSpeicher;
                    // Dict_Saldenliste maps a column name to its index in the row. A name missing
                    // from it leaves the matching Saldo property untouched, while an index past
                    // the row's end throws into the catch below.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BereichsId", out zwischenSpeicher))
                    {
                        // Quotes are stripped before parsing. A value that is not an integer
                        // leaves BuKr at its default and skips the redirect.
                        if (Int32.TryParse(Eintrag[zwischenSpeicher].Replace("\"", string.Empty), out int res))
                        {
                            Feldname.BuKr = res;

                            // An dieser Stelle prüfen ob die Buchungskreise umgeleitet werden sollen
                            if (Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(Feldname.BuKr.ToString()))
                            {
                                // The redirect table is keyed by the company code as text, so 5 is
                                // looked up as "5". The code is replaced by the mapped value
                                // before the merge key is built from it.
                                Feldname.BuKr = Buchungskreis.Dict_Buchungskreise_Umleitung[Feldname.BuKr.ToString()];
                            }
                        }
                    }

                    // The account column is the only required one: without a Ktonr mapping the row
                    // is dropped by the continue below. Since the mapping is the same for every
                    // row, that drops every row of the file.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Ktonr", out zwischenSpeicher))
                    {
                        // AltKonto keeps the unconverted account text, quotes removed, and is
                        // passed on again further down.
                        Feldname.AltKonto = Eintrag[zwischenSpeicher].Replace("\"", "");
                        // The converted account goes into KONTO; the chart conversion also
                        // receives KrWechselAktiv.
                        Feldname.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Feldname.AltKonto, faktoren.KrWechselAktiv);

                        // Hier wird der komaische Umstand behandelt, dass in den Saoldenlisten immer drei Unterkonten inkludiert werden aber nur die erste stelle gebraucht wird
                        string[] strAufteiler = Feldname.KONTO.Split('.');

                        // Only the part before the first dot survives, so a converted value
                        // "4400.1.2" becomes "4400". A value without a dot is kept whole.
                        if (strAufteiler.Length > 1)
                        {
                            Feldname.KONTO = strAufteiler[0];
                        }

                        // zur Ermittlung ob Sachkonto, Debitor oder Kreditor wird nunmehr der Multiplikator verwendet
                        if (Convert.ToInt64(Feldname.KONTO) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Classification is checked in order. An account whose value times
                            // Multiplikator_Sachkonten is at or below Neu_Skr_Bis_Sachkonten is a
                            // ledger account: with multiplier 10 and a limit of 99999, account
                            // 4400 gives 44000 and lands here. Non-numeric KONTO text throws in
                            // Convert.ToInt64 and goes to the catch.
                            Feldname.TypKonto = "S";
                        }
                        else if (Convert.ToInt64(Feldname.KONTO) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Feldname.KONTO) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // Reached only when the ledger test fails. The account times
                            // Multiplikator_Personenkonten must lie within the debtor range, both
                            // bounds inclusive.
                            Feldname.TypKonto = "D";
                        }
                        else
                        {
                            // Anything that is neither ledger nor debtor is treated as a creditor,
                            // including values above the debtor range and below its lower bound.
                            Feldname.TypKonto = "K";
                        }

                        // Runs after classification and receives the truncated account as a
                        // number, the untouched source text and Faktoren.
                        Feldname.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Feldname.KONTO), Feldname.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    // weiter gehts mit Klartextbezeichnung des Kontos
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Ktobeschr", out zwischenSpeicher))
										{
                        // The description is taken with its quotes removed. Without a Ktobeschr
                        // mapping, BEZEICHNUNG is left as the new Saldo holds it.
                        Feldname.BEZEICHNUNG = Eintrag[zwischenSpeicher].Replace("\"", "");
                    }

                    // gebucht bis wird in der Student-Datei nicht verwendet (...)

                    // folgt Datum Gebucht bis

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Datum_gebucht_bis", out zwischenSpeicher))
                    {
                        // Stored as text with quotes removed; the value is neither parsed nor
                        // checked as a date.
                        Feldname.DatumGebuchtHoechst = Eintrag[zwischenSpeicher].Replace("\"", "");
                    }


                    // anschliessend eröffnungssaldo SOLL

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S", out zwischenSpeicher))
                    {
                        Feldname.EbSoll = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    // ebsoll haben

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_H", out zwischenSpeicher))
                    {
                        Feldname.EbHaben = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }

                    // Opening balance is debit minus credit, so 100.50 debit and 40.25 credit give
                    // 60.25. A credit surplus gives a negative value.
                    Feldname.EbSaldo = Math.Round(Feldname.EbSoll - Feldname.EbHaben, 2);

                    // wichtig: /*natürlich gibt es noch Vor-und Rücklaufsummen, junge junge .. */ //kann bei Student überhaupt nicht drin sein

                    //  folgt Jahressumme SOLL

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("JVZ_S", out zwischenSpeicher))
                    {
                        Feldname.JvkzSoll = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    // jahressumme HABEN

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("JVZ_H", out zwischenSpeicher))
                    {
                        Feldname.JvkZHaben = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }

                    // The year's movement ignores the opening balance: 200 debit and 50 credit
                    // give 150.
                    Feldname.JahrBewegung = Math.Round(Feldname.JvkzSoll - Feldname.JvkZHaben, 2);

                    // End balance adds the year's debit and credit totals to the opening balance
                    // rather than using JahrBewegung. With the figures above, 60.25 + 200 - 50 =
                    // 210.25.
                    Feldname.EndSaldo = Math.Round(Feldname.EbSaldo + Feldname.JvkzSoll - Feldname.JvkZHaben, 2);

                    /*
                     * die einzelnen Perioden MVZ_01 bis Abrechnungsperiode werden importiert
                     * 
                     * Soll / Haben
                     * 
                     */
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_01_S", out zwischenSpeicher))
                    {
                        // Twelve period pairs, 01 to 12, are read, and each debit and credit goes
                        // to its own property. Periods 13 and 14 are never filled from the file,
                        // though the merge below sums them.
                        Feldname.Soll01 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_01_H", out zwischenSpeicher))
                    {
                        Feldname.Haben01 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_02_S", out zwischenSpeicher))
                    {
                        Feldname.Soll02 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_02_H", out zwischenSpeicher))
                    {
                        Feldname.Haben02 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_03_S", out zwischenSpeicher))
                    {
                        Feldname.Soll03 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_03_H", out zwischenSpeicher))
                    {
                        Feldname.Haben03 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_04_S", out zwischenSpeicher))
                    {
                        Feldname.Soll04 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_04_H", out zwischenSpeicher))
                    {
                        Feldname.Haben04 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_05_S", out zwischenSpeicher))
                    {
                        Feldname.Soll05 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_05_H", out zwischenSpeicher))
                    {
                        Feldname.Haben05 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_06_S", out zwischenSpeicher))
                    {
                        Feldname.Soll06 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_06_H", out zwischenSpeicher))
                    {
                        Feldname.Haben06 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_07_S", out zwischenSpeicher))
                    {
                        Feldname.Soll07 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_07_H", out zwischenSpeicher))
                    {
                        Feldname.Haben07 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_08_S", out zwischenSpeicher))
                    {
                        Feldname.Soll08 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_08_H", out zwischenSpeicher))
                    {
                        Feldname.Haben08 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_09_S", out zwischenSpeicher))
                    {
                        Feldname.Soll09 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_09_H", out zwischenSpeicher))
                    {
                        Feldname.Haben09 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_10_S", out zwischenSpeicher))
                    {
                        Feldname.Soll10 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_10_H", out zwischenSpeicher))
                    {
                        Feldname.Haben10 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_11_S", out zwischenSpeicher))
                    {
                        Feldname.Soll11 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_11_H", out zwischenSpeicher))
                    {
                        Feldname.Haben11 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_12_S", out zwischenSpeicher))
                    {
                        Feldname.Soll12 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("MVZ_12_H", out zwischenSpeicher))
                    {
                        Feldname.Haben12 = Math.Round(Convert.ToDouble(Eintrag[zwischenSpeicher].Replace("\"", "")), 2);
                    }
                  
										// Speicherung des abgeprüften Objekts
                    string zwischenpeicher_Key = (Feldname.BuKr + "_" + Feldname.KONTO);

                    // The merge key joins company code and account with an underscore, so BuKr 2
                    // and KONTO "4400" give "2_4400", and one dictionary serves all three account
                    // types. The switch routes the row by TypKonto, and anything other than S or D
                    // goes to creditors.
                    switch (Feldname.TypKonto)
                    {
                        case "S":
															// falls nicht schon existent Anlegen des Saldoobjekts
                            if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(zwischenpeicher_Key))
                            {
                                // First sighting of the key: the Saldo itself is added to the
                                // list, and its end balance becomes the running total for the key.
                                thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Feldname);
                                thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(zwischenpeicher_Key, Feldname.EndSaldo);
                            }
                            else
														{
                                // Wenn bereits ein Wert vorhanden ist, kann es je nach Quell-System auch Dopplungen geben, die hier zusammen geführt werden
                                double zwischenspeicher = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[zwischenpeicher_Key];
                                // Repeat sighting: the new row's end balance is added to the
                                // running total, so 210.25 followed by -10.25 leaves 200.
                                thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[zwischenpeicher_Key] = (zwischenspeicher + Feldname.EndSaldo);

                                // The list entry is found by the same account and company code
                                // that make up the key, so the first added Saldo absorbs the
                                // repeat. The repeat itself is never added to any list.
                                var temp = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == Feldname.KONTO && y.BuKr == Feldname.BuKr);
                                if (temp != null)
                                {
	                                // Opening, annual and end figures and the 14 period pairs are
	                                // summed onto the kept entry. JahrBewegung, the description
	                                // and DatumGebuchtHoechst keep the first row's values.
	                                temp.EbSoll += Feldname.EbSoll;
	                                temp.EbHaben += Feldname.EbHaben;
	                                temp.EbSaldo += Feldname.EbSaldo;

	                                //natürlich gibt es noch Vor-und Rücklaufsummen, junge junge ..
	                                //junge sind wir selbst :D

	                                temp.JvkzSoll += Feldname.JvkzSoll;
	                                temp.JvkZHaben += Feldname.JvkZHaben;
	                                // After this, the entry's EndSaldo equals the dictionary total
	                                // for the key, since both start from the first row and add the
	                                // same amounts.
	                                temp.EndSaldo += Feldname.EndSaldo;

	                                //Soll

	                                temp.Soll01 += Feldname.Soll01;
	                                temp.Soll02 += Feldname.Soll02;
	                                temp.Soll03 += Feldname.Soll03;
	                                temp.Soll04 += Feldname.Soll04;
	                                temp.Soll05 += Feldname.Soll05;
	                                temp.Soll06 += Feldname.Soll06;
	                                temp.Soll07 += Feldname.Soll07;
	                                temp.Soll08 += Feldname.Soll08;
	                                temp.Soll09 += Feldname.Soll09;
	                                temp.Soll10 += Feldname.Soll10;
	                                temp.Soll11 += Feldname.Soll11;
	                                temp.Soll12 += Feldname.Soll12;
	                                temp.Soll13 += Feldname.Soll13;
	                                temp.Soll14 += Feldname.Soll14;

	                                //Haben
	                                temp.Haben01 += Feldname.Haben01;
	                                temp.Haben02 += Feldname.Haben02;
	                                temp.Haben03 += Feldname.Haben03;
	                                temp.Haben04 += Feldname.Haben04;
	                                temp.Haben05 += Feldname.Haben05;
	                                temp.Haben06 += Feldname.Haben06;
	                                temp.Haben07 += Feldname.Haben07;
	                                temp.Haben08 += Feldname.Haben08;
	                                temp.Haben09 += Feldname.Haben09;
	                                temp.Haben10 += Feldname.Haben10;
	                                temp.Haben11 += Feldname.Haben11;
	                                temp.Haben12 += Feldname.Haben12;
	                                temp.Haben13 += Feldname.Haben13;
	                                temp.Haben14 += Feldname.Haben14;
                                }
                            }
                            break;
                        case "D":
                            if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(zwischenpeicher_Key))
                            {
	                            // The debtor branch follows the ledger branch step for step, but
	                            // works against ListeSaldenDebitoren.
	                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Feldname);
	                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(zwischenpeicher_Key, Feldname.EndSaldo);
                            }
                            else
														{
                                // Wenn bereits ein Wert vorhanden ist, kann es je nach Quell-System auch Dopplungen geben, die hier zusammen geführt werden
                                double zwischenspeicher = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[zwischenpeicher_Key];
                                thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[zwischenpeicher_Key] = (zwischenspeicher + Feldname.EndSaldo);

                                // Only debtors are searched here. A key held by another list
                                // yields null, and then only the dictionary total changes.
                                var temp = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == Feldname.KONTO && y.BuKr == Feldname.BuKr);
                                if (temp != null)
                                {
	                                temp.EbSoll += Feldname.EbSoll;
	                                temp.EbHaben += Feldname.EbHaben;
	                                temp.EbSaldo += Feldname.EbSaldo;

	                                //natürlich gibt es noch Vor-und Rücklaufsummen, junge junge ..
	                                //junge sind wir selbst :D

	                                temp.JvkzSoll += Feldname.JvkzSoll;
	                                temp.JvkZHaben += Feldname.JvkZHaben;
	                                temp.EndSaldo += Feldname.EndSaldo;

	                                //Soll

	                                temp.Soll01 += Feldname.Soll01;
	                                temp.Soll02 += Feldname.Soll02;
	                                temp.Soll03 += Feldname.Soll03;
	                                temp.Soll04 += Feldname.Soll04;
	                                temp.Soll05 += Feldname.Soll05;
	                                temp.Soll06 += Feldname.Soll06;
	                                temp.Soll07 += Feldname.Soll07;
	                                temp.Soll08 += Feldname.Soll08;
	                                temp.Soll09 += Feldname.Soll09;
	                                temp.Soll10 += Feldname.Soll10;
	                                temp.Soll11 += Feldname.Soll11;
	                                temp.Soll12 += Feldname.Soll12;
	                                temp.Soll13 += Feldname.Soll13;
	                                temp.Soll14 += Feldname.Soll14;

	                                //Haben
	                                temp.Haben01 += Feldname.Haben01;
	                                temp.Haben02 += Feldname.Haben02;
	                                temp.Haben03 += Feldname.Haben03;
	                                temp.Haben04 += Feldname.Haben04;
	                                temp.Haben05 += Feldname.Haben05;
	                                temp.Haben06 += Feldname.Haben06;
	                                temp.Haben07 += Feldname.Haben07;
	                                temp.Haben08 += Feldname.Haben08;
	                                temp.Haben09 += Feldname.Haben09;
	                                temp.Haben10 += Feldname.Haben10;
	                                temp.Haben11 += Feldname.Haben11;
	                                temp.Haben12 += Feldname.Haben12;
	                                temp.Haben13 += Feldname.Haben13;
	                                temp.Haben14 += Feldname.Haben14;
                                }

                            }
                            break;
                        default:
                            if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(zwischenpeicher_Key))
                            {
	                            // The creditor branch follows the same pattern against
	                            // ListeSaldenKreditoren; in practice TypKonto is "K" here, since
	                            // only S, D and K are assigned above.
	                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Feldname);
	                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(zwischenpeicher_Key, Feldname.EndSaldo);
                            }
                            else
														{
                                // Wenn bereits ein Wert vorhanden ist, kann es je nach Quell-System auch Dopplungen geben, die hier zusammen geführt werden
                                double zwischenspeicher = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[zwischenpeicher_Key];
                                thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[zwischenpeicher_Key] = zwischenspeicher + Feldname.EndSaldo;

                                var temp = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == Feldname.KONTO && y.BuKr == Feldname.BuKr);
                                if (temp != null)
                                {
	                                temp.EbSoll += Feldname.EbSoll;
	                                temp.EbHaben += Feldname.EbHaben;
	                                temp.EbSaldo += Feldname.EbSaldo;

	                                //natürlich gibt es noch Vor-und Rücklaufsummen, junge junge ..
	                                //junge sind wir selbst :D

	                                temp.JvkzSoll += Feldname.JvkzSoll;
	                                temp.JvkZHaben += Feldname.JvkZHaben;
	                                temp.EndSaldo += Feldname.EndSaldo;

	                                //Soll

	                                temp.Soll01 += Feldname.Soll01;
	                                temp.Soll02 += Feldname.Soll02;
	                                temp.Soll03 += Feldname.Soll03;
	                                temp.Soll04 += Feldname.Soll04;
	                                temp.Soll05 += Feldname.Soll05;
	                                temp.Soll06 += Feldname.Soll06;
	                                temp.Soll07 += Feldname.Soll07;
	                                temp.Soll08 += Feldname.Soll08;
	                                temp.Soll09 += Feldname.Soll09;
	                                temp.Soll10 += Feldname.Soll10;
	                                temp.Soll11 += Feldname.Soll11;
	                                temp.Soll12 += Feldname.Soll12;
	                                temp.Soll13 += Feldname.Soll13;
	                                temp.Soll14 += Feldname.Soll14;

	                                //Haben
	                                temp.Haben01 += Feldname.Haben01;
	                                temp.Haben02 += Feldname.Haben02;
	                                temp.Haben03 += Feldname.Haben03;
	                                temp.Haben04 += Feldname.Haben04;
	                                temp.Haben05 += Feldname.Haben05;
	                                temp.Haben06 += Feldname.Haben06;
	                                temp.Haben07 += Feldname.Haben07;
	                                temp.Haben08 += Feldname.Haben08;
	                                temp.Haben09 += Feldname.Haben09;
	                                temp.Haben10 += Feldname.Haben10;
	                                temp.Haben11 += Feldname.Haben11;
	                                temp.Haben12 += Feldname.Haben12;
	                                temp.Haben13 += Feldname.Haben13;
	                                temp.Haben14 += Feldname.Haben14;
                                }
                            }
                            break;
                    }

                }
                // Auslösung des Fehlerhandlings mit dem Saldo objekt
                catch (Exception ex)
                {
                    // ErrorResult receives the exception and the row number. Any result whose text
                    // is not "OK" ends the whole method at once, leaving later rows unread and the
                    // three lists unsorted. "OK" moves on to the next row.
                    var x = Feldname.ErrorResult(ex, indexZeile);

                    // bei auswahl von NEIN bricht die Schleife ab
                    if (x.ToString() != "OK")
                        return;
                }
            }

            // A-aufräumen
            Ausgabe.Clear();
            Ausgabe = null;

            //Sortieren
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Like the ledger list above it, each list is replaced by a new list ordered by
            // numeric account, so "0420" sorts as 420 and equal numbers keep their insertion
            // order. A non-numeric KONTO throws here outside any catch, and code holding the old
            // list objects does not see the new order.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion

        #region Anlagenbuchhaltung

        /// <summary>
        /// Kopieren der standardisierten Anlagenbuchhaltungsdaten
        /// Da TORDEREL eine eigene Schnittstelle hat und diese unabhängig von der konkreten
        /// TORDEREL Software ist, müssen auch die für Rechnungseigenschaften anzupassende
        /// Sachkonten geändert werden.
        /// </summary>
        private void AnlagenbuchhaltungKopieren(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // File names are matched as substrings of full paths, so a file in any subfolder
            // matches. A path whose folder name contains one of these names also matches.
            string strDateiEigentuemerliste = "AhkAbzugsart.csv";
            string strDateiRohdaten = "bereichsuebersicht.csv";
            string strDateiBewegung = "InventarBewegung.csv";
            string strDateiLeistungsdaten = "Inventarentwicklung.csv";
            string strDateiStamm = "InventarStamm.csv";
            string strDateiAbzugsart = "AhkAbzInv.csv";
            string strDateiFoerderungsart = "Foerderungsart.csv";
            string strDateiAhkInvestition = "Investitionsabzugsbetrag.csv";
            string strDateiAhkInvestitionZuordnung = "InvestitionsabzugsbetragInvZuordnung.csv";
            // The export folder is the conversion root, then Beraternummer, the old client number,
            // ANL and Wj_Beginn with its dots removed.
            string strPathAnlagenbuchhaltungExport = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt, "ANL", faktoren.Wj_Beginn.Replace(".", ""));
            List<string> strDateien = new List<string>();
            // Lists every file under Path_Import, including all subfolders.
            strDateien = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, "*.*", SearchOption.AllDirectories));

            // Prüfung ob Exp-Dpodl-Verzeichnis bereits existiert ansonsten anlegen
            for (int lngZwischenspeicher = 0; lngZwischenspeicher < strDateien.Count; lngZwischenspeicher++)
            {
                // The export folder is only created when an InventarStamm.csv is found. Without
                // one nothing is copied, unless the folder already exists from earlier.
                if (strDateien[lngZwischenspeicher].Contains(strDateiStamm))
                {
                    if (!Directory.Exists(strPathAnlagenbuchhaltungExport))
                        Directory.CreateDirectory(strPathAnlagenbuchhaltungExport);

                    break;
                }
            }

            // Prüvariable ob Verzeichnis vorhanden ist
            if (Directory.Exists(strPathAnlagenbuchhaltungExport))
            {
                // Each file is tested against the names in a fixed order and handled by the first
                // branch that matches. Copies overwrite, so when several files share a name, the
                // last one enumerated wins.
                for (int lngZwischenspeicher = 0; lngZwischenspeicher < strDateien.Count; lngZwischenspeicher++)
                {
                    if (strDateien[lngZwischenspeicher].Contains(strDateiEigentuemerliste))
                    {
                        File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiEigentuemerliste), true);
                        continue;
                    }
                    else if (strDateien[lngZwischenspeicher].Contains(strDateiRohdaten))
                    {
                        File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiRohdaten), true);
                        continue;
                    }

                    else if (strDateien[lngZwischenspeicher].Contains(strDateiBewegung))
                    {
                        //Prüfung ob Fremd-SKR und MUltiplikator gefordert
                        if (!faktoren.KrWechselAktiv && faktoren.Multiplikator_Sachkonten == 1)
                        {
                            // The file is copied unchanged only when no chart change is active and
                            // the ledger multiplier is 1. Any other setting rewrites the account
                            // column through the converter below.
                            File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiBewegung), true);
                            continue;
                        }
                        // ansonsten die Daten mit Kontenrahmenwechsel konvertieren
                        else
                        {
                            // The converter receives the export folder and the source path and
                            // produces the export file itself, so no copy follows.
                            AnlagKrWechselInventarbewegung(strPathAnlagenbuchhaltungExport, strDateien[lngZwischenspeicher], faktoren, kontenrahmen_Alt);
                        }
                    }

                    else if (strDateien[lngZwischenspeicher].Contains(strDateiLeistungsdaten))
                    {
                        // The whole file is read with the class's encoding just to count rows. The
                        // file itself is copied or converted afterwards.
                        List<string> strZeilen = new List<string>();

                        // zählen der gebrauchten anzahl an insgesamt genutzten Anlagen
                        strZeilen = new List<string>(File.ReadAllLines(strDateien[lngZwischenspeicher], encoding));

                        // The counters are added to the values already on Faktoren rather than
                        // reset, so a second matching file or a second call raises them further.
                        foreach (string strZeile in strZeilen)
                        {
                            // Columns 28 and 29 (zero-based) are read as numbers. Every row with a
                            // non-zero value counts one addition or disposal. A blank line is
                            // passed over; a line with fewer columns, or a text value there such as
                            // a header, throws.
                            if (strZeile.Length == 0)
                                continue;
                            if (Convert.ToDouble(strZeile.Split(';').ElementAt(28).Replace("\"", string.Empty)) != 0)
                            {
                                faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                            }
                            if (Convert.ToDouble(strZeile.Split(';').ElementAt(29).Replace("\"", string.Empty)) != 0)
                            {
                                faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                            }
                        }

                        strZeilen.Clear();
                        strZeilen = null;


                        if (!faktoren.KrWechselAktiv && faktoren.Multiplikator_Sachkonten == 1)
                        {
                            File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiLeistungsdaten), true);
                            continue;
                        }
                        else
                        {
                            // Gets the same arguments as the movement converter when a chart
                            // change or multiplier is in force.
                            AnlagKrWechselInventarentwicklung(strPathAnlagenbuchhaltungExport, strDateien[lngZwischenspeicher], faktoren, kontenrahmen_Alt);
                        }
                    }

                    else if (strDateien[lngZwischenspeicher].Contains(strDateiStamm))
                    {
                        List<string> strZeilen = new List<string>();

                        // zählen der gebrauchten anzahl an insgesamt genutzten Anlagen
                        strZeilen = new List<string>(File.ReadAllLines(strDateien[lngZwischenspeicher], encoding));

                        // Every line counts, header and blank lines included. The value replaces
                        // any earlier count instead of adding to it, so a second InventarStamm.csv
                        // overwrites it.
                        faktoren.Anzahl_Inventar_Stamm = strZeilen.Count;

                        strZeilen.Clear();
                        strZeilen = null;

                        if (!faktoren.KrWechselAktiv && faktoren.Multiplikator_Sachkonten == 1)
                        {
                            File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiStamm), true);
                            continue;
                        }
                        else
                        {
                            AnlagKrWechselInventarstamm(strPathAnlagenbuchhaltungExport, strDateien[lngZwischenspeicher], faktoren, kontenrahmen_Alt);
                        }
                    }
                    else if (strDateien[lngZwischenspeicher].Contains(strDateiAbzugsart))
                    {
                        // Copied unchanged in every case; no chart conversion applies to this
                        // file.
                        File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiAbzugsart), true);
                    }
                    else if (strDateien[lngZwischenspeicher].Contains(strDateiFoerderungsart))
                    {
                        File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiFoerderungsart), true);
                        continue;
                    }
                    else if (strDateien[lngZwischenspeicher].Contains(strDateiAhkInvestition))
                    {
                        File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiAhkInvestition), true);
                        continue;
                    }
                    else if (strDateien[lngZwischenspeicher].Contains(strDateiAhkInvestitionZuordnung))
                    {
                        File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, strDateiAhkInvestitionZuordnung), true);
                        continue;
                    }

                    else if (strDateien[lngZwischenspeicher].Contains("mandantendaten.csv"))
                    {
                        // Only the ZalvoVo value "akte", in any letter case, sends
                        // mandantendaten.csv to AnlagMandantennummerAendern, which gets the source
                        // path but not the export folder. Any other value copies the file
                        // unchanged.
                        if (faktoren.ZalvoVo.ToLower() == "akte")
                        {
                            AnlagMandantennummerAendern(strDateien[lngZwischenspeicher], faktoren);
                        }
                        else
                        {
                            File.Copy(strDateien[lngZwischenspeicher], Path.Combine(strPathAnlagenbuchhaltungExport, "mandantendaten.csv"), true);
                        }
                        continue;
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites the account in column 17 of each line of the movement file and writes the
        /// result as InventarBewegung.csv in the export folder, replacing any copy there. It is
        /// called only when a chart change is active or the ledger multiplier differs from 1.
        /// </summary>
        private void AnlagKrWechselInventarbewegung(string PathAnlagenbuchhaltungExport, string PathAnlagImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            StringReader reader;

            // Only KONTO of this Sachkonto is used, as scratch space reused for every line.
            Sachkonto Feldname = new Sachkonto();

            List<string> strZeilen = new List<string>();
            List<string> strAuswahlArtikel = new List<string>();

            strZeilen = new List<string>(File.ReadAllLines(PathAnlagImport, encoding));

            for (int lngZwischenspeicher = 0; lngZwischenspeicher < strZeilen.Count; lngZwischenspeicher++)
            {
                string[] strArray;
                try
                {
                    // Each line is parsed on its own with quote handling switched on. If that
                    // throws, the same line is parsed again with quotes treated as plain
                    // characters, and an error on that retry is not caught.
                    reader = new StringReader(strZeilen[lngZwischenspeicher]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser csvParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };

                    strArray = csvParser.ReadFields();
                    csvParser.Dispose();
                    reader.Dispose();
                    reader = null;
                }
                catch (Exception)
                {
                    reader = new StringReader(strZeilen[lngZwischenspeicher]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser csvParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };

                    strArray = csvParser.ReadFields();
                    csvParser.Dispose();
                    reader.Dispose();
                    reader = null;
                }

                // ReadFields gives null for a blank line, which holds no asset.
                if (strArray == null)
                    continue;

                //Zunächst Kontenrahmen Konvertieren
                string altKonto = strArray[17].Replace("\"", "");
                // The quote-stripped column 17 value goes through the ledger-account conversion. A
                // line with fewer than 18 fields has already thrown out of the method on the read
                // above.
                string neuKonto = kontenrahmen_Alt.Konverter_Konto_Sachkonten(altKonto, faktoren.KrWechselAktiv);

                //prüfen, ob Sachkontenband mutlipliziert werden soll:
                string[] kz = neuKonto.Split('.');

                // As in Saldenlisten, only the part before the first dot is kept.
                if (kz.Length > 1)
                {
                    neuKonto = kz[0];
                }

                Feldname.KONTO = neuKonto;

                //Zuletzt Multiplikation des Kontos
                if ((!faktoren.KrWechselAktiv) && (faktoren.Multiplikator_Sachkonten > 1) && (!string.IsNullOrEmpty(Feldname.KONTO)))
                {
                    // Multiplying drops leading zeros, so with multiplier 10, "0420" becomes 4200.
                    // This runs only without a chart change, so with a change active the converted
                    // number is written as is.
                    Feldname.KONTO = (Convert.ToInt64(Feldname.KONTO) * faktoren.Multiplikator_Sachkonten).ToString();
                }

                // The rewritten account replaces the original column value, so the quotes stripped
                // from it are added back only by the join below.
                strArray[17] = Feldname.KONTO;

                //Änderungen an den konkreten Werten eintragen und exportieren
                string strWert = strArray.Aggregate((current, next) => current + ";" + "\"" + next + "\"");
                // Aggregate joins the fields with semicolons and wraps every field after the first
                // in double quotes, so the fields 7, A and 4200 become 7;"A";"4200". The first
                // field stays unquoted.
                strAuswahlArtikel.Add(strWert);
            }

            // All lines are written at once after the loop in code page 1252, not in the encoding
            // used for reading, so nothing is written if any line throws.
            System.IO.File.WriteAllLines(Path.Combine(PathAnlagenbuchhaltungExport, "InventarBewegung.csv"), strAuswahlArtikel, Encoding.GetEncoding(1252));
        }

        #endregion
    }
}
