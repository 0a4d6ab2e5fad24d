/*
 * Connects to the ADDISON accounting backend, derives the DataCube feature flags from the license,
 * and then acts as the single entry point that hands one shared connection to many export helpers.
 * A caller first runs DatenbankVerbinden or Datenbank_Verbinden_Automatik, which set the global
 * license flags, open the session, fill the client lists and record the organisation id. The Get_
 * methods then each create a fresh helper and pass it this instance plus the open manager,
 * returning the helper's rows unchanged. The Controlling methods wrap a four-stage run: begin,
 * prepare each client, worker pool, flush.
 */
using System;
using System.Collections.Generic;
using Addison.Connect.ATools;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using Addison.Connect.ALohn;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo.Controlling;


namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Holds one AddBOManager for its whole lifetime, so every export method works on whatever
    /// session the last connect call opened. The client lists are filled only by
    /// MandantenauswahlErstellen; nothing in this class clears them.
    /// </summary>
    public class GallaNex
    {
        #region Eigenschaften, Listen und dictionaries
        /// <summary>
        /// Stays empty until a connect call reaches an open session; callers can use an empty value
        /// to detect a failed connect, because connect errors are only logged.
        /// </summary>
        public string OrgId { get; private set; } = string.Empty;

        /// <summary>
        /// Has no initializer, so it is null until something assigns it.
        /// </summary>
        public Dictionary<string, int> Dict_FreieFelder { get; set; }

        /// <summary>
        /// Maps a client's short name, untrimmed as ADDISON returns it, to its client number; when
        /// two clients share a short name, the first one enumerated wins.
        /// </summary>
        public Dictionary<string, long> Dict_Kanzlei_Mandanten { get; set; } = new Dictionary<string, long>();

        public List<string> List_AkteOrgIdName = new List<string>();

        /// <summary>
        /// One display line per client in the form "number ; short name ; name ; name2 ; active
        /// flag", built in MandantenauswahlErstellen.
        /// </summary>
        public List<string> List_Mandanten_Auswahl = new List<string>();

        public List<int> List_Mandanten_Alle = new List<int>();

        /// <summary>
        /// Subset of List_Mandanten_Alle whose active flag is exactly 1.
        /// </summary>
        public List<int> List_Mandanten_Aktive = new List<int>();

        /// <summary>
        /// Emptied at the start of WirtschaftsJahreMandant, so it stays empty when no session is
        /// open.
        /// </summary>
        public List<RwFibuWJ> Liste_Wirtschaftsjahre = new List<RwFibuWJ>();

        public List<RwFibuWJ> Liste_Wirtschaftsjahre_Ausgezifferte = new List<RwFibuWJ>();

        /// <summary>
        /// Has no initializer, so it is null until something assigns it.
        /// </summary>
        public Dictionary<long, string> Dict_Taetigkeiten { get; set; }

        public List<string> Liste_Wirtschaftsjahre_String = new List<string>();

        public List<string> Liste_Jahre_ID = new List<string>();

        public List<string> Liste_Jahre_Ausgezifferte = new List<string>();

        /// <summary>
        /// Created once in the constructor and never replaced; every method reads the same
        /// instance.
        /// </summary>
        private AddBOManager addBOManager { get; set; }

        #endregion

        #region DATENBANKVERBINDUNG
        //KON
         public GallaNex()
        {
            // Only creates the manager object; no connection is opened until a connect method
            // runs.
            addBOManager = new AddBOManager();
        }

        /// <summary>
        /// Diese Methode baut eine neue Datenbankverbindung auf.
        /// </summary>
        public virtual void DatenbankVerbinden(Faktoren faktoren, string overrideConnectionString = null)
        {
            // Set before any license check, so it is true even if the connect below fails.
            Statics.Datacube_Lizenz_BBS_Entry = true;

            // > LIZENZIERUNG
            AddLizenzHelper addLizenzHelper = new AddLizenzHelper();
            // The helper is indexed by feature, and only the value 1 counts as licensed below; any
            // other value, including 0, means the feature is off.
            int int_LIZENZ_KA = addLizenzHelper[LIZFEATURES.lizKanzlei];
            int int_LIZENZ_FIBU = addLizenzHelper[LIZFEATURES.lizDataCubeFibu];
            int int_LIZENZ_LOHN = addLizenzHelper[LIZFEATURES.lizDataCubeLohn];
            int int_LIZENZ_LOHN_SME = addLizenzHelper[LIZFEATURES.lizDataCubeLohnSME];
            int int_LIZENZ_CO = addLizenzHelper[LIZFEATURES.lizDataCubeControlling];
            int int_LIZENZ_DBSTAT = addLizenzHelper[LIZFEATURES.lizDataCubeProtokoll];
            int int_LIZENZ_KANZLEI = addLizenzHelper[LIZFEATURES.lizDataCubeKanzlei];
            int int_LIZENZ_KOMPLETT = addLizenzHelper[LIZFEATURES.lizDataCubeKomplett];
            int int_LIZENZ_JOURNALS = addLizenzHelper[LIZFEATURES.lizDataCubeJET];

            // The firm-module license alone decides the edition: with it the flags select the
            // tax-advisor workstation (TAA), without it the SME edition. TAA and SME are always
            // set as opposites.
            if (int_LIZENZ_KA == 1)
            {
                Statics.Has_Kanzlei = true;
                Statics.TAA = true;         /* Steuerberaterarbeitsplatz: TAA (=Austria). */
                Statics.SME = false;        /* Small Medium Enterprise: SME (=Germany). */
            }
            else
            {
                Statics.Has_Kanzlei = false; /* Kein Kanzleimodul vorhanden. */
                Statics.TAA = false;         /* Steuerberaterarbeitsplatz: TAA (=Austria). */
                Statics.SME = true;          /* Small Medium Enterprise: SME (=Germany). */
            }

            // Each DataCube flag is true when its own feature or the complete package returns 1.
            // Example: FIBU = 0 and KOMPLETT = 1 gives true; FIBU = 0 and KOMPLETT = 0 gives
            // false.
            Statics.Datacube_Lizenz_Fibu = int_LIZENZ_FIBU == 1 ? true : int_LIZENZ_KOMPLETT == 1 ? true : false;
            // Payroll has a third route: the SME payroll feature alone also enables it, so LOHN =
            // 0, KOMPLETT = 0, LOHN_SME = 1 yields true.
            Statics.Datacube_Lizenz_Lohn = int_LIZENZ_LOHN == 1 ? true : int_LIZENZ_KOMPLETT == 1 ? true : int_LIZENZ_LOHN_SME == 1 ? true : false;
            Statics.Datacube_Lizenz_Controlling = int_LIZENZ_CO == 1 ? true : int_LIZENZ_KOMPLETT == 1 ? true : false;
            Statics.Datacube_Lizenz_Datenbankstatistik = int_LIZENZ_DBSTAT == 1 ? true : int_LIZENZ_KOMPLETT == 1 ? true : false;
            Statics.Datacube_Lizenz_Kanzlei = int_LIZENZ_KANZLEI == 1 ? true : int_LIZENZ_KOMPLETT == 1 ? true : false;
            Statics.Datacube_Lizenz_JournalEntryTest = int_LIZENZ_JOURNALS == 1 ? true : int_LIZENZ_KOMPLETT == 1 ? true : false;

            //Vorabstand/Vorabstand - Compile - Symbol | Entwickler/Entwickler - Compile - Symbol
            Statics.IsVorabstand = false;
            Statics.IsDeveloperEdition = false;

            // Vorabstand takes precedence: when it is set, the developer flag is cleared and only
            // the Vorabstand features are applied; the developer features apply only when
            // Vorabstand is off.
            if (Statics.IsVorabstand == true)
            {
                Statics.IsDeveloperEdition = false;
                Statics.SetVorabstandFeatures();
            }
            else
            {
                if (Statics.IsDeveloperEdition == true)
                {
                    Statics.SetEntwicklerFeatures();
                }
            }

            /********* Übergangslösungen für Auslieferung und störungsfreie Addison-Performance bis zur Klärung mit den Differenzierungen durch subdbtype */
            if (Statics.TAA) //SBTP_KR
            {
                // Overrides the license values: template and database statistics are switched on
                // in both editions no matter what the license helper returned.
                Statics.Datacube_Lizenz_Standardvorlage = true; /* KR! */
                Statics.Datacube_Lizenz_Datenbankstatistik = true; /* Ob KR oder AT ist vom Obpi geregelt; jedenfalls benötigt KR zum Lizenzumfang diese Funktion, während bei AT die swtadvisor_ + realmapper_ aus der Statistik entfernt wurden. */
            }
            else //SBTP_DB?
            {
                Statics.Datacube_Lizenz_Standardvorlage = true; /* SBTP_DB? */
                Statics.Datacube_Lizenz_Datenbankstatistik = true; /* SBTP_DB? > Standardvorlage */
                // Without the firm module, the DataCube firm export is forced off even when its
                // own license or the complete package is present. Example: KA = 0, KANZLEI = 1
                // ends with Datacube_Lizenz_Kanzlei false.
                Statics.Datacube_Lizenz_Kanzlei = false;
            }

            // Releases the COM license helper once all features have been read and before
            // connecting, so it is not held for the life of the session.
            if (System.Runtime.InteropServices.Marshal.IsComObject(addLizenzHelper)) System.Runtime.InteropServices.Marshal.ReleaseComObject(addLizenzHelper);

            try
            {
                // Receives the manager's IsOpen value; any value above zero is treated as an open
                // session.
                Int32 ct = 0;

                // User and password are kept Base64-encoded in the settings and decoded only for
                // this call.
                string usr = Profile.Base64Decode(faktoren.AddisonUser);
                string pwr = Profile.Base64Decode(faktoren.AddisonPassword);

                // Processes pending window messages so the UI can repaint before the blocking
                // connect call.
                Application.DoEvents();
                addBOManager.ConnectEx(usr, pwr);
                ct = addBOManager.IsOpen;
                // If the login with explicit credentials leaves no session open, a parameterless
                // Connect is tried as a second attempt, and its IsOpen result decides what
                // follows.
                if (ct == 0)
                {
                    addBOManager.Connect();
                    ct = addBOManager.IsOpen;
                }

                // Client lists and organisation id are filled only on an open session; on a closed
                // one the method returns silently with OrgId unchanged.
                if (0 < ct)
                {
                    MandantenauswahlErstellen(addBOManager);
                    // The organisation id is written both to the passed settings and to this
                    // instance, so later helpers can read it from either.
                    faktoren.OrgId = addBOManager.OrganisationId.ToString();
                    this.OrgId = faktoren.OrgId;
                }
            }
            catch (Exception ex)
            {
                // Every failure, including a failed decode or connect, is logged and swallowed;
                // the caller sees no exception and must check OrgId or IsOpen.
                ErrorLogger.Log("Fehler DatenbankVerbinden: ", ex);
            }
        }

        /// <summary>
        /// Same connect sequence as DatenbankVerbinden but without the license evaluation, and with
        /// the target database chosen from the settings first.
        /// </summary>
        public void Datenbank_Verbinden_Automatik(Faktoren faktoren)
        {
			try
            {
                Int32 ct = 0;

                string usr = Profile.Base64Decode(faktoren.AddisonUser);
                string pwr = Profile.Base64Decode(faktoren.AddisonPassword);

                System.Windows.Forms.Application.DoEvents();
                // The default database is set from the settings' section and folder before logging
                // in, so the login below opens that database.
                addBOManager.SetDefaultDB(faktoren.AddisonDB_ToMainSection, faktoren.AddisonDB_Ordner);
                addBOManager.ConnectEx(usr, pwr);
                ct = addBOManager.IsOpen;
                if (ct == 0)
                {
                    addBOManager.Connect();
                    ct = addBOManager.IsOpen;
                }

                if (0 < ct)
                {
                    MandantenauswahlErstellen(addBOManager);
                    // Unlike DatenbankVerbinden, the organisation id is assigned without ToString.
                    faktoren.OrgId = addBOManager.OrganisationId;
                    this.OrgId = faktoren.OrgId;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log("Fehler Datenbank_Verbinden_Automatik: ", ex);
            }
        }

        /// <summary>
        /// Closes only when IsOpen is non-zero; Convert.ToBoolean maps any non-zero value to true.
        /// Exceptions are not caught here.
        /// </summary>
        public void DatenbankTrennen()
        {
            if (Convert.ToBoolean(addBOManager.IsOpen))
            {
                addBOManager.Close();
            }
        }

        /// <summary>
        /// Appends every client with a number from 0 to 9999999 inclusive to the selection,
        /// all-clients and active lists, and records its short name. Lists are not cleared, so each
        /// further call appends another copy of every entry.
        /// </summary>
        public void MandantenauswahlErstellen(AddBOManager addBOManager)
        {
            foreach (IAddMandant item in addBOManager.GetMandanten)
            {
                // Numbers outside 0..9999999 are skipped entirely and appear in none of the lists
                // or the dictionary.
                if (item.m_MandantenNr < 0 || item.m_MandantenNr > 9999999)
                    continue;
                // Name fields are trimmed only at the end. Example: number 12, short name "ABC  ",
                // name "Muster", empty name2, active 1 gives "12 ; ABC ; Muster ;  ; 1".
                List_Mandanten_Auswahl.Add(string.Format("{0} ; {1} ; {2} ; {3} ; {4}",
                   item.m_MandantenNr,
                   item.m_Kurzname.TrimEnd(),
                   item.m_Name.TrimEnd(),
                   item.m_Name2.TrimEnd(),
                   item.m_IsAktiv));
                List_Mandanten_Alle.Add(item.m_MandantenNr);
                // Only an active flag of exactly 1 counts; the flag still appears in the display
                // line whatever its value.
                if (item.m_IsAktiv == 1) { List_Mandanten_Aktive.Add(item.m_MandantenNr); }
                // The ContainsKey check keeps Add from throwing on a repeated short name; a later
                // client with the same short name is left out of the dictionary.
                if (!Dict_Kanzlei_Mandanten.ContainsKey(item.m_Kurzname))
                {
                    Dict_Kanzlei_Mandanten.Add(item.m_Kurzname, item.m_MandantenNr);
                }
            }
        }

        /// <summary>
        /// Liefert zurück, ob eine Offene ADDISON-Sitzung vorhanden ist. 
        /// Falls es schiefgeht (z.B. wenn ADDISON nicht installiert ist 
        /// oder die Sitzung aus anderen Grünenden nicht zugaenglich ist): 
        /// Logge die Fehlerursache und liefere FALSE zurück.
        /// </summary>
        private bool AddisonSitzungOffen()
        {
            try
            {
                // Reading IsOpen is inside the try because the property itself can throw when
                // ADDISON is not reachable.
                return Convert.ToBoolean(addBOManager.IsOpen);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log("IsOpen konnte nicht gelesen werden - ADDISON-Zugriff wird uebersprungen: ", ex);
                return false;
            }
        }

        /// <summary>
        /// Loads the fiscal years of the client named in the settings through StammMandant, which
        /// receives this instance and the shared manager.
        /// </summary>
        public void WirtschaftsJahreMandant(Faktoren faktoren)
        {
            // Cleared before the session check, so a caller never sees fiscal years left over from
            // an earlier client when the session is closed.
            Liste_Wirtschaftsjahre.Clear();
            if (!AddisonSitzungOffen())
            {
                ErrorLogger.Log("Wirtschaftsjahre uebersprungen - keine offene ADDISON-Verbindung (Mandant " + faktoren.MandantNummer + ").");
                return;
            }
            StammMandant stammMandant = new StammMandant();
            stammMandant.WirtschaftsjahreHolen(this, addBOManager, faktoren);
        }

        /// <summary>
        /// Unlike WirtschaftsJahreMandant, no list is cleared here; on a closed session it only
        /// logs the given client id and returns.
        /// </summary>
        public void Clear_ID_WirtschaftsJahreMandant(Faktoren faktoren, int MandantClearID)
        {
            if (!AddisonSitzungOffen())
            {
                ErrorLogger.Log("Clear_ID_WirtschaftsJahreMandant uebersprungen - keine offene ADDISON-Verbindung (Mandant " + MandantClearID + ").");
                return;
            }
            StammMandant stammMandant = new StammMandant();
            stammMandant.Get_Wirtschaftsjahre_ClearPerID(this, addBOManager,faktoren, MandantClearID);
        }

        #endregion             

        #region GET_XLS

        #region Stammdaten

        /// <summary>
        /// Each Get_ method creates a new helper per call and returns its list as is; none checks
        /// the session first, so they rely on a prior successful connect.
        /// </summary>
        public List<IDataItem> Get_Mandantenstamm(Faktoren faktoren)
        {
            StammMandant stammMandant = new StammMandant();
            List<IDataItem> list = stammMandant.GetMandantStammdaten(this, addBOManager, faktoren);
            return list;
        }

        /// <summary>
        /// The free-field helpers get only this instance and the settings, not the manager, so they
        /// do not use the ADDISON session passed to the other helpers.
        /// </summary>
        public List<IDataItem> Get_FreieFelderStamm(Faktoren faktoren)
        {
            FreiefelderStamm freiefelder = new FreiefelderStamm();
            List<IDataItem> list = freiefelder.Get_FreieFelder_Stamm(this, faktoren);
            return list;
        }


        public List<IDataItem> Get_FreieFelderMandant(Faktoren faktoren)
        {
            FreieFelderMandant freiefelder = new FreieFelderMandant();
            List<IDataItem> list = freiefelder.Get_Mandant_FreieFelder(this, faktoren);
            return list;
        }


        public List<IDataItem> Get_Wirtschaftsjahre(Faktoren faktoren)
        {
            Wirtschaftsjahre wirtschaftsjahre = new Wirtschaftsjahre();
            List<IDataItem> list = wirtschaftsjahre.GetWirtschatfsjahre(this, addBOManager, faktoren);
            return list;
        }


        public List<IDataItem> Get_Zahlungskonditionen(Faktoren faktoren)
        {
            Zahlungskonditionen zahlungskonditionen = new Zahlungskonditionen();
            List<IDataItem> list = zahlungskonditionen.GetZahlungsKonditionen(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Steuerschluessel(Faktoren faktoren)
        {
            SteuerSL steuerschluessel = new SteuerSL();
            List<IDataItem> list = steuerschluessel.GetSteuerschluessel(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Sachkonten(Faktoren faktoren)
        {
            StammSachkonto sachkonto = new StammSachkonto();
            List<IDataItem> list = sachkonto.GetSachkontenstamm(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Unterkonten(Faktoren faktoren)
        {
            StammUnterkonto unterkonto = new StammUnterkonto();
            List<IDataItem> list = unterkonto.GetUnterkontenstamm(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Debitoren(Faktoren faktoren)
        {
            StammDebitoren debitor = new StammDebitoren();
            List<IDataItem> list = debitor.GetDebitoren(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kreditoren(Faktoren faktoren)
        {
            StammKreditoren kreditor = new StammKreditoren();
            List<IDataItem> list = kreditor.GetKreditoren(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kost1_Stamm(Faktoren faktoren)
        {
            StammKost1 kostenstelle = new StammKost1();
            List<IDataItem> list = kostenstelle.GetKostenstellen(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kost1_Bewegung(Faktoren faktoren)
        {
            Kost1Bewegung kostenstellenBewegungen = new Kost1Bewegung();
            List<IDataItem> list = kostenstellenBewegungen.Get_Kost1_Bewegung(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kost1_Plan(Faktoren faktoren)
        {
            Kost1Plan kostenstellenPlan = new Kost1Plan();
            List<IDataItem> list = kostenstellenPlan.Get_Kost1_Plan(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kost2_Bewegung(Faktoren faktoren)
        {
            Kost2Bewegung kostentraegerBewegungen = new Kost2Bewegung();
            List<IDataItem> list = kostentraegerBewegungen.Get_Kost2_Bewegung(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kost2_Plan(Faktoren faktoren)
        {
            Kost2Plan kostentraegerPlan = new Kost2Plan();
            List<IDataItem> list = kostentraegerPlan.Get_Kost2_Plan(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kost2_Stamm(Faktoren faktoren)
        {
            StammKost2 kostentraeger = new StammKost2();
            List<IDataItem> list = kostentraeger.GetKostentraeger(this, addBOManager, faktoren);
            return list;
        }


        /// <summary>
        /// Beginn des kanzleiweiten ControllingWerte-Exportlaufs.
        /// </summary>
        public ControllingWerte.ControllingExportRun Controlling_BeginRun()
        {
            // Creates the run object that carries results through the later stages; the wrappers
            // below keep nothing between calls, so the same run must be passed to prepare, worker
            // pool and flush.
            return new ControllingWerte.ControllingExportRun();
        }

        /// <summary>
        /// Mandanten-Vorbereitung: offene ControllingWerte + ADDISON-Betriebsabrechnung
        /// + Kostenstellenkontennachweis, je Mandant einmal konvertiert.
        /// Laeuft im aktuellen Thread - der Aufrufer serialisiert den Mandantenwechsel.
        /// </summary>
        public ControllingWerte.MandantRunContext Controlling_PrepareMandant(Faktoren faktoren, ControllingWerte.ControllingExportRun run, System.Threading.CancellationToken ct, Action<string> statusCallback = null)
        {
            // A new ControllingWerte is created per call, so anything prepared for a client
            // reaches the worker pool only through the returned context and the run.
            return new ControllingWerte().PrepareMandant(faktoren, run, ct, statusCallback);
        }

        /// <summary>
        /// Stufe 3: Worker-Pool ueber alle vorbereiteten Mandanten-Kontexte. Jeder Worker
        /// konvertiert seine Struktur-/Ist-Arbeitsreihen in eine eigene ADDISON-Thread-Session.
        /// </summary>
        public void Controlling_RunWorkerPool(ControllingWerte.ControllingExportRun run, System.Collections.Generic.IList<ControllingWerte.MandantRunContext> contexts, System.Threading.CancellationToken ct, int maxParallel, Action<string> statusCallback = null, Action<double> fractionCallback = null, bool seriellProMandant = false)
        {
            // Expects the contexts from Controlling_PrepareMandant and the same run; the parallel
            // limit, serial-per-client switch, token and callbacks are passed through unchanged.
            new ControllingWerte().RunWorkerPool(run, contexts, ct, maxParallel, statusCallback, fractionCallback, seriellProMandant);
        }

        /// <summary>Stufe 4: persistiert den kanzleiweiten Akkumulator aufs Ziel.</summary>
        public void Controlling_FlushRun(ControllingWerte.ControllingExportRun run, Action<string> statusCallback = null, Action<bool> savePhaseCallback = null, Action<double> writeFractionCallback = null)
        {
            // Last stage: call it after the worker pool has finished, with the same run object.
            new ControllingWerte().FlushRun(run, statusCallback, savePhaseCallback, writeFractionCallback);
        }

        /// <summary>
        /// Payroll exports follow the same pattern as the master-data exports, using the shared
        /// manager.
        /// </summary>
        public List<IDataItem> Get_Lohn_Personalstamm(Faktoren faktoren)
        {
            StammPersonal personalstamm = new StammPersonal();
            List<IDataItem> list = personalstamm.GetPersonalStamm(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Lohn_Bewegungen(Faktoren faktoren)
        {
            LohnBewegungenTko lohnBewegungen = new LohnBewegungenTko();
            List<IDataItem> list = lohnBewegungen.Get_Lohn_LohnBewegungen(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Lohn_Lohnkonten(Faktoren faktoren)
        {
            LohnKonten lohnkonto = new LohnKonten() ;
            List<IDataItem> list = lohnkonto.Get_PersonalStamm_Lohnkonto(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Lohn_KrankenKassen(Faktoren faktoren)
        {
            LohnKrankenkassen krankenkassen = new LohnKrankenkassen();
            List<IDataItem> list = krankenkassen.Get_Lohn_Krankenkassen(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Lohn_LohnArten(Faktoren faktoren)
        {
            LohnLohnarten lohnarten = new LohnLohnarten();
            List<IDataItem> list = lohnarten.Get_Lohn_Lohnarten(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Lohn_LohnStatus(Faktoren faktoren)
        {
            LohnStatus lohnstatus = new LohnStatus();
            List<IDataItem> list = lohnstatus.Get_LohnStatus(this, addBOManager, faktoren);
            return list;
        }

        /// <summary>
        /// The three account-sheet exports each use their own helper class, but all go through a
        /// method named GetKontenblatt with the same arguments.
        /// </summary>
        public List<IDataItem> Get_Konten_Debitoren(Faktoren faktoren)
        {
            KontenblattDebitoren debitorenkonten = new KontenblattDebitoren();
            List<IDataItem> list = debitorenkonten.GetKontenblatt(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Konten_Kreditoren(Faktoren faktoren)
        {
            KontenblattKreditoren kreditorenkonten = new KontenblattKreditoren();
            List<IDataItem> list = kreditorenkonten.GetKontenblatt(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Konten_Sachkonten(Faktoren faktoren)
        {
            KontenblattSachkonten sachkonten = new KontenblattSachkonten();
            List<IDataItem> list = sachkonten.GetKontenblatt(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_SaldenlisteSachkonten(Faktoren faktoren)
        {
            SaldenSachkonten sachkonten = new SaldenSachkonten();
            List<IDataItem> list = sachkonten.GetSaldenSachkonten(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_SaldenlisteDebitoren(Faktoren faktoren)
        {
            SaldenDebitoren debitoren = new SaldenDebitoren();
            List<IDataItem> list = debitoren.GetSalden(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_SaldenlisteKreditoren(Faktoren faktoren)
        {
            SaldenKreditoren kreditoren = new SaldenKreditoren();
            List<IDataItem> list = kreditoren.GetSalden(this, addBOManager, faktoren);
            return list;
        }

        /// <summary>
        /// Open-item exports for debtors and creditors use separate helpers.
        /// </summary>
        public List<IDataItem> Get_Op_Debitoren(Faktoren faktoren)
        {
            OffenePostenDebitoren debitoren = new OffenePostenDebitoren();
            List<IDataItem> list = debitoren.GetOffenePostenDebitoren(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Op_Kreditoren(Faktoren faktoren)
        {
            OffenePostenKreditoren kreditoren = new OffenePostenKreditoren();
            List<IDataItem> list = kreditoren.GetOffenePostenKreditoren(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Ausgezifferte_Debitoren(Faktoren faktoren)
        {
            AusgezifferteDebitoren debitoren = new AusgezifferteDebitoren();
            List<IDataItem> list = debitoren.GetAusgeziffertePostenDebitoren(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Ausgezifferte_Kreditoren(Faktoren faktoren)
        {
            AusgezifferteKreditoren kreditoren = new AusgezifferteKreditoren();
            List<IDataItem> list = kreditoren.GetAusgeziffertePostenKreditoren(this, addBOManager, faktoren);
            return list;
        }

        public List<IDataItem> Get_Report_Bilanz(Faktoren faktoren)
        {
            Report_Bilanz reports = new Report_Bilanz();
            List<IDataItem> list = reports.Get_Bilanz(this, addBOManager, faktoren);
            return list;
        }

        #endregion

        #region Kanzlei
        /// <summary>
        /// The firm exports receive only this instance and the settings, no manager, so they run
        /// without the ADDISON session used above.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Mitarbeiter(Faktoren faktoren)
        {
            KanzleiMitarbeiter kanzleimitarbeiter = new KanzleiMitarbeiter();
            List<IDataItem> list = kanzleimitarbeiter.Get_Kanzlei_Mitarbeiter(this, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kanzlei_Leistungen(Faktoren faktoren)
        {
            KanzleiLeistungen kanzleileistungen = new KanzleiLeistungen();
            List<IDataItem> list = kanzleileistungen.Get_Kanzlei_Leistungen(this, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kanzlei_Rechnungspositionen(Faktoren faktoren)
        {
            KanzleiRechPos kanzleirechnungspositon = new KanzleiRechPos();
            List<IDataItem> list = kanzleirechnungspositon.Get_Kanzlei_RechPos(this, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kanzlei_Vorgaenge(Faktoren faktoren)
        {
            KanzleiVorgang kanzleivorgang = new KanzleiVorgang();
            List<IDataItem> list = kanzleivorgang.Get_Kanzlei_Vorgang(this, faktoren);
            return list;
        }

        public List<IDataItem> Get_Kanzlei_Rab(Faktoren faktoren)
        {
            KanzleiRab kanzlei = new KanzleiRab();
            List<IDataItem> list = kanzlei.Get_Kanzlei_Rechnungsausgangsbuch(this, faktoren);
            return list;
        }

        /// <summary>
        /// Like the firm exports, the tax export gets only this instance and the settings.
        /// </summary>
        public List<IDataItem> Get_Tax_Elster(Faktoren faktoren)
        {

            TaxElster taxelster = new TaxElster();
            List<IDataItem> list = taxelster.Get_Tax_Elster(this, faktoren);
            return list;

        }

        #endregion
        #endregion
    }
}
