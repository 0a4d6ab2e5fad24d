/*
 * Fills this import object from one source and counts the document files next to it.
 * Ordnerauslesen empties every shared list on the instance, then matches faktoren.ProviderName
 * against fixed string labels and passes this instance, faktoren and both Kontenrahmen objects to
 * the chosen reader's DatenEinlesen; the method adds nothing to the lists itself. Belege_Ermitteln
 * scans faktoren.Path_Import for pdf and image files, stores their paths in listeOriginalBelege
 * and writes tallies into faktoren. Because Ordnerauslesen also empties listeOriginalBelege,
 * calling Belege_Ermitteln first discards its paths but keeps its tallies.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class ThirdPartyProvidersImport
    {
        /// <summary>
        /// Runs at most one reader per call. The choice is plain string equality on
        /// faktoren.ProviderName, which is case-sensitive, so most readers are listed under two or
        /// more spellings. Whatever the lists hold on return was put there during DatenEinlesen,
        /// since this method only clears them. Exceptions thrown by a reader are not caught here
        /// and reach the caller after the lists have already been emptied.
        /// </summary>
        public void Ordnerauslesen(Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            #region Überschreiben Stammdaten, Salden, OP und Inventar
            // All sixteen lists are emptied before the switch, even when the name turns out to be
            // unknown, so a reader receives this instance with empty collections and content from
            // an earlier call is not carried into the new run. Every list must already exist,
            // since Clear on a null field throws before any reader starts. listeOriginalBelege is
            // emptied here too, so paths found by an earlier Belege_Ermitteln call are lost; run
            // that method after this one when both results are needed.
            listeOriginalBelege.Clear();
            ListeStammDebitoren.Clear();
            ListeStammKreditoren.Clear();
            ListeStammSachkonten.Clear();
            ListeStammUnterkonten.Clear();
            ListeBuchung.Clear();
            ListeSaldenDebitoren.Clear();
            ListeSaldenKreditoren.Clear();
            ListeSaldenSachkonten.Clear();
            ListeOpDebitoren.Clear();
            ListeOpKreditoren.Clear();
            ListeOpSachkonten.Clear();
            ListeOffenePosten.Clear();
            ListeInventarBewegung.Clear();
            ListeInventarEntwicklung.Clear();
            ListeInventarstamm.Clear();
            #endregion
            // A string switch compares with ordinal, case-sensitive equality: 'Name' and 'name'
            // are different keys, and a null ProviderName matches no label and goes to default.
            // The compiler rejects the same string in two labels, so each spelling leads to
            // exactly one block. Every block has the same shape: create a new reader, call
            // DatenEinlesen with this instance and the three arguments unchanged, then break. A
            // fresh reader per call means no reader instance outlives one run.
            switch (faktoren.ProviderName)
            {
                #region case "abas"
                // Only the lower-case key is listed for this reader, so a capitalised spelling of
                // it reaches default and imports nothing.
                case "abas":

                    Abas abas = new Abas();
                    abas.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "abas2"
                // This key selects a separate reader class, not an alias of the key above; the one
                // extra character leads to a different DatenEinlesen.
                case "abas2":

                    Abas2 abas2 = new Abas2();
                    abas2.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "adata"
                // Stacked labels with no statement between them share one block; here the two
                // entries differ only in case, as the case-sensitive match requires.
                case "Adata":
                case "adata":

                    Adata adata = new Adata();
                    adata.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "ADDISON"
                case "addison":
                case "ADDISON":

                    Addison addison = new Addison();
                    addison.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "Adnova"
                case "adnova":
                case "Adnova":

                    Adnova adnova = new Adnova();
                    adnova.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "Agenda"
                case "agenda":
                case "Agenda":

                    Agenda agenda = new Agenda();
                    agenda.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "Beos"
                // The second label is not a case variant of the first, so two different names
                // reach one reader; changing that reader changes the import for both.
                case "beos":
                case "AS400-Beos":

                    Beos beos = new Beos();
                    beos.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "kaps2"
                case "kaps2":
                case "AS400-Kaps2":

                    Kaps2 kaps2 = new Kaps2();
                    kaps2.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "AS400-Schilling"
                // Label order within a group has no effect; either spelling runs the same code.
                case "AS400-Schilling":
                case "schilling":

                    Schilling schilling = new Schilling();
                    schilling.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "amic"
                case "amic":
                case "Amic":

                    Amic amic = new Amic();
                    amic.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "BAB"
                case "bab":
                case "BAB":

                    Bab bab = new Bab();
                    bab.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "bauAV"
                case "bauav":
                case "bauAV":

                    BauAv bauAv = new BauAv();
                    bauAv.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "BauSu"
                case "bausu":
                case "BauSu":

                    BauSu bauSu = new BauSu();
                    bauSu.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "bmd"
                case "bmd":
                case "BMD":

                    Bmd bmd = new Bmd();
                    bmd.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "brzbau"
                case "brzbau":
                case "BRZ-Bau":

                    Brzbau brzbau = new Brzbau();
                    brzbau.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "bueroware"
                // Three labels reach one reader, one of them containing a non-ASCII letter;
                // because matching compares exact characters, a name typed with a substitute for
                // that letter matches only if that exact spelling is also listed.
                case "bueroware":
                case "Opensoft":
                case "BüroWare":

                    BueroWare bueroWare = new BueroWare();
                    bueroWare.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "bueroeasy"
                case "bueroeasy":
                case "Lexware Buero Easy":

                    BueroEasy buroEasy = new BueroEasy();
                    buroEasy.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "cao"
                case "cao":
                case "CAO":
                    Cao cao = new Cao();
                    cao.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "csbsystem"
                case "csbsystem":
                case "CSB-System":

                    CsbSystem csbSystem = new CsbSystem();
                    csbSystem.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "aktesbs"
                // Several unrelated display names share the AkteDaltetec reader. Changing that reader
                // affects all of them.
                case "aktesbs":
                case "cs:Plus":
                case "tse:nit":
                case "ADDISON DALTETEC Rewe":

                    AkteDaltetec akteDaltetec = new AkteDaltetec();
                    akteDaltetec.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "cssfixfibu"
                case "cssfixfibu":
                case "CssFixFibu":

                    CssFixFibu cssFixFibu = new CssFixFibu();
                    cssFixFibu.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "datac"
                case "datac":
                case "Datac":

                    Datac datac = new Datac();
                    datac.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "torderel"
                case "torderel":
                case "Torderel":

                    Torderel torderel = new Torderel();
                    torderel.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "dbfibu"
                case "dbfibu":
                case "DB-Fibu":

                    DbFibu dbFibu = new DbFibu();
                    dbFibu.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "diamant"
                // The third label is a different name from the reader's own, so it is imported
                // with exactly this reader's rules.
                case "diamant":
                case "Diamant":
                case "Candis":

                    Diamant diamant = new Diamant();
                    diamant.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "ecaros"
                // Only one spelling is accepted here; any other casing goes to default.
                case "ecaros":

                    Ecaros ecaros = new Ecaros();
                    ecaros.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "egecko"
                case "egecko":
                case "eGECKO":
                // The last label is a short unrelated key that shares this reader.
                case "pds":

                    Egecko egecko = new Egecko();
                    egecko.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "eurodata"
                // Six labels reach one reader; they form three pairs that differ only in case,
                // each of which has to be listed separately because of the case-sensitive match.
                case "eurodata":
                case "edrewe-bwa":
                case "edRewe-bwa":
                case "Microdat Rodat":
                case "microdat rodat":
                case "Eurodata":

                    Eurodata eurodata = new Eurodata();
                    eurodata.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "exact"
                case "exact":
                case "Exact Online":

                    Exact exact = new Exact();
                    exact.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "fibunet"
                case "fibunet":
                case "Fibu.Net":

                    FibuNet fibuNet = new FibuNet();
                    fibuNet.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "gdi"
                case "gdi":
                case "Gdi":
                    Gdi gdi = new Gdi();
                    gdi.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "gsd"
                case "gsd":
                case "GSD":
                    Gsd gsd = new Gsd();
                    gsd.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "hannibal"
                case "hannibal":
                case "Hannibal":
                    Hannibal hannibal = new Hannibal();
                    hannibal.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);
                    break;
                #endregion

                #region case "hscfinanzplus"
                case "hscfinanzplus":
                case "HSC-FinanzPlus":
                    HscFinanzPlus hscFinanzPlus = new HscFinanzPlus();
                    hscFinanzPlus.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "inform"
                case "inform":
                case "IN-Form":
                    Inform inform = new Inform();
                    inform.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "integra"
                case "integra":
                case "Integra":

                    Integra integra = new Integra();
                    integra.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "isffibu"
                // Three labels: a short key plus a longer name in two casings, since lower-case
                // and capitalised forms are different strings.
                case "isffibu":
                case "isf-finanzbuchhaltung":
                case "ISF-Finanzbuchhaltung":

                    IsfFibu isfFibu = new IsfFibu();
                    isfFibu.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "lexoffice"
                case "lexoffice":
                case "LexOffice":
                case "Lexware Office":

                    LexOffice lexOffice = new LexOffice();
                    lexOffice.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "lexofficemac"
                // The switch compares whole strings, so this key is matched only by itself even
                // though it begins with the text of the key in the block above; the two readers
                // never compete for a name.
                case "lexofficemac":
                case "LexOfficeMac":
                case "Lexware Office Mac":

                    LexOfficeMac lexOfficeMac = new LexOfficeMac();
                    lexOfficeMac.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "lexwareanlagenbuchhaltung"
                case "lexwareanlagenbuchhaltung":
                case "Lexware Anlagenbuchhaltung Pro":

                    LexwareAnlagenbuchhaltung lexwareAnlagenbuchhaltung = new LexwareAnlagenbuchhaltung();
                    lexwareAnlagenbuchhaltung.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "lexware"
                // Five display names plus the key share the Lexware reader.
                case "lexware":

                case "Lexware Buchhalter":
                case "Lexware Premium":
                case "Lexware Professional":
                case "Lexware neue Steuerkanzlei":
                case "Lexware Financial Office":

                    Lexware lexware = new Lexware();
                    lexware.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "locosoft"
                case "locosoft":
                case "Loco-Soft":

                    Locosoft locosoft = new Locosoft();
                    locosoft.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "maxima"
                case "maxima":
                case "Maxima":

                    Maxima maxima = new Maxima();
                    maxima.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "mention"
                case "mention":
                case "Mention":
                    Mention mention = new Mention();
                    mention.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "micos"
                case "micos":

                case "Micos":

                    Micos micos = new Micos();
                    micos.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "microsoftdynamics365"

                // The Dynamics readers take their lower-case key and the name the form lists.
                case "microsoftdynamics365":
                case "MicrosoftDynamics365":

                    MicrosoftDynamics365 microsoftDynamics365 = new MicrosoftDynamics365();
                    microsoftDynamics365.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;

                #endregion

                #region case "microsoftdynamicsde"

                case "microsoftdynamicsde":
                case "MicrosoftDynamicsDE":
                // The third label is an unrelated name that shares this reader.
                case "Navision":
                    MicrosoftDynamicsDE microsoftDynamicsDE = new MicrosoftDynamicsDE();
                    microsoftDynamicsDE.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "microsoftdynamicsbtr"

                case "microsoftdynamicsbtr":
                case "MicrosoftDynamicsBTR":

                    MicrosoftDynamicsBTR microsoftdynamicsbtr = new MicrosoftDynamicsBTR();
                    microsoftdynamicsbtr.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;

                #endregion

                #region case "microsoftdynamicsus"

                case "microsoftdynamicsus":
                case "MicrosoftDynamicsUS":


                    MicrosoftDynamicsUS microsoftDynamicsUS = new MicrosoftDynamicsUS();
                    microsoftDynamicsUS.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "microsoftdynamicsche"

                case "microsoftdynamicsche":
                case "MicrosoftDynamicsCHE":
                // The last label names another variant but is imported by this block's reader, so
                // a change here affects it too.
                case "MicrosoftDynamicsLI":

                    MicrosoftDynamicsCHE microsoftDynamicsCHE = new MicrosoftDynamicsCHE();
                    microsoftDynamicsCHE.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;

                #endregion

                #region case "myfactory"
                case "myfactory":
                case "MyFactory":
                    MyFactory myFactory = new MyFactory();
                    myFactory.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "netsuite"
                case "netsuite":

                case "Netsuite":

                    Netsuite netsuite = new Netsuite();
                    netsuite.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "novaline"
                case "novaline":

                case "Novaline":

                    Novaline novaline = new Novaline();
                    novaline.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "mesonic"
                case "mesonic":
                case "Mesonic":

                    Mesonic mesonic = new Mesonic();
                    mesonic.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "mesonicwinline"
                case "mesonicwinline":
                case "Mesonic Winline":

                    MesonicWinline mesonicWinline = new MesonicWinline();
                    mesonicWinline.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "msu"
                // Only the lower-case key is listed; no capitalised form reaches this reader.
                case "msu":
                    Msu msu = new Msu();

                    msu.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "monkey"
                case "monkey":
                case "MonKey":
                    MonKey monKey = new MonKey();

                    monKey.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "oracle"
                case "oracle":

                case "Oracle":

                    Oracle oracle = new Oracle();

                    oracle.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "parity"
                // Three labels: the key, its capitalised form and a longer display name.
                case "parity":
                case "Parity":
                case "Parity Software":

                    Parity parity = new Parity();

                    parity.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "powerbird"
                case "powerbird":
                case "Powerbird":

                    Powerbird powerbird = new Powerbird();
                    powerbird.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "Sage50"
                // The two labels differ only in the case of the first letter; an all-capitals
                // spelling is not listed and reaches default.
                case "sage50":
                case "Sage50":

                    Sage50 sage50 = new Sage50();

                    sage50.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "Sage100"
                case "sage100":
                case "Sage100":

                    Sage100 sage100 = new Sage100();
                    sage100.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "sagenewclassic"

                case "sagenewclassic":
                // Two different display names share one reader along with the key.
                case "Sage - Classic Line":
                case "Sage - New Classic":

                    SageNewClassic sageNewClassic = new SageNewClassic();
                    sageNewClassic.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "saperp6ec"

                case "saperp6ec":
                case "SapErp6Ec":


                    // This block builds the same reader class as the block below it, so the two
                    // keys yield the same import; a change to that class affects both.
                    SapR3 sapErp6ec = new SapR3();
                    sapErp6ec.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "sapr3"

                case "sapr3":
                case "SAP R/3":


                    SapR3 sapR3 = new SapR3();
                    sapR3.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "scopevisio"
                case "scopevisio":
                case "Scopevisio":

                    Scopevisio scopevisio = new Scopevisio();
                    scopevisio.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "simba"

                case "simba":
                case "Simba":

                    Simba simba = new Simba();
                    simba.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "syska"
                case "syska":
                case "Syska":

                    Syska syska = new Syska();
                    syska.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "syskaeurofibu"

                case "syskaeurofibu":
                case "SyskaEuroFibu":

                    SyskaEuroFibu syskaEuroFibu = new SyskaEuroFibu();
                    syskaEuroFibu.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "timeline"

                case "timeline":
                case "Timeline":
                    TimeLine timeLine = new TimeLine();
                    timeLine.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);
                    break;
                #endregion

                #region case "unit4coda"

                case "unit4coda":
                case "Unit4Coda":

                    Unit4Coda unit4Coda = new Unit4Coda();
                    unit4Coda.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "unitrade"
                case "unitrade":
                case "Unitrade":

                    Unitrade unitrade = new Unitrade();
                    unitrade.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "varial"
                case "varial":
                case "Varial":

                    Varial varial = new Varial();

                    varial.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "vectronkasse"
                case "vectronkasse":
                case "Vectron Kassensystem":
                // The third label is an unrelated short name routed to the same reader.
                case "bluepos":

                    VectronKasse vectronKasse = new VectronKasse();

                    vectronKasse.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "WisoMeinBuero-Plus"

                // The first label is not a spelling of the reader's name, yet it is read by this
                // reader.
                case "Orgamax":
                case "wisomeinbueroplus":
                case "Wiso Mein Büro-Plus":

                    WisoMeinBueroPlus wisoMeinBueroPlus = new WisoMeinBueroPlus();

                    wisoMeinBueroPlus.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "WisoSparbuch"

                // The key and the display name differ in spacing as well as case; a spelling with
                // only one of those differences matches neither and reaches default.
                case "wisosparbuch":
                case "Wiso Sparbuch":

                    WisoSparbuch wisoSparbuch = new WisoSparbuch();
                    wisoSparbuch.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                #region case "xba"

                case "xba":
                case "Xba":

                    Xba xba = new Xba();
                    xba.DatenEinlesen(this, faktoren, kontenrahmen_Alt, kontenrahmen_Neu);

                    break;
                #endregion

                // Reached for a null, empty or unlisted name, including an unlisted case variant
                // of a listed one. No reader runs and nothing is thrown; the message box is the
                // only signal, and the lists stay empty from the clearing above, so a caller that
                // inspects only the lists cannot tell an unknown name from a run that produced no
                // entries.
                default:

                    // MessageBox.Show is modal and blocks until the user closes it, so this path
                    // needs an interactive desktop session.
                    MessageBox.Show("Name des Providers nicht gefunden", "Ordnerauslesen");

                    break;
            }
        }

        /// <summary>
        /// Collects the full paths of the files matching *.pdf, *.tif, *.jpg, *.jpeg and *.png
        /// under faktoren.Path_Import, subfolders included, and derives all counts from the path
        /// strings alone. Anzahl_Belege_Alle is assigned, but the other six counters are
        /// incremented from whatever faktoren already holds, so they equal this scan's totals only
        /// when they start at zero; a second call adds to them again.
        /// </summary>
        public void Belege_Ermitteln(Faktoren faktoren)
        {
            // The try also covers the directory walk, because ToList forces it inside this block:
            // a missing folder, a null or malformed Path_Import or a folder that cannot be read
            // ends in the catch. listeOriginalBelege then keeps its previous content, because the
            // assignment runs only after ToList has finished.
            try
            {
                
                // Each EnumerateFiles call walks the whole tree, so the folder is read five times.
                // Union drops any path already yielded, comparing strings with the default
                // case-sensitive comparer, so each path is listed and counted once. The result
                // replaces the list object instead of adding to it.
                listeOriginalBelege = Directory.EnumerateFiles(faktoren.Path_Import, "*.pdf", SearchOption.AllDirectories)
                        .Union(Directory.EnumerateFiles(faktoren.Path_Import, "*.tif", SearchOption.AllDirectories))
                        .Union(Directory.EnumerateFiles(faktoren.Path_Import, "*.jpg", SearchOption.AllDirectories))
                        .Union(Directory.EnumerateFiles(faktoren.Path_Import, "*.jpeg", SearchOption.AllDirectories))
                        .Union(Directory.EnumerateFiles(faktoren.Path_Import, "*.png", SearchOption.AllDirectories)).ToList();

                // Alle counts every collected path, so in one scan starting from zero it equals
                // ArchivDvd plus Format_Andere, since each path raises exactly one of those two.
                faktoren.Anzahl_Belege_Alle = listeOriginalBelege.Count;

                // For a folder holding Beleg_1.pdf, scan.TIF and foto.png with all counters at
                // zero, the loop ends with Alle 3, ArchivDvd 1, Format_Andere 2, Pdf 1, Tif 1,
                // Andere 1 and Jpg 0.
                foreach (string item in listeOriginalBelege)
                {
                    // The test runs on the whole lower-cased path, folder names included, so
                    // Scan\BELEG_7.pdf and beleg_alt\x.pdf both count toward ArchivDvd, while
                    // Scan\7.pdf counts toward Format_Andere.
                    if (item.ToLower().Contains("beleg_"))
                    {
                        faktoren.Anzahl_Belege_Format_ArchivDvd = faktoren.Anzahl_Belege_Format_ArchivDvd + 1;
                    }
                    else
                    {
                        faktoren.Anzahl_Belege_Format_Andere = faktoren.Anzahl_Belege_Format_Andere + 1;
                    }

                    // Lower-casing makes the suffix test ignore case, so a.TIF counts as tif. The
                    // else-if chain is exclusive: a path raises at most one type counter, and one
                    // ending in none of the tested suffixes raises none, although it is already
                    // counted in Alle and in a format counter.
                    if (item.ToLower().EndsWith(".tif"))
                    {
                        faktoren.Anzahl_Belege_Tif = faktoren.Anzahl_Belege_Tif + 1;
                    }
                    else if (item.ToLower().EndsWith(".pdf"))
                    {
                        faktoren.Anzahl_Belege_Pdf = faktoren.Anzahl_Belege_Pdf + 1;
                    }
                    else if (item.ToLower().EndsWith(".jpg") || item.ToLower().EndsWith(".jpeg"))
                    {
                        // Both .jpg and .jpeg raise this one counter, so it covers two of the five
                        // search patterns.
                        faktoren.Anzahl_Belege_Jpg = faktoren.Anzahl_Belege_Jpg + 1;
                    }
                    else if (item.ToLower().EndsWith(".docx") || item.ToLower().EndsWith(".xlsx") || item.ToLower().EndsWith(".png"))
                    {
                        // .png files from the scan land in this shared counter rather than in a
                        // counter of their own.
                        faktoren.Anzahl_Belege_Andere = faktoren.Anzahl_Belege_Andere + 1;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including one from the counting loop, ends the method here once
                // the message box closes; counters raised before it keep their values, and the
                // caller gets no exception or flag to tell a failed scan from an empty folder.
                MessageBox.Show(ex.Message, @"Hinweis Import Belege", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        
    }
}
