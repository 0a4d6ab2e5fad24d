/*
 * Loads an external export assembly by reflection on first demand, so the Controlling code needs
 * no compile-time reference to it. The first read of Verfuegbar, Diagnose or IpsSortToName runs
 * Lade once per process under a lock. Lade checks the INI switch, resolves five types and a nested
 * enum, verifies the members used later, and only then stores the types in static fields. The
 * factories and static helpers call Verfuegbar first and return null, false or empty values while
 * those fields are unset. Aufrufen, Wert and Wandeln are shared with the wrapper classes to call
 * members and copy results into the local data classes below.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo.Controlling
{
    /// <summary>
    /// Bruecke zur Datenlieferung des Controlling-Exports.
    ///
    /// Die Export-Assembly wird per Late Binding erst beim ersten Zugriff geladen und gegen die
    /// genutzten Typen und Member geprueft.
    ///
    /// Ist der Controlling-Export in der INI abgeschaltet, fehlt die Export-Assembly oder passt sie
    /// nicht zu diesem Stand, bleibt der Export leer.
    /// </summary>
    internal static class ControllingExportBruecke
    {
        /// <summary>
        /// Loaded by simple name through Assembly.Load. The Typ constants below are full type names
        /// looked up inside this assembly, and they also serve as the text in the diagnosis.
        /// </summary>
        private const string AssemblyName = "Common.Business.Controlling.Export";

        private const string TypHelper =
            "Common.Business.Controlling.Export.Helpers.RConnectControllingHelper";
        private const string TypDienst =
            "Common.Business.Controlling.Export.Services.DataService";
        private const string TypFilter =
            "Common.Business.Controlling.Export.Helpers.ControllingExportFilter";
        private const string TypDbWahl =
            "Common.Business.Controlling.Export.Helpers.AddisonDatabaseSelection";
        private const string TypErgebnis =
            "Common.Business.Controlling.Export.IO.WorkerResultProtocol";

        /// <summary>
        /// Guards Lade so that concurrent first readers do not run the load twice or see
        /// half-assigned fields.
        /// </summary>
        private static readonly object Sync = new object();
        /// <summary>
        /// Set at the start of the first attempt and never reset, so a failed or disabled load
        /// stays that way for the life of the process.
        /// </summary>
        private static bool _versucht;
        /// <summary>
        /// Stays null after a successful load, because only the failure paths in Lade write it.
        /// </summary>
        private static string _diagnose;

        /// <summary>
        /// All six Type fields are assigned together, and only after the contract check passes, so
        /// a non-null _helper implies the others are set too.
        /// </summary>
        private static Type _helper;
        private static Type _dienst;
        private static Type _filter;
        private static Type _dbWahl;
        private static Type _ergebnis;
        private static Type _listType;
        /// <summary>
        /// Copied from the external filter's static field. It is null when the bridge is
        /// unavailable or when that field itself holds null.
        /// </summary>
        private static IDictionary<int, string> _ipsSortToName;

        /// <summary>True, wenn die Export-Assembly geladen und passend ist.</summary>
        internal static bool Verfuegbar
        {
            get
            {
                Lade();
                // Testing _helper alone is enough because Lade assigns every Type field in one
                // block after all checks.
                return _helper != null;
            }
        }

        /// <summary>Begruendung aus dem Ladeversuch.</summary>
        internal static string Diagnose
        {
            get
            {
                Lade();
                return _diagnose;
            }
        }

        internal static IDictionary<int, string> IpsSortToName
        {
            get
            {
                Lade();
                // Callers get a new empty dictionary instead of null when the load failed or the
                // static field held null.
                return _ipsSortToName ?? new Dictionary<int, string>();
            }
        }

        // ---------------------------------------------------------------------

        private static void Lade()
        {
            lock (Sync)
            {
                if (_versucht) return;
                // Marked before the try block, so an exception also counts as the one attempt.
                _versucht = true;

                try
                {
                    // A value of 0 ends the attempt before the assembly is touched. Verfuegbar
                    // then stays false and Diagnose names the INI switch.
                    if (AddisonIniAccess.GetKonfigurationsWert("DataCube", "Controlling", 0, "AddisonDebug.ini") == 0)
                    {
                        _diagnose = "AddisonDebug.ini [DataCube] Controlling ist 0 - der "
                            + "Controlling-Export bleibt aus.";
                        return;
                    }

                    // Assembly.Load throws when the assembly cannot be found or loaded, and the
                    // catch below turns that into the diagnosis.
                    Assembly assembly = Assembly.Load(AssemblyName);
                    // Passing false for throwOnError makes GetType return null for a missing type.
                    // PruefeVertrag can then list every missing name at once instead of stopping
                    // at the first.
                    Type helper = assembly.GetType(TypHelper, false);
                    Type dienst = assembly.GetType(TypDienst, false);
                    Type filter = assembly.GetType(TypFilter, false);
                    Type dbWahl = assembly.GetType(TypDbWahl, false);
                    Type ergebnis = assembly.GetType(TypErgebnis, false);
                    // Public nested enum of the helper, later used by ControllingHelferSitzung to
                    // build the LoadLists argument. It is null when the helper type itself is
                    // missing.
                    Type listType = helper?.GetNestedType("ListType", BindingFlags.Public);

                    string fehlend = PruefeVertrag(helper, dienst, filter, dbWahl, ergebnis,
                        listType);
                    if (fehlend != null)
                    {
                        _diagnose = "Common.Business.Controlling.Export ist vorhanden, passt "
                            + "aber nicht zu diesem DataCube-Stand. Nicht gefunden: "
                            + fehlend + ". Der Controlling-Export bleibt aus.";
                        return;
                    }

                    // PruefeVertrag has already confirmed that this field exists and is assignable
                    // to IDictionary<int,string>, so GetField returns non-null here.
                    _ipsSortToName = filter.GetField("IpsSortToEnumName",
                        BindingFlags.Public | BindingFlags.Static)
                        .GetValue(null) as IDictionary<int, string>;

                    // Stored only now, so that a contract mismatch or an earlier exception leaves
                    // every field null and the bridge unavailable.
                    _helper = helper;
                    _dienst = dienst;
                    _filter = filter;
                    _dbWahl = dbWahl;
                    _ergebnis = ergebnis;
                    _listType = listType;
                }
                catch (Exception ex)
                {
                    // Covers Assembly.Load failures and reflection exceptions thrown by the
                    // checks, such as an ambiguous method name.
                    _diagnose = "Common.Business.Controlling.Export konnte nicht geladen werden - "
                        + "der Controlling-Export bleibt aus: " + ex.Message;
                    // Errors from logging are swallowed, so Lade itself never throws to the
                    // property getters.
                    try { ErrorLogger.Log("ControllingExportBruecke: " + _diagnose, ex); }
                    catch { /* Fehler beim Protokollieren werden ignoriert */ }
                }
            }
        }

        /// <summary>Prueft Typen sowie die genutzten Konstruktoren, Methoden und Felder.</summary>
        private static string PruefeVertrag(Type helper, Type dienst, Type filter,
            Type dbWahl, Type ergebnis, Type listType)
        {
            // Returns a comma-separated list of everything missing, or null when the whole
            // contract matches.
            List<string> fehlend = new List<string>();
            if (helper == null) fehlend.Add(TypHelper);
            if (dienst == null) fehlend.Add(TypDienst);
            if (filter == null) fehlend.Add(TypFilter);
            if (dbWahl == null) fehlend.Add(TypDbWahl);
            if (ergebnis == null) fehlend.Add(TypErgebnis);
            if (listType == null) fehlend.Add(TypHelper + "+ListType");
            // Returns early because the member checks below dereference these types and would
            // throw on a null.
            if (fehlend.Count > 0) return string.Join(", ", fehlend.ToArray());

            BindingFlags instanz = BindingFlags.Public | BindingFlags.Instance;
            BindingFlags statisch = BindingFlags.Public | BindingFlags.Static;
            // The (string, string, uint) constructor signature, which Erzeuge looks up again later
            // to create instances.
            Type[] signatur = new Type[] { typeof(string), typeof(string), typeof(uint) };

            if (helper.GetConstructor(signatur) == null)
                fehlend.Add("RConnectControllingHelper(string,string,uint)");
            if (dienst.GetConstructor(signatur) == null)
                fehlend.Add("DataService(string,string,uint)");

            // Die tatsaechlich genutzten Verben – nicht jedes Member der Dateien.
            PruefeMethode(fehlend, helper, "RConnectControllingHelper", "LoadLists", 3, instanz);
            PruefeMethode(fehlend, helper, "RConnectControllingHelper", "GetIpsListe", 0, instanz);
            PruefeMethode(fehlend, helper, "RConnectControllingHelper", "GetKostkreisMasterData", 1, instanz);
            PruefeMethode(fehlend, helper, "RConnectControllingHelper", "GetAlternativplanMasterData", 0, instanz);
            PruefeMethode(fehlend, dienst, "DataService", "GetIpsListe", 0, instanz);
            PruefeMethode(fehlend, dienst, "DataService", "GetKostkreisMasterData", 1, instanz);
            PruefeMethode(fehlend, dienst, "DataService", "GetKostenstellenMasterData", 1, instanz);
            PruefeMethode(fehlend, dienst, "DataService", "GetKostenartMasterData", 1, instanz);
            PruefeMethode(fehlend, dienst, "DataService", "GetAlternativplanMasterData", 0, instanz);

            // The type test keeps the later 'as' cast in Lade from silently yielding null. A
            // Dictionary<int,string> passes, while a Dictionary<long,string> is reported with its
            // type name.
            FieldInfo mapping = filter.GetField("IpsSortToEnumName", statisch);
            if (mapping == null)
                fehlend.Add("ControllingExportFilter.IpsSortToEnumName");
            else if (!typeof(IDictionary<int, string>).IsAssignableFrom(mapping.FieldType))
                fehlend.Add("ControllingExportFilter.IpsSortToEnumName als IDictionary<int,string> "
                    + "(gefunden: " + mapping.FieldType.Name + ")");

            // Two parameters, to match the two-element argument array in TryLoeseDatenbankAuf.
            PruefeMethode(fehlend, dbWahl, "AddisonDatabaseSelection", "TryResolveActive", 2, statisch);
            // These four static fields must exist; UmgebungsVariable reads fields of this type by
            // name.
            foreach (string feld in new string[]
            {
                "EnvironmentVariableLogicalPath", "EnvironmentVariableDbName",
                "LegacyEnvironmentVariableLogicalPath", "LegacyEnvironmentVariableDbName"
            })
            {
                if (dbWahl.GetField(feld, statisch) == null)
                    fehlend.Add("AddisonDatabaseSelection." + feld);
            }
            // Five parameters, to match the input string plus the four out values read in
            // TryLiesWorkerErgebnis.
            PruefeMethode(fehlend, ergebnis, "WorkerResultProtocol", "TryParseSummary", 5, statisch);

            return fehlend.Count > 0 ? string.Join(", ", fehlend.ToArray()) : null;
        }

        /// <summary>
        /// Checks only the name and the parameter count, not the parameter types, so a LoadLists
        /// with any three parameters passes. If the name is overloaded, GetMethod throws
        /// AmbiguousMatchException, which ends up in Lade's catch.
        /// </summary>
        private static void PruefeMethode(List<string> fehlend, Type typ, string typName,
            string methode, int argumente, BindingFlags flags)
        {
            MethodInfo gefunden = typ.GetMethod(methode, flags);
            if (gefunden == null)
                fehlend.Add(typName + "." + methode);
            else if (gefunden.GetParameters().Length != argumente)
                fehlend.Add(typName + "." + methode + " mit " + argumente + " Argument(en) - "
                    + "gefunden mit " + gefunden.GetParameters().Length);
        }

        // ---------------------------------------------------------------------- Fabriken

        internal static ControllingHelferSitzung ErzeugeHelfer(string benutzer, string kennwort,
            uint mandant)
        {
            // Reading Verfuegbar triggers the one-time load, so no separate initialisation call is
            // needed before this factory.
            if (!Verfuegbar) return null;
            object inneres = Erzeuge(_helper, benutzer, kennwort, mandant);
            // The session receives the helper type and ListType so that it can look up methods and
            // build enum arguments itself.
            return inneres == null ? null : new ControllingHelferSitzung(inneres, _helper, _listType);
        }

        internal static ControllingDatenDienst ErzeugeDatenDienst(string benutzer,
            string kennwort, uint mandant)
        {
            if (!Verfuegbar) return null;
            object inneres = Erzeuge(_dienst, benutzer, kennwort, mandant);
            // Exceptions thrown by the external constructor reach the caller with their own type,
            // because Erzeuge unwraps them.
            return inneres == null ? null : new ControllingDatenDienst(inneres, _dienst);
        }

        /// <summary>
        /// Ermittelt die aktive Datenbank. Aufrufvertrag:
        /// AddisonDatabaseSelection.TryResolveActive(out logicalPath, out dbName).
        /// </summary>
        internal static bool TryLoeseDatenbankAuf(out string logischerPfad, out string datenbankName)
        {
            logischerPfad = null;
            datenbankName = null;
            if (!Verfuegbar) return false;

            // Found again by name; PruefeVertrag has confirmed that it exists with two parameters.
            MethodInfo methode = _dbWahl.GetMethod("TryResolveActive",
                BindingFlags.Public | BindingFlags.Static);
            // Both slots start null. MethodInfo.Invoke writes the out values back into this array,
            // which is read after the call.
            object[] argumente = new object[2];
            // On a false result the out parameters stay null, because they are assigned only after
            // this check.
            if (!(bool)Aufrufen(methode, null, argumente)) return false;
            logischerPfad = argumente[0] as string;
            datenbankName = argumente[1] as string;
            return true;
        }

        /// <summary>
        /// Returns the string value of a public static field of the selection type; for example,
        /// UmgebungsVariable("EnvironmentVariableDbName") returns that field's text. The result is
        /// null when the bridge is unavailable, when no such field exists or when the value is not
        /// a string.
        /// </summary>
        internal static string UmgebungsVariable(string name)
        {
            if (!Verfuegbar) return null;
            FieldInfo feld = _dbWahl.GetField(name, BindingFlags.Public | BindingFlags.Static);
            return feld == null ? null : feld.GetValue(null) as string;
        }

        internal static bool TryLiesWorkerErgebnis(string standardAusgabe, out long zeilen,
            out long kombinationen, out long leereKombinationen, out double pruefsumme)
        {
            zeilen = 0;
            kombinationen = 0;
            leereKombinationen = 0;
            pruefsumme = 0;
            if (!Verfuegbar) return false;

            MethodInfo methode = _ergebnis.GetMethod("TryParseSummary",
                BindingFlags.Public | BindingFlags.Static);
            // Slot 0 carries the worker output text, and slots 1 to 4 receive the out values.
            object[] argumente = new object[] { standardAusgabe, null, null, null, null };
            if (!(bool)Aufrufen(methode, null, argumente)) return false;

            // Convert treats a null slot as 0 and converts between numeric types, so a value
            // returned as int still fits the long out parameter.
            zeilen = Convert.ToInt64(argumente[1]);
            kombinationen = Convert.ToInt64(argumente[2]);
            leereKombinationen = Convert.ToInt64(argumente[3]);
            pruefsumme = Convert.ToDouble(argumente[4]);
            return true;
        }

        /// <summary>
        /// Returns null when the type has no matching constructor. The arguments are passed boxed
        /// in declaration order, with mandant as uint.
        /// </summary>
        private static object Erzeuge(Type typ, string benutzer, string kennwort, uint mandant)
        {
            ConstructorInfo konstruktor = typ.GetConstructor(
                new Type[] { typeof(string), typeof(string), typeof(uint) });
            if (konstruktor == null) return null;

            try { return konstruktor.Invoke(new object[] { benutzer, kennwort, mandant }); }
            catch (TargetInvocationException ex) when (ex.InnerException != null)
            {
                // Rethrows the constructor's own exception with its original stack trace. Throw
                // does not return, so the throw below is not reached at run time.
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }

        /// <summary>MethodInfo.Invoke verpackt den eigentlichen Fehler in TargetInvocationException;
        /// dieser wird mit seinem Originalstack weitergeworfen.</summary>
        internal static object Aufrufen(MethodInfo methode, object ziel, object[] argumente)
        {
            // Out and ref values written by the call land in argumente, which callers such as
            // TryLoeseDatenbankAuf read afterwards.
            try { return methode.Invoke(ziel, argumente); }
            catch (TargetInvocationException ex) when (ex.InnerException != null)
            {
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }

        // ---------------------------------------------------------------------- Wandler

        internal static T Wert<T>(PropertyInfo eigenschaft, object ziel)
        {
            // Any mismatch yields default(T). For example, a boxed long 5 read as Wert<int> gives
            // 0, because a boxed long is not an int.
            if (eigenschaft == null || ziel == null) return default(T);
            object wert = eigenschaft.GetValue(ziel, null);
            return wert is T ? (T)wert : default(T);
        }

        /// <summary>
        /// Converts any IEnumerable of reflected objects into a local list; a null or
        /// non-enumerable source gives an empty list.
        /// </summary>
        internal static List<TZiel> Wandeln<TZiel>(object quelle, string[] eigenschaften,
            Func<PropertyInfo[], object, TZiel> bauen)
        {
            List<TZiel> ergebnis = new List<TZiel>();
            IEnumerable sammlung = quelle as IEnumerable;
            if (sammlung == null) return ergebnis;

            PropertyInfo[] gesucht = null;
            foreach (object eintrag in sammlung)
            {
                if (eintrag == null) continue;
                // Property lookups are resolved once from the runtime type of the first non-null
                // entry and reused for all later entries. Null entries are skipped, so [null, a,
                // b] yields two results.
                if (gesucht == null)
                {
                    Type eintragsTyp = eintrag.GetType();
                    gesucht = new PropertyInfo[eigenschaften.Length];
                    for (int i = 0; i < eigenschaften.Length; i++)
                    {
                        gesucht[i] = eintragsTyp.GetProperty(eigenschaften[i]);
                        // A missing property throws InvalidOperationException to the caller
                        // instead of returning a partial list.
                        if (gesucht[i] == null)
                            throw new InvalidOperationException(eintragsTyp.FullName
                                + " besitzt keine Eigenschaft '" + eigenschaften[i]
                                + "'. Common.Business.Controlling.Export passt nicht zu diesem "
                                + "DataCube-Stand.");
                    }
                }
                // bauen receives the PropertyInfo array in the same order as eigenschaften, so
                // index 0 belongs to the first name.
                ergebnis.Add(bauen(gesucht, eintrag));
            }
            return ergebnis;
        }
    }

    // ReSharper disable InconsistentNaming

    /// <summary>Listeneintrag des Helfers (Display, DbValue, IsPlanJahr).</summary>
    internal sealed class ControllingListenEintrag
    {
        internal string Anzeige { get; set; }
        /// <summary>
        /// Kept as object because the helper's DbValue type is not fixed here;
        /// ControllingAlternativplaene converts it with Convert.ToInt32.
        /// </summary>
        internal object DbWert { get; set; }
        internal bool IstPlanjahr { get; set; }
    }

    /// <summary>Kostkreis-Stammsatz (Index, Bezeichnung, AbgerechnetMonat).</summary>
    internal sealed class ControllingKostkreisStamm
    {
        internal int Index { get; set; }
        internal string Bezeichnung { get; set; }
        internal string AbgerechnetMonat { get; set; }
    }

    /// <summary>Stammsatz mit Nummer, Bezeichnung und Typ (Kostenstellen / Kostenarten).</summary>
    internal sealed class ControllingNummerStamm
    {
        internal int Nummer { get; set; }
        internal string Bezeichnung { get; set; }
        internal string Typ { get; set; }
    }

    /// <summary>Alternativplan-Stammsatz (Nummer, Bezeichnung).</summary>
    internal sealed class ControllingAlternativplanStamm
    {
        internal int Nummer { get; set; }
        internal string Bezeichnung { get; set; }
    }

    /// <summary>Die fuenf Listen aus LoadLists.</summary>
    internal sealed class ControllingListen
    {
        internal List<ControllingListenEintrag> Kostkreise { get; set; }
        internal List<ControllingListenEintrag> Wirtschaftsjahre { get; set; }
        internal List<ControllingListenEintrag> Alternativplaene { get; set; }
        internal List<ControllingListenEintrag> Kostenstellen { get; set; }
        internal List<ControllingListenEintrag> Zeilen { get; set; }

        /// <summary>
        /// All five lists start empty, so a LadeListen call that returns early still hands out
        /// non-null lists.
        /// </summary>
        internal ControllingListen()
        {
            this.Kostkreise = new List<ControllingListenEintrag>();
            this.Wirtschaftsjahre = new List<ControllingListenEintrag>();
            this.Alternativplaene = new List<ControllingListenEintrag>();
            this.Kostenstellen = new List<ControllingListenEintrag>();
            this.Zeilen = new List<ControllingListenEintrag>();
        }
    }

    /// <summary>Filter des Controlling-Exports.</summary>
    internal sealed class ControllingExportFilter
    {
        /// <summary>
        /// This local class only shares its short name with the external filter type. The
        /// reflection code reaches the external type through its full name in TypFilter.
        /// </summary>
        internal ISet<int> KostkreisIndices { get; set; }
        internal ISet<int> IpsSortValues { get; set; }
        internal ISet<int> WjEndJahre { get; set; }
        internal ISet<int> ApNummern { get; set; }
    }

    // ReSharper restore InconsistentNaming
}
