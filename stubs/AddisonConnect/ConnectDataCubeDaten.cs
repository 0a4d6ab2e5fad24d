// Stand-in data for the Addison.Connect.* types: filled from the ADDISON stand-in's data file
// (stubs/Addison, Addison.Stub.AddisonDaten), so the DataCube reads the same clients, fiscal
// years, accounts, postings, open items, cost centres and staff as the other programs.
// Re-read whenever AddisonDaten hands out a new data set (its file changed).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.Json;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using Addison.Connect.AKost;
using Addison.Connect.ALohn;
using Addison.Stub;

namespace Addison.Connect
{
    internal static class ConnectDaten
    {
        private static readonly object Sperre = new object();
        private static DatenDatei _stand;

        /// <summary>The users of the data file (name, password).</summary>
        internal static List<Benutzer> Benutzer { get; private set; } = new List<Benutzer>();

        internal static void Aktualisieren()
        {
            lock (Sperre)
            {
                DatenDatei daten = AddisonDaten.Laden();
                if (ReferenceEquals(daten, _stand)) return;
                _stand = daten;
                Benutzer = daten.Benutzer ?? new List<Benutzer>();
                AddBOManager.Mandanten.Clear();
                AddFibuProjectImp.Wirtschaftsjahre.Clear();
                Lohn.PersonalJeMandant.Clear();
                Lohn.LohnartenJeMandant.Clear();
                Lohn.KrankenkassenJeMandant.Clear();
                AddControllingProject.KostkreiseJeMandant.Clear();
                foreach (MandantDaten m in daten.Mandanten ?? new List<MandantDaten>())
                {
                    AddBOManager.Mandanten.Add(Mandant(m));
                    if (m.Fibu != null) AddFibuProjectImp.Wirtschaftsjahre[m.Nummer] = m.Fibu.Wirtschaftsjahre.Select(Wirtschaftsjahr).ToList();
                    if (m.Lohn != null) Lohn.PersonalJeMandant[m.Nummer] = m.Lohn.Personal.Select(Personal).ToList();
                    if (m.Lohn != null) Lohn.LohnartenJeMandant[m.Nummer] = m.Lohn.Lohnarten.Select(l => new ILohnart
                    {
                        Nummer = l.Nummer, Bezeichnung = l.Bezeichnung ?? string.Empty, Plan = l.Plan, Kostenart = l.Kostenart, Sachkonto = l.Sachkonto,
                        AbrufBetrag = l.AbrufBetrag, AbrufKostenart = l.AbrufKostenart, AbrufKostenstelle = l.AbrufKostenstelle, AbrufKostentraeger = l.AbrufKostentraeger,
                        AbrufLohnsatz = l.AbrufLohnsatz, AbrufProzent = l.AbrufProzent, AbrufStunden = l.AbrufStunden, AbrufTage = l.AbrufTage
                    }).ToList();
                    if (m.Lohn != null) Lohn.KrankenkassenJeMandant[m.Nummer] = m.Lohn.Krankenkassen.Select(Krankenkasse).ToList();
                    AddControllingProject.KostkreiseJeMandant[m.Nummer] = new List<AddKostkreis> { Kostkreis(m.Kostenstellen), Kostkreis(m.Kostentraeger) };
                }
            }
        }

        private static IAddMandant Mandant(MandantDaten m)
        {
            return new IAddMandant
            {
                m_MandantenNr = m.Nummer,
                m_Name = m.Name ?? string.Empty,
                m_Name2 = m.Name2 ?? string.Empty,
                m_Kurzname = m.Kurzname ?? string.Empty,
                m_IsAktiv = m.IsAktiv,
                MandantId = m.Nummer.ToString(CultureInfo.InvariantCulture),
                IsTypPrivat = m.IsTypPrivat,
                IsTypFirma = m.IsTypPrivat == 0 ? 1 : 0,
                m_Steuernummer = m.Steuernummer ?? string.Empty,
                m_Unternehmensgegenstand = m.Unternehmensgegenstand ?? string.Empty,
                m_pFirmenMandant = Adresse(m.Firma, m.Name),
                m_pPrivatMandant = Adresse(m.Privat, m.Name),
                m_pFinanzamt = new AddAdresse { m_FAnr = m.Finanzamt?.FAnr ?? string.Empty, m_Kurzname = m.Finanzamt?.Kurzname ?? string.Empty }
            };
        }

