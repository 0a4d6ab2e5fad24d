/*
 * Chooses how the controlling helper logs in. Stored credentials from faktoren are decoded from
 * Base64 and used when both are present. Otherwise the method checks whether another process named
 * by DorrinexProcessName is running and, if so, returns empty credentials. Each decision is
 * written through Log, which sends it both to trace output and to ErrorLogger.
 */
#define TRACE

namespace TelroVo.DataCube.ZalvoVo.Controlling {
    internal static class ControllingLoginResolver {
        private const string AkteSentinel = "AKTE";
        private const string DorrinexProcessName = "dorrinex";
        /// <summary>
        /// The two sinks are guarded separately, so a failure in the trace call still lets
        /// ErrorLogger run, and neither failure reaches the caller.
        /// </summary>
        private static void Log(string message) {
            try {
                Static.Trace.TraceInformation(message);
            } catch {
            }
            try {
                TelroVo.DataCube.Parameter.ErrorLogger.Log(message, (System.Exception)null, "Log", "d:\\c\\net\\app\\rewe\\toolbox\\datacube\\zalvovo\\Controlling\\ControllingLoginResolver.cs", 44);
            } catch {
            }
        }
        /// <summary>
        /// Returns true if at least one dorrinex process other than this one exists. Any error while
        /// listing processes yields false.
        /// </summary>
        public static bool IsDorrinexRunning() {
            try {
                bool found = false;
                // The current process's Id is compared so that this process is never counted, even
                // when it carries the same name.
                using (System.Diagnostics.Process current = System.Diagnostics.Process.GetCurrentProcess()) {
                    int currentId = current.Id;
                    foreach (System.Diagnostics.Process process in System.Diagnostics.Process.GetProcessesByName(DorrinexProcessName)) {
                        try {
                            // The !found test logs only the first foreign match, but the loop
                            // keeps running so that every returned Process object is disposed.
                            if (!found && process.Id != currentId) {
                                Log(string.Format("[Controlling] DORRINEX-Instanz erkannt: {0} (PID {1})", process.ProcessName, process.Id));
                                found = true;
                            }
                        } finally {
                            // Disposing in finally releases each process handle even when Log
                            // throws.
                            process.Dispose();
                        }
                    }
                }
                if (found) return true;
            } catch (System.Exception ex) {
                Log("[Controlling] IsDorrinexRunning Fehler: " + ex.Message);
            }
            return false;
        }
        /// <summary>
        /// Stored credentials are used only when both user and password are non-empty after
        /// decoding. Otherwise a running DORRINEX gives true with both empty, meaning embedded SSO
        /// login. On false, reason holds a user-facing message.
        /// </summary>
        public static bool TryResolve(TelroVo.DataCube.Parameter.Faktoren faktoren, out string user, out string password, out string reason) {
            // A null result from decoding becomes an empty string, so the checks below only need
            // to test for empty.
            user = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.AddisonUser) ?? string.Empty;
            password = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.AddisonPassword) ?? string.Empty;
            // A decoded value equal to AkteSentinel, ignoring case, counts as absent, just like an
            // empty one.
            if (string.Equals(user, AkteSentinel, System.StringComparison.OrdinalIgnoreCase)) user = string.Empty;
            if (string.Equals(password, AkteSentinel, System.StringComparison.OrdinalIgnoreCase)) password = string.Empty;
            // Both values are required; a user without a password falls through to the process
            // check.
            if (!string.IsNullOrEmpty(user) && !string.IsNullOrEmpty(password)) {
                reason = "Anmeldung mit Wk-User/Wk-Passwort (parallelfest, kein SSO-Dialog)";
                Log("[Controlling] " + reason);
                return true;
            } else if (IsDorrinexRunning()) {
                // This branch clears a lone user or password, so the caller receives both values
                // empty. On the false branch below, one decoded value may still be non-empty.
                user = string.Empty;
                password = string.Empty;
                reason = "Keine Wk-Zugangsdaten, DORRINEX laeuft -> eingebetteter Login (SSO)";
                Log("[Controlling] " + reason);
                return true;
            } else {
                reason = "DORRINEX ist nicht gestartet und es sind keine Wk-User/Wk-Passwort angegeben. Bitte DORRINEX starten oder Wk-User und Wk-Passwort eingeben.";
                Log("[Controlling] Login nicht moeglich: " + reason);
                return false;
            }
        }
    }
}
