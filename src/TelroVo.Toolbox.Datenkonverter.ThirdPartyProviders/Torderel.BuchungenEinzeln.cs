/*
 * Turns imported postings into single bookings carrying a tax key, and resolves the document link
 * for one booking. Buchungen_Einzeln_SSL groups postings by SortNumber and appends its results to
 * thirdPartyProvidersImport.ListeBuchung. Groups of one or two contribute their first entry.
 * Larger groups are sorted by amount, filtered through the class's account dictionaries and either
 * merged into one booking or thinned. The tax key comes from kontenrahmen_Alt.Dict_SSL.
 * BelegeErmitteln matches listeOriginalBelege against the booking's search string and either
 * stores a file name in BELEGLINK or hands several files to MultiTif.BelegeAufteilen for a target
 * folder built from faktoren.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Xml.XPath;

using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class Torderel : IThirdPartyProvider
    {

        /// <summary>
        /// Groups of one or two add the original Buchung object itself, after setting its
        /// BUCHSTEUERSL. Larger groups add new Buchung objects built from the entries. Nothing is
        /// removed from buchungsliste, and results are only appended to ListeBuchung, so calling
        /// this twice adds the bookings twice.
        /// </summary>
        private void Buchungen_Einzeln_SSL(List<Buchung> buchungsliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung buchung = new Buchung();
            // LINQ group by keeps the order in which each SortNumber first appears, and entries
            // inside a group keep their input order. That order decides which entry counts as
            // First for groups of one or two.
            foreach (IGrouping<string, Buchung> Group in from position in buchungsliste
                    group position by position.SortNumber into Group
                    select Group)
            {
                buchung = new Buchung();
                switch (Group.Count())
                {
                    case 1:
                        buchung = Group.First<Buchung>();
                        // The single & evaluates both operands, so Torderel_Steuersatz is
                        // converted even when the key is empty. A key counts only with a nonzero
                        // rate. For example, a key with rate 0 clears BUCHSTEUERSL. When the key
                        // counts, the entry keeps the BUCHSTEUERSL it already carries.
                        if (!string.IsNullOrEmpty(buchung.Torderel_BuSl) & !Convert.ToDouble(buchung.Torderel_Steuersatz).Equals(0.0))
                        {
                            buchung.BUCHSTEUERSL = buchung.BUCHSTEUERSL;
                        }
                        else
                        {
                            buchung.BUCHSTEUERSL = string.Empty;
                        }
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        break;
                    case 2:
                        // This is the same test as for a single entry, applied only to the first
                        // entry of the pair. The second entry of a two-entry group is not added to
                        // ListeBuchung at all.
                        buchung = Group.First<Buchung>();
                        if (!string.IsNullOrEmpty(buchung.Torderel_BuSl) & !Convert.ToDouble(buchung.Torderel_Steuersatz).Equals(0.0))
                        {
                            buchung.BUCHSTEUERSL = buchung.BUCHSTEUERSL;
                        }
                        else
                        {
                            buchung.BUCHSTEUERSL = string.Empty;
                        }
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        break;
                    default:
                        {
                            List<Buchung> positionen = new List<Buchung>();
                            foreach (Buchung item in Group)
                            {
                                positionen.Add(item);
                            }
                            // Sorting by absolute amount, largest first, puts the biggest posting
                            // at index 0. For example, amounts -500, 120 and 300 sort as -500,
                            // 300, 120. OrderBy is stable, so equal amounts keep their group
                            // order.
                            positionen = (from maxBetrag in positionen
                                    orderby Math.Abs(Convert.ToDouble(maxBetrag.BETRAG)) descending
                                    select maxBetrag).ToList<Buchung>();
                            // euSachkontoBeteiligt is true as soon as any entry touches an EU general ledger
                            // account (Dict_Sachkonten_EU) on either side. It then takes priority
                            // over euLieferungBeteiligt in the filter below.
                            bool euSachkontoBeteiligt = false;
                            for (int j = 0; j < positionen.Count; j++)
                            {
                                // Konto is checked before Gegenkonto, and the loop stops at the
                                // first hit. Only the presence of the key matters, and the
                                // dictionary value is discarded.
                                if (Dict_Sachkonten_EU.TryGetValue(positionen[j].AltKonto, out _))
                                {
                                    euSachkontoBeteiligt = true;
                                    break;
                                }
                                if (Dict_Sachkonten_EU.TryGetValue(positionen[j].AltGegenkonto, out _))
                                {
                                    euSachkontoBeteiligt = true;
                                    break;
                                }
                            }
                            // euLieferungBeteiligt marks groups where any entry touches an EU delivery tax
                            // account on either side.
                            bool euLieferungBeteiligt = false;
                            for (int k = 0; k < positionen.Count; k++)
                            {
                                if (Dict_Steuerkonten_EU_Lieferung.TryGetValue(positionen[k].AltKonto, out _))
                                {
                                    euLieferungBeteiligt = true;
                                    break;
                                }
                                else if (Dict_Steuerkonten_EU_Lieferung.TryGetValue(positionen[k].AltGegenkonto, out _))
                                {
                                    euLieferungBeteiligt = true;
                                    break;
                                }
                            }
                            // Takes the first entry with a TORDEREL key and a nonzero rate, in amount
                            // order, and maps its key through Dict_SSL. If the key is not in
                            // Dict_SSL, the raw TORDEREL key is kept. The loop stops at that first
                            // match whether the lookup succeeds or fails. If no entry qualifies,
                            // BUCHSTEUERSL stays empty.
                            string BUCHSTEUERSL = string.Empty;
                            foreach (Buchung item in positionen)
                            {
                                if (!string.IsNullOrEmpty(item.Torderel_BuSl) & !Convert.ToDouble(item.Torderel_Steuersatz).Equals(0.0))
                                {
                                    BUCHSTEUERSL = item.Torderel_BuSl;
                                    double steuerschluessel;
                                    // The key text is parsed as a number to look it up in
                                    // Dict_SSL, and the mapped number is turned back into text.
                                    // For example, a mapped value of 91 gives "91", which later
                                    // makes a two-survivor merge use the smaller entry.
                                    if (kontenrahmen_Alt.Dict_SSL.TryGetValue(Convert.ToDouble(BUCHSTEUERSL), out steuerschluessel))
                                    {
                                        BUCHSTEUERSL = steuerschluessel.ToString();
                                        break;
                                    }
                                    break;
                                }
                            }
                            // verbleibende collects copies of the entries that survive a filter chosen by
                            // the flags. For an EU ledger group (euSachkontoBeteiligt), entries that touch a tax
                            // account on either side are dropped. For an EU delivery group
                            // (euLieferungBeteiligt), entries that touch an EU delivery tax account are dropped.
                            // Otherwise, entries that touch a plain tax account are kept only when
                            // that same account is also an EU tax account.
                            List<Buchung> verbleibende = new List<Buchung>();
                            foreach (Buchung item in positionen)
                            {
                                if (euSachkontoBeteiligt)
                                {
                                    if (!Dict_Steuerkonten.TryGetValue(item.AltKonto, out _))
                                    {
                                        if (!Dict_Steuerkonten.TryGetValue(item.AltGegenkonto, out _))
                                        {
                                            // Survivors are new Buchung objects, so writing the
                                            // group key onto them leaves the entries in
                                            // buchungsliste unchanged.
                                            buchung = new Buchung(item);
                                            buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                            verbleibende.Add(buchung);
                                        }
                                    }
                                }
                                else if (euLieferungBeteiligt)
                                {
                                    if (!Dict_Steuerkonten_EU_Lieferung.TryGetValue(item.AltKonto, out _))
                                    {
                                        if (!Dict_Steuerkonten_EU_Lieferung.TryGetValue(item.AltGegenkonto, out _))
                                        {
                                            buchung = new Buchung(item);
                                            buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                            verbleibende.Add(buchung);
                                        }
                                    }
                                }
                                else
                                {
                                    // In the plain branch an entry whose Konto is a tax account is
                                    // judged by Konto alone, even if Gegenkonto is also a tax
                                    // account. Gegenkonto is checked only when Konto is not one.
                                    // Entries that touch no tax account at all are always kept.
                                    if (Dict_Steuerkonten.TryGetValue(item.AltKonto, out _))
                                    {
                                        if (Dict_Steuerkonten_EU.TryGetValue(item.AltKonto, out _))
                                        {
                                            buchung = new Buchung(item);
                                            if (!(Dict_Steuerkonten.TryGetValue(item.AltKonto, out _)))
                                            {
                                                buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                            }
                                            verbleibende.Add(buchung);
                                        }
                                    }
                                    else if (Dict_Steuerkonten.TryGetValue(item.AltGegenkonto, out _))
                                    {
                                        if (Dict_Steuerkonten_EU.TryGetValue(item.AltGegenkonto, out _))
                                        {
                                            buchung = new Buchung(item);
                                            buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                            verbleibende.Add(buchung);
                                        }
                                    }
                                    else
                                    {
                                        buchung = new Buchung(item);
                                        buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                        verbleibende.Add(buchung);
                                    }
                                }
                            }
                            // Exactly two surviving entries are merged into one booking. For euSachkontoBeteiligt
                            // groups and keys 89–92 and 94–97, the booking is built from the
                            // smaller-amount entry (Last). In every other case it is built from
                            // the larger one (First).
                            if (verbleibende.Count == 2)
                            {
                                if (euSachkontoBeteiligt)
                                {
                                    buchung = new Buchung(verbleibende.Last<Buchung>());
                                }
                                else
                                {
                                    if (BUCHSTEUERSL == "89" || BUCHSTEUERSL == "90" || BUCHSTEUERSL == "91" || BUCHSTEUERSL == "92" ||
                                        BUCHSTEUERSL == "94" || BUCHSTEUERSL == "95" || BUCHSTEUERSL == "96" || BUCHSTEUERSL == "97")
                                    {
                                        buchung = new Buchung(verbleibende.Last<Buchung>());
                                    }
                                    else
                                    {
                                        buchung = new Buchung(verbleibende.First<Buchung>());
                                    }
                                }
                                string kontenartKonto = string.Empty;
                                string eintragKonto;
                                // An account that is missing from Dict_Kontenart gets an empty
                                // type, and an empty type never counts as a match. Both accounts
                                // must therefore be listed with the same type for the check below
                                // to pass.
                                if (Dict_Kontenart.TryGetValue(buchung.AltKonto, out eintragKonto))
                                {
                                    kontenartKonto = eintragKonto;
                                }
                                string kontenartGegenkonto = string.Empty;
                                string eintragGegenkonto;
                                if (Dict_Kontenart.TryGetValue(buchung.AltGegenkonto, out eintragGegenkonto))
                                {
                                    kontenartGegenkonto = eintragGegenkonto;
                                }
                                // This test reads the BUCHSTEUERSL the survivor was given in the
                                // filter, before the group key is written on the next line. For
                                // example, if both accounts have type X and that key is nonempty,
                                // BUCHUNGSSL becomes "4". Otherwise BUCHUNGSSL is not touched
                                // here.
                                if (((!string.IsNullOrEmpty(kontenartKonto) && kontenartKonto == kontenartGegenkonto) && (buchung.BUCHSTEUERSL != string.Empty)))
                                {
                                    buchung.BUCHUNGSSL = "4";
                                }
                                // Writing the group key after the test makes every merged booking
                                // carry it, whichever survivor the booking was built from.
                                buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            else
                            {
                                // With any count other than two, index 1 is skipped. That entry is
                                // the second largest by amount. Every other survivor is added with
                                // the group tax key. For example, four survivors produce bookings
                                // from indices 0, 2 and 3. An empty verbleibende adds nothing.
                                for (int j = 0; j < verbleibende.Count; j++)
                                {
                                    switch (j)
                                    {
                                        case 0:
                                            // First is the same element as verbleibende[0], the
                                            // survivor with the largest absolute amount.
                                            buchung = new Buchung(verbleibende.First<Buchung>());
                                            buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                            break;
                                        case 1:
                                            break;
                                        default:
                                            buchung = new Buchung(verbleibende[j]);
                                            buchung.BUCHSTEUERSL = BUCHSTEUERSL;
                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                            break;
                                    }
                                }
                            }
                            break;
                        }
                }
            }
        }



        /// <summary>
        /// Picks the document link for one booking from
        /// thirdPartyProvidersImport.listeOriginalBelege. Matching is a case-sensitive substring
        /// test against SuchstringBelegLink, so one search string can pick up several files. Zero
        /// matches clear BELEGLINK, and one match stores only its file name. More than one match
        /// goes to MultiTif.BelegeAufteilen together with a per-client target folder.
        /// </summary>
        private void BelegeErmitteln(Buchung buchung, string pathImportBelege, Faktoren faktoren, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string> belegpfad_Mandant = new List<string>();
            string strDestPath = string.Empty;
            foreach (string temp in from temp in thirdPartyProvidersImport.listeOriginalBelege
                                    where temp.Contains(buchung.SuchstringBelegLink)
                                    select temp)
            {
                belegpfad_Mandant.Add(temp);
            }
            // ToLower makes this comparison ignore letter case, so the compared value matches in
            // any mix of upper and lower case.
            if (faktoren.ZalvoVo.ToLower() == "addison")
            {
                if (belegpfad_Mandant.Count == 0)
                {
                    buchung.BELEGLINK = string.Empty;
                    return;
                }
                else if (belegpfad_Mandant.Count == 1)
                {
                    // If neither Dokumente_Filesystem nor Dokumente_SBA is 1, no branch runs and
                    // BELEGLINK is left unchanged. The same holds for several matches in this
                    // outer branch.
                    if (faktoren.Dokumente_Filesystem == 1)
                    {
                        // The FileInfo is built from the bare file name, so Name returns that same
                        // name. The link therefore holds no folder part.
                        FileInfo fileInfo = new FileInfo(Path.GetFileName(belegpfad_Mandant.First()));
                        buchung.BELEGLINK = fileInfo.Name;
                        return;
                    }
                    else if (faktoren.Dokumente_SBA == 1)
                    {
                        string strFileName = Path.GetFileName(belegpfad_Mandant.First());
                        buchung.BELEGLINK = strFileName;
                        return;
                    }
                }
                else if (belegpfad_Mandant.Count > 1)
                {
                    if (faktoren.Dokumente_Filesystem == 1)
                    {
                        // Every dot is removed from Wj_Beginn, so a value a.b.c becomes the folder
                        // name abc. The target joins Path_Export_Konvertierung,
                        // Mandant_Nummer_Neu, "Fibu" and that name.
                        string strEndPath = faktoren.Wj_Beginn.Replace(".", string.Empty);
                        strDestPath = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", strEndPath);
                        // In the file-system case, any error from creating the folder or splitting
                        // the files is shown, and the booking keeps its current link. In the
                        // SBA case and in the non-addison branch, the same errors propagate to the
                        // caller.
                        try
                        {
                            // The Exists check only skips the create call when the folder is
                            // already there, and CreateDirectory also creates any missing parent
                            // folders.
                            if (!Directory.Exists(strDestPath))
                            {
                                Directory.CreateDirectory(strDestPath);
                            }
                            TelroVo.Toolbox.Common.Parameter.MultiTif multiTif = new TelroVo.Toolbox.Common.Parameter.MultiTif();
                            // All matched paths, the booking and the target folder are passed on.
                            // This method itself sets no BELEGLINK when there are several matches,
                            // and the booking object is handed to BelegeAufteilen.
                            multiTif.BelegeAufteilen(belegpfad_Mandant, buchung, faktoren, strDestPath);
                            buchung.BELEGLINK = buchung.BELEGLINK;
                        }
                        catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Import Belege", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                    }
                    else if (faktoren.Dokumente_SBA == 1)
                    {
                        string strEndPath = faktoren.Wj_Beginn.Replace(".", string.Empty);
                        // The target folder is built the same way as in the file-system case, so
                        // both flags write into the same client folder.
                        strDestPath = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", strEndPath);
                        if (!Directory.Exists(strDestPath))
                        {
                            Directory.CreateDirectory(strDestPath);
                        }
                        TelroVo.Toolbox.Common.Parameter.MultiTif multiTif = new TelroVo.Toolbox.Common.Parameter.MultiTif();
                        multiTif.BelegeAufteilen(belegpfad_Mandant, buchung, faktoren, strDestPath);
                        return;
                    }
                }
            }
            else
            {
                // Here the rules for zero and one match are the same as above, except that
                // Path.GetFileName supplies the name for both flags.
                if (belegpfad_Mandant.Count == 0)
                {
                    buchung.BELEGLINK = string.Empty;
                    return;
                }
                else if (belegpfad_Mandant.Count == 1)
                {
                    if (faktoren.Dokumente_Filesystem == 1)
                    {
                        string strFileName = Path.GetFileName(belegpfad_Mandant.First());
                        buchung.BELEGLINK = strFileName;
                        return;
                    }
                    else if (faktoren.Dokumente_SBA == 1)
                    {
                        string strFileName = Path.GetFileName(belegpfad_Mandant.First());
                        buchung.BELEGLINK = strFileName;
                        return;
                    }
                }
                else
                {
                    // With several matches this branch splits the documents whatever the two flags
                    // hold. The first branch instead needs one of the flags to be 1 before it does
                    // anything.
                    string strEndPath = faktoren.Wj_Beginn.Replace(".", string.Empty);
                    strDestPath = Path.Combine(faktoren.Path_Export_Konvertierung, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", strEndPath);
                    if (!Directory.Exists(strDestPath))
                    {
                        Directory.CreateDirectory(strDestPath);
                    }
                    TelroVo.Toolbox.Common.Parameter.MultiTif multiTif = new TelroVo.Toolbox.Common.Parameter.MultiTif();
                    multiTif.BelegeAufteilen(belegpfad_Mandant, buchung, faktoren, strDestPath);
                }
            }
        }
    }
}
