/*
 * Loads payroll account rows into a SQL Server table through SqlBulkCopy. The one method here gets
 * a connection from Sql_Helper using the server, database, user and password fields held by the
 * rest of this partial class. It registers a same-name column mapping for each column to be sent.
 * It then copies every public instance property of each LohnKonten in the incoming list into a
 * DataTable row. The filled table goes to WriteToServerWithStringLengthHandling together with the
 * connection and the configured bulk copy, and the caller learns the outcome only from the bool
 * result, because failures are logged rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class BulkInsert2
    {
        /// <summary>
        /// Writes payroll account records into the table named by tabellenname in one bulk copy.
        /// Every element of list must be a non-null LohnKonten. Its public properties become
        /// DataTable columns, and the mappings below decide which of them are sent. The list is
        /// consumed and is empty on return. Failures are logged and return false instead of being
        /// thrown, except when list itself is null. An empty list still opens the connection and
        /// builds an empty table.
        /// </summary>
        internal bool Insert_Lohn_LohnKonten(List<IDataItem> list, string tabellenname)
        {
            // The try covers the whole method body so that the finally below empties the list
            // however the method leaves: an early return when the database check fails, false from
            // the catch, or a completed write that returns true.
            try
            {
                // The helper hands back the connection and, through the out parameter, whether the
                // target database exists. That flag is the only thing checked before the bulk copy
                // is built. The using statement disposes the connection on every way out of this
                // block, including the early return below.
                using (SqlConnection sql_conn = Sql_Helper.ErstelleVerbindung_Datenbank(server: server, database: database, user: user, password: password,
                        out bool datenbankExistiert))
                {
                    // Überprüfen, ob die Datenbank existiert

                    if (!datenbankExistiert)
                    {
                        // A missing database is logged with the same generic bulk copy connection
                        // message and no exception, so the log entry does not name the database or
                        // the table.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // Returning here skips the bulk copy entirely. The finally block still
                        // runs and clears the list, so the caller's items are gone even though
                        // nothing was written.
                        return false;
                    }
                    // The bulk copy works over the connection from the helper instead of its own
                    // connection string, and its using block sits inside the connection's, so it
                    // is disposed first. BatchSize is not set here, so it keeps its default of 0,
                    // which sends all rows of a write as one batch.
                    using (SqlBulkCopy sql_bulkCopy = new SqlBulkCopy(sql_conn))
                    {
                        // The name is passed through unchanged, so whatever the caller supplies,
                        // including a schema-qualified name, is the target. A table that does not
                        // exist only shows up as an exception when the write runs, and the catch
                        // turns that into false.
                        sql_bulkCopy.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is in seconds, and 0 would mean no limit. Because the
                        // whole list goes out in one write, this value bounds the load of the
                        // entire list, not a single row.
                        sql_bulkCopy.BulkCopyTimeout = Statics.TimeoutInsert;
                        // Each mapping pairs a DataTable column with a destination column of the
                        // same name. Once any mapping is present, SqlBulkCopy copies only mapped
                        // columns. A LohnKonten property without a line here is built into the
                        // table but never sent, and a destination column without one gets its
                        // default or NULL. Every name here must exist both among the DataTable
                        // columns, which come from the property names, and in the destination
                        // table. If one is missing, the write throws and the method returns false.
                        sql_bulkCopy.ColumnMappings.Add("OrgId", "OrgId");
                        sql_bulkCopy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        sql_bulkCopy.ColumnMappings.Add("MandantId", "MandantId");
                        sql_bulkCopy.ColumnMappings.Add("Mandant", "Mandant");
                        sql_bulkCopy.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        sql_bulkCopy.ColumnMappings.Add("PersId", "PersId");
                        sql_bulkCopy.ColumnMappings.Add("SatzId", "SatzId");
                        sql_bulkCopy.ColumnMappings.Add("DlsId", "DlsId");
                        sql_bulkCopy.ColumnMappings.Add("PersNummer", "PersNummer");
                        sql_bulkCopy.ColumnMappings.Add("Name", "Name");
                        sql_bulkCopy.ColumnMappings.Add("Nr_Name", "Nr_Name");
                        sql_bulkCopy.ColumnMappings.Add("Vorname", "Vorname");
                        sql_bulkCopy.ColumnMappings.Add("Personengruppe", "Personengruppe");
                        sql_bulkCopy.ColumnMappings.Add("KVSchl", "KVSchl");
                        sql_bulkCopy.ColumnMappings.Add("RVSchl", "RVSchl");
                        sql_bulkCopy.ColumnMappings.Add("AVSchl", "AVSchl");
                        sql_bulkCopy.ColumnMappings.Add("PVSchl", "PVSchl");
                        sql_bulkCopy.ColumnMappings.Add("AbrGruppe", "AbrGruppe");
                        sql_bulkCopy.ColumnMappings.Add("AbrMonat", "AbrMonat");
                        // The year and month parts are their own columns next to the combined
                        // value. They hold whatever the LohnKonten properties return, and nothing
                        // in this method keeps them consistent with AbrMonat.
                        sql_bulkCopy.ColumnMappings.Add("AbrMonat_Year", "AbrMonat_Year");
                        sql_bulkCopy.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");
                        sql_bulkCopy.ColumnMappings.Add("AbrStatusTxt", "AbrStatusTxt");
                        sql_bulkCopy.ColumnMappings.Add("AbrTyp", "AbrTyp");
                        sql_bulkCopy.ColumnMappings.Add("AbrUser", "AbrUser");
                        sql_bulkCopy.ColumnMappings.Add("AbrZeitpunkt", "AbrZeitpunkt");
                        sql_bulkCopy.ColumnMappings.Add("AbrZeitpunkt_Year", "AbrZeitpunkt_Year");
                        sql_bulkCopy.ColumnMappings.Add("AbrZeitpunkt_Month", "AbrZeitpunkt_Month");
                        sql_bulkCopy.ColumnMappings.Add("AbrZeitpunkt_Day", "AbrZeitpunkt_Day");
                        sql_bulkCopy.ColumnMappings.Add("DirektzusageBeitragPensionAG", "DirektzusageBeitragPensionAG");
                        sql_bulkCopy.ColumnMappings.Add("DirektzusageBeitragPensionAN", "DirektzusageBeitragPensionAN");
                        // SqlBulkCopy matches mappings by name, so a block like this one can be
                        // moved or extended without regard to column positions in the DataTable or
                        // in the destination table.
                        sql_bulkCopy.ColumnMappings.Add("DLS_Abr_Jahr", "DLS_Abr_Jahr");
                        sql_bulkCopy.ColumnMappings.Add("DLS_Abr_Mon", "DLS_Abr_Mon");
                        sql_bulkCopy.ColumnMappings.Add("DLS_Abr_Zahl", "DLS_Abr_Zahl");
                        sql_bulkCopy.ColumnMappings.Add("DLS_Anm_Jahr", "DLS_Anm_Jahr");
                        sql_bulkCopy.ColumnMappings.Add("DLS_Anm_Ztr", "DLS_Anm_Ztr");
                        sql_bulkCopy.ColumnMappings.Add("DLS_Pers_Nr", "DLS_Pers_Nr");
                        sql_bulkCopy.ColumnMappings.Add("DLS_Pers_Version", "DLS_Pers_Version");
                        sql_bulkCopy.ColumnMappings.Add("Einmalbezug", "Einmalbezug");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Abschlag", "LJ_Abschlag");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Gesamtbrutto", "LJ_Gesamtbrutto");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Kindergeld", "LJ_Kindergeld");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Kirchensteuer", "LJ_Kirchensteuer");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Kirchensteuer_ohnePauschal", "LJ_Kirchensteuer_ohnePauschal");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Lohnsteuer", "LJ_Lohnsteuer");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Lohnsteuer_ohnePauschal", "LJ_Lohnsteuer_ohnePauschal");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer", "LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto", "LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Pauschalsteuer_Kirchensteuer", "LJ_Pauschalsteuer_Kirchensteuer");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Pauschalsteuer_Lohnsteuer", "LJ_Pauschalsteuer_Lohnsteuer");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Pauschalsteuer_Solidarzuschlag", "LJ_Pauschalsteuer_Solidarzuschlag");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Pauschalsteuer_Steuerbrutto", "LJ_Pauschalsteuer_Steuerbrutto");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Rentenversicherung_Brutto", "LJ_Rentenversicherung_Brutto");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Solidarzuschlag", "LJ_Solidarzuschlag");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Solidarzuschlag_ohnePauschal", "LJ_Solidarzuschlag_ohnePauschal");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Sozialversicherung_Beitrag_Arbeitgeber", "LJ_Sozialversicherung_Beitrag_Arbeitgeber");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Sozialversicherung_Beitrag_Arbeitnehmer", "LJ_Sozialversicherung_Beitrag_Arbeitnehmer");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Steuerbrutto", "LJ_Steuerbrutto");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Steuerbrutto_ohnePauschal", "LJ_Steuerbrutto_ohnePauschal");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Ueberzahlung", "LJ_Ueberzahlung");
                        sql_bulkCopy.ColumnMappings.Add("LJ_VWL", "LJ_VWL");
                        sql_bulkCopy.ColumnMappings.Add("LJ_ZahlbetraegeAusRueckrechnungen", "LJ_ZahlbetraegeAusRueckrechnungen");
                        sql_bulkCopy.ColumnMappings.Add("LJ_Zahlbetrag", "LJ_Zahlbetrag");
                        // The LK_ block follows the same name-for-name rule. If a property in
                        // LohnKonten is renamed without renaming it here, the whole write fails
                        // instead of skipping that one column.
                        sql_bulkCopy.ColumnMappings.Add("LK_Anz_U", "LK_Anz_U");
                        sql_bulkCopy.ColumnMappings.Add("LK_Ausz_Betr", "LK_Ausz_Betr");
                        sql_bulkCopy.ColumnMappings.Add("LK_AV_AN", "LK_AV_AN");
                        sql_bulkCopy.ColumnMappings.Add("LK_AV_AG_D", "LK_AV_AG_D");
                        sql_bulkCopy.ColumnMappings.Add("LK_BMG_Kammer_HB", "LK_BMG_Kammer_HB");
                        sql_bulkCopy.ColumnMappings.Add("LK_BMG_Kammer_SL", "LK_BMG_Kammer_SL");
                        sql_bulkCopy.ColumnMappings.Add("LK_BMG_Knapp", "LK_BMG_Knapp");
                        sql_bulkCopy.ColumnMappings.Add("LK_BMG_p_St", "LK_BMG_p_St");
                        sql_bulkCopy.ColumnMappings.Add("LK_BMG_p_St37b", "LK_BMG_p_St37b");
                        sql_bulkCopy.ColumnMappings.Add("LK_BMG_VERSFB", "LK_BMG_VERSFB");
                        sql_bulkCopy.ColumnMappings.Add("LK_eb_AL_Ent", "LK_eb_AL_Ent");
                        sql_bulkCopy.ColumnMappings.Add("LK_gKV_AG", "LK_gKV_AG");
                        sql_bulkCopy.ColumnMappings.Add("LK_gPV_AG", "LK_gPV_AG");
                        sql_bulkCopy.ColumnMappings.Add("LK_Kammer_HB", "LK_Kammer_HB");
                        sql_bulkCopy.ColumnMappings.Add("LK_Kammer_SL", "LK_Kammer_SL");
                        sql_bulkCopy.ColumnMappings.Add("LK_KiGe", "LK_KiGe");
                        sql_bulkCopy.ColumnMappings.Add("LK_KiSt_AN", "LK_KiSt_AN");
                        sql_bulkCopy.ColumnMappings.Add("LK_KiSt_AN_eb_Bez", "LK_KiSt_AN_eb_Bez");
                        sql_bulkCopy.ColumnMappings.Add("LK_KiSt_EG", "LK_KiSt_EG");
                        sql_bulkCopy.ColumnMappings.Add("LK_KiSt_EG_eb_Bez", "LK_KiSt_EG_eb_Bez");
                        sql_bulkCopy.ColumnMappings.Add("LK_KV_AN", "LK_KV_AN");
                        sql_bulkCopy.ColumnMappings.Add("LK_KV_PV_AG", "LK_KV_PV_AG");
                        sql_bulkCopy.ColumnMappings.Add("LK_LoEL", "LK_LoEL");
                        sql_bulkCopy.ColumnMappings.Add("LK_LoEL_KUG", "LK_LoEL_KUG");
                        sql_bulkCopy.ColumnMappings.Add("LK_LSt_eb_Bez", "LK_LSt_eb_Bez");
                        sql_bulkCopy.ColumnMappings.Add("LK_LSt_nach_JA", "LK_LSt_nach_JA");
                        sql_bulkCopy.ColumnMappings.Add("LK_LSt_vor_JA", "LK_LSt_vor_JA");
                        sql_bulkCopy.ColumnMappings.Add("LK_neb_AL_Ent", "LK_neb_AL_Ent");
                        sql_bulkCopy.ColumnMappings.Add("LK_p_AGL_FWA", "LK_p_AGL_FWA");
                        sql_bulkCopy.ColumnMappings.Add("LK_P_KiSt", "LK_P_KiSt");
                        sql_bulkCopy.ColumnMappings.Add("LK_P_LSt", "LK_P_LSt");
                        sql_bulkCopy.ColumnMappings.Add("LK_P_LSt_37b", "LK_P_LSt_37b");
                        sql_bulkCopy.ColumnMappings.Add("LK_P_LSt_Knapp", "LK_P_LSt_Knapp");
                        sql_bulkCopy.ColumnMappings.Add("LK_P_SolZ", "LK_P_SolZ");
                        sql_bulkCopy.ColumnMappings.Add("LK_pKV_AG", "LK_pKV_AG");
                        sql_bulkCopy.ColumnMappings.Add("LK_priv_KV_PV", "LK_priv_KV_PV");
                        sql_bulkCopy.ColumnMappings.Add("LK_PV_AN", "LK_PV_AN");
                        sql_bulkCopy.ColumnMappings.Add("LK_RV_AG_bst", "LK_RV_AG_bst");
                        sql_bulkCopy.ColumnMappings.Add("LK_RV_AG_ges", "LK_RV_AG_ges");
                        sql_bulkCopy.ColumnMappings.Add("LK_RV_AN_bst", "LK_RV_AN_bst");
                        sql_bulkCopy.ColumnMappings.Add("LK_RV_AN_ges", "LK_RV_AN_ges");
                        sql_bulkCopy.ColumnMappings.Add("LK_SolZ", "LK_SolZ");
                        sql_bulkCopy.ColumnMappings.Add("LK_Solz_eb_Bez", "LK_Solz_eb_Bez");
                        sql_bulkCopy.ColumnMappings.Add("LK_St_Brutto", "LK_St_Brutto");
                        sql_bulkCopy.ColumnMappings.Add("LK_St_Tage", "LK_St_Tage");
                        sql_bulkCopy.ColumnMappings.Add("LK_Sterb_Kap_Abf_NzVB", "LK_Sterb_Kap_Abf_NzVB");
                        sql_bulkCopy.ColumnMappings.Add("LK_stfr_AGL_dHH", "LK_stfr_AGL_dHH");
                        sql_bulkCopy.ColumnMappings.Add("LK_stfr_AGL_FWA", "LK_stfr_AGL_FWA");
                        sql_bulkCopy.ColumnMappings.Add("LK_stfr_AL_ATE", "LK_stfr_AL_ATE");
                        sql_bulkCopy.ColumnMappings.Add("LK_stfr_AL_DBA", "LK_stfr_AL_DBA");
                        sql_bulkCopy.ColumnMappings.Add("LK_stfr_VerpflZ_AuswT", "LK_stfr_VerpflZ_AuswT");
                        sql_bulkCopy.ColumnMappings.Add("LK_SV_AN", "LK_SV_AN");
                        sql_bulkCopy.ColumnMappings.Add("LK_Vers_Bez", "LK_Vers_Bez");
                        sql_bulkCopy.ColumnMappings.Add("LK_Vers_Bez_stbeg_mKj", "LK_Vers_Bez_stbeg_mKj");
                        sql_bulkCopy.ColumnMappings.Add("WoechAz", "WoechAz");
                        sql_bulkCopy.ColumnMappings.Add("WoechStd", "WoechStd");
                        sql_bulkCopy.ColumnMappings.Add("PensionsfondsBeitragPensionAG", "PensionsfondsBeitragPensionAG");
                        sql_bulkCopy.ColumnMappings.Add("PensionsfondsBeitragPensionAN", "PensionsfondsBeitragPensionAN");
                        sql_bulkCopy.ColumnMappings.Add("PensionskasseBeitragPensionAG", "PensionskasseBeitragPensionAG");
                        sql_bulkCopy.ColumnMappings.Add("PensionskasseBeitragPensionAN", "PensionskasseBeitragPensionAN");
                        sql_bulkCopy.ColumnMappings.Add("PensionskasseDVBeitragPensionAG", "PensionskasseDVBeitragPensionAG");
                        sql_bulkCopy.ColumnMappings.Add("PensionskasseDVBeitragPensionAN", "PensionskasseDVBeitragPensionAN");
                        sql_bulkCopy.ColumnMappings.Add("UnterstuetzungBeitragPensionAG", "UnterstuetzungBeitragPensionAG");
                        sql_bulkCopy.ColumnMappings.Add("UnterstuetzungBeitragPensionAN", "UnterstuetzungBeitragPensionAN");
                        sql_bulkCopy.ColumnMappings.Add("StfrBezug", "StfrBezug");
                        sql_bulkCopy.ColumnMappings.Add("PDWPrivNutzung", "PDWPrivNutzung");
                        sql_bulkCopy.ColumnMappings.Add("PDWFahrtZurArbeit", "PDWFahrtZurArbeit");
                        sql_bulkCopy.ColumnMappings.Add("PDWPauschalAG", "PDWPauschalAG");
                        sql_bulkCopy.ColumnMappings.Add("PDWPauschalAN", "PDWPauschalAN");
                        sql_bulkCopy.ColumnMappings.Add("KVLFDAN", "KVLFDAN");
                        sql_bulkCopy.ColumnMappings.Add("KVLFDAG", "KVLFDAG");
                        sql_bulkCopy.ColumnMappings.Add("KVFrwZuschuss", "KVFrwZuschuss");
                        sql_bulkCopy.ColumnMappings.Add("KVFrwZuschussZusatz", "KVFrwZuschussZusatz");
                        sql_bulkCopy.ColumnMappings.Add("RVLFDAN", "RVLFDAN");
                        sql_bulkCopy.ColumnMappings.Add("RVLFDAG", "RVLFDAG");
                        sql_bulkCopy.ColumnMappings.Add("RVAGZuschuss", "RVAGZuschuss");
                        sql_bulkCopy.ColumnMappings.Add("AVLFDAN", "AVLFDAN");
                        sql_bulkCopy.ColumnMappings.Add("AVLFDAG", "AVLFDAG");
                        sql_bulkCopy.ColumnMappings.Add("PVLFDAN", "PVLFDAN");
                        sql_bulkCopy.ColumnMappings.Add("PVLFDAG", "PVLFDAG");
                        sql_bulkCopy.ColumnMappings.Add("PVFrwZuschuss", "PVFrwZuschuss");
                        sql_bulkCopy.ColumnMappings.Add("KVLFDANZusatz", "KVLFDANZusatz");
                        sql_bulkCopy.ColumnMappings.Add("KVLFDAGZusatz", "KVLFDAGZusatz");
                        sql_bulkCopy.ColumnMappings.Add("SVPolnBrutto", "SVPolnBrutto");
                        sql_bulkCopy.ColumnMappings.Add("SVPolnAN", "SVPolnAN");
                        sql_bulkCopy.ColumnMappings.Add("SVPolnAG", "SVPolnAG");
                        sql_bulkCopy.ColumnMappings.Add("Umlage1Lfd", "Umlage1Lfd");
                        sql_bulkCopy.ColumnMappings.Add("Umlage2Lfd", "Umlage2Lfd");
                        sql_bulkCopy.ColumnMappings.Add("Umlage3Lfd", "Umlage3Lfd");
                        sql_bulkCopy.ColumnMappings.Add("UmlageIG", "UmlageIG");
                        sql_bulkCopy.ColumnMappings.Add("WinterBauUml", "WinterBauUml");
                        sql_bulkCopy.ColumnMappings.Add("WinterBauUmlAN_AG", "WinterBauUmlAN_AG");
                        sql_bulkCopy.ColumnMappings.Add("AzubiUml", "AzubiUml");
                        sql_bulkCopy.ColumnMappings.Add("InsolUml", "InsolUml");
                        sql_bulkCopy.ColumnMappings.Add("ZVKRegelumlageAG", "ZVKRegelumlageAG");
                        sql_bulkCopy.ColumnMappings.Add("ZVKSonderumlageAG", "ZVKSonderumlageAG");
                        sql_bulkCopy.ColumnMappings.Add("ZVKZusatzuml", "ZVKZusatzuml");
                        sql_bulkCopy.ColumnMappings.Add("ErstattLfzg", "ErstattLfzg");
                        sql_bulkCopy.ColumnMappings.Add("ErstattLfzArbEntg", "ErstattLfzArbEntg");
                        sql_bulkCopy.ColumnMappings.Add("ErstattLfzArbSVAnt", "ErstattLfzArbSVAnt");
                        sql_bulkCopy.ColumnMappings.Add("ErstattLfzMutter", "ErstattLfzMutter");
                        sql_bulkCopy.ColumnMappings.Add("ErstattLfzBeschVerbEntg", "ErstattLfzBeschVerbEntg");
                        sql_bulkCopy.ColumnMappings.Add("ErstattLfzBeschVerbSVAnt", "ErstattLfzBeschVerbSVAnt");
                        sql_bulkCopy.ColumnMappings.Add("ErstattungKugSKug", "ErstattungKugSKug");
                        sql_bulkCopy.ColumnMappings.Add("ErstattungBau", "ErstattungBau");
                        sql_bulkCopy.ColumnMappings.Add("StfrFahrgeld", "StfrFahrgeld");
                        sql_bulkCopy.ColumnMappings.Add("ZusatzrenteBauBeitragPensionAG", "ZusatzrenteBauBeitragPensionAG");
                        sql_bulkCopy.ColumnMappings.Add("ZVK1PrzBeitragPensionAG", "ZVK1PrzBeitragPensionAG");
                        // These names ending in LJ are different strings from the LJ_ prefixed
                        // names mapped earlier. Each mapping matches one exact name, so each needs
                        // its own line.
                        sql_bulkCopy.ColumnMappings.Add("KVANLJ", "KVANLJ");
                        sql_bulkCopy.ColumnMappings.Add("KVAGLJ", "KVAGLJ");
                        sql_bulkCopy.ColumnMappings.Add("KVANZusatzLJ", "KVANZusatzLJ");
                        sql_bulkCopy.ColumnMappings.Add("KVAGZusatzLJ", "KVAGZusatzLJ");
                        sql_bulkCopy.ColumnMappings.Add("RVANLJ", "RVANLJ");
                        sql_bulkCopy.ColumnMappings.Add("RVAGLJ", "RVAGLJ");
                        sql_bulkCopy.ColumnMappings.Add("AVANLJ", "AVANLJ");
                        sql_bulkCopy.ColumnMappings.Add("AVAGLJ", "AVAGLJ");
                        sql_bulkCopy.ColumnMappings.Add("PVANLJ", "PVANLJ");
                        sql_bulkCopy.ColumnMappings.Add("PVAGLJ", "PVAGLJ");
                        sql_bulkCopy.ColumnMappings.Add("UML1LJ", "UML1LJ");
                        sql_bulkCopy.ColumnMappings.Add("UML2LJ", "UML2LJ");
                        sql_bulkCopy.ColumnMappings.Add("UML3LJ", "UML3LJ");
                        sql_bulkCopy.ColumnMappings.Add("UMlIGLJ", "UMlIGLJ");
                        sql_bulkCopy.ColumnMappings.Add("ZVKBeitragGew", "ZVKBeitragGew");
                        sql_bulkCopy.ColumnMappings.Add("ZVKBeitragAng", "ZVKBeitragAng");
                        sql_bulkCopy.ColumnMappings.Add("ZVKBeitragAzubi", "ZVKBeitragAzubi");
                        sql_bulkCopy.ColumnMappings.Add("ZVKSanierung", "ZVKSanierung");
                        sql_bulkCopy.ColumnMappings.Add("SVBruttoUngek", "SVBruttoUngek");
                        sql_bulkCopy.ColumnMappings.Add("KVBruttoLfd", "KVBruttoLfd");
                        sql_bulkCopy.ColumnMappings.Add("RVBruttoLfd", "RVBruttoLfd");
                        sql_bulkCopy.ColumnMappings.Add("AVBruttoLfd", "AVBruttoLfd");
                        sql_bulkCopy.ColumnMappings.Add("PVBruttoLfd", "PVBruttoLfd");
                        sql_bulkCopy.ColumnMappings.Add("KVEBZverbeitr", "KVEBZverbeitr");
                        sql_bulkCopy.ColumnMappings.Add("RVEBZverbeitr", "RVEBZverbeitr");
                        sql_bulkCopy.ColumnMappings.Add("AVEBZverbeitr", "AVEBZverbeitr");
                        sql_bulkCopy.ColumnMappings.Add("PVEBZverbeitr", "PVEBZverbeitr");
                        sql_bulkCopy.ColumnMappings.Add("NettoAbBezug", "NettoAbBezug");
                        sql_bulkCopy.ColumnMappings.Add("InflationsAusgleichsPraemie", "InflationsAusgleichsPraemie");
                        // Each numbered series, such as PauschLst1 to PauschLst12, is a set of
                        // separate properties and separate columns, one per index. Extending a
                        // series means adding both a property and a mapping line, because nothing
                        // here generates the names in a loop.
                        sql_bulkCopy.ColumnMappings.Add("PauschLst1", "PauschLst1");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst2", "PauschLst2");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst3", "PauschLst3");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst4", "PauschLst4");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst5", "PauschLst5");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst6", "PauschLst6");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst7", "PauschLst7");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst8", "PauschLst8");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst9", "PauschLst9");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst10", "PauschLst10");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst11", "PauschLst11");
                        sql_bulkCopy.ColumnMappings.Add("PauschLst12", "PauschLst12");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN1", "PauschLstAN1");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN2", "PauschLstAN2");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN3", "PauschLstAN3");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN4", "PauschLstAN4");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN5", "PauschLstAN5");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN6", "PauschLstAN6");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN7", "PauschLstAN7");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN8", "PauschLstAN8");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN9", "PauschLstAN9");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN10", "PauschLstAN10");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN11", "PauschLstAN11");
                        sql_bulkCopy.ColumnMappings.Add("PauschLstAN12", "PauschLstAN12");
                        // Names are matched as whole strings, so PauschKist110 and PauschKist11
                        // are distinct columns despite the shared prefix. Each must equal a
                        // property name exactly.
                        sql_bulkCopy.ColumnMappings.Add("PauschKist11", "PauschKist11");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist12", "PauschKist12");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist13", "PauschKist13");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist14", "PauschKist14");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist15", "PauschKist15");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist16", "PauschKist16");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist17", "PauschKist17");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist18", "PauschKist18");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist19", "PauschKist19");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist110", "PauschKist110");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist111", "PauschKist111");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist112", "PauschKist112");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN1", "PauschKist1AN1");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN2", "PauschKist1AN2");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN3", "PauschKist1AN3");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN4", "PauschKist1AN4");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN5", "PauschKist1AN5");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN6", "PauschKist1AN6");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN7", "PauschKist1AN7");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN8", "PauschKist1AN8");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN9", "PauschKist1AN9");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN10", "PauschKist1AN10");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN11", "PauschKist1AN11");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist1AN12", "PauschKist1AN12");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist21", "PauschKist21");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist22", "PauschKist22");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist23", "PauschKist23");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist24", "PauschKist24");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist25", "PauschKist25");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist26", "PauschKist26");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist27", "PauschKist27");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist28", "PauschKist28");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist29", "PauschKist29");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist210", "PauschKist210");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist211", "PauschKist211");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist212", "PauschKist212");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN1", "PauschKist2AN1");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN2", "PauschKist2AN2");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN3", "PauschKist2AN3");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN4", "PauschKist2AN4");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN5", "PauschKist2AN5");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN6", "PauschKist2AN6");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN7", "PauschKist2AN7");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN8", "PauschKist2AN8");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN9", "PauschKist2AN9");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN10", "PauschKist2AN10");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN11", "PauschKist2AN11");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist2AN12", "PauschKist2AN12");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist31", "PauschKist31");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist32", "PauschKist32");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist33", "PauschKist33");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist34", "PauschKist34");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist35", "PauschKist35");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist36", "PauschKist36");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist37", "PauschKist37");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist38", "PauschKist38");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist39", "PauschKist39");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist310", "PauschKist310");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist311", "PauschKist311");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist312", "PauschKist312");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN1", "PauschKist3AN1");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN2", "PauschKist3AN2");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN3", "PauschKist3AN3");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN4", "PauschKist3AN4");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN5", "PauschKist3AN5");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN6", "PauschKist3AN6");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN7", "PauschKist3AN7");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN8", "PauschKist3AN8");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN9", "PauschKist3AN9");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN10", "PauschKist3AN10");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN11", "PauschKist3AN11");
                        sql_bulkCopy.ColumnMappings.Add("PauschKist3AN12", "PauschKist3AN12");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli1", "PauschSoli1");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli2", "PauschSoli2");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli3", "PauschSoli3");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli4", "PauschSoli4");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli5", "PauschSoli5");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli6", "PauschSoli6");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli7", "PauschSoli7");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli8", "PauschSoli8");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli9", "PauschSoli9");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli10", "PauschSoli10");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli11", "PauschSoli11");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoli12", "PauschSoli12");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN1", "PauschSoliAN1");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN2", "PauschSoliAN2");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN3", "PauschSoliAN3");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN4", "PauschSoliAN4");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN5", "PauschSoliAN5");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN6", "PauschSoliAN6");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN7", "PauschSoliAN7");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN8", "PauschSoliAN8");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN9", "PauschSoliAN9");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN10", "PauschSoliAN10");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN11", "PauschSoliAN11");
                        sql_bulkCopy.ColumnMappings.Add("PauschSoliAN12", "PauschSoliAN12");
                        sql_bulkCopy.ColumnMappings.Add("GeringfPauschLohnSteuer", "GeringfPauschLohnSteuer");
                        sql_bulkCopy.ColumnMappings.Add("GeringfPauschLohnSteuerAN", "GeringfPauschLohnSteuerAN");
                        // Gesamtbrutto and Steuerbrutto are separate columns from LJ_Gesamtbrutto
                        // and LJ_Steuerbrutto above. Each is copied from its own property, and no
                        // value here is computed from another.
                        sql_bulkCopy.ColumnMappings.Add("Gesamtbrutto", "Gesamtbrutto");
                        sql_bulkCopy.ColumnMappings.Add("Steuerbrutto", "Steuerbrutto");
                        sql_bulkCopy.ColumnMappings.Add("SVEinmalbezug", "SVEinmalbezug");
                        sql_bulkCopy.ColumnMappings.Add("SVEBZVJ", "SVEBZVJ");
                        sql_bulkCopy.ColumnMappings.Add("EBZLohnsteuer", "EBZLohnsteuer");
                        sql_bulkCopy.ColumnMappings.Add("EBZKirchSteuer", "EBZKirchSteuer");
                        sql_bulkCopy.ColumnMappings.Add("EBZSolidarzusch", "EBZSolidarzusch");
                        sql_bulkCopy.ColumnMappings.Add("UrlaubLfdJahr", "UrlaubLfdJahr");
                        sql_bulkCopy.ColumnMappings.Add("UrlaubVorjahr", "UrlaubVorjahr");
                        sql_bulkCopy.ColumnMappings.Add("Sonderurlaub", "Sonderurlaub");
                        sql_bulkCopy.ColumnMappings.Add("UrlaubErhalten", "UrlaubErhalten");
                        sql_bulkCopy.ColumnMappings.Add("UrlaubGenommeneTageLfdJahr", "UrlaubGenommeneTageLfdJahr");
                        sql_bulkCopy.ColumnMappings.Add("UrlaubVerbleibend", "UrlaubVerbleibend");
                        sql_bulkCopy.ColumnMappings.Add("UrlGeplant", "UrlGeplant");
                        sql_bulkCopy.ColumnMappings.Add("UrlUrlRueckstellungsliste", "UrlUrlRueckstellungsliste");
                        sql_bulkCopy.ColumnMappings.Add("UrlaubsanspruchJahrErrechnet", "UrlaubsanspruchJahrErrechnet");
                        // The mapping list ends here. A new LohnKonten property becomes a
                        // DataTable column automatically, but it reaches the database only if a
                        // mapping line is added for it.
                        sql_bulkCopy.ColumnMappings.Add("IsUrlaubsanspruchJahrErrechnet", "IsUrlaubsanspruchJahrErrechnet");

                        // The table name is only a label. The destination is still tabellenname,
                        // and SqlBulkCopy does not use the DataTable's name.
                        DataTable dataTable = new DataTable(typeof(LohnKonten).Name);
                        // One reflected property array drives both the column list and each row's
                        // values, so column i and value i always belong to the same property.
                        // GetProperties does not promise a fixed order, but that never matters
                        // here: the same array serves both steps, and mappings match by name.
                        // Public instance properties inherited from base types are included too.
                        PropertyInfo[] Props = typeof(LohnKonten).GetProperties(BindingFlags.Public | BindingFlags.Instance);
                        foreach (PropertyInfo prop in Props)
                        {
                            // Columns.Add with only a name creates a column of type string. Every
                            // value is therefore held as text in the table and converted to the
                            // destination column types during the write.
                            dataTable.Columns.Add(prop.Name);
                        }

                        // The loop variable's type casts each IDataItem to LohnKonten. An element
                        // of another type throws an InvalidCastException, and a null element fails
                        // in GetValue below. Either one abandons the whole load through the catch,
                        // and no row is written, because the write comes only after every row is
                        // built.
                        foreach (LohnKonten item in list)
                        {
                            // The array length equals the column count, so Rows.Add assigns value
                            // i to column i. An array longer than the column count would make
                            // Rows.Add throw.
                            var values = new object[Props.Length];
                            for (var i = 0; i < Props.Length; i++)
                            {
                                // GetValue with a null index argument reads an ordinary property.
                                // A getter that throws ends the load through the catch. A property
                                // that returns null yields a null entry, which Rows.Add replaces
                                // with the column's default, DBNull, so it reaches the destination
                                // as NULL.
                                values[i] = Props[i].GetValue(item, null);
                            }
                            // Rows are added as soon as their values are read, so the data is held
                            // both as objects and as table rows until the list is cleared just
                            // after the loop.
                            dataTable.Rows.Add(values);
                        }

                        // Clearing here, before the write, drops the list's references to the
                        // items while the table is being sent. The finally block clears again,
                        // which does nothing to an already empty list but covers the paths that
                        // never reach this line.
                        list.Clear();

                        //handling EXCEPT für feldlängen
                        WriteToServerWithStringLengthHandling(sql_conn, sql_bulkCopy, dataTable);

                        // dataTable is not in a using block, so these two calls are its only
                        // cleanup. Releasing the rows right after the write returns keeps a large
                        // load from waiting on the garbage collector.
                        dataTable.Clear();
                        dataTable.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Every exception from opening the connection, building the rows or writing ends
                // here and is only logged. The method then returns false, so the caller can tell
                // a failed load from a successful one. On this path the table is not cleared
                // or disposed after the write.
                ErrorLogger.Log("Fehler: ", ex);
                // The caller sees only false, and the exception itself survives only in the log.
                // The finally block still runs after this return.
                return false;
            }
            finally
            {
                // This runs after every return in the try and the catch, so the caller's list is
                // empty whether the load succeeded, the database check failed or an exception was
                // logged.
                list.Clear();
            }
            // Reached only when the database flag was true and the write returned without
            // throwing. True means only that no exception reached the catch; no row count is
            // checked.
            return true;
        }


    }

}
