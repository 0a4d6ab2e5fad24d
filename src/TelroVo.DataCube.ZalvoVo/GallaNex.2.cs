/*
 * Reads client and accounting data from a back end reached through a COM business-object manager,
 * or through Factory_Akte and a SQL connection string when the constructor flag is false, and
 * keeps the loaded clients in public lists. A caller constructs the class, then calls
 * DatenbankVerbinden or Datenbank_Verbinden_Automatik. These set static licence flags on Statics,
 * open the manager with credentials from Faktoren, fill the client lists and write the
 * organisation id back into Faktoren. Each Get_ method builds a fresh reader and hands it this
 * instance and faktoren, and most of them also the shared manager, so the readers see what the
 * connect methods filled in. DatenbankTrennen closes the manager again.
 */
#pragma warning disable

using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using TelroVo.DataCube.Parameter;

#pragma warning disable


namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Holds mutable public lists that the connect methods fill and that readers receive through
    /// this reference; nothing resets them between connects.
    /// </summary>
    public class GallaNex
    {
        /// <summary>
        /// Set once in the constructor: true takes licences and clients from the COM manager, false
        /// takes them from Factory_Akte over SQL.
        /// </summary>
        private bool isAddison;



        public List<Mandant> _Mandanten { get; set; }

        public Dictionary<string, int> Dict_FreieFelder { get; set; }

        public Dictionary<long, string> Dict_Taetigkeiten { get; set; }
        /// <summary>
        /// Created only in the constructor when isAddison is true, otherwise it stays null;
        /// connect, disconnect and most Get_ methods use it.
        /// </summary>
        private Addison.Connect.ABasic.AddBOManager addBOManager { get; set; }

        public Dictionary<string, long> Dict_Kanzlei_Mandanten { get; set; } = new Dictionary<string, long>();    // Key(Kanzlei_Kurzname) - Value(Mandanten_Nummer)


        public List<string> List_AkteOrgIdName = new List<string>();              // Name der Akte sowie die OrgId z.B.: 1040032;Akte_5_003

        /// <summary>
        /// When MandantenauswahlErstellen fills it, each entry reads 'Nr ; Kurzname ; Name ; Name2
        /// ; IsAktiv'.
        /// </summary>
        public List<string> List_Mandanten_Auswahl = new List<string>();          // Gewählte Mandanten durch Benutzer

        /// <summary>
        /// The SQL branch of DatenbankVerbinden replaces this list and the active list, while
        /// MandantenauswahlErstellen appends to them.
        /// </summary>
        public List<int> List_Mandanten_Alle = new List<int>();                   // Alle Mandanten in der Datenbank

        public List<int> List_Mandanten_Aktive = new List<int>();                 // Aktive Mandanten


        public List<Addison.Connect.AFibu.RwFibuWJ> Liste_Wirtschaftsjahre = new List<Addison.Connect.AFibu.RwFibuWJ>();

        public List<Addison.Connect.AFibu.RwFibuWJ> Liste_Wirtschaftsjahre_Ausgezifferte = new List<Addison.Connect.AFibu.RwFibuWJ>();

        public List<string> Liste_Wirtschaftsjahre_String = new List<string>();

        public List<string> Liste_Jahre_ID = new List<string>();

        public List<string> Liste_Jahre_Ausgezifferte = new List<string>();




        /// <summary>
        /// The manager is created from a fixed COM class id; Activator.CreateInstance throws if
        /// that class is not registered on the machine.
        /// </summary>
        public GallaNex(bool isAddison)
        {
            this.isAddison = isAddison;

            if (this.isAddison)
                addBOManager = (Addison.Connect.ABasic.AddBOManager)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("29EA9B90-68F8-11D2-ADEB-000083F3B333")));
        }

        /// <summary>
        /// Sets licence flags from the source chosen by isAddison, then opens the COM connection.
        /// Connection errors are logged rather than rethrown, so after a failure faktoren.OrgId and
        /// the lists are not updated by that section.
        /// </summary>
        public void DatenbankVerbinden(Faktoren faktoren)
        {
            // Set before either branch, so it holds for both editions.
            Statics.Datacube_Lizenz_BBS_Entry = true;

            if (isAddison == false)
            {
                var connMgr = new CConnectionStringBS();
                var connString = connMgr.GetConnectionString();

                var factory_Akte = new Factory_Akte(connString);
                // QuellDB is static, so this assignment reaches every Factory_Akte, not only the
                // local one.
                Factory_Akte.QuellDB = connMgr._Database;

                factory_Akte.GetMandanten(faktoren);                      // Liste Mandanten holen

                // These reads follow GetMandanten and replace this instance's lists instead of
                // appending to them.
                List_AkteOrgIdName = factory_Akte._OrgIdName;
                List_Mandanten_Auswahl = factory_Akte.Mandantenauswahl();
                List_Mandanten_Alle = factory_Akte.MandantenAutoAktivAlle(true);
                List_Mandanten_Aktive = factory_Akte.MandantenAutoAktivAlle(false);
                Dict_Kanzlei_Mandanten = factory_Akte.DictKanzMand();       // Key(Kanzlei_Kurzname) - Value(Mandanten_Nummer)
                _Mandanten = factory_Akte._Mandanten;

                factory_Akte.AddSqlFunctions(false);
                // Both sides of each Contains are lower-cased, so 'DATACUBEBASIS' matches
                // 'DataCubeBasis'; the Select is lazy, so each Contains enumerates GetLizenzen's
                // result again.
                var lizenzen = factory_Akte.GetLizenzen().Select(l => l.ToLower());

                Statics.Datacube_Lizenz_Standardvorlage = lizenzen.Contains("DataCubeBasis".ToLower());
                // In this branch the statistics licence simply mirrors the base-template licence.
                Statics.Datacube_Lizenz_Datenbankstatistik = Statics.Datacube_Lizenz_Standardvorlage;
                Statics.Datacube_Lizenz_JournalEntryTest = lizenzen.Contains("DataCubeJET".ToLower());
            }
            else
            {
                // The licence helper comes from its own class id and is released at the end of
                // this branch; its indexer returns an int per feature, and the checks below count
                // only 1 as licensed.
                Addison.Connect.ATools.AddLizenzHelper CAL = (Addison.Connect.ATools.AddLizenzHelper)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("034B1FA3-B6C7-4CD5-9B04-B89245835C91")));

                int Kanzlei = CAL[Addison.Connect.ATools.LIZFEATURES.lizKanzlei];
                int Fibu = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeFibu];
                int Lohn = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeLohn];
                int LohnSME = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeLohnSME];
                int Controll = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeControlling];
                int Protokoll = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeProtokoll];
                int ZusatzKanzlei = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeKanzlei];
                int Komplett = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeKomplett];
                int JET = CAL[Addison.Connect.ATools.LIZFEATURES.lizDataCubeJET];

                // The Kanzlei feature picks the edition: 1 sets Has_Kanzlei and TAA and clears
                // SME, and any other value does the reverse.
                if (Kanzlei == 1)
                {
                    Statics.Has_Kanzlei = true;
                    Statics.TAA = true;
                    Statics.SME = false;
                }
                else
                {
                    Statics.Has_Kanzlei = false;
                    Statics.TAA = false;
                    Statics.SME = true;
                }

                // A module is licensed by its own feature or by Komplett; for example Fibu 0 with
                // Komplett 1 gives Datacube_Lizenz_Fibu true. Lohn also accepts LohnSME.
                Statics.Datacube_Lizenz_Fibu = Fibu == 1 || Komplett == 1 ? true : false;
                Statics.Datacube_Lizenz_Lohn = Lohn == 1 || Komplett == 1 || LohnSME == 1 ? true : false;
                Statics.Datacube_Lizenz_Controlling = Controll == 1 || Komplett == 1 ? true : false;
                Statics.Datacube_Lizenz_Datenbankstatistik = Protokoll == 1 || Komplett == 1 ? true : false;
                Statics.Datacube_Lizenz_Kanzlei = ZusatzKanzlei == 1 || Komplett == 1 ? true : false;
                Statics.Datacube_Lizenz_JournalEntryTest = JET == 1 || Komplett == 1 ? true : false;

                Statics.IsVorabstand = false;
                Statics.IsDeveloperEdition = false;

                if (Statics.IsVorabstand)
                {
                    Statics.IsDeveloperEdition = false;
                    Statics.SetVorabstandFeatures();
                }
                else
                {
                    if (Statics.IsDeveloperEdition)
                    {
                        Statics.SetEntwicklerFeatures();
                    }
                }

                // Both editions get the base-template and statistics licences; only the non-TAA
                // edition also turns off the Kanzlei licence, even when ZusatzKanzlei or Komplett
                // is 1.
                if (Statics.TAA)
                {
                    Statics.Datacube_Lizenz_Standardvorlage = true;
                    Statics.Datacube_Lizenz_Datenbankstatistik = true;
                }
                else
                {
                    Statics.Datacube_Lizenz_Standardvorlage = true;
                    Statics.Datacube_Lizenz_Datenbankstatistik = true;
                    Statics.Datacube_Lizenz_Kanzlei = false;
                }

                // Frees the COM reference to the licence helper right away instead of leaving it
                // to finalization.
                Marshal.ReleaseComObject(CAL);
            }

            #region Verbindung herstellen wegen Organisationsid

            // Runs after either licence branch; any exception inside is caught and logged below.
            try
            {
                int isOpen = 0;

                // Faktoren keeps user and password Base64 encoded; they are decoded only here,
                // just before connecting.
                var userField = Profile.Base64Decode(faktoren.AddisonUser);
                var passwordField = Profile.Base64Decode(faktoren.AddisonPassword);

                // Lets queued Windows Forms messages be processed before the connect call starts.
                System.Windows.Forms.Application.DoEvents();

                addBOManager.ConnectEx(userField, passwordField);

                isOpen = addBOManager.IsOpen;

                // ConnectEx can return without an open connection; the plain Connect call is tried
                // next.
                if (isOpen == 0)
                {
                    addBOManager.Connect();
                    isOpen = addBOManager.IsOpen;
                }

                // Any positive IsOpen counts as connected; only then are clients read and the
                // organisation id written into faktoren.
                if (0 < isOpen)
                {
                    MandantenauswahlErstellen(addBOManager);
                    faktoren.OrgId = addBOManager.OrganisationId;
                }
            }
            catch (Exception ex)
            {
                // The error is only logged, so the caller gets no exception from a failed connect.
                ErrorLogger.Log("Fehler DatenbankVerbinden: ", ex);
            }

            #endregion
        }


        /// <summary>
        /// Repeats the connect sequence of DatenbankVerbinden without any licence setup, but first
        /// selects the default database named in faktoren.
        /// </summary>
        public void Datenbank_Verbinden_Automatik(Faktoren faktoren)
        {
            #region Verbindung herstellen wegen Organisationsid

            try
            {
                int isOpen = 0;

                var userField = Profile.Base64Decode(faktoren.AddisonUser);
                var passwordField = Profile.Base64Decode(faktoren.AddisonPassword);

                System.Windows.Forms.Application.DoEvents();
                // Runs before ConnectEx so the database choice is already set when connecting.
                addBOManager.SetDefaultDB(faktoren.AddisonDB_ToMainSection,faktoren.AddisonDB_Ordner);
                addBOManager.ConnectEx(userField, passwordField);

                isOpen = addBOManager.IsOpen;

                // As in DatenbankVerbinden, falls back to Connect when ConnectEx leaves IsOpen at
                // 0.
                if (isOpen == 0)
                {
                    addBOManager.Connect();
                    isOpen = addBOManager.IsOpen;
                }

                if (0 < isOpen)
                {
                    MandantenauswahlErstellen(addBOManager);
                    faktoren.OrgId = addBOManager.OrganisationId;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log("Fehler Datenbank_Verbinden_Automatik: ", ex);
            }

            #endregion
        }

        /// <summary>
        /// Convert.ToBoolean treats any nonzero IsOpen as open, which matches the 0 &lt; isOpen
        /// test used when connecting; a closed manager is left untouched.
        /// </summary>
        public void DatenbankTrennen()
        {
            if (Convert.ToBoolean(addBOManager.IsOpen))
            {
                addBOManager.Close();
            }
        }

        /// <summary>
        /// Appends each client whose number lies in 0..9999999 to the selection, all and active
        /// lists and to the short-name map. Nothing is cleared first, so a second call adds the
        /// same clients again. The parameter hides the property of the same name.
        /// </summary>
        public void MandantenauswahlErstellen(Addison.Connect.ABasic.AddBOManager addBOManager)
        {
            foreach (Addison.Connect.ABasic.IAddMandant mandanten in addBOManager.GetMandanten)
            {
                // Example: number 12345 is kept, while -1 and 10000000 are skipped.
                if (mandanten.m_MandantenNr < 0 || mandanten.m_MandantenNr > 9999999)
                    continue;
                else
                {
                    // Trailing blanks are trimmed from the names and IsAktiv is written as its raw
                    // number, e.g. '12345 ; ABC ; Name ; Name2 ; 1'.
                    List_Mandanten_Auswahl.Add(string.Format("{0} ; {1} ; {2} ; {3} ; {4}", mandanten.m_MandantenNr, mandanten.m_Kurzname.TrimEnd(), mandanten.m_Name.TrimEnd(), mandanten.m_Name2.TrimEnd(), mandanten.m_IsAktiv));
                    List_Mandanten_Alle.Add(mandanten.m_MandantenNr);

                    // Only an IsAktiv of exactly 1 counts as active.
                    if (mandanten.m_IsAktiv == 1)
                        List_Mandanten_Aktive.Add(mandanten.m_MandantenNr);

                    // Keyed by the untrimmed short name, unlike the trimmed text above. The first
                    // client with a given short name wins and later ones are skipped, which avoids
                    // the exception Add throws on a duplicate key.
                    if (!Dict_Kanzlei_Mandanten.ContainsKey(mandanten.m_Kurzname))
                        Dict_Kanzlei_Mandanten.Add(mandanten.m_Kurzname, mandanten.m_MandantenNr);
                }
            }
        }


        /// <summary>
        /// Empties only Liste_Wirtschaftsjahre before calling the helper, which receives this
        /// instance; the other year lists keep their earlier contents.
        /// </summary>
        public void WirtschaftsJahreMandant(Faktoren faktoren)
        {
            Liste_Wirtschaftsjahre.Clear();
            new StammMandant().WirtschaftsjahreHolen(this, addBOManager, faktoren);
        }

        /// <summary>
        /// Passes the client id through unchanged and, unlike WirtschaftsJahreMandant, clears no
        /// list first.
        /// </summary>
        public void Clear_ID_WirtschaftsJahreMandant(Faktoren faktoren, int MandantClearID)
        {
            new StammMandant().Get_Wirtschaftsjahre_ClearPerID(this, addBOManager, faktoren, MandantClearID);
        }

        /// <summary>
        /// Each Get_ method builds a new reader on every call, so no reader state carries over
        /// between calls; the reader's list is returned as is.
        /// </summary>
        public List<IDataItem> Get_Mandantenstamm(Faktoren faktoren)
        {
            var dataList = new StammMandant().GetMandantStammdaten(this, addBOManager, faktoren);
            return dataList;
        }

        /// <summary>
        /// The free-field readers get only this instance and faktoren, not the manager.
        /// </summary>
        public List<IDataItem> Get_FreieFelderStamm(Faktoren faktoren)
        {
            var dataList = new FreiefelderStamm().Get_FreieFelder_Stamm(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_FreieFelderMandant(Faktoren faktoren)
        {
            var dataList = new FreieFelderMandant().Get_Mandant_FreieFelder(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Wirtschaftsjahre(Faktoren faktoren)
        {
            var dataList = new Wirtschaftsjahre().GetWirtschatfsjahre(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Zahlungskonditionen(Faktoren faktoren)
        {
            var dataList = new Zahlungskonditionen().GetZahlungsKonditionen(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Steuerschluessel(Faktoren faktoren)
        {
            var dataList = new SteuerSL().GetSteuerschluessel(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Sachkonten(Faktoren faktoren)
        {
            var dataList = new StammSachkonto().GetSachkontenstamm(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Unterkonten(Faktoren faktoren)
        {
            var dataList = new StammUnterkonto().GetUnterkontenstamm(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Debitoren(Faktoren faktoren)
        {
            var dataList = new StammDebitoren().GetDebitoren(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kreditoren(Faktoren faktoren)
        {
            var dataList = new StammKreditoren().GetKreditoren(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kost1_Stamm(Faktoren faktoren)
        {
            var dataList = new StammKost1().GetKostenstellen(this, addBOManager, faktoren);
            return dataList;
        }

        /// <summary>
        /// The Kost1 and Kost2 movement and plan readers take the same three arguments as the
        /// master-data readers above.
        /// </summary>
        public List<IDataItem> Get_Kost1_Bewegung(Faktoren faktoren)
        {
            var dataList = new Kost1Bewegung().Get_Kost1_Bewegung(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kost1_Plan(Faktoren faktoren)
        {
            var dataList = new Kost1Plan().Get_Kost1_Plan(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kost2_Bewegung(Faktoren faktoren)
        {
            var dataList = new Kost2Bewegung().Get_Kost2_Bewegung(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kost2_Plan(Faktoren faktoren)
        {
            var dataList = new Kost2Plan().Get_Kost2_Plan(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kost2_Stamm(Faktoren faktoren)
        {
            var dataList = new StammKost2().GetKostentraeger(this, addBOManager, faktoren);
            return dataList;
        }

        /// <summary>
        /// The payroll readers follow the same pattern: a new reader, this instance, the shared
        /// manager and faktoren.
        /// </summary>
        public List<IDataItem> Get_Lohn_Personalstamm(Faktoren faktoren)
        {
            var dataList = new StammPersonal().GetPersonalStamm(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Lohn_Bewegungen(Faktoren faktoren)
        {
            var dataList = new LohnBewegungenTko().Get_Lohn_LohnBewegungen(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Lohn_Lohnkonten(Faktoren faktoren)
        {
            var dataList = new LohnKonten().Get_PersonalStamm_Lohnkonto(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Lohn_KrankenKassen(Faktoren faktoren)
        {
            var dataList = new LohnKrankenkassen().Get_Lohn_Krankenkassen(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Lohn_LohnArten(Faktoren faktoren)
        {
            var dataList = new LohnLohnarten().Get_Lohn_Lohnarten(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Lohn_LohnStatus(Faktoren faktoren)
        {
            var dataList = new LohnStatus().Get_LohnStatus(this, addBOManager, faktoren);
            return dataList;
        }

        /// <summary>
        /// The three account-sheet readers are separate classes that share the method name
        /// GetKontenblatt.
        /// </summary>
        public List<IDataItem> Get_Konten_Debitoren(Faktoren faktoren)
        {
            var dataList = new KontenblattDebitoren().GetKontenblatt(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Konten_Kreditoren(Faktoren faktoren)
        {
            var dataList = new KontenblattKreditoren().GetKontenblatt(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Konten_Sachkonten(Faktoren faktoren)
        {
            var dataList = new KontenblattSachkonten().GetKontenblatt(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_SaldenlisteSachkonten(Faktoren faktoren)
        {
            var dataList = new SaldenSachkonten().GetSaldenSachkonten(this, addBOManager, faktoren);
            return dataList;
        }

        /// <summary>
        /// The debtor and creditor balance readers both expose GetSalden, while the general-ledger
        /// one has its own method name.
        /// </summary>
        public List<IDataItem> Get_SaldenlisteDebitoren(Faktoren faktoren)
        {
            var dataList = new SaldenDebitoren().GetSalden(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_SaldenlisteKreditoren(Faktoren faktoren)
        {
            var dataList = new SaldenKreditoren().GetSalden(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Op_Debitoren(Faktoren faktoren)
        {
            var dataList = new OffenePostenDebitoren().GetOffenePostenDebitoren(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Op_Kreditoren(Faktoren faktoren)
        {
            var dataList = new OffenePostenKreditoren().GetOffenePostenKreditoren(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Ausgezifferte_Debitoren(Faktoren faktoren)
        {
            var dataList = new AusgezifferteDebitoren().GetAusgeziffertePostenDebitoren(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Ausgezifferte_Kreditoren(Faktoren faktoren)
        {
            var dataList = new AusgezifferteKreditoren().GetAusgeziffertePostenKreditoren(this, addBOManager, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Report_Bilanz(Faktoren faktoren)
        {
            var dataList = new Report_Bilanz().Get_Bilanz(this, addBOManager, faktoren);
            return dataList;
        }

        /// <summary>
        /// From here to the end, the Kanzlei readers and Get_Tax_Elster receive no manager, only
        /// this instance and faktoren.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Mitarbeiter(Faktoren faktoren)
        {
            var dataList = new KanzleiMitarbeiter().Get_Kanzlei_Mitarbeiter(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kanzlei_Leistungen(Faktoren faktoren)
        {
            var dataList = new KanzleiLeistungen().Get_Kanzlei_Leistungen(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kanzlei_Rechnungspositionen(Faktoren faktoren)
        {
            var dataList = new KanzleiRechPos().Get_Kanzlei_RechPos(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kanzlei_Vorgaenge(Faktoren faktoren)
        {
            var dataList = new KanzleiVorgang().Get_Kanzlei_Vorgang(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Kanzlei_Rab(Faktoren faktoren)
        {
            var dataList = new KanzleiRab().Get_Kanzlei_Rechnungsausgangsbuch(this, faktoren);
            return dataList;
        }

        public List<IDataItem> Get_Tax_Elster(Faktoren faktoren)
        {
            var dataList = new TaxElster().Get_Tax_Elster(this, faktoren);
            return dataList;
        }

    }
}