        private static AddAdresse Adresse(PartnerDaten p, string name)
        {
            p = p ?? new PartnerDaten();
            return new AddAdresse
            {
                m_Name1 = name ?? string.Empty, m_Name2 = p.Name2 ?? string.Empty, m_Strasse = p.Strasse ?? string.Empty,
                m_PLZ = p.PLZ ?? string.Empty, m_Ort = p.Ort ?? string.Empty, m_Staat = p.Staat ?? string.Empty,
                m_Email = p.Email ?? string.Empty, m_URL = p.URL ?? string.Empty, m_Tel1 = p.Tel1 ?? string.Empty,
                m_Tel2 = p.Tel2 ?? string.Empty, m_Mobil = p.Mobil ?? string.Empty, m_Fax = p.Fax ?? string.Empty,
                m_Postfach = p.Postfach ?? string.Empty, m_PLZPostfach = p.PLZPostfach ?? string.Empty, m_PLZGrossempf = p.PLZGrossempf ?? string.Empty
            };
        }

        private static RwFibuWJ Wirtschaftsjahr(WirtschaftsjahrDaten w)
        {
            RwFibuWJ wj = new RwFibuWJ { m_Beginn = w.Beginn, m_Ende = w.Ende, m_Kontenrahmen = w.Kontenrahmen, m_Hauswaehrung = w.Hauswaehrung, m_Istversteuerer = w.Istversteuerer };
            wj.Sachkonten.AddRange(w.Sachkonten.Select(Konto));
            wj.Debitoren.AddRange(w.Debitoren.Select(Konto));
            wj.Kreditoren.AddRange(w.Kreditoren.Select(Konto));
            Dictionary<string, RwFibuKonto> konten = new Dictionary<string, RwFibuKonto>();
            foreach (RwFibuKonto k in wj.Sachkonten.Concat(wj.Debitoren).Concat(wj.Kreditoren)) konten[k.m_KontoNr] = k;
            foreach (BuchungDaten b in w.Buchungen)
            {
                // the sheet of the account shows the posting, the sheet of the contra account mirrors it
                if (b.Konto != null && konten.TryGetValue(b.Konto, out RwFibuKonto konto)) konto.Buchungen.Add(Buchung(b, b.Konto, b.Gegenkonto, b.Betrag));
                if (b.Gegenkonto != null && konten.TryGetValue(b.Gegenkonto, out RwFibuKonto gegen)) gegen.Buchungen.Add(Buchung(b, b.Gegenkonto, b.Konto, -b.Betrag));
            }
            wj.OffenePosten.AddRange(w.OffenePosten.Select(OffenerPosten));
            wj.Steuerschluessel.AddRange(w.Steuerschluessel.Select(t => new RwSteuerSl
            {
                m_Nummer = t.Nummer, m_Bezeichnung = t.Bezeichnung ?? string.Empty, m_SteuerartText = t.SteuerartText ?? string.Empty,
                m_ProzentSatz = t.ProzentSatz, m_RechenformelBrutto = t.RechenformelBrutto, m_AusbuchungsKonto = t.AusbuchungsKonto ?? string.Empty,
                m_ErwerbsteuerKonto = t.ErwerbsteuerKonto ?? string.Empty, m_NichtFaelligeUStKonto = t.NichtFaelligeUStKonto ?? string.Empty,
                m_SkontoKonto = t.SkontoKonto ?? string.Empty, m_SteuerKonto = t.SteuerKonto ?? string.Empty, m_UStVAKezi = t.UStVAKezi, m_UStJEKezi = t.UStJEKezi
            }));
            wj.Zahlungskonditionen.AddRange(w.Zahlungskonditionen.Select(z => new RwZahlungsSl
            {
                m_Nummer = z.Nummer, m_Bezeichnung = z.Bezeichnung ?? string.Empty, m_NettoTage = z.NettoTage,
                m_SkontoProzent1 = z.SkontoProzent1, m_SkontoProzent2 = z.SkontoProzent2, m_SkontoProzent3 = z.SkontoProzent3,
                m_SkontoTage1 = z.SkontoTage1, m_SkontoTage2 = z.SkontoTage2, m_SkontoTage3 = z.SkontoTage3, m_SkontoBeiFixNetto = z.SkontoBeiFixNetto
            }));
            return wj;
        }

