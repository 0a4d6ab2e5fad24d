/*
 * Reads the open items of every creditor account in one client's fiscal year and writes them in
 * batches to the SQL table named OffenePostenKreditoren. GetOffenePostenKreditoren finds the
 * fiscal year from faktoren.JahrVon and walks the creditor accounts with GetFirst and GetNext. For
 * each account it runs an open-item search and reads results by position from 0 until a null
 * entry. Each item becomes a new instance of this class, filled through the private setters, with
 * dates read through SafeDate so one unreadable date becomes null instead of dropping the row.
 * Failures are counted per item, per account and per batch, logged up to a cap, and summarised
 * once at the end.
 */
using System;
using System.Collections.Generic;

namespace TelroVo.DataCube.ZalvoVo
{
    public class OffenePostenKreditoren : IDataItem
    {
        /// <summary>
        /// Caps how many item failures and how many account failures are logged individually. The
        /// two counters are checked separately, so up to 50 of each can appear, while the closing
        /// summary still reports the full counts.
        /// </summary>
        private const int MaxFehlerprotokolleProLauf = 50;

        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        public DateTime? BELEGDATUM { get; private set; }
        /// <summary>
        /// These three parts of BELEGDATUM are derived on each read and are all null when the
        /// document date is null.
        /// </summary>
        public int? BELEGDATUM_Jahr => BELEGDATUM?.Year;
        public int? BELEGDATUM_Monat => BELEGDATUM?.Month;
        public int? BELEGDATUM_Tag => BELEGDATUM?.Day;
        public string BELEGNUMMER1 { get; private set; }
        public string BELEGNUMMER2 { get; private set; }
        public DateTime? NETTODATUM { get; private set; }
        public double BETRAG { get; private set; }
        public string GEGENKONTO { get; private set; } = string.Empty;
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public string KOST1 { get; private set; }
        public string KOST2 { get; private set; }
        public int MAHNSTUFE { get; private set; }
        public DateTime? MAHNDATUM0 { get; private set; }
        public DateTime? MAHNDATUM1 { get; private set; }
        public DateTime? MAHNDATUM2 { get; private set; }
        public int MAHNSPERRE { get; private set; }
        public string MAHNSTATUS { get; private set; } = string.Empty;
        public string STEUERART { get; private set; } = string.Empty;
        public double STEUERPROZENT { get; private set; }
        public int WHRGID { get; private set; }
        public decimal WKURS { get; private set; }
        public string ZAHLSTATUS { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public DateTime? Auszifferungsdatum { get; private set; }
        public string VERMERK { get; private set; } = string.Empty;
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Konto_KurzBez { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Returns null when JahrVon is in 1899 or earlier, and an empty list when no Fibu project,
        /// fiscal year or creditor account list is found. Otherwise, any nonempty remainder is
        /// bulk-inserted before returning and replaced by a new list, so a completed run also
        /// returns an empty list and the data reaches callers only through the database.
        /// </summary>
        public List<IDataItem> GetOffenePostenKreditoren(GallaNex gallaNex, Addison.Connect.ABasic.AddBOManager addBOManager, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {
            List<IDataItem> result = new List<IDataItem>();
            Addison.Connect.AFibu.RwOP RwOP;
            // mdt only serves to check that a Fibu project exists; the reads below go through a
            // new project object attached to the same client number.
            var mdt = addBOManager[faktoren.MandantNummer];
            var ProjectFibu = mdt.GetFibuProject;
            if (ProjectFibu != null)
            {
                var ProjectFibu1 = new Addison.Connect.AFibu.AddFibuProjectImp();
                ProjectFibu1.AttachMandantenNr(faktoren.MandantNummer);

                // The fiscal year is searched with the month and year of JahrVon, e.g. 1 July 2023
                // searches with 7 and 2023.
                Addison.Connect.AFibu.RwFibuWJ WJ = ProjectFibu1.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                // Null here, unlike the empty list returned further down, lets a caller tell an
                // invalid start year from a year without data.
                if (faktoren.JahrVon.Year <= 1899)
                {
                    return null;
                }
                if (WJ == null)
                {
                    TelroVo.DataCube.Parameter.ErrorLogger.Log($"OffenePostenKreditoren: Zum Mandanten {faktoren.MandantNummer} wurde fuer das Wirtschaftsjahr ab {faktoren.JahrVon.ToShortDateString()} kein Wirtschaftsjahr gefunden. Es wurden keine offenen Posten ausgegeben.");
                    return result;
                }
                
                Addison.Connect.AFibu.RwKreditorkonten KreditorKonten = WJ.m_Kreditorkonten;
                if (KreditorKonten == null)
                {
                    TelroVo.DataCube.Parameter.ErrorLogger.Log($"OffenePostenKreditoren: Zum Mandanten {faktoren.MandantNummer} konnten im Wirtschaftsjahr ab {faktoren.JahrVon.ToShortDateString()} keine Kreditorkonten gelesen werden. Es wurden keine offenen Posten ausgegeben.");
                    return result;
                }
                
                // The counters only feed the closing summary log, and rowsOpErzeugt counts only
                // items actually added to result.
                Addison.Connect.AFibu.RwFibuKonto KREditorKONto = KreditorKonten.GetFirst;
                int kontenGeprueft = 0;
                int kontenMitFehler = 0;
                int rowsOpUebersprungen = 0;
                int rowsOpErzeugt = 0;
                int batchFehler = 0;
                // The connection settings are decoded once per run and reused for every batch
                // insert and for the final insert.
                var SqlServerBase64 = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
                var SqlDboBase64 = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
                var SqlUserBase64 = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
                var SqlPasswordBase64 = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);
                while (KREditorKONto != null)
                {
                    kontenGeprueft++;
                    string _KONTONR = KREditorKONto.m_KontoNr;
                    try
                    {
                        // A new search is created for each account, with m_AusgezifferterBereich
                        // set to 0 and the document-number pattern "*" for this account number.
                        Addison.Connect.AFibu.RwOPSuche OPSuche = WJ.CreateOPSuche;
                        OPSuche.m_AusgezifferterBereich = 0;
                        OPSuche.SearchBelegNr(_KONTONR, "*");
                        int index = 0;
                        // Items are fetched by position, and the first null result ends this
                        // account.
                        RwOP = OPSuche[index];
                        while (RwOP != null)
                        {
                            // A failure while mapping one item skips only that item; index still
                            // advances below, so the loop goes on with the next position.
                            try
                            {
                                OffenePostenKreditoren MyClass = new OffenePostenKreditoren();
                                MyClass.Mandant = faktoren.MandantNummer;
                                MyClass.KONTO = _KONTONR;
                                MyClass.KURZBEZ = KREditorKONto.m_Kurzbezeichnung ?? string.Empty;
                                // Only names longer than 255 characters are passed to
                                // Statics.Truncate with 254, so a name of exactly 255 is kept
                                // unchanged.
                                if (MyClass.KURZBEZ.Length > 255)
                                {
                                    MyClass.KURZBEZ = TelroVo.DataCube.Parameter.Statics.Truncate(MyClass.KURZBEZ, 254);
                                }
                                MyClass.BELEGNUMMER1 = RwOP.m_BelegNr;
                                MyClass.BELEGNUMMER2 = RwOP.m_BelegNr2;
                                // Each date is read inside SafeDate, so an exception from the
                                // source or the conversion nulls that field only instead of
                                // skipping the whole item.
                                MyClass.BELEGDATUM = SafeDate(() =>
                                {
                                    // Round-tripping through ToLongDateString and
                                    // DateTime.TryParse in the current culture drops the time of
                                    // day; a failed parse or a year before 1900 gives null.
                                    return DateTime.TryParse(RwOP.m_BelegDatum.ToLongDateString(), out DateTime parsed) && parsed.Year >= 1900 ? (DateTime?)parsed : null;
                                });
                                MyClass.NETTODATUM = SafeDate(() =>
                                {
                                    DateTime netto = RwOP.m_NettoFaelligkeit;
                                    return netto.Year >= 1900 ? (DateTime?)netto : null;
                                });
                                // Semicolons, carriage returns and line feeds become spaces before
                                // the 255-character length check, so the stored text holds no ';'
                                // and no line breaks.
                                MyClass.BUCHUNGSTEXT = (RwOP.m_Buchungstext ?? string.Empty).Replace(";", " ").Replace("\r", " ").Replace("\n", " ");
                                if (MyClass.BUCHUNGSTEXT.Length > 255)
                                {
                                    MyClass.BUCHUNGSTEXT = TelroVo.DataCube.Parameter.Statics.Truncate(MyClass.BUCHUNGSTEXT, 254);
                                }
                                MyClass.GEGENKONTO = RwOP.m_Gegenkonto ?? string.Empty;
                                MyClass.KOST1 = RwOP.m_Kost1;
                                MyClass.KOST2 = RwOP.m_Kost2;
                                MyClass.BETRAG = System.Convert.ToDouble(RwOP.m_Betrag);
                                MyClass.MAHNSTUFE = RwOP.m_Mahnstufe;
                                MyClass.MAHNDATUM0 = SafeDate(() =>
                                {
                                    // The dates of dunning levels 0, 1 and 2 are indexed with
                                    // short keys, and each is null when reading fails or its year
                                    // is before 1900.
                                    DateTime d = RwOP.m_Mahnstufe_Date[(short)0];
                                    return d.Year >= 1900 ? (DateTime?)d : null;
                                });
                                MyClass.MAHNDATUM1 = SafeDate(() =>
                                {
                                    DateTime d = RwOP.m_Mahnstufe_Date[(short)1];
                                    return d.Year >= 1900 ? (DateTime?)d : null;
                                });
                                MyClass.MAHNDATUM2 = SafeDate(() =>
                                {
                                    DateTime d = RwOP.m_Mahnstufe_Date[(short)2];
                                    return d.Year >= 1900 ? (DateTime?)d : null;
                                });
                                MyClass.MAHNSTATUS = RwOP.m_MahnStatus ?? string.Empty;
                                MyClass.MAHNSPERRE = RwOP.m_IsMahnungGesperrt;
                                // When the source tax type is null, STEUERART keeps its
                                // empty-string default.
                                if ((RwOP.m_Steuerart != null))
                                {
                                    MyClass.STEUERART = RwOP.m_Steuerart;
                                }
                                MyClass.STEUERPROZENT = RwOP.m_SteuerProzentsatz;
                                MyClass.WHRGID = RwOP.m_WaehrungsID;
                                MyClass.WKURS = RwOP.m_WaehrungsKurs;
                                MyClass.ZAHLSTATUS = RwOP.m_Zahlstatus;
                                // The payment type comes from the account's person data rather
                                // than the item, so all items of one account share it, and it is
                                // null when that data is missing.
                                MyClass.ZAHLUNGSART = KREditorKONto.m_pPersonenKontoData?.m_Zahlungsart;
                                // VERMERK stays empty for a null or empty remark. Remarks of 250
                                // or more characters are cut to their first 250 before ';' and
                                // line breaks are replaced one for one, so a 400-character remark
                                // is stored as its first 250 characters.
                                if (!string.IsNullOrEmpty(RwOP.m_Vermerk))
                                {
                                    if (RwOP.m_Vermerk.Length >= 250)
                                    {
                                        MyClass.VERMERK = RwOP.m_Vermerk.Substring(0, 250).Replace(";", " ").Replace("\r", " ").Replace("\n", " ");
                                    }
                                    else
                                    {
                                        MyClass.VERMERK = RwOP.m_Vermerk.Replace("\r", " ").Replace(";", " ").Replace("\n", " ");
                                    }
                                }
                                MyClass.Auszifferungsdatum = SafeDate(() =>
                                {
                                    DateTime d = RwOP.m_Auszifferungsdatum;
                                    return d.Year >= 1900 ? (DateTime?)d : null;
                                });
                                MyClass.OrgIdName = faktoren.OrgIdName;
                                // The keys join OrgIdName, the client number and JahrVon to
                                // JahrBis as current-culture short dates; under a German culture,
                                // OrgIdName "A", client 5 and 1.1.2023 to 31.12.2023 give WjId
                                // "A_5_01.01.2023-31.12.2023".
                                MyClass.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                                MyClass.WjId = $"{faktoren.OrgIdName}_{MyClass.Mandant}_{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}";
                                MyClass.Konto_KurzBez = $"{MyClass.KONTO} - {MyClass.KURZBEZ}";
                                MyClass.Wirtschaftsjahr = $"{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}";
                                // The export time is taken for each item separately, so items of
                                // one run can carry slightly different timestamps.
                                MyClass.Exportdatum = DateTime.Now;
                                MyClass.WirtschaftsjahrAnfang = faktoren.JahrVon;
                                result.Add(MyClass);
                                rowsOpErzeugt++;
                            }
                            catch (Exception ex)
                            {
                                // Every skipped item is counted, but only the first
                                // MaxFehlerprotokolleProLauf are logged, each with its position
                                // index.
                                rowsOpUebersprungen++;
                                if (rowsOpUebersprungen <= MaxFehlerprotokolleProLauf)
                                {
                                    TelroVo.DataCube.Parameter.ErrorLogger.Log($"OffenePostenKreditoren: Mandant {faktoren.MandantNummer}, Konto {_KONTONR}, Position {index} konnte nicht gelesen werden und wurde uebersprungen.", ex);
                                }
                            }
                            // The size check runs after every position, including skipped ones,
                            // and fires once result holds more than BatchSizeValueInsert rows.
                            // With BatchSizeAktiviert off, nothing is written here and all rows
                            // wait for the final insert.
                            if (result.Count > TelroVo.DataCube.Parameter.Statics.BatchSizeValueInsert)
                            {
                                if (TelroVo.DataCube.Parameter.Statics.BatchSizeAktiviert)
                                {
                                    // A failed batch is logged, and the finally block discards its
                                    // rows anyway, so they are not written by the final insert
                                    // either and the run continues with an empty list.
                                    try
                                    {
                                        var BI = new BulkInsert2 { database = SqlDboBase64, user = SqlUserBase64, password = SqlPasswordBase64, server = SqlServerBase64 };
                                        BI.BulkInsert_To_SqlDatabase(result, "OffenePostenKreditoren");
                                    }
                                    catch (Exception ex)
                                    {
                                        batchFehler++;
                                        TelroVo.DataCube.Parameter.ErrorLogger.Log($"OffenePostenKreditoren: Mandant {faktoren.MandantNummer}: Ein Batch mit {result.Count} offenen Posten konnte nicht geschrieben werden.", ex);
                                    }
                                    finally
                                    {
                                        // The finally block starts a fresh list after every batch
                                        // attempt, whether the insert succeeded or failed.
                                        result.TrimExcess();
                                        result.Clear();
                                        result = new List<IDataItem>();
                                    }
                                }
                            }
                            index++;
                            RwOP = OPSuche[index];
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception outside item mapping, such as creating the search or
                        // fetching a position, abandons the rest of this account's items, while
                        // rows already added stay in result.
                        kontenMitFehler++;
                        if (kontenMitFehler <= MaxFehlerprotokolleProLauf)
                        {
                            TelroVo.DataCube.Parameter.ErrorLogger.Log($"OffenePostenKreditoren: Mandant {faktoren.MandantNummer}, Konto {_KONTONR} konnte nicht vollstaendig gelesen werden und wurde uebersprungen.", ex);
                        }
                    }
                    // The finished account object is released when it is a COM object, before
                    // GetNext fetches the next one; the outer loop ends when GetNext returns null.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(KREditorKONto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(KREditorKONto);
                    KREditorKONto = KreditorKonten.GetNext;
                }
                TelroVo.DataCube.Parameter.ErrorLogger.Log($"OffenePostenKreditoren: Mandant {faktoren.MandantNummer}, Wirtschaftsjahr {faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}: {kontenGeprueft} Konten geprueft, {rowsOpErzeugt} offene Posten ermittelt, {kontenMitFehler} Konten und {rowsOpUebersprungen} Posten uebersprungen, {batchFehler} Batches fehlerhaft.");
                // This writes the rows left below the batch threshold, or every row when batching
                // is off. Unlike the batch insert, an exception here is not caught and leaves the
                // method.
                if (result?.Count > 0)
                {
                    var BI = new BulkInsert2 { database = SqlDboBase64, user = SqlUserBase64, password = SqlPasswordBase64, server = SqlServerBase64 };
                    BI.BulkInsert_To_SqlDatabase(result, "OffenePostenKreditoren");
                    result.TrimExcess();
                    result.Clear();
                    result = null;
                    result = new List<IDataItem>();
                }
                return result;
            }
            return result;
        }

        /// <summary>
        /// Runs getter and turns any exception into null, so one unreadable value costs only its
        /// own field.
        /// </summary>
        private static DateTime? SafeDate(Func<DateTime?> getter)
        {
            try
            {
                return getter();
            }
            catch (Exception)
            {
                return null;
            }
        }

    }
}
