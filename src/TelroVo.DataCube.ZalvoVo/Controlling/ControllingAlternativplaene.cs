/*
 * Builds the flat list of plan-variant dimension members for one client. It first turns the
 * service's IPS list into a lookup from display text to number. It then adds the fixed base
 * entries, the stored plan variants and the fixed forecast entries to one list, in that order. The
 * lookup is filled once before any entry is created and is read by all three blocks, and every
 * entry gets the client number from faktoren.
 */
using TelroVo.DataCube.Parameter;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TelroVo.DataCube.ZalvoVo.Controlling
{
    /// <summary>
    /// Die Alternativpläne je Mandant als Dimensionselemente.
    ///
    /// Geliefert werden zuerst die drei Basisvarianten (IST, PLAN, Planfortschreibung), danach die
    /// Planvarianten aus den Stammdaten in aufsteigender Nummer, zuletzt die vier Prognose-/ZL-Stände.
    /// Die IPS-Werte stammen aus der IPS-Liste des Datendienstes.
    /// </summary>
    public class ControllingAlternativplaene : IDataItem
    {
        #region Eigenschaften
        /// <summary>
        /// Same value on every entry of one LoadData call, copied from faktoren.MandantNummer.
        /// </summary>
        public int Mandant { get; private set; }

        /// <summary>
        /// Eintrags-Id: 1–3 = IST/PLAN/Planfortschreibung, bei Planvarianten deren Nummer,
        /// 34–37 = Prognose- und ZL-Stände.
        /// </summary>
        public int Nummer { get; private set; }

        public string Bezeichnung { get; private set; } = string.Empty;

        /// <summary>
        /// Ranges are 1–3 for the base entries, 4–33 for plan variants (3 + Nummer) and 34–37 for
        /// the forecast and ZL entries.
        /// </summary>
        public int SortReihenfolge { get; private set; }

        /// <summary>
        /// Number taken from the IPS lookup by the entry's key, or 0 when the key is missing or its
        /// DbWert was null.
        /// </summary>
        public int IPS { get; private set; }

        /// <summary>
        /// Nummer der Planvariante, 0 = nicht zutreffend.
        /// </summary>
        public int Alternativplan { get; private set; }
        #endregion

        #region Datenlieferung

        internal List<IDataItem> LoadData(Faktoren faktoren, ControllingDatenDienst svc)
        {
            List<IDataItem> dataItemsList = new List<IDataItem>();
            int mandant = faktoren.MandantNummer;

            var ipsEintraege = svc.LadeIpsListe();
            // Maps display text to the numeric DbValue. Entries with a null DbWert are left out,
            // and a repeated display text keeps the last value. A DbWert that Convert.ToInt32
            // cannot convert throws out of LoadData.
            var ipsTyp = new Dictionary<string, int>();
            foreach (var eintrag in ipsEintraege)
            {
                if (eintrag.DbWert != null) ipsTyp[eintrag.Anzeige] = Convert.ToInt32(eintrag.DbWert);
            }
            var alternativplaene = svc.LadeAlternativplaene().OrderBy(a => a.Nummer).ToList();
            // Looked up once because every plan variant carries the IPS number of the Plan entry;
            // for example, an IPS entry "Plan" with DbWert 2 gives IPS = 2 on all variants.
            int aktuellesIpsPlan = ipsTyp.TryGetValue("Plan", out var planWert) ? planWert : 0;

            // --- Die IPS-Zeitfenster ---------------------------------------
            {
                var basisvarianten = new[]
                {
                    new { Key = "Ist", Sort = 1, Bez = "IST" },
                    new { Key = "Plan", Sort = 2, Bez = "PLAN" },
                    new { Key = "Planfortschreibung", Sort = 3, Bez = "Planfortschreibung" },
                };

                foreach (var variante in basisvarianten)
                {
                    // Keys are matched exactly and case-sensitively against the display texts, so
                    // a differently spelt display text leaves IPS at 0.
                    int ipsWert = ipsTyp.TryGetValue(variante.Key, out var gefunden) ? gefunden : 0;

                    dataItemsList.Add(new ControllingAlternativplaene()
                    {
                        Mandant = mandant,
                        Nummer = variante.Sort,
                        Bezeichnung = variante.Bez,
                        SortReihenfolge = variante.Sort,
                        IPS = ipsWert,
                        Alternativplan = 0,
                    });
                }
            }

            // --- Planvarianten (ControllingApStamm) ------------------------
            foreach (var alternativplan in alternativplaene)
            {
                // Variant 1 sorts at 4 and variant 30 at 33. Variant 31 would reach 34, the first
                // forecast slot, so it is skipped, as is every higher number.
                int sort = 3 + alternativplan.Nummer;
                if (sort > 33) continue;

                // A variant without a Bezeichnung is named "AP" plus its number, e.g. "AP7". The
                // plan number fills both Nummer and Alternativplan.
                dataItemsList.Add(new ControllingAlternativplaene()
                {
                    Mandant = mandant,
                    Nummer = alternativplan.Nummer,
                    Bezeichnung = alternativplan.Bezeichnung ?? ("AP" + alternativplan.Nummer),
                    SortReihenfolge = sort,
                    IPS = aktuellesIpsPlan,
                    Alternativplan = alternativplan.Nummer,
                });
            }

            // --- Master-Stände ---------------------------------------------
            {
                var masterVarianten = new[]
                {
                    new { Key = "NegativePrognose", Sort = 34, Bez = "Negative Prognose" },
                    new { Key = "PositivePrognose", Sort = 35, Bez = "Positive Prognose" },
                    new { Key = "ZLProzent", Sort = 36, Bez = "ZL%" },
                    new { Key = "ZL2Prozent", Sort = 37, Bez = "ZL2%" },
                };

                foreach (var variante in masterVarianten)
                {
                    int ipsWert = ipsTyp.TryGetValue(variante.Key, out var gefunden) ? gefunden : 0;

                    dataItemsList.Add(new ControllingAlternativplaene()
                    {
                        Mandant = mandant,
                        Nummer = variante.Sort,
                        Bezeichnung = variante.Bez,
                        SortReihenfolge = variante.Sort,
                        IPS = ipsWert,
                        Alternativplan = 0,
                    });
                }
            }

            return dataItemsList;
        }

        #endregion
    }
}
