/*
 * Copies a list of payroll-account records into a SQL Server table in one bulk operation.
 * Insert_Lohn_LohnKonten builds a connection from the class's Server, Dbo, User and Password
 * values and registers a name-to-name column mapping for every field to transfer. It then uses
 * reflection on LohnKonten to build an in-memory DataTable with one column per public property and
 * one row per list item, and hands that table to SqlBulkCopy. Any failure inside the try is shown
 * in an error message box instead of being thrown. The caller's list is emptied whether the copy
 * succeeds or fails.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;

using TelroVo.DataCube.ZalvoVo;

namespace TelroVo.DataCube.Ausgabe
{
    public partial class BulkInsert
    {




        /// <summary>
        /// Expects every element of list to be a LohnKonten instance and tabellenname to name an
        /// existing table whose columns carry the mapped names. Returns nothing and does not
        /// rethrow, so a caller cannot tell success from failure except through the message box. On
        /// every path that reaches the try block, the list is cleared when the method returns, so
        /// callers must not reuse its contents afterwards. An empty list still opens a connection
        /// and calls WriteToServer with a table of zero rows.
        /// </summary>
        internal void Insert_Lohn_LohnKonten(List<IDataItem> list, string tabellenname)
        {
            // Declared outside the try so the finally block can dispose it. Exceptions thrown
            // while building the connection string or the connection propagate to the caller, skip
            // the message box and leave the list uncleared.
            SqlConnection connection;
            // The builder assembles the connection string from individual settings, so no string
            // concatenation or escaping is done by hand.
            SqlConnectionStringBuilder connectionString = new SqlConnectionStringBuilder();
            // The null-coalescing fallbacks stop the builder's setters from receiving null. An
            // unset value becomes an empty setting, and the problem only appears when Open fails
            // inside the try.
            connectionString.DataSource = Server ?? string.Empty;
            connectionString.InitialCatalog = Dbo ?? string.Empty;
            // A user ID and password are set and integrated security is left at its default, so
            // the server must accept SQL Server authentication for this user.
            connectionString.UserID = User ?? string.Empty;
            connectionString.Password = Password ?? string.Empty;
            // The connection is created here but not opened. Opening happens inside the try, so a
            // refused login reaches the error message box.
            connection = new SqlConnection(connectionString.ConnectionString);
            try
            {
                // The connection has just been created and is therefore closed, so Open always
                // runs here. The check only matters if the connection ever comes from somewhere
                // else.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                // The using block disposes the bulk-copy object. Because the connection was passed
                // in from outside, SqlBulkCopy leaves it open, and the finally block closes it.
                using (SqlBulkCopy bulk_copy = new SqlBulkCopy(connection))
                {
                    // Filled further down from the LohnKonten properties, after all mappings have
                    // been registered.
                    DataTable SP_Table;
                    // The destination is resolved on the server when WriteToServer runs. A wrong
                    // table name or one the user cannot write to surfaces there as an exception
                    // and ends in the catch block.
                    bulk_copy.DestinationTableName = tabellenname;
                    bulk_copy.BulkCopyTimeout = 0;         /// keine Zeitbegrenzung

                    // Each Add maps a source column of the DataTable to a destination column by
                    // name, here always with identical names. Once any mapping exists, only mapped
                    // columns are transferred. Unmapped table properties are ignored, and unmapped
                    // destination columns get their default or NULL. Every source name must exist
                    // as a LohnKonten property and every destination name must exist in the table,
                    // otherwise WriteToServer throws.
                    bulk_copy.ColumnMappings.Add("OrgId", "OrgId");
                    bulk_copy.ColumnMappings.Add("OrgIdName", "OrgIdName");
                    bulk_copy.ColumnMappings.Add("MandantId", "MandantId");
                    bulk_copy.ColumnMappings.Add("Mandant", "Mandant");
                    // Exportdatum is taken from the record like any other property. Nothing in
                    // this method stamps the current time.
                    bulk_copy.ColumnMappings.Add("Exportdatum", "Exportdatum");

                    // PersId is copied verbatim. This method does not check uniqueness, so any
                    // duplicate-key rule lives only in the destination table's constraints.
                    bulk_copy.ColumnMappings.Add("PersId", "PersId");

                    bulk_copy.ColumnMappings.Add("SatzId", "SatzId");
                    bulk_copy.ColumnMappings.Add("DlsId", "DlsId");
                    bulk_copy.ColumnMappings.Add("PersNummer", "PersNummer");
                    bulk_copy.ColumnMappings.Add("Name", "Name");
                    bulk_copy.ColumnMappings.Add("Nr_Name", "Nr_Name");
                    bulk_copy.ColumnMappings.Add("Vorname", "Vorname");
                    bulk_copy.ColumnMappings.Add("Personengruppe", "Personengruppe");
                    bulk_copy.ColumnMappings.Add("KVSchl", "KVSchl");
                    bulk_copy.ColumnMappings.Add("RVSchl", "RVSchl");
                    bulk_copy.ColumnMappings.Add("AVSchl", "AVSchl");
                    bulk_copy.ColumnMappings.Add("PVSchl", "PVSchl");
                    bulk_copy.ColumnMappings.Add("AbrGruppe", "AbrGruppe");
                    bulk_copy.ColumnMappings.Add("AbrMonat", "AbrMonat");

                    // The year and month parts are mapped as columns of their own. This method
                    // does not derive them from AbrMonat, so they arrive exactly as LohnKonten
                    // exposes them.
                    bulk_copy.ColumnMappings.Add("AbrMonat_Year", "AbrMonat_Year");
                    bulk_copy.ColumnMappings.Add("AbrMonat_Month", "AbrMonat_Month");

                    bulk_copy.ColumnMappings.Add("AbrStatusTxt", "AbrStatusTxt");
                    bulk_copy.ColumnMappings.Add("AbrTyp", "AbrTyp");
                    bulk_copy.ColumnMappings.Add("AbrUser", "AbrUser");
                    bulk_copy.ColumnMappings.Add("AbrZeitpunkt", "AbrZeitpunkt");
                    // The same applies to the year, month and day of AbrZeitpunkt: each is a
                    // separate property, read by reflection and mapped by name.
                    bulk_copy.ColumnMappings.Add("AbrZeitpunkt_Year", "AbrZeitpunkt_Year");
                    bulk_copy.ColumnMappings.Add("AbrZeitpunkt_Month", "AbrZeitpunkt_Month");
                    bulk_copy.ColumnMappings.Add("AbrZeitpunkt_Day", "AbrZeitpunkt_Day");
                    // Employer and employee pension contribution pairs follow the pattern name
                    // plus suffix AG or AN. Adding a new pair requires a matching LohnKonten
                    // property and destination column for each half.
                    bulk_copy.ColumnMappings.Add("DirektzusageBeitragPensionAG", "DirektzusageBeitragPensionAG");
                    bulk_copy.ColumnMappings.Add("DirektzusageBeitragPensionAN", "DirektzusageBeitragPensionAN");
                    // The DLS_ group is mapped one to one. Its names are used as they stand and
                    // only have to agree between property, mapping and table.
                    bulk_copy.ColumnMappings.Add("DLS_Abr_Jahr", "DLS_Abr_Jahr");
                    bulk_copy.ColumnMappings.Add("DLS_Abr_Mon", "DLS_Abr_Mon");
                    bulk_copy.ColumnMappings.Add("DLS_Abr_Zahl", "DLS_Abr_Zahl");
                    bulk_copy.ColumnMappings.Add("DLS_Anm_Jahr", "DLS_Anm_Jahr");
                    bulk_copy.ColumnMappings.Add("DLS_Anm_Ztr", "DLS_Anm_Ztr");
                    bulk_copy.ColumnMappings.Add("DLS_Pers_Nr", "DLS_Pers_Nr");
                    bulk_copy.ColumnMappings.Add("DLS_Pers_Version", "DLS_Pers_Version");
                    bulk_copy.ColumnMappings.Add("Einmalbezug", "Einmalbezug");
                    // The LJ_ prefixed values form one contiguous block of mappings. Removing a
                    // line here silently stops that column from being written, because unmapped
                    // columns are dropped without an error.
                    bulk_copy.ColumnMappings.Add("LJ_Abschlag", "LJ_Abschlag");
                    bulk_copy.ColumnMappings.Add("LJ_Gesamtbrutto", "LJ_Gesamtbrutto");
                    bulk_copy.ColumnMappings.Add("LJ_Kindergeld", "LJ_Kindergeld");
                    bulk_copy.ColumnMappings.Add("LJ_Kirchensteuer", "LJ_Kirchensteuer");
                    bulk_copy.ColumnMappings.Add("LJ_Kirchensteuer_ohnePauschal", "LJ_Kirchensteuer_ohnePauschal");
                    bulk_copy.ColumnMappings.Add("LJ_Lohnsteuer", "LJ_Lohnsteuer");
                    bulk_copy.ColumnMappings.Add("LJ_Lohnsteuer_ohnePauschal", "LJ_Lohnsteuer_ohnePauschal");
                    bulk_copy.ColumnMappings.Add("LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer", "LJ_Pauschalsteuer_Geringfuegig_Lohnsteuer");
                    bulk_copy.ColumnMappings.Add("LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto", "LJ_Pauschalsteuer_Geringfuegig_Steuerbrutto");
                    bulk_copy.ColumnMappings.Add("LJ_Pauschalsteuer_Kirchensteuer", "LJ_Pauschalsteuer_Kirchensteuer");
                    bulk_copy.ColumnMappings.Add("LJ_Pauschalsteuer_Lohnsteuer", "LJ_Pauschalsteuer_Lohnsteuer");
                    bulk_copy.ColumnMappings.Add("LJ_Pauschalsteuer_Solidarzuschlag", "LJ_Pauschalsteuer_Solidarzuschlag");
                    bulk_copy.ColumnMappings.Add("LJ_Pauschalsteuer_Steuerbrutto", "LJ_Pauschalsteuer_Steuerbrutto");
                    bulk_copy.ColumnMappings.Add("LJ_Rentenversicherung_Brutto", "LJ_Rentenversicherung_Brutto");
                    bulk_copy.ColumnMappings.Add("LJ_Solidarzuschlag", "LJ_Solidarzuschlag");
                    bulk_copy.ColumnMappings.Add("LJ_Solidarzuschlag_ohnePauschal", "LJ_Solidarzuschlag_ohnePauschal");
                    bulk_copy.ColumnMappings.Add("LJ_Sozialversicherung_Beitrag_Arbeitgeber", "LJ_Sozialversicherung_Beitrag_Arbeitgeber");
                    bulk_copy.ColumnMappings.Add("LJ_Sozialversicherung_Beitrag_Arbeitnehmer", "LJ_Sozialversicherung_Beitrag_Arbeitnehmer");
                    bulk_copy.ColumnMappings.Add("LJ_Steuerbrutto", "LJ_Steuerbrutto");
                    bulk_copy.ColumnMappings.Add("LJ_Steuerbrutto_ohnePauschal", "LJ_Steuerbrutto_ohnePauschal");
                    bulk_copy.ColumnMappings.Add("LJ_Ueberzahlung", "LJ_Ueberzahlung");
                    bulk_copy.ColumnMappings.Add("LJ_VWL", "LJ_VWL");
                    bulk_copy.ColumnMappings.Add("LJ_ZahlbetraegeAusRueckrechnungen", "LJ_ZahlbetraegeAusRueckrechnungen");
                    bulk_copy.ColumnMappings.Add("LJ_Zahlbetrag", "LJ_Zahlbetrag");
                    // The LK_ block follows the same rule. Names are case-sensitive in practice
                    // only as far as SqlBulkCopy's matching is, so keep the spelling identical to
                    // both the property and the table column, for example LK_P_KiSt versus
                    // LK_pKV_AG.
                    bulk_copy.ColumnMappings.Add("LK_Anz_U", "LK_Anz_U");
                    bulk_copy.ColumnMappings.Add("LK_Ausz_Betr", "LK_Ausz_Betr");
                    bulk_copy.ColumnMappings.Add("LK_AV_AN", "LK_AV_AN");
                    bulk_copy.ColumnMappings.Add("LK_AV_AG_D", "LK_AV_AG_D");
                    bulk_copy.ColumnMappings.Add("LK_BMG_Kammer_HB", "LK_BMG_Kammer_HB");
                    bulk_copy.ColumnMappings.Add("LK_BMG_Kammer_SL", "LK_BMG_Kammer_SL");
                    bulk_copy.ColumnMappings.Add("LK_BMG_Knapp", "LK_BMG_Knapp");
                    bulk_copy.ColumnMappings.Add("LK_BMG_p_St", "LK_BMG_p_St");
                    bulk_copy.ColumnMappings.Add("LK_BMG_p_St37b", "LK_BMG_p_St37b");
                    bulk_copy.ColumnMappings.Add("LK_BMG_VERSFB", "LK_BMG_VERSFB");
                    bulk_copy.ColumnMappings.Add("LK_eb_AL_Ent", "LK_eb_AL_Ent");
                    bulk_copy.ColumnMappings.Add("LK_gKV_AG", "LK_gKV_AG");
                    bulk_copy.ColumnMappings.Add("LK_gPV_AG", "LK_gPV_AG");
                    bulk_copy.ColumnMappings.Add("LK_Kammer_HB", "LK_Kammer_HB");
                    bulk_copy.ColumnMappings.Add("LK_Kammer_SL", "LK_Kammer_SL");
                    bulk_copy.ColumnMappings.Add("LK_KiGe", "LK_KiGe");
                    bulk_copy.ColumnMappings.Add("LK_KiSt_AN", "LK_KiSt_AN");
                    bulk_copy.ColumnMappings.Add("LK_KiSt_AN_eb_Bez", "LK_KiSt_AN_eb_Bez");
                    bulk_copy.ColumnMappings.Add("LK_KiSt_EG", "LK_KiSt_EG");
                    bulk_copy.ColumnMappings.Add("LK_KiSt_EG_eb_Bez", "LK_KiSt_EG_eb_Bez");
                    bulk_copy.ColumnMappings.Add("LK_KV_AN", "LK_KV_AN");
                    bulk_copy.ColumnMappings.Add("LK_KV_PV_AG", "LK_KV_PV_AG");
                    bulk_copy.ColumnMappings.Add("LK_LoEL", "LK_LoEL");
                    bulk_copy.ColumnMappings.Add("LK_LoEL_KUG", "LK_LoEL_KUG");
                    bulk_copy.ColumnMappings.Add("LK_LSt_eb_Bez", "LK_LSt_eb_Bez");
                    bulk_copy.ColumnMappings.Add("LK_LSt_nach_JA", "LK_LSt_nach_JA");
                    bulk_copy.ColumnMappings.Add("LK_LSt_vor_JA", "LK_LSt_vor_JA");
                    bulk_copy.ColumnMappings.Add("LK_neb_AL_Ent", "LK_neb_AL_Ent");
                    bulk_copy.ColumnMappings.Add("LK_p_AGL_FWA", "LK_p_AGL_FWA");
                    bulk_copy.ColumnMappings.Add("LK_P_KiSt", "LK_P_KiSt");
                    bulk_copy.ColumnMappings.Add("LK_P_LSt", "LK_P_LSt");
                    bulk_copy.ColumnMappings.Add("LK_P_LSt_37b", "LK_P_LSt_37b");
                    bulk_copy.ColumnMappings.Add("LK_P_LSt_Knapp", "LK_P_LSt_Knapp");
                    bulk_copy.ColumnMappings.Add("LK_P_SolZ", "LK_P_SolZ");
                    bulk_copy.ColumnMappings.Add("LK_pKV_AG", "LK_pKV_AG");
                    bulk_copy.ColumnMappings.Add("LK_priv_KV_PV", "LK_priv_KV_PV");
                    bulk_copy.ColumnMappings.Add("LK_PV_AN", "LK_PV_AN");
                    bulk_copy.ColumnMappings.Add("LK_RV_AG_bst", "LK_RV_AG_bst");
                    bulk_copy.ColumnMappings.Add("LK_RV_AG_ges", "LK_RV_AG_ges");
                    bulk_copy.ColumnMappings.Add("LK_RV_AN_bst", "LK_RV_AN_bst");
                    bulk_copy.ColumnMappings.Add("LK_RV_AN_ges", "LK_RV_AN_ges");
                    bulk_copy.ColumnMappings.Add("LK_SolZ", "LK_SolZ");
                    bulk_copy.ColumnMappings.Add("LK_Solz_eb_Bez", "LK_Solz_eb_Bez");
                    bulk_copy.ColumnMappings.Add("LK_St_Brutto", "LK_St_Brutto");
                    bulk_copy.ColumnMappings.Add("LK_St_Tage", "LK_St_Tage");
                    bulk_copy.ColumnMappings.Add("LK_Sterb_Kap_Abf_NzVB", "LK_Sterb_Kap_Abf_NzVB");
                    bulk_copy.ColumnMappings.Add("LK_stfr_AGL_dHH", "LK_stfr_AGL_dHH");
                    bulk_copy.ColumnMappings.Add("LK_stfr_AGL_FWA", "LK_stfr_AGL_FWA");
                    bulk_copy.ColumnMappings.Add("LK_stfr_AL_ATE", "LK_stfr_AL_ATE");
                    bulk_copy.ColumnMappings.Add("LK_stfr_AL_DBA", "LK_stfr_AL_DBA");
                    bulk_copy.ColumnMappings.Add("LK_stfr_VerpflZ_AuswT", "LK_stfr_VerpflZ_AuswT");
                    bulk_copy.ColumnMappings.Add("LK_SV_AN", "LK_SV_AN");
                    bulk_copy.ColumnMappings.Add("LK_Vers_Bez", "LK_Vers_Bez");
                    bulk_copy.ColumnMappings.Add("LK_Vers_Bez_stbeg_mKj", "LK_Vers_Bez_stbeg_mKj");
                    bulk_copy.ColumnMappings.Add("WoechAz", "WoechAz");
                    bulk_copy.ColumnMappings.Add("WoechStd", "WoechStd");
                    // The further pension contribution pairs again use the AG and AN suffix
                    // pattern seen above.
                    bulk_copy.ColumnMappings.Add("PensionsfondsBeitragPensionAG", "PensionsfondsBeitragPensionAG");
                    bulk_copy.ColumnMappings.Add("PensionsfondsBeitragPensionAN", "PensionsfondsBeitragPensionAN");
                    bulk_copy.ColumnMappings.Add("PensionskasseBeitragPensionAG", "PensionskasseBeitragPensionAG");
                    bulk_copy.ColumnMappings.Add("PensionskasseBeitragPensionAN", "PensionskasseBeitragPensionAN");
                    bulk_copy.ColumnMappings.Add("PensionskasseDVBeitragPensionAG", "PensionskasseDVBeitragPensionAG");
                    bulk_copy.ColumnMappings.Add("PensionskasseDVBeitragPensionAN", "PensionskasseDVBeitragPensionAN");
                    bulk_copy.ColumnMappings.Add("UnterstuetzungBeitragPensionAG", "UnterstuetzungBeitragPensionAG");
                    bulk_copy.ColumnMappings.Add("UnterstuetzungBeitragPensionAN", "UnterstuetzungBeitragPensionAN");
                    bulk_copy.ColumnMappings.Add("StfrBezug", "StfrBezug");
                    bulk_copy.ColumnMappings.Add("PDWPrivNutzung", "PDWPrivNutzung");
                    bulk_copy.ColumnMappings.Add("PDWFahrtZurArbeit", "PDWFahrtZurArbeit");
                    bulk_copy.ColumnMappings.Add("PDWPauschalAG", "PDWPauschalAG");
                    bulk_copy.ColumnMappings.Add("PDWPauschalAN", "PDWPauschalAN");
                    // Social-insurance values in KV, RV, AV and PV variants with AN or AG endings,
                    // plus supplements, are mapped in this block.
                    bulk_copy.ColumnMappings.Add("KVLFDAN", "KVLFDAN");
                    bulk_copy.ColumnMappings.Add("KVLFDAG", "KVLFDAG");
                    bulk_copy.ColumnMappings.Add("KVFrwZuschuss", "KVFrwZuschuss");
                    bulk_copy.ColumnMappings.Add("KVFrwZuschussZusatz", "KVFrwZuschussZusatz");
                    bulk_copy.ColumnMappings.Add("RVLFDAN", "RVLFDAN");
                    bulk_copy.ColumnMappings.Add("RVLFDAG", "RVLFDAG");
                    bulk_copy.ColumnMappings.Add("RVAGZuschuss", "RVAGZuschuss");
                    bulk_copy.ColumnMappings.Add("AVLFDAN", "AVLFDAN");
                    bulk_copy.ColumnMappings.Add("AVLFDAG", "AVLFDAG");
                    bulk_copy.ColumnMappings.Add("PVLFDAN", "PVLFDAN");
                    bulk_copy.ColumnMappings.Add("PVLFDAG", "PVLFDAG");
                    bulk_copy.ColumnMappings.Add("PVFrwZuschuss", "PVFrwZuschuss");
                    bulk_copy.ColumnMappings.Add("KVLFDANZusatz", "KVLFDANZusatz");
                    bulk_copy.ColumnMappings.Add("KVLFDAGZusatz", "KVLFDAGZusatz");
                    bulk_copy.ColumnMappings.Add("SVPolnBrutto", "SVPolnBrutto");
                    bulk_copy.ColumnMappings.Add("SVPolnAN", "SVPolnAN");
                    bulk_copy.ColumnMappings.Add("SVPolnAG", "SVPolnAG");
                    // Levy amounts, numbered and named, are mapped individually. Umlage1Lfd to
                    // Umlage3Lfd are three separate columns and not a computed set.
                    bulk_copy.ColumnMappings.Add("Umlage1Lfd", "Umlage1Lfd");
                    bulk_copy.ColumnMappings.Add("Umlage2Lfd", "Umlage2Lfd");
                    bulk_copy.ColumnMappings.Add("Umlage3Lfd", "Umlage3Lfd");
                    bulk_copy.ColumnMappings.Add("UmlageIG", "UmlageIG");
                    bulk_copy.ColumnMappings.Add("WinterBauUml", "WinterBauUml");
                    bulk_copy.ColumnMappings.Add("WinterBauUmlAN_AG", "WinterBauUmlAN_AG");
                    bulk_copy.ColumnMappings.Add("AzubiUml", "AzubiUml");
                    bulk_copy.ColumnMappings.Add("InsolUml", "InsolUml");
                    bulk_copy.ColumnMappings.Add("ZVKRegelumlageAG", "ZVKRegelumlageAG");
                    bulk_copy.ColumnMappings.Add("ZVKSonderumlageAG", "ZVKSonderumlageAG");
                    bulk_copy.ColumnMappings.Add("ZVKZusatzuml", "ZVKZusatzuml");
                    // The Erstatt-prefixed refund columns are copied as plain values. No totals
                    // are formed here.
                    bulk_copy.ColumnMappings.Add("ErstattLfzg", "ErstattLfzg");
                    bulk_copy.ColumnMappings.Add("ErstattLfzArbEntg", "ErstattLfzArbEntg");
                    bulk_copy.ColumnMappings.Add("ErstattLfzArbSVAnt", "ErstattLfzArbSVAnt");
                    bulk_copy.ColumnMappings.Add("ErstattLfzMutter", "ErstattLfzMutter");
                    bulk_copy.ColumnMappings.Add("ErstattLfzBeschVerbEntg", "ErstattLfzBeschVerbEntg");
                    bulk_copy.ColumnMappings.Add("ErstattLfzBeschVerbSVAnt", "ErstattLfzBeschVerbSVAnt");
                    bulk_copy.ColumnMappings.Add("ErstattungKugSKug", "ErstattungKugSKug");
                    bulk_copy.ColumnMappings.Add("ErstattungBau", "ErstattungBau");
                    bulk_copy.ColumnMappings.Add("StfrFahrgeld", "StfrFahrgeld");
                    bulk_copy.ColumnMappings.Add("ZusatzrenteBauBeitragPensionAG", "ZusatzrenteBauBeitragPensionAG");
                    bulk_copy.ColumnMappings.Add("ZVK1PrzBeitragPensionAG", "ZVK1PrzBeitragPensionAG");
                    // These names end in LJ rather than starting with LJ_. They are distinct
                    // properties and columns from the LJ_ block above, so both spellings must
                    // exist.
                    bulk_copy.ColumnMappings.Add("KVANLJ", "KVANLJ");
                    bulk_copy.ColumnMappings.Add("KVAGLJ", "KVAGLJ");
                    bulk_copy.ColumnMappings.Add("KVANZusatzLJ", "KVANZusatzLJ");
                    bulk_copy.ColumnMappings.Add("KVAGZusatzLJ", "KVAGZusatzLJ");
                    bulk_copy.ColumnMappings.Add("RVANLJ", "RVANLJ");
                    bulk_copy.ColumnMappings.Add("RVAGLJ", "RVAGLJ");
                    bulk_copy.ColumnMappings.Add("AVANLJ", "AVANLJ");
                    bulk_copy.ColumnMappings.Add("AVAGLJ", "AVAGLJ");
                    bulk_copy.ColumnMappings.Add("PVANLJ", "PVANLJ");
                    bulk_copy.ColumnMappings.Add("PVAGLJ", "PVAGLJ");
                    bulk_copy.ColumnMappings.Add("UML1LJ", "UML1LJ");
                    bulk_copy.ColumnMappings.Add("UML2LJ", "UML2LJ");
                    bulk_copy.ColumnMappings.Add("UML3LJ", "UML3LJ");
                    // The lowercase l in UMlIGLJ is part of the name and has to match the property
                    // and the destination column exactly.
                    bulk_copy.ColumnMappings.Add("UMlIGLJ", "UMlIGLJ");
                    bulk_copy.ColumnMappings.Add("ZVKBeitragGew", "ZVKBeitragGew");
                    bulk_copy.ColumnMappings.Add("ZVKBeitragAng", "ZVKBeitragAng");
                    bulk_copy.ColumnMappings.Add("ZVKBeitragAzubi", "ZVKBeitragAzubi");
                    bulk_copy.ColumnMappings.Add("ZVKSanierung", "ZVKSanierung");
                    // Gross bases and one-time contribution values are mapped from here up to the
                    // end of this group.
                    bulk_copy.ColumnMappings.Add("SVBruttoUngek", "SVBruttoUngek");
                    bulk_copy.ColumnMappings.Add("KVBruttoLfd", "KVBruttoLfd");
                    bulk_copy.ColumnMappings.Add("RVBruttoLfd", "RVBruttoLfd");
                    bulk_copy.ColumnMappings.Add("AVBruttoLfd", "AVBruttoLfd");
                    bulk_copy.ColumnMappings.Add("PVBruttoLfd", "PVBruttoLfd");
                    bulk_copy.ColumnMappings.Add("KVEBZverbeitr", "KVEBZverbeitr");
                    bulk_copy.ColumnMappings.Add("RVEBZverbeitr", "RVEBZverbeitr");
                    bulk_copy.ColumnMappings.Add("AVEBZverbeitr", "AVEBZverbeitr");
                    bulk_copy.ColumnMappings.Add("PVEBZverbeitr", "PVEBZverbeitr");

                    /// andere Werte *
                    bulk_copy.ColumnMappings.Add("NettoAbBezug", "NettoAbBezug");
                    // InflationsAusgleichsPraemie stands alone between the general values and the
                    // numbered series that follow.
                    bulk_copy.ColumnMappings.Add("InflationsAusgleichsPraemie", "InflationsAusgleichsPraemie");

                    // The first numbered series: the prefix PauschLst followed by a suffix from 1
                    // to 12, then the same twelve suffixes after PauschLstAN. That gives 24
                    // mappings, each needing its own LohnKonten property.
                    bulk_copy.ColumnMappings.Add("PauschLst1", "PauschLst1");
                    bulk_copy.ColumnMappings.Add("PauschLst2", "PauschLst2");
                    bulk_copy.ColumnMappings.Add("PauschLst3", "PauschLst3");
                    bulk_copy.ColumnMappings.Add("PauschLst4", "PauschLst4");
                    bulk_copy.ColumnMappings.Add("PauschLst5", "PauschLst5");
                    bulk_copy.ColumnMappings.Add("PauschLst6", "PauschLst6");
                    bulk_copy.ColumnMappings.Add("PauschLst7", "PauschLst7");
                    bulk_copy.ColumnMappings.Add("PauschLst8", "PauschLst8");
                    bulk_copy.ColumnMappings.Add("PauschLst9", "PauschLst9");
                    bulk_copy.ColumnMappings.Add("PauschLst10", "PauschLst10");
                    bulk_copy.ColumnMappings.Add("PauschLst11", "PauschLst11");
                    bulk_copy.ColumnMappings.Add("PauschLst12", "PauschLst12");
                    bulk_copy.ColumnMappings.Add("PauschLstAN1", "PauschLstAN1");
                    bulk_copy.ColumnMappings.Add("PauschLstAN2", "PauschLstAN2");
                    bulk_copy.ColumnMappings.Add("PauschLstAN3", "PauschLstAN3");
                    bulk_copy.ColumnMappings.Add("PauschLstAN4", "PauschLstAN4");
                    bulk_copy.ColumnMappings.Add("PauschLstAN5", "PauschLstAN5");
                    bulk_copy.ColumnMappings.Add("PauschLstAN6", "PauschLstAN6");
                    bulk_copy.ColumnMappings.Add("PauschLstAN7", "PauschLstAN7");
                    bulk_copy.ColumnMappings.Add("PauschLstAN8", "PauschLstAN8");
                    bulk_copy.ColumnMappings.Add("PauschLstAN9", "PauschLstAN9");
                    bulk_copy.ColumnMappings.Add("PauschLstAN10", "PauschLstAN10");
                    bulk_copy.ColumnMappings.Add("PauschLstAN11", "PauschLstAN11");
                    bulk_copy.ColumnMappings.Add("PauschLstAN12", "PauschLstAN12");

                    // In this series the group digit 1 and the running number are written together
                    // without a separator. PauschKist1 with suffix 1 gives PauschKist11, with
                    // suffix 10 it gives PauschKist110, and with suffix 11 it gives PauschKist111.
                    // So PauschKist11 and PauschKist111 are different columns, and the name alone
                    // cannot be split unambiguously.
                    bulk_copy.ColumnMappings.Add("PauschKist11", "PauschKist11");
                    bulk_copy.ColumnMappings.Add("PauschKist12", "PauschKist12");
                    bulk_copy.ColumnMappings.Add("PauschKist13", "PauschKist13");
                    bulk_copy.ColumnMappings.Add("PauschKist14", "PauschKist14");
                    bulk_copy.ColumnMappings.Add("PauschKist15", "PauschKist15");
                    bulk_copy.ColumnMappings.Add("PauschKist16", "PauschKist16");
                    bulk_copy.ColumnMappings.Add("PauschKist17", "PauschKist17");
                    bulk_copy.ColumnMappings.Add("PauschKist18", "PauschKist18");
                    bulk_copy.ColumnMappings.Add("PauschKist19", "PauschKist19");
                    bulk_copy.ColumnMappings.Add("PauschKist110", "PauschKist110");
                    bulk_copy.ColumnMappings.Add("PauschKist111", "PauschKist111");
                    bulk_copy.ColumnMappings.Add("PauschKist112", "PauschKist112");
                    // The AN variant inserts AN between group digit and running number, for
                    // example PauschKist1AN10. This makes these names unambiguous, unlike the
                    // series above.
                    bulk_copy.ColumnMappings.Add("PauschKist1AN1", "PauschKist1AN1");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN2", "PauschKist1AN2");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN3", "PauschKist1AN3");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN4", "PauschKist1AN4");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN5", "PauschKist1AN5");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN6", "PauschKist1AN6");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN7", "PauschKist1AN7");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN8", "PauschKist1AN8");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN9", "PauschKist1AN9");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN10", "PauschKist1AN10");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN11", "PauschKist1AN11");
                    bulk_copy.ColumnMappings.Add("PauschKist1AN12", "PauschKist1AN12");

                    // Group 2 repeats the pattern of group 1: PauschKist2 plus 1 to 12, then
                    // PauschKist2AN plus 1 to 12.
                    bulk_copy.ColumnMappings.Add("PauschKist21", "PauschKist21");
                    bulk_copy.ColumnMappings.Add("PauschKist22", "PauschKist22");
                    bulk_copy.ColumnMappings.Add("PauschKist23", "PauschKist23");
                    bulk_copy.ColumnMappings.Add("PauschKist24", "PauschKist24");
                    bulk_copy.ColumnMappings.Add("PauschKist25", "PauschKist25");
                    bulk_copy.ColumnMappings.Add("PauschKist26", "PauschKist26");
                    bulk_copy.ColumnMappings.Add("PauschKist27", "PauschKist27");
                    bulk_copy.ColumnMappings.Add("PauschKist28", "PauschKist28");
                    bulk_copy.ColumnMappings.Add("PauschKist29", "PauschKist29");
                    bulk_copy.ColumnMappings.Add("PauschKist210", "PauschKist210");
                    bulk_copy.ColumnMappings.Add("PauschKist211", "PauschKist211");
                    bulk_copy.ColumnMappings.Add("PauschKist212", "PauschKist212");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN1", "PauschKist2AN1");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN2", "PauschKist2AN2");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN3", "PauschKist2AN3");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN4", "PauschKist2AN4");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN5", "PauschKist2AN5");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN6", "PauschKist2AN6");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN7", "PauschKist2AN7");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN8", "PauschKist2AN8");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN9", "PauschKist2AN9");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN10", "PauschKist2AN10");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN11", "PauschKist2AN11");
                    bulk_copy.ColumnMappings.Add("PauschKist2AN12", "PauschKist2AN12");

                    // Group 3 follows the same pattern, for example PauschKist312 for group 3 with
                    // running number 12.
                    bulk_copy.ColumnMappings.Add("PauschKist31", "PauschKist31");
                    bulk_copy.ColumnMappings.Add("PauschKist32", "PauschKist32");
                    bulk_copy.ColumnMappings.Add("PauschKist33", "PauschKist33");
                    bulk_copy.ColumnMappings.Add("PauschKist34", "PauschKist34");
                    bulk_copy.ColumnMappings.Add("PauschKist35", "PauschKist35");
                    bulk_copy.ColumnMappings.Add("PauschKist36", "PauschKist36");
                    bulk_copy.ColumnMappings.Add("PauschKist37", "PauschKist37");
                    bulk_copy.ColumnMappings.Add("PauschKist38", "PauschKist38");
                    bulk_copy.ColumnMappings.Add("PauschKist39", "PauschKist39");
                    bulk_copy.ColumnMappings.Add("PauschKist310", "PauschKist310");
                    bulk_copy.ColumnMappings.Add("PauschKist311", "PauschKist311");
                    bulk_copy.ColumnMappings.Add("PauschKist312", "PauschKist312");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN1", "PauschKist3AN1");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN2", "PauschKist3AN2");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN3", "PauschKist3AN3");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN4", "PauschKist3AN4");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN5", "PauschKist3AN5");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN6", "PauschKist3AN6");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN7", "PauschKist3AN7");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN8", "PauschKist3AN8");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN9", "PauschKist3AN9");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN10", "PauschKist3AN10");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN11", "PauschKist3AN11");
                    bulk_copy.ColumnMappings.Add("PauschKist3AN12", "PauschKist3AN12");

                    // PauschSoli and PauschSoliAN each run from 1 to 12 with the number appended
                    // directly, as in the PauschLst series.
                    bulk_copy.ColumnMappings.Add("PauschSoli1", "PauschSoli1");
                    bulk_copy.ColumnMappings.Add("PauschSoli2", "PauschSoli2");
                    bulk_copy.ColumnMappings.Add("PauschSoli3", "PauschSoli3");
                    bulk_copy.ColumnMappings.Add("PauschSoli4", "PauschSoli4");
                    bulk_copy.ColumnMappings.Add("PauschSoli5", "PauschSoli5");
                    bulk_copy.ColumnMappings.Add("PauschSoli6", "PauschSoli6");
                    bulk_copy.ColumnMappings.Add("PauschSoli7", "PauschSoli7");
                    bulk_copy.ColumnMappings.Add("PauschSoli8", "PauschSoli8");
                    bulk_copy.ColumnMappings.Add("PauschSoli9", "PauschSoli9");
                    bulk_copy.ColumnMappings.Add("PauschSoli10", "PauschSoli10");
                    bulk_copy.ColumnMappings.Add("PauschSoli11", "PauschSoli11");
                    bulk_copy.ColumnMappings.Add("PauschSoli12", "PauschSoli12");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN1", "PauschSoliAN1");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN2", "PauschSoliAN2");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN3", "PauschSoliAN3");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN4", "PauschSoliAN4");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN5", "PauschSoliAN5");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN6", "PauschSoliAN6");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN7", "PauschSoliAN7");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN8", "PauschSoliAN8");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN9", "PauschSoliAN9");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN10", "PauschSoliAN10");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN11", "PauschSoliAN11");
                    bulk_copy.ColumnMappings.Add("PauschSoliAN12", "PauschSoliAN12");
                    // From here single values follow again instead of numbered series.
                    bulk_copy.ColumnMappings.Add("GeringfPauschLohnSteuer", "GeringfPauschLohnSteuer");
                    bulk_copy.ColumnMappings.Add("GeringfPauschLohnSteuerAN", "GeringfPauschLohnSteuerAN");
                    bulk_copy.ColumnMappings.Add("Gesamtbrutto", "Gesamtbrutto");
                    bulk_copy.ColumnMappings.Add("Steuerbrutto", "Steuerbrutto");
                    bulk_copy.ColumnMappings.Add("SVEinmalbezug", "SVEinmalbezug");
                    bulk_copy.ColumnMappings.Add("SVEBZVJ", "SVEBZVJ");
                    bulk_copy.ColumnMappings.Add("EBZLohnsteuer", "EBZLohnsteuer");
                    bulk_copy.ColumnMappings.Add("EBZKirchSteuer", "EBZKirchSteuer");
                    bulk_copy.ColumnMappings.Add("EBZSolidarzusch", "EBZSolidarzusch");
                    // The vacation values are mapped like all the others. No balance is calculated
                    // here, and UrlaubVerbleibend is taken over unchanged.
                    bulk_copy.ColumnMappings.Add("UrlaubLfdJahr", "UrlaubLfdJahr");
                    bulk_copy.ColumnMappings.Add("UrlaubVorjahr", "UrlaubVorjahr");
                    bulk_copy.ColumnMappings.Add("Sonderurlaub", "Sonderurlaub");
                    bulk_copy.ColumnMappings.Add("UrlaubErhalten", "UrlaubErhalten");
                    bulk_copy.ColumnMappings.Add("UrlaubGenommeneTageLfdJahr", "UrlaubGenommeneTageLfdJahr");
                    bulk_copy.ColumnMappings.Add("UrlaubVerbleibend", "UrlaubVerbleibend");
                    bulk_copy.ColumnMappings.Add("UrlGeplant", "UrlGeplant");
                    bulk_copy.ColumnMappings.Add("UrlUrlRueckstellungsliste", "UrlUrlRueckstellungsliste");
                    bulk_copy.ColumnMappings.Add("UrlaubsanspruchJahrErrechnet", "UrlaubsanspruchJahrErrechnet");
                    // Although the name suggests a truth value, this column also passes through
                    // the string column of the DataTable. SqlBulkCopy converts the stored text
                    // into the destination type when writing.
                    bulk_copy.ColumnMappings.Add("IsUrlaubsanspruchJahrErrechnet", "IsUrlaubsanspruchJahrErrechnet");

                    // entscheidend: Datatable soll die Klasse mit Properties sein!
                    var SPType = typeof(LohnKonten);
                    // The table name comes from the type and only labels the in-memory table.
                    // Where the data is written is decided by DestinationTableName alone.
                    SP_Table = new DataTable(SPType.Name);

                    // Get all the properties
                    System.Reflection.PropertyInfo[] Props = SPType.GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);
                    // Every public instance property becomes a column, including any that have no
                    // mapping. Those columns are carried along but never sent. Because Add is
                    // called with a name only, every column is of type string.
                    foreach (System.Reflection.PropertyInfo prop in Props)
                    {
                        //Create column in data table for each property
                        SP_Table.Columns.Add(prop.Name);
                    }

                    // Each list element becomes exactly one row. The order of the rows follows the
                    // order of the list.
                    foreach (var item in list)
                    {
                        // The cast throws for any element that is not a LohnKonten. That ends the
                        // whole operation in the catch block, and at that point nothing has been
                        // written yet.
                        var lohnKonto = (LohnKonten)item;
                        // The array index matches the index in Props, and both the columns and the
                        // values come from the same Props array. This keeps the values aligned
                        // with the columns, whatever order reflection returns.
                        var values = new object[Props.Length];
                        for (int i = 0; i < Props.Length; i++)
                        {
                            // Reads the property value through reflection. Values such as numbers
                            // or dates are turned into text when the row is added, because the
                            // target columns are string columns.
                            values[i] = Props[i].GetValue(lohnKonto, null);
                        }
                        // Rows.Add with an object array fills the columns by position, which is
                        // why the value order from Props must not be changed.
                        SP_Table.Rows.Add(values);
                    }
                    // The list is emptied here, before the actual write, because the data now
                    // lives only in the DataTable. If WriteToServer fails, the records can no
                    // longer be recovered from the list.
                    list.Clear();
                    // Sends all rows to the server. Only now are the mappings checked against the
                    // source and destination columns, and the text values converted into the
                    // destination column types. Mismatches throw here and end in the catch block.
                    bulk_copy.WriteToServer(SP_Table);
                    // Clearing and disposing the table releases the copied data after a successful
                    // write.
                    SP_Table.Clear();
                    SP_Table.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Every exception from the try block, such as a failed login, a cast error, an
                // unknown column or a conversion error, ends up here. The exception is not
                // rethrown. The dialog blocks the calling thread until it is confirmed, and the
                // returned result is deliberately discarded.
                _ = MessageBox.Show(ex.Message, "Insert_LohnKonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Closes and releases the connection on every path through the try block, whether
                // it was opened or not.
                connection.Dispose();
                // Clears the list a second time so that it is empty even when an exception
                // occurred before the first Clear.
                list.Clear();
            }
           
        }
    }
}
