/*
 * A data item for one Kostenarten row that carries Mandant, Nummer, Bezeichnung and Typ. LoadData
 * builds one new item per entry returned by svc.LadeKostenarten, passing kostkreisIndices through
 * unchanged. Every row takes its Mandant from faktoren, not from the loaded entry. Null texts are
 * stored as empty strings, and because the setters are private, values are set only by LoadData's
 * initializers.
 */
namespace TelroVo.DataCube.ZalvoVo.Controlling {
    public class ControllingKostenarten : IDataItem {
        public int Mandant {
            get;
            private set;
        }
        public int Nummer {
            get;
            private set;
        }
        /// <summary>
        /// Does not use or change the instance it is called on. It returns a new list, which is
        /// empty when the service yields no entries.
        /// </summary>
        internal System.Collections.Generic.List<IDataItem> LoadData(TelroVo.DataCube.Parameter.Faktoren faktoren, ControllingDatenDienst svc, System.Collections.Generic.ISet<int> kostkreisIndices = null) {
            System.Collections.Generic.List<IDataItem> result = new System.Collections.Generic.List<IDataItem>();
            int mandant = faktoren.MandantNummer;
            foreach (ControllingNummerStamm stamm in svc.LadeKostenarten(kostkreisIndices)) {
                result.Add(new ControllingKostenarten(){Mandant = mandant, Nummer = stamm.Nummer, Bezeichnung = stamm.Bezeichnung ?? string.Empty, Typ = stamm.Typ ?? string.Empty});
            }
            return result;
        }
        public string Bezeichnung {
            get;
            private set;
        } = string.Empty;
        public string Typ {
            get;
            private set;
        } = string.Empty;
        public ControllingKostenarten() {
        }
    }
}