        private static RwFibuKonto Konto(KontoDaten k)
        {
            RwFibuKonto konto = new RwFibuKonto
            {
                m_KontoNr = k.KontoNr ?? string.Empty, m_Name = k.Name ?? string.Empty, m_Kurzbezeichnung = k.Kurzbezeichnung ?? string.Empty,
                m_Kontenart = k.Kontenart ?? string.Empty, m_Hinweis = k.Hinweis ?? string.Empty, m_Gesperrt = k.Gesperrt,
                m_Kost1EingabePflicht = k.Kost1EingabePflicht, m_Kost2EingabePflicht = k.Kost2EingabePflicht,
                m_Kreditlimit = (decimal)k.Kreditlimit, m_KreditlimitVersichert = (decimal)k.KreditlimitVersichert,
                m_VersicherungsNr = k.VersicherungsNr ?? string.Empty, m_NameVersicherer = k.NameVersicherer ?? string.Empty,
                m_VerbandsNr = k.VerbandsNr ?? string.Empty, m_Verband = k.Verband ?? string.Empty, m_MitgliedsNr = k.MitgliedsNr ?? string.Empty,
                SteuerSL = k.SteuerSL.OrderBy(s => s.Ab).Select(s => s.Schluessel).LastOrDefault() ?? string.Empty,
                AB = k.Salden.Sum(s => s.AB)
            };
            foreach (SaldoDaten s in k.Salden)
            {
                for (int p = 1; p <= 14; p++)
                {
                    konto.Soll[p] += AddisonDaten.Wert(s.Soll, p - 1);
                    konto.Haben[p] += AddisonDaten.Wert(s.Haben, p - 1);
                }
            }
            for (int p = 1; p <= 12; p++) konto.Plan[p] = AddisonDaten.Wert(k.Planzahlen, p - 1);
            foreach (UnterkontoDaten u in k.Unterkonten)
            {
                RwUnterkonto unterkonto = new RwUnterkonto { m_Nummer = u.Nummer ?? string.Empty, m_Bezeichnung = u.Bezeichnung ?? string.Empty };
                for (int p = 1; p <= 12; p++) unterkonto.Salden[p] = u.AB + AddisonDaten.Summe(u.Soll, p) - AddisonDaten.Summe(u.Haben, p);
                konto.Unterkonten.Add(unterkonto);
            }
            PartnerDaten gp = k.GP ?? new PartnerDaten();
            konto.Geschaeftspartner = new IAddGeschaeftspartner
            {
                m_Name2 = gp.Name2 ?? string.Empty, m_Name3 = gp.Name3 ?? string.Empty, m_Anrede = gp.Anrede ?? string.Empty,
                m_Briefanrede = gp.Briefanrede ?? string.Empty, m_Grussformel = gp.Grussformel ?? string.Empty, m_Staat = gp.Staat ?? string.Empty,
                m_PLZPostfach = gp.PLZPostfach ?? string.Empty, m_PLZGrossempf = gp.PLZGrossempf ?? string.Empty, m_Postfach = gp.Postfach ?? string.Empty
            };
            PersonenKontoDaten pk = k.Personenkonto ?? new PersonenKontoDaten();
            RwPersKontoData daten = new RwPersKontoData
            {
                m_Ansprechpartner = pk.Ansprechpartner ?? string.Empty, m_Strasse = pk.Strasse ?? string.Empty, m_PLZ = pk.PLZ ?? string.Empty,
                m_Ort = pk.Ort ?? string.Empty, m_Autotelefon = pk.Autotelefon ?? string.Empty, m_Fax = pk.Fax ?? string.Empty, m_DFUE = pk.DFUE ?? string.Empty,
                m_Email = pk.Email ?? string.Empty, m_Webadresse = pk.Webadresse ?? string.Empty, m_USTID = pk.USTID ?? string.Empty,
                m_Steuernummer = pk.Steuernummer ?? string.Empty, m_Branche = pk.Branche ?? string.Empty, m_Kundennummer = pk.Kundennummer ?? string.Empty,
                m_BuchungstextVorschlag = pk.BuchungstextVorschlag ?? string.Empty, m_VerdichtungsKontp = pk.VerdichtungsKonto ?? string.Empty,
                m_Zahlungsart = pk.Zahlungsart ?? string.Empty, m_KontoMahnen = pk.KontoMahnen, m_MischKonto = pk.MischKonto,
                m_DiversesKonto = pk.DiversesKonto, m_Sprachschluessel = pk.Sprachschluessel, m_Steuerschluessel = pk.Steuerschluessel ?? string.Empty,
                m_Kontierungshilfe = pk.Kontierungshilfe ?? string.Empty,
                m_FreiesFeld1 = AddisonDaten.Wert(pk.FreieFelder, 0) ?? string.Empty, m_FreiesFeld2 = AddisonDaten.Wert(pk.FreieFelder, 1) ?? string.Empty,
                m_FreiesFeld3 = AddisonDaten.Wert(pk.FreieFelder, 2) ?? string.Empty, m_FreiesFeld4 = AddisonDaten.Wert(pk.FreieFelder, 3) ?? string.Empty,
                m_FreiesFeld5 = AddisonDaten.Wert(pk.FreieFelder, 4) ?? string.Empty
            };
            for (int i = 1; i <= 6; i++)
            {
                daten.Telefon[i] = AddisonDaten.Wert(pk.Telefon, i - 1);
                daten.Bankname[i] = AddisonDaten.Wert(pk.Bankname, i - 1);
                daten.IBAN[i] = AddisonDaten.Wert(pk.IBAN, i - 1);
                daten.SWIFT[i] = AddisonDaten.Wert(pk.SWIFT, i - 1);
                daten.Sortierschluessel[i] = AddisonDaten.Wert(pk.Sortierschluessel, i - 1);
            }
            konto.m_pPersonenKontoData = daten;
            return konto;
        }

