using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Klasse zur Verbindung und Auslesen aller Daten der ausgewählten Datenbank
    /// </summary>
    public class Steuerung
    {
        /// <summary>
        /// Startpunkt hier alles auslesen
        /// </summary>
        /// <param name="parameter"></param>
        public void DatenbankVerbinden(Parameter parameter)
        {

            // Any failure while connecting is shown to the user here; the client lists then stay
            // empty.
            try
            {
                int iRet = 0;
                // Logs in with the configured credentials first; IsOpen reads 0 when that did not
                // open the database.
                addBOManager.ConnectEx(parameter.AddisonUser, parameter.AddisonPassword);
                iRet = addBOManager.IsOpen;
                // When the credential login leaves the database closed, the parameterless Connect
                // is tried as a second attempt.
                if (iRet == 0)
                {
                    addBOManager.Connect();
                    iRet = addBOManager.IsOpen;
                }
                // Clients are only listed once one of the two connect attempts left IsOpen above
                // zero.
                if (0 < iRet)
                {
                    // Passes the shared manager field, so the client list comes from this same
                    // connection.
                    MandantenauswahlErstellen(this.addBOManager);
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Addison Connect", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Manual connection test for the settings dialog; it reports the result in message boxes
        /// instead of filling any lists.
        /// </summary>
        public void Datenbank_Test_Verbinden(string User, string password)
        {
            try
            {
                int iRet = 0;
                // Closes any open session first so the test really logs in with the credentials
                // typed in, not an earlier connection.
                addBOManager.Close();
                addBOManager.ConnectEx(User, password);
                iRet = addBOManager.IsOpen;
                if (iRet == 0)
                {
                    // The failure message is shown before the parameterless Connect fallback runs;
                    // the fallback is not followed by a success message.
                    MessageBox.Show("Verbindung fehlgeschlagen", "Addison Connect", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    this.addBOManager.Connect();
                    iRet = this.addBOManager.IsOpen;
                }
                else if (0 < iRet)
                {
                    MessageBox.Show("Verbindung erfolgreich", "Addison Connect", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

            }
            catch (Exception ex)
            {
                // Like DatenbankVerbinden, this test path shows the exception text to the user.
                MessageBox.Show(ex.Message);
            }
        }
        /// <summary>
        /// Filled through Faktoren.GetSkipKonten when account sheets or balance lists are to be
        /// skipped.
        /// </summary>
        public Dictionary<string, int> dictSkipkonten = new Dictionary<string, int>();
        public Dictionary<int, string> dictPfadangaben = new Dictionary<int, string>();
        public List<Helpers.Exceptions> Exceptions = new List<Helpers.Exceptions>();


        /// <summary>
        /// Entries have the form "number | short name", for example "10050 | Mustermann";
        /// List_Mandanten_Automatik_Alle keeps the bare numbers at the same index.
        /// </summary>
        public List<string> ListMandantenauswahl = new List<string>();
        public List<int> List_Mandanten_Automatik_Alle = new List<int>();
        public List<Addison.Connect.AFibu.RwFibuWJ> Liste_wirtschaftsjahre = new List<Addison.Connect.AFibu.RwFibuWJ>();
        public List<string> Liste_wirtschaftsjahreString = new List<string>();
        /// <summary>
        /// Single connection shared by every reader below; each Get method hands it on to the class
        /// that reads from it.
        /// </summary>
        Addison.Connect.ABasic.AddBOManager addBOManager = new Addison.Connect.ABasic.AddBOManager();
        /// <summary>
        /// Gibt alle Mandanten aus Addison aus
        /// </summary>
        /// <param name="addBOManager"></param>
        public void MandantenauswahlErstellen(Addison.Connect.ABasic.AddBOManager addBOManager)
        {
            foreach (Addison.Connect.ABasic.IAddMandant mandant in addBOManager.GetMandanten)
            {

                string Kuerzbezeichnung = string.Empty;
                Kuerzbezeichnung = mandant.m_Kurzname;
                // Falls back to the full name when no short name is set, so the selection entry is
                // never left blank after the separator.
                if (string.IsNullOrEmpty(Kuerzbezeichnung))
                {
                    Kuerzbezeichnung = mandant.m_Name;
                }

                this.ListMandantenauswahl.Add(string.Format("{0} | {1}", mandant.m_MandantenNr, Kuerzbezeichnung));
                List_Mandanten_Automatik_Alle.Add(mandant.m_MandantenNr);
            }
        }

        /// <summary>
        /// Trennt die Datenbankverbindung
        /// </summary>
        public void DatenbankTrennen()
        {
            // IsOpen is an int; any nonzero value counts as open here, and Close is only called
            // then.
            if (Convert.ToBoolean(addBOManager.IsOpen))
            {
                addBOManager.Close();
            }
        }

        /// <summary>
        /// Sammlung aller Programmparameter
        /// </summary>
        /// <param name="parameter"></param>
        public void Get_Parameter(Parameter parameter, string Path_Export_Standard, string Start_Art)
        {
            parameter.Get_Lizenz();
            parameter.Get_Einstellungen(Start_Art);
            parameter.Get_AutomatikMandanten(Start_Art);
            parameter.Get_Pfadangaben(this, Path_Export_Standard, Start_Art);
        }

        /// <summary>
        /// Gibt alle Wirtschaftsjahre des Mandant aus
        /// </summary>
        /// <param name="faktoren"></param>
        public void WirtschaftsJahreMandant(Faktoren faktoren)
        {
            // Both fiscal-year lists are cleared before they are refilled, so that switching to
            // another client does not leave the years of the previous one behind.
            AddMandant addMandant = new AddMandant();
            Liste_wirtschaftsjahreString.Clear();
            Liste_wirtschaftsjahre.Clear();
            addMandant.WirtschaftsjahreHolen(this, this.addBOManager, faktoren);
        }

        /// <summary>
        /// Read Mandant
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetMandantenstamm(Faktoren faktoren)
        {

            AddMandant addMandant = new AddMandant();
            List<IDataItem> mandanten = addMandant.GetMandantStammdaten(this, this.addBOManager, faktoren);
            // Skip accounts are only loaded when one of the two skip options is checked; otherwise
            // dictSkipkonten keeps whatever it held.
            if (faktoren.ChkSkipKontenblaetter || faktoren.ChkSkipSaldenlisten)
            {
                faktoren.GetSkipKonten(this, faktoren);
            }

            return mandanten;
        }

        public List<IDataItem> Get_Wirtschaftsjahre(Faktoren faktoren)
        {

            Wirtschaftsjahre wirtschaftsjahre = new Wirtschaftsjahre();
            List<IDataItem> wirtschaftsJahreListe = wirtschaftsjahre.GetWirtschatfsjahre(this, this.addBOManager, faktoren);

            return wirtschaftsJahreListe;
        }

        /// <summary>
        /// Read Debitores
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetDebitoren(Faktoren faktoren)
        {

            AddPersonenkonto addPersonenkonto = new AddPersonenkonto();
            List<IDataItem> debitoren = addPersonenkonto.GetDebitoren(this, this.addBOManager, faktoren);

            return debitoren;
        }

        /// <summary>
        /// Read Cretidores
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetKreditoren(Faktoren faktoren)
        {

            AddKreditoren addKreditoren = new AddKreditoren();
            List<IDataItem> kreditoren = addKreditoren.GetKreditoren(this, this.addBOManager, faktoren);

            return kreditoren;
        }

        /// <summary>
        /// Read Sachkonten
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetSachkonten(Faktoren faktoren)
        {

            AddSachkonto sachkonten = new AddSachkonto();
            List<IDataItem> sachkontoListe = sachkonten.GetSachkontenstamm(this, this.addBOManager, faktoren);

            return sachkontoListe;
        }
        public List<IDataItem> GetUnterkonten(Faktoren faktoren)
        {

            AddUnterkonto unterkonten = new AddUnterkonto();
            List<IDataItem> unterkontoliste = unterkonten.GetUnterkontenstamm(this, this.addBOManager, faktoren);

            return unterkontoliste;
        }

        /// <summary>
        /// Read Zahlungskonditionen
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetZahlungsKonditionen(Faktoren faktoren)
        {

            ZahlungsKonditionen zahlungsKond = new ZahlungsKonditionen();
            List<IDataItem> zahlungsKondListe = zahlungsKond.GetZahlungsKonditionen(this, this.addBOManager, faktoren);

            return zahlungsKondListe;
        }

        /// <summary>
        /// Read Steuerschluessel
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetSteuerSchluessel(Faktoren faktoren)
        {

            SteuerSL steuerschluessel = new SteuerSL();
            List<IDataItem> steuerschluesselListe = steuerschluessel.GetSteuerschluessel(this, this.addBOManager, faktoren);

            return steuerschluesselListe;
        }

        /// <summary>
        /// Read KontenblattDebitoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetKontenblattDebitoren(Faktoren faktoren)
        {

            AddKontenDebitoren kontenDebitoren = new AddKontenDebitoren();
            List<IDataItem> kontenDebitorenListe = kontenDebitoren.GetKontenblattDebitoren(this, this.addBOManager, faktoren);

            return kontenDebitorenListe;
        }

        /// <summary>
        /// Read KontenblattKreditoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetKontenblattKreditoren(Faktoren faktoren)
        {

            AddKontenKreditoren kontenKreditoren = new AddKontenKreditoren();
            List<IDataItem> kontenKreditorenListe = kontenKreditoren.GetKontenblattKreditoren(this, this.addBOManager, faktoren);

            return kontenKreditorenListe;
        }

        /// <summary>
        /// Read KontenblattSachkonten
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetKontenblattSachkonten(Faktoren faktoren)
        {

            AddKontenSachkonten kontenSachkonten = new AddKontenSachkonten();
            List<IDataItem> kontenSachkontenListe = kontenSachkonten.GetKontenblattSachkonten(this, this.addBOManager, faktoren);

            return kontenSachkontenListe;
        }

        /// <summary>
        /// Read SaldenDebitoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetSaldenDebitoren(Faktoren faktoren)
        {

            AddSaldoDebitoren saldenDebitoren = new AddSaldoDebitoren();
            List<IDataItem> saldenDebitorenListe = saldenDebitoren.GetSaldenDebitoren(this, this.addBOManager, faktoren);

            return saldenDebitorenListe;
        }

        /// <summary>
        /// Read SaldenKreditoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetSaldenKreditoren(Faktoren faktoren)
        {

            AddSaldoKreditoren saldenKreditoren = new AddSaldoKreditoren();
            List<IDataItem> saldenKreditorenListe = saldenKreditoren.GetSaldenKreditoren(this, this.addBOManager, faktoren);

            return saldenKreditorenListe;
        }

        /// <summary>
        /// Read SaldenSachkoten
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetSaldenSachkonten(Faktoren faktoren)
        {

            AddSaldoSachkonten saldenSachkonten = new AddSaldoSachkonten();
            List<IDataItem> saldenSachkontenListe = saldenSachkonten.GetSaldenSachkonten(this, this.addBOManager, faktoren);

            return saldenSachkontenListe;
        }

        /// <summary>
        /// Read OffenePosten Debitoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetOffenePostenDebitoren(Faktoren faktoren)
        {

            AddOffenerPostenDebitoren opdebitoren = new AddOffenerPostenDebitoren();
            List<IDataItem> offeneposten = opdebitoren.GetOffenePostenDebitoren(this, this.addBOManager, faktoren);

            return offeneposten;
        }

        /// <summary>
        /// Read OffenePosten Kreditoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetOffenePostenKreditoren(Faktoren faktoren)
        {

            AddOffenerPostenKreditoren opkreditoren = new AddOffenerPostenKreditoren();
            List<IDataItem> offeneposten = opkreditoren.GetOffenePostenKreditoren(this, this.addBOManager, faktoren);

            return offeneposten;
        }

        /// <summary>
        /// Read Ausgeziffertedebitoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetAusgeziffertePostenDebitoren(Faktoren faktoren)
        {

            AddAusgeziffertDebitoren ausgedebitoren = new AddAusgeziffertDebitoren();
            List<IDataItem> ausgeposten = ausgedebitoren.GetAusgeziffertePostenDebitoren(this, this.addBOManager, faktoren);

            return ausgeposten;
        }

        /// <summary>
        /// Read Ausgezifferte Kreditoren
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetAusgeziffertePostenKreditoren(Faktoren faktoren)
        {

            AddAusgeziffertKreditoren ausgekreditoren = new AddAusgeziffertKreditoren();
            List<IDataItem> ausgeposten = ausgekreditoren.GetAusgeziffertePostenKreditoren(this, this.addBOManager, faktoren);

            return ausgeposten;
        }

        /// <summary>
        /// Read Kostenstellen
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetKostenstellen(Faktoren faktoren)
        {

            AddKostenstellen kostenstellen = new AddKostenstellen();
            List<IDataItem> kostenstellenListe = kostenstellen.GetKostenstellen(this, this.addBOManager, faktoren);

            return kostenstellenListe;
        }

        /// <summary>
        /// Read Kostentraeger
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetKostentraeger(Faktoren faktoren)
        {

            AddKostentraeger kostentraeger = new AddKostentraeger();
            List<IDataItem> kostentraegerListe = kostentraeger.GetKostentraeger(this, this.addBOManager, faktoren);

            return kostentraegerListe;
        }

        /// <summary>
        /// Personalstamm
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetPersonalstamm(Faktoren faktoren)
        {
            AddPersonalstamm personallist = new AddPersonalstamm();
            List<IDataItem> personaldata = personallist.GetPersonalStamm(this, this.addBOManager, faktoren);

            return personaldata;
        }

        /// <summary>
        /// Individueller Export der SEPA-Mandate
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> getSEPAMandate(Faktoren faktoren)
        {
            IndvADD5010264_SepaMandate indvADD5010264_SepaMandate = new IndvADD5010264_SepaMandate();
            List<IDataItem> sepamandate = indvADD5010264_SepaMandate.GetSEPAMandate(this, this.addBOManager, faktoren);
            return sepamandate;
        }
        /// <summary>
        /// Individueller Export der Personalstämme
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> getPersonalstamm1721994(Faktoren faktoren, Parameter parameter)
        {
            IndvADD1721994_Personalstaemme_ELO personalstaemmeELO = new IndvADD1721994_Personalstaemme_ELO();
            List<IDataItem> personalstaemme = personalstaemmeELO.GetPersonalstaemme(this, this.addBOManager, faktoren, parameter);
            return personalstaemme;
        }
#if INDV_IMMOPAC
        // IndvADD2220402_Immopac and IndvADD2741427_ChromeRiver are not in the repository (only their item types are); nothing calls these two.
        public void Get_Indv_2220402_Immopac(Faktoren faktoren, Parameter parameter)
        {
            IndvADD2220402_Immopac indvADD2220402_Immopac = new IndvADD2220402_Immopac();
            indvADD2220402_Immopac.Get_Immopac_Auswertungen(this, this.addBOManager, faktoren, parameter);
        }
#endif
        public void Get_Indv_2513575_Choice(Faktoren faktoren, Parameter parameter)
        {
            IndvADD2513575_Choice indvADD2513575_Choice = new IndvADD2513575_Choice();
            indvADD2513575_Choice.Get_Choice_Auswertungen(this, this.addBOManager, faktoren, parameter);
        }
#if INDV_CHROMERIVER
        public void Get_Indv_2741427_ChromeRiver(Faktoren faktoren, Parameter parameter)
        {
            IndvADD2741427_ChromeRiver indvADD2741427_ChromeRiver = new IndvADD2741427_ChromeRiver();
            indvADD2741427_ChromeRiver.Get_ChromeRiver_Auswertungen(this, this.addBOManager, faktoren, parameter);
        }
#endif

    }
}
