/*
 * Copies a list of LohnKonten objects into a SQL Server table in a single bulk operation. The
 * method gets a connection from Sql_Helper using the server, database, user and password fields of
 * this partial class. It then sets up a SqlBulkCopy with a fixed set of name-to-name column
 * mappings and uses reflection to turn every public instance property of LohnKonten into a
 * DataTable column. Each list item becomes one row, and its values are read in the same property
 * order as the columns. The finished table goes out with one WriteToServer call, and the caller's
 * list is cleared on the way out.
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
        /// Writes every item of the list as one row into the table named tabellenname in a single
        /// bulk copy, then empties the list. The list is always cleared when the method ends,
        /// whether the write succeeded, the connection failed or an exception was caught. Callers
        /// must not expect to reuse the items afterwards. Errors are never rethrown; they only
        /// reach the log and, when running on site, a message box, and the method returns false
        /// when the connection failed or an exception was caught.
        /// </summary>
        internal bool Insert_Lohn_LohnKonten(List<IDataItem> list, string tabellenname)
        {
            // This one try covers everything from getting the connection to the write. An
            // exception from the helper, the mappings, the reflection loops or WriteToServer
            // therefore ends in the same catch. The list argument must not be null. With a null
            // list the foreach throws into the catch, and then the Clear in the finally block
            // throws a NullReferenceException of its own. That exception reaches the caller in
            // place of false.
            try
            {
                // The helper reports success through ok instead of throwing. The check below must
                // come before the connection is used. On failure the method returns without
                // writing anything, and the finally block still empties the list.
                using (SqlConnection conn = Sql_Helper.ErstelleVerbindung_Datenbank(server, database, user, password, out bool ok))
                {
                    // The out parameter always assigns ok, so it can be tested even when conn is
                    // of no use. If the helper returns null along with ok false, the using
                    // statement still works, because C# skips Dispose for a null resource. The
                    // early return therefore does not throw here.
                    if (!ok)
                    {
                        // This path only logs. Unlike the catch block, it never shows a message
                        // box, even when running on site.
                        ErrorLogger.Log("Verbindungsfehler SqlBulkCopy");
                        // On this return the cleanup runs in a fixed order: the using block
                        // disposes conn first, and then the outer finally clears the list. The
                        // caller sees false and an empty list, the same as after a failed write,
                        // but without the dialog the catch can show.
                        return false;
                    }
                    // The bulk copy is built on the helper's connection and does not open it.
                    // WriteToServer needs conn to be open already, or it throws into the catch.
                    // The default options apply: no KeepNulls, KeepIdentity, CheckConstraints or
                    // FireTriggers, and no external transaction. Disposing bulkCopy1 at the end of
                    // this block does not close a connection it was handed; the outer using closes
                    // conn.
                    using (SqlBulkCopy bulkCopy1 = new SqlBulkCopy(conn))
                    {
                        // The table name is used as given. A name that does not resolve to an
                        // existing table on this connection fails at WriteToServer.
                        bulkCopy1.DestinationTableName = tabellenname;
                        // BulkCopyTimeout is in seconds, and 0 means no limit. If the copy exceeds
                        // this timeout, WriteToServer throws, and the exception is handled in the
                        // catch block below.
                        bulkCopy1.BulkCopyTimeout = Statics.TimeoutInsert;
                        #region ColumnMappings
                        // Mappings work by name. Each source name must match a DataTable column,
                        // which means a public instance property of LohnKonten, and each
                        // destination name must exist in the target table. A name missing on
                        // either side fails at WriteToServer, not here. Once any mapping is added,
                        // only mapped columns are copied. A property without an entry below is
                        // silently left out, and a table column without one gets its default or
                        // NULL.
                        bulkCopy1.ColumnMappings.Add("OrgId", "OrgId");
                        // In each Add call the first argument names a DataTable column, which is a
                        // LohnKonten property name, and the second names a column of the
                        // destination table. The two are spelled the same in every entry of this
                        // list. If only the table column is renamed, only the second argument of
                        // that entry has to change.
                        bulkCopy1.ColumnMappings.Add("OrgIdName", "OrgIdName");
                        bulkCopy1.ColumnMappings.Add("MandantId", "MandantId");
                        bulkCopy1.ColumnMappings.Add("Mandant", "Mandant");
                        bulkCopy1.ColumnMappings.Add("Exportdatum", "Exportdatum");
                        // An entry's position in this list has no effect on the copy. Matching is
                        // by name on both sides, not by ordinal. Entries can be regrouped or moved
                        // without changing which value lands in which column, and the DataTable's
                        // column order from GetProperties need not match the table's column order.
                        bulkCopy1.ColumnMappings.Add("PersId", "PersId");
                        bulkCopy1.ColumnMappings.Add("SatzId", "SatzId");
                        bulkCopy1.ColumnMappings.Add("DlsId", "DlsId");
                        bulkCopy1.ColumnMappings.Add("PersNummer", "PersNummer");
                        // A string longer than its destination column's declared length is not cut
                        // to fit. SqlBulkCopy rejects it and WriteToServer throws, so one
                        // oversized Name, Vorname or other text value stops the whole write for
                        // every item.
                        bulkCopy1.ColumnMappings.Add("Name", "Name");
                        bulkCopy1.ColumnMappings.Add("Nr_Name", "Nr_Name");
                        bulkCopy1.ColumnMappings.Add("Vorname", "Vorname");
                        bulkCopy1.ColumnMappings.Add("Personengruppe", "Personengruppe");
                        bulkCopy1.ColumnMappings.Add("KVSchl", "KVSchl");
                        bulkCopy1.ColumnMappings.Add("RVSchl", "RVSchl");
                        bulkCopy1.ColumnMappings.Add("AVSchl", "AVSchl");
                        bulkCopy1.ColumnMappings.Add("PVSchl", "PVSchl");
                        bulkCopy1.ColumnMappings.Add("AbrGruppe", "AbrGruppe");
                        bulkCopy1.ColumnMappings.Add("AbrMonat", "AbrMonat");
                        bulkCopy1.ColumnMappings.Add("AbrMonat_Year", "AbrMonat_Year");
                        bulkCopy1.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");
                        bulkCopy1.ColumnMappings.Add("AbrStatusTxt", "AbrStatusTxt");
                        bulkCopy1.ColumnMappings.Add("AbrTyp", "AbrTyp");
                        bulkCopy1.ColumnMappings.Add("AbrUser", "AbrUser");
                        // KeepIdentity is not set. If any mapped destination column is an identity
                        // column, the value sent for it is ignored and the server assigns one
                        // instead.
                        bulkCopy1.ColumnMappings.Add("AbrZeitpunkt", "AbrZeitpunkt");
                        bulkCopy1.ColumnMappings.Add("AbrZeitpunkt_Year", "AbrZeitpunkt_Year");
                        bulkCopy1.ColumnMappings.Add("AbrZeitpunkt_Month", "AbrZeitpunkt_Month");
                        bulkCopy1.ColumnMappings.Add("AbrZeitpunkt_Day", "AbrZeitpunkt_Day");
                        // CheckConstraints is not set, so CHECK and FOREIGN KEY constraints on the
                        // destination table are not enforced for the copied rows. A value that
                        // such a constraint would reject in a normal insert is still stored by
                        // this copy.
                        bulkCopy1.ColumnMappings.Add("DirektzusageBeitragPensionAG", "DirektzusageBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("DirektzusageBeitragPensionAN", "DirektzusageBeitragPensionAN");

                        // These DLS columns have to exist as properties of LohnKonten and as
                        // columns of the target table, like every other mapping.
                        bulkCopy1.ColumnMappings.Add("DLS_Abr_Jahr", "DLS_Abr_Jahr");
                        // No mapping applies any conversion or renaming of its own. The table
                        // receives exactly the value the property holds, converted only to the
                        // destination column's type on the server side.
                        bulkCopy1.ColumnMappings.Add("DLS_Abr_Mon", "DLS_Abr_Mon");
                        bulkCopy1.ColumnMappings.Add("DLS_Abr_Zahl", "DLS_Abr_Zahl");
                        bulkCopy1.ColumnMappings.Add("DLS_Anm_Jahr", "DLS_Anm_Jahr");
                        bulkCopy1.ColumnMappings.Add("DLS_Anm_Ztr", "DLS_Anm_Ztr");
                        bulkCopy1.ColumnMappings.Add("DLS_Pers_Nr", "DLS_Pers_Nr");
                        bulkCopy1.ColumnMappings.Add("DLS_Pers_Version", "DLS_Pers_Version");


                        // KeepNulls is not set. A null value sent for a column that has a default
                        // constraint is therefore replaced by that default rather than stored as
                        // NULL. Only columns without a default end up with NULL.
                        bulkCopy1.ColumnMappings.Add("Einmalbezug", "Einmalbezug");
                        bulkCopy1.ColumnMappings.Add("LJ_Abschlag", "LJ_Abschlag");
                        bulkCopy1.ColumnMappings.Add("LJ_Gesamtbrutto", "LJ_Gesamtbrutto");
                        bulkCopy1.ColumnMappings.Add("LJ_Kindergeld", "LJ_Kindergeld");
                        bulkCopy1.ColumnMappings.Add("LJ_Kirchensteuer", "LJ_Kirchensteuer");
                        bulkCopy1.ColumnMappings.Add("LJ_Kirchensteuer_ohnePauschal", "LJ_Kirchensteuer_ohnePauschal");
                        bulkCopy1.ColumnMappings.Add("LJ_Lohnsteuer", "LJ_Lohnsteuer");
                        bulkCopy1.ColumnMappings.Add("LJ_Lohnsteuer_ohnePauschal", "LJ_Lohnsteuer_ohnePauschal");
                        bulkCopy1.ColumnMappings.Add("LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer", "LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer");
                        bulkCopy1.ColumnMappings.Add("LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto", "LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto");
                        bulkCopy1.ColumnMappings.Add("LJ_Pauschalsteuer_Kirchensteuer", "LJ_Pauschalsteuer_Kirchensteuer");
                        bulkCopy1.ColumnMappings.Add("LJ_Pauschalsteuer_Lohnsteuer", "LJ_Pauschalsteuer_Lohnsteuer");
                        bulkCopy1.ColumnMappings.Add("LJ_Pauschalsteuer_Solidarzuschlag", "LJ_Pauschalsteuer_Solidarzuschlag");
                        bulkCopy1.ColumnMappings.Add("LJ_Pauschalsteuer_Steuerbrutto", "LJ_Pauschalsteuer_Steuerbrutto");
                        bulkCopy1.ColumnMappings.Add("LJ_Rentenversicherung_Brutto", "LJ_Rentenversicherung_Brutto");
                        bulkCopy1.ColumnMappings.Add("LJ_Solidarzuschlag", "LJ_Solidarzuschlag");
                        bulkCopy1.ColumnMappings.Add("LJ_Solidarzuschlag_ohnePauschal", "LJ_Solidarzuschlag_ohnePauschal");
                        bulkCopy1.ColumnMappings.Add("LJ_Sozialversicherung_Beitrag_Arbeitgeber", "LJ_Sozialversicherung_Beitrag_Arbeitgeber");
                        bulkCopy1.ColumnMappings.Add("LJ_Sozialversicherung_Beitrag_Arbeitnehmer", "LJ_Sozialversicherung_Beitrag_Arbeitnehmer");
                        bulkCopy1.ColumnMappings.Add("LJ_Steuerbrutto", "LJ_Steuerbrutto");
                        bulkCopy1.ColumnMappings.Add("LJ_Steuerbrutto_ohnePauschal", "LJ_Steuerbrutto_ohnePauschal");
                        bulkCopy1.ColumnMappings.Add("LJ_Ueberzahlung", "LJ_Ueberzahlung");
                        bulkCopy1.ColumnMappings.Add("LJ_VWL", "LJ_VWL");
                        bulkCopy1.ColumnMappings.Add("LJ_ZahlbetraegeAusRueckrechnungen", "LJ_ZahlbetraegeAusRueckrechnungen");
                        bulkCopy1.ColumnMappings.Add("LJ_Zahlbetrag", "LJ_Zahlbetrag");
                        // FireTriggers is not set, so any insert triggers on the destination table
                        // do not run for rows added by this copy. Logic that lives in such a
                        // trigger is skipped for these rows.
                        bulkCopy1.ColumnMappings.Add("LK_Anz_U", "LK_Anz_U");
                        bulkCopy1.ColumnMappings.Add("LK_Ausz_Betr", "LK_Ausz_Betr");
                        bulkCopy1.ColumnMappings.Add("LK_AV_AN", "LK_AV_AN");
                        bulkCopy1.ColumnMappings.Add("LK_AV_AG_D", "LK_AV_AG_D");
                        bulkCopy1.ColumnMappings.Add("LK_BMG_Kammer_HB", "LK_BMG_Kammer_HB");
                        bulkCopy1.ColumnMappings.Add("LK_BMG_Kammer_SL", "LK_BMG_Kammer_SL");
                        bulkCopy1.ColumnMappings.Add("LK_BMG_Knapp", "LK_BMG_Knapp");
                        bulkCopy1.ColumnMappings.Add("LK_BMG_p_St", "LK_BMG_p_St");
                        bulkCopy1.ColumnMappings.Add("LK_BMG_p_St37b", "LK_BMG_p_St37b");
                        bulkCopy1.ColumnMappings.Add("LK_BMG_VERSFB", "LK_BMG_VERSFB");
                        bulkCopy1.ColumnMappings.Add("LK_eb_AL_Ent", "LK_eb_AL_Ent");
                        bulkCopy1.ColumnMappings.Add("LK_gKV_AG", "LK_gKV_AG");
                        // A property left out of these mappings still costs work. GetValue reads
                        // it for every item and its value is stored in the DataTable. It is
                        // dropped only when WriteToServer applies the mappings.
                        bulkCopy1.ColumnMappings.Add("LK_gPV_AG", "LK_gPV_AG");
                        bulkCopy1.ColumnMappings.Add("LK_Kammer_HB", "LK_Kammer_HB");
                        bulkCopy1.ColumnMappings.Add("LK_Kammer_SL", "LK_Kammer_SL");
                        bulkCopy1.ColumnMappings.Add("LK_KiGe", "LK_KiGe");
                        bulkCopy1.ColumnMappings.Add("LK_KiSt_AN", "LK_KiSt_AN");
                        bulkCopy1.ColumnMappings.Add("LK_KiSt_AN_eb_Bez", "LK_KiSt_AN_eb_Bez");
                        bulkCopy1.ColumnMappings.Add("LK_KiSt_EG", "LK_KiSt_EG");
                        bulkCopy1.ColumnMappings.Add("LK_KiSt_EG_eb_Bez", "LK_KiSt_EG_eb_Bez");
                        bulkCopy1.ColumnMappings.Add("LK_KV_AN", "LK_KV_AN");
                        bulkCopy1.ColumnMappings.Add("LK_KV_PV_AG", "LK_KV_PV_AG");
                        bulkCopy1.ColumnMappings.Add("LK_LoEL", "LK_LoEL");
                        bulkCopy1.ColumnMappings.Add("LK_LoEL_KUG", "LK_LoEL_KUG");
                        bulkCopy1.ColumnMappings.Add("LK_LSt_eb_Bez", "LK_LSt_eb_Bez");
                        bulkCopy1.ColumnMappings.Add("LK_LSt_nach_JA", "LK_LSt_nach_JA");
                        bulkCopy1.ColumnMappings.Add("LK_LSt_vor_JA", "LK_LSt_vor_JA");
                        bulkCopy1.ColumnMappings.Add("LK_neb_AL_Ent", "LK_neb_AL_Ent");
                        bulkCopy1.ColumnMappings.Add("LK_p_AGL_FWA", "LK_p_AGL_FWA");
                        bulkCopy1.ColumnMappings.Add("LK_P_KiSt", "LK_P_KiSt");
                        bulkCopy1.ColumnMappings.Add("LK_P_LSt", "LK_P_LSt");
                        bulkCopy1.ColumnMappings.Add("LK_P_LSt_37b", "LK_P_LSt_37b");
                        bulkCopy1.ColumnMappings.Add("LK_P_LSt_Knapp", "LK_P_LSt_Knapp");
                        bulkCopy1.ColumnMappings.Add("LK_P_SolZ", "LK_P_SolZ");
                        bulkCopy1.ColumnMappings.Add("LK_pKV_AG", "LK_pKV_AG");
                        bulkCopy1.ColumnMappings.Add("LK_priv_KV_PV", "LK_priv_KV_PV");
                        bulkCopy1.ColumnMappings.Add("LK_PV_AN", "LK_PV_AN");
                        bulkCopy1.ColumnMappings.Add("LK_RV_AG_bst", "LK_RV_AG_bst");
                        bulkCopy1.ColumnMappings.Add("LK_RV_AG_ges", "LK_RV_AG_ges");
                        bulkCopy1.ColumnMappings.Add("LK_RV_AN_bst", "LK_RV_AN_bst");
                        bulkCopy1.ColumnMappings.Add("LK_RV_AN_ges", "LK_RV_AN_ges");
                        bulkCopy1.ColumnMappings.Add("LK_SolZ", "LK_SolZ");
                        bulkCopy1.ColumnMappings.Add("LK_Solz_eb_Bez", "LK_Solz_eb_Bez");
                        bulkCopy1.ColumnMappings.Add("LK_St_Brutto", "LK_St_Brutto");
                        bulkCopy1.ColumnMappings.Add("LK_St_Tage", "LK_St_Tage");
                        bulkCopy1.ColumnMappings.Add("LK_Sterb_Kap_Abf_NzVB", "LK_Sterb_Kap_Abf_NzVB");
                        bulkCopy1.ColumnMappings.Add("LK_stfr_AGL_dHH", "LK_stfr_AGL_dHH");
                        bulkCopy1.ColumnMappings.Add("LK_stfr_AGL_FWA", "LK_stfr_AGL_FWA");
                        bulkCopy1.ColumnMappings.Add("LK_stfr_AL_ATE", "LK_stfr_AL_ATE");
                        bulkCopy1.ColumnMappings.Add("LK_stfr_AL_DBA", "LK_stfr_AL_DBA");
                        bulkCopy1.ColumnMappings.Add("LK_stfr_VerpflZ_AuswT", "LK_stfr_VerpflZ_AuswT");
                        bulkCopy1.ColumnMappings.Add("LK_SV_AN", "LK_SV_AN");
                        bulkCopy1.ColumnMappings.Add("LK_Vers_Bez", "LK_Vers_Bez");
                        bulkCopy1.ColumnMappings.Add("LK_Vers_Bez_stbeg_mKj", "LK_Vers_Bez_stbeg_mKj");
                        bulkCopy1.ColumnMappings.Add("WoechAz", "WoechAz");
                        bulkCopy1.ColumnMappings.Add("WoechStd", "WoechStd");
                        bulkCopy1.ColumnMappings.Add("PensionsfondsBeitragPensionAG", "PensionsfondsBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("PensionsfondsBeitragPensionAN", "PensionsfondsBeitragPensionAN");
                        bulkCopy1.ColumnMappings.Add("PensionskasseBeitragPensionAG", "PensionskasseBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("PensionskasseBeitragPensionAN", "PensionskasseBeitragPensionAN");
                        bulkCopy1.ColumnMappings.Add("PensionskasseDVBeitragPensionAG", "PensionskasseDVBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("PensionskasseDVBeitragPensionAN", "PensionskasseDVBeitragPensionAN");
                        bulkCopy1.ColumnMappings.Add("UnterstuetzungBeitragPensionAG", "UnterstuetzungBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("UnterstuetzungBeitragPensionAN", "UnterstuetzungBeitragPensionAN");
                        bulkCopy1.ColumnMappings.Add("StfrBezug", "StfrBezug");
                        bulkCopy1.ColumnMappings.Add("PDWPrivNutzung", "PDWPrivNutzung");
                        bulkCopy1.ColumnMappings.Add("PDWFahrtZurArbeit", "PDWFahrtZurArbeit");
                        bulkCopy1.ColumnMappings.Add("PDWPauschalAG", "PDWPauschalAG");
                        bulkCopy1.ColumnMappings.Add("PDWPauschalAN", "PDWPauschalAN");
                        bulkCopy1.ColumnMappings.Add("KVLFDAN", "KVLFDAN");
                        bulkCopy1.ColumnMappings.Add("KVLFDAG", "KVLFDAG");
                        bulkCopy1.ColumnMappings.Add("KVFrwZuschuss", "KVFrwZuschuss");
                        bulkCopy1.ColumnMappings.Add("KVFrwZuschussZusatz", "KVFrwZuschussZusatz");
                        bulkCopy1.ColumnMappings.Add("RVLFDAN", "RVLFDAN");
                        bulkCopy1.ColumnMappings.Add("RVLFDAG", "RVLFDAG");
                        bulkCopy1.ColumnMappings.Add("RVAGZuschuss", "RVAGZuschuss");
                        bulkCopy1.ColumnMappings.Add("AVLFDAN", "AVLFDAN");
                        bulkCopy1.ColumnMappings.Add("AVLFDAG", "AVLFDAG");
                        bulkCopy1.ColumnMappings.Add("PVLFDAN", "PVLFDAN");
                        bulkCopy1.ColumnMappings.Add("PVLFDAG", "PVLFDAG");
                        bulkCopy1.ColumnMappings.Add("PVFrwZuschuss", "PVFrwZuschuss");
                        bulkCopy1.ColumnMappings.Add("KVLFDANZusatz", "KVLFDANZusatz");
                        bulkCopy1.ColumnMappings.Add("KVLFDAGZusatz", "KVLFDAGZusatz");
                        bulkCopy1.ColumnMappings.Add("SVPolnBrutto", "SVPolnBrutto");
                        bulkCopy1.ColumnMappings.Add("SVPolnAN", "SVPolnAN");
                        bulkCopy1.ColumnMappings.Add("SVPolnAG", "SVPolnAG");
                        bulkCopy1.ColumnMappings.Add("Umlage1Lfd", "Umlage1Lfd");
                        bulkCopy1.ColumnMappings.Add("Umlage2Lfd", "Umlage2Lfd");
                        bulkCopy1.ColumnMappings.Add("Umlage3Lfd", "Umlage3Lfd");
                        bulkCopy1.ColumnMappings.Add("UmlageIG", "UmlageIG");
                        bulkCopy1.ColumnMappings.Add("WinterBauUml", "WinterBauUml");
                        bulkCopy1.ColumnMappings.Add("WinterBauUmlAN_AG", "WinterBauUmlAN_AG");
                        bulkCopy1.ColumnMappings.Add("AzubiUml", "AzubiUml");
                        bulkCopy1.ColumnMappings.Add("InsolUml", "InsolUml");
                        bulkCopy1.ColumnMappings.Add("ZVKRegelumlageAG", "ZVKRegelumlageAG");
                        bulkCopy1.ColumnMappings.Add("ZVKSonderumlageAG", "ZVKSonderumlageAG");
                        bulkCopy1.ColumnMappings.Add("ZVKZusatzuml", "ZVKZusatzuml");
                        bulkCopy1.ColumnMappings.Add("ErstattLfzg", "ErstattLfzg");
                        bulkCopy1.ColumnMappings.Add("ErstattLfzArbEntg", "ErstattLfzArbEntg");
                        bulkCopy1.ColumnMappings.Add("ErstattLfzArbSVAnt", "ErstattLfzArbSVAnt");
                        bulkCopy1.ColumnMappings.Add("ErstattLfzMutter", "ErstattLfzMutter");
                        bulkCopy1.ColumnMappings.Add("ErstattLfzBeschVerbEntg", "ErstattLfzBeschVerbEntg");
                        bulkCopy1.ColumnMappings.Add("ErstattLfzBeschVerbSVAnt", "ErstattLfzBeschVerbSVAnt");
                        bulkCopy1.ColumnMappings.Add("ErstattungKugSKug", "ErstattungKugSKug");
                        bulkCopy1.ColumnMappings.Add("ErstattungBau", "ErstattungBau");
                        bulkCopy1.ColumnMappings.Add("StfrFahrgeld", "StfrFahrgeld");
                        bulkCopy1.ColumnMappings.Add("ZusatzrenteBauBeitragPensionAG", "ZusatzrenteBauBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("ZVK1PrzBeitragPensionAG", "ZVK1PrzBeitragPensionAG");
                        bulkCopy1.ColumnMappings.Add("KVANLJ", "KVANLJ");
                        bulkCopy1.ColumnMappings.Add("KVAGLJ", "KVAGLJ");
                        bulkCopy1.ColumnMappings.Add("KVANZusatzLJ", "KVANZusatzLJ");
                        bulkCopy1.ColumnMappings.Add("KVAGZusatzLJ", "KVAGZusatzLJ");
                        bulkCopy1.ColumnMappings.Add("RVANLJ", "RVANLJ");
                        bulkCopy1.ColumnMappings.Add("RVAGLJ", "RVAGLJ");
                        bulkCopy1.ColumnMappings.Add("AVANLJ", "AVANLJ");
                        bulkCopy1.ColumnMappings.Add("AVAGLJ", "AVAGLJ");
                        bulkCopy1.ColumnMappings.Add("PVANLJ", "PVANLJ");
                        bulkCopy1.ColumnMappings.Add("PVAGLJ", "PVAGLJ");
                        bulkCopy1.ColumnMappings.Add("UML1LJ", "UML1LJ");
                        bulkCopy1.ColumnMappings.Add("UML2LJ", "UML2LJ");
                        bulkCopy1.ColumnMappings.Add("UML3LJ", "UML3LJ");
                        bulkCopy1.ColumnMappings.Add("UMlIGLJ", "UMlIGLJ");
                        bulkCopy1.ColumnMappings.Add("ZVKBeitragGew", "ZVKBeitragGew");
                        bulkCopy1.ColumnMappings.Add("ZVKBeitragAng", "ZVKBeitragAng");
                        bulkCopy1.ColumnMappings.Add("ZVKBeitragAzubi", "ZVKBeitragAzubi");
                        bulkCopy1.ColumnMappings.Add("ZVKSanierung", "ZVKSanierung");
                        bulkCopy1.ColumnMappings.Add("SVBruttoUngek", "SVBruttoUngek");
                        bulkCopy1.ColumnMappings.Add("KVBruttoLfd", "KVBruttoLfd");
                        bulkCopy1.ColumnMappings.Add("RVBruttoLfd", "RVBruttoLfd");
                        bulkCopy1.ColumnMappings.Add("AVBruttoLfd", "AVBruttoLfd");
                        bulkCopy1.ColumnMappings.Add("PVBruttoLfd", "PVBruttoLfd");
                        bulkCopy1.ColumnMappings.Add("KVEBZverbeitr", "KVEBZverbeitr");
                        bulkCopy1.ColumnMappings.Add("RVEBZverbeitr", "RVEBZverbeitr");
                        bulkCopy1.ColumnMappings.Add("AVEBZverbeitr", "AVEBZverbeitr");
                        bulkCopy1.ColumnMappings.Add("PVEBZverbeitr", "PVEBZverbeitr");
                        bulkCopy1.ColumnMappings.Add("NettoAbBezug", "NettoAbBezug");
                        bulkCopy1.ColumnMappings.Add("InflationsAusgleichsPraemie", "InflationsAusgleichsPraemie");
                        // PauschLst runs 1 to 12 and then AN1 to AN12, which makes 24 mappings.
                        // Each is a separate scalar property with no array or loop behind it. A
                        // thirteenth entry would need a new property, a new table column and a new
                        // line here.
                        bulkCopy1.ColumnMappings.Add("PauschLst1", "PauschLst1");
                        bulkCopy1.ColumnMappings.Add("PauschLst2", "PauschLst2");
                        bulkCopy1.ColumnMappings.Add("PauschLst3", "PauschLst3");
                        bulkCopy1.ColumnMappings.Add("PauschLst4", "PauschLst4");
                        bulkCopy1.ColumnMappings.Add("PauschLst5", "PauschLst5");
                        bulkCopy1.ColumnMappings.Add("PauschLst6", "PauschLst6");
                        bulkCopy1.ColumnMappings.Add("PauschLst7", "PauschLst7");
                        bulkCopy1.ColumnMappings.Add("PauschLst8", "PauschLst8");
                        bulkCopy1.ColumnMappings.Add("PauschLst9", "PauschLst9");
                        bulkCopy1.ColumnMappings.Add("PauschLst10", "PauschLst10");
                        bulkCopy1.ColumnMappings.Add("PauschLst11", "PauschLst11");
                        bulkCopy1.ColumnMappings.Add("PauschLst12", "PauschLst12");
                        // The AN variants are separate properties and columns, not a flag on the
                        // plain ones. PauschLst1 and PauschLstAN1 each need their own entry and
                        // their own destination column.
                        bulkCopy1.ColumnMappings.Add("PauschLstAN1", "PauschLstAN1");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN2", "PauschLstAN2");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN3", "PauschLstAN3");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN4", "PauschLstAN4");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN5", "PauschLstAN5");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN6", "PauschLstAN6");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN7", "PauschLstAN7");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN8", "PauschLstAN8");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN9", "PauschLstAN9");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN10", "PauschLstAN10");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN11", "PauschLstAN11");
                        bulkCopy1.ColumnMappings.Add("PauschLstAN12", "PauschLstAN12");
                        // The PauschKist names follow the pattern PauschKist, then a group digit,
                        // an optional AN, then 1 to 12. For example, group 1, entry 10 gives
                        // PauschKist110. Each name must match the property exactly, so
                        // PauschKist110 is not PauschKist1 plus 10.
                        bulkCopy1.ColumnMappings.Add("PauschKist11", "PauschKist11");
                        bulkCopy1.ColumnMappings.Add("PauschKist12", "PauschKist12");
                        bulkCopy1.ColumnMappings.Add("PauschKist13", "PauschKist13");
                        bulkCopy1.ColumnMappings.Add("PauschKist14", "PauschKist14");
                        bulkCopy1.ColumnMappings.Add("PauschKist15", "PauschKist15");
                        bulkCopy1.ColumnMappings.Add("PauschKist16", "PauschKist16");
                        bulkCopy1.ColumnMappings.Add("PauschKist17", "PauschKist17");
                        bulkCopy1.ColumnMappings.Add("PauschKist18", "PauschKist18");
                        bulkCopy1.ColumnMappings.Add("PauschKist19", "PauschKist19");
                        bulkCopy1.ColumnMappings.Add("PauschKist110", "PauschKist110");
                        bulkCopy1.ColumnMappings.Add("PauschKist111", "PauschKist111");
                        bulkCopy1.ColumnMappings.Add("PauschKist112", "PauschKist112");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN1", "PauschKist1AN1");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN2", "PauschKist1AN2");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN3", "PauschKist1AN3");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN4", "PauschKist1AN4");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN5", "PauschKist1AN5");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN6", "PauschKist1AN6");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN7", "PauschKist1AN7");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN8", "PauschKist1AN8");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN9", "PauschKist1AN9");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN10", "PauschKist1AN10");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN11", "PauschKist1AN11");
                        bulkCopy1.ColumnMappings.Add("PauschKist1AN12", "PauschKist1AN12");
                        // Groups 2 and 3 repeat the 24 names of group 1 with the group digit
                        // changed. That gives 3 × 24 = 72 PauschKist mappings in all.
                        bulkCopy1.ColumnMappings.Add("PauschKist21", "PauschKist21");
                        bulkCopy1.ColumnMappings.Add("PauschKist22", "PauschKist22");
                        bulkCopy1.ColumnMappings.Add("PauschKist23", "PauschKist23");
                        bulkCopy1.ColumnMappings.Add("PauschKist24", "PauschKist24");
                        bulkCopy1.ColumnMappings.Add("PauschKist25", "PauschKist25");
                        bulkCopy1.ColumnMappings.Add("PauschKist26", "PauschKist26");
                        bulkCopy1.ColumnMappings.Add("PauschKist27", "PauschKist27");
                        bulkCopy1.ColumnMappings.Add("PauschKist28", "PauschKist28");
                        bulkCopy1.ColumnMappings.Add("PauschKist29", "PauschKist29");
                        bulkCopy1.ColumnMappings.Add("PauschKist210", "PauschKist210");
                        bulkCopy1.ColumnMappings.Add("PauschKist211", "PauschKist211");
                        bulkCopy1.ColumnMappings.Add("PauschKist212", "PauschKist212");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN1", "PauschKist2AN1");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN2", "PauschKist2AN2");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN3", "PauschKist2AN3");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN4", "PauschKist2AN4");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN5", "PauschKist2AN5");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN6", "PauschKist2AN6");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN7", "PauschKist2AN7");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN8", "PauschKist2AN8");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN9", "PauschKist2AN9");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN10", "PauschKist2AN10");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN11", "PauschKist2AN11");
                        bulkCopy1.ColumnMappings.Add("PauschKist2AN12", "PauschKist2AN12");
                        bulkCopy1.ColumnMappings.Add("PauschKist31", "PauschKist31");
                        bulkCopy1.ColumnMappings.Add("PauschKist32", "PauschKist32");
                        bulkCopy1.ColumnMappings.Add("PauschKist33", "PauschKist33");
                        bulkCopy1.ColumnMappings.Add("PauschKist34", "PauschKist34");
                        bulkCopy1.ColumnMappings.Add("PauschKist35", "PauschKist35");
                        bulkCopy1.ColumnMappings.Add("PauschKist36", "PauschKist36");
                        bulkCopy1.ColumnMappings.Add("PauschKist37", "PauschKist37");
                        bulkCopy1.ColumnMappings.Add("PauschKist38", "PauschKist38");
                        bulkCopy1.ColumnMappings.Add("PauschKist39", "PauschKist39");
                        bulkCopy1.ColumnMappings.Add("PauschKist310", "PauschKist310");
                        bulkCopy1.ColumnMappings.Add("PauschKist311", "PauschKist311");
                        bulkCopy1.ColumnMappings.Add("PauschKist312", "PauschKist312");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN1", "PauschKist3AN1");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN2", "PauschKist3AN2");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN3", "PauschKist3AN3");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN4", "PauschKist3AN4");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN5", "PauschKist3AN5");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN6", "PauschKist3AN6");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN7", "PauschKist3AN7");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN8", "PauschKist3AN8");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN9", "PauschKist3AN9");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN10", "PauschKist3AN10");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN11", "PauschKist3AN11");
                        bulkCopy1.ColumnMappings.Add("PauschKist3AN12", "PauschKist3AN12");
                        // PauschSoli has the same shape as PauschLst: 12 plain and 12 AN entries,
                        // 24 mappings.
                        bulkCopy1.ColumnMappings.Add("PauschSoli1", "PauschSoli1");
                        bulkCopy1.ColumnMappings.Add("PauschSoli2", "PauschSoli2");
                        bulkCopy1.ColumnMappings.Add("PauschSoli3", "PauschSoli3");
                        bulkCopy1.ColumnMappings.Add("PauschSoli4", "PauschSoli4");
                        bulkCopy1.ColumnMappings.Add("PauschSoli5", "PauschSoli5");
                        bulkCopy1.ColumnMappings.Add("PauschSoli6", "PauschSoli6");
                        bulkCopy1.ColumnMappings.Add("PauschSoli7", "PauschSoli7");
                        bulkCopy1.ColumnMappings.Add("PauschSoli8", "PauschSoli8");
                        bulkCopy1.ColumnMappings.Add("PauschSoli9", "PauschSoli9");
                        bulkCopy1.ColumnMappings.Add("PauschSoli10", "PauschSoli10");
                        bulkCopy1.ColumnMappings.Add("PauschSoli11", "PauschSoli11");
                        bulkCopy1.ColumnMappings.Add("PauschSoli12", "PauschSoli12");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN1", "PauschSoliAN1");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN2", "PauschSoliAN2");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN3", "PauschSoliAN3");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN4", "PauschSoliAN4");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN5", "PauschSoliAN5");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN6", "PauschSoliAN6");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN7", "PauschSoliAN7");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN8", "PauschSoliAN8");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN9", "PauschSoliAN9");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN10", "PauschSoliAN10");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN11", "PauschSoliAN11");
                        bulkCopy1.ColumnMappings.Add("PauschSoliAN12", "PauschSoliAN12");
                        // The Pausch entries above total 24 + 72 + 24 = 120 mappings, all plain
                        // name-to-name pairs. GeringfPauschLohnSteuer and its AN variant are
                        // separate names outside those groups.
                        bulkCopy1.ColumnMappings.Add("GeringfPauschLohnSteuer", "GeringfPauschLohnSteuer");
                        bulkCopy1.ColumnMappings.Add("GeringfPauschLohnSteuerAN", "GeringfPauschLohnSteuerAN");
                        bulkCopy1.ColumnMappings.Add("Gesamtbrutto", "Gesamtbrutto");
                        bulkCopy1.ColumnMappings.Add("Steuerbrutto", "Steuerbrutto");
                        bulkCopy1.ColumnMappings.Add("SVEinmalbezug", "SVEinmalbezug");
                        bulkCopy1.ColumnMappings.Add("SVEBZVJ", "SVEBZVJ");
                        bulkCopy1.ColumnMappings.Add("EBZLohnsteuer", "EBZLohnsteuer");
                        bulkCopy1.ColumnMappings.Add("EBZKirchSteuer", "EBZKirchSteuer");
                        bulkCopy1.ColumnMappings.Add("EBZSolidarzusch", "EBZSolidarzusch");
                        bulkCopy1.ColumnMappings.Add("UrlaubLfdJahr", "UrlaubLfdJahr");
                        bulkCopy1.ColumnMappings.Add("UrlaubVorjahr", "UrlaubVorjahr");
                        bulkCopy1.ColumnMappings.Add("Sonderurlaub", "Sonderurlaub");
                        bulkCopy1.ColumnMappings.Add("UrlaubErhalten", "UrlaubErhalten");
                        bulkCopy1.ColumnMappings.Add("UrlaubGenommeneTageLfdJahr", "UrlaubGenommeneTageLfdJahr");
                        bulkCopy1.ColumnMappings.Add("UrlaubVerbleibend", "UrlaubVerbleibend");
                        bulkCopy1.ColumnMappings.Add("UrlGeplant", "UrlGeplant");
                        bulkCopy1.ColumnMappings.Add("UrlUrlRueckstellungsliste", "UrlUrlRueckstellungsliste");
                        // UrlaubsanspruchJahrErrechnet and IsUrlaubsanspruchJahrErrechnet differ
                        // only by a prefix. Mappings match whole names, so each one needs its own
                        // entry and its own table column.
                        bulkCopy1.ColumnMappings.Add("UrlaubsanspruchJahrErrechnet", "UrlaubsanspruchJahrErrechnet");
                        // This is the last mapping. A new LohnKonten property reaches the table
                        // only if its name is also added to this list.
                        bulkCopy1.ColumnMappings.Add("IsUrlaubsanspruchJahrErrechnet", "IsUrlaubsanspruchJahrErrechnet");

                        #endregion

                        // The DataTable's own name is only the class name. The destination comes
                        // solely from DestinationTableName.
                        DataTable t = new DataTable(typeof(LohnKonten).Name);

                        // The same properties array fills both the column list and each row's
                        // values. This keeps column i and value i matched even though
                        // GetProperties returns properties in no guaranteed order. Building the
                        // columns and the values from separate calls could break that match.
                        PropertyInfo[] properties = typeof(LohnKonten).GetProperties(BindingFlags.Instance | BindingFlags.Public);

                        // DataColumn does not accept Nullable<T> as a column type and throws
                        // NotSupportedException for it, so the unwrapping is required.
                        // GetProperties also returns public indexers. LohnKonten must have none,
                        // because GetValue(item, null) below throws for an indexer. For the same
                        // reason, every property returned here needs a getter.
                        foreach (PropertyInfo pi in properties)
                        {
                            // Each column takes the property's type, with Nullable<T> unwrapped to
                            // T, so values keep their native form and no culture-dependent text is
                            // produced. Null property values are stored as DBNull and arrive as
                            // NULL. A value the server cannot convert to the destination column
                            // type makes WriteToServer fail for the whole call.
                            t.Columns.Add(pi.Name, Nullable.GetUnderlyingType(pi.PropertyType) ?? pi.PropertyType);
                        }

                        // The foreach casts each element to LohnKonten. A list that holds any
                        // other IDataItem throws InvalidCastException on that element. The catch
                        // block handles it, and nothing is written, because the write only happens
                        // after the loop.
                        foreach (LohnKonten item in list)
                        {
                            // A fresh array for each item keeps one row's values out of the next.
                            // values has properties.Length slots, which equals the column count,
                            // and slot i always pairs with properties[i] and so with column i. For
                            // example, if properties[0] were PersId, values[0] would hold that
                            // item's PersId and land in the PersId column.
                            object[] values = new object[properties.Length];
                            // A null element passes the cast in the foreach, since null converts
                            // to any reference type. GetValue on it then throws a TargetException
                            // for these instance properties, and the call goes to the catch before
                            // any row is written. A getter that throws surfaces here as a
                            // TargetInvocationException that wraps the getter's exception.
                            for (int i = 0; i < properties.Length; i++)
                            {
                                // Each value is read by reflection, once per property for each
                                // item. For example, 300 items with 250 properties make 75,000
                                // GetValue calls before anything is sent.
                                values[i] = properties[i].GetValue(item, null);
                            }
                            // Rows.Add takes the values in column order. A null in the array gives
                            // the column's DefaultValue, which is DBNull because none is set here.
                            // A null property therefore becomes DBNull in the row, and the server
                            // then applies the KeepNulls rule.
                            t.Rows.Add(values);
                        }
                        // Clearing here empties the caller's list before the write starts, so the
                        // items stay only in the DataTable. If WriteToServer then fails, the rows
                        // cannot be rebuilt from the list for a retry. The finally block clears it
                        // again in every other path.
                        list.Clear();
                        // BatchSize is left unset, so all rows go to the server as a single batch.
                        // The data is all in memory at once: one DataTable holding every row.
                        bulkCopy1.WriteToServer(t);
                        // Clear and Dispose run only on success. On an exception the table is left
                        // for the garbage collector.
                        t.Clear();
                        // Clear removes every row and Dispose releases the table. Both only touch
                        // this local, which is not returned or stored anywhere in the method.
                        // Skipping them on the failure path therefore leaves nothing reachable
                        // once the method returns.
                        t.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // A message box appears only when running on site. Otherwise the error goes to the
                // log alone. MessageBox.Show blocks the calling thread until the user closes it,
                // so the log entry below is written only after that.
                if (Statics.ApplicationRunOnpremise)
                {
                    // ex.Message alone can hide the cause. An exception from a property getter
                    // arrives wrapped in a TargetInvocationException whose own message is generic,
                    // and the actual message sits in its InnerException. The caption is always the
                    // fixed text Insert_LohnKonten, whatever table tabellenname named.
                    MessageBox.Show(ex.Message, "Insert_LohnKonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // The full exception is logged after any message box, so the log keeps the details
                // that the box reduces to ex.Message.
                ErrorLogger.Log("Fehler: ", ex);
                // When the failure comes from WriteToServer, the list is already empty at this
                // point because of the Clear before the write. Every row was sent as one batch
                // with no transaction passed in, so a failing WriteToServer leaves none of this
                // call's rows in the table. A failure earlier than the write sends nothing at all.
                return false;
            }
            finally
            {
                // The list is cleared here in every path, including the early return after a
                // failed connection. An empty list therefore never signals that the data was
                // stored.
                list.Clear();
            }
            // The method reaches true only when WriteToServer returned without an exception, and
            // only after both using blocks have disposed the bulk copy and the connection. An
            // empty list can also end here. The DataTable then has columns but no rows, and the
            // caller gets true with no rows added.
            return true;
        }
    }
}
