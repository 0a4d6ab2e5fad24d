/*
 * Reads cleared open items for every creditor account in one accounting year and writes them in
 * batches into the SQL table AusgeziffertePostenKreditoren. GetAusgeziffertePostenKreditoren finds
 * the accounting year that contains faktoren.JahrVon and searches each account's items from the
 * oldest accounting-year start onward. It keeps only items whose clearing date falls inside the
 * chosen year and maps each one onto a new instance of this class. Every COM object it takes is
 * released before the next one is fetched. SafeDate and ErmittleAeltestenWjBeginn are helpers that
 * turn failing reads into null or a fallback date.
 */
using Addison.Connect.AFibu;
using Addison.Connect.ABasic;
using System;
using System.Collections.Generic;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Serves both as the row type that is bulk-inserted and as the extractor whose method builds
    /// those rows; the private setters are only written from inside
    /// GetAusgeziffertePostenKreditoren.
    /// </summary>
    public class AusgezifferteKreditoren : IDataItem
    {
        #region "Tabellenspalten"

        #region Transaktionsdaten
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        
        public DateTime? BELEGDATUM { get; private set; }
        /// <summary>
        /// These date parts are computed on each read and are null whenever BELEGDATUM is null.
        /// </summary>
        public int? BELEGDATUM_Jahr => BELEGDATUM?.Year;
        public int? BELEGDATUM_Monat => BELEGDATUM?.Month;
        public int? BELEGDATUM_Tag => BELEGDATUM?.Day;

        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public DateTime? NETTODATUM { get; private set; }
        public double BETRAG { get; private set; }
        /// <summary>
        /// String columns with a string.Empty initializer stay empty when the source value is null
        /// or is skipped, for example STEUERART when m_Steuerart is null.
        /// </summary>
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
        /// <summary>
        /// Always set to a date inside the chosen accounting year, because items without one or
        /// outside the year are skipped before a row is created.
        /// </summary>
        public DateTime? Auszifferungsdatum { get; private set; }
        public string VERMERK { get; private set; } = string.Empty;
        #endregion

        #region Referenzdaten
        /// <summary>
        /// Reference columns are filled from faktoren and the chosen accounting year, so every row
        /// of a run shares them except Konto_KurzBez and Exportdatum.
        /// </summary>
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Konto_KurzBez { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        #endregion

        #endregion

        /// <summary>
        /// Returns null when no accounting year is found or JahrVon lies before 1900. Otherwise
        /// every collected row has already been sent to SQL by the final flush, so the list
        /// returned is empty. It is also empty when the client has no Fibu project.
        /// </summary>
        public List<IDataItem> GetAusgeziffertePostenKreditoren(GallaNex gallaNex, AddBOManager addBOManager, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {
            RwOP rwOP;
            List<IDataItem> nlist = new List<IDataItem>();
            AddProject fibuProject;
            IAddMandant allg_Mandant;
            allg_Mandant = addBOManager[faktoren.MandantNummer];
            fibuProject = allg_Mandant.GetFibuProject;

            AddFibuProjectImp fibuprojekt;
            RwKreditorkonten rwk = new RwKreditorkonten();
            RwFibuKonto rwFk = new RwFibuKonto();
            RwFibuWJ rwFWj = new RwFibuWJ();

            if (fibuProject != null)
            {
                fibuprojekt = new AddFibuProjectImp();
                fibuprojekt.AttachMandantenNr(faktoren.MandantNummer);
                if (System.Runtime.InteropServices.Marshal.IsComObject(rwFWj)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFWj);
                rwFWj = fibuprojekt.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);

                // The year check comes after the lookup, so a JahrVon before 1900 still triggers
                // one search call before the method returns null.
                if (rwFWj == null || faktoren.JahrVon.Year <= 1899) return null;

                if (System.Runtime.InteropServices.Marshal.IsComObject(rwk)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwk);
                rwk = rwFWj.m_Kreditorkonten;
                if (System.Runtime.InteropServices.Marshal.IsComObject(rwFk)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFk);
                // Accounts are walked with GetFirst and then GetNext until null. rwk must stay
                // alive for the whole loop, because it holds the enumeration position.
                rwFk = rwk.GetFirst;

                DateTime start = rwFWj.m_Beginn;
                DateTime end = rwFWj.m_Ende;
                // Ältesten WJ-Beginn über alle WJs bestimmen (Fallback: Beginn des gewählten WJ)
                var baseStart = ErmittleAeltestenWjBeginn(fibuprojekt, start);


                // Connection values are decoded once here and reused for every batch flush below.
                var connectedServer = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
                var connectedDatabase = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
                var connectedUser = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
                var connectedPassword = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);

                while (rwFk != null)
                {
                    // A new search object is created for each account and released after that
                    // account's items have been read.
                    var ausgef = rwFWj.CreateOPSuche;

                    // Kumulativ: immer ab ältestem WJ-Beginn laden, nach Auszifferprädikat filtern
                    ausgef.m_AusgezifferterBereich = 1;
                    // Setting m_AusgezifferterBereich to 1 before the search and passing "*" as
                    // the document-number pattern makes the search cover the range from baseStart
                    // to the end of the chosen year.
                    ausgef.SearchBelegNrAndDatum(rwFk.m_KontoNr, "*", baseStart, end);

                    var rwOPCounter = 0;
                    // Items are read by increasing index until the indexer returns null.
                    rwOP = ausgef[rwOPCounter];
                    while (rwOP != null)
                    {
                        // Dates before 1900 and failing reads both count as not cleared.
                        var aus = SafeDate(() => {
                            var ad = rwOP.m_Auszifferungsdatum;
                            return (ad.Year < 1900) ? null : (DateTime?)ad;
                        });
                        // Both bounds are inclusive and compare dates only. Example: with a year
                        // from 01.01.2024 to 31.12.2024, a clearing at 31.12.2024 18:00 is kept,
                        // and one at 01.01.2025 is skipped.
                        if (!aus.HasValue || aus.Value.Date < start.Date || aus.Value.Date > end.Date)
                        {
                            // The skipped item is released before the counter advances, so every
                            // fetched item is released on both paths.
                            if (System.Runtime.InteropServices.Marshal.IsComObject(rwOP)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwOP);
                            rwOPCounter++;
                            rwOP = ausgef[rwOPCounter];
                            continue;
                        }

                        var item = new AusgezifferteKreditoren();

                        item.Mandant = faktoren.MandantNummer;

                        item.KONTO = rwFk.m_KontoNr;
                        // Semicolons are replaced, along with line breaks in the text fields
                        // below, so values cannot spill into the wrong cell of the data lake
                        // table.
                        item.KURZBEZ = rwFk.m_Kurzbezeichnung.Replace(";", " ");

                        if (item.KURZBEZ.Length > 255)
                        {
                            // Only texts longer than 255 characters are shortened, using a limit
                            // of 254.
                            item.KURZBEZ = TelroVo.DataCube.Parameter.Statics.Truncate(item.KURZBEZ, 254);
                        }

                        item.BELEGNUMMER1 = rwOP.m_BelegNr;
                        item.BELEGNUMMER2 = rwOP.m_BelegNr2;

                        item.BELEGDATUM = SafeDate(() =>
                        {
                            var d = rwOP.m_BelegDatum;
                            // The round trip through the long date string drops the time of day; a
                            // date that fails to parse or lies before 1900 becomes null.
                            return (DateTime.TryParse(d.ToLongDateString(), out var dt) && dt.Year >= 1900)
                                   ? dt : (DateTime?)null;
                        });

                        item.NETTODATUM = SafeDate(() => {
                            var d = rwOP.m_NettoFaelligkeit;
                            return (d.Year < 1900) ? null : (DateTime?)d;
                        });

                        item.BUCHUNGSTEXT = rwOP.m_Buchungstext.Replace("\r", " ").Replace("\n", " ").Replace(";", " ");

                        if (item.BUCHUNGSTEXT.Length > 255)
                        {
                            item.BUCHUNGSTEXT = TelroVo.DataCube.Parameter.Statics.Truncate(item.BUCHUNGSTEXT, 254);
                        }

                        item.GEGENKONTO = rwOP.m_Gegenkonto;
                        item.KOST1 = rwOP.m_Kost1;
                        item.KOST2 = rwOP.m_Kost2;
                        item.BETRAG = Convert.ToDouble(rwOP.m_Betrag);
                        item.MAHNSTUFE = rwOP.m_Mahnstufe;

                        // The indexer values 0 to 2 give the three dunning dates, with years
                        // before 1900 mapped to null. Unlike the other dates, these reads are not
                        // wrapped in SafeDate.
                        DateTime mahnung0 = rwOP[0];
                        item.MAHNDATUM0 = mahnung0.Year < 1900 ? null : (DateTime?)mahnung0;
                        DateTime mahnung1 = rwOP[1];
                        item.MAHNDATUM1 = mahnung1.Year < 1900 ? null : (DateTime?)mahnung1;
                        DateTime mahnung2 = rwOP[2];
                        item.MAHNDATUM2 = mahnung2.Year < 1900 ? null : (DateTime?)mahnung2;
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
                        item.ZAHLUNGSART = rwFk.m_pPersonenKontoData.m_Zahlungsart;

                        
                        // Notes shorter than 250 characters are copied whole. Longer ones are cut
                        // to their first 250 characters, and a note of exactly 250 characters
                        // takes the Substring path unchanged.
                        if (rwOP.m_Vermerk != null && !String.IsNullOrEmpty(rwOP.m_Vermerk))
                        {
                            if (rwOP.m_Vermerk.Length < 250)
                            {
                                item.VERMERK = rwOP.m_Vermerk.Replace("\r", " ").Replace(";", " ").Replace("\n", " "); // WICHTIG: Whitespaces ( \n, ...) ansonsten landen die in der falschen Zelle in der Datalake Tabelle
                            }
                            else
                            {
                                item.VERMERK = rwOP.m_Vermerk.Substring(0, 250).Replace(";", " ").Replace("\r", " ").Replace("\n", " "); // #DB_nvarchar250_schnittstelle
                            }
                        }

                        item.Auszifferungsdatum = aus;

                        item.OrgIdName = faktoren.OrgIdName;
                        item.MandantId = (faktoren.OrgIdName + "_" + faktoren.MandantNummer);
                        // Example: OrgIdName "Org", Mandant 5 and a year from 01.01.2024 to
                        // 31.12.2024 give "Org_5_01.01.2024-31.12.2024"; the date format follows
                        // the current culture.
                        item.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, item.Mandant, start.ToShortDateString(), end.ToShortDateString());
                        item.Konto_KurzBez = (item.KONTO + " - " + item.KURZBEZ);
                        item.Wirtschaftsjahr = start.ToShortDateString() + "-" + end.ToShortDateString();
                        // Read per row, so rows of one run carry slightly different export times.
                        item.Exportdatum = DateTime.Now;
                        item.WirtschaftsjahrAnfang = start;


                        nlist.Add(item);

                        // The strict comparison flushes at one item over the limit. Example: with
                        // BatchSizeValueInsert at 1000, the flush happens when the 1001st row is
                        // added. When batching is switched off, all rows wait for the final flush.
                        if (nlist.Count > TelroVo.DataCube.Parameter.Statics.BatchSizeValueInsert && TelroVo.DataCube.Parameter.Statics.BatchSizeAktiviert)
                        {
                            var bi = new BulkInsert2
                            {
                                database = connectedDatabase,
                                user = connectedUser,
                                password = connectedPassword,
                                server = connectedServer
                            };

                            bi.BulkInsert_To_SqlDatabase(nlist, "AusgeziffertePostenKreditoren");

                            nlist.TrimExcess();
                            nlist.Clear();
                            nlist = null;

                            // A fresh list replaces the flushed one, so the rows just inserted are
                            // not written again.
                            nlist = new List<IDataItem>();
                        }

                        // The current item is released only after all its fields have been copied
                        // into item.
                        if (System.Runtime.InteropServices.Marshal.IsComObject(rwOP)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwOP);
                        rwOPCounter++;
                        rwOP = ausgef[rwOPCounter];
                    }
                    if (System.Runtime.InteropServices.Marshal.IsComObject(ausgef)) System.Runtime.InteropServices.Marshal.ReleaseComObject(ausgef);

                    // The account object is released before GetNext because all its values have
                    // already been copied into the rows.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwFk)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFk);
                    rwFk = rwk.GetNext;
                }



                // Flushes the rows left over after the last batch.
                if (nlist?.Count > 0)
                {
                    var bi = new BulkInsert2
                    {
                        database = connectedDatabase,
                        user = connectedUser,
                        password = connectedPassword,
                        server = connectedServer
                    };
                    
                    bi.BulkInsert_To_SqlDatabase(nlist, "AusgeziffertePostenKreditoren");

                    nlist.TrimExcess();
                    nlist.Clear();
                    nlist = null;

                    nlist = new List<IDataItem>();
                }
            }

            return nlist;
        }

        /// <summary>
        /// Any exception thrown by the getter yields null, so one bad date field does not stop the
        /// export.
        /// </summary>
        private static DateTime? SafeDate(Func<DateTime?> getter)
        {
            try { return getter(); } catch { return null; }
        }
        /// <summary>
        /// Indexes the accounting years from 0 until null and keeps the earliest start that is 1900
        /// or later and earlier than fallback. Example: fallback 2024-01-01 with years starting
        /// 2022-01-01 and 2023-01-01 returns 2022-01-01.
        /// </summary>
        private static DateTime ErmittleAeltestenWjBeginn(AddFibuProjectImp fibuprojekt, DateTime fallback)
        {
            // If any access throws, the fallback is returned, even when an earlier start was
            // already found.
            try
            {
                DateTime best = fallback;
                int idx = 0;
                var wj = fibuprojekt[idx];
                while (wj != null)
                {
                    var b = wj.m_Beginn;
                    if (b.Year >= 1900 && b < best) best = b;
                    idx++;
                    wj = fibuprojekt[idx];
                }
                return best;
            }
            catch { return fallback; }
        }
    }
}