        private static RwKontenblatt Buchung(BuchungDaten b, string konto, string gegenkonto, double betrag)
        {
            DateTime buchungsDatum = AddisonDaten.Datum(b.BuchungsDatum);
            RwKontenblatt zeile = new RwKontenblatt
            {
                m_Konto = konto ?? string.Empty, m_Gegenkonto = gegenkonto ?? string.Empty, m_Buchungskreis = b.Buchungskreis,
                m_Buchungsschluessel = b.Buchungsschluessel ?? string.Empty, m_BelegDatum = AddisonDaten.Datum(b.BelegDatum),
                m_BuchungsDatum = buchungsDatum, m_BelegNr = b.BelegNr ?? string.Empty, m_BelegNr2 = b.BelegNr2 ?? string.Empty,
                m_Steuerschluessel = b.Steuerschluessel ?? string.Empty, m_Betrag = betrag, m_Buchungstext = b.Buchungstext ?? string.Empty,
                m_Kost1 = b.Kost1 ?? string.Empty, m_Kost2 = b.Kost2 ?? string.Empty, m_Menge = (decimal)b.Menge,
                m_Erfassungsdatum = AddisonDaten.Datum(b.Erfassungsdatum), m_ErfasstVon = b.ErfasstVon ?? string.Empty,
                m_GeaendertAm = AddisonDaten.Datum(b.GeaendertAm), m_GeaendertVon = b.GeaendertVon ?? string.Empty,
                m_13bFallart = b.Fallart13b.ToString(CultureInfo.InvariantCulture), m_JournalSeite = b.JournalSeite,
                m_KostLeistungsDatum = AddisonDaten.Datum(b.KostLeistungsDatum), m_WaehrungID = b.WaehrungID.ToString(CultureInfo.InvariantCulture),
                m_WaehrungKuerzel = b.WaehrungKuerzel ?? string.Empty, m_Kurs = b.Kurs, m_TransaktionsBetrag = (decimal)b.TransaktionsBetrag,
                m_VersteuerungsZeitraum = AddisonDaten.Datum(b.VersteuerungsZeitraum), m_LeistungsDatum = AddisonDaten.Datum(b.LeistungsDatum),
                m_BelegLink = b.BelegLink ?? string.Empty, BuchungsId = b.BuchungsId.ToString(CultureInfo.InvariantCulture),
                m_Buchungsjahr = buchungsDatum.Year, m_Buchungsmonat = b.Periode > 0 ? b.Periode : buchungsDatum.Month
            };
            for (int i = 1; i <= 20; i++) zeile.FreieFelder[i] = AddisonDaten.Wert(b.FreieFelder, i - 1);
            return zeile;
        }

