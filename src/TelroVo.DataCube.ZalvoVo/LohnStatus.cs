/*
 * Reads one client's monthly payroll processing status through the payroll library, builds one
 * LohnStatus record per month and writes the records to the SQL table "LohnStatus". Get_LohnStatus
 * looks up the client in the manager and attaches a Lohn object to the client number. It then
 * walks the configured years newest first and months 1 to 12, selecting each month before it reads
 * that month's status numbers. Most numeric codes become German text, and the month text is parsed
 * into AbrMonat, from which the year and month properties are derived. After every month is read,
 * the records go to the database in one bulk insert that uses connection settings decoded from
 * faktoren.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One record per client and month of payroll processing. Status fields hold readable German
    /// text after mapping, except the first three, which keep the raw code as digits.
    /// </summary>
    public class LohnStatus : IDataItem
    {
        /// <summary>
        /// Copied from faktoren.MandantNummer into every record, so all records from one call share
        /// the same client number. It is set first, before any status read for the month.
        /// </summary>
        public int Mandant { get; private set; }
        /// <summary>
        /// Stays null when the month text could not be parsed or gives a year before 1900.
        /// </summary>
        public DateTime? AbrMonat { get; private set; }
        /// <summary>
        /// Derived from AbrMonat and null whenever it is null. 1.3.2023 gives 2023.
        /// </summary>
        public int? AbrMonat_Year
        {
            get
            {
                var v = AbrMonat;
                // The cast gives both branches of the conditional the type int?, so a record
                // without a parsed month yields null here and not 0.
                return v.HasValue ? v.Value.Year : (int?)null;
            }
        }
        /// <summary>
        /// Derived from AbrMonat and null whenever it is null. 1.3.2023 gives 3.
        /// </summary>
        public int? AbrMonat_Month
        {
            get
            {
                var v = AbrMonat;
                // Reads the same AbrMonat as the Year property, so the two are either both null or
                // both filled for any record.
                return v.HasValue ? v.Value.Month : (int?)null;
            }
        }
        /// <summary>
        /// Aktion_Undefiniert, Manuell and Abrechnung are not mapped. They keep the numeric code as
        /// text, e.g. "2", unlike the fields that follow.
        /// </summary>
        public string Aktion_Undefiniert { get; private set; }
        /// <summary>
        /// Read from status number 1 and kept as digits, e.g. "0". It is not mapped to text.
        /// </summary>
        public string Manuell { get; private set; }
        /// <summary>
        /// Read from status number 2 and kept as digits like Manuell.
        /// </summary>
        public string Abrechnung { get; private set; }
        /// <summary>
        /// From here on, each field holds "unerledigt", "teilweise erledigt", "komplett erledigt",
        /// "nicht benötigt", or an empty string for any other code.
        /// </summary>
        public string ELO2 { get; private set; }
        /// <summary>
        /// Read from status number 3 and mapped to text.
        /// </summary>
        public string LStAnmeldung { get; private set; }
        /// <summary>
        /// Read from status number 4 and mapped to text.
        /// </summary>
        public string LStBescheinigung { get; private set; }
        /// <summary>
        /// Read from status number 5 and mapped to text.
        /// </summary>
        public string Beitragsmeldung { get; private set; }
        /// <summary>
        /// Read from status number 10 and mapped to text.
        /// </summary>
        public string BeitragsmeldungBNZ { get; private set; }
        /// <summary>
        /// Read from status number 11 and mapped to text.
        /// </summary>
        public string BeitragsmeldungBNV { get; private set; }
        /// <summary>
        /// Read from status number 6 and mapped to text.
        /// </summary>
        public string DEUEVMeldung { get; private set; }
        /// <summary>
        /// Read from status number 15 and mapped to text.
        /// </summary>
        public string AAGAntrag { get; private set; }
        /// <summary>
        /// Read from status number 14 and mapped to text.
        /// </summary>
        public string ZahlstellenMeldung { get; private set; }
        /// <summary>
        /// Read from status number 7 and mapped to text.
        /// </summary>
        public string ZVKMeldung { get; private set; }
        /// <summary>
        /// Read from status number 12 and mapped to text. Status number 13 is not read by any field
        /// of this class, so numbers 0 to 16 are all used except 13.
        /// </summary>
        public string ZVKMeldungMaler { get; private set; }
        /// <summary>
        /// Read from status number 9 and mapped to text.
        /// </summary>
        public string Buchungsbeleg { get; private set; }
        /// <summary>
        /// Read from status number 8 and mapped to text.
        /// </summary>
        public string Verdiensterhebung { get; private set; }
        /// <summary>
        /// Read from status number 101. From this field on, the numbers rise by one in field order,
        /// up to 121 for Lohnnachweis.
        /// </summary>
        public string Zahlung_AN { get; private set; }
        /// <summary>
        /// Read from status number 102 and mapped to text.
        /// </summary>
        public string Zahlung_Finanzamt { get; private set; }
        /// <summary>
        /// Read from status number 103 and mapped to text.
        /// </summary>
        public string Zahlung_Krankenkasse { get; private set; }
        /// <summary>
        /// Read from status number 104 and mapped to text.
        /// </summary>
        public string Zahlung_ZVK { get; private set; }
        /// <summary>
        /// Read from status number 105. This is the first of the StateZahlForm fields, which run
        /// through 117.
        /// </summary>
        public string StateZahlFormGehalt { get; private set; }
        /// <summary>
        /// Read from status number 106 and mapped to text.
        /// </summary>
        public string StateZahlFormVWL { get; private set; }
        /// <summary>
        /// Read from status number 107 and mapped to text.
        /// </summary>
        public string StateZahlFormDauerauftrag { get; private set; }
        /// <summary>
        /// Read from status number 108 and mapped to text.
        /// </summary>
        public string StateZahlFormPfaendung { get; private set; }
        /// <summary>
        /// Read from status number 109 and mapped to text.
        /// </summary>
        public string StateZahlFormAbschlag { get; private set; }
        /// <summary>
        /// Read from status number 110 and mapped to text.
        /// </summary>
        public string StateZahlFormKKBeitrag { get; private set; }
        /// <summary>
        /// Read from status number 111 and mapped to text.
        /// </summary>
        public string StateZahlFormZVKULAK { get; private set; }
        /// <summary>
        /// Read from status number 112 and mapped to text.
        /// </summary>
        public string StateZahlFormZVKOFD { get; private set; }
        /// <summary>
        /// Read from status number 113 and mapped to text.
        /// </summary>
        public string StateZahlFormZVKAllg { get; private set; }
        /// <summary>
        /// Read from status number 114 and mapped to text.
        /// </summary>
        public string StateZahlFormGruppenunfallFirma { get; private set; }
        /// <summary>
        /// Read from status number 115 and mapped to text.
        /// </summary>
        public string StateZahlFormFALohnsteuer { get; private set; }
        /// <summary>
        /// Read from status number 116 and mapped to text.
        /// </summary>
        public string StateZahlFormWertguthaben { get; private set; }
        /// <summary>
        /// Read from status number 117. This is the last StateZahlForm field.
        /// </summary>
        public string StateZahlFormAuslSV { get; private set; }
        /// <summary>
        /// Read from status number 118 and mapped to text.
        /// </summary>
        public string MeldungGeruestbau { get; private set; }
        /// <summary>
        /// Read from status number 119 and mapped to text.
        /// </summary>
        public string UploadPZ { get; private set; }
        /// <summary>
        /// Read from status number 120 and mapped to text.
        /// </summary>
        public string MeldungBAUDD { get; private set; }
        /// <summary>
        /// Read from status number 121. It is the last status read for each month, so every other
        /// field is already set when it runs.
        /// </summary>
        public string Lohnnachweis { get; private set; }

        /// <summary>
        /// Copied unchanged from faktoren.OrgId into every record. MandantId is built from
        /// OrgIdName, not from this value.
        /// </summary>
        public string OrgId { get; private set; }
        /// <summary>
        /// Copied from faktoren.OrgIdName. The same text is also the prefix of MandantId, so the
        /// two always agree within a record.
        /// </summary>
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Combines the organisation name and client number, e.g. OrgIdName "Nord" and client 1234
        /// give "Nord_1234".
        /// </summary>
        public string MandantId { get; private set; }
        /// <summary>
        /// Set per record when that record is built, so records from one run can carry slightly
        /// different times.
        /// </summary>
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// For the client in faktoren, reads every month of the configured years, writes all
        /// records in one bulk insert into table "LohnStatus", and returns a list. That list is
        /// empty after the write (a failed one is logged by the insert) and partly filled after a
        /// failed read.
        /// </summary>
        public List<IDataItem> Get_LohnStatus(ZalvoVo.GallaNex gallaNex, Addison.Connect.ABasic.AddBOManager addBOManager, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {
            // Typed as a list of IDataItem so it can be handed to the bulk insert and returned
            // directly. It receives only new LohnStatus instances, and the instance this method is
            // called on is never filled.
            var LohnStatus_List = new List<ZalvoVo.IDataItem>();
            // This outer block covers the manager lookup, the attach call, the decoding, the loops
            // and the bulk insert. Exceptions inside a single month are caught further in, so only
            // failures outside the month loop reach the outer handler.
            try
            {
                // Used only for the null test below, and never called beyond that.
                Addison.Connect.ABasic.AddProject ProjObj;
                // The manager is indexed by the client number. The same number is attached to the
                // Lohn object below and stored in each record.
                Addison.Connect.ABasic.IAddMandant Mandant = addBOManager[faktoren.MandantNummer];
                // A failure in the lookup above or in this property goes straight to the outer
                // handler, which returns the still empty list.
                ProjObj = Mandant.GetLohnProject;
                Addison.Connect.ALohn.Lohn objLohn = new Addison.Connect.ALohn.Lohn();
                objLohn = new Addison.Connect.ALohn.Lohn();

                // Without a payroll project nothing is read or written, and the empty list is
                // returned.
                if (ProjObj != null)
                {
                    // A second name for the same object as objLohn. Every later select and status
                    // call goes through this name.
                    Addison.Connect.ALohn.Lohn AddisonLohnObj = objLohn;
                    // Binds the Lohn object to the client. SelectMonat and GetBearbeitungsstatus
                    // only make sense after this call.
                    AddisonLohnObj.AttachMandantenNr(faktoren.MandantNummer);
                    if (AddisonLohnObj != null)
                    {
                        // The connection settings arrive Base64-encoded in faktoren and are
                        // decoded here. They are used only for the bulk insert after all months
                        // are read.
                        string sqlServer = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
                        // The four decoded values feed only the BulkInsert2 initializer further
                        // down, so changing how they are decoded affects the write but not the
                        // reads.
                        string sqlDatabase = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
                        string sqlUser = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
                        string sqlPassword = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);


                        // The list holds years, newest first, despite its name. The bound is
                        // inclusive, so it has Lohn_AnzahlVorjahre + 1 entries: youngest year 2024
                        // with 2 previous years gives 2024, 2023, 2022. A negative count leaves it
                        // empty, and nothing is read or written.
                        List<int> monthList = new List<int>();
                        // Here "year" is an offset that counts from 0 up to the number of previous
                        // years. The real year is computed on the next line.
                        for (int year = 0; year <= faktoren.Lohn_AnzahlVorjahre; ++year)
                        {
                            // Subtracting the offset from the youngest year gives the calendar
                            // year, e.g. youngest year 2024 with offset 1 gives 2023.
                            monthList.Add(faktoren.Lohn_JuengstesJahr - year);
                        }
                        // Because years are handled newest first and months in rising order, the
                        // records end up grouped by year in descending order and by month in
                        // ascending order. With youngest year 2024 and one previous year, the
                        // order is 2024-01 to 2024-12, then 2023-01 to 2023-12, at most 24
                        // records.
                        foreach (var year in monthList)
                        {
                            // Months run from 1 to 12 for each year. A month with no data is still
                            // read and added unless a call throws.
                            var max_month = 1;
                            // Despite its name, max_month is the month currently being read. It is
                            // increased only after a month succeeds, because the handler leaves
                            // the loop with break.
                            while (max_month <= 12)
                            {
                                // This inner handler limits a failure to the current year. For
                                // example, if status number 5 returns text that is not a number
                                // for March 2023, then April to December 2023 are never selected
                                // and the loop goes on with January 2022.
                                try
                                {
                                    // Each month gets a fresh record, so a month that throws
                                    // leaves no partly filled record in the list.
                                    var Lohn_Status = new LohnStatus();
                                    // Setting the client number before the reads is harmless on
                                    // failure, because the record is added to the list only at the
                                    // end of this block.
                                    Lohn_Status.Mandant = faktoren.MandantNummer;
                                    // Builds the month as day.month.year text, e.g. month 3 of
                                    // 2023 gives "1.3.2023". This exact string is passed to
                                    // SelectMonat and later parsed for AbrMonat, so both must
                                    // agree on this format.
                                    var dataMonth = "1." + max_month.ToString() + "." + year.ToString();
                                    // The month must be selected before any GetBearbeitungsstatus
                                    // call, because every status read below refers to the month
                                    // selected last.
                                    AddisonLohnObj.SelectMonat(dataMonth);

                                    // The ToString/ToInt32/ToString round trip turns the returned
                                    // value into plain digits, e.g. "02" becomes "2", so the
                                    // switch cases below can match. Text that is not a number
                                    // throws FormatException, which ends the current year.
                                    Lohn_Status.Aktion_Undefiniert = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(0).ToString()));
                                    // Reads status number 1 for the selected month. The digits are
                                    // stored as they are, with no switch.
                                    Lohn_Status.Manuell = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(1).ToString()));
                                    // Reads status number 2 and, like the two before it, keeps the
                                    // digits.
                                    Lohn_Status.Abrechnung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(2).ToString()));
                                    // The argument picks which status is read, and it does not
                                    // follow the field order: ELO2 reads 16 while the next field
                                    // reads 3. When adding or moving a field, check the argument,
                                    // not its position in this list.
                                    Lohn_Status.ELO2 = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(16).ToString()));
                                    // Codes 0, 1, 2 and 9 become German text. Any other code,
                                    // including a valid number outside this set, is stored as an
                                    // empty string rather than as the digit.
                                    switch (Lohn_Status.ELO2)
                                    {
                                        case "0": Lohn_Status.ELO2 = "unerledigt"; break;
                                        case "1": Lohn_Status.ELO2 = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.ELO2 = "komplett erledigt"; break;
                                        case "9": Lohn_Status.ELO2 = "nicht benötigt"; break;
                                        // The round trip keeps the sign, so a returned -1 becomes
                                        // "-1" and falls into this default case as an empty
                                        // string. A returned 3 also gives an empty string.
                                        default: Lohn_Status.ELO2 = ""; break;
                                    }
                                    Lohn_Status.LStAnmeldung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(3).ToString()));
                                    // Each of the following fields uses the same four cases as
                                    // ELO2. Only the field and its status number change from block
                                    // to block.
                                    switch (Lohn_Status.LStAnmeldung)
                                    {
                                        case "0": Lohn_Status.LStAnmeldung = "unerledigt"; break;
                                        case "1": Lohn_Status.LStAnmeldung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.LStAnmeldung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.LStAnmeldung = "nicht benötigt"; break;
                                        default: Lohn_Status.LStAnmeldung = ""; break;
                                    }
                                    Lohn_Status.LStBescheinigung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(4).ToString()));
                                    switch (Lohn_Status.LStBescheinigung)
                                    {
                                        case "0": Lohn_Status.LStBescheinigung = "unerledigt"; break;
                                        case "1": Lohn_Status.LStBescheinigung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.LStBescheinigung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.LStBescheinigung = "nicht benötigt"; break;
                                        default: Lohn_Status.LStBescheinigung = ""; break;
                                    }
                                    Lohn_Status.Beitragsmeldung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(5).ToString()));
                                    switch (Lohn_Status.Beitragsmeldung)
                                    {
                                        case "0": Lohn_Status.Beitragsmeldung = "unerledigt"; break;
                                        case "1": Lohn_Status.Beitragsmeldung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Beitragsmeldung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Beitragsmeldung = "nicht benötigt"; break;
                                        default: Lohn_Status.Beitragsmeldung = ""; break;
                                    }
                                    Lohn_Status.BeitragsmeldungBNZ = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(10).ToString()));
                                    switch (Lohn_Status.BeitragsmeldungBNZ)
                                    {
                                        case "0": Lohn_Status.BeitragsmeldungBNZ = "unerledigt"; break;
                                        case "1": Lohn_Status.BeitragsmeldungBNZ = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.BeitragsmeldungBNZ = "komplett erledigt"; break;
                                        case "9": Lohn_Status.BeitragsmeldungBNZ = "nicht benötigt"; break;
                                        default: Lohn_Status.BeitragsmeldungBNZ = ""; break;
                                    }
                                    Lohn_Status.BeitragsmeldungBNV = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(11).ToString()));
                                    switch (Lohn_Status.BeitragsmeldungBNV)
                                    {
                                        case "0": Lohn_Status.BeitragsmeldungBNV = "unerledigt"; break;
                                        case "1": Lohn_Status.BeitragsmeldungBNV = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.BeitragsmeldungBNV = "komplett erledigt"; break;
                                        case "9": Lohn_Status.BeitragsmeldungBNV = "nicht benötigt"; break;
                                        default: Lohn_Status.BeitragsmeldungBNV = ""; break;
                                    }
                                    Lohn_Status.DEUEVMeldung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(6).ToString()));
                                    switch (Lohn_Status.DEUEVMeldung)
                                    {
                                        case "0": Lohn_Status.DEUEVMeldung = "unerledigt"; break;
                                        case "1": Lohn_Status.DEUEVMeldung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.DEUEVMeldung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.DEUEVMeldung = "nicht benötigt"; break;
                                        default: Lohn_Status.DEUEVMeldung = ""; break;
                                    }
                                    Lohn_Status.AAGAntrag = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(15).ToString()));
                                    switch (Lohn_Status.AAGAntrag)
                                    {
                                        case "0": Lohn_Status.AAGAntrag = "unerledigt"; break;
                                        case "1": Lohn_Status.AAGAntrag = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.AAGAntrag = "komplett erledigt"; break;
                                        case "9": Lohn_Status.AAGAntrag = "nicht benötigt"; break;
                                        default: Lohn_Status.AAGAntrag = ""; break;
                                    }
                                    Lohn_Status.ZahlstellenMeldung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(14).ToString()));
                                    switch (Lohn_Status.ZahlstellenMeldung)
                                    {
                                        case "0": Lohn_Status.ZahlstellenMeldung = "unerledigt"; break;
                                        case "1": Lohn_Status.ZahlstellenMeldung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.ZahlstellenMeldung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.ZahlstellenMeldung = "nicht benötigt"; break;
                                        default: Lohn_Status.ZahlstellenMeldung = ""; break;
                                    }
                                    Lohn_Status.ZVKMeldung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(7).ToString()));
                                    switch (Lohn_Status.ZVKMeldung)
                                    {
                                        case "0": Lohn_Status.ZVKMeldung = "unerledigt"; break;
                                        case "1": Lohn_Status.ZVKMeldung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.ZVKMeldung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.ZVKMeldung = "nicht benötigt"; break;
                                        default: Lohn_Status.ZVKMeldung = ""; break;
                                    }
                                    Lohn_Status.ZVKMeldungMaler = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(12).ToString()));
                                    switch (Lohn_Status.ZVKMeldungMaler)
                                    {
                                        case "0": Lohn_Status.ZVKMeldungMaler = "unerledigt"; break;
                                        case "1": Lohn_Status.ZVKMeldungMaler = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.ZVKMeldungMaler = "komplett erledigt"; break;
                                        case "9": Lohn_Status.ZVKMeldungMaler = "nicht benötigt"; break;
                                        default: Lohn_Status.ZVKMeldungMaler = ""; break;
                                    }
                                    Lohn_Status.Buchungsbeleg = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(9).ToString()));
                                    switch (Lohn_Status.Buchungsbeleg)
                                    {
                                        case "0": Lohn_Status.Buchungsbeleg = "unerledigt"; break;
                                        case "1": Lohn_Status.Buchungsbeleg = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Buchungsbeleg = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Buchungsbeleg = "nicht benötigt"; break;
                                        default: Lohn_Status.Buchungsbeleg = ""; break;
                                    }
                                    Lohn_Status.Verdiensterhebung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(8).ToString()));
                                    switch (Lohn_Status.Verdiensterhebung)
                                    {
                                        case "0": Lohn_Status.Verdiensterhebung = "unerledigt"; break;
                                        case "1": Lohn_Status.Verdiensterhebung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Verdiensterhebung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Verdiensterhebung = "nicht benötigt"; break;
                                        default: Lohn_Status.Verdiensterhebung = ""; break;
                                    }
                                    // The status numbers used from here on run from 101 to 121,
                                    // one step per field in the order written. Keeping the field
                                    // order and the numbers in step makes a wrong argument easier
                                    // to spot.
                                    Lohn_Status.Zahlung_AN = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(101).ToString()));
                                    switch (Lohn_Status.Zahlung_AN)
                                    {
                                        case "0": Lohn_Status.Zahlung_AN = "unerledigt"; break;
                                        case "1": Lohn_Status.Zahlung_AN = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Zahlung_AN = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Zahlung_AN = "nicht benötigt"; break;
                                        default: Lohn_Status.Zahlung_AN = ""; break;
                                    }
                                    Lohn_Status.Zahlung_Finanzamt = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(102).ToString()));
                                    switch (Lohn_Status.Zahlung_Finanzamt)
                                    {
                                        case "0": Lohn_Status.Zahlung_Finanzamt = "unerledigt"; break;
                                        case "1": Lohn_Status.Zahlung_Finanzamt = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Zahlung_Finanzamt = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Zahlung_Finanzamt = "nicht benötigt"; break;
                                        default: Lohn_Status.Zahlung_Finanzamt = ""; break;
                                    }
                                    Lohn_Status.Zahlung_Krankenkasse = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(103).ToString()));
                                    switch (Lohn_Status.Zahlung_Krankenkasse)
                                    {
                                        case "0": Lohn_Status.Zahlung_Krankenkasse = "unerledigt"; break;
                                        case "1": Lohn_Status.Zahlung_Krankenkasse = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Zahlung_Krankenkasse = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Zahlung_Krankenkasse = "nicht benötigt"; break;
                                        default: Lohn_Status.Zahlung_Krankenkasse = ""; break;
                                    }
                                    Lohn_Status.Zahlung_ZVK = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(104).ToString()));
                                    switch (Lohn_Status.Zahlung_ZVK)
                                    {
                                        case "0": Lohn_Status.Zahlung_ZVK = "unerledigt"; break;
                                        case "1": Lohn_Status.Zahlung_ZVK = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Zahlung_ZVK = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Zahlung_ZVK = "nicht benötigt"; break;
                                        default: Lohn_Status.Zahlung_ZVK = ""; break;
                                    }
                                    // The StateZahlForm fields from here to AuslSV use numbers 105
                                    // to 117 and the same text mapping.
                                    Lohn_Status.StateZahlFormGehalt = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(105).ToString()));
                                    switch (Lohn_Status.StateZahlFormGehalt)
                                    {
                                        case "0": Lohn_Status.StateZahlFormGehalt = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormGehalt = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormGehalt = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormGehalt = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormGehalt = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormVWL = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(106).ToString()));
                                    switch (Lohn_Status.StateZahlFormVWL)
                                    {
                                        case "0": Lohn_Status.StateZahlFormVWL = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormVWL = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormVWL = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormVWL = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormVWL = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormDauerauftrag = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(107).ToString()));
                                    switch (Lohn_Status.StateZahlFormDauerauftrag)
                                    {
                                        case "0": Lohn_Status.StateZahlFormDauerauftrag = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormDauerauftrag = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormDauerauftrag = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormDauerauftrag = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormDauerauftrag = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormPfaendung = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(108).ToString()));
                                    switch (Lohn_Status.StateZahlFormPfaendung)
                                    {
                                        case "0": Lohn_Status.StateZahlFormPfaendung = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormPfaendung = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormPfaendung = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormPfaendung = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormPfaendung = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormAbschlag = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(109).ToString()));
                                    switch (Lohn_Status.StateZahlFormAbschlag)
                                    {
                                        case "0": Lohn_Status.StateZahlFormAbschlag = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormAbschlag = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormAbschlag = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormAbschlag = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormAbschlag = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormKKBeitrag = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(110).ToString()));
                                    switch (Lohn_Status.StateZahlFormKKBeitrag)
                                    {
                                        case "0": Lohn_Status.StateZahlFormKKBeitrag = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormKKBeitrag = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormKKBeitrag = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormKKBeitrag = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormKKBeitrag = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormZVKULAK = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(111).ToString()));
                                    switch (Lohn_Status.StateZahlFormZVKULAK)
                                    {
                                        case "0": Lohn_Status.StateZahlFormZVKULAK = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormZVKULAK = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormZVKULAK = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormZVKULAK = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormZVKULAK = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormZVKOFD = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(112).ToString()));
                                    switch (Lohn_Status.StateZahlFormZVKOFD)
                                    {
                                        case "0": Lohn_Status.StateZahlFormZVKOFD = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormZVKOFD = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormZVKOFD = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormZVKOFD = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormZVKOFD = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormZVKAllg = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(113).ToString()));
                                    switch (Lohn_Status.StateZahlFormZVKAllg)
                                    {
                                        case "0": Lohn_Status.StateZahlFormZVKAllg = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormZVKAllg = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormZVKAllg = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormZVKAllg = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormZVKAllg = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormGruppenunfallFirma = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(114).ToString()));
                                    switch (Lohn_Status.StateZahlFormGruppenunfallFirma)
                                    {
                                        case "0": Lohn_Status.StateZahlFormGruppenunfallFirma = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormGruppenunfallFirma = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormGruppenunfallFirma = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormGruppenunfallFirma = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormGruppenunfallFirma = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormFALohnsteuer = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(115).ToString()));
                                    switch (Lohn_Status.StateZahlFormFALohnsteuer)
                                    {
                                        case "0": Lohn_Status.StateZahlFormFALohnsteuer = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormFALohnsteuer = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormFALohnsteuer = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormFALohnsteuer = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormFALohnsteuer = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormWertguthaben = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(116).ToString()));
                                    switch (Lohn_Status.StateZahlFormWertguthaben)
                                    {
                                        case "0": Lohn_Status.StateZahlFormWertguthaben = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormWertguthaben = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormWertguthaben = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormWertguthaben = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormWertguthaben = ""; break;
                                    }
                                    Lohn_Status.StateZahlFormAuslSV = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(117).ToString()));
                                    switch (Lohn_Status.StateZahlFormAuslSV)
                                    {
                                        case "0": Lohn_Status.StateZahlFormAuslSV = "unerledigt"; break;
                                        case "1": Lohn_Status.StateZahlFormAuslSV = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.StateZahlFormAuslSV = "komplett erledigt"; break;
                                        case "9": Lohn_Status.StateZahlFormAuslSV = "nicht benötigt"; break;
                                        default: Lohn_Status.StateZahlFormAuslSV = ""; break;
                                    }
                                    // The last four fields use numbers 118 to 121 and the same
                                    // mapping as the others.
                                    Lohn_Status.MeldungGeruestbau = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(118).ToString()));
                                    switch (Lohn_Status.MeldungGeruestbau)
                                    {
                                        case "0": Lohn_Status.MeldungGeruestbau = "unerledigt"; break;
                                        case "1": Lohn_Status.MeldungGeruestbau = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.MeldungGeruestbau = "komplett erledigt"; break;
                                        case "9": Lohn_Status.MeldungGeruestbau = "nicht benötigt"; break;
                                        default: Lohn_Status.MeldungGeruestbau = ""; break;
                                    }
                                    Lohn_Status.UploadPZ = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(119).ToString()));
                                    switch (Lohn_Status.UploadPZ)
                                    {
                                        case "0": Lohn_Status.UploadPZ = "unerledigt"; break;
                                        case "1": Lohn_Status.UploadPZ = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.UploadPZ = "komplett erledigt"; break;
                                        case "9": Lohn_Status.UploadPZ = "nicht benötigt"; break;
                                        default: Lohn_Status.UploadPZ = ""; break;
                                    }

                                    Lohn_Status.MeldungBAUDD = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(120).ToString()));
                                    switch (Lohn_Status.MeldungBAUDD)
                                    {
                                        case "0": Lohn_Status.MeldungBAUDD = "unerledigt"; break;
                                        case "1": Lohn_Status.MeldungBAUDD = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.MeldungBAUDD = "komplett erledigt"; break;
                                        case "9": Lohn_Status.MeldungBAUDD = "nicht benötigt"; break;
                                        default: Lohn_Status.MeldungBAUDD = ""; break;
                                    }
                                    Lohn_Status.Lohnnachweis = Convert.ToString(Convert.ToInt32(AddisonLohnObj.GetBearbeitungsstatus(121).ToString()));
                                    switch (Lohn_Status.Lohnnachweis)
                                    {
                                        case "0": Lohn_Status.Lohnnachweis = "unerledigt"; break;
                                        case "1": Lohn_Status.Lohnnachweis = "teilweise erledigt"; break;
                                        case "2": Lohn_Status.Lohnnachweis = "komplett erledigt"; break;
                                        case "9": Lohn_Status.Lohnnachweis = "nicht benötigt"; break;
                                        default: Lohn_Status.Lohnnachweis = ""; break;
                                    }
                                    // The string is parsed as day.month.year. If parsing
                                    // fails or gives a year before 1900, AbrMonat stays null, and
                                    // so do AbrMonat_Year and AbrMonat_Month for this record.
                                    DateTime dataMonthDate;
                                    // Unlike the status reads, a failed parse does not throw. The
                                    // record is still added, only without AbrMonat. The pattern
                                    // accepts one or two digits for day and month, so both
                                    // "1.3.2023" and "1.12.2023" match the text built above.
                                    if (DateTime.TryParseExact(dataMonth, "d.M.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out dataMonthDate) && dataMonthDate.Year >= 1900)
                                    {
                                        // The parsed date is always the first of the month at
                                        // midnight. Its Kind is Unspecified, because no
                                        // DateTimeStyles flag asks for anything else.
                                        Lohn_Status.AbrMonat = dataMonthDate;
                                    }
                                    // Like Mandant, OrgId and OrgIdName come from faktoren and are
                                    // the same for every record of one call.
                                    Lohn_Status.OrgId = faktoren.OrgId;
                                    Lohn_Status.OrgIdName = faktoren.OrgIdName;
                                    // Separated by an underscore so the organisation and client
                                    // number can be read back apart, e.g. "Nord_1234".
                                    Lohn_Status.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                                    // Taken when each record is built, not once per run.
                                    Lohn_Status.Exportdatum = DateTime.Now;

                                    // The record is added only after every status read, the date
                                    // parse and the identity fields succeed. The list therefore
                                    // never holds a half-filled record.
                                    LohnStatus_List.Add(Lohn_Status);
                                }
                                catch (Exception ex)
                                {
                                    // Any exception for a month drops that month's record and
                                    // skips the rest of that year. Records already added for
                                    // earlier months stay in the list, and the loop goes on with
                                    // the next year.
                                    break;
                                }
                                // Reached only when the month completes. After month 12 the
                                // counter becomes 13 and the while condition ends the year.
                                max_month += 1;
                            }
                        }
                        // The list is never null at this point, so this only checks that at least
                        // one month produced a record. With no records no connection is opened.
                        if (LohnStatus_List?.Count > 0)
                        {
                            // If BulkInsert_To_SqlDatabase throws, the clearing lines below are
                            // skipped. The outer handler then logs the error and returns the full
                            // list of records gathered for every year.
                            BulkInsert2 ObjBulkInsert = new BulkInsert2()
                            {
                                database = sqlDatabase,
                                user = sqlUser,
                                password = sqlPassword,
                                server = sqlServer
                            };
                            // All years and months go to the database in this single call, after
                            // every read has finished. A failed write is logged there and the list
                            // is emptied all the same.
                            ObjBulkInsert.BulkInsert_To_SqlDatabase(LohnStatus_List, "LohnStatus");
                            // After the write the list is swapped for a new empty one. A
                            // run that wrote records therefore returns an empty list, and the
                            // caller must not expect the inserted items back.
                            LohnStatus_List.TrimExcess();
                            // Clear runs after TrimExcess, so the old list object is emptied
                            // before the variable is pointed at a new one.
                            LohnStatus_List.Clear();
                            LohnStatus_List = null;
                            // A new list replaces the old one. The caller gets this empty list,
                            // not the records that were written.
                            LohnStatus_List = new List<ZalvoVo.IDataItem>();
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                // If a read fails, the error is logged, and the method ends here and returns the
                // records gathered so far. They have not been written to the database.
                TelroVo.DataCube.Parameter.ErrorLogger.Log("Fehler: ", ex);
                // Returning here means the final return below is skipped. What the caller gets
                // depends on where the failure happened: an empty list if it was before the month
                // loop, all gathered records if the bulk insert threw.
                return LohnStatus_List;
            }
            // Reached on the normal path. It returns an empty list whenever records were written,
            // or when none were read at all.
            return LohnStatus_List;
        }

    }
}
