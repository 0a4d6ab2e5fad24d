using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

/// <summary>
/// Test helper: a WinForms timer, which the modal loop of MessageBox.Show keeps running, closes
/// every open message box and records its text, so an error path fails the test instead of hanging.
/// </summary>
public sealed class Meldungen : IDisposable
{
    public readonly List<string> Texte = new List<string>();
    private readonly Timer uhr = new Timer { Interval = 200 };
    private static readonly Type BoxTyp = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic);

    public Meldungen()
    {
        uhr.Tick += (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                if (f.GetType() == BoxTyp)
                {
                    Texte.Add((string)BoxTyp.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
                    f.Close();
                }
            }
        };
        uhr.Start();
    }

    public void Dispose()
    {
        uhr.Stop();
        uhr.Dispose();
    }
}
