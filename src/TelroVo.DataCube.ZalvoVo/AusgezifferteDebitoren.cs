/*
 * Exports the open items of every debtor account of one client into the SQL table
 * "AusgeziffertePostenDebitoren". The items are read from the accounting COM objects, filtered by
 * their clearing date and flattened into instances of this class. GetAusgeziffertePostenDebitoren
 * looks up the fiscal year from faktoren.JahrVon and walks the debtor accounts with
 * GetFirst/GetNext. For each account it runs an item search from the oldest fiscal year's start to
 * the current year's end, then keeps only items whose clearing date lies inside the current year.
 * Kept rows go to BulkInsert2 in batches and once more at the end, and COM objects are released as
 * both loops advance.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using TelroVo.DataCube.Parameter;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Serves both as the exported row type and as the exporter. The private setters are filled
    /// only by GetAusgeziffertePostenDebitoren on new instances.
    /// </summary>
    public class AusgezifferteDebitoren : IDataItem
    {
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        public DateTime? BELEGDATUM { get; private set; }
        /// <summary>
        /// Split parts of BELEGDATUM, which are null when the date is null.
        /// </summary>
        public int? BELEGDATUM_Jahr => BELEGDATUM?.Year;
        public int? BELEGDATUM_Monat => BELEGDATUM?.Month;
        public int? BELEGDATUM_Tag => BELEGDATUM?.Day;
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public DateTime? NETTODATUM { get; private set; }
        public double BETRAG { get; private set; }
        public string GEGENKONTO { get; private set; } = string.Empty;
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public int MAHNSTUFE { get; private set; }
        public DateTime? MAHNDATUM0 { get; private set; }
        public DateTime? MAHNDATUM1 { get; private set; }
        public DateTime? MAHNDATUM2 { get; private set; }
        public string MAHNSTATUS { get; private set; } = string.Empty;
        public int MAHNSPERRE { get; private set; }
        public string STEUERART { get; private set; } = string.Empty;
        public double STEUERPROZENT { get; private set; }
        public int WHRGID { get; private set; }
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public string VERMERK { get; private set; } = string.Empty;
        public DateTime? Auszifferungsdatum { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Konto_KurzBez { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// The caller never receives the exported rows, because they are written to the database.
        /// The method returns an empty list when there is no fibu project or the export succeeds,
        /// and null when no fiscal year is found or JahrVon's year is 1899 or earlier.
        /// </summary>
        public List<IDataItem> GetAusgeziffertePostenDebitoren(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            RwOP rwOP;
            List<IDataItem> list = new List<IDataItem>();
            AddProject fibuprojekt;
            IAddMandant mandant;
            RwDebitorkonten RwDebkonten = new RwDebitorkonten();
            RwFibuKonto RwFibuKt = new RwFibuKonto();
            RwFibuWJ RwFibuWJ = new RwFibuWJ();
            mandant = addBOManager[faktoren.MandantNummer];
            fibuprojekt = mandant.GetFibuProject;
            if (fibuprojekt == null)
                return list;
            AddFibuProjectImp rwFibuProjekt = new AddFibuProjectImp();
            rwFibuProjekt.AttachMandantenNr(faktoren.MandantNummer);
            // The instance created at the declaration is released before the variable is
            // reassigned to the searched fiscal year, and the same applies to RwDebkonten and
            // RwFibuKt below.
            if (Marshal.IsComObject(RwFibuWJ)) Marshal.ReleaseComObject(RwFibuWJ);
            RwFibuWJ = rwFibuProjekt.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
            if (RwFibuWJ == null || faktoren.JahrVon.Year <= 1899)
                return null;
            if (Marshal.IsComObject(RwDebkonten)) Marshal.ReleaseComObject(RwDebkonten);
            RwDebkonten = RwFibuWJ.m_Debitorkonten;
            if (Marshal.IsComObject(RwFibuKt)) Marshal.ReleaseComObject(RwFibuKt);
            RwFibuKt = RwDebkonten.GetFirst;
             
            var beginn = RwFibuWJ.m_Beginn;  
            var ende = RwFibuWJ.m_Ende;      

            // Starting the search at the oldest fiscal year lets items booked in earlier years but
            // cleared in this year be found. The filter on the clearing date further down then
            // narrows the result to the current year.
            var aeltesterWjBeginn = ErmittleAeltestenWjBeginn(rwFibuProjekt, beginn);
            // The credentials are decoded once, before the loops, and reused for every bulk
            // insert.
            string server_ = Profile.Base64Decode(faktoren.SqlServer);
            string database_ = Profile.Base64Decode(faktoren.SqlDbo);
            string user_ = Profile.Base64Decode(faktoren.SqlUser);
            string password_ = Profile.Base64Decode(faktoren.SqlPassword);

            while (RwFibuKt != null)
            {
                // A new search object is created for each account and released after that
                // account's items are read.
                RwOPSuche RwOP2 = RwFibuWJ.CreateOPSuche;
                RwOP2.m_AusgezifferterBereich = 1;
                RwOP2.SearchBelegNrAndDatum(RwFibuKt.m_KontoNr, "*", aeltesterWjBeginn, ende);
                int index = 0;
                // The loop ends when the indexer returns null for an index past the last result.
                rwOP = RwOP2[index];
                while (rwOP != null)
                {
                    // SafeDate turns any exception into null, and a year before 1900 is also
                    // treated as "no date".
                    var ausd = SafeDate(() =>
                    {
                        var dt = rwOP.m_Auszifferungsdatum;
                        return dt.Year < 1900 ? (DateTime?)null : dt;
                    });
                     
                    // Only the date part is compared, so for a year of 01.01.2023–31.12.2023 an
                    // item cleared on 31.12.2023 at 18:00 is kept and one cleared on 15.03.2022 is
                    // skipped. The item is released and the index advanced before continue,
                    // otherwise the loop would read the same item again.
                    if (ausd == null || ausd.Value.Date < beginn.Date || ausd.Value.Date > ende.Date)
                    {
                        if (Marshal.IsComObject(rwOP)) Marshal.ReleaseComObject(rwOP);
                        index++;
                        rwOP = RwOP2[index];
                        continue;
                    }
                    AusgezifferteDebitoren item = new AusgezifferteDebitoren();
                    item.Mandant = faktoren.MandantNummer;
                    item.KONTO = RwFibuKt.m_KontoNr;
                    // Semicolons become spaces, and a text longer than 255 characters is passed to
                    // Statics.Truncate with 254.
                    item.KURZBEZ = RwFibuKt.m_Kurzbezeichnung.Replace(";", " ");
                    if (item.KURZBEZ.Length > 255)
                    {
                        item.KURZBEZ = Statics.Truncate(item.KURZBEZ, 254);
                    }
                    item.BELEGNUMMER1 = rwOP.m_BelegNr;
                    item.BELEGNUMMER2 = rwOP.m_BelegNr2;
                    item.BELEGDATUM = SafeDate(() =>
                    {
                        // Round-tripping through ToLongDateString and TryParse drops the time of
                        // day. A parse failure or a year before 1900 yields null.
                        if (!DateTime.TryParse(rwOP.m_BelegDatum.ToLongDateString(), out var dt) || dt.Year < 1900)
                            return null;
                        return dt;
                    });
                    item.NETTODATUM = SafeDate(() =>
                    {
                        var dt = rwOP.m_NettoFaelligkeit;
                        return dt.Year < 1900 ? (DateTime?)null : dt;
                    });
                    // Line breaks and semicolons are turned into spaces before the same 255/254
                    // length rule is applied.
                    item.BUCHUNGSTEXT = rwOP.m_Buchungstext.Replace("\r", " ").Replace("\n", " ").Replace(";", " ");
                    if (item.BUCHUNGSTEXT.Length > 255)
                    {
                        item.BUCHUNGSTEXT = Statics.Truncate(item.BUCHUNGSTEXT, 254);
                    }
                    item.GEGENKONTO = rwOP.m_Gegenkonto;
                    item.KOST1 = rwOP.m_Kost1;
                    item.KOST2 = rwOP.m_Kost2;
                    item.BETRAG = Convert.ToDouble(rwOP.m_Betrag);
                    item.MAHNSTUFE = rwOP.m_Mahnstufe;
                    // The three indexed dates of the item are not wrapped in SafeDate, so an
                    // exception here leaves the method. Years before 1900 become null.
                    item.MAHNDATUM0 = rwOP[0].Year < 1900 ? (DateTime?)null : rwOP[0];
                    item.MAHNDATUM1 = rwOP[1].Year < 1900 ? (DateTime?)null : rwOP[1];
                    item.MAHNDATUM2 = rwOP[2].Year < 1900 ? (DateTime?)null : rwOP[2];
                    item.MAHNSTATUS = rwOP.m_MahnStatus;
                    item.MAHNSPERRE = rwOP.m_IsMahnungGesperrt;
                    if (rwOP.m_Steuerart != null)
                    {
                        item.STEUERART = rwOP.m_Steuerart;
                    }
                    item.STEUERPROZENT = rwOP.m_SteuerProzentsatz;
                    item.WHRGID = rwOP.m_WaehrungsID;
                    item.WKURS = rwOP.m_WaehrungsKurs;
                    item.ZAHLSTATUS = rwOP.m_Zahlstatus;
                    item.ZAHLUNGSART = RwFibuKt.m_pPersonenKontoData.m_Zahlungsart;
                    // VERMERK keeps its empty-string default when the source is null or empty.
                    // Text of 250 characters or more is cut to its first 250 before the
                    // replacements, which keep the length unchanged.
                    if (!string.IsNullOrEmpty(rwOP.m_Vermerk))
                    {
                        if (rwOP.m_Vermerk.Length >= 250)
                        {
                            item.VERMERK = rwOP.m_Vermerk.Substring(0, 250).Replace(";", " ").Replace("\r", " ").Replace("\n", " ");
                        }
                        else
                        {
                            item.VERMERK = rwOP.m_Vermerk.Replace("\r", " ").Replace(";", " ").Replace("\n", " ");
                        }
                    }
                    item.Auszifferungsdatum = ausd;
                    item.OrgIdName = faktoren.OrgIdName;
                    item.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                    // The dates follow the current culture; for example OrgIdName "X", client 5
                    // and a de-DE year 2023 give "X_5_01.01.2023-31.12.2023".
                    item.WjId = $"{faktoren.OrgIdName}_{item.Mandant}_{beginn.ToShortDateString()}-{ende.ToShortDateString()}";
                    item.Konto_KurzBez = item.KONTO + " - " + item.KURZBEZ;
                    item.Wirtschaftsjahr = $"{beginn.ToShortDateString()}-{ende.ToShortDateString()}";
                    // Each row takes its own timestamp, so rows of one run can differ slightly.
                    item.Exportdatum = System.DateTime.Now;
                    item.WirtschaftsjahrAnfang = beginn;
                    list.Add((IDataItem)item);
                    // The flush happens only when batching is enabled, and only once the count
                    // exceeds the batch size. With a size of 1000 it fires at the 1001st row,
                    // after which a new empty list collects the next batch.
                    if (list.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                    {
                        BulkInsert2 bulkInsert2 = new BulkInsert2()
                        {
                            database = database_,
                            user = user_,
                            password = password_,
                            server = server_
                        };
                        bulkInsert2.BulkInsert_To_SqlDatabase(list, "AusgeziffertePostenDebitoren");
                        list.TrimExcess();
                        list.Clear();
                        list = null;
                        list = new List<IDataItem>();
                    }
                    if (Marshal.IsComObject(rwOP)) Marshal.ReleaseComObject(rwOP);
                    index++;
                    rwOP = RwOP2[index];
                }
                // The search and the account are released before GetNext moves on, so only one
                // account and its search are held at a time.
                if (Marshal.IsComObject(RwOP2)) Marshal.ReleaseComObject(RwOP2);
                if (Marshal.IsComObject(RwFibuKt)) Marshal.ReleaseComObject(RwFibuKt);
                RwFibuKt = RwDebkonten.GetNext;
            }
             
            // Sends whatever remains after the last batch, and no insert is made when nothing is
            // left.
            if ((list?.Count ?? 0) > 0)
            {
                BulkInsert2 bulkInsert2 = new BulkInsert2()
                {
                    database = database_,
                    user = user_,
                    password = password_,
                    server = server_
                };
                bulkInsert2.BulkInsert_To_SqlDatabase(list, "AusgeziffertePostenDebitoren");
                list.TrimExcess();
                list.Clear();
                list = null;
                list = new List<IDataItem>();
            }
            return list;
        }

        /// <summary>
        /// Wraps date reads from the COM objects so that any exception becomes null instead of
        /// ending the export.
        /// </summary>
        private static DateTime? SafeDate(Func<DateTime?> getter)
        {
            try { return getter(); } catch (Exception) { return null; }
        }

        /// <summary>
        /// Walks the fiscal years by index until the indexer returns null and keeps the earliest
        /// begin date with a year of 1900 or later. Because it starts from the fallback, the result
        /// is never later than the fallback. Any exception discards the partial minimum and returns
        /// the fallback.
        /// </summary>
        private static DateTime ErmittleAeltestenWjBeginn(AddFibuProjectImp fibuprojekt, DateTime fallback)
        {
            try
            {
                DateTime aeltester = fallback;
                int index = 0;
                RwFibuWJ wj = fibuprojekt[index];
                while (wj != null)
                {
                    if (wj.m_Beginn.Year >= 1900 && wj.m_Beginn < aeltester)
                    {
                        aeltester = wj.m_Beginn;
                    }
                    index++;
                    wj = fibuprojekt[index];
                }
                return aeltester;
            }
            catch (Exception)
            {
                return fallback;
            }
        }
    }
}
