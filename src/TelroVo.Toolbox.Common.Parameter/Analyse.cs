/*
 * Decides whether a folder of exported accounting files fits a chosen provider, and keeps a small
 * per-client settings file beside those exports. FremdanbieterCheckManuell picks the provider's
 * expected file names or name fragments and walks every file under the import folder, setting one
 * hit flag per match. It then either writes true into the passed Mandantenstamm's Result or
 * appends the missing names to a private list. ErrorResult is the follow-up on a miss: it shows
 * that list in one dialog and empties it. CreateMandantenvorlage writes mandanteninfo.csv as a
 * header plus one semicolon row. MandanteninfosEinlesen reads that row back into the public
 * properties and uses the two length helpers to turn lengths into combo-box indexes.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Checks an import folder against the file names one accounting product is expected to export.
    /// Hit flags and the error list live on the instance and are never reset by
    /// FremdanbieterCheckManuell itself, so each check should use a fresh instance; a reused one
    /// carries old hits into the next provider. ErrorResult clears only the error list.
    /// </summary>
    public class Analyse
    {
        /// <summary>
        /// Names of expected files that were not found. It is filled by FremdanbieterCheckManuell,
        /// shown and then emptied by ErrorResult.
        /// </summary>
        System.Collections.Generic.List<string> FremdanbieterError = new System.Collections.Generic.List<string>();
        public System.Collections.Generic.List<string> ListNeuesVerzeichnis = new System.Collections.Generic.List<string>();
        /// <summary>
        /// Only the multi-year test further down writes this, and only to set it to true. Nothing
        /// in this class sets it back to false, so on an instance used for several checks it stays
        /// true for every later check once one selection was found to span several years or
        /// clients.
        /// </summary>
        public bool MehrereJahreGefunden { get; set; }
        public System.Collections.Generic.Dictionary<string, string> AnzahlDirectorys = new System.Collections.Generic.Dictionary<string, string>();

        /// <summary>
        /// Filled with the name of a client master file, and by some providers with a second one.
        /// The empty default matches every name under Contains, so for a provider that never sets
        /// it the comparison means nothing.
        /// </summary>
        private string StammFirmendaten1 { get; set; } = string.Empty;
        /// <summary>
        /// Only two cases set this. One treats it as a fragment and requires it alongside the other
        /// files. The other compares it with Equals and lets a hit on it alone make the check pass
        /// through an else-if branch, so its role depends entirely on the case.
        /// </summary>
        private string StammFirmendaten2 { get; set; } = string.Empty;

        /// <summary>
        /// There is one public flag per expected file kind. A case sets a flag to true when a file
        /// name matches. A flag goes back to false only through the explicit resets in a few cases,
        /// the content test on index files, or a caller using the public setter.
        /// </summary>
        public bool Treffer_AnlagenSpiegel { get; set; }
        public bool Treffer_AnlagenEntwicklung { get; set; }
        public bool Treffer_Buchungsdatei { get; set; }
        /// <summary>
        /// _1 is the single data file of the cases that expect one file plus an index. _2 and _3
        /// are used only by the case that expects three separate booking files. Every case that
        /// uses these three compares them with Equals.
        /// </summary>
        public bool Treffer_BuchungsdateiSachkonten_1 { get; set; }
        public bool Treffer_BuchungsdateiSachkonten_2 { get; set; }
        public bool Treffer_BuchungsdateiSachkonten_3 { get; set; }
        public bool Treffer_EindeutigeDatei1 { get; set; }
        /// <summary>
        /// Two cases need this flag to stay false, so a found index file makes them fail. Two other
        /// cases can set it back to false after reading the index file's content. A true here
        /// therefore does not always help a check pass.
        /// </summary>
        public bool Treffer_IndexXmlDatei { get; set; }
        public bool Treffer_Inventarstamm { get; set; }
        public bool Treffer_StammFirmendaten1 { get; set; }
        public bool Treffer_StammFirmendaten2 { get; set; }
        public bool Treffer_StammDebitoren { get; set; }
        public bool Treffer_StammKreditoren { get; set; }
        public bool Treffer_StammSachkonten { get; set; }
        public bool Treffer_StammPersonenkonten { get; set; }
        public bool Treffer_StammKontenplan { get; set; }
        public bool Treffer_Saldenliste { get; set; }

        /// <summary>
        /// Expected file names or name fragments, all lower case because every comparison
        /// lowercases the file name first. Those left at string.Empty match every file under
        /// Contains, since any string contains the empty string.
        /// </summary>
        private string AnlagenSpiegel { get; set; } = string.Empty;
        private string AnlagenEntwicklung { get; set; } = string.Empty;
        private string Buchungsdatei { get; set; } = string.Empty;
        /// <summary>
        /// The three BuchungsdateiSachkonten names are compared only with Equals wherever they are
        /// set, so each has to be the full lower-case file name, including its extension, or it
        /// will never match.
        /// </summary>
        private string BuchungsdateiSachkonten_1 { get; set; } = string.Empty;
        private string BuchungsdateiSachkonten_2 { get; set; } = string.Empty;
        private string BuchungsdateiSachkonten_3 { get; set; } = string.Empty;
        /// <summary>
        /// This is an extra marker file that three cases require on top of their booking and
        /// account files. All three test it with Contains, so a longer name holding the marker also
        /// counts.
        /// </summary>
        private string EindeutigeDatei1 { get; set; } = string.Empty;
        /// <summary>
        /// The default is used for every provider that does not overwrite it. Providers that set it
        /// do so before the loop, and the value stays on the instance afterwards.
        /// </summary>
        private string IndexXmlDatei { get; set; } = "index.xml";
        /// <summary>
        /// This name feeds the second route to success in three cases: in two it pairs with
        /// AnlagenEntwicklung, in one with StammKontenplan. In one more case it is a required file
        /// next to AnlagenSpiegel, and there the booking file has to be absent.
        /// </summary>
        private string Inventarstamm { get; set; } = string.Empty;
        /// <summary>
        /// Several cases look for a balance file without needing it for success. Some of those
        /// cases still list it as missing on failure and others do not, so the error text can name
        /// a file that the success test never needed.
        /// </summary>
        private string Saldenliste { get; set; } = string.Empty;
        private string StammDebitoren { get; set; } = string.Empty;
        private string StammKreditoren { get; set; } = string.Empty;
        private string StammSachkonten { get; set; } = string.Empty;
        private string StammPersonenkonten { get; set; } = string.Empty;
        private string StammKontenplan { get; set; } = string.Empty;

        // Zuordnung der Dateien zum abgebenden Fremdanbieter
        public void FremdanbieterCheckManuell(string ThirdPartyProvider, string PathImport, Mandantenstamm mandantenstamm)
        {
            // This holds only the path. Building a FileInfo reads nothing from disk, and Name
            // gives the file name without its folders. Every test below lowercases that name
            // before comparing, so letter case in the real file name never matters.
            FileInfo finfo;
            // An unknown provider matches no case, so this list stays empty, no flag or error
            // changes and mandantenstamm is not touched. If the caller then runs ErrorResult, the
            // dialog shows an empty list of missing files.
            System.Collections.Generic.List<string> ListFiles = new System.Collections.Generic.List<string>();
            // Labels are compared as exact, case-sensitive strings, so a provider name that
            // differs only in capitals needs its own label, as some pairs below show. A null
            // provider matches no label and nothing happens, and nothing throws.
            switch (ThirdPartyProvider)
            {
                case "abas":
                    // From here on the instance's index name is the bare fragment index. Every
                    // later call that does not set its own index name keeps using it, with
                    // Contains or with Equals depending on that later case.
                    IndexXmlDatei = "index";
                    // The three data names are complete file names compared with Equals. Together
                    // with the index fragment, four hits are needed for success. A name such as
                    // buchungen_r_alt.csv does not count as the booking file.
                    Buchungsdatei = "buchungen_r.csv";
                    StammSachkonten = "kontenstamm_h.csv";
                    Saldenliste = "sachkontensalden_r.csv";

                    // The whole tree below PathImport is scanned, so a file in any subfolder
                    // counts. Directory.EnumerateFiles throws if PathImport does not exist or
                    // cannot be read, and nothing here catches it.
                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    // Each file is tested against all four names, so one file can set more than
                    // one flag. A flag once set stays set for the rest of the loop, whatever files
                    // come later in the enumeration order.
                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // Exact, case-insensitive match on the file name without its folder, for
                        // example "Buchungen_R.CSV" counts.
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        // Only a substring is needed here, so "index.xml", "index.csv" or
                        // "reindex.txt" all set the hit.
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // The & operator evaluates every operand, which for these bool properties
                    // gives the same result as &&. Result is written only on success. On a miss it
                    // keeps whatever the caller put there, and the missing names go to the error
                    // list instead.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        // Missing names are added in a fixed order: booking, accounts, balance,
                        // index. Example: a folder with only index.xml and buchungen_r.csv adds
                        // kontenstamm_h.csv and then sachkontensalden_r.csv, so the dialog lists
                        // those two lines.
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "abas2":
                    // The index fragment, booking name and account name are the same as in the
                    // case above, and only the balance file differs. A folder holding both balance
                    // files therefore passes either of the two checks.
                    IndexXmlDatei = "index";
                    Buchungsdatei = "buchungen_r.csv";
                    StammSachkonten = "kontenstamm_h.csv";
                    Saldenliste = "kontoverkehrszahlen_h.csv";

                    // The tree is enumerated afresh on every call. No file list is kept between
                    // calls or cases, so files added to the folder between two checks are seen by
                    // the second.
                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: buchungen_r.csv, kontenstamm_h.csv, kontoverkehrszahlen_h.csv and
                    // any file whose name holds index set all four flags, and Result becomes true.
                    // Without kontoverkehrszahlen_h.csv only that name is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Adata":
                    // All four tests in this loop use Contains, so an account master such as
                    // sachkonten_alt.csv counts. The personenkonten fragment does not contain
                    // sachkonten, so the two account masters are still told apart by their names.
                    Buchungsdatei = "fibg";
                    StammSachkonten = "sachkonten";
                    StammPersonenkonten = "personenkonten";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // Cases that use Contains also accept longer names: "fibg_2023.csv" counts
                        // as the booking file.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(StammPersonenkonten)) { Treffer_StammPersonenkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // IndexXmlDatei is still at its "index.xml" default here unless this instance
                    // ran an earlier check that overwrote it.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammPersonenkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammPersonenkonten) { FremdanbieterError.Add(StammPersonenkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "ADDISON":
                    // Every test in this case uses Equals, so a name with a prefix or suffix, such
                    // as buchung_2023.csv or old_konto.csv, does not count. The export has to use
                    // exactly these names, letter case aside.
                    Buchungsdatei = "buchung.csv";
                    StammKontenplan = "konto.csv";
                    Saldenliste = "svliste.csv";
                    Inventarstamm = "anl.csv";
                    AnlagenEntwicklung = "anlbuch.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (true == finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        // The index is matched exactly against the instance's current name. After
                        // a call that shortened it to index, only a file named just index, with no
                        // extension, would match here, while index.xml would not.
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                        if (true == finfo.Name.ToLower().Equals(Inventarstamm)) { Treffer_Inventarstamm = true; }
                        if (true == finfo.Name.ToLower().Equals(AnlagenEntwicklung)) { Treffer_AnlagenEntwicklung = true; }
                    }

                    // The second branch accepts a fixed-asset-only export: the asset master and
                    // the asset movement file alone are enough, even with no booking file.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else if (true == Treffer_Inventarstamm & true == Treffer_AnlagenEntwicklung) { mandantenstamm.Result = true; }
                    else
                    {
                        // Only the four files of the booking route are listed. An incomplete
                        // asset-only export, for instance one with anl.csv but no anlbuch.csv, is
                        // reported only through the booking names and never through the asset
                        // names.
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Adnova":
                    // All five tests here use Contains on fragments, so betrieb_v.txt or
                    // ktpl_bp_1.txt count. ktpl_bp is also the chart fragment of a later case
                    // group, so one folder can partly satisfy both checks.
                    StammFirmendaten1 = "betrieb_v";
                    Buchungsdatei = "journ_v";
                    StammSachkonten = "ktpl_bp";
                    Saldenliste = "susa_bp";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Success needs all five flags, including a hit on the instance's current
                    // index name. With the default that is any name holding index.xml; after a
                    // call that set the fragment index, any name holding index is enough.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Agenda":
                    // These look like full names, but Contains is used, so agf_kbu.csv.bak or
                    // old_agf_sak.csv would count too. Renaming an exported file by adding a
                    // prefix or suffix does not hide it from this check.
                    Buchungsdatei = "agf_kbu.csv";
                    StammSachkonten = "agf_sak.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                    }

                    // Only these two flags decide. No index file is needed, and an index hit left
                    // over from an earlier call on the instance plays no part in this decision.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                    }
                    break;

                case "Agrostar":
                    // Contains is used for both names and for the current index name, by default
                    // index.xml. All three have to appear as part of some file name anywhere in
                    // the tree, not necessarily in the same folder.
                    Buchungsdatei = "sachbew.csv";
                    StammSachkonten = "sachkto.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: sachbew.csv and sachkto.csv with no index file set two flags, so
                    // the check fails and only the index name is added to the error list.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "AS400-Beos":
                    // Two text-file names are matched with Contains, and no index file is searched
                    // for or required. The whole folder tree is searched, so the two files may sit
                    // in different subfolders.
                    Buchungsdatei = "c_ideafsko.txt";
                    StammSachkonten = "c_ideafsst.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                    }

                    // Example: a folder holding only c_ideafsko.txt sets the booking flag, so the
                    // check fails and lists c_ideafsst.txt as the missing file.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                    }
                    break;

                case "AS400-Schilling":
                    // Short fragments are matched with Contains, plus the current index name. Any
                    // file whose name holds bubew counts as the booking file, and any name holding
                    // sachstamm counts as the account master.
                    Buchungsdatei = "bubew";
                    StammSachkonten = "sachstamm";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Three flags have to be set. Missing ones are listed in the order booking,
                    // accounts, index. Example: only an index file present adds bubew and
                    // sachstamm.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "AS400-Kaps":
                    // This sets the index name to the fragment index for this and later calls, as
                    // the first two cases do. Any file whose name holds those five letters sets
                    // the index flag.
                    IndexXmlDatei = "index";
                    Buchungsdatei = "ybsjar";
                    StammSachkonten = "ytaskt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // With fragment matching, ybsjar_2020.csv sets the booking flag and
                        // ytaskt.txt sets the account flag. The extension plays no part, since the
                        // search pattern accepts every file.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "AS400-Kaps2":
                    // Setting index.xml here undoes a fragment left by an earlier call, so this
                    // exact-name check looks for index.xml on every call, whatever ran before on
                    // this instance.
                    IndexXmlDatei = "index.xml";
                    Buchungsdatei = "fdjbu.csv";
                    StammSachkonten = "fdksakp.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // Equals is used for all three names, so the files have to carry exactly
                        // these names, letter case aside. fdjbu_1.csv, for example, would not
                        // count as the booking file.
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;


                case "tse:nit":
                case "cs:Plus":
                case "ADDISON DALTETEC Rewe":
                    // Three product names share one expected file set.
                    Buchungsdatei = "kontenliste";
                    // saldenliste is a fragment, so any balance export whose name holds that word
                    // counts, for example Saldenliste_Sachkonten.csv once it is lowercased.
                    // kontenliste and saldenliste do not contain each other, so they are told
                    // apart.
                    Saldenliste = "saldenliste";
                    Inventarstamm = "wirtschaftsgut";
                    AnlagenEntwicklung = "bewegungen";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // The booking route uses the kontenliste fragment, the saldenliste
                        // fragment and the current index name. The asset route needs neither of
                        // them, only the two asset fragments tested further down.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                        // These two match on the stem as a name fragment, so a file such as
                        // "wirtschaftsgut.csv" or "bewegungen.csv" counts.
                        if (finfo.Name.ToLower().Contains(Inventarstamm)) { Treffer_Inventarstamm = true; }
                        if (finfo.Name.ToLower().Contains(AnlagenEntwicklung)) { Treffer_AnlagenEntwicklung = true; }
                    }

                    // The list of missing files covers only the booking and balance parts, even
                    // when the asset branch also failed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else if (true == Treffer_Inventarstamm & true == Treffer_AnlagenEntwicklung) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Amic":
                    // This sets the index fragment index, which later calls on this instance
                    // inherit, as in the first two cases.
                    IndexXmlDatei = "index";
                    Buchungsdatei = "positionen";
                    // susa is a short fragment. Names such as susa.csv or susaliste.txt both
                    // contain it, so either counts as the balance file.
                    Saldenliste = "susa";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // Example: positionen.csv and susa.csv with no file holding index set two
                    // flags. The check fails and only index is listed, after the booking and
                    // balance names, which are not missing.
                    if (true == Treffer_Buchungsdatei & true == Treffer_IndexXmlDatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "BAB":
                    Buchungsdatei = "fib_prisum.unl";

                    // Only *.unl files are searched, so other file types never count for this
                    // provider.
                    ListFiles = Directory.EnumerateFiles(PathImport, "*.unl", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // Contains on the full name fib_prisum.unl means a file such as
                        // x_fib_prisum.unl also counts. On Windows a three-letter extension
                        // pattern also returns longer extensions that start with it, and this name
                        // test then decides.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                    }

                    // Success rests on this single flag. No master, balance or index file is
                    // needed for the check to pass.
                    if (true == Treffer_Buchungsdatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        // Reports the index file as missing although the success test above does
                        // not require it.
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "bauAV":
                    // Contains on short names reaches further than it looks. konto.csv is also
                    // inside sachkonto.csv, and buch.csv inside anlbuch.csv, so such files set
                    // these flags too even if the intended files are absent.
                    Buchungsdatei = "buch.csv";
                    StammSachkonten = "konto.csv";
                    EindeutigeDatei1 = "umst.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        // umst.csv is the extra marker that has to appear next to the booking and
                        // account files. Any longer name holding umst.csv counts as well.
                        if (finfo.Name.ToLower().Contains(EindeutigeDatei1)) { Treffer_EindeutigeDatei1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: buch.csv, konto.csv and umst.csv without any file holding the
                    // current index name fail, and only the index name is added to the error list.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_EindeutigeDatei1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_EindeutigeDatei1) { FremdanbieterError.Add(EindeutigeDatei1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "BauSu":
                    // These are exact .asc names, each compared with Equals, together with the
                    // current index name, also compared with Equals. All four have to be present.
                    Buchungsdatei = "buchsa.asc";
                    StammSachkonten = "kto.asc";
                    Saldenliste = "mowert.asc";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Four flags are needed. A file named buchsa.asc.old, for example, does not
                    // count as the booking file because Equals is used, and neither does one with
                    // another extension.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "BMD":
                    // The booking name is tested with Contains and the three masters and the index
                    // with Equals. journal.csv may therefore carry a prefix such as x_journal.csv,
                    // but the master files have to use exactly their names.
                    Buchungsdatei = "journal.csv";
                    StammSachkonten = "sachkonten.csv";
                    StammDebitoren = "personenkonten_debitoren.csv";
                    StammKreditoren = "personenkonten_kreditoren.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(StammDebitoren)) { Treffer_StammDebitoren = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKreditoren)) { Treffer_StammKreditoren = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Five flags have to be set, so both personal-account masters are required.
                    // Example: without personenkonten_kreditoren.csv only that name is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammDebitoren & true == Treffer_StammKreditoren & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammDebitoren) { FremdanbieterError.Add(StammDebitoren); }
                        if (false == Treffer_StammKreditoren) { FremdanbieterError.Add(StammKreditoren); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "BüroWare":
                case "Opensoft":
                    // Two labels share this check. journal_mit is a fragment, and kontenplan.csv
                    // is tested with Contains as well, so sachkontenplan.csv would also count as
                    // the chart.
                    Buchungsdatei = "journal_mit";
                    StammSachkonten = "kontenplan.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Buhl":
                case "ERP Büro Plus":
                case "MicroTech Büroplus":
                    // Three labels share these fragments. kontenplan matches kontenplan.csv as
                    // well as kontenplan_alt.txt, and the booking fragment matches any name
                    // holding buchungenfibuhis.
                    Buchungsdatei = "buchungenfibuhis";
                    StammKontenplan = "kontenplan";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: buchungenfibuhis.csv and kontenplan.csv with no file holding the
                    // current index name fail, and only the index name is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "BRZ-Bau":
                    // Three exact names are looked for among .csv files only, and no index file is
                    // involved. A firmen.txt in the folder would not be enumerated at all.
                    StammFirmendaten1 = "firmen.csv";
                    Buchungsdatei = "buchungen.csv";
                    Saldenliste = "sachkontenjahresverkehrszahlen.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // Example: buchungen.csv and firmen.csv without the yearly totals file add
                    // only sachkontenjahresverkehrszahlen.csv to the list.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "CAO":
                    Buchungsdatei = "vk-rechnungen.csv";
                    // From this call on, the instance's index name is index.csv. A later case that
                    // relies on the default then looks for index.csv, not index.xml.
                    IndexXmlDatei = "index.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        // Contains on index.csv means a file such as myindex.csv counts as well. A
                        // file named index.xml does not, since it does not contain index.csv.
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "CSB-System":
                    // fb-daten is a fragment. The index has to be exactly index.xml, which this
                    // case sets first, so a name left over from an earlier call does not apply to
                    // this Equals test.
                    Buchungsdatei = "fb-daten";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "CssFixFibu":
                    Buchungsdatei = "sachbuchungen.txt";
                    // Three separate booking files are expected here, each matched exactly,
                    // together with one exact account master and index.xml.
                    BuchungsdateiSachkonten_2 = "kundenbuchungen.txt";
                    BuchungsdateiSachkonten_3 = "lieferantenbuchungen.txt";
                    StammSachkonten = "sachkonten.txt";
                    IndexXmlDatei = "index.xml";
                    // The five flags this case uses are reset before the loop, so hits left by an
                    // earlier call on the instance cannot count here. Other flags are not touched.
                    Treffer_Buchungsdatei = false;
                    Treffer_BuchungsdateiSachkonten_2 = false;
                    Treffer_BuchungsdateiSachkonten_3 = false;
                    Treffer_StammSachkonten = false;
                    Treffer_IndexXmlDatei = false;

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_2)) { Treffer_BuchungsdateiSachkonten_2 = true; }
                        if (true == finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_3)) { Treffer_BuchungsdateiSachkonten_3 = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Success needs all five exact files. Example: without kundenbuchungen.txt,
                    // only that name is added to the list, since every other flag was set during
                    // the loop.
                    if (true == Treffer_StammSachkonten & true == Treffer_Buchungsdatei & true == Treffer_BuchungsdateiSachkonten_2 & true == Treffer_BuchungsdateiSachkonten_3 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_BuchungsdateiSachkonten_2) { FremdanbieterError.Add(BuchungsdateiSachkonten_2); }
                        if (false == Treffer_BuchungsdateiSachkonten_3) { FremdanbieterError.Add(BuchungsdateiSachkonten_3); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Datac":
                    // Exact names are used throughout. The index name is set to index.xml first,
                    // so a shortened name from an earlier call cannot apply to the Equals test on
                    // the index.
                    StammFirmendaten1 = "mandantinfo.csv";
                    IndexXmlDatei = "index.xml";
                    Buchungsdatei = "buchungen.csv";
                    StammSachkonten = "sachkto.csv";
                    Saldenliste = "sachkontensalden_r.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: with all four tested files present except mandantinfo.csv, the
                    // check fails and only mandantinfo.csv is added to the list.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei & true == Treffer_StammFirmendaten1) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Torderel":
                    // Exact names are looked for among .csv files only. The index is expected as
                    // index.csv, which this case sets for this and later calls.
                    StammFirmendaten1 = "mandantendaten.csv";
                    Buchungsdatei = "buchungssatzprotokoll.csv";
                    StammSachkonten = "sachkontenstamm.csv";
                    IndexXmlDatei = "index.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        // Equals against index.csv means a file named index.xml does not count
                        // here. The .csv search pattern would not return it anyway.
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "DB-Fibu":
                    // Four fragments are matched among .csv files, with no index. For example
                    // Buchbelg_2020.csv lowers to buchbelg_2020.csv and sets the booking flag.
                    StammFirmendaten1 = "mandstam";
                    Buchungsdatei = "buchbelg";
                    StammPersonenkonten = "perskont";
                    StammSachkonten = "kontplan";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(StammPersonenkonten)) { Treffer_StammPersonenkonten = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammPersonenkonten) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammPersonenkonten) { FremdanbieterError.Add(StammPersonenkonten); }
                    }
                    break;

                case "Diamant":
                case "Candis":
                    // Two labels share these exact names. The index is compared exactly with the
                    // instance's current index name, by default index.xml.
                    Buchungsdatei = "buchungen_ohne_kore.csv";
                    StammKontenplan = "kontenstamm.csv";
                    Saldenliste = "salden.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (true == finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "ecaros":
                    // The balance name contains a space, and Equals needs it, so
                    // monatsverkehrszahlen_sachkonten.csv with an underscore would not count.
                    Buchungsdatei = "kontoblattbuchungen.csv";
                    StammDebitoren = "debitorenstammdaten.csv";
                    Saldenliste = "monatsverkehrszahlen sachkonten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammDebitoren)) { Treffer_StammDebitoren = true; }
                        if (true == finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: with only the three data files present and no index file, the check
                    // fails and only the index name is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammDebitoren & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammDebitoren) { FremdanbieterError.Add(StammDebitoren); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "eGECKO":
                case "pds":
                    // Two labels share this check. Names are matched with Contains among .csv
                    // files. sachkonto.csv is not inside personenkonto.csv, so the two masters are
                    // told apart.
                    Buchungsdatei = "fibukontierung.csv";
                    StammPersonenkonten = "personenkonto.csv";
                    StammSachkonten = "sachkonto.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(StammPersonenkonten)) { Treffer_StammPersonenkonten = true; }
                    }

                    // No index file is needed, and three flags decide. Example: only
                    // fibukontierung.csv present lists sachkonto.csv and personenkonto.csv.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammPersonenkonten) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammPersonenkonten) { FremdanbieterError.Add(StammPersonenkonten); }
                    }
                    break;

                case "eunds":
                case "E und S":
                    // Two labels share this check, and one exact .csv name is the whole check. The
                    // search pattern accepts every file, but only eunds.csv counts.
                    Buchungsdatei = "eunds.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // No master or index file is involved, so a single file named eunds.csv
                        // anywhere in the tree is enough for success.
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                    }
                    break;

                case "Eurodata":
                case "edRewe-bwa":
                case "Microdat Rodat":
                    // Three labels share these names, tested with Contains. konto_0.csv is also
                    // inside sachkonto_0.csv, so that file would set the chart flag too.
                    Buchungsdatei = "journal2_0.csv";
                    StammKontenplan = "konto_0.csv";
                    Saldenliste = "susa_0.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: journal2_0.csv, konto_0.csv and susa_0.csv plus index.xml under the
                    // default index name set all four flags and pass.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Exact Online":
                    // Two names are matched with Contains, plus the current index name. A file
                    // with a prefix, such as x_glaccounts.csv, counts.
                    Buchungsdatei = "fintransactions.csv";
                    StammSachkonten = "glaccounts.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: fintransactions.csv and glaccounts.csv with no index file fail, and
                    // only the index name is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Fibu.Net":
                    // Four .txt names are matched with Contains. sachkonto.txt is not inside
                    // sachkontovz.txt, so the account master and the totals file are told apart.
                    StammFirmendaten1 = "mandant.txt";
                    Buchungsdatei = "fibujournal.txt";
                    StammSachkonten = "sachkonto.txt";
                    Saldenliste = "sachkontovz.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Gdi":
                    // These are exact names. buchung.csv is also the exact booking name of an
                    // earlier case, so one folder can satisfy that part of both checks.
                    Buchungsdatei = "buchung.csv";
                    StammSachkonten = "sachkonten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "GSD":
                    // StartsWith "2" is used, so any file whose name begins with the digit 2
                    // counts as the booking file.
                    Buchungsdatei = "2";
                    StammSachkonten = "sachkontenstamm";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // Example: 2021_buchungen.csv and sachkontenstamm.csv plus an index file
                        // pass. A name such as b2.csv does not set the booking flag because it
                        // does not start with 2.
                        if (finfo.Name.ToLower().StartsWith(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Hamburger Software":
                    // Contains is used among .csv files only, and no index is needed. Example:
                    // x_aojrl.csv counts as the booking file.
                    Buchungsdatei = "aojrl.csv";
                    StammSachkonten = "aoskto.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                    }

                    // Example: aojrl.csv alone sets the booking flag, so the check fails and lists
                    // aoskto.csv as missing.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                    }
                    break;

                case "Hannibal":
                    // Very short fragments: any name containing "b" or "ks" counts, which almost
                    // every folder will satisfy.
                    Buchungsdatei = "b";
                    // pks contains ks, so one file named pks.txt sets both account flags. The
                    // booking flag still needs some name holding b.
                    StammPersonenkonten = "pks";
                    StammSachkonten = "ks";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(StammPersonenkonten)) { Treffer_StammPersonenkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: buchungen.csv, pks.csv and index.xml set all four flags. buchungen
                    // holds b, pks.csv holds both pks and ks, and index.xml holds the default
                    // index name.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammPersonenkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammPersonenkonten) { FremdanbieterError.Add(StammPersonenkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "HMD":
                    // zeit is the master-file fragment. The multi-year test below lists files by
                    // the same fragment, so every file that set this flag is also part of that
                    // test.
                    StammFirmendaten1 = "zeit";
                    Buchungsdatei = "erfassungen.csv";
                    StammSachkonten = "sachkonten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // HMD adds a check for several clients or years after all base files were
                    // found.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei)
                    {
                        // Holds file paths matching the zeit pattern, not folders. It is filled
                        // again from disk inside the try, independently of the loop above.
                        System.Collections.Generic.List<string> ListDirectorys = new System.Collections.Generic.List<string>();

                        // The try covers the enumeration as well. A folder that cannot be read at
                        // this point therefore also ends in success, just as an empty match list
                        // does.
                        try
                        {
                            // Lists every file with "zeit" in its name in the whole tree.
                            // ListDirectorys[0] throws when the list is empty, and the empty catch
                            // below then lets the check pass.
                            ListDirectorys = Directory.EnumerateFiles(PathImport, "*zeit*".ToLower(), SearchOption.AllDirectories).ToList();
                            finfo = new FileInfo(ListDirectorys[0]);
                            // Only the first file found is looked at. If it is named exactly
                            // zeitraeume.csv, the multi-year check is skipped.
                            if (finfo.Name.ToLower().ToLower() != "zeitraeume.csv")
                            {
                                // Keys are the parent folder's own name, not its full path, so two
                                // folders with the same name in different branches count once.
                                // Keys are case-sensitive, so Handel and handel count twice.
                                System.Collections.Generic.Dictionary<string, string> GefundeneVerzeichnisse = new System.Collections.Generic.Dictionary<string, string>();
                                foreach (string currentFile in ListDirectorys)
                                {
                                    finfo = new FileInfo(currentFile);
                                    // Directory.Name is only the last folder segment, for example
                                    // steuer for a file in a\b\steuer. The test on it is done on a
                                    // lowered copy, while the key keeps the original case.
                                    string strFound = finfo.Directory.Name;
                                    // Counts distinct parent folder names containing "handel" or
                                    // "steuer". A folder name is counted once, even if several
                                    // such files share it.
                                    if (strFound.ToLower().Contains("handel") || strFound.ToLower().Contains("steuer"))
                                    {
                                        if (false == GefundeneVerzeichnisse.ContainsKey(strFound))
                                        {
                                            GefundeneVerzeichnisse.Add(strFound, "");
                                        }
                                    }
                                }

                                // With more than two matching files the selection counts as
                                // several clients or years, whatever the folder count is 0, 1 or
                                // 2. The three branches act the same.
                                if (ListDirectorys.Count > 2 & GefundeneVerzeichnisse.Count == 2)
                                {
                                    // Example: four zeit files in folders handel and steuer give a
                                    // count of 4 and two keys, so this branch shows the message.
                                    // Four files in handel1, handel2 and steuer give three keys,
                                    // no branch matches and the check passes.
                                    MessageBox.Show("Sie haben mehr als einen Mandanten oder mehr als ein Jahr ausgewählt.\r\nBitte die Auswahl des Ordners prüfen und nur einzelne Jahre auswählen. Vielen Dank.", ThirdPartyProvider, MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    // Marks the instance so the caller can see the multi-year
                                    // finding. GdpduVersion is set to the literal alt in each of
                                    // the three branches.
                                    MehrereJahreGefunden = true;
                                    mandantenstamm.Result = false;
                                    mandantenstamm.GdpduVersion = "alt";
                                    // This break leaves the switch, so Result stays false and the
                                    // Result = true line below is skipped.
                                    break;
                                }
                                else if (ListDirectorys.Count > 2 & GefundeneVerzeichnisse.Count == 1)
                                {
                                    // This branch gives the same outcome for a single matching
                                    // folder name, for example three zeit files all inside folders
                                    // named handel.
                                    MessageBox.Show("Sie haben mehr als einen Mandanten oder mehr als ein Jahr ausgewählt.\r\nBitte die Auswahl des Ordners prüfen und nur einzelne Jahre auswählen. Vielen Dank.", ThirdPartyProvider, MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    MehrereJahreGefunden = true;
                                    mandantenstamm.Result = false;
                                    mandantenstamm.GdpduVersion = "alt";
                                    break;
                                }
                                else if (ListDirectorys.Count > 2 & GefundeneVerzeichnisse.Count == 0)
                                {
                                    // Reached when none of the zeit files lies in a folder whose
                                    // name holds handel or steuer, yet more than two such files
                                    // were found.
                                    MessageBox.Show("Sie haben mehr als einen Mandanten oder mehr als ein Jahr ausgewählt.\r\nBitte die Auswahl des Ordners prüfen und nur einzelne Jahre auswählen. Vielen Dank.", ThirdPartyProvider, MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    MehrereJahreGefunden = true;
                                    mandantenstamm.Result = false;
                                    mandantenstamm.GdpduVersion = "alt";
                                    break;
                                }
                            }
                        }
                        catch (System.Exception)
                        {
                        }
                        // Reached on no finding and after any exception in the block above.
                        mandantenstamm.Result = true;
                    }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "HSC-FinanzPlus":
                    // betrieb is a fragment, so betrieb.csv or betriebsdaten.txt count. The two
                    // data names are matched with Contains as well, so buchungen.csv also matches
                    // x_buchungen.csv.
                    StammFirmendaten1 = "betrieb";
                    Buchungsdatei = "buchungen.csv";
                    StammSachkonten = "sachkonten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "IN-Form":
                    // Three exact .txt names are needed, plus the current index name as an exact
                    // name. The search covers every file type.
                    StammFirmendaten1 = "firma.txt";
                    Buchungsdatei = "kontoblattbuchungen.txt";
                    StammKontenplan = "kontenplan.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: with kontoblattbuchungen.txt present but kontenplan.csv instead of
                    // kontenplan.txt, the chart flag stays false and kontenplan.txt is listed.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Integra":
                    // These are three-letter fragments: any name containing bfi or ssk counts,
                    // while the index has to match the current index name exactly.
                    Buchungsdatei = "bfi";
                    StammKontenplan = "ssk";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "ISF-Finanzbuchhaltung":
                    // Only a booking fragment and the index fragment index are needed. Later calls
                    // on the instance inherit index as the index name.
                    Buchungsdatei = "mdr";
                    IndexXmlDatei = "index";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: mdr01.txt and index.xml pass, since index.xml contains index.
                    // Without any name holding mdr, only mdr is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "LexOffice":
                case "Lexware Office":
                    // Two labels share this check. Both names are prefixes matched with Contains,
                    // so export_buchungen_von_a_bis_b.csv counts.
                    Buchungsdatei = "export_buchungen_von";
                    StammKontenplan = "export_konten_von";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                    }

                    // No index file is involved, and two flags decide. Example: only the accounts
                    // export present lists export_buchungen_von.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                    }
                    break;

                case "LexOfficeMac":
                case "Lexware Office Mac":
                    // These are exact names, and the index is compared exactly with the instance's
                    // current name, by default index.xml.
                    Buchungsdatei = "export_journal.csv";
                    StammKontenplan = "export_kontenplan.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Lexware Anlagenbuchhaltung Pro":
                    // firm is a short fragment, so firma_1.txt or firmen.txt both count as the
                    // master file.
                    StammFirmendaten1 = "firm";
                    Buchungsdatei = "jour_bp";
                    Inventarstamm = "listeas_bp";
                    AnlagenSpiegel = "spiegeas_bp";
                    // Set to false again here, so a hit left over from an earlier check on this
                    // instance cannot count.
                    Treffer_StammFirmendaten1 = false;

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Inventarstamm)) { Treffer_Inventarstamm = true; }
                        if (finfo.Name.ToLower().Contains(AnlagenSpiegel)) { Treffer_AnlagenSpiegel = true; }
                        // The booking flag is collected here only so that the test below can
                        // require its absence.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                    }

                    // Success needs the booking file to be absent, so this check does not pass
                    // when a journal is also in the folder.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Inventarstamm & true == Treffer_AnlagenSpiegel & false == Treffer_Buchungsdatei) { mandantenstamm.Result = true; }
                    else
                    {
                        // When all three asset files are present and only the journal blocks
                        // success, no name is added here, so the error list stays empty.
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Inventarstamm) { FremdanbieterError.Add(Inventarstamm); }
                        if (false == Treffer_AnlagenSpiegel) { FremdanbieterError.Add(AnlagenSpiegel); }
                    }
                    break;

                case "Lexware Premium":
                case "Lexware Buchhalter":
                case "Lexware Professional":
                case "Lexware neue Steuerkanzlei":
                case "Lexware Financial Office":
                    // Five labels share these .txt fragments. firma_ keeps the underscore, so a
                    // file named firma.txt does not count as the master file.
                    StammFirmendaten1 = "firma_";
                    Buchungsdatei = "jour_bp";
                    StammKontenplan = "ktpl_bp";
                    Saldenliste = "sald_bp";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // The balance list is searched for but is not needed for success and is not
                    // reported when missing.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                    }
                    break;

                case "Lexware Buero Easy":
                    // The tests are mixed: the master file and the chart are exact names, and the
                    // other three are fragments matched with Contains.
                    StammFirmendaten1 = "firmenstamm.csv";
                    StammFirmendaten2 = "mehrwertsteuerzusammenfassung";
                    Buchungsdatei = "journal";
                    StammKontenplan = "kontenplan.csv";
                    Saldenliste = "summensaldenliste";

                    // Only .csv files are searched, and no index file is part of this check.
                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        // This is the one place where StammFirmendaten2 is a required fragment.
                        // Any .csv whose name holds it sets the flag.
                        if (finfo.Name.ToLower().Contains(StammFirmendaten2)) { Treffer_StammFirmendaten2 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // Five flags are needed. Example: a folder missing only kontenplan.csv lists
                    // just that name.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_StammFirmendaten2 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_StammFirmendaten2) { FremdanbieterError.Add(StammFirmendaten2); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Loco-Soft":
                    // Contains is used on the two .txt names plus the current index name. Example:
                    // x_d371.txt counts as the booking file.
                    Buchungsdatei = "d371.txt";
                    StammSachkonten = "d311.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Micos":
                    // These are exact names, and the current index name is also compared exactly.
                    Buchungsdatei = "fibu_buchungen.txt";
                    StammSachkonten = "fibu_sachkonten.txt";
                    Saldenliste = "fibu_kontensalden.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: with the default index name, fibu_buchungen.txt,
                    // fibu_sachkonten.txt and fibu_kontensalden.txt without index.xml fail, and
                    // only index.xml is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "MicrosoftDynamics365":
                    // One exact data file is needed plus any name containing the current index
                    // name.
                    BuchungsdateiSachkonten_1 = "glentry.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_1)) { Treffer_BuchungsdateiSachkonten_1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_BuchungsdateiSachkonten_1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_BuchungsdateiSachkonten_1) { FremdanbieterError.Add(BuchungsdateiSachkonten_1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "MicrosoftDynamicsAX":
                case "MicrosoftDynamicsBusinessCentral":
                    // Two labels share this check. Unlike the neighbouring cases, the index is
                    // compared with Equals here, so the name has to be exactly the current index
                    // name.
                    BuchungsdateiSachkonten_1 = "sachkontobuchungen.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_1)) { Treffer_BuchungsdateiSachkonten_1 = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_BuchungsdateiSachkonten_1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_BuchungsdateiSachkonten_1) { FremdanbieterError.Add(BuchungsdateiSachkonten_1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "MicrosoftDynamicsCHE":
                case "MicrosoftDynamicsLI":
                    // Two labels share this check: an exact data file, with the index tested by
                    // Contains.
                    BuchungsdateiSachkonten_1 = "fibuposten.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_1)) { Treffer_BuchungsdateiSachkonten_1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_BuchungsdateiSachkonten_1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_BuchungsdateiSachkonten_1) { FremdanbieterError.Add(BuchungsdateiSachkonten_1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Navision":
                case "MicrosoftDynamicsDE":
                    // Two labels share this check. Because the test is exact, 03_sachposten.txt,
                    // the file of the next case, does not count here, and sachposten.txt does not
                    // count there.
                    BuchungsdateiSachkonten_1 = "sachposten.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_1)) { Treffer_BuchungsdateiSachkonten_1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_BuchungsdateiSachkonten_1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_BuchungsdateiSachkonten_1) { FremdanbieterError.Add(BuchungsdateiSachkonten_1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "MicrosoftDynamicsBTR":
                    BuchungsdateiSachkonten_1 = "03_sachposten.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_1)) { Treffer_BuchungsdateiSachkonten_1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_BuchungsdateiSachkonten_1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_BuchungsdateiSachkonten_1) { FremdanbieterError.Add(BuchungsdateiSachkonten_1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "MicrosoftDynamicsUS":
                    // gl_entry.txt has an underscore and is compared exactly, so glentry.txt from
                    // another case does not count.
                    BuchungsdateiSachkonten_1 = "gl_entry.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(BuchungsdateiSachkonten_1)) { Treffer_BuchungsdateiSachkonten_1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_BuchungsdateiSachkonten_1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_BuchungsdateiSachkonten_1) { FremdanbieterError.Add(BuchungsdateiSachkonten_1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Maxima":
                case "maxima":
                    // Two labels share this check. The index name is set to index.xml first, so a
                    // shortened name from an earlier call does not apply to the Equals test in the
                    // chain.
                    StammSachkonten = "sachkontenstamm";
                    Buchungsdatei = "kontobuchungen";
                    Saldenliste = "mvz-susaverkehrszahlen";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // The else-if chain gives each file at most one hit. A name that matches
                        // the booking fragment is not tested against the others.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        else if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        else if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        else if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: because of the else-if chain, a file
                    // kontobuchungen_sachkontenstamm.csv sets only the booking flag, so a separate
                    // sachkontenstamm file is still needed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Mention":
                    // Four exact names are needed, and the index name is reset to index.xml first.
                    StammKontenplan = "stammdaten_sachkonten.txt";
                    Buchungsdatei = "buchungsjournal.txt";
                    Saldenliste = "saldenliste_sachkonten.txt";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Mesonic":
                    Buchungsdatei = "journal";
                    // journal and saldenliste are fragments, used together with the local
                    // kontoblatt fragment below.
                    Saldenliste = "saldenliste";
                    // Local names for a file kind that has no instance field.
                    string StammKontoblatt = "kontoblatt";
                    // This flag is declared fresh on each call, so unlike the instance flags it
                    // cannot carry a hit over from an earlier call.
                    bool Treffer_StammKontoblatt = false;

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontoblatt)) { Treffer_StammKontoblatt = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        // The current index name is tested with Contains. With the default, any
                        // name holding index.xml is enough to fail the check.
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // The index file must be absent here. On a miss it is listed as an error when
                    // it was found, not when it was missing.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontoblatt & true == Treffer_Saldenliste & false == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontoblatt) { FremdanbieterError.Add(StammKontoblatt); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (true == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Mesonic Winline":
                    // Two local master names with their own flags, reset on every call.
                    string StammMandantenstamm = "mandantenstamm.txt";
                    string StammUnternehmensstamm = "unternehmensstamm.txt";
                    bool Treffer_StammMandantenstamm = false;
                    bool Treffer_StammUnternehmensstamm = false;
                    Buchungsdatei = "journal.txt";
                    Saldenliste = "saldenliste.txt";
                    // The index name is reset to index.xml, and all five names are then matched
                    // with Contains.
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammMandantenstamm)) { Treffer_StammMandantenstamm = true; }
                        if (finfo.Name.ToLower().Contains(StammUnternehmensstamm)) { Treffer_StammUnternehmensstamm = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: mandantenstamm.txt, unternehmensstamm.txt, journal.txt,
                    // saldenliste.txt and index.xml pass. Dropping unternehmensstamm.txt lists
                    // only that name.
                    if (true == Treffer_StammMandantenstamm & true == Treffer_StammUnternehmensstamm & true == Treffer_Buchungsdatei & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammMandantenstamm) { FremdanbieterError.Add(StammMandantenstamm); }
                        if (false == Treffer_StammUnternehmensstamm) { FremdanbieterError.Add(StammUnternehmensstamm); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "MonKey":
                    // Three .txt fragments are used. buchungen and kontenrahmen are short enough
                    // that many file names hold them.
                    StammFirmendaten1 = "mandant.txt";
                    Buchungsdatei = "buchungen";
                    StammKontenplan = "kontenrahmen";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                    }
                    break;

                case "msu":
                    // The master and chart fragments are the same as in the case above, with
                    // journal instead of buchungen for the booking file. One folder can satisfy
                    // both checks if it holds both kinds of name.
                    StammFirmendaten1 = "mandant.txt";
                    Buchungsdatei = "journal";
                    StammKontenplan = "kontenrahmen";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                    }
                    break;

                case "MyFactory":
                case "myfactory":
                    // Two labels share this check. The index name is set to index.xml for the
                    // Equals test in the chain.
                    StammSachkonten = "impersonalaccount.csv";
                    Buchungsdatei = "booking.csv";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        // The else-if chain gives each file at most one hit, with booking tested
                        // first. A name holding both booking.csv and impersonalaccount.csv counts
                        // only as booking.
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        else if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        else if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Netsuite":
                    // Two fragments are matched among .txt files, with no index: company and
                    // genledger.
                    StammFirmendaten1 = "company";
                    Buchungsdatei = "genledger";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                    }
                    break;

                case "Nevaris":
                    // Short .txt names are matched with Contains. konto.txt is also inside
                    // sachkonto.txt, and gj.txt inside any name ending in gj.txt.
                    StammFirmendaten1 = "gj.txt";
                    Buchungsdatei = "fibu_buch.txt";
                    StammKontenplan = "konto.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Novaline":
                    // staaten.csv is the marker file. buchungen.csv and sachkonten.csv are matched
                    // with Contains and so also accept prefixed names.
                    Buchungsdatei = "buchungen.csv";
                    StammSachkonten = "sachkonten.csv";
                    EindeutigeDatei1 = "staaten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                        if (finfo.Name.ToLower().Contains(EindeutigeDatei1)) { Treffer_EindeutigeDatei1 = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei & true == Treffer_EindeutigeDatei1) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                        if (false == Treffer_EindeutigeDatei1) { FremdanbieterError.Add(EindeutigeDatei1); }
                    }
                    break;

                case "Oracle":
                    // parameter.csv and the fragment clx_job are needed, with the current index
                    // name.
                    StammFirmendaten1 = "parameter.csv";
                    Buchungsdatei = "clx_job";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Parity Software":
                    // These are exact names, and the index name is reset to index.xml first.
                    Buchungsdatei = "journalzeilen.csv";
                    Saldenliste = "kontensummen.csv";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: journalzeilen.csv and kontensummen.csv with no index.xml fail, and
                    // only index.xml is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Powerbird":
                    // Three exact names are needed, searched among .csv files only, with no index.
                    StammFirmendaten1 = "elfda.csv";
                    Buchungsdatei = "elopj.csv";
                    StammSachkonten = "elosk.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                    }
                    break;

                case "Sage50":
                    // Contains is used on three .csv names plus the current index name.
                    StammFirmendaten1 = "sg_fib_perioden.csv";
                    Buchungsdatei = "sg_fib_buch.csv";
                    StammKontenplan = "sg_fib_konten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Sage100":
                    // These are exact names. The index file is compared with Equals against the
                    // instance's current index name, which this case does not set.
                    StammFirmendaten1 = "khkmandantenperioden.csv";
                    Buchungsdatei = "khkbuchungsjournal.csv";
                    StammSachkonten = "khksachkonten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        // Sage 100 also needs every DataSupplier in each index.xml below that
                        // folder to name Sage 100, or the index hit is taken back.
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei))
                        {
                            // The flag is set first and then possibly taken back by the content
                            // test. Its final value comes from the last index file met in the
                            // outer loop, together with every index file in that file's folder
                            // tree.
                            Treffer_IndexXmlDatei = true;

                            // This is the full path of the folder holding the index file. The
                            // search below starts there and includes subfolders, so the file
                            // itself is read again.
                            string xmlStr = finfo.DirectoryName;

                            if (!string.IsNullOrEmpty(xmlStr))
                            {
                                // The pattern is the index name itself, so every file of that name
                                // anywhere below the folder is read, not only the one that set the
                                // flag.
                                foreach (string currentFile2 in Directory.EnumerateFiles(xmlStr, IndexXmlDatei, SearchOption.AllDirectories))
                                {
                                    finfo = new FileInfo(currentFile2);

                                    System.Collections.Generic.List<string> ListLines = new System.Collections.Generic.List<string>();
                                    XmlDocument doc = new XmlDocument();
                                    // With no resolver, external DTDs and entities are not loaded
                                    // while parsing.
                                    doc.XmlResolver = null;
                                    // Load throws on a file that is not well-formed XML. This call
                                    // sits outside the try below, so that exception leaves the
                                    // method.
                                    doc.Load(finfo.ToString());
                                    // GetElementsByTagName finds DataSupplier elements at any
                                    // depth below the root, not only direct children.
                                    XmlNodeList listLines = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                                    // The "/" characters are removed so that closing tags turn
                                    // into the same text as opening tags. The split below then
                                    // gives empty, value, empty, value, … and part[5] is the text
                                    // after the third tag, <Comment>.
                                    for (int i = 0; i < listLines.Count; i++) { ListLines.Add(listLines[i].InnerXml.Replace("/", "")); }

                                    // Each DataSupplier is tested on its own. Any one whose
                                    // comment lacks the phrase clears the flag, so all of them
                                    // have to pass.
                                    for (int i = 0; i < ListLines.Count; i++)
                                    {
                                        // A DataSupplier with fewer than three of the split tags
                                        // gives fewer than six parts. part[5] then throws, and the
                                        // catch clears the flag.
                                        try
                                        {
                                            string[] sep0 = { "<Name>", "<Location>", "<Comment>" };
                                            // For example
                                            // "<Name>X<Name><Location>Y<Location><Comment>Sage
                                            // 100<Comment>" splits into "", "X", "", "Y", "",
                                            // "Sage 100", "".
                                            string[] part = ListLines[i].Split(sep0, System.StringSplitOptions.None);
                                            // This relies on the order Name, Location, Comment:
                                            // part[5] is whatever text follows the third separator
                                            // found, so another order tests another element's
                                            // text.
                                            if (false == part[5].ToLower().Contains("sage 100")) { Treffer_IndexXmlDatei = false; }
                                        }
                                        catch (System.Exception) { Treffer_IndexXmlDatei = false; }
                                    }
                                }
                            }
                        }
                    }

                    // Example: the three exact files plus an index.xml whose only DataSupplier
                    // comment holds the phrase pass. A second supplier without a Comment element
                    // makes the check fail with the index name listed.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Sage200":
                    // Five fragments and the current index name are all matched with Contains, and
                    // six flags have to be set.
                    Buchungsdatei = "buchungen";
                    StammSachkonten = "kontenplan";
                    StammDebitoren = "debstamm";
                    StammKreditoren = "kredstamm";
                    Saldenliste = "saldoliste";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(StammDebitoren)) { Treffer_StammDebitoren = true; }
                        if (finfo.Name.ToLower().Contains(StammKreditoren)) { Treffer_StammKreditoren = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: without any name holding kredstamm, only that fragment is listed.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_Saldenliste & true == Treffer_StammDebitoren & true == Treffer_StammKreditoren & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_StammDebitoren) { FremdanbieterError.Add(StammDebitoren); }
                        if (false == Treffer_StammKreditoren) { FremdanbieterError.Add(StammKreditoren); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Sage - New Classic":
                case "Sage - Classic Line":
                    // Two labels share this check. StammDebitoren and StammKreditoren are searched
                    // for but neither required nor listed. _sachkonten.csv, with its underscore,
                    // does not match a plain sachkonten.csv.
                    StammFirmendaten1 = "mandantfeldformate.csv";
                    Buchungsdatei = "buchungsjournal.csv";
                    StammSachkonten = "_sachkonten.csv";
                    StammDebitoren = "kunden.csv";
                    StammKreditoren = "lieferanten.csv";
                    Saldenliste = "periodenumsaetzesachkonten.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(StammDebitoren)) { Treffer_StammDebitoren = true; }
                        if (finfo.Name.ToLower().Contains(StammKreditoren)) { Treffer_StammKreditoren = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_Saldenliste & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Sage - Office Line":
                    StammFirmendaten1 = "khkmandantenperioden.csv";
                    Buchungsdatei = "khkbuchungsjournal.csv";
                    StammSachkonten = "khksachkonten.csv";
                    // olwinideaexport.log is the marker file. The other three names are matched
                    // with Contains.
                    EindeutigeDatei1 = "olwinideaexport.log";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        // Here the test is reversed: an index.xml that names Sage 100 in its
                        // comment rules out Office Line.
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei))
                        {
                            // This repeats the content test of the exact-name case above with the
                            // opposite outcome. The flag stays true only if no comment holds the
                            // phrase and every DataSupplier has all three tags.
                            Treffer_IndexXmlDatei = true;

                            string xmlStr = finfo.DirectoryName;

                            if (!string.IsNullOrEmpty(xmlStr))
                            {
                                foreach (string currentFile2 in Directory.EnumerateFiles(xmlStr, IndexXmlDatei, SearchOption.AllDirectories))
                                {
                                    finfo = new FileInfo(currentFile2);

                                    System.Collections.Generic.List<string> ListLines = new System.Collections.Generic.List<string>();
                                    XmlDocument doc = new XmlDocument();
                                    doc.XmlResolver = null;
                                    // A malformed index file throws here, outside the try, and
                                    // ends the method with the exception.
                                    doc.Load(finfo.ToString());
                                    XmlNodeList listLines = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                                    for (int i = 0; i < listLines.Count; i++) { ListLines.Add(listLines[i].InnerXml.Replace("/", "")); }

                                    for (int i = 0; i < ListLines.Count; i++)
                                    {
                                        try
                                        {
                                            string[] sep0 = { "<Name>", "<Location>", "<Comment>" };
                                            string[] part = ListLines[i].Split(sep0, System.StringSplitOptions.None);
                                            // Example: a single supplier whose comment holds the
                                            // phrase clears the flag, so the index name is listed
                                            // as missing even though the file exists.
                                            if (true == part[5].ToLower().Contains("sage 100")) { Treffer_IndexXmlDatei = false; }
                                        }
                                        catch (System.Exception) { Treffer_IndexXmlDatei = false; }
                                    }
                                }
                            }
                        }
                        // finfo may have been replaced inside the index block above, so this test
                        // can see the last index file read instead of the current file.
                        if (finfo.Name.ToLower().Contains(EindeutigeDatei1)) { Treffer_EindeutigeDatei1 = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_EindeutigeDatei1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_EindeutigeDatei1) { FremdanbieterError.Add(EindeutigeDatei1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "SAP Business One":
                    // Three fragments are matched with Contains, plus the current index name.
                    Buchungsdatei = "journalbuchungen";
                    StammSachkonten = "kontodetails";
                    Saldenliste = "summen_und_saldenliste_konten";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // The balance list is not needed for success but is reported as missing on
                    // failure.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "SapErp6Ec":
                    Buchungsdatei = "txw_fi_pos";
                    StammSachkonten = "txw_glacc";
                    // The index name is set to index.xml so the absence test below refers to
                    // exactly that name.
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // SapErp6Ec passes only when no file is named exactly index.xml; SAP R/3 below
                    // needs one. The two cases are told apart by this file alone.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & false == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        // If the only reason for the miss is an index.xml in the folder, no name
                        // is added and the error list stays empty.
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                    }
                    break;

                case "SAP R/3":
                    Buchungsdatei = "txw_fi_pos";
                    StammSachkonten = "txw_glacc";
                    // The index name is set to index.xml so the presence test refers to that exact
                    // name.
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: txw_fi_pos.csv, txw_glacc.csv and index.xml pass here and fail the
                    // case above.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Scopevisio":
                    // Five exact names are needed, searched among .txt files only, with no index.
                    StammFirmendaten1 = "firma.txt";
                    Buchungsdatei = "sachkontenblaetter.txt";
                    StammSachkonten = "kontenplan.txt";
                    StammDebitoren = "debitoren.txt";
                    StammKreditoren = "kreditoren.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (true == finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (true == finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (true == finfo.Name.ToLower().Equals(StammDebitoren)) { Treffer_StammDebitoren = true; }
                        if (true == finfo.Name.ToLower().Equals(StammKreditoren)) { Treffer_StammKreditoren = true; }
                    }

                    // Example: a folder missing kreditoren.txt lists only that name.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammDebitoren & true == Treffer_StammKreditoren) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammDebitoren) { FremdanbieterError.Add(StammDebitoren); }
                        if (false == Treffer_StammKreditoren) { FremdanbieterError.Add(StammKreditoren); }
                    }
                    break;

                case "Simba":
                    // These fragments have leading underscores: _bb.asc matches names such as
                    // x_bb.asc, and _an.asc matches names such as x_an.asc.
                    Buchungsdatei = "_bb.asc";
                    StammKontenplan = "kontenplan.asc";
                    Inventarstamm = "_an.asc";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                        if (finfo.Name.ToLower().Contains(Inventarstamm)) { Treffer_Inventarstamm = true; }
                    }

                    // Either route needs the chart, and the booking file and asset master are
                    // alternatives. The index is searched for and listed on failure but required
                    // by neither route.
                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else if (true == Treffer_Inventarstamm & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Stotax":
                    Buchungsdatei = "stxbuch.csv";
                    StammSachkonten = "stxskto.csv";
                    // This sets the index name to stotax_index.xml for this and later calls. A
                    // plain index.xml does not contain it and so does not count.
                    IndexXmlDatei = "stotax_index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Syska":
                    // Four exact names are needed, and the index name is reset to index.xml first.
                    StammFirmendaten1 = "fibu_firmendaten.txt";
                    Buchungsdatei = "fibu_belegzeile.txt";
                    StammSachkonten = "fibu_konto.txt";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "SyskaEuroFibu":
                    // The two-character fragments b2 and s2 are matched with Contains, with an
                    // exact master file and an exact index.xml.
                    StammFirmendaten1 = "stamm.txt";
                    Buchungsdatei = "b2";
                    StammSachkonten = "s2";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: stamm.txt, b2_buch.txt, s2_konto.txt and index.xml pass.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Taxpool":
                case "taxpool":
                    // Two labels share this check: four .txt names matched with Contains and no
                    // index.
                    StammFirmendaten1 = "mandant.txt";
                    Buchungsdatei = "journal.txt";
                    StammKontenplan = "kontenplan.txt";
                    Saldenliste = "susa.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // Example: a folder missing susa.txt lists only that name.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Timeline":
                    // These are exact names, and the index name is reset to index.xml first.
                    StammKontenplan = "kontostammdaten.csv";
                    Buchungsdatei = "buchungsbelege_kontierungen.csv";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Uni-Electronic":
                    // One exact booking file is needed plus an exact match on the current index
                    // name.
                    Buchungsdatei = "buch.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (true == finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Unit4Coda":
                    // The index name is reset to index.xml and matched with Contains together with
                    // one marker file.
                    IndexXmlDatei = "index.xml";
                    StammFirmendaten1 = "unit4coda.txt";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Unitrade":
                    // These are underscore fragments: a name such as x_buch.csv or x_kto.csv
                    // counts, with the current index name.
                    Buchungsdatei = "_buch.csv";
                    StammSachkonten = "_kto.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Contains(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Varial":
                    // These are exact names, and the index is compared with the instance's current
                    // name.
                    StammFirmendaten1 = "firma.csv";
                    StammFirmendaten2 = "fbexpfir.csv";
                    Buchungsdatei = "sachbuchungen.csv";
                    StammSachkonten = "sachkonto.csv";
                    StammPersonenkonten = "personenkonto.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(StammFirmendaten2)) { Treffer_StammFirmendaten2 = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Equals(StammPersonenkonten)) { Treffer_StammPersonenkonten = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // The second route means the fbexpfir.csv file alone makes the check pass,
                    // whatever else is in the folder.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_StammPersonenkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else if (true == Treffer_StammFirmendaten2) { mandantenstamm.Result = true; }
                    else
                    {
                        // On a miss only the first route's names are listed, and fbexpfir.csv is
                        // never listed.
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_StammPersonenkonten) { FremdanbieterError.Add(StammPersonenkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Vectron Kassensystem":
                case "bluepos":
                    // Two labels share this check: three exact .csv names plus the current index
                    // name as an exact name.
                    StammFirmendaten1 = "cashpointclosing.csv";
                    Buchungsdatei = "transactions_vat.csv";
                    StammSachkonten = "cashregister.csv";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammSachkonten)) { Treffer_StammSachkonten = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammSachkonten & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammSachkonten) { FremdanbieterError.Add(StammSachkonten); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

                case "Wilken Entire":
                    Buchungsdatei = "buchungen.asc";
                    StammKontenplan = "sachkonten.asc";
                    Saldenliste = "periodensummen.asc";
                    IndexXmlDatei = "index.xml";

                    // Only *.asc files are searched, so the index.xml set above can never be
                    // found, and it is not part of the test.
                    ListFiles = Directory.EnumerateFiles(PathImport, "*.asc", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Equals(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // Example: the three .asc files present pass without any index file.
                    if (true == Treffer_Buchungsdatei & true == Treffer_Saldenliste & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Orgamax":
                case "Wiso Mein Büro-Plus":
                    // Two labels share this check: two fragments matched among .csv files only,
                    // with no index.
                    Buchungsdatei = "gobdbuchungssaetze";
                    StammKontenplan = "gobdkontenplan";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.csv", SearchOption.AllDirectories).ToList();
                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(StammKontenplan)) { Treffer_StammKontenplan = true; }
                    }

                    if (true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                    }
                    break;

                case "Wiso Sparbuch":
                    StammFirmendaten1 = "firmenstammblatt";
                    // Example: buchungsliste.txt and susaliste.txt alone pass.
                    Buchungsdatei = "buchungsliste";
                    Saldenliste = "susaliste";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.txt", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Contains(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Contains(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Contains(Saldenliste)) { Treffer_Saldenliste = true; }
                    }

                    // The client master file is searched for and reported as missing, but is not
                    // needed for success.
                    if (true == Treffer_Buchungsdatei & true == Treffer_Saldenliste) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_Saldenliste) { FremdanbieterError.Add(Saldenliste); }
                    }
                    break;

                case "Xba":
                    // The index name is set back to index.xml before the exact tests.
                    StammFirmendaten1 = "aofir.csv";
                    StammKontenplan = "aokto.csv";
                    Buchungsdatei = "aobzl.csv";
                    IndexXmlDatei = "index.xml";

                    ListFiles = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();

                    foreach (string currentFile in ListFiles)
                    {
                        finfo = new FileInfo(currentFile);
                        if (finfo.Name.ToLower().Equals(StammFirmendaten1)) { Treffer_StammFirmendaten1 = true; }
                        if (finfo.Name.ToLower().Equals(StammKontenplan)) { Treffer_StammKontenplan = true; }
                        if (finfo.Name.ToLower().Equals(Buchungsdatei)) { Treffer_Buchungsdatei = true; }
                        if (finfo.Name.ToLower().Equals(IndexXmlDatei)) { Treffer_IndexXmlDatei = true; }
                    }

                    // Example: aofir.csv, aokto.csv and aobzl.csv without index.xml list only
                    // index.xml.
                    if (true == Treffer_StammFirmendaten1 & true == Treffer_Buchungsdatei & true == Treffer_StammKontenplan & true == Treffer_IndexXmlDatei) { mandantenstamm.Result = true; }
                    else
                    {
                        if (false == Treffer_StammFirmendaten1) { FremdanbieterError.Add(StammFirmendaten1); }
                        if (false == Treffer_Buchungsdatei) { FremdanbieterError.Add(Buchungsdatei); }
                        if (false == Treffer_StammKontenplan) { FremdanbieterError.Add(StammKontenplan); }
                        if (false == Treffer_IndexXmlDatei) { FremdanbieterError.Add(IndexXmlDatei); }
                    }
                    break;

            }

            // ListFiles is a local list, so clearing it has no effect outside the method.
            ListFiles.Clear();
        }

        /// <summary>
        /// Shows the names collected in FremdanbieterError in one dialog, then empties the list so
        /// a later check on this instance starts with no errors. The dialog only has an OK button;
        /// "OK" is returned when it closes with OK, and an empty string for any other result.
        /// </summary>
        public object ErrorResult(string ThirdPartyProvider)
        {
            // The text starts empty, so an empty error list still shows the dialog, with no names
            // in it.
            string strError = string.Empty;
            foreach (string currentError in FremdanbieterError)
            {
                // Each name is followed by CR LF, so two names give two lines with a trailing line
                // break. Duplicates from repeated failed checks appear twice.
                strError = strError + currentError + "\r\n";
            }
            // The dialog says a listed name may also be only part of a file name, because many
            // cases use Contains.
            DialogResult result = MessageBox.Show("Für eine Konvertierung werden wenigstens folgende Dateien erwartet, aber nicht gefunden:\r\n\r\n" + strError + "\r\nGründe:\r\n\r\n1. Die Daten sind unvollständig oder\r\n\r\n2. Die Daten passen nicht zu " + ThirdPartyProvider + ".\r\n\r\nHinweis: Die aufgeführten Bezeichungen können auch Teile des Dateinamens darstellen.\r\n\r\nWeitere Bearbeitungshinweise:\r\n\r\n1. Lassen Sie sich eine neue, vollständige Datenausgabe geben. \r\n\r\n2. Ist ihr Anbieter nicht in der Liste enthalten, wenden Sie sich an unser Consulting Team und wir prüfen eine Aufnahme des Fremdanbieters in die Desktop Toolbox. Vielen Dank.", "Desktop Toolbox - Datenanalyse " + ThirdPartyProvider, MessageBoxButtons.OK, MessageBoxIcon.Information);
            string resultString;

            // Any result other than OK maps to the empty string. The return type is object, though
            // the value is always a string.
            if (DialogResult.OK == result)
            {
                resultString = "OK";
            }
            else
            {
                resultString = "";
            }

            // The list is cleared after the dialog closes, whichever result came back.
            FremdanbieterError.Clear();
            return resultString;
        }

        #region Mandantenvorlage
        /// <summary>
        /// The client template: mandanteninfo.csv in the import folder, a header line and one line
        /// of values separated by semicolons, in the order of CreateMandantenvorlage's parameters.
        /// </summary>
        private const string Mandantenvorlage = "mandanteninfo.csv";

        /// <summary>
        /// Emptied at the start of every read, and replaced by the split fields when a template row
        /// is found.
        /// </summary>
        public System.Collections.Generic.List<string> ListeMandantenInfos = new System.Collections.Generic.List<string>();
        public string Mandantennummer { get; set; } = string.Empty;
        public string WjBeginn { get; set; } = string.Empty;
        public string WjEnde { get; set; } = string.Empty;
        /// <summary>
        /// Built from the two fiscal-year fields with a hyphen between them.
        /// </summary>
        public string WirtschaftsJahr { get; set; } = string.Empty;
        /// <summary>
        /// 0 when the template holds Frei, otherwise the number from the file.
        /// </summary>
        public int SkrAlt { get; set; }
        /// <summary>
        /// Kept as text; Frei becomes the string 0.
        /// </summary>
        public string SkrNeu { get; set; } = string.Empty;
        /// <summary>
        /// These hold the combo-box indexes from AnalyseLaengeSachkonten and
        /// AnalyseLaengePersonenkonten, not the raw lengths, though for lengths inside the accepted
        /// range the two are equal.
        /// </summary>
        public int IndexAltLaengeSachkonten { get; set; }
        public int IndexAltLaengePersonenkonten { get; set; }
        public int IndexNeuLaengeSachkonten { get; set; }
        public int IndexNeuLaengePersonenkonten { get; set; }
        /// <summary>
        /// These are parsed with Convert.ToInt64, so the template has to hold a number in each of
        /// these six fields.
        /// </summary>
        public long AltSvSach1 { get; set; }
        public long AltSvSach2 { get; set; }
        public long AltSvDebitor1 { get; set; }
        public long AltSvDebitor2 { get; set; }
        public long AltSvKreditor1 { get; set; }
        public long AltSvKreditor2 { get; set; }
        /// <summary>
        /// Empty when the template holds -1, otherwise the number as text.
        /// </summary>
        public string VersteuerungsArt { get; set; } = string.Empty;
        public string VersteuerungsZeitraum { get; set; } = string.Empty;
        /// <summary>
        /// The nine Neu… fields are taken from the template as text without checks.
        /// </summary>
        public string NeuSachkontoVon { get; set; } = string.Empty;
        public string NeuSachkontoBis { get; set; } = string.Empty;
        public string NeuSachkontoDifferenz { get; set; } = string.Empty;
        public string NeuDebitorVon { get; set; } = string.Empty;
        public string NeuDebitorBis { get; set; } = string.Empty;
        public string NeuDebitorDifferenz { get; set; } = string.Empty;
        public string NeuKreditorVon { get; set; } = string.Empty;
        public string NeuKreditorBis { get; set; } = string.Empty;
        public string NeuKreditorDifferenz { get; set; } = string.Empty;

        /// <summary>
        /// Position of an SKR in the chart combo boxes ("Frei", 3, 4, 13, 42, 45, 49, 51, 520,
        /// 521, 580, 581, 585, 586), the order of ListeKontenrahmen. An unknown SKR gives 0.
        /// </summary>
        public int AnalyseKontenrahmen(int Skr)
        {
            // A new Kontenrahmen is built for every call. The SKR goes in as its decimal text, for
            // example 4 becomes "4".
            return new Kontenrahmen().SearchSkr(0, Skr.ToString());
        }

        /// <summary>
        /// The length combo boxes list the lengths by their own value (index 4 = four digits);
        /// index 0 means no length. A length outside the list gives 0.
        /// </summary>
        public int AnalyseLaengeSachkonten(int LaengeSachkonten)
        {
            // Example: 4 gives 4 and 15 gives 15, while 16 or -1 give 0.
            return LaengeSachkonten >= 0 && LaengeSachkonten <= 15 ? LaengeSachkonten : 0;
        }

        public int AnalyseLaengePersonenkonten(int LaengePersonenkonten)
        {
            // The personal-account range goes one further, up to 16; 17 gives 0.
            return LaengePersonenkonten >= 0 && LaengePersonenkonten <= 16 ? LaengePersonenkonten : 0;
        }

        /// <summary>
        /// Writes the client template into the import folder, replacing an earlier one.
        /// </summary>
        public void CreateMandantenvorlage(string PathImport, string MandantNummer, string MandantNummerNeu,
                                           string SkrAlt, string AltLaengeSachkonten, string AltLaengePersonenkonten,
                                           string WjVon, string WjBis,
                                           string AltSvSach1, string AltSvSach2, string AltSvDebitor1, string AltSvDebitor2,
                                           string AltSvKreditor1, string AltSvKreditor2,
                                           int VersteuerungsArt, int VersteuerungsZeitraum,
                                           string SachkontoVon, string SachkontoBis, string SachkontoDifferenz,
                                           string DebitorVon, string DebitorBis, string DebitorDifferenz,
                                           string KreditorVon, string KreditorBis, string KreditorDifferenz,
                                           string SkrNeu, string NeuLaengeSachkonten, string NeuLaengePersonenkonten)
        {
            // The 27 values are put in the same order as the header columns below, which is the
            // order MandanteninfosEinlesen reads them by index. The two ints become decimal text,
            // so -1 is written as -1.
            string[] werte = { MandantNummer, MandantNummerNeu, SkrAlt, AltLaengeSachkonten, AltLaengePersonenkonten, WjVon, WjBis,
                               AltSvSach1, AltSvSach2, AltSvDebitor1, AltSvDebitor2, AltSvKreditor1, AltSvKreditor2,
                               VersteuerungsArt.ToString(), VersteuerungsZeitraum.ToString(),
                               SachkontoVon, SachkontoBis, SachkontoDifferenz, DebitorVon, DebitorBis, DebitorDifferenz,
                               KreditorVon, KreditorBis, KreditorDifferenz, SkrNeu, NeuLaengeSachkonten, NeuLaengePersonenkonten };

            // WriteAllLines creates or overwrites the file and throws if the folder does not
            // exist. A value containing a semicolon would shift every later column on reading, so
            // values must not hold one.
            File.WriteAllLines(Path.Combine(PathImport, Mandantenvorlage), new string[]
            {
                "Mandant;MandantNeu;SkrAlt;AltLaengeSachkonten;AltLaengePersonenkonten;WjVon;WjBis;AltSvSach1;AltSvSach2;AltSvDebitor1;AltSvDebitor2;AltSvKreditor1;AltSvKreditor2;" +
                "Versteuerungsart;Versteuerungszeitraum;SachkontoVon;SachkontoBis;SachkontoDifferenz;DebitorVon;DebitorBis;DebitorDifferenz;KreditorVon;KreditorBis;KreditorDifferenz;SkrNeu;NeuLaengeSachkonten;NeuLaengePersonenkonten",
                string.Join(";", werte.Select(w => w ?? string.Empty))
            }, System.Text.Encoding.Default);
        }

        /// <summary>
        /// Reads the client template of the import folder, if there is one, into
        /// ListeMandantenInfos and the values above. The new client number of the template is the
        /// client number to use; without one the old number is kept.
        /// </summary>
        public void MandanteninfosEinlesen(string PathImport)
        {
            ListeMandantenInfos.Clear();
            // The template is looked for only at the top of the import folder, not in subfolders.
            string file = Path.Combine(PathImport, Mandantenvorlage);
            if (!File.Exists(file))
            {
                return;
            }

            // Read with the same Encoding.Default used for writing. Only the second line is used,
            // and any further lines are ignored.
            string[] rows = File.ReadAllLines(file, System.Text.Encoding.Default);
            // A file with only the header, or an empty file, changes nothing beyond the cleared
            // list.
            if (rows.Length < 2)
            {
                return;
            }
            // The row is split on every semicolon. A row with fewer than 27 fields makes one of
            // the indexed reads below throw, and nothing here catches it.
            ListeMandantenInfos = rows[1].Split(';').ToList();

            string[] w = ListeMandantenInfos.ToArray();
            // Example: a row starting 1000;2000 gives 2000, and one starting 1000; gives 1000.
            Mandantennummer = string.IsNullOrEmpty(w[1]) ? w[0] : w[1];
            // Convert.ToInt32 throws on an empty or non-numeric field other than Frei.
            SkrAlt = w[2] == "Frei" ? 0 : System.Convert.ToInt32(w[2]);
            // An empty length becomes 0, and a length above the accepted range, for example 20,
            // also becomes index 0.
            IndexAltLaengeSachkonten = AnalyseLaengeSachkonten(string.IsNullOrEmpty(w[3]) ? 0 : System.Convert.ToInt32(w[3]));
            IndexAltLaengePersonenkonten = AnalyseLaengePersonenkonten(string.IsNullOrEmpty(w[4]) ? 0 : System.Convert.ToInt32(w[4]));
            WjBeginn = w[5];
            WjEnde = w[6];
            // Example: fields A and B give A-B; both empty give a lone hyphen.
            WirtschaftsJahr = w[5] + "-" + w[6];
            // Convert.ToInt64 throws on an empty field, so a blank here stops the read halfway and
            // leaves the earlier properties already updated.
            AltSvSach1 = System.Convert.ToInt64(w[7]);
            AltSvSach2 = System.Convert.ToInt64(w[8]);
            AltSvDebitor1 = System.Convert.ToInt64(w[9]);
            AltSvDebitor2 = System.Convert.ToInt64(w[10]);
            AltSvKreditor1 = System.Convert.ToInt64(w[11]);
            AltSvKreditor2 = System.Convert.ToInt64(w[12]);
            // -1 turns back into an empty string; any other value, for example 1, stays as it is.
            VersteuerungsArt = w[13] == "-1" ? string.Empty : w[13];
            VersteuerungsZeitraum = w[14] == "-1" ? string.Empty : w[14];
            NeuSachkontoVon = w[15];
            NeuSachkontoBis = w[16];
            NeuSachkontoDifferenz = w[17];
            NeuDebitorVon = w[18];
            NeuDebitorBis = w[19];
            NeuDebitorDifferenz = w[20];
            NeuKreditorVon = w[21];
            NeuKreditorBis = w[22];
            NeuKreditorDifferenz = w[23];
            // Frei becomes the text 0 here, unlike SkrAlt, which becomes the number 0.
            SkrNeu = w[24] == "Frei" ? "0" : w[24];
            // Same mapping as for the old lengths: empty gives 0, and values outside the range
            // give 0.
            IndexNeuLaengeSachkonten = AnalyseLaengeSachkonten(string.IsNullOrEmpty(w[25]) ? 0 : System.Convert.ToInt32(w[25]));
            IndexNeuLaengePersonenkonten = AnalyseLaengePersonenkonten(string.IsNullOrEmpty(w[26]) ? 0 : System.Convert.ToInt32(w[26]));
        }
        #endregion
    }
}
