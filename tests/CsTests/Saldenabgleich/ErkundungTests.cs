using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Saldenabgleich;
using Xunit;

namespace CsTests.Saldenabgleich
{
    public class ErkundungTests
    {
        [Fact]
        public void Erkunden()
        {
            var log = new System.Text.StringBuilder();
            using (var ordner = new Arbeitsordner())
            using (var m = new Meldungen())
            using (var ablauf = new Ablauf())
            {
                var form = new FormMain("addison", "");
                form.Show();
                Application.DoEvents();
                log.AppendLine("Meldungen: " + string.Join("|", m.Texte));
                var bmp = new Bitmap(form.Width, form.Height);
                form.DrawToBitmap(bmp, new Rectangle(0, 0, form.Width, form.Height));
                bmp.Save("/tmp/E/form1.png");
                ablauf.Schritt(() => { var d = Ablauf.Dialog<FormMandantSearch>(); if (d == null) return false;
                    var b2 = new Bitmap(d.Width, d.Height); d.DrawToBitmap(b2, new Rectangle(0,0,d.Width,d.Height)); b2.Save("/tmp/E/search.png");
                    foreach (var c in Ablauf.Alle(d)) log.AppendLine("S: " + c.GetType().FullName + " " + c.Name + " " + c.Text);
                    Ablauf.Feld<Button>(d, "Btn_Uebernehmen").PerformClick(); return true; });
                Ablauf.Aufruf(form, "bar_Btn_Search_Mandant_ItemClick", null, null);
                log.AppendLine("Meldungen: " + string.Join("|", m.Texte));
                log.AppendLine("Mandant: " + Ablauf.Feld<DevExpress.XtraBars.BarEditItem>(form, "bar_Txt_Mandant").EditValue);
                log.AppendLine("Jahr: " + Ablauf.Feld<DevExpress.XtraBars.BarEditItem>(form, "bar_Cbx_Jahr").EditValue);
                ablauf.Schritt(() => { var d = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != form && f.Visible); if (d == null) return false;
                    log.AppendLine("Dialog: " + d.GetType().FullName);
                    foreach (var c in Ablauf.Alle(d)) { log.AppendLine("D: " + c.GetType().FullName + " " + c.Name + " " + c.Text); if (c is ListView lv) foreach (ListViewItem it in lv.Items) log.AppendLine("  item " + it.Text); }
                    var b2 = new Bitmap(d.Width, d.Height); d.DrawToBitmap(b2, new Rectangle(0,0,d.Width,d.Height)); b2.Save("/tmp/E/dialog.png");
                    d.Close(); return true; });
                Ablauf.Aufruf(form, "bar_Btn_Open_File_ItemClick", null, null);
                log.AppendLine("Fehler: " + ablauf.Fehler);
                log.AppendLine("Meldungen: " + string.Join("|", m.Texte));
                form.Close();
            }
            File.WriteAllText("/tmp/E/log.txt", log.ToString());
        }
    }
}
