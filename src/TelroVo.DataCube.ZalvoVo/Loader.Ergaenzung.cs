/*
 * The loaders that GallaNex calls for fiscal years, open customer items, the balance sheet report,
 * payroll staff and payroll accounts. Each reads the client from the host like its siblings
 * (OffenePostenKreditoren, StammMandant, LohnBewegungenTko), builds its rows and writes them
 * through BulkInsert2 (Wirtschaftsjahre row by row through InsertOrUpdateWirtschaftsjahre).
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using Addison.Connect.ALohn;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class Wirtschaftsjahre
    {
        /// <summary>
        /// One row per fiscal year of the client (gallaNex.Liste_Wirtschaftsjahre, filled by
        /// WirtschaftsJahreMandant), each inserted or updated by its WjId.
        /// </summary>
        public List<IDataItem> GetWirtschatfsjahre(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Rows are collected only to be returned; each one has already been written through
            // InsertOrUpdateWirtschaftsjahre inside the loop, so there is no bulk insert at the
            // end.
            List<IDataItem> list = new List<IDataItem>();
            // The lookup is used only for MandantGuid; when it yields null, the ?. below makes
            // MandantGuid the empty string instead of throwing.
            IAddMandant addMandant = addBOManager[faktoren.MandantNummer];
            // One row per entry of Liste_Wirtschaftsjahre; an empty list returns an empty result
            // and writes nothing.
            foreach (RwFibuWJ rwFibuWJ in gallaNex.Liste_Wirtschaftsjahre)
            {
                // Exportdatum is read per row, so rows of one call can differ by the time the loop
                // takes.
                Wirtschaftsjahre wirtschaftsjahre = new Wirtschaftsjahre
                {
                    Mandant = faktoren.MandantNummer,
                    WirtschaftsjahrAnfang = rwFibuWJ.m_Beginn,
                    WirtschaftsjahrEnde = rwFibuWJ.m_Ende,
                    OrgId = faktoren.OrgId,
                    OrgIdName = faktoren.OrgIdName,
                    MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer,
                    MandantGuid = addMandant?.MandantId ?? string.Empty,
                    Kontenrahmen = rwFibuWJ.m_Kontenrahmen.ToString(),
                    Versteuerung = rwFibuWJ.m_Istversteuerer.ToString(),
                    Exportdatum = DateTime.Now
                };
                // The key is OrgIdName, client number and the two short dates joined by a hyphen,
                // so its text depends on the current culture. Report_Bilanz builds WjId the same
                // way from the fiscal year's own bounds. OffenePostenDebitoren builds it from
                // JahrVon and JahrBis, so its keys match these only when those equal the year's
                // bounds.
                wirtschaftsjahre.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, faktoren.MandantNummer, rwFibuWJ.m_Beginn.ToShortDateString(), rwFibuWJ.m_Ende.ToShortDateString());
                // Each year is written before it is added to the list, so a failing write stops
                // the loop with earlier years already stored.
                wirtschaftsjahre.InsertOrUpdateWirtschaftsjahre(wirtschaftsjahre, faktoren);
                list.Add(wirtschaftsjahre);
            }
            return list;
        }
    }

    public partial class OffenePostenDebitoren
    {
        /// <summary>
        /// The open items of all customer accounts in the fiscal year that begins at JahrVon,
        /// written in one bulk insert; dates before 1900 stay at the 1899-12-30 default.
        /// </summary>
        public List<IDataItem> GetOffenePostenDebitoren(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> result = new List<IDataItem>();
            // A null client and a client without a Fibu project are handled alike: the empty list
            // is returned and nothing is written.
            if (addBOManager[faktoren.MandantNummer]?.GetFibuProject == null) return result;

            // A separate project object is attached to the client number; Report_Bilanz opens its
            // fiscal year the same way.
            AddFibuProjectImp projectFibu = new AddFibuProjectImp();
            projectFibu.AttachMandantenNr(faktoren.MandantNummer);
            // Only month and year of JahrVon are used to find the fiscal year; its day plays no
            // part.
            RwFibuWJ wj = projectFibu.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
            if (wj == null)
            {
                // A missing fiscal year is logged and ends the load with an empty result and no
                // insert.
                ErrorLogger.Log($"OffenePostenDebitoren: Zum Mandanten {faktoren.MandantNummer} wurde fuer das Wirtschaftsjahr ab {faktoren.JahrVon.ToShortDateString()} kein Wirtschaftsjahr gefunden.");
                return result;
            }

            RwDebitorkonten debitorKonten = wj.m_Debitorkonten;
            // The account list is walked cursor-style with GetFirst and GetNext until it yields
            // null.
            for (RwFibuKonto konto = debitorKonten.GetFirst; konto != null; konto = debitorKonten.GetNext)
            {
                // Each account gets a fresh search object, with the range flag set to 0 before
                // SearchBelegNr runs with the account number and the pattern "*".
                RwOPSuche opSuche = wj.CreateOPSuche;
                opSuche.m_AusgezifferterBereich = 0;
                opSuche.SearchBelegNr(konto.m_KontoNr, "*");
                // The results are read by index until the first null entry, so a null at index 0
                // means the account adds no rows.
                for (int index = 0; opSuche[index] != null; index++)
                {
                    RwOP rwOP = opSuche[index];
                    // Null texts become empty. In the posting text and the note, semicolons, CR
                    // and LF become spaces before truncation, so the 254 and 250 limits count the
                    // replaced text. ZAHLUNGSART stays null when the account has no personal
                    // account data.
                    OffenePostenDebitoren item = new OffenePostenDebitoren
                    {
                        Mandant = faktoren.MandantNummer,
                        KONTO = konto.m_KontoNr,
                        KURZBEZ = Statics.Truncate(konto.m_Kurzbezeichnung ?? string.Empty, 254),
                        BELEGNUMMER1 = rwOP.m_BelegNr,
                        BELEGNUMMER2 = rwOP.m_BelegNr2,
                        BUCHUNGSTEXT = Statics.Truncate((rwOP.m_Buchungstext ?? string.Empty).Replace(";", " ").Replace("\r", " ").Replace("\n", " "), 254),
                        GEGENKONTO = rwOP.m_Gegenkonto ?? string.Empty,
                        KOST1 = rwOP.m_Kost1,
                        KOST2 = rwOP.m_Kost2,
                        BETRAG = Convert.ToDouble(rwOP.m_Betrag),
                        MAHNSTUFE = rwOP.m_Mahnstufe,
                        MAHNSTATUS = rwOP.m_MahnStatus ?? string.Empty,
                        MAHNSPERRE = rwOP.m_IsMahnungGesperrt,
                        STEUERART = rwOP.m_Steuerart ?? string.Empty,
                        STEUERPROZENT = rwOP.m_SteuerProzentsatz,
                        WHRGID = rwOP.m_WaehrungsID,
                        WKURS = rwOP.m_WaehrungsKurs,
                        ZAHLSTATUS = rwOP.m_Zahlstatus,
                        ZAHLUNGSART = konto.m_pPersonenKontoData?.m_Zahlungsart,
                        VERMERK = Statics.Truncate((rwOP.m_Vermerk ?? string.Empty).Replace(";", " ").Replace("\r", " ").Replace("\n", " "), 250),
                        OrgIdName = faktoren.OrgIdName,
                        MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer,
                        WjId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}_{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}",
                        Wirtschaftsjahr = $"{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}",
                        WirtschaftsjahrAnfang = faktoren.JahrVon,
                        Exportdatum = DateTime.Now
                    };
                    // Combines the already truncated fields, e.g. account "10000" and short name
                    // "Alpha" give "10000 - Alpha".
                    item.Konto_KurzBez = $"{item.KONTO} - {item.KURZBEZ}";
                    // Any date with a year below 1900 is left unset, so the property keeps its
                    // default. Only BELEGDATUM is cut to its date part; the other dates keep their
                    // time.
                    if (rwOP.m_BelegDatum.Year >= 1900) item.BELEGDATUM = rwOP.m_BelegDatum.Date;
                    if (rwOP.m_NettoFaelligkeit.Year >= 1900) item.NETTODATUM = rwOP.m_NettoFaelligkeit;
                    // The first three entries of m_Mahnstufe_Date fill the three dunning dates,
                    // each under the same year guard.
                    if (rwOP.m_Mahnstufe_Date[0].Year >= 1900) item.MAHNDATUM0 = rwOP.m_Mahnstufe_Date[0];
                    if (rwOP.m_Mahnstufe_Date[1].Year >= 1900) item.MAHNDATUM1 = rwOP.m_Mahnstufe_Date[1];
                    if (rwOP.m_Mahnstufe_Date[2].Year >= 1900) item.MAHNDATUM2 = rwOP.m_Mahnstufe_Date[2];
                    if (rwOP.m_Auszifferungsdatum.Year >= 1900) item.Auszifferungsdatum = rwOP.m_Auszifferungsdatum;
                    result.Add(item);
                }
            }

            // The connection fields are Base64-decoded from faktoren. The whole list goes in one
            // call to the table OffenePostenDebitoren, and only when there is at least one row.
            if (result.Count > 0)
            {
                BulkInsert2 bulkInsert = new BulkInsert2 { server = Profile.Base64Decode(faktoren.SqlServer), database = Profile.Base64Decode(faktoren.SqlDbo), user = Profile.Base64Decode(faktoren.SqlUser), password = Profile.Base64Decode(faktoren.SqlPassword) };
                bulkInsert.BulkInsert_To_SqlDatabase(result, "OffenePostenDebitoren");
            }
            return result;
        }
    }

    public partial class Report_Bilanz
    {
        /// <summary>
        /// One row per general-ledger account of the fiscal year that begins at JahrVon: opening
        /// balance, debit and credit of the year and the closing balance, written to BilanzGuv.
        /// </summary>
        public List<IDataItem> Get_Bilanz(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Unlike OffenePostenDebitoren, there is no client or project check here, and a
            // missing fiscal year returns the empty list without a log entry.
            List<IDataItem> list = new List<IDataItem>();
            AddFibuProjectImp projectFibu = new AddFibuProjectImp();
            projectFibu.AttachMandantenNr(faktoren.MandantNummer);
            RwFibuWJ wj = projectFibu.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
            if (wj == null) return list;

            RwSachkonten sachkonten = wj.m_Sachkonten;
            for (RwFibuKonto konto = sachkonten.GetFirst; konto != null; konto = sachkonten.GetNext)
            {
                // Account numbers that do not parse as int are skipped. "1200A" is dropped; "0480"
                // becomes 480, while KontoMatchcode keeps the original text "0480".
                if (!int.TryParse(konto.m_KontoNr, out int kontoNr)) continue;
                // All four amounts are read at index 14 and rounded to two places. Math.Round
                // rounds halves to even, so 2.345 becomes 2.34. Saldo and ReportValue come from
                // the same value, once as decimal and once as double.
                Report_Bilanz zeile = new Report_Bilanz
                {
                    Mandant = faktoren.MandantNummer,
                    Kontenrahmen = wj.m_Kontenrahmen.ToString(),
                    Versteuerung = wj.m_Istversteuerer.ToString(),
                    Konto = kontoNr,
                    KontoBezeichnung = konto.m_Name,
                    KontoMatchcode = konto.m_KontoNr + " - " + konto.m_Name,
                    Bezeichnung = konto.m_Name,
                    AB = Math.Round(Convert.ToDecimal(konto.get_m_AB(14)), 2),
                    Soll = Math.Round(Convert.ToDecimal(konto.get_m_SaldoSoll(14)), 2),
                    Haben = Math.Round(Convert.ToDecimal(konto.get_m_SaldoHaben(14)), 2),
                    Saldo = Math.Round(Convert.ToDecimal(konto[14]), 2),
                    ReportValue = Math.Round(Convert.ToDouble(konto[14]), 2),
                    OrgId = faktoren.OrgId,
                    OrgIdName = faktoren.OrgIdName,
                    MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer,
                    WjId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}_{wj.m_Beginn.ToShortDateString()}-{wj.m_Ende.ToShortDateString()}",
                    Wirtschaftsjahr = $"{wj.m_Beginn.ToShortDateString()}-{wj.m_Ende.ToShortDateString()}",
                    WirtschaftsjahrAnfang = wj.m_Beginn,
                    WirtschaftsjahrEnde = wj.m_Ende,
                    Exportdatum = DateTime.Now
                };
                list.Add(zeile);
            }

            if (list.Count > 0)
            {
                BulkInsert2 bulkInsert = new BulkInsert2 { server = Profile.Base64Decode(faktoren.SqlServer), database = Profile.Base64Decode(faktoren.SqlDbo), user = Profile.Base64Decode(faktoren.SqlUser), password = Profile.Base64Decode(faktoren.SqlPassword) };
                // Written as one batch to the table BilanzGuv, not to a table named after the
                // class.
                bulkInsert.BulkInsert_To_SqlDatabase(list, "BilanzGuv");
            }
            return list;
        }
    }

    public partial class StammPersonal
    {
        /// <summary>
        /// One row per employee: the personnel version valid at the end of the youngest payroll
        /// year, its fields copied by name onto the columns of the same name.
        /// </summary>
        public List<IDataItem> GetPersonalStamm(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> list = new List<IDataItem>();
            // The payroll object is attached to the client number before Personal is read.
            Lohn lohn = new Lohn();
            lohn.AttachMandantenNr(faktoren.MandantNummer);
            // All employees are looked up on the first of December of Lohn_JuengstesJahr.
            DateTime stichtag = new DateTime(faktoren.Lohn_JuengstesJahr, 12, 1);
            foreach (IPersonal personal in lohn.Personal)
            {
                // A null employee or a null version for that date skips the employee, so only
                // employees with a version on the key date produce a row.
                IPersonalVersion version = personal?[stichtag, 0];
                if (version == null) continue;
                StammPersonal zeile = new StammPersonal();
                // The copy runs first, so the assignments below override any field of the same
                // name it filled, such as Mandant or OrgId.
                LohnFelderKopie.Kopiere(version, zeile);
                zeile.Mandant = faktoren.MandantNummer;
                zeile.PersNummer = personal.Nummer;
                zeile.OrgId = faktoren.OrgId;
                zeile.OrgIdName = faktoren.OrgIdName;
                zeile.MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
                zeile.PersId = string.Format("{0}_{1}_{2}", faktoren.OrgIdName, faktoren.MandantNummer, personal.Nummer);
                // DLS_Pers_Version is not assigned here, so DlsId depends on Kopiere having filled
                // it from the version field of that name; otherwise the id ends with the
                // property's default.
                zeile.DlsId = $"{zeile.PersId}_{zeile.DLS_Pers_Version}";
                zeile.Exportdatum = DateTime.Now;
                list.Add(zeile);
            }

            if (list.Count > 0)
            {
                BulkInsert2 bulkInsert = new BulkInsert2 { server = Profile.Base64Decode(faktoren.SqlServer), database = Profile.Base64Decode(faktoren.SqlDbo), user = Profile.Base64Decode(faktoren.SqlUser), password = Profile.Base64Decode(faktoren.SqlPassword) };
                // The rows go to the table StammPersonal in one call, only when at least one
                // employee had a version.
                bulkInsert.BulkInsert_To_SqlDatabase(list, "StammPersonal");
            }
            return list;
        }
    }

    public partial class LohnKonten
    {
        /// <summary>
        /// One row per employee and month of the payroll years (youngest year and
        /// Lohn_AnzahlVorjahre before it) that has a personnel version, its fields copied by name.
        /// </summary>
        public List<IDataItem> Get_PersonalStamm_Lohnkonto(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> list = new List<IDataItem>();
            Lohn lohn = new Lohn();
            lohn.AttachMandantenNr(faktoren.MandantNummer);
            // The loop is inclusive, so Lohn_AnzahlVorjahre 2 reads the youngest year and the two
            // before it, 0 reads the youngest year alone, and a negative value reads none.
            for (int p = 0; p <= faktoren.Lohn_AnzahlVorjahre; p++)
            {
                int jahr = faktoren.Lohn_JuengstesJahr - p;
                // Personal is enumerated again for every year, giving at most employees × 12 ×
                // years rows.
                foreach (IPersonal personal in lohn.Personal)
                {
                    for (int monat = 1; monat <= 12; monat++)
                    {
                        // Each month is looked up on its first day, and months without a version
                        // are skipped.
                        IPersonalVersion version = personal?[new DateTime(jahr, monat, 1), 0];
                        if (version == null) continue;
                        LohnKonten zeile = new LohnKonten();
                        // The copy runs before the explicit fields, so those win over copied
                        // fields of the same name.
                        LohnFelderKopie.Kopiere(version, zeile);
                        zeile.Mandant = faktoren.MandantNummer;
                        zeile.PersNummer = personal.Nummer;
                        // AbrMonat is the same first-of-month date used for the lookup.
                        zeile.AbrMonat = new DateTime(jahr, monat, 1);
                        zeile.OrgId = faktoren.OrgId;
                        zeile.OrgIdName = faktoren.OrgIdName;
                        zeile.MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
                        zeile.PersId = string.Format("{0}_{1}_{2}", faktoren.OrgIdName, faktoren.MandantNummer, personal.Nummer);
                        zeile.Exportdatum = DateTime.Now;
                        list.Add(zeile);
                    }
                }
            }

            if (list.Count > 0)
            {
                BulkInsert2 bulkInsert = new BulkInsert2 { server = Profile.Base64Decode(faktoren.SqlServer), database = Profile.Base64Decode(faktoren.SqlDbo), user = Profile.Base64Decode(faktoren.SqlUser), password = Profile.Base64Decode(faktoren.SqlPassword) };
                // All years and months go to the table LohnKonten in one call.
                bulkInsert.BulkInsert_To_SqlDatabase(list, "LohnKonten");
            }
            return list;
        }
    }

    /// <summary>
    /// Copies the fields of a payroll object, read by name through its indexer, onto the
    /// writable properties of the same name; values that do not convert are left out.
    /// </summary>
    internal static class LohnFelderKopie
    {
        internal static void Kopiere(LohnFelder quelle, object ziel)
        {
            // Uses the public instance properties of the runtime type of ziel, so the one helper
            // serves both StammPersonal and LohnKonten.
            foreach (PropertyInfo eigenschaft in ziel.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                // GetSetMethod(true) also returns non-public setters, so a property with a private
                // setter is still written. Properties with no setter and indexers are skipped.
                if (eigenschaft.GetSetMethod(true) == null || eigenschaft.GetIndexParameters().Length > 0) continue;
                // Every remaining property name is looked up in the source, so a column is filled
                // only when its name matches a field name.
                object wert = quelle[eigenschaft.Name];
                // Null and DBNull leave the target's current value in place.
                if (wert == null || wert is DBNull) continue;
                // Nullable types are unwrapped, so an int? property converts to int and SetValue
                // stores that as int?.
                Type typ = Nullable.GetUnderlyingType(eigenschaft.PropertyType) ?? eigenschaft.PropertyType;
                try
                {
                    // Strings go through Convert.ToString and everything else through ChangeType,
                    // e.g. "12" to an int property gives 12. A failed conversion or setter is
                    // swallowed, so that property keeps its value and copying goes on with the
                    // next one.
                    eigenschaft.SetValue(ziel, typ == typeof(string) ? Convert.ToString(wert) : Convert.ChangeType(wert, typ), null);
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
