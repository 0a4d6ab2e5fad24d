/*
 * Exports one client's converted accounting data into a folder tree of CSV and MTA files. DoExport
 * works out the Fibu and asset folders from faktoren, may write Saldenliste.csv, records item
 * counts back into faktoren, and then hands all lists to AusgabeBuchungenMTA. That method works
 * out the program label and the client's fiscal year. It then runs one BuildMTA writer for each
 * enabled data kind, between a static BuildMTA.Init and a final BuildMTA.SchreibeStatus. All the
 * writers share the same redirection objects and the MandWechsel and LastMandWj fields. Failures
 * in the balance list and in the MTA step are reported by message box rather than passed on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder;
using TelroVo.Toolbox.MTABuilder.Daten;
using TelroVo.Toolbox.MTABuilder.Funktion;
using InventarBewegung = TelroVo.Toolbox.Common.Parameter.InventarBewegung;

namespace TelroVo.Toolbox.Common.Ausgabe
{
    /// <summary>
    /// Export target that Factory returns for "akte". It writes CSV and MTA output through
    /// BuildMTA, and its path properties hold the folders of the latest DoExport call.
    /// </summary>
    public class Akte : IAusgabe
    {
        #region Properties - Interface

        /// <summary>
        /// Both flags are passed to every SchreibeBuchungenMta call and also gate BuildMTA.Init and
        /// SchreibeStatus. No member of this class assigns them after construction, so Init and
        /// SchreibeStatus run on every call of AusgabeBuchungenMTA.
        /// </summary>
        private bool LastMandWj = true;
        private int MandWechsel = 1;

        /// <summary>
        /// Semicolon column separator placed between the fields of each Saldenliste.csv row.
        /// </summary>
        public string Dlm { get { return ";"; } }
        public string Path_Export_Anlagenbuchhaltung { get; set; } = string.Empty;
        public string Path_Export_Finanzbuchhaltung { get; set; } = string.Empty;
        public string Path_TdConv { get; set; } = string.Empty;
        /// <summary>
        /// Fiscal-year start with its dots removed; if Wj_Beginn has the form dd.MM.yyyy, this
        /// becomes ddMMyyyy. It is the last folder level of both export paths.
        /// </summary>
        public string WjExport { get; set; } = string.Empty;

        #endregion

        public void DoExport(
            Faktoren faktoren,
            Kontenrahmen kontenrahmenAlt,
            List<Sachkonto> ListeStammSachkonten,
            List<Unterkonto> ListeStammUnterkonten,
            List<Personenkonto> ListeStammDebitoren,
            List<Personenkonto> ListeStammKreditoren,
            List<Buchung> ListeBuchung,
            List<Saldo> ListeSaldenDebitoren,
            List<Saldo> ListeSaldenKreditoren,
            List<Saldo> ListeSaldenSachkonten,
            List<OffenerPosten> ListeOffenePosten,
            List<Wirtschaftsgut> ListeInventarStamm,
            List<Inventarentwicklung> ListeInventarentwicklung,
            List<InventarBewegung> ListeInventarbewegung,
            List<Investitionsabzugsbetrag> ListeInvestitionsabzugsbetrag,
            List<InvestitionsabzugsbetragInvZuordnung> ListeInvestitionsabzugsbetragInvZuordnung,
            List<InvAhkAbzInv> ListeAhkAbzInv,
            List<Mandantenstamm> ListeStammMandanten)
        {
            // Computed first because both export paths below end in this folder name.
            this.WjExport = faktoren.Wj_Beginn.Replace(".", string.Empty);

            // The torderel layout adds an advisor-number level. Its Fibu path uses the old client
            // number, while its ANL path uses the new one. Other providers use only the new
            // number.
            if (faktoren.ProviderName.ToLower().Equals("torderel"))
            {
                this.Path_Export_Finanzbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt, "Fibu", this.WjExport);
                this.Path_Export_Anlagenbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Neu.ToString(), "ANL", this.WjExport);

                // This is the root of the asset folder handed on to the archive writer. Like the
                // Fibu path, it follows the old client number for torderel and the new one otherwise.
                this.Path_TdConv = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Beraternummer.ToString(), faktoren.Mandant_Nummer_Alt);
            }
            else
            {
                this.Path_Export_Finanzbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", this.WjExport);
                this.Path_Export_Anlagenbuchhaltung = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "ANL", this.WjExport);

                this.Path_TdConv = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString());
            }

            // Only the Fibu folder is created here. It receives Saldenliste.csv and is the
            // Exportpfad of every BuildMTA writer.
            if (!Directory.Exists(this.Path_Export_Finanzbuchhaltung))
            {
                Directory.CreateDirectory(this.Path_Export_Finanzbuchhaltung);
            }

            if (faktoren.Chk_Saldenlisten)
            {
                #region Saldenlisten ausgeben
                try
                {
                    // Overwrites any earlier Saldenliste.csv, because append is false, and writes
                    // in code page 1252.
                    using (StreamWriter stwAusgabe = new StreamWriter(Path.Combine(this.Path_Export_Finanzbuchhaltung, "Saldenliste.csv"), false, Encoding.GetEncoding(1252)))
                    {
                        // Header
                        stwAusgabe.WriteLine(new Saldo().Header_Saldenliste_Alt());

                        // Rows come in this order: general ledger accounts, then debtors, then
                        // creditors. In every group a balance with a negative BuKr is left out.
                        foreach (Saldo saldo in ListeSaldenSachkonten)
                        {
                            if (saldo.BuKr >= 0)
                            {
                                // Row layout is KONTO;"BEZEICHNUNG";opening balance;closing
                                // balance. Both amounts are rounded to two decimals, so 1234.567
                                // becomes 1234.57. ToString uses the current culture, so the
                                // decimal separator follows it.
                                stwAusgabe.WriteLine(saldo.KONTO + this.Dlm + "\"" + saldo.BEZEICHNUNG + "\"" + this.Dlm + Math.Round(saldo.EbSaldo, 2).ToString() + this.Dlm + Math.Round(saldo.EndSaldo, 2).ToString());
                            }
                        }

                        foreach (Saldo saldo in ListeSaldenDebitoren)
                        {
                            if (saldo.BuKr >= 0)
                            {
                                stwAusgabe.WriteLine(saldo.KONTO + this.Dlm + "\"" + saldo.BEZEICHNUNG + "\"" + this.Dlm + Math.Round(saldo.EbSaldo, 2).ToString() + this.Dlm + Math.Round(saldo.EndSaldo, 2).ToString());
                            }
                        }

                        foreach (Saldo saldo in ListeSaldenKreditoren)
                        {
                            if (saldo.BuKr >= 0)
                            {
                                stwAusgabe.WriteLine(saldo.KONTO + this.Dlm + "\"" + saldo.BEZEICHNUNG + "\"" + this.Dlm + Math.Round(saldo.EbSaldo, 2).ToString() + this.Dlm + Math.Round(saldo.EndSaldo, 2).ToString());
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure here is only shown to the user; the counts and the MTA export
                    // below still run.
                    MessageBox.Show(ex.Message, "Erstellung Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                #endregion
            }

            #region Infoanzahl

            // These counts overwrite faktoren's values with the list sizes. The per-posting
            // counters in the loop below are instead added to whatever faktoren already holds.
            faktoren.Anzahl_Debitoren = ListeStammDebitoren.Count;
            faktoren.Anzahl_Kreditoren = ListeStammKreditoren.Count;
            faktoren.Anzahl_Sachkonten = ListeStammSachkonten.Count;
            faktoren.Anzahl_Unterkonten = ListeStammUnterkonten.Count;
            faktoren.Anzahl_Buchungen = ListeBuchung.Count;
            faktoren.Anzahl_SaldenDebitoren = ListeSaldenDebitoren.Count;
            faktoren.Anzahl_SaldenKreditoren = ListeSaldenKreditoren.Count;
            faktoren.Anzahl_SaldenSachkonten = ListeSaldenSachkonten.Count;

            // For torderel the asset count is not set here.
            if (!faktoren.ProviderName.ToLower().Equals("torderel"))
            {
                faktoren.Anzahl_Inventar_Stamm = ListeInventarStamm.Count;
            }

            // Beleglinks counts postings with a non-empty BELEGLINK. The same non-empty test is
            // applied to KOST1, KOST2 and both subaccount fields.
            foreach (Buchung itemBuchung in ListeBuchung)
            {
                if (!string.IsNullOrEmpty(itemBuchung.BELEGLINK))
                {
                    faktoren.Anzahl_Buchungen_Beleglinks += 1;
                }

                // A posting is counted as a period error when its day lies before Wj_Beginn or
                // after Wj_Ende. Both bounds are inclusive, so postings on either boundary day are
                // not counted. Each string is parsed by Convert.ToDateTime, so the current culture
                // decides how it is read.
                if (Convert.ToDateTime(itemBuchung.BUCHUNGSDATUMTAG) < Convert.ToDateTime(faktoren.Wj_Beginn) | Convert.ToDateTime(itemBuchung.BUCHUNGSDATUMTAG) > Convert.ToDateTime(faktoren.Wj_Ende))
                {
                    faktoren.Anzahl_Buchungen_PeriodeFehler += 1;
                }

                // Postings whose BUCHUNGSSL is exactly "7" are tallied in Anzahl_Saldovortraege.
                if (itemBuchung.BUCHUNGSSL.Equals("7"))
                {
                    faktoren.Anzahl_Saldovortraege += 1;
                }

                if (!string.IsNullOrEmpty(itemBuchung.KOST1))
                {
                    faktoren.Anzahl_Kost1 += 1;
                }

                if (!string.IsNullOrEmpty(itemBuchung.KOST2))
                {
                    faktoren.Anzahl_Kost2 += 1;
                }

                if (!string.IsNullOrEmpty(itemBuchung.UKONTO_KONTO))
                {
                    faktoren.Anzahl_Buchungen_Ukto_Konto += 1;
                }

                if (!string.IsNullOrEmpty(itemBuchung.UKONTO_GKONTO))
                {
                    faktoren.Anzahl_Buchungen_Ukto_GgKonto += 1;
                }
            }
            #endregion


            // The asset folder is rebuilt from Path_TdConv rather than taken from
            // Path_Export_Anlagenbuchhaltung. For torderel it therefore follows the old client
            // number. The returned success flag is ignored.
            AusgabeBuchungenMTA(faktoren,
                                ListeBuchung,
                                ListeStammSachkonten,
                                ListeOffenePosten,
                                ListeSaldenDebitoren,
                                ListeSaldenKreditoren,
                                ListeSaldenSachkonten,
                                ListeStammDebitoren,
                                ListeStammKreditoren,
                                ListeInventarStamm,
                                ListeInventarentwicklung,
                                ListeInventarbewegung,
                                ListeInvestitionsabzugsbetrag,
                                ListeInvestitionsabzugsbetragInvZuordnung,
                                this.Path_Export_Finanzbuchhaltung,
                                Path.Combine(this.Path_TdConv, "ANL", faktoren.Wj_Beginn.Replace(".", "")));
        }



        /// <summary>
        /// Runs the MTA writer for each enabled data kind. It returns true only if every writer
        /// that ran reported success and no exception occurred. Exportpfad is the Fibu folder, and
        /// AnlVerzeichnis goes only to the asset writer.
        /// </summary>
        private bool AusgabeBuchungenMTA(Faktoren Faktoren,
                                         List<Buchung> ListeMtaBu,
                                         List<Sachkonto> ListeMtaSKto,
                                         List<OffenerPosten> ListeMtaOp,
                                         List<Saldo> ListeSaldenDebitoren,
                                         List<Saldo> ListeSaldenKreditoren,
                                         List<Saldo> ListeSaldenSachkonten,
                                         List<Personenkonto> ListeKunden,
                                         List<Personenkonto> ListeLieferanten,
                                         List<Wirtschaftsgut> ListeInventarStamm,
                                         List<Inventarentwicklung> ListeInventarentwicklung,
                                         List<InventarBewegung> ListeInventarbewegung,
                                         List<Investitionsabzugsbetrag> ListeInvestitionsabzugsbetrag,
                                         List<InvestitionsabzugsbetragInvZuordnung> ListeInvestitionsabzugsbetragInvZuordnung,
                                         string Exportpfad,
                                         string AnlVerzeichnis)
        {
            Mandant meinMandant = new Mandant();
            // Combined with &= after each writer, so one failure makes the result false while the
            // later writers still run.
            bool bRet = true;

            string mandNr = Convert.ToString(Faktoren.Mandant_Nummer_Neu);
            string prg;
            // Err is reassigned before each step so that the catch block can name the step that
            // threw.
            string Err = "";

            try
            {
                Err = "Fehler beim Ermitteln der Programmumgebung";
                // The label comes from the running executable's file name, compared
                // case-insensitively. For example, DatenKonverter.exe yields GDPdU-Konverter, and
                // any other host yields Programm unbekannt.
                switch (AppDomain.CurrentDomain.FriendlyName.ToLower())
                {
                    case "datenkonverter.exe":
                        prg = "GDPdU-Konverter";
                        break;
                    case "archivdvdkonverter.exe":
                        prg = "DVD-Konverter";
                        break;
                    default:
                        prg = "Programm unbekannt";
                        break;
                }

                Err = "Fehler beim Ermitteln der Mandantendaten";
                meinMandant.MandNr = mandNr;
                // Reorders a dd.MM.yyyy date into yyyy.MM.dd by fixed character positions. A
                // string shorter than ten characters throws ArgumentOutOfRangeException, which the
                // catch reports under this step's Err text.
                meinMandant.WjVon = Faktoren.Wj_Beginn.Substring(6, 4) + "." + Faktoren.Wj_Beginn.Substring(3, 2) + "." + Faktoren.Wj_Beginn.Substring(0, 2);
                meinMandant.WjBis = Faktoren.Wj_Ende.Substring(6, 4) + "." + Faktoren.Wj_Ende.Substring(3, 2) + "." + Faktoren.Wj_Ende.Substring(0, 2);

                Err = "Fehler beim Ermitteln der Buchungskreise";
                // Both redirection objects are built once per client number and shared by every
                // writer below.
                var BkUmlkt = new BkUmleiten(mandNr);

                Err = "Fehler beim Ermitteln der Kostenkreise";
                var KkUmlkt = new KkUmleiten(mandNr);

                // BuildMTA.Init is static and runs before any writer instance is created. With
                // MandWechsel fixed at 1, it runs on every call.
                if (this.MandWechsel == 1)
                {
                    Err = "Fehler beim Initialisieren der MTA-Datei";
                    BuildMTA.Init();
                }

                Err = "Fehler beim Schreiben der Fibu Buchungen";
                // Each enabled kind gets its own BuildMTA instance through a different
                // constructor. The writers run in a fixed order: postings, open items, assets,
                // balances, debtors, creditors.
                if (Faktoren.Chk_Buchungen)
                {
                    BuildMTA NewBuchungen = new BuildMTA(meinMandant, ListeMtaBu, ListeMtaSKto, Exportpfad, Faktoren.Dokumente_SBA);

                    bRet &= NewBuchungen.SchreibeBuchungenMta(prg, Faktoren, BkUmlkt, KkUmlkt, MandWechsel, LastMandWj);
                    NewBuchungen = null;
                }

                Err = "Fehler beim Schreiben der OP Buchungen";
                if (Faktoren.Chk_OpListen)
                {
                    BuildMTA NewBuchungen = new BuildMTA(meinMandant, ListeMtaOp, Exportpfad, Faktoren.Dokumente_SBA);

                    bRet &= NewBuchungen.SchreibeBuchungenMta(prg, Faktoren, BkUmlkt, KkUmlkt, MandWechsel, LastMandWj);
                    NewBuchungen = null;
                }

                Err = "Fehler beim Schreiben der Anlagegüter";
                if (Faktoren.Chk_Anlagenbuchhaltung)
                {
                    // Besides the Fibu folder, only the asset writer also receives the advisor
                    // number, the conversion root and AnlVerzeichnis.
                    BuildMTA NewBuchungen = new BuildMTA(Convert.ToString(Faktoren.Beraternummer), meinMandant, Faktoren, ListeInventarStamm,
                                             ListeInventarentwicklung, ListeInventarbewegung, ListeInvestitionsabzugsbetrag, ListeInvestitionsabzugsbetragInvZuordnung, AnlVerzeichnis, Faktoren.Path_Export_Konvertierung, Exportpfad);

                    bRet &= NewBuchungen.SchreibeBuchungenMta(prg, Faktoren, BkUmlkt, KkUmlkt, MandWechsel, LastMandWj);
                    NewBuchungen = null;
                }

                Err = "Fehler beim Schreiben der Saldenlisten";
                if (Faktoren.Chk_Saldenlisten)
                {
                    BuildMTA NewBuchungen = new BuildMTA(meinMandant, ListeSaldenDebitoren, ListeSaldenKreditoren, ListeSaldenSachkonten, Exportpfad);

                    bRet &= NewBuchungen.SchreibeBuchungenMta(prg, Faktoren, BkUmlkt, KkUmlkt, MandWechsel, LastMandWj);
                    NewBuchungen = null;
                }

                Err = "Fehler beim Schreiben der Kundendaten";
                // Debtors, and likewise creditors below, are skipped when their list is empty even
                // if the option is checked. The other kinds run whenever their option is set.
                if (Faktoren.Chk_Debitoren && ListeKunden.Count > 0)
                {
                    BuildMTA Kunden = new BuildMTA(meinMandant, BuildMTA.DatenArt.KU, ListeKunden, Exportpfad);

                    bRet &= Kunden.SchreibeBuchungenMta(prg, Faktoren, BkUmlkt, KkUmlkt, MandWechsel, LastMandWj);
                    Kunden = null;
                }

                Err = "Fehler beim Schreiben der Lieferantendaten";
                if (Faktoren.Chk_Kreditoren && ListeLieferanten.Count > 0)
                {
                    BuildMTA Lieferanten = new BuildMTA(meinMandant, BuildMTA.DatenArt.LIE, ListeLieferanten, Exportpfad);

                    bRet &= Lieferanten.SchreibeBuchungenMta(prg, Faktoren, BkUmlkt, KkUmlkt, MandWechsel, LastMandWj);
                    Lieferanten = null;
                }

                // SchreibeStatus runs after all the writers, and only if no earlier step threw,
                // because an exception jumps straight to the catch.
                if (this.LastMandWj)
                {
                    Err = "Fehler beim Schreiben der Statusinformation";
                    BuildMTA.SchreibeStatus();
                }
                return bRet;
            }
            catch (Exception ex)
            {
                // Any exception is shown together with the text of the step in progress and is
                // turned into a false result rather than rethrown.
                MessageBox.Show("Fehler beim Schreiben der " + Err + " \r\n" + ex.Message);
                return false;
            }
        }

    }
}
