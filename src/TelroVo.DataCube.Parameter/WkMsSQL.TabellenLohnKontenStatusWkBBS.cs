/*
 * Builds the T-SQL CREATE TABLE statements for three SQL Server tables: LohnKonten, LohnStatus and
 * WkBBS. Each method fills its own StringBuilder with column fragments and returns it without
 * running it, so a caller has to send the text to the database. LohnKonten and LohnStatus end with
 * foreign keys into StammPersonal and StammMandant, so those tables must already exist when these
 * statements run. WkBBS references no other table and can be created at any point. The three
 * methods share no state and can be called in any order.
 */
using System.Text;
using System.Windows.Forms;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        /// <summary>
        /// Produces one unbroken statement: each Append adds a column definition that ends in a
        /// comma and no newline, so the text reads "OrgId VARCHAR(100) NOT NULL DEFAULT
        /// '0',OrgIdName ..." and T-SQL accepts the missing space after the comma. A new builder is
        /// made on every call, so repeated calls return independent copies of the same text.
        /// </summary>
        private StringBuilder Create_Table_Lohn_Lohnkonten()
        {
            StringBuilder sb = new StringBuilder();

            // The statement has no existence check, so running it against a database that already
            // holds LohnKonten fails with an object-exists error instead of changing the table.
            sb.Append(@"CREATE TABLE LohnKonten (");
            // DEFAULT '0' applies only when an INSERT leaves OrgId out of its column list. An
            // explicit NULL is still rejected by NOT NULL, so writers must either omit the column
            // or supply a value.
            sb.Append(@"OrgId VARCHAR(100) NOT NULL DEFAULT '0',");
            sb.Append(@"OrgIdName VARCHAR(100) NOT NULL,");
            sb.Append(@"MandantId VARCHAR(100) NOT NULL,");
            sb.Append(@"PersId VARCHAR(100) NOT NULL,");
            // SatzId and DlsId are the only identifier columns here that accept NULL; DlsId also
            // carries the foreign key declared at the end of the statement.
            sb.Append(@"SatzId VARCHAR(100), ");
            sb.Append(@"DlsId VARCHAR(100), ");
            // BIGINT columns read back as 64-bit integers (C# long). The FLOAT columns below are
            // SQL Server's 8-byte approximate type and read back as double.
            sb.Append(@"Mandant BIGINT NOT NULL,");
            sb.Append(@"Exportdatum DATETIME,");
            sb.Append(@"PersNummer BIGINT,");
            sb.Append(@"Name VARCHAR(255),");
            sb.Append(@"Nr_Name VARCHAR(255),");
            sb.Append(@"Vorname VARCHAR(255),");
            sb.Append(@"Personengruppe VARCHAR(100),");
            // The four key columns hold at most two characters. Under SQL Server's default
            // settings, an INSERT of a longer value fails with a truncation error instead of being
            // cut short.
            sb.Append(@"KVSchl VARCHAR(2),");
            sb.Append(@"RVSchl VARCHAR(2),");
            sb.Append(@"AVSchl VARCHAR(2),");
            sb.Append(@"PVSchl VARCHAR(2),");
            sb.Append(@"AbrGruppe BIGINT, ");
            // The month is stored both as a DATE and as separate numeric year and month columns.
            // The DDL does not link them, so whoever fills the table must keep AbrMonat_Year and
            // AbrMonat_Month consistent with AbrMonat; the same holds for the AbrZeitpunkt parts
            // below.
            sb.Append(@"AbrMonat DATE, ");
            sb.Append(@"AbrMonat_Year BIGINT,");
            sb.Append(@"AbrMonat_Month BIGINT,");
            sb.Append(@"AbrStatusTxt VARCHAR(255), ");
            sb.Append(@"AbrTyp VARCHAR(255), ");
            sb.Append(@"AbrUser VARCHAR(255), ");
            sb.Append(@"AbrZeitpunkt DATETIME, ");
            sb.Append(@"AbrZeitpunkt_Year BIGINT,");
            sb.Append(@"AbrZeitpunkt_Month BIGINT,");
            sb.Append(@"AbrZeitpunkt_Day BIGINT,");
            sb.Append(@"DirektzusageBeitragPensionAG FLOAT, ");
            sb.Append(@"DirektzusageBeitragPensionAN FLOAT, ");
            sb.Append(@"DLS_Abr_Jahr FLOAT, ");
            sb.Append(@"DLS_Abr_Mon FLOAT, ");
            sb.Append(@"DLS_Abr_Zahl FLOAT, ");
            sb.Append(@"DLS_Anm_Jahr FLOAT, ");
            sb.Append(@"DLS_Anm_Ztr VARCHAR(100), ");
            // DLS_Pers_Nr and DLS_Pers_Version are BIGINT, while the DLS_ year, month and count
            // columns just above are FLOAT. Those therefore read back as double, not long.
            sb.Append(@"DLS_Pers_Nr BIGINT, ");
            sb.Append(@"DLS_Pers_Version BIGINT, ");
            sb.Append(@"Einmalbezug FLOAT, ");
            sb.Append(@"LJ_Abschlag FLOAT, ");
            sb.Append(@"LJ_Gesamtbrutto FLOAT, ");
            sb.Append(@"LJ_Kindergeld FLOAT, ");
            sb.Append(@"LJ_Kirchensteuer FLOAT, ");
            sb.Append(@"LJ_Kirchensteuer_ohnePauschal FLOAT, ");
            sb.Append(@"LJ_Lohnsteuer FLOAT, ");
            sb.Append(@"LJ_Lohnsteuer_ohnePauschal FLOAT, ");
            sb.Append(@"LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer FLOAT, ");
            sb.Append(@"LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto FLOAT, ");
            sb.Append(@"LJ_Pauschalsteuer_Kirchensteuer FLOAT, ");
            sb.Append(@"LJ_Pauschalsteuer_Lohnsteuer FLOAT, ");
            sb.Append(@"LJ_Pauschalsteuer_Solidarzuschlag FLOAT, ");
            sb.Append(@"LJ_Pauschalsteuer_Steuerbrutto FLOAT, ");
            sb.Append(@"LJ_Rentenversicherung_Brutto FLOAT, ");
            sb.Append(@"LJ_Solidarzuschlag FLOAT, ");
            sb.Append(@"LJ_Solidarzuschlag_ohnePauschal FLOAT, ");
            sb.Append(@"LJ_Sozialversicherung_Beitrag_Arbeitgeber FLOAT, ");
            sb.Append(@"LJ_Sozialversicherung_Beitrag_Arbeitnehmer FLOAT, ");
            sb.Append(@"LJ_Steuerbrutto FLOAT, ");
            sb.Append(@"LJ_Steuerbrutto_ohnePauschal FLOAT, ");
            sb.Append(@"LJ_Ueberzahlung FLOAT, ");
            sb.Append(@"LJ_VWL FLOAT, ");
            sb.Append(@"LJ_ZahlbetraegeAusRueckrechnungen FLOAT, ");
            sb.Append(@"LJ_Zahlbetrag FLOAT, ");
            sb.Append(@"LK_Anz_U FLOAT, ");
            sb.Append(@"LK_Ausz_Betr FLOAT, ");
            sb.Append(@"LK_AV_AN FLOAT, ");
            sb.Append(@"LK_AV_AG_D FLOAT, ");
            sb.Append(@"LK_BMG_Kammer_HB FLOAT, ");
            sb.Append(@"LK_BMG_Kammer_SL FLOAT, ");
            sb.Append(@"LK_BMG_Knapp FLOAT, ");
            sb.Append(@"LK_BMG_p_St FLOAT, ");
            sb.Append(@"LK_BMG_p_St37b FLOAT, ");
            sb.Append(@"LK_BMG_VERSFB FLOAT, ");
            sb.Append(@"LK_eb_AL_Ent FLOAT, ");
            sb.Append(@"LK_gKV_AG FLOAT, ");
            sb.Append(@"LK_gPV_AG FLOAT, ");
            sb.Append(@"LK_Kammer_HB FLOAT, ");
            sb.Append(@"LK_Kammer_SL FLOAT, ");
            sb.Append(@"LK_KiGe FLOAT, ");
            sb.Append(@"LK_KiSt_AN FLOAT, ");
            sb.Append(@"LK_KiSt_AN_eb_Bez FLOAT, ");
            sb.Append(@"LK_KiSt_EG FLOAT, ");
            sb.Append(@"LK_KiSt_EG_eb_Bez FLOAT, ");
            sb.Append(@"LK_KV_AN FLOAT, ");
            sb.Append(@"LK_KV_PV_AG FLOAT, ");
            sb.Append(@"LK_LoEL FLOAT, ");
            sb.Append(@"LK_LoEL_KUG FLOAT, ");
            sb.Append(@"LK_LSt_eb_Bez FLOAT, ");
            sb.Append(@"LK_LSt_nach_JA FLOAT, ");
            sb.Append(@"LK_LSt_vor_JA FLOAT, ");
            sb.Append(@"LK_neb_AL_Ent FLOAT, ");
            sb.Append(@"LK_p_AGL_FWA FLOAT, ");
            sb.Append(@"LK_P_KiSt FLOAT, ");
            sb.Append(@"LK_P_LSt FLOAT, ");
            sb.Append(@"LK_P_LSt_37b FLOAT, ");
            sb.Append(@"LK_P_LSt_Knapp FLOAT, ");
            sb.Append(@"LK_P_SolZ FLOAT, ");
            sb.Append(@"LK_pKV_AG FLOAT, ");
            sb.Append(@"LK_priv_KV_PV FLOAT, ");
            sb.Append(@"LK_PV_AN FLOAT, ");
            sb.Append(@"LK_RV_AG_bst FLOAT, ");
            sb.Append(@"LK_RV_AG_ges FLOAT, ");
            sb.Append(@"LK_RV_AN_bst FLOAT, ");
            sb.Append(@"LK_RV_AN_ges FLOAT, ");
            sb.Append(@"LK_SolZ FLOAT, ");
            sb.Append(@"LK_Solz_eb_Bez FLOAT, ");
            sb.Append(@"LK_St_Brutto FLOAT, ");
            sb.Append(@"LK_St_Tage FLOAT, ");
            sb.Append(@"LK_Sterb_Kap_Abf_NzVB FLOAT, ");
            sb.Append(@"LK_stfr_AGL_dHH FLOAT, ");
            sb.Append(@"LK_stfr_AGL_FWA FLOAT, ");
            sb.Append(@"LK_stfr_AL_ATE FLOAT, ");
            sb.Append(@"LK_stfr_AL_DBA FLOAT, ");
            sb.Append(@"LK_stfr_VerpflZ_AuswT FLOAT, ");
            sb.Append(@"LK_SV_AN FLOAT, ");
            sb.Append(@"LK_Vers_Bez FLOAT, ");
            sb.Append(@"LK_Vers_Bez_stbeg_mKj FLOAT, ");
            sb.Append(@"WoechAz FLOAT, ");
            sb.Append(@"WoechStd FLOAT, ");
            sb.Append(@"PensionsfondsBeitragPensionAG FLOAT, ");
            sb.Append(@"PensionsfondsBeitragPensionAN FLOAT, ");
            sb.Append(@"PensionskasseBeitragPensionAG FLOAT, ");
            sb.Append(@"PensionskasseBeitragPensionAN FLOAT, ");
            sb.Append(@"PensionskasseDVBeitragPensionAG FLOAT, ");
            sb.Append(@"PensionskasseDVBeitragPensionAN FLOAT, ");
            sb.Append(@"UnterstuetzungBeitragPensionAG FLOAT, ");
            sb.Append(@"UnterstuetzungBeitragPensionAN FLOAT, ");
            sb.Append(@"StfrBezug FLOAT, ");
            sb.Append(@"PDWPrivNutzung FLOAT, ");
            sb.Append(@"PDWFahrtZurArbeit FLOAT, ");
            sb.Append(@"PDWPauschalAG FLOAT, ");
            sb.Append(@"PDWPauschalAN FLOAT, ");
            sb.Append(@"KVLFDAN FLOAT, ");
            sb.Append(@"KVLFDAG FLOAT, ");
            sb.Append(@"KVFrwZuschuss FLOAT, ");
            sb.Append(@"KVFrwZuschussZusatz FLOAT, ");
            sb.Append(@"RVLFDAN FLOAT, ");
            sb.Append(@"RVLFDAG FLOAT, ");
            sb.Append(@"RVAGZuschuss FLOAT, ");
            sb.Append(@"AVLFDAN FLOAT, ");
            sb.Append(@"AVLFDAG FLOAT, ");
            sb.Append(@"PVLFDAN FLOAT, ");
            sb.Append(@"PVLFDAG FLOAT, ");
            sb.Append(@"PVFrwZuschuss FLOAT, ");
            sb.Append(@"KVLFDANZusatz FLOAT, ");
            sb.Append(@"KVLFDAGZusatz FLOAT, ");
            sb.Append(@"SVPolnBrutto FLOAT, ");
            sb.Append(@"SVPolnAN FLOAT, ");
            sb.Append(@"SVPolnAG FLOAT, ");
            sb.Append(@"Umlage1Lfd FLOAT, ");
            sb.Append(@"Umlage2Lfd FLOAT, ");
            sb.Append(@"Umlage3Lfd FLOAT, ");
            sb.Append(@"UmlageIG FLOAT, ");
            sb.Append(@"WinterBauUml FLOAT, ");
            sb.Append(@"WinterBauUmlAN_AG FLOAT, ");
            sb.Append(@"AzubiUml FLOAT, ");
            sb.Append(@"InsolUml FLOAT, ");
            sb.Append(@"ZVKRegelumlageAG FLOAT, ");
            sb.Append(@"ZVKSonderumlageAG FLOAT, ");
            sb.Append(@"ZVKZusatzuml FLOAT, ");
            sb.Append(@"ErstattLfzg FLOAT, ");
            sb.Append(@"ErstattLfzArbEntg FLOAT, ");
            sb.Append(@"ErstattLfzArbSVAnt FLOAT, ");
            sb.Append(@"ErstattLfzMutter FLOAT, ");
            sb.Append(@"ErstattLfzBeschVerbEntg FLOAT, ");
            sb.Append(@"ErstattLfzBeschVerbSVAnt FLOAT, ");
            sb.Append(@"ErstattungKugSKug FLOAT, ");
            sb.Append(@"ErstattungBau FLOAT, ");
            sb.Append(@"StfrFahrgeld FLOAT, ");
            sb.Append(@"ZusatzrenteBauBeitragPensionAG FLOAT, ");
            sb.Append(@"ZVK1PrzBeitragPensionAG FLOAT, ");
            sb.Append(@"KVANLJ FLOAT, ");
            sb.Append(@"KVAGLJ FLOAT, ");
            sb.Append(@"KVANZusatzLJ FLOAT, ");
            sb.Append(@"KVAGZusatzLJ FLOAT, ");
            sb.Append(@"RVANLJ FLOAT, ");
            sb.Append(@"RVAGLJ FLOAT, ");
            sb.Append(@"AVANLJ FLOAT, ");
            sb.Append(@"AVAGLJ FLOAT, ");
            sb.Append(@"PVANLJ FLOAT, ");
            sb.Append(@"PVAGLJ FLOAT, ");
            sb.Append(@"UML1LJ FLOAT, ");
            sb.Append(@"UML2LJ FLOAT, ");
            sb.Append(@"UML3LJ FLOAT, ");
            sb.Append(@"UMlIGLJ FLOAT, ");
            sb.Append(@"ZVKBeitragGew FLOAT, ");
            sb.Append(@"ZVKBeitragAng FLOAT, ");
            sb.Append(@"ZVKBeitragAzubi FLOAT, ");
            sb.Append(@"ZVKSanierung FLOAT, ");
            sb.Append(@"SVBruttoUngek FLOAT, ");
            sb.Append(@"KVBruttoLfd FLOAT, ");
            sb.Append(@"RVBruttoLfd FLOAT, ");
            sb.Append(@"AVBruttoLfd FLOAT, ");
            sb.Append(@"PVBruttoLfd FLOAT, ");
            sb.Append(@"KVEBZverbeitr FLOAT, ");
            sb.Append(@"RVEBZverbeitr FLOAT, ");
            sb.Append(@"AVEBZverbeitr FLOAT, ");
            sb.Append(@"PVEBZverbeitr FLOAT, ");
            sb.Append(@"NettoAbBezug FLOAT, ");
            sb.Append(@"InflationsAusgleichsPraemie FLOAT, ");
            // The PauschLst and PauschLstAN series each run from suffix 1 to 12 in order. The
            // number exists only in the column name, so a query that needs all twelve has to list
            // or sum them one by one.
            sb.Append(@"PauschLst1 FLOAT, ");
            sb.Append(@"PauschLst2 FLOAT, ");
            sb.Append(@"PauschLst3 FLOAT, ");
            sb.Append(@"PauschLst4 FLOAT, ");
            sb.Append(@"PauschLst5 FLOAT, ");
            sb.Append(@"PauschLst6 FLOAT, ");
            sb.Append(@"PauschLst7 FLOAT, ");
            sb.Append(@"PauschLst8 FLOAT, ");
            sb.Append(@"PauschLst9 FLOAT, ");
            sb.Append(@"PauschLst10 FLOAT, ");
            sb.Append(@"PauschLst11 FLOAT, ");
            sb.Append(@"PauschLst12 FLOAT, ");
            sb.Append(@"PauschLstAN1 FLOAT, ");
            sb.Append(@"PauschLstAN2 FLOAT, ");
            sb.Append(@"PauschLstAN3 FLOAT, ");
            sb.Append(@"PauschLstAN4 FLOAT, ");
            sb.Append(@"PauschLstAN5 FLOAT, ");
            sb.Append(@"PauschLstAN6 FLOAT, ");
            sb.Append(@"PauschLstAN7 FLOAT, ");
            sb.Append(@"PauschLstAN8 FLOAT, ");
            sb.Append(@"PauschLstAN9 FLOAT, ");
            sb.Append(@"PauschLstAN10 FLOAT, ");
            sb.Append(@"PauschLstAN11 FLOAT, ");
            sb.Append(@"PauschLstAN12 FLOAT, ");
            // The digit after PauschKist selects the series (1, 2 or 3) and the remaining digits
            // run from 1 to 12. PauschKist110 is therefore the tenth column of series 1 and
            // PauschKist112 the twelfth, not numbers above one hundred. PauschKist1AN1 to
            // PauschKist1AN12 follow the same pattern with AN inserted.
            sb.Append(@"PauschKist11 FLOAT, ");
            sb.Append(@"PauschKist12 FLOAT, ");
            sb.Append(@"PauschKist13 FLOAT, ");
            sb.Append(@"PauschKist14 FLOAT, ");
            sb.Append(@"PauschKist15 FLOAT, ");
            sb.Append(@"PauschKist16 FLOAT, ");
            sb.Append(@"PauschKist17 FLOAT, ");
            sb.Append(@"PauschKist18 FLOAT, ");
            sb.Append(@"PauschKist19 FLOAT, ");
            sb.Append(@"PauschKist110 FLOAT, ");
            sb.Append(@"PauschKist111 FLOAT, ");
            sb.Append(@"PauschKist112 FLOAT, ");
            sb.Append(@"PauschKist1AN1 FLOAT, ");
            sb.Append(@"PauschKist1AN2 FLOAT, ");
            sb.Append(@"PauschKist1AN3 FLOAT, ");
            sb.Append(@"PauschKist1AN4 FLOAT, ");
            sb.Append(@"PauschKist1AN5 FLOAT, ");
            sb.Append(@"PauschKist1AN6 FLOAT, ");
            sb.Append(@"PauschKist1AN7 FLOAT, ");
            sb.Append(@"PauschKist1AN8 FLOAT, ");
            sb.Append(@"PauschKist1AN9 FLOAT, ");
            sb.Append(@"PauschKist1AN10 FLOAT, ");
            sb.Append(@"PauschKist1AN11 FLOAT, ");
            sb.Append(@"PauschKist1AN12 FLOAT, ");
            // Series 2 repeats the layout of series 1: PauschKist21 to PauschKist212, then
            // PauschKist2AN1 to PauschKist2AN12.
            sb.Append(@"PauschKist21 FLOAT, ");
            sb.Append(@"PauschKist22 FLOAT, ");
            sb.Append(@"PauschKist23 FLOAT, ");
            sb.Append(@"PauschKist24 FLOAT, ");
            sb.Append(@"PauschKist25 FLOAT, ");
            sb.Append(@"PauschKist26 FLOAT, ");
            sb.Append(@"PauschKist27 FLOAT, ");
            sb.Append(@"PauschKist28 FLOAT, ");
            sb.Append(@"PauschKist29 FLOAT, ");
            sb.Append(@"PauschKist210 FLOAT, ");
            sb.Append(@"PauschKist211 FLOAT, ");
            sb.Append(@"PauschKist212 FLOAT, ");
            sb.Append(@"PauschKist2AN1 FLOAT, ");
            sb.Append(@"PauschKist2AN2 FLOAT, ");
            sb.Append(@"PauschKist2AN3 FLOAT, ");
            sb.Append(@"PauschKist2AN4 FLOAT, ");
            sb.Append(@"PauschKist2AN5 FLOAT, ");
            sb.Append(@"PauschKist2AN6 FLOAT, ");
            sb.Append(@"PauschKist2AN7 FLOAT, ");
            sb.Append(@"PauschKist2AN8 FLOAT, ");
            sb.Append(@"PauschKist2AN9 FLOAT, ");
            sb.Append(@"PauschKist2AN10 FLOAT, ");
            sb.Append(@"PauschKist2AN11 FLOAT, ");
            sb.Append(@"PauschKist2AN12 FLOAT, ");
            // Series 3 uses the same naming up to PauschKist3AN12, so the three series give 72
            // columns in total, 24 per series.
            sb.Append(@"PauschKist31 FLOAT, ");
            sb.Append(@"PauschKist32 FLOAT, ");
            sb.Append(@"PauschKist33 FLOAT, ");
            sb.Append(@"PauschKist34 FLOAT, ");
            sb.Append(@"PauschKist35 FLOAT, ");
            sb.Append(@"PauschKist36 FLOAT, ");
            sb.Append(@"PauschKist37 FLOAT, ");
            sb.Append(@"PauschKist38 FLOAT, ");
            sb.Append(@"PauschKist39 FLOAT, ");
            sb.Append(@"PauschKist310 FLOAT, ");
            sb.Append(@"PauschKist311 FLOAT, ");
            sb.Append(@"PauschKist312 FLOAT, ");
            sb.Append(@"PauschKist3AN1 FLOAT, ");
            sb.Append(@"PauschKist3AN2 FLOAT, ");
            sb.Append(@"PauschKist3AN3 FLOAT, ");
            sb.Append(@"PauschKist3AN4 FLOAT, ");
            sb.Append(@"PauschKist3AN5 FLOAT, ");
            sb.Append(@"PauschKist3AN6 FLOAT, ");
            sb.Append(@"PauschKist3AN7 FLOAT, ");
            sb.Append(@"PauschKist3AN8 FLOAT, ");
            sb.Append(@"PauschKist3AN9 FLOAT, ");
            sb.Append(@"PauschKist3AN10 FLOAT, ");
            sb.Append(@"PauschKist3AN11 FLOAT, ");
            sb.Append(@"PauschKist3AN12 FLOAT, ");
            // The PauschSoli columns go back to plain suffixes 1 to 12, like PauschLst, with no
            // series digit.
            sb.Append(@"PauschSoli1 FLOAT, ");
            sb.Append(@"PauschSoli2 FLOAT, ");
            sb.Append(@"PauschSoli3 FLOAT, ");
            sb.Append(@"PauschSoli4 FLOAT, ");
            sb.Append(@"PauschSoli5 FLOAT, ");
            sb.Append(@"PauschSoli6 FLOAT, ");
            sb.Append(@"PauschSoli7 FLOAT, ");
            sb.Append(@"PauschSoli8 FLOAT, ");
            sb.Append(@"PauschSoli9 FLOAT, ");
            sb.Append(@"PauschSoli10 FLOAT, ");
            sb.Append(@"PauschSoli11 FLOAT, ");
            sb.Append(@"PauschSoli12 FLOAT, ");
            sb.Append(@"PauschSoliAN1 FLOAT, ");
            sb.Append(@"PauschSoliAN2 FLOAT, ");
            sb.Append(@"PauschSoliAN3 FLOAT, ");
            sb.Append(@"PauschSoliAN4 FLOAT, ");
            sb.Append(@"PauschSoliAN5 FLOAT, ");
            sb.Append(@"PauschSoliAN6 FLOAT, ");
            sb.Append(@"PauschSoliAN7 FLOAT, ");
            sb.Append(@"PauschSoliAN8 FLOAT, ");
            sb.Append(@"PauschSoliAN9 FLOAT, ");
            sb.Append(@"PauschSoliAN10 FLOAT, ");
            sb.Append(@"PauschSoliAN11 FLOAT, ");
            sb.Append(@"PauschSoliAN12 FLOAT, ");
            sb.Append(@"GeringfPauschLohnSteuer FLOAT, ");
            sb.Append(@"GeringfPauschLohnSteuerAN FLOAT, ");
            sb.Append(@"Gesamtbrutto FLOAT, ");
            sb.Append(@"Steuerbrutto FLOAT, ");
            sb.Append(@"SVEinmalbezug FLOAT, ");
            sb.Append(@"SVEBZVJ FLOAT, ");
            sb.Append(@"EBZLohnsteuer FLOAT, ");
            sb.Append(@"EBZKirchSteuer FLOAT, ");
            sb.Append(@"EBZSolidarzusch FLOAT, ");

            // From here on the fragments end in a bare comma with no trailing space; the joined
            // SQL is valid either way.
            sb.Append(@"UrlaubLfdJahr FLOAT,");
            sb.Append(@"UrlaubVorjahr FLOAT,");
            sb.Append(@"Sonderurlaub FLOAT,");
            sb.Append(@"UrlaubErhalten FLOAT,");
            sb.Append(@"UrlaubGenommeneTageLfdJahr FLOAT,");
            sb.Append(@"UrlaubVerbleibend FLOAT,");
            sb.Append(@"UrlGeplant FLOAT,");
            sb.Append(@"UrlUrlRueckstellungsliste FLOAT,");
            sb.Append(@"UrlaubsanspruchJahrErrechnet FLOAT,");
            sb.Append(@"IsUrlaubsanspruchJahrErrechnet FLOAT,");
            // The constraint is last and has no trailing comma, so a new column must go above it;
            // appending a column after this line would first need a comma added here. SQL Server
            // accepts the reference only if StammPersonal already exists with DlsId as its primary
            // key or a unique column. Because DlsId is nullable, rows with NULL skip the check,
            // while any non-null DlsId must match an existing StammPersonal row.
            sb.Append(@"CONSTRAINT FK_LohnKonten_DlsId FOREIGN KEY ([DlsId]) REFERENCES StammPersonal([DlsId])");
            // Closes the column list. A single statement like this needs no terminating semicolon
            // in T-SQL.
            sb.Append(@")");

            // An INSERT that names no columns must give its values in exactly the order of the
            // Appends above, so moving a line changes how such inserts map. No primary key is
            // declared, so once created the table accepts duplicate rows.
            return sb;
        }

        /// <summary>
        /// Builds the LohnStatus statement the same way as LohnKonten: comma-terminated fragments
        /// joined without separators and closed by a foreign-key constraint that must stay last.
        /// </summary>
        private StringBuilder Create_Table_Lohn_Status()
        {
            StringBuilder sb = new StringBuilder();

            // As with LohnKonten, there is no existence check and no primary key, so a second run
            // fails and duplicate rows are accepted once the table exists.
            sb.Append(@"CREATE TABLE LohnStatus (");
            // Unlike in LohnKonten, OrgId has no default here, so every INSERT has to supply it
            // explicitly.
            sb.Append(@"OrgId VARCHAR(100) NOT NULL, ");
            sb.Append(@"OrgIdName VARCHAR(100) NOT NULL, ");
            sb.Append(@"Exportdatum DATETIME, ");
            // MandantId is NOT NULL and is also the foreign-key column, so every row must name an
            // existing StammMandant row. Unlike the nullable DlsId in LohnKonten, a row cannot be
            // stored without that link.
            sb.Append(@"MandantId VARCHAR(100) NOT NULL,");
            sb.Append(@"Mandant BIGINT NOT NULL,");
            // As in LohnKonten, the DATE and its split year and month columns are independent, and
            // keeping them consistent is left to the writer.
            sb.Append(@"AbrMonat DATE, ");
            sb.Append(@"AbrMonat_Year BIGINT,");
            sb.Append(@"AbrMonat_Month BIGINT,");
            // Every remaining column is nullable free text of up to 255 characters, so a row can
            // carry any subset of them.
            sb.Append(@"Aktion_Undefiniert VARCHAR(255), ");
            sb.Append(@"Manuell VARCHAR(255), ");
            sb.Append(@"Abrechnung VARCHAR(255), ");
            sb.Append(@"ELO2 VARCHAR(255), ");
            sb.Append(@"LStAnmeldung VARCHAR(255), ");
            sb.Append(@"LStBescheinigung VARCHAR(255), ");
            sb.Append(@"Beitragsmeldung VARCHAR(255), ");
            sb.Append(@"BeitragsmeldungBNZ VARCHAR(255), ");
            sb.Append(@"BeitragsmeldungBNV VARCHAR(255), ");
            sb.Append(@"DEUEVMeldung VARCHAR(255), ");
            sb.Append(@"AAGAntrag VARCHAR(255), ");
            sb.Append(@"ZahlstellenMeldung VARCHAR(255), ");
            sb.Append(@"ZVKMeldung VARCHAR(255), ");
            sb.Append(@"ZVKMeldungMaler VARCHAR(255), ");
            sb.Append(@"Buchungsbeleg VARCHAR(255), ");
            sb.Append(@"Verdiensterhebung VARCHAR(255), ");
            sb.Append(@"Zahlung_AN VARCHAR(255), ");
            sb.Append(@"Zahlung_Finanzamt VARCHAR(255), ");
            sb.Append(@"Zahlung_Krankenkasse VARCHAR(255), ");
            sb.Append(@"Zahlung_ZVK VARCHAR(255), ");
            sb.Append(@"StateZahlFormGehalt VARCHAR(255), ");
            sb.Append(@"StateZahlFormVWL VARCHAR(255), ");
            sb.Append(@"StateZahlFormDauerauftrag VARCHAR(255), ");
            sb.Append(@"StateZahlFormPfaendung VARCHAR(255), ");
            sb.Append(@"StateZahlFormAbschlag VARCHAR(255), ");
            sb.Append(@"StateZahlFormKKBeitrag VARCHAR(255), ");
            sb.Append(@"StateZahlFormZVKULAK VARCHAR(255), ");
            sb.Append(@"StateZahlFormZVKOFD VARCHAR(255), ");
            sb.Append(@"StateZahlFormZVKAllg VARCHAR(255), ");
            sb.Append(@"StateZahlFormGruppenunfallFirma VARCHAR(255), ");
            sb.Append(@"StateZahlFormFALohnsteuer VARCHAR(255), ");
            sb.Append(@"StateZahlFormWertguthaben VARCHAR(255), ");
            sb.Append(@"StateZahlFormAuslSV VARCHAR(255), ");
            sb.Append(@"MeldungGeruestbau VARCHAR(255), ");
            sb.Append(@"UploadPZ VARCHAR(255), ");
            sb.Append(@"MeldungBAUDD VARCHAR(255), ");
            sb.Append(@"Lohnnachweis VARCHAR(255), ");
            // This constraint needs StammMandant to exist, with MandantId as its primary key or a
            // unique column, before the statement runs. The same dependency means LohnStatus must
            // be dropped before StammMandant can be.
            sb.Append(@"CONSTRAINT FK_LohnStatus_MandantId FOREIGN KEY ([MandantId]) REFERENCES StammMandant([MandantId])");
            sb.Append(@")");

            // Returned without being run, like the other builders; the caller decides when the
            // table is created.
            return sb;
        }

        /// <summary>
        /// Builds the WkBBS statement. It is the only one of the three tables with a primary key
        /// and the only one without a foreign key, so its creation does not depend on any other
        /// table existing.
        /// </summary>
        private StringBuilder Create_Table_WkBBS()
        {

            StringBuilder sb = new StringBuilder();

            sb.Append(@"CREATE TABLE WkBBS (");
            // Id is the primary-key column declared at the end. It is text, so uniqueness is
            // decided by string comparison under the column's collation, and an INSERT that
            // repeats an existing Id fails.
            sb.Append(@"Id VARCHAR(255) NOT NULL, ");
            // ErstelltAm and GeaendertAm are nullable and have no defaults, so the table never
            // fills them itself; a writer has to set both.
            sb.Append(@"ErstelltAm DATETIME,");
            sb.Append(@"GeaendertAm DATETIME,");
            // The four Sql_ columns and srvrolemember are NOT NULL without defaults, so an INSERT
            // that omits any of them is rejected.
            sb.Append(@"Sql_Server VARCHAR(255) NOT NULL, ");
            sb.Append(@"Sql_Database VARCHAR(255) NOT NULL, ");
            sb.Append(@"Sql_Login VARCHAR(255) NOT NULL, ");
            sb.Append(@"Sql_User VARCHAR(255) NOT NULL, ");
            sb.Append(@"srvrolemember VARCHAR(50) NOT NULL, ");
            // From here every column is a nullable VARCHAR(10) whose name matches a table name,
            // such as LohnKonten, LohnStatus or WkBBS itself; SQL Server allows a column to share
            // its table's name. Under default settings, values longer than ten characters fail
            // with a truncation error.
            sb.Append(@"AusgeziffertePostenDebitoren VARCHAR(10), ");
            sb.Append(@"AusgeziffertePostenKreditoren VARCHAR(10), ");
            sb.Append(@"BilanzGuv VARCHAR(10), ");
            sb.Append(@"FreieFelderMandant VARCHAR(10), ");
            sb.Append(@"FreieFelderStamm VARCHAR(10), ");
            sb.Append(@"KanzLeistungen VARCHAR(10), ");
            sb.Append(@"KanzMitarbeiter VARCHAR(10), ");
            sb.Append(@"KanzRechnungsausgangsbuch VARCHAR(10), ");
            sb.Append(@"KanzRechnungspositionen VARCHAR(10), ");
            sb.Append(@"KanzVorgaenge VARCHAR(10), ");
            sb.Append(@"KontenblattDebitoren VARCHAR(10), ");
            sb.Append(@"KontenblattKreditoren VARCHAR(10), ");
            sb.Append(@"KontenblattSachkonten VARCHAR(10), ");
            sb.Append(@"Kost1Bewegung VARCHAR(10), ");
            sb.Append(@"Kost1Plan VARCHAR(10), ");
            sb.Append(@"Kost2Bewegung VARCHAR(10), ");
            sb.Append(@"Kost2Plan VARCHAR(10), ");
            sb.Append(@"LohnBewegungen VARCHAR(10), ");
            sb.Append(@"LohnKonten VARCHAR(10), ");
            sb.Append(@"LohnKrankenkassen VARCHAR(10), ");
            sb.Append(@"LohnLohnarten VARCHAR(10), ");
            sb.Append(@"LohnStatus VARCHAR(10), ");
            sb.Append(@"OffenePostenDebitoren VARCHAR(10), ");
            sb.Append(@"OffenePostenKreditoren VARCHAR(10), ");
            sb.Append(@"Protocol VARCHAR(10), ");
            sb.Append(@"SaldenDebitoren VARCHAR(10), ");
            sb.Append(@"SaldenKreditoren VARCHAR(10), ");
            sb.Append(@"SaldenSachkonten VARCHAR(10), ");
            sb.Append(@"StammDebitoren VARCHAR(10), ");
            sb.Append(@"StammKost1 VARCHAR(10), ");
            sb.Append(@"StammKost2 VARCHAR(10), ");
            sb.Append(@"StammKreditoren VARCHAR(10), ");
            sb.Append(@"StammMandant VARCHAR(10), ");
            sb.Append(@"StammPersonal VARCHAR(10), ");
            sb.Append(@"StammSachkonten VARCHAR(10), ");
            sb.Append(@"StammUnterkonten VARCHAR(10), ");
            sb.Append(@"SteuerSL VARCHAR(10), ");
            sb.Append(@"WkBBS VARCHAR(10), ");
            sb.Append(@"Wirtschaftsjahre VARCHAR(10), ");
            sb.Append(@"WkDatenbank VARCHAR(10), ");
            sb.Append(@"Zahlungskonditionen VARCHAR(10), ");
            // The PRIMARY KEY clause is last and has no trailing comma, so new columns must go
            // above it. SQL Server backs it with a unique index on Id.
            sb.Append(@"CONSTRAINT [PK_WkBBS] PRIMARY KEY ([Id])");
            sb.Append(@")");

            // Returned as a builder, so the table appears only once a caller executes its text.
            return sb;
        }
    }
}
