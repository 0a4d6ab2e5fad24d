// Stand-in for the ADDISON host's Addison.Connect.* COM types as far as the ExportToolbox
// (ExportToolbox.Synomex) calls them beyond what the DataCube part (ConnectDataCube*.cs) declares.
// Data comes from the ADDISON stand-in's data file (stubs/Addison, Addison.Stub.AddisonDaten).
using System;
using System.Collections.Generic;
using System.Linq;
using Addison.Stub;

namespace Addison.Connect.AFibu
{
    /// <summary>One share of a posting's cost split (cost number, quantity, amount).</summary>
    public class RwKostVerteilung
    {
        public string KostNummer { get; set; } = string.Empty;
        public double Menge { get; set; }
        public double betrag { get; set; }
    }

    /// <summary>The posting behind an account-sheet row: its id and free fields 1..20.</summary>
    public class RwBuchung
    {
        private readonly RwKontenblatt _zeile;
        public RwBuchung(RwKontenblatt zeile) { _zeile = zeile; }
        internal RwKontenblatt Zeile => _zeile;
        public string m_BuchungsId => _zeile.m_BuchungsId;
        public string this[int nummer] => _zeile.get_m_FreiesFeld(nummer);
    }

    /// <summary>
    /// A COM parameterised property as the ExportToolbox reads it, X[i] or X[i, j]: C# reaches a
    /// non-COM one only through an object with an indexer.
    /// </summary>
    public class RwIndexiert<T>
    {
        private readonly Func<int, int, T> _lesen;
        public RwIndexiert(Func<int, T> lesen) { _lesen = (i, j) => lesen(i); }
        public RwIndexiert(Func<int, int, T> lesen) { _lesen = lesen; }
        public T this[int i] => _lesen(i, 0);
        public T this[int i, int j] => _lesen(i, j);
    }

    /// <summary>
    /// The host members the ExportToolbox calls as methods (COM parameterised properties come to
    /// C# as get_X methods) that the DataCube part of the stand-in does not declare.
    /// </summary>
    public static class ConnectExportToolbox
    {
        /// <summary>Hit i of the open-item search, null past the last.</summary>
        public static RwOP get_GetAt(this RwOPSuche suche, int index) => suche[index];

        /// <summary>The fiscal year that contains the date, or null.</summary>
        public static RwFibuWJ get_GetWJDate(this AddFibuProjectImp projekt, DateTime datum) => projekt.get_SearchFibuWJ(datum.Month, datum.Year);

        /// <summary>Closing balance up to the period.</summary>
        public static double get_m_Saldo(this RwFibuKonto konto, int periode) => konto[periode];

        /// <summary>Sort key 1..3 of a customer or supplier account.</summary>
        public static int get_m_ASSortierung(this RwPersKontoData daten, int nummer) => daten[nummer];

        /// <summary>Positions on the account with the number and returns it, or null.</summary>
        public static RwFibuKonto get_SearchAndPosKonto(this RwSachkonten konten, string kontoNr) => Suche(konten, kontoNr);
        public static RwFibuKonto get_SearchAndPosKonto(this RwDebitorkonten konten, string kontoNr) => Suche(konten, kontoNr);
        public static RwFibuKonto get_SearchAndPosKonto(this RwKreditorkonten konten, string kontoNr) => Suche(konten, kontoNr);

        private static RwFibuKonto Suche(RwKontenListe<RwFibuKonto> konten, string kontoNr)
        {
            for (RwFibuKonto konto = konten.GetFirst; konto != null; konto = konten.GetNext)
            {
                if (konto.m_KontoNr == kontoNr) return konto;
            }
            return null;
        }

        /// <summary>Share i (from 0) of the current posting's Kost1 split, null past the last.</summary>
        public static RwKostVerteilung GetKostverteilungKreis1(this RwKontenblatt kontenblatt, int index)
        {
            KostVerteilungDaten anteil = AddisonDaten.Wert(Buchung(kontenblatt)?.Kost1Verteilung ?? new List<KostVerteilungDaten>(), index);
            return anteil == null ? null : new RwKostVerteilung { KostNummer = anteil.KostNummer ?? string.Empty, Menge = anteil.Menge, betrag = anteil.Betrag };
        }

        /// <summary>Share i of the current posting's Kost2 split; the data file holds none.</summary>
        public static RwKostVerteilung GetKostverteilungKreis2(this RwKontenblatt kontenblatt, int index) => null;

