// Stand-in for the data service of the ADDISON host's controlling export assembly
// (Common.Business.Controlling.Export.Services.DataService): a client's controlling master data,
// read from the ADDISON stand-in's data file (see ControllingDaten.cs).
using System.Collections.Generic;

namespace Common.Business.Controlling.Export.Services
{
    public class DataService
    {
        private readonly ControllingDaten _daten;

        public DataService(string user, string password, uint mandant)
        {
            _daten = new ControllingDaten(user, password, mandant);
        }

        public List<ListenEintrag> GetIpsListe()
        {
            return _daten.IpsListe();
        }

        public List<KostkreisMasterData> GetKostkreisMasterData(ISet<int> indices)
        {
            return _daten.Kostkreisliste(indices);
        }

        public List<NummerMasterData> GetKostenstellenMasterData(ISet<int> kostkreisIndices)
        {
            return _daten.Kostenstellenliste(kostkreisIndices);
        }

        public List<NummerMasterData> GetKostenartMasterData(ISet<int> kostkreisIndices)
        {
            return _daten.Kostenartenliste(kostkreisIndices);
        }

        public List<AlternativplanMasterData> GetAlternativplanMasterData()
        {
            return _daten.Alternativplanliste();
        }
    }
}
