// Stand-in for the ADDISON host's COM library addisonbasics (Addison.Connect.ABasic and
// Addison.Connect.ATools) as far as the DataCube (DataCube.ZalvoVo, DataCube.Parameter) calls
// it: the business-object manager with its clients, the licence helper (every feature answers
// "not licensed") and the destination manager (install paths). Clients and users come from the
// ADDISON stand-in's data file (ConnectDataCubeDaten.cs).
using System;
using System.Collections.Generic;
using System.Linq;
using Addison.Connect;

namespace Addison.Connect.ABasic
{
    /// <summary>Session manager; holds the clients of the organisation.</summary>
    public class AddBOManager
    {
        public static List<IAddMandant> Mandanten { get; } = new List<IAddMandant>();
        public static string Organisation { get; set; } = "ADDISON";

        public AddBOManager()
        {
            ConnectDaten.Aktualisieren();
        }

        public int IsOpen { get; private set; }
        public string OrganisationId => IsOpen != 0 ? Organisation : string.Empty;
        public string DefaultSection { get; private set; }
        public string DefaultFolder { get; private set; }

        public void ConnectEx(string user, string password)
        {
            ConnectDaten.Aktualisieren();
            IsOpen = ConnectDaten.Benutzer.Any(b => string.Equals(b.Name, user, StringComparison.OrdinalIgnoreCase) && b.Passwort == password) ? 1 : 0;
        }

        public void Connect()
        {
            // without credentials: the signed-in operating system user
            ConnectDaten.Aktualisieren();
            IsOpen = ConnectDaten.Benutzer.Any(b => string.Equals(b.Name, Environment.UserName, StringComparison.OrdinalIgnoreCase)) ? 1 : 0;
        }

        public void SetDefaultDB(string section, string folder)
        {
            DefaultSection = section;
            DefaultFolder = folder;
        }

        public void Close() { IsOpen = 0; }

        public IEnumerable<IAddMandant> GetMandanten => Mandanten;

        public IAddMandant this[int mandantenNr] => Mandanten.FirstOrDefault(m => m.m_MandantenNr == mandantenNr);
    }

    /// <summary>Project of one client (Fibu or Lohn).</summary>
    public class AddProject
    {
        public int MandantenNr { get; set; }
    }

    public class AddAdresse
    {
        public string m_Name1 { get; set; } = string.Empty;
        public string m_Name2 { get; set; } = string.Empty;
        public string m_Vorname { get; set; } = string.Empty;
        public string m_Kurzname { get; set; } = string.Empty;
        public string m_Strasse { get; set; } = string.Empty;
        public string m_PLZ { get; set; } = string.Empty;
        public string m_Ort { get; set; } = string.Empty;
        public string m_Staat { get; set; } = string.Empty;
        public string m_Email { get; set; } = string.Empty;
        public string m_URL { get; set; } = string.Empty;
        public string m_Tel1 { get; set; } = string.Empty;
        public string m_Tel2 { get; set; } = string.Empty;
        public string m_Mobil { get; set; } = string.Empty;
        public string m_Fax { get; set; } = string.Empty;
        public string m_Postfach { get; set; } = string.Empty;
        public string m_PLZPostfach { get; set; } = string.Empty;
        public string m_PLZGrossempf { get; set; } = string.Empty;
        public string m_FAnr { get; set; } = string.Empty;
        public DateTime m_Geburtsdatum { get; set; }
    }

    public class AddAnsprPartner
    {
        public string m_Name { get; set; } = string.Empty;
        public string m_Vorname { get; set; } = string.Empty;
    }

    public class AddAnsprPartnerFachbereich
    {
        public AddAnsprPartner m_pHauptAnsprechPartner { get; set; }
        public AddAnsprPartner m_pSonstigeAnsprechPartner { get; set; }
        public AddAnsprPartner m_pSTBAnsprechPartner { get; set; }
        public AddAnsprPartner m_pPrivStAnsprechPartner { get; set; }
        public AddAnsprPartner m_pLohnAnsprechPartner { get; set; }
        public AddAnsprPartner m_pFibuAnsprechPartner { get; set; }
        public AddAnsprPartner m_pBilanzAnsprechPartner { get; set; }
        public AddAnsprPartner m_pBSTAnsprechPartner { get; set; }
    }

    /// <summary>One client of the organisation.</summary>
    public class IAddMandant
    {
        public int m_MandantenNr { get; set; }
        public string m_Name { get; set; } = string.Empty;
        public string m_Name2 { get; set; } = string.Empty;
        public string m_Kurzname { get; set; } = string.Empty;
        public int m_IsAktiv { get; set; } = 1;
        public string MandantId { get; set; } = string.Empty;
        public int IsTypFirma { get; set; }
        public int IsTypPrivat { get; set; }
        public int IsTypPrivatFirma { get; set; }
        public DateTime m_MandatBeginnAm { get; set; }
        public DateTime m_MandatEndetAm { get; set; }
        public string m_Unternehmensgegenstand { get; set; } = string.Empty;
        public string m_Steuernummer { get; set; } = string.Empty;
        public AddAdresse m_pFirmenMandant { get; set; } = new AddAdresse();
        public AddAdresse m_pPrivatMandant { get; set; } = new AddAdresse();
        public AddAdresse m_pFinanzamt { get; set; } = new AddAdresse();
        public AddAnsprPartnerFachbereich m_pAnsprPartnerFachbereich { get; set; } = new AddAnsprPartnerFachbereich();
        public Dictionary<string, string> Felder { get; } = new Dictionary<string, string>();

        public AddProject GetFibuProject => new AddProject { MandantenNr = m_MandantenNr };
        public AddProject GetLohnProject => new AddProject { MandantenNr = m_MandantenNr };

        public string this[string feld] => Felder.TryGetValue(feld, out string wert) ? wert : string.Empty;
    }
}

namespace Addison.Connect.ATools
{
    public enum LIZFEATURES
    {
        lizKanzlei,
        lizDataCubeFibu,
        lizDataCubeLohn,
        lizDataCubeLohnSME,
        lizDataCubeControlling,
        lizDataCubeProtokoll,
        lizDataCubeKanzlei,
        lizDataCubeKomplett,
        lizDataCubeJET
    }

    /// <summary>Licence query: the stand-in licenses nothing.</summary>
    public class AddLizenzHelper
    {
        public int this[LIZFEATURES feature] => 0;
    }
}

namespace Addison.Connect.ATools
{
    /// <summary>Install paths of the host: "datapath", "serverpath", "accesspath", "zmisdata".</summary>
    public class AddDestinationManager
    {
        public static System.Collections.Generic.Dictionary<string, string> Pfade { get; } = new System.Collections.Generic.Dictionary<string, string>(System.StringComparer.OrdinalIgnoreCase);

        public string this[string name] => Pfade.TryGetValue(name, out string pfad) ? pfad : string.Empty;
    }
}
