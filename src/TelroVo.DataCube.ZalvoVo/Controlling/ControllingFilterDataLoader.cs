/*
 * Loads two filter lists for the controlling export through a helper session: Wirtschaftsjahre
 * entries as display text with a plan-year flag, and Alternativplaene as number and display pairs.
 * The session is opened with the credentials that ControllingLoginResolver.TryResolve picks, and
 * the using block disposes it before the method returns. A failed login, a null helper or any
 * exception is logged and leaves both out values null. An empty list also comes back as null
 * rather than as an empty collection, so callers must read null as "no entries".
 */
namespace TelroVo.DataCube.ZalvoVo.Controlling {
    public static class ControllingFilterDataLoader {
        public static void TryLoadFilterData(TelroVo.DataCube.Parameter.Faktoren faktoren, out System.Collections.Generic.IList<System.Tuple<string, bool>> wjDisplays, out System.Collections.Generic.IList<System.Tuple<int, string>> apData, int mandantNummer = 0) {
            // Both out values start as null so that every early return below leaves them unset.
            wjDisplays = null;
            apData = null;
            try {
                string user, password, reason;
                if (!ControllingLoginResolver.TryResolve(faktoren, out user, out password, out reason)) {
                    TelroVo.DataCube.Parameter.ErrorLogger.Log("ControllingFilterDataLoader: Filterdaten nicht geladen - " + reason, (System.Exception)null, "TryLoadFilterData", "d:\\c\\net\\app\\rewe\\toolbox\\datacube\\zalvovo\\Controlling\\ControllingFilterDataLoader.cs", 44);
                    return;
                }
                // A mandantNummer of zero or less falls back to the Faktoren value; for example, a
                // call with 0 while faktoren.MandantNummer is 12 opens the session for mandant 12.
                uint mandant = (uint)(mandantNummer > 0 ? mandantNummer : faktoren.MandantNummer);
                using (ControllingHelferSitzung helfer = ControllingExportBruecke.ErzeugeHelfer(user, password, mandant)) {
                    if (helfer == null) {
                        // A null helper means the session could not be created, and
                        // ControllingExportBruecke.Diagnose supplies the text that is logged.
                        TelroVo.DataCube.Parameter.ErrorLogger.Log("ControllingFilterDataLoader: Filterdaten nicht geladen - " + ControllingExportBruecke.Diagnose, (System.Exception)null, "TryLoadFilterData", "d:\\c\\net\\app\\rewe\\toolbox\\datacube\\zalvovo\\Controlling\\ControllingFilterDataLoader.cs", 57);
                        return;
                    }
                    // Combining both flags fetches Wirtschaftsjahre and Alternativplaene in a
                    // single request on the same session.
                    ControllingListen listen = helfer.LadeListen(ControllingListenArt.Wirtschaftsjahre | ControllingListenArt.Alternativplaene, 0);
                    System.Collections.Generic.List<System.Tuple<string, bool>> wirtschaftsjahre = new System.Collections.Generic.List<System.Tuple<string, bool>>();
                    System.Collections.Generic.List<System.Tuple<int, string>> alternativplaene;
                    // A null Anzeige becomes an empty string, so no tuple carries null display
                    // text.
                    foreach (ControllingListenEintrag eintrag in listen.Wirtschaftsjahre) wirtschaftsjahre.Add(System.Tuple.Create<string, bool>(eintrag.Anzeige ?? string.Empty, eintrag.IstPlanjahr));
                    if (wirtschaftsjahre.Count > 0) wjDisplays = wirtschaftsjahre;
                    alternativplaene = new System.Collections.Generic.List<System.Tuple<int, string>>();
                    foreach (ControllingListenEintrag plan in listen.Alternativplaene) {
                        // If Convert.ToInt32 cannot convert DbWert it throws, and the catch then
                        // discards both lists, including wjDisplays, which was already assigned
                        // above.
                        int dbWert = System.Convert.ToInt32(plan.DbWert);
                        alternativplaene.Add(System.Tuple.Create<int, string>(dbWert, plan.Anzeige ?? string.Empty));
                    }
                    if (alternativplaene.Count > 0) apData = alternativplaene;
                }
            } catch (System.Exception ex) {
                // The inner try swallows a failure of the logger itself, so this method never
                // throws to its caller.
                try {
                    TelroVo.DataCube.Parameter.ErrorLogger.Log("ControllingFilterDataLoader: Fehler beim Laden der Filterdaten", ex, "TryLoadFilterData", "d:\\c\\net\\app\\rewe\\toolbox\\datacube\\zalvovo\\Controlling\\ControllingFilterDataLoader.cs", 84);
                } catch {
                }
                wjDisplays = null;
                apData = null;
            }
        }
    }
}
