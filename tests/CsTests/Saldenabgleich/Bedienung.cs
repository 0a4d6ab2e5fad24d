/*
 * Provides the two fixtures the UI tests in this folder build on. Arbeitsordner gives each test
 * its own temporary folder holding copies of the TestData/Saldenabgleich files. It points one
 * environment variable and two registry values at that folder and puts the old values back on
 * Dispose. Ablauf drives modal dialogs: the test queues the steps first, then triggers the action
 * whose handler blocks in ShowDialog, and the timer keeps running the steps inside that modal
 * loop. The static helpers find open forms and controls and reach private fields and methods by
 * reflection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace CsTests.Saldenabgleich
{
    /// <summary>
    /// Test helper: a working folder with the test data, the ADDISON stand-in pointed at its data
    /// file and the registry's ZMISDATA and WACDATEN pointed at the folder (restored on Dispose).
    /// </summary>
    public sealed class Arbeitsordner : IDisposable
    {
        /// <summary>
        /// Zuruecksetzen repeats this path as a literal, so the two must change together.
        /// </summary>
        private const string Schluessel = @"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations";
        /// <summary>
        /// Null when the value or its key did not exist before; Zuruecksetzen reads null as
        /// "delete" rather than "restore".
        /// </summary>
        private readonly object _altZmisdata, _altWacdaten;
        private readonly string _altDaten;
        public readonly string Pfad;

        public Arbeitsordner()
        {
            // A fresh GUID in "N" form for each instance, so no two tests share or reuse a folder.
            Pfad = Path.Combine(Path.GetTempPath(), "Saldenabgleich_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Pfad);
            // Only top-level files are copied; a test that needs a different list makes its own
            // subfolder.
            foreach (var datei in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "Saldenabgleich")))
                File.Copy(datei, Path.Combine(Pfad, Path.GetFileName(datei)));
            // Null if the variable was unset; setting null back in Dispose removes it again.
            _altDaten = Environment.GetEnvironmentVariable("ADDISON_DATEN");
            Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(Pfad, "AddisonDaten.json"));
            _altZmisdata = Registry.GetValue(Schluessel, "ZMISDATA", null);
            Registry.SetValue(Schluessel, "ZMISDATA", Pfad);
            _altWacdaten = Registry.GetValue(Schluessel, "WACDATEN", null);
            Registry.SetValue(Schluessel, "WACDATEN", Pfad);
        }

        public void Dispose()
        {
            Zuruecksetzen("ZMISDATA", _altZmisdata);
            Zuruecksetzen("WACDATEN", _altWacdaten);
            Environment.SetEnvironmentVariable("ADDISON_DATEN", _altDaten);
            // An IOException, such as a file still open, leaves the folder in the temp path
            // instead of failing the test.
            try { Directory.Delete(Pfad, true); } catch (IOException) { }
        }

        private static void Zuruecksetzen(string name, object alt)
        {
            // The value is deleted rather than written back because it did not exist before; false
            // keeps DeleteValue from throwing if it is already gone.
            if (alt != null)
                Registry.SetValue(Schluessel, name, alt);
            else
                using (var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", true))
                    key?.DeleteValue(name, false);
        }
    }

    /// <summary>
    /// Test helper: steps run one after the other from a WinForms timer, which the modal loops of
    /// ShowDialog keep running; a step returns false while what it waits for is not there yet.
    /// A step left waiting for 20 s closes every dialog and is reported by Fehler.
    /// </summary>
    public sealed class Ablauf : IDisposable
    {
        private readonly Queue<Func<bool>> _schritte = new Queue<Func<bool>>();
        private readonly Timer _uhr = new Timer { Interval = 100 };
        /// <summary>
        /// Guards against re-entry: a step that clicks a button may open a modal dialog whose loop
        /// dispatches further ticks while the step is still running, and without this flag the same
        /// step would run again nested.
        /// </summary>
        private bool _laeuft;
        /// <summary>
        /// The timeout counts from when the current head step became head; for the first step that
        /// moment is construction, so time before the action is triggered counts too.
        /// </summary>
        private DateTime _seit = DateTime.Now;
        public string Fehler;

        public Ablauf()
        {
            _uhr.Tick += (s, e) =>
            {
                if (_laeuft || _schritte.Count == 0)
                    return;
                _laeuft = true;
                try
                {
                    // The step is dequeued only when it succeeds, so one that returns false is
                    // retried on the next tick, every 100 ms.
                    if (_schritte.Peek()())
                    {
                        _schritte.Dequeue();
                        _seit = DateTime.Now;
                    }
                    else if (DateTime.Now - _seit > TimeSpan.FromSeconds(20))
                    {
                        Fehler = "Ein Schritt kam nicht zustande (" + _schritte.Count + " standen noch aus)";
                        _schritte.Clear();
                        // Closing the modal forms lets the blocked ShowDialog return, so the test
                        // reaches its check of Fehler; ToList takes a snapshot because closing
                        // changes Application.OpenForms.
                        foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                            f.Close();
                    }
                }
                catch (Exception ex)
                {
                    Fehler = ex.ToString();
                    _schritte.Clear();
                }
                finally { _laeuft = false; }
            };
            // The timer starts at once; steps queued later are picked up on the next tick.
            _uhr.Start();
        }

        public Ablauf Schritt(Func<bool> schritt)
        {
            _schritte.Enqueue(schritt);
            return this;
        }

        public void Dispose()
        {
            _uhr.Stop();
            _uhr.Dispose();
        }

        /// <summary>
        /// Only visible forms count, so a closed or hidden form gives null.
        /// </summary>
        public static T Dialog<T>() where T : Form =>
            Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);

        /// <summary>
        /// For dialogs known only by type name, such as "DialogForm".
        /// </summary>
        public static Form Dialog(string typName) =>
            Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == typName);

        /// <summary>
        /// Depth-first over every nesting level, with each control listed before its children.
        /// </summary>
        public static IEnumerable<Control> Alle(Control c) =>
            c.Controls.Cast<Control>().SelectMany(k => new[] { k }.Concat(Alle(k)));

        /// <summary>
        /// Looks only at fields of the runtime type; for a wrong name GetField returns null and the
        /// call fails with a NullReferenceException.
        /// </summary>
        public static T Feld<T>(object o, string name) =>
            (T)o.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(o);

        /// <summary>
        /// An exception thrown by the invoked method arrives wrapped in a
        /// TargetInvocationException.
        /// </summary>
        public static object Aufruf(object o, string methode, params object[] args) =>
            o.GetType().GetMethod(methode, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(o, args);
    }
}
