using System.Linq;
using System.Diagnostics;
using System.Windows.Forms;
using Xunit;
namespace CsTests.Saldenabgleich
{
    public class ZZTmpBild
    {
        static void Bild(string n) { Application.DoEvents(); System.Threading.Thread.Sleep(300); Application.DoEvents(); Process.Start("sh", "-c \"xwd -root -silent | /usr/bin/convert xwd:- /tmp/E/" + n + ".png\"").WaitForExit(); }
        [Fact]
        public void Bilder()
        {
            using (var ordner = new Arbeitsordner())
            using (var m = new Meldungen())
            {
                var form = SaldenabgleichTests.Starten();
                form.Location = new System.Drawing.Point(0, 0);
                Bild("start");
                SaldenabgleichTests.MandantWaehlen(form, "Beispiel");
                SaldenabgleichTests.SaldenlisteOeffnen(form, ordner.Pfad);
                Bild("ergebnis");
                var sb = new System.Text.StringBuilder();
                foreach (var st in Ablauf.Alle(form).OfType<FlowLayoutPanel>()) foreach (Control it in st.Controls) sb.AppendLine(it.GetType().Name + " " + it.Name + " [" + it.Text + "] " + it.Bounds + " vis=" + it.Visible);
                System.IO.File.WriteAllText("/tmp/E/items.txt", sb.ToString());
                Ablauf.Feld<DevExpress.XtraBars.Navigation.TabPane>(form, "tabPane1").SelectedIndex = 5;
                Bild("alle");
                form.Close();
            }
        }
    }
}
