/*
 * Reads payroll movements for one client from the Lohn, Personal and Lohnbewegungen objects and
 * writes them in batches to the SQL Server table LohnBewegungen. Get_Lohn_LohnBewegungen walks the
 * chosen years, then each employee of the client, then each month, and turns every movement into a
 * LohnBewegungenTko row. Rows go into a list that is bulk-inserted whenever it passes the
 * configured batch size, and once more at the end for the rest. Optional source fields are copied
 * only when their text form is non-empty, numeric origin and billing-status codes get text labels,
 * and raw month values pass through TryParseOaDate. The SQL credentials arrive Base64-encoded in
 * Faktoren and are decoded once, before the loops.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Net.NetworkInformation;

using System.Web;


using System.Linq;

using System.IO.Compression;

using Addison;
using Addison.Connect;
using Addison.Connect.ABasic;
using Addison.Connect.ALohn;
using TelroVo.DataCube.Parameter;



namespace TelroVo.DataCube.ZalvoVo
{
	/// <summary>
	/// One exported payroll movement row, and also the type whose instance method builds and writes
	/// all rows for a client. Every setter is private, so values are only filled inside
	/// Get_Lohn_LohnBewegungen.
	/// </summary>
	public class LohnBewegungenTko : IDataItem
	{
        /// <summary>
        /// Taken from faktoren.MandantNummer, not from the movement, so all rows of one run share
        /// the same client number.
        /// </summary>
        public Int32 Mandant { get; private set; }
        public Int64 PersNummer { get; private set; }

        /// <summary>
        /// Filled from the source field "Lohnplan"; stays 0 when that field is empty.
        /// </summary>
        public Int32 PlanLoA { get; private set; }

        public Int32 LohnartenNummer { get; private set; }
        /// <summary>
        /// Combines number and label for display, e.g. 1000 and "Gehalt" give "1000 - Gehalt"; with
        /// no label the text ends in "1000 - ".
        /// </summary>
        public string Nr_Bezeichnung => $"{LohnartenNummer} - {LohnartenBezeichnung}";

        public string LohnartenBezeichnung { get; private set; } = string.Empty;

        /// <summary>
        /// Raw origin code of the movement; Herkunft_Bezeichnung holds its label, or stays empty
        /// when the source field is empty.
        /// </summary>
        public Int32 Herkunft { get; private set; }
        public string Herkunft_Bezeichnung { get; private set; } = string.Empty;

        /// <summary>
        /// Raw billing status code; an empty source field leaves it 0 and AbrStatus_Bezeichnung
        /// empty rather than "unbekannt".
        /// </summary>
        public Int32 AbrStatus { get; private set; }
        public string AbrStatus_Bezeichnung { get; private set; } = string.Empty;

        /// <summary>
        /// Null when the source month is missing or TryParseOaDate rejects it, in which case the
        /// year, month and both PBI strings below are null or empty.
        /// </summary>
        public DateTime? Abrechnungsmonat { get; private set; }
        public int? Abrechnungsmonat_Jahr => Abrechnungsmonat?.Year;

        public int? Abrechnungsmonat_Monat => Abrechnungsmonat?.Month;

        /// <summary>
        /// Month is not zero-padded: month 3 of year Y gives "3.Y", while the YM variant below
        /// gives "Y.3".
        /// </summary>
        public string PBI_Abrechnungsmonat_MY => Abrechnungsmonat.HasValue ? $"{Abrechnungsmonat_Monat}.{Abrechnungsmonat_Jahr}" : string.Empty;

        public string PBI_Abrechnungsmonat_YM => Abrechnungsmonat.HasValue ? $"{Abrechnungsmonat_Jahr}.{Abrechnungsmonat_Monat}" : string.Empty;

        /// <summary>
        /// Copied from the movement's own Version property, separate from DLS_Pers_Version, which
        /// comes from the personnel record.
        /// </summary>
        public Int32 Version { get; private set; }

        public DateTime? Verrechnungsmonat { get; private set; }
        public int? Verrechnungsmonat_Jahr => Verrechnungsmonat?.Year;

        public int? Verrechnungsmonat_Monat => Verrechnungsmonat?.Month;

        /// <summary>
        /// Stored rather than computed, unlike the Abrechnungsmonat strings; set only when RefMonat
        /// parses to a date, in month.year form such as "3.Y".
        /// </summary>
        public string PBI_Verrechnungsmonat { get; private set; } = string.Empty;

        /// <summary>
        /// Day number taken from the movement's Tag property.
        /// </summary>
        public Int32 BewDatumTag { get; private set; }

        public double Lohnsatz { get; private set; }
        public double Prozentsatz { get; private set; }
        public double Tage { get; private set; }
        public double StundenEinheit { get; private set; }
        /// <summary>
        /// Rounded to two decimals when set, e.g. 12.3456 becomes 12.35; stays 0 if the text form
        /// of the amount does not parse.
        /// </summary>
        public double Betrag { get; private set; }

        /// <summary>
        /// Unsigned, unlike the other numeric codes, and copied from the movement without an
        /// emptiness check.
        /// </summary>
        public uint Kostenstelle { get; private set; }
        public string KostenstellenBezeichnung { get; private set; } = string.Empty;
        public uint Kostentraeger { get; private set; }
        public string KostentraegerBezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// Filled from the source field "Kontonummer", not from a field of the same name.
        /// </summary>
        public Int32 KontoBuchungsbeleg { get; private set; }
        public Int32 Kostenart { get; private set; }
        public Int32 Kostenart2 { get; private set; }

        public Int32 DLS_Lohnartennummer { get; private set; }

        public string DLS_Steuerschluessel { get; private set; } = string.Empty;

        public double DLS_PauschalsteuerPrz { get; private set; }
        public string DLS_Masseinheit { get; private set; } = string.Empty;

        /// <summary>
        /// Explicitly starts at 0 and keeps it when "VerknuepfteLohnart" is empty.
        /// </summary>
        public Int32 VerknuepfteLohnart { get; private set; } = 0;

        /// <summary>
        /// Personnel sequence number (PersLfdNr) of the employee for the month the row was read in;
        /// see how it carries over between months in the method.
        /// </summary>
        public Int32 DLS_Pers_Version { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Built as "OrgIdName_MandantNummer", e.g. "Org_12".
        /// </summary>
        public string MandantId { get; private set; }
        /// <summary>
        /// Built as "OrgIdName_Mandant_PersNummer", e.g. "Org_12_345".
        /// </summary>
        public string PersId { get; private set; }
        /// <summary>
        /// Adds the personnel version to PersId, e.g. "Org_12_345" with version 2 gives
        /// "Org_12_345_2".
        /// </summary>
        public string DlsId => $"{PersId}_{DLS_Pers_Version}";

        // eigene GuId für Synce
        public string SatzId { get; private set; } = string.Empty;

        /// <summary>
        /// Local time at which the row object was filled, so rows of one run carry slightly
        /// different values.
        /// </summary>
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Turns a raw month value into a DateTime by reading it as an OLE Automation date number,
        /// returning null for null, non-numeric or out-of-range input and for any result before
        /// year 1900.
        /// </summary>
        private static DateTime? TryParseOaDate(object raw)
        {
            if (raw == null)
                return null;

            // 1) Versuchen, als numeric (double) zu parsen
            double numeric;
            // The invariant culture is tried first so that "1.5" reads as 1.5 regardless of the
            // machine's settings; Float style does not accept group separators.
            if (!double.TryParse(
                    Convert.ToString(raw),
                    NumberStyles.Float,
                    CultureInfo.InvariantCulture,
                    out numeric))
            {
                // Fallback with the current culture, so "1,5" still parses on a machine whose
                // culture uses a comma as decimal separator.
                if (!double.TryParse(
                        Convert.ToString(raw),
                        out numeric))
                    return null;
            }

            // 2) Double → OA-Date (nur ab 1900 zulässig)
            try
            {
                // FromOADate throws for values outside its supported range; the catch below turns
                // that into null.
                var d = DateTime.FromOADate(numeric);
                // Small numbers map to days in 1899, e.g. raw 0, so the year check returns null
                // for them and thereby treats 0 as "no month".
                return d.Year >= 1900 ? d : (DateTime?)null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Exports every payroll movement of the client in faktoren to SQL Server and returns what
        /// was collected but not yet written, which after a successful run is an empty list.
        /// </summary>
        public List<IDataItem> Get_Lohn_LohnBewegungen(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> listData = new List<IDataItem>();

            try
            {
                Lohn mandant_L_Lohn_Current;

                AddProject L_Lohn_AddProj;

                string strSqlServer, strSqlDbo, strSqlUser, strSqlPassword;

                mandant_L_Lohn_Current = new Lohn();

                // The business object manager is indexed by the client number from faktoren.
                IAddMandant L_IAddMandant_CURRENT = addBOManager[faktoren.MandantNummer];
                L_Lohn_AddProj = L_IAddMandant_CURRENT.GetLohnProject;

                mandant_L_Lohn_Current = new Lohn();
                // Binds the Lohn object to the client; its Personal collection supplies the
                // employees iterated below.
                mandant_L_Lohn_Current.AttachMandantenNr(faktoren.MandantNummer);

                if (mandant_L_Lohn_Current != null)
                {
                    // Decoded once here and reused for every bulk insert, both in the batch flush
                    // and the final flush.
                    strSqlServer = Parameter.Profile.Base64Decode(faktoren.SqlServer);
                    strSqlDbo = Parameter.Profile.Base64Decode(faktoren.SqlDbo);
                    strSqlUser = Parameter.Profile.Base64Decode(faktoren.SqlUser);
                    strSqlPassword = Parameter.Profile.Base64Decode(faktoren.SqlPassword);

                    List<int> listJahre = new List<int>();
                    // The loop runs Lohn_AnzahlVorjahre + 1 times: with newest year Y and a count
                    // of 2 the list is Y, Y-1, Y-2. A negative count yields no years and nothing
                    // is exported.
                    for (int p = 0; p <= faktoren.Lohn_AnzahlVorjahre; p++)
                    {
                        listJahre.Add(faktoren.Lohn_JuengstesJahr - p);
                    }

                    // Years are the outer loop, so each employee is visited once per year, and a
                    // given person's rows are not contiguous across years.
                    foreach (int jahr_p in listJahre)
                    {
                        foreach (IPersonal personal_current in mandant_L_Lohn_Current.Personal)
                        {
                            if (personal_current != null)
                            {
                                long personalNummer = personal_current.Nummer;

                                // Reset to 0 per employee and year, but declared outside the month
                                // loop, so a month without a version record or without a parsable
                                // PersLfdNr keeps the previous month's value.
                                int personalVersion = 0;

                                for (int monat = 1; monat <= 12; monat++)
                                {
                                    // A fresh collection per employee and month; SelectPers with
                                    // the first day of the month chooses what Count and the
                                    // indexer below return.
                                    Lohnbewegungen objLOBewegungen = new Lohnbewegungen();

                                    objLOBewegungen.SelectPers(personal_current as Personal, new DateTime(jahr_p, monat, 1));

                                    // Looks up the personnel version valid on the first of the
                                    // month; the second index argument is passed as 0.
                                    IPersonalVersion iPersonalVersion = personal_current[new DateTime(jahr_p, monat, 1), 0];

                                    if (iPersonalVersion != null)
                                    {
                                        int persLfdNr = 0;
                                        if (int.TryParse(Convert.ToString(iPersonalVersion["PersLfdNr"]), out persLfdNr))
                                        {
                                            personalVersion = persLfdNr;
                                        }
                                    }


                                    // Count is read once before the loop, so the loop bound is
                                    // fixed for this person-month.
                                    int countA = objLOBewegungen.Count;

                                    for (int k = 0; k < countA; k++)
                                    {
                                        Lohnbewegung pers_Lohnbewegung = objLOBewegungen[k];
                                        if (pers_Lohnbewegung != null)
                                        {
                                            // A new instance per movement, filled field by field;
                                            // the instance running this method only drives the
                                            // export and is never added to the list.
                                            LohnBewegungenTko rwIntern = new LohnBewegungenTko();
                                            rwIntern.Mandant = faktoren.MandantNummer;
                                            rwIntern.PersNummer = personalNummer;
                                            rwIntern.DLS_Pers_Version = personalVersion;

                                            // Each optional field is copied only when its text
                                            // form is non-empty, so a null or empty source value
                                            // leaves the default 0 or empty string. The value is
                                            // assigned directly and converted at runtime.
                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Lohnplan"])))
                                            {
                                                rwIntern.PlanLoA = pers_Lohnbewegung["Lohnplan"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Lohnartnr"])))
                                            {
                                                rwIntern.LohnartenNummer = pers_Lohnbewegung["Lohnartnr"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Lohntext"])))
                                            {
                                                rwIntern.LohnartenBezeichnung = pers_Lohnbewegung["Lohntext"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Herkunft"])))
                                            {
                                                // Codes are compared by equality, so only the listed
                                                // single values get a label; a code such as 5 or 0
                                                // falls through to "unbekannt".
                                                rwIntern.Herkunft = pers_Lohnbewegung["Herkunft"];

                                                if (rwIntern.Herkunft == 1)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "persLA";
                                                }
                                                else if (rwIntern.Herkunft == 2)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "erfasst_Variabel";
                                                }
                                                else if (rwIntern.Herkunft == 3)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "erfasst_Kalender";
                                                }
                                                else if (rwIntern.Herkunft == 4)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "importiert";
                                                }
                                                else if (rwIntern.Herkunft == 8)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "Folgelohnart";
                                                }
                                                else if (rwIntern.Herkunft == 16)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "automatische_Lohnart";
                                                }
                                                else if (rwIntern.Herkunft == 32)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "statistische_Lohnart";
                                                }
                                                else if (rwIntern.Herkunft == 64)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "interne_Bewegung";
                                                }
                                                else if (rwIntern.Herkunft == 128)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "dupliziert";
                                                }
                                                else if (rwIntern.Herkunft == 256)
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "erfasst_Online";
                                                }
                                                else
                                                {
                                                    rwIntern.Herkunft_Bezeichnung = "unbekannt";
                                                }
                                            }

                                            // Lohnbewegung.AbrStatus
                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["AbrStatus"])))
                                            {
                                                // The same equality mapping: 1, 2, 4, 8 and 10 have
                                                // labels, any other value, e.g. 6, becomes
                                                // "unbekannt".
                                                rwIntern.AbrStatus = pers_Lohnbewegung["AbrStatus"];

                                                if (rwIntern.AbrStatus == 1)
                                                {
                                                    rwIntern.AbrStatus_Bezeichnung = "nicht abgerechnet";
                                                }
                                                else if (rwIntern.AbrStatus == 2)
                                                {
                                                    rwIntern.AbrStatus_Bezeichnung = "simuliert_abgerechnet";
                                                }
                                                else if (rwIntern.AbrStatus == 4)
                                                {
                                                    rwIntern.AbrStatus_Bezeichnung = "abgerechnet";
                                                }
                                                else if (rwIntern.AbrStatus == 8)
                                                {
                                                    rwIntern.AbrStatus_Bezeichnung = "abgerechnet, storniert";
                                                }
                                                else if (rwIntern.AbrStatus == 10)
                                                {
                                                    rwIntern.AbrStatus_Bezeichnung = "ignoriert";
                                                }
                                                else
                                                {
                                                    rwIntern.AbrStatus_Bezeichnung = "unbekannt";
                                                }
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["AbrMonat"])))
                                            {
                                                // An empty field leaves Abrechnungsmonat null
                                                // without calling the parser; a non-empty but
                                                // unparsable value also ends as null.
                                                rwIntern.Abrechnungsmonat = TryParseOaDate(pers_Lohnbewegung["AbrMonat"]);
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["KostenstelleBez"])))
                                            {
                                                rwIntern.KostenstellenBezeichnung = pers_Lohnbewegung["KostenstelleBez"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["KostentraegerBez"])))
                                            {
                                                rwIntern.KostentraegerBezeichnung = pers_Lohnbewegung["KostentraegerBez"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Kontonummer"])))
                                            {
                                                rwIntern.KontoBuchungsbeleg = pers_Lohnbewegung["Kontonummer"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Kostenart"])))
                                            {
                                                rwIntern.Kostenart = pers_Lohnbewegung["Kostenart"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["Kostenart2"])))
                                            {
                                                rwIntern.Kostenart2 = pers_Lohnbewegung["Kostenart2"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["DLS_Lohnartennummer"])))
                                            {
                                                // Unlike most fields this one goes through
                                                // Convert.ToInt32; a text value that is not an
                                                // integer throws, and the outer catch then ends the
                                                // whole export.
                                                rwIntern.DLS_Lohnartennummer = Convert.ToInt32(pers_Lohnbewegung["DLS_Lohnartennummer"]);
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["DLS_Steuerschluessel"])))
                                            {
                                                // Stored as text, so a numeric source value keeps
                                                // its string form.
                                                rwIntern.DLS_Steuerschluessel = Convert.ToString(pers_Lohnbewegung["DLS_Steuerschluessel"]);
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["DLS_PauschalsteuerPrz"])))
                                            {
                                                rwIntern.DLS_PauschalsteuerPrz = pers_Lohnbewegung["DLS_PauschalsteuerPrz"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["DLS_Masseinheit"])))
                                            {
                                                rwIntern.DLS_Masseinheit = pers_Lohnbewegung["DLS_Masseinheit"];
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["RefMonat"])))
                                            {
                                                // RefMonat is parsed the same way as AbrMonat, but
                                                // here the month.year text is stored at once.
                                                rwIntern.Verrechnungsmonat = TryParseOaDate(pers_Lohnbewegung["RefMonat"]);

                                                if (rwIntern.Verrechnungsmonat.HasValue)
                                                {
                                                    rwIntern.PBI_Verrechnungsmonat = $"{rwIntern.Verrechnungsmonat_Monat}.{rwIntern.Verrechnungsmonat_Jahr}";
                                                }
                                            }

                                            if (!string.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung["VerknuepfteLohnart"])))
                                            {
                                                rwIntern.VerknuepfteLohnart = pers_Lohnbewegung["VerknuepfteLohnart"];
                                            }

                                            // These three values are copied without any emptiness
                                            // check.
                                            rwIntern.Tage = pers_Lohnbewegung.Tage;
                                            rwIntern.Prozentsatz = pers_Lohnbewegung.Prozentsatz;
                                            rwIntern.Lohnsatz = pers_Lohnbewegung.Lohnsatz;

                                            // Betrag is rounded only when its text form parses as
                                            // a double in the current culture; otherwise the row
                                            // keeps Betrag 0. The rounding then uses the original
                                            // value, not the parsed one.
                                            if (!String.IsNullOrEmpty(Convert.ToString(pers_Lohnbewegung.Betrag)))
                                            {
                                                double number;
                                                var isNumeric = double.TryParse(Convert.ToString(pers_Lohnbewegung.Betrag), out number);

                                                if (isNumeric)
                                                {
                                                    rwIntern.Betrag = Math.Round(pers_Lohnbewegung.Betrag, 2);
                                                }
                                            }
                                            // Cost centre and cost unit numbers are taken from
                                            // typed properties without the emptiness check used
                                            // for their labels.
                                            rwIntern.Kostenstelle = pers_Lohnbewegung.Kostenstelle;

                                            rwIntern.Kostentraeger = pers_Lohnbewegung.Kostentraeger;

                                            // The movement's Stunden value goes into
                                            // StundenEinheit.
                                            rwIntern.StundenEinheit = pers_Lohnbewegung.Stunden;
                                            rwIntern.BewDatumTag = pers_Lohnbewegung.Tag;
                                            // This is the movement's version, not the personnel
                                            // version stored in DLS_Pers_Version.
                                            rwIntern.Version = pers_Lohnbewegung.Version;

                                            // Organisation values come from faktoren, so they are
                                            // identical on every row of the run.
                                            rwIntern.OrgId = faktoren.OrgId;
                                            rwIntern.OrgIdName = faktoren.OrgIdName;
                                            rwIntern.MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
                                            // Uses the row's Mandant, which equals
                                            // faktoren.MandantNummer, so PersId starts with
                                            // MandantId, e.g. "Org_12_345" after "Org_12".
                                            rwIntern.PersId = string.Format("{0}_{1}_{2}", faktoren.OrgIdName, rwIntern.Mandant, rwIntern.PersNummer);

                                            // eigener GUID für Synce
                                            rwIntern.SatzId = Guid.NewGuid().ToString();

                                            // Local clock time, not UTC.
                                            rwIntern.Exportdatum = System.DateTime.Now;

                                            // Rows are added first and the size check follows, so
                                            // the row that passes the limit is part of the batch
                                            // it triggers.
                                            listData.Add(rwIntern);

                                            // To sqlserver
                                            if (listData.Count > Parameter.Statics.BatchSizeValueInsert && Parameter.Statics.BatchSizeAktiviert == true)
                                            {
                                                // A new bulk insert object per batch, configured
                                                // with the credentials decoded before the loops.
                                                BulkInsert2 objBulk = new BulkInsert2();
                                                objBulk.database = strSqlDbo;
                                                objBulk.user = strSqlUser;
                                                objBulk.password = strSqlPassword;
                                                objBulk.server = strSqlServer;

                                                // Writes the current batch to the table
                                                // LohnBewegungen; if it throws, the outer catch ends
                                                // the export.
                                                objBulk.BulkInsert_To_SqlDatabase(listData, "LohnBewegungen");

                                                listData.TrimExcess();

                                                listData.Clear();
                                                listData = null;
                                                // A fresh list starts the next batch, so rows
                                                // already written are not inserted a second time.
                                                listData = new List<IDataItem>();
                                            }
                                        }
                                    }

                                }
                            }
                        }
                    }

                    // Writes whatever is left after the last batch flush; when the list is empty,
                    // no insert is made.
                    if (listData?.Count > 0)
                    {
                        BulkInsert2 objBulk = new BulkInsert2();
                        objBulk.database = strSqlDbo;
                        objBulk.user = strSqlUser;
                        objBulk.password = strSqlPassword;
                        objBulk.server = strSqlServer;

                        // Same target table as the batch flush, so batched and final rows end up
                        // together.
                        objBulk.BulkInsert_To_SqlDatabase(listData, "LohnBewegungen");

                        listData.TrimExcess();

                        listData.Clear();
                        listData = null;
                        // The list is replaced by an empty one after the final write, which is why
                        // a successful run returns no rows.
                        listData = new List<IDataItem>();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception ends the whole export, including a failed runtime conversion of a
                // field. It is logged; batches already flushed stay in the table, and only the
                // unwritten entries are returned.
                ErrorLogger.Log("Fehler: ", ex);
                return listData;
            }

            // Reached only without an exception; all rows have then been written, and the returned
            // list is always empty.
            return listData;
        }
    }
}
