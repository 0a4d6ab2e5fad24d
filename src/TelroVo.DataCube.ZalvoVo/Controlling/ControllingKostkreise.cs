/*
 * A data item for one Kostkreise row that carries Mandant, Kostkreis, Bezeichnung,
 * AbgerechnetMonat and an export timestamp. LoadData builds one new item per entry from
 * svc.LadeKostkreise. Mandant comes from faktoren, and null texts are stored as empty strings.
 */
namespace TelroVo.DataCube.ZalvoVo.Controlling {
    public class ControllingKostkreise : IDataItem {
        public int Mandant {
            get;
            private set;
        }
        public int Kostkreis {
            get;
            private set;
        }
        public System.DateTime Exportdatum {
            get;
            private set;
        }
        internal System.Collections.Generic.List<IDataItem> LoadData(TelroVo.DataCube.Parameter.Faktoren faktoren, ControllingDatenDienst svc, System.Collections.Generic.ISet<int> kostkreisIndices = null) {
            System.Collections.Generic.List<IDataItem> result = new System.Collections.Generic.List<IDataItem>();
            int mandant = faktoren.MandantNummer;
            // The time is read once before the loop, so every row from a single call carries the
            // same Exportdatum.
            System.DateTime exportdatum = System.DateTime.Now;
            foreach (ControllingKostkreisStamm stamm in svc.LadeKostkreise(kostkreisIndices)) {
                // The stored Kostkreis is one more than the entry's Index; for example, Index 0 is
                // stored as 1 and Index 4 as 5.
                result.Add(new ControllingKostkreise(){Mandant = mandant, Kostkreis = stamm.Index + 1, Bezeichnung = stamm.Bezeichnung ?? string.Empty, AbgerechnetMonat = stamm.AbgerechnetMonat ?? string.Empty, Exportdatum = exportdatum});
            }
            return result;
        }
        public string Bezeichnung {
            get;
            private set;
        } = string.Empty;
        public string AbgerechnetMonat {
            get;
            private set;
        } = string.Empty;
        public ControllingKostkreise() {
        }
    }
}
