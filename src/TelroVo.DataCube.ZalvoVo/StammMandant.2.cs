/*
 * Holds one flat record of string, int and DateTime properties with private setters and writes it
 * to the StammMandant table of a SQL Server database through SqlClient. InsertOrUpdateStammMandant
 * passes the four connection settings in Faktoren through Profile.Base64Decode and opens a
 * connection with Sql_Helper.ErstelleVerbindung_Datenbank. It then counts the rows whose MandantId
 * equals the record's and runs an UPDATE if the count is above zero, or an INSERT otherwise. Both
 * statements bind every value as a named parameter read from the method argument. The Jahr, Monat
 * and Tag properties are computed when they are read, so the values bound always match their date
 * property.
 */
using System;
using System.Data.SqlClient;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance carries one row's values; the getters are public but the setters are private,
    /// so only code inside StammMandant can change a value after construction. Properties without
    /// an initializer start as null (strings) or 0 (ints).
    /// </summary>
    public class StammMandant : IDataItem
    {
        /// <summary>
        /// Bound as an int parameter to the Mandant column; it is separate from MandantId, which is
        /// the string the row lookup uses.
        /// </summary>
        public int Mandant { get; private set; }
        /// <summary>
        /// Starts as an empty string rather than null, so the parameter bound from it is never null
        /// unless code inside the class sets it to null.
        /// </summary>
        public string MandantGuid { get; private set; } = string.Empty;

        /// <summary>
        /// Name1 through UnternehmensGegenstand have no initializer and so start as null. SqlClient
        /// treats a parameter whose Value is null as not supplied and the statement fails, so these
        /// must hold a value, even an empty string, before InsertOrUpdateStammMandant runs.
        /// </summary>
        public string Name1 { get; private set; }

        public string Name2 { get; private set; }

        public string KURZBEZ { get; private set; }

        /// <summary>
        /// The address fields from Strasse to PlzGross map one to one onto columns of the same name
        /// in both the UPDATE and the INSERT.
        /// </summary>
        public string Strasse { get; private set; }
        public string Plz { get; private set; }
        public string Ort { get; private set; }
        public string Land { get; private set; }
        public string PlzPostfach { get; private set; }
        public string Postfach { get; private set; }
        public string PlzGross { get; private set; }
        /// <summary>
        /// The contact fields Tel1Nr to Url go into both statements unchanged; no formatting or
        /// validation happens here.
        /// </summary>
        public string Tel1Nr { get; private set; }
        public string Tel2Nr { get; private set; }
        public string Fax { get; private set; }
        public string Mobil { get; private set; }
        public string Email { get; private set; }
        public string Url { get; private set; }
        /// <summary>
        /// Written to the UnternehmensGegenstand column by both statements; like the other fields
        /// above it, it has no default and starts as null.
        /// </summary>
        public string UnternehmensGegenstand { get; private set; }

        /// <summary>
        /// From here to Versteuerung every string defaults to empty, so these columns receive an
        /// empty string rather than failing when the value was never set.
        /// </summary>
        public string Rechtsform { get; private set; } = string.Empty;

        public string FinanzamtNr { get; private set; } = string.Empty;

        public string FinanzamtName { get; private set; } = string.Empty;

        public string Steuernummer { get; private set; } = string.Empty;

        public string Kontenrahmen { get; private set; } = string.Empty;

        /// <summary>
        /// Hauswaehrung and Versteuerung are sent as text exactly as held here; no lookup or
        /// conversion happens in this class.
        /// </summary>
        public string Hauswaehrung { get; private set; } = string.Empty;

        public string Versteuerung { get; private set; } = string.Empty;

        /// <summary>
        /// The Has_ fields hold text, not bool, and start as "Nein". Of all of them, only
        /// Has_Finanzbuchhaltung and Has_OnlineId are bound in the UPDATE; the INSERT binds every
        /// one.
        /// </summary>
        public string Has_Finanzbuchhaltung { get; private set; } = "Nein";
        public string Has_Anlagenbuchhaltung { get; private set; } = "Nein";
        public string Has_Lohn { get; private set; } = "Nein";
        public string Has_Kanzlei { get; private set; } = "Nein";
        public string Has_Banking { get; private set; } = "Nein";
        public string Has_Import { get; private set; } = "Nein";
        public string Has_Automatik { get; private set; } = "Nein";
        public string Has_SBA { get; private set; } = "Nein";
        public string Has_Rechnungseingangsbuch { get; private set; } = "Nein";
        /// <summary>
        /// Has_SMART_Connect is bound only by the INSERT, so after a row exists its stored value is
        /// not touched by this method.
        /// </summary>
        public string Has_SMART_Connect { get; private set; } = "Nein";
        public string Has_Dauerbuchen { get; private set; } = "Nein";
        public string Has_Zahlungsverkehr { get; private set; } = "Nein";
        public string Has_BuchungsbelegLohn { get; private set; } = "Nein";
        /// <summary>
        /// Has_Kost1 and Has_Kost2 appear only in the INSERT column list; a later run of
        /// InsertOrUpdateStammMandant for the same MandantId does not change them.
        /// </summary>
        public string Has_Kost1 { get; private set; } = "Nein";
        public string Has_Kost2 { get; private set; } = "Nein";
        /// <summary>
        /// Has_OnlineId is one of the two Has_ fields the UPDATE also sets, so its column follows
        /// the current value on every run.
        /// </summary>
        public string Has_OnlineId { get; private set; } = "Nein";

        /// <summary>
        /// For each contact role only the _Name field is bound; the matching _Nachname and _Vorname
        /// properties are not named in either statement.
        /// </summary>
        public string Ap_Haupt_Name { get; private set; } = string.Empty;
        /// <summary>
        /// Not sent to the database by InsertOrUpdateStammMandant; any value here stays on the
        /// object only.
        /// </summary>
        public string Ap_Haupt_Nachname { get; private set; } = string.Empty;
        public string Ap_Haupt_Vorname { get; private set; } = string.Empty;

        /// <summary>
        /// Same three-field layout as the Haupt role; Ap_Fibu_Name is the one of the three bound in
        /// both statements.
        /// </summary>
        public string Ap_Fibu_Name { get; private set; } = string.Empty;
        public string Ap_Fibu_Nachname { get; private set; } = string.Empty;
        public string Ap_Fibu_Vorname { get; private set; } = string.Empty;

        /// <summary>
        /// Ap_Lohn_Name is bound in both statements; the Nachname and Vorname fields of this role
        /// are not.
        /// </summary>
        public string Ap_Lohn_Name { get; private set; } = string.Empty;
        public string Ap_Lohn_Nachname { get; private set; } = string.Empty;
        public string Ap_Lohn_Vorname { get; private set; } = string.Empty;

        /// <summary>
        /// Ap_Bilanz_Name is bound in both statements; the other two fields of this role stay on
        /// the object.
        /// </summary>
        public string Ap_Bilanz_Name { get; private set; } = string.Empty;
        public string Ap_Bilanz_Nachname { get; private set; } = string.Empty;
        public string Ap_Bilanz_Vorname { get; private set; } = string.Empty;

        /// <summary>
        /// Ap_SteuernBetrieb_Name and Ap_SteuernPrivat_Name are bound in both statements; their
        /// Nachname and Vorname fields are not.
        /// </summary>
        public string Ap_SteuernBetrieb_Name { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Nachname { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Vorname { get; private set; } = string.Empty;

        public string Ap_SteuernPrivat_Name { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Nachname { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Vorname { get; private set; } = string.Empty;

        /// <summary>
        /// The two Beratung roles follow the same pattern: only the _Name field reaches the table.
        /// </summary>
        public string Ap_BeratungSteuern_Name { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Nachname { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Vorname { get; private set; } = string.Empty;

        public string Ap_BeratungSonstige_Name { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Nachname { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Vorname { get; private set; } = string.Empty;

        /// <summary>
        /// Branche and BranchenId both default to empty and are bound by both statements, though
        /// under placeholders whose case differs between them.
        /// </summary>
        public string Branche { get; private set; } = string.Empty;
        public string BranchenId { get; private set; } = string.Empty;
        /// <summary>
        /// The P-prefixed fields form a second name and address block; every one has an
        /// empty-string default and is bound in both statements.
        /// </summary>
        public string PName1 { get; private set; } = string.Empty;
        public string PName2 { get; private set; } = string.Empty;
        /// <summary>
        /// Defaults to a fixed date from its initializer until set; that default, not null, is
        /// written when no date was assigned, because DateTime cannot be null.
        /// </summary>
        public DateTime PDoB { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// PDoB_Jahr, PDoB_Monat and PDoB_Tag are recomputed from PDoB on each read; a PDoB in
        /// month 5 on day 17 yields PDoB_Monat 5 and PDoB_Tag 17.
        /// </summary>
        public int PDoB_Jahr => PDoB.Year;
        public int PDoB_Monat => PDoB.Month;
        public int PDoB_Tag => PDoB.Day;
        /// <summary>
        /// Unlike the three parts above, PDoB_Alter is stored, not derived, so it keeps whatever
        /// was last assigned and starts at 0; nothing here ties it to PDoB.
        /// </summary>
        public int PDoB_Alter { get; private set; }
        /// <summary>
        /// Private address fields PStrasse to PPlzGross map to columns of the same name in both
        /// statements.
        /// </summary>
        public string PStrasse { get; private set; } = string.Empty;
        public string PPlz { get; private set; } = string.Empty;
        public string POrt { get; private set; } = string.Empty;
        public string PLand { get; private set; } = string.Empty;
        public string PPlzPostfach { get; private set; } = string.Empty;
        public string PPostfach { get; private set; } = string.Empty;
        public string PPlzGross { get; private set; } = string.Empty;
        /// <summary>
        /// Private contact fields PTel1Nr to PUrl are bound in both statements with their
        /// empty-string defaults when unset.
        /// </summary>
        public string PTel1Nr { get; private set; } = string.Empty;
        public string PTel2Nr { get; private set; } = string.Empty;
        public string PFax { get; private set; } = string.Empty;
        public string PMobil { get; private set; } = string.Empty;
        public string PEmail { get; private set; } = string.Empty;

        public string PUrl { get; private set; } = string.Empty;

        /// <summary>
        /// The key for the row lookup and for the UPDATE's WHERE clause. It has no default, so it
        /// must be set before the write, since a null Value makes SqlClient report the parameter as
        /// not supplied.
        /// </summary>
        public string MandantId { get; private set; }
        /// <summary>
        /// Nr_Name1 and Nr_KurzBez have no default and start as null; both are bound by each
        /// statement.
        /// </summary>
        public string Nr_Name1 { get; private set; }
        public string Nr_KurzBez { get; private set; }

        /// <summary>
        /// IsPrivat, IsFirma and IsPrivatMitFirma are ints starting at 0, and none of them is bound
        /// by InsertOrUpdateStammMandant.
        /// </summary>
        public int IsPrivat { get; private set; } = 0;
        public int IsFirma { get; private set; } = 0;
        public int IsPrivatMitFirma { get; private set; } = 0;

        /// <summary>
        /// Bound as text to TypMandant in both statements; empty when unset.
        /// </summary>
        public string TypMandant { get; private set; } = string.Empty;

        /// <summary>
        /// IsAktiv is a string, not a bool or int, and defaults to empty; it is written as given.
        /// </summary>
        public string IsAktiv { get; private set; } = string.Empty;

        /// <summary>
        /// Same fixed default as PDoB when not set; the Jahr, Monat and Tag properties below are
        /// derived from it on each read.
        /// </summary>
        public DateTime MandatBeginnAm { get; private set; } = new DateTime(1899, 12, 30);
        public int MandatBeginnAm_Jahr => MandatBeginnAm.Year;
        public int MandatBeginnAm_Monat => MandatBeginnAm.Month;
        public int MandatBeginnAm_Tag => MandatBeginnAm.Day;
        /// <summary>
        /// A stored int starting at 0, set independently of MandatBeginnAm.
        /// </summary>
        public int MandatBeginnAm_Alter { get; private set; }

        /// <summary>
        /// Same pattern as MandatBeginnAm: a default date, three parts derived on read, and a
        /// separately stored _Alter.
        /// </summary>
        public DateTime MandatEndetAm { get; private set; } = new DateTime(1899, 12, 30);
        public int MandatEndetAm_Jahr => MandatEndetAm.Year;
        public int MandatEndetAm_Monat => MandatEndetAm.Month;
        public int MandatEndetAm_Tag => MandatEndetAm.Day;
        public int MandatEndetAm_Alter { get; private set; }

        /// <summary>
        /// DateTime.Now is taken once, when the object is constructed, in local time; a write that
        /// happens later still sends that construction time.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// OrgId and OrgIdName have no default and start as null; both are bound in both
        /// statements.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }

        /// <summary>
        /// übergibt die Daten an die Datenbank
        /// </summary>
        internal void InsertOrUpdateStammMandant(StammMandant stammMandant, Faktoren faktoren)
        {
            // The four connection settings are each passed through Profile.Base64Decode before
            // use; none is used in the form held by Faktoren.
            var sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            var datenbank = Profile.Base64Decode(faktoren.SqlDbo);
            var userName = Profile.Base64Decode(faktoren.SqlUser);
            var passwort = Profile.Base64Decode(faktoren.SqlPassword);

            // The using block disposes the connection when the method ends, whether the write
            // succeeded or threw.
            using (var connection = Sql_Helper.ErstelleVerbindung_Datenbank(sqlServer, datenbank, userName, passwort, out var connected))
            {
                // When connected is false the method returns without any query, without an
                // exception and without a return value, so a caller cannot tell from here whether
                // anything was written.
                if (connected)
                {
                    // prüfen ob der Wert in der Tabelle vorhanden ist
                    var query = "SELECT COUNT(*) FROM StammMandant WHERE MandantId = @MandantId";
                    // This command is disposed only after the UPDATE or INSERT has run, because
                    // both of those run inside its using block on the same connection.
                    using (var command = new SqlCommand(query, connection))
                    {
                        // Only MandantId decides between update and insert; other identifiers such
                        // as Mandant or MandantGuid play no part in the lookup.
                        command.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);
                        // COUNT(*) returns an int, so the cast holds. A MandantId found in two
                        // rows gives 2, exists is true, and the UPDATE then changes both rows.
                        var exists = (int)command.ExecuteScalar() > 0;

                        // When exists is false no row matched, and the INSERT adds a new one
                        // carrying the full column set.
                        if (exists)
                        {
                            // Daten wurden bereits einmal eingetragen und werden aktualisiert
                            string updateQuery = @"
                                            UPDATE StammMandant SET 
                                                Exportdatum = @Exportdatum,
                                                OrgIdName = @OrgIdName,
                                                OrgId = @OrgId,
                                                MandantGuid = @MandantGuid,
                                                MandantId = @MandantId,
                                                Mandant = @Mandant,
                                                TypMandant = @TypMandant,
                                                IsAktiv = @IsAktiv,
                                                Name1 = @Name1,
                                                Nr_Name1 = @Nr_Name1,
                                                Name2 = @Name2,
                                                KURZBEZ = @KURZBEZ,
                                                Nr_KurzBez = @Nr_KurzBez,
                                                Strasse = @Strasse,
                                                Plz = @Plz,
                                                Ort = @Ort,
                                                Land = @Land,
                                                PlzPostfach = @PlzPostfach,
                                                Postfach = @Postfach,
                                                PlzGross = @PlzGross,
                                                Tel1Nr = @Tel1Nr,
                                                Tel2Nr = @Tel2Nr,
                                                Fax = @Fax,
                                                Mobil = @Mobil,
                                                Email = @Email,
                                                Url = @Url,
                                                UnternehmensGegenstand = @UnternehmensGegenstand,
                                                Rechtsform = @Rechtsform,
                                                BranchenID = @BranchenID,
                                                Branche = @Branche,
                                                FinanzamtNr = @FinanzamtNr,
                                                FinanzamtName = @FinanzamtName,
                                                Steuernummer = @Steuernummer,
                                                Kontenrahmen = @Kontenrahmen,
                                                Hauswaehrung = @Hauswaehrung,
                                                Versteuerung = @Versteuerung,
                                                Has_Finanzbuchhaltung = @Has_Finanzbuchhaltung,
                                                Has_OnlineId = @Has_OnlineId,
                                                Ap_Haupt_Name = @Ap_Haupt_Name,
                                                Ap_Fibu_Name = @Ap_Fibu_Name,
                                                Ap_Lohn_Name = @Ap_Lohn_Name,
                                                Ap_Bilanz_Name = @Ap_Bilanz_Name,
                                                Ap_SteuernBetrieb_Name = @Ap_SteuernBetrieb_Name,
                                                Ap_SteuernPrivat_Name = @Ap_SteuernPrivat_Name,
                                                Ap_BeratungSteuern_Name = @Ap_BeratungSteuern_Name,
                                                Ap_BeratungSonstige_Name = @Ap_BeratungSonstige_Name,
                                                PName1 = @PName1,
                                                PName2 = @PName2,
                                                PDoB = @PDoB,
                                                PDoB_Jahr = @PDoB_Jahr,
                                                PDoB_Monat = @PDoB_Monat,
                                                PDoB_Tag = @PDoB_Tag,
                                                PDoB_Alter = @PDoB_Alter,
                                                PStrasse = @PStrasse,
                                                PPlz = @PPlz,
                                                POrt = @POrt,
                                                PLand = @PLand,
                                                PPlzPostfach = @PPlzPostfach,
                                                PPostfach = @PPostfach,
                                                PPlzGross = @PPlzGross,
                                                PTel1Nr = @PTel1Nr,
                                                PTel2Nr = @PTel2Nr,
                                                PFax = @PFax,
                                                PMobil = @PMobil,
                                                PEmail = @PEmail,
                                                PUrl = @PUrl,
                                                MandatBeginnAm = @MandatBeginnAm,
                                                MandatBeginnAm_Jahr = @MandatBeginnAm_Jahr,
                                                MandatBeginnAm_Monat = @MandatBeginnAm_Monat,
                                                MandatBeginnAm_Tag = @MandatBeginnAm_Tag,
                                                MandatBeginnAm_Alter = @MandatBeginnAm_Alter,
                                                MandatEndetAm = @MandatEndetAm,
                                                MandatEndetAm_Jahr = @MandatEndetAm_Jahr,
                                                MandatEndetAm_Monat = @MandatEndetAm_Monat,
                                                MandatEndetAm_Tag = @MandatEndetAm_Tag,                                               
                                                MandatEndetAm_Alter = @MandatEndetAm_Alter
                                            WHERE MandantId = @MandantId";

                            // The update writes the address, tax, contact-name, private and
                            // mandate columns and the Has_ flags of accounting and online id, as
                            // StammMandant.cs does. The other Has_ flags keep the values stored by
                            // the first insert or by the Kost1/Kost2 loaders.
                            using (var cmdUpdate = new SqlCommand(updateQuery, connection))
                            {
                                // Each parameter name must match a placeholder in updateQuery; a
                                // placeholder with no matching parameter makes the statement fail
                                // when executed.
                                cmdUpdate.Parameters.AddWithValue("@Exportdatum", stammMandant.Exportdatum);
                                cmdUpdate.Parameters.AddWithValue("@OrgIdName", stammMandant.OrgIdName);
                                cmdUpdate.Parameters.AddWithValue("@OrgId", stammMandant.OrgId);
                                cmdUpdate.Parameters.AddWithValue("@MandantGuid", stammMandant.MandantGuid);
                                // @MandantId feeds both the SET list and the WHERE clause, so the
                                // SET assigns the value the row already holds.
                                cmdUpdate.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);
                                cmdUpdate.Parameters.AddWithValue("@Mandant", stammMandant.Mandant);
                                cmdUpdate.Parameters.AddWithValue("@TypMandant", stammMandant.TypMandant);
                                cmdUpdate.Parameters.AddWithValue("@IsAktiv", stammMandant.IsAktiv);
                                cmdUpdate.Parameters.AddWithValue("@Name1", stammMandant.Name1);
                                cmdUpdate.Parameters.AddWithValue("@Nr_Name1", stammMandant.Nr_Name1);
                                cmdUpdate.Parameters.AddWithValue("@Name2", stammMandant.Name2);
                                cmdUpdate.Parameters.AddWithValue("@KURZBEZ", stammMandant.KURZBEZ);
                                cmdUpdate.Parameters.AddWithValue("@Nr_KurzBez", stammMandant.Nr_KurzBez);
                                cmdUpdate.Parameters.AddWithValue("@Strasse", stammMandant.Strasse);
                                cmdUpdate.Parameters.AddWithValue("@Plz", stammMandant.Plz);
                                cmdUpdate.Parameters.AddWithValue("@Ort", stammMandant.Ort);
                                cmdUpdate.Parameters.AddWithValue("@Land", stammMandant.Land);
                                cmdUpdate.Parameters.AddWithValue("@PlzPostfach", stammMandant.PlzPostfach);
                                cmdUpdate.Parameters.AddWithValue("@Postfach", stammMandant.Postfach);
                                cmdUpdate.Parameters.AddWithValue("@PlzGross", stammMandant.PlzGross);
                                cmdUpdate.Parameters.AddWithValue("@Tel1Nr", stammMandant.Tel1Nr);
                                cmdUpdate.Parameters.AddWithValue("@Tel2Nr", stammMandant.Tel2Nr);
                                cmdUpdate.Parameters.AddWithValue("@Fax", stammMandant.Fax);
                                cmdUpdate.Parameters.AddWithValue("@Mobil", stammMandant.Mobil);
                                cmdUpdate.Parameters.AddWithValue("@Email", stammMandant.Email);
                                cmdUpdate.Parameters.AddWithValue("@Url", stammMandant.Url);
                                cmdUpdate.Parameters.AddWithValue("@UnternehmensGegenstand", stammMandant.UnternehmensGegenstand);
                                cmdUpdate.Parameters.AddWithValue("@Rechtsform", stammMandant.Rechtsform);
                                // The placeholder here is @BranchenID with a capital D, matching
                                // updateQuery; the INSERT uses @BranchenId, matching its own text.
                                cmdUpdate.Parameters.AddWithValue("@BranchenID", stammMandant.BranchenId);
                                cmdUpdate.Parameters.AddWithValue("@Branche", stammMandant.Branche);
                                cmdUpdate.Parameters.AddWithValue("@FinanzamtNr", stammMandant.FinanzamtNr);
                                cmdUpdate.Parameters.AddWithValue("@FinanzamtName", stammMandant.FinanzamtName);
                                cmdUpdate.Parameters.AddWithValue("@Steuernummer", stammMandant.Steuernummer);
                                cmdUpdate.Parameters.AddWithValue("@Kontenrahmen", stammMandant.Kontenrahmen);
                                cmdUpdate.Parameters.AddWithValue("@Hauswaehrung", stammMandant.Hauswaehrung);
                                cmdUpdate.Parameters.AddWithValue("@Versteuerung", stammMandant.Versteuerung);
                                // Only these two Has_ values are bound for the UPDATE; binding
                                // another Has_ field here without adding it to updateQuery would
                                // leave it unused.
                                cmdUpdate.Parameters.AddWithValue("@Has_Finanzbuchhaltung", stammMandant.Has_Finanzbuchhaltung);
                                cmdUpdate.Parameters.AddWithValue("@Has_OnlineId", stammMandant.Has_OnlineId);
                                // Only the _Name field of each contact role is bound; the Nachname
                                // and Vorname properties are left out here too.
                                cmdUpdate.Parameters.AddWithValue("@Ap_Haupt_Name", stammMandant.Ap_Haupt_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_Fibu_Name", stammMandant.Ap_Fibu_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_Lohn_Name", stammMandant.Ap_Lohn_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_Bilanz_Name", stammMandant.Ap_Bilanz_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_SteuernBetrieb_Name", stammMandant.Ap_SteuernBetrieb_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_SteuernPrivat_Name", stammMandant.Ap_SteuernPrivat_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_BeratungSteuern_Name", stammMandant.Ap_BeratungSteuern_Name);
                                cmdUpdate.Parameters.AddWithValue("@Ap_BeratungSonstige_Name", stammMandant.Ap_BeratungSonstige_Name);
                                cmdUpdate.Parameters.AddWithValue("@PName1", stammMandant.PName1);
                                cmdUpdate.Parameters.AddWithValue("@PName2", stammMandant.PName2);
                                // AddWithValue infers the SQL type from the .NET value, so a
                                // DateTime is sent as a date-time value and the unset default date
                                // is sent as is.
                                cmdUpdate.Parameters.AddWithValue("@PDoB", stammMandant.PDoB);
                                // The derived year, month and day are sent as their own columns
                                // and read from PDoB at this moment, so they agree with the PDoB
                                // just bound above.
                                cmdUpdate.Parameters.AddWithValue("@PDoB_Jahr", stammMandant.PDoB_Jahr);
                                cmdUpdate.Parameters.AddWithValue("@PDoB_Monat", stammMandant.PDoB_Monat);
                                cmdUpdate.Parameters.AddWithValue("@PDoB_Tag", stammMandant.PDoB_Tag);
                                // PDoB_Alter is sent as stored; it is not recomputed from PDoB or
                                // the current date.
                                cmdUpdate.Parameters.AddWithValue("@PDoB_Alter", stammMandant.PDoB_Alter);
                                cmdUpdate.Parameters.AddWithValue("@PStrasse", stammMandant.PStrasse);
                                cmdUpdate.Parameters.AddWithValue("@PPlz", stammMandant.PPlz);
                                cmdUpdate.Parameters.AddWithValue("@POrt", stammMandant.POrt);
                                cmdUpdate.Parameters.AddWithValue("@PLand", stammMandant.PLand);
                                cmdUpdate.Parameters.AddWithValue("@PPlzPostfach", stammMandant.PPlzPostfach);
                                cmdUpdate.Parameters.AddWithValue("@PPostfach", stammMandant.PPostfach);
                                cmdUpdate.Parameters.AddWithValue("@PPlzGross", stammMandant.PPlzGross);
                                cmdUpdate.Parameters.AddWithValue("@PTel1Nr", stammMandant.PTel1Nr);
                                cmdUpdate.Parameters.AddWithValue("@PTel2Nr", stammMandant.PTel2Nr);
                                cmdUpdate.Parameters.AddWithValue("@PFax", stammMandant.PFax);
                                cmdUpdate.Parameters.AddWithValue("@PMobil", stammMandant.PMobil);
                                cmdUpdate.Parameters.AddWithValue("@PEmail", stammMandant.PEmail);
                                cmdUpdate.Parameters.AddWithValue("@PUrl", stammMandant.PUrl);

                                // The mandate dates follow the PDoB pattern: the date, its three
                                // derived parts, and the separately stored _Alter value.
                                cmdUpdate.Parameters.AddWithValue("@MandatBeginnAm", stammMandant.MandatBeginnAm);
                                cmdUpdate.Parameters.AddWithValue("@MandatBeginnAm_Jahr", stammMandant.MandatBeginnAm_Jahr);
                                cmdUpdate.Parameters.AddWithValue("@MandatBeginnAm_Monat", stammMandant.MandatBeginnAm_Monat);
                                cmdUpdate.Parameters.AddWithValue("@MandatBeginnAm_Tag", stammMandant.MandatBeginnAm_Tag);
                                cmdUpdate.Parameters.AddWithValue("@MandatBeginnAm_Alter", stammMandant.MandatBeginnAm_Alter);
                                cmdUpdate.Parameters.AddWithValue("@MandatEndetAm", stammMandant.MandatEndetAm);
                                cmdUpdate.Parameters.AddWithValue("@MandatEndetAm_Jahr", stammMandant.MandatEndetAm_Jahr);
                                cmdUpdate.Parameters.AddWithValue("@MandatEndetAm_Monat", stammMandant.MandatEndetAm_Monat);
                                cmdUpdate.Parameters.AddWithValue("@MandatEndetAm_Tag", stammMandant.MandatEndetAm_Tag);
                                cmdUpdate.Parameters.AddWithValue("@MandatEndetAm_Alter", stammMandant.MandatEndetAm_Alter);

                                // The number of affected rows is not checked; a row removed after
                                // the count query would make this update change nothing, without
                                // an error.
                                cmdUpdate.ExecuteNonQuery();
                            }
                        }

                        else
                        {
                            // Daten werden erstmalig übertragen
                            string insertQuery = @"
                                            INSERT INTO StammMandant (OrgId, OrgIdName, MandantGuid, MandantId, Mandant, Exportdatum, TypMandant, IsAktiv, Name1, Nr_Name1,
                                                    Name2, KURZBEZ, Nr_KurzBez, Strasse, Plz, Ort, Land, PlzPostfach, Postfach, PlzGross, Tel1Nr, Tel2Nr, Fax, Mobil, Email, Url, UnternehmensGegenstand,
                                                    Rechtsform, BranchenId, Branche, FinanzamtNr, FinanzamtName, Steuernummer, Kontenrahmen, Hauswaehrung, Versteuerung, Has_Finanzbuchhaltung,
                                                    Has_Anlagenbuchhaltung, Has_Lohn, Has_Kanzlei, Has_OnlineId, Has_Banking, Has_Import, Has_Automatik, Has_SBA, Has_Rechnungseingangsbuch,
                                                    Has_SMART_Connect, Has_Dauerbuchen, Has_Zahlungsverkehr, Has_BuchungsbelegLohn, Has_Kost1, Has_Kost2, Ap_Haupt_Name, Ap_Fibu_Name, Ap_Lohn_Name, Ap_Bilanz_Name, Ap_SteuernBetrieb_Name,
                                                    Ap_SteuernPrivat_Name, Ap_BeratungSteuern_Name, Ap_BeratungSonstige_Name, PName1, PName2, PDoB, PDoB_Jahr, PDoB_Monat, PDoB_Tag, PDoB_Alter,
                                                    PStrasse, PPlz, POrt, PLand, PPlzPostfach, PPostfach, PPlzGross, PTel1Nr, PTel2Nr, PFax, PMobil, PEmail, PUrl, MandatBeginnAm,
                                                    MandatBeginnAm_Jahr, MandatBeginnAm_Monat, MandatBeginnAm_Tag, MandatBeginnAm_Alter, MandatEndetAm, MandatEndetAm_Jahr, MandatEndetAm_Monat, MandatEndetAm_Tag, MandatEndetAm_Alter)

                                            VALUES (@OrgId, @OrgIdName, @MandantGuid, @MandantId, @Mandant, @Exportdatum, @TypMandant, @IsAktiv, @Name1, @Nr_Name1, 
                                                    @Name2, @KURZBEZ, @Nr_KurzBez, @Strasse, @Plz, @Ort, @Land, @PlzPostfach, @Postfach, @PlzGross, @Tel1Nr, @Tel2Nr, @Fax, @Mobil, @Email, @Url, @UnternehmensGegenstand,
                                                    @Rechtsform, @BranchenId, @Branche, @FinanzamtNr, @FinanzamtName, @Steuernummer, @Kontenrahmen, @Hauswaehrung, @Versteuerung, @Has_Finanzbuchhaltung,
                                                    @Has_Anlagenbuchhaltung, @Has_Lohn, @Has_Kanzlei, @Has_OnlineId, @Has_Banking, @Has_Import, @Has_Automatik, @Has_SBA, @Has_Rechnungseingangsbuch,
                                                    @Has_SMART_Connect, @Has_Dauerbuchen, @Has_Zahlungsverkehr, @Has_BuchungsbelegLohn, @Has_Kost1, @Has_Kost2, @Ap_Haupt_Name, @Ap_Fibu_Name, @Ap_Lohn_Name, @Ap_Bilanz_Name, @Ap_SteuernBetrieb_Name,
                                                    @Ap_SteuernPrivat_Name, @Ap_BeratungSteuern_Name, @Ap_BeratungSonstige_Name, @PName1, @PName2, @PDoB, @PDoB_Jahr, @PDoB_Monat, @PDoB_Tag, @PDoB_Alter,
                                                    @PStrasse, @PPlz, @POrt, @PLand, @PPlzPostfach, @PPostfach, @PPlzGross, @PTel1Nr, @PTel2Nr, @PFax, @PMobil, @PEmail, @PUrl, @MandatBeginnAm,
                                                    @MandatBeginnAm_Jahr, @MandatBeginnAm_Monat, @MandatBeginnAm_Tag, @MandatBeginnAm_Alter, @MandatEndetAm, @MandatEndetAm_Jahr, @MandatEndetAm_Monat, @MandatEndetAm_Tag, @MandatEndetAm_Alter)";

                            // The insert is the only place all Has_ module flags reach the table;
                            // each defaults to the string "Nein", so a module that was never
                            // marked is stored as "Nein" rather than as NULL.
                            using (var cmdInsert = new SqlCommand(insertQuery, connection))
                            {
                                // SqlClient binds parameters by name, so the order of these calls
                                // need not follow the column order in insertQuery; only the names
                                // must match.
                                cmdInsert.Parameters.AddWithValue("@OrgId", stammMandant.OrgId);
                                cmdInsert.Parameters.AddWithValue("@OrgIdName", stammMandant.OrgIdName);
                                cmdInsert.Parameters.AddWithValue("@MandantGuid", stammMandant.MandantGuid);
                                // MandantId is written here so that a later call with the same
                                // value finds this row and takes the UPDATE path.
                                cmdInsert.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);
                                cmdInsert.Parameters.AddWithValue("@Mandant", stammMandant.Mandant);
                                // Exportdatum carries the construction time of the object, not the
                                // time of this insert.
                                cmdInsert.Parameters.AddWithValue("@Exportdatum", stammMandant.Exportdatum);
                                cmdInsert.Parameters.AddWithValue("@TypMandant", stammMandant.TypMandant);
                                cmdInsert.Parameters.AddWithValue("@IsAktiv", stammMandant.IsAktiv);
                                cmdInsert.Parameters.AddWithValue("@Name1", stammMandant.Name1);
                                cmdInsert.Parameters.AddWithValue("@Nr_Name1", stammMandant.Nr_Name1);
                                cmdInsert.Parameters.AddWithValue("@Name2", stammMandant.Name2);
                                cmdInsert.Parameters.AddWithValue("@KURZBEZ", stammMandant.KURZBEZ);
                                cmdInsert.Parameters.AddWithValue("@Nr_KurzBez", stammMandant.Nr_KurzBez);
                                cmdInsert.Parameters.AddWithValue("@Strasse", stammMandant.Strasse);
                                cmdInsert.Parameters.AddWithValue("@Plz", stammMandant.Plz);
                                cmdInsert.Parameters.AddWithValue("@Ort", stammMandant.Ort);
                                cmdInsert.Parameters.AddWithValue("@Land", stammMandant.Land);
                                cmdInsert.Parameters.AddWithValue("@PlzPostfach", stammMandant.PlzPostfach);
                                cmdInsert.Parameters.AddWithValue("@Postfach", stammMandant.Postfach);
                                cmdInsert.Parameters.AddWithValue("@PlzGross", stammMandant.PlzGross);
                                cmdInsert.Parameters.AddWithValue("@Tel1Nr", stammMandant.Tel1Nr);
                                cmdInsert.Parameters.AddWithValue("@Tel2Nr", stammMandant.Tel2Nr);
                                cmdInsert.Parameters.AddWithValue("@Fax", stammMandant.Fax);
                                cmdInsert.Parameters.AddWithValue("@Mobil", stammMandant.Mobil);
                                cmdInsert.Parameters.AddWithValue("@Email", stammMandant.Email);
                                cmdInsert.Parameters.AddWithValue("@Url", stammMandant.Url);
                                cmdInsert.Parameters.AddWithValue("@UnternehmensGegenstand", stammMandant.UnternehmensGegenstand);
                                cmdInsert.Parameters.AddWithValue("@Rechtsform", stammMandant.Rechtsform);
                                // Spelled @BranchenId to match insertQuery, unlike the @BranchenID
                                // used for the UPDATE.
                                cmdInsert.Parameters.AddWithValue("@BranchenId", stammMandant.BranchenId);
                                cmdInsert.Parameters.AddWithValue("@Branche", stammMandant.Branche);
                                cmdInsert.Parameters.AddWithValue("@FinanzamtNr", stammMandant.FinanzamtNr);
                                cmdInsert.Parameters.AddWithValue("@FinanzamtName", stammMandant.FinanzamtName);
                                cmdInsert.Parameters.AddWithValue("@Steuernummer", stammMandant.Steuernummer);
                                cmdInsert.Parameters.AddWithValue("@Kontenrahmen", stammMandant.Kontenrahmen);
                                cmdInsert.Parameters.AddWithValue("@Hauswaehrung", stammMandant.Hauswaehrung);
                                cmdInsert.Parameters.AddWithValue("@Versteuerung", stammMandant.Versteuerung);
                                // Every Has_ flag is bound for the INSERT, in the same order as in
                                // insertQuery, though only the names matter for binding.
                                cmdInsert.Parameters.AddWithValue("@Has_Finanzbuchhaltung", stammMandant.Has_Finanzbuchhaltung);
                                cmdInsert.Parameters.AddWithValue("@Has_Anlagenbuchhaltung", stammMandant.Has_Anlagenbuchhaltung);
                                cmdInsert.Parameters.AddWithValue("@Has_Lohn", stammMandant.Has_Lohn);
                                cmdInsert.Parameters.AddWithValue("@Has_Kanzlei", stammMandant.Has_Kanzlei);
                                cmdInsert.Parameters.AddWithValue("@Has_OnlineId", stammMandant.Has_OnlineId);
                                cmdInsert.Parameters.AddWithValue("@Has_Banking", stammMandant.Has_Banking);
                                cmdInsert.Parameters.AddWithValue("@Has_Import", stammMandant.Has_Import);
                                cmdInsert.Parameters.AddWithValue("@Has_Automatik", stammMandant.Has_Automatik);
                                cmdInsert.Parameters.AddWithValue("@Has_SBA", stammMandant.Has_SBA);
                                cmdInsert.Parameters.AddWithValue("@Has_Rechnungseingangsbuch", stammMandant.Has_Rechnungseingangsbuch);
                                cmdInsert.Parameters.AddWithValue("@Has_SMART_Connect", stammMandant.Has_SMART_Connect);
                                cmdInsert.Parameters.AddWithValue("@Has_Dauerbuchen", stammMandant.Has_Dauerbuchen);
                                cmdInsert.Parameters.AddWithValue("@Has_Zahlungsverkehr", stammMandant.Has_Zahlungsverkehr);
                                cmdInsert.Parameters.AddWithValue("@Has_BuchungsbelegLohn", stammMandant.Has_BuchungsbelegLohn);
                                // Has_Kost1 and Has_Kost2 are written only at this point; later
                                // calls for the same MandantId leave them as stored.
                                cmdInsert.Parameters.AddWithValue("@Has_Kost1", stammMandant.Has_Kost1);
                                cmdInsert.Parameters.AddWithValue("@Has_Kost2", stammMandant.Has_Kost2);
                                // As in the UPDATE, only the _Name field of each contact role goes
                                // into the row.
                                cmdInsert.Parameters.AddWithValue("@Ap_Haupt_Name", stammMandant.Ap_Haupt_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_Fibu_Name", stammMandant.Ap_Fibu_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_Lohn_Name", stammMandant.Ap_Lohn_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_Bilanz_Name", stammMandant.Ap_Bilanz_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_SteuernBetrieb_Name", stammMandant.Ap_SteuernBetrieb_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_SteuernPrivat_Name", stammMandant.Ap_SteuernPrivat_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_BeratungSteuern_Name", stammMandant.Ap_BeratungSteuern_Name);
                                cmdInsert.Parameters.AddWithValue("@Ap_BeratungSonstige_Name", stammMandant.Ap_BeratungSonstige_Name);
                                cmdInsert.Parameters.AddWithValue("@PName1", stammMandant.PName1);
                                cmdInsert.Parameters.AddWithValue("@PName2", stammMandant.PName2);
                                // The PDoB date and its three derived parts are read together
                                // here, so the columns agree at insert time.
                                cmdInsert.Parameters.AddWithValue("@PDoB", stammMandant.PDoB);
                                cmdInsert.Parameters.AddWithValue("@PDoB_Jahr", stammMandant.PDoB_Jahr);
                                cmdInsert.Parameters.AddWithValue("@PDoB_Monat", stammMandant.PDoB_Monat);
                                cmdInsert.Parameters.AddWithValue("@PDoB_Tag", stammMandant.PDoB_Tag);
                                cmdInsert.Parameters.AddWithValue("@PDoB_Alter", stammMandant.PDoB_Alter);
                                cmdInsert.Parameters.AddWithValue("@PStrasse", stammMandant.PStrasse);
                                cmdInsert.Parameters.AddWithValue("@PPlz", stammMandant.PPlz);
                                cmdInsert.Parameters.AddWithValue("@POrt", stammMandant.POrt);
                                cmdInsert.Parameters.AddWithValue("@PLand", stammMandant.PLand);
                                cmdInsert.Parameters.AddWithValue("@PPlzPostfach", stammMandant.PPlzPostfach);
                                cmdInsert.Parameters.AddWithValue("@PPostfach", stammMandant.PPostfach);
                                cmdInsert.Parameters.AddWithValue("@PPlzGross", stammMandant.PPlzGross);
                                cmdInsert.Parameters.AddWithValue("@PTel1Nr", stammMandant.PTel1Nr);
                                cmdInsert.Parameters.AddWithValue("@PTel2Nr", stammMandant.PTel2Nr);
                                cmdInsert.Parameters.AddWithValue("@PFax", stammMandant.PFax);
                                cmdInsert.Parameters.AddWithValue("@PMobil", stammMandant.PMobil);
                                cmdInsert.Parameters.AddWithValue("@PEmail", stammMandant.PEmail);
                                cmdInsert.Parameters.AddWithValue("@PUrl", stammMandant.PUrl);

                                // Mandate begin and end values mirror the UPDATE binding, so a
                                // first insert and a later update write the same set of date
                                // columns.
                                cmdInsert.Parameters.AddWithValue("@MandatBeginnAm", stammMandant.MandatBeginnAm);
                                cmdInsert.Parameters.AddWithValue("@MandatBeginnAm_Jahr", stammMandant.MandatBeginnAm_Jahr);
                                cmdInsert.Parameters.AddWithValue("@MandatBeginnAm_Monat", stammMandant.MandatBeginnAm_Monat);
                                cmdInsert.Parameters.AddWithValue("@MandatBeginnAm_Tag", stammMandant.MandatBeginnAm_Tag);
                                cmdInsert.Parameters.AddWithValue("@MandatBeginnAm_Alter", stammMandant.MandatBeginnAm_Alter);
                                cmdInsert.Parameters.AddWithValue("@MandatEndetAm", stammMandant.MandatEndetAm);
                                cmdInsert.Parameters.AddWithValue("@MandatEndetAm_Jahr", stammMandant.MandatEndetAm_Jahr);
                                cmdInsert.Parameters.AddWithValue("@MandatEndetAm_Monat", stammMandant.MandatEndetAm_Monat);
                                cmdInsert.Parameters.AddWithValue("@MandatEndetAm_Tag", stammMandant.MandatEndetAm_Tag);
                                cmdInsert.Parameters.AddWithValue("@MandatEndetAm_Alter", stammMandant.MandatEndetAm_Alter);

                                // As with the update, the affected row count is ignored; a failure
                                // surfaces only as an exception from SqlClient.
                                cmdInsert.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
        }
    }
}