        private static RwOP OffenerPosten(OPDaten o)
        {
            RwOP op = new RwOP
            {
                m_Konto = o.Konto ?? string.Empty, Ausgeziffert = o.Auszifferungsdatum != null, m_Auszifferungsdatum = AddisonDaten.Datum(o.Auszifferungsdatum),
                m_BelegNr = o.BelegNr ?? string.Empty, m_BelegNr2 = o.BelegNr2 ?? string.Empty, m_BelegDatum = AddisonDaten.Datum(o.BelegDatum),
                m_NettoFaelligkeit = AddisonDaten.Datum(o.NettoFaelligkeit), m_Buchungstext = o.Buchungstext ?? string.Empty,
                m_Gegenkonto = o.Gegenkonto ?? string.Empty, m_Kost1 = o.Kost1 ?? string.Empty, m_Kost2 = o.Kost2 ?? string.Empty,
                m_Betrag = o.Betrag, m_Mahnstufe = o.Mahnstufe, m_MahnStatus = o.MahnStatus.ToString(CultureInfo.InvariantCulture),
                m_IsMahnungGesperrt = o.IsMahnungGesperrt, m_Steuerart = o.Steuerart.ToString(CultureInfo.InvariantCulture),
                m_SteuerProzentsatz = o.SteuerProzentsatz, m_WaehrungsID = o.WaehrungsID, m_WaehrungsKurs = (decimal)o.WaehrungsKurs,
                m_Zahlstatus = o.Zahlstatus.ToString(CultureInfo.InvariantCulture), m_Vermerk = o.Vermerk ?? string.Empty
            };
            for (int i = 0; i < 3; i++) op.m_Mahnstufe_Date[i] = i < o.Mahndaten.Count ? o.Mahndaten[i] : AddisonDaten.Leerdatum;
            return op;
        }

        private static Personal Personal(PersonalDaten p)
        {
            Personal personal = new Personal { Nummer = p.Nummer };
            foreach (PersonalVersionDaten v in p.Versionen)
            {
                IPersonalVersion version = new IPersonalVersion { GueltigAb = v.Ab };
                foreach (KeyValuePair<string, JsonElement> feld in v.Felder) version.Felder[feld.Key] = Wert(feld.Value);
                personal.Versionen.Add(version);
            }
            foreach (LohnbewegungDaten b in p.Bewegungen)
            {
                Lohnbewegung bewegung = new Lohnbewegung
                {
                    Monat = new DateTime(b.Monat.Year, b.Monat.Month, 1), Betrag = b.Betrag, Tage = b.Tage, Stunden = b.Stunden, Prozentsatz = b.Prozentsatz,
                    Lohnsatz = b.Lohnsatz, Kostenstelle = (uint)b.Kostenstelle, Kostentraeger = (uint)b.Kostentraeger, Tag = b.Tag, Version = b.Version
                };
                // whole numbers as int, as the host hands out its number fields
                foreach (KeyValuePair<string, JsonElement> feld in b.Felder)
                    bewegung.Felder[feld.Key] = feld.Value.ValueKind == JsonValueKind.Number && feld.Value.TryGetInt32(out int ganz) ? ganz : Wert(feld.Value);
                personal.Bewegungen.Add(bewegung);
            }
            return personal;
        }

        private static IKrankenkasse Krankenkasse(Dictionary<string, JsonElement> felder)
        {
            IKrankenkasse kasse = new IKrankenkasse();
            foreach (KeyValuePair<string, JsonElement> feld in felder) kasse.Felder[feld.Key] = Wert(feld.Value);
            return kasse;
        }

        /// <summary>Numbers as double, "yyyy-MM-dd" texts as dates, other texts as they are.</summary>
        private static object Wert(JsonElement wert)
        {
            switch (wert.ValueKind)
            {
                case JsonValueKind.Number: return wert.GetDouble();
                case JsonValueKind.String:
                    string text = wert.GetString();
                    return DateTime.TryParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime datum) ? (object)datum : text;
                case JsonValueKind.True: return 1;
                case JsonValueKind.False: return 0;
                default: return null;
            }
        }

        private static AddKostkreis Kostkreis(List<KostenstelleDaten> liste)
        {
            AddKostkreis kostkreis = new AddKostkreis();
            foreach (KostenstelleDaten k in liste ?? new List<KostenstelleDaten>())
            {
                kostkreis.Kostenstellen.Add(new AddKostenstelle
                {
                    Nummer = k.Nummer, Bezeichnung = k.Bezeichnung ?? string.Empty, KurzBezeichnung = k.KurzBezeichnung ?? string.Empty,
                    Verantwortlicher = k.Verantwortlicher ?? string.Empty, Startdatum = AddisonDaten.Datum(k.Startdatum),
                    Leitkostenstelle = k.Leitkostenstelle, Bereich = int.TryParse(k.Bereich, out int bereich) ? bereich : 0
                });
            }
            return kostkreis;
        }
    }
}
