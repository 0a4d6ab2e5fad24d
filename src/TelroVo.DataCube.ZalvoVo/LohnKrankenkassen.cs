/*
 * Builds one record per health insurance fund stored for a client in the payroll system and
 * bulk-loads the records into a SQL Server table. Get_Lohn_Krankenkassen attaches to the client
 * given by faktoren.MandantNummer and walks its fund collection. It copies each named field into a
 * new LohnKrankenkassen and stamps it with the organisation from faktoren and the current time.
 * When at least one record exists, all of them go to BulkInsert2 in one call. TryParseOaDate turns
 * the raw validity value into a nullable date.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Addison.Connect.ABasic;
using Addison.Connect.ALohn;
using Lohn = Addison.Connect.ALohn.Lohn;
using System.Globalization;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance is one exported row; the computed properties are read alongside the stored
    /// ones.
    /// </summary>
    public class LohnKrankenkassen : IDataItem
    {
        /// <summary>
        /// Joins organisation name and fund number, e.g. OrgIdName "Nord" and Betriebsnummer
        /// "12345678" give "Nord_12345678", so equal fund numbers from different organisations stay
        /// apart.
        /// </summary>
        public string ID_KK { get { return OrgIdName + "_" + Betriebsnummer; } }
        public string Betriebsnummer {get; set;}
        public string Bezeichnung { get; set; }
        public string Nr_Bezeichnung { get { return Betriebsnummer + " - " + Bezeichnung; } }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public DateTime? GueltigBis { get; private set; }
        /// <summary>
        /// Null whenever GueltigBis is null, so records without a valid end date carry no year
        /// either.
        /// </summary>
        public int? GueltigBis_Jahr { get { return GueltigBis != null ? ((DateTime)GueltigBis).Year : (int?)null; } }
        public string NachfolgeBetrNr { get; set; }
        public string Strasse { get; set; }
        public string Ort { get; set; }
        public string Plz { get; set; }
        public string PlzPostfach { get; set; }
        public string Postfach { get; set; }
        public string Bankname { get; set; }
        public string SWIFTBIC { get; set; }
        public string IBAN { get; set; }
        public string AnnahmestelleBNR { get; set; }
        public string AnnahmestelleBezeichnung { get; set; }
        /// <summary>
        /// Starts as an empty string, so it is never null even when the source has no such field;
        /// the other text fields stay null in that case.
        /// </summary>
        public string IsVersorgungswerk { get; set; } = string.Empty;
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Returns null for null input, unparsable text, values DateTime.FromOADate rejects, and
        /// dates before 1900.
        /// </summary>
        private static DateTime? TryParseOaDate(object raw)
        {
            double oa;
            if (raw == null) return null;
            // The invariant culture is tried first, and the machine's current culture only if that
            // fails.
            if (!double.TryParse(Convert.ToString(raw, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out oa))
                if (!double.TryParse(Convert.ToString(raw), out oa)) return null;
            try
            {
                var dt = DateTime.FromOADate(oa);
                // OA value 0 maps to 30 Dec 1899 and is dropped as null; 2.0 maps to 1 Jan 1900
                // and is kept.
                return dt.Year >= 1900 ? dt : (DateTime?)null;

            }
            catch { return null; }
        }

        /// <summary>
        /// The gallaNex argument is not read here; the client number and the connection and
        /// organisation settings all come from faktoren.
        /// </summary>
        public List<IDataItem> Get_Lohn_Krankenkassen(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> list = new List<IDataItem>();

            try
            {
                AddProject addProject;
                IAddMandant iAddMandant;
                Lohn lohn_mandant = new Lohn();

                iAddMandant = addBOManager[faktoren.MandantNummer];
                addProject = iAddMandant.GetLohnProject;

                lohn_mandant = new Lohn();
                // Binds the Lohn object to the client, so that its Krankenkassen collection lists
                // that client's funds.
                lohn_mandant.AttachMandantenNr(faktoren.MandantNummer);

                if (lohn_mandant != null)
                {
                    // The connection settings are passed through Profile.Base64Decode once, before
                    // the loop, and are only used for the bulk insert.
                    string server = Profile.Base64Decode(faktoren.SqlServer);
                    string database = Profile.Base64Decode(faktoren.SqlDbo);
                    string user = Profile.Base64Decode(faktoren.SqlUser);
                    string password = Profile.Base64Decode(faktoren.SqlPassword);

                    foreach (IKrankenkasse krankenkasse in lohn_mandant.Krankenkassen)
                    {
                        LohnKrankenkassen lohnKrankenkassen = new LohnKrankenkassen();

                        // Each field is copied only when the source value is non-null, so a
                        // missing field leaves the property at its default.
                        if (krankenkasse["Betriebsnummer"] != null) lohnKrankenkassen.Betriebsnummer = krankenkasse["Betriebsnummer"];
                        if (krankenkasse["Kuerzel"] != null) lohnKrankenkassen.Bezeichnung = krankenkasse["Kuerzel"];
                        if (krankenkasse["Name1"] != null) lohnKrankenkassen.Name1 = krankenkasse["Name1"];
                        if (krankenkasse["Name2"] != null) lohnKrankenkassen.Name2 = krankenkasse["Name2"];
                        // Even when the source value exists, GueltigBis can end up null if
                        // TryParseOaDate rejects it.
                        if (krankenkasse["GueltigBis"] != null) lohnKrankenkassen.GueltigBis = TryParseOaDate(krankenkasse["GueltigBis"]);
                        if (krankenkasse["NachfolgeBetrnr"] != null) lohnKrankenkassen.NachfolgeBetrNr = krankenkasse["NachfolgeBetrnr"];
                        if (krankenkasse["Strasse"] != null) lohnKrankenkassen.Strasse = krankenkasse["Strasse"];
                        if (krankenkasse["Ort"] != null) lohnKrankenkassen.Ort = krankenkasse["Ort"];
                        if (krankenkasse["PLZ"] != null) lohnKrankenkassen.Plz = krankenkasse["PLZ"];
                        if (krankenkasse["PLZPostfach"] != null) lohnKrankenkassen.PlzPostfach = krankenkasse["PLZPostfach"];
                        if (krankenkasse["Postfach"] != null) lohnKrankenkassen.Postfach = krankenkasse["Postfach"];
                        if (krankenkasse["Bankname"] != null) lohnKrankenkassen.Bankname = krankenkasse["Bankname"];
                        if (krankenkasse["SWIFTBIC"] != null) lohnKrankenkassen.SWIFTBIC = krankenkasse["SWIFTBIC"];
                        if (krankenkasse["IBAN"] != null) lohnKrankenkassen.IBAN = krankenkasse["IBAN"];
                        if (krankenkasse["AnnahmestelleBNR"] != null) lohnKrankenkassen.AnnahmestelleBNR = krankenkasse["AnnahmestelleBNR"];
                        if (krankenkasse["AnnahmestelleBezeichnung"] != null) lohnKrankenkassen.AnnahmestelleBezeichnung = krankenkasse["AnnahmestelleBezeichnung"];
                        if (krankenkasse["IsVersorgungswerk"] != null) lohnKrankenkassen.IsVersorgungswerk = Convert.ToString(krankenkasse["IsVersorgungswerk"]);

                        lohnKrankenkassen.OrgId = faktoren.OrgId;
                        lohnKrankenkassen.OrgIdName = faktoren.OrgIdName;
                        // DateTime.Now is read per record, so records from one run can differ
                        // slightly in Exportdatum.
                        lohnKrankenkassen.Exportdatum = DateTime.Now;

                        list.Add(lohnKrankenkassen);
                    }

                    // With no funds, nothing is sent to the database.
                    if (list?.Count > 0)
                    {
                        // All records go in one call to the table named "LohnKrankenkassen".
                        BulkInsert2 bulkInsert = new BulkInsert2() { database = database, user = user, password = password, server = server };
                        bulkInsert.BulkInsert_To_SqlDatabase(list, "LohnKrankenkassen");
                        list.TrimExcess();
                        list.Clear();
                        list = null;
                        list = new List<IDataItem>();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log("Fehler: ", ex);
            }

            return list;
        }
    }
}
