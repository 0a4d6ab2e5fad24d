// Stand-in for the data access of the ADDISON host's controlling export assembly
// (Common.Business.Controlling.Export): signs in to the host and reads a client's controlling
// data (cost circles, cost centres and units, cost types, alternative plans, fiscal years) from
// the ADDISON stand-in's data file (stubs/Addison, Addison.Stub.AddisonDaten).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using addisonbasics;
using Addison.Stub;

namespace Common.Business.Controlling.Export
{
    /// <summary>An entry of a selection list (LoadLists, GetIpsListe).</summary>
    public class ListenEintrag
    {
        public string Display { get; set; }
        public object DbValue { get; set; }
        public bool IsPlanJahr { get; set; }
    }

    /// <summary>Master record of a cost circle.</summary>
    public class KostkreisMasterData
    {
        public int Index { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>The last settled month (yyyy-MM), empty when nothing is settled.</summary>
        public string AbgerechnetMonat { get; set; }
    }

    /// <summary>Master record of a cost centre, cost unit or cost type.</summary>
    public class NummerMasterData
    {
        public int Nummer { get; set; }
        public string Bezeichnung { get; set; }
        public string Typ { get; set; }
    }

    /// <summary>Master record of an alternative plan.</summary>
    public class AlternativplanMasterData
    {
        public int Nummer { get; set; }
        public string Bezeichnung { get; set; }
    }

    /// <summary>The value kinds of the controlling (actual, plan, forecasts, ...), by sort order.</summary>
    public enum IpsTyp
    {
        Ist = 1,
        Plan = 2,
        Planfortschreibung = 3,
        NegativePrognose = 4,
        PositivePrognose = 5,
        ZLProzent = 6,
        ZL2Prozent = 7
    }

    /// <summary>One signed-in client's controlling data.</summary>
    internal sealed class ControllingDaten
    {
        /// <summary>Cost circle 0 holds the cost centres (Kost1), circle 1 the cost units (Kost2).</summary>
        private static readonly string[] Kostkreise = { "Kostenstellen", "Kostenträger" };
        private static readonly string[] Typen = { "Kostenstelle", "Kostenträger" };

        private readonly uint _mandant;

        /// <summary>Signs in with user and password, or, both empty, as the session's user.</summary>
        internal ControllingDaten(string user, string password, uint mandant)
        {
            AddBOManager manager = new AddBOManager();
            if (string.IsNullOrEmpty(user) && string.IsNullOrEmpty(password))
                manager.Connect();
            else
                manager.ConnectEx(user, password);
            if (manager.IsOpen == 0)
                throw new UnauthorizedAccessException("Anmeldung am Controlling fehlgeschlagen.");
            if (AddisonDaten.Mandant((int)mandant) == null)
                throw new ArgumentException("Mandant " + mandant + " ist nicht vorhanden.");
            _mandant = mandant;
        }

        private MandantDaten Mandant
        {
            get { return AddisonDaten.Mandant((int)_mandant) ?? new MandantDaten(); }
        }

        private static bool Gewaehlt(ISet<int> indices, int index)
        {
            return indices == null || indices.Count == 0 || indices.Contains(index);
        }

        private List<KostenstelleDaten> Kostenstellen(int kostkreis)
        {
            return (kostkreis == 0 ? Mandant.Kostenstellen : Mandant.Kostentraeger) ?? new List<KostenstelleDaten>();
        }

        /// <summary>The postings of all fiscal years that carry a cost centre (circle 0) or unit (circle 1).</summary>
        private IEnumerable<BuchungDaten> KostBuchungen(int kostkreis)
        {
            if (Mandant.Fibu == null) return Enumerable.Empty<BuchungDaten>();
            return Mandant.Fibu.Wirtschaftsjahre.SelectMany(w => w.Buchungen)
                .Where(b => !string.IsNullOrEmpty(kostkreis == 0 ? b.Kost1 : b.Kost2));
        }

