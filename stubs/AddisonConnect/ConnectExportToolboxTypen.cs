// Stand-in for the ADDISON host's Addison.Connect.* COM types: the properties the ExportToolbox
// (ExportToolbox.Synomex) reads beyond what the DataCube part (ConnectDataCube*.cs) declares.
// Values come from the ADDISON stand-in's data file through the fiscal year / item they belong to.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Addison.Stub;

namespace Addison.Connect.AFibu
{
    public partial class AddFibuProjectImp
    {
        /// <summary>The newest fiscal year of the client, or null.</summary>
        public RwFibuWJ GetLastWJ => Liste.OrderBy(wj => wj.m_Beginn).LastOrDefault();
        public RwIndexiert<RwFibuWJ> SearchFibuWJ => new RwIndexiert<RwFibuWJ>(get_SearchFibuWJ);
    }

    public partial class RwFibuWJ
    {
        private WirtschaftsjahrDaten Daten => ConnectExportToolbox.Daten(this) ?? new WirtschaftsjahrDaten();

        public string m_BilanzEroeffnungsKonto => Daten.BilanzEroeffnungsKonto.ToString(CultureInfo.InvariantCulture);
        public string m_BilanzEroeffnungDebitorKonto => Daten.BilanzEroeffnungDebitorKonto.ToString(CultureInfo.InvariantCulture);
        public string m_BilanzEroeffnungKreditorKonto => Daten.BilanzEroeffnungKreditorKonto.ToString(CultureInfo.InvariantCulture);
        public string m_DifferenzenKonto => Daten.DifferenzenKonto.ToString(CultureInfo.InvariantCulture);
        public string m_DifferenzenDebitorKonto => Daten.DifferenzenDebitorKonto.ToString(CultureInfo.InvariantCulture);
        public string m_DifferenzenKreditorKonto => Daten.DifferenzenKreditorKonto.ToString(CultureInfo.InvariantCulture);

        /// <summary>Collective receivables account i (default member m_VerdichtForderungen), "" past the last.</summary>
        public string this[int index] => index >= 0 && index < Daten.VerdichtForderungen.Count ? Daten.VerdichtForderungen[index].ToString(CultureInfo.InvariantCulture) : string.Empty;
    }

    public partial class RwKontenListe<T> where T : class
    {
        /// <summary>Positions on the last account and returns it, or null.</summary>
        public T GetLast { get { _pos = _liste.Count - 1; return _pos >= 0 ? _liste[_pos] : null; } }

        /// <summary>Positions on the account with the number (default member SearchAndPosKonto) and returns it, or null.</summary>
        public T this[string kontoNr]
        {
            get
            {
                int i = _liste.FindIndex(k => (k as RwFibuKonto)?.m_KontoNr == kontoNr);
                if (i < 0) return null;
                _pos = i;
                return _liste[i];
            }
        }
    }

    public partial class RwFibuKonto
    {
        /// <summary>1 when the account is a customer / supplier account of its fiscal year.</summary>
        public int IsDebitor => AddFibuProjectImp.Wirtschaftsjahre.Values.SelectMany(l => l).Any(wj => wj.Debitoren.Contains(this)) ? 1 : 0;
        public int IsKreditor => AddFibuProjectImp.Wirtschaftsjahre.Values.SelectMany(l => l).Any(wj => wj.Kreditoren.Contains(this)) ? 1 : 0;
        public RwIndexiert<double> m_AB => new RwIndexiert<double>(get_m_AB);
        public RwIndexiert<double> m_SaldoSoll => new RwIndexiert<double>(get_m_SaldoSoll);
        public RwIndexiert<double> m_SaldoHaben => new RwIndexiert<double>(get_m_SaldoHaben);
    }

    public partial class RwKontenblatt
    {
        /// <summary>The posting behind the current row of the account sheet.</summary>
        public RwBuchung GetBuchung => new RwBuchung(this);
    }

    public partial class RwOPSuche
    {
        public int m_Count => _treffer.Count;
    }

    public partial class RwOP
    {
        private OPDaten Daten
        {
            get
            {
                foreach (RwFibuWJ wj in AddFibuProjectImp.Wirtschaftsjahre.Values.SelectMany(l => l))
                {
                    int i = wj.OffenePosten.IndexOf(this);
                    WirtschaftsjahrDaten daten = i < 0 ? null : ConnectExportToolbox.Daten(wj);
                    if (daten != null && i < daten.OffenePosten.Count) return daten.OffenePosten[i];
                }
                return null;
            }
        }

        /// <summary>The posting behind the item (its sheet row), or null.</summary>
        public RwBuchung GetBuchung
        {
            get
            {
                OPDaten op = Daten;
                if (op == null) return null;
                string id = op.BuchungsId.ToString(CultureInfo.InvariantCulture);
                RwKontenblatt zeile = AddFibuProjectImp.Wirtschaftsjahre.Values.SelectMany(l => l)
                    .SelectMany(wj => wj.Sachkonten.Concat(wj.Debitoren).Concat(wj.Kreditoren))
                    .SelectMany(k => k.Buchungen).FirstOrDefault(b => b.m_BuchungsId == id);
                return zeile == null ? null : new RwBuchung(zeile);
            }
        }

        /// <summary>Id of the item: the id of its posting.</summary>
        public string m_ObjectID => Daten?.BuchungsId.ToString(CultureInfo.InvariantCulture) ?? string.Empty;

        public DateTime m_BuchungsDatum => GetBuchung?.Zeile.m_BuchungsDatum ?? AddisonDaten.Leerdatum;
    }
}

namespace Addison.Connect.ALohn
{
    public partial interface IPersonal
    {
        string Name { get; }
    }

    public partial class Personal
    {
        /// <summary>"Last, First" as in the data file.</summary>
        public string Name => Lohn.PersonalJeMandant
            .Select(je => new { je.Key, Index = je.Value.IndexOf(this) })
            .Where(t => t.Index >= 0)
            .Select(t => AddisonDaten.Mandant(t.Key)?.Lohn?.Personal.ElementAtOrDefault(t.Index)?.Name)
            .FirstOrDefault() ?? string.Empty;
    }
}