        /// <summary>The posting circles the account sheet includes, taken from the tool.</summary>
        public static void SetBuchungskreisTool(this RwKontenblatt kontenblatt, RwBuchungskreisTool tool) => kontenblatt.SetBuchungskreis(tool.m_Buchungskreis);

        /// <summary>
        /// Member i (from 0) of the clearing ring of a cleared item: the cleared items of the same
        /// account with the same clearing date, the item itself included; null past the last.
        /// </summary>
        public static RwOP GetRingOPAt(this RwOP op, int index)
        {
            if (!op.Ausgeziffert) return null;
            List<RwOP> ring = AddFibuProjectImp.Wirtschaftsjahre.Values.SelectMany(l => l)
                .Where(wj => wj.OffenePosten.Contains(op))
                .SelectMany(wj => wj.OffenePosten)
                .Where(o => o.Ausgeziffert && o.m_Konto == op.m_Konto && o.m_Auszifferungsdatum == op.m_Auszifferungsdatum)
                .ToList();
            return index >= 0 && index < ring.Count ? ring[index] : null;
        }

        /// <summary>SEPA mandate reference i of the account; the data file holds none.</summary>
        public static string get_m_SEPAMandatReferenz_Basislastschrift(this RwPersKontoData daten, int nummer) => string.Empty;
        public static string get_m_SEPAMandatReferenz_Firmenlastschrift(this RwPersKontoData daten, int nummer) => string.Empty;

        /// <summary>Collective payables account i of the fiscal year ("" past the last).</summary>
        public static string get_m_VerdichtVerbindlichkeiten(this RwFibuWJ wj, int index)
        {
            WirtschaftsjahrDaten daten = Daten(wj);
            return daten == null || index < 0 || index >= daten.VerdichtVerbindlichkeiten.Count ? string.Empty : daten.VerdichtVerbindlichkeiten[index].ToString(System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>The data-file fiscal year behind a fiscal year object of the stand-in.</summary>
        internal static WirtschaftsjahrDaten Daten(RwFibuWJ wj)
        {
            foreach (KeyValuePair<int, List<RwFibuWJ>> je in AddFibuProjectImp.Wirtschaftsjahre)
            {
                int i = je.Value.IndexOf(wj);
                MandantDaten mandant = i < 0 ? null : AddisonDaten.Mandant(je.Key);
                if (mandant?.Fibu != null && i < mandant.Fibu.Wirtschaftsjahre.Count) return mandant.Fibu.Wirtschaftsjahre[i];
            }
            return null;
        }

        private static BuchungDaten Buchung(RwKontenblatt kontenblatt)
        {
            return (AddisonDaten.Laden().Mandanten ?? new List<MandantDaten>())
                .Where(m => m.Fibu != null)
                .SelectMany(m => m.Fibu.Wirtschaftsjahre)
                .SelectMany(w => w.Buchungen)
                .FirstOrDefault(b => b.BuchungsId.ToString(System.Globalization.CultureInfo.InvariantCulture) == kontenblatt.m_BuchungsId);
        }
    }
}

namespace Addison.Connect.AKost
{
    /// <summary>The cost circles of a controlling project.</summary>
    public enum kstType
    {
        ekstKostenstelle = 0,
        ekstKostentraeger = 1
    }
}

namespace Addison.Connect.ABasic
{
    /// <summary>SEPA mandate of a client's business partner.</summary>
    public class AddSEPAMandat
    {
        public string IBAN { get; set; } = string.Empty;
        public string MandatReferenz { get; set; } = string.Empty;
        public DateTime Unterschriftsdatum { get; set; }
    }

    /// <summary>SEPA mandates, filtered by client; GetFirst/GetNext give null at the end.</summary>
    public class AddSEPAMandatVerwaltung
    {
        /// <summary>Mandates by client number.</summary>
        public static Dictionary<int, List<AddSEPAMandat>> MandateJeMandant { get; } = new Dictionary<int, List<AddSEPAMandat>>();

        private List<AddSEPAMandat> _liste = new List<AddSEPAMandat>();
        private int _pos = -1;

        public void SetFilterOnMandant(int mandantenNr)
        {
            _liste = MandateJeMandant.TryGetValue(mandantenNr, out List<AddSEPAMandat> liste) ? liste : new List<AddSEPAMandat>();
            _pos = -1;
        }

        public AddSEPAMandat GetFirstSEPAMandat() { _pos = 0; return _pos < _liste.Count ? _liste[_pos] : null; }
        public AddSEPAMandat GetNextSEPAMandat() { _pos++; return _pos < _liste.Count ? _liste[_pos] : null; }
    }
}