        internal List<KostkreisMasterData> Kostkreisliste(ISet<int> indices)
        {
            List<KostkreisMasterData> liste = new List<KostkreisMasterData>();
            for (int index = 0; index < Kostkreise.Length; index++)
            {
                if (!Gewaehlt(indices, index)) continue;
                DateTime? letzter = KostBuchungen(index).Select(b => (DateTime?)b.BuchungsDatum.GetValueOrDefault()).Max();
                liste.Add(new KostkreisMasterData
                {
                    Index = index,
                    Bezeichnung = Kostkreise[index],
                    AbgerechnetMonat = letzter.HasValue ? letzter.Value.ToString("yyyy-MM", CultureInfo.InvariantCulture) : ""
                });
            }
            return liste;
        }

        internal List<NummerMasterData> Kostenstellenliste(ISet<int> indices)
        {
            List<NummerMasterData> liste = new List<NummerMasterData>();
            for (int index = 0; index < Kostkreise.Length; index++)
            {
                if (!Gewaehlt(indices, index)) continue;
                foreach (KostenstelleDaten k in Kostenstellen(index).OrderBy(k => k.Nummer))
                    liste.Add(new NummerMasterData { Nummer = k.Nummer, Bezeichnung = k.Bezeichnung ?? "", Typ = Typen[index] });
            }
            return liste;
        }

        /// <summary>
        /// The cost types of the chosen circles: the general ledger accounts of the newest fiscal
        /// year that a cost posting or a cost centre's plan names.
        /// </summary>
        internal List<NummerMasterData> Kostenartenliste(ISet<int> indices)
        {
            HashSet<string> konten = new HashSet<string>();
            for (int index = 0; index < Kostkreise.Length; index++)
            {
                if (!Gewaehlt(indices, index)) continue;
                foreach (BuchungDaten b in KostBuchungen(index)) konten.Add(b.Konto);
                foreach (KostenstelleDaten k in Kostenstellen(index))
                    foreach (KostPlanDaten p in k.Plan) konten.Add(p.Kostenart.ToString(CultureInfo.InvariantCulture));
            }
            WirtschaftsjahrDaten wj = Mandant.Fibu == null ? null : Mandant.Fibu.Wirtschaftsjahre.LastOrDefault();
            List<NummerMasterData> liste = new List<NummerMasterData>();
            if (wj == null) return liste;
            foreach (KontoDaten konto in wj.Sachkonten)
            {
                if (!konten.Contains(konto.KontoNr) || !int.TryParse(konto.KontoNr, out int nummer)) continue;
                liste.Add(new NummerMasterData { Nummer = nummer, Bezeichnung = konto.Name ?? "", Typ = konto.Kontenart ?? "" });
            }
            return liste.OrderBy(k => k.Nummer).ToList();
        }

        internal List<AlternativplanMasterData> Alternativplanliste()
        {
            return (Mandant.Alternativplaene ?? new List<AlternativplanDaten>())
                .Select(a => new AlternativplanMasterData { Nummer = a.Nummer, Bezeichnung = a.Bezeichnung })
                .ToList();
        }

        internal List<ListenEintrag> IpsListe()
        {
            return Enum.GetValues(typeof(IpsTyp)).Cast<IpsTyp>()
                .Select(i => new ListenEintrag { Display = i.ToString(), DbValue = (int)i })
                .ToList();
        }

        /// <summary>The fiscal years, newest first; a year that has not begun yet is a plan year.</summary>
        internal List<ListenEintrag> Wirtschaftsjahrliste()
        {
            List<ListenEintrag> liste = new List<ListenEintrag>();
            if (Mandant.Fibu == null) return liste;
            foreach (WirtschaftsjahrDaten wj in Enumerable.Reverse(Mandant.Fibu.Wirtschaftsjahre))
                liste.Add(new ListenEintrag
                {
                    Display = wj.Beginn.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture) + " - " + wj.Ende.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture),
                    DbValue = wj.Ende.Year,
                    IsPlanJahr = wj.Beginn > DateTime.Today
                });
            return liste;
        }

        internal static List<ListenEintrag> Eintraege(IEnumerable<NummerMasterData> stamm)
        {
            return stamm.Select(s => new ListenEintrag { Display = s.Nummer + " - " + s.Bezeichnung, DbValue = s.Nummer }).ToList();
        }
    }
}
