/*
 * Holds one read-only record of figures: integer and long keys, two nullable dates whose year,
 * month and day parts are derived on read, over three hundred double amounts, string identifiers,
 * a composite DlsId text and a non-nullable export date. Every setter is private, so values can
 * only be assigned by code inside LohnKonten, which implements IDataItem. A private static helper
 * turns OLE Automation date numbers into DateTime? values and returns null instead of throwing on
 * bad input, which matches the nullable type of AbrMonat and AbrZeitpunkt. Unassigned numbers read
 * as 0 and unassigned strings as null, so a stored zero cannot be told apart from a value that was
 * never set.
 */
using System;
using System.Diagnostics.Eventing.Reader;
using System.Dynamic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class LohnKonten : IDataItem
    {
        /// <summary>
        /// All members have private setters, so values are assigned only inside LohnKonten, in any
        /// of its partial parts. Outside code can only read them.
        /// </summary>
        public int Mandant { get; private set; }
        /// <summary>
        /// PersNummer is a long, while Mandant and AbrGruppe are ints, so only this key can hold
        /// numbers above int.MaxValue (2,147,483,647). None of the three is nullable, so each reads
        /// 0 until it is assigned.
        /// </summary>
        public long PersNummer { get; private set; }
        /// <summary>
        /// AbrGruppe is a plain int with no range check here, so 0, negative and duplicate values
        /// are all accepted as they come.
        /// </summary>
        public int AbrGruppe { get; private set; }

        /// <summary>
        /// A DateTime stores a day and a time of day even where only the month matters. The 1st and
        /// the 15th of one month give equal AbrMonat_Year and AbrMonat_Month but compare unequal as
        /// AbrMonat, so grouping code should use the derived parts.
        /// </summary>
        public DateTime? AbrMonat { get; private set; }
        /// <summary>
        /// These are derived from AbrMonat on every read. They are null whenever AbrMonat is null,
        /// so callers must handle a missing month rather than expect 0.
        /// </summary>
        public int? AbrMonat_Year => AbrMonat?.Year;
        /// <summary>
        /// When it is not null, the value is DateTime.Month and always lies between 1 and 12.
        /// </summary>
        public int? AbrMonat_Month => AbrMonat?.Month;

        /// <summary>
        /// These parts follow the same pattern as AbrMonat, with the day added, and are null when
        /// AbrZeitpunkt is null.
        /// </summary>
        public DateTime? AbrZeitpunkt { get; private set; }
        /// <summary>
        /// DateTime.Year can run from 1 to 9999. Nothing in this class narrows that range for
        /// AbrZeitpunkt, because only the helper below applies a 1900 lower bound.
        /// </summary>
        public int? AbrZeitpunkt_Year => AbrZeitpunkt?.Year;
        public int? AbrZeitpunkt_Month => AbrZeitpunkt?.Month;
        /// <summary>
        /// The time of day is dropped here, so two instants on the same calendar day give identical
        /// Year, Month and Day parts even though the AbrZeitpunkt values differ.
        /// </summary>
        public int? AbrZeitpunkt_Day => AbrZeitpunkt?.Day;
        /// <summary>
        /// The amounts from here on are double, which is binary floating point. A decimal value
        /// such as 0.1 is not stored exactly, so sums of many amounts can drift by tiny fractions.
        /// Comparisons need a tolerance or rounding rather than ==.
        /// </summary>
        public double DirektzusageBeitragPensionAG { get; private set; }
        public double DirektzusageBeitragPensionAN { get; private set; }
        /// <summary>
        /// DLS_Abr_Jahr, DLS_Abr_Mon, DLS_Abr_Zahl and DLS_Anm_Jahr are doubles, unlike the long
        /// and int beside them. Comparing one with an int key needs an explicit conversion, and any
        /// fractional part is kept.
        /// </summary>
        public double DLS_Abr_Jahr { get; private set; }
        public double DLS_Abr_Mon { get; private set; }
        public double DLS_Abr_Zahl { get; private set; }
        public double DLS_Anm_Jahr { get; private set; }
        /// <summary>
        /// DLS_Pers_Nr is a separate long and does not feed DlsId, which is built from the string
        /// PersId. The two values are not checked against each other here.
        /// </summary>
        public long DLS_Pers_Nr { get; private set; }
        /// <summary>
        /// This is the only number that DlsId reads. Being an int, it prints without decimals, so
        /// version 3 gives the suffix "_3" and a negative version -1 gives "_-1".
        /// </summary>
        public int DLS_Pers_Version { get; private set; }
        public double Einmalbezug { get; private set; }
        /// <summary>
        /// The LJ_-prefixed members start here. Four of them come with an _ohnePauschal partner:
        /// Kirchensteuer, Lohnsteuer, Solidarzuschlag and Steuerbrutto.
        /// </summary>
        public double LJ_Abschlag { get; private set; }
        public double LJ_Gesamtbrutto { get; private set; }
        public double LJ_Kindergeld { get; private set; }
        public double LJ_Kirchensteuer { get; private set; }
        /// <summary>
        /// No member computes the _ohnePauschal value from its partner or the reverse. Each is
        /// stored on its own, so the class does not enforce any sum or difference between them.
        /// </summary>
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
        /// <summary>
        /// The LK_-prefixed members start here. Several come as related pairs, such as LK_RV_AG_bst
        /// and LK_RV_AG_ges, or LK_KiSt_AN and LK_KiSt_AN_eb_Bez, and each member is stored
        /// independently.
        /// </summary>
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
        /// <summary>
        /// The _bst and _ges variants for AG and AN are four separate values. None is derived from
        /// another, so changing one here leaves the other three as they are.
        /// </summary>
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
        /// <summary>
        /// WoechAz and WoechStd are separate doubles. No conversion or consistency check between
        /// them exists in this class.
        /// </summary>
        public double WoechAz { get; private set; }
        public double WoechStd { get; private set; }
        /// <summary>
        /// As with the Direktzusage pair above, each BeitragPension name in this block has an AG
        /// and an AN member. ZusatzrenteBauBeitragPensionAG and ZVK1PrzBeitragPensionAG further
        /// down have only the AG side.
        /// </summary>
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
        /// <summary>
        /// The LFD values in this block have LJ-suffixed namesakes further down, such as KVLFDAN
        /// alongside KVANLJ. Each is stored on its own, and no total is formed from the other here.
        /// </summary>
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
        /// <summary>
        /// Umlage1Lfd to Umlage3Lfd and UmlageIG line up by name with UML1LJ, UML2LJ, UML3LJ and
        /// UMlIGLJ further down. The exact spelling, including UMlIGLJ, matters to any code that
        /// looks members up by name.
        /// </summary>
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
        /// <summary>
        /// The ten LJ-suffixed amounts from KVANLJ to PVAGLJ pair up by AN and AG. Their
        /// counterparts are kept as separate members, and the class adds nothing up.
        /// </summary>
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
        /// <summary>
        /// The Brutto and EBZverbeitr members are listed per branch (KV, RV, AV, PV) as four
        /// parallel doubles. Code that iterates the branches has to name each member explicitly.
        /// </summary>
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
        /// <summary>
        /// PauschLst1 to PauschLst12 and PauschLstAN1 to PauschLstAN12 are 24 separate properties,
        /// not an array or indexer. Code reading item n has to map n to a property itself, so item
        /// 10 is PauschLst10.
        /// </summary>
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
        /// <summary>
        /// Each PauschKist name is the group digit followed by the item number, so PauschKist11 is
        /// group 1, item 1, and PauschKist112 is group 1, item 12. PauschKist111 means group 1,
        /// item 11, not item 111. The AN variants put "AN" between the two numbers, as in
        /// PauschKist1AN11.
        /// </summary>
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
        /// <summary>
        /// Group 2 follows the same scheme: PauschKist21 to PauschKist212, then PauschKist2AN1 to
        /// PauschKist2AN12. For example, PauschKist210 is group 2, item 10.
        /// </summary>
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
        /// <summary>
        /// Group 3 repeats the pattern with the leading digit 3, which gives 24 more members, from
        /// PauschKist31 to PauschKist3AN12.
        /// </summary>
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
        /// <summary>
        /// PauschSoli uses the PauschLst scheme with no group digit, so PauschSoli11 is item 11 and
        /// not group 1, item 1 as it would be for PauschKist.
        /// </summary>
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
        /// <summary>
        /// These two sit apart from LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer above. No member
        /// links or compares them.
        /// </summary>
        public double GeringfPauschLohnSteuer { get; private set; }
        public double GeringfPauschLohnSteuerAN { get; private set; }
        /// <summary>
        /// Gesamtbrutto and Steuerbrutto are stored separately from LJ_Gesamtbrutto and
        /// LJ_Steuerbrutto. Nothing here requires one to equal or sum into the other.
        /// </summary>
        public double Gesamtbrutto { get; private set; }
        public double Steuerbrutto { get; private set; }
        public double SVEinmalbezug { get; private set; }
        public double SVEBZVJ { get; private set; }
        public double EBZLohnsteuer { get; private set; }
        public double EBZKirchSteuer { get; private set; }
        public double EBZSolidarzusch { get; private set; }
        /// <summary>
        /// The Urlaub members are doubles, so they can hold fractions such as 2.5.
        /// UrlaubVerbleibend is stored and not calculated from the others, so it can disagree with
        /// them.
        /// </summary>
        public double UrlaubLfdJahr { get; private set; }
        public double UrlaubVorjahr { get; private set; }
        public double Sonderurlaub { get; private set; }
        public double UrlaubErhalten { get; private set; }
        public double UrlaubGenommeneTageLfdJahr { get; private set; }
        public double UrlaubVerbleibend { get; private set; }
        public double UrlGeplant { get; private set; }
        public double UrlUrlRueckstellungsliste { get; private set; }
        public double UrlaubsanspruchJahrErrechnet { get; private set; }
        /// <summary>
        /// Despite its Is prefix this is a double, not a bool. Code testing it must compare the
        /// number, for example against 0, and a value such as 0.5 is possible.
        /// </summary>
        public double IsUrlaubsanspruchJahrErrechnet { get; private set; }
        /// <summary>
        /// The string members read null until they are assigned, while the numeric members read 0.
        /// Callers reading OrgId or OrgIdName must handle null.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// MandantId and PersId are text, kept apart from the numeric Mandant and PersNummer. No
        /// conversion between them happens here, and DlsId uses the text PersId.
        /// </summary>
        public string MandantId { get; private set; }
        public string PersId { get; private set; }

        /// <summary>
        /// Joins the person id and the version, so PersId "4711" with version 3 gives "4711_3". A
        /// null PersId gives "_3", because interpolation writes null as empty text.
        /// </summary>
        public string DlsId => $"{PersId}_{DLS_Pers_Version}";

        /// <summary>
        /// This is not nullable, so if it is never assigned it stays DateTime.MinValue. AbrMonat
        /// and AbrZeitpunkt stay null in the same case.
        /// </summary>
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// Nr_Name is a plain string with no format applied here. It reads null until it is
        /// assigned.
        /// </summary>
        public string Nr_Name { get; private set; }

        /// <summary>
        /// Converts a stored spreadsheet (OLE Automation) date number into a date. It takes any
        /// boxed value whose string form is numeric. It returns null instead of throwing for null,
        /// for non-numeric text, for values FromOADate rejects and for dates before 1900, so a bad
        /// cell yields a missing date rather than a failed export.
        /// </summary>
        private static DateTime? TryParseOaDate(object raw)
        {
            // Convert.ToString would turn null into an empty string, which both parses reject
            // anyway. This check only skips that work.
            if (raw == null)
                return null;

            // Invariant culture is tried first so the same text gives the same number on every
            // machine. The current culture is tried only if that fails, and then with its default
            // number styles rather than NumberStyles.Any.
            double value;
            // Wichtig: kulturinvariant parsen
            if (!double.TryParse(Convert.ToString(raw, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Float,
                                 System.Globalization.CultureInfo.InvariantCulture, out value))
            {
                // letzter Versuch mit CurrentCulture
                if (!double.TryParse(Convert.ToString(raw), out value))
                    return null;
            }

            // The try covers only the date conversion. Text that does not parse has already
            // returned null above.
            try
            {
                // FromOADate throws ArgumentException outside its supported range, and also for
                // NaN or infinity, which double.TryParse accepts as text. The catch turns all of
                // these into null. The integer part counts days and the fraction is the time of
                // day, so 45000.5 is noon on day 45000. Zero and negative values fall before 1900
                // and also come back as null, so a 0 never becomes a real date.
                var dt = DateTime.FromOADate(value);
                // kleine Sanity-Checks gegen Ausreißer
                return dt.Year >= 1900 ? dt : (DateTime?)null;
            }
            catch { return null; }
        }
    }
}
