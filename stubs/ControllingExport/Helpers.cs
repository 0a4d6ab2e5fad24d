// Stand-in for the helpers of the ADDISON host's controlling export assembly
// (Common.Business.Controlling.Export.Helpers): the selection lists and master data of a client's
// controlling, the value kinds by sort order and the choice of the active database. The data
// come from the ADDISON stand-in's data file (see ControllingDaten.cs).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Common.Business.Controlling.Export.Helpers
{
    public class RConnectControllingHelper
    {
        /// <summary>The lists LoadLists fills, in the order of its result (Item1 ... Item5).</summary>
        [Flags]
        public enum ListType
        {
            Kostkreise = 1,
            Wirtschaftsjahre = 2,
            Alternativplaene = 4,
            Kostenstellen = 8,
            Zeilen = 16
        }

        private readonly ControllingDaten _daten;

        public RConnectControllingHelper(string user, string password, uint mandant)
        {
            _daten = new ControllingDaten(user, password, mandant);
        }

        /// <summary>
        /// The lists asked for (the others stay empty); cost centres and rows (cost types) are those
        /// of the cost circle kostkreisIndex. The stand-in reads the data file anew on every call,
        /// so neuLaden changes nothing.
        /// </summary>
        public (List<ListenEintrag>, List<ListenEintrag>, List<ListenEintrag>, List<ListenEintrag>, List<ListenEintrag>) LoadLists(ListType listen, int kostkreisIndex, bool neuLaden)
        {
            ISet<int> kostkreis = new HashSet<int> { kostkreisIndex };
            return (
                (listen & ListType.Kostkreise) != 0 ? _daten.Kostkreisliste(null).Select(k => new ListenEintrag { Display = k.Bezeichnung, DbValue = k.Index }).ToList() : new List<ListenEintrag>(),
                (listen & ListType.Wirtschaftsjahre) != 0 ? _daten.Wirtschaftsjahrliste() : new List<ListenEintrag>(),
                (listen & ListType.Alternativplaene) != 0 ? _daten.Alternativplanliste().Select(a => new ListenEintrag { Display = a.Bezeichnung, DbValue = a.Nummer }).ToList() : new List<ListenEintrag>(),
                (listen & ListType.Kostenstellen) != 0 ? ControllingDaten.Eintraege(_daten.Kostenstellenliste(kostkreis)) : new List<ListenEintrag>(),
                (listen & ListType.Zeilen) != 0 ? ControllingDaten.Eintraege(_daten.Kostenartenliste(kostkreis)) : new List<ListenEintrag>());
        }

        public List<ListenEintrag> GetIpsListe()
        {
            return _daten.IpsListe();
        }

        public List<KostkreisMasterData> GetKostkreisMasterData(ISet<int> indices)
        {
            return _daten.Kostkreisliste(indices);
        }

        public List<AlternativplanMasterData> GetAlternativplanMasterData()
        {
            return _daten.Alternativplanliste();
        }
    }

    public static class ControllingExportFilter
    {
        /// <summary>The names of the value kinds (IpsTyp) by their sort order.</summary>
        public static readonly Dictionary<int, string> IpsSortToEnumName =
            Enum.GetValues(typeof(IpsTyp)).Cast<IpsTyp>().ToDictionary(i => (int)i, i => i.ToString());
    }

    public static class AddisonDatabaseSelection
    {
        public static readonly string EnvironmentVariableLogicalPath = "ADDISON_DB_LOGICALPATH";
        public static readonly string EnvironmentVariableDbName = "ADDISON_DB_NAME";
        public static readonly string LegacyEnvironmentVariableLogicalPath = "ADDISON_LOGICALPATH";
        public static readonly string LegacyEnvironmentVariableDbName = "ADDISON_DBNAME";

        /// <summary>The active database from the environment variables, the legacy names second.</summary>
        public static bool TryResolveActive(out string logicalPath, out string dbName)
        {
            logicalPath = Environment.GetEnvironmentVariable(EnvironmentVariableLogicalPath);
            dbName = Environment.GetEnvironmentVariable(EnvironmentVariableDbName);
            if (string.IsNullOrEmpty(logicalPath) || string.IsNullOrEmpty(dbName))
            {
                logicalPath = Environment.GetEnvironmentVariable(LegacyEnvironmentVariableLogicalPath);
                dbName = Environment.GetEnvironmentVariable(LegacyEnvironmentVariableDbName);
            }
            return !string.IsNullOrEmpty(logicalPath) && !string.IsNullOrEmpty(dbName);
        }
    }
}
