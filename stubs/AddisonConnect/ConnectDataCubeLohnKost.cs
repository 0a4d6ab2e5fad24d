// Stand-in for the ADDISON host's COM libraries AddisonLohn (Addison.Connect.ALohn) and AKOSTLib
// (Addison.Connect.AKost) as far as the DataCube loaders (DataCube.ZalvoVo) call them: payroll
// staff with their versions and movements, wage types, health insurers and processing status; cost
// circles with their cost centres and the cost-posting export file. Staff and cost centres come
// from the ADDISON stand-in's data file (ConnectDataCubeDaten.cs).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Addison.Connect.ALohn
{
    /// <summary>Payroll of one client.</summary>
    public class Lohn
    {
        public static Dictionary<int, List<Personal>> PersonalJeMandant { get; } = new Dictionary<int, List<Personal>>();
        public static Dictionary<int, List<ILohnart>> LohnartenJeMandant { get; } = new Dictionary<int, List<ILohnart>>();
        public static Dictionary<int, List<IKrankenkasse>> KrankenkassenJeMandant { get; } = new Dictionary<int, List<IKrankenkasse>>();
        /// <summary>Processing status per client, month (first day) and status kind.</summary>
        public static Dictionary<Tuple<int, DateTime, int>, int> Status { get; } = new Dictionary<Tuple<int, DateTime, int>, int>();

        public int MandantenNr { get; private set; }
        public DateTime Monat { get; private set; }

        public void AttachMandantenNr(int mandantenNr) { Addison.Connect.ConnectDaten.Aktualisieren(); MandantenNr = mandantenNr; }
        /// <summary>Month as "1.M.yyyy".</summary>
        public void SelectMonat(string monat) { DateTime tag = DateTime.Parse(monat, System.Globalization.CultureInfo.GetCultureInfo("de-DE")); Monat = new DateTime(tag.Year, tag.Month, 1); }

        public int GetBearbeitungsstatus(int art) => Status.TryGetValue(Tuple.Create(MandantenNr, Monat, art), out int wert) ? wert : 0;

        public IEnumerable<IPersonal> Personal => Liste(PersonalJeMandant).Cast<IPersonal>();
        public IEnumerable<ILohnart> Lohnarten => Liste(LohnartenJeMandant);
        public IEnumerable<IKrankenkasse> Krankenkassen => Liste(KrankenkassenJeMandant);

        private List<T> Liste<T>(Dictionary<int, List<T>> je) => je.TryGetValue(MandantenNr, out List<T> liste) ? liste : new List<T>();
    }

    /// <summary>Field values read by name through a string indexer, as the host's objects do.</summary>
    public class LohnFelder
    {
        public Dictionary<string, object> Felder { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public dynamic this[string feld] => Felder.TryGetValue(feld, out object wert) ? wert : null;
    }

    public partial interface IPersonal
    {
        long Nummer { get; }
        IPersonalVersion this[DateTime stichtag, int art] { get; }
    }

    /// <summary>One employee with the versions of the master data and the movements per month.</summary>
    public partial class Personal : IPersonal
    {
        public long Nummer { get; set; }
        public List<IPersonalVersion> Versionen { get; } = new List<IPersonalVersion>();
        public List<Lohnbewegung> Bewegungen { get; } = new List<Lohnbewegung>();

        /// <summary>The version valid on the date: the latest with GueltigAb on or before it.</summary>
        public IPersonalVersion this[DateTime stichtag, int art] => Versionen.Where(v => v.GueltigAb <= stichtag).OrderBy(v => v.GueltigAb).LastOrDefault();
    }

    public class IPersonalVersion : LohnFelder
    {
        public DateTime GueltigAb { get; set; }
    }

    /// <summary>The movements of one employee in one month.</summary>
    public class Lohnbewegungen
    {
        private List<Lohnbewegung> _auswahl = new List<Lohnbewegung>();

        public void SelectPers(Personal personal, DateTime monat)
        {
            _auswahl = personal == null ? new List<Lohnbewegung>() : personal.Bewegungen.Where(b => b.Monat.Year == monat.Year && b.Monat.Month == monat.Month).ToList();
        }

        public int Count => _auswahl.Count;
        public Lohnbewegung this[int index] => _auswahl[index];
    }

    public class Lohnbewegung : LohnFelder
    {
        public DateTime Monat { get; set; }
        public double Betrag { get; set; }
        public double Tage { get; set; }
        public double Stunden { get; set; }
        public double Prozentsatz { get; set; }
        public double Lohnsatz { get; set; }
        public uint Kostenstelle { get; set; }
        public uint Kostentraeger { get; set; }
        public int Tag { get; set; }
        public int Version { get; set; }
    }

    public class ILohnart
    {
        public int Nummer { get; set; }
        public string Bezeichnung { get; set; } = string.Empty;
        public int Plan { get; set; }
        public int Kostenart { get; set; }
        public int Sachkonto { get; set; }
        public int AbrufBetrag { get; set; }
        public int AbrufKostenart { get; set; }
        public int AbrufKostenstelle { get; set; }
        public int AbrufKostentraeger { get; set; }
        public int AbrufLohnsatz { get; set; }
        public int AbrufProzent { get; set; }
        public int AbrufStunden { get; set; }
        public int AbrufTage { get; set; }
    }

    public class IKrankenkasse : LohnFelder
    {
    }
}

namespace Addison.Connect.AKost
{
    /// <summary>Controlling project of one client: its cost circles (0 = Kost1, 1 = Kost2).</summary>
    public class AddControllingProject
    {
        public static Dictionary<int, List<AddKostkreis>> KostkreiseJeMandant { get; } = new Dictionary<int, List<AddKostkreis>>();

        public int MandantenNr { get; private set; }
        public void AttachMandantenNr(int mandantenNr) { Addison.Connect.ConnectDaten.Aktualisieren(); MandantenNr = mandantenNr; }

        public AddKostkreis this[int index] => KostkreiseJeMandant.TryGetValue(MandantenNr, out List<AddKostkreis> liste) && index >= 0 && index < liste.Count ? liste[index] : null;
    }

    public class AddKostkreis
    {
        public List<AddKostenstelle> Kostenstellen { get; } = new List<AddKostenstelle>();
        public IAddKostenstellenVerwaltung KostenstellenVerwaltung => new IAddKostenstellenVerwaltung(Kostenstellen);
    }

    public class IAddKostenstellenVerwaltung
    {
        private readonly List<AddKostenstelle> _liste;
        public IAddKostenstellenVerwaltung(List<AddKostenstelle> liste) { _liste = liste; }
        public int Count => _liste.Count;
        public AddKostenstelle this[int index] => _liste[index];
    }

    public class AddKostenstelle
    {
        public int Nummer { get; set; }
        public string Bezeichnung { get; set; } = string.Empty;
        public string KurzBezeichnung { get; set; } = string.Empty;
        public int Bereich { get; set; }
        public string Notiz { get; set; } = string.Empty;
        public string Verantwortlicher { get; set; } = string.Empty;
        public int Leitkostenstelle { get; set; }
        public int Vortrag { get; set; }
        public DateTime Startdatum { get; set; }
        public DateTime AbgerechnetAm { get; set; }

        /// <summary>1 when the cost centre has been settled; the date comes back in abgerechnetAm.</summary>
        public int GetAbgerechnet(out DateTime abgerechnetAm)
        {
            abgerechnetAm = AbgerechnetAm;
            return AbgerechnetAm.Year > 1900 ? 1 : 0;
        }
    }

    public interface IKostBuchungsExport
    {
        int Vormonate { get; set; }
        void DoExport(int mandantenNr, int kostkreis, DateTime bis, string datei, string format);
    }

    /// <summary>
    /// Writes the cost postings export file (cp1252, header line first) of one client, cost
    /// circle and format ("Format8" actual postings, "Format3" plan values).
    /// </summary>
    public class KostBuchungsExport : IKostBuchungsExport
    {
        private static readonly System.Globalization.CultureInfo De = System.Globalization.CultureInfo.GetCultureInfo("de-DE");

        public int Vormonate { get; set; }

        /// <summary>
        /// Format8: the postings of the fiscal year of "bis" (up to that day) that carry a cost
        /// centre (circle 1: Kost1, 2: Kost2), the FIBU account as cost type. Format3: the plan
        /// values of each cost centre in that year, with the actual postings of the month.
        /// </summary>
        public void DoExport(int mandantenNr, int kostkreis, DateTime bis, string datei, string format)
        {
            List<string> zeilen = new List<string>();
            Addison.Connect.ConnectDaten.Aktualisieren();
            Addison.Stub.MandantDaten mandant = Addison.Stub.AddisonDaten.Mandant(mandantenNr);
            Addison.Stub.WirtschaftsjahrDaten jahr = mandant?.Fibu?.Wirtschaftsjahre.FirstOrDefault(w => w.Beginn <= bis && bis <= w.Ende);
            if (jahr != null)
            {
                List<Addison.Stub.KostenstelleDaten> stellen = (kostkreis == 2 ? mandant.Kostentraeger : mandant.Kostenstellen) ?? new List<Addison.Stub.KostenstelleDaten>();
                string Kost(Addison.Stub.BuchungDaten b) => kostkreis == 2 ? b.Kost2 : b.Kost1;
                string KontoName(string konto) => jahr.Sachkonten.FirstOrDefault(k => k.KontoNr == konto)?.Name ?? string.Empty;
                string StelleName(string nr) => stellen.FirstOrDefault(k => k.Nummer.ToString() == nr)?.Bezeichnung ?? string.Empty;
                List<Addison.Stub.BuchungDaten> buchungen = jahr.Buchungen.Where(b => !string.IsNullOrEmpty(Kost(b)) && Addison.Stub.AddisonDaten.Datum(b.BuchungsDatum) <= bis).ToList();
                if (format == "Format3")
                {
                    zeilen.Add("Kostenstelle;KStBez;Kostenart;KoABez;DatumBuch;Betrag;PlanBetrag");
                    foreach (Addison.Stub.KostenstelleDaten stelle in stellen)
                    {
                        foreach (Addison.Stub.KostPlanDaten plan in stelle.Plan.Where(p => jahr.Beginn <= p.Monat && p.Monat <= jahr.Ende))
                        {
                            double ist = buchungen.Where(b => Kost(b) == stelle.Nummer.ToString() && b.Konto == plan.Kostenart.ToString()
                                && Addison.Stub.AddisonDaten.Datum(b.BuchungsDatum).Year == plan.Monat.Year && Addison.Stub.AddisonDaten.Datum(b.BuchungsDatum).Month == plan.Monat.Month).Sum(b => b.Betrag);
                            zeilen.Add(string.Join(";", stelle.Nummer, stelle.Bezeichnung, plan.Kostenart, KontoName(plan.Kostenart.ToString()), plan.Monat.ToString("yyyy.MM"), ist.ToString("0.00", De), plan.Betrag.ToString("0.00", De)));
                        }
                    }
                }
                else
                {
                    zeilen.Add("Kostenstelle;KStBez;Kostenart;KoABez;DatumBuch;DatumBeleg;BelegNummer;BelegNummer2;FremdktoKA;FremdkontoBez;Text;Betrag");
                    foreach (Addison.Stub.BuchungDaten b in buchungen)
                    {
                        zeilen.Add(string.Join(";", Kost(b), StelleName(Kost(b)), b.Konto, KontoName(b.Konto), Addison.Stub.AddisonDaten.Datum(b.BuchungsDatum).ToString("dd.MM.yy", De),
                            Addison.Stub.AddisonDaten.Datum(b.BelegDatum).ToString("dd.MM.yyyy", De), b.BelegNr, b.BelegNr2, b.Konto, KontoName(b.Konto), b.Buchungstext, b.Betrag.ToString("0.00", De)));
                    }
                }
            }
            File.WriteAllLines(datei, zeilen, Encoding.GetEncoding(1252));
        }
    }
}
