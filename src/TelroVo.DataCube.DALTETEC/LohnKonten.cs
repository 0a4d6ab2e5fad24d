/*
 * Loads payroll account exports into SQL Server one record at a time. Get_Lohnkonten finds each
 * matching export under the configured folder and reads the file's first row as a map from header
 * to column index. Each later row is mapped through that map into a new LohnKonten, and identity
 * fields are filled from the settings. Records whose payroll year lies outside the configured
 * range are dropped. The rest collect in a list that goes to BulkinsertDALTETEC whenever it grows
 * past the batch size, and again after each file. Every public property becomes a column, so
 * adding a property adds a column the destination table must have.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.DALTETEC
{
  /// <summary>
  /// Holds one payroll account row. Only the properties assigned in Get_Lohnkonten are filled from
  /// the file, and all others keep their defaults.
  /// </summary>
  public class LohnKonten : IDataDALTETEC
  {
    /// <summary>
    /// Maps each column header of the export to its index in the row. It is rebuilt at the start of
    /// every Get_Lohnkonten call.
    /// </summary>
    private Dictionary<string, int> Dict
    {
      get;
      set;
    }

    /// <summary>
    /// Filled from the "Mandant" column, and a data row only becomes a record when that column
    /// exists. This row value, not the configured MandantNummer, goes into PersId. Get_Lohnkonten
    /// can use the private setters on the new instances because it runs inside this class.
    /// </summary>
    public int Mandant { get; private set; }

    /// <summary>
    /// Parsed as a long. An unparsable value leaves 0, which then shows up in PersId and Nr_Name,
    /// for example "Org_12_0".
    /// </summary>
    public long PersNummer { get; private set; }

    public string Geschlecht { get; private set; } = string.Empty;

    /// <summary>
    /// Taken from the "Name" column with only the double quotes removed, and reused at the end of
    /// the row mapping for Nr_Name.
    /// </summary>
    public string Name { get; private set; } = string.Empty;

    public string Vorname { get; private set; } = string.Empty;

    public string Personengruppe { get; private set; } = string.Empty;

    /// <summary>
    /// After loading, this holds at most two characters, and the same cut applies to RVSchl, AVSchl
    /// and PVSchl. An empty field stays empty, since a length of 0 skips the cut.
    /// </summary>
    public string KVSchl { get; private set; } = string.Empty;

    public string RVSchl { get; private set; } = string.Empty;

    public string AVSchl { get; private set; } = string.Empty;

    public string PVSchl { get; private set; } = string.Empty;

    /// <summary>
    /// Parsed from "AbrGruppe" as a whole number. A value with a decimal part, such as "3,0", fails
    /// to parse and leaves 0.
    /// </summary>
    public int AbrGruppe { get; private set; }

    /// <summary>
    /// 30.12.1899 marks a month that was never read. It stays in place when the AbrMonat column is
    /// missing or malformed.
    /// </summary>
    public DateTime AbrMonat { get; private set; } = new DateTime(1899, 12, 30);

    /// <summary>
    /// This derived value is written to the table as its own column. A row read with "202403" gives
    /// 2024, and the unread placeholder gives 1899.
    /// </summary>
    public int AbrMonat_Year
    {
      get { return Convert.ToInt32(AbrMonat.Year); }
    }

    /// <summary>
    /// This gives 3 for "202403" and 12 for the placeholder.
    /// </summary>
    public int AbrMonat_Month
    {
      get { return Convert.ToInt32(AbrMonat.Month); }
    }

    public string AbrStatusTxt { get; private set; } = string.Empty;

    public string AbrTyp { get; private set; } = string.Empty;

    public string AbrUser { get; private set; } = string.Empty;

    /// <summary>
    /// This keeps the same 30.12.1899 placeholder. It is never set from the file.
    /// </summary>
    public DateTime AbrZeitpunkt { get; private set; } = new DateTime(1899, 12, 30);

    /// <summary>
    /// Read from the placeholder, this gives 1899, and the month and day properties below give 12
    /// and 30.
    /// </summary>
    public int AbrZeitpunkt_Year
    {
      get { return Convert.ToInt32(AbrZeitpunkt.Year); }
    }

    public int AbrZeitpunkt_Month
    {
      get { return Convert.ToInt32(AbrZeitpunkt.Month); }
    }

    public int AbrZeitpunkt_Day
    {
      get { return Convert.ToInt32(AbrZeitpunkt.Day); }
    }

    public double DirektzusageBeitragPensionAG { get; private set; }

    public double DirektzusageBeitragPensionAN { get; private set; }

    public double DLS_Abr_Jahr { get; private set; }

    public double DLS_Abr_Mon { get; private set; }

    public double DLS_Abr_Zahl { get; private set; }

    public double DLS_Anm_Jahr { get; private set; }

    public string DLS_Anm_Ztr { get; private set; } = string.Empty;

    public long DLS_Pers_Nr { get; private set; }

    public int DLS_Pers_Version { get; private set; }

    public double Einmalbezug { get; private set; }

    public double LJ_Abschlag { get; private set; }

    public double LJ_Gesamtbrutto { get; private set; }

    public double LJ_Kindergeld { get; private set; }

    public double LJ_Kirchensteuer { get; private set; }
    public double LJ_Kirchensteuer_ohnePauschal { get; private set; }

    public double LJ_Lohnsteuer { get; private set; }

    public double LJ_Lohnsteuer_ohnePauschal { get; private set; }

    public double LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer { get; private set; }

    public double LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto { get; private set; }

    public double LJ_Pauschalsteuer_Kirchensteuer { get; private set; }

    public double LJ_Pauschalsteuer_Lohnsteuer { get; private set; }

    public double LJ_Pauschalsteuer_Solidarzuschlag { get; private set; }

    public double LJ_Pauschalsteuer_Steuerbrutto { get; private set; }

    public double LJ_Rentenversicherung_Brutto { get; private set; }

    public double LJ_Solidarzuschlag { get; private set; }

    public double LJ_Solidarzuschlag_ohnePauschal { get; private set; }

    public double LJ_Sozialversicherung_Beitrag_Arbeitgeber { get; private set; }

    public double LJ_Sozialversicherung_Beitrag_Arbeitnehmer { get; private set; }

    public double LJ_Steuerbrutto { get; private set; }

    public double LJ_Steuerbrutto_ohnePauschal { get; private set; }

    public double LJ_Ueberzahlung { get; private set; }

    public double LJ_VWL { get; private set; }

    public double LJ_ZahlbetraegeAusRueckrechnungen { get; private set; }

    public double LJ_Zahlbetrag { get; private set; }

    public double LK_Anz_U { get; private set; }

    public double LK_Ausz_Betr { get; private set; }

    public double LK_AV_AN { get; private set; }

    public double LK_AV_AG_D { get; private set; }

    public double LK_BMG_Kammer_HB { get; private set; }

    public double LK_BMG_Kammer_SL { get; private set; }

    public double LK_BMG_Knapp { get; private set; }

    public double LK_BMG_p_St { get; private set; }

    public double LK_BMG_p_St37b { get; private set; }

    public double LK_BMG_VERSFB { get; private set; }

    public double LK_eb_AL_Ent { get; private set; }

    public double LK_gKV_AG { get; private set; }

    public double LK_gPV_AG { get; private set; }

    public double LK_Kammer_HB { get; private set; }

    public double LK_Kammer_SL { get; private set; }

    public double LK_KiGe { get; private set; }

    public double LK_KiSt_AN { get; private set; }

    public double LK_KiSt_AN_eb_Bez { get; private set; }

    public double LK_KiSt_EG { get; private set; }

    public double LK_KiSt_EG_eb_Bez { get; private set; }

    public double LK_KV_AN { get; private set; }

    public double LK_KV_PV_AG { get; private set; }

    public double LK_LoEL { get; private set; }

    public double LK_LoEL_KUG { get; private set; }

    public double LK_LSt_eb_Bez { get; private set; }

    public double LK_LSt_nach_JA { get; private set; }

    public double LK_LSt_vor_JA { get; private set; }

    public double LK_neb_AL_Ent { get; private set; }

    public double LK_p_AGL_FWA { get; private set; }

    public double LK_P_KiSt { get; private set; }

    public double LK_P_LSt { get; private set; }

    public double LK_P_LSt_37b { get; private set; }

    public double LK_P_LSt_Knapp { get; private set; }

    public double LK_P_SolZ { get; private set; }

    public double LK_pKV_AG { get; private set; }

    public double LK_priv_KV_PV { get; private set; }

    public double LK_PV_AN { get; private set; }

    public double LK_RV_AG_bst { get; private set; }

    public double LK_RV_AG_ges { get; private set; }

    public double LK_RV_AN_bst { get; private set; }

    public double LK_RV_AN_ges { get; private set; }

    public double LK_SolZ { get; private set; }

    public double LK_Solz_eb_Bez { get; private set; }

    public double LK_St_Brutto { get; private set; }

    public double LK_St_Tage { get; private set; }

    public double LK_Sterb_Kap_Abf_NzVB { get; private set; }

    public double LK_stfr_AGL_dHH { get; private set; }

    public double LK_stfr_AGL_FWA { get; private set; }

    public double LK_stfr_AL_ATE { get; private set; }

    public double LK_stfr_AL_DBA { get; private set; }

    public double LK_stfr_VerpflZ_AuswT { get; private set; }

    public double LK_SV_AN { get; private set; }

    public double LK_Vers_Bez { get; private set; }

    public double LK_Vers_Bez_stbeg_mKj { get; private set; }

    public double WoechAz { get; private set; }

    public double WoechStd { get; private set; }

    public double PensionsfondsBeitragPensionAG { get; private set; }

    public double PensionsfondsBeitragPensionAN { get; private set; }

    public double PensionskasseBeitragPensionAG { get; private set; }

    public double PensionskasseBeitragPensionAN { get; private set; }

    public double PensionskasseDVBeitragPensionAG { get; private set; }

    public double PensionskasseDVBeitragPensionAN { get; private set; }

    public double UnterstuetzungBeitragPensionAG { get; private set; }

    public double UnterstuetzungBeitragPensionAN { get; private set; }

    public double StfrBezug { get; private set; }

    public double PDWPrivNutzung { get; private set; }

    public double PDWFahrtZurArbeit { get; private set; }

    public double PDWPauschalAG { get; private set; }

    public double PDWPauschalAN { get; private set; }

    public double KVLFDAN { get; private set; }

    public double KVLFDAG { get; private set; }

    public double KVFrwZuschuss { get; private set; }

    public double KVFrwZuschussZusatz { get; private set; }

    public double RVLFDAN { get; private set; }

    public double RVLFDAG { get; private set; }

    public double RVAGZuschuss { get; private set; }

    public double AVLFDAN { get; private set; }

    public double AVLFDAG { get; private set; }

    public double PVLFDAN { get; private set; }

    public double PVLFDAG { get; private set; }

    public double PVFrwZuschuss { get; private set; }

    public double KVLFDANZusatz { get; private set; }

    public double KVLFDAGZusatz { get; private set; }

    public double SVPolnBrutto { get; private set; }

    public double SVPolnAN { get; private set; }

    public double SVPolnAG { get; private set; }

    public double Umlage1Lfd { get; private set; }

    public double Umlage2Lfd { get; private set; }

    public double Umlage3Lfd { get; private set; }

    public double UmlageIG { get; private set; }

    public double WinterBauUml { get; private set; }

    public double WinterBauUmlAN_AG { get; private set; }

    public double AzubiUml { get; private set; }

    public double InsolUml { get; private set; }

    public double ZVKRegelumlageAG { get; private set; }

    public double ZVKSonderumlageAG { get; private set; }

    public double ZVKZusatzuml { get; private set; }

    public double ErstattLfzg { get; private set; }

    public double ErstattLfzArbEntg { get; private set; }

    public double ErstattLfzArbSVAnt { get; private set; }

    public double ErstattLfzMutter { get; private set; }

    public double ErstattLfzBeschVerbEntg { get; private set; }

    public double ErstattLfzBeschVerbSVAnt { get; private set; }

    public double ErstattungKugSKug { get; private set; }

    public double ErstattungBau { get; private set; }

    public double StfrFahrgeld { get; private set; }

    public double ZusatzrenteBauBeitragPensionAG { get; private set; }

    public double ZVK1PrzBeitragPensionAG { get; private set; }

    public double KVANLJ { get; private set; }

    public double KVAGLJ { get; private set; }

    public double KVANZusatzLJ { get; private set; }

    public double KVAGZusatzLJ { get; private set; }

    public double RVANLJ { get; private set; }

    public double RVAGLJ { get; private set; }

    public double AVANLJ { get; private set; }

    public double AVAGLJ { get; private set; }

    public double PVANLJ { get; private set; }

    public double PVAGLJ { get; private set; }

    public double UML1LJ { get; private set; }

    public double UML2LJ { get; private set; }

    public double UML3LJ { get; private set; }

    public double UMlIGLJ { get; private set; }

    public double ZVKBeitragGew { get; private set; }

    public double ZVKBeitragAng { get; private set; }

    public double ZVKBeitragAzubi { get; private set; }

    public double ZVKSanierung { get; private set; }

    public double SVBruttoUngek { get; private set; }

    public double KVBruttoLfd { get; private set; }

    public double RVBruttoLfd { get; private set; }

    public double AVBruttoLfd { get; private set; }

    public double PVBruttoLfd { get; private set; }

    public double KVEBZverbeitr { get; private set; }

    public double RVEBZverbeitr { get; private set; }

    public double AVEBZverbeitr { get; private set; }

    public double PVEBZverbeitr { get; private set; }

    public double NettoAbBezug { get; private set; }

    public double InflationsAusgleichsPraemie { get; private set; }

    public double PauschLst1 { get; private set; }

    public double PauschLst2 { get; private set; }

    public double PauschLst3 { get; private set; }

    public double PauschLst4 { get; private set; }

    public double PauschLst5 { get; private set; }

    public double PauschLst6 { get; private set; }

    public double PauschLst7 { get; private set; }

    public double PauschLst8 { get; private set; }

    public double PauschLst9 { get; private set; }

    public double PauschLst10 { get; private set; }

    public double PauschLst11 { get; private set; }

    public double PauschLst12 { get; private set; }

    public double PauschLstAN1 { get; private set; }

    public double PauschLstAN2 { get; private set; }

    public double PauschLstAN3 { get; private set; }

    public double PauschLstAN4 { get; private set; }

    public double PauschLstAN5 { get; private set; }

    public double PauschLstAN6 { get; private set; }

    public double PauschLstAN7 { get; private set; }

    public double PauschLstAN8 { get; private set; }

    public double PauschLstAN9 { get; private set; }

    public double PauschLstAN10 { get; private set; }

    public double PauschLstAN11 { get; private set; }

    public double PauschLstAN12 { get; private set; }

    public double PauschKist11 { get; private set; }

    public double PauschKist12 { get; private set; }

    public double PauschKist13 { get; private set; }

    public double PauschKist14 { get; private set; }

    public double PauschKist15 { get; private set; }

    public double PauschKist16 { get; private set; }

    public double PauschKist17 { get; private set; }

    public double PauschKist18 { get; private set; }

    public double PauschKist19 { get; private set; }

    public double PauschKist110 { get; private set; }

    public double PauschKist111 { get; private set; }

    public double PauschKist112 { get; private set; }

    public double PauschKist1AN1 { get; private set; }

    public double PauschKist1AN2 { get; private set; }

    public double PauschKist1AN3 { get; private set; }

    public double PauschKist1AN4 { get; private set; }

    public double PauschKist1AN5 { get; private set; }

    public double PauschKist1AN6 { get; private set; }

    public double PauschKist1AN7 { get; private set; }

    public double PauschKist1AN8 { get; private set; }

    public double PauschKist1AN9 { get; private set; }

    public double PauschKist1AN10 { get; private set; }

    public double PauschKist1AN11 { get; private set; }

    public double PauschKist1AN12 { get; private set; }

    public double PauschKist21 { get; private set; }

    public double PauschKist22 { get; private set; }

    public double PauschKist23 { get; private set; }

    public double PauschKist24 { get; private set; }

    public double PauschKist25 { get; private set; }

    public double PauschKist26 { get; private set; }

    public double PauschKist27 { get; private set; }

    public double PauschKist28 { get; private set; }

    public double PauschKist29 { get; private set; }

    public double PauschKist210 { get; private set; }

    public double PauschKist211 { get; private set; }

    public double PauschKist212 { get; private set; }

    public double PauschKist2AN1 { get; private set; }

    public double PauschKist2AN2 { get; private set; }

    public double PauschKist2AN3 { get; private set; }

    public double PauschKist2AN4 { get; private set; }

    public double PauschKist2AN5 { get; private set; }

    public double PauschKist2AN6 { get; private set; }

    public double PauschKist2AN7 { get; private set; }

    public double PauschKist2AN8 { get; private set; }

    public double PauschKist2AN9 { get; private set; }

    public double PauschKist2AN10 { get; private set; }

    public double PauschKist2AN11 { get; private set; }

    public double PauschKist2AN12 { get; private set; }

    public double PauschKist31 { get; private set; }

    public double PauschKist32 { get; private set; }

    public double PauschKist33 { get; private set; }

    public double PauschKist34 { get; private set; }

    public double PauschKist35 { get; private set; }

    public double PauschKist36 { get; private set; }

    public double PauschKist37 { get; private set; }

    public double PauschKist38 { get; private set; }

    public double PauschKist39 { get; private set; }

    public double PauschKist310 { get; private set; }

    public double PauschKist311 { get; private set; }

    public double PauschKist312 { get; private set; }

    public double PauschKist3AN1 { get; private set; }

    public double PauschKist3AN2 { get; private set; }

    public double PauschKist3AN3 { get; private set; }

    public double PauschKist3AN4 { get; private set; }

    public double PauschKist3AN5 { get; private set; }

    public double PauschKist3AN6 { get; private set; }

    public double PauschKist3AN7 { get; private set; }

    public double PauschKist3AN8 { get; private set; }

    public double PauschKist3AN9 { get; private set; }

    public double PauschKist3AN10 { get; private set; }

    public double PauschKist3AN11 { get; private set; }

    public double PauschKist3AN12 { get; private set; }

    public double PauschSoli1 { get; private set; }

    public double PauschSoli2 { get; private set; }

    public double PauschSoli3 { get; private set; }

    public double PauschSoli4 { get; private set; }

    public double PauschSoli5 { get; private set; }

    public double PauschSoli6 { get; private set; }

    public double PauschSoli7 { get; private set; }

    public double PauschSoli8 { get; private set; }

    public double PauschSoli9 { get; private set; }

    public double PauschSoli10 { get; private set; }

    public double PauschSoli11 { get; private set; }

    public double PauschSoli12 { get; private set; }

    public double PauschSoliAN1 { get; private set; }

    public double PauschSoliAN2 { get; private set; }

    public double PauschSoliAN3 { get; private set; }

    public double PauschSoliAN4 { get; private set; }

    public double PauschSoliAN5 { get; private set; }

    public double PauschSoliAN6 { get; private set; }

    public double PauschSoliAN7 { get; private set; }

    public double PauschSoliAN8 { get; private set; }

    public double PauschSoliAN9 { get; private set; }

    public double PauschSoliAN10 { get; private set; }

    public double PauschSoliAN11 { get; private set; }

    public double PauschSoliAN12 { get; private set; }

    public double GeringfPauschLohnSteuer { get; private set; }

    public double GeringfPauschLohnSteuerAN { get; private set; }

    public double Gesamtbrutto { get; private set; }

    public double Steuerbrutto { get; private set; }

    public double SVEinmalbezug { get; private set; }

    public double SVEBZVJ { get; private set; }

    public double EBZLohnsteuer { get; private set; }

    public double EBZKirchSteuer { get; private set; }

    public double EBZSolidarzusch { get; private set; }

    public double UrlaubLfdJahr { get; private set; }

    public double UrlaubVorjahr { get; private set; }

    public double Sonderurlaub { get; private set; }

    public double UrlaubErhalten { get; private set; }

    public double UrlaubGenommeneTageLfdJahr { get; private set; }

    public double UrlaubVerbleibend { get; private set; }

    public double UrlGeplant { get; private set; }

    public double UrlUrlRueckstellungsliste { get; private set; }

    public double UrlaubsanspruchJahrErrechnet { get; private set; }

    public double IsUrlaubsanspruchJahrErrechnet { get; private set; }

    /// <summary>
    /// Copied from the settings into every record of every file, not read from the file.
    /// </summary>
    public string OrgId { get; private set; }

    /// <summary>
    /// Also copied from the settings. BulkinsertDALTETEC reads it back from the first row of each
    /// batch for its protocol entry.
    /// </summary>
    public string OrgIdName { get; private set; }

    /// <summary>
    /// Built from the settings alone, so all records of one run share it. For example, OrgIdName
    /// "Org" and MandantNummer 7 give "Org_7".
    /// </summary>
    public string MandantId { get; private set; }

    public string PersId { get; private set; }

    /// <summary>
    /// This combines the personnel ID with the DLS version. For example, PersId "Org_12_345" and
    /// version 2 give "Org_12_345_2".
    /// </summary>
    public string DlsId 
    { 
        // Computed on each read and written as its own column by the bulk insert. A null PersId
        // concatenates as empty, which gives "_0".
        get { return PersId + "_" + DLS_Pers_Version;} 
    }

    /// <summary>
    /// Stamped with the local clock time when the row is mapped, so rows of one file differ by the
    /// time spent parsing.
    /// </summary>
    public DateTime Exportdatum { get; private set; }

    public string SatzId { get; private set; } = string.Empty;

    public string Nr_Name { get; private set; }

    /// <summary>
    /// Reads every payroll account export under the configured data folder and maps each data row
    /// to a LohnKonten record. The records are bulk-inserted into the SQL table named after this
    /// class, in batches.
    /// </summary>
    public List<IDataDALTETEC> Get_Lohnkonten(FactoryDALTETEC factoryDALTETEC, Faktoren faktoren)
    {
      // Holds only the current batch. The lambda below captures the variable itself, so when a
      // flush replaces the list, later rows go into the new one. The method returns whichever list
      // is current at that point.
      List<IDataDALTETEC> lohnKontenList = new List<IDataDALTETEC>();
      // Separates the header row from the data rows, and is set back to 0 for each file before any
      // row is read.
      int count = 0;
      // Dict belongs to the instance that runs Get_Lohnkonten, not to the records it creates.
      // Because it is private, the bulk insert also leaves it out of the columns.
      Dict = new Dictionary<string, int>();
      // The connection settings are stored Base64-encoded and are decoded once here for all batch
      // inserts.
      string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
      string sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
      string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
      string sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);
      List<int> jahre = new List<int>();
      // This lists the newest year followed by Lohn_AnzahlVorjahre earlier years. For example,
      // 2024 with 2 gives 2024, 2023 and 2022. Rows of other payroll months are skipped.
      for (var i = 0; i <= faktoren.Lohn_AnzahlVorjahre; i++)
      {
          // With Lohn_AnzahlVorjahre at 0, only the newest year is kept. With a negative value the
          // loop never runs, the year list stays empty, and every record is dropped.
          jahre.Add(faktoren.Lohn_JuengstesJahr - i);
      }
      count = 0;
      // German culture supplies the decimal comma, the dot as thousands separator and the
      // day.month.year order that the parses below rely on.
      CultureInfo de = CultureInfo.GetCultureInfo("de-DE");
      // Stays empty when the folder does not exist, and the method then returns an empty list
      // without logging or showing anything.
      List<string> lohnDatafiles = new List<string>();
      try
      {
        // Matching files in the configured folder and in all its subfolders are read.
        if (Directory.Exists(faktoren.Path_DaltetecLohn_Data))
        {
          // ToList walks the whole folder tree here, inside the outer try. An error while listing
          // a subfolder therefore ends the whole load before any file is read.
          lohnDatafiles = Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubelohnkonten.txt", SearchOption.AllDirectories).ToList();
          // When no file matches, nothing is read or written, and the returned list is empty.
          if (lohnDatafiles.Count > 0)
          {
            // Each path has its own try, so a failing file does not stop the others, and the flush
            // after that try runs for every file.
            foreach (string path in lohnDatafiles)
            {
              try
              {
                count = 0;
                // Clearing the map means each file's header row is read afresh, so files may order
                // their columns differently.
                Dict.Clear();
                // Each file is split on semicolons and read with Windows-1252 encoding. Every
                // field is then stripped of double quotes before it is parsed, so quoted and
                // unquoted values are handled the same way.
                List<string[]> lineStringList = Faktoren.PrepareData(path, new string[1] { @";" }, Encoding.GetEncoding(1252));
                // ForEach calls the lambda once per row, so the return further down skips only the
                // current row, not the rest of the file.
                lineStringList.ForEach(lineArray =>
                {
                    // A new record is made even for the header row and for rows that are dropped
                    // later, and those records are discarded.
                    LohnKonten lohnKonten = new LohnKonten();
                    // The counter is reset for every file and only ever rises to 1. So the first
                    // row of each file fills the column map, and the remaining rows of that file
                    // are read through it.
                    if (count == 0)
                    {
                        int feldCount = 0;
                        // This builds the map from column header to column index. If a header
                        // appears twice, the first index is kept, because later duplicates are
                        // skipped.
                        foreach (string key in lineArray)
                        {
                            if (!Dict.ContainsKey(key))
                                Dict.Add(key, feldCount);
                            // The index rises even for a skipped duplicate, so later headers keep
                            // their true positions. For example, with headers "A;B;A;C", C maps to
                            // 3.
                            ++feldCount;
                        }
                        ++count;
                    }
                    else
                    {
                        // One index variable serves every lookup in the row, and each TryGetValue
                        // overwrites it before it is used.
                        int feldindex;
                        // Rows are only turned into records when the map holds a "Mandant" column
                        // and a "PersNummer" column. Without either header, no row of any file
                        // produces a record. If a value fails to parse, that record still goes
                        // ahead and keeps the default of 0.
                        if (Dict.TryGetValue("Mandant", out feldindex))
                        {
                            int result;
                            // If a row has fewer fields than a mapped index, indexing throws. The
                            // catch around the file then shows the message and skips the rest of
                            // that file. Records gathered before the throw are still inserted by
                            // the flush after the catch.
                            if (int.TryParse(lineArray[feldindex].Replace("\"", string.Empty), out result))
                                lohnKonten.Mandant = result;
                            if (Dict.TryGetValue("PersNummer", out feldindex))
                            {
                                long result1;
                                // The personnel number is parsed as a long, matching the property.
                                // Values that fail to parse leave 0.
                                if (long.TryParse(lineArray[feldindex].Replace("\"", string.Empty), out result1))
                                    lohnKonten.PersNummer = result1;
                                // Text columns get only their double quotes removed at this step,
                                // so any surrounding spaces in the field are kept.
                                if (Dict.TryGetValue("Name", out feldindex))
                                    lohnKonten.Name = lineArray[feldindex].Replace("\"", string.Empty);
                                if (Dict.TryGetValue("Vorname", out feldindex))
                                    lohnKonten.Vorname = lineArray[feldindex].Replace("\"", string.Empty);
                                if (Dict.TryGetValue("Personengruppe", out feldindex))
                                    lohnKonten.Personengruppe = lineArray[feldindex].Replace("\"", string.Empty);
                                // Each key is read only when its header exists. Otherwise it keeps
                                // its empty-string default.
                                if (Dict.TryGetValue("KVSchl", out feldindex))
                                {
                                    lohnKonten.KVSchl = lineArray[feldindex].Replace("\"", string.Empty);
                                    // The social-insurance keys are cut to their first two
                                    // characters. For example, "0110" becomes "01". Values of two
                                    // characters or fewer are kept unchanged.
                                    if (lohnKonten.KVSchl.Length > 2)
                                        lohnKonten.KVSchl = lohnKonten.KVSchl.Substring(0, 2);
                                }
                                if (Dict.TryGetValue("PVSchl", out feldindex))
                                {
                                    lohnKonten.PVSchl = lineArray[feldindex].Replace("\"", string.Empty);
                                    if (lohnKonten.PVSchl.Length > 2)
                                        lohnKonten.PVSchl = lohnKonten.PVSchl.Substring(0, 2);
                                }
                                if (Dict.TryGetValue("AVSchl", out feldindex))
                                {
                                    lohnKonten.AVSchl = lineArray[feldindex].Replace("\"", string.Empty);
                                    if (lohnKonten.AVSchl.Length > 2)
                                        lohnKonten.AVSchl = lohnKonten.AVSchl.Substring(0, 2);
                                }
                                if (Dict.TryGetValue("RVSchl", out feldindex))
                                {
                                    lohnKonten.RVSchl = lineArray[feldindex].Replace("\"", string.Empty);
                                    if (lohnKonten.RVSchl.Length > 2)
                                        lohnKonten.RVSchl = lohnKonten.RVSchl.Substring(0, 2);
                                }
                                int result2;
                                // The && means the field is only indexed when the header exists,
                                // so a missing AbrGruppe column cannot throw. The numeric columns
                                // below follow the same pattern.
                                if (Dict.TryGetValue("AbrGruppe", out feldindex) && int.TryParse(lineArray[feldindex].Replace("\"", string.Empty), out result2))
                                    lohnKonten.AbrGruppe = result2;
                                string abrMonat;
                                string jahr;
                                string monat;
                                DateTime abrMonatDatum;
                                if (Dict.TryGetValue("AbrMonat", out feldindex))
                                {
                                    // Only quotes are removed here. If a value reached this point
                                    // as " 202403", it would have seven characters and keep the
                                    // placeholder.
                                    abrMonat = lineArray[feldindex].Replace("\"", string.Empty);
                                    // AbrMonat must be exactly six characters in the form yyyyMM.
                                    // For example, "202403" is rebuilt as "1.03.2024" and parsed
                                    // as a German date, which gives 1 March 2024. Any
                                    // other length, or a failed parse, keeps the default of
                                    // 30.12.1899.
                                    if (!string.IsNullOrEmpty(abrMonat) && abrMonat.Length == 6)
                                    {
                                        jahr = abrMonat.Substring(0, 4);
                                        monat = abrMonat.Substring(4, 2);
                                        // TryParse also rejects a month that is not numeric or out
                                        // of range. For example, "202413" becomes "1.13.2024",
                                        // which fails and keeps the placeholder.
                                        if (DateTime.TryParse("1." + monat + "." + jahr, de, DateTimeStyles.None, out abrMonatDatum))
                                            lohnKonten.AbrMonat = abrMonatDatum;
                                    }
                                }
                                // All numeric columns below share one rule. A missing header or an
                                // unparsable value leaves the property at 0. Parsing uses German
                                // number format with a decimal comma, whatever the machine's
                                // culture.
                                double result4;
                                // Float allows a sign and an exponent, and AllowThousands accepts
                                // dots anywhere in the integer part. So "1.234,56" gives 1234.56,
                                // "1234.56" gives 123456, and "-12,5" gives -12.5.
                                if (Dict.TryGetValue("DirektzusageBeitragPensionAN", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result4))
                                    lohnKonten.DirektzusageBeitragPensionAN = result4;
                                double result5;
                                if (Dict.TryGetValue("Einmalbezug", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result5))
                                    lohnKonten.Einmalbezug = result5;
                                double result6;
                                if (Dict.TryGetValue("LJ_Abschlag", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result6))
                                    lohnKonten.LJ_Abschlag = result6;
                                double result7;
                                if (Dict.TryGetValue("LJ_Gesamtbrutto", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result7))
                                    lohnKonten.LJ_Gesamtbrutto = result7;
                                double result8;
                                if (Dict.TryGetValue("LJ_Kindergeld", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result8))
                                    lohnKonten.LJ_Kindergeld = result8;
                                double result9;
                                if (Dict.TryGetValue("LJ_Kirchensteuer", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result9))
                                    lohnKonten.LJ_Kirchensteuer = result9;
                                double result10;
                                if (Dict.TryGetValue("LJ_Lohnsteuer", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result10))
                                    lohnKonten.LJ_Lohnsteuer = result10;
                                double result11;
                                if (Dict.TryGetValue("LJ_Pauschalsteuer_Lohnsteuer", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result11))
                                    lohnKonten.LJ_Pauschalsteuer_Lohnsteuer = result11;
                                double result12;
                                if (Dict.TryGetValue("LJ_Pauschalsteuer_Solidarzuschlag", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result12))
                                    lohnKonten.LJ_Pauschalsteuer_Solidarzuschlag = result12;
                                double result13;
                                if (Dict.TryGetValue("LJ_Rentenversicherung_Brutto", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result13))
                                    lohnKonten.LJ_Rentenversicherung_Brutto = result13;
                                double result14;
                                if (Dict.TryGetValue("LJ_Solidarzuschlag", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result14))
                                    lohnKonten.LJ_Solidarzuschlag = result14;
                                double result15;
                                if (Dict.TryGetValue("LJ_Sozialversicherung_Beitrag_Arbeitnehmer", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result15))
                                    lohnKonten.LJ_Sozialversicherung_Beitrag_Arbeitnehmer = result15;
                                double result16;
                                if (Dict.TryGetValue("LJ_Steuerbrutto", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result16))
                                    lohnKonten.LJ_Steuerbrutto = result16;
                                double result17;
                                if (Dict.TryGetValue("LJ_Ueberzahlung", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result17))
                                    lohnKonten.LJ_Ueberzahlung = result17;
                                double result18;
                                if (Dict.TryGetValue("LJ_VWL", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result18))
                                    lohnKonten.LJ_VWL = result18;
                                double result19;
                                if (Dict.TryGetValue("LJ_Zahlbetrag", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result19))
                                    lohnKonten.LJ_Zahlbetrag = result19;
                                double result20;
                                if (Dict.TryGetValue("WoechAz", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result20))
                                    lohnKonten.WoechAz = result20;
                                double result21;
                                // Header names match exactly and by case, because the map uses the
                                // default string comparer. A header written as "kvlfdan" would
                                // leave this at 0.
                                if (Dict.TryGetValue("KVLFDAN", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result21))
                                    lohnKonten.KVLFDAN = result21;
                                double result22;
                                if (Dict.TryGetValue("KVLFDAG", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result22))
                                    lohnKonten.KVLFDAG = result22;
                                double result23;
                                if (Dict.TryGetValue("RVLFDAN", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result23))
                                    lohnKonten.RVLFDAN = result23;
                                double result24;
                                if (Dict.TryGetValue("RVLFDAG", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result24))
                                    lohnKonten.RVLFDAG = result24;
                                double result25;
                                if (Dict.TryGetValue("AVLFDAN", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result25))
                                    lohnKonten.AVLFDAN = result25;
                                double result26;
                                if (Dict.TryGetValue("AVLFDAG", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result26))
                                    lohnKonten.AVLFDAG = result26;
                                double result27;
                                if (Dict.TryGetValue("PVLFDAN", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result27))
                                    lohnKonten.PVLFDAN = result27;
                                double result28;
                                if (Dict.TryGetValue("PVLFDAG", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result28))
                                    lohnKonten.PVLFDAG = result28;
                                double result29;
                                if (Dict.TryGetValue("Umlage1Lfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result29))
                                    lohnKonten.Umlage1Lfd = result29;
                                double result30;
                                if (Dict.TryGetValue("Umlage2Lfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result30))
                                    lohnKonten.Umlage2Lfd = result30;
                                double result31;
                                if (Dict.TryGetValue("Umlage3Lfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result31))
                                    lohnKonten.Umlage3Lfd = result31;
                                double result32;
                                if (Dict.TryGetValue("WinterBauUml", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result32))
                                    lohnKonten.WinterBauUml = result32;
                                double result33;
                                if (Dict.TryGetValue("WinterBauUmlAN_AG", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result33))
                                    lohnKonten.WinterBauUmlAN_AG = result33;
                                double result34;
                                if (Dict.TryGetValue("InsolUml", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result34))
                                    lohnKonten.InsolUml = result34;
                                double result35;
                                if (Dict.TryGetValue("ZVKRegelumlageAG", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result35))
                                    lohnKonten.ZVKRegelumlageAG = result35;
                                double result36;
                                if (Dict.TryGetValue("KVBruttoLfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result36))
                                    lohnKonten.KVBruttoLfd = result36;
                                double result37;
                                if (Dict.TryGetValue("RVBruttoLfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result37))
                                    lohnKonten.RVBruttoLfd = result37;
                                double result38;
                                if (Dict.TryGetValue("AVBruttoLfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result38))
                                    lohnKonten.AVBruttoLfd = result38;
                                double result39;
                                if (Dict.TryGetValue("PVBruttoLfd", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result39))
                                    lohnKonten.PVBruttoLfd = result39;
                                double result40;
                                if (Dict.TryGetValue("InflationsAusgleichsPraemie", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result40))
                                    lohnKonten.InflationsAusgleichsPraemie = result40;
                                double result41;
                                // Holiday values use the same German parse, so a fractional day
                                // count such as "12,5" is kept as 12.5.
                                if (Dict.TryGetValue("UrlaubLfdJahr", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result41))
                                    lohnKonten.UrlaubLfdJahr = result41;
                                double result42;
                                if (Dict.TryGetValue("UrlaubVorjahr", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result42))
                                    lohnKonten.UrlaubVorjahr = result42;
                                double result43;
                                if (Dict.TryGetValue("Sonderurlaub", out feldindex) && double.TryParse(lineArray[feldindex].Replace("\"", string.Empty), NumberStyles.Float | NumberStyles.AllowThousands, de, out result43))
                                    lohnKonten.Sonderurlaub = result43;
                                
                                // These tag values come from the settings and are the same for
                                // every row. MandantId uses the configured MandantNummer, not the
                                // Mandant read from the row.
                                lohnKonten.OrgId = faktoren.OrgId;
                                lohnKonten.OrgIdName = faktoren.OrgIdName;
                                lohnKonten.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                                // PersId joins the organisation name, the Mandant from the row and
                                // the personnel number. For example, "Org", 12 and 345 give
                                // "Org_12_345". DlsId then adds "_" and DLS_Pers_Version, which
                                // gives "Org_12_345_0" unless that version is set.
                                lohnKonten.PersId = string.Format("{0}_{1}_{2}", faktoren.OrgIdName, lohnKonten.Mandant, lohnKonten.PersNummer);
                                // A new GUID is made for each record, so loading the same file
                                // twice writes different SatzId values.
                                lohnKonten.SatzId = Guid.NewGuid().ToString();
                                lohnKonten.Exportdatum = DateTime.Now;
                                // For example, PersNummer 345 and Name "Abc" give "345 - Abc", and
                                // a missing Name gives "345 - ".
                                lohnKonten.Nr_Name= string.Format("{0} - {1}", lohnKonten.PersNummer, lohnKonten.Name);
                                // The check runs on the finished record. A row whose AbrMonat was
                                // missing or malformed keeps year 1899 and is dropped unless the
                                // range reaches back that far. The return leaves only this lambda
                                // call, so the next row is still read.
                                if (!jahre.Contains(lohnKonten.AbrMonat.Year))
                                    return;
                                // Only records within the year range reach the list, so the batch
                                // size counts kept records, not rows read.
                                lohnKontenList.Add(lohnKonten);
                                // The flush runs once the list holds more than
                                // BatchSizeValueInsert items. With a setting of 1000, each batch
                                // writes 1001 records. The list is then replaced with a new empty
                                // one.
                                if (lohnKontenList != null && lohnKontenList.Count > faktoren.BatchSizeValueInsert)
                                {
                                    // Every flush makes a new inserter, which gets its own
                                    // connection for this batch through Sql_Helper. The target
                                    // table name comes from nameof, so the table must be named
                                    // "LohnKonten" like the class.
                                    new BulkinsertDALTETEC()
                                    {
                                        Dbo = sqlDbo,
                                        User = sqlUser,
                                        Password = sqlPassword,
                                        Server = sqlServer
                                    }.BulkInsert_To_SqlDatabase(lohnKontenList, nameof(LohnKonten));
                                    // The list has been handed to the bulk insert, so it is
                                    // emptied and replaced here. The next batch then starts from
                                    // zero.
                                    lohnKontenList.TrimExcess();
                                    // If the insert throws, control jumps to the file's catch
                                    // before these lines run. The list then still holds that batch
                                    // when the flush after the catch runs.
                                    lohnKontenList.Clear();
                                    lohnKontenList = null;
                                    lohnKontenList = new List<IDataDALTETEC>();
                                }
                            }
                        }
                    }
                });
              }
              catch (Exception ex)
              {
                  // A failure while reading or inserting one file is shown in a message box, and
                  // the loop moves on to the next file.
                  MessageBox.Show(ex.Message, nameof(LohnKonten));
              }
              // Whatever remains after each file is written here, so one file's records are never
              // held back for the next file.
              if (lohnKontenList != null && lohnKontenList.Count > 0)
              {
                // Only the list decides whether anything is written here. A file that holds just
                // its header row, or only dropped rows, writes nothing.
                new BulkinsertDALTETEC() { Dbo = sqlDbo, User = sqlUser, Password = sqlPassword, Server = sqlServer }.BulkInsert_To_SqlDatabase(lohnKontenList, nameof(LohnKonten));
                lohnKontenList.TrimExcess();
                lohnKontenList.Clear();
                lohnKontenList = null;
                lohnKontenList = new List<IDataDALTETEC>();
              }
            }
          }
        }
      }
      catch (Exception ex)
      {
        // Any exception outside the per-file handling is logged and ends processing, and the
        // current list is returned.
        ErrorLogger.Log(nameof(LohnKonten), ex);
        return lohnKontenList;
      }
      // Every batch has already been written and the list replaced by an empty one. So on normal
      // completion the returned list holds no records.
      return lohnKontenList;
    }
  }
}
